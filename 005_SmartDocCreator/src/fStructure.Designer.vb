<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class fStructure
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(fStructure))
        Me.StatusStrip1 = New System.Windows.Forms.StatusStrip
        Me.MenuStrip1 = New System.Windows.Forms.MenuStrip
        Me.ProjectToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.CloseToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ActionsToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.AnalyseToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.AnalyzeMetaToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.AnalyzeUsedSmgXMLFilesToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.LinkContextMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ReplaceWithLatestVersionToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.ShowProfileCardToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.CopyMetafileToWorkingToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.CopyGeometryToWorkingToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.CopyMetafileAndGeometryToWorkingToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.tabsComposer = New System.Windows.Forms.TabControl
        Me.TabProjectStructure = New System.Windows.Forms.TabPage
        Me.TreeProject = New System.Windows.Forms.TreeView
        Me.TabUsedDocs = New System.Windows.Forms.TabPage
        Me.TreeLinks = New System.Windows.Forms.TreeView
        Me.TabSmgList = New System.Windows.Forms.TabPage
        Me.SmgXmlTree = New System.Windows.Forms.TreeView
        Me.SmgFilesContextMenu = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.ReplaceFileWithLatestToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer
        Me.TabControl2 = New System.Windows.Forms.TabControl
        Me.TabGeomtries = New System.Windows.Forms.TabPage
        Me.SplitContainer2 = New System.Windows.Forms.SplitContainer
        Me.GroupBox1 = New System.Windows.Forms.GroupBox
        Me.ViewActual = New AxDS3DVIAPlayerActiveXLib.AxDS3DVIAPlayerActiveX
        Me.GroupBox2 = New System.Windows.Forms.GroupBox
        Me.ViewLatest = New AxDS3DVIAPlayerActiveXLib.AxDS3DVIAPlayerActiveX
        Me.TabMeta = New System.Windows.Forms.TabPage
        Me.SplitContainer3 = New System.Windows.Forms.SplitContainer
        Me.GroupBox3 = New System.Windows.Forms.GroupBox
        Me.DGActualMeta = New System.Windows.Forms.DataGridView
        Me.Key = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.Value = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.GroupBox4 = New System.Windows.Forms.GroupBox
        Me.DGLatestMeta = New System.Windows.Forms.DataGridView
        Me.DataGridViewTextBoxColumn1 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.DataGridViewTextBoxColumn2 = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.MenuStrip1.SuspendLayout()
        Me.LinkContextMenu.SuspendLayout()
        Me.tabsComposer.SuspendLayout()
        Me.TabProjectStructure.SuspendLayout()
        Me.TabUsedDocs.SuspendLayout()
        Me.TabSmgList.SuspendLayout()
        Me.SmgFilesContextMenu.SuspendLayout()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.TabControl2.SuspendLayout()
        Me.TabGeomtries.SuspendLayout()
        Me.SplitContainer2.Panel1.SuspendLayout()
        Me.SplitContainer2.Panel2.SuspendLayout()
        Me.SplitContainer2.SuspendLayout()
        Me.GroupBox1.SuspendLayout()
        CType(Me.ViewActual, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox2.SuspendLayout()
        CType(Me.ViewLatest, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.TabMeta.SuspendLayout()
        Me.SplitContainer3.Panel1.SuspendLayout()
        Me.SplitContainer3.Panel2.SuspendLayout()
        Me.SplitContainer3.SuspendLayout()
        Me.GroupBox3.SuspendLayout()
        CType(Me.DGActualMeta, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.GroupBox4.SuspendLayout()
        CType(Me.DGLatestMeta, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'StatusStrip1
        '
        Me.StatusStrip1.Location = New System.Drawing.Point(0, 646)
        Me.StatusStrip1.Name = "StatusStrip1"
        Me.StatusStrip1.Size = New System.Drawing.Size(849, 22)
        Me.StatusStrip1.TabIndex = 0
        Me.StatusStrip1.Text = "StatusStrip1"
        '
        'MenuStrip1
        '
        Me.MenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ProjectToolStripMenuItem, Me.ActionsToolStripMenuItem})
        Me.MenuStrip1.Location = New System.Drawing.Point(0, 0)
        Me.MenuStrip1.Name = "MenuStrip1"
        Me.MenuStrip1.Size = New System.Drawing.Size(849, 24)
        Me.MenuStrip1.TabIndex = 1
        Me.MenuStrip1.Text = "MenuStrip1"
        '
        'ProjectToolStripMenuItem
        '
        Me.ProjectToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.CloseToolStripMenuItem})
        Me.ProjectToolStripMenuItem.Name = "ProjectToolStripMenuItem"
        Me.ProjectToolStripMenuItem.Size = New System.Drawing.Size(53, 20)
        Me.ProjectToolStripMenuItem.Text = "Project"
        '
        'CloseToolStripMenuItem
        '
        Me.CloseToolStripMenuItem.Name = "CloseToolStripMenuItem"
        Me.CloseToolStripMenuItem.Size = New System.Drawing.Size(111, 22)
        Me.CloseToolStripMenuItem.Text = "Close"
        '
        'ActionsToolStripMenuItem
        '
        Me.ActionsToolStripMenuItem.DropDownItems.AddRange(New System.Windows.Forms.ToolStripItem() {Me.AnalyseToolStripMenuItem, Me.AnalyzeMetaToolStripMenuItem, Me.AnalyzeUsedSmgXMLFilesToolStripMenuItem})
        Me.ActionsToolStripMenuItem.Name = "ActionsToolStripMenuItem"
        Me.ActionsToolStripMenuItem.Size = New System.Drawing.Size(54, 20)
        Me.ActionsToolStripMenuItem.Text = "Actions"
        '
        'AnalyseToolStripMenuItem
        '
        Me.AnalyseToolStripMenuItem.Name = "AnalyseToolStripMenuItem"
        Me.AnalyseToolStripMenuItem.Size = New System.Drawing.Size(215, 22)
        Me.AnalyseToolStripMenuItem.Text = "Analyze Tree"
        '
        'AnalyzeMetaToolStripMenuItem
        '
        Me.AnalyzeMetaToolStripMenuItem.Name = "AnalyzeMetaToolStripMenuItem"
        Me.AnalyzeMetaToolStripMenuItem.Size = New System.Drawing.Size(215, 22)
        Me.AnalyzeMetaToolStripMenuItem.Text = "Analyze Meta"
        '
        'AnalyzeUsedSmgXMLFilesToolStripMenuItem
        '
        Me.AnalyzeUsedSmgXMLFilesToolStripMenuItem.Name = "AnalyzeUsedSmgXMLFilesToolStripMenuItem"
        Me.AnalyzeUsedSmgXMLFilesToolStripMenuItem.Size = New System.Drawing.Size(215, 22)
        Me.AnalyzeUsedSmgXMLFilesToolStripMenuItem.Text = "Analyze used SmgXML Files"
        '
        'LinkContextMenu
        '
        Me.LinkContextMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ReplaceWithLatestVersionToolStripMenuItem, Me.ShowProfileCardToolStripMenuItem, Me.CopyMetafileToWorkingToolStripMenuItem, Me.CopyGeometryToWorkingToolStripMenuItem, Me.CopyMetafileAndGeometryToWorkingToolStripMenuItem})
        Me.LinkContextMenu.Name = "LinkContextMenu"
        Me.LinkContextMenu.Size = New System.Drawing.Size(276, 114)
        '
        'ReplaceWithLatestVersionToolStripMenuItem
        '
        Me.ReplaceWithLatestVersionToolStripMenuItem.Name = "ReplaceWithLatestVersionToolStripMenuItem"
        Me.ReplaceWithLatestVersionToolStripMenuItem.Size = New System.Drawing.Size(275, 22)
        Me.ReplaceWithLatestVersionToolStripMenuItem.Text = "Replace with latest Version"
        '
        'ShowProfileCardToolStripMenuItem
        '
        Me.ShowProfileCardToolStripMenuItem.Name = "ShowProfileCardToolStripMenuItem"
        Me.ShowProfileCardToolStripMenuItem.Size = New System.Drawing.Size(275, 22)
        Me.ShowProfileCardToolStripMenuItem.Text = "Show Profile Card"
        '
        'CopyMetafileToWorkingToolStripMenuItem
        '
        Me.CopyMetafileToWorkingToolStripMenuItem.Name = "CopyMetafileToWorkingToolStripMenuItem"
        Me.CopyMetafileToWorkingToolStripMenuItem.Size = New System.Drawing.Size(275, 22)
        Me.CopyMetafileToWorkingToolStripMenuItem.Text = "Copy only Metafile to working"
        '
        'CopyGeometryToWorkingToolStripMenuItem
        '
        Me.CopyGeometryToWorkingToolStripMenuItem.Name = "CopyGeometryToWorkingToolStripMenuItem"
        Me.CopyGeometryToWorkingToolStripMenuItem.Size = New System.Drawing.Size(275, 22)
        Me.CopyGeometryToWorkingToolStripMenuItem.Text = "Copy only Geometry to working"
        '
        'CopyMetafileAndGeometryToWorkingToolStripMenuItem
        '
        Me.CopyMetafileAndGeometryToWorkingToolStripMenuItem.Name = "CopyMetafileAndGeometryToWorkingToolStripMenuItem"
        Me.CopyMetafileAndGeometryToWorkingToolStripMenuItem.Size = New System.Drawing.Size(275, 22)
        Me.CopyMetafileAndGeometryToWorkingToolStripMenuItem.Text = "Copy Metafile and Geometry to working"
        '
        'tabsComposer
        '
        Me.tabsComposer.Controls.Add(Me.TabProjectStructure)
        Me.tabsComposer.Controls.Add(Me.TabUsedDocs)
        Me.tabsComposer.Controls.Add(Me.TabSmgList)
        Me.tabsComposer.Dock = System.Windows.Forms.DockStyle.Fill
        Me.tabsComposer.Location = New System.Drawing.Point(0, 0)
        Me.tabsComposer.Name = "tabsComposer"
        Me.tabsComposer.SelectedIndex = 0
        Me.tabsComposer.Size = New System.Drawing.Size(512, 622)
        Me.tabsComposer.TabIndex = 0
        '
        'TabProjectStructure
        '
        Me.TabProjectStructure.Controls.Add(Me.TreeProject)
        Me.TabProjectStructure.Location = New System.Drawing.Point(4, 22)
        Me.TabProjectStructure.Name = "TabProjectStructure"
        Me.TabProjectStructure.Padding = New System.Windows.Forms.Padding(3)
        Me.TabProjectStructure.Size = New System.Drawing.Size(504, 596)
        Me.TabProjectStructure.TabIndex = 0
        Me.TabProjectStructure.Text = "Project Structure"
        Me.TabProjectStructure.UseVisualStyleBackColor = True
        '
        'TreeProject
        '
        Me.TreeProject.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TreeProject.Location = New System.Drawing.Point(3, 3)
        Me.TreeProject.Name = "TreeProject"
        Me.TreeProject.Size = New System.Drawing.Size(498, 590)
        Me.TreeProject.TabIndex = 0
        '
        'TabUsedDocs
        '
        Me.TabUsedDocs.Controls.Add(Me.TreeLinks)
        Me.TabUsedDocs.Location = New System.Drawing.Point(4, 22)
        Me.TabUsedDocs.Name = "TabUsedDocs"
        Me.TabUsedDocs.Padding = New System.Windows.Forms.Padding(3)
        Me.TabUsedDocs.Size = New System.Drawing.Size(504, 596)
        Me.TabUsedDocs.TabIndex = 1
        Me.TabUsedDocs.Text = "Used 3D Documents"
        Me.TabUsedDocs.UseVisualStyleBackColor = True
        '
        'TreeLinks
        '
        Me.TreeLinks.ContextMenuStrip = Me.LinkContextMenu
        Me.TreeLinks.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TreeLinks.Location = New System.Drawing.Point(3, 3)
        Me.TreeLinks.Name = "TreeLinks"
        Me.TreeLinks.ShowNodeToolTips = True
        Me.TreeLinks.Size = New System.Drawing.Size(498, 590)
        Me.TreeLinks.TabIndex = 0
        '
        'TabSmgList
        '
        Me.TabSmgList.Controls.Add(Me.SmgXmlTree)
        Me.TabSmgList.Location = New System.Drawing.Point(4, 22)
        Me.TabSmgList.Name = "TabSmgList"
        Me.TabSmgList.Padding = New System.Windows.Forms.Padding(3)
        Me.TabSmgList.Size = New System.Drawing.Size(504, 596)
        Me.TabSmgList.TabIndex = 2
        Me.TabSmgList.Text = "*.smgXml"
        Me.TabSmgList.UseVisualStyleBackColor = True
        '
        'SmgXmlTree
        '
        Me.SmgXmlTree.ContextMenuStrip = Me.SmgFilesContextMenu
        Me.SmgXmlTree.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SmgXmlTree.Location = New System.Drawing.Point(3, 3)
        Me.SmgXmlTree.Name = "SmgXmlTree"
        Me.SmgXmlTree.Size = New System.Drawing.Size(498, 590)
        Me.SmgXmlTree.TabIndex = 0
        '
        'SmgFilesContextMenu
        '
        Me.SmgFilesContextMenu.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.ReplaceFileWithLatestToolStripMenuItem})
        Me.SmgFilesContextMenu.Name = "SmgFilesContextMenu"
        Me.SmgFilesContextMenu.Size = New System.Drawing.Size(196, 26)
        '
        'ReplaceFileWithLatestToolStripMenuItem
        '
        Me.ReplaceFileWithLatestToolStripMenuItem.Name = "ReplaceFileWithLatestToolStripMenuItem"
        Me.ReplaceFileWithLatestToolStripMenuItem.Size = New System.Drawing.Size(195, 22)
        Me.ReplaceFileWithLatestToolStripMenuItem.Text = "Replace File with latest"
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer1.Location = New System.Drawing.Point(0, 24)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.tabsComposer)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.TabControl2)
        Me.SplitContainer1.Size = New System.Drawing.Size(849, 622)
        Me.SplitContainer1.SplitterDistance = 512
        Me.SplitContainer1.TabIndex = 2
        '
        'TabControl2
        '
        Me.TabControl2.Controls.Add(Me.TabGeomtries)
        Me.TabControl2.Controls.Add(Me.TabMeta)
        Me.TabControl2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.TabControl2.Enabled = False
        Me.TabControl2.Location = New System.Drawing.Point(0, 0)
        Me.TabControl2.Name = "TabControl2"
        Me.TabControl2.SelectedIndex = 0
        Me.TabControl2.Size = New System.Drawing.Size(333, 622)
        Me.TabControl2.TabIndex = 0
        '
        'TabGeomtries
        '
        Me.TabGeomtries.Controls.Add(Me.SplitContainer2)
        Me.TabGeomtries.Location = New System.Drawing.Point(4, 22)
        Me.TabGeomtries.Name = "TabGeomtries"
        Me.TabGeomtries.Padding = New System.Windows.Forms.Padding(3)
        Me.TabGeomtries.Size = New System.Drawing.Size(325, 596)
        Me.TabGeomtries.TabIndex = 0
        Me.TabGeomtries.Text = "Geometries"
        Me.TabGeomtries.UseVisualStyleBackColor = True
        '
        'SplitContainer2
        '
        Me.SplitContainer2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer2.Location = New System.Drawing.Point(3, 3)
        Me.SplitContainer2.Name = "SplitContainer2"
        Me.SplitContainer2.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer2.Panel1
        '
        Me.SplitContainer2.Panel1.Controls.Add(Me.GroupBox1)
        '
        'SplitContainer2.Panel2
        '
        Me.SplitContainer2.Panel2.Controls.Add(Me.GroupBox2)
        Me.SplitContainer2.Size = New System.Drawing.Size(319, 590)
        Me.SplitContainer2.SplitterDistance = 284
        Me.SplitContainer2.TabIndex = 0
        '
        'GroupBox1
        '
        Me.GroupBox1.Controls.Add(Me.ViewActual)
        Me.GroupBox1.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GroupBox1.Location = New System.Drawing.Point(0, 0)
        Me.GroupBox1.Name = "GroupBox1"
        Me.GroupBox1.Size = New System.Drawing.Size(319, 284)
        Me.GroupBox1.TabIndex = 0
        Me.GroupBox1.TabStop = False
        Me.GroupBox1.Text = "Project Geometry"
        '
        'ViewActual
        '
        Me.ViewActual.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ViewActual.Enabled = True
        Me.ViewActual.Location = New System.Drawing.Point(3, 16)
        Me.ViewActual.Name = "ViewActual"
        Me.ViewActual.OcxState = CType(resources.GetObject("ViewActual.OcxState"), System.Windows.Forms.AxHost.State)
        Me.ViewActual.Size = New System.Drawing.Size(313, 265)
        Me.ViewActual.TabIndex = 0
        '
        'GroupBox2
        '
        Me.GroupBox2.Controls.Add(Me.ViewLatest)
        Me.GroupBox2.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GroupBox2.Location = New System.Drawing.Point(0, 0)
        Me.GroupBox2.Name = "GroupBox2"
        Me.GroupBox2.Size = New System.Drawing.Size(319, 302)
        Me.GroupBox2.TabIndex = 0
        Me.GroupBox2.TabStop = False
        Me.GroupBox2.Text = "Last Geometry"
        '
        'ViewLatest
        '
        Me.ViewLatest.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ViewLatest.Enabled = True
        Me.ViewLatest.Location = New System.Drawing.Point(3, 16)
        Me.ViewLatest.Name = "ViewLatest"
        Me.ViewLatest.OcxState = CType(resources.GetObject("ViewLatest.OcxState"), System.Windows.Forms.AxHost.State)
        Me.ViewLatest.Size = New System.Drawing.Size(313, 283)
        Me.ViewLatest.TabIndex = 0
        '
        'TabMeta
        '
        Me.TabMeta.Controls.Add(Me.SplitContainer3)
        Me.TabMeta.Location = New System.Drawing.Point(4, 22)
        Me.TabMeta.Name = "TabMeta"
        Me.TabMeta.Padding = New System.Windows.Forms.Padding(3)
        Me.TabMeta.Size = New System.Drawing.Size(325, 596)
        Me.TabMeta.TabIndex = 1
        Me.TabMeta.Text = "Meta Information"
        Me.TabMeta.UseVisualStyleBackColor = True
        '
        'SplitContainer3
        '
        Me.SplitContainer3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SplitContainer3.Location = New System.Drawing.Point(3, 3)
        Me.SplitContainer3.Name = "SplitContainer3"
        Me.SplitContainer3.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'SplitContainer3.Panel1
        '
        Me.SplitContainer3.Panel1.Controls.Add(Me.GroupBox3)
        '
        'SplitContainer3.Panel2
        '
        Me.SplitContainer3.Panel2.Controls.Add(Me.GroupBox4)
        Me.SplitContainer3.Size = New System.Drawing.Size(319, 590)
        Me.SplitContainer3.SplitterDistance = 278
        Me.SplitContainer3.TabIndex = 0
        '
        'GroupBox3
        '
        Me.GroupBox3.Controls.Add(Me.DGActualMeta)
        Me.GroupBox3.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GroupBox3.Location = New System.Drawing.Point(0, 0)
        Me.GroupBox3.Name = "GroupBox3"
        Me.GroupBox3.Size = New System.Drawing.Size(319, 278)
        Me.GroupBox3.TabIndex = 0
        Me.GroupBox3.TabStop = False
        Me.GroupBox3.Text = "Current Meta Informations"
        '
        'DGActualMeta
        '
        Me.DGActualMeta.AllowUserToAddRows = False
        Me.DGActualMeta.AllowUserToDeleteRows = False
        Me.DGActualMeta.AllowUserToOrderColumns = True
        Me.DGActualMeta.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DGActualMeta.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Key, Me.Value})
        Me.DGActualMeta.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DGActualMeta.Location = New System.Drawing.Point(3, 16)
        Me.DGActualMeta.Name = "DGActualMeta"
        Me.DGActualMeta.ReadOnly = True
        Me.DGActualMeta.Size = New System.Drawing.Size(313, 259)
        Me.DGActualMeta.TabIndex = 0
        '
        'Key
        '
        Me.Key.Frozen = True
        Me.Key.HeaderText = "Property"
        Me.Key.Name = "Key"
        Me.Key.ReadOnly = True
        '
        'Value
        '
        Me.Value.Frozen = True
        Me.Value.HeaderText = "Value"
        Me.Value.Name = "Value"
        Me.Value.ReadOnly = True
        Me.Value.Width = 300
        '
        'GroupBox4
        '
        Me.GroupBox4.Controls.Add(Me.DGLatestMeta)
        Me.GroupBox4.Dock = System.Windows.Forms.DockStyle.Fill
        Me.GroupBox4.Location = New System.Drawing.Point(0, 0)
        Me.GroupBox4.Name = "GroupBox4"
        Me.GroupBox4.Size = New System.Drawing.Size(319, 308)
        Me.GroupBox4.TabIndex = 0
        Me.GroupBox4.TabStop = False
        Me.GroupBox4.Text = "Latest Meta Informations"
        '
        'DGLatestMeta
        '
        Me.DGLatestMeta.AllowUserToAddRows = False
        Me.DGLatestMeta.AllowUserToDeleteRows = False
        Me.DGLatestMeta.AllowUserToOrderColumns = True
        Me.DGLatestMeta.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        Me.DGLatestMeta.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.DataGridViewTextBoxColumn1, Me.DataGridViewTextBoxColumn2})
        Me.DGLatestMeta.Dock = System.Windows.Forms.DockStyle.Fill
        Me.DGLatestMeta.Location = New System.Drawing.Point(3, 16)
        Me.DGLatestMeta.Name = "DGLatestMeta"
        Me.DGLatestMeta.ReadOnly = True
        Me.DGLatestMeta.Size = New System.Drawing.Size(313, 289)
        Me.DGLatestMeta.TabIndex = 1
        '
        'DataGridViewTextBoxColumn1
        '
        Me.DataGridViewTextBoxColumn1.Frozen = True
        Me.DataGridViewTextBoxColumn1.HeaderText = "Property"
        Me.DataGridViewTextBoxColumn1.Name = "DataGridViewTextBoxColumn1"
        Me.DataGridViewTextBoxColumn1.ReadOnly = True
        '
        'DataGridViewTextBoxColumn2
        '
        Me.DataGridViewTextBoxColumn2.Frozen = True
        Me.DataGridViewTextBoxColumn2.HeaderText = "Value"
        Me.DataGridViewTextBoxColumn2.Name = "DataGridViewTextBoxColumn2"
        Me.DataGridViewTextBoxColumn2.ReadOnly = True
        Me.DataGridViewTextBoxColumn2.Width = 300
        '
        'fStructure
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(849, 668)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Controls.Add(Me.StatusStrip1)
        Me.Controls.Add(Me.MenuStrip1)
        Me.MainMenuStrip = Me.MenuStrip1
        Me.Name = "fStructure"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Project Structure"
        Me.MenuStrip1.ResumeLayout(False)
        Me.MenuStrip1.PerformLayout()
        Me.LinkContextMenu.ResumeLayout(False)
        Me.tabsComposer.ResumeLayout(False)
        Me.TabProjectStructure.ResumeLayout(False)
        Me.TabUsedDocs.ResumeLayout(False)
        Me.TabSmgList.ResumeLayout(False)
        Me.SmgFilesContextMenu.ResumeLayout(False)
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.ResumeLayout(False)
        Me.TabControl2.ResumeLayout(False)
        Me.TabGeomtries.ResumeLayout(False)
        Me.SplitContainer2.Panel1.ResumeLayout(False)
        Me.SplitContainer2.Panel2.ResumeLayout(False)
        Me.SplitContainer2.ResumeLayout(False)
        Me.GroupBox1.ResumeLayout(False)
        CType(Me.ViewActual, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox2.ResumeLayout(False)
        CType(Me.ViewLatest, System.ComponentModel.ISupportInitialize).EndInit()
        Me.TabMeta.ResumeLayout(False)
        Me.SplitContainer3.Panel1.ResumeLayout(False)
        Me.SplitContainer3.Panel2.ResumeLayout(False)
        Me.SplitContainer3.ResumeLayout(False)
        Me.GroupBox3.ResumeLayout(False)
        CType(Me.DGActualMeta, System.ComponentModel.ISupportInitialize).EndInit()
        Me.GroupBox4.ResumeLayout(False)
        CType(Me.DGLatestMeta, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents StatusStrip1 As System.Windows.Forms.StatusStrip
    Friend WithEvents MenuStrip1 As System.Windows.Forms.MenuStrip
    Friend WithEvents ProjectToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CloseToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ActionsToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents AnalyseToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents LinkContextMenu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ReplaceWithLatestVersionToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ShowProfileCardToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CopyMetafileToWorkingToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CopyGeometryToWorkingToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents CopyMetafileAndGeometryToWorkingToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents tabsComposer As System.Windows.Forms.TabControl
    Friend WithEvents TabProjectStructure As System.Windows.Forms.TabPage
    Friend WithEvents TreeProject As System.Windows.Forms.TreeView
    Friend WithEvents TabUsedDocs As System.Windows.Forms.TabPage
    Friend WithEvents TreeLinks As System.Windows.Forms.TreeView
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents TabControl2 As System.Windows.Forms.TabControl
    Friend WithEvents TabGeomtries As System.Windows.Forms.TabPage
    Friend WithEvents SplitContainer2 As System.Windows.Forms.SplitContainer
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents TabMeta As System.Windows.Forms.TabPage
    Friend WithEvents SplitContainer3 As System.Windows.Forms.SplitContainer
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents AnalyzeMetaToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents DGActualMeta As System.Windows.Forms.DataGridView
    Friend WithEvents Key As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Value As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DGLatestMeta As System.Windows.Forms.DataGridView
    Friend WithEvents DataGridViewTextBoxColumn1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn2 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ViewActual As AxDS3DVIAPlayerActiveXLib.AxDS3DVIAPlayerActiveX
    Friend WithEvents ViewLatest As AxDS3DVIAPlayerActiveXLib.AxDS3DVIAPlayerActiveX
    Friend WithEvents TabSmgList As System.Windows.Forms.TabPage
    Friend WithEvents SmgXmlTree As System.Windows.Forms.TreeView
    Friend WithEvents AnalyzeUsedSmgXMLFilesToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents SmgFilesContextMenu As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents ReplaceFileWithLatestToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
End Class
