Imports System.IO
Imports System.IO.Pipes
Imports System.Threading

''' <summary>
''' Listens on a local named pipe from construction until Dispose, raising OnForwardCommand for each
''' "ejcmd|command" line.
''' </summary>
Public Class NamedPipeCommandListener
    Implements IDisposable

    Private cancellationTokenSource As New CancellationTokenSource
    Private disposedValue As Boolean

    Public Sub New()
        MyBase.New
        RegisterNamedPipeListener()
    End Sub

    ''' <summary>
    ''' Raised on a thread-pool thread; Windows Forms handlers must marshal to the UI thread.
    ''' </summary>
    Public Event OnForwardCommand(ByVal cmd As String)

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                cancellationTokenSource.Cancel()
            End If
            disposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code. Put cleanup code in "Dispose(disposing As Boolean)" method
        Dispose(disposing:=True)
        GC.SuppressFinalize(Me)
    End Sub

    Private Sub RegisterNamedPipeListener()
        Task.Run(Async Function()
                     Dim pipeServer As NamedPipeServerStream = Nothing
                     Dim reader As StreamReader

                     ' Senders must use this exact pipe name; one server instance serves one
                     ' client at a time.
                     pipeServer = New NamedPipeServerStream("rentelin.easyjob.remoteapp")
                     reader = New StreamReader(pipeServer)
                     ' Dispose closes the pipe, which also ends a wait for a client that does not
                     ' heed the cancellation, and frees the pipe name for a new listener.
                     cancellationTokenSource.Token.Register(Sub() reader.Dispose())

                     Do
                         Try
                             Await pipeServer.WaitForConnectionAsync(cancellationTokenSource.Token).ConfigureAwait(False)

                             If cancellationTokenSource.IsCancellationRequested Then
                                 Continue Do
                             End If

                             ' Only the first line per connection is read; "ejcmd|open|x" forwards
                             ' "open".
                             Dim cmdholder = reader.ReadLine.Split("|")

                             If cmdholder?.Length > 1 Then
                                 If cmdholder(0) = "ejcmd" Then
                                     RaiseEvent OnForwardCommand(cmdholder(1))
                                 End If
                             End If
                         Catch ex As Exception
                         Finally
                             ' A client that has already closed breaks the drain; the next client is
                             ' still accepted.
                             Try
                                 pipeServer.WaitForPipeDrain()
                             Catch ex As Exception
                             End Try

                             ' Disconnecting frees the single instance so the same stream accepts
                             ' the next client.
                             If pipeServer.IsConnected Then
                                 pipeServer.Disconnect()
                             End If
                         End Try
                     Loop Until cancellationTokenSource.IsCancellationRequested
                 End Function).ConfigureAwait(False)
    End Sub

End Class
