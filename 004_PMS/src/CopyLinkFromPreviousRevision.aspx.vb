' Copies the task-to-task links stored in pms_prectask from a schedule's previous revision onto
' its latest revision, matching tasks by their CN_WBS_CODE. Page_Load runs on every request,
' postbacks included. It checks the license and the user's authorization, loads the schedule named
' by the oid and cid query values into ScheduleObject, and closes the window when the schedule has
' no children in pms_tree. The OK button posts back to btnOk_Click, which uses that field and
' calls CopyLinks. CopyLinks works through pms_expand rows, which the get_expand_pms procedure
' writes, keyed by session name and user id, and it passes every quoted SQL value through SqlText.
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmUtil
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports SmarTeam.Std.Interop.SmarTeam.SmartFlow
Imports SmarTeam.Std.SystemConfiguration
Imports SmarTeam.Std.Web.Specialized
Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.Foundation.Specialized
Imports ISPHA0HelpAbout

Partial Public Class CopyLinkFromPreviousRevision
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Session taken from SessionUtility on each request, used for every query and database
    ''' statement on the page.
    ''' </summary>
    Protected SmSession As ISmSession
    ''' <summary>
    ''' Schedule being worked on. It is set again by Page_Load on each request, and it is left as
    ''' Nothing when authorization fails, which makes btnOk_Click do nothing.
    ''' </summary>
    Protected ScheduleObject As ISmObject
    Protected Const ERR_GEN As Integer = 1
    Protected Const ERR_NONE As Integer = 0

    ''' <summary>
    ''' Translation helper created in Page_Load and used for every message text, including those
    ''' thrown from CopyLinks.
    ''' </summary>
    Private MyNlsUtility As NlsUtility

