' Wraps a SignalR client hub connection behind IWebApiHubConnection and points it at the web API's
' "/signalr" address with one named hub proxy. The constructor builds the connection and blocks
' until a bearer token from the ejWebApiHttp object is in the Authorization header. Only then does
' it create the proxy. Whenever that object reports a new access token, the header is replaced the
' same way. Client events are raised again with the state mapped to SignalRConnectionState, while
' On and Invoke pass straight through to the proxy.
Imports Microsoft.AspNet.SignalR.Client

Public Class ejWebApiHubConnection
    Implements IWebApiHubConnection

    ''' <summary>
    ''' Declared WithEvents so that the NewAccessTokenReceived handler below can rewrite the header
    ''' whenever the token changes.
    ''' </summary>
    Private WithEvents webApiConnection As ejWebApiHttp

    Protected WithEvents _hubConnection As HubConnection
    Protected _hubProxy As IHubProxy

#Region "Events"
    Public Event StateChanged(state As SignalRConnectionState) Implements IWebApiHubConnection.StateChanged
    Public Event Closed() Implements IWebApiHubConnection.Closed
    Public Event ConnectionSlow() Implements IWebApiHubConnection.ConnectionSlow
    Public Event [Error](exp As System.Exception) Implements IWebApiHubConnection.Error
    Public Event Reconnecting() Implements IWebApiHubConnection.Reconnecting
    Public Event Reconnected() Implements IWebApiHubConnection.Reconnected
#End Region

#Region "Public Properties"
    Public ReadOnly Property State As SignalRConnectionState Implements IWebApiHubConnection.State
        Get
            ' Both properties read _hubConnection directly, so they are only usable before Dispose
            ' sets it to Nothing.
            Return GetSignalRState(_hubConnection.State)
        End Get
    End Property
    Public ReadOnly Property ConnectionId As String Implements IWebApiHubConnection.ConnectionId
        Get
            Return _hubConnection.ConnectionId
        End Get
    End Property

#End Region

#Region "Public Methods"
    ''' <summary>
    ''' The connection starts with whatever Authorization header SetAccessToken last wrote. Handlers
    ''' added through On should be registered before this call so the proxy is subscribed when the
    ''' connection starts.
    ''' </summary>
    Public Function Start() As Task Implements IWebApiHubConnection.Start
        Return _hubConnection.Start()
    End Function
    Public Sub [On](Of T1)(funcName As String, callback As Action(Of T1)) Implements IWebApiHubConnection.On
        _hubProxy.On(Of T1)(funcName, callback)
    End Sub

    Public Sub [On](Of T1, T2)(funcName As String, callback As Action(Of T1, T2)) Implements IWebApiHubConnection.On
        _hubProxy.On(Of T1, T2)(funcName, callback)
    End Sub
    Public Function Invoke(method As String, ByVal ParamArray args() As Object) As Task Implements IWebApiHubConnection.Invoke
        Return _hubProxy.Invoke(method, args)
    End Function

    Public Function Invoke(Of T)(method As String, ByVal ParamArray args() As Object) As Task(Of T) Implements IWebApiHubConnection.Invoke
        Return _hubProxy.Invoke(Of T)(method, args)
    End Function

#End Region

#Region "Private Methods"

    Private Sub _hubConnection_Closed() Handles _hubConnection.Closed
        RaiseEvent Closed()
    End Sub

    Private Sub _hubConnection_ConnectionSlow() Handles _hubConnection.ConnectionSlow
        RaiseEvent ConnectionSlow()
    End Sub

    Private Sub _hubConnection_Error(obj As Exception) Handles _hubConnection.Error
        RaiseEvent [Error](obj)
    End Sub

    Private Sub _hubConnection_Reconnected() Handles _hubConnection.Reconnected
        RaiseEvent Reconnected()
    End Sub

    Private Sub _hubConnection_Reconnecting() Handles _hubConnection.Reconnecting
        RaiseEvent Reconnecting()
    End Sub

    Private Sub _hubConnection_StateChanged(obj As StateChange) Handles _hubConnection.StateChanged
        RaiseEvent StateChanged(GetSignalRState(obj.NewState))
    End Sub
    ''' <summary>
    ''' Connected, Connecting and Reconnecting map one-to-one. Any other client value, such as
    ''' Disconnected, falls through to SignalRConnectionState.Disconnected.
    ''' </summary>
    Private Function GetSignalRState(state As Microsoft.AspNet.SignalR.Client.ConnectionState) As SignalRConnectionState
        If state = Microsoft.AspNet.SignalR.Client.ConnectionState.Connected Then
            Return SignalRConnectionState.Connected
        ElseIf state = Microsoft.AspNet.SignalR.Client.ConnectionState.Connecting Then
            Return SignalRConnectionState.Connecting
        ElseIf state = Microsoft.AspNet.SignalR.Client.ConnectionState.Reconnecting Then
            Return SignalRConnectionState.Reconnecting
        Else
            Return SignalRConnectionState.Disconnected
        End If
    End Function
#End Region

#Region "IDisposable Members"

    Private disposedValue As Boolean

    ''' <summary>
    ''' disposedValue makes a second Dispose a no-op. The connection is stopped before it is
    ''' disposed, and both fields are cleared so nothing keeps using the released connection.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                ' dispose managed state (managed objects)
                If Not _hubProxy Is Nothing Then
                    _hubProxy = Nothing
                End If
                If Not _hubConnection Is Nothing Then
                    _hubConnection.Stop()
                    If Not _hubConnection Is Nothing Then _hubConnection.Dispose()
                    _hubConnection = Nothing
                End If
            End If
            Me.disposedValue = True
        End If
    End Sub

    Public Sub Dispose() Implements IWebApiHubConnection.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

    ''' <summary>
    ''' The old entry is removed first because adding a duplicate key to the Headers dictionary
    ''' throws. For example, "Bearer abc" is removed and then "Bearer xyz" is added. If
    ''' _hubConnection is Nothing, nothing happens.
    ''' </summary>
    Protected Async Function SetAccessToken() As Task
        If Not _hubConnection Is Nothing Then
            If _hubConnection.Headers.ContainsKey("Authorization") Then
                _hubConnection.Headers.Remove("Authorization")
            End If
            _hubConnection.Headers.Add("Authorization", "Bearer " & Await webApiConnection.GetValidAccessToken())
        End If
    End Function

    Sub New(webApiConnection As ejWebApiHttp, hubname As String)
        Me.webApiConnection = webApiConnection
        ' useDefaultUrl False: the address already ends in /signalr, which the client would append again.
        _hubConnection = New HubConnection(webApiConnection.WebApiUrl & "/signalr", False)
        ' Running on a pool thread and calling Wait blocks the constructor until the token is set.
        ' Any failure from GetValidAccessToken surfaces here wrapped in an AggregateException.
        Task.Run(Async Function()
                     Await SetAccessToken()
                 End Function).Wait()
        _hubProxy = _hubConnection.CreateHubProxy(hubname)
    End Sub

    ''' <summary>
    ''' This runs the same blocking header replacement on the thread that raised the event, so later
    ''' requests carry the new token.
    ''' </summary>
    Private Sub webApiConnection_NewAccessTokenReceived() Handles webApiConnection.NewAccessTokenReceived
        Task.Run(Async Function()
                     Await SetAccessToken()
                 End Function).Wait()
    End Sub

End Class
