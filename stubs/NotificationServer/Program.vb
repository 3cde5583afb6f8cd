' Stand-in for the notification server. Serves the ASP.NET Core hub at /notificationhub and the
' classic SignalR protocol (server-sent events) at /signalr on one hub logic, and the operator's
' calls /send/params, /send/alert and /log. Start it with --urls on a loopback address.
Imports System.Threading.Channels

Module Program

    Sub Main(args As String())
        Dim builder = WebApplication.CreateBuilder(args)
        Dim logic As New HubLogic()
        For Each setting In builder.Configuration.GetSection("Params").GetChildren()
            logic.Params(setting.Key) = setting.Value
        Next
        builder.Services.AddSingleton(logic)
        builder.Services.AddSignalR()
        Dim app = builder.Build()

        app.MapHub(Of NotificationHub)("/notificationhub")

        app.MapPost("/send/params", Function(ctx As HttpContext)
                                        Dim pairs As New Dictionary(Of String, String)
                                        For Each pair In ctx.Request.Query
                                            pairs(pair.Key) = pair.Value.ToString()
                                            logic.Params(pair.Key) = pair.Value.ToString()
                                        Next
                                        Return logic.PushToAll("ReceiveParams", pairs)
                                    End Function)
        app.MapPost("/send/alert", Async Function(ctx As HttpContext)
                                       Dim html As String = Await New IO.StreamReader(ctx.Request.Body).ReadToEndAsync()
                                       Dim query = ctx.Request.Query
                                       Dim eventId As Integer = If(query.ContainsKey("eventid"), CInt(query("eventid").ToString()), logic.NextEventId())
                                       Dim autoclose As Integer = If(query.ContainsKey("autoclose"), CInt(query("autoclose").ToString()), 0)
                                       Await logic.PushToAll("DisplayAlert", eventId, query("title").ToString(), html, autoclose)
                                   End Function)
        app.MapGet("/log", Function(ctx As HttpContext) ctx.Response.WriteAsync(logic.Log))

        MapClassicProtocol(app, logic)
        app.Run()
    End Sub

    Private Function WriteJson(ctx As HttpContext, value As Object) As Task
        ctx.Response.ContentType = "application/json"
        Return ctx.Response.WriteAsync(JsonSerializer.Serialize(value))
    End Function

    ''' <summary>The classic SignalR protocol for Microsoft.AspNet.SignalR.Client, server-sent events only.</summary>
    Private Sub MapClassicProtocol(app As WebApplication, logic As HubLogic)
        app.Map("/signalr/negotiate", Function(ctx As HttpContext)
                                          Dim token As String = Guid.NewGuid().ToString("N")
                                          ' TryWebSockets is False and only server-sent events are
                                          ' served, whereas an ASP.NET SignalR server also offers
                                          ' WebSockets, forever frame and long polling. The
                                          ' connection token here is just the plain connection ID,
                                          ' unlike ASP.NET SignalR, which protects the token.
                                          Return WriteJson(ctx, New With {.Url = "/signalr", .ConnectionToken = token, .ConnectionId = token,
                                              .KeepAliveTimeout = CType(Nothing, Double?), .DisconnectTimeout = 30.0, .ConnectionTimeout = 110.0,
                                              .TryWebSockets = False, .ProtocolVersion = ctx.Request.Query("clientProtocol").ToString(),
                                              .TransportConnectTimeout = 5.0, .LongPollDelay = 0.0})
                                      End Function)
        Dim streams As New ConcurrentDictionary(Of String, Channel(Of String))
        Dim stream As RequestDelegate = Async Function(ctx As HttpContext)
                                            Dim token As String = ctx.Request.Query("connectionToken").ToString()
                                            Dim messages = Channel.CreateUnbounded(Of String)()
                                            streams(token) = messages
                                            Dim cursor As Integer = 0
                                            logic.Connected(token, Function(method, args)
                                                                       Dim message = New With {.C = CStr(Threading.Interlocked.Increment(cursor)),
                                                                           .M = {New With {.H = "NotificationHub", .M = method, .A = args}}}
                                                                       messages.Writer.TryWrite(JsonSerializer.Serialize(message))
                                                                       Return Task.CompletedTask
                                                                   End Function)
                                            ctx.Response.ContentType = "text/event-stream"
                                            Await ctx.Response.WriteAsync("data: initialized" & vbLf & vbLf)
                                            Await ctx.Response.WriteAsync("data: {""C"":""0"",""S"":1,""M"":[]}" & vbLf & vbLf)
                                            Await ctx.Response.Body.FlushAsync()
                                            Try
                                                While Await messages.Reader.WaitToReadAsync(ctx.RequestAborted)
                                                    Dim message As String = Nothing
                                                    While messages.Reader.TryRead(message)
                                                        Await ctx.Response.WriteAsync("data: " & message & vbLf & vbLf)
                                                    End While
                                                    Await ctx.Response.Body.FlushAsync()
                                                End While
                                            Catch ex As OperationCanceledException
                                            End Try
                                        End Function
        app.Map("/signalr/connect", stream)
        app.Map("/signalr/reconnect", stream)
        app.Map("/signalr/start", Function(ctx As HttpContext) WriteJson(ctx, New With {.Response = "started"}))
        app.Map("/signalr/ping", Function(ctx As HttpContext) WriteJson(ctx, New With {.Response = "pong"}))
        app.Map("/signalr/abort", Function(ctx As HttpContext)
                                      ' Ends the connection's event stream, which the client waits for when it stops.
                                      Dim token As String = ctx.Request.Query("connectionToken").ToString()
                                      Dim messages As Channel(Of String) = Nothing
                                      If streams.TryRemove(token, messages) Then messages.Writer.TryComplete()
                                      logic.Disconnected(token)
                                      Return Task.CompletedTask
                                  End Function)
        app.MapPost("/signalr/send", Async Function(ctx As HttpContext)
                                         ' The classic client posts data=... with no Content-Type, so the body is read as it is.
                                         Dim form = Microsoft.AspNetCore.WebUtilities.QueryHelpers.ParseQuery(Await New IO.StreamReader(ctx.Request.Body).ReadToEndAsync())
                                         Dim invocation = JsonDocument.Parse(form("data").ToString()).RootElement
                                         Dim callId As String = invocation.GetProperty("I").ToString()
                                         Dim args As Object() = invocation.GetProperty("A").EnumerateArray().Cast(Of Object)().ToArray()
                                         ' The answer carries only the call ID and, on failure, an
                                         ' error, never a result value R, and the hub name H in
                                         ' the invocation is not checked, unlike ASP.NET SignalR,
                                         ' which resolves the hub by that name.
                                         Dim answer As Object = New With {.I = callId}
                                         Try
                                             Await logic.Receive(ctx.Request.Query("connectionToken").ToString(), invocation.GetProperty("M").GetString(), args)
                                         Catch ex As Exception
                                             answer = New With {.I = callId, .E = ex.Message}
                                         End Try
                                         Await WriteJson(ctx, answer)
                                     End Function)
    End Sub
End Module
