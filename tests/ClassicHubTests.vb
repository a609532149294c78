''' <summary>
''' Servers before GenVersion 2 get the classic connection (ejWebApiHubConnection).
''' </summary>
<TestFixture, Order(8)>
Public Class ClassicHubTests

    <Test>
    Public Sub ConnectsReceivesACommandAndDisconnects()
        ConnectionTests.SaveAndConnect(StandIn.Gen1Url, "anna", "anna-pw")
        ' Reads the hub's private connection field so the test proves which connection class was
        ' picked for a Gen1 server, not just that it connected.
        Assert.IsInstanceOf(Of ejWebApiHubConnection)(ProgramHost.GetMember(ProgramHost.Hub, "_hubConnection"))

        Dim opened As String = Nothing
        AddHandler ProgramHost.Hub.OnOpenUrl, Sub(url) opened = url
        StandIn.Execute("app:openurl?url=" & Uri.EscapeDataString("https://example.org/classic"), StandIn.Gen1Url)
        ProgramHost.WaitFor(Function() opened = "https://example.org/classic", "the command over the classic connection")

        ' The count is read just before disconnecting, so the wait looks for exactly one fewer
        ' rather than for a fixed number.
        Dim connections = CInt(StandIn.State(StandIn.Gen1Url)("Connections"))
        ProgramHost.Hub.DisconnectHub(True)
        ProgramHost.WaitFor(Function() CInt(StandIn.State(StandIn.Gen1Url)("Connections")) = connections - 1, "the end of the classic connection")
    End Sub

    <Test>
    Public Sub WhenTheServerGoesAwayTheClassicConnectionIsMadeAgainOnceItIsBack()
        Using server As New StandIn("--GenVersion", "1")
            ConnectionTests.SaveAndConnect(server.OwnUrl, "anna", "anna-pw")

            server.Stop()
            ProgramHost.WaitFor(Function() Not ProgramHost.Hub.IsConnected, "the lost connection", 40)
            server.Start()
            ProgramHost.WaitForConnected(server.OwnUrl)
            Assert.IsInstanceOf(Of ejWebApiHubConnection)(ProgramHost.GetMember(ProgramHost.Hub, "_hubConnection"))
        End Using
    End Sub

    <Test>
    Public Sub TheClassicEndpointRefusesARevokedToken()
        Dim api As New ejWebApiHttp(StandIn.Gen1Url, "anna", "anna-pw", False)
        ' Logging out first revokes the token, so the hub connection built from this api must be
        ' refused; Wait rethrows the failure wrapped in an AggregateException, and its text must
        ' carry the 401 status.
        Assert.IsTrue(api.LogoutAsync().Result)

        Using connection As New ejWebApiHubConnection(api, "remoteAppHub")
            Dim start = connection.Start()
            Assert.Throws(Of AggregateException)(Sub() start.Wait(TimeSpan.FromSeconds(30)))
            StringAssert.Contains("401", start.Exception.ToString())
        End Using
    End Sub

End Class
