Imports System.IO
Imports System.Net.Http

<TestFixture, Order(3)>
Public Class ProtocolHandlerTests

    <Test>
    Public Sub ACommandOnTheCommandLineIsForwardedOnceConnected()
        ConnectionTests.SaveAndConnect(StandIn.Url, "anna", "anna-pw")

        ProgramHost.Reinitialize({"/min", "easyjob:OpenProject?id=5"})
        ProgramHost.WaitFor(Function() StandIn.Commands().Contains("easyjob:OpenProject?id=5"), "the forwarded command")
    End Sub

    <Test>
    Public Sub ASecondStartHandsItsCommandOverThePipeToTheRunningOne()
        Using server As New StandIn()
            ' The two program processes get settings and a temp folder (where the pipe lives) of their own.
            Dim settingsFolder = ProgramHost.UseCleanSettings()
            With ApplicationSettings.Current
                .WebApi_Url = server.OwnUrl
                .WebApi_User = "anna"
                .WebApi_Password = "anna-pw"
                .Save()
            End With
            Dim tempFolder = Path.Combine(settingsFolder, "tmp")
            Directory.CreateDirectory(tempFolder)
            Dim start = Function(args As String)
                            ' started as the README says: the runtime named after the exe
                            Dim exe = GetType(MainApplication).Assembly.Location
                            Dim psi As New ProcessStartInfo(Path.ChangeExtension(exe, Nothing), $"""{exe}"" {args}") With {.UseShellExecute = False}
                            psi.EnvironmentVariables("XDG_CONFIG_HOME") = settingsFolder
                            psi.EnvironmentVariables("TMPDIR") = tempFolder
                            Return Process.Start(psi)
                        End Function

            Using first = start("")
                Try
                    ProgramHost.WaitFor(Function() CInt(StandIn.State(server.OwnUrl)("Connections")) > 0, "the first instance's connection", 60)

                    Using second = start("easyjob:OpenJob?id=9")
                        Assert.IsTrue(second.WaitForExit(30000), "the second instance did not end")
                    End Using
                    ProgramHost.WaitFor(Function() StandIn.Commands(server.OwnUrl).Contains("easyjob:OpenJob?id=9"), "the handed-over command")
                Finally
                    first.Kill()
                End Try
            End Using
        End Using
    End Sub

End Class
