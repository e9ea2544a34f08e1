Imports System.Reflection
Imports JobServerWatcher

' The real program and the servers it starts are processes found by name: one test at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Helpers of the watcher tests: the ini beside the program, the job server stand-ins and the real program in a folder of its own.
Module Watcher

    Public ReadOnly BinDir As String = Path.GetDirectoryName(GetType(MainWindow).Assembly.Location)

    Public Sub WriteIni(ByVal Dir As String, ByVal Timer As Integer, ByVal LifeSpan As Integer, ByVal LifeSign As Date, ByVal ParamArray Procs() As String)
        Dim Text As String = "[WATCHING]" & vbLf & "TIMER=" & Timer & vbLf & "LIFESPANCHECK=" & LifeSpan & vbLf & "LIFESIGN=" & CStr(LifeSign) & vbLf & "[PROCESS]" & vbLf
        For i As Integer = 0 To Procs.Length - 1
            Text &= "PROCESS" & (i + 1) & "=" & Procs(i) & vbLf
        Next
        File.WriteAllText(Path.Combine(Dir, "AutomationServer.ini"), Text)
    End Sub

    ' A copy of the program and its job server in a new folder, as it is shipped.
    Public Function NewInstall() As String
        Dim Dir As String = Path.Combine(Path.GetTempPath(), "jsw" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Dir)
        For Each F As String In Directory.GetFiles(BinDir)
            If F.EndsWith(".exe") Or F.EndsWith(".dll") Or F.EndsWith(".config") Then File.Copy(F, Path.Combine(Dir, Path.GetFileName(F)))
        Next
        Return Dir
    End Function

    ' The watcher runs under Mono; the job server stand-in is a native program of its own name. Both start
    ' from another folder than their own, as the README's command does.
    Public Function Run(ByVal Dir As String, ByVal Exe As String, Optional ByVal Args As String = "") As Process
        Dim Info As New ProcessStartInfo(Path.Combine(Dir, Exe), Args)
        If Exe = "JobServerWatcher.exe" Then Info = New ProcessStartInfo("mono", Info.FileName & " " & Args)
        Info.UseShellExecute = False
        Info.WorkingDirectory = Path.GetTempPath()
        Info.EnvironmentVariables("MONO_IOMAP") = "all"
        Return Process.Start(Info)
    End Function

    Public Function Servers() As Integer()
        Return Process.GetProcessesByName("AutomationServer").Select(Function(p) p.Id).ToArray()
    End Function

    Public Sub KillAll(ByVal ParamArray Names() As String)
        For Each Name As String In Names
            For Each P As Process In Process.GetProcessesByName(Name)
                P.Kill()
                P.WaitForExit()
            Next
        Next
    End Sub

    ' Polls until the condition holds or the seconds run out.
    Public Function WaitFor(ByVal Condition As Func(Of Boolean), Optional ByVal Seconds As Integer = 15) As Boolean
        Dim Until As Date = Now.AddSeconds(Seconds)
        Do Until Condition()
            If Now > Until Then Return False
            Threading.Thread.Sleep(100)
        Loop
        Return True
    End Function

    Public Function LifeSign(ByVal Dir As String) As String
        Return New cInifile().INIRead(Path.Combine(Dir, "AutomationServer.ini"), "WATCHING", "LIFESIGN")
    End Function

    Public Function Invoke(ByVal Target As Object, ByVal Method As String, ByVal ParamArray Args() As Object) As Object
        Return Target.GetType().GetMethod(Method, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).Invoke(Target, Args)
    End Function

End Module
