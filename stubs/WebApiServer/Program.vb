' Stand-in for the WebApi server the program talks to: token grants, the api.json calls, the
' sign-in service, shortcut uploads and downloads, and the SignalR hub remoteAppHub. Answers are
' computed from data.json (overridable on the command line, e.g. --GenVersion 1 --SAMLAuthEnabled true,
' --ServerSentEventsOnly true for a hub without WebSockets) and from what it received. Addresses under
' /standin/ exist only here: they send executeCommand to the connected programs and show what the
' server received and the current two-factor codes. The classic SignalR protocol of servers before
' GenVersion 2 is in ClassicSignalR.vb.
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text.Json
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Http.Connections
Imports Microsoft.AspNetCore.Routing
Imports Microsoft.AspNetCore.SignalR
Imports Microsoft.Extensions.Configuration
Imports Microsoft.Extensions.DependencyInjection
Imports Microsoft.Extensions.Logging

''' <summary>
''' The hub remoteAppHub; it only counts the connected programs.
''' </summary>
Public Class RemoteAppHub
    Inherits Hub

    Public Shared ReadOnly Connected As New Concurrent.ConcurrentDictionary(Of String, Boolean)

    Public Overrides Function OnConnectedAsync() As Task
        Connected(Context.ConnectionId) = True
        Return MyBase.OnConnectedAsync()
    End Function

    Public Overrides Function OnDisconnectedAsync(exception As Exception) As Task
        Dim removed As Boolean
        Connected.TryRemove(Context.ConnectionId, removed)
        Return MyBase.OnDisconnectedAsync(exception)
    End Function
End Class

Public Module Program

    Private ReadOnly JsonOptions As New JsonSerializerOptions With {.PropertyNamingPolicy = Nothing}
    Private Data As StandInData
    Private State As ServerState
    Private Hub As IHubContext(Of RemoteAppHub)

    Public Sub Main(args As String())
        Dim builder = WebApplication.CreateBuilder(args)
        builder.Configuration.AddJsonFile(Path.Combine(AppContext.BaseDirectory, "data.json"), optional:=False)
        builder.Configuration.AddCommandLine(args, New Dictionary(Of String, String) From {
            {"--GenVersion", "Global:GenVersion"},
            {"--SAMLAuthEnabled", "Global:SAMLAuthEnabled"},
            {"--SamlRefused", "Saml:Refused"},
            {"--TokenLifetimeSeconds", "TokenLifetimeSeconds"},
            {"--ServerSentEventsOnly", "ServerSentEventsOnly"}})
        builder.Services.AddSignalR()
        builder.Logging.SetMinimumLevel(LogLevel.Warning)
        Data = builder.Configuration.Get(Of StandInData)()
        State = New ServerState(Data.TokenSigningKey)

        Dim app = builder.Build()
        Hub = app.Services.GetRequiredService(Of IHubContext(Of RemoteAppHub))()

        ' The hub takes only a valid bearer token (header, or query for WebSockets).
        app.Use(Function(ctx As HttpContext, nextStep As RequestDelegate) As Task
                    If ctx.Request.Path.StartsWithSegments("/signalr/remoteAppHub") Then
                        Dim token = BearerToken(ctx)
                        If String.IsNullOrEmpty(token) Then token = ctx.Request.Query("access_token")
                        If State.UserOfToken(token) Is Nothing Then
                            ctx.Response.StatusCode = 401
                            Return Task.CompletedTask
                        End If
                    End If
                    Return nextStep(ctx)
                End Function)

        app.MapPost("/token", New RequestDelegate(AddressOf TokenAsync))
        app.MapGet("/api.json/Common/GetGlobalWebSettings", New RequestDelegate(Function(ctx) WriteJson(ctx, Data.Global)))
        MapAuthorized(app, "GET", "/api.json/Common/GetWebSettings", AddressOf GetWebSettings)
        MapAuthorized(app, "POST", "/api.json/Common/KeepAlive", AddressOf KeepAlive)
        MapAuthorized(app, "POST", "/api.json/Common/Logout", AddressOf Logout)
        MapAuthorized(app, "POST", "/api.json/Common/SendCommand", AddressOf SendCommandAsync)
        MapAuthorized(app, "GET", "/api.json/ShortCuts/GetFormData", AddressOf GetFormData)
        MapAuthorized(app, "GET", "/api.json/DMS/Details", AddressOf DmsDetails)
        MapAuthorized(app, "GET", "/api.json/Common/AutoComplete", AddressOf AutoComplete)
        MapAuthorized(app, "GET", "/api.json/Projects/RecentList", AddressOf RecentList)
        MapAuthorized(app, "POST", "/api.json/ShortCuts/Upload", AddressOf UploadAsync)
        MapAuthorized(app, "GET", "/shortcuts/download/{id:int}", AddressOf DownloadAsync)
        app.MapGet("/api.json/saml/login", New RequestDelegate(AddressOf SamlLogin))
        app.MapGet("/api.json/saml/LoginNativeClient", New RequestDelegate(Function(ctx) WriteHtml(ctx, "Sign-in finished.")))
        app.MapGet("/sharepoint/{**path}", New RequestDelegate(Function(ctx) WriteHtml(ctx, "<button data-automationid=""uploadCommand"">Upload</button>")))
        app.MapHub(Of RemoteAppHub)("/signalr/remoteAppHub", Sub(o) If Data.ServerSentEventsOnly Then o.Transports = HttpTransportType.ServerSentEvents)
        ClassicSignalR.Map(app, Function(ctx) State.UserOfToken(BearerToken(ctx)))

        app.MapPost("/standin/execute", New RequestDelegate(AddressOf ExecuteAsync))
        app.MapGet("/standin/state", New RequestDelegate(Function(ctx) WriteJson(ctx, New With {
            .Commands = State.Commands.ToArray(),
            .Connections = RemoteAppHub.Connected.Count + ClassicSignalR.Connections.Count,
            .KeepAlives = State.KeepAlives.ToArray(),
            .Uploads = State.Uploads.Values.OrderBy(Function(u) u.ID).ToArray()})))
        app.MapGet("/standin/totp", New RequestDelegate(Function(ctx)
                                                            Dim code As String = Nothing
                                                            State.TotpCodes.TryGetValue(ctx.Request.Query("user").ToString().ToLowerInvariant(), code)
                                                            Return WriteJson(ctx, code)
                                                        End Function))
        app.Run()
    End Sub

#Region "Helpers"

    Private Function WriteJson(ctx As HttpContext, value As Object, Optional status As Integer = 200) As Task
        ctx.Response.StatusCode = status
        ctx.Response.ContentType = "application/json; charset=utf-8"
        Return ctx.Response.WriteAsync(JsonSerializer.Serialize(value, If(value Is Nothing, GetType(Object), value.GetType()), JsonOptions))
    End Function

    Private Function WriteHtml(ctx As HttpContext, body As String) As Task
        ctx.Response.ContentType = "text/html; charset=utf-8"
        Return ctx.Response.WriteAsync("<!DOCTYPE html><html><body>" & body & "</body></html>")
    End Function

    Private Function WriteTokenError(ctx As HttpContext, errorCode As String, description As String) As Task
        Return WriteJson(ctx, New With {.error = errorCode, .error_description = description}, 400)
    End Function

    Private Function BearerToken(ctx As HttpContext) As String
        Dim header = ctx.Request.Headers.Authorization.ToString()
        If header.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase) Then Return header.Substring(7).Trim()
        Return Nothing
    End Function

    Private Function NewSecret() As String
        Return Convert.ToHexString(RandomNumberGenerator.GetBytes(24))
    End Function

    Private Function QueryInt(ctx As HttpContext, name As String) As Integer
        Dim value As Integer
        Integer.TryParse(ctx.Request.Query(name).ToString(), value)
        Return value
    End Function

    ''' <summary>
    ''' Maps a call that needs a valid bearer token; the handler gets the token's user. 401 otherwise.
    ''' </summary>
    Private Sub MapAuthorized(app As WebApplication, method As String, pattern As String, handler As Func(Of HttpContext, String, Task))
        app.MapMethods(pattern, {method}, New RequestDelegate(Function(ctx)
                                                                  Dim user = State.UserOfToken(BearerToken(ctx))
                                                                  If user Is Nothing Then
                                                                      ctx.Response.StatusCode = 401
                                                                      Return Task.CompletedTask
                                                                  End If
                                                                  Return handler(ctx, user)
                                                              End Function))
    End Sub

