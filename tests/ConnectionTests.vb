Imports System.IO
Imports Newtonsoft.Json

<TestFixture>
Public Class ConnectionTests

    Private Shared Function OpenSettingsView() As webHostObject
        ProgramHost.UseCleanSettings()
        ProgramHost.Reinitialize()
        Return ProgramHost.HostObject(ProgramHost.WaitForTrayContext("settings").web)
    End Function

    Private Shared Function WaitForGuiError(condition As Func(Of TrayContextGuiError, Boolean)) As TrayContextGuiError
        Dim json = ProgramHost.WaitForPageCall(ProgramHost.TrayContext.web, "SetContextGuiError", Function(s) condition(JsonConvert.DeserializeObject(Of TrayContextGuiError)(s)))
        Return JsonConvert.DeserializeObject(Of TrayContextGuiError)(json)
    End Function

    <Test>
    Public Sub SavingSettingsChecksTheLoginStoresItEncryptedAndConnects()
        Dim page = OpenSettingsView()
        page.SaveSettings(StandIn.Url, "anna", "anna-pw", "", False, False)

        ProgramHost.WaitForConnected(StandIn.Url)
        Dim xml = File.ReadAllText(ApplicationSettings.SettingsFilePath)
        StringAssert.Contains("<WebApi_Url>" & StandIn.Url & "</WebApi_Url>", xml)
        StringAssert.Contains("<WebApi_User>anna</WebApi_User>", xml)
        StringAssert.DoesNotContain("anna-pw", xml)
        StringAssert.Contains("<Language>1</Language>", xml)
        ProgramHost.ForgetCachedSettings()
        Assert.AreEqual("anna-pw", ApplicationSettings.Current.WebApi_Password)
        Assert.IsNotEmpty(ApplicationSettings.Current.WebApi_RefreshToken)
    End Sub

    <Test>
    Public Sub AWrongPasswordIsShownAndNothingIsSaved()
        Dim page = OpenSettingsView()
        page.SaveSettings(StandIn.Url, "anna", "wrong", "", False, False)

        Dim shown = WaitForGuiError(Function(e) Not String.IsNullOrEmpty(e.Message))
        Assert.AreEqual("The user name or password is incorrect.", shown.Message)
        Assert.IsFalse(shown.TOTPTokenRequested)
        Assert.IsFalse(File.Exists(ApplicationSettings.SettingsFilePath))
    End Sub

    <Test>
    Public Sub ATwoFactorUserIsAskedForTheCodeAndSavesWithIt()
        Dim page = OpenSettingsView()
        page.SaveSettings(StandIn.Url, "tom", "tom-pw", "", False, False)
        Assert.IsTrue(WaitForGuiError(Function(e) e.TOTPTokenRequested).TOTPTokenRequested)

        page.SaveSettings(StandIn.Url, "tom", "tom-pw", StandIn.Totp("tom"), False, False)
        ' tom's language is German
        ProgramHost.WaitForConnected(StandIn.Url, "Verbunden mit '{0}'")
    End Sub

    <Test>
    Public Sub CheckingTheServerConnectionShowsItsSettingsOrTheError()
        Dim page = OpenSettingsView()
        page.CheckServerConnection(StandIn.Url, False)
        Dim settings = ProgramHost.WaitForPageCall(ProgramHost.TrayContext.web, "SetConnectionTestData", Function(s) True)
        Assert.AreEqual(2, JsonConvert.DeserializeObject(Of ejWebApiHttp.GlobalWebSettings)(settings).GenVersion)

        page.CheckServerConnection("http://127.0.0.1:1", False)
        Assert.IsNotEmpty(WaitForGuiError(Function(e) Not String.IsNullOrEmpty(e.Message)).Message)
    End Sub

    <Test>
    Public Sub AStartWithSavedSettingsConnectsWithTheRefreshTokenAndHandlesServerCommands()
        Dim page = OpenSettingsView()
        page.SaveSettings(StandIn.Url, "anna", "anna-pw", "", False, False)
        ProgramHost.WaitForConnected(StandIn.Url)

        ' the stored password no longer works: the refresh token signs in
        ApplicationSettings.Current.WebApi_Password = "changed-since"
        ApplicationSettings.Current.Save()
        ProgramHost.ForgetCachedSettings()
        ProgramHost.Reinitialize()
        ProgramHost.WaitForConnected(StandIn.Url)

        Dim opened As String = Nothing
        AddHandler ProgramHost.Hub.OnOpenUrl, Sub(url) opened = url
        StandIn.Execute("app:openurl?url=" & Uri.EscapeDataString("https://example.invalid/x?a=1"))
        ProgramHost.WaitFor(Function() opened IsNot Nothing, "executeCommand to reach HandleCommand")
        Assert.AreEqual("https://example.invalid/x?a=1", opened)
    End Sub

End Class
