' Shuts the tray form down and switches servers for a client that may hold a classic SignalR
' connection (connection with _hub) or an ASP.NET Core SignalR connection (coreconnection). Before
' exiting or switching, it calls the hub method DisconnectMe with the device ID, but only while
' that connection reports Connected. Hub failures are logged and do not stop the shutdown or
' switch. Closing the window normally only hides it, and CloseApp performs the full exit. Changing
' the URL unregisters and disconnects from the old server, clears the icons, then starts a new
' connection.
Imports Microsoft.AspNet.SignalR.Client
Imports Microsoft.AspNetCore.SignalR.Client
Imports System.Threading

Partial Public Class Form1
    Inherits Form

    ''' <summary>
    ''' Passes the hub's parameter dictionary to SetParams unchanged.
    ''' </summary>
    Private Sub SignalRHub_ReceiveParams(params As Dictionary(Of String, String))
        SetParams(params)
    End Sub

    Private Async Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' For every close reason except Windows shutdown, the close is cancelled and the form is
        ' minimized and hidden, so the process and its connections keep running in the background.
        If e.CloseReason <> CloseReason.WindowsShutDown Then
            'Unless Windows is shutting down, hide the form instead and close on firm request
            Me.WindowState = FormWindowState.Minimized
            Me.Visible = False
            e.Cancel = True
            Return
        End If
        ' Because of the ElseIf, coreconnection is checked only when connection is Nothing, so the
        ' classic connection takes precedence if both exist.
        If Not connection Is Nothing Then
            If connection.State = Microsoft.AspNet.SignalR.Client.ConnectionState.Connected Then
                Try
                    Await _hub.Invoke("DisconnectMe", New String() {GetDeviceID()})
                Catch ex As Exception
                    ' The error is only logged, and shutdown continues to the icon disposal and
                    ' Application.Exit below.
                    WriteLog("Exception when trying to disconnect (DeviceID: " & GetDeviceID() & "). " & ex.Message)
                End Try
            End If
        ElseIf Not coreconnection Is Nothing Then
            If coreconnection.State = HubConnectionState.Connected Then
                Try
                    Await coreconnection.InvokeAsync("DisconnectMe", GetDeviceID())
                Catch ex As Exception
                    WriteLog("Exception when trying to disconnect (DeviceID: " & GetDeviceID() & "). " & ex.Message)
                End Try
            End If
        End If
        ' The tray icon is hidden before it is disposed, and both steps come before the form
        ' itself is closed.
        NotifyIcon1.Visible = False
        NotifyIcon1.Dispose()
        Me.Close()
        Me.Dispose()
        Application.Exit()
    End Sub

    ''' <summary>
    ''' When confirm is True, the user is asked first, and answering No leaves the app running. If
    ''' DisconnectMe throws, the error is logged and the app still exits.
    ''' </summary>
    Private Async Sub CloseApp(confirm As Boolean)
        WriteLog("Application closing.")
        ' With neither connection created, the app exits at once and never shows the dialog, even
        ' when confirm is True.
        If connection Is Nothing And coreconnection Is Nothing Then
            NotifyIcon1.Visible = False
            NotifyIcon1.Dispose()
            Me.Close()
            Me.Dispose()
            Application.Exit()
            Return
        End If
        If Not connection Is Nothing Then
            If connection.State = Microsoft.AspNet.SignalR.Client.ConnectionState.Connected Then
                If confirm = True Then
                    ' Answering No skips the whole block, so nothing is disconnected or disposed.
                    If MessageBox.Show(CloseDialogText, CloseDialogHeader, MessageBoxButtons.YesNo) = DialogResult.Yes Then
                        Try
                            Await _hub.Invoke("DisconnectMe", New String() {GetDeviceID()})
                            ' Blocks the UI thread for two seconds after DisconnectMe returns. It
                            ' is skipped when Invoke throws, because control jumps straight to the
                            ' Catch.
                            Thread.Sleep(2000)
                        Catch ex As Exception
                            WriteLog("Exception when trying to disconnect after user dialog confirmation (DeviceID: " & GetDeviceID() & "). " & ex.Message)
                        End Try
                        NotifyIcon1.Visible = False
                        NotifyIcon1.Dispose()
                        Me.Close()
                        Me.Dispose()
                        Application.Exit()
                        Return
                    End If
                Else
                    Try
                        Await _hub.Invoke("DisconnectMe", New String() {GetDeviceID()})
                        Thread.Sleep(2000)
                    Catch ex As Exception
                        WriteLog("Exception when trying to disconnect. No user dialog confirmation shown. (DeviceID: " & GetDeviceID() & "). " & ex.Message)
                    End Try
                    NotifyIcon1.Visible = False
                    NotifyIcon1.Dispose()
                    Me.Close()
                    Me.Dispose()
                    Application.Exit()
                    Return
                End If
            Else
                ' When the classic connection exists but is not Connected, the form is closed and
                ' disposed without a prompt and without Application.Exit.
                Try
                    NotifyIcon1.Visible = False
                    NotifyIcon1.Dispose()
                    Me.Close()
                    Me.Dispose()
                Catch ex As Exception
                    WriteLog("Exception while closing app: " & ex.Message)
                End Try
            End If
        ElseIf Not coreconnection Is Nothing Then
            ' Same flow as the classic branch, except that InvokeAsync takes the device ID as a
            ' single argument instead of a string array.
            If coreconnection.State = HubConnectionState.Connected Then
                If confirm = True Then
                    If MessageBox.Show(CloseDialogText, CloseDialogHeader, MessageBoxButtons.YesNo) = DialogResult.Yes Then
                        Try
                            Await coreconnection.InvokeAsync("DisconnectMe", GetDeviceID())
                            Thread.Sleep(2000)
                        Catch ex As Exception
                            WriteLog("Exception when trying to disconnect after user dialog confirmation (DeviceID: " & GetDeviceID() & "). " & ex.Message)
                        End Try
                        NotifyIcon1.Visible = False
                        NotifyIcon1.Dispose()
                        Me.Close()
                        Me.Dispose()
                        Application.Exit()
                        Return
                    End If
                Else
                    Try
                        Await coreconnection.InvokeAsync("DisconnectMe", GetDeviceID())
                        Thread.Sleep(2000)
                    Catch ex As Exception
                        WriteLog("Exception when trying to disconnect. No user dialog confirmation shown. (DeviceID: " & GetDeviceID() & "). " & ex.Message)
                    End Try
                    NotifyIcon1.Visible = False
                    NotifyIcon1.Dispose()
                    Me.Close()
                    Me.Dispose()
                    Application.Exit()
                    Return
                End If
            Else
                ' When the Core connection is not Connected, teardown happens without a prompt and
                ' without Application.Exit, mirroring the classic branch.
                Try
                    NotifyIcon1.Visible = False
                    NotifyIcon1.Dispose()
                    Me.Close()
                    Me.Dispose()
                Catch ex As Exception
                    WriteLog("Exception while closing app: " & ex.Message)
                End Try
            End If
        End If
    End Sub

    Private Async Sub EditServerURLToolStripMenuItem_Click(sender As Object, e As EventArgs) Handles EditServerURLToolStripMenuItem.Click
        ' oldURL is used only in log messages. If GetURL throws, it stays empty and the logs show
        ' a blank old address.
        Dim oldURL As String = ""
        Try
            oldURL = GetURL()
        Catch ex As Exception
        End Try
        ' The second GetURL call runs with ForceNewURL set to True, unlike the first one.
        ' ForceNewURL is not reset on any path here.
        ForceNewURL = True
        Dim newURL As String = GetURL()
        ' An empty result abandons the switch and leaves the current connections untouched.
        If newURL = "" Then Return
        WriteLog("New server url set via dialog: " & newURL)
        ' Unlike the closing paths, both connections are checked independently here. UnRegister
        ' and DisconnectMe each have their own Try, so a failed UnRegister still lets DisconnectMe
        ' be attempted.
        If Not connection Is Nothing Then
            If connection.State = Microsoft.AspNet.SignalR.Client.ConnectionState.Connected Then
                Try
                    WriteLog("Unregistering from: " & oldURL)
                    Await _hub.Invoke("UnRegister", New String() {GetDeviceID()})
                Catch ex As Exception
                    WriteLog("Exception during unregister: " & ex.Message)
                End Try
                Try
                    WriteLog("Disconnecting from: " & oldURL)
                    Await _hub.Invoke("DisconnectMe", New String() {GetDeviceID()})
                Catch ex As Exception
                    WriteLog("Exception during disconnect after new url specified: " & ex.Message)
                End Try
            End If
        End If
        If Not coreconnection Is Nothing Then
            If coreconnection.State = HubConnectionState.Connected Then
                Try
                    WriteLog("Unregistering from: " & oldURL)
                    ' Same two-step UnRegister then DisconnectMe sequence as the classic
                    ' connection, using InvokeAsync with the device ID passed directly.
                    Await coreconnection.InvokeAsync("UnRegister", GetDeviceID())
                Catch ex As Exception
                    WriteLog("Exception during unregister: " & ex.Message)
                End Try
                Try
                    WriteLog("Disconnecting from: " & oldURL)
                    Await coreconnection.InvokeAsync("DisconnectMe", GetDeviceID())
                Catch ex As Exception
                    WriteLog("Exception during disconnect after new url specified: " & ex.Message)
                End Try
            End If
        End If
        ' Runs after both old hubs have been told to drop the device. The connection objects are
        ' not cleared, and SERVERURL changes only after this point, just before
        ' StartConnection(True).
        FlushIcons()
        'Start new connection
        SERVERURL = newURL
        StartConnection(True)
    End Sub
End Class
