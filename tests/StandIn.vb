Imports System.IO
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports Newtonsoft.Json.Linq

''' <summary>
''' The stand-in WebApi server: the ones .ci/run starts (their addresses in STANDIN_URL,
''' STANDIN_GEN1_URL, STANDIN_SAML_URL), or one a test starts and stops itself.
''' </summary>
Public Class StandIn
    Implements IDisposable

    ''' <summary>
    ''' Each address comes from its environment variable when that is set, and otherwise falls back
    ''' to a fixed loopback port.
    ''' </summary>
    Public Shared ReadOnly Property Url As String = If(Environment.GetEnvironmentVariable("STANDIN_URL"), "http://127.0.0.1:5071")
    Public Shared ReadOnly Property Gen1Url As String = If(Environment.GetEnvironmentVariable("STANDIN_GEN1_URL"), "http://127.0.0.1:5072")
    Public Shared ReadOnly Property SamlUrl As String = If(Environment.GetEnvironmentVariable("STANDIN_SAML_URL"), "http://127.0.0.1:5073")

    ''' <summary>
    ''' One shared client serves every static call and every instance's readiness check.
    ''' </summary>
    Private Shared ReadOnly Client As New HttpClient()

    Public Shared Function State(Optional serverUrl As String = Nothing) As JObject
        Return JObject.Parse(Client.GetStringAsync(If(serverUrl, Url) & "/standin/state").Result)
    End Function

    Public Shared Function Commands(Optional serverUrl As String = Nothing) As String()
        Return State(serverUrl)("Commands").ToObject(Of String())()
    End Function

    ''' <summary>
    ''' The command goes out as a UTF-8 text body. EnsureSuccessStatusCode throws on a non-success
    ''' reply, which fails the calling test.
    ''' </summary>
    Public Shared Sub Execute(command As String, Optional serverUrl As String = Nothing)
        Client.PostAsync(If(serverUrl, Url) & "/standin/execute", New StringContent(command, Encoding.UTF8)).Result.EnsureSuccessStatusCode()
    End Sub

    Public Shared Function Totp(user As String) As String
        ' The reply is a JSON string, so it is parsed as a token and turned into plain text.
        Return JToken.Parse(Client.GetStringAsync(Url & "/standin/totp?user=" & user).Result).ToObject(Of String)()
    End Function

    ' A server of the test's own, on a free port.
    Private _process As Process
    Public ReadOnly Property OwnUrl As String

    Public Sub New(ParamArray args As String())
        Dim listener As New Sockets.TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        OwnUrl = "http://127.0.0.1:" & CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Start(args)
    End Sub

    Private _args As String()

    Public Sub Start(Optional args As String() = Nothing)
        ' _args is kept, so a later Start() with no arguments restarts the server with the same
        ' arguments as before.
        If args IsNot Nothing Then _args = args
        ' The path climbs four folders up from the test output to the stub server's build output.
        Dim dll = Path.GetFullPath(Path.Combine(TestContext.CurrentContext.TestDirectory, "..", "..", "..", "..", "stubs", "WebApiServer", "bin", "Debug", "net10.0", "WebApiServer.dll"))
        _process = Process.Start(New ProcessStartInfo("dotnet", $"""{dll}"" --urls {OwnUrl} {String.Join(" ", _args)}") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Connection errors while the server is still starting count as "not ready yet", for up to
        ' 60.
        ProgramHost.WaitFor(Function()
                                Try
                                    Return Client.GetAsync(OwnUrl & "/standin/state").Result.IsSuccessStatusCode
                                Catch ex As Exception
                                    Return False
                                End Try
                            End Function, "the stand-in server at " & OwnUrl, 60)
    End Sub

    Public Sub [Stop]()
        ' Only a started, still-running process is killed. Waiting for its exit frees OwnUrl's
        ' port before any following Start.
        If _process IsNot Nothing AndAlso Not _process.HasExited Then
            _process.Kill()
            _process.WaitForExit()
        End If
    End Sub

    ''' <summary>
    ''' Disposing stops the server, so a Using block ends it even when the test fails.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        [Stop]()
    End Sub

End Class
