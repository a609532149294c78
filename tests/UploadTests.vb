Imports System.IO
Imports Newtonsoft.Json

<TestFixture, Order(6)>
Public Class UploadTests

    Friend Shared Function WaitForUploadDialog() As frmShortCutsUpload
        Dim dialog As frmShortCutsUpload = Nothing
        ' The lambda stores each match in the outer variable, so the dialog found by the last
        ' evaluation is the one returned.
        ProgramHost.WaitFor(Function()
                                dialog = Application.OpenForms.OfType(Of frmShortCutsUpload).FirstOrDefault(Function(f) Not f.IsDisposed)
                                Return dialog IsNot Nothing
                            End Function, "the upload dialog")
        ' HostObject is given the dialog's web view before the dialog is returned to any caller.
        ProgramHost.HostObject(dialog.web)
        Return dialog
    End Function

    Friend Shared Sub CloseUploadDialog(dialog As frmShortCutsUpload)
        ' The wait for disposal keeps the dialog from still being open when the next step or test
        ' runs.
        ProgramHost.CallPage(dialog, dialog.web, Sub(p) p.CloseWindow())
        ProgramHost.WaitFor(Function() dialog.IsDisposed, "the upload dialog to close")
    End Sub

    ''' <summary>
    ''' Connected as the user with the tray window closed, the server's newshortcut command opens the
    ''' dialog; the test acts as its page, which asks for the form first.
    ''' </summary>
    Private Shared Function OpenDialogFromServer(user As String, command As String) As frmShortCutsUpload
        ' Each test user's password is its name plus "-pw".
        ConnectionTests.SaveAndConnect(StandIn.Url, user, user & "-pw")
        Dim tray = ProgramHost.TrayContext
        If tray IsNot Nothing Then tray.Invoke(Sub() tray.Close())
        StandIn.Execute(command)
        Dim dialog = WaitForUploadDialog()
        ProgramHost.CallPage(dialog, dialog.web, Sub(p) p.RequestShortcutForm())
        Return dialog
    End Function

    Private Shared Function LastForm(dialog As frmShortCutsUpload, Optional condition As Func(Of ShortCutUploadForm, Boolean) = Nothing) As ShortCutUploadForm
        ' Each candidate call's JSON is deserialized for the condition and the match again for the
        ' result. A condition of Nothing accepts the first SetShortCutForm call.
        Return JsonConvert.DeserializeObject(Of ShortCutUploadForm)(ProgramHost.WaitForPageCall(dialog.web, "SetShortCutForm",
            Function(s) condition Is Nothing OrElse condition(JsonConvert.DeserializeObject(Of ShortCutUploadForm)(s))))
    End Function

    Private Shared Function NewFile(name As String, content As String) As String
        ' A new folder per file, named by a GUID in 32-digit "N" form, lets repeated names such as
        ' one.txt coexist and keeps each file's own name.
        Dim folder = Path.Combine(Path.GetTempPath(), "remoteapp-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim file = Path.Combine(folder, name)
        IO.File.WriteAllText(file, content)
        Return file
    End Function

    Private Shared Sub DropFile(dialog As frmShortCutsUpload, file As String)
        ' A FileDrop entry holds an array of paths, here with one file.
        Dim data As New DataObject(DataFormats.FileDrop, New String() {file})
        ' OnDragDrop is protected, so it is called by reflection, on the dialog's thread, with
        ' Copy as both allowed and chosen effect.
        dialog.Invoke(Sub() ProgramHost.Invoke(dialog, "OnDragDrop", New DragEventArgs(data, 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy)))
    End Sub

    <Test>
    Public Sub AFileDroppedOnTheDialogIsUploadedNotifiedAndAnnounced()
        ' setdefault=1 is why the upload below must arrive with SetDefault true.
        Dim dialog = OpenDialogFromServer("anna", "app:newshortcut?idtable=3&idobject=5&setdefault=1")
        Dim finished As New List(Of Integer)
        ' The handler records each finished event's count, so the test can check both how many
        ' events came and what they counted.
        AddHandler ProgramHost.Hub.OnShortCutUploadFinished, Sub(count, name) finished.Add(count)
        Assert.AreEqual("Trade Fair Frankfurt", LastForm(dialog).ObjectTitle)
        ' LastPageCall does not wait: the drop view must already have been sent by the time the
        ' first form arrived.
        Assert.IsTrue(ProgramHost.LastPageCall(dialog.web, "SetFullScreenShortCutFileSelection") IsNot Nothing, "no DMS settings: the drop view at once")

        DropFile(dialog, NewFile("stage plan.txt", "stage plan content"))
        ' Forms sent before the drop have no file, so the wait is for the first form that allows
        ' the upload.
        Dim form = LastForm(dialog, Function(f) f.AllowUpload)
        StringAssert.StartsWith("data:image/png;base64,", form.ImageBase64)
        form.Caption = "Stage plan"
        ' IdShortCutMetas {2} must arrive at the server as IdShortcutMetaTypes with 2 first.
        form.IdShortCutMetas = {2}
        ProgramHost.CallPage(dialog, dialog.web, Sub(p)
                                                     ' The edited form goes back before the upload
                                                     ' starts, so the upload carries the new caption and
                                                     ' meta type.
                                                     p.PassShortcutForm(JsonConvert.SerializeObject(form))
                                                     p.DoShortCutUpload()
                                                 End Sub)

        ProgramHost.WaitFor(Function() finished.Count > 0, "the finished upload")
        ' One dropped file gives exactly one finished event, with a count of 1.
        Assert.AreEqual({1}, finished.ToArray())
        Dim upload = StandIn.State()("Uploads").Last
        Assert.AreEqual("stage plan.txt", CStr(upload("FileName")))
        Assert.AreEqual("Stage plan", CStr(upload("Caption")))
        Assert.IsTrue(CBool(upload("SetDefault")))
        Assert.AreEqual(2, CInt(upload("IdShortcutMetaTypes")(0)))
        ' Downloading the stored upload by its ID checks that the content made the whole round
        ' trip.
        Dim downloaded = ProgramHost.Hub.DownloadShortCut(CInt(upload("ID"))).Result
        Assert.AreEqual("stage plan content", File.ReadAllText(downloaded.FullName))
        Assert.Contains("easyjob:notify?type=1024&id=5", StandIn.Commands())
        ProgramHost.WaitFor(Function() Application.OpenForms.OfType(Of frmBalloonTip).Any(Function(b) b.lblMessage.Text.StartsWith("Attachment 'stage plan.txt' uploaded.")), "the balloon tip")
    End Sub

    <Test>
    Public Sub AnOutlookAttachmentDroppedIsWrittenToTheTempFolderAndDeletedAfterUpload()
        ' This drop carries a descriptor and a contents stream but no file path, so the program
        ' has to write the file itself.
        Dim dialog = OpenDialogFromServer("anna", "app:newshortcut?idtable=1&idobject=11")
        Dim descriptor(511) As Byte
        Dim name = Text.Encoding.ASCII.GetBytes("offer from mail.txt")
        Array.Copy(name, 0, descriptor, 76, name.Length)
        Dim data As New DataObject()
        data.SetData("FileGroupDescriptor", New MemoryStream(descriptor))
        data.SetData("FileContents", New MemoryStream(Text.Encoding.UTF8.GetBytes("offer")))
        dialog.Invoke(Sub() ProgramHost.Invoke(dialog, "OnDragDrop", New DragEventArgs(data, 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy)))

        ' The wait is for the form that names the file from the descriptor.
        Dim form = LastForm(dialog, Function(f) f.FileName = "offer from mail.txt")
        Dim temp = Path.Combine(Path.GetTempPath(), "offer from mail.txt")
        Assert.AreEqual(temp, form.FilePath)
        ' A file the program wrote for the drop is marked for deletion once uploaded.
        Assert.IsTrue(form.DeleteFileAfterUpload)
        ProgramHost.CallPage(dialog, dialog.web, Sub(p) p.DoShortCutUpload())
        ' The temp copy has to disappear after the upload.
        ProgramHost.WaitFor(Function() Not File.Exists(temp), "the temp copy to be deleted after the upload")
        Assert.AreEqual("offer from mail.txt", CStr(StandIn.State()("Uploads").Last()("FileName")))
    End Sub

    <Test>
    Public Sub TwoQueuedFilesGiveOneFinishedEventWithTheirCount()
        ConnectionTests.SaveAndConnect(StandIn.Url, "anna", "anna-pw")
        Dim finished As New List(Of Integer)
        AddHandler ProgramHost.Hub.OnShortCutUploadFinished, Sub(count, name) finished.Add(count)

        For Each name In {"one.txt", "two.txt"}
            ' Both files are queued one after the other, before the upload of the first can end.
            ProgramHost.Hub.AddFileToUploadQueue(New ShortCutUploadForm With {.IdTable = 3, .IdObject = 5, .FileName = name, .FilePath = NewFile(name, name), .Enqueued = Date.Now})
        Next

        ' Waiting until the queue has also stopped means a second finished event would already be
        ' in the list when it is checked.
        ProgramHost.WaitFor(Function() finished.Count > 0 AndAlso Not ProgramHost.Hub.IsUploadingRunning(), "the finished uploads")
        ' Two queued files give one event, with a count of 2.
        Assert.AreEqual({2}, finished.ToArray())
    End Sub

    <Test>
    Public Sub ARefusedUploadKeepsTheServersMessageAndIsNotAnnounced()
        ConnectionTests.SaveAndConnect(StandIn.Url, "anna", "anna-pw")
        Dim finished As New List(Of Integer)
        AddHandler ProgramHost.Hub.OnShortCutUploadFinished, Sub(count, name) finished.Add(count)
        ' A baseline of matching notices, so earlier tests' notices for object 21 do not count.
        Dim notices = StandIn.Commands().Count(Function(c) c = "easyjob:notify?type=1024&id=21")
        Dim form As New ShortCutUploadForm With {.IdTable = 2, .IdObject = 21, .FileName = "desk.txt", .FilePath = NewFile("desk.txt", "x"), .Enqueued = Date.Now}
        ProgramHost.Hub.AddFileToUploadQueue(form)

        ProgramHost.WaitFor(Function() Not CBool(ProgramHost.GetMember(ProgramHost.Hub, "_uploading")), "the upload")
        ' The refused upload stays not uploaded and keeps the server's message as its error.
        Assert.IsFalse(form.Uploaded)
        Assert.AreEqual("Uploads are not allowed for this object.", form.ErrorMessage)
        Assert.IsEmpty(finished)
        ' An unchanged count means no notice went out for the refused upload.
        Assert.AreEqual(notices, StandIn.Commands().Count(Function(c) c = "easyjob:notify?type=1024&id=21"), "a shortcut-added notice")
    End Sub

    <Test>
    Public Sub ContentOfUnknownLengthIsSentWholeWithItsLengthLeftUnknown()
        Dim bytes = Text.Encoding.UTF8.GetBytes("stage plan")
        ' a stream that cannot seek has no length to announce
        Dim wrapped As New Net.Http.StreamContent(New Security.Cryptography.CryptoStream(New MemoryStream(bytes), New Security.Cryptography.ToBase64Transform(), Security.Cryptography.CryptoStreamMode.Read))
        Using content As New ProgressableStreamContent(wrapped, Nothing), target As New MemoryStream()
            ' The wrapper must leave the length unknown rather than announce one.
            Assert.IsNull(content.Headers.ContentLength)
            content.CopyToAsync(target).Wait()
            ' The whole content must arrive: the base64 form of "stage plan", as the transform
            ' produced it.
            Assert.AreEqual(Convert.ToBase64String(bytes), Text.Encoding.ASCII.GetString(target.ToArray()))
        End Using
    End Sub

    <Test>
    Public Sub RecentProjectsAreSearchedAndGoOutAsTable3()
        Dim dialog = OpenDialogFromServer("anna", "app:newshortcut")
        Dim form = LastForm(dialog)
        ' Without a table in the command, the form lists tables 1, 2 and 3 plus -3, in that order.
        Assert.AreEqual({1, 2, 3, -3}, form.Tables.Select(Function(t) t.Id).ToArray())

        form.IdTable = -3
        form.FormRefreshReason = 4
        ProgramHost.CallPage(dialog, dialog.web, Sub(p)
                                                     p.PassShortcutForm(JsonConvert.SerializeObject(form))
                                                     ' An empty search text is sent, with table -3 and
                                                     ' refresh reason 4 already in the form passed just
                                                     ' before.
                                                     p.RequestShortCutObjectAutocomplete("")
                                                 End Sub)
        Dim found = JsonConvert.DeserializeObject(Of ejWebApiHttp.SearchResultItem())(ProgramHost.WaitForPageCall(dialog.web, "SetShortCutFormAutocomplete", Function(s) True))
        Assert.AreEqual("P-0007 Summer Festival", found(0).Caption)

        ' the project picked from the list loads its upload permission
        form.IdObject = found(0).Id
        ProgramHost.CallPage(dialog, dialog.web, Sub(p) p.PassShortcutForm(JsonConvert.SerializeObject(form)))
        ' The wait is for the form that has the picked object before the drop.
        LastForm(dialog, Function(f) f.IdObject = found(0).Id)
        ' The upload count is taken before the drop so the wait below needs one more.
        Dim uploads = StandIn.State()("Uploads").Count()
        DropFile(dialog, NewFile("festival.txt", "festival"))
        Assert.IsTrue(LastForm(dialog, Function(f) f.FileName = "festival.txt").AllowUpload)
        ProgramHost.CallPage(dialog, dialog.web, Sub(p) p.DoShortCutUpload())
        ProgramHost.WaitFor(Function() StandIn.State()("Uploads").Count() > uploads, "the upload")
        Dim upload = StandIn.State()("Uploads").Last
        ' The picked entry was chosen under table -3, yet the upload must arrive as table 3,
        ' object 7.
        Assert.AreEqual(3, CInt(upload("IdTable")))
        Assert.AreEqual(7, CInt(upload("IdObject")))
    End Sub

    <Test>
    Public Sub ASharePointDmsObjectEndsTheDialogWithItsAddress()
        ' This user and object lead the dialog to end in the document-site view instead of an
        ' upload.
        OpenDialogFromServer("dora", "app:newshortcut?idtable=3&idobject=8")

        Dim view As frmSharepointView = Nothing
        ProgramHost.WaitFor(Function()
                                view = Application.OpenForms.OfType(Of frmSharepointView).FirstOrDefault(Function(f) Not f.IsDisposed)
                                ' The view counts as found only once its web view has a Source, so
                                ' the address can be checked.
                                Return view IsNot Nothing AndAlso view.web.Source IsNot Nothing
                            End Function, "the SharePoint view")
        StringAssert.StartsWith(StandIn.Url & "/sharepoint/sites/fairs/Shared%20Documents/P-0008", view.web.Source.AbsoluteUri)
        StringAssert.Contains("env=WebView", view.web.Source.ToString())
        ' Closing on the view's own thread leaves no view open for later tests.
        view.Invoke(Sub() view.Close())
    End Sub

End Class
