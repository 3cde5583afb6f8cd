Imports System.ComponentModel
Imports System.Windows.Forms
Imports System.Threading


Public Class AlertForm
    ''' <summary>
    ''' Seconds left in the countdown, lowered by one on each timer tick; a tick that finds zero
    ''' closes the form without a prompt.
    ''' </summary>
    Public AutocloseSeconds As Integer = 0
    Public EventID As Integer = 0
    Public ConfirmAcknowledge As Boolean = True
    Public NotificationCloseText As String = "Are you sure you want to close this notification?"
    Public NotificationCloseHeader As String = "Confirm Close"
    Public ShowButton As Boolean = True
    Public AutocloseButtonLabel As String = ""


    Private Sub AlertForm_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Removing before adding keeps this form from adding a second copy of the same handler
        ' each time a form loads.
        RemoveHandler Application.ThreadException, New ThreadExceptionEventHandler(AddressOf Form1.MyThreadExceptionHandler)
        AddHandler Application.ThreadException, New ThreadExceptionEventHandler(AddressOf Form1.MyThreadExceptionHandler)

        WebBrowser1.Dock = DockStyle.Fill
        WebBrowser1.ScriptErrorsSuppressed = True

        If ShowButton = True Then
            ShowButtonPanel()
        Else
            HideButtonPanel()
        End If

    End Sub

    Delegate Sub ShowButtonPanelCallback()
    Private Sub ShowButtonPanel()
        If Me.InvokeRequired Then
            Dim d As New ShowButtonPanelCallback(AddressOf ShowButtonPanel)
            Me.Invoke(d)
        Else
            ' A height of 60 shows the panel holding the close button, and a height of 0 hides it.
            ButtonPanel.Height = 60
        End If
    End Sub

    Delegate Sub HideButtonPanelCallback()
    Private Sub HideButtonPanel()
        If Me.InvokeRequired Then
            Dim d As New HideButtonPanelCallback(AddressOf HideButtonPanel)
            Me.Invoke(d)
        Else
            ButtonPanel.Height = 0
        End If
    End Sub

    ''' <summary>
    ''' Passing False skips the confirmation dialog whatever ConfirmAcknowledge holds; the countdown
    ''' uses this. If the user answers No, nothing closes, although the sound has already stopped.
    ''' </summary>
    Public Sub TriggerCloseWindow(Optional prompt As Boolean = True)
        My.Computer.Audio.Stop()

        If prompt Then
            If ConfirmAcknowledge = True Then
                Dim Result As DialogResult = MessageBox.Show(NotificationCloseText, NotificationCloseHeader, MessageBoxButtons.YesNo)
                If Result = DialogResult.Yes Then
                    WebBrowser1.DocumentText = "<!doctype html><html><head><title></title></head><body></body></html>"
                    AutocloseTimer.Stop()
                    CloseWindow()
                End If
            Else
                WebBrowser1.DocumentText = "<!doctype html><html><head><title></title></head><body></body></html>"
                AutocloseTimer.Stop()
                CloseWindow()
            End If
        Else
            WebBrowser1.DocumentText = "<!doctype html><html><head><title></title></head><body></body></html>"
            AutocloseTimer.Stop()
            CloseWindow()
        End If

    End Sub

    Private Sub CloseButton_Click(sender As Object, e As EventArgs) Handles CloseButton.Click
        TriggerCloseWindow()
    End Sub

    Private Sub AutocloseTimer_Tick(sender As Object, e As EventArgs) Handles AutocloseTimer.Tick

        If AutocloseSeconds = 0 Then
            TriggerCloseWindow(False)
            AutocloseTimer.Stop()
        Else
            AutocloseSeconds = AutocloseSeconds - 1
            ' For example, a start of 3 shows "(2s)", "(1s)" and "(0s)" on three ticks, and the
            ' fourth tick closes the form.
            CloseButton.Text = AutocloseButtonLabel & " (" & AutocloseSeconds & "s)"
            AutocloseTimer.Start()
        End If
    End Sub

    Public Sub CloseWindow()
        SetCloseWindow()
    End Sub

    Delegate Sub CloseWindowCallback()
    Public Sub SetCloseWindow()
        If Me.InvokeRequired Then
            Dim d As New CloseWindowCallback(AddressOf SetCloseWindow)
            Me.Invoke(d)
        Else
            ' Errors from blanking the page are ignored so that hiding and closing still go ahead.
            Try
                WebBrowser1.DocumentText = "<!doctype html><html><head><title></title></head><body></body></html>"
            Catch ex As Exception

            End Try
            TopMost = False
            Me.WindowState = FormWindowState.Minimized
            Me.Hide()
            Me.Close()
        End If


    End Sub

    ''' <summary>
    ''' The event arguments carry no URL, so the href is read from the focused element instead.
    ''' </summary>
    Private Sub WebBrowser1_NewWindow(sender As Object, e As CancelEventArgs) Handles WebBrowser1.NewWindow
        Try
            If Not WebBrowser1 Is Nothing Then
                If Not WebBrowser1.Document Is Nothing Then
                    If Not WebBrowser1.Document.ActiveElement Is Nothing Then
                        TopMost = False
                        Dim element = WebBrowser1.Document.ActiveElement()
                        Dim linkToOpen As String = element.GetAttribute("href")

                        ' cancel the new window or hyperlink
                        e.Cancel = True

                        ' The new window is cancelled in every case, but only absolute http or
                        ' https links are handed to the system's default handler; a link such as
                        ' "javascript:void(0)" fails this test and does nothing.
                        If Not String.IsNullOrEmpty(linkToOpen) AndAlso IsWebLink(linkToOpen) Then
                            Dim startInfo As ProcessStartInfo = New ProcessStartInfo(linkToOpen) With {
                                .UseShellExecute = True
                            }
                            Process.Start(startInfo)
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            WriteLog("Exception while opening new browser window: " & ex.Message & " - Stack Trace: " & ex.StackTrace)
        End Try
    End Sub

    Private Shared Function IsWebLink(link As String) As Boolean
        Dim parsed As Uri = Nothing
        Return Uri.TryCreate(link, UriKind.Absolute, parsed) AndAlso
            (parsed.Scheme = Uri.UriSchemeHttp OrElse parsed.Scheme = Uri.UriSchemeHttps)
    End Function

    Private Sub WebBrowser1_Navigating(sender As Object, e As WebBrowserNavigatingEventArgs) Handles WebBrowser1.Navigating
        Try
            If Not WebBrowser1 Is Nothing Then
                If Not WebBrowser1.Document Is Nothing Then
                    If Not WebBrowser1.Document.ActiveElement Is Nothing Then
                        Dim element = WebBrowser1.Document.ActiveElement()
                        Dim linkToOpen As String = element.GetAttribute("href")

                        ' InStr returns 0 when the text is not found, and that includes an empty
                        ' href. Any link that contains this text is cancelled and handled as a
                        ' click on the close button, so the confirmation prompt still applies.
                        If InStr(linkToOpen, "app://acknowledge") > 0 Then
                            e.Cancel = True
                            CloseButton.PerformClick()
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
            WriteLog("Exception while navigating: " & ex.Message & " - Stack Trace: " & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Shared by every AlertForm, so two forms never append to the log file at the same time.
    ''' </summary>
    Private Shared LogLock As New Object

    Public Sub WriteLog(LogText As String)
        Try
            Console.WriteLine(LogText)
            SyncLock LogLock
                Dim LogTextFile As System.IO.StreamWriter
                ' One file per day, named with unpadded month and day, so 5 March gives "-3-5".
                ' AppendText creates the file but not the folder, and any failure is silently
                ' ignored.
                LogTextFile = System.IO.File.AppendText(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\DalreVexDesktop\Log-" & DateTime.Now.Year & "-" & DateTime.Now.Month & "-" & DateTime.Now.Day & ".log")
                LogTextFile.WriteLine(DateTime.Now & " - " & LogText)
                LogTextFile.Close()
            End SyncLock
        Catch ex As Exception

        End Try

    End Sub

End Class
