Partial Class MainWindow
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents CloseToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TestKillAndRestartToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents TheNotifyIcon As System.Windows.Forms.NotifyIcon
    Friend WithEvents WatchTimer As System.Timers.Timer
    Friend WithEvents StartButton As System.Windows.Forms.Button
    Friend WithEvents StopButton As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents TimerIntervall As System.Windows.Forms.TextBox
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents TheStatus As System.Windows.Forms.StatusBarPanel
    Friend WithEvents TheTime As System.Windows.Forms.StatusBarPanel
    Friend WithEvents TheStatusBar As System.Windows.Forms.StatusBar
    Friend WithEvents HideButton As System.Windows.Forms.Button

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(MainWindow))
        Me.TheNotifyIcon = New System.Windows.Forms.NotifyIcon(Me.components)
        Me.StartButton = New System.Windows.Forms.Button
        Me.StopButton = New System.Windows.Forms.Button
        Me.WatchTimer = New System.Timers.Timer
        Me.Label1 = New System.Windows.Forms.Label
        Me.TimerIntervall = New System.Windows.Forms.TextBox
        Me.Label2 = New System.Windows.Forms.Label
        Me.TheStatusBar = New System.Windows.Forms.StatusBar
        Me.TheStatus = New System.Windows.Forms.StatusBarPanel
        Me.TheTime = New System.Windows.Forms.StatusBarPanel
        Me.HideButton = New System.Windows.Forms.Button
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip
        Me.CloseToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.TestKillAndRestartToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        CType(Me.WatchTimer, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TheStatus, System.ComponentModel.ISupportInitialize).BeginInit()
        CType(Me.TheTime, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.MenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'TheNotifyIcon
        '
        Me.TheNotifyIcon.Icon = CType(resources.GetObject("TheNotifyIcon.Icon"), System.Drawing.Icon)
        Me.TheNotifyIcon.Text = "JobServerWatcher"
        Me.TheNotifyIcon.Visible = True
        '
        'StartButton
        '
        Me.StartButton.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.StartButton.Location = New System.Drawing.Point(268, 74)
        Me.StartButton.Name = "StartButton"
        Me.StartButton.Size = New System.Drawing.Size(112, 32)
        Me.StartButton.TabIndex = 0
        Me.StartButton.Text = "Start Watching"
        '
        'StopButton
        '
        Me.StopButton.Enabled = False
        Me.StopButton.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.StopButton.Location = New System.Drawing.Point(140, 74)
        Me.StopButton.Name = "StopButton"
        Me.StopButton.Size = New System.Drawing.Size(120, 32)
        Me.StopButton.TabIndex = 1
        Me.StopButton.Text = "Stop Watching"
        '
        'WatchTimer
        '
        Me.WatchTimer.SynchronizingObject = Me
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(4, 42)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(88, 24)
        Me.Label1.TabIndex = 2
        Me.Label1.Text = "Timer Intervall"
        '
        'TimerIntervall
        '
        Me.TimerIntervall.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.TimerIntervall.Location = New System.Drawing.Point(108, 42)
        Me.TimerIntervall.Name = "TimerIntervall"
        Me.TimerIntervall.Size = New System.Drawing.Size(144, 13)
        Me.TimerIntervall.TabIndex = 3
        Me.TimerIntervall.Text = "20000"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(268, 42)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(120, 16)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Time in milli-Seconds"
        '
        'TheStatusBar
        '
        Me.TheStatusBar.Location = New System.Drawing.Point(0, 130)
        Me.TheStatusBar.Name = "TheStatusBar"
        Me.TheStatusBar.Panels.AddRange(New System.Windows.Forms.StatusBarPanel() {Me.TheStatus, Me.TheTime})
        Me.TheStatusBar.Size = New System.Drawing.Size(400, 22)
        Me.TheStatusBar.TabIndex = 5
        Me.TheStatusBar.Text = "Started"
        '
        'TheStatus
        '
        Me.TheStatus.Name = "TheStatus"
        Me.TheStatus.Text = "Stopped"
        '
        'TheTime
        '
        Me.TheTime.Name = "TheTime"
        '
        'HideButton
        '
        Me.HideButton.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.HideButton.Location = New System.Drawing.Point(4, 74)
        Me.HideButton.Name = "HideButton"
        Me.HideButton.Size = New System.Drawing.Size(120, 32)
        Me.HideButton.TabIndex = 6
        Me.HideButton.Text = "Hide"
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CloseToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(400, 24)
        Me.MenuStrip1.TabIndex = 7
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'CloseToolStripMenuItem
        '
        Me.CloseToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.TestKillAndRestartToolStripMenuItem})
        Me.CloseToolStripMenuItem.Name = "CloseToolStripMenuItem"
        Me.CloseToolStripMenuItem.Size = New System.Drawing.Size(44, 20)
        Me.CloseToolStripMenuItem.Text = "Tools"
        '
        'TestKillAndRestartToolStripMenuItem
        '
        Me.TestKillAndRestartToolStripMenuItem.Name = "TestKillAndRestartToolStripMenuItem"
        Me.TestKillAndRestartToolStripMenuItem.Size = New System.Drawing.Size(181, 22)
        Me.TestKillAndRestartToolStripMenuItem.Text = "Test Kill and Restart"
        '
        'MainWindow
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(400, 152)
        Me.Controls.Add(Me.HideButton)
        Me.Controls.Add(Me.TheStatusBar)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.TimerIntervall)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.StopButton)
        Me.Controls.Add(Me.StartButton)
        Me.Controls.Add(Me.MenuStrip1)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.MainMenuStrip = Me.MenuStrip1
        Me.MaximizeBox = False
        Me.Name = "MainWindow"
        Me.ShowInTaskbar = False
        Me.Text = "Watching JobServer"
        CType(Me.WatchTimer, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TheStatus, System.ComponentModel.ISupportInitialize).EndInit()
        CType(Me.TheTime, System.ComponentModel.ISupportInitialize).EndInit()
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
End Class
