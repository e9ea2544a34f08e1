' Lets the user compare a project's working 3D geometry and metadata files with same-named copies
' in the shared Composer geometry folder (MySettings.ComposerGeomFilesLocation). Three trees
' (project structure, linked SmarTeam objects, smgXml file list) each show the selected item's
' working file in ViewActual and its shared copy in ViewLatest on selection, and fill the two
' metadata grids. Menu actions colour tree nodes that have a newer revision or newer shared files,
' compare the two grids, or copy or replace files. Init must run first, because SetNlsText and the
' handlers read Session and MySettings; ProjectPath, Smart and Composer are public fields the
' caller sets.
Imports System.IO
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmGUISrv

Public Class fStructure
    Dim Session As SmSession
    Dim MySettings As Settings
    ''' <summary>
    ''' Item from the project structure tree that was selected last; its file name locates the
    ''' shared copy.
    ''' </summary>
    Dim theNode As cSmgXml
    ''' <summary>
    ''' Working folder in which TreeLinks and CheckForNewerVersion look for the derived .smgGeom and
    ''' .smgXml names.
    ''' </summary>
    Public ProjectPath As String
    ''' <summary>
    ''' Tooltip text built by CheckForNewerVersion for the node being analysed.
    ''' </summary>
    Dim AnalyzeInfo As String
    Public Smart As SmarTeam
    ''' <summary>
    ''' Result code set by CheckForNewerVersion: 0 nothing newer, 1 newer revision, 2 newer
    ''' geometry, 3 newer metafile, 5 both files newer (2 + 3).
    ''' </summary>
    Public AnalyzeState As Integer
    ''' <summary>
    ''' Optional; when it is Nothing, ReplaceFileWithLatest copies files without closing and
    ''' reopening a Composer document.
    ''' </summary>
    Public Composer As DS3DVIAComposer.Application

    ''' <summary>
    ''' Shows the working file and its shared copy for a project tree node whose Tag holds a
    ''' cSmgXml, then loads both metadata grids from the same two paths.
    ''' </summary>
    Private Sub treeProject_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TreeProject.AfterSelect
        'Determine path of selected file, settings has to be with prefix
        Dim PathActual As String
        Dim PathLatest As String
        'Only one view at one time, because we need a name with extension smgGeom, so filler can only show one file
        ViewActual.Visible = False
        ViewLatest.Visible = False
        If TreeProject.SelectedNode Is Nothing Then
            Return
        End If
        Dim theSelectedNode As TreeNode
        theSelectedNode = TreeProject.SelectedNode
        If theSelectedNode.Tag Is Nothing Then
            Return
        End If
        Dim aSmgNode As cSmgXml
        aSmgNode = theSelectedNode.Tag
        Try
            Dim Filename As String = aSmgNode.Filename
            ' The node's file name is relative to the node's own ProjectPath, not to this form's
            ' ProjectPath field.
            Filename = System.IO.Path.Combine(aSmgNode.ProjectPath, Filename)
            If Filename <> "" Then
                Try
                    ViewActual.FileName = Filename
                    ViewActual.Visible = True
                    TabControl2.Enabled = True
                Catch ex As Exception
                End Try
            End If
            ' The path is kept even if the viewer rejected it, so the metadata grids are still
            ' attempted.
            PathActual = Filename
            Me.theNode = aSmgNode
            ' Only the file name part is kept, so the shared copy is looked up flat in the
            ' Composer folder whatever subfolder the working file is in.
            Filename = System.IO.Path.GetFileName(theNode.Filename)
            Filename = System.IO.Path.Combine(MySettings.ComposerGeomFilesLocation, Filename) 'Composer Geom Files
            If Filename <> "" Then
                Try
                    ViewLatest.FileName = Filename
                    ViewLatest.Visible = True
                    TabControl2.Enabled = True
                Catch ex As Exception
                End Try
            End If
            PathLatest = Filename
            ' Any exception in this handler is swallowed, leaving the views hidden and the grids
            ' as they were.
            FillMetainformation(PathActual, PathLatest)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Takes the session from the project's object store and keeps the settings; the labels are
    ''' localised right away, because SetNlsText needs the session.
    ''' </summary>
    Public Sub Init(ByVal Project As ISmObject, ByVal mySet As Settings)
        Session = Project.ObjectStore.Session
        MySettings = mySet
        SetNlsText()
    End Sub

    ''' <summary>
    ''' Each control text is looked up by key in the session's default language; the English text is
    ''' passed alongside each key.
    ''' </summary>
    Private Sub SetNlsText() 'Set all texts by using NLS
        Me.Text = GlobalNLS.GetNLSText(Session.DefaultLanguage, "SCTitle", "Project Structure")
        ProjectToolStripMenuItem.Text = GlobalNLS.GetNLSText(Session.DefaultLanguage, "SC_Menu_Project", "Project")
        CloseToolStripMenuItem.Text = GlobalNLS.GetNLSText(Session.DefaultLanguage, "SC_Menu_Project_Close", "Close")
        ActionsToolStripMenuItem.Text = GlobalNLS.GetNLSText(Session.DefaultLanguage, "SC_Menu_Actions", "Actions")
        AnalyseToolStripMenuItem.Text = GlobalNLS.GetNLSText(Session.DefaultLanguage, "SC_Menu_Actions_Tree", "Analyze Tree Informations")
        AnalyzeMetaToolStripMenuItem.Text = GlobalNLS.GetNLSText(Session.DefaultLanguage, "SC_Menu_Actions_Meta", "Analyze Meta Informations")
        AnalyzeUsedSmgXMLFilesToolStripMenuItem.Text = GlobalNLS.GetNLSText(Session.DefaultLanguage, "SC_Menu_Actions_SMGFiles", "Analyze used smgXML Files")

        TabProjectStructure.Text = GlobalNLS.GetNLSText(Session.DefaultLanguage, "SC_TAB_Structure", "Project Structure")
        TabUsedDocs.Text = GlobalNLS.GetNLSText(Session.DefaultLanguage, "SC_TAB_Used", "Used 3D Documents")
        TabGeomtries.Text = GlobalNLS.GetNLSText(Session.DefaultLanguage, "SC_TAB_Geometries", "3D Geometries")
        TabMeta.Text = GlobalNLS.GetNLSText(Session.DefaultLanguage, "SC_TAB_Meta", "Meta informations")
        GroupBox1.Text = GlobalNLS.GetNLSText(Session.DefaultLanguage, "SC_Label_Project", "Current Project Geometry")
        GroupBox2.Text = GlobalNLS.GetNLSText(Session.DefaultLanguage, "SC_Label_LastProject", "Shared Project Geometry")
        GroupBox3.Text = GlobalNLS.GetNLSText(Session.DefaultLanguage, "SC_Label_Meta", "Current Meta Informations")
        GroupBox4.Text = GlobalNLS.GetNLSText(Session.DefaultLanguage, "SC_Label_LastMeta", "Shared Meta Informations")

        CopyGeometryToWorkingToolStripMenuItem.Text = GlobalNLS.GetNLSText(Session.DefaultLanguage, "SC_MENUCT_CopyGeom", "Copy only Geomtrie files to working directory")
        CopyMetafileAndGeometryToWorkingToolStripMenuItem.Text = GlobalNLS.GetNLSText(Session.DefaultLanguage, "SC_MENUCT_CopyBoth", "Copy Meta and Geomtrie files to working directory")
        CopyMetafileToWorkingToolStripMenuItem.Text = GlobalNLS.GetNLSText(Session.DefaultLanguage, "SC_MENUCT_CopyMeta", "Copy only Meta files to working directory")
        ReplaceWithLatestVersionToolStripMenuItem.Text = GlobalNLS.GetNLSText(Session.DefaultLanguage, "SC_MENUCT_Replace", "Replace with latest version")
        ShowProfileCardToolStripMenuItem.Text = GlobalNLS.GetNLSText(Session.DefaultLanguage, "SC_MENUCT_Show", "Show SmarTeam profile card")
        TabSmgList.Text = GlobalNLS.GetNLSText(Session.DefaultLanguage, "SC_TAB_XMLLIST", "*.smgXml")
    End Sub

    ''' <summary>
    ''' Handles the tree of linked SmarTeam objects: the root stands for the project itself, and
    ''' each child's Tag is an ISmObject whose CAD file name yields the working and shared file
    ''' names.
    ''' </summary>
    Private Sub TreeLinks_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles TreeLinks.AfterSelect
        'Determine path of selected file, settings has to be with prefix
        Dim theFile As String
        Dim Filename As String
        Dim Obj As ISmObject

        'Only one view at one time, because we need a name with extension smgGeom, so filler can only show one file
        ViewActual.Visible = False
        ViewLatest.Visible = False
        If TreeLinks.SelectedNode Is Nothing Then
            Return
        End If
        Dim theSelectedNode As TreeNode
        theSelectedNode = TreeLinks.SelectedNode 'used to verify if real empty node selected
        ' The root has no representation of its own, so the user is told to pick a child instead.
        If theSelectedNode.Parent Is Nothing Then
            Dim Msg As String = GlobalNLS.GetNLSText(Session.DefaultLanguage, "NoRootRepresentation", "No Root representation, please select child")
            MsgBox(Msg, MsgBoxStyle.Information, "3DSmartDocCreator")
            Return
        End If
        If theSelectedNode.Tag Is Nothing Then
            Return
        End If
        Obj = theSelectedNode.Tag
        Try 'File name has to built from prefixes
            Filename = Obj.Value("CAD_REF_FILE_NAME")
            Dim sExt As String = Path.GetExtension(Filename)
            sExt = Replace(sExt, ".", "_")
            ' The extension is folded into the name, e.g. "frame.asm" becomes "frame_asm.smgGeom",
            ' so files from CAD files that differ only by extension do not collide.
            Filename = Path.GetFileNameWithoutExtension(Filename) & sExt & ".smgGeom"
            theFile = System.IO.Path.Combine(ProjectPath, Filename) 'Project geometry
            ' Unlike the project tree, each file must exist before its view is shown, so a missing
            ' file leaves its view hidden.
            If theFile <> "" And File.Exists(theFile) Then
                Try
                    ViewActual.FileName = theFile
                    ViewActual.Visible = True
                    TabControl2.Enabled = True
                Catch ex As Exception
                End Try
            End If
            theFile = System.IO.Path.Combine(MySettings.ComposerGeomFilesLocation, Filename) 'Composer Geom Files
            If theFile <> "" And File.Exists(theFile) Then
                Try
                    ViewLatest.FileName = theFile
                    ViewLatest.Visible = True
                    TabControl2.Enabled = True
                Catch ex As Exception
                End Try
            End If

        Catch ex As Exception
        End Try

        ' Called outside the try block, so the metadata grids are refreshed even if building the
        ' view paths failed.
        FillMetainformation(Obj)
    End Sub

    ''' <summary>
    ''' Fills both metadata grids from the .smgXml files derived from the object's CAD file name,
    ''' one in ProjectPath and one in the shared Composer folder.
    ''' </summary>
    Private Sub FillMetainformation(ByVal obj As ISmObject)
        ' Clearing first keeps rows of the previously selected item from mixing with the new ones;
        ' a file that fails to load leaves its grid empty.
        DGActualMeta.Rows.Clear()
        DGLatestMeta.Rows.Clear()
        Try
            Dim Filename As String = obj.Value("CAD_REF_FILE_NAME")
            Dim sExt As String = Path.GetExtension(Filename)
            sExt = Replace(sExt, ".", "_")
            Dim theFile As String
            Filename = Path.GetFileNameWithoutExtension(Filename) & sExt & ".smgXml"
            theFile = System.IO.Path.Combine(ProjectPath, Filename) 'Project geometry
            Dim x As New cXmlDoc(theFile)
            If x.Load Then
                Dim Col As Collection = x.GetMetaCollection
                Dim s As String
                Dim dst() As String
                For Each s In Col
                    ' Each meta entry is one comma-separated string; its pieces become the row
                    ' cells, cell 0 being the key and cell 1 the value read by
                    ' CompareMetaInformations.
                    dst = Split(s, ",")
                    DGActualMeta.Rows.Add(dst)
                Next
            End If
            theFile = System.IO.Path.Combine(MySettings.ComposerGeomFilesLocation, Filename) 'Composer Geom Files
            Dim y As New cXmlDoc(theFile)
            If y.Load Then
                Dim Col As Collection = y.GetMetaCollection
                Dim s As String
                Dim dst() As String
                For Each s In Col
                    dst = Split(s, ",")
                    DGLatestMeta.Rows.Add(dst)
                Next
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Same grid filling as the overload above, but for callers that already hold both full paths.
    ''' </summary>
    Private Sub FillMetainformation(ByVal ActualFile As String, ByVal LatestFile As String)
        DGActualMeta.Rows.Clear()
        DGLatestMeta.Rows.Clear()
        Try
            Dim x As New cXmlDoc(ActualFile)
            If x.Load Then
                Dim Col As Collection = x.GetMetaCollection
                Dim s As String
                Dim dst() As String
                For Each s In Col
                    dst = Split(s, ",")
                    DGActualMeta.Rows.Add(dst)
                Next
            End If
            Dim y As New cXmlDoc(LatestFile)
            If y.Load Then
                Dim Col As Collection = y.GetMetaCollection
                Dim s As String
                Dim dst() As String
                For Each s In Col
                    dst = Split(s, ",")
                    DGLatestMeta.Rows.Add(dst)
                Next
            End If

        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Runs CheckForNewerVersion on each direct child of the first root node in TreeLinks and
    ''' colours the node by AnalyzeState; deeper levels are not visited.
    ''' </summary>
    Private Sub AnalyseToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles AnalyseToolStripMenuItem.Click
        Dim Col As TreeNodeCollection
        Col = TreeLinks.Nodes
        Dim ANode As TreeNode
        Dim anObj As ISmObject
        If Col.Count = 0 Then
            Return
        End If
        ' Only the first root's children are scanned, since that root is the project and carries
        ' no file of its own.
        Col = Col(0).Nodes
        For Each ANode In Col
            anObj = ANode.Tag
            If CheckForNewerVersion(anObj) = True Then
                ' For example, a newer geometry file and a newer metafile give 2 + 3 = 5, shown
                ' light pink; a newer revision gives 1 and red.
                Select Case AnalyzeState
                    Case 1
                        ANode.BackColor = Color.Red
                    Case 2
                        ANode.BackColor = Color.Yellow
                    Case 3
                        ANode.BackColor = Color.Orange
                    Case 5
                        ANode.BackColor = Color.LightPink
                End Select
                ANode.ToolTipText = AnalyzeInfo
            Else
                ' Nodes with nothing newer are reset, so colours from an earlier run do not
                ' remain.
                ANode.BackColor = Color.White
                ANode.ToolTipText = "No Information"
            End If
        Next
    End Sub

    ''' <summary>
    ''' For each top-level smgXml tree node whose Tag holds a working file path, marks it red when
    ''' the same-named file in the shared folder was written later.
    ''' </summary>
    Private Sub AnalysesmgFilesMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles AnalyzeUsedSmgXMLFilesToolStripMenuItem.Click
        Dim Col As TreeNodeCollection
        Col = SmgXmlTree.Nodes
        If Col.Count = 0 Then
            Return
        End If
        Dim aNode As TreeNode
        For Each aNode In Col
            If Not aNode.Tag = "" Then
                Dim OrigFile As String = aNode.Tag
                Dim TempFile As String
                TempFile = System.IO.Path.Combine(MySettings.ComposerGeomFilesLocation, System.IO.Path.GetFileName(OrigFile))
                ' A missing file reports a very early default time, so a missing shared copy never
                ' counts as newer and its node stays white.
                If File.GetLastWriteTime(OrigFile) < File.GetLastWriteTime(TempFile) Then
                    aNode.BackColor = Color.Red
                    aNode.ToolTipText = "Last write access:" & File.GetLastWriteTime(TempFile)
                Else
                    aNode.BackColor = Color.White
                    aNode.ToolTipText = "No Information"
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Decides whether anything newer than the object's working files exists, filling AnalyzeState
    ''' and AnalyzeInfo for the caller; both are reset at the start of each call.
    ''' </summary>
    Private Function CheckForNewerVersion(ByVal obj As ISmObject) As Boolean
        AnalyzeState = 0
        AnalyzeInfo = ""
        Dim NewDate As DateTime
        Dim LocalDate As DateTime
        Dim Test As Boolean
        Dim Filename As String
        Dim sExt As String
        Dim theName As String
        Dim theFile As String
        'Test Newer Version exists
        Dim newObj As ISmObject
        newObj = obj.RetrieveLastRevisionObject(CType(3, RevisionFilterEnum))
        ' A different object id for the last revision means a newer revision is stored; this
        ' returns at once with state 1, so file dates are not checked in that case.
        If obj.ObjectId <> newObj.ObjectId Then
            newObj.Retrieve()
            AnalyzeInfo = "Newer Version exists: " & newObj.Value("REVISION")
            AnalyzeState = 1
            Return True
        End If
        Filename = obj.Value("CAD_REF_FILE_NAME")
        sExt = Path.GetExtension(Filename)
        sExt = Replace(sExt, ".", "_")
        ' Example: CAD_REF_FILE_NAME "pump.CATPart" gives the extension "_CATPart" and the name
        ' "pump_CATPart.smgGeom"; the metafile below becomes "pump_CATPart.smgXml".
        theName = Path.GetFileNameWithoutExtension(Filename) & sExt & ".smgGeom"
        theFile = System.IO.Path.Combine(ProjectPath, theName) 'Project geometry
        ' Dates are compared only when both the working and the shared file exist; otherwise this
        ' step adds nothing.
        If theFile <> "" And File.Exists(theFile) Then
            LocalDate = File.GetLastWriteTime(theFile)
            theFile = System.IO.Path.Combine(MySettings.ComposerGeomFilesLocation, theName) 'Composer Geom Files
            If theFile <> "" And File.Exists(theFile) Then
                NewDate = File.GetLastWriteTime(theFile)
                If NewDate > LocalDate Then
                    AnalyzeInfo = "Newer Geometry Version exists from: " & NewDate
                    AnalyzeState = 2
                End If
            End If
        End If
        theName = Path.GetFileNameWithoutExtension(Filename) & sExt & ".smgXml"
        theFile = System.IO.Path.Combine(ProjectPath, theName) 'Project meta file
        If theFile <> "" And File.Exists(theFile) Then
            LocalDate = File.GetLastWriteTime(theFile)
            theFile = System.IO.Path.Combine(MySettings.ComposerGeomFilesLocation, theName) 'Composer Geom Files
            If theFile <> "" And File.Exists(theFile) Then
                NewDate = File.GetLastWriteTime(theFile)
                If NewDate > LocalDate Then
                    AnalyzeInfo &= " Newer Metafile exists from: " & NewDate
                    ' Added rather than assigned, so a newer metafile alone gives 3 and together
                    ' with newer geometry gives 5.
                    AnalyzeState += 3
                End If
            End If
        End If
        If AnalyzeState > 0 Then
            Return True
        End If
        ' Test is never assigned, so reaching this line returns False.
        Return Test
    End Function

    ''' <summary>
    ''' Asks Smart to replace the selected version under the root object; on success the node is
    ''' repointed to the latest revision so later actions work on it.
    ''' </summary>
    Private Sub ReplaceWithLatestVersionToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ReplaceWithLatestVersionToolStripMenuItem.Click
        Dim Obj As ISmObject
        Dim RootObj As ISmObject
        Dim theNode As TreeNode = TreeLinks.SelectedNode
        RootObj = TreeLinks.Nodes(0).Tag
        Obj = TreeLinks.SelectedNode.Tag
        If Smart.ReplaceSelectedVersion(RootObj, Obj) = True Then
            Dim aObj As ISmObject
            ' A clone of the latest revision is retrieved and stored in the Tag, and the node text
            ' is rebuilt as "description - revision".
            aObj = Obj.RetrieveLastRevisionObject(CType(3, RevisionFilterEnum)).Clone
            aObj.Retrieve()
            theNode.Tag = aObj
            theNode.Text = aObj.Value(MySettings.DescriptionAttributeName) & " - " & aObj.Value("REVISION")
            theNode.ToolTipText = "No Information"
        End If
    End Sub

    ''' <summary>
    ''' Opens the SmarTeam profile card of the selected object through FunctionPool.
    ''' </summary>
    Private Sub ShowProfileCardToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ShowProfileCardToolStripMenuItem.Click
        Dim Obj As ISmObject
        Dim RootObj As ISmObject
        RootObj = TreeLinks.Nodes(0).Tag
        Obj = TreeLinks.SelectedNode.Tag
        Dim aFunc As New FunctionPool
        aFunc.DisplayObject(Obj, CType(3, ViewTypeEnum), "Revision View", CType(0, WindowStyleEnum), True)
    End Sub

    ''' <summary>
    ''' The three copy handlers differ only in the flags passed to Smart.CopyFileToWorking: True,
    ''' False, False here for metafile and geometry.
    ''' </summary>
    Private Sub CopyMetafileAndGeometryToWorkingToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CopyMetafileAndGeometryToWorkingToolStripMenuItem.Click
        Dim Obj As ISmObject
        Dim RootObj As ISmObject
        Dim theNode As TreeNode = TreeLinks.SelectedNode
        RootObj = TreeLinks.Nodes(0).Tag
        Obj = TreeLinks.SelectedNode.Tag
        If Smart.CopyFileToWorking(RootObj, Obj, True, False, False) = True Then
            ' After a successful copy the node's analysis colour and tooltip are reset, since the
            ' working files now match the copied ones.
            theNode.ToolTipText = "No Information"
            theNode.BackColor = Color.White
            MsgBox("Files Copied")
        End If
    End Sub

    Private Sub CopyMetafileToWorkingToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CopyMetafileToWorkingToolStripMenuItem.Click
        Dim Obj As ISmObject
        Dim RootObj As ISmObject
        Dim theNode As TreeNode = TreeLinks.SelectedNode
        RootObj = TreeLinks.Nodes(0).Tag
        Obj = TreeLinks.SelectedNode.Tag
        ' False, False, False copies only the metafile.
        If Smart.CopyFileToWorking(RootObj, Obj, False, False, False) = True Then
            theNode.ToolTipText = "No Information"
            theNode.BackColor = Color.White
            MsgBox("File Copied")
        End If
    End Sub

    Private Sub CopyGeometryToWorkingToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CopyGeometryToWorkingToolStripMenuItem.Click
        Dim Obj As ISmObject
        Dim RootObj As ISmObject
        Dim theNode As TreeNode = TreeLinks.SelectedNode
        RootObj = TreeLinks.Nodes(0).Tag
        Obj = TreeLinks.SelectedNode.Tag
        ' False, True, False copies only the geometry.
        If Smart.CopyFileToWorking(RootObj, Obj, False, True, False) = True Then
            theNode.ToolTipText = "No Information"
            theNode.BackColor = Color.White
            MsgBox("File Copied")
        End If
    End Sub

    Private Sub CloseToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles CloseToolStripMenuItem.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Comparing needs rows on both sides; otherwise the user is told that there is nothing to
    ''' compare.
    ''' </summary>
    Private Sub AnalyzeMetaToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles AnalyzeMetaToolStripMenuItem.Click
        If DGActualMeta.Rows.Count > 0 And DGLatestMeta.Rows.Count > 0 Then
            CompareMetaInformations()
        Else
            MsgBox("Nothing to compare")
        End If
    End Sub

    ''' <summary>
    ''' Walks every shared row and looks up the working row with the same key. A key missing from
    ''' the working side turns the shared value cell green; a different value turns the working
    ''' value cell yellow. Keys found only in the working grid stay unmarked.
    ''' </summary>
    Private Sub CompareMetaInformations()
        Dim rLong As Long
        Dim rLatestRow As DataGridViewRow
        Dim rActualRow As DataGridViewRow
        Dim LatestKey As String
        Dim LatestValue As String
        Dim ActualValue As String
        For rLong = 0 To DGLatestMeta.Rows.Count - 1
            rLatestRow = DGLatestMeta.Rows(rLong)
            LatestKey = rLatestRow.Cells(0).Value
            LatestValue = rLatestRow.Cells(1).Value
            rActualRow = GetRowFromActualMeta(LatestKey)
            If rActualRow Is Nothing Then ' Green
                MarkRow(rLatestRow, Color.Green)
            Else
                ActualValue = rActualRow.Cells(1).Value
                ' E.g. shared "Material,Steel" against working "Material,Alu" marks the working
                ' "Alu" cell yellow.
                If ActualValue <> LatestValue Then 'Yellow
                    MarkRow(rActualRow, Color.Yellow)
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Only the value column is coloured, so the key column stays readable.
    ''' </summary>
    Private Sub MarkRow(ByVal row As DataGridViewRow, ByVal rowColor As Color)
        row.Cells(1).Style.BackColor = rowColor
    End Sub

    ''' <summary>
    ''' Linear search of the working grid by key in column 0; the first match is returned, so with
    ''' duplicate keys later rows are never compared, and Nothing means the key is absent.
    ''' </summary>
    Private Function GetRowFromActualMeta(ByVal Key As String) As DataGridViewRow
        Dim rLong As Long
        Dim row As DataGridViewRow
        For rLong = 0 To DGActualMeta.Rows.Count - 1
            row = DGActualMeta.Rows(rLong)
            If Key = row.Cells(0).Value Then
                Return row
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' The Tag holds the full path of a working .smgXml file; its shared copy has the same file
    ''' name in the Composer folder.
    ''' </summary>
    Private Sub SmgXmlTree_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles SmgXmlTree.AfterSelect
        'Determine path of selected file, settings has to be with prefix
        Dim theMetaFile As String
        Dim theGeomFile As String

        'Only one view at one time, because we need a name with extension smgGeom, so filler can only show one file
        ViewActual.Visible = False
        ViewLatest.Visible = False
        If SmgXmlTree.SelectedNode Is Nothing Then
            Return
        End If
        Dim theSelectedNode As TreeNode
        theSelectedNode = SmgXmlTree.SelectedNode
        If theSelectedNode.Tag Is Nothing Then
            Return
        End If
        theMetaFile = theSelectedNode.Tag
        theGeomFile = System.IO.Path.Combine(MySettings.ComposerGeomFilesLocation, System.IO.Path.GetFileName(theMetaFile))
        Try
            ViewActual.FileName = theMetaFile
            ViewActual.Visible = True
            ' The first node in its level shows only its working file and clears both grids; every
            ' other node also shows the shared copy and fills the grids from both files.
            If theSelectedNode.Index <> 0 Then
                ViewLatest.FileName = theGeomFile
                ViewLatest.Visible = True
            End If
            TabControl2.Enabled = True

        Catch ex As Exception
        End Try
        Try
            If theSelectedNode.Index <> 0 Then
                FillMetainformation(theMetaFile, theGeomFile)
            Else
                DGActualMeta.Rows.Clear()
                DGLatestMeta.Rows.Clear()
            End If
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Overwrites the selected working .smgXml file and its .smgGeom sibling with the shared
    ''' copies, closing Composer's active document first and reopening it afterwards.
    ''' </summary>
    Private Sub ReplaceFileWithLatestToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ReplaceFileWithLatestToolStripMenuItem.Click
        'Determine path of selected file, settings has to be with prefix
        Dim theMetaFile As String
        Dim theGeomFile As String

        'Only one view at one time, because we need a name with extension smgGeom, so filler can only show one file
        ViewActual.Visible = False
        ViewLatest.Visible = False
        If SmgXmlTree.SelectedNode Is Nothing Then
            Return
        End If
        Dim theSelectedNode As TreeNode
        theSelectedNode = SmgXmlTree.SelectedNode
        If theSelectedNode.Tag Is Nothing Then
            Return
        End If
        theMetaFile = theSelectedNode.Tag
        Dim DifferentFile As String
        Dim Target As String
        Try 'Close file in composer
            If Not Me.Composer Is Nothing Then
                ' The active document is closed and its file name kept, so it is not open in
                ' Composer while its files may be overwritten.
                Dim Doci As DS3DVIAComposer.Document = Composer.GetActiveDocument
                DifferentFile = Doci.FileName 'remember active document
                Doci.Close(True)
            End If
        Catch ex As Exception
        End Try
        theGeomFile = System.IO.Path.Combine(MySettings.ComposerGeomFilesLocation, System.IO.Path.GetFileName(theMetaFile))
        If File.Exists(theGeomFile) Then
            Dim OrigFile As String = theMetaFile
            Dim TempFile As String
            TempFile = theGeomFile
            ' Copy with overwrite set replaces the existing working file; if no shared copy
            ' exists, the working file stays as it is.
            System.IO.File.Copy(TempFile, OrigFile, True)
        End If
        'smgGeom
        Target = System.IO.Path.ChangeExtension(theMetaFile, "smgGeom")
        theGeomFile = System.IO.Path.ChangeExtension(theGeomFile, "smgGeom")
        If File.Exists(theGeomFile) Then
            System.IO.File.Copy(theGeomFile, Target, True)
        End If
        Try 'Open again
            If Not Me.Composer Is Nothing Then
                ' Reopens the remembered document; if nothing was closed, the call fails inside
                ' the try and is ignored.
                Composer.Open(DifferentFile)
            End If
        Catch ex As Exception
        End Try
    End Sub
End Class