#Region "Web Form Designer Generated Code"

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'The following placeholder declaration is required by the Web Form Designer.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region


    ''' <summary>
    ''' Checks run in order: license, object lookup, authorization, then a child count. The first
    ''' failure is thrown and shown with SmShowAlert, so later checks are skipped.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            MyNlsUtility = New NlsUtility()
            lblMsg.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEREGENERATEWBS.LBLMSG", "Regenerate WBS Code?")
            ' The OK button first runs the client function fnRegenerateWBS before the image click
            ' posts back to btnOk_Click.
            btnOk.Attributes.Add("onclick", "fnRegenerateWBS()")
            Dim qry As ISmSimpleQuery
            Dim txt As String = ""
            Dim oid As Long
            Dim cid As Integer

            SmSession = SessionUtility.SmSession

            ' IsItOK must return exactly the token compared below. Any other returned text is
            ' appended to the license error message.
            Dim MyLicense As String = IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)
            If MyLicense <> "iTiSoK" Then Throw New Exception(SmartProjectGetTranslatedMessage(MyNlsUtility, "LBLLICENSE", "It is faild to get license.") & " : " & MyLicense)

            ' A non-numeric oid or cid makes CType throw InvalidCastException, which the Catch
            ' turns into an alert.
            oid = CType(Request.QueryString("oid"), Long)
            cid = CType(Request.QueryString("cid"), Integer)

            ' The class id goes first and the object id second. A Nothing result is rejected on
            ' the next line.
            ScheduleObject = SmSession.ObjectStore.RetrieveObject(cid, oid)

            If ScheduleObject Is Nothing Then Throw New Exception(SmartProjectGetTranslatedMessage(MyNlsUtility, "COMMON.MSG1", "Can't retrieve object."))
            ' Clearing the field before throwing matters on postbacks. Page_Load runs before
            ' btnOk_Click, so the click handler then finds Nothing and exits without copying.
            If Not CheckAuthorization(SmSession, ScheduleObject, 2) Then
                ScheduleObject = Nothing
                Throw New Exception(SmartProjectGetTranslatedMessage(MyNlsUtility, "AUTHORIZATION.ALERTMSG", "You don't have permission. Contact system administrator."))
            End If

            qry = SmSession.ObjectStore.NewSimpleQuery()
            qry.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
            ' The object id is joined into the statement as a number, with no quotes.
            txt = "select son_object_id from pms_tree where par_object_id =" & CType(ScheduleObject.Data.Value("OBJECT_ID"), String)
            qry.SelectStatement = txt
            qry.Run()

            ' With no pms_tree children, the page registers an alert naming the schedule by its
            ' PMS_ID and closes the window. The id is JavaScript-encoded so a quote cannot break
            ' the script.
            If qry.QueryResult.RecordCount < 1 Then
                Page.ClientScript.RegisterStartupScript(Me.GetType(), "SmScript", _
                    "<script language='javascript'>alert('" & _
                    SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEREGENERATEWBS.ALERTMSG1", "There is no child of") & " " & _
                    HttpUtility.JavaScriptStringEncode(CType(ScheduleObject.Data.Value(GetRealName(SmSession, "PMS_ID")), String)) & _
                    ".');window.close();</script>")
                Exit Sub
            End If
            qry.QueryResult.Clear()
        Catch excp As Exception
            SmShowAlert(Page, excp, False)
        End Try
    End Sub

    ''' <summary>
    ''' Doubles each single quote so a value can sit inside a SQL string literal; for example,
    ''' O'Neil becomes O''Neil.
    ''' </summary>
    Private Function SqlText(ByVal value As Object) As String
        Return Convert.ToString(value).Replace("'", "''")
    End Function

    ''' <summary>
    ''' Every statement is committed on its own. An exception part-way through leaves the links
    ''' inserted so far and any pms_expand rows already written in the database.
    ''' </summary>
    Private Function CopyLinks() As Integer
        Dim MyBehavior As ISmBehavior = SmSession.ObjectStore.DefaultBehavior.Clone()
        MyBehavior.CheckAuthorization = True
        MyBehavior.ConfirmOperations = ConfirmOperationEnum.smConfirmChangeState Or ConfirmOperationEnum.smConfirmDetachElement
        MyBehavior.InvokeScripts = False
        Dim DbResult As DatabaseOperationResultEnum
        Dim sql As String
        Dim MyOperationId As Integer
        Dim PreRevision As ISmObject
        Dim i As Integer
        Dim AttributeClass As ISmClassAttributes
        Dim AllRevision As ISmObjects

        Dim qry As ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
        qry.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
        Dim qryCheck As ISmSimpleQuery
        Dim qryInsert As ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
        qryInsert.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct

        ' The state is resolved through its lookup class to a name. The And means the exception is
        ' thrown unless that name is exactly "Checked In" or "Checked Out".
        If (SmSession.ObjectStore.GetSmLookUp(CType(ScheduleObject.Attributes("STATE").ReferencedClassId, Short), CType(ScheduleObject.Data.Value("STATE"), Integer)).Name <> "Checked In" And _
            SmSession.ObjectStore.GetSmLookUp(CType(ScheduleObject.Attributes("STATE").ReferencedClassId, Short), CType(ScheduleObject.Data.Value("STATE"), Integer)).Name <> "Checked Out") Then
            Throw New Exception(SmartProjectGetTranslatedMessage(MyNlsUtility, "Wrong State", "Current object state is not Checkin In or Checked Out. Cannot perform the operation."))
        End If

        ' A return of 1 from IsLastRevision is treated as "not the latest" and stops the copy.
        If PMSModule.IsLastRevision(SmSession, ScheduleObject, "") = 1 Then
            Throw New Exception(SmartProjectGetTranslatedMessage(MyNlsUtility, "Not Latest Revision", "It is not the latest revision. Cannot perform the operation."))
        End If
        AttributeClass = ScheduleObject.SmClass.Attributes
        AllRevision = ScheduleObject.RetrieveAllRevisions(AttributeClass)
        ' Index 1 of the revision list is used as the previous revision. A count of 1 means only
        ' the current revision exists.
        If AllRevision.Count > 1 Then
            PreRevision = AllRevision.Item(1)
        Else
            Throw New Exception(SmartProjectGetTranslatedMessage(MyNlsUtility, "No Previous Revision", "There is no previous revision. Cannot perform the operation."))
        End If
        ' The procedure call is written in SQL Server or DB2 syntax. For example, previous
        ' revision id 500, user 7 and session S give exec get_expand_pms 500,7,'S'.
        If SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeMSSQLServer Then
            sql = "exec get_expand_pms " & CType(PreRevision.ObjectId, String) & ","
            sql = sql & CType(SmSession.UserMetaInfo.UserId, String) & ","
            sql = sql & "'" & SqlText(SmSession.SessionName) & "'"
        ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeDB2 Then
            sql = "call get_expand_pms (" & CType(PreRevision.ObjectId, String) & ","
            sql = sql & CType(SmSession.UserMetaInfo.UserId, String) & ","
            sql = sql & "'" & SqlText(SmSession.SessionName) & "')"
        End If
        DbResult = CType(SmSession.DatabaseConnection.ExecSQL3(sql), DatabaseOperationResultEnum)
        If DbResult <> DatabaseOperationResultEnum.SmOperationSuccess Then Throw New Exception(SmartProjectGetTranslatedMessage(MyNlsUtility, "Database Error", "Database operation failed. Cannot perform the operation."))
        ' The commit comes before the select below, which reads the pms_expand rows that the
        ' procedure wrote for this session and user.
        SmSession.DatabaseConnection.TransactionCommit()
        ' Lists each pms_prectask link whose task lies in the previous revision's expansion. Both
        ' ends are turned into WBS codes by joining the schedule class table twice.
        sql = "select c.CN_WBS_CODE as task_wbs_code, "
        sql = sql & " d.CN_WBS_CODE as reltask_wbs_code, b.cn_relation"
        sql = sql & " from pms_expand a, pms_prectask b, " & SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PMS_CLASS")).TableName & " c, " & SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PMS_CLASS")).TableName & " d"
        sql = sql & " where session_name = '" & SqlText(SmSession.SessionName) & "'"
        sql = sql & " and current_id = " & CType(SmSession.UserMetaInfo.UserId, String)
        sql = sql & " and a.son_object_id = b.cn_task_id"
        sql = sql & " and b.cn_task_id = c.object_id"
        sql = sql & " and b.cn_reltask_id = d.object_id"
        qry.SelectStatement = sql
        qry.Run()
        If qry.QueryResult.RecordCount > 0 Then
            ' The old expansion is removed before the current revision is expanded. Otherwise a
            ' WBS code shared by both trees would match in both, and the check in the loop would
            ' return more than two rows and skip the link.
            sql = "delete from pms_expand where session_name = '" & SqlText(SmSession.SessionName) & "'"
            sql = sql & " and current_id = " & CType(SmSession.UserMetaInfo.UserId, String)
            If SmSession.DatabaseConnection.ExecSQL3(sql) = DatabaseOperationResultEnum.SmOperationSuccess Then
                SmSession.DatabaseConnection.TransactionCommit()
            End If
            If SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeMSSQLServer Then
                sql = "exec get_expand_pms " & CType(ScheduleObject.ObjectId, String) & ","
                sql = sql & CType(SmSession.UserMetaInfo.UserId, String) & ","
                sql = sql & "'" & SqlText(SmSession.SessionName) & "'"
            ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeDB2 Then
                sql = "call get_expand_pms (" & CType(ScheduleObject.ObjectId, String) & ","
                sql = sql & CType(SmSession.UserMetaInfo.UserId, String) & ","
                sql = sql & "'" & SqlText(SmSession.SessionName) & "')"
            End If
            DbResult = CType(SmSession.DatabaseConnection.ExecSQL3(sql), DatabaseOperationResultEnum)
            If DbResult <> DatabaseOperationResultEnum.SmOperationSuccess Then Throw New Exception(SmartProjectGetTranslatedMessage(MyNlsUtility, "Database Error", "Database operation failed. Cannot perform the operation."))
            SmSession.DatabaseConnection.TransactionCommit()
            qryCheck = SmSession.ObjectStore.NewSimpleQuery
            qryCheck.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
            ' Each old link is looked up by its two WBS codes. For example, a link from 1.2 to 1.3
            ' becomes a new row only if 1.2 and 1.3 each match one task in the current expansion.
            For i = 0 To qry.QueryResult.RecordCount - 1
                sql = "select object_id from pms_expand a, " & SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PMS_CLASS")).TableName & " b"
                sql = sql & " where session_name = '" & SqlText(SmSession.SessionName) & "'"
                sql = sql & " and current_id = " & CType(SmSession.UserMetaInfo.UserId, String)
                sql = sql & " and a.son_object_id = b.object_id"
                sql = sql & " and b." & "CN_WBS_CODE" & " = '" & SqlText(qry.QueryResult.Value("TASK_WBS_CODE", i)) & "'"
                sql = sql & " union all"
                sql = sql & " select object_id from pms_expand c, " & SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PMS_CLASS")).TableName & " d"
                sql = sql & " where session_name = '" & SqlText(SmSession.SessionName) & "'"
                sql = sql & " and current_id = " & CType(SmSession.UserMetaInfo.UserId, String)
                sql = sql & " and c.son_object_id = d.object_id"
                sql = sql & " and d." & "CN_WBS_CODE" & " = '" & SqlText(qry.QueryResult.Value("RELTASK_WBS_CODE", i)) & "'"
                qryCheck.SelectStatement = sql
                qryCheck.Run()
                ' The insert takes row 0 as the task and row 1 as the related task, following the
                ' order of the two halves of the union. A link is copied only when this check
                ' returns exactly two rows. Otherwise the link is skipped and the loop goes on
                ' with the next one.
                If qryCheck.QueryResult.RecordCount <> 2 Then
                    qryCheck.QueryResult.Clear()
                    Continue For
                End If
                ' The new row reuses the old link's CN_RELATION value with the task ids found in
                ' the current revision.
                sql = "insert into pms_prectask (CN_TASK_ID, CN_RELTASK_ID, CN_RELATION) values ( "
                sql = sql & " " & CType(qryCheck.QueryResult.Value("OBJECT_ID", 0), String) & ","
                sql = sql & " " & CType(qryCheck.QueryResult.Value("OBJECT_ID", 1), String) & ","
                sql = sql & " '" & SqlText(qry.QueryResult.Value("CN_RELATION", i)) & "')"
                DbResult = CType(SmSession.DatabaseConnection.ExecSQL3(sql), DatabaseOperationResultEnum)
                If DbResult <> DatabaseOperationResultEnum.SmOperationSuccess Then Throw New Exception(SmartProjectGetTranslatedMessage(MyNlsUtility, "Database Error", "Database operation failed. Cannot perform the operation."))
                SmSession.DatabaseConnection.TransactionCommit()
                qryCheck.QueryResult.Clear()
            Next
        End If
        ' Sets CN_REF_PMS_ID to this schedule's object id on every object whose id appears in the
        ' pms_expand rows for this session and user.
        sql = "update " & SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PMS_CLASS")).TableName & " set CN_REF_PMS_ID = " & CType(ScheduleObject.ObjectId, String)
        sql = sql & " where object_id in (select son_object_id from pms_expand "
        sql = sql & " where session_name = '" & SqlText(SmSession.SessionName) & "'"
        sql = sql & " and current_id = " & CType(SmSession.UserMetaInfo.UserId, String) & ")"
        DbResult = CType(SmSession.DatabaseConnection.ExecSQL3(sql), DatabaseOperationResultEnum)
        If DbResult <> DatabaseOperationResultEnum.SmOperationSuccess Then Throw New Exception(SmartProjectGetTranslatedMessage(MyNlsUtility, "Database Error", "Database operation failed. Cannot perform the operation."))
        SmSession.DatabaseConnection.TransactionCommit()
        ' Removes this session's expansion rows. The commit is made only when the delete succeeds.
        sql = "delete from pms_expand where session_name = '" & SqlText(SmSession.SessionName) & "'"
        sql = sql & " and current_id = " & CType(SmSession.UserMetaInfo.UserId, String)
        If SmSession.DatabaseConnection.ExecSQL3(sql) = DatabaseOperationResultEnum.SmOperationSuccess Then
            SmSession.DatabaseConnection.TransactionCommit()
        End If
        qry.QueryResult.Clear()
        qry = Nothing

        Return MyOperationId
    End Function
    ''' <summary>
    ''' ScheduleObject is Nothing here when Page_Load failed or refused access in this same request.
    ''' </summary>
    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnOk.Click
        Try
            If ScheduleObject Is Nothing Then Exit Sub
            CopyLinks()
            ' After a successful copy, the script hides the elements found by getRef as 'button'
            ' and 'progress', shows the completion message and closes the window.
            Page.ClientScript.RegisterStartupScript(Me.GetType(), "SmScript", "<script language='javascript'>getRef('button').style.display='none';getRef('progress').style.display='none';alert('" & SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEREGENERATEWBS.ALERTMSG2", "It is completed.") & "');window.close();</script>")
        Catch excp As Exception
            SmShowAlert(Page, excp, False)
        End Try

    End Sub
End Class
