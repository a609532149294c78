' Adds a real-time hub connection to the HTTP Web API client. ConnectToHub loads the global web
' settings, checks the token, disposes any old connection, picks the connection type by the
' server's generation number and starts it, waiting three seconds first when reconnecting.
' Connection events keep IsConnected, ConnectionState and a localized status message current.
' Ordinary Web API requests carry the current connection id when a connection exists.
' DisconnectHub expires the token and drops the connection under a lock of its own. On and
' InvokeFunction forward to the current connection, so ConnectToHub must have built one first.
Imports System.Net.Http
Imports System.Net.Http.Json
Imports System.Threading.Tasks
Imports System.Web

Public Class ejWebApiHub
    Inherits ejWebApiHttp

    ''' <summary>
    ''' WithEvents makes the Handles clauses below follow whatever connection is assigned here;
    ''' assigning Nothing detaches them.
    ''' </summary>
    Protected WithEvents _hubConnection As IWebApiHubConnection

    Public Property IsConnected As Boolean
    Public Property ConnectionState As SignalRConnectionState
    Public Property ConnectionStateMessage As String

    ''' <summary>
    ''' Once set, this flag stays true until AllowReconnection clears it.
    ''' </summary>
    Protected _doPreventReconnection As Boolean
    Private _hubLock As New Object()

    Sub New(webapiurl As String, username As String, password As String, sslIgnoreCertErr As Boolean)
        MyBase.New(webapiurl, username, password, sslIgnoreCertErr)
    End Sub


    Protected Overrides Function ExecuteWebApiRequest(Of TReq, TRes)(relpath As String, method As HttpMethod, reqobj As TReq, contextInformation As String) As Task(Of TRes)

        ' The connection id is Nothing when no hub connection exists.
        Return _ExecuteRequest(Of TReq, TRes)(GetWebApiPath(relpath), method, reqobj, contextInformation, "application/json", False, If(_hubConnection IsNot Nothing, _hubConnection.ConnectionId, Nothing))
    End Function

    Public Overridable Sub DisconnectHub(Optional preventReconnection As Boolean = False)

        ' A lock of the hub's own, not the HTTP client's _lock: disposing the connection can make a
        ' request that asks for a new token, and that request takes _lock on another thread.
        SyncLock _hubLock
            Try
                ' Setting the expiry to MinValue marks the cached access token as expired.
                _accessTokenValidUntil = DateTime.MinValue
                ' A later call with False cannot clear a true flag; only AllowReconnection does.
                If Not _doPreventReconnection Then
                    _doPreventReconnection = preventReconnection
                End If
                ' Any exception from disposing is swallowed, and IsConnected is still set to False
                ' after the lock.
                If Me._hubConnection IsNot Nothing Then
                    Me._hubConnection.Dispose

                    Me._hubConnection = Nothing
                End If
            Catch ex As Exception
            End Try
        End SyncLock

        Me.IsConnected = False

    End Sub

    ''' <summary>
    ''' Handlers attach to the current connection object only; ConnectToHub builds a new object, so
    ''' handlers must be registered again after each connect.
    ''' </summary>
    Public Sub [On](Of T1)(funcName As String, callback As Action(Of T1))
        Me._hubConnection.On(Of T1)(funcName, callback)
    End Sub

    Public Sub [On](Of T1, T2)(funcName As String, callback As Action(Of T1, T2))
        Me._hubConnection.On(Of T1, T2)(funcName, callback)
    End Sub

    Protected Overridable Sub HubConnection_StateChanged(state As SignalRConnectionState) Handles _hubConnection.StateChanged

        ' Every state other than Connected, including Connecting and Reconnecting, counts as not
        ' connected.
        If state = SignalRConnectionState.Connected Then
            Me.IsConnected = True
        Else
            Me.IsConnected = False
        End If


        If state = SignalRConnectionState.Connected Then

            ' GetLngText takes the German text first and the English text second.
            Me.ConnectionStateMessage = Functions.GetLngText("Verbunden", "Connected")

        ElseIf state = SignalRConnectionState.Connecting Then

            Me.ConnectionStateMessage = Functions.GetLngText("Verbindung...", "Connecting...")

        ElseIf state = SignalRConnectionState.Disconnected Then

            Me.ConnectionStateMessage = Functions.GetLngText("Getrennt", "Disconnected")

        ElseIf state = SignalRConnectionState.Reconnecting Then

            Me.ConnectionStateMessage = Functions.GetLngText("Neuverbindung...", "Reconnecting...")

        End If

        Me.ConnectionState = state

    End Sub


    Public Overridable Sub AllowReconnection()
        Me._doPreventReconnection = False
    End Sub


    Protected Overridable Sub HubConnection_Closed() Handles _hubConnection.Closed

        Me.IsConnected = False

    End Sub

    Protected Overridable Sub HubConnection_ConnectionSlow() Handles _hubConnection.ConnectionSlow

    End Sub

    Protected Overridable Sub HubConnection_Error(obj As Exception) Handles _hubConnection.Error

    End Sub

    Protected Overridable Sub HubConnection_Reconnecting() Handles _hubConnection.Reconnecting

    End Sub

    Protected Overridable Sub HubConnection_Reconnected() Handles _hubConnection.Reconnected

    End Sub

    ''' <summary>
    ''' Only a failed token check returns IsFatalError; a missing settings result, a failed start or
    ''' an exception return a plain failure.
    ''' </summary>
    Public Async Function ConnectToHub(hubname As String, isReconnecting As Boolean) As Task(Of ejWebApiHttp.ConnectToHubResponse)
        Try

            Dim globalWebSettings = Await GetGlobalWebSettingsAsync()
            If globalWebSettings Is Nothing Then
                Return New ejWebApiHttp.ConnectToHubResponse(False)
            End If

            Dim isValid = Await CheckTokenValidationAsync()
            If isValid Then

                If Me._hubConnection IsNot Nothing Then
                    Me._hubConnection.Dispose
                End If

                ' Generation 2 or higher selects the Core connection, for example 2 or 3; 1 or 0
                ' select the older type.
                If (globalWebSettings.GenVersion >= 2) Then
                    Me._hubConnection = New ejWebApiHubCoreConnection(Me, hubname)
                Else
                    Me._hubConnection = New ejWebApiHubConnection(Me, hubname)
                End If

                ' A connection that failed to start is released as on a disconnect, so the retry
                ' signs in anew and builds a new one.
                If Not Await Me.StartConnection(isReconnecting) Then
                    DisconnectHub()
                    Return New ejWebApiHttp.ConnectToHubResponse(False)
                End If

                ' IsConnected is set here at once, without waiting for a StateChanged event.
                Me.IsConnected = True

                Return New ejWebApiHttp.ConnectToHubResponse(True)

            Else

                Return New ejWebApiHttp.ConnectToHubResponse(False) With {.IsFatalError = True}

            End If

        Catch ex As Exception
            HandleError(ex, "Error while connecting to hub.")
            Return New ejWebApiHttp.ConnectToHubResponse(False)
        End Try
    End Function

    Protected Async Function StartConnection(isReconnecting As Boolean) As Task(Of Boolean)

        If Me._hubConnection Is Nothing Then
            ' This throws instead of returning False; inside ConnectToHub the Catch turns it into
            ' a failed response.
            Throw New Exception("_hubConnection is not initialized")
        Else

            Try

                If isReconnecting Then
                    ' Waiting 3000 ms before a reconnect start spaces out repeated attempts.
                    Await Task.Delay(3000)
                End If

                Await Me._hubConnection.Start()

                Return True

            Catch ex As Exception
                HandleError(ex, "Error while start connection.")
                Return False
            End Try

        End If

    End Function

    ''' <summary>
    ''' Errors are passed to HandleError and not rethrown, so callers see a completed task.
    ''' </summary>
    Public Overridable Async Function InvokeFunction(method As String, ParamArray args() As Object) As Task
        Try
            Await Me._hubConnection.Invoke([method], args)
        Catch ex As Exception
            HandleError(ex, $"Error while invoking function '{[method]}'")
        End Try
    End Function

    Public Overridable Async Function InvokeFunction(Of T)(method As String, ParamArray args() As Object) As Task(Of T)
        Try
            Return Await Me._hubConnection.Invoke(Of T)([method], args)
        Catch ex As Exception
            HandleError(ex, $"Error while invoking function '{[method]}'")
            ' On failure the caller gets Nothing, which for a value type T means its default
            ' value.
            Return Nothing
        End Try
    End Function

End Class
