Imports System.Web.UI.WebControls
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports System.Data.OleDb
Imports System.Web.UI.HtmlControls
Imports System.Web
Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.Foundation.Specialized
Imports SmarTeam.Std.Web.Specialized
Imports SmarTeam.Std.SystemConfiguration
Imports System.Text.RegularExpressions

''' <summary>
''' Code-behind for a page that shows a project's documents as an on-demand TreeView and passes the
''' picked node's object id, class id and composite name up to the hosting parent page through
''' hidden fields.
''' </summary>
Public Class DocTree
    Inherits System.Web.UI.Page
#Region " Interface Declarations "
#Region " Web Form Designer Generated Code "

    '''<summary>
    '''TreeView1 control.
    '''</summary>
    '''<remarks>
    '''Auto-generated field.
    '''To modify move field declaration from designer file to code-behind file.
    '''</remarks>
    Protected WithEvents TreeView1 As System.Web.UI.WebControls.TreeView

    Private counter As Integer
    Protected SmObject As ISmObject
    Protected SmSession As ISmSession
    ''' <summary>
    ''' Declared without a type, so later calls on it such as RetrieveRelatedDesktopObjects are
    ''' late-bound; Page_Load fills it, and Top-node population depends on it.
    ''' </summary>
    Protected ProjectObject
    Protected ProjectSchedule As ISmObject
    ''' <summary>
    ''' Class names taken from the query string: CN is the document class, LCN the link class
    ''' joining it to the project, and TCN the tree class whose table holds
    ''' par_object_id/son_object_id pairs.
    ''' </summary>
    Protected ClassName, LinkClassName, TreeClassName As String
    ''' <summary>
    ''' ID and Name hold attribute (column) names, not values; they are used both to read object
    ''' data and to build SQL text.
    ''' </summary>
    Protected ID As String
    Protected Name As String
#End Region
#End Region
    ''' <summary>
    ''' Runs on every request, before the TreeView events, so SmSession and ProjectObject are set
    ''' before TreeNodePopulate reads them. Any failure, including a non-numeric oid or cid, ends in
    ''' the single alert at the bottom.
    ''' </summary>
    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Dim ObjectID As Long = Request.QueryString("oid")
            Dim ClassId As Integer = Request.QueryString("cid")

            ClassName = Request.QueryString("CN")
            LinkClassName = Request.QueryString("LCN")
            ID = Request.QueryString("ID")
            Name = Request.QueryString("Name")
            TreeClassName = Request.QueryString("TCN")

            SmSession = SessionUtility.SmSession
            MyNlsUtility = New NlsUtility()
            ' The license check must return the exact expected token; any other text is appended
            ' to the thrown message.
            Dim s As String = IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)
            If s <> "iTiSoK" Then
                Throw New Exception(SmartProjectGetTranslatedMessage(MyNlsUtility, "LBLLICENSE", "It is faild to get license.") & " : " & s)
            End If
            SmObject = SmSession.ObjectStore.RetrieveObject(ClassId, ObjectID)
            If SmObject Is Nothing Then
                Throw New Exception(SmartProjectGetTranslatedMessage(MyNlsUtility, "COMMON.MSG1", "Can't retrieve object."))
            End If
            Try
                ' The object's CN_PROJECT_ID reference is fetched again as the project leaf class,
                ' so project-specific relations are available. A failure in either step becomes
                ' one exception tagged "Reference Project ID".
                ProjectObject = SmObject.GetReferencedObject("CN_PROJECT_ID")
                ProjectObject = SmSession.ObjectStore.RetrieveObject(SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "PRJ_LEAF_CLASS")).ClassId, ProjectObject.ObjectID)
            Catch
                Throw New Exception(SmartProjectGetTranslatedMessage(MyNlsUtility, "COMMON.MSG1", "Can't retrieve object.") & "Reference Project ID")
            End Try

            ' The class name comes from the query string, so it is HTML-encoded before being shown
            ' as the root label.
            TreeView1.Nodes(0).Text = HttpUtility.HtmlEncode(ClassName)
        Catch ex As Exception
            SmShowAlert(Me.Page, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Sends the selection to the parent page. For a child node, the value
    ''' "1024,37,DOC-01¤ýA¤ýRel¤ýSpec" splits into three parts: object id, class id, and the
    ''' composite ID/revision/state/name string. A value with an extra comma in ID or Name yields
    ''' more parts, and nothing is written.
    ''' </summary>
    Private Sub TreeView1_SelectedNodeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TreeView1.SelectedNodeChanged

        If (TreeView1.SelectedNode.Value = "Top") = False Then
            Dim StrArr() As String = Split(TreeView1.SelectedNode.Value, ",")

            If StrArr.Length = 3 Then
                Page.ClientScript.RegisterStartupScript(Me.GetType(), "SmScript1", "<script language='javascript'>parent.document.getElementById('hidSelectedObjectId').value='" & ToScriptString(StrArr(0)) & "';parent.document.getElementById('hidSelectedClassId').value='" & ToScriptString(StrArr(1)) & "';parent.document.getElementById('hidSelectedName').value='" & ToScriptString(StrArr(2)) & "';</script>")
            End If
        Else
            ' Selecting the root resets all three parent hidden fields to "0".
            Page.ClientScript.RegisterStartupScript(Me.GetType(), "SmScript1", "<script language='javascript'>parent.document.getElementById('hidSelectedObjectId').value='" & "0" & "';parent.document.getElementById('hidSelectedClassId').value='" & "0" & "';parent.document.getElementById('hidSelectedName').value='" & "0" & "';</script>")
        End If

    End Sub

    ''' <summary>
    ''' Fills a node when it expands. The Top node lists documents linked to the project; any other
    ''' node lists the children of the object whose id leads its value. The query-string fields are
    ''' read again here when ClassName is empty.
    ''' </summary>
    Private Sub TreeView1_TreeNodePopulate1(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.TreeNodeEventArgs) Handles TreeView1.TreeNodePopulate
        If ClassName Is Nothing Or ClassName = "" Then
            ClassName = Request.QueryString("CN")
            LinkClassName = Request.QueryString("LCN")
            ID = Request.QueryString("ID")
            Name = Request.QueryString("Name")
            TreeClassName = Request.QueryString("TCN")
        End If
        SmSession = SessionUtility.SmSession
        Dim ClassTbleName As String = SmSession.MetaInfo.SmClassByName(ClassName).TableName
        Dim TreeClassTableName As String = SmSession.MetaInfo.SmClassByName(TreeClassName).TableName
        Dim Stateclasstablename As String = SmSession.MetaInfo.SmClassByName("State").TableName
        ' Top-level documents are reached through the project with two query roles: S is the
        ' document class and L is the link class.
        If (e.Node.Value = "Top") Then
            Dim SmQuery As ISmQuery
            SmQuery = SmSession.ObjectStore.NewQuery
            Dim SmQueryDefinition As ISmQueryDefinition = SmQuery.QueryDefinition
            Dim SmQueryResultAttributes As ISmQueryResultAttributes = SmQueryDefinition.Select
            Dim SmQueryRoles As ISmQueryRoles = SmQueryDefinition.Roles
            SmQueryRoles.Add(SmSession.MetaInfo.SmClassByName(ClassName).ClassId, "S")
            SmQueryRoles.Add(SmSession.MetaInfo.SmClassByName(LinkClassName).ClassId, "L")
            SmQueryResultAttributes.Add("OBJECT_ID", "S")
            SmQueryResultAttributes.Add("CLASS_ID", "S")
            ' Only OBJECT_ID and CLASS_ID are selected, so each result is retrieved in full below.
            Dim SmObjects As ISmObjects = ProjectObject.RetrieveRelatedDesktopObjects(SmQueryDefinition)
            If Not SmObjects Is Nothing Then

                Dim SSq As ISmSimpleQuery
                SSq = SmSession.ObjectStore.NewSimpleQuery()
                ' All states are loaded once per Top population into a keyed Collection, so each
                ' document's state id can be turned into a name without a query per row.
                Dim SelectStatement As String = "SELECT OBJECT_ID,TDM_NAME FROM STATE"
                Dim Stateclass As New Collection

                SSq.SelectStatement = SelectStatement
                SSq.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
                SSq.Run()

                For Si As Integer = 0 To SSq.QueryResult.RecordCount - 1

                    ' Keys carry a "K" prefix, and the lookup below builds the same prefix. A
                    ' duplicate OBJECT_ID would make Collection.Add throw.
                    Stateclass.Add(SSq.QueryResult.ValueAsString("TDM_NAME", Si), "K" & SSq.QueryResult.ValueAsString("OBJECT_ID", Si), Nothing, Nothing)

                Next
                SSq.QueryResult.clear()
                SSq = Nothing

                For Scount As Integer = 0 To SmObjects.Count - 1
                    Dim Sn1 As New TreeNode
                    Dim LinkObject As ISmObject = SmObjects.Item(Scount).Clone
                    LinkObject.Retrieve()
                    Dim StateKey As String = "K" & LinkObject.Data.ValueAsString("STATE")
                    Dim StateName As String = ""
                    ' A state id missing from the table leaves StateName empty instead of failing.
                    If Stateclass.Contains(StateKey) Then StateName = CStr(Stateclass(StateKey))
                    ' Same value layout as the SQL branch below, so TreeView1_SelectedNodeChanged
                    ' parses nodes from both branches alike.
                    Sn1.Value = LinkObject.ObjectID & "," & LinkObject.ClassId & "," & LinkObject.Data.ValueAsString(ID) & "¤ý" & LinkObject.Data.ValueAsString("REVISION") & "¤ý" & StateName & "¤ý" & LinkObject.Data.ValueAsString(Name)
                    Sn1.Text = LinkObject.Data.ValueAsString(ID) & " " & LinkObject.Data.ValueAsString(Name)
                    ' Folder-class nodes get a folder icon and expand when clicked, so selecting
                    ' them does not post a selection.
                    If LinkObject.Data.ValueAsString("CLASS_ID") = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "DOC_FOLDER_CLASS")).ClassId Then
                        Sn1.ImageUrl = "images/treeimages/folder_close_16.gif"
                        Sn1.SelectAction = TreeNodeSelectAction.Expand
                    Else
                        Sn1.ImageUrl = "images/treeimages/ctxmsc_cls.gif"

                    End If

                    ' Every node can be expanded; its expansion re-enters this method through the
                    ' Else branch using the object id at the front of its value.
                    Sn1.PopulateOnDemand = True
                    e.Node.ChildNodes.Add(Sn1)

                Next

        End If
        Else

            Dim StrArr() As String = Split(e.Node.Value, ",")

            If Not (StrArr(0) Is Nothing) Then

                SmSession = SessionUtility.SmSession
                Dim SmSimpleQuery As ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
                Dim Zo As String
                Dim ParentObjectId As Long
                ' The parent id must parse as a Long, and ID and Name must look like plain
                ' identifiers, before they are put into the SQL text. Otherwise, or for a database
                ' type not listed, Zo stays Nothing.
                Dim IsSafe As Boolean = Long.TryParse(StrArr(0), ParentObjectId) AndAlso IsColumnName(ID) AndAlso IsColumnName(Name)

                If Not IsSafe Then
                    Zo = Nothing
                ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeMSSQLServer Then
                    ' The LEFT OUTER JOIN keeps children that have no matching state; their STATE
                    ' column comes back empty.
                    Zo = "select a.object_id OBJECT_ID, a.class_id CLASS_ID, a." & ID & ", a.REVISION, c.TDM_NAME AS STATE, a." & Name & " from "
                    Zo = Zo & ClassTbleName & " a INNER JOIN " & TreeClassTableName & " b ON a.object_id = b.son_object_id "
                    Zo = Zo & " LEFT OUTER JOIN " & Stateclasstablename & " c ON a.STATE = c.OBJECT_ID "
                    Zo = Zo & " Where b.par_object_id = " & ParentObjectId
                ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeOracle Then
                    Zo = "select a.object_id OBJECT_ID, a.class_id CLASS_ID, a." & ID & ", a.REVISION, c.TDM_NAME AS STATE, a." & Name & " from "
                    ' Oracle form of the same query; the (+) on c.OBJECT_ID gives the same
                    ' outer-join behavior as the SQL Server branch.
                    Zo = Zo & ClassTbleName & " a, " & TreeClassTableName & " b, " & Stateclasstablename & " c "
                    Zo = Zo & " Where a.object_id = b.son_object_id" _
                  & " And b.par_object_id = " & ParentObjectId
                    Zo = Zo & " And a.STATE = c.OBJECT_ID(+)"
                End If
                SmSimpleQuery.SelectStatement = Zo
                SmSimpleQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
                Try
                    ' A failing query is reported as an alert, and the node is left with no
                    ' children.
                    SmSimpleQuery.Run()
                Catch ex As Exception
                    SmShowAlert(Me.Page, ex, False)
                    Return
                End Try
                For i As Integer = 0 To SmSimpleQuery.QueryResult.RecordCount - 1
                    Dim Sn1 As New TreeNode
                    Sn1.Text = SmSimpleQuery.QueryResult.ValueAsString(ID, i) & " " & SmSimpleQuery.QueryResult.ValueAsString(Name, i)
                    Sn1.Value = SmSimpleQuery.QueryResult.ValueAsString("OBJECT_ID", i) + "," + SmSimpleQuery.QueryResult.ValueAsString("CLASS_ID", i) + "," + SmSimpleQuery.QueryResult.ValueAsString(ID, i) + "¤ý" + SmSimpleQuery.QueryResult.ValueAsString("REVISION", i) + "¤ý" + SmSimpleQuery.QueryResult.ValueAsString("STATE", i) + "¤ý" + SmSimpleQuery.QueryResult.ValueAsString(Name, i)
                    ' Same folder test as the Top branch, reading CLASS_ID as an integer.
                    If SmSimpleQuery.QueryResult.ValueAsInteger("CLASS_ID", i) = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "DOC_FOLDER_CLASS")).ClassId Then
                        Sn1.ImageUrl = "images/treeimages/folder_close_16.gif"
                        Sn1.SelectAction = TreeNodeSelectAction.Expand

                    Else
                        Sn1.ImageUrl = "images/treeimages/ctxmsc_cls.gif"
                    End If
                    Sn1.PopulateOnDemand = True
                    e.Node.ChildNodes.Add(Sn1)

                Next
                SmSimpleQuery.QueryResult.Clear()
                SmSimpleQuery = Nothing
            End If
        End If

    End Sub

    Private Shared Function ToScriptString(ByVal Value As String) As String
        Dim Sb As New System.Text.StringBuilder()
        For Each C As Char In Value
            If Char.IsLetterOrDigit(C) Then
                Sb.Append(C)
            Else
                Sb.Append("\u" & AscW(C).ToString("x4"))
            End If
        Next
        Return Sb.ToString()
    End Function

    ''' <summary>
    ''' Accepts a letter or underscore followed by letters, digits or underscores. "TDM_ID" passes;
    ''' "1X", "a.b" and Nothing fail.
    ''' </summary>
    Private Shared Function IsColumnName(ByVal Value As String) As Boolean
        Return Value IsNot Nothing AndAlso Regex.IsMatch(Value, "^[A-Za-z_][A-Za-z0-9_]*$")
    End Function

End Class
