' Declares two Gdi32 imports and uses them to give a form rounded corners. SetRoundCorners removes
' the border, builds a rounded-rectangle region sized to the form's current Width and Height, and
' assigns a managed Region made from it.
Imports System.Runtime.InteropServices

Namespace Win32Api.WindowsForms
    Friend Class Win32Gdi32
        <DllImport("Gdi32.dll", EntryPoint:="CreateRoundRectRgn")>
        Public Shared Function CreateRoundRectRgn(ByVal nLeftRect As Integer, ByVal nTopRect As Integer, ByVal nRightRect As Integer, ByVal nBottomRect As Integer, ByVal nWidthEllipse As Integer, ByVal nHeightEllipse As Integer) As IntPtr
        End Function

        <DllImport("Gdi32.dll", EntryPoint:="DeleteObject")>
        Public Shared Function DeleteObject(ByVal hObject As IntPtr) As Boolean
        End Function
    End Class

    Friend Module Functions

        ''' <summary>
        ''' Call only after the form has its final size, since the region uses Width and Height at
        ''' call time and a later resize does not update it.
        ''' </summary>
        Public Function SetRoundCorners(ByVal frm As System.Windows.Forms.Form) As IntPtr
            'Remove the form border style.
            frm.FormBorderStyle = FormBorderStyle.None

            ' The region copies the handle's shape, so the handle is deleted afterwards.
            Dim hRgn As IntPtr = Win32Gdi32.CreateRoundRectRgn(0, 0, frm.Width, frm.Height, 20, 20)
            frm.Region = Region.FromHrgn(hRgn)
            Win32Gdi32.DeleteObject(hRgn)

        End Function

    End Module

End Namespace
