Imports SmarTeam.Std.Interop.SmarTeam.SmApplic

' The structure window of a project: its product tree, the documents it links with their meta values,
' and the actions on a linked document.
Public Class StructureTests
    Implements IDisposable

    Private ReadOnly T As New Sdc
    Private ReadOnly Project As ISmObject
    Private ReadOnly Window As SmartDocCreator.fStructure

    ''' <summary>
    ''' Each test gets its own new project and the structure window that ShowStructure opens for it;
    ''' Single fails the test if no window or more than one window is open.
    ''' </summary>
    Public Sub New()
        Project = T.AddProject()
        Assert.True(T.Smart.ShowStructure(Project))
        Window = System.Windows.Forms.Application.OpenForms.OfType(Of SmartDocCreator.fStructure)().Single()
    End Sub

    ''' <summary>
    ''' Disposal is passed on to T, which every test in this class shares through the constructor.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        T.Dispose()
    End Sub

    ''' <summary>
    ''' Flattens a tree depth-first, with each node followed by its children, and adds two spaces of
    ''' indent per level. For example, a root "Pump" gives "Pump" and its children give "  Pump
    ''' housing - A", so "    PUMP" is a third-level node.
    ''' </summary>
    Private Shared Function Texts(ByVal Nodes As TreeNodeCollection, Optional ByVal Indent As String = "") As IEnumerable(Of String)
        Return Nodes.Cast(Of TreeNode).SelectMany(Function(N) {Indent & N.Text}.Concat(Texts(N.Nodes, Indent & "  ")))
    End Function

    Private Function Linked(ByVal Text As String) As TreeNode
        ' Looks only among the children of the first root node, and fails unless exactly one of
        ' them has this text.
        Return Window.TreeLinks.Nodes(0).Nodes.Cast(Of TreeNode).Single(Function(N) N.Text = Text)
    End Function

    Private Shared Function Rows(ByVal Grid As DataGridView) As String()
        ' Skips the grid's empty new-entry row and joins the first two cells as "name=value".
        Return Grid.Rows.Cast(Of DataGridViewRow).Where(Function(R) Not R.IsNewRow).Select(Function(R) CStr(R.Cells(0).Value & "=" & R.Cells(1).Value)).ToArray()
    End Function

    <Fact>
    Public Sub ShowStructureShowsTheProductTreeTheLinkedDocumentsAndTheirMetaValues()
        Assert.Equal({"Pump", "  Pump assembly - A", "  Pump housing - A", "  Impeller - A"}, Texts(Window.TreeLinks.Nodes))
        Assert.Contains("    PUMP", Texts(Window.TreeProject.Nodes))
        Assert.Contains("      Impeller", Texts(Window.TreeProject.Nodes))
        Window.tabsComposer.SelectedTab = Window.TabUsedDocs
        ' Selecting a linked node fills both meta grids for that document.
        Window.TreeLinks.SelectedNode = Linked("Pump housing - A")
        Assert.Equal({"Part Number=PRT-0001", "Description=Pump housing", "Revision=A"}, Rows(Window.DGActualMeta))
        ' The housing has no newer revision, so its latest meta values match its actual ones.
        Assert.Equal(Rows(Window.DGActualMeta), Rows(Window.DGLatestMeta))
    End Sub

    ' Analyze marks a document with a newer revision; Replace moves its link to that revision.
    <Fact>
    Public Sub AnalyzeMarksTheDocumentWithANewerRevisionAndReplaceLinksIt()
        Window.AnalyseToolStripMenuItem.PerformClick()
        Assert.Equal(Color.Red, Linked("Impeller - A").BackColor)
        Assert.Equal("Newer Version exists: B", Linked("Impeller - A").ToolTipText)
        Assert.Equal(Color.White, Linked("Pump housing - A").BackColor)

        Window.TreeLinks.SelectedNode = Linked("Impeller - A")
        Window.ReplaceWithLatestVersionToolStripMenuItem.PerformClick()
        ' The impeller's link now points at document 9005, its revision B.
        Assert.Equal({9002, 9003, 9005}, T.Documents(Project))
        Assert.Equal(9005, CType(Window.TreeLinks.SelectedNode.Tag, ISmObject).ObjectId)
        Assert.Equal("Impeller, thicker blades - B", Window.TreeLinks.SelectedNode.Text)
    End Sub

    <Fact>
    Public Sub CopyPutsTheSharedFilesOfTheSelectedDocumentIntoTheProject()
        Dim Folder As String = Path.Combine(T.Work, T.Answers.ProjectId)
        ' Deleting the files first means the assertions below can only pass if the copy recreates
        ' them.
        File.Delete(Path.Combine(Folder, "Housing_CATPart.smgXml"))
        File.Delete(Path.Combine(Folder, "Housing_CATPart.smgGeom"))
        Window.TreeLinks.SelectedNode = Linked("Pump housing - A")
        Window.CopyMetafileAndGeometryToWorkingToolStripMenuItem.PerformClick()
        Assert.True(File.Exists(Path.Combine(Folder, "Housing_CATPart.smgXml")))
        Assert.True(File.Exists(Path.Combine(Folder, "Housing_CATPart.smgGeom")))
        Assert.Contains(": Files Copied", T.Answers.Messages.Last())
    End Sub

End Class
