<TestFixture, Order(6)>
Public Class UploadTests

    Friend Shared Function WaitForUploadDialog() As frmShortCutsUpload
        Dim dialog As frmShortCutsUpload = Nothing
        ProgramHost.WaitFor(Function()
                                dialog = Application.OpenForms.OfType(Of frmShortCutsUpload).FirstOrDefault()
                                Return dialog IsNot Nothing
                            End Function, "the upload dialog")
        ProgramHost.HostObject(dialog.web)
        Return dialog
    End Function

    Friend Shared Sub CloseUploadDialog(dialog As frmShortCutsUpload)
        ProgramHost.CallPage(dialog, dialog.web, Sub(p) p.CloseWindow())
        ProgramHost.WaitFor(Function() dialog.IsDisposed, "the upload dialog to close")
    End Sub

End Class
