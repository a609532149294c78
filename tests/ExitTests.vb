Imports System.IO
Imports System.IO.Pipes
Imports System.Net.Http

''' <summary>
''' Runs last: Exit ends the program that the other tests share.
''' </summary>
<TestFixture, Order(99)>
Public Class ExitTests

    <Test>
    Public Sub ExitLogsOutReleasesTheHubAndThePipeAndEndsTheProgram()
        ConnectionTests.SaveAndConnect(StandIn.Url, "anna", "anna-pw")
        Dim hub = ProgramHost.Hub
        Dim token = CStr(ProgramHost.GetMember(hub, "_accessToken"))

        ProgramHost.ExitProgram()
        ProgramHost.WaitFor(Function() CBool(ProgramHost.GetMember(hub, "_disposed")), "the hub's release")
        ProgramHost.WaitFor(Function()
                                Try
                                    Using New NamedPipeServerStream("rentelin.easyjob.remoteapp")
                                    End Using
                                    Return True
                                Catch ex As IOException
                                    Return False
                                End Try
                            End Function, "the pipe name to be free for a new start")

        Using client As New HttpClient()
            client.DefaultRequestHeaders.Authorization = New Headers.AuthenticationHeaderValue("Bearer", token)
            ProgramHost.WaitFor(Function() client.GetAsync(StandIn.Url & "/api.json/Common/GetWebSettings").Result.StatusCode = Net.HttpStatusCode.Unauthorized, "the logout")
        End Using
    End Sub

End Class
