Imports Microsoft.AspNetCore.SignalR.Client
Imports System.Net.WebSockets
Imports Microsoft.AspNetCore.Http.Connections.Client
Imports System.Net.Http
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates

Public Class ejWebApiHubCoreConnection
    Implements IWebApiHubConnection
    Private WithEvents webApiConnection As ejWebApiHttp

    Protected WithEvents _hubConnection As HubConnection


    Public ReadOnly Property ConnectionId As String Implements IWebApiHubConnection.ConnectionId
        Get
            Return _hubConnection.ConnectionId
        End Get
    End Property

    Public ReadOnly Property State As SignalRConnectionState Implements IWebApiHubConnection.State
        Get
            Return GetSignalRState(_hubConnection.State)
        End Get
    End Property

    Public Event StateChanged(state As SignalRConnectionState) Implements IWebApiHubConnection.StateChanged
    Public Event Closed() Implements IWebApiHubConnection.Closed
    Public Event ConnectionSlow() Implements IWebApiHubConnection.ConnectionSlow
    Public Event [Error](exp As Exception) Implements IWebApiHubConnection.[Error]
    Public Event Reconnecting() Implements IWebApiHubConnection.Reconnecting
    Public Event Reconnected() Implements IWebApiHubConnection.Reconnected
    Public Sub New(webApiConnection As ejWebApiHttp, hubname As String)
        Me.webApiConnection = webApiConnection
        Dim webApiUrl = webApiConnection.WebApiUrl & "/signalr/" & hubname

        _hubConnection = New HubConnectionBuilder().WithUrl(webApiUrl, Sub(s)
                                                                           s.AccessTokenProvider = Async Function()
                                                                                                       Return Await Me.webApiConnection.GetValidAccessToken()
                                                                                                   End Function

                                                                           If webApiConnection.IgnoreSSLCertErr Then
                                                                               s.HttpMessageHandlerFactory =
                                                                                    Function(handler)
                                                                                        Dim httpClientHandler As HttpClientHandler = TryCast(handler, HttpClientHandler)
                                                                                        If httpClientHandler IsNot Nothing Then
                                                                                            ' Bypass SSL certificate validation
                                                                                            httpClientHandler.ServerCertificateCustomValidationCallback =
                                                               Function(request As HttpRequestMessage,
                                                                   cert As X509Certificate2,
                                                                   chain As X509Chain,
                                                                   errors As SslPolicyErrors)

                                                                   Return True
                                                               End Function
                                                                                        End If
                                                                                        Return handler
                                                                                    End Function
                                                                               ' net48's ClientWebSocketOptions has no certificate callback: its sockets ask ServicePointManager.
                                                                               s.WebSocketConfiguration = Sub(ws)
                                                                                                              Net.ServicePointManager.ServerCertificateValidationCallback =
                                                             Function(sender, cert, chain, errors)
                                                                 Return True
                                                             End Function
                                                                                                          End Sub
                                                                           End If
                                                                       End Sub).Build
        _hubConnection.ServerTimeout = TimeSpan.FromSeconds(60)

    End Sub

    Public Sub [On](Of T1)(funcName As String, callback As Action(Of T1)) Implements IWebApiHubConnection.[On]
        _hubConnection.On(funcName, callback)
    End Sub

    Public Sub [On](Of T1, T2)(funcName As String, callback As Action(Of T1, T2)) Implements IWebApiHubConnection.[On]
        _hubConnection.On(funcName, callback)
    End Sub

    Private Sub TriggerStateChange(state As HubConnectionState)
        RaiseEvent StateChanged(GetSignalRState(state))
    End Sub


    ' Each passes the connection's event on after the state change, a close with its exception as Error.
    Private Function _hubConnection_Closed(arg As Exception) As Task Handles _hubConnection.Closed
        TriggerStateChange(_hubConnection.State)
        RaiseEvent Closed()
        If arg IsNot Nothing Then RaiseEvent [Error](arg)
        Return Task.FromResult(0)
    End Function
    Private Function _hubConnection_Reconnected(arg As String) As Task Handles _hubConnection.Reconnected
        TriggerStateChange(_hubConnection.State)
        RaiseEvent Reconnected()
        Return Task.FromResult(0)
    End Function
    Private Function _hubConnection_Reconnecting(arg As Exception) As Task Handles _hubConnection.Reconnecting
        TriggerStateChange(_hubConnection.State)
        RaiseEvent Reconnecting()
        Return Task.FromResult(0)
    End Function

    Private Function GetSignalRState(state As HubConnectionState) As SignalRConnectionState
        Select Case state
            Case HubConnectionState.Connected
                Return SignalRConnectionState.Connected
            Case HubConnectionState.Connecting
                Return SignalRConnectionState.Connecting
            Case HubConnectionState.Reconnecting
                Return SignalRConnectionState.Reconnecting
            Case Else
                Return SignalRConnectionState.Disconnected
        End Select
    End Function


