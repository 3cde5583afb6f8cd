Namespace My

    ''' <summary>
    ''' The start: one instance only, with Form1 as the main form. A second start hands its
    ''' command line to the running instance.
    ''' </summary>
    Partial Friend Class MyApplication

        Public Sub New()
            MyBase.New(Global.Microsoft.VisualBasic.ApplicationServices.AuthenticationMode.Windows)
            Me.IsSingleInstance = True
            Me.EnableVisualStyles = True
            Me.SaveMySettingsOnExit = False
            Me.ShutdownStyle = Global.Microsoft.VisualBasic.ApplicationServices.ShutdownMode.AfterMainFormCloses
        End Sub

        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.Notifications.Form1
        End Sub

        Private Sub MyApplication_StartupNextInstance(sender As Object, e As Global.Microsoft.VisualBasic.ApplicationServices.StartupNextInstanceEventArgs) Handles Me.StartupNextInstance
            If e.CommandLine.Contains("panic", StringComparer.OrdinalIgnoreCase) Then
                Global.Notifications.Form1.Panic()
            End If
        End Sub
    End Class
End Namespace
