Imports System.Collections.Specialized
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports SmarTeam.Std.Foundation.SessionUtility
Imports SmarTeam.Std.Foundation

''' <summary>
''' A page that lists the tasks one user is in charge of within one project and, on confirmation,
''' removes that user's task assignments. Page_Load reads uid, ProjectObjectId, tblName, idx and nb
''' from the query string. It then fills the labels with translated text and queries pms_taskuser
''' joined to tn_pms and the project table, binding the rows to rptTask. Page_Load has no postback
''' check, so it also runs before btnOk_Click and sets SmSession, SelectedUser and ProjectObjectId,
''' which the click handler reuses to rerun the same join and delete each matching assignment row.
''' </summary>
Public Class DelParticipant
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Set from SessionUtility in Page_Load; btnOk_Click depends on Load having assigned it first
    ''' in the same request.
    ''' </summary>
    Protected SmSession As ISmSession
    ''' <summary>
    ''' The user loaded by uid; its ObjectId filters the delete in btnOk_Click, and its name fields
    ''' feed lblUser.
    ''' </summary>
    Protected SelectedUser As ISmObject
    ''' <summary>
    ''' Restricts both queries to tasks whose cn_project_id equals this project's object_id.
    ''' </summary>
    Protected ProjectObjectId As Integer
#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents lblUser As System.Web.UI.WebControls.Label
    Protected WithEvents lblTotal As System.Web.UI.WebControls.Label
    Protected WithEvents btnOk As System.Web.UI.WebControls.ImageButton
    Protected WithEvents btnCancel As System.Web.UI.WebControls.ImageButton
    Protected WithEvents lblPageSubject As System.Web.UI.WebControls.Label
    Protected WithEvents lblPageNav As System.Web.UI.WebControls.Label
    Protected WithEvents lblWarnning1 As System.Web.UI.WebControls.Label
    Protected WithEvents lblWarnning2 As System.Web.UI.WebControls.Label
    Protected WithEvents lblTblHead1 As System.Web.UI.WebControls.Label
    Protected WithEvents lblTblHead2 As System.Web.UI.WebControls.Label
    Protected WithEvents lblTblHead3 As System.Web.UI.WebControls.Label
    Protected WithEvents lblTblHead4 As System.Web.UI.WebControls.Label
    Protected WithEvents lblTblHead5 As System.Web.UI.WebControls.Label

    ''' <summary>
    ''' Rebuilt on every load; rows are filled by column position 0 to 5, so the column order here
    ''' must match the drow indexes below.
    ''' </summary>
    Protected dtTask As DataTable

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Protected WithEvents rptTask As System.Web.UI.WebControls.Repeater

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try


            ' Stops caching so the list shows current assignments after a delete and reload.
            Response.AddHeader("Cache-Control", "no-cache")
            Response.AddHeader("Expires", "-1")
            Response.AddHeader("Pragma", "no-cache")

            Dim sSql As String = ""
            Dim Parameters As NameValueCollection
            Parameters = Request.QueryString


            Dim uid, idx As Integer
            Dim tblName As String
            Dim navi As String
            ' A non-numeric value makes CInt throw, and the Catch turns that into a page alert.
            uid = CInt(Parameters.Get("uid"))
            ProjectObjectId = CInt(Parameters.Get("ProjectObjectId"))
            tblName = Parameters.Get("tblName")
            idx = CInt(Parameters.Get("idx"))
            navi = Parameters.Get("nb")


            btnOk.Attributes.Add("onclick", "return fnOk('" & JsStringEncode(tblName) & "'," & idx & ")")
            btnCancel.Attributes.Add("onclick", "return fnCancel('" & JsStringEncode(tblName) & "'," & idx & ")")

            Dim nls As New NlsUtility


            lblPageSubject.Text = SmartProjectGetTranslatedMessage(nls, "PAGEDELPARTICIPANT.PAGESUBJECT", "Delete Project Participants")
            ' The navigation label starts with the same subject text. When nb is given, it is
            ' HTML-encoded and prefixed with a ">" separator, e.g. "Home>Delete Project
            ' Participants".
            lblPageNav.Text = SmartProjectGetTranslatedMessage(nls, "PAGEDELPARTICIPANT.PAGESUBJECT", "Delete Project Participants")
            If navi <> "" Then
                lblPageNav.Text = Server.HtmlEncode(navi) & ">" & lblPageNav.Text
            End If

            lblWarnning1.Text = SmartProjectGetTranslatedMessage(nls, "PAGEDELPARTICIPANT.LBLWARNNING1", "The participant is in charge of following tasks.")
            lblWarnning2.Text = SmartProjectGetTranslatedMessage(nls, "PAGEDELPARTICIPANT.LBLWARNNING2", "Delete the participant?")
            lblTblHead1.Text = SmartProjectGetTranslatedMessage(nls, "PAGEDELPARTICIPANT.LBLTABLEHEAD1", "Schedule ID")
            lblTblHead2.Text = SmartProjectGetTranslatedMessage(nls, "PAGEDELPARTICIPANT.LBLTABLEHEAD2", "Charge Task")
            lblTblHead3.Text = SmartProjectGetTranslatedMessage(nls, "PAGEDELPARTICIPANT.LBLTABLEHEAD3", "Participant Ratio")
            lblTblHead4.Text = SmartProjectGetTranslatedMessage(nls, "PAGEDELPARTICIPANT.LBLTABLEHEAD4", "Object Id")
            lblTblHead5.Text = SmartProjectGetTranslatedMessage(nls, "PAGEDELPARTICIPANT.LBLTABLEHEAD5", "Class Id")

            SmSession = SessionUtility.SmSession
            ' The Users class id is looked up at runtime and narrowed to Short because
            ' GetUserObject takes a Short class id.
            Dim nClassId As Integer = SmSession.MetaInfo.SmClassByName("Users").ClassId
            SelectedUser = SmSession.UserMetaInfo.GetUserObject(CShort(nClassId), uid)

            Dim nTaskClassId, nRelClassId As Integer
            ' TASK_CLASS and PMS_PRJ_REL are logical names that GetRealName maps to the class
            ' names used in this installation.
            nTaskClassId = CInt(SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "TASK_CLASS")).ClassId)

            nRelClassId = CInt(SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PMS_PRJ_REL")).ClassId)

            Dim TaskQuery As ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery()
            TaskQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
            ' The aliases here must match the field names read with ValueAsString below. The code
            ' and name columns of tn_pms are also resolved through GetRealName.
            sSql = sSql & "select" & _
                " a.cn_task_id" & _
                " as son_task_id" & _
                ",b.class_id as son_class_id" & _
                "," & _
                " a.cn_prate" & _
                " as participant_rate" & _
                "," & _
                " b." & GetRealName(SmSession, "PMS_ID") & _
                " as son_task_code," & _
                " b." & GetRealName(SmSession, "PMS_NAME") & _
                " as son_task_name"

            ' a holds assignment rows, b holds task or event rows, and c is the project table,
            ' whose name comes from the Projects class. uid and ProjectObjectId are Integers, so
            ' they concatenate as numeric literals.
            sSql = sSql & " from pms_taskuser a, tn_pms b, " & SmSession.MetaInfo.SmClassByName("Projects").TableName & " c"
            sSql = sSql & " where b.object_id = a.cn_task_id and"
            sSql = sSql & " c.object_id = b.cn_project_id and"
            sSql = sSql & " a.cn_reluser_id = " & uid
            sSql = sSql & " and c.object_id = " & ProjectObjectId

            TaskQuery.SelectStatement = sSql
            TaskQuery.Run()

            dtTask = New DataTable("tblTask")
            dtTask.Columns.Add(New DataColumn("SON_TASK_CODE", GetType(String)))
            dtTask.Columns.Add(New DataColumn("ICON", GetType(String)))
            dtTask.Columns.Add(New DataColumn("SON_TASK_NAME", GetType(String)))
            dtTask.Columns.Add(New DataColumn("PARTICIPANT_RATE", GetType(String)))
            dtTask.Columns.Add(New DataColumn("SON_TASK_ID", GetType(String)))
            dtTask.Columns.Add(New DataColumn("SON_CLASS_ID", GetType(String)))
            rptTask.DataSource = dtTask

            Dim nCnt As Integer = TaskQuery.QueryResult.RecordCount
            If nCnt > 0 Then
                ' idx is reused as the row counter. Its query-string value was already written
                ' into the button scripts above, so overwriting it leaves the buttons unchanged.
                For idx = 0 To nCnt - 1
                    Dim drow As DataRow = dtTask.NewRow
                    drow(0) = TaskQuery.QueryResult.ValueAsString("SON_TASK_CODE", idx)

                    ' This compares against the same TASK_CLASS id as nTaskClassId. A matching row
                    ' gets the task icon, and any other class gets the event icon.
                    If (TaskQuery.QueryResult.Value("SON_CLASS_ID", idx) = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "TASK_CLASS")).ClassId) Then
                        drow(1) = "images/treeimages/TASK_1616.gif"
                    Else
                        drow(1) = "images/treeimages/EVENT_1616.gif"
                    End If

                    drow(2) = TaskQuery.QueryResult.ValueAsString("SON_TASK_NAME", idx)
                    drow(3) = TaskQuery.QueryResult.ValueAsString("PARTICIPANT_RATE", idx)
                    drow(4) = TaskQuery.QueryResult.ValueAsString("SON_TASK_ID", idx)
                    drow(5) = TaskQuery.QueryResult.ValueAsString("SON_CLASS_ID", idx)
                    dtTask.Rows.Add(drow)
                Next
            End If


            ' Binding happens after all rows are added. With no rows, the repeater renders no
            ' items and the total reads 0.
            rptTask.DataBind()

            ' For example, three assignments give "Total : 3".
            lblTotal.Text = SmartProjectGetTranslatedMessage(nls, "PAGEDELPARTICIPANT.LBLTOTAL", "Total :") & " " & nCnt
            ' Produces text like "Charger : Smith,Anna Engineer, Design", concatenating each field
            ' even when it is empty.
            lblUser.Text = SmartProjectGetTranslatedMessage(nls, "PAGEDELPARTICIPANT.LBLCHARGER", "Charger :") & " " & CStr(SelectedUser.Data.ValueAsString("LAST_NAME")) & "," & CStr(SelectedUser.Data.ValueAsString("FIRST_NAME")) & " " & CStr(SelectedUser.Data.ValueAsString("USER_TITLE")) & ", " & CStr(SelectedUser.Data.ValueAsString("USER_DIVISION"))

        Catch ex As Exception
            ' Failures appear as an alert on the page, and labels set before the failure keep
            ' their text.
            SmShowAlert(Me.Page, ex, False)
        End Try
    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnOk.Click
        Try
            Dim sSql As String = ""
            Dim SmBehavior As ISmBehavior = SmSession.ObjectStore.DefaultBehavior.Clone()
            SmBehavior.CheckAuthorization = False
            SmBehavior.ConfirmOperations = ConfirmOperationEnum.coConfirmNone
            SmBehavior.InvokeScripts = False

            Dim nRelClassId As Integer = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PMS_PRJ_REL")).ClassId

            Dim TaskQuery As ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery()
            TaskQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
            sSql = sSql & "select" & _
                " a.cn_task_id" & _
                " as OBJECT_ID"
            sSql = sSql & " ,b.class_id as CLASS_ID"
            sSql = sSql & " from pms_taskuser a, tn_pms b, " & SmSession.MetaInfo.SmClassByName("Projects").TableName & " c"
            sSql = sSql & " where b.object_id = a.cn_task_id and"
            sSql = sSql & " c.object_id = b.cn_project_id and"
            ' Same join as in Page_Load, but keyed on SelectedUser.ObjectId and returning only
            ' each task's object id and class id.
            sSql = sSql & " a.cn_reluser_id = " & SelectedUser.ObjectId
            sSql = sSql & " and c.object_id = " & ProjectObjectId

            TaskQuery.SelectStatement = sSql
            TaskQuery.Run()
            Dim objList As SmRecordList = TaskQuery.QueryResult

            ' Either no result list or no matching rows means there is nothing to delete, so the
            ' handler returns early.
            If objList Is Nothing Then
                Return
            End If

            If objList.RecordCount < 1 Then
                Return
            End If

            Dim idx As Long

            For idx = 0 To objList.RecordCount - 1
                Dim objTask As ISmObject
                ' Each record's CLASS_ID and OBJECT_ID load the task object. The loaded object's
                ' ObjectId then goes into the delete statement.
                objTask = SmSession.ObjectStore.RetrieveObject(CShort(objList.GetRecord(CInt(idx)).Value("CLASS_ID")), CInt(objList.GetRecord(CInt(idx)).Value("OBJECT_ID")))
                objTask.Retrieve()
                ' Removes only the link between this user and this task in pms_taskuser; the task
                ' row in tn_pms is untouched.
                sSql = "delete from pms_taskuser where cn_task_id = " & objTask.ObjectId & " and cn_reluser_id = " & SelectedUser.ObjectId


                ' A commit is issued per row, and only when ExecSQL3 reports success; after a
                ' failed row the loop moves on to the next task.
                Dim nRes As Integer = SmSession.DatabaseConnection.ExecSQL3(sSql)
                If nRes = DatabaseOperationResultEnum.SmOperationSuccess Then
                    SmSession.DatabaseConnection.TransactionCommit()
                End If
            Next

        Catch ex As Exception
            SmShowAlert(Me.Page, ex, False)
        End Try
    End Sub

    Private Shared Function JsStringEncode(ByVal value As String) As String
        If value Is Nothing Then
            Return ""
        End If
        Dim sb As New System.Text.StringBuilder
        For Each ch As Char In value
            ' Char.IsLetterOrDigit also accepts non-ASCII letters and digits, so those are kept as
            ' they are.
            If Char.IsLetterOrDigit(ch) OrElse ch = "_"c OrElse ch = "."c OrElse ch = "-"c Then
                sb.Append(ch)
            Else
                sb.Append("\u")
                ' Convert.ToInt32 yields the UTF-16 code unit, and "x4" pads it to four digits. A
                ' character outside the basic plane arrives as two surrogate units and so becomes
                ' two escapes.
                sb.Append(Convert.ToInt32(ch).ToString("x4"))
            End If
        Next
        Return sb.ToString()
    End Function

End Class
