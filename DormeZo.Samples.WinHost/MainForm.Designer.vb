<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Private serviceTrayIcon As NotifyIcon

    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Me.serviceTrayIcon = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.SuspendLayout()
        '
        'serviceTrayIcon
        '
        Me.serviceTrayIcon.BalloonTipIcon = System.Windows.Forms.ToolTipIcon.Info
        Me.serviceTrayIcon.Icon = My.Resources.Resources.serviceunknown
        Me.serviceTrayIcon.Visible = True
        '
        'MainForm
        '
        Me.ClientSize = New System.Drawing.Size(284, 264)
        Me.Name = "MainForm"
        Me.ShowInTaskbar = False
        Me.Text = "Service"
        Me.WindowState = System.Windows.Forms.FormWindowState.Minimized
        Me.ResumeLayout(False)

    End Sub

End Class
