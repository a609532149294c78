Imports System.Net.Http

''' <summary>
''' Runs last: Exit ends the program that the other tests share.
''' </summary>
<TestFixture, Order(99)>
Public Class ExitTests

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
