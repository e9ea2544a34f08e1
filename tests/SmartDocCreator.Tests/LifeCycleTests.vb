Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList

' The life-cycle steps of a project (STATE 0 new, 1 checked in, 2 checked out, 3 released) and the jobs
' that refuse a project in the wrong state.
Public Class LifeCycleTests
    Implements IDisposable

    Private ReadOnly T As New Sdc

    Public Sub Dispose() Implements IDisposable.Dispose
        T.Dispose()
    End Sub

    Private Function Entries(ByVal Zip As String) As String()
        Using Archive As ZipArchive = ZipFile.OpenRead(Zip)
            Return Archive.Entries.Select(Function(E) E.FullName).OrderBy(Function(N) N, StringComparer.Ordinal).ToArray()
        End Using
    End Function

    <Fact>
    Public Sub CheckInZipsTheFolderIntoTheVaultAndCheckOutUnpacksIt()
        Dim Project As ISmObject = T.AddProject()
        Dim Id As String = T.Answers.ProjectId
        Dim Folder As String = Path.Combine(T.Work, Id)
        Dim Before As String() = Sdc.Files(Folder)

        Assert.True(T.LifeCycle(Project, "CHECKIN"))
        Assert.Equal(1S, T.State(Project))
        Assert.False(Directory.Exists(Folder))
        Dim Local As String = Path.Combine(T.Work, Id & ".smgProj")
        Assert.Equal({Id & ".smgProj"}.Concat(Before.Select(Function(F) Id & "/" & F)).OrderBy(Function(N) N, StringComparer.Ordinal), Entries(Local))
        Assert.Equal(File.ReadAllBytes(Local), File.ReadAllBytes(Path.Combine(ISmObject.Vault, Id & ".smgProj")))

        File.Delete(Local)
        Assert.True(T.CheckOut(Project))
        Assert.Equal(2S, T.State(Project))
        Assert.Equal(Before, Sdc.Files(Folder))
        Assert.Contains("ProductRoot", File.ReadAllText(Local))
        Assert.False(File.Exists(Path.Combine(T.Work, Id & ".zip")))
    End Sub

    ' Copy file unpacks the vault's file of a checked-in project into the folder given, and says so.
    <Fact>
    Public Sub CopyFileUnpacksTheVaultsFileIntoTheFolderGiven()
        Dim Project As ISmObject = T.AddProject()
        Dim Id As String = T.Answers.ProjectId
        Dim Before As String() = Sdc.Files(Path.Combine(T.Work, Id))
        T.LifeCycle(Project, "CHECKIN")
        Dim Target As New SmRecordList
        Target.AddHeader("DIRECTORY", 255, SmDataTypesEnum.smString)
        Target.Value("DIRECTORY", 0) = Path.Combine(T.Work, "copy")

        Assert.True(T.Smart.LifeCycleComposerProject(T.Session, "CopyFile", T.Records(Project), Target, Nothing))
        Assert.Equal({Id & ".smgProj"}.Concat(Before.Select(Function(F) Id & "/" & F)).OrderBy(Function(N) N, StringComparer.Ordinal), Sdc.Files(Path.Combine(T.Work, "copy")))
    End Sub

    ' A checked-out project is packed as at check-in, then released; deleting a released project keeps
    ' its file.
    <Fact>
    Public Sub ApprovePacksACheckedOutProjectAndDeleteKeepsAReleasedOnesFile()
        Dim Project As ISmObject = T.AddProject()
        Dim Id As String = T.Answers.ProjectId
        T.LifeCycle(Project, "CHECKIN")
        T.CheckOut(Project)
        Assert.True(T.LifeCycle(Project, "APPROVE"))
        Assert.Equal(3S, T.State(Project))
        Assert.False(Directory.Exists(Path.Combine(T.Work, Id)))
        Assert.Contains(Id & "/" & Id & ".smgXml", Entries(Path.Combine(T.Work, Id & ".smgProj")))

        Assert.True(T.Smart.DeleteComposerProject(T.Session, T.Records(Project)))
        Assert.Null(Sql("select 1 from sdc_documents where object_id = @p0", Project.ObjectId))
        Assert.Empty(T.Documents(Project))
        Assert.True(File.Exists(Path.Combine(T.Work, Id & ".smgProj")))
    End Sub

    <Fact>
    Public Sub DeleteOfANewProjectRemovesItsFolder()
        Dim Project As ISmObject = T.AddProject()
        Assert.True(T.Smart.DeleteComposerProject(T.Session, T.Records(Project)))
        Assert.Null(Sql("select 1 from sdc_documents where object_id = @p0", Project.ObjectId))
        Assert.False(Directory.Exists(Path.Combine(T.Work, T.Answers.ProjectId)))
    End Sub

    <Fact>
    Public Sub AnOperationWithoutAStepIsRefused()
        Dim Project As ISmObject = T.AddProject()
        Assert.False(T.LifeCycle(Project, "OBSOLETE"))
        Assert.Equal({"Problem found in 3DSmartDocCreator Client: Unsupported operation:OBSOLETE -ERR5"}, T.Answers.Messages)
        Assert.Equal(DBNull.Value, T.State(Project))
    End Sub

    ' Refresh and replace ask for the project to be checked out and change nothing.
    <Fact>
    Public Sub ACheckedInProjectRefusesRefreshAndReplace()
        T.Smart.Connect("admin")
        Dim Project As ISmObject = T.AddProject()
        T.LifeCycle(Project, "CHECKIN")
        Project.Retrieve()
        Assert.False(T.Smart.RefreshByLatest(Project))
        Assert.False(T.Smart.ReplaceSelectedVersion(Project, T.Obj(9004)))
        Assert.Equal({"3DSmartDocCreator Information: Please check out the composer project", "3DSmartDocCreator Information: Please check out the composer project"}, T.Answers.Messages)
        Assert.Equal({9002, 9003, 9004}, T.Documents(Project))
    End Sub

    ' The PDM hands the link's row: the linked document ("S") and the link ("L") from the project.
    <Fact>
    Public Sub ReplaceSelectedVersionMovesTheLinkToTheLatestApprovedRevisionWithItsFiles()
        Dim Project As ISmObject = T.AddProject()
        Dim Folder As String = Path.Combine(T.Work, T.Answers.ProjectId)
        File.Delete(Path.Combine(Folder, "Impeller_CATPart.smgGeom"))
        Dim Link As New SmRecordList
        For Each Cell As KeyValuePair(Of String, Integer) In New Dictionary(Of String, Integer) From {{"S.CLASS_ID", 501}, {"S.OBJECT_ID", 9004}, {"L.CLASS_ID", 512}, {"L.CLASS_ID1", 502}, {"L.OBJECT_ID1", Project.ObjectId}, {"L.CLASS_ID2", 501}, {"L.OBJECT_ID2", 9004}}
            Link.AddHeader(Cell.Key, 4, SmDataTypesEnum.smDataTypeNumber)
            Link.Value(Cell.Key, 0) = Cell.Value
        Next
        Assert.True(T.Smart.ReplaceSelectedVersion(T.Session, Link))
        Assert.Equal({9002, 9003, 9005}, T.Documents(Project))
        Assert.True(File.Exists(Path.Combine(Folder, "Impeller_CATPart.smgGeom")))
    End Sub

    ' The documents of a checked-out project are relinked from the files its product file names: each
    ' file's CAD name is rebuilt (Impeller_CATPart.smgXml: Impeller.CATPart) and its latest revision
    ' linked.
    <Fact>
    Public Sub RefreshByLatestRelinksTheLatestRevisionOfEachFileOfTheProject()
        Dim Project As ISmObject = T.AddProject()
        T.LifeCycle(Project, "CHECKIN")
        T.CheckOut(Project)
        Project.Retrieve()
        Sql("delete from sdc_composer_documents where object_id1 = @p0 and object_id2 = 9003", Project.ObjectId)
        T.Smart.RefreshByLatest(Project)
        Assert.Equal({9002, 9003, 9005}, T.Documents(Project))
        Assert.Equal(1L, CLng(Sql("select count(*) from sdc_documents_tree where object_id1 = @p0", Project.ObjectId)))
    End Sub

    ' No viewer runs, so the job starts the viewer's stand-in, saves the project as a viewer file beside
    ' it and quits the viewer it started.
    <Fact>
    Public Sub SaveSmgWritesTheProjectsProductsBesideItThroughAViewerItStarts()
        Dim Project As ISmObject = T.AddProject()
        Assert.True(T.Smart.SaveSmgFile(T.Session, T.Records(Project)))
        Dim Smg As New XmlDocument
        Smg.Load(Path.ChangeExtension(T.ProjectFile(), "SMG"))
        Assert.Equal({"PUMP"}, Smg.SelectNodes("//CLitAssyRoot/CLitAssyGroup/Neutral/Actor.Name/@Value").Cast(Of XmlNode).Select(Function(N) N.Value))
        Assert.DoesNotContain(System.Windows.Forms.Application.OpenForms.Cast(Of Form), Function(F) F.Text.StartsWith("3D viewer"))
    End Sub

End Class
