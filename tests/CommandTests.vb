Imports System.IO
Imports Microsoft.Win32

<TestFixture, Order(5)>
Public Class CommandTests

    ''' <summary>
    ''' Uri.EscapeDataString percent-encodes reserved characters such as '?', '&amp;', '=' and '/',
    ''' and turns spaces into %20. A parameter value with those characters therefore cannot split
    ''' the command's query string. For example, "site plan" becomes "site%20plan".
    ''' </summary>
    Private Shared Function Escape(value As String) As String
        Return Uri.EscapeDataString(value)
    End Function

    ''' <summary>
    ''' Connected as anna with no tray window open; commands come from the stand-in server.
    ''' </summary>
    Private Shared Sub Connect()
        ' SaveAndConnect starts from clean settings, saves these credentials and waits until the
        ' hub is Connected. Each test here therefore starts with a live connection and does not
        ' rely on what an earlier test left behind.
        ConnectionTests.SaveAndConnect(StandIn.Url, "anna", "anna-pw")
        Dim tray = ProgramHost.TrayContext
        ' Invoke runs the Close call on the tray window's own UI thread. WinForms controls must
        ' only be touched from the thread that created them.
        If tray IsNot Nothing Then tray.Invoke(Sub() tray.Close())
    End Sub

    ''' <summary>
    ''' ProgramHost.WaitFor polls Application.OpenForms every 100 ms, for 20 s by default. The
    ''' lambda captures the first matching form, so the caller gets the same instance the wait saw.
    ''' A timeout fails the test and names T.
    ''' </summary>
    Private Shared Function WaitForForm(Of T As Form)(Optional condition As Func(Of T, Boolean) = Nothing) As T
        Dim found As T = Nothing
        ProgramHost.WaitFor(Function()
                                ' Disposed forms are skipped, so a window closed by an earlier
                                ' test cannot satisfy the wait. A Nothing condition accepts any
                                ' form of type T.
                                found = Application.OpenForms.OfType(Of T).FirstOrDefault(Function(f) Not f.IsDisposed AndAlso (condition Is Nothing OrElse condition(f)))
                                Return found IsNot Nothing
                            End Function, GetType(T).Name)
        Return found
    End Function

    <Test>
    Public Sub OpenShortcutDownloadsTheFileUnderItsNameAndOpensIt()
        Connect()
        ' The source file sits in the settings file's folder, while the download lands in the temp
        ' folder. Because the paths differ, the read-back at the end proves a download took place
        ' rather than a read of the original.
        Dim file = Path.Combine(Path.GetDirectoryName(ApplicationSettings.SettingsFilePath), "site plan.txt")
        IO.File.WriteAllText(file, "site plan")
        ProgramHost.Hub.AddFileToUploadQueue(New ShortCutUploadForm With {.IdTable = 3, .IdObject = 5, .FileName = "site plan.txt", .FilePath = file, .Enqueued = Date.Now})
        ' The test waits for the upload queue to drain instead of sleeping for a fixed time.
        ProgramHost.WaitFor(Function() Not ProgramHost.Hub.IsUploadingRunning(), "the upload")
        ' The last entry in StandIn's recorded uploads is the upload just made. Its ID is used
        ' both in the command and to match the event argument.
        Dim id = CInt(StandIn.State()("Uploads").Last()("ID"))
        Dim target = Path.Combine(Path.GetTempPath(), "site plan.txt")
        ' Any older copy is removed first, so ReadAllText can only succeed on a file written by
        ' this run.
        If IO.File.Exists(target) Then IO.File.Delete(target)

        Dim opened As Integer
        ' The handler is attached before Execute, so an event raised quickly is not missed.
        AddHandler ProgramHost.Hub.OnOpenShortCut, Sub(idshortcut, path, idsc) opened = idshortcut
        StandIn.Execute("app:openshortcut?id=" & id)

        ' Mono's shell execute reaches no desktop opener here, so the program shows its failure message.
        Assert.AreEqual("The file could not be executed.", ProgramHost.CloseMessageBox())
        ProgramHost.WaitFor(Function() opened = id, "the openshortcut event")
        ' The content "site plan" shows that the download kept the file's own name "site plan.txt"
        ' in the temp folder.
        Assert.AreEqual("site plan", IO.File.ReadAllText(target))
    End Sub

    <Test>
    Public Sub AMissingLocalPathFallsBackToTheDownloadAndIsLogged()
        Connect()
        Dim idsc As Integer
        ' This handler records the third event argument. The command carries only a path and idsc,
        ' and the test expects idsc to arrive there.
        AddHandler ProgramHost.Hub.OnOpenShortCut, Sub(idshortcut, path, backcompat) idsc = backcompat
        ' "/nowhere/plan.txt" does not exist, so the program has to fall back to the web API for
        ' shortcut 99999.
        StandIn.Execute("app:openshortcut?path=" & Escape("/nowhere/plan.txt") & "&idsc=99999")

        ' Both conditions are polled together because the event and the log line may arrive in
        ' either order.
        ProgramHost.WaitFor(Function() idsc = 99999 AndAlso ProgramHost.LogText().Contains("Try open file via webapi... (ShortCut: 99999)."), "the fallback in the log")
        StringAssert.Contains("File path '/nowhere/plan.txt' could not be found.", ProgramHost.LogText())
    End Sub

    <Test>
    Public Sub OpenShortcutFolderOpensTheFolder()
        Connect()
        Dim folder As String = Nothing
        AddHandler ProgramHost.Hub.OnOpenShortCutFolder, Sub(path) folder = path
        StandIn.Execute("app:openshortcutfolder?path=" & Escape(Path.GetTempPath()))

        ' As with files, Mono's shell execute reaches no desktop opener here.
        Assert.AreEqual("The folder could not be opened.", ProgramHost.CloseMessageBox())
        ' The handler's path is compared with the unescaped temp path, so the program must hand on
        ' the decoded value.
        ProgramHost.WaitFor(Function() folder = Path.GetTempPath(), "the openshortcutfolder event")
    End Sub

    <Test>
    Public Sub OpenUrlMailtoAndTeamsChatReachTheirHandlers()
        Connect()
        Dim url As String = Nothing, mailto As String = Nothing, mails As String() = Nothing
        AddHandler ProgramHost.Hub.OnOpenUrl, Sub(u) url = u
        AddHandler ProgramHost.Hub.OnOpenMailTo, Sub(m) mailto = m
        AddHandler ProgramHost.Hub.OnOpenTeamsChat, Sub(m) mails = m

        StandIn.Execute("app:openurl?url=" & Escape("https://example.org/a?b=1"))
        StandIn.Execute("app:openmailto?args=" & Escape("team@example.org?subject=Plan"))
        StandIn.Execute("app:openteamschat?mails=" & Escape("a@example.org,b@example.org"))

        ' Only the last command sent is waited for. The two asserts that follow expect url and
        ' mailto to be set by then.
        ProgramHost.WaitFor(Function() mails IsNot Nothing, "the Teams chat")
        Assert.AreEqual("https://example.org/a?b=1", url)
        Assert.AreEqual("team@example.org?subject=Plan", mailto)
        ' The comma-separated mails parameter arrives as an array of two addresses.
        Assert.AreEqual({"a@example.org", "b@example.org"}, mails)
        ' No Outlook window comes up here: the search gives up and logs it.
        ProgramHost.WaitFor(Function() ProgramHost.LogText().Contains("Could not find outlook 'team@example.org'  window."), "the mailto window search")
    End Sub

    <Test>
    Public Sub SharePointWithCommandOpensTheFolderAndRunsTheCommandScript()
        Connect()
        StandIn.Execute("app:opensharepointwithcommand?siteurl=" & Escape(StandIn.Url & "/sharepoint/sites/fairs") &
                        "&listurl=" & Escape(StandIn.Url & "/sharepoint/sites/fairs/Shared Documents") &
                        "&folderurl=" & Escape("/sharepoint/sites/fairs/Shared Documents/P-0005") & "&command=upload")

        ' The wait needs at least two executed scripts, because the assertions below index scripts
        ' 0 and 1.
        Dim view = WaitForForm(Of frmSharepointView)(Function(f) f.web.CoreWebView2 IsNot Nothing AndAlso f.web.CoreWebView2.ExecutedScripts.Count >= 2)
        ' The space in "Shared Documents" appears as %20, and "?env=WebView" is appended.
        ' StartsWith allows further query text after it.
        StringAssert.StartsWith(StandIn.Url & "/sharepoint/sites/fairs/Shared%20Documents/P-0005?env=WebView", view.web.Source.AbsoluteUri)
        StringAssert.Contains("window.ExecuteCommand = ""upload"";", view.web.CoreWebView2.ExecutedScripts(0))
        ' The second script must equal the sharepoint_init resource text exactly.
        Assert.AreEqual(rentelin.easyjob.WebApi.RemoteApp.Desktop.My.Resources.sharepoint_init, view.web.CoreWebView2.ExecutedScripts(1))
        view.Invoke(Sub() view.Close())
    End Sub

    <Test>
    Public Sub AOneDriveItemWithoutALocalCopyShowsItsWebAddress()
        Connect()
        ' No tenant matches "no-such-tenant", so no local copy is found and the view falls back to
        ' weburl.
        StandIn.Execute("app:openonedriveitem?tenantid=no-such-tenant&filename=a.txt&size=3&weburl=" & Escape(StandIn.Url & "/sharepoint/sites/fairs/a.txt"))

        Dim view = WaitForForm(Of frmSharepointView)(Function(f) f.web.Source IsNot Nothing)
        StringAssert.StartsWith(StandIn.Url & "/sharepoint/sites/fairs/a.txt?env=WebView", view.web.Source.AbsoluteUri)
        view.Invoke(Sub() view.Close())
    End Sub

    <Test>
    Public Sub AnOutlookWebLinkOpensTheComposeWindow()
        Connect()
        StandIn.Execute("app:openoutlookmailitem?weblink=" & Escape(StandIn.Url & "/sharepoint/compose"))

        Dim compose = WaitForForm(Of frmOutlookCompose)(Function(f) f.web.Source IsNot Nothing)
        ' Unlike the SharePoint view, the compose window shows the link exactly as given, with no
        ' env=WebView appended.
        Assert.AreEqual(StandIn.Url & "/sharepoint/compose", compose.web.Source.AbsoluteUri)
        compose.Invoke(Sub() compose.Close())
    End Sub

    <Test>
    Public Sub AnOutlookDraftIsShownFromTheMailboxAndTheSpareOneDeleted()
        Connect()
        ' DRAFT-A gets one attachment and DRAFT-B gets two. With expattachments=2, only DRAFT-B
        ' matches.
        Dim mailbox = OutlookMailbox(("DRAFT-A", 1), ("DRAFT-B", 2))
        StandIn.Execute("app:openoutlookmailitem?itemid=DRAFT-A&seconditemid=DRAFT-B&expattachments=2")

        Dim shown = WaitForForm(Of Form)(Function(f) f.Text = "DRAFT-B")
        ' The other draft's folder must be gone.
        Assert.IsFalse(Directory.Exists(Path.Combine(mailbox, "DRAFT-A")), "the spare draft")
        Assert.IsTrue(Directory.Exists(Path.Combine(mailbox, "DRAFT-B")))
        shown.Invoke(Sub() shown.Close())
    End Sub

    <Test>
    Public Sub AnOutlookDraftWithTheWrongAttachmentsShowsTheErrorWithItsRetryQuestion()
        Connect()
        ' DRAFT-C holds one file but the command expects three, which triggers the mismatch
        ' message.
        Dim mailbox = OutlookMailbox(("DRAFT-C", 1))
        StandIn.Execute("app:openoutlookmailitem?itemid=DRAFT-C&expattachments=3")

        Dim message = ProgramHost.CloseMessageBox()
        StringAssert.Contains("The number of uploaded attachments does not match.", message)
        StringAssert.EndsWith("Try again?", message)
        ' Answering the retry question as No or Cancel leaves the draft folder in place.
        Assert.IsTrue(Directory.Exists(Path.Combine(mailbox, "DRAFT-C")))
    End Sub

    ''' <summary>
    ''' A new mailbox for the Outlook stand-in: one folder per draft with its attachment files.
    ''' </summary>
    Friend Shared Function OutlookMailbox(ParamArray drafts As (Id As String, Attachments As Integer)()) As String
        ' A new GUID per call gives each test its own mailbox folder.
        Dim mailbox = Path.Combine(Path.GetTempPath(), "remoteapp-tests", "mailbox-" & Guid.NewGuid().ToString("N"))
        For Each draft In drafts
            Directory.CreateDirectory(Path.Combine(mailbox, draft.Id))
            ' Files are named attachment1.txt through attachmentN.txt. A count of 0 leaves an
            ' empty draft folder.
            For i = 1 To draft.Attachments
                File.WriteAllText(Path.Combine(mailbox, draft.Id, $"attachment{i}.txt"), "x")
            Next
        Next
        ' The variable is set for the whole process, so each call replaces the mailbox that
        ' earlier calls pointed at.
        Environment.SetEnvironmentVariable("OUTLOOK_STANDIN_MAILBOX", mailbox)
        Return mailbox
    End Function

End Class
