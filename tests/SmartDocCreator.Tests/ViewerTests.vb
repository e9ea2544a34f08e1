Imports SmarTeam.Std.Interop.SmarTeam.SmApplic

' The viewer's side of the SmarTeam class, as the viewer's commands call it with the viewer: connected
' to the PDM's session, on a project of the sample assembly open in the viewer.
Public Class ViewerTests
    Implements IDisposable

    Private ReadOnly T As New Sdc

    Public Sub Dispose() Implements IDisposable.Dispose
        T.Dispose()
    End Sub

    ' The names of the products of the viewer's document, as it saves them into its product file.
    Private Function Products(ByVal Composer As DS3DVIAComposer.Application) As String()
        Composer.ActiveDocument.Save()
        Dim Doc As New XmlDocument
        Doc.Load(Path.Combine(T.Work, T.Answers.ProjectId, T.Answers.ProjectId & ".smgXml"))
        Return Doc.SelectNodes("//CLitAssyRoot/CLitAssyGroup/Neutral/Actor.Name/@Value").Cast(Of XmlNode).Select(Function(N) N.Value).ToArray()
    End Function

    ' A checked-out project chosen in the PDM's open dialog opens in the viewer.
    <Fact>
    Public Sub OpenComposerProjectOpensTheCheckedOutProjectChosenInThePdm()
        Dim Project As ISmObject = T.AddProject()
        T.LifeCycle(Project, "CHECKIN")
        T.CheckOut(Project)
        Dim Composer As DS3DVIAComposer.Application = T.Viewer()
        T.Answers.Pick = T.Answers.ProjectId
        Assert.True(T.Smart.OpenComposerProject(Composer))
        Assert.Equal(T.ProjectFile(), Composer.ActiveDocument.FileName)
    End Sub

    ' The product file chosen is copied with its geometry into the document's folder and added.
    <Fact>
    Public Sub InsertProductCopiesTheChosenProductFileIntoTheDocumentsFolderAndAddsIt()
        T.AddProject()
        Dim Folder As String = Path.Combine(T.Work, T.Answers.ProjectId)
        File.Delete(Path.Combine(Folder, "Housing_CATPart.smgXml"))
        File.Delete(Path.Combine(Folder, "Housing_CATPart.smgGeom"))
        Dim Composer As DS3DVIAComposer.Application = T.Viewer(T.ProjectFile())
        T.Answers.FileToOpen = Path.Combine(Sdc.BinDir, "ComposerFiles", "Housing_CATPart.smgXml")
        T.Smart.InsertProduct(Composer, Nothing)
        Assert.True(File.Exists(Path.Combine(Folder, "Housing_CATPart.smgGeom")))
        Assert.Equal({"PUMP", "Housing_CATPart"}, Products(Composer))
    End Sub

    ' The assembly chosen in the PDM is linked to the project of the open document and added to it,
    ' its files copied into the project.
    <Fact>
    Public Sub AddAssemblyToProjectLinksTheChosenAssemblyAndAddsItToTheDocument()
        Dim Project As ISmObject = T.EmptyProject()
        Dim Composer As DS3DVIAComposer.Application = T.Viewer(T.ProjectFile())
        T.Answers.Pick = "ASM-0001"
        Assert.True(T.Smart.AddAssemblyToProject(Composer))
        Assert.Equal({"Pump_asm_CATProduct"}, Products(Composer))
        Assert.Equal({9002, 9003, 9004}, T.Documents(Project))
        Assert.Equal(9001L, CLng(Sql("select object_id2 from sdc_composer_items where object_id1 = @p0", Project.ObjectId)))
        Assert.True(File.Exists(Path.Combine(T.Work, T.Answers.ProjectId, "Impeller_CATPart.smgGeom")))
    End Sub

    ' The project's files are taken again from the shared folder and the document reopened.
    <Fact>
    Public Sub UpdateCopiesTheProjectsFilesAgainAndReopensTheDocument()
        T.AddProject()
        Dim Missing As String = Path.Combine(T.Work, T.Answers.ProjectId, "Impeller_CATPart.smgGeom")
        File.Delete(Missing)
        Dim Composer As DS3DVIAComposer.Application = T.Viewer(T.ProjectFile())
        Dim Before As DS3DVIAComposer.Document = Composer.ActiveDocument
        Assert.True(T.Smart.Update(Composer))
        Assert.True(File.Exists(Missing))
        Assert.NotSame(Before, Composer.ActiveDocument)
        Assert.Equal(T.ProjectFile(), Composer.ActiveDocument.FileName)
    End Sub

    ' The meta values of the project's product file, here those of the assembly's file, are read
    ' again from the objects they name and the document reopened.
    <Fact>
    Public Sub UpdateMetaReadsTheMetaValuesOfTheProjectsProductFileAgain()
        T.AddProject()
        Dim Folder As String = Path.Combine(T.Work, T.Answers.ProjectId)
        File.Copy(Path.Combine(Folder, "Pump_asm_CATProduct.smgXml"), Path.Combine(Folder, T.Answers.ProjectId & ".smgXml"), True)
        Dim Composer As DS3DVIAComposer.Application = T.Viewer(T.ProjectFile())
        Sql("update sdc_documents set tdm_description = 'Pump, cast' where object_id = 9002")
        Try
            Assert.True(T.Smart.UpdateMeta(Composer))
        Finally
            Sql("update sdc_documents set tdm_description = 'Pump assembly' where object_id = 9002")
        End Try
        Assert.Contains("<Meta.Description Value=""Pump, cast""", File.ReadAllText(Path.Combine(Folder, T.Answers.ProjectId & ".smgXml")))
        Assert.Equal(T.ProjectFile(), Composer.ActiveDocument.FileName)
    End Sub

    ' A project the PDM does not know is saved, written as a viewer file and added to the PDM.
    <Fact>
    Public Sub SaveComposerProjectSavesAnUnknownProjectAndAddsItToThePdm()
        T.EmptyProject(Insert:=False)
        Dim Composer As DS3DVIAComposer.Application = T.Viewer(T.ProjectFile())
        T.Smart.SaveComposerProject(Composer)
        Assert.True(File.Exists(Path.Combine(T.Work, T.Answers.ProjectId & ".smg")))
        Assert.Equal({T.Answers.ProjectId & ".smgProj|" & T.Work}, Table("select file_name || '|' || directory from sdc_documents where tdm_id = @p0", T.Answers.ProjectId).Rows.Cast(Of DataRow).Select(Function(R) CStr(R(0))))
    End Sub

    ' The document is saved and closed, and the project checked in through the life-cycle window.
    <Fact>
    Public Sub CheckInFromComposerClosesTheDocumentAndChecksTheProjectIn()
        Dim Project As ISmObject = T.AddProject()
        Dim Composer As DS3DVIAComposer.Application = T.Viewer(T.ProjectFile())
        T.Smart.CheckInFromComposer(Composer, T.Work, T.Answers.ProjectId & ".smgProj")
        Assert.Null(Composer.ActiveDocument)
        Assert.Equal(1S, T.State(Project))
    End Sub

    <Fact>
    Public Sub ReleaseFromComposerClosesTheDocumentAndReleasesTheProject()
        Dim Project As ISmObject = T.AddProject()
        Dim Composer As DS3DVIAComposer.Application = T.Viewer(T.ProjectFile())
        T.Smart.ReleaseFromComposer(Composer, T.Work, T.Answers.ProjectId & ".smgProj")
        Assert.Null(Composer.ActiveDocument)
        Assert.Equal(3S, T.State(Project))
    End Sub

    ' The structure window of the project found by the document's file, with the viewer to reopen.
    <Fact>
    Public Sub ShowStructureShowsTheStructureOfTheProjectOfTheFile()
        T.AddProject()
        Dim Composer As DS3DVIAComposer.Application = T.Viewer(T.ProjectFile())
        T.Smart.ShowStructure(Composer, T.Work, T.Answers.ProjectId & ".smgProj")
        Dim Window As SmartDocCreator.fStructure = System.Windows.Forms.Application.OpenForms.OfType(Of SmartDocCreator.fStructure)().Single()
        Assert.Same(Composer, Window.Composer)
        Assert.Equal("Pump", Window.TreeLinks.Nodes(0).Text)
    End Sub

    ' A project for the assembly chosen in the PDM is added and opened in the viewer.
    <Fact>
    Public Sub AddComposerProjectFromComposerAddsAProjectForTheChosenAssemblyAndOpensIt()
        T.NewProjectId()
        Dim Composer As DS3DVIAComposer.Application = T.Viewer()
        T.Answers.Pick = "ASM-0001"
        Assert.Equal(T.ProjectFile(), T.Smart.AddComposerProjectFromComposer(Composer))
        Assert.Equal(T.ProjectFile(), Composer.ActiveDocument.FileName)
        Assert.Equal(1L, CLng(Sql("select count(*) from sdc_documents where tdm_id = @p0", T.Answers.ProjectId)))
    End Sub

    ' The viewer's integration attaches to the PDM's session and lets it go once.
    <Fact>
    Public Sub ApplicationConnectAttachesToThePdmAndDisConnectLetsGoOnce()
        Dim Viewer As New SmartDocCreator.Application
        Assert.True(Viewer.Connect("admin"))
        Assert.True(Viewer.DisConnect())
        Assert.False(Viewer.DisConnect())
    End Sub

End Class
