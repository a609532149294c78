Option Strict On

Imports System.Net.Http
Imports System.Net.Http.Json
Imports System.Text
Imports System.Security.Cryptography
Imports System.Text.Json
Imports Newtonsoft.Json
Imports System.Net
Imports System.IO
Imports Microsoft.AspNetCore.SignalR.Client
Imports System.Net.Security
Imports System.Timers.Timer
Imports System.Reflection
Imports System.Threading.Tasks

Partial Public Class ejWebApiHttp

    ''' <summary>
    ''' Chooses one grant in this order: a pending authorization code, the saved refresh token,
    ''' then, after fetching the global web settings, SAML through OnSamlLoginRequired or the
    ''' password grant with an optional TOTP code. With none of these it returns False without
    ''' sending anything. Values are escaped with Uri.EscapeDataString into a form-encoded body for
    ''' /token.
    ''' </summary>
    Private Async Function RequestTokenAsync() As Task(Of Boolean)
        Dim postBody As String
        If (Not String.IsNullOrEmpty(_currentAuthCode)) Then
            postBody = String.Format("grant_type={0}&code={1}", "authorization_code", System.Uri.EscapeDataString(_currentAuthCode))
        ElseIf (Not String.IsNullOrEmpty(ApplicationSettings.Current.WebApi_RefreshToken)) Then
            postBody = String.Format("grant_type={0}&refresh_token={1}&client_id=TokenBasedAuthentication", "refresh_token", System.Uri.EscapeDataString(ApplicationSettings.Current.WebApi_RefreshToken))
        Else
            ' Global settings are fetched only in this branch, so a saved refresh token or pending
            ' code never leads to the SAML check.
            Dim globSettings = Await GetLastGlobalWebSettings()
            If (globSettings IsNot Nothing AndAlso globSettings.SAMLAuthEnabled = True) Then
                Dim args As New SamlLoginRequiredEventArgs()
                args.WebApiUrl = Me._webapiurl
                RaiseEvent OnSamlLoginRequired(Me, args)
                ' Handled False means no handler took over the login, and the request ends without
                ' setting any error.
                If args.Handled = False Then
                    Return False
                End If

                ' The handler's error fills both error fields and clears the TOTP flag, so a SAML
                ' failure is never shown as a missing TOTP code.
                If Not String.IsNullOrEmpty(args.ErrorString) Then
                    _lastError = args.ErrorString
                    _lastReadableError = args.ErrorString
                    _TOTPTokenRequested = False
                    Return False
                End If

                postBody = String.Format("grant_type={0}&code={1}", "authorization_code", System.Uri.EscapeDataString(args.AuthCode))
            ElseIf Not String.IsNullOrEmpty(Me._username) AndAlso (Not Me._password Is Nothing) Then
                postBody = String.Format("grant_type={0}&username={1}&password={2}", "password", System.Uri.EscapeDataString(Me._username), System.Uri.EscapeDataString(Me._password))
                If (Not String.IsNullOrEmpty(Me._totpcode)) Then
                    postBody = postBody & String.Format("&totp={0}", System.Uri.EscapeDataString(Me._totpcode))
                End If
            Else
                Return False
            End If
        End If

        ' anonymous True skips the token check and the Authorization header, which would otherwise
        ' call back into this method; a non-success reply returns Nothing after
        ' HandleHttpClientError, which is where a missing_totp answer sets TOTPTokenRequested.
        Dim tokenResponse As AccessTokenResponse = Await _ExecuteRequest(Of String, AccessTokenResponse)(_webapiurl & "/token", HttpMethod.Post, postBody, "RequestTokenAsync", "application/x-www-form-urlencoded", True)

        If tokenResponse IsNot Nothing Then
            SetAccessToken(tokenResponse)

            ' The new token is already stored, so this authenticated call passes
            ' CheckTokenValidationAsync without coming back here.
            Dim userWebSetings = Await GetUserWebSettingsAsync()
            ' SET MANIFEST LANGUAGE TO WEBSERVER LANGUAGE
            If (ApplicationSettings.Current.Language.HasValue = False OrElse ApplicationSettings.Current.Language.Value <> userWebSetings.LNG) Then
                ApplicationSettings.Current.Language = userWebSetings.LNG
                ApplicationSettings.Current.Save()
            End If

            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Shared request pipeline: makes sure the client exists, checks the token unless anonymous,
    ''' adds headers to the message, writes the body and maps the reply. A 204 reply returns a
    ''' NoContentResponse cast to TRes, so TRes must be Object or NoContentResponse or the cast
    ''' throws and ends in HandleError; other failures return Nothing with details in LastError.
    ''' </summary>
    Protected Async Function _ExecuteRequest(Of TReq, TRes)(ByVal url As String, ByVal method As HttpMethod, ByVal bodyreqobj As TReq, ByVal contextInformation As String,
                                                      Optional ByVal contentType As String = "application/json", Optional ByVal anonymous As Boolean = False, Optional ByVal signalRClientId As String = Nothing) As Task(Of TRes)
        ' Created under the lock so concurrent first calls share one client instead of each
        ' building its own.
        SyncLock _lock
            If _httpClient Is Nothing Then
                _httpClient = NewHttpClient()
            End If
        End SyncLock

        Try
            ' A failed renewal returns Nothing here without a new error entry; any error was
            ' already recorded by the token request.
            If anonymous = False AndAlso (Await CheckTokenValidationAsync()) = False Then
                Return Nothing
            End If

            Using request As New Net.Http.HttpRequestMessage(method, url)
                FillWebApiRequestHeaders(request.Headers, True, "application/json")
                If (Not String.IsNullOrEmpty(signalRClientId)) Then
                    request.Headers.Add("ej-signalr-id", signalRClientId)
                End If
                If anonymous = False Then
                    request.Headers.Add("Authorization", "Bearer " & _accessToken)
                End If

                ' A form-encoded POST needs TReq to be String, since the body is cast directly;
                ' any other type throws InvalidCastException and lands in HandleError. Other POST
                ' and PUT bodies are serialized with Newtonsoft, and other methods send no body
                ' even when one is passed.
                If (contentType = "application/x-www-form-urlencoded" AndAlso method = HttpMethod.Post) Then
                    request.Content = New StringContent(DirectCast(CObj(bodyreqobj), String), Encoding.UTF8, contentType)
                ElseIf (method = HttpMethod.Post OrElse method = HttpMethod.Put) Then
                    request.Content = New StringContent(JsonConvert.SerializeObject(bodyreqobj), Encoding.UTF8, contentType)
                End If

                Dim response As HttpResponseMessage = Await _httpClient.SendAsync(request)

                ' Success means status 200 to 205. Replies are read with System.Text.Json while
                ' request bodies are written with Newtonsoft, so model property names must suit
                ' both.
                If (CInt(response.StatusCode) >= 200 AndAlso CInt(response.StatusCode) <= 205) Then
                    If (response.StatusCode = HttpStatusCode.NoContent) Then
                        Return DirectCast(CObj(New ejWebApiHttp.NoContentResponse()), TRes)
                    Else
                        Return Await response.Content.ReadFromJsonAsync(Of TRes)()
                    End If
                Else
                    Await HandleHttpClientError(request, response)
                    Return Nothing
                End If
            End Using
        Catch ex As Exception
            HandleError(ex, contextInformation)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The one shared client every request uses, whichever request makes it first: certificate
    ''' errors ignored where the settings say so, and the program's user agent.
    ''' </summary>
    Private Function NewHttpClient() As HttpClient
        Dim client As HttpClient
        If (Me._sslIgnoreCertErr = True) Then
            Dim ignoreCertErrorsHandler As New HttpClientHandler()
            ignoreCertErrorsHandler.ServerCertificateCustomValidationCallback = Function(sender As Net.Http.HttpRequestMessage, cert As System.Security.Cryptography.X509Certificates.X509Certificate2, chain As System.Security.Cryptography.X509Certificates.X509Chain, sslPolicyErrors As Net.Security.SslPolicyErrors)
                                                                              Return True ' Return always true => Ignore SSL Errors
                                                                          End Function
            client = New HttpClient(ignoreCertErrorsHandler)
        Else
            client = New HttpClient()
        End If

        ' The product token carries the executing assembly's version string.
        client.DefaultRequestHeaders.UserAgent.Add(New System.Net.Http.Headers.ProductInfoHeaderValue("easyjobRSE", Assembly.GetExecutingAssembly().GetName().Version.ToString))
        Return client
    End Function

    Protected Async Function DownloadFile(ByVal url As String, ByVal method As HttpMethod, Optional ByVal targetFile As FileInfo = Nothing, Optional ByVal anonymous As Boolean = False) As Task(Of FileInfo)
        SyncLock _lock
            If _httpClient Is Nothing Then
                _httpClient = NewHttpClient()
            End If
        End SyncLock

        Try
            If anonymous = False AndAlso (Await CheckTokenValidationAsync()) = False Then
                Return Nothing
            End If

            Using request As New Net.Http.HttpRequestMessage(method, url)
                FillWebApiRequestHeaders(request.Headers, False, "*/*")
                ' Headers.Add muss auf Client frisch vorgenommen werden
                If anonymous = False Then
                    request.Headers.Add("Authorization", "Bearer " & _accessToken)
                End If

                Dim response As HttpResponseMessage = Await _httpClient.SendAsync(request)
                If (CInt(response.StatusCode) >= 200 AndAlso CInt(response.StatusCode) <= 205) Then
                    If targetFile Is Nothing Then
                        Dim targetFilePath As String = Nothing
                        Dim targetFileName = Path.GetFileName(GetFileNameFromHeaders(response))
                        Dim tempDir As String = Path.GetFullPath(Path.GetTempPath())
                        If Not String.IsNullOrEmpty(targetFileName) Then
                            targetFilePath = Path.GetFullPath(Path.Combine(tempDir, targetFileName))
                        End If

                        ' Path.GetFileName already drops directories, and this check also rejects
                        ' names that resolve elsewhere: ".." combined with the temp folder
                        ' resolves to its parent, whose directory differs from the temp folder, so
                        ' a temp file name is used. The trailing separator is trimmed because
                        ' GetDirectoryName returns the folder without one.
                        If targetFilePath IsNot Nothing AndAlso String.Equals(Path.GetDirectoryName(targetFilePath), tempDir.TrimEnd(Path.DirectorySeparatorChar), StringComparison.OrdinalIgnoreCase) Then
                            If File.Exists(targetFilePath) Then
                                File.Delete(targetFilePath)
                            End If
                        Else
                            targetFilePath = Path.GetTempFileName()
                        End If

                        targetFile = New FileInfo(targetFilePath)
                    End If

                    ' FileMode.Create truncates an existing file, so a caller's targetFile is
                    ' overwritten rather than appended to.
                    Using targetFileStream = New FileStream(targetFile.FullName, FileMode.Create, FileAccess.Write)
                        Await response.Content.CopyToAsync(targetFileStream)
                    End Using

                    Return targetFile
                Else
                    Await HandleHttpClientError(request, response)
                    Return Nothing
                End If
            End Using
        Catch ex As Exception
            HandleError(ex, String.Format("Downloading file: {0}", url))
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Like HandleError but for non-success replies, and it also sets TOTPTokenRequested, so every
    ''' handled HTTP error either sets or clears that flag.
    ''' </summary>
    Protected Async Function HandleHttpClientError(ByVal req As Net.Http.HttpRequestMessage, ByVal res As Net.Http.HttpResponseMessage) As Task
        Dim errorInfo = Await GetHandleHttpClientError(req, res)
        Me._lastError = errorInfo.Item1
        Me._lastReadableError = errorInfo.Item2
        Me._TOTPTokenRequested = errorInfo.Item3

        If (Not String.IsNullOrEmpty(_lastError)) Then
            Logging.WriteEventLog(_lastError, EventLogEntryType.[Error])
        End If
    End Function

    ''' <summary>
    ''' Builds a log of method, URL, request headers, status, response headers and body, plus a
    ''' readable text and the TOTP flag. The readable text is the server's error_description for a
    ''' 400 JSON reply and otherwise status plus reason, for example "404 Not Found". It stays empty
    ''' when there is no content, and if reading or parsing the body throws, the exception's message
    ''' is used and LastException is set here directly.
    ''' </summary>
    Protected Async Function GetHandleHttpClientError(ByVal req As Net.Http.HttpRequestMessage, ByVal res As Net.Http.HttpResponseMessage) As Task(Of Tuple(Of String, String, Boolean))
        Dim readableError As String = ""
        Dim error_totp As Boolean = False

        Dim sb As New StringBuilder()

        If Not req Is Nothing Then
            sb.AppendLine("## URL ##")
            sb.Append(req.Method.ToString())
            sb.Append(" ")
            sb.AppendLine(req.RequestUri.ToString())

            sb.AppendLine("## REQ HEADERS ##")
            For Each headervalue As KeyValuePair(Of String, IEnumerable(Of String)) In req.Headers
                sb.Append(headervalue.Key)
                sb.Append(":"c)
                If Not headervalue.Value Is Nothing Then
                    For Each hv1 In headervalue.Value
                        sb.Append(hv1)
                        sb.Append(" "c)
                    Next
                End If
                sb.AppendLine()
            Next
        End If

        sb.AppendLine("## STATUS ##")
        sb.Append(CInt(res.StatusCode).ToString())
        sb.Append(" ")
        sb.AppendLine(res.ReasonPhrase)

        If (Not res.Headers Is Nothing) Then
            sb.AppendLine("## RES HEADERS ##")
            For Each headervalue As KeyValuePair(Of String, IEnumerable(Of String)) In res.Headers
                sb.Append(headervalue.Key)
                sb.Append(":"c)
                If Not headervalue.Value Is Nothing Then
                    For Each hv1 In headervalue.Value
                        sb.Append(hv1)
                        sb.Append(" "c)
                    Next
                End If
                sb.AppendLine()
            Next
        End If

        Try
            If (Not res.Content Is Nothing) Then
                Dim tmpBody = Await res.Content.ReadAsStringAsync()
                ' MediaType excludes parameters, so "application/json; charset=utf-8" still counts
                ' as JSON, while types such as application/problem+json do not.
                Dim isJsonContent = (Not res.Content Is Nothing AndAlso Not res.Content.Headers Is Nothing AndAlso Not res.Content.Headers.ContentType Is Nothing AndAlso res.Content.Headers.ContentType.MediaType = "application/json")

                sb.AppendLine("## RES BODY ##")
                If isJsonContent Then
                    sb.AppendLine(tmpBody)
                ElseIf (Not String.IsNullOrEmpty(tmpBody)) Then
                    sb.Append(tmpBody.Substring(0, Math.Min(300, tmpBody.Length)))
                    If (tmpBody.Length >= 300) Then sb.Append("...")
                    sb.AppendLine()
                End If


                If res.StatusCode = HttpStatusCode.BadRequest AndAlso (Not String.IsNullOrEmpty(tmpBody)) AndAlso isJsonContent <> False Then
                    ' A 400 JSON body without error or error_description leaves the readable text
                    ' as Nothing and the flag False.
                    Dim ejError As AccessTokenErrorResponse = JsonConvert.DeserializeObject(Of AccessTokenErrorResponse)(tmpBody)
                    readableError = ejError.error_description
                    error_totp = ejError.[error] = "missing_totp"
                Else
                    readableError = CInt(res.StatusCode).ToString() & " " & res.ReasonPhrase
                End If
            End If

        Catch ex As Exception
            sb.AppendLine(ex.ToString())
            readableError = ex.Message
            _lastException = ex
        End Try

        Return Tuple.Create(sb.ToString(), readableError, error_totp)
    End Function

End Class
