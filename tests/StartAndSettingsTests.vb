Imports System.IO
Imports Newtonsoft.Json

<TestFixture, Order(1)>
Public Class StartAndSettingsTests

    <Test>
    Public Sub UnconfiguredStartOpensTheSettingsViewWithExitAndDebugInTheTrayMenu()
        ' With clean settings no server address is saved, which is why the connection state
        ' checked below is ClientNotConfigured.
        ProgramHost.UseCleanSettings()
        ProgramHost.Reinitialize()

        Dim tray = ProgramHost.WaitForTrayContext("settings")
        ' The predicate that always returns True takes the first SetTrayContextData call, whatever
        ' it carries.
        Dim state = JsonConvert.DeserializeObject(Of TrayContextState)(ProgramHost.WaitForPageCall(tray.web, "SetTrayContextData", Function(s) True))
        Assert.AreEqual(CInt(TrayContextState.ConStates.ClientNotConfigured), state.ConnectionState)

        Dim menu = ProgramHost.NotifyIcon.ContextMenuStrip.Items.Cast(Of ToolStripItem).Select(Function(i) i.Text).ToArray()
        ' AreEquivalent ignores order but requires exactly these two items, so any other tray menu
        ' entry fails the test.
        CollectionAssert.AreEquivalent({"Debug", "Exit"}, menu)
    End Sub

    <Test>
    Public Sub SavedSettingsAreStoredEncryptedAndReadBack()
        ProgramHost.UseCleanSettings()
        With ApplicationSettings.Current
            .WebApi_Url = "http://127.0.0.1:1"
            ' U+1F600 lies outside the Basic Multilingual Plane and is two UTF-16 chars, so the
            ' save and read must keep surrogate pairs intact.
            .WebApi_User = "anna " & Char.ConvertFromUtf32(&H1F600)
            .WebApi_Password = "geheim-123"
            .WebApi_RefreshToken = "refresh-456"
            .Save()
        End With

        Dim xml = File.ReadAllText(ApplicationSettings.SettingsFilePath)
        ' The plain password and token must not appear anywhere in the settings file's text.
        StringAssert.DoesNotContain("geheim-123", xml)
        StringAssert.DoesNotContain("refresh-456", xml)

        ' Dropping the cached settings makes the next Current read the file back, so the asserts
        ' test decryption rather than the in-memory object.
        ProgramHost.ForgetCachedSettings()
        Assert.AreEqual("geheim-123", ApplicationSettings.Current.WebApi_Password)
        Assert.AreEqual("refresh-456", ApplicationSettings.Current.WebApi_RefreshToken)
        Assert.AreEqual("anna " & Char.ConvertFromUtf32(&H1F600), ApplicationSettings.Current.WebApi_User)
    End Sub

End Class
