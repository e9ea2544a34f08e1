#Region " Imports "

Imports System.Data
Imports System.Text
Imports Microsoft.VisualBasic
Imports SmarTeam.Std.Interop.SmarTeam
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std

#End Region


Public Class SetPrecedence
    Inherits System.Web.UI.Page

#Region " Variables "

    ''' <summary>
    ''' The task being edited, loaded in Page_Load from the oid/cid query string on every request,
    ''' postbacks included; btnSave_Click and Pert_Propergation read its ObjectId and plan dates.
    ''' </summary>
    Protected SmObject As ISmObject
    Protected SmSession As ISmSession
    Protected ProjectSchedule As ISmObject

    Protected Const ERR_NONE As Integer = 0
    Protected Const ERR_GEN As Integer = 1

#End Region

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()

    End Sub

    Protected WithEvents lblTask As System.Web.UI.WebControls.Label
    Protected WithEvents rptTask As System.Web.UI.WebControls.Repeater
    ''' <summary>
    ''' Rebuilt by ShowPrecedence on every request, so when btnSave_Click runs it still holds the
    ''' predecessor rows as they were stored before the save. The save logic compares the submitted
    ''' list against these rows by index.
    ''' </summary>
    Protected dtTask As DataTable

    Protected WithEvents btnSave As System.Web.UI.WebControls.ImageButton
    Protected WithEvents hidObjectId As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidTaskClassId As System.Web.UI.HtmlControls.HtmlInputHidden

    Protected WithEvents hidHiddenObjectId As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidHiddenClassId As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Set only on the first request, where it fills hidTaskClassId for the client page.
    ''' </summary>
    Private TaskClassId As Integer


    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub


#End Region

