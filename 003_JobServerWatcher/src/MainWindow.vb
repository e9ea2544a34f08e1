' Tray-resident watchdog: once started, a timer checks on each tick whether a process named
' AutomationServer is running, launching AutomationServer.exe when it is absent and otherwise
' comparing a life-sign timestamp from AutomationServer.ini against an allowed span. When the
' stamp is too old, every process listed in the ini's PROCESS section is killed and an error event
' is written, so the next tick finds the server missing if it was among them and starts it again.
' Load must run first because it sets IniFilename, which every ini read uses. The elapsed handler
' stops the timer while it works and restarts it in Finally, so one check runs at a time.
Partial Public Class MainWindow

    ' VARIABLES

    Dim first As Boolean
    Dim LastTimeStamp As Date
    Dim IniFilename As String
    Dim AutoStart As Boolean
    ''' <summary>
    ''' Holds the TIMER value from the ini at load; it is copied into the text box, and starting
    ''' reads the box, so a user edit overrides the ini value.
    ''' </summary>
    Dim TimerTick As Integer

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        'Add any initialization after the InitializeComponent() call
        System.Windows.Forms.Application.EnableVisualStyles()

    End Sub

    ' METHODS

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles StartButton.Click
        ' System.Timers.Timer takes milliseconds; text that is not numeric makes CDbl throw before
        ' the timer is enabled.
        WatchTimer.Interval = CDbl(Me.TimerIntervall.Text)
        WatchTimer.Enabled = True
        Me.StopButton.Enabled = True
        Me.StartButton.Enabled = False
        Me.TheStatusBar.Panels(0).Text = "Running..."
        Me.TheStatusBar.Text = "Running.."

        ' The tray icon stays visible, and double-clicking it brings the window back.
        Me.Hide()


    End Sub
    Private Sub CheckLifeSpan()
        Dim ResultM As Date
        Dim Span As Integer
        Dim NewM As TimeSpan
        Dim INI As cInifile
        INI = New cInifile

        ' The ini values are converted implicitly to Date and Integer, so an unparsable entry
        ' throws here.
        ResultM = INI.INIRead(IniFilename, "WATCHING", "LIFESIGN")
        Span = INI.INIRead(IniFilename, "WATCHING", "LIFESPANCHECK")
        ' Check Span time since last timestamp
        NewM = Date.Now.Subtract(ResultM)

        ' Example: life sign 10:00, now 10:07, LIFESPANCHECK 5 gives 7 >= 5, so all listed
        ' processes are killed; a span of 0 triggers whenever the stamp is not in the future.
        If NewM.TotalMinutes >= Span Then
            KillAllProcs()
            EventLog.WriteEntry("JobServerWatcher Log", "Critical Restart of Automation Server -  One of the Applications was not responding", EventLogEntryType.Error)
        End If

    End Sub
    Private Sub KillAllProcs()
        Dim INI As New cInifile
        Dim results As Collection
        results = GetProcessList(INI)
        DeleteProcs(results)
    End Sub
    Private Sub DeleteProcs(ByVal ProcsCol As Collection)
        Dim i As Integer
        Dim ii As Integer
        Dim StrProcName As String
        ' Collection is 1-based, so the loop runs from 1 to Count.
        For i = 1 To ProcsCol.Count
            StrProcName = ProcsCol(i)
            ' An empty array gives UBound -1, so a name with no running process is skipped.
            Dim ps() As Process = Process.GetProcessesByName(StrProcName)
            For ii = 0 To UBound(ps)
                Dim p As Process = ps(ii)
                p.Kill()
                ' Waiting until the killed process has exited keeps a later tick from seeing it
                ' still alive.
                If Not p.HasExited Then
                    p.WaitForExit()
                End If
                If Not p.HasExited Then
                    p.WaitForExit()
                End If
            Next ii
        Next i
    End Sub

    Private Sub WatchTimer_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles WatchTimer.Elapsed
        Dim EvLog As New EventLog()
        Dim ProcStarted As Boolean
        WatchTimer.Stop()
        Try
        ' The event source is registered on the first tick that finds it missing, under the log
        ' named "JobServerWatcher Log".
        If Not (EventLog.SourceExists("JobServerWatcher")) Then
            EventLog.CreateEventSource("JobServerWatcher", "JobServerWatcher Log")
        End If
        EvLog.Source = "JobServerWatcher"

        ' CheckCode
        If System.Diagnostics.Process.GetProcessesByName("AutomationServer").Length > 0 Then
            ProcStarted = True
        End If
        If Not ProcStarted Then
            EventLog.WriteEntry("JobServerWatcher Log", "This is log on " & TimeOfDay & " JobServer ist nicht aktiv", EventLogEntryType.Information)

            StartAutomationServer()
        Else
            ' Only when the server is already running is its life sign checked.
            CheckLifeSpan()
        End If

        Finally
            WatchTimer.Start()
        End Try

    End Sub
    Private Sub StartAutomationServer()
        Dim Path As String
        Dim ExeName As String
        Dim JobWrapper As Process = New Process()
        ' Drops the last 21 characters; for an executable named JobServerWatcher.exe (20
        ' characters plus the backslash), C:\Apps\JobServerWatcher.exe becomes C:\Apps.
        Path = Mid(Application.ExecutablePath(), 1, Len(Application.ExecutablePath()) - 21)
        ExeName = Path & "\AutomationServer.exe"
        EventLog.WriteEntry("JobServerWatcher Log", "Starting AutomationServer as : " & ExeName, EventLogEntryType.Information)

        JobWrapper.StartInfo.FileName = ExeName
        JobWrapper.StartInfo.UseShellExecute = True
        JobWrapper.StartInfo.WindowStyle = ProcessWindowStyle.Normal
        JobWrapper.StartInfo.CreateNoWindow = False
        Try
            JobWrapper.Start()
        Finally
            ' Disposing releases only this Process object; the started program keeps running.
            JobWrapper.Dispose()
        End Try
    End Sub

    Private Sub MainWindow_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim INI As cInifile
        Dim TIntervall As String
        Dim StartArg As String
        Me.TheNotifyIcon.Visible = True
        IniFilename = My.Application.Info.DirectoryPath & "\AutomationServer.ini"
        INI = New cInifile
        TIntervall = INI.INIRead(IniFilename, "WATCHING", "TIMER")
        ' Implicit String-to-Integer conversion; a missing or non-numeric TIMER entry throws
        ' during load.
        TimerTick = TIntervall
        Me.TimerIntervall.Text = TimerTick

        If My.Application.CommandLineArgs.Count > 0 Then
            StartArg = My.Application.CommandLineArgs(0)
            ' Only the first argument counts, and it must match "AUTO" exactly, case included.
            If StartArg = "AUTO" Then
                AutoStart = True

            End If
        End If

    End Sub

    Private Sub TheNotifyIcon_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TheNotifyIcon.MouseDown
    End Sub

    Private Sub TheNotifyIcon_DoubleClick(ByVal sender As Object, ByVal e As System.EventArgs) Handles TheNotifyIcon.DoubleClick
        Me.WindowState = FormWindowState.Normal
        Me.Show()
    End Sub

    Private Sub StatusBar1_PanelClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.StatusBarPanelClickEventArgs) Handles TheStatusBar.PanelClick

    End Sub

    Private Sub StopButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles StopButton.Click
        WatchTimer.Enabled = False
        Me.TheStatusBar.Panels(0).Text = "Stopped..."
        Me.StartButton.Enabled = True
        Me.StopButton.Enabled = False
        Me.TheStatusBar.Text = "Stopped..."

    End Sub

    Private Sub HideButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HideButton.Click
        Me.Hide()
    End Sub
    Sub DoAutoStart()
        WatchTimer.Interval = CDbl(Me.TimerIntervall.Text)
        WatchTimer.Enabled = True
        Me.StopButton.Enabled = True
        Me.StartButton.Enabled = False
        Me.TheStatusBar.Panels(0).Text = "Running..."
        Me.TheStatusBar.Text = "Running.."

        Me.Hide()

    End Sub

    Private Sub MainWindow_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Validated

    End Sub

    Private Sub MainWindow_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        ' Activated fires every time the form gains focus; the flag limits auto-start to the first
        ' activation.
        If Not first Then
            first = True
            If AutoStart Then
                DoAutoStart()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Reads PROCESS1, PROCESS2, ... in order until a value comes back empty; with PROCESS1=A,
    ''' PROCESS2=B and no PROCESS3 the result is A, B, and a PROCESS4 after that gap is never read.
    ''' </summary>
    Private Function GetProcessList(ByVal Ini As cInifile) As Collection
        ' Get Process List from Inifile
        Dim results As Collection
        Dim NewProcess As String
        Dim ProcIndex As Integer
        results = New Collection
        ProcIndex = 1
        NewProcess = Ini.INIRead(IniFilename, "PROCESS", "PROCESS1")
        Do Until NewProcess = ""
            results.Add(NewProcess)
            ProcIndex = ProcIndex + 1
            NewProcess = Ini.INIRead(IniFilename, "PROCESS", "PROCESS" & ProcIndex)
        Loop
        GetProcessList = results
    End Function

    Private Sub Label2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Label2.Click

    End Sub

    Private Sub TestKillAndRestartToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TestKillAndRestartToolStripMenuItem.Click
        ' The timer state is remembered so a manual test does not start watching if the user had
        ' it stopped.
        Dim WasRunning As Boolean = WatchTimer.Enabled
        WatchTimer.Stop()
        ' Kills and relaunches unconditionally, without the life-sign check.
        KillAllProcs()
        StartAutomationServer()
        If WasRunning Then
            WatchTimer.Start()
        End If
    End Sub
End Class
