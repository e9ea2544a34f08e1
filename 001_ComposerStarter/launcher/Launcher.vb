' The start command of ComposerStarter: Mono names every managed process "mono", so this launcher is
' bundled with the runtime (mkbundle) into the native ComposerStarter.exe, a process of that name, which
' StartServer's check for a second start finds. It runs the program beside it under Mono and ends with
' it. (A bundled program itself knows neither its folder nor its config, which SmartDocCreator needs.)
' The program gets Mono's path mapping, as SmartDocCreator joins its paths with backslashes.
Module Launcher

    Function Main(ByVal Args() As String) As Integer
        Dim Program As String = Path.Combine(Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName), "ComposerStarter.Main.exe")
        Dim Info As New ProcessStartInfo("mono", String.Join(" ", {Program}.Concat(Args).Select(Function(A) """" & A & """")))
        Info.UseShellExecute = False
        Info.EnvironmentVariables("MONO_IOMAP") = "all"
        Dim Started As Process = Process.Start(Info)
        Started.WaitForExit()
        Return Started.ExitCode
    End Function

End Module
