Imports JobServerWatcher

' The window's own jobs, in this process, with its ini beside the program.
Public Class MainWindowTests
    Implements IDisposable

    Private ReadOnly Form As MainWindow

    ''' <summary>
    ''' The ini is written into BinDir before the window is built, so the window's load reads a
    ''' timer of 60000, a span of 5 and the single process AutomationServer.
    ''' </summary>
    Public Sub New()
        WriteIni(BinDir, 60000, 5, Now, "AutomationServer")
        Form = New MainWindow()
        Form.Show()
    End Sub

    ''' <summary>
    ''' Kills any AutomationServer still running, such as the one the life-span test starts.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Form.Dispose()
        KillAll("AutomationServer")
    End Sub

    <Fact>
    Public Sub LoadPutsTheIniTimerInTheBox()
        Assert.Equal("60000", Form.TimerIntervall.Text)
    End Sub

    <Fact>
    Public Sub StartWatchingTakesTheIntervalFromTheBoxAndHides()
        Form.TimerIntervall.Text = "45000"
        Form.StartButton.PerformClick()
        Assert.True(Form.WatchTimer.Enabled)
        Assert.Equal(45000.0, Form.WatchTimer.Interval)
        Assert.False(Form.Visible)
        Assert.False(Form.StartButton.Enabled)
    End Sub

    <Fact>
    Public Sub TrayDoubleClickShowsTheWindowAndStopWatchingStops()
        Form.StartButton.PerformClick()
        ' Invoke reaches the icon's non-public OnDoubleClick, standing in for a tray double-click.
        Invoke(Form.TheNotifyIcon, "OnDoubleClick", EventArgs.Empty)
        Assert.True(Form.Visible)
        Form.StopButton.PerformClick()
        Assert.False(Form.WatchTimer.Enabled)
        Assert.True(Form.StartButton.Enabled)
    End Sub

    <Fact>
    Public Sub HideHidesTheWindow()
        Form.HideButton.PerformClick()
        Assert.False(Form.Visible)
    End Sub

    <Fact>
    Public Sub TheProcessListEndsAtTheFirstEmptyName()
        ' The third name is empty, so only First and Second are read and Fourth is never reached.
        WriteIni(BinDir, 60000, 5, Now, "First", "Second", "", "Fourth")
        Dim List As Collection = Invoke(Form, "GetProcessList", New cInifile())
        Assert.Equal(New Object() {"First", "Second"}, List.Cast(Of Object)().ToArray())
    End Sub

    <Fact>
    Public Sub ALifeSignAsOldAsTheSpanKillsTheListedProcesses()
        Dim Dir As String = NewInstall()
        Dim Server As Process = Run(Dir, "AutomationServer.exe")
        ' Waits until the server has written its life sign, so it is surely running before the
        ' checks.
        Assert.True(WaitFor(Function() LifeSign(Dir) <> ""))
        ' A life sign 4 minutes old is inside the span of 5 and leaves the server alone; at 5
        ' minutes it is killed.
        WriteIni(BinDir, 60000, 5, Now.AddMinutes(-4), "AutomationServer")
        Invoke(Form, "CheckLifeSpan")
        Assert.False(Server.HasExited)
        WriteIni(BinDir, 60000, 5, Now.AddMinutes(-5), "AutomationServer")
        Invoke(Form, "CheckLifeSpan")
        Assert.True(Server.HasExited)
    End Sub

End Class
