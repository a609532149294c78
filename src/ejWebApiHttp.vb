Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Net.Http.Json
Imports System.Text
Imports System.Security.Cryptography
Imports System.Threading
Imports System.Text.Json
Imports Newtonsoft.Json
Imports System.IO
Imports Microsoft.AspNetCore.SignalR.Client
Imports System.Net.Security
Imports System.Text.RegularExpressions
Imports System.Timers
Imports System.Collections.Concurrent
Imports System.Timers.Timer
Imports Microsoft.Web.WebView2.WinForms

Public Class ejWebApiHttp
    Implements IDisposable

    ''' <summary>
    ''' GetAllowOpenIneasyjob checks ids against this list before OpenObjectIneasyjob builds a
    ''' command, so an id missing here is refused even if a branch below would match it; an id
    ''' listed here but matched by no branch still returns Nothing.
    ''' </summary>
    Private Shared ReadOnly _allowOpenIneasyjobTables As Integer() = {1, 2, 3, 4, 6, 16, 17, 23, 34, 103}
    ''' <summary>
    ''' The web app list is narrower, and OpenObjectInWebApp refuses any id not listed here before
    ''' it looks at its URL branches.
    ''' </summary>
    Private Shared ReadOnly _allowOpenInWebAppTables As Integer() = {1, 2, 3, 34, 103}

    Friend Shared Function GetAllowOpenIneasyjob(ByVal idtable As Integer) As Boolean
        If (idtable <= 0) Then Return False
        Return _allowOpenIneasyjobTables.Contains(idtable)
    End Function

    Friend Shared Function GetAllowOpenInWebApp(ByVal idtable As Integer) As Boolean
        If (idtable <= 0) Then Return False
        Return _allowOpenInWebAppTables.Contains(idtable)
    End Function

    ''' <summary>
    ''' Raised by RequestTokenAsync when there is no pending authorization code or saved refresh
    ''' token and the global web settings report SAML as enabled; a handler must set Handled and
    ''' then either AuthCode or ErrorString, otherwise the token request ends with False.
    ''' </summary>
    Public Event OnSamlLoginRequired(ByVal sender As Object, ByVal args As SamlLoginRequiredEventArgs)

    Public ReadOnly Property WebApiUrl() As String
        Get
            Return _webapiurl
        End Get
    End Property

    Public ReadOnly Property IgnoreSSLCertErr() As Boolean
        Get
            Return _sslIgnoreCertErr
        End Get
    End Property

    ''' <summary>
    ''' When the cached token is missing or expired, each read blocks through a full token request,
    ''' including the user-settings call that follows it; if that request fails, the getter still
    ''' returns whatever _accessToken already held.
    ''' </summary>
    Public ReadOnly Property AccessToken() As String
        Get
            ' Waited for on a pool thread, so a caller on the UI thread does not deadlock.
            Task.Run(Function() CheckTokenValidationAsync()).Wait()
            Return _accessToken
        End Get
    End Property

    Public ReadOnly Property LastError() As String
        Get
            Return _lastError
        End Get
    End Property

    Public ReadOnly Property LastReadableError() As String
        Get
            Return _lastReadableError
        End Get
    End Property

    Public ReadOnly Property LastException() As Exception
        Get
            Return _lastException
        End Get
    End Property

    ''' <summary>
    ''' Set by the last error handled through HandleHttpClientError: True only when a 400 JSON reply
    ''' carried the error "missing_totp", and False after any other handled HTTP error or a SAML
    ''' error string.
    ''' </summary>
    Public ReadOnly Property TOTPTokenRequested As Boolean
        Get
            Return _TOTPTokenRequested
        End Get
    End Property

    ' BUG FIX 4743: After the TOTPTokenRequestedEvent the TOTPCode is set by the user and the request will trigger again with a valid TOTPCode
    Public Property TOTPCode() As String
        Get
            Return _totpcode
        End Get
        Set
            _totpcode = Value
        End Set
    End Property

    Protected _sslIgnoreCertErr As Boolean
    Protected _username As String
    Protected _password As String
    Protected _webapiurl As String

    ''' <summary>
    ''' Once set, RequestTokenAsync appends this value as the totp field of each password grant and
    ''' leaves it in place.
    ''' </summary>
    Protected _totpcode As String
    ''' <summary>
    ''' When non-empty, this authorization code takes precedence over the saved refresh token and
    ''' over username and password in RequestTokenAsync.
    ''' </summary>
    Protected _currentAuthCode As String

    Protected _accessToken As String
    ''' <summary>
    ''' Local clock time, Now plus expires_in at receipt; CheckTokenValidationAsync compares it with
    ''' DateTime.Now, so a token with expires_in 3600 is reused for one hour and replaced on the
    ''' first use after that.
    ''' </summary>
    Protected _accessTokenValidUntil As Date
    ''' <summary>
    ''' Created lazily under _lock by the first request, download or upload, then shared by all of
    ''' them; Dispose releases it and sets it to Nothing.
    ''' </summary>
    Protected _httpClient As HttpClient
    Protected _lastError As String
    Protected _lastReadableError As String
    Protected _lastException As Exception
    Protected _TOTPTokenRequested As Boolean

    ''' <summary>
    ''' WithEvents lets _clearUpTimer_Elapsed handle Elapsed, which this timer raises every two
    ''' hours on a thread-pool thread to prune finished uploads.
    ''' </summary>
    Private WithEvents _clearUpTimer As Timers.Timer
    ''' <summary>
    ''' Guards only the lazy creation of _httpClient; token and error fields are written outside it.
    ''' </summary>
    Protected _lock As New Object()
    Protected _lastGlobalWebSettings As GlobalWebSettings

    Private Shared keepAliveLock As New Object()
    Private Shared lastKeepAliveTime As DateTime = DateTime.MinValue

    ''' <summary>
    ''' Every trailing slash is stripped, so GetWebApiPath and OpenObjectInWebApp can add exactly
    ''' one "/" of their own; a null or empty URL leaves _webapiurl as Nothing.
    ''' </summary>
    Public Sub New(ByVal webapiurl As String, ByVal username As String, ByVal password As String,
                   ByVal sslIgnoreCertErr As Boolean)
        _username = username
        _password = password
        _sslIgnoreCertErr = sslIgnoreCertErr
        If (Not String.IsNullOrEmpty(webapiurl)) Then
            _webapiurl = webapiurl.TrimEnd("/"c)
        End If

        Init()
    End Sub

    ''' <summary>
    ''' Creates the upload queue, the finished list and their two locks before any form can be
    ''' added, and starts the cleanup timer.
    ''' </summary>
    Private Sub Init()
        _uploadQueue = New ConcurrentQueue(Of ShortCutUploadForm)()
        _finishedUploads = New List(Of ShortCutUploadForm)()

        _uploadlock = New Object()
        _finishTimerLock = New Object()

        _clearUpTimer = New Timers.Timer()
        _clearUpTimer.Interval = TimeSpan.FromHours(2).TotalMilliseconds
        _clearUpTimer.Start()

        _countUploadingFiles = 0
        _lastUploadedFileName = Nothing
    End Sub

    ''' <summary>
    ''' Returns Nothing rather than a Task when the table is not allowed, the id is not positive or
    ''' no branch matches, so a caller must check for Nothing before awaiting the result.
    ''' </summary>
    Public Function OpenObjectIneasyjob(ByVal idtable As Integer, ByVal idobject As Integer) As Task
        If Not GetAllowOpenIneasyjob(idtable) Then Return Nothing
        If (idobject <= 0) Then Return Nothing

        Dim command As String = Nothing

        ' Example: idtable 4 with idobject 12 builds the OpenJob command ending in "?id=12", which
        ' is passed to ForwardeasyjobCommand.
        If idtable = 1 Then
            command = "easyjob:OpenAddress?id=" & idobject
        ElseIf idtable = e_Table.StockType Then
            command = "easyjob:OpenItem?id=" & idobject
        ElseIf idtable = e_Table.Project Then
            command = "easyjob:OpenProject?id=" & idobject
        ElseIf idtable = 4 Then
            command = "easyjob:OpenJob?id=" & idobject
        ElseIf idtable = 6 Then
            command = "easyjob:OpenInvoice?id=" & idobject
        ElseIf idtable = 16 Then
            command = "easyjob:OpenService?id=" & idobject
        ElseIf idtable = 17 Then
            command = "easyjob:OpenPurchaseOrder?id=" & idobject
        ElseIf idtable = 23 Then
            command = "easyjob:OpenPurchaseInvoice?id=" & idobject
        ElseIf idtable = 34 Then
            command = "easyjob:OpenActivity?id=" & idobject
        ElseIf idtable = 103 Then
            command = "easyjob:OpenLead?id=" & idobject
        Else
            Return Nothing
        End If

        If (String.IsNullOrEmpty(command)) Then Return Nothing

        Return ForwardeasyjobCommand(command)
    End Function

    Friend Function OpenObjectInWebApp(ByVal idtable As Integer, ByVal idobject As Integer) As Boolean
        If Not GetAllowOpenInWebApp(idtable) Then Return False
        If (idobject <= 0) Then Return False

        Dim url As String = Nothing

        ' Example: table 103 with idobject 7 gives the fragment "#/lead/7", so Functions.OpenUrl
        ' receives WebApiUrl & "/#/lead/7" and its result is returned.
        If idtable = 1 Then
            url = "#/address/" & idobject
        ElseIf idtable = e_Table.StockType Then
            url = "#/items/" & idobject
        ElseIf idtable = e_Table.Project Then
            url = "#/project/" & idobject
        ElseIf idtable = 34 Then
            url = "#/activity/" & idobject
        ElseIf idtable = 103 Then
            url = "#/lead/" & idobject
        Else
            Return False
        End If

        If (String.IsNullOrEmpty(url)) Then Return False

        Return Functions.OpenUrl(Me.WebApiUrl & "/" & url)
    End Function

    ''' <summary>
    ''' Not Async: a valid cached token yields an already completed True with no I/O, while a
    ''' missing or expired one runs the whole RequestTokenAsync flow, which may raise
    ''' OnSamlLoginRequired.
    ''' </summary>
    Protected Function CheckTokenValidationAsync() As Task(Of Boolean)
        ' Token still valid?
        If (Not String.IsNullOrEmpty(_accessToken) AndAlso _accessTokenValidUntil > DateTime.Now) Then
            Return Task.FromResult(True)
        End If

        ' Token invalid, request new
        Return RequestTokenAsync()
    End Function

    ''' <summary>
    ''' Shape of the /token reply, which _ExecuteRequest reads with ReadFromJsonAsync; expires_in is
    ''' in seconds, as SetAccessToken adds it with AddSeconds.
    ''' </summary>
    Protected Class AccessTokenResponse
        Public Property expires_in As Integer
        Public Property access_token As String
        Public Property userName As String
        Public Property refresh_token As String
    End Class

    ''' <summary>
    ''' Stores the token and its expiry, then saves the refresh token so a later RequestTokenAsync
    ''' can use the refresh_token grant; a reply without refresh_token overwrites the saved one with
    ''' Nothing, so the next renewal falls back to SAML or password login.
    ''' </summary>
    Protected Overridable Sub SetAccessToken(ByVal res As AccessTokenResponse)
        _accessToken = res.access_token
        _accessTokenValidUntil = DateTime.Now.AddSeconds(res.expires_in)

        ApplicationSettings.Current.WebApi_RefreshToken = res.refresh_token
        ApplicationSettings.Current.Save()

        RaiseEvent NewAccessTokenReceived()
    End Sub

    Public Event NewAccessTokenReceived()

    ''' <summary>
    ''' Prefixes relpath with the api.json base and keeps _ExecuteRequest's defaults: JSON content
    ''' type, authenticated, no SignalR id.
    ''' </summary>
    Protected Overridable Function ExecuteWebApiRequest(Of TReq, TRes)(ByVal relpath As String, ByVal method As HttpMethod, ByVal reqobj As TReq, ByVal contextInformation As String) As Task(Of TRes)
        Return _ExecuteRequest(Of TReq, TRes)(GetWebApiPath(relpath), method, reqobj, contextInformation)
    End Function

    ''' <summary>
    ''' Feeds LastError, LastReadableError and LastException, and writes the log text to the event
    ''' log only when it is non-empty.
    ''' </summary>
    Protected Sub HandleError(ByVal ex As Exception, ByVal contextInformation As String)
        Dim errorInfo = GetHandleError(ex, contextInformation)
        Me._lastError = errorInfo.Item1
        Me._lastReadableError = errorInfo.Item2
        Me._lastException = ex

        If (Not String.IsNullOrEmpty(Me._lastError)) Then
            Logging.WriteEventLog(Me._lastError, EventLogEntryType.Error)
        End If
    End Sub

    ''' <summary>
    ''' Returns the log text and the readable text as a pair. For exceptions other than
    ''' HttpRequestException, the whole InnerException chain is written out, followed by the
    ''' outermost stack trace, while the readable text is always the outermost message.
    ''' </summary>
    Protected Function GetHandleError(ByVal ex As Exception, ByVal contextInformation As String) As Tuple(Of String, String)
        If ex Is Nothing Then Return Nothing

        Dim readableError As String = Nothing
        Dim log As String = Nothing

        ' The exact type is compared, so a subclass of HttpRequestException takes the
        ' chain-walking branch below.
        If ex.GetType() Is GetType(Net.Http.HttpRequestException) Then
            Dim sb As New StringBuilder()
            sb.Append("Context: ")
            sb.Append(contextInformation)

            ' net48's HttpRequestException carries no status code: a refused status is answered by
            ' HandleHttpClientError, so this one stems from the connection.

            sb.AppendLine("Error message:")
            sb.Append(ex.Message)
            log = sb.ToString()

            readableError = ex.Message
        Else
            Dim sb As New StringBuilder()
            sb.Append("Context: ")
            sb.Append(contextInformation)

            Dim currException = ex
            Do While (Not currException Is Nothing)
                If (sb.Length > 0) Then
                    sb.AppendLine()
                    sb.AppendLine(" -- INNER EXCEPTION --")
                End If

                sb.AppendLine(currException.Message)

                ' ReadableError shows the top error message to the user
                readableError = ex.Message

                ' Next
                currException = currException.InnerException
            Loop

            sb.AppendLine()
            sb.AppendLine("Stacktrace")
            sb.AppendLine(ex.StackTrace)

            log = sb.ToString()
        End If

        Return Tuple.Create(log, readableError)
    End Function

    ''' <summary>
    ''' Example: base "B" and relPath "ShortCuts/Upload?id=5" give
    ''' "B/api.json/ShortCuts/Upload?id=5".
    ''' </summary>
    Protected Function GetWebApiPath(ByVal relPath As String) As String
        Return _webapiurl & "/api.json/" & relPath
    End Function

    ''' <summary>
    ''' Response headers are searched before content headers, only the first value is parsed, and
    ''' only a quoted filename= parameter matches; an unquoted or filename* form gives Nothing, and
    ''' DownloadFile then falls back to a temporary file name.
    ''' </summary>
    Protected Function GetFileNameFromHeaders(ByVal res As HttpResponseMessage) As String
        Dim tmp As IEnumerable(Of String) = Nothing
        If res.Headers.TryGetValues("Content-Disposition", tmp) = False Then
            If res.Content.Headers.TryGetValues("Content-Disposition", tmp) = False Then
                Return Nothing
            End If
        End If

        If (tmp Is Nothing OrElse tmp.Count <= 0 OrElse String.IsNullOrEmpty(tmp.ElementAtOrDefault(0))) Then Return Nothing

        ' Regex is searching for -> filename="Kopieren von cdmeta.txt"
        Dim filenameRegex As New Regex("filename=""([^""]+)""", RegexOptions.IgnoreCase)
        Dim filenameMatch As Match = filenameRegex.Match(tmp.ElementAtOrDefault(0))
        If (filenameMatch.Success = False) Then Return Nothing

        ' Groups[0] is the whole text, e.g. -> filename="Kopieren von cdmeta.txt"
        ' Groups[1] is the filename quoted, e.g. -> "Kopieren von cdmeta.txt"
        ' Groups[2..n] are the parts inside Paranthesis (...)
        If (filenameMatch.Groups Is Nothing OrElse filenameMatch.Groups.Count < 1) Then Return Nothing

        ' Groups(1) holds the characters between the quotes, without the quote marks.
        Return filenameMatch.Groups(1).Value
    End Function

    ''' <summary>
    ''' Headers go on each HttpRequestMessage rather than on the shared client, so this runs per
    ''' request; downloads pass sentClientTime False to omit the timestamp, and acceptHeader is sent
    ''' exactly as given.
    ''' </summary>
    Protected Overridable Sub FillWebApiRequestHeaders(ByVal headers As HttpRequestHeaders,
                                                       Optional ByVal sentClientTime As Boolean = True,
                                                       Optional ByVal acceptHeader As String = "")
        'Context header
        headers.Add("ej-webapi-client", "RemoteApp")
        If (sentClientTime) Then
            headers.Add("ej-client-time", DateTime.UtcNow.ToString("yyyy-MM-ddTHH:mm:ss.fffZ"))
        End If

        ' Machine name and user name are joined by a hyphen and lower-cased, so PC1 and Admin give
        ' "pc1-admin".
        headers.Add("ej-req-context", String.Format("{0}-{1}", My.Computer.Name, _username).ToLower())
        headers.Add("Accept", acceptHeader)

        Try
            ' Only a Language of 1 sends "en"; any other value, including none, sends "de", and an
            ' exception while reading the settings leaves the header out.
            If ApplicationSettings.Current.Language = 1 Then
                headers.Add("Accept-Language", "en")
            Else
                headers.Add("Accept-Language", "de")
            End If
        Catch ex As Exception
            'Better be safe than sorry
        End Try
    End Sub

#Region "IDisposable Support"
    Protected _disposed As Boolean

    ''' <summary>
    ''' Releases the client and the timer only when disposing is True; once _disposed is set,
    ''' further calls do nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me._disposed Then
            If disposing AndAlso Not Me._httpClient Is Nothing Then
                Me._httpClient.Dispose()
                Me._httpClient = Nothing
            End If
            If disposing Then _clearUpTimer.Dispose()
            Me._disposed = True
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
