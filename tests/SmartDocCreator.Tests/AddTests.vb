Imports SmarTeam.Std.Interop.SmarTeam.SmApplic

' The add job as the PDM's event runs it: a project for the sample assembly, from the templates, its
' converted files copied from the shared folder, the object inserted and linked.
Public Class AddTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new instance of the class for each test, so each test has its own Sdc: a fresh
    ''' database, session and work folder, which Dispose then removes along with the project's vault
    ''' file.
    ''' </summary>
    Private ReadOnly T As New Sdc

    Public Sub Dispose() Implements IDisposable.Dispose
        T.Dispose()
    End Sub

    <Fact>
    Public Sub AddComposerProjectMakesTheProjectsFilesAndObjectAndLinksTheAssemblyTree()
        ' DoOpenQuestion:=True makes the add job ask whether to open the new project in Composer;
        ' the last assertion checks that this question was the only message.
        Dim Project As ISmObject = T.AddProject(DoOpenQuestion:=True)
        ' AddProject set this ID through NewProjectId before the job ran, so every name below
        ' comes from it: an ID such as T1a2b3c4d gives T1a2b3c4d.smgProj in the work folder and
        ' T1a2b3c4d/T1a2b3c4d.smgXml below it.
        Dim Id As String = T.Answers.ProjectId

        Dim Proj As New XmlDocument
        Proj.Load(Path.Combine(T.Work, Id & ".smgProj"))
        Assert.Equal(Path.Combine(Id, Id & ".smgXml"), Proj.SelectSingleNode("//ProductRoot/@Value").Value)
        Assert.Equal(Path.Combine(Id, Id & ".smgSce"), Proj.SelectSingleNode("//ScenarioRoot/@Value").Value)
        Dim Product As New XmlDocument
        Product.Load(Path.Combine(T.Work, Id, Id & ".smgXml"))
        Assert.Equal("Pump_asm_CATProduct.smgXml", Product.SelectSingleNode("//CLitAssyGroup/@IsInstanceOf").Value)
        Assert.Equal("PUMP", Product.SelectSingleNode("//Actor.Name/@Value").Value)
        ' Sdc.Files sorts ordinally, so the expected list runs H, I, P, then the ID's T. Only the
        ' impeller's revision A file is present.
        Assert.Equal({"Housing_CATPart.smgGeom", "Housing_CATPart.smgXml", "Impeller_CATPart.smgGeom", "Impeller_CATPart.smgXml",
                      "Pump_asm_CATProduct.smgGeom", "Pump_asm_CATProduct.smgXml", Id & ".smgSce", Id & ".smgView", Id & ".smgXml"}, Sdc.Files(Path.Combine(T.Work, Id)))

        ' The item's description is mapped after the assembly's, over it.
        Assert.Equal({"502|" & Id & ".smgProj|" & T.Work & "|3|Pump"},
                     Table("select class_id || '|' || file_name || '|' || directory || '|' || file_type || '|' || tdm_description from sdc_documents where object_id = @p0", Project.ObjectId).Rows.Cast(Of DataRow).Select(Function(R) CStr(R(0))))
        ' The assembly 9002, the housing 9003 and the impeller's revision A 9004 are linked, not
        ' revision B 9005.
        Assert.Equal({9002, 9003, 9004}, T.Documents(Project))
        ' Sql returns the first cell as an Object, which CLng turns into the Long that is compared
        ' with 9002L.
        Assert.Equal(9002L, CLng(Sql("select object_id2 from sdc_documents_tree where object_id1 = @p0", Project.ObjectId)))
        Assert.Equal(9001L, CLng(Sql("select object_id2 from sdc_composer_items where object_id1 = @p0", Project.ObjectId)))
        Assert.Equal({"3DSmartDocCreator: Open the new Project in Composer?"}, T.Answers.Messages)
    End Sub

End Class
