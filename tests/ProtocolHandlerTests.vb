Imports System.IO
Imports System.IO.Pipes
Imports System.Net.Http

''' <summary>
''' NUnit runs fixtures with a lower Order first, so this one runs after StartAndSettingsTests
''' (Order 1) and before TrayViewTests (Order 4).
''' </summary>
<TestFixture, Order(3)>
Public Class ProtocolHandlerTests

    <Test>
    Public Sub ACommandOnTheCommandLineIsForwardedOnceConnected()
        ConnectionTests.SaveAndConnect(StandIn.Url, "anna", "anna-pw")

        ProgramHost.Reinitialize({"/min", "easyjob:OpenProject?id=5"})
        ProgramHost.WaitFor(Function() StandIn.Commands().Contains("easyjob:OpenProject?id=5"), "the forwarded command")
    End Sub

    <Test>
    Public Sub AClientThatClosesAtOnceLeavesThePipeToTheNext()
        ConnectionTests.SaveAndConnect(StandIn.Url, "anna", "anna-pw")
        Dim forwarded = StandIn.Commands().Count(Function(c) c = "easyjob:OpenAddress?id=4")
        ' This client connects and is disposed without writing anything. The next client still has
        ' to be served, so the program's pipe server must move past this empty connection.
        Using closedAtOnce As New NamedPipeClientStream("rentelin.easyjob.remoteapp")
            closedAtOnce.Connect(5000)
        End Using

        Using client As New NamedPipeClientStream("rentelin.easyjob.remoteapp")
            client.Connect(5000)
            Using writer As New StreamWriter(client)
                ' The message is one line: a prefix, a pipe sign, then the command. Disposing the
                ' writer flushes the line and also closes the pipe stream.
                writer.WriteLine("ejcmd|easyjob:OpenAddress?id=4")
            End Using
        End Using
        ProgramHost.WaitFor(Function() StandIn.Commands().Count(Function(c) c = "easyjob:OpenAddress?id=4") > forwarded, "the command after the closed client")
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
            ' Both instances get this same temp folder, so the second one finds the first one's
            ' pipe.
            Dim tempFolder = Path.Combine(settingsFolder, "tmp")
            Directory.CreateDirectory(tempFolder)
            Dim start = Function(args As String)
                            ' started as the README says: the runtime named after the exe
                            Dim exe = GetType(MainApplication).Assembly.Location
                            ' ChangeExtension with Nothing drops the extension, so "…/App.exe"
                            ' becomes "…/App". The exe path is quoted so a path with spaces stays
                            ' one argument.
                            Dim psi As New ProcessStartInfo(Path.ChangeExtension(exe, Nothing), $"""{exe}"" {args}") With {.UseShellExecute = False}
                            psi.EnvironmentVariables("XDG_CONFIG_HOME") = settingsFolder
                            ' The lambda reads the captured tempFolder variable each time it is
                            ' called, not once when it is created.
                            psi.EnvironmentVariables("TMPDIR") = tempFolder
                            ' Mono writes the program's trace (its log lines, also those before the log file is set up) here.
                            psi.EnvironmentVariables("MONO_TRACE_LISTENER") = Path.Combine(tempFolder, "trace.txt")
                            Return Process.Start(psi)
                        End Function

            Using first = start("")
                Try
                    ' The first instance must be connected before the second starts, so the second
                    ' has a running instance to hand over to.
                    ProgramHost.WaitFor(Function() CInt(StandIn.State(server.OwnUrl)("Connections")) > 0, "the first instance's connection", 60)

                    Using second = start("easyjob:OpenJob?id=9")
                        ' A second start that hands its command over ends; one that stayed running
                        ' would fail this 30-second wait.
                        Assert.IsTrue(second.WaitForExit(30000), "the second instance did not end")
                    End Using
                    ProgramHost.WaitFor(Function() StandIn.Commands(server.OwnUrl).Contains("easyjob:OpenJob?id=9"), "the handed-over command")

                    ' A start whose temp folder holds no pipe of a running instance stops waiting for one.
                    tempFolder = Path.Combine(settingsFolder, "tmp-unserved")
                    Directory.CreateDirectory(tempFolder)
                    Using third = start("easyjob:OpenJob?id=10")
                        Try
                            ' File.Exists comes first because ReadAllText throws while the trace
                            ' file has not yet been written.
                            ProgramHost.WaitFor(Function() File.Exists(Path.Combine(tempFolder, "trace.txt")) AndAlso File.ReadAllText(Path.Combine(tempFolder, "trace.txt")).Contains("TimeoutException"), "the pipe's time-out", 30)
                        Finally
                            ' The third process may still be running after logging the time-out,
                            ' so it is killed whatever the wait did.
                            third.Kill()
                        End Try
                    End Using
                Finally
                    ' Disposing a Process object does not end the process, so the first instance
                    ' is killed explicitly, even when an assertion failed.
                    first.Kill()
                End Try
            End Using
        End Using
    End Sub

End Class
