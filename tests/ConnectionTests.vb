Imports System.IO
Imports System.Net.Http
Imports Microsoft.Win32
Imports Newtonsoft.Json

''' <summary>
''' Order(2) runs this fixture before CommandTests (Order(5)) and ExitTests (Order(99)). Their
''' helpers reuse SaveAndConnect from here.
''' </summary>
<TestFixture, Order(2)>
Public Class ConnectionTests

    ''' <summary>
    ''' Starts unconfigured, so the tray window opens in its settings view, and acts as its page.
    ''' </summary>
    Friend Shared Sub OpenSettingsView()
        ProgramHost.UseCleanSettings()
        ' Reinitialize records the current tray window before restarting. WaitForTrayContext then
        ' accepts only a newly opened one.
        ProgramHost.Reinitialize()
        ProgramHost.WaitForTrayContext("settings")
    End Sub

    ''' <summary>
    ''' The call goes through the "external" host object and runs on the tray window's thread, as a
    ''' call from the page would.
    ''' </summary>
    Friend Shared Sub Page(pageCall As Action(Of webHostObject))
        Dim tray = ProgramHost.TrayContext
        ProgramHost.CallPage(tray, tray.web, pageCall)
    End Sub

    Friend Shared Sub SaveAndConnect(url As String, user As String, password As String)
        OpenSettingsView()
        ' The empty string is the two-factor code. The fifth argument is True in the two-factor
        ' test, which then checks the startup task.
        Page(Sub(p) p.SaveSettings(url, user, password, "", False, False))
        ProgramHost.WaitForConnected(url)
    End Sub

    Private Shared Function WaitForGuiError(condition As Func(Of TrayContextGuiError, Boolean)) As TrayContextGuiError
        ' Only the last SetContextGuiError call is seen, and its JSON is deserialized on every
        ' poll. An earlier error that has already been replaced cannot satisfy the condition.
        Dim json = ProgramHost.WaitForPageCall(ProgramHost.TrayContext.web, "SetContextGuiError", Function(s) condition(JsonConvert.DeserializeObject(Of TrayContextGuiError)(s)))
        Return JsonConvert.DeserializeObject(Of TrayContextGuiError)(json)
    End Function

    <Test>
    Public Sub SavingSettingsChecksTheLoginStoresItEncryptedAndConnects()
        SaveAndConnect(StandIn.Url, "anna", "anna-pw")

        Dim xml = File.ReadAllText(ApplicationSettings.SettingsFilePath)
        StringAssert.Contains("<WebApi_Url>" & StandIn.Url & "</WebApi_Url>", xml)
        StringAssert.Contains("<WebApi_User>anna</WebApi_User>", xml)
        ' The plain-text password must not appear anywhere in the saved XML.
        StringAssert.DoesNotContain("anna-pw", xml)
        StringAssert.Contains("<Language>1</Language>", xml)
        ' The cache is dropped so the password below is read back from the file, which shows it
        ' survives the round trip.
        ProgramHost.ForgetCachedSettings()
        Assert.AreEqual("anna-pw", ApplicationSettings.Current.WebApi_Password)
        Assert.IsNotEmpty(ApplicationSettings.Current.WebApi_RefreshToken)
    End Sub

    <Test>
    Public Sub AWrongPasswordIsShownAndNothingIsSaved()
        OpenSettingsView()
        Page(Sub(p) p.SaveSettings(StandIn.Url, "anna", "wrong", "", False, False))

        Dim shown = WaitForGuiError(Function(e) Not String.IsNullOrEmpty(e.Message))
        Assert.AreEqual("The user name or password is incorrect.", shown.Message)
        Assert.IsFalse(shown.TOTPTokenRequested)
        ' A refused login must not create the settings file at all.
        Assert.IsFalse(File.Exists(ApplicationSettings.SettingsFilePath))
    End Sub

    <Test>
    Public Sub ATwoFactorUserIsAskedForTheCodeAndSavesWithIt()
        OpenSettingsView()
        Page(Sub(p) p.SaveSettings(StandIn.Url, "tom", "tom-pw", "", True, False))
        ' The first save has no code, so the server asks for one and the GUI error carries
        ' TOTPTokenRequested.
        Assert.IsTrue(WaitForGuiError(Function(e) e.TOTPTokenRequested).TOTPTokenRequested)

        ' StandIn.Totp provides the current code for tom's account.
        Dim code = StandIn.Totp("tom")
        Page(Sub(p) p.SaveSettings(StandIn.Url, "tom", "tom-pw", code, True, False))
        ' tom's language is German; autostart went through the startup task
        ProgramHost.WaitForConnected(StandIn.Url, "Verbunden mit '{0}'")
        Assert.IsTrue(Functions.GetStartupTaskStatus(Nothing))
    End Sub

    <Test>
    Public Sub CheckingTheServerConnectionShowsItsSettingsOrTheError()
        OpenSettingsView()
        Page(Sub(p) p.CheckServerConnection(StandIn.Url, False))
        ' The condition accepts any SetConnectionTestData call, and the JSON must hold GenVersion
        ' 2.
        Dim settings = ProgramHost.WaitForPageCall(ProgramHost.TrayContext.web, "SetConnectionTestData", Function(s) True)
        Assert.AreEqual(2, JsonConvert.DeserializeObject(Of ejWebApiHttp.GlobalWebSettings)(settings).GenVersion)

        ' Nothing is expected to listen on port 1 of the loopback address. Only a non-empty
        ' message is required, not specific wording.
        Page(Sub(p) p.CheckServerConnection("http://127.0.0.1:1", False))
        Assert.IsNotEmpty(WaitForGuiError(Function(e) Not String.IsNullOrEmpty(e.Message)).Message)
    End Sub

    <Test>
    Public Sub AStartWithSavedSettingsConnectsWithTheRefreshTokenAndHandlesServerCommands()
        SaveAndConnect(StandIn.Url, "anna", "anna-pw")

        ' the stored password no longer works: the refresh token signs in
        ApplicationSettings.Current.WebApi_Password = "changed-since"
        ApplicationSettings.Current.Save()
        ProgramHost.ForgetCachedSettings()
        ProgramHost.Reinitialize()
        ProgramHost.WaitForConnected(StandIn.Url)

        Dim opened As String = Nothing
        AddHandler ProgramHost.Hub.OnOpenUrl, Sub(url) opened = url
        StandIn.Execute("app:openurl?url=" & Uri.EscapeDataString("https://example.invalid/x?a=1"))
        ' The command reaching OnOpenUrl proves the reconnected hub still receives server
        ' commands.
        ProgramHost.WaitFor(Function() opened IsNot Nothing, "executeCommand to reach HandleCommand")
        Assert.AreEqual("https://example.invalid/x?a=1", opened)
    End Sub

    <Test>
    Public Sub TheKeepaliveTimerPostsKeepAlive()
        SaveAndConnect(StandIn.Url, "anna", "anna-pw")
        ' The count is taken before shortening the timer, so only new keepalives raise it.
        Dim before = StandIn.State()("KeepAlives").Count()

        ' Reflection shortens the private timer to 100 ms, so a keepalive arrives well within
        ' WaitFor's 20 s.
        DirectCast(ProgramHost.GetMember(ProgramHost.Hub, "_timerKeepalive"), Timers.Timer).Interval = 100
        ProgramHost.WaitFor(Function() StandIn.State()("KeepAlives").Count() > before, "a keepalive at the server")
    End Sub

    <Test>
    Public Sub WhenTheServerGoesAwayTheProgramKeepsRunningAndReconnectsOnceItIsBack()
        ' A private StandIn instance is used, so stopping it leaves the shared server at
        ' StandIn.Url running for later tests.
        Using server As New StandIn()
            SaveAndConnect(server.OwnUrl, "anna", "anna-pw")
            ' the connection passes its close on as Closed, with the exception as Error
            Dim connection = DirectCast(ProgramHost.GetMember(ProgramHost.Hub, "_hubConnection"), IWebApiHubConnection)
            Dim closed = False, closeError As Exception = Nothing
            AddHandler connection.Closed, Sub() closed = True
            AddHandler connection.Error, Sub(ex) closeError = ex

            server.Stop()
            ' This wait allows 40 s instead of the default 20 s.
            ProgramHost.WaitFor(Function() ProgramHost.NotifyIcon.Text.StartsWith("Not connected. No connection with"), "the disconnected state", 40)
            ProgramHost.WaitFor(Function() closed AndAlso closeError IsNot Nothing, "Closed and Error")
            ' the tray icon changes while the program retries; its UI thread keeps running
            Threading.Thread.Sleep(20000)
            ' After 20 s of failed retries the program's UI thread must still be alive.
            Assert.IsTrue(ProgramHost.IsRunning, "the program's UI thread ended")
            server.Start()
            ProgramHost.WaitForConnected(server.OwnUrl)
        End Using
    End Sub

    <Test>
    Public Sub PauseDisconnectsWithoutReconnectingUntilTheSessionIsUnlocked()
        SaveAndConnect(StandIn.Url, "anna", "anna-pw")

        StandIn.Execute("app:pauseapplication")
        ProgramHost.WaitFor(Function() Not ProgramHost.Hub.IsConnected, "the pause")
        ' Ten seconds with no reconnect shows that the pause holds.
        Threading.Thread.Sleep(10000)
        Assert.IsFalse(ProgramHost.Hub.IsConnected, "reconnected despite the pause")

        ' OnSessionSwitch is called by reflection with a Nothing sender and SessionUnlock, which
        ' is what ends the pause.
        ProgramHost.Invoke(ProgramHost.Context, "OnSessionSwitch", Nothing, New SessionSwitchEventArgs(SessionSwitchReason.SessionUnlock))
        ProgramHost.WaitForConnected(StandIn.Url)
    End Sub

    <Test>
    Public Sub AHubThatFailsToStartIsNotConnectedAndDropsCalls()
        ' This hub is built directly, outside the program. Using disposes it at the end.
        Using wp As New ejWebApiRemoteHub(StandIn.Url, "anna", "anna-pw", False)
            ' the token the hub starts with is revoked at the server, which refuses the hub then
            Assert.IsTrue(wp.LogoutAsync().Result)
            Assert.IsFalse(wp.ConnectToHub("remoteAppHub", False).Result.Success)
            Assert.IsFalse(wp.IsConnected)
            ' The call to a hub that is not connected must finish within 5 s instead of hanging.
            Assert.IsTrue(wp.InvokeFunction("keepAlive").Wait(5000))
        End Using
    End Sub

    <Test>
    Public Sub ARefusedCallKeepsTheServersStatusAsItsError()
        Dim api As New ejWebApiHttp(StandIn.Url, "anna", "anna-pw", False)
        Assert.IsNotEmpty(api.AccessToken)
        Assert.IsNotNull(api.GetUserWebSettingsAsync().Result)
        Assert.IsTrue(api.LogoutAsync().Result)

        ' After logout the same call returns Nothing, and LastReadableError keeps the server's
        ' status "401 Unauthorized".
        Assert.IsNull(api.GetUserWebSettingsAsync().Result)
        Assert.AreEqual("401 Unauthorized", api.LastReadableError)
    End Sub

    <Test>
    Public Sub SamlSignInStoresTheUrlWithoutCredentialsAndConnects()
        OpenSettingsView()
        ' SAML sign-in saves with an empty user and password, which the asserts below expect to be
        ' stored as empty strings.
        Page(Sub(p) p.SaveSettings(StandIn.SamlUrl, "", "", "", False, False))

        ProgramHost.WaitForConnected(StandIn.SamlUrl)
        ProgramHost.ForgetCachedSettings()
        Assert.IsTrue(ApplicationSettings.Current.WebApi_UseSAML)
        Assert.AreEqual(StandIn.SamlUrl, ApplicationSettings.Current.WebApi_Url)
        Assert.AreEqual("", ApplicationSettings.Current.WebApi_User)
        Assert.AreEqual("", ApplicationSettings.Current.WebApi_Password)
    End Sub

    <Test>
    Public Sub ARefusedSamlSignInIsShown()
        ' This private server is started with SAML enabled and every sign-in refused.
        Using server As New StandIn("--SAMLAuthEnabled", "true", "--SamlRefused", "true")
            OpenSettingsView()
            Page(Sub(p) p.SaveSettings(server.OwnUrl, "", "", "", False, False))

            Assert.AreEqual("Sign-in was refused.", WaitForGuiError(Function(e) Not String.IsNullOrEmpty(e.Message)).Message)
        End Using
    End Sub

End Class
