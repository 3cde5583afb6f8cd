' Runs as a tray client that stores settings pushed in as name/value pairs, shows the state of one
' of two SignalR hub connections (classic ASP.NET or ASP.NET Core) as a coloured tray and window
' icon, and works out the server URL and a device identifier. SetParam changes one field and then
' calls SetParameters so the change takes effect. UpdateIcons and the context menu look at
' whichever connection object exists, checking the classic one first. GetURL and GetDeviceID each
' take a value read from a file first, then the registry, and only then ask the user, read the
' motherboard or create a new value.
Imports Microsoft.AspNet.SignalR.Client
Imports Microsoft.AspNetCore.SignalR.Client
Imports System.Net.NetworkInformation
Imports System.Management
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.ComponentModel

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Friend WithEvents NotifyIcon1 As NotifyIcon
    Friend WithEvents EditServerURLToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ReconnectTimer As System.Windows.Forms.Timer

    ''' <summary>
    ''' At most one of these two connections is used for state: UpdateIcons and the menu only check
    ''' coreconnection when connection is Nothing.
    ''' </summary>
    Public connection As Microsoft.AspNet.SignalR.Client.HubConnection
    Public coreconnection As Microsoft.AspNetCore.SignalR.Client.HubConnection

    Dim SERVERURL As String
    Dim AboutLink As String
    Dim RecentNotificationsLink As String
    Dim SettingsLink As String

    Dim ClientName As String

    Dim PanicEnabled As Boolean
    Dim DeferredPanic As Boolean
    Dim EditURLEnabled As Boolean
    Dim ForceNewURL As Boolean

    ''' <summary>
    ''' SetParam falls back to these defaults when a new minPing or maxPing value cannot be
    ''' converted to an Integer.
    ''' </summary>
    Dim minPing As Integer = 480000
    Dim maxPing As Integer = 840000

    Dim ShowButton As Boolean = True

    Dim TestNotificationEnabled As Boolean
    Dim LaunchAtStartupVisible As Boolean
    Dim ToastEnabled As Boolean
    Dim LaunchAtStartup As Boolean
    Dim ExitEnabled As Boolean

    ''' <summary>
    ''' Only the exact value "False" turns this off; any other value sent for ConfirmAcknowledge
    ''' keeps it on.
    ''' </summary>
    Dim ConfirmAcknowledge As Boolean = True

    ''' <summary>
    ''' When these hold a non-empty value, they take precedence over the registry in GetDeviceID and
    ''' GetURL.
    ''' </summary>
    Dim filedeviceid As String
    Dim fileserverurl As String

    Public CloseDialogText As String = "Are you sure you want to exit?"
    Public CloseDialogHeader As String = "Exit"
    Public NotificationCloseText As String
    Public NotificationCloseHeader As String
    Public ConnectedText As String = "Connected"
    Public ConnectingText As String = "Connecting"
    Public ReconnectingText As String = "Reconnecting"
    Public DisconnectedText As String = "Disconnected"
    Public ServerURLText As String = "Enter the notification server URL:"
    Public AcknowledgeAndCloseText As String
    Public ContextAbout As String
    Public ContextRecentNotifications As String
    Public ContextSettings As String
    Public ContextSendTestNotification As String
    Public ContextLaunchatStartup As String
    Public ContextEditServerURL As String
    Public ContextExit As String
    Public ContextRetry As String

    ''' <summary>
    ''' Earlier names are compared as written, while later names are lowercased on both sides, so
    ''' their case does not matter. For boolean flags, any value other than "True" clears the flag.
    ''' For example, "true" clears ToastEnabled but sets ShowButton, because only ShowButton
    ''' lowercases its value. An unknown name changes no field but still logs and calls
    ''' SetParameters.
    ''' </summary>
    Public Sub SetParam(name, value)
        WriteLog("Receiving parameter. Name: " & name & ", value: " & value)

        If name = "TestNotificationEnabled" Then
            If value = "True" Then
                TestNotificationEnabled = True
            Else
                TestNotificationEnabled = False
            End If
        End If

        If name = "ToastEnabled" Then
            If value = "True" Then
                ToastEnabled = True
            Else
                ToastEnabled = False
            End If
        End If

        If name = "EditURLEnabled" Then
            If value = "True" Then
                EditURLEnabled = True
            Else
                EditURLEnabled = False
            End If
        End If

        If name = "LaunchAtStartupVisible" Then
            If value = "True" Then
                LaunchAtStartupVisible = True
            Else
                LaunchAtStartupVisible = False
            End If
        End If

        If name = "LaunchAtStartup" Then
            If value = "True" Then
                LaunchAtStartup = True
            Else
                LaunchAtStartup = False
            End If
        End If

        If name = "ExitEnabled" Then
            If value = "True" Then
                ExitEnabled = True
            Else
                ExitEnabled = False
            End If
        End If

        ' Invoke is synchronous, so when this runs on a worker thread, SetParam waits until
        ' CloseApp has finished on the UI thread. Any value other than "True" does nothing.
        If name = "Exit" Then
            If value = "True" Then
                If InvokeRequired Then
                    Dim d As New CloseAppCallback(AddressOf CloseApp)
                    Invoke(d, False)
                Else
                    CloseApp(False)
                End If
            End If
        End If

        If name = "PanicEnabled" Then
            If value = "True" Then
                PanicEnabled = True
            Else
                PanicEnabled = False
            End If

            ' A panic that was deferred because PanicEnabled was off runs as soon as this
            ' parameter arrives as "True", and the deferral is cleared so it fires only once.
            If DeferredPanic = True And PanicEnabled = True Then
                Panic()
                DeferredPanic = False
            End If
        End If


        If name = "ClientName" Then
            ClientName = value
        End If

        If name = "AboutLink" Then
            AboutLink = value
        End If

        If name = "RecentNotificationsLink" Then
            RecentNotificationsLink = value
        End If

        If name = "SettingsLink" Then
            SettingsLink = value
        End If

        If name = "ConfirmAcknowledge" Then
            If value = "False" Then
                ConfirmAcknowledge = False
            Else
                ConfirmAcknowledge = True
            End If
        End If

        ' CInt throws on text that is not a number or is outside the Integer range, and the catch
        ' resets to the default. For example, "abc" gives 480000.
        If LCase(name) = "minping" Then
            Try
                minPing = CInt(value)
            Catch ex As Exception
                minPing = 480000
            End Try
        End If

        If LCase(name) = "maxping" Then
            Try
                maxPing = CInt(value)
            Catch ex As Exception
                maxPing = 840000
            End Try
        End If

        If LCase(name) = LCase("CloseDialogText") Then
            CloseDialogText = value
        End If

        If LCase(name) = LCase("CloseDialogHeader") Then
            CloseDialogHeader = value
        End If

        If LCase(name) = LCase("NotificationCloseText") Then
            NotificationCloseText = value
        End If

        If LCase(name) = LCase("NotificationCloseHeader") Then
            NotificationCloseHeader = value
        End If

        If LCase(name) = LCase("ConnectedText") Then
            ConnectedText = value
        End If

        If LCase(name) = LCase("ConnectingText") Then
            ConnectingText = value
        End If

        If LCase(name) = LCase("ReconnectingText") Then
            ReconnectingText = value
        End If

        If LCase(name) = LCase("DisconnectedText") Then
            DisconnectedText = value
        End If

        If LCase(name) = LCase("ServerURLText") Then
            ServerURLText = value
        End If

        If LCase(name) = LCase("AcknowledgeAndCloseText") Then
            AcknowledgeAndCloseText = value
        End If

        If LCase(name) = LCase("ContextAbout") Then
            ContextAbout = value
        End If

        If LCase(name) = LCase("ContextRecentNotifications") Then
            ContextRecentNotifications = value
        End If

        If LCase(name) = LCase("ContextSettings") Then
            ContextSettings = value
        End If

        If LCase(name) = LCase("ContextSendTestNotification") Then
            ContextSendTestNotification = value
        End If

        If LCase(name) = LCase("ContextLaunchatStartup") Then
            ContextLaunchatStartup = value
        End If

        If LCase(name) = LCase("ContextEditServerURL") Then
            ContextEditServerURL = value
        End If

        If LCase(name) = LCase("ContextExit") Then
            ContextExit = value
        End If

        If LCase(name) = LCase("ContextRetry") Then
            ContextRetry = value
        End If

        If LCase(name) = LCase("ShowButton") Then
            If LCase(value) = "true" Then
                ShowButton = True
            Else
                ShowButton = False
            End If
        End If

        ' SetParameters runs after every call, even when the name matched nothing, so it must cope
        ' with being called again with unchanged values.
        SetParameters()
        WriteLog("Finished receiving parameter. Name: " & name & ", value: " & value)

    End Sub

    Private Delegate Sub UpdateIconsCallback()
    ''' <summary>
    ''' When called from a worker thread, the method sends itself back through Invoke and does the
    ''' work on the UI thread. The states map as follows: Connected gives green, Disconnected gives
    ''' red, and Connecting or Reconnecting gives orange.
    ''' </summary>
    Public Sub UpdateIcons()
        If InvokeRequired Then
            Dim d As New UpdateIconsCallback(AddressOf UpdateIcons)
            Invoke(d)
        Else

            Dim icon As Icon = Nothing

            If Not connection Is Nothing Then
                If connection.State = Microsoft.AspNet.SignalR.Client.ConnectionState.Connected Then
                    icon = GetIcon("green")
                ElseIf connection.State = Microsoft.AspNet.SignalR.Client.ConnectionState.Disconnected Then
                    icon = GetIcon("red")
                ElseIf connection.State = Microsoft.AspNet.SignalR.Client.ConnectionState.Connecting Then
                    icon = GetIcon("orange")
                ElseIf connection.State = Microsoft.AspNet.SignalR.Client.ConnectionState.Reconnecting Then
                    icon = GetIcon("orange")
                End If
            ElseIf Not coreconnection Is Nothing Then
                If coreconnection.State = HubConnectionState.Connected Then
                    icon = GetIcon("green")
                ElseIf coreconnection.State = HubConnectionState.Disconnected Then
                    icon = GetIcon("red")
                ElseIf coreconnection.State = HubConnectionState.Connecting Then
                    icon = GetIcon("orange")
                ElseIf coreconnection.State = HubConnectionState.Reconnecting Then
                    icon = GetIcon("orange")
                End If
            End If

            ' Blue means there is no connection object, or its state is none of the four listed.
            If icon Is Nothing Then icon = GetIcon("blue")
            ' The form and the tray share one icon; the one they showed before is released.
            Dim oldIcon As Icon = NotifyIcon1.Icon
            ' The new icon is assigned to both holders before the old one is disposed, so neither
            ' of them is left showing a disposed icon. The two icons always differ because GetIcon
            ' returns a new Icon on every call.
            Me.Icon = icon
            NotifyIcon1.Icon = icon
            If Not oldIcon Is Nothing Then oldIcon.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Deleting the colour icons from the shared data folder makes GetIcon use the copies beside
    ''' the executable. Files that are already missing are skipped.
    ''' </summary>
    Public Sub FlushIcons()
        If System.IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\DalreVexDesktop\appicon_red.ico") Then
            System.IO.File.Delete(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\DalreVexDesktop\appicon_red.ico")
        End If
        If System.IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\DalreVexDesktop\appicon_blue.ico") Then
            System.IO.File.Delete(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\DalreVexDesktop\appicon_blue.ico")
        End If
        If System.IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\DalreVexDesktop\appicon_green.ico") Then
            System.IO.File.Delete(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\DalreVexDesktop\appicon_green.ico")
        End If
        If System.IO.File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\DalreVexDesktop\appicon_orange.ico") Then
            System.IO.File.Delete(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\DalreVexDesktop\appicon_orange.ico")
        End If
    End Sub

    ''' <summary>
    ''' The shared data folder is searched first, then the executable's folder. If neither file
    ''' exists, the bare relative name is passed on and resolves against the current working
    ''' directory. If loading throws, one retry is made from the executable's folder, and an
    ''' exception there reaches the caller. For example, with "green" missing from the data folder
    ''' but present at startup, StartupPath\appicon_green.ico is loaded.
    ''' </summary>
    Public Function GetIcon(colour As String) As Icon
        Dim url As String = "appicon_" & colour & ".ico"

        Try
            If File.Exists(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\DalreVexDesktop\appicon_" & colour & ".ico") Then
                url = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\DalreVexDesktop\appicon_" & colour & ".ico"
            ElseIf File.Exists(Application.StartupPath & "\" & url) Then
                url = Application.StartupPath & "\" & url
            End If

            Return New Icon(url)
        Catch ex As Exception
            url = Application.StartupPath & "\appicon_" & colour & ".ico"
            Return New Icon(url)
        End Try
    End Function

    ''' <summary>
    ''' Holding Ctrl while the menu opens reveals the edit-URL item; otherwise it keeps its current
    ''' visibility. When there is no connection, or the existing one is Disconnected, the visibility
    ''' is reset to EditURLEnabled, which overrides Ctrl. So Ctrl only reveals the item while a
    ''' connection exists and is not disconnected.
    ''' </summary>
    Private Sub ContextMenuStrip1_Opening(sender As Object, e As CancelEventArgs) Handles ContextMenuStrip1.Opening
        Dim showChangeServer As Boolean = False
        If EditServerURLToolStripMenuItem.Visible = True Then
            showChangeServer = True
        Else
            showChangeServer = False
        End If

        If My.Computer.Keyboard.CtrlKeyDown Then

            EditServerURLToolStripMenuItem.Visible = True
        Else
            EditServerURLToolStripMenuItem.Visible = showChangeServer
        End If

        If connection Is Nothing And coreconnection Is Nothing Then
            EditServerURLToolStripMenuItem.Visible = EditURLEnabled
        ElseIf Not connection Is Nothing Then
            If connection.State = Microsoft.AspNet.SignalR.Client.ConnectionState.Disconnected Then
                EditServerURLToolStripMenuItem.Visible = EditURLEnabled
            End If
        ElseIf Not coreconnection Is Nothing Then
            If coreconnection.State = HubConnectionState.Disconnected Then
                EditServerURLToolStripMenuItem.Visible = EditURLEnabled
            End If
        End If
    End Sub

    ''' <summary>
    ''' The URL comes from fileserverurl first, then the registry, then a prompt. ForceNewURL skips
    ''' both stored values, but the registry value still pre-fills the prompt. For example, if
    ''' fileserverurl is "" and the registry value is "", the user is asked.
    ''' </summary>
    Public Function GetURL() As String
        Dim returnValue As String = ""

        If Not fileserverurl = "" Then
            returnValue = fileserverurl
        End If

        If returnValue = "" Or ForceNewURL = True Then

            returnValue = ReadRegistryValue("SERVERURL")
            If returnValue = "" Or ForceNewURL = True Then
                ' The reconnect timer is paused so it cannot fire while the modal prompt is open,
                ' and it is restarted whatever the user enters.
                ReconnectTimer.Stop()
                returnValue = InputBox(ServerURLText, "Notifications", returnValue)
                ' InputBox returns "" when cancelled. Nothing is then stored, "" is returned to
                ' the caller, and the edit item's visibility falls back to EditURLEnabled.
                If Not returnValue = "" Then
                    WriteRegistryValue("SERVERURL", returnValue)
                Else
                    EditServerURLToolStripMenuItem.Visible = EditURLEnabled
                End If
                ReconnectTimer.Start()
            End If
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' Precedence is the file value, then the registry, then the motherboard ID, then a new GUID.
    ''' Only a generated GUID is written to the registry, so the motherboard is read again on every
    ''' call while the registry holds no value. There is no return type, so the result is an Object.
    ''' </summary>
    Public Function GetDeviceID()
        If filedeviceid = "" Then
            If ReadRegistryValue("DEVICEID") = "" Then
                Dim MBID As String = GetMotherboardID()
                ' A motherboard ID is rejected when it is empty or made only of F and dash
                ' characters. For example, "FFFF-FFFF" becomes "" after both Replace calls and is
                ' rejected.
                If MBID = "" Or Replace(Replace(MBID, "F", ""), "-", "") = "" Then
                    ' The "GUID" prefix marks generated IDs apart from motherboard IDs.
                    Dim NewGuid As String = "GUID" & System.Guid.NewGuid().ToString()
                    WriteRegistryValue("DEVICEID", NewGuid)
                    Return NewGuid
                Else
                    Return MBID
                End If
            Else
                Return ReadRegistryValue("DEVICEID")
            End If
        Else
            Return filedeviceid
        End If
    End Function


End Class
