Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports SmarTeam.Std.Interop.SmarTeam.SmUtil

' Helpers of the SmartDocCreator tests: a PDM session on the fresh database with a work folder of the
' test's own, the zip program the jobs run, the jobs' windows answered, and projects for the sample
' assembly ASM-0001 (9002: parts PRT-0001 9003 and PRT-0002 revision A 9004, B 9005; item 9001) added
' by the add job under an ID of their own.
Public Class Sdc
    Implements IDisposable

    Public Shared ReadOnly BinDir As String = AppDomain.CurrentDomain.BaseDirectory
    Public ReadOnly Session As SmSession
    Public ReadOnly Smart As SmartDocCreator.SmarTeam
    Public ReadOnly Answers As New Answers
    Public ReadOnly Work As String = Path.Combine(Path.GetTempPath(), "sdc" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        FreshDatabase()
        Directory.CreateDirectory(Work)
        ' The library's log goes to T9LOGPATH: the test's folder, as each test thread has a log writer
        ' of its own and two can't write one file.
        Environment.SetEnvironmentVariable("T9LOGPATH", Work)
        Smart = New SmartDocCreator.SmarTeam
        Environment.SetEnvironmentVariable("COMPOSERZIP", Path.Combine(BinDir, "Zip.exe"))
        Session = CType(New SmEngine().CreateSession(Guid.NewGuid().ToString()), SmSession)
        Session.UserLogin("admin")
        Session.Config.Value("$Local\Directory Structure\USER_DIR") = Work
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Session.Close()
        Answers.Dispose()
        For Each Window As Form In System.Windows.Forms.Application.OpenForms.Cast(Of Form)().ToList()
            Window.Close()
        Next
        Directory.Delete(Work, True)
        If Answers.ProjectId <> "" Then File.Delete(Path.Combine(ISmObject.Vault, Answers.ProjectId & ".smgProj"))
    End Sub

    Public Function Obj(ByVal ObjectId As Integer) As ISmObject
        Return Session.ObjectStore.RetrieveObject(0, ObjectId)
    End Function

    ' The object's data as the PDM hands an event its records.
    Public Function Records(ByVal O As ISmObject) As SmRecordList
        Dim Objs As ISmObjects = Session.ObjectStore.NewObjects
        Objs.Add(O)
        Return Objs.Data
    End Function

    ' An ID of its own for the next project, which its profile card gets.
    Public Sub NewProjectId()
        Answers.ProjectId = "T" & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Sub

    ' A project for the sample assembly, added by the add job; Nothing when it added none.
    Public Function AddProject(Optional ByVal DoOpenQuestion As Boolean = False) As ISmObject
        NewProjectId()
        Smart.AddComposerProject(Session, Records(Obj(9002)), New SmRecordList, DoOpenQuestion)
        Dim Id As Object = Sql("select object_id from sdc_documents where tdm_id = @p0", Answers.ProjectId)
        If Id Is Nothing Then Return Nothing
        Return Obj(CInt(Id))
    End Function

    ' A project without an assembly as the PDM adds one: the script's before add makes its files from
    ' the templates and tells where they are, then the PDM inserts the object, when told to.
    Public Function EmptyProject(Optional ByVal Insert As Boolean = True) As ISmObject
        NewProjectId()
        Dim Project As ISmObject = Session.ObjectStore.NewObject(502)
        Project.AddAllAttributes()
        Project.Value("TDM_ID") = Answers.ProjectId
        Dim Given As New SmRecordList
        Smart.BeforeAddComposerProject(Session, Records(Project), Given)
        For Each Name As String In {"DIRECTORY", "FILE_NAME", "FILE_TYPE"}
            Project.Value(Name) = Given.Value(Name, 0)
        Next
        If Insert Then Project.InsertEx()
        Return Project
    End Function

    ' The last added project's file.
    Public Function ProjectFile() As String
        Return Path.Combine(Work, Answers.ProjectId & ".smgProj")
    End Function

    ' The viewer's side: the SmarTeam class connected, which takes the PDM's session that runs (this
    ' one), and a viewer with the project's file open, when it is given one.
    Public Function Viewer(Optional ByVal File As String = Nothing) As DS3DVIAComposer.Application
        Smart.Connect("admin")
        Dim Composer As New DS3DVIAComposer.Application
        If File IsNot Nothing Then Composer.Open(File)
        Return Composer
    End Function

    Public Function LifeCycle(ByVal Project As ISmObject, ByVal Operation As String) As Boolean
        Return Smart.LifeCycleComposerProject(Session, Operation, Records(Project), Records(Project), Nothing)
    End Function

    ' Check-out as the PDM runs it: its own (the vault's file into the folder), then the script's.
    Public Function CheckOut(ByVal Project As ISmObject) As Boolean
        CType(Session.GetService("SmUtil.SmSessionUtil"), SmSessionUtil).CheckOut(Project)
        Return LifeCycle(Project, "CHECKOUT")
    End Function

    Public Function State(ByVal Project As ISmObject) As Object
        Return Sql("select state from sdc_documents where object_id = @p0", Project.ObjectId)
    End Function

    ' The project's documents, as "object id" of each Composer Documents link, in order.
    Public Function Documents(ByVal Project As ISmObject) As Integer()
        Return Table("select object_id2 from sdc_composer_documents where object_id1 = @p0 order by object_id2", Project.ObjectId).Rows.Cast(Of DataRow).Select(Function(R) CInt(R(0))).ToArray()
    End Function

    ' The files below the folder, as paths below it.
    Public Shared Function Files(ByVal Folder As String) As String()
        If Not Directory.Exists(Folder) Then Return {}
        Return Directory.GetFiles(Folder, "*", SearchOption.AllDirectories).Select(Function(F) F.Substring(Folder.Length + 1)).OrderBy(Function(F) F, StringComparer.Ordinal).ToArray()
    End Function

    ' A file of the shared Composer folder, put back as it was when the test is done with it.
    Public Shared Function KeptShared(ByVal Name As String) As IDisposable
        Return New KeptFile(Path.Combine(BinDir, "ComposerFiles", Name))
    End Function

    Private Class KeptFile
        Implements IDisposable
        Private ReadOnly Name As String
        Private ReadOnly Bytes() As Byte

        Public Sub New(ByVal Name As String)
            Me.Name = Name
            Bytes = File.ReadAllBytes(Name)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            File.WriteAllBytes(Name, Bytes)
        End Sub
    End Class

End Class