#End Region

#Region "Tokens and sign-in"

    Private Async Function TokenAsync(ctx As HttpContext) As Task
        Dim form = Await ctx.Request.ReadFormAsync()
        Dim userName As String = Nothing

        Select Case form("grant_type").ToString()
            Case "password"
                Dim user = Data.FindUser(form("username"))
                If user Is Nothing OrElse user.Password <> form("password").ToString() Then
                    Await WriteTokenError(ctx, "invalid_grant", "The user name or password is incorrect.")
                    Return
                End If
                If user.TwoFactor Then
                    ' Where a time-based one-time password is derived by an authenticator from a
                    ' shared secret and the clock, the code here is random, kept under the
                    ' lower-cased user name until it is used, and shown on the console and at
                    ' /standin/totp.
                    Dim key = user.UserName.ToLowerInvariant()
                    Dim expected As String = Nothing
                    Dim given = form("totp").ToString()
                    If String.IsNullOrEmpty(given) OrElse Not State.TotpCodes.TryGetValue(key, expected) OrElse expected <> given Then
                        ' Plays the user's authenticator: a fresh one-time code, accepted once.
                        Dim code = RandomNumberGenerator.GetInt32(0, 1000000).ToString("000000")
                        State.TotpCodes(key) = code
                        System.Console.WriteLine("Two-factor code for {0}: {1}", user.UserName, code)
                        Await WriteTokenError(ctx, "missing_totp", "A valid two-factor code is required.")
                        Return
                    End If
                    State.TotpCodes.TryRemove(key, expected)
                End If
                userName = user.UserName
            Case "refresh_token"
                Dim refreshToken = form("refresh_token").ToString()
                userName = State.UserOfToken(refreshToken, "refresh")
                If userName Is Nothing OrElse Not State.RevokedTokens.TryAdd(refreshToken, True) Then
                    Await WriteTokenError(ctx, "invalid_grant", "The refresh token is invalid or was used.")
                    Return
                End If
            Case "authorization_code"
                Dim entry As Tuple(Of String, DateTime) = Nothing
                If Not State.AuthorizationCodes.TryRemove(form("code").ToString(), entry) OrElse entry.Item2 < DateTime.UtcNow Then
                    Await WriteTokenError(ctx, "invalid_grant", "The sign-in code is invalid, expired or was used.")
                    Return
                End If
                userName = entry.Item1
            Case Else
                Await WriteTokenError(ctx, "unsupported_grant_type", "The grant type is not supported.")
                Return
        End Select

        Await WriteJson(ctx, New With {
            .access_token = State.IssueToken("access", userName, TimeSpan.FromSeconds(Data.TokenLifetimeSeconds)),
            .expires_in = Data.TokenLifetimeSeconds,
            .userName = userName,
            .refresh_token = State.IssueToken("refresh", userName, TimeSpan.FromDays(30))})
    End Function

    ''' <summary>
    ''' The sign-in service: the configured user signs in and gets a one-time code, or the refusal.
    ''' </summary>
    Private Function SamlLogin(ctx As HttpContext) As Task
        ' No identity provider or SAML assertion takes part here: the configured Saml.UserName is
        ' signed in directly, where a SAML sign-in goes through an identity provider's signed
        ' assertion.
        Dim target As String
        If Data.Saml.Refused OrElse Data.FindUser(Data.Saml.UserName) Is Nothing Then
            target = "/api.json/saml/LoginNativeClient?error=" & Uri.EscapeDataString("Sign-in was refused.")
        Else
            Dim code = NewSecret()
            State.AuthorizationCodes(code) = Tuple.Create(Data.FindUser(Data.Saml.UserName).UserName, DateTime.UtcNow.AddMinutes(2))
            target = "/api.json/saml/LoginNativeClient?code=" & code
        End If
        ctx.Response.Redirect(target)
        Return Task.CompletedTask
    End Function

    Private Function Logout(ctx As HttpContext, user As String) As Task
        State.RevokedTokens.TryAdd(BearerToken(ctx), True)
        Return WriteJson(ctx, True)
    End Function

#End Region

#Region "api.json"

    Private Function GetWebSettings(ctx As HttpContext, userName As String) As Task
        Dim user = Data.FindUser(userName)
        Return WriteJson(ctx, New With {.LNG = user.LNG, .AzureSettings = New With {.ApplicationID = If(String.IsNullOrEmpty(user.TenantID), "", "standin-app"), .TenantID = user.TenantID}})
    End Function

    Private Function KeepAlive(ctx As HttpContext, userName As String) As Task
        State.KeepAlives.Enqueue(userName)
        Return WriteJson(ctx, True)
    End Function

    Private Async Function SendCommandAsync(ctx As HttpContext, userName As String) As Task
        Dim body = Await JsonSerializer.DeserializeAsync(Of JsonElement)(ctx.Request.Body)
        State.Commands.Enqueue(body.GetProperty("Command").GetString())
        ctx.Response.StatusCode = 204
    End Function

    Private Function GetFormData(ctx As HttpContext, userName As String) As Task
        Dim idTable = QueryInt(ctx, "idtable")
        Dim obj = Data.FindObject(idTable, QueryInt(ctx, "id"))
        Dim table = Data.Tables.FirstOrDefault(Function(t) t.Id = idTable)
        Return WriteJson(ctx, New With {
            .ObjectCaption = obj?.Caption,
            .ShortcutMetaTypeSelection = If(table Is Nothing, New List(Of ShortcutMetaType), table.ShortcutMetaTypes),
            .TableSelection = Data.Tables.Select(Function(t) New With {.Id = t.Id, .Caption = t.Caption}).ToArray(),
            .AllowShortCutUpload = obj IsNot Nothing AndAlso obj.AllowShortCutUpload})
    End Function

    Private Function DmsDetails(ctx As HttpContext, userName As String) As Task
        Dim idTable = QueryInt(ctx, "table")
        Dim idObject = QueryInt(ctx, "id")
        Dim dms = Data.DMS.FirstOrDefault(Function(d) d.IdTable = idTable AndAlso d.IdObject = idObject)
        If dms Is Nothing Then dms = New DMSEntry With {.IdTable = idTable, .IdObject = idObject}
        Dim webUrl = dms.WebUrl
        If Not String.IsNullOrEmpty(webUrl) AndAlso webUrl.StartsWith("/") Then webUrl = $"{ctx.Request.Scheme}://{ctx.Request.Host}{Uri.EscapeUriString(webUrl)}"
        Return WriteJson(ctx, New With {.IdObject = dms.IdObject, .IdTable = dms.IdTable, .ProviderType = dms.ProviderType,
                                        .Parameter1 = CStr(Nothing), .Parameter2 = CStr(Nothing), .Parameter3 = CStr(Nothing), .WebUrl = webUrl})
    End Function

    Private Function AutoComplete(ctx As HttpContext, userName As String) As Task
        Dim idTable = QueryInt(ctx, "table")
        Dim text = ctx.Request.Query("searchtext").ToString()
        Return WriteJson(ctx, Data.Objects.
                         Where(Function(o) o.IdTable = idTable AndAlso o.Caption.Contains(text, StringComparison.OrdinalIgnoreCase)).
                         Select(Function(o) New With {.Id = o.Id, .Caption = o.Caption}).ToArray())
    End Function

    Private Function RecentList(ctx As HttpContext, userName As String) As Task
        Return WriteJson(ctx, Data.RecentProjects.
                         Select(Function(id) Data.FindObject(3, id)).Where(Function(o) o IsNot Nothing).
                         Select(Function(o) New With {.IdProject = o.Id, .Number = o.Number, .Caption = o.Caption}).ToArray())
    End Function

    Private Async Function UploadAsync(ctx As HttpContext, userName As String) As Task
        Dim idTable = QueryInt(ctx, "table")
        Dim idObject = QueryInt(ctx, "id")
        Dim form = Await ctx.Request.ReadFormAsync()
        Dim obj = Data.FindObject(idTable, idObject)
        Dim file = form.Files("file")
        If obj Is Nothing OrElse Not obj.AllowShortCutUpload Then
            Await WriteJson(ctx, New With {.Success = False, .ID = 0, .Message = "Uploads are not allowed for this object."})
            Return
        End If
        If file Is Nothing Then
            Await WriteJson(ctx, New With {.Success = False, .ID = 0, .Message = "No file was sent."})
            Return
        End If

        Dim content As New MemoryStream()
        Await file.CopyToAsync(content)
        Dim upload As New StoredUpload With {
            .ID = Threading.Interlocked.Increment(State.NextUploadId),
            .IdTable = idTable, .IdObject = idObject,
            .SetDefault = ctx.Request.Query("setdefault").ToString() = "true",
            .FileName = file.FileName,
            .Caption = form("caption"), .Description = form("description"),
            .Printable = form("printable").ToString() = "true",
            .IdShortcutMetaTypes = form("idshortcutmetatypes[]").Select(Function(v) Integer.Parse(v)).ToArray(),
            .UserName = userName,
            .Content = content.ToArray()}
        State.Uploads(upload.ID) = upload
        Await WriteJson(ctx, New With {.Success = True, .ID = upload.ID, .Message = CStr(Nothing)})
    End Function

    Private Async Function DownloadAsync(ctx As HttpContext, userName As String) As Task
        Dim upload As StoredUpload = Nothing
        If Not State.Uploads.TryGetValue(CInt(ctx.Request.RouteValues("id")), upload) Then
            ctx.Response.StatusCode = 404
            Return
        End If
        ctx.Response.ContentType = "application/octet-stream"
        ctx.Response.Headers.ContentDisposition = $"attachment; filename=""{upload.FileName}"""
        Await ctx.Response.Body.WriteAsync(upload.Content)
    End Function

#End Region

    ''' <summary>
    ''' Sends executeCommand(text) to every connected program; the request body is the command.
    ''' </summary>
    Private Async Function ExecuteAsync(ctx As HttpContext) As Task
        Dim command = Await New StreamReader(ctx.Request.Body).ReadToEndAsync()
        Await Hub.Clients.All.SendAsync("executeCommand", command)
        ClassicSignalR.Broadcast("remoteAppHub", "executeCommand", command)
        ctx.Response.StatusCode = 204
    End Function

End Module
