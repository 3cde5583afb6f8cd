Imports Microsoft.Win32
Imports Notifications.Tests.TestHost

Public Class MenuTests

    <Fact>
    Public Sub SendTestNotificationOpensTheServersAnswer()
        Dim form As Form1 = StartForm(ServerUrl & "/notificationhub")
        Try
            ' The item is polled through Available, not Visible, because a WinForms menu item
            ' reports Visible as False while its menu is not shown.
            Send("/send/params?TestNotificationEnabled=True")
            WaitFor("the item", Function() OnUi(Function() form.SendTestNotificationToolStripMenuItem.Available))
            ' The stub's call log is never cleared and is shared by all tests, so only TestMessage
            ' lines added after this count prove that the click reached the server.
            Dim before As Integer = LogCount("TestMessage")
            OnUi(Sub() form.SendTestNotificationToolStripMenuItem.PerformClick())
            WaitFor("TestMessage", Function() LogCount("TestMessage") > before)
            ' The stub answers TestMessage only to the calling connection, with a DisplayAlert
            ' titled "Test notification".
            WaitFor("the test alert", Function() OpenForms().OfType(Of AlertForm)().Any(Function(a) a.Text = "Test notification"))
            OnUi(Sub()
                     ' ToList copies the open alerts first, because closing a form changes
                     ' Application.OpenForms while it is being enumerated.
                     For Each alert In Application.OpenForms.OfType(Of AlertForm)().ToList()
                         alert.TriggerCloseWindow(False)
                     Next
                 End Sub)
        Finally
            StopForm(form)
        End Try
    End Sub

    <Fact>
    Public Sub ChangeServerUrlMovesTheDeviceToTheNewServer()
        Dim form As Form1 = StartForm(ServerUrl)
        Try
            Dim deviceId As String = OnUi(Function() CStr(form.GetDeviceID()))
            Assert.NotNull(form.connection)
            OnUi(Sub() form.EditServerURLToolStripMenuItem.Visible = True)
            ' The click shows the URL dialog through GetURL, so it is posted without waiting, and
            ' AnswerDialog fills that dialog in.
            PostToUi(Sub() form.EditServerURLToolStripMenuItem.PerformClick())
            AnswerDialog("OK", ServerUrl & "/notificationhub")
            WaitFor("the device to register at the new hub", Function() form.coreconnection IsNot Nothing AndAlso
                form.coreconnection.State = Microsoft.AspNetCore.SignalR.Client.HubConnectionState.Connected AndAlso
                LogCount("Register [""" & deviceId) = 2)
            ' Splitting each log line at the first space keeps only the method name. Both hubs
            ' feed the same stub log, so the old and new server calls appear in one sequence.
            Dim calls = ServerLog().Where(Function(line) line.Contains(deviceId)).Select(Function(line) line.Split(" "c)(0))
            ' The order follows EditServerURLToolStripMenuItem_Click: UnRegister and then
            ' DisconnectMe go to the old classic hub before SERVERURL changes, and StartConnection
            ' then registers at the Core hub.
            Assert.Equal({"Register", "UnRegister", "DisconnectMe", "Register"}, calls)
            ' Moving to the Core hub URL is expected to drop the classic connection, leaving it
            ' Nothing.
            Assert.Null(form.connection)
            ' The new URL must also be saved under SERVERURL in the user's registry, not only held
            ' in memory.
            Assert.Equal(ServerUrl & "/notificationhub", CStr(Registry.GetValue("HKEY_CURRENT_USER\Software\DalreVexDesktop", "SERVERURL", "")))
        Finally
            StopForm(form)
        End Try
    End Sub

    <Fact>
    Public Sub ChangeServerUrlShowsWhileDisconnectedOnlyWhenTheServerAllowsIt()
        ' No hub is expected to answer at this address, so the test skips waiting for Register and
        ' waits below for the classic connection to end up Disconnected.
        Dim form As Form1 = StartForm("http://127.0.0.1:9", waitForRegister:=False)
        Try
            ' Read on the UI thread, where the classic connection is made and started in one go.
            WaitFor("the classic connection to fail", Function() OnUi(Function() form.connection IsNot Nothing AndAlso
                form.connection.State = Microsoft.AspNet.SignalR.Client.ConnectionState.Disconnected))
            For Each allowed In {True, False}
                OnUi(Sub()
                         form.SetParam("EditURLEnabled", allowed.ToString())
                         ' Available is read while the menu is open and right after SetParam.
                         ' While disconnected it must follow EditURLEnabled exactly, for both True
                         ' and False.
                         form.ContextMenuStrip1.Show(0, 0)
                         Assert.Equal(allowed, form.EditServerURLToolStripMenuItem.Available)
                         form.ContextMenuStrip1.Close()
                     End Sub)
            Next
        Finally
            StopForm(form)
        End Try
    End Sub

    <Fact>
    Public Sub LaunchAtStartupTogglesTheRunKey()
        Const RunKey As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Run"
        ' Both Run keys are created first, so OpenSubKey never returns Nothing and GetValue does
        ' not throw on a machine where a key is missing.
        Registry.CurrentUser.CreateSubKey(RunKey).Close()
        Registry.LocalMachine.CreateSubKey(RunKey).Close()
        ' The machine key is checked first and the user key second, so the test passes whichever
        ' key the form writes.
        Dim entry As Func(Of Object) = Function() If(Registry.LocalMachine.OpenSubKey(RunKey).GetValue(Application.ProductName),
                                                    Registry.CurrentUser.OpenSubKey(RunKey).GetValue(Application.ProductName))
        Dim form As Form1 = StartForm(ServerUrl & "/notificationhub")
        Try
            Dim wasOn As Boolean = entry() IsNot Nothing
            ' Two toggles bring the setting back to where it started, so the machine's startup
            ' entry is not left changed.
            For Each expected In {Not wasOn, wasOn}
                OnUi(Sub() form.LaunchAtStartupToolStripMenuItem.PerformClick())
                Assert.Equal(expected, OnUi(Function() form.LaunchAtStartupToolStripMenuItem.Checked))
                ' When launch at startup is on, the value must be the executable path. When it is
                ' off, neither key may hold an entry.
                Assert.Equal(If(expected, Application.ExecutablePath, Nothing), entry())
            Next
        Finally
            StopForm(form)
        End Try
    End Sub

    <Fact>
    Public Sub AboutShowsTheWindowAndItsCloseButtonHidesIt()
        Dim form As Form1 = StartForm(ServerUrl & "/notificationhub")
        Try
            ' AboutLink is pushed so that the About item shows up. The Finally block clears it
            ' because the stub keeps parameters for later Register calls.
            Send("/send/params?AboutLink=http://127.0.0.1/about")
            WaitFor("the About item", Function() OnUi(Function() form.AboutToolStripMenuItem.Available))
            OnUi(Sub()
                     form.AboutToolStripMenuItem.PerformClick()
                     Assert.True(form.Visible)
                     Assert.True(form.TopMost)
                     ' The close button must hide the form without disposing it, so the tray app
                     ' and its hub connection keep running.
                     form.CloseButton.PerformClick()
                     Assert.False(form.Visible)
                     Assert.False(form.IsDisposed)
                 End Sub)
        Finally
            Send("/send/params?AboutLink=")
            StopForm(form)
        End Try
    End Sub
End Class
