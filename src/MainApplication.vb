Imports System.IO
Imports System.IO.Pipes
Imports System.Reflection
Imports System.Windows.Forms

Public Class MainApplication

    <STAThread()>
    Public Shared Sub Main(args() As String)

        ' try to find other instances of the same exe file started by the current user, in this session
        Dim progList As Process() = Process.GetProcessesByName(Path.GetFileNameWithoutExtension(Assembly.GetEntryAssembly().Location)).
            Where(Function(p) p.SessionId = Process.GetCurrentProcess().SessionId).ToArray()
        ' The process list includes this process, so a count above one means another copy is
        ' running.
        If progList.Count > 1 Then

            Dim ejcmd As String = Nothing
            If GeteasyjobCommandFromArguments(args, ejcmd) Then
                ' Hands the command to the running instance, which owns the named pipe server, and
                ' quits this one only if the hand-off succeeded.
                If SendPipeMessage("ejcmd|" + ejcmd) Then
                    ' Another instance is running and has received the message. 
                    ' The secondary instance can be closed.
                    Application.Exit()
                    Return
                End If
            End If

            Dim msg As String = GetLngText("{0} - Mehrere Programminstanzen", "{0} - Multiple RSE instances")

            If MessageBox.Show(
                String.Format(GetLngText("Der {1} wird bereits auf dem Computer ausgeführt. {0}{0}Sollen die anderen Programminstanzen beendet werden?", "The {1} is already running on this computer. {0}{0}Should the other instances be closed?"), ControlChars.CrLf, "easyjob Remote Session Enhancer"),
                String.Format(msg, "easyjob Remote Session Enhancer"),
                MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then

                Dim currentProcessId As Integer = Process.GetCurrentProcess().Id
                ' This instance keeps running and starts normally after the others are killed.
                For Each p As Process In progList
                    If p.Id <> currentProcessId Then
                        p.Kill()
                    End If
                Next
            Else
                Application.Exit()
                Return
            End If
        End If

        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)
        Application.Run(New MainApplicationContext(args))
    End Sub

    Private Shared Function SendPipeMessage(msg As String) As Boolean
        Try
            ' Create a named pipe client stream.
            Using clientStream As NamedPipeClientStream = New NamedPipeClientStream("rentelin.easyjob.remoteapp")
                ' Connect waits up to 5 seconds for the running instance's pipe server to accept,
                ' then throws a TimeoutException.
                clientStream.Connect(5000)

                ' Write the message to the pipe.
                Using writer As New StreamWriter(clientStream)
                    writer.WriteLine(msg)
                End Using

                Return True
            End Using
        Catch exc As Exception
            Logging.WriteEventLog(exc, "Sending pipe message.")
        End Try

        Return False
    End Function

End Class
