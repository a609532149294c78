Option Strict On

Imports System.IO

Partial Public Class ejWebApiHttp


    ''' <summary>
    ''' The first result is kept in _lastGlobalWebSettings and later calls return it without a
    ''' request. A Nothing result is not cached, so the next call asks the server again.
    ''' </summary>
    Public Async Function GetLastGlobalWebSettings() As Task(Of GlobalWebSettings)
        If (_lastGlobalWebSettings Is Nothing) Then
            Me._lastGlobalWebSettings = Await Me.GetGlobalWebSettingsAsync()
        End If
        Return Me._lastGlobalWebSettings
    End Function

    ''' <summary>
    ''' No request of its own is sent; the result is exactly what CheckTokenValidationAsync returns.
    ''' </summary>
    Public Async Function RegisterRemoteAppClient() As Task(Of Boolean)
        Return Await CheckTokenValidationAsync()
    End Function

    Public Async Function GetGlobalWebSettingsAsync() As Task(Of GlobalWebSettings)
        ' Unlike the other calls in this class, this one goes straight to _ExecuteRequest with a
        ' path built by GetWebApiPath, an explicit "application/json" content type and a final
        ' True argument, not through ExecuteWebApiRequest.
        Dim res = Await _ExecuteRequest(Of Object, GlobalWebSettings)(GetWebApiPath("Common/GetGlobalWebSettings"), Net.Http.HttpMethod.Get, Nothing, "GetGlobalWebSettingsAsync", "application/json", True)
        Return res
    End Function

    Public Async Function GetUserWebSettingsAsync() As Task(Of UserWebSettings)
        Return Await Me.ExecuteWebApiRequest(Of Object, UserWebSettings)("Common/GetWebSettings", Net.Http.HttpMethod.Get, Nothing, "GetUserWebSettingsAsync")
    End Function

    Public Async Function KeepAliveAsync() As Task(Of Boolean)
        ' The lock makes the cooldown check and the update of lastKeepAliveTime one step, so two
        ' calls at the same moment cannot both pass. The request itself runs after the lock is
        ' released, because VB does not allow Await inside SyncLock.
        SyncLock keepAliveLock
            Dim tmpSecs As TimeSpan = DateTime.Now - lastKeepAliveTime
            ' For example, a call 15 seconds after the last accepted one logs a warning and
            ' returns False without a request. A call 20 seconds or more after it goes ahead.
            If (tmpSecs.TotalSeconds < 20) Then
                Logging.WriteEventLog("KeepAlive was ignored due to global cooldown (<20 seconds).", EventLogEntryType.Warning)
                Return False
            End If

            ' The time is stamped before the request is sent, so a request that fails still starts
            ' a new 20-second cooldown.
            lastKeepAliveTime = DateTime.Now
        End SyncLock

        Return Await Me.ExecuteWebApiRequest(Of Object, Boolean)("Common/KeepAlive", Net.Http.HttpMethod.Post, Nothing, "KeepAliveAsync")
    End Function

    Public Async Function LogoutAsync() As Task(Of Boolean)
        Return Await Me.ExecuteWebApiRequest(Of Object, Boolean)("Common/Logout", Net.Http.HttpMethod.Post, Nothing, "LogoutAsync")
    End Function

    Public Async Function GetShortCutFormData(ByVal idtable As Integer, ByVal idobject As Integer) As Task(Of ShortCutFormData)
        ' An idtable of -3 is replaced by e_Table.Project before the query is built. The replaced
        ' value is also the one that appears in the log label.
        If idtable = -3 Then
            idtable = e_Table.Project
        End If
        ' Both ids are concatenated as plain integers, so the query needs no escaping.
        Return Await Me.ExecuteWebApiRequest(Of Object, ShortCutFormData)("ShortCuts/GetFormData?id=" & idobject & "&idtable=" & idtable, Net.Http.HttpMethod.Get, Nothing, String.Format("GetShortCutFormData({0},{1})", idtable, idobject))
    End Function

    Public Async Function GetDMSSettings(ByVal idtable As Integer, ByVal idobject As Integer) As Task(Of DMSDetails)
        If idtable = -3 Then
            idtable = e_Table.Project
        End If
        ' This endpoint names the table parameter "table", where the shortcut form call uses
        ' "idtable".
        Return Await Me.ExecuteWebApiRequest(Of Object, DMSDetails)("DMS/Details?id=" & idobject & "&table=" & idtable, Net.Http.HttpMethod.Get, Nothing, String.Format("GetDMSSettings({0}, {1})", idtable, idobject))
    End Function

    Public Async Function DownloadShortCut(ByVal id As Integer, Optional ByVal targetFile As FileInfo = Nothing) As Task(Of FileInfo)
        ' The address is built from _webapiurl directly rather than through GetWebApiPath. With id
        ' 7 it becomes "{_webapiurl}/shortcuts/download/7". targetFile is passed through as given,
        ' including Nothing.
        Dim url As String = String.Format("{0}/shortcuts/download/{1}", _webapiurl, id)
        Return Await DownloadFile(url, System.Net.Http.HttpMethod.Get, targetFile, False)
    End Function

    Public Async Function GetValidAccessToken() As Task(Of String)
        ' Returns Nothing when the token check fails. _accessToken is read only after the check
        ' has completed.
        If (Await CheckTokenValidationAsync()) = False Then Return Nothing
        Return _accessToken
    End Function

    Public Async Function TriggerNotifyEvent(ByVal idtable As Integer, ByVal idobject As Integer, Optional ByVal notifyType As e_NotifyEventType = e_NotifyEventType.None) As Task
        Dim sendData As New SendCommandModel()
        sendData.ClientType = 1
        ' Migrate 1724: Shortcuts now trigger a notifyevent

        If notifyType <= 0 Then
            notifyType = e_NotifyEventType.All
            If (idtable = e_Table.Project) Then
                notifyType = e_NotifyEventType.ProjectUpdate
            ElseIf (idtable = e_Table.StockType) Then
                notifyType = e_NotifyEventType.ShortcutAdd
            End If
        End If

        ' CInt sends the enum's number, not its name. For example, a Project with id 42 sends
        ' "easyjob:notify?type=" followed by ProjectUpdate's number and "&id=42".
        sendData.Command = "easyjob:notify?type=" & CInt(notifyType) & "&id=" & idobject

        Await Me.ExecuteWebApiRequest(Of SendCommandModel, NoContentResponse)("Common/SendCommand", Net.Http.HttpMethod.Post, sendData, String.Format("TriggerNotifyEvent({0}, {1})", idtable, idobject))
    End Function

    Public Async Function ForwardeasyjobCommand(ByVal easyjobCommand As String) As Task
        ' An empty command, or one whose text does not start with "easyjob", is dropped silently
        ' without a request.
        If (String.IsNullOrEmpty(easyjobCommand)) Then Return
        If (easyjobCommand.StartsWith("easyjob") = False) Then Return

        Dim sendData As New SendCommandModel()
        sendData.ClientType = 1
        sendData.Command = easyjobCommand
        Await Me.ExecuteWebApiRequest(Of SendCommandModel, NoContentResponse)("Common/SendCommand", Net.Http.HttpMethod.Post, sendData, "ForwardeasyjobCommand")
    End Function

    Public Async Function SearchObjects(ByVal idtable As Integer, ByVal searchtext As String) As Task(Of SearchResultItem())
        ' EscapeDataString keeps spaces, "&" and "=" in searchtext from breaking the query. It
        ' throws on a Nothing searchtext.
        Return Await Me.ExecuteWebApiRequest(Of Object, SearchResultItem())("Common/AutoComplete?table=" & idtable & "&searchtext=" & System.Uri.EscapeDataString(searchtext), Net.Http.HttpMethod.Get, Nothing, String.Format("SearchObjects({0}, {1})", idtable, searchtext))
    End Function

    Public Async Function RecentProjects() As Task(Of RecentProjectSearchResultItem())
        Return Await Me.ExecuteWebApiRequest(Of Object, RecentProjectSearchResultItem())("Projects/RecentList", Net.Http.HttpMethod.Get, Nothing, "RecentProjects")
    End Function

End Class
