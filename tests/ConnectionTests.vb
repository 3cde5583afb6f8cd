Imports Microsoft.AspNetCore.SignalR.Client
Imports Notifications.Tests.TestHost

Public Class ConnectionTests

    <Fact>
    Public Sub RegistersAtTheCoreHub()
        Dim form As Form1 = StartForm(ServerUrl & "/notificationhub")
        Try
            Dim deviceId As String = OnUi(Function() CStr(form.GetDeviceID()))
            ' The stub logs each hub call as its name plus its arguments serialized as a JSON
            ' array, for example Register ["id",{...}]. So the last line holding the device ID is
            ' the Register call, and the asserts below match raw JSON text.
            Dim register As String = ServerLog().Last(Function(line) line.Contains(deviceId))
            Assert.Contains("""groups"":""testers""", register)
            Assert.Contains("""device_name"":""" & Environment.MachineName, register)
            ' On the Core hub path the classic connection stays Nothing, so the form's exit paths
            ' take their Core branch.
            Assert.Null(form.connection)
            WaitFor("the tooltip", Function() OnUi(Function() form.NotifyIcon1.Text) = "Connected")
            Assert.Equal(HubConnectionState.Connected, form.coreconnection.State)
        Finally
            StopForm(form)
        End Try
    End Sub

    <Fact>
    Public Sub RetryConnectsAndRegistersAgain()
        Dim form As Form1 = StartForm(ServerUrl & "/notificationhub")
        Try
            Dim deviceId As String = OnUi(Function() CStr(form.GetDeviceID()))
            ' Retry is expected to build a new HubConnection rather than restart this one, which
            ' the test tells apart by reference and by the old object ending Disconnected.
            Dim first = form.coreconnection
            OnUi(Sub() form.RetryToolStripMenuItem.PerformClick())
            ' The prefix Register [" plus the device ID matches only Register lines for this
            ' device, so a count of 2 means the retry registered once more.
            WaitFor("a second Register", Function() LogCount("Register [""" & deviceId) = 2)
            Assert.NotSame(first, form.coreconnection)
            Assert.Equal(HubConnectionState.Disconnected, first.State)
        Finally
            StopForm(form)
        End Try
    End Sub

    <Fact>
    Public Sub FallsBackToTheClassicHub()
        ' The bare server URL, without /notificationhub, is expected to leave coreconnection
        ' Nothing and connect the classic client.
        Dim form As Form1 = StartForm(ServerUrl)
        Try
            Assert.Null(form.coreconnection)
            Assert.Equal(Microsoft.AspNet.SignalR.Client.ConnectionState.Connected, form.connection.State)
            ' The stub stores pushed parameters and sends them again on every Register, so the
            ' Finally block clears ClientName to keep it out of later tests that share the server.
            Send("/send/params?ClientName=Classic")
            WaitFor("the pushed parameter", Function() OnUi(Function() form.Text) = "Classic")
        Finally
            Send("/send/params?ClientName=")
            StopForm(form)
        End Try
    End Sub
End Class
