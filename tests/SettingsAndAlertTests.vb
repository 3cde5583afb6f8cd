Imports Notifications.Tests.TestHost

Public Class SettingsAndAlertTests

    <Fact>
    Public Sub ServerParametersChangeTheMenu()
        ' StartForm writes the device into the registry and waits until the server logs its
        ' Register.
        Dim form As Form1 = StartForm(ServerUrl & "/notificationhub")
        Try
            ' Several parameters travel in one request. The test waits for the effect of
            ' AcknowledgeAndCloseText, the last one, and then expects all of them to have been
            ' applied.
            Send("/send/params?ContextSendTestNotification=Send+a+test&TestNotificationEnabled=True&ExitEnabled=False" &
                 "&ContextAbout=Info&AboutLink=http://127.0.0.1/about&ClientName=Alerts&AcknowledgeAndCloseText=Got+it")
            WaitFor("the last parameter", Function() OnUi(Function() form.CloseButton.Text) = "Got it")
            OnUi(Sub()
                     Assert.Equal("Send a test", form.SendTestNotificationToolStripMenuItem.Text)
                     Assert.True(form.SendTestNotificationToolStripMenuItem.Available)
                     Assert.False(form.ExitToolStripMenuItem.Available)
                     Assert.Equal("Info", form.AboutToolStripMenuItem.Text)
                     Assert.True(form.AboutToolStripMenuItem.Available)
                     ' Settings is expected to be hidden, although no parameter in this query
                     ' names it.
                     Assert.False(form.SettingsToolStripMenuItem.Available)
                     Assert.Equal("Alerts", form.Text)
                 End Sub)
        Finally
            ' Clears the text parameters with empty values for the tests that follow. ExitEnabled
            ' and TestNotificationEnabled are not reset here.
            Send("/send/params?ContextSendTestNotification=&ContextAbout=&AboutLink=&ClientName=&AcknowledgeAndCloseText=")
            StopForm(form)
        End Try
    End Sub

    <Fact>
    Public Sub SetParamReadsFlagsAndPingsByItsRules()
        Dim form As Form1 = StartForm(ServerUrl & "/notificationhub")
        Try
            ' SetParam is called directly on the UI thread, without the server, and the names are
            ' passed in mixed case.
            OnUi(Sub()
                     ' Flags turn on only for the exact text "True"; ShowButton ignores case.
                     form.SetParam("TestNotificationEnabled", "true")
                     Assert.False(form.SendTestNotificationToolStripMenuItem.Available)
                     form.SetParam("TestNotificationEnabled", "True")
                     Assert.True(form.SendTestNotificationToolStripMenuItem.Available)
                     form.SetParam("ShowButton", "no")
                     Assert.Equal(0, form.ButtonPanel.Height)
                     form.SetParam("SHOWBUTTON", "TRUE")
                     Assert.Equal(60, form.ButtonPanel.Height)
                     ' A ping that is not a number falls back to its default; GetRandom gives Min when Min >= Max.
                     form.SetParam("maxPing", "2000")
                     form.SetParam("MinPing", "soon")
                     Assert.Equal(480000, form.ReconnectTimer.Interval)
                     form.SetParam("minping", "1000")
                     Assert.InRange(form.ReconnectTimer.Interval, 1000, 1999)
                 End Sub)
        Finally
            StopForm(form)
        End Try
    End Sub

    <Fact>
    Public Sub PushedAlertsOpenAndCloseByButtonConfirmationOrCountdown()
        Dim form As Form1 = StartForm(ServerUrl & "/notificationhub")
        Try
            ' When no confirmation is required, a click on the close button closes the alert at
            ' once.
            Send("/send/params?ConfirmAcknowledge=False")
            ' The alert's HTML goes in the POST body, and its eventid is how WaitForAlert finds
            ' the window.
            Send("/send/alert?eventid=101&title=First", "<p>first</p>")
            Dim first As AlertForm = WaitForAlert(101)
            OnUi(Sub()
                     Assert.Equal("First", first.Text)
                     Assert.False(first.ConfirmAcknowledge)
                     Assert.True(first.CloseButton.Visible)
                     Assert.True(first.CloseButton.Height > 0)
                     first.CloseButton.PerformClick()
                 End Sub)
            WaitFor("the first alert to close", Function() Not OpenForms().Contains(first))

            ' Even with the value "maybe", the alert is expected to confirm. %3F arrives as "?".
            Send("/send/params?ConfirmAcknowledge=maybe&NotificationCloseHeader=Sure%3F")
            Send("/send/alert?eventid=102&title=Second", "<p>second</p>")
            Dim second As AlertForm = WaitForAlert(102)
            Assert.True(second.ConfirmAcknowledge)
            Assert.Equal("Sure?", second.NotificationCloseHeader)
            ' The click opens a modal dialog, so it is posted instead of invoked; an invoke would
            ' not return until the dialog closed. "No" keeps the alert open, and "Yes" closes it.
            PostToUi(Sub() second.CloseButton.PerformClick())
            AnswerDialog("No")
            Assert.Contains(second, OpenForms())
            PostToUi(Sub() second.CloseButton.PerformClick())
            AnswerDialog("Yes")
            WaitFor("the second alert to close", Function() Not OpenForms().Contains(second))

            ' With autoclose=1, the button counts down to "(0s)" and the alert must then close
            ' within 5 seconds.
            Send("/send/alert?eventid=103&title=Third&autoclose=1", "<p>third</p>")
            Dim third As AlertForm = WaitForAlert(103)
            WaitFor("the countdown", Function() OnUi(Function() third.CloseButton.Text) = "Acknowledge and Close (0s)")
            WaitFor("the third alert to close by itself", Function() Not OpenForms().Contains(third), 5)
        Finally
            Send("/send/params?ConfirmAcknowledge=False&NotificationCloseHeader=")
            StopForm(form)
        End Try
    End Sub

    ''' <summary>
    ''' Polls until an open alert carries the id. Single then throws if two open alerts share it.
    ''' </summary>
    Private Shared Function WaitForAlert(eventId As Integer) As AlertForm
        WaitFor("alert " & eventId, Function() OpenForms().OfType(Of AlertForm)().Any(Function(a) a.EventID = eventId))
        Return OpenForms().OfType(Of AlertForm)().Single(Function(a) a.EventID = eventId)
    End Function
End Class
