' Stand-in for the job server that 003 JobServerWatcher starts and watches: a plain program that runs
' until it is killed and every 10 seconds writes its life sign (LIFESIGN = now) into [WATCHING] of the
' AutomationServer.ini beside it.
Module AutomationServer

    Sub Main()
        Dim IniFile As String = Path.Combine(Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName), "AutomationServer.ini")
        Do
            WriteLifeSign(IniFile)
            Threading.Thread.Sleep(10000)
        Loop
    End Sub

    Sub WriteLifeSign(ByVal IniFile As String)
        Dim Lines As New List(Of String)
        Dim Section As String = ""
        Dim Written As Boolean
        If File.Exists(IniFile) Then Lines.AddRange(File.ReadAllLines(IniFile))
        For i As Integer = 0 To Lines.Count - 1
            Dim Line As String = Lines(i).Trim()
            If Line.StartsWith("[") Then Section = Line.ToUpper()
            If Section = "[WATCHING]" And Line.ToUpper().StartsWith("LIFESIGN=") Then
                Lines(i) = "LIFESIGN=" & CStr(Now)
                Written = True
            End If
        Next
        If Not Written Then
            Dim At As Integer = Lines.FindIndex(Function(l) l.Trim().ToUpper() = "[WATCHING]")
            If At < 0 Then
                Lines.Add("[WATCHING]")
                At = Lines.Count - 1
            End If
            Lines.Insert(At + 1, "LIFESIGN=" & CStr(Now))
        End If
        File.WriteAllLines(IniFile, Lines)
    End Sub

End Module