#Region "IDisposable Support"
    Private disposedValue As Boolean ' Dient zur Erkennung redundanter Aufrufe

    ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ändern Sie diesen Code nicht. Fügen Sie oben in Dispose(disposing As Boolean) Bereinigungscode ein.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If Me._hubConnection IsNot Nothing Then

                    Task.Run(Async Function()
                                 Await _hubConnection.DisposeAsync
                             End Function).Wait()

                    Me._hubConnection = Nothing
                End If

            End If

            Me.disposedValue = True
        End If
    End Sub

    Public Async Function Start() As Task Implements IWebApiHubConnection.Start
        Await _hubConnection.StartAsync()
        TriggerStateChange(_hubConnection.State)
    End Function

    Public Async Function Invoke(method As String, ParamArray args() As Object) As Task Implements IWebApiHubConnection.Invoke

        If args Is Nothing OrElse args.Length.Equals(0) Then
            Await _hubConnection.InvokeAsync(method)
            Return
        End If

        If args.Length.Equals(1) Then
            Await _hubConnection.InvokeAsync(method, args(0))
            Return
        End If

        If args.Length.Equals(2) Then
            Await _hubConnection.InvokeAsync(method, args(0), args(1))
            Return
        End If

        If args.Length.Equals(3) Then
            Await _hubConnection.InvokeAsync(method, args(0), args(1), args(2))
            Return
        End If

        If args.Length.Equals(4) Then
            Await _hubConnection.InvokeAsync(method, args(0), args(1), args(2), args(3))

            Return
        End If


        If args.Length.Equals(5) Then
            Await _hubConnection.InvokeAsync(method, args(0), args(1), args(2), args(3), args(4))
            Return
        End If

        ' Six or more arguments go as they are.
        Await _hubConnection.InvokeCoreAsync(method, args)


    End Function


    Public Async Function Invoke(Of T)(method As String, ParamArray args() As Object) As Task(Of T) Implements IWebApiHubConnection.Invoke


        If args Is Nothing OrElse args.Length.Equals(0) Then
            Return Await _hubConnection.InvokeAsync(Of T)(method)
        End If

        If args.Length.Equals(1) Then
            Return Await _hubConnection.InvokeAsync(Of T)(method, args(0))
        End If

        If args.Length.Equals(2) Then
            Return Await _hubConnection.InvokeAsync(Of T)(method, args(0), args(1))
        End If

        If args.Length.Equals(3) Then
            Return Await _hubConnection.InvokeAsync(Of T)(method, args(0), args(1), args(2))
        End If


        If args.Length.Equals(4) Then
            Return Await _hubConnection.InvokeAsync(Of T)(method, args(0), args(1), args(2), args(3))
        End If

        If args.Length.Equals(5) Then
            Return Await _hubConnection.InvokeAsync(Of T)(method, args(0), args(1), args(2), args(3), args(4))
        End If

        Return Await _hubConnection.InvokeCoreAsync(Of T)(method, args)

    End Function
End Class
