<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.NotifyIcon1 = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.AboutToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RecentNotificationsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SettingsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SendTestNotificationToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.LaunchAtStartupToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.EditServerURLToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.RetryToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ExitToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.ReconnectTimer = New System.Windows.Forms.Timer(Me.components)
        Me.DelayedStartTimer = New System.Timers.Timer()
        Me.WebBrowser1 = New System.Windows.Forms.WebBrowser()
        Me.ButtonPanel = New System.Windows.Forms.Panel()
        Me.CloseButton = New System.Windows.Forms.Button()
        Me.ContextMenuStrip1.SuspendLayout()
        CType(Me.DelayedStartTimer, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.ButtonPanel.SuspendLayout()
        Me.SuspendLayout()
        '
        'NotifyIcon1
        '
        Me.NotifyIcon1.ContextMenuStrip = Me.ContextMenuStrip1
        Me.NotifyIcon1.Text = "Notifications"
        Me.NotifyIcon1.Visible = True
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AboutToolStripMenuItem, Me.RecentNotificationsToolStripMenuItem, Me.SettingsToolStripMenuItem, Me.SendTestNotificationToolStripMenuItem, Me.LaunchAtStartupToolStripMenuItem, Me.EditServerURLToolStripMenuItem, Me.RetryToolStripMenuItem, Me.ExitToolStripMenuItem})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        '
        'AboutToolStripMenuItem
        '
        Me.AboutToolStripMenuItem.Name = "AboutToolStripMenuItem"
        Me.AboutToolStripMenuItem.Text = "About"
        Me.AboutToolStripMenuItem.Visible = False
        '
        'RecentNotificationsToolStripMenuItem
        '
        Me.RecentNotificationsToolStripMenuItem.Name = "RecentNotificationsToolStripMenuItem"
        Me.RecentNotificationsToolStripMenuItem.Text = "Recent notifications"
        Me.RecentNotificationsToolStripMenuItem.Visible = False
        '
        'SettingsToolStripMenuItem
        '
        Me.SettingsToolStripMenuItem.Name = "SettingsToolStripMenuItem"
        Me.SettingsToolStripMenuItem.Text = "Settings"
        Me.SettingsToolStripMenuItem.Visible = False
        '
        'SendTestNotificationToolStripMenuItem
        '
        Me.SendTestNotificationToolStripMenuItem.Name = "SendTestNotificationToolStripMenuItem"
        Me.SendTestNotificationToolStripMenuItem.Text = "Send test notification"
        Me.SendTestNotificationToolStripMenuItem.Visible = False
        '
        'LaunchAtStartupToolStripMenuItem
        '
        Me.LaunchAtStartupToolStripMenuItem.Name = "LaunchAtStartupToolStripMenuItem"
        Me.LaunchAtStartupToolStripMenuItem.Text = "Launch at startup"
        Me.LaunchAtStartupToolStripMenuItem.Visible = False
        '
        'EditServerURLToolStripMenuItem
        '
        Me.EditServerURLToolStripMenuItem.Name = "EditServerURLToolStripMenuItem"
        Me.EditServerURLToolStripMenuItem.Text = "Change server URL"
        Me.EditServerURLToolStripMenuItem.Visible = False
        '
        'RetryToolStripMenuItem
        '
        Me.RetryToolStripMenuItem.Name = "RetryToolStripMenuItem"
        Me.RetryToolStripMenuItem.Text = "Retry"
        '
        'ExitToolStripMenuItem
        '
        Me.ExitToolStripMenuItem.Name = "ExitToolStripMenuItem"
        Me.ExitToolStripMenuItem.Text = "Exit"
        Me.ExitToolStripMenuItem.Visible = False
        '
        'ReconnectTimer
        '
        Me.ReconnectTimer.Interval = 480000
        '
        'DelayedStartTimer
        '
        Me.DelayedStartTimer.AutoReset = False
        Me.DelayedStartTimer.Interval = 10000.0R
        Me.DelayedStartTimer.SynchronizingObject = Me
        '
        'WebBrowser1
        '
        Me.WebBrowser1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.WebBrowser1.MinimumSize = New System.Drawing.Size(20, 20)
        Me.WebBrowser1.Name = "WebBrowser1"
        Me.WebBrowser1.ScriptErrorsSuppressed = True
        Me.WebBrowser1.TabIndex = 0
        '
        'ButtonPanel
        '
        Me.ButtonPanel.BackColor = System.Drawing.Color.White
        Me.ButtonPanel.Controls.Add(Me.CloseButton)
        Me.ButtonPanel.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.ButtonPanel.Name = "ButtonPanel"
        Me.ButtonPanel.Size = New System.Drawing.Size(800, 60)
        Me.ButtonPanel.TabIndex = 1
        '
        'CloseButton
        '
        Me.CloseButton.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.CloseButton.Location = New System.Drawing.Point(150, 9)
        Me.CloseButton.Name = "CloseButton"
        Me.CloseButton.Size = New System.Drawing.Size(500, 40)
        Me.CloseButton.TabIndex = 0
        Me.CloseButton.Text = "Close"
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(800, 560)
        Me.Controls.Add(Me.WebBrowser1)
        Me.Controls.Add(Me.ButtonPanel)
        Me.Name = "Form1"
        Me.ShowInTaskbar = False
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Notifications"
        Me.WindowState = System.Windows.Forms.FormWindowState.Minimized
        Me.ContextMenuStrip1.ResumeLayout(False)
        CType(Me.DelayedStartTimer, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ButtonPanel.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ContextMenuStrip1 As ContextMenuStrip
    Friend WithEvents AboutToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents RecentNotificationsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SettingsToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents SendTestNotificationToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents RetryToolStripMenuItem As ToolStripMenuItem
    Friend WithEvents ExitToolStripMenuItem As ToolStripMenuItem
End Class
