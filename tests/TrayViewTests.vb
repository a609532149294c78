Imports System.IO
Imports Newtonsoft.Json

<TestFixture, Order(4)>
Public Class TrayViewTests

    ''' <summary>
    ''' Connected as anna, the tray window opened as a click on the tray icon opens it.
    ''' </summary>
    Private Shared Function OpenTrayView(Optional connect As Boolean = True) As frmTrayContext
        If connect Then ConnectionTests.SaveAndConnect(StandIn.Url, "anna", "anna-pw")
        ' OpenTrayContext runs through the context's own Invoke, on the thread that owns its UI.
        ProgramHost.Invoke(ProgramHost.Context, "Invoke", New Action(Sub() ProgramHost.Context.OpenTrayContext(False)), True)
        Return ProgramHost.WaitForTrayContext("traycontext")
    End Function

    <Test>
    Public Sub TheStateSentOnLoadCarriesTheConnectionAndTheUploadList()
        ConnectionTests.SaveAndConnect(StandIn.Url, "anna", "anna-pw")
        Dim file = Path.GetTempFileName()
        IO.File.WriteAllText(file, "plan")
        ProgramHost.Hub.AddFileToUploadQueue(New ShortCutUploadForm With {.IdTable = 3, .IdObject = 5, .FileName = "plan.txt", .FilePath = file, .ObjectTitle = "Trade Fair Frankfurt", .Enqueued = Date.Now})
        ' The upload has to finish first, so the tray's first state already lists it as uploaded.
        ProgramHost.WaitFor(Function() Not ProgramHost.Hub.IsUploadingRunning(), "the upload")

        ' connect:=False keeps the connection that did the upload. The upload list asserted below
        ' comes from that hub.
        Dim tray = OpenTrayView(connect:=False)
        Dim state = JsonConvert.DeserializeObject(Of TrayContextState)(ProgramHost.WaitForPageCall(tray.web, "SetTrayContextData", Function(s) True))
        Assert.AreEqual(CInt(TrayContextState.ConStates.Connected), state.ConnectionState)
        ' First throws if plan.txt is missing from the list, which fails the test.
        Dim item = state.UploadedItems.First(Function(i) i.FileName = "plan.txt")
        Assert.AreEqual(CInt(TrayContextStateUploadItem.UploadStates.Uploaded), item.UploadState)
        Assert.AreEqual("Trade Fair Frankfurt", item.ObjectTitle)
    End Sub

    <Test>
    Public Sub AClosedTrayViewIsNoLongerCalledByTheHub()
        Dim tray = OpenTrayView()
        ' The form is closed on its own thread; the wait then needs IsDisposed before the handlers
        ' are checked.
        tray.Invoke(Sub() tray.Close())
        ProgramHost.WaitFor(Function() tray.IsDisposed, "the tray view to close")

        ' VB keeps an event's delegate in a hidden field named after the event with "Event"
        ' appended, read here by reflection.
        Dim uploadHandlers = DirectCast(ProgramHost.GetMember(ProgramHost.Hub, "OnShortCutUploadItemChangedEvent"), [Delegate])
        ' No handler may still target the disposed tray form.
        Assert.IsFalse(uploadHandlers.GetInvocationList().Any(Function(h) h.Target Is tray))
    End Sub

    <Test>
    Public Sub OpenInTheDesktopClientSendsTheCommandToTheServer()
        Dim tray = OpenTrayView()
        ' Table 3 with object 7 has to arrive at the server as "OpenProject?id=7".
        ProgramHost.CallPage(tray, tray.web, Sub(p) p.OpenObjectIneasyjob(3, 7))
        ProgramHost.WaitFor(Function() StandIn.Commands().Contains("easyjob:OpenProject?id=7"), "the command at the server")
    End Sub

    <Test>
    Public Sub ReconnectMakesANewConnection()
        Dim tray = OpenTrayView()
        ' The hub reference is kept so a different object, not just a reconnect of the same one,
        ' proves a new connection.
        Dim before = ProgramHost.Hub
        ProgramHost.CallPage(tray, tray.web, Sub(p) p.RequestReconnect())
        ProgramHost.WaitFor(Function() ProgramHost.Hub IsNot before, "a new hub")
        ProgramHost.WaitForConnected(StandIn.Url)
    End Sub

    <Test>
    Public Sub EmptyingTheLogDeletesIt()
        ProgramHost.LogText()
        Logging.WriteEventLog("a line for the log", EventLogEntryType.Information)
        Dim tray = OpenTrayView()
        ' The log path is read from the private field before emptying, so the file can still be
        ' checked after the state no longer reports it.
        Dim logFile = CStr(ProgramHost.GetMember(GetType(Logging), "_logFile"))
        Assert.IsTrue(JsonConvert.DeserializeObject(Of TrayContextState)(ProgramHost.WaitForPageCall(tray.web, "SetTrayContextData", Function(s) True)).LogExisting)

        ProgramHost.CallPage(tray, tray.web, Sub(p) p.EmptyLogFile())
        Assert.IsFalse(File.Exists(logFile))
        ' Both the file on disk and Logging's own check must report the log as gone.
        Assert.IsFalse(Logging.ExistLogFile())
    End Sub

    <Test>
    Public Sub NewUploadOpensTheUploadDialogForANewShortcut()
        Dim tray = OpenTrayView()
        ProgramHost.CallPage(tray, tray.web, Sub(p) p.OpenNewShortCutUploadForm())

        Dim dialog = UploadTests.WaitForUploadDialog()
        ' The dialog must have been opened in new-shortcut mode.
        Assert.IsTrue(CBool(ProgramHost.GetMember(dialog, "_isNewShortcut")))
        UploadTests.CloseUploadDialog(dialog)
    End Sub

End Class
