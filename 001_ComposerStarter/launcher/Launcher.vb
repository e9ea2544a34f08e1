' Starts ComposerStarter from its folder, in a process named ComposerStarter. Mono names every managed
' process "mono", so this launcher is bundled with the runtime (mkbundle) into the native
' ComposerStarter.exe, which StartServer's check for a second start finds by name. The program itself
' runs from its own file beside it, in a domain based on this folder and its config file, as a
' bundled program knows neither its folder nor its config.
Module Launcher

    Sub Main(ByVal Args() As String)
        Dim Dir As String = Path.GetDirectoryName(Process.GetCurrentProcess().MainModule.FileName)
        Dim Program As String = Path.Combine(Dir, "ComposerStarter.Main.exe")
        Dim Setup As New AppDomainSetup With {.ApplicationBase = Dir, .ConfigurationFile = Program & ".config"}
        AppDomain.CreateDomain("ComposerStarter", New Security.Policy.Evidence, Setup).ExecuteAssembly(Program, Args)
    End Sub

End Module