#Region " Variables "
    Protected WithEvents lblPageSubject As System.Web.UI.WebControls.Label
    Protected WithEvents lblPageNav As System.Web.UI.WebControls.Label
    Protected WithEvents lblLeftPanelTitle As System.Web.UI.WebControls.Label
    Protected WithEvents lblRightPanelTitle As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Row count of the last ShowPrecedence query. It equals dtTask.Rows.Count because every result
    ''' row is added, and btnSave_Click uses it as the loop bound over dtTask rows.
    ''' </summary>
    Dim NumOfPrecedence As Integer


    ''' <summary>
    ''' Filled only on the first request; on postbacks these stay Nothing.
    ''' </summary>
    Protected AlertMsg2 As String
    Protected AlertMsg3 As String
    Protected AlertMsg4 As String

#End Region

#Region "My Code"

    ''' <summary>
    ''' Order matters: the license check runs before the task is retrieved, and ShowPrecedence runs
    ''' on every request. That way dtTask exists before the postback event handler btnSave_Click
    ''' fires. Any exception skips the rest of the load and is shown through SmShowAlert.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Response.AddHeader("Cache-Control", "no-cache")
        Response.AddHeader("Expires", "-1")
        Response.AddHeader("Pragma", "no-cache")

        Try

            ' The query string values are converted implicitly. A missing or non-numeric oid or
            ' cid makes the conversion throw, and the Catch below turns that into an alert.
            Dim ObjectId As Long = Request.QueryString("oid")
            Dim ClassId As Integer = Request.QueryString("cid")
            Dim PrevNaviBar As String = Request.QueryString("nb")

            Dim NlsUtil As New NlsUtility
            SmSession = SessionUtility.SmSession
            Dim LicenseKey As String = LicenseModule.IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)
            ' Any result other than the expected key aborts the page, with the returned value
            ' appended to the translated message.
            If LicenseKey <> "iTiSoK" Then Throw New Exception(SmartProjectGetTranslatedMessage(NlsUtil, "LBLLICENSE", "It is faild to get license.") + " : " + LicenseKey)

            SmObject = SmSession.ObjectStore.RetrieveObject(ClassId, ObjectId)

            ' Must run before postback events, because btnSave_Click exits when dtTask is Nothing
            ' and diffs against the rows loaded here.
            ShowPrecedence(SmObject.ObjectId)


            ' Captions, script and hidden fields are set only on the first request; the label
            ' texts survive postbacks through view state.
            If Not IsPostBack Then
                lblPageSubject.Text = SmartProjectGetTranslatedMessage(NlsUtil, "PAGESETPRECEDENCE.PAGESUBJECT", "Precedence Task")
                lblPageNav.Text = SmartProjectGetTranslatedMessage(NlsUtil, "PAGESETPRECEDENCE.PAGESUBJECT", "Precedence Task")
                If Not PrevNaviBar = "" Then
                    ' The previous navigation trail is HTML-encoded and joined to this page's
                    ' title with ">".
                    lblPageNav.Text = Server.HtmlEncode(PrevNaviBar) + ">" + lblPageNav.Text
                End If


                lblLeftPanelTitle.Text = SmartProjectGetTranslatedMessage(NlsUtil, "PAGESETPRECEDENCE.LBLLEFTPANELTITLE", "WBS :")
                lblRightPanelTitle.Text = SmartProjectGetTranslatedMessage(NlsUtil, "PAGESETPRECEDENCE.LBLRIGHTPANELTITLE", "Precedence Task :")

                AlertMsg2 = SmartProjectGetTranslatedMessage(NlsUtil, "PAGESETPRECEDENCE.ALERTMSG2", "Can't choose same node.\nChoose different one.")
                AlertMsg3 = SmartProjectGetTranslatedMessage(NlsUtil, "PAGESETPRECEDENCE.ALERTMSG3", "Aleady included.")
                AlertMsg4 = SmartProjectGetTranslatedMessage(NlsUtil, "PAGESETPRECEDENCE.ALERTMSG4", "Can set only leaf task as a previous task.")

                ' Builds a startup script that sets table-head and context-menu captions from
                ' translations. The table-head labels are only touched when lblTblHead1 exists,
                ' while the CMenu1/CMenu2 lines assume those elements are present. Translated text
                ' goes into single-quoted JavaScript strings as-is.
                Dim sb As New StringBuilder

                sb = sb.Append("<script language='javascript'>")
                sb = sb.Append(ControlChars.Cr)
                sb = sb.Append("if (getRef('lblTblHead1')) {")
                sb = sb.Append(ControlChars.Cr)
                sb = sb.Append("getRef('lblTblHead1').innerText='" + SmartProjectGetTranslatedMessage(NlsUtil, "PAGESETPRECEDENCE.LBLTABLEHEAD1", "WBS Code") + "';")
                sb = sb.Append(ControlChars.Cr)
                sb = sb.Append("getRef('lblTblHead2').innerText='" + SmartProjectGetTranslatedMessage(NlsUtil, "PAGESETPRECEDENCE.LBLTABLEHEAD2", "Task Name") + "';")
                sb = sb.Append(ControlChars.Cr)
                sb = sb.Append("getRef('lblTblHead3').innerText='" + SmartProjectGetTranslatedMessage(NlsUtil, "PAGESETPRECEDENCE.LBLTABLEHEAD3", "Precedence Info") + "';")
                sb = sb.Append(ControlChars.Cr)
                sb = sb.Append("}")
                sb = sb.Append(ControlChars.Cr)
                sb = sb.Append("getRef('CMenu1').innerText='" + SmartProjectGetTranslatedMessage(NlsUtil, "PAGESETPRECEDENCE.CMENU1", "Change Relation") + "';")
                sb = sb.Append(ControlChars.Cr)
                sb = sb.Append("getRef('CMenu2').innerText='" + SmartProjectGetTranslatedMessage(NlsUtil, "PAGESETPRECEDENCE.CMENU2", "Remove") + "';")
                sb = sb.Append(ControlChars.Cr)
                sb = sb.Append("</script>")

                Page.ClientScript.RegisterStartupScript(Me.GetType(), "SmScript", sb.ToString)

                ' The client function fnSave decides whether the postback happens; returning false
                ' cancels the click.
                btnSave.Attributes.Add("onclick", "return fnSave()")

                SmSession = SessionUtility.SmSession
                ' The task class is found by its logical name mapped through
                ' PMSModule.GetRealName, the same lookup ShowPrecedence uses to pick icons.
                TaskClassId = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "TASK_CLASS")).ClassId

                hidObjectId.Value = SmObject.ObjectId

                hidTaskClassId.Value = TaskClassId

                lblTask.Text = SmartProjectGetTranslatedMessage(NlsUtil, "PAGESETPRECEDENCE.LBLTASKNAME", "Task Name :") + " " + SmObject.Data.ValueAsString(PMSModule.GetRealName(SmSession, "PMS_NAME"))
            End If

        Catch ex As Exception
            MyPMSModule.SmShowAlert(Page, ex, False)
        End Try


    End Sub

    ''' <summary>
    ''' Lists the predecessors of the task ObjectID. Each pms_prectask row whose cn_task_id matches
    ''' is joined to tn_pms on cn_reltask_id to get name, WBS code and class. The result is copied
    ''' into dtTask and bound to rptTask.
    ''' </summary>
    Private Sub ShowPrecedence(ByVal ObjectID As Integer)
        Dim strQuery As String = ""
        Dim SmQuery As ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery()
        strQuery = "select a.cn_task_id, a.cn_reltask_id, a.cn_relation, b.class_id, b." + PMSModule.GetRealName(SmSession, "PMS_NAME") + ", b.cn_wbs_code"
        strQuery = strQuery + " from pms_prectask a, tn_pms b"
        ' The id is concatenated directly; for ObjectID 1234 the clause ends "and cn_task_id =
        ' 1234".
        strQuery = strQuery + " where a.cn_reltask_id = b.object_id and cn_task_id = " + CStr(ObjectID)
        SmQuery.SelectStatement = strQuery

        Try
            SmQuery.Run()
            ' On failure the count is zeroed before rethrowing, so the caller's Catch shows the
            ' error.
            NumOfPrecedence = SmQuery.QueryResult.RecordCount
        Catch ex As Exception
            NumOfPrecedence = 0
            Throw
        End Try

        dtTask = New DataTable("tblTask")

        dtTask.Columns.Add("WBSCode", GetType(String))
        ' Holds the predecessor's id (cn_reltask_id), not the edited task's id; btnSave_Click
        ' matches submitted ids against this column.
        dtTask.Columns.Add("ObjectId", GetType(Long))
        dtTask.Columns.Add("CnPmsName", GetType(String))
        dtTask.Columns.Add("CnRelation", GetType(String))
        dtTask.Columns.Add("Icon", GetType(String))

        Dim i As Integer
        Dim Row As DataRow

        If NumOfPrecedence > 0 Then
            For i = 0 To NumOfPrecedence - 1
                Row = dtTask.NewRow

                Row("ObjectId") = SmQuery.QueryResult.Value("CN_RELTASK_ID", i)
                Row("WBSCode") = SmQuery.QueryResult.ValueAsString("CN_WBS_CODE", i)
                ' The name column is resolved at run time the same way as in the SELECT, so the
                ' lookup matches the selected column.
                Row("CnPmsName") = SmQuery.QueryResult.ValueAsString(PMSModule.GetRealName(SmSession, "PMS_NAME"), i)
                Row("CnRelation") = SmQuery.QueryResult.ValueAsString("CN_RELATION", i)

                ' Predecessors of the task class get task.gif; any other class gets event.gif. The
                ' class lookup is repeated for each row.
                If SmQuery.QueryResult.ValueAsInteger("CLASS_ID", i) = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "TASK_CLASS")).ClassId Then
                    Row("Icon") = "images/treeimages/task.gif"
                Else
                    Row("Icon") = "images/treeimages/event.gif"
                End If

                dtTask.Rows.Add(Row)
            Next
        End If

        dtTask.AcceptChanges()
        rptTask.DataSource = dtTask
        rptTask.DataBind()

        ' Bound data lives in dtTask, so the query result can be cleared once binding is done.
        SmQuery.QueryResult.Clear()
        SmQuery = Nothing
        strQuery = ""


    End Sub

    Private Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Unload
        ' Runs at the end of every request, including failed loads and postbacks.
        Remove_Temp_Record(SmSession)
    End Sub

    ''' <summary>
    ''' Diffs the client's predecessor list against dtTask. hidObjectIds and hidRelations are
    ''' parallel comma-separated lists. Each submitted id is inserted when not stored, or updated
    ''' when its relation changed. Each stored id missing from the submission is deleted. Every
    ''' successful statement is committed on its own and counted in nProperCount, which gates the
    ''' date propagation.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnSave.Click
        Dim sQuery As String = ""
        Try
            ' dtTask is Nothing only when Page_Load failed before ShowPrecedence; nothing is saved
            ' then.
            If dtTask Is Nothing Then Exit Sub
            Dim ObjectIds() As String = Request.Form("hidObjectIds").Split(",")
            Dim Relations() As String = Request.Form("hidRelations").Split(",")

            Dim i, j, k As Integer
            Dim m As Integer
            Dim Flag As Integer
            Dim isExist As Boolean
            Dim nProperCount As Integer = 0
            ' Splitting an empty string yields one empty element, so a blank field is treated as
            ' zero items. With j = 0 every stored predecessor is deleted below.
            If (Request.Form("hidObjectIds").Trim = "") Then
                j = 0
            Else
                j = ObjectIds.Length
            End If
            If j > 0 Then
                For i = 0 To j - 1
                    ' Flag 1 = insert, 0 = unchanged, 2 = relation update. Example: stored {501
                    ' FS, 502 SS} and submitted "501,503" with "SS,FS". 501 gets Flag 2 and is
                    ' updated to SS, 503 gets Flag 1 and is inserted as FS, then 502 is deleted in
                    ' the next pass, giving nProperCount 3.
                    Flag = 1
                    If NumOfPrecedence > 0 Then
                        For k = 0 To NumOfPrecedence - 1
                            ' Indexing dtTask by k relies on dtTask holding exactly
                            ' NumOfPrecedence rows from the same query.
                            If dtTask.Rows(k).Item("ObjectId") = CLng(ObjectIds(i)) Then
                                Flag = 0
                                If dtTask.Rows(k).Item("CnRelation") <> Relations(i) Then
                                    Flag = 2
                                End If
                                Exit For
                            End If
                        Next
                    End If
                    If Flag = 1 Then 'I - Insert
                        sQuery = "insert into pms_prectask (cn_task_id, cn_reltask_id, cn_relation) values ("
                        sQuery = sQuery + CStr(SmObject.ObjectId) + ","
                        sQuery = sQuery + CStr(CLng(ObjectIds(i))) + ","
                        ' Single quotes in the relation are doubled. Ids go through CLng, so a
                        ' non-numeric id throws into the Catch, and statements already committed
                        ' stay committed.
                        sQuery = sQuery + "'" + Replace(Trim(Relations(i)), "'", "''") + "')"
                        ' A statement that does not report success is neither counted nor retried;
                        ' later items are still processed.
                        If SmSession.DatabaseConnection.ExecSQL3(sQuery) = SmarTeam.Std.Interop.SmarTeam.SmApplic.DatabaseOperationResultEnum.SmOperationSuccess Then
                            SmSession.DatabaseConnection.TransactionCommit()
                            nProperCount += 1
                        End If
                    End If
                    If Flag = 2 Then 'UpdateCn_Relation
                        sQuery = "update pms_prectask set cn_relation = '" + Replace(Trim(Relations(i)), "'", "''") + "'"
                        sQuery = sQuery + " where cn_task_id = " + CStr(SmObject.ObjectId)
                        sQuery = sQuery + " and cn_reltask_id = " + CStr(CLng(ObjectIds(i)))
                        If SmSession.DatabaseConnection.ExecSQL3(sQuery) = SmarTeam.Std.Interop.SmarTeam.SmApplic.DatabaseOperationResultEnum.SmOperationSuccess Then
                            SmSession.DatabaseConnection.TransactionCommit()
                            nProperCount += 1
                        End If
                    End If

                Next i
            End If

            ' Second pass: each stored predecessor whose id is absent from the submitted list is
            ' deleted.
            If NumOfPrecedence > 0 Then
                For k = 0 To NumOfPrecedence - 1
                    isExist = False
                    If j > 0 Then
                        For m = 0 To j - 1
                            If CLng(ObjectIds(m)) = dtTask.Rows(k).Item("ObjectId") Then
                                isExist = True
                                Exit For
                            End If
                        Next m
                    End If
                    If Not isExist Then

                        sQuery = "delete from pms_prectask where cn_task_id = " + CStr(SmObject.ObjectId)
                        sQuery = sQuery + " and cn_reltask_id = " + CStr(dtTask.Rows(k).Item("ObjectId"))
                        If SmSession.DatabaseConnection.ExecSQL3(sQuery) = SmarTeam.Std.Interop.SmarTeam.SmApplic.DatabaseOperationResultEnum.SmOperationSuccess Then
                            SmSession.DatabaseConnection.TransactionCommit()
                            nProperCount += 1
                        End If
                    End If
                Next
            End If

            ' Reloads from the database so dtTask, NumOfPrecedence and the repeater reflect the
            ' save.
            ShowPrecedence(SmObject.ObjectId)
            Dim sb As New StringBuilder
            sb = sb.Append("<script language='javascript'>")
            ' Propagation and the arrPrecInfo array are produced only when at least one statement
            ' succeeded. The window is closed in either case.
            If nProperCount > 0 Then
                Propagation2(SmSession, SmObject, SmObject.ClassId)
                sb = sb.Append("var arrPrecInfo = new Array();")
                Dim UpdateCounter As Integer = 0
                Pert_Propergation(SmObject, sb, UpdateCounter)
                sb = sb.Append("fnUnload(arrPrecInfo);")
            End If
            sb = sb.Append("window.close();")
            sb = sb.Append("</script>")

            Page.ClientScript.RegisterClientScriptBlock(Me.GetType(), "SmScript", sb.ToString)

        Catch ex As Exception
            SmShowAlert(Page, ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Pushes this task's plan dates later to satisfy each predecessor's relation. It saves each
    ''' change with a behavior that skips authorization, confirmation and scripts, and appends one
    ''' arrPrecInfo entry per predecessor row. After each row it hands off to PropagationWeb and
    ''' PropergationTreeAdd. No return value is assigned, so callers get 0.
    ''' </summary>
    Private Function Pert_Propergation(ByVal SmObject As ISmObject, ByRef sb As StringBuilder, ByRef UpdateCounter As Integer) As Integer
        Const FORMID = CShort(100)
        ' The default behavior is cloned so these relaxed settings apply only to the updates made
        ' here.
        Dim Behavior As ISmBehavior = SmSession.ObjectStore.DefaultBehavior.Clone
        Behavior.CheckAuthorization = False
        Behavior.ConfirmOperations = ConfirmOperationEnum.SmConfirmOperationNo
        Behavior.InvokeScripts = False

        Dim PlanEnd As DateTime
        Dim PlanStart As DateTime
        Dim i
        Dim oQuery As ISmSimpleQuery
        oQuery = SmSession.ObjectStore.NewSimpleQuery
        oQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
        Dim strSQL
        strSQL = "select P.CN_PLAN_START, P.CN_PLAN_END, PT.CN_RELATION from PMS_PRECTASK PT, TN_PMS P WHERE P.OBJECT_ID = PT.CN_RELTASK_ID "
        ' The task id is compared as a quoted literal here, unlike the unquoted id in
        ' ShowPrecedence.
        strSQL = strSQL & " AND CN_TASK_ID = '" & CStr(SmObject.ObjectId) & "'"
        oQuery.SelectStatement = strSQL
        oQuery.Run()
        Dim ClassId As Integer
        If oQuery.QueryResult.RecordCount > 0 Then
            Dim ParentObj As ISmObject
            ParentObj = SmObject.GetReferencedObject("CN_PROJECT_ID")
            ' ClassId is set to the object id of the object referenced by CN_PROJECT_ID. That
            ' value is what GetEndDateAsDouble and PropergationTreeAdd receive.
            ClassId = ParentObj.ObjectId
            Dim Restrict As String
            For i = 0 To oQuery.QueryResult.RecordCount - 1 Step 1
                Restrict = oQuery.QueryResult.ValueAsString("CN_RELATION", i)
                'now Update the Constraint Of the object.
                If Restrict = "FS" Then
                    ' FS: the start must fall at least one day after the predecessor's end. If the
                    ' predecessor ends on day 10 and the task starts on day 10, day 11 is later,
                    ' so the start moves to day 11. The end is then recomputed from CN_TERM. A
                    ' task already starting on day 12 is left alone.
                    If DateAdd(DateInterval.Day, 1, DateTime.FromOADate(oQuery.QueryResult.ValueAsDate("CN_PLAN_END", i))) > DateTime.FromOADate(SmObject.Data.ValueAsDate("CN_PLAN_START")) Then
                        SmObject.Data.ValueAsDate("CN_PLAN_START") = DateAdd(DateInterval.Day, 1, DateTime.FromOADate(oQuery.QueryResult.ValueAsDate("CN_PLAN_END", i))).ToOADate()
                        SmObject.Data.ValueAsDate("CN_PLAN_END") = GetEndDateAsDouble(SmSession, ClassId, DateTime.FromOADate(SmObject.Data.ValueAsDate("CN_PLAN_START")), SmObject.Data.Value("CN_TERM"))
                        SmObject.UpdateEx(Behavior)
                    End If
                ElseIf Restrict = "FF" Then
                    ' FF: the end is moved up to the predecessor's end when that is later; the
                    ' start is not changed and nothing is recomputed.
                    If DateTime.FromOADate(oQuery.QueryResult.ValueAsDate("CN_PLAN_END", i)) > DateTime.FromOADate(SmObject.Data.ValueAsDate("CN_PLAN_END")) Then
                        SmObject.Data.ValueAsDate("CN_PLAN_END") = DateTime.FromOADate(oQuery.QueryResult.ValueAsDate("CN_PLAN_END", i)).ToOADate()
                        SmObject.UpdateEx(Behavior)
                    End If
                ElseIf Restrict = "SS" Then
                    ' SS: the start moves to the predecessor's start when that is later, and the
                    ' end is recomputed from CN_TERM.
                    If DateTime.FromOADate(oQuery.QueryResult.ValueAsDate("CN_PLAN_START", i)) > DateTime.FromOADate(SmObject.Data.ValueAsDate("CN_PLAN_START")) Then
                        SmObject.Data.ValueAsDate("CN_PLAN_START") = DateTime.FromOADate(oQuery.QueryResult.ValueAsDate("CN_PLAN_START", i)).ToOADate()
                        SmObject.Data.ValueAsDate("CN_PLAN_END") = GetEndDateAsDouble(SmSession, ClassId, DateTime.FromOADate(SmObject.Data.ValueAsDate("CN_PLAN_START")), SmObject.Data.Value("CN_TERM"))
                        SmObject.UpdateEx(Behavior)
                    End If
                ElseIf Restrict = "SF" Then
                    ' SF: the end moves to the predecessor's start when that is later. Like the
                    ' other branches, this only moves dates later and never earlier, and each row
                    ' sees the previous rows' adjustments.
                    If DateTime.FromOADate(oQuery.QueryResult.ValueAsDate("CN_PLAN_START", i)) > DateTime.FromOADate(SmObject.Data.ValueAsDate("CN_PLAN_END")) Then
                        SmObject.Data.ValueAsDate("CN_PLAN_END") = DateTime.FromOADate(oQuery.QueryResult.ValueAsDate("CN_PLAN_START", i)).ToOADate()
                        SmObject.UpdateEx(Behavior)
                    End If
                End If
                Dim StartDate As DateTime = DateTime.FromOADate(SmObject.Data.ValueAsDate("CN_PLAN_START"))
                Dim EndDate As DateTime = DateTime.FromOADate(SmObject.Data.ValueAsDate("CN_PLAN_END"))
                ' Emits an entry of id, term, start and end, with dates as yyyy-mm-dd; Right("0" &
                ' n, 2) pads month 3 to "03". An entry is written for every predecessor row, even
                ' when no date changed.
                sb = sb.Append("arrPrecInfo[" & UpdateCounter & "] = new Array(" & SmObject.ObjectId & "," & SmObject.Data.Value("CN_TERM") & ",'" & StartDate.Year & "-" & Right("0" & StartDate.Month, 2) & "-" & Right("0" & StartDate.Day, 2) & "','" & EndDate.Year & "-" & Right("0" & EndDate.Month, 2) & "-" & Right("0" & EndDate.Day, 2) & "');")
                UpdateCounter += 1

                '\\ Do new Propagation
                PropagationWeb(SmSession, SmObject, SmObject.ClassId, sb, UpdateCounter)
                ' Both helpers receive sb and UpdateCounter by reference, so any entries they add
                ' continue the same arrPrecInfo numbering.
                PropergationTreeAdd(SmSession, oQuery, ClassId, SmObject, Behavior, sb, UpdateCounter)
            Next

        End If
        strSQL = ""
    End Function

#End Region

End Class
