Imports System.Web
Imports System.Web.Security
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.WebControls.WebControl
Imports System.Web.UI.HtmlControls
Imports System.Xml
Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.Foundation.Specialized
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum

''' <summary>
''' Renders a read-only page for one project task chosen by the query string. The page holds an info
''' table with a schedule status message, a tree of the task's parent nodes, the assigned users, the
''' precedence tasks, up to five deliverable tables, and the PL and issue comments. Page_Load sets
''' SmSession, SelectedTask and MyNlsUtility and then calls the Show methods. Every Show method
''' reads those three fields, so they must be set before any of those methods runs.
''' </summary>
Public Class TaskAttrib
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Session taken from SessionUtility in Page_Load. Every query, class lookup and GetRealName
    ''' call on this page goes through it.
    ''' </summary>
    Private SmSession As ISmSession
    ''' <summary>
    ''' All five flags are reset to False at the start of each request. bInfo becomes True only
    ''' after the whole Try block in Page_Load has finished.
    ''' </summary>
    Private bInfo, bLocation, bProgress, bOperator, bPrecedence As Boolean
    Protected WithEvents tblMsg As System.Web.UI.WebControls.Table
    Protected WithEvents lblMsg As System.Web.UI.WebControls.Label
    Protected WithEvents txtCommentIssue As System.Web.UI.WebControls.TextBox
    Protected WithEvents txtCommentPL As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblDate As System.Web.UI.WebControls.Label
    Protected WithEvents tblOperator As System.Web.UI.WebControls.Table
    Protected WithEvents tblPrecedence As System.Web.UI.WebControls.Table
    Protected WithEvents lblMenuInfo As System.Web.UI.WebControls.Label
    Protected WithEvents lblMenuWBS As System.Web.UI.WebControls.Label
    Protected WithEvents lblMenuCharger As System.Web.UI.WebControls.Label
    Protected WithEvents lblMenuPrec As System.Web.UI.WebControls.Label
    Protected WithEvents lblTaskInfomation As System.Web.UI.WebControls.Label
    Protected WithEvents lblPLComment As System.Web.UI.WebControls.Label
    Protected WithEvents lblIssues As System.Web.UI.WebControls.Label

    ''' <summary>
    ''' Task object loaded from the oid and cid query values. ShowInfo, ShowLocation, ShowOperator,
    ''' ShowPrecedence and ShowDeliverables all read its ObjectId, ClassId or Data, so it must be
    ''' assigned before any of them is called.
    ''' </summary>
    Private SelectedTask As ISmObject

    Protected WithEvents lblPageSubject As System.Web.UI.WebControls.Label
    Protected WithEvents lblPageNav As System.Web.UI.WebControls.Label
    Protected WithEvents lblDeliver As System.Web.UI.WebControls.Label
    Protected WithEvents lblDeliver1 As System.Web.UI.WebControls.Label
    Protected WithEvents lblDeliver2 As System.Web.UI.WebControls.Label
    Protected WithEvents lblDeliver3 As System.Web.UI.WebControls.Label
    Protected WithEvents lblDeliver4 As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' tblDeliver through tblDeliver4 receive the deliverable entries at positions 0 to 4 of the
    ''' configured list, each paired with the caption label of the same suffix.
    ''' </summary>
    Protected WithEvents tblDeliver As System.Web.UI.WebControls.Table
    Protected WithEvents tblDeliver1 As System.Web.UI.WebControls.Table
    Protected WithEvents tblDeliver2 As System.Web.UI.WebControls.Table
    Protected WithEvents tblDeliver3 As System.Web.UI.WebControls.Table
    Protected WithEvents tblDeliver4 As System.Web.UI.WebControls.Table

    ''' <summary>
    ''' Translation helper created once per request in Page_Load. It is passed to every
    ''' SmartProjectGetTranslatedMessage call, together with a key and an English default text.
    ''' </summary>
    Private MyNlsUtility As NlsUtility

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Private designerPlaceholderDeclaration As System.Object
    ''' <summary>
    ''' Filled by ShowLocation with a chain of nodes whose Value is "objectId,classId". Its
    ''' SelectedNodeChanged handler splits that value to navigate.
    ''' </summary>
    Protected WithEvents TreeView1 As System.Web.UI.WebControls.TreeView

    ''' <summary>
    ''' Runs before Page_Load. InitializeComponent has an empty body here, so no state is prepared
    ''' at this stage.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Web 窗体设计器要求此调用。
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Builds the whole page on every request: headers, translated captions, session and licence
    ''' check, task lookup, then the Show methods and the deliverable tables. Any exception along
    ''' the way is shown as an alert instead of the page content that follows it.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim Ret As String, ClassId As Integer, PageName As String, ObjectId As Long
        Dim Task As ISmObject
        Try
            ' These three headers mark the response as not cacheable and already expired, so each
            ' visit reloads the current task data instead of showing a stored copy.
            Response.AddHeader("Cache-Control", "no-cache")
            Response.AddHeader("Expires", "-1")
            Response.AddHeader("Pragma", "no-cache")
            'Put user code to initialize the page here
            MyNlsUtility = New NlsUtility
            ' Each caption is looked up by an NLS key. The third argument is the English default
            ' text passed with that key.
            lblMenuInfo.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKATTRIB.MENUINFO", "Infomation")
            lblMenuWBS.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKATTRIB.MENUWBS", "WBS")
            lblMenuCharger.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKATTRIB.MENUCHARGER", "Charger")
            lblMenuPrec.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKATTRIB.MENUPREC", "Precedence Task")
            lblTaskInfomation.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKATTRIB.LBLTASKINFOMATION", "Task Infomation")
            lblPLComment.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKATTRIB.LBLPLCOMMENT", "PL Comment")
            lblIssues.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKATTRIB.LBLISSUES", "Issues &amp; Solutions")
            bInfo = False
            bLocation = False
            bProgress = False
            bOperator = False
            bPrecedence = False

            ' The same assignment appears twice. Both lines read SessionUtility.SmSession into the
            ' field that the Show methods use.
            SmSession = SessionUtility.SmSession
            SmSession = SessionUtility.SmSession

            ' IsItOK must return exactly the marker string compared below. Any other return value
            ' is appended to the thrown message, so the Catch block reports it and nothing after
            ' this check runs.
            Ret = IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)
            If Ret <> "iTiSoK" Then
                Throw New Exception(SmartProjectGetTranslatedMessage(MyNlsUtility, "LBLLICENSE", "It is faild to get license.") & " : " & Ret)
            End If

            ' The values are converted implicitly to Long and Integer. A non-numeric oid or cid
            ' throws here, and the error ends up in the alert.
            ObjectId = Request.QueryString.Item("oid")
            ClassId = Request.QueryString.Item("cid")
            PageName = Request.QueryString.Item("nb")

            ' When no object matches the class and object id, the method returns early. The menu
            ' captions set above remain, but the tables stay empty and lblDate is never filled.
            SelectedTask = SmSession.ObjectStore.RetrieveObject(ClassId, ObjectId)
            If SelectedTask Is Nothing = True Then
                Exit Sub
            End If
            lblPageSubject.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKATTRIB.PAGESUBJECT", "Task Attribute")
            ' The nav label starts with the same text as the page subject and then gets a prefix
            ' below.
            lblPageNav.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKATTRIB.PAGESUBJECT", "Task Attribute")

            ' A non-empty nb value is HTML-encoded and becomes the first breadcrumb step. For
            ' example, nb "My Tasks" with the default text gives "My Tasks>Task Attribute";
            ' without nb, the fixed "Smart Project" step is used.
            If PageName <> "" Then
                lblPageNav.Text = Server.HtmlEncode(PageName) & ">" & lblPageNav.Text
            Else
                lblPageNav.Text = "Smart Project>" & lblPageNav.Text
            End If

            ' All five deliverable captions start hidden. The loop below makes a caption visible
            ' only when the configured list has an entry at that position, so the remaining tables
            ' have no rows and no caption.
            lblDeliver.Visible = False
            lblDeliver1.Visible = False
            lblDeliver2.Visible = False
            lblDeliver3.Visible = False
            lblDeliver4.Visible = False

            ' The order is info table, location tree, users, then precedence tasks. An exception
            ' in one of them skips every later step, including the deliverables and the date
            ' label.
            ShowInfo()
            ShowLocation()
            ShowOperator()
            ShowPrecedence()

            Dim DeliverableXML As XmlElement
            ' Each child of the configured "deliverables" element describes one deliverable kind.
            ' It must contain the elements targetClassName, linkClassName, ID, Name and NLSKey,
            ' because each one is read with Item(...).InnerText and a missing element makes that
            ' read throw.
            DeliverableXML = GetRealXML(SmSession, "deliverables")
            ' The child's position selects a fixed table and label pair: 0 goes to tblDeliver, 1
            ' to tblDeliver1, up to 4 to tblDeliver4. Children at position 5 or later match no
            ' Case and are skipped. With three children, only the first three pairs are shown.
            For i As Integer = 0 To DeliverableXML.ChildNodes.Count - 1
                Select Case i
                    Case 0
                        ' targetClassName and linkClassName are class names that ShowDeliverables
                        ' resolves to table names. ID and Name are column names that it splices
                        ' into its query.
                        ShowDeliverables(DeliverableXML.ChildNodes(i).Item("targetClassName").InnerText, _
                                        DeliverableXML.ChildNodes(i).Item("linkClassName").InnerText, _
                                        DeliverableXML.ChildNodes(i).Item("ID").InnerText, _
                                        DeliverableXML.ChildNodes(i).Item("Name").InnerText, _
                                        tblDeliver)
                        ' The caption text comes from the entry's own NLSKey. Each position has
                        ' its own default text.
                        lblDeliver.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, DeliverableXML.ChildNodes(i).Item("NLSKey").InnerText, "Deliverables")
                        lblDeliver.Visible = True
                    Case 1
                        ShowDeliverables(DeliverableXML.ChildNodes(i).Item("targetClassName").InnerText, _
                                        DeliverableXML.ChildNodes(i).Item("linkClassName").InnerText, _
                                        DeliverableXML.ChildNodes(i).Item("ID").InnerText, _
                                        DeliverableXML.ChildNodes(i).Item("Name").InnerText, _
                                        tblDeliver1)
                        lblDeliver1.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, DeliverableXML.ChildNodes(i).Item("NLSKey").InnerText, "Deliverables1")
                        lblDeliver1.Visible = True
                    Case 2
                        ShowDeliverables(DeliverableXML.ChildNodes(i).Item("targetClassName").InnerText, _
                                        DeliverableXML.ChildNodes(i).Item("linkClassName").InnerText, _
                                        DeliverableXML.ChildNodes(i).Item("ID").InnerText, _
                                        DeliverableXML.ChildNodes(i).Item("Name").InnerText, _
                                        tblDeliver2)
                        lblDeliver2.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, DeliverableXML.ChildNodes(i).Item("NLSKey").InnerText, "Deliverables2")
                        lblDeliver2.Visible = True
                    Case 3
                        ShowDeliverables(DeliverableXML.ChildNodes(i).Item("targetClassName").InnerText, _
                                        DeliverableXML.ChildNodes(i).Item("linkClassName").InnerText, _
                                        DeliverableXML.ChildNodes(i).Item("ID").InnerText, _
                                        DeliverableXML.ChildNodes(i).Item("Name").InnerText, _
                                        tblDeliver3)
                        lblDeliver3.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, DeliverableXML.ChildNodes(i).Item("NLSKey").InnerText, "Deliverables3")
                        lblDeliver3.Visible = True
                    Case 4
                        ShowDeliverables(DeliverableXML.ChildNodes(i).Item("targetClassName").InnerText, _
                                        DeliverableXML.ChildNodes(i).Item("linkClassName").InnerText, _
                                        DeliverableXML.ChildNodes(i).Item("ID").InnerText, _
                                        DeliverableXML.ChildNodes(i).Item("Name").InnerText, _
                                        tblDeliver4)
                        lblDeliver4.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, DeliverableXML.ChildNodes(i).Item("NLSKey").InnerText, "Deliverables4")
                        lblDeliver4.Visible = True
                End Select
            Next

            ' These two steps are reached only when every step above succeeded, so a visible date
            ' means the page was built completely.
            bInfo = True
            lblDate.Text = DateTime.Now.ToLongDateString
        Catch ex As Exception
            ' Catches every failure above: the licence check, a bad query value, a query error or
            ' a malformed deliverable entry. SmShowAlert reports it on the page.
            SmShowAlert(Page, ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the location tree. A stored procedure fills the work table tn_pms_imp for this task,
    ''' user and session. A select then reads the parent and child pairs back, ordered by level, and
    ''' nests them into one chain of TreeView nodes. Finally the work rows are deleted so they are
    ''' not read again.
    ''' </summary>
    Private Sub ShowLocation()
        Dim ClassId, level, ret, i As Integer, query As ISmSimpleQuery, sql As String = "", son As Integer
        Dim tryPmsId As String, tryPmsName As String, tryObjectId As String, tryClassId As String
        Dim tryPmsProgress As String
        Dim NodeProject, NodeSon1 As TreeNode

        ' Class ids are resolved from configured logical names through GetRealName rather than
        ' fixed class names.
        ClassId = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PMS_CLASS")).ClassId
        son = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "TASK_CLASS")).ClassId

        query = SmSession.ObjectStore.NewSimpleQuery
        query.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct

        ' Only the call syntax differs per database: exec for SQL Server, call with parentheses
        ' for Oracle. Both pass the task object id, the user id and the quoted session name, the
        ' same keys that the select and delete below use to filter tn_pms_imp.
        If SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeMSSQLServer Then
            sql = "exec pms_tree_imp " & SelectedTask.ObjectId & ","
            sql = sql & SmSession.UserMetaInfo.UserId & ","
            sql = sql & "'" & SmSession.SessionName & "'"
        ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeOracle Then
            sql = "call pms_tree_imp (" & SelectedTask.ObjectId & ","
            sql = sql & SmSession.UserMetaInfo.UserId & ","
            sql = sql & "'" & SmSession.SessionName & "')"
        End If

        ret = SmSession.DatabaseConnection.ExecSQL3(sql)
        ' The commit follows the procedure call so that its rows are committed before the separate
        ' query object below reads them.
        SmSession.DatabaseConnection.TransactionCommit()

        ' Each result row pairs a parent node b with a child node c of tn_pms, as linked by one
        ' tn_pms_imp row. The descending ilevel order puts the highest level first, and the loop
        ' below relies on that order to nest nodes from the top down. Both database branches build
        ' identical text.
        If SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeMSSQLServer Then
            sql = "select a.ilevel, b.class_id, b.object_id as object_id, b." & GetRealName(SmSession, "PMS_ID") & ", b." & GetRealName(SmSession, "PMS_NAME") & ","
            sql = sql & "c.class_id as son_class_id, c.object_id as son_object_id,"
            sql = sql & "c." & GetRealName(SmSession, "PMS_ID") & " as son_pms_id, c." & GetRealName(SmSession, "PMS_NAME") & " as son_pms_name,"
            sql = sql & "c.cn_progress as son_progress"
            sql = sql & " from tn_pms_imp a, tn_pms b, tn_pms c"
            sql = sql & " where a.user_id = " & SmSession.UserMetaInfo.UserId
            sql = sql & " and a.session_name = '" + SmSession.SessionName & "'"
            sql = sql & " and b.object_id = a.par_object_id"
            sql = sql & " and c.object_id = a.son_object_id"
            sql = sql & " order by a.ilevel desc"
        ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeOracle Then
            sql = "select a.ilevel, b.class_id, b.object_id as object_id, b." & GetRealName(SmSession, "PMS_ID") & ", b." & GetRealName(SmSession, "PMS_NAME") & ","
            sql = sql & "c.class_id as son_class_id, c.object_id as son_object_id,"
            sql = sql & "c." & GetRealName(SmSession, "PMS_ID") & " as son_pms_id, c." & GetRealName(SmSession, "PMS_NAME") & " as son_pms_name,"
            sql = sql & "c.cn_progress as son_progress"
            sql = sql & " from tn_pms_imp a, tn_pms b, tn_pms c"
            sql = sql & " where a.user_id = " & SmSession.UserMetaInfo.UserId
            sql = sql & " and a.session_name = '" + SmSession.SessionName & "'"
            sql = sql & " and b.object_id = a.par_object_id"
            sql = sql & " and c.object_id = a.son_object_id"
            sql = sql & " order by a.ilevel desc"
        End If

        query.SelectStatement = sql
        query.Run()
        level = query.QueryResult.RecordCount
        If level > 0 Then
            NodeProject = New TreeNode

            ' The root node comes from the parent columns of the first row. i has not been
            ' assigned yet, so it is 0 and tryObjectId also reads row 0.
            tryPmsId = query.QueryResult.ValueAsString(GetRealName(SmSession, "PMS_ID"), 0)
            tryPmsName = query.QueryResult.ValueAsString(GetRealName(SmSession, "PMS_NAME"), 0)
            tryObjectId = query.QueryResult.ValueAsString("OBJECT_ID", i) & "," & query.QueryResult.ValueAsString("CLASS_ID", i)

            NodeProject.Text = tryPmsName
            ' A node Value always has the form "objectId,classId". TreeView1_SelectedNodeChanged
            ' depends on exactly this format.
            NodeProject.Value = tryObjectId
            NodeProject.ImageUrl = "images/treeimages/tasks.gif"
            TreeView1.Nodes.Add(NodeProject)

            ' Each row's child node is added under the previous node and then becomes the parent
            ' for the next row, so the result is a single chain, not a wide tree. For example,
            ' three rows give root, then son0, son1 and son2, each nested in the one before and
            ' each parent expanded.
            For i = 0 To level - 1
                tryPmsId = query.QueryResult.ValueAsString("SON_PMS_ID", i)
                ' The displayed text is the child's name, a space and its progress value.
                tryPmsName = query.QueryResult.ValueAsString("SON_PMS_NAME", i) & " " & query.QueryResult.ValueAsString("SON_PROGRESS", i)
                tryPmsProgress = query.QueryResult.ValueAsString(GetRealName(SmSession, "PMS_ID"), i)
                tryObjectId = query.QueryResult.ValueAsString("SON_OBJECT_ID", i) & "," & query.QueryResult.ValueAsString("SON_CLASS_ID", i)

                NodeSon1 = New TreeNode
                ' A child of the configured task class gets task.gif and any other class gets
                ' event.gif. Apart from the icon, the two branches are identical.
                If query.QueryResult.ValueAsInteger("SON_CLASS_ID", i) = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "TASK_CLASS")).ClassId Then
                    NodeSon1.Value = tryObjectId
                    NodeSon1.Text = tryPmsName
                    NodeSon1.ImageUrl = "images/treeimages/task.gif"
                    NodeProject.ChildNodes.Add(NodeSon1)
                    NodeProject.Expanded = True
                Else
                    NodeSon1.Value = tryObjectId
                    NodeSon1.Text = tryPmsName
                    NodeSon1.ImageUrl = "images/treeimages/event.gif"
                    NodeProject.ChildNodes.Add(NodeSon1)
                    NodeProject.Expanded = True
                End If
                NodeProject = NodeSon1
            Next

            query.QueryResult.Clear()
        End If

        ' Removes this user's and session's work rows and commits the delete. This way the rows
        ' built for this request are not read again by a later select for the same user and
        ' session.
        sql = "delete from tn_pms_imp"
        sql = sql & " where user_id = " & SmSession.UserMetaInfo.UserId
        sql = sql & " and session_name = '" & SmSession.SessionName & "'"
        ret = SmSession.DatabaseConnection.ExecSQL3(sql)
        SmSession.DatabaseConnection.TransactionCommit()

    End Sub

    ''' <summary>
    ''' Lists the users assigned to the selected task. It joins the task-user link table to users on
    ''' the related user id, builds one header row and one data row per user in tblOperator, and
    ''' makes each row open that user's object on double click.
    ''' </summary>
    Private Sub ShowOperator()
        Dim rowCount, i As Integer
        Dim query As ISmSimpleQuery
        Dim sql As String = "", tryOid, tryCid As String
        Dim tblRow As TableRow, tblcell As TableCell

        query = SmSession.ObjectStore.NewSimpleQuery
        query.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct

        ' object_id and class_id are the user's own ids. They are not shown as columns; they feed
        ' the double-click link of each row.
        sql = "select b.login, b.last_name, b.first_name, a.cn_prate, b.user_division, b.user_phone, b.user_email, b.object_id, b.class_id"
        sql = sql & " from pms_taskuser a, users b"
        sql = sql & " where a.cn_reluser_id = b.object_id"
        sql = sql & " and a.cn_task_id = " & SelectedTask.ObjectId

        query.SelectStatement = sql
        query.Run()
        rowCount = query.QueryResult.RecordCount

        ' With no assigned users, tblOperator gets neither a header nor any style, so it renders
        ' empty.
        If rowCount > 0 Then
            ' The other tables on this page receive the same style pair: a table-layout value and
            ' a behavior file attached through the CSS behavior property.
            tblOperator.Style.Add("table-layout", "scroll")
            tblOperator.Style.Add("behavior", "url(behavior/sort2.htc)")

            ' Header
            tblRow = New TableRow
            tblcell = New TableCell
            tblcell.Controls.Add(New LiteralControl(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKATTRIB.LBLTABLEOPERATORHEAD1", "Login")))
            tblcell.Width = Unit.Pixel(110)
            tblcell.Wrap = False
            tblcell.CssClass = "headTab3"
            tblcell.Wrap = False
            tblRow.Cells.Add(tblcell)

            tblcell = New TableCell
            tblcell.Controls.Add(New LiteralControl(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKATTRIB.LBLTABLEOPERATORHEAD2", "Name")))
            tblcell.CssClass = "headTab3"
            tblcell.Wrap = False
            tblRow.Cells.Add(tblcell)

            tblcell = New TableCell
            tblcell.Controls.Add(New LiteralControl(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKATTRIB.LBLTABLEOPERATORHEAD3", "Participation Ratio")))
            tblcell.CssClass = "headTab3"
            tblcell.Style.Add("letter-spacing", "-0.1em")
            tblcell.Wrap = False
            tblRow.Cells.Add(tblcell)

            tblcell = New TableCell
            tblcell.Controls.Add(New LiteralControl(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKATTRIB.LBLTABLEOPERATORHEAD4", "Dept")))
            tblcell.CssClass = "headTab3"
            tblcell.Wrap = False
            tblRow.Cells.Add(tblcell)

            tblcell = New TableCell
            tblcell.Controls.Add(New LiteralControl(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKATTRIB.LBLTABLEOPERATORHEAD5", "Tel")))
            tblcell.CssClass = "headTab3"
            tblcell.Wrap = False
            tblRow.Cells.Add(tblcell)

            tblcell = New TableCell
            tblcell.Controls.Add(New LiteralControl(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKATTRIB.LBLTABLEOPERATORHEAD6", "E-Mail")))
            tblcell.CssClass = "headTab3"
            tblcell.Wrap = False
            tblRow.Cells.Add(tblcell)
            tblOperator.Rows.Add(tblRow)

            ' Rows
            For i = 0 To rowCount - 1
                tblRow = New TableRow
                ' A single click calls fnClick2. A double click calls fnLinkURL with a window name
                ' made of "scn_" and a new Guid, then the user's object id and class id. Because a
                ' new Guid is created for each row, every row passes a different name.
                tblRow.Attributes.Add("onclick", "fnClick2()")
                tblRow.Attributes.Add("ondblclick", "fnLinkURL('" & "scn_" + System.Guid.NewGuid().ToString & "'," & query.QueryResult.ValueAsString("OBJECT_ID", i) & "," & query.QueryResult.ValueAsString("CLASS_ID", i) & ")")

                tblcell = New TableCell
                ' Text values from the users table are HTML-encoded before they are written as
                ' literal markup. The participation rate column is written as returned.
                tblcell.Controls.Add(New LiteralControl("<img src='images/user.gif' width='14' height='14' border='0' align='absmiddle'> " & Server.HtmlEncode(query.QueryResult.ValueAsString("LOGIN", i))))
                tblcell.CssClass = "off"
                tblcell.Wrap = False
                tblRow.Cells.Add(tblcell)

                tblcell = New TableCell
                tblcell.Controls.Add(New LiteralControl(Server.HtmlEncode(query.QueryResult.ValueAsString("LAST_NAME", i) & "," & query.QueryResult.ValueAsString("FIRST_NAME", i))))
                tblcell.CssClass = "off"
                tblcell.Wrap = False
                tblRow.Cells.Add(tblcell)

                tblcell = New TableCell
                tblcell.Controls.Add(New LiteralControl(query.QueryResult.ValueAsString("CN_PRATE", i)))
                tblcell.CssClass = "off"
                tblcell.Wrap = False
                tblRow.Cells.Add(tblcell)

                tblcell = New TableCell
                tblcell.Controls.Add(New LiteralControl(Server.HtmlEncode(query.QueryResult.ValueAsString("USER_DIVISION", i))))
                tblcell.CssClass = "off"
                tblcell.Wrap = False
                tblRow.Cells.Add(tblcell)

                tblcell = New TableCell
                tblcell.Controls.Add(New LiteralControl(Server.HtmlEncode(query.QueryResult.ValueAsString("USER_PHONE", i))))
                tblcell.CssClass = "off"
                tblcell.Wrap = False
                tblRow.Cells.Add(tblcell)

                tblcell = New TableCell
                tblcell.Controls.Add(New LiteralControl(Server.HtmlEncode(query.QueryResult.ValueAsString("USER_EMAIL", i))))
                tblcell.CssClass = "off"
                tblcell.Wrap = False
                tblRow.Cells.Add(tblcell)

                tblOperator.Rows.Add(tblRow)
            Next

            query.QueryResult.Clear()
        End If
        query = Nothing
    End Sub

    ''' <summary>
    ''' Lists the tasks related to the selected task through pms_prectask, with their relation, plan
    ''' and actual dates, duration and progress. Rows are built in tblPrecedence, and an icon shows
    ''' whether each related object is a schedule or a task.
    ''' </summary>
    Private Sub ShowPrecedence()
        Dim rowCount, i, classId As Integer
        Dim query As ISmSimpleQuery
        Dim sql As String = "", tryOid, tryCid, tryPMSId As String
        Dim tblRow As TableRow, tblcell As TableCell

        Dim Impid As Guid
        ' The schedule class is looked up by the literal name "Schedule", while the task class
        ' uses the configured name, as in ShowLocation.
        Dim ScheduleClass As Integer = SmSession.MetaInfo.SmClassByName("Schedule").ClassId
        Dim TaskClass As Integer = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "TASK_CLASS")).ClassId

        query = SmSession.ObjectStore.NewSimpleQuery
        query.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
        ' Both branches return each date as ten characters in yyyy-mm-dd form. SQL Server uses
        ' style 120 cut to varchar(10); Oracle uses to_char. The cells below can therefore write
        ' the values directly, whatever the database type.
        If SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeMSSQLServer Then
            sql = "select b.class_id, b.object_id, b." & GetRealName(SmSession, "PMS_ID") & ", b." & GetRealName(SmSession, "PMS_NAME") & ","
            sql += "convert(varchar(10), b.cn_plan_start, 120) as cn_plan_start,"
            sql += "convert(varchar(10), b.cn_plan_end, 120) as cn_plan_end,"
            sql += "b.cn_term,b.cn_progress,"
            sql += "convert(varchar(10), b.cn_result_start, 120) as cn_result_start,"
            sql += "convert(varchar(10), b.cn_result_end, 120) as cn_result_end,"
            sql += "a.cn_relation"
            sql += " from pms_prectask a, tn_pms b where a.cn_reltask_id = b.object_id"
            sql += " and cn_task_id = " & SelectedTask.ObjectId
        ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeOracle Then
            sql = "select b.class_id, b.object_id, b." & GetRealName(SmSession, "PMS_ID") & ", b." & GetRealName(SmSession, "PMS_NAME") & ","
            sql += "to_char(b.cn_plan_start, 'yyyy-mm-dd') as cn_plan_start,"
            sql += "to_char(b.cn_plan_end, 'yyyy-mm-dd') as cn_plan_end,"
            sql += "b.cn_term,b.cn_progress,"
            sql += "to_char(b.cn_result_start, 'yyyy-mm-dd') as cn_result_start,"
            sql += "to_char(b.cn_result_end, 'yyyy-mm-dd') as cn_result_end,"
            sql += "a.cn_relation"
            sql += " from pms_prectask a, tn_pms b where a.cn_reltask_id = b.object_id"
            sql += " and cn_task_id = " & SelectedTask.ObjectId
        End If

        query.SelectStatement = sql
        query.Run()
        rowCount = query.QueryResult.RecordCount

        ' With no related tasks, the table is left without a header or rows.
        If rowCount > 0 Then
            tblPrecedence.Style.Add("table-layout", "scroll")
            tblPrecedence.Style.Add("behavior", "url(behavior/sort2.htc)")

            ' Header
            tblRow = New TableRow
            tblcell = New TableCell
            tblcell.Controls.Add(New LiteralControl(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKATTRIB.LBLTABLEPRECEDENCEHEAD1", "Task ID")))
            tblcell.Width = Unit.Pixel(110)
            tblcell.Wrap = False
            tblcell.CssClass = "headTab4"
            tblcell.Wrap = False
            tblRow.Cells.Add(tblcell)

            tblcell = New TableCell
            tblcell.Controls.Add(New LiteralControl(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKATTRIB.LBLTABLEPRECEDENCEHEAD2", "Task Name")))
            tblcell.CssClass = "headTab4"
            tblcell.Wrap = False
            tblRow.Cells.Add(tblcell)

            tblcell = New TableCell
            tblcell.Controls.Add(New LiteralControl(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKATTRIB.LBLTABLEPRECEDENCEHEAD3", "Precedence Info")))
            tblcell.CssClass = "headTab4"
            tblcell.Style.Add("letter-spacing", "-0.1em")
            tblcell.Wrap = False
            tblRow.Cells.Add(tblcell)

            tblcell = New TableCell
            tblcell.Controls.Add(New LiteralControl(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKATTRIB.LBLTABLEPRECEDENCEHEAD4", "Plan Start Date")))
            tblcell.CssClass = "headTab4"
            tblcell.Style.Add("letter-spacing", "-0.1em")
            tblcell.Wrap = False
            tblRow.Cells.Add(tblcell)

            tblcell = New TableCell
            tblcell.Controls.Add(New LiteralControl(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKATTRIB.LBLTABLEPRECEDENCEHEAD5", "Plan End Date")))
            tblcell.CssClass = "headTab4"
            tblcell.Style.Add("letter-spacing", "-0.1em")
            tblcell.Wrap = False
            tblRow.Cells.Add(tblcell)

            tblcell = New TableCell
            tblcell.Controls.Add(New LiteralControl(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKATTRIB.LBLTABLEPRECEDENCEHEAD6", "Duration")))
            tblcell.CssClass = "headTab4"
            tblcell.Wrap = False
            tblRow.Cells.Add(tblcell)

            tblcell = New TableCell
            tblcell.Controls.Add(New LiteralControl(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKATTRIB.LBLTABLEPRECEDENCEHEAD7", "Progress Ratio")))
            tblcell.CssClass = "headTab4"
            tblcell.Style.Add("letter-spacing", "-0.1em")
            tblcell.Wrap = False
            tblRow.Cells.Add(tblcell)

            tblcell = New TableCell
            tblcell.Controls.Add(New LiteralControl(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKATTRIB.LBLTABLEPRECEDENCEHEAD8", "Actual start Date")))
            tblcell.CssClass = "headTab4"
            tblcell.Style.Add("letter-spacing", "-0.1em")
            tblcell.Wrap = False
            tblRow.Cells.Add(tblcell)

            tblcell = New TableCell
            tblcell.Controls.Add(New LiteralControl(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKATTRIB.LBLTABLEPRECEDENCEHEAD9", "Actual End Date")))
            tblcell.CssClass = "headTab4"
            tblcell.Style.Add("letter-spacing", "-0.1em")
            tblcell.Wrap = False
            tblRow.Cells.Add(tblcell)
            tblPrecedence.Rows.Add(tblRow)

            ' Rows
            For i = 0 To rowCount - 1
                tryPMSId = query.QueryResult.ValueAsString(GetRealName(SmSession, "PMS_ID"), i)
                ' The class id text is converted implicitly to Integer so it can be matched
                ' against the two class ids looked up at the top.
                classId = query.QueryResult.ValueAsString("CLASS_ID", i)

                tblRow = New TableRow
                tblRow.Attributes.Add("onclick", "fnClick2()")
                tblRow.Attributes.Add("ondblclick", "fnLinkURL('" & "scn_" + System.Guid.NewGuid().ToString & "'," & query.QueryResult.ValueAsString("OBJECT_ID", i) & "," & query.QueryResult.ValueAsString("CLASS_ID", i) & ")")

                tblcell = New TableCell
                ' Schedule objects get tasks.gif, task objects get task.gif and other classes get
                ' no icon. If both lookups returned the same id, the first Case would win.
                Select Case classId
                    Case ScheduleClass
                        tblcell.Controls.Add(New LiteralControl("<img src='images/treeimages/tasks.gif' width='16' height='16' border='0' align='absmiddle'> " & tryPMSId))
                    Case TaskClass
                        tblcell.Controls.Add(New LiteralControl("<img src='images/treeimages/task.gif' width='16' height='16' border='0' align='absmiddle'> " & tryPMSId))
                    Case Else
                        tblcell.Controls.Add(New LiteralControl(tryPMSId))
                End Select
                tblcell.CssClass = "off"
                tblcell.Wrap = False
                tblRow.Cells.Add(tblcell)

                tblcell = New TableCell
                tblcell.Controls.Add(New LiteralControl(Server.HtmlEncode(query.QueryResult.ValueAsString(GetRealName(SmSession, "PMS_NAME"), i))))
                tblcell.CssClass = "off"
                tblcell.Wrap = False
                tblRow.Cells.Add(tblcell)

                tblcell = New TableCell
                tblcell.Controls.Add(New LiteralControl(query.QueryResult.ValueAsString("CN_RELATION", i)))
                tblcell.CssClass = "off"
                tblcell.Wrap = False
                tblRow.Cells.Add(tblcell)

                tblcell = New TableCell
                tblcell.Controls.Add(New LiteralControl(query.QueryResult.ValueAsString("CN_PLAN_START", i)))
                tblcell.CssClass = "off"
                tblcell.Wrap = False
                tblRow.Cells.Add(tblcell)

                tblcell = New TableCell
                tblcell.Controls.Add(New LiteralControl(query.QueryResult.ValueAsString("CN_PLAN_END", i)))
                tblcell.CssClass = "off"
                tblcell.Wrap = False
                tblRow.Cells.Add(tblcell)

                tblcell = New TableCell
                tblcell.Controls.Add(New LiteralControl(query.QueryResult.ValueAsString("CN_TERM", i)))
                tblcell.CssClass = "off"
                tblcell.Wrap = False
                tblRow.Cells.Add(tblcell)

                tblcell = New TableCell
                tblcell.Controls.Add(New LiteralControl(query.QueryResult.ValueAsString("CN_PROGRESS", i)))
                tblcell.CssClass = "off"
                tblcell.Wrap = False
                tblRow.Cells.Add(tblcell)

                tblcell = New TableCell
                tblcell.Controls.Add(New LiteralControl(query.QueryResult.ValueAsString("CN_RESULT_START", i)))
                tblcell.CssClass = "off"
                tblcell.Wrap = False
                tblRow.Cells.Add(tblcell)

                tblcell = New TableCell
                tblcell.Controls.Add(New LiteralControl(query.QueryResult.ValueAsString("CN_RESULT_END", i)))
                tblcell.CssClass = "off"
                tblcell.Wrap = False
                tblRow.Cells.Add(tblcell)

                tblPrecedence.Rows.Add(tblRow)
            Next

            query.QueryResult.Clear()
        End If
        query = Nothing
    End Sub

    ''' <summary>
    ''' Lists objects of one deliverable class that are linked to the selected task through the
    ''' given link class. ClassName and LinkClassName are resolved to table names. ID and Name are
    ''' column names used both in the select list and when reading values. The rows go into
    ''' RefTable, the table chosen by Page_Load for this entry's position.
    ''' </summary>
    Private Sub ShowDeliverables(ByVal ClassName As String, ByVal LinkClassName As String, ByVal ID As String, ByVal Name As String, ByRef RefTable As Table)
        Dim rowCount, i As Integer
        Dim query As ISmSimpleQuery
        Dim sql As String = ""
        Dim tableName, linkTableName As Object
        Dim Impid As Guid
        Dim tblRow As TableRow, tblcell As TableCell

        ' SmClassByName turns each class name into its database table name. These names and the ID
        ' and Name columns are spliced directly into the SQL text.
        linkTableName = SmSession.MetaInfo.SmClassByName(LinkClassName).TableName
        tableName = SmSession.MetaInfo.SmClassByName(ClassName).TableName

        query = SmSession.ObjectStore.NewSimpleQuery
        query.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct

        ' The state is joined as an outer join (LEFT OUTER JOIN on SQL Server, (+) on Oracle), so
        ' deliverables without a state still appear with an empty state. The SQL Server branch
        ' adds "WHERE d.OBJECT_ID IS NOT NULL" so that both branches end in a WHERE clause that
        ' the shared " AND ..." text below can extend.
        If SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeMSSQLServer Then
            sql = "SELECT d.OBJECT_ID, d.CLASS_ID, d." & ID & ", dp.CN_WEIGHT, d.REVISION, d." & Name & ", s.TDM_NAME AS STATE"
            sql += " FROM " & tableName & " d LEFT OUTER JOIN STATE s ON d.STATE = s.OBJECT_ID, " & linkTableName & " dp"
            sql += " WHERE d.OBJECT_ID IS NOT NULL"
        ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeOracle Then
            sql = "SELECT d.OBJECT_ID, d.CLASS_ID, d." & ID & ", dp.CN_WEIGHT, d.REVISION, d." & Name & ", s.TDM_NAME AS STATE"
            sql += " FROM " & tableName & " d, STATE s, " & linkTableName & " dp"
            sql += " WHERE d.STATE = s.OBJECT_ID(+)"
        End If

        ' A link row can hold the task on either side. The deliverable may be object 1 with the
        ' task as object 2, or the reverse. Both cases also require the task's class id on the
        ' task side.
        sql = sql & " AND ((d.OBJECT_ID = dp.OBJECT_ID1 AND dp.OBJECT_ID2 = " & SelectedTask.ObjectId & " AND dp.CLASS_ID2 = " & SelectedTask.ClassId & ")"
        sql = sql & " OR (d.OBJECT_ID = dp.OBJECT_ID2 AND dp.OBJECT_ID1 = " & SelectedTask.ObjectId & " AND dp.CLASS_ID1 = " & SelectedTask.ClassId & "))"

        query.SelectStatement = sql
        query.Run()
        rowCount = query.QueryResult.RecordCount

        ' With no linked deliverables, RefTable gets no header or rows. Its caption is still shown
        ' by Page_Load.
        If rowCount > 0 Then
            RefTable.Style.Add("table-layout", "scroll")
            RefTable.Style.Add("behavior", "url(behavior/sort2.htc)")

            ' Header
            tblRow = New TableRow
            tblcell = New TableCell
            tblcell.Controls.Add(New LiteralControl(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGERETRIEVEOUTPUT.LBLTABLEHEAD1", "Doc No.")))
            tblcell.Width = Unit.Pixel(110)
            tblcell.Wrap = False
            tblcell.CssClass = "headTab5"
            tblcell.Wrap = False
            tblRow.Cells.Add(tblcell)

            tblcell = New TableCell
            tblcell.Controls.Add(New LiteralControl(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGERETRIEVEOUTPUT.LBLTABLEHEAD2", "Weight")))
            tblcell.CssClass = "headTab5"
            tblcell.Wrap = False
            tblRow.Cells.Add(tblcell)

            tblcell = New TableCell
            tblcell.Controls.Add(New LiteralControl(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGERETRIEVEOUTPUT.LBLTABLEHEAD3", "Revision")))
            tblcell.CssClass = "headTab5"
            tblcell.Style.Add("letter-spacing", "-0.1em")
            tblcell.Wrap = False
            tblRow.Cells.Add(tblcell)

            tblcell = New TableCell
            tblcell.Controls.Add(New LiteralControl(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGERETRIEVEOUTPUT.LBLTABLEHEAD4", "STATE")))
            tblcell.CssClass = "headTab5"
            tblcell.Wrap = False
            tblRow.Cells.Add(tblcell)

            tblcell = New TableCell
            tblcell.Controls.Add(New LiteralControl(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGERETRIEVEOUTPUT.LBLTABLEHEAD5", "Description")))
            tblcell.CssClass = "headTab5"
            tblcell.Wrap = False
            tblRow.Cells.Add(tblcell)
            RefTable.Rows.Add(tblRow)

            For i = 0 To rowCount - 1
                tblRow = New TableRow
                tblRow.Attributes.Add("onclick", "fnClick2()")
                tblRow.Attributes.Add("ondblclick", "fnLinkURL('" & "scn_" + System.Guid.NewGuid().ToString & "'," & query.QueryResult.ValueAsString("OBJECT_ID", i) & "," & query.QueryResult.ValueAsString("CLASS_ID", i) & ")")

                tblcell = New TableCell
                ' The ID and Name values are read back by the same column names that were used in
                ' the select list. These two values are HTML-encoded; the weight, revision and
                ' state are written as returned.
                tblcell.Controls.Add(New LiteralControl("<img src='images/user.gif' width='14' height='14' border='0' align='absmiddle'> " & Server.HtmlEncode(query.QueryResult.ValueAsString(ID, i))))
                tblcell.CssClass = "off"
                tblcell.Wrap = False
                tblRow.Cells.Add(tblcell)

                tblcell = New TableCell
                tblcell.Controls.Add(New LiteralControl(query.QueryResult.ValueAsString("CN_WEIGHT", i)))
                tblcell.CssClass = "off"
                tblcell.Wrap = False
                tblRow.Cells.Add(tblcell)

                tblcell = New TableCell
                tblcell.Controls.Add(New LiteralControl(query.QueryResult.ValueAsString("REVISION", i)))
                tblcell.CssClass = "off"
                tblcell.Wrap = False
                tblRow.Cells.Add(tblcell)

                tblcell = New TableCell
                tblcell.Controls.Add(New LiteralControl(query.QueryResult.ValueAsString("State", i)))
                tblcell.CssClass = "off"
                tblcell.Wrap = False
                tblRow.Cells.Add(tblcell)

                tblcell = New TableCell
                tblcell.Controls.Add(New LiteralControl(Server.HtmlEncode(query.QueryResult.ValueAsString(Name, i))))
                tblcell.CssClass = "off"
                tblcell.Wrap = False
                tblRow.Cells.Add(tblcell)

                RefTable.Rows.Add(tblRow)
            Next

            query.QueryResult.Clear()
        End If
        query = Nothing
    End Sub

    ''' <summary>
    ''' Drops the time of day, so comparisons work on whole days. For example, 14:30 today compares
    ''' equal to a plan start of today at midnight.
    ''' </summary>
    Function TruncateTime(ByVal InDate As DateTime) As DateTime
        TruncateTime = InDate.Date
    End Function

    ''' <summary>
    ''' Fills tblMsg with a header and eight item/value rows from the task's data, sets lblMsg to a
    ''' status message based on progress and the plan dates, and copies the PL and issue comments
    ''' into their text boxes.
    ''' </summary>
    Private Sub ShowInfo()
        Dim TOW As String = "Table"
        Dim Str As String

        Dim CurTime As DateTime
        ' Plan dates and progress are read from the task data and converted implicitly. They are
        ' used below only for the status and message; the displayed dates are read again as text.
        Dim PlanStart As DateTime = SelectedTask.Data.Value("CN_PLAN_START")
        Dim PlanEnd As DateTime = SelectedTask.Data.Value("CN_PLAN_END")

        Dim Progress As Double = SelectedTask.Data.Value("CN_PROGRESS")

        Dim tblRow As TableRow
        Dim tblcell As TableCell

        ' All three dates are truncated to midnight, so DateDiff and the equality checks below
        ' count whole calendar days.
        CurTime = TruncateTime(DateTime.Now)
        PlanStart = TruncateTime(PlanStart)
        PlanEnd = TruncateTime(PlanEnd)

        tblMsg.Style.Add("table-layout", "scroll")
        tblMsg.Style.Add("behavior", "url(behavior/sort2.htc)")

        'Table Heading Begin
        tblRow = New TableRow
        ' The header row is marked with a head attribute. Unlike the data rows, it gets no onclick
        ' handler.
        tblRow.Attributes.Add("head", "head")

        tblcell = New TableCell
        tblcell.Controls.Add(New LiteralControl(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKATTRIB.LBLTABLEINFOHEAD1", "ITEM")))
        tblcell.Width = Unit.Pixel(110)
        tblcell.Wrap = False
        tblcell.CssClass = "headInfo"
        tblRow.Cells.Add(tblcell)

        tblcell = New TableCell
        tblcell.Controls.Add(New LiteralControl(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKATTRIB.LBLTABLEINFOHEAD2", "VALUE")))
        tblcell.Width = Unit.Percentage(100)
        tblcell.CssClass = "headInfo"
        tblRow.Cells.Add(tblcell)

        tblMsg.Rows.Add(tblRow)
        'Table Heading End

        'Table Filling Begin
        'Line1 TaskName
        tblRow = New TableRow
        tblRow.Attributes.Add("onclick", "fnClick2()")

        tblcell = New TableCell
        tblcell.Controls.Add(New LiteralControl(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKATTRIB.LBLTABLEINFOITEM1", "TASK NAME")))
        tblcell.CssClass = "off"
        tblRow.Cells.Add(tblcell)

        tblcell = New TableCell
        ' The task name column is found through GetRealName and HTML-encoded. The other values in
        ' this table are written without encoding.
        tblcell.Controls.Add(New LiteralControl(Server.HtmlEncode(SelectedTask.Data.Value(GetRealName(SmSession, "PMS_NAME")))))
        tblcell.CssClass = "off"
        tblRow.Cells.Add(tblcell)

        tblMsg.Rows.Add(tblRow)

        'Line2 PlanStartDate
        tblRow = New TableRow
        tblRow.Attributes.Add("onclick", "fnClick2()")

        tblcell = New TableCell
        tblcell.Controls.Add(New LiteralControl(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKATTRIB.LBLTABLEINFOITEM2", "PLAN START DATE")))
        tblcell.CssClass = "off"
        tblRow.Cells.Add(tblcell)

        tblcell = New TableCell
        ' Left keeps the first ten characters of the value's text form. For a date-time text that
        ' starts with the date, this shows only the date part.
        tblcell.Controls.Add(New LiteralControl(Left(SelectedTask.Data.Value("CN_PLAN_START"), 10)))
        tblcell.CssClass = "off"
        tblRow.Cells.Add(tblcell)

        tblMsg.Rows.Add(tblRow)

        'Line3 PlanEndDate
        tblRow = New TableRow
        tblRow.Attributes.Add("onclick", "fnClick2()")

        tblcell = New TableCell
        tblcell.Controls.Add(New LiteralControl(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKATTRIB.LBLTABLEINFOITEM3", "PLAN END DATE")))
        tblcell.CssClass = "off"
        tblRow.Cells.Add(tblcell)

        tblcell = New TableCell
        tblcell.Controls.Add(New LiteralControl(Left(SelectedTask.Data.Value("CN_PLAN_END"), 10)))
        tblcell.CssClass = "off"
        tblRow.Cells.Add(tblcell)

        tblMsg.Rows.Add(tblRow)

        'Line4 Duration
        tblRow = New TableRow
        tblRow.Attributes.Add("onclick", "fnClick2()")

        tblcell = New TableCell
        tblcell.Controls.Add(New LiteralControl(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKATTRIB.LBLTABLEINFOITEM4", "DURATION")))
        tblcell.CssClass = "off"
        tblRow.Cells.Add(tblcell)

        tblcell = New TableCell
        tblcell.Controls.Add(New LiteralControl(Left(SelectedTask.Data.Value("CN_TERM"), 10)))
        tblcell.CssClass = "off"
        tblRow.Cells.Add(tblcell)

        tblMsg.Rows.Add(tblRow)

        'Line5 ActualStartDate
        tblRow = New TableRow
        tblRow.Attributes.Add("onclick", "fnClick2()")

        tblcell = New TableCell
        tblcell.Controls.Add(New LiteralControl(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKATTRIB.LBLTABLEINFOITEM5", "ACTUAL START DATE")))
        tblcell.CssClass = "off"
        tblRow.Cells.Add(tblcell)

        tblcell = New TableCell
        ' When the date accessor compares equal to "0", the cell gets an empty literal instead of
        ' a date. The same rule applies to the actual end date below.
        If SelectedTask.Data.ValueAsDate("CN_RESULT_START") = "0" Then
            tblcell.Controls.Add(New LiteralControl(""))
        Else
            tblcell.Controls.Add(New LiteralControl(Left(SelectedTask.Data.Value("CN_RESULT_START"), 10)))
        End If
        tblcell.CssClass = "off"
        tblRow.Cells.Add(tblcell)

        tblMsg.Rows.Add(tblRow)

        'Line6 ActualEndDate
        tblRow = New TableRow
        tblRow.Attributes.Add("onclick", "fnClick2()")

        tblcell = New TableCell
        tblcell.Controls.Add(New LiteralControl(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKATTRIB.LBLTABLEINFOITEM6", "ACTUAL END DATE")))
        tblcell.CssClass = "off"
        tblRow.Cells.Add(tblcell)

        tblcell = New TableCell
        If SelectedTask.Data.ValueAsDate("CN_RESULT_END") = "0" Then
            tblcell.Controls.Add(New LiteralControl(""))
        Else
            tblcell.Controls.Add(New LiteralControl(Left(SelectedTask.Data.Value("CN_RESULT_END"), 10)))
        End If
        tblcell.CssClass = "off"
        tblRow.Cells.Add(tblcell)

        tblMsg.Rows.Add(tblRow)

        'Line7 ProgressRatio
        tblRow = New TableRow
        tblRow.Attributes.Add("onclick", "fnClick2()")

        tblcell = New TableCell
        tblcell.Controls.Add(New LiteralControl(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKATTRIB.LBLTABLEINFOITEM7", "PROGRESS RATIO")))
        tblcell.CssClass = "off"
        tblRow.Cells.Add(tblcell)

        tblcell = New TableCell
        tblcell.Controls.Add(New LiteralControl(SelectedTask.Data.Value("CN_PROGRESS")))
        tblcell.CssClass = "off"
        tblRow.Cells.Add(tblcell)

        tblMsg.Rows.Add(tblRow)

        'Line8 Status
        tblRow = New TableRow
        tblRow.Attributes.Add("onclick", "fnClick2()")

        tblcell = New TableCell
        tblcell.Controls.Add(New LiteralControl(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKATTRIB.LBLTABLEINFOITEM8", "STATUS")))
        tblcell.CssClass = "off"
        tblRow.Cells.Add(tblcell)

        tblcell = New TableCell
        ' Progress decides the branch. 0 means Not Started and is checked against the plan start.
        ' A value between 0 and 100 means In Progress and is checked against the plan end; a
        ' negative value also takes this branch, because it is below 100. Exactly 100 means
        ' Completed. Above 100, no branch matches: the status cell stays empty and lblMsg is not
        ' set.
        If Progress = 0 Then
            tblcell.Controls.Add(New LiteralControl(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKATTRIB.LBLMSG1", "Not Started")))
            ' Example: today is the 10th and the plan start is the 13th. The message then says 3
            ' days are left. If today were the 15th, the last branch would report 2 days past the
            ' start.
            If CurTime < PlanStart Then
                lblMsg.Text = String.Format(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKATTRIB.ALERTMSG1", "Progress is acceptable. {0}days are left until the plan start date."), CStr(DateDiff(DateInterval.Day, CurTime, PlanStart)))
            ElseIf CurTime = PlanStart Then
                lblMsg.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKATTRIB.ALERTMSG2", "You should start this task today!")
            ElseIf Year(PlanStart) = 1 Then
                lblMsg.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKATTRIB.ALERTMSG3", "Not Planned")
            Else
                lblMsg.Text = String.Format(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKATTRIB.ALERTMSG4", "Warning! {0}days have past since the plan start date."), CStr(DateDiff(DateInterval.Day, PlanStart, CurTime)))
            End If
        ElseIf Progress < 100 Then
            tblcell.Controls.Add(New LiteralControl(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKATTRIB.LBLMSG2", "In Progress")))
            ' Here the plan end decides the message. Unlike the start case, there is no check for
            ' a year-1 plan end, so such a date leads to the overdue warning with a large day
            ' count.
            If CurTime < PlanEnd Then
                lblMsg.Text = String.Format(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKATTRIB.ALERTMSG5", "Progress is acceptable. {0}days are left until the plan end date."), CStr(DateDiff(DateInterval.Day, CurTime, PlanEnd)))
            ElseIf CurTime = PlanEnd Then
                lblMsg.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKATTRIB.ALERTMSG6", "You should finish this task no later than today!")
            Else
                lblMsg.Text = String.Format(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKATTRIB.ALERTMSG7", "Warning! {0}days have past since the plan end date."), CStr(DateDiff(DateInterval.Day, PlanEnd, CurTime)))
            End If
        ElseIf Progress = 100 Then
            tblcell.Controls.Add(New LiteralControl(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKATTRIB.LBLMSG3", "Completion")))
            lblMsg.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKATTRIB.LBLMSG4", "Completed")
        End If
        tblcell.CssClass = "off"
        tblRow.Cells.Add(tblcell)

        tblMsg.Rows.Add(tblRow)

        ' Comment
        Progress = SelectedTask.Data.Value("CN_PROGRESS")
        PlanStart = SelectedTask.Data.Value("CN_PLAN_START")
        PlanEnd = SelectedTask.Data.Value("CN_PLAN_END")
        CurTime = Date.Now
        PlanStart = TruncateTime(PlanStart)
        PlanEnd = TruncateTime(PlanEnd)

        ' Both comment boxes are filled on every request, including postbacks, so the stored
        ' values replace whatever text the browser sent back.
        txtCommentPL.Text = SelectedTask.Data.ValueAsString("CN_COMMENT_PL")

        ' Issues comment
        txtCommentIssue.Text = SelectedTask.Data.ValueAsString("CN_COMMENT_ISSUE")
    End Sub

    ''' <summary>
    ''' Runs on a postback when a tree node is selected. The node's Value is expected in the
    ''' "objectId,classId" form set by ShowLocation. It registers a startup script that sends the
    ''' browser to the web editor's object view with those two ids.
    ''' </summary>
    Private Sub TreeView1_SelectedNodeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TreeView1.SelectedNodeChanged
        Dim tryOID As String()
        Dim level, i As Integer
        Dim sql As String
        Dim tblRow As TableRow, tblcell As TableCell

        tryOID = Split(TreeView1.SelectedNode.Value, ",")
        ' UBound equal to 1 means the value split into exactly two parts. Any other shape
        ' registers no script, and the page simply stays as rebuilt by Page_Load.
        If UBound(tryOID) = 1 Then
            Page.ClientScript.RegisterStartupScript(Me.GetType(), "SmScript1", "<script language='javascript'>document.location.href='/WebEditor/Views/Object/?MODE=so&OID=" & tryOID(0) & "&CID=" & tryOID(1) & "';</script>")
        End If

    End Sub

End Class
