' Stand-in WebApi server: the classic SignalR protocol at /signalr, as much as the program's
' ASP.NET SignalR client (2.x) needs to connect, receive hub messages and stop: negotiate (no
' WebSockets offered), connect/reconnect over server-sent events or long polling, start, send, ping,
' poll and abort. Every call needs a valid bearer token, as the other calls do.
Imports System.Collections.Concurrent
Imports System.Text.Json
Imports System.Threading
Imports System.Threading.Channels
Imports Microsoft.AspNetCore.Builder
Imports Microsoft.AspNetCore.Http
Imports Microsoft.AspNetCore.Routing

Public Class ClassicConnection
    Public Property ConnectionId As String
    Public Property UserName As String
    Public ReadOnly Messages As Channel(Of String) = Channel.CreateUnbounded(Of String)()
    Public MessageId As Integer
End Class

Public Module ClassicSignalR

    ''' <summary>The open classic connections by their connection token.</summary>
    Public ReadOnly Connections As New ConcurrentDictionary(Of String, ClassicConnection)

    Private _userOfRequest As Func(Of HttpContext, String)

    Public Sub Map(app As WebApplication, userOfRequest As Func(Of HttpContext, String))
        _userOfRequest = userOfRequest
        app.MapGet("/signalr/negotiate", Authorized(AddressOf Negotiate))
        app.MapGet("/signalr/connect", Authorized(Function(ctx) TransportAsync(ctx, True)))
        app.MapGet("/signalr/reconnect", Authorized(Function(ctx) TransportAsync(ctx, False)))
        app.MapPost("/signalr/poll", Authorized(Function(ctx) TransportAsync(ctx, False)))
        app.MapGet("/signalr/start", Authorized(Function(ctx) WriteJson(ctx, New With {.Response = "started"})))
        app.MapGet("/signalr/ping", New RequestDelegate(Function(ctx) WriteJson(ctx, New With {.Response = "pong"})))
        app.MapPost("/signalr/send", Authorized(AddressOf SendAsync))
        app.MapPost("/signalr/abort", Authorized(AddressOf Abort))
    End Sub

    ''' <summary>
    ''' Sends a hub call (hub, method, arguments) to every classic connection.
    ''' </summary>
    Public Sub Broadcast(hub As String, method As String, ParamArray args As Object())
        Dim message = JsonSerializer.Serialize(New With {.H = hub, .M = method, .A = args})
        For Each connection In Connections.Values
            connection.Messages.Writer.TryWrite(message)
        Next
    End Sub

    Private Function WriteJson(ctx As HttpContext, value As Object) As Task
        ctx.Response.ContentType = "application/json; charset=utf-8"
        Return ctx.Response.WriteAsync(JsonSerializer.Serialize(value))
    End Function

    Private Function Authorized(handler As RequestDelegate) As RequestDelegate
        Return Function(ctx)
                   If _userOfRequest(ctx) Is Nothing Then
                       ctx.Response.StatusCode = 401
                       Return Task.CompletedTask
                   End If
                   Return handler(ctx)
               End Function
    End Function

    ''' <summary>
    ''' The connection the request's token names, or Nothing after a 400 answer.
    ''' </summary>
    Private Function ConnectionOf(ctx As HttpContext) As ClassicConnection
        Dim connection As ClassicConnection = Nothing
        If Not Connections.TryGetValue(ctx.Request.Query("connectionToken").ToString(), connection) Then
            ctx.Response.StatusCode = 400
            Return Nothing
        End If
        Return connection
    End Function

    ''' <summary>
    ''' Negotiation here always reports TryWebSockets as False, so the client uses server-sent
    ''' events or long polling. A real ASP.NET SignalR server offers WebSockets wherever its host
    ''' supports them.
    ''' </summary>
    Private Function Negotiate(ctx As HttpContext) As Task
        Dim connection As New ClassicConnection With {.ConnectionId = Guid.NewGuid().ToString(), .UserName = _userOfRequest(ctx)}
        Dim token = Guid.NewGuid().ToString("N")
        Connections(token) = connection
        Return WriteJson(ctx, New With {
            .Url = "/signalr", .ConnectionToken = token, .ConnectionId = connection.ConnectionId,
            .KeepAliveTimeout = 20.0, .DisconnectTimeout = 30.0, .ConnectionTimeout = 110.0,
            .TryWebSockets = False, .ProtocolVersion = ctx.Request.Query("clientProtocol").ToString(),
            .TransportConnectTimeout = 5.0, .LongPollDelay = 0.0})
    End Function

    Private Function Envelope(connection As ClassicConnection, messages As IEnumerable(Of String), Optional initialize As Boolean = False) As String
        Dim id = Interlocked.Increment(connection.MessageId)
        Return "{""C"":""" & id & """" & If(initialize, ",""S"":1", "") & ",""M"":[" & String.Join(",", messages) & "]}"
    End Function

    ''' <summary>
    ''' connect and reconnect over server-sent events (a stream kept open, with keepalives), or one
    ''' long-polling answer (at once on connect, else when a message came or after 20 seconds).
    ''' </summary>
    Private Async Function TransportAsync(ctx As HttpContext, isConnect As Boolean) As Task
        Dim connection = ConnectionOf(ctx)
        If connection Is Nothing Then Return
        Dim reader = connection.Messages.Reader

        If ctx.Request.Query("transport").ToString() <> "serverSentEvents" Then
            Dim messages As New List(Of String)
            If Not isConnect Then
                ' A long poll is held for at most 20 seconds here, even though negotiate announces
                ' a ConnectionTimeout of 110 seconds. ASP.NET SignalR holds a poll open for up to
                ' that timeout.
                Using wait = CancellationTokenSource.CreateLinkedTokenSource(ctx.RequestAborted)
                    wait.CancelAfter(TimeSpan.FromSeconds(20))
                    Try
                        If Await reader.WaitToReadAsync(wait.Token) Then
                            Dim message As String = Nothing
                            While reader.TryRead(message)
                                messages.Add(message)
                            End While
                        End If
                    Catch ex As OperationCanceledException
                    End Try
                End Using
            End If
            ctx.Response.ContentType = "application/json; charset=utf-8"
            Await ctx.Response.WriteAsync(Envelope(connection, messages, isConnect))
            Return
        End If

        ctx.Response.ContentType = "text/event-stream"
        Await ctx.Response.WriteAsync("data: initialized" & vbLf & vbLf)
        Await ctx.Response.WriteAsync("data: " & Envelope(connection, {}, True) & vbLf & vbLf)
        Await ctx.Response.Body.FlushAsync()
        Try
            Do
                Using wait = CancellationTokenSource.CreateLinkedTokenSource(ctx.RequestAborted)
                    wait.CancelAfter(TimeSpan.FromSeconds(10))
                    Dim data As String
                    Try
                        If Not Await reader.WaitToReadAsync(wait.Token) Then Exit Do
                        Dim message As String = Nothing
                        Dim messages As New List(Of String)
                        While reader.TryRead(message)
                            messages.Add(message)
                        End While
                        data = Envelope(connection, messages)
                    Catch ex As OperationCanceledException When Not ctx.RequestAborted.IsCancellationRequested
                        data = "{}"
                    End Try
                    Await ctx.Response.WriteAsync("data: " & data & vbLf & vbLf)
                    Await ctx.Response.Body.FlushAsync()
                End Using
            Loop
        Catch ex As OperationCanceledException
        End Try
    End Function

    Private Async Function SendAsync(ctx As HttpContext) As Task
        If ConnectionOf(ctx) Is Nothing Then Return
        Dim form = Await ctx.Request.ReadFormAsync()
        Dim data = JsonDocument.Parse(form("data").ToString()).RootElement
        Dim invocationId As JsonElement
        Await WriteJson(ctx, New With {.I = If(data.TryGetProperty("I", invocationId), invocationId.ToString(), "0")})
    End Function

    Private Function Abort(ctx As HttpContext) As Task
        Dim connection As ClassicConnection = Nothing
        If Connections.TryRemove(ctx.Request.Query("connectionToken").ToString(), connection) Then connection.Messages.Writer.TryComplete()
        Return Task.CompletedTask
    End Function

End Module
