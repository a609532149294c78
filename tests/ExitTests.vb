Imports System.Net.Http

''' <summary>
''' Runs last: Exit ends the program that the other tests share.
''' </summary>
<TestFixture, Order(99)>
Public Class ExitTests

    ' Exit waits for this logout on a pool thread; the program runs once per test run, so the one Exit is
    ' the next case's. Over Server-Sent Events the hub's stop sends a request of its own, for which the
    ' token (cleared by the disconnect) is asked for anew.
    <Test, Order(1)>
    Public Sub ExitsLogoutEndsWhenTheHubRunsOverServerSentEvents()
        Using server As New StandIn("--ServerSentEventsOnly", "true")
            ConnectionTests.SaveAndConnect(server.OwnUrl, "anna", "anna-pw")
            Dim hub = ProgramHost.Hub

            Assert.IsTrue(Task.Run(Function() hub.LogOut()).Wait(TimeSpan.FromSeconds(20)), "the logout did not end")
        End Using
    End Sub

    <Test>
    Public Sub ExitLogsOutAndEndsTheProgram()
        ConnectionTests.SaveAndConnect(StandIn.Url, "anna", "anna-pw")
        Dim token = CStr(ProgramHost.GetMember(ProgramHost.Hub, "_accessToken"))

        ProgramHost.ExitProgram()

        Using client As New HttpClient()
            client.DefaultRequestHeaders.Authorization = New Headers.AuthenticationHeaderValue("Bearer", token)
            ProgramHost.WaitFor(Function() client.GetAsync(StandIn.Url & "/api.json/Common/GetWebSettings").Result.StatusCode = Net.HttpStatusCode.Unauthorized, "the logout")
        End Using
    End Sub

End Class
