Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports ComposerStarter

' StartServer with its ApplicationManager on a project of the sample assembly: started as its Load
' starts it, connected to the PDM's session that runs; each command chosen in the viewer's menu, or a
' button, runs through StartServer's timer.
Public Class StartServerTests
    Implements IDisposable

    Private ReadOnly T As New Sdc
    Private ReadOnly Server As New StartServer

    ''' <summary>
    ''' The server is disposed first, so its viewer and timer stop before T closes the session and
    ''' deletes the work folder.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Dispose()
        T.Dispose()
    End Sub

    ' StartServer's own start with the file (its Load takes it from the command line), its timer on.
    Private Sub Start(ByVal File As String)
        ' StarttheComposer is non-public, so reflection passes the file as its one argument, the
        ' step Load takes from the command line. The tests pass "" when no project file exists
        ' yet.
        GetType(StartServer).GetMethod("StarttheComposer", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Server, {File})
        ' The commands chosen in the menu run only on the timer's tick, so nothing in Choose
        ' completes until this timer is enabled.
        CType(GetType(StartServer).GetProperty("CommandTimer", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(Server), Timer).Enabled = True
    End Sub

    ' The command of the viewer's menu, run once the timer has taken it.
    Private Sub Choose(ByVal Command As String)
        ' The click only stores the command in DoCommand. A non-empty value shows the click was
        ' taken but not yet run. Single fails if no item, or more than one, has the caption.
        Server.Composer.Menu.DropDownItems.Cast(Of ToolStripItem)().Single(Function(I) I.Text = Command).PerformClick()
        Assert.NotEqual("", Server.DoCommand)
        Ran()
    End Sub

    ' A button of the form (hidden, as Load leaves it) runs its job at once.
    Private Sub Press(ByVal Caption As String)
        Dim Button As Button = Server.Controls.OfType(Of Button)().Single(Function(B) B.Text = Caption)
        ' OnClick is protected, so reflection raises Click on the hidden button directly, and its
        ' job runs before this returns.
        GetType(Button).GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Button, {EventArgs.Empty})
    End Sub

    ' Waits until the timer's tick has run the command and is on again.
    Private Sub Ran()
        ' The timer ticks on this thread, so DoEvents must pump messages for it to fire. The loop
        ' polls every 20 ms for up to 30 s until the tick clears DoCommand.
        Dim Until As Date = Now.AddSeconds(30)
        Do
            System.Windows.Forms.Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop Until Server.DoCommand = "" Or Now > Until
        ' Ten more passes let the tick finish and let any window it opened handle its messages
        ' before the test looks at them.
        For i As Integer = 1 To 10
            System.Windows.Forms.Application.DoEvents()
        Next
        ' This fails when the 30 s ran out with the command still waiting.
        Assert.Equal("", Server.DoCommand)
    End Sub

    Private Function Products() As String()
        ' Saving writes what the command inserted into the product file on disk. The names come
        ' back in document order, for example {"PUMP", "Housing_CATPart"} after inserting the
        ' housing.
        Server.Composer.ActiveDocument.Save()
        Dim Doc As New XmlDocument
        Doc.Load(Path.Combine(T.Work, T.Answers.ProjectId, T.Answers.ProjectId & ".smgXml"))
        Return Doc.SelectNodes("//CLitAssyRoot/CLitAssyGroup/Neutral/Actor.Name/@Value").Cast(Of XmlNode).Select(Function(N) N.Value).ToArray()
    End Function

    <Fact>
    Public Sub StartOpensTheFileInTheViewerWithTheCommandsInItsMenu()
        T.AddProject()
        Start(T.ProjectFile())
        Assert.Equal(T.ProjectFile(), Server.Composer.ActiveDocument.FileName)
        Assert.Equal({"New", "Insert", "Insert from CAD", "Insert from PDM", "Analyze", "Check in", "Release", "Switch to PDM"}, Server.Composer.Menu.DropDownItems.Cast(Of ToolStripItem)().Select(Function(I) I.Text))
    End Sub

    <Fact>
    Public Sub NewAddsAProjectForTheAssemblyChosenInThePdmAndOpensIt()
        Start("")
        ' The New command takes the ID for its profile card from NewProjectId, and Pick answers
        ' the PDM's choice of assembly, so the opened file is ProjectFile().
        T.NewProjectId()
        T.Answers.Pick = "ASM-0001"
        Choose("New")
        Assert.Equal(T.ProjectFile(), Server.Composer.ActiveDocument.FileName)
    End Sub

    <Fact>
    Public Sub InsertAddsTheChosenProductFile()
        T.AddProject()
        Start(T.ProjectFile())
        ' FileToOpen answers the viewer's file dialog.
        T.Answers.FileToOpen = Path.Combine(Sdc.BinDir, "ComposerFiles", "Housing_CATPart.smgXml")
        Choose("Insert")
        Assert.Equal({"PUMP", "Housing_CATPart"}, Products())
    End Sub

    ' The converted file of the CAD file chosen is taken from the shared folder.
    <Fact>
    Public Sub InsertFromCadAddsTheConvertedFileOfTheChosenCadFile()
        T.AddProject()
        Start(T.ProjectFile())
        T.Answers.FileToOpen = Path.Combine(T.Work, "Housing.CATPart")
        ' The CAD file is empty because only its name counts: Housing.CATPart leads to
        ' Housing_CATPart.smgXml in the shared folder.
        File.WriteAllText(T.Answers.FileToOpen, "")
        Choose("Insert from CAD")
        Assert.Equal({"PUMP", "Housing_CATPart"}, Products())
    End Sub

    <Fact>
    Public Sub InsertFromPdmLinksTheChosenAssemblyAndAddsIt()
        ' The empty project has no product, so afterwards only the inserted assembly is listed,
        ' and its three document links come from the insert.
        Dim Project As ISmObject = T.EmptyProject()
        Start(T.ProjectFile())
        T.Answers.Pick = "ASM-0001"
        Choose("Insert from PDM")
        Assert.Equal({"Pump_asm_CATProduct"}, Products())
        Assert.Equal({9002, 9003, 9004}, T.Documents(Project))
    End Sub

    <Fact>
    Public Sub AnalyzeShowsTheStructureOfTheOpenProject()
        T.AddProject()
        Start(T.ProjectFile())
        Choose("Analyze")
        ' Single also proves that exactly one structure window opened. Its root node is the
        ' project's description, "Pump".
        Dim Window As SmartDocCreator.fStructure = System.Windows.Forms.Application.OpenForms.OfType(Of SmartDocCreator.fStructure)().Single()
        Assert.Equal("Pump", Window.TreeLinks.Nodes(0).Text)
    End Sub

    <Fact>
    Public Sub CheckInClosesTheDocumentAndChecksTheProjectIn()
        Dim Project As ISmObject = T.AddProject()
        Start(T.ProjectFile())
        Choose("Check in")
        Assert.Null(Server.Composer.ActiveDocument)
        Assert.Equal(1S, T.State(Project))
    End Sub

    <Fact>
    Public Sub ReleaseClosesTheDocumentAndReleasesTheProject()
        Dim Project As ISmObject = T.AddProject()
        Start(T.ProjectFile())
        Choose("Release")
        Assert.Null(Server.Composer.ActiveDocument)
        Assert.Equal(3S, T.State(Project))
    End Sub

    <Fact>
    Public Sub SwitchToPdmShowsThePdmsProjects()
        T.AddProject()
        Start(T.ProjectFile())
        Choose("Switch to PDM")
        Assert.Contains(System.Windows.Forms.Application.OpenForms.Cast(Of Form)(), Function(F) F.Text.Contains("PDM"))
    End Sub

    <Fact>
    Public Sub AnalyzeButtonShowsTheStructure()
        T.AddProject()
        Start(T.ProjectFile())
        Press("Analyze")
        Assert.Single(System.Windows.Forms.Application.OpenForms.OfType(Of SmartDocCreator.fStructure)())
    End Sub

    <Fact>
    Public Sub InsertButtonAddsTheChosenProductFile()
        T.AddProject()
        Start(T.ProjectFile())
        T.Answers.FileToOpen = Path.Combine(Sdc.BinDir, "ComposerFiles", "Impeller_CATPart.smgXml")
        Press("Insert Product from File (smgXml)")
        Assert.Equal({"PUMP", "Impeller_CATPart"}, Products())
    End Sub

    <Fact>
    Public Sub ConnectionButtonOpensTheCheckedOutProjectChosenInThePdm()
        Dim Project As ISmObject = T.AddProject()
        ' Checked in and then checked out, the project is in state 2, the state the connection
        ' opens.
        T.LifeCycle(Project, "CHECKIN")
        T.CheckOut(Project)
        Start("")
        T.Answers.Pick = T.Answers.ProjectId
        Press("Create SmarTeam Connection")
        Assert.Equal(T.ProjectFile(), Server.Composer.ActiveDocument.FileName)
    End Sub

    ' The start command twice: the second ends once it has started, the first runs on. Each logs in
    ' through the PDM's login window.
    <Fact>
    Public Sub ASecondStartEnds()
        ' The starter's build output lies four folders above the test binaries.
        Dim Exe As String = Path.GetFullPath(Path.Combine(Sdc.BinDir, "..", "..", "..", "..", "001_ComposerStarter", "src", "bin", "Debug", "ComposerStarter.exe"))
        Dim First As Process = StartCommand(Exe)
        Try
            Dim Second As Process = StartCommand(Exe)
            ' The second start must end within 30 s while the first is still running.
            Assert.True(Second.WaitForExit(30000))
            Assert.False(First.HasExited)
        Finally
            ' The launcher and the program it runs.
            For Each Stat As String In Directory.GetDirectories("/proc").Select(Function(D) Path.Combine(D, "stat")).Where(AddressOf File.Exists)
                ' The name in /proc/<pid>/stat sits in parentheses and may hold spaces, so the
                ' fields are taken after the last ")". " S 1234 …" splits into "", "S", "1234",
                ' making index 2 the parent's pid.
                Dim Fields() As String = ReadOrNone(Stat).Split(")"c).Last().Split(" "c)
                ' Each child of the launcher is killed by the pid taken from its /proc folder
                ' name.
                If Fields.Length > 2 AndAlso Fields(2) = CStr(First.Id) Then Process.GetProcessById(CInt(Path.GetFileName(Path.GetDirectoryName(Stat)))).Kill()
            Next
            If Not First.HasExited Then First.Kill()
        End Try
    End Sub

    Private Function StartCommand(ByVal Exe As String) As Process
        ' The file argument is quoted because the binaries' path may hold spaces.
        Dim Info As New ProcessStartInfo(Exe, """" & Path.Combine(Sdc.BinDir, "ComposerFiles", "Pump_asm_CATProduct.smgXml") & """")
        Info.UseShellExecute = False
        Info.WorkingDirectory = Path.GetTempPath()
        ' As a user's shell has it.
        Info.EnvironmentVariables.Remove("MONO_IOMAP")
        Dim P As Process = Process.Start(Info)
        ' Every 300 ms for up to 30 s, xdotool looks for a visible window titled exactly Login.
        ' Its output is one window id per line, and it is empty when none is found.
        Dim Login As String = ""
        Dim Until As Date = Now.AddSeconds(30)
        Do
            Threading.Thread.Sleep(300)
            Login = XDoTool("search --onlyvisible --name ^Login$").Split(ChrW(10)).FirstOrDefault()
        Loop Until Login <> "" Or Now > Until
        ' The login window is activated, "admin" is typed, and a click lands 5 pixels inside the
        ' OK window. The 3 s pause lets the login go on before the process is returned.
        XDoTool("windowactivate --sync " & Login)
        XDoTool("type admin")
        XDoTool("mousemove --window " & XDoTool("search --onlyvisible --name ^OK$").Split(ChrW(10)).First() & " 5 5 click 1")
        Threading.Thread.Sleep(3000)
        Return P
    End Function

    ''' <summary>
    ''' A process can end between listing /proc and reading its stat file. The "" returned then
    ''' splits into one field, so the Length &gt; 2 check skips it.
    ''' </summary>
    Private Function ReadOrNone(ByVal Name As String) As String
        Try
            Return File.ReadAllText(Name)
        Catch ex As IOException
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' All of standard output is read before WaitForExit, and Trim drops the trailing newline, so a
    ''' single window id comes back bare.
    ''' </summary>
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
