' Stand-in for the notification server: the hub logic that both kinds of client reach. It keeps
' the server's parameters, answers Register and TestMessage, pushes to the connected clients and
' logs every hub call.
Public Class HubLogic
    Public ReadOnly Params As New ConcurrentDictionary(Of String, String)
    Private ReadOnly Clients As New ConcurrentDictionary(Of String, Func(Of String, Object(), Task))
    Private ReadOnly Calls As New ConcurrentQueue(Of String)
    Private LastEventId As Integer

    Public Sub Connected(connectionId As String, send As Func(Of String, Object(), Task))
        Clients(connectionId) = send
    End Sub

    Public Sub Disconnected(connectionId As String)
        Dim removed As Func(Of String, Object(), Task) = Nothing
        Clients.TryRemove(connectionId, removed)
    End Sub

    Public ReadOnly Property Log As String
        Get
            Return String.Join(vbLf, Calls)
        End Get
    End Property

    ''' <summary>A call of a client: logged, and Register and TestMessage answered to the caller.</summary>
    Public Function Receive(connectionId As String, method As String, args As Object()) As Task
        Dim line As String = method & " " & JsonSerializer.Serialize(args)
        Console.WriteLine("hub call: " & line)
        Calls.Enqueue(line)
        Select Case method.ToLowerInvariant()
            Case "register"
                Return Push(connectionId, "ReceiveParams", Params.ToDictionary(Function(p) p.Key, Function(p) p.Value))
            Case "testmessage"
                Return Push(connectionId, "DisplayAlert", NextEventId(),
                            "Test notification", "<p>This is a test notification.</p>", 0)
        End Select
        Return Task.CompletedTask
    End Function

    Public Function Push(connectionId As String, method As String, ParamArray args As Object()) As Task
        Dim send As Func(Of String, Object(), Task) = Nothing
        If Clients.TryGetValue(connectionId, send) Then Return send(method, args)
        Return Task.CompletedTask
    End Function

    Public Function PushToAll(method As String, ParamArray args As Object()) As Task
        Return Task.WhenAll(Clients.Values.Select(Function(send) send(method, args)))
    End Function

    Public Function NextEventId() As Integer
        Return Threading.Interlocked.Increment(LastEventId)
    End Function
End Class

''' <summary>Stand-in ASP.NET Core hub at /notificationhub.</summary>
Public Class NotificationHub
    Inherits Hub

    Private ReadOnly Logic As HubLogic
    Private ReadOnly HubContext As IHubContext(Of NotificationHub)

    Public Sub New(logic As HubLogic, hubContext As IHubContext(Of NotificationHub))
        Me.Logic = logic
        Me.HubContext = hubContext
    End Sub

    Public Overrides Function OnConnectedAsync() As Task
        Dim id As String = Context.ConnectionId
        Logic.Connected(id, Function(method, args) HubContext.Clients.Client(id).SendCoreAsync(method, args))
        Return Task.CompletedTask
    End Function

    Public Overrides Function OnDisconnectedAsync(exception As Exception) As Task
        Logic.Disconnected(Context.ConnectionId)
        Return Task.CompletedTask
    End Function

    Public Function Register(deviceId As String, properties As Dictionary(Of String, String)) As Task
        Return Logic.Receive(Context.ConnectionId, "Register", {deviceId, properties})
    End Function

    Public Function UnRegister(deviceId As String) As Task
        Return Logic.Receive(Context.ConnectionId, "UnRegister", {deviceId})
    End Function

    Public Function DisconnectMe(deviceId As String) As Task
        Return Logic.Receive(Context.ConnectionId, "DisconnectMe", {deviceId})
    End Function

    Public Function TestMessage() As Task
        Return Logic.Receive(Context.ConnectionId, "TestMessage", {})
    End Function

    Public Function Panic(deviceId As String) As Task
        Return Logic.Receive(Context.ConnectionId, "Panic", {deviceId})
    End Function
End Class
