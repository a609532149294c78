' Connects to a SignalR hub named "remoteAppHub", turns each "executeCommand" string the server
' sends into one of the typed events below, and keeps the connection alive. ConnectToRemoteHub
' connects, registers HandleCommand and starts a keepalive timer that fires every 36 to 50
' seconds. Disconnects, errors, reconnecting notices and calls made while disconnected all lead to
' DisconnectHub followed by StartReconnectionTimer. That timer retries after 5 seconds through
' StartConnection, or through ConnectToRemoteHub when there is no connection object. Both timers
' are replaced under the shared _lockTimer.
Imports System.Timers
Imports System.Web
Imports Microsoft.AspNetCore.SignalR.Client

Public Class ejWebApiRemoteHub
    Inherits ejWebApiHub

    ' Events ______________________________________________________________
    Public Event OnConnectionStatusChange(conState As SignalRConnectionState, message As String)
    ''' <summary>
    ''' HandleCommand always passes Nothing for email.
    ''' </summary>
    Public Event OnOpenOutlookMailItem(email As String, mailItemID As String, secondMailItemID As String, weblink As String, expectedAttachmentsCount As Integer)
    Public Event OnOpenMailTo(mailtoargs As String)
    Public Event OnOpenTeamsChat(emails As String())
    Public Event OnOpenShortCut(idshortcut As Integer, filepath As String, idscbackcompatibility As Integer)
    Public Event OnOpenShortCutFolder(dirpath As String)
    Public Event OnOpenShortCutNewDialog(idtable As Integer, idobject As Integer, setdefault As Boolean, filefilter As String)
    Public Event OnOpenOneDriveItem(request As OpenLocalOneDriveItemRequest)
    Public Event OnOpenSharepointWithCommand(siteUrl As String, listUrl As String, folderUrl As String, command As String)
    Public Event OnOpenUrl(pageurl As String)
    ' ______________________________________________________________________

    Private Shared _lockTimer As New Object
    ''' <summary>
    ''' WithEvents means assigning a new Timer moves the Handles-bound Elapsed handler to it, so
    ''' replacement timers need no manual wiring.
    ''' </summary>
    Private WithEvents _timerKeepalive As Timers.Timer
    Private WithEvents _timerReconnection As Timers.Timer
    ''' <summary>
    ''' Supplies the random jitter subtracted from the 50-second keepalive interval.
    ''' </summary>
    Private _rnd As Random

    Public Sub New(webapiurl As String, username As String, password As String, sslIgnoreCertErr As Boolean)
        MyBase.New(webapiurl, username, password, sslIgnoreCertErr)
        _rnd = New Random
    End Sub

    Public Overrides Function InvokeFunction(method As String, ParamArray args() As Object) As Task
        ' While not connected, the call is dropped and a completed False task is returned.
        ' Only the Disconnected state schedules a retry. Connecting and reconnecting states
        ' just drop the call, and so does a missing connection.
        If _hubConnection Is Nothing Then Return Task.FromResult(False)
        If _hubConnection.State <> SignalRConnectionState.Connected Then
            ' Only a Disconnected state with reconnection allowed tears down and schedules a
            ' retry; the call itself is never queued for later.
            If _hubConnection.State = SignalRConnectionState.Disconnected And Not _doPreventReconnection Then
                DisconnectHub()
                StartReconnectionTimer()
            End If
            Return Task.FromResult(False)
        End If

        Return MyBase.InvokeFunction(method, args)
    End Function

    ''' <summary>
    ''' The command is parsed as a URI whose path picks the action and whose query string supplies
    ''' the arguments. Because the cases have no leading slash, a form like
    ''' scheme:openshortcut?id=12 matches. A string that is not a valid URI makes the Uri
    ''' constructor throw, and nothing here catches it.
    ''' </summary>
    Private Sub HandleCommand(command As String)
        Logging.WriteEventLog($"Command received: {command}", EventLogEntryType.Information)
        If String.IsNullOrEmpty(command) Then Exit Sub

        ' parse uri
        Dim uri As New System.Uri(command)
        Dim querystring = HttpUtility.ParseQueryString(uri.Query)

        ' Lower-casing makes the action match case-insensitively; an unrecognized path does
        ' nothing.
        Select Case uri.AbsolutePath.ToLower()
            Case "pauseapplication"
                DisconnectHub(True)
            Case "openshortcut"
                Dim idtable = 0
                ' A missing or non-numeric id leaves idtable at 0; the same holds for idsc and the
                ' other integer parameters below.
                If Not String.IsNullOrEmpty(querystring("id")) Then Integer.TryParse(querystring("id"), idtable)
                Dim filepath = querystring("path")
                Dim idscbackcompat = 0
                If Not String.IsNullOrEmpty(querystring("idsc")) Then Integer.TryParse(querystring("idsc"), idscbackcompat)
                RaiseEvent OnOpenShortCut(idtable, filepath, idscbackcompat)
            Case "openshortcutfolder"
                Dim filepath = querystring("path")
                RaiseEvent OnOpenShortCutFolder(filepath)
            Case "newshortcut"
                Dim idtable = 0
                Dim idobject = 0
                Dim setdefault = False
                Dim filterfile As String = Nothing
                If Not String.IsNullOrEmpty(querystring("idtable")) Then Integer.TryParse(querystring("idtable"), idtable)
                If Not String.IsNullOrEmpty(querystring("idobject")) Then Integer.TryParse(querystring("idobject"), idobject)
                Dim itemp = 0
                ' Any nonzero integer means True, e.g. setdefault=2; text such as "true" fails
                ' TryParse and gives False.
                If Not String.IsNullOrEmpty(querystring("setdefault")) Then
                    itemp = 0 : Integer.TryParse(querystring("setdefault"), itemp)
                    setdefault = itemp <> 0
                End If
                ' An empty filter is passed as Nothing rather than an empty string.
                If Not String.IsNullOrEmpty(querystring("filter")) Then filterfile = querystring("filter")
                RaiseEvent OnOpenShortCutNewDialog(idtable, idobject, setdefault, filterfile)
            Case "openoutlookmailitem"
                Dim itemID = querystring("itemid")
                Dim seconditemID = querystring("seconditemid")
                Dim weblink = querystring("weblink")
                Dim expectedattachments = 0
                If Not String.IsNullOrEmpty(querystring("expattachments")) Then Integer.TryParse(querystring("expattachments"), expectedattachments)
                RaiseEvent OnOpenOutlookMailItem(Nothing, itemID, seconditemID, weblink, expectedattachments)
            Case "openmailto"
                Dim mailtoargs = querystring("args")
                RaiseEvent OnOpenMailTo(mailtoargs)
            Case "openteamschat"
                Dim mails = querystring("mails")
                ' With no mails value the command is ignored and no event is raised.
                If String.IsNullOrEmpty(mails) Then Exit Sub
                Dim emails = mails.Split(","c)
                RaiseEvent OnOpenTeamsChat(emails)
            Case "openonedriveitem"
                Dim item As OpenLocalOneDriveItemRequest
                Try
                    ' CLng throws on a non-numeric size; the Catch below logs it and the event is
                    ' not raised.
                    item = New OpenLocalOneDriveItemRequest() With
                        {
                            .TenantID = querystring("tenantid"),
                            .FileName = querystring("filename"),
                            .SiteRelFilePath = querystring("siterelfilepath"),
                            .DriveName = querystring("drivename"),
                            .ParentDirectoryName = querystring("parentdirname"),
                            .ObjectFolderName = querystring("objectfoldername"),
                            .ObjectFolderRelFilePath = querystring("objectfolderrelfilepath"),
                            .SiteName = querystring("sitename"),
                            .Size = CLng(querystring("size")),
                            .WebUrl = querystring("weburl"),
                            .IsFolder = False
                            }
                    ' Handlers always receive a non-null ObjectFolderRelFilePath, even when the
                    ' parameter is absent.
                    If item.ObjectFolderRelFilePath Is Nothing Then item.ObjectFolderRelFilePath = ""
                    RaiseEvent OnOpenOneDriveItem(item)
                Catch ex As Exception
                    Logging.WriteEventLog(ex, "Exception")
                End Try
            Case "opensharepointwithcommand"
                Dim siteUrl = querystring("siteurl")
                Dim listUrl = querystring("listurl")
                Dim folderUrl = querystring("folderurl")
                Dim spCommand = querystring("command")
                RaiseEvent OnOpenSharepointWithCommand(siteUrl, listUrl, folderUrl, spCommand)
            Case "openurl"
                Dim url = querystring("url")
                RaiseEvent OnOpenUrl(url)
        End Select
    End Sub

    ''' <summary>
    ''' Runs the base handling first, then on Disconnected throws away the keepalive timer so a
    ''' successful retry builds a new one. Unlike InvokeFunction, the status event is raised for
    ''' every state.
    ''' </summary>
    Protected Overrides Sub HubConnection_StateChanged(state As SignalRConnectionState)
        MyBase.HubConnection_StateChanged(state)

        If state = SignalRConnectionState.Disconnected Then
            If _timerKeepalive IsNot Nothing Then
                _timerKeepalive.Stop()
                _timerKeepalive = Nothing
            End If
            DisconnectHub()
            If Not _doPreventReconnection Then
                StartReconnectionTimer()
            End If
        End If

        RaiseEvent OnConnectionStatusChange(state, ConnectionStateMessage)
    End Sub

    ''' <summary>
    ''' Instead of waiting on the client's own reconnect attempt, the connection is torn down and
    ''' the 5-second retry cycle takes over.
    ''' </summary>
    Protected Overrides Sub HubConnection_Reconnecting()
        MyBase.HubConnection_Reconnecting()

        ReconnectHub()
    End Sub

    Public Overridable Sub ReconnectHub()
        DisconnectHub()
        StartReconnectionTimer()
    End Sub

    ''' <summary>
    ''' The keepalive timer is only stopped here, not cleared, so a later successful reconnection
    ''' restarts the same instance.
    ''' </summary>
    Public Overrides Sub DisconnectHub(Optional preventReconnection As Boolean = False)
        MyBase.DisconnectHub(preventReconnection)

        If _timerKeepalive IsNot Nothing Then _timerKeepalive.Stop()
    End Sub

    ''' <summary>
    ''' Any pending reconnection timer is stopped and disposed first. Repeated calls within 5
    ''' seconds therefore restart the countdown instead of stacking parallel retries.
    ''' </summary>
    Private Sub StartReconnectionTimer()
        SyncLock _lockTimer
            If _timerReconnection IsNot Nothing Then
                _timerReconnection.Stop()
                _timerReconnection.Dispose()
            End If

            _timerReconnection = New Timers.Timer
            _timerReconnection.Interval = TimeSpan.FromSeconds(5).TotalMilliseconds
            _timerReconnection.Start()
        End SyncLock
    End Sub

    ''' <summary>
    ''' The Elapsed handlers check _disposed, so a tick racing with disposal stops its timer and
    ''' returns.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        MyBase.Dispose(disposing)

        If _timerKeepalive IsNot Nothing Then
            _timerKeepalive.Dispose()
            _timerKeepalive = Nothing
        End If

        If _timerReconnection IsNot Nothing Then
            _timerReconnection.Dispose()
            _timerReconnection = Nothing
        End If
    End Sub

    Protected Overrides Sub HubConnection_Error(obj As Exception)
        MyBase.HubConnection_Error(obj)

        ' Every hub error is treated as recoverable and starts the retry cycle.
        DisconnectHub()
        StartReconnectionTimer()
    End Sub

    ''' <summary>
    ''' Returns False on failure. A non-fatal failure schedules a retry in 5 seconds; a fatal one
    ''' marks the state Disconnected, raises the status event and starts no timer.
    ''' </summary>
    Public Async Function ConnectToRemoteHub(isReconnecting As Boolean) As Task(Of Boolean)
        ConnectionState = SignalRConnectionState.Connecting
        ConnectionStateMessage = ConnectionState.ToString()

        ' Connect
        Dim res = Await ConnectToHub("remoteAppHub", isReconnecting)
        If Not res.Success Then
            If Not res.IsFatalError Then
                ' Connection error -> start reconnection timer
                StartReconnectionTimer()
            Else
                ' Other error -> End reconnection with disconnect
                ConnectionState = SignalRConnectionState.Disconnected
                ConnectionStateMessage = ConnectionState.ToString()
                RaiseEvent OnConnectionStatusChange(ConnectionState, ConnectionStateMessage)
            End If
            Return False
        End If

        ' Register Server Calls
        [On](Of String)("executeCommand", AddressOf HandleCommand)

        ' Any existing keepalive timer is stopped and replaced, so calling this again does not
        ' leave two timers ticking.
        SyncLock _lockTimer
            If _timerKeepalive IsNot Nothing Then _timerKeepalive.Stop()
            _timerKeepalive = New Timers.Timer
            ' rnd.Next(0, 15) returns 0 to 14, so the interval ranges from 50 - 14 = 36 to 50
            ' seconds.
            _timerKeepalive.Interval = TimeSpan.FromSeconds(50 - _rnd.Next(0, 15)).TotalMilliseconds
            _timerKeepalive.Start()
        End SyncLock

        Return True
    End Function

    ''' <summary>
    ''' DisconnectHub(True) runs only if LogoutAsync succeeds. On an exception the error is logged
    ''' and the connection stays as it was.
    ''' </summary>
    Public Async Function LogOut() As Task
        Try
            ' Logout
            Await LogoutAsync()
            DisconnectHub(True)
        Catch ex As Exception
            Logging.WriteEventLog(ex, "LogOut Exception")
        End Try
    End Function

    ' Send cyclic keepalive message to reset timeout in the server
    Private Sub _timerKeepalive_Elapsed(sender As Object, e As System.EventArgs) Handles _timerKeepalive.Elapsed
        If _disposed Then
            _timerKeepalive?.Stop()
            Exit Sub
        End If

        ' Stopped so it cannot fire again while the blocking keepalive call below is still
        ' running.
        _timerKeepalive.Stop()

        ' Blocks the timer thread until KeepAliveAsync finishes; its Boolean result is not used.
        Task.Run(Async Function() As Task(Of Boolean)
                     Return Await KeepAliveAsync()
                 End Function).Wait()

        ' The field may have been set to Nothing by a Disconnected state change in the meantime;
        ' otherwise the timer restarts with fresh jitter.
        If _timerKeepalive IsNot Nothing Then _timerKeepalive.Interval = TimeSpan.FromSeconds(50 - _rnd.Next(0, 15)).TotalMilliseconds : _timerKeepalive.Start()
    End Sub

    Private Sub _timerReconnection_Elapsed(sender As Object, e As System.Timers.ElapsedEventArgs) Handles _timerReconnection.Elapsed
        If _disposed Then
            _timerReconnection?.Stop()
            Exit Sub
        End If

        ' Stopped so the timer cannot fire again while this attempt runs; a failed attempt
        ' schedules a fresh timer instead.
        _timerReconnection.Stop()

        Task.Run(Async Function() As Task
                     Try
                         ' Without a connection object the full connect path runs, and it
                         ' schedules its own retries on non-fatal failure.
                         If _hubConnection IsNot Nothing Then
                             ' Try to reconnect
                             Dim reconnected = Await StartConnection(True)
                             If reconnected Then
                                 ' Connection established successfully; the keepalive runs again.
                                 If _timerKeepalive Is Nothing Then _timerKeepalive = New Timers.Timer With {.Interval = TimeSpan.FromSeconds(50 - _rnd.Next(0, 15)).TotalMilliseconds}
                                 _timerKeepalive.Start()
                                 Return
                             End If
                             ' A failed attempt schedules another one 5 seconds later, so retries
                             ' continue until a connection succeeds.
                             StartReconnectionTimer()
                         Else
                             ' Try to connect to the remoteApp
                             Await ConnectToRemoteHub(True)
                         End If
                     Catch ex As Exception
                         ' After an exception this handler starts no new reconnection timer.
                         HandleError(ex, "Error in reconnection timer.")
                     End Try
                 End Function).Wait()
    End Sub

End Class
