' The real program, started as the README starts it, in a folder of its own with its job server beside it.
Public Class ProgramTests
    Implements IDisposable

    Private ReadOnly Dir As String = NewInstall()
    Private Watcher As Process

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not Watcher.HasExited Then Watcher.Kill()
        Watcher.WaitForExit()
        KillAll("AutomationServer")
        Directory.Delete(Dir, True)
    End Sub

    <Fact>
    Public Sub WithAutoATickStartsTheServerFromTheProgramsFolder()
        WriteIni(Dir, 300, 5, Now.AddMinutes(-1), "AutomationServer")
        Dim Old As String = LifeSign(Dir)
        Watcher = Run(Dir, "JobServerWatcher.exe", "AUTO")
        ' The server started is the one beside the program: it writes its life sign there.
        Assert.True(WaitFor(Function() Servers().Length = 1 And LifeSign(Dir) <> Old))
        Threading.Thread.Sleep(1500)
        Assert.Equal(1, Servers().Length)
    End Sub

    <Fact>
    Public Sub AStaleLifeSignKillsTheServerAndTheNextTickStartsItAgain()
        WriteIni(Dir, 300, 0, Now, "AutomationServer")
        Watcher = Run(Dir, "JobServerWatcher.exe", "AUTO")
        Dim Seen As New HashSet(Of Integer)
        Assert.True(WaitFor(Function()
                                Seen.UnionWith(Servers())
                                Return Seen.Count >= 3
                            End Function))
    End Sub

    <Fact>
    Public Sub TestKillAndRestartKillsTheServerAndStartsANewOne()
        WriteIni(Dir, 20000, 5, Now, "AutomationServer")
        Dim Server As Process = Run(Dir, "AutomationServer.exe")
        ' The program's window is the one of that title that was not there before it started.
        Dim Before As String() = Windows()
        Watcher = Run(Dir, "JobServerWatcher.exe")
        Dim Window As String = ""
        Assert.True(WaitFor(Function()
                                Window = Windows().Except(Before).LastOrDefault()
                                Return Window <> ""
                            End Function))
        Threading.Thread.Sleep(500)
        ' Tools, then its first item.
        XDoTool("mousemove --window " & Window & " 20 10 click 1")
        Threading.Thread.Sleep(500)
        XDoTool("mousemove --window " & Window & " 60 32 click 1")
        Assert.True(WaitFor(Function() Server.HasExited And Servers().Length = 1))
    End Sub

    Private Function Windows() As String()
        Return XDoTool("search --onlyvisible --name ""Watching JobServer""").Split(New Char() {vbLf}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    Private Function XDoTool(ByVal Args As String) As String
        Dim Info As New ProcessStartInfo("xdotool", Args)
        Info.UseShellExecute = False
        Info.RedirectStandardOutput = True
        Dim P As Process = Process.Start(Info)
        Dim Output As String = P.StandardOutput.ReadToEnd().Trim()
        P.WaitForExit()
        Return Output
    End Function

End Class
