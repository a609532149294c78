Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports Microsoft.Web.WebView2.WinForms

''' <summary>
''' Runs the program's own MainApplicationContext once per test run, on a UI thread of its own, with
''' its settings under a temporary folder, and reaches the parts the program joins.
''' </summary>
Public NotInheritable Class ProgramHost

    Private Shared _context As MainApplicationContext
    Private Shared _uiThread As Thread

    ''' <summary>
    ''' Chooses Exit in the tray menu and waits until the program has ended; the next test starts it
    ''' anew.
    ''' </summary>
    Public Shared Sub ExitProgram()
        Dim menu = DirectCast(GetMember(Context, "contextMenuItemAppExit"), ToolStripMenuItem)
        Invoke(Context, "Invoke", New Action(Sub() menu.PerformClick()), False)
        WaitFor(Function() Not IsRunning, "the program's end")
        _context = Nothing
    End Sub

    Public Shared ReadOnly Property IsRunning As Boolean
        Get
            Return _uiThread IsNot Nothing AndAlso _uiThread.IsAlive
        End Get
    End Property

    Public Shared ReadOnly Property Context As MainApplicationContext
        Get
            If _context Is Nothing Then
                UseCleanSettings()
                ' The program starts through its own Main, which makes it the entry assembly.
                Dim previous = MainApplicationContext.Current
                Dim exe = GetType(MainApplicationContext).Assembly.Location
                Dim ui As New Thread(Sub() AppDomain.CurrentDomain.ExecuteAssembly(exe, New String() {}))
                ui.SetApartmentState(ApartmentState.STA)
                ui.IsBackground = True
                ui.Start()
                WaitFor(Function() MainApplicationContext.Current IsNot Nothing AndAlso MainApplicationContext.Current IsNot previous, "the program's start")
                _context = MainApplicationContext.Current
                _uiThread = ui
            End If
            Return _context
        End Get
    End Property

    ''' <summary>
    ''' Points the user's application data at a new empty folder and drops the cached settings.
    ''' </summary>
    Public Shared Function UseCleanSettings() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "remoteapp-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", folder)
        ForgetCachedSettings()
        Return folder
    End Function

    ''' <summary>
    ''' The next ApplicationSettings.Current reads the settings file anew.
    ''' </summary>
    Public Shared Sub ForgetCachedSettings()
        GetType(ApplicationSettings).GetField("_current", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Runs the program's start of the connection again (as Reconnect in the tray view does) with the
    ''' settings now current, and waits for it.
    ''' </summary>
    Public Shared Sub Reinitialize(Optional protocolHandlerArgs As String() = Nothing)
        Dim ctx = Context
        _trayContextBefore = TrayContext
        If protocolHandlerArgs IsNot Nothing Then Invoke(ctx, "CheckProtocolHandlerArguments", CObj(protocolHandlerArgs))
        DirectCast(Invoke(ctx, "InitializeRemoteApp"), Task).Wait(TimeSpan.FromSeconds(30))
    End Sub

    Private Shared _trayContextBefore As frmTrayContext

    Public Shared ReadOnly Property Hub As ejWebApiRemoteHub
        Get
            Return DirectCast(GetMember(Context, "wp"), ejWebApiRemoteHub)
        End Get
    End Property

    Public Shared ReadOnly Property TrayContext As frmTrayContext
        Get
            Return DirectCast(GetMember(Context, "trayContext"), frmTrayContext)
        End Get
    End Property

    Public Shared ReadOnly Property NotifyIcon As NotifyIcon
        Get
            Return DirectCast(GetMember(Context, "notify"), NotifyIcon)
        End Get
    End Property

    ''' <summary>
    ''' The tray window opened since the last Reinitialize, once its page has been navigated to the
    ''' route.
    ''' </summary>
    Public Shared Function WaitForTrayContext(route As String) As frmTrayContext
        WaitFor(Function()
                    Dim tc = TrayContext
                    Return tc IsNot Nothing AndAlso tc IsNot _trayContextBefore AndAlso tc.web.Source IsNot Nothing AndAlso tc.web.Source.ToString().EndsWith("#/" & route)
                End Function, "tray window at #/" & route)
        Return TrayContext
    End Function

    ''' <summary>
    ''' The host object a form registered for its page, through which a test acts as the page.
    ''' </summary>
    Public Shared Function HostObject(web As WebView2) As webHostObject
        WaitFor(Function() web.CoreWebView2 IsNot Nothing AndAlso web.CoreWebView2.HostObjects.ContainsKey("external"), "host object")
        Return DirectCast(web.CoreWebView2.HostObjects("external"), webHostObject)
    End Function

    ''' <summary>
    ''' Calls the form's host object on the form's thread, as the page does through WebView2.
    ''' </summary>
    Public Shared Sub CallPage(form As Form, web As WebView2, pageCall As Action(Of webHostObject))
        Dim page = HostObject(web)
        form.Invoke(Sub() pageCall(page))
    End Sub

    ''' <summary>
    ''' The argument (JSON text) of the last call of a page function the host made, or Nothing.
    ''' </summary>
    Public Shared Function LastPageCall(web As WebView2, functionName As String) As String
        If web.CoreWebView2 Is Nothing Then Return Nothing
        Dim script As String
        SyncLock web.CoreWebView2.ExecutedScripts
            script = web.CoreWebView2.ExecutedScripts.LastOrDefault(Function(s) s.StartsWith(functionName & "("))
        End SyncLock
        If script Is Nothing Then Return Nothing
        Dim arg = script.Substring(functionName.Length + 1, script.Length - functionName.Length - 2)
        If arg.StartsWith("'") Then arg = arg.Substring(1, arg.Length - 2).Replace("\'", "'").Replace("\\", "\")
        Return arg
    End Function

    Public Shared Function WaitForPageCall(web As WebView2, functionName As String, condition As Func(Of String, Boolean), Optional seconds As Integer = 20) As String
        Dim found As String = Nothing
        WaitFor(Function()
                    found = LastPageCall(web, functionName)
                    Return found IsNot Nothing AndAlso condition(found)
                End Function, functionName, seconds)
        Return found
    End Function

    ''' <summary>
    ''' Waits until the program's hub is connected to the server and the tray icon says so.
    ''' </summary>
    Public Shared Sub WaitForConnected(url As String, Optional connectedText As String = "Connected to '{0}'")
        WaitFor(Function()
                    Dim wp = Hub
                    Return wp IsNot Nothing AndAlso wp.WebApiUrl = url AndAlso wp.ConnectionState = SignalRConnectionState.Connected AndAlso
                        NotifyIcon.Text = String.Format(connectedText, url)
                End Function, "the connection to " & url, 40)
    End Sub

    ''' <summary>
    ''' Waits for the message box the program shows, closes it (as No or Cancel would) and gives its
    ''' text.
    ''' </summary>
    Public Shared Function CloseMessageBox() As String
        Dim box As Form = Nothing
        WaitFor(Function()
                    box = Application.OpenForms.Cast(Of Form).FirstOrDefault(Function(f) f.GetType().Name = "MessageBoxForm" AndAlso f.Visible)
                    Return box IsNot Nothing
                End Function, "a message box")
        Dim text = CStr(GetMember(box, "msgbox_text"))
        box.Invoke(Sub() box.Close())
        Return text
    End Function

    ''' <summary>
    ''' The program's log file as it stands (the program's start sets it up).
    ''' </summary>
    Public Shared Function LogText() As String
        Context.GetType()
        Dim file = CStr(GetMember(GetType(Logging), "_logFile"))
        Return If(IO.File.Exists(file), IO.File.ReadAllText(file), "")
    End Function

    Public Shared Sub WaitFor(condition As Func(Of Boolean), what As String, Optional seconds As Integer = 20)
        Dim until = DateTime.Now.AddSeconds(seconds)
        Do Until condition()
            If DateTime.Now > until Then Assert.Fail("Timed out waiting for " & what)
            Thread.Sleep(100)
        Loop
    End Sub

    Public Shared Function GetMember(target As Object, name As String) As Object
        Dim flags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static
        Dim t = If(TypeOf target Is Type, DirectCast(target, Type), target.GetType())
        Do While t IsNot Nothing
            Dim f = t.GetField(name, flags)
            If f IsNot Nothing Then Return f.GetValue(target)
            Dim p = t.GetProperty(name, flags)
            If p IsNot Nothing Then Return p.GetValue(target)
            t = t.BaseType
        Loop
        Throw New MissingMemberException(name)
    End Function

    Public Shared Function Invoke(target As Object, name As String, ParamArray args As Object()) As Object
        Dim flags = BindingFlags.NonPublic Or BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static
        Dim t = If(TypeOf target Is Type, DirectCast(target, Type), target.GetType())
        Dim m = t.GetMethods(flags).First(Function(x) x.Name = name AndAlso x.GetParameters().Length = args.Length)
        Return m.Invoke(If(TypeOf target Is Type, Nothing, target), args)
    End Function

End Class
