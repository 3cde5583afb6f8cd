Imports System.IO
Imports System.Net.NetworkInformation
Imports System.Threading
Imports Microsoft.AspNet.SignalR.Client
Imports Microsoft.AspNetCore.SignalR.Client

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Proxy for the classic hub "NotificationHub". It is set only when StartConnection falls back
    ''' to the classic client, and that path uses it to call Register.
    ''' </summary>
    Private _hub As IHubProxy

    Private Delegate Sub CloseAppCallback(confirm As Boolean)

    ''' <summary>
    ''' Win32 import that WndProc uses to grey or re-enable the Move item of the window menu.
    ''' </summary>
    Private Declare Function EnableMenuItem Lib "user32" (hMenu As IntPtr, uIDEnableItem As Integer, uEnable As Integer) As Integer

    ''' <summary>
    ''' Attached to Application.ThreadException in Form1_Load, so unhandled exceptions on the UI
    ''' thread are written to the log instead of reaching the default exception dialog.
    ''' </summary>
    Public Shared Sub MyThreadExceptionHandler(sender As Object, e As ThreadExceptionEventArgs)
        WriteLog("Unhandled exception: " & e.Exception.Message & " - Stack Trace: " & e.Exception.StackTrace)
    End Sub

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Attached first so that exceptions in the rest of Load are already logged.
        AddHandler Application.ThreadException, AddressOf MyThreadExceptionHandler

        ' settings.ini beside the executable: NAME=VALUE lines with the registry's names.
        Dim settingsFile As String = Application.StartupPath & "\settings.ini"
        If File.Exists(settingsFile) Then
            For Each line As String In File.ReadAllLines(settingsFile)
                Dim pair() As String = line.Split(New Char() {"="c}, 2)
                If pair.Length = 2 Then
                    ' The key is trimmed and upper-cased, so " serverurl " also matches. Unknown
                    ' keys are ignored, and a repeated key keeps its last value.
                    Select Case UCase(Trim(pair(0)))
                        Case "SERVERURL" : fileserverurl = Trim(pair(1))
                        Case "DEVICEID" : filedeviceid = Trim(pair(1))
                        Case "GROUPS" : filegroups = Trim(pair(1))
                        Case "ADDITIONALGROUPS" : fileadditionalgroups = Trim(pair(1))
                        Case "PROFILE" : fileprofile = Trim(pair(1))
                    End Select
                End If
            Next
        End If

        ' True when any command-line argument equals "panic" in any letter case.
        DeferredPanic = Environment.GetCommandLineArgs().Contains("panic", StringComparer.OrdinalIgnoreCase)
        NotifyIcon1.Icon = GetIcon("blue")
        ' Must run before ReconnectTimer.Start below, because it sets the timer's first random
        ' interval.
        SetParameters()
        SERVERURL = GetURL()
        AddHandler NetworkChange.NetworkAddressChanged, AddressOf NetworkAddressChangedCallback
        AddHandler NetworkChange.NetworkAvailabilityChanged, AddressOf NetworkAvailabilityChangedCallback
        ' True makes the first attempt collect the device properties. As an Async Sub it returns
        ' at its first Await, so Load finishes while the connection is still being made.
        StartConnection(True)
        ReconnectTimer.Start()
    End Sub

    Private Sub Form1_Shown(sender As Object, e As EventArgs) Handles MyBase.Shown
        ' Shown fires after the first display, so hiding here leaves only the tray icon visible
        ' until ShowPage shows the form again.
        Me.Visible = False
    End Sub

    ''' <summary>
    ''' Drops any previous connection, then tries the ASP.NET Core hub at SERVERURL and, when that
    ''' does not start, the classic hub NotificationHub. Once connected the device registers.
    ''' </summary>
    Public Async Sub StartConnection(collectProperties As Boolean)
        Try
            ' Callers pass False on timer and manual retries, which reuses the cached properties.
            ' True (first start or an address change) re-reads them, for example to pick up new IP
            ' addresses.
            If collectProperties Or DeviceProperties Is Nothing Then
                DeviceProperties = New Dictionary(Of String, String) From {
                    {"device_name", My.Computer.Name}, {"device_manufacturer", GetManufacturer()},
                    {"device_model", GetModel()}, {"device_ipaddress", GetIPAddresses()}, {"groups", GetGroups()},
                    {"additionalgroups", GetAdditionalGroups()}, {"profile", GetProfile()}}
            End If
            ' Both clients are torn down and cleared. IsConnected then reports False during the
            ' attempt, and the check on the core connection below sees only this attempt's
            ' outcome.
            If connection IsNot Nothing Then connection.Stop()
            If coreconnection IsNot Nothing Then Await coreconnection.DisposeAsync()
            connection = Nothing
            coreconnection = Nothing
            WriteLog("Connecting to " & SERVERURL)

            Try
                coreconnection = New HubConnectionBuilder().WithUrl(SERVERURL).Build()
                coreconnection.On(Of Dictionary(Of String, String))("ReceiveParams", AddressOf SignalRHub_ReceiveParams)
                coreconnection.On(Of Integer, String, String, Integer)("DisplayAlert", AddressOf DisplayAlert)
                ' Closed expects a function that returns a Task. A completed task is returned
                ' because the refresh itself runs synchronously or is posted to the UI thread.
                AddHandler coreconnection.Closed, Function(ex As Exception)
                                                      ConnectionStateChanged()
                                                      Return Task.CompletedTask
                                                  End Function
                ConnectionStateChanged()
                Await coreconnection.StartAsync()
            Catch ex As Exception
                WriteLog("ASP.NET Core hub did not start (" & ex.Message & "), trying the classic hub.")
                ' Clearing the field is what sends control into the classic-hub branch below.
                coreconnection = Nothing
            End Try
            If coreconnection Is Nothing Then
                connection = New Microsoft.AspNet.SignalR.Client.HubConnection(SERVERURL)
                _hub = connection.CreateHubProxy("NotificationHub")
                _hub.On(Of Dictionary(Of String, String))("ReceiveParams", AddressOf SignalRHub_ReceiveParams)
                _hub.On(Of Integer, String, String, Integer)("DisplayAlert", AddressOf DisplayAlert)
                AddHandler connection.StateChanged, Sub(change As StateChange) ConnectionStateChanged()
                Await connection.Start()
                Await _hub.Invoke("Register", GetDeviceID(), DeviceProperties)
            Else
                ' A second refresh after StartAsync succeeds. The core client raises no event on
                ' connecting, so without it the tray would not show the connected state until a
                ' later refresh.
                ConnectionStateChanged()
                Await coreconnection.InvokeAsync("Register", GetDeviceID(), DeviceProperties)
            End If
            WriteLog("Registered with " & SERVERURL)
        Catch ex As Exception
            WriteLog("Exception while connecting to " & SERVERURL & ": " & ex.Message)
            ' Refreshes the tray to show the failed state. ReconnectTimer retries later because
            ' IsConnected stays False.
            ConnectionStateChanged()
        End Try
    End Sub

    Private Function IsConnected() As Boolean
        ' After StartConnection, at most one of the two clients is non-null. So whichever client
        ' exists decides the result.
        Return (connection IsNot Nothing AndAlso connection.State = Microsoft.AspNet.SignalR.Client.ConnectionState.Connected) OrElse
            (coreconnection IsNot Nothing AndAlso coreconnection.State = HubConnectionState.Connected)
    End Function

    Private Sub ConnectionStateChanged()
        ' Called from SignalR callback threads. BeginInvoke posts the call to the UI thread
        ' without blocking the client's thread.
        If InvokeRequired Then
            BeginInvoke(New MethodInvoker(AddressOf ConnectionStateChanged))
            Return
        End If
        UpdateIcons()
        ' The checks run in order: connected first, then classic Reconnecting, then either client
        ' Connecting. Anything else keeps the disconnected text.
        Dim tooltip As String = DisconnectedText
        If IsConnected() Then
            tooltip = ConnectedText
        ElseIf connection IsNot Nothing AndAlso connection.State = Microsoft.AspNet.SignalR.Client.ConnectionState.Reconnecting Then
            tooltip = ReconnectingText
        ElseIf (connection IsNot Nothing AndAlso connection.State = Microsoft.AspNet.SignalR.Client.ConnectionState.Connecting) OrElse
            (coreconnection IsNot Nothing AndAlso coreconnection.State = HubConnectionState.Connecting) Then
            tooltip = ConnectingText
        End If
        NotifyIcon1.Text = tooltip
    End Sub

    Private Sub ReconnectTimer_Tick(sender As Object, e As EventArgs) Handles ReconnectTimer.Tick
        ' A fresh random interval on each tick spreads out the attempts. For example, minPing
        ' 30000 and maxPing 60000 give 30000 to 59999 ms, because GetRandom excludes its upper
        ' bound.
        ReconnectTimer.Interval = GetRandom(minPing, maxPing)
        If Not IsConnected() Then StartConnection(False)
    End Sub

    Private Sub DelayedStartTimer_Elapsed(sender As Object, e As Timers.ElapsedEventArgs) Handles DelayedStartTimer.Elapsed
        ' True only after an address change, so device properties are re-read. An availability
        ' change alone leaves the flag False and reuses the cached ones. The argument is read at
        ' the call, so clearing the flag afterwards does not affect this attempt.
        StartConnection(AddressChanged)
        AddressChanged = False
    End Sub

    Private Sub RetryToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RetryToolStripMenuItem.Click
        ' A manual retry, like the timer, reuses the cached device properties.
        StartConnection(False)
    End Sub

    Public Sub SetParams(params As Dictionary(Of String, String))
        ' Pairs are applied one by one in dictionary order. A null dictionary throws here.
        For Each pair As KeyValuePair(Of String, String) In params
            SetParam(pair.Key, pair.Value)
        Next
    End Sub

    Private Delegate Sub SetParametersCallback()
    ''' <summary>
    ''' Applies the settings that SetParam stores to the window and the menu.
    ''' </summary>
    Public Sub SetParameters()
        If InvokeRequired Then
            ' Invoke blocks the calling thread until the UI thread has applied the settings, so
            ' callers can rely on them afterwards.
            Invoke(New SetParametersCallback(AddressOf SetParameters))
            Return
        End If
        ' An empty text keeps the menu item's current caption.
        If Not String.IsNullOrEmpty(ContextAbout) Then AboutToolStripMenuItem.Text = ContextAbout
        If Not String.IsNullOrEmpty(ContextRecentNotifications) Then RecentNotificationsToolStripMenuItem.Text = ContextRecentNotifications
        If Not String.IsNullOrEmpty(ContextSettings) Then SettingsToolStripMenuItem.Text = ContextSettings
        If Not String.IsNullOrEmpty(ContextSendTestNotification) Then SendTestNotificationToolStripMenuItem.Text = ContextSendTestNotification
        If Not String.IsNullOrEmpty(ContextLaunchatStartup) Then LaunchAtStartupToolStripMenuItem.Text = ContextLaunchatStartup
        If Not String.IsNullOrEmpty(ContextEditServerURL) Then EditServerURLToolStripMenuItem.Text = ContextEditServerURL
        If Not String.IsNullOrEmpty(ContextExit) Then ExitToolStripMenuItem.Text = ContextExit
        If Not String.IsNullOrEmpty(ContextRetry) Then RetryToolStripMenuItem.Text = ContextRetry

        SendTestNotificationToolStripMenuItem.Visible = TestNotificationEnabled
        LaunchAtStartupToolStripMenuItem.Visible = LaunchAtStartupVisible
        ExitToolStripMenuItem.Visible = ExitEnabled
        ' These three items appear only when their link is set, since clicking them navigates to
        ' that link.
        AboutToolStripMenuItem.Visible = Not String.IsNullOrEmpty(AboutLink)
        RecentNotificationsToolStripMenuItem.Visible = Not String.IsNullOrEmpty(RecentNotificationsLink)
        SettingsToolStripMenuItem.Visible = Not String.IsNullOrEmpty(SettingsLink)

        If Not String.IsNullOrEmpty(ClientName) Then Text = ClientName
        If Not String.IsNullOrEmpty(AcknowledgeAndCloseText) Then CloseButton.Text = AcknowledgeAndCloseText
        If ShowButton Then
            ShowButtonPanel()
        Else
            HideButtonPanel()
        End If
        ReconnectTimer.Interval = GetRandom(minPing, maxPing)

        ' Startup is only ever enabled here, never disabled. The check mark is then read back from
        ' the registry, so it also reflects a refused or failed enable.
        If LaunchAtStartup AndAlso Not AutoStart() Then AutoStartEnable()
        LaunchAtStartupToolStripMenuItem.Checked = AutoStart()
    End Sub

    Private Delegate Sub DisplayAlertCallback(eventId As Integer, title As String, html As String, autocloseSeconds As Integer)
    ''' <summary>
    ''' Opens an alert window for an alert that the server pushes, with Form1's settings.
    ''' </summary>
    Public Sub DisplayAlert(eventId As Integer, title As String, html As String, autocloseSeconds As Integer)
        If InvokeRequired Then
            ' Server pushes arrive on a SignalR thread. Invoke runs the whole method on the UI
            ' thread with the same arguments.
            Invoke(New DisplayAlertCallback(AddressOf DisplayAlert), eventId, title, html, autocloseSeconds)
            Return
        End If
        WriteLog("Displaying alert " & eventId & ": " & title)
        ' Settings are copied when the alert is created, so later changes from the server do not
        ' affect alerts already open.
        Dim alert As New AlertForm With {.EventID = eventId, .AutocloseSeconds = autocloseSeconds, .ShowButton = ShowButton,
            .ConfirmAcknowledge = ConfirmAcknowledge, .Text = title}
        If Not String.IsNullOrEmpty(NotificationCloseText) Then alert.NotificationCloseText = NotificationCloseText
        If Not String.IsNullOrEmpty(NotificationCloseHeader) Then alert.NotificationCloseHeader = NotificationCloseHeader
        If Not String.IsNullOrEmpty(AcknowledgeAndCloseText) Then alert.CloseButton.Text = AcknowledgeAndCloseText
        ' Must follow the override on the line above, so the autoclose label starts from the final
        ' button text.
        alert.AutocloseButtonLabel = alert.CloseButton.Text
        alert.WebBrowser1.DocumentText = html
        alert.Show()
        ' Show comes before the TopMost and Activate calls, so the newly shown window is raised
        ' above other windows.
        alert.WindowState = FormWindowState.Normal
        alert.TopMost = True
        alert.Activate()
        ' The autoclose countdown is started here only for a positive number of seconds. For zero
        ' or less, no timer is started.
        If autocloseSeconds > 0 Then alert.AutocloseTimer.Start()
        ' The balloon uses a 5000 ms timeout, with the client name as its heading and the alert
        ' title as its text.
        If ToastEnabled Then NotifyIcon1.ShowBalloonTip(5000, Text, title, ToolTipIcon.Info)
    End Sub

    Private Sub ShowPage(link As String)
        ' Restores and raises the hidden main form before its browser loads the link.
        WindowState = FormWindowState.Normal
        Show()
        TopMost = True
        Activate()
        WebBrowser1.Navigate(link)
    End Sub

    Private Sub AboutToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles AboutToolStripMenuItem.Click
        ShowPage(AboutLink)
    End Sub

    Private Sub RecentNotificationsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles RecentNotificationsToolStripMenuItem.Click
        ShowPage(RecentNotificationsLink)
    End Sub

    Private Sub SettingsToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles SettingsToolStripMenuItem.Click
        ShowPage(SettingsLink)
    End Sub

    Private Sub CloseButton_Click(sender As Object, e As EventArgs) Handles CloseButton.Click
        Close()
    End Sub

    Private Sub ExitToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles ExitToolStripMenuItem.Click
        CloseApp(True)
    End Sub
End Class
