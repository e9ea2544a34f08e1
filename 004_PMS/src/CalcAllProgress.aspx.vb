Imports System.Data.OleDb
Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports SmarTeam.Std.SystemConfiguration

''' <summary>
''' Lets a user recalculate the progress of every summary task under one project schedule. Page_Load
''' runs on each request and refills the shared fields before the button handler runs: the session,
''' the schedule named by the oid and cid query values, the project it references, and
''' blnAuthorized. On OK, RecalcAllProgressRate calls a stored procedure that expands the schedule
''' tree into pms_expand for this user and session. It then rewrites each parent's CN_PROGRESS from
''' its children, deepest level first. Temporary rows are removed after the recalculation and again
''' on every unload.
''' </summary>
Public Class CalcAllProgress
    Inherits System.Web.UI.Page

    Protected SmSession As ISmSession
    ''' <summary>
    ''' ERR_GEN and ERR_NONE are the only codes GetProjectSchedule returns.
    ''' </summary>
    Protected Const ERR_GEN As Integer = 1
    Protected Const ERR_NONE As Integer = 0
    Protected ProjectObject As ISmObject
    Protected ProjectSchedule As ISmObject 'CN-OUT project schedule
    Dim MyNlsUtility As NlsUtility
    ''' <summary>
    ''' This is False at the start of each request, and btnOk_Click does nothing unless Page_Load
    ''' set it.
    ''' </summary>
    Dim blnAuthorized As Boolean

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub


    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Dim oid As Long
            Dim Cid As Integer

            MyNlsUtility = New NlsUtility

            ' Buttons handler
            lblMsg.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGECALCALLPROGRESS.LBLMSG", "Recalculate progress?")
            btnOk.Attributes.Add("onclick", "fnRecalculateProgress()")

            SmSession = SessionUtility.SmSession

            Dim strLisence As String, strUserLogin As String
            strUserLogin = CType(SmSession.UserMetaInfo, ISmUserMetaInfo).UserLogin
            strLisence = IsItOK(SmSession, strUserLogin)
            ' IsItOK must return exactly this marker string. Any other result is added to the
            ' error text shown to the user.
            If strLisence <> "iTiSoK" Then
                Throw New Exception(SmartProjectGetTranslatedMessage(MyNlsUtility, "LBLLICENSE", "It is faild to get license.") & " : " & strLisence)
            End If


            ' Non-numeric query values throw here, and the Catch below shows the error as an
            ' alert.
            oid = CLng(Request.QueryString("oid"))
            Cid = CInt(Request.QueryString("cid"))

            ' cid is narrowed to Short and oid to Integer, so values outside those ranges throw
            ' OverflowException.
            ProjectSchedule = SmSession.ObjectStore.RetrieveObject(CShort(Cid), CInt(oid))

            ' Authorization is checked against the schedule object, not the project.
            If Not CheckAuthorization(SmSession, ProjectSchedule, 2) Then
                Throw New Exception(SmartProjectGetTranslatedMessage(MyNlsUtility, "AUTHORIZATION.ALERTMSG", "You don't have permission. Contact system administrator."))
            End If
            ' This is reached only when both the license check and the authorization check passed.
            blnAuthorized = True

            Dim sqlQuery As ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
            sqlQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct

            'Retrieve reference to project object.
            Dim lngProjectScheduleObjectId As Long
            Dim intProjectScheduleClassId As Integer

            lngProjectScheduleObjectId = ProjectSchedule.ObjectId
            intProjectScheduleClassId = ProjectSchedule.ClassId

            ' The project is found through the schedule's CN_PROJECT_ID reference attribute.
            ProjectObject = ProjectSchedule.GetReferencedObject("CN_PROJECT_ID")

            If Not ProjectObject Is Nothing Then ProjectObject.Retrieve() 'ProjectSchedule 
            If Not ProjectObject Is Nothing Then ProjectObject.Retrieve() 'ProjectSchedule 

            If ProjectObject Is Nothing Then
                Page.ClientScript.RegisterStartupScript(Me.GetType(), "SmScript", "<script language='javascript'>alert('" & SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGECALCALLPROGRESS.ALERTMSG1", "There is no project info related. Please, synchronize project.") & "');</script>")
                Exit Sub
            End If


        Catch oEx As Exception
            ' If the license or authorization check throws, it does so before blnAuthorized is
            ' set, so the OK button later does nothing.
            SmShowAlert(Me.Page, oEx, False)
        End Try

    End Sub
    Private Function RecalcAllProgressRate() As Integer
        Dim sSelect As String = ""

        Dim SmBehavior As ISmBehavior

        ' Working on a clone leaves the session's default behavior untouched. Parent updates then
        ' run without confirmation prompts, authorization checks or scripts.
        SmBehavior = SmSession.ObjectStore.DefaultBehavior.Clone
        SmBehavior.ConfirmOperations = ConfirmOperationEnum.coConfirmNone
        SmBehavior.CheckAuthorization = False
        SmBehavior.InvokeScripts = False
        Dim nRecordCount As Integer
        Dim j As Integer
        Dim oChildObj As ISmObject, oParentObj As ISmObject
        Dim Status As DatabaseOperationResultEnum
        Dim sqlQuery2, sqlQuery As ISmSimpleQuery

        'Check for existing schedule

        If ProjectSchedule Is Nothing Then
            Throw New Exception(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGECALCALLPROGRESS.ALERTMSG2", "There is no schedule info linked to the project."))
        End If

        'Analizes content of table 'pms_expand' and copies its content to 'pmstree' table.

        sqlQuery = SmSession.ObjectStore.NewSimpleQuery
        sqlQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
        sqlQuery2 = SmSession.ObjectStore.NewSimpleQuery
        sqlQuery2.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct

        ' The same procedure is called with each server's syntax: exec without parentheses on SQL
        ' Server, call with parentheses on Oracle. Quotes in the session name are doubled. For any
        ' other database type sSelect stays empty.
        If SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeMSSQLServer Then
            sSelect = "exec get_expand_pms " & ProjectSchedule.ObjectId & ","
            sSelect = sSelect & CType(SmSession.UserMetaInfo, ISmUserMetaInfo).UserId & ","
            sSelect = sSelect & "'" & Replace(SmSession.SessionName, "'", "''") & "'"
        ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeOracle Then
            sSelect = "call get_expand_pms (" & ProjectSchedule.ObjectId & ","
            sSelect = sSelect & CType(SmSession.UserMetaInfo, ISmUserMetaInfo).UserId & ","
            sSelect = sSelect & "'" & Replace(SmSession.SessionName, "'", "''") & "')"
        End If

        Status = SmSession.DatabaseConnection.ExecSQL3(sSelect)
        ' Commits what the procedure wrote before the select below reads pms_expand.
        SmSession.DatabaseConnection.TransactionCommit()

        'Performs query to get values from the content of table 'pms_expand'. 
        sSelect = "select a.son_object_id, c.class_id, a.par_object_id, b.class_id as par_class_id"
        If SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeMSSQLServer Then
            sSelect = sSelect & " from (select ilevel as lvl, par_object_id, son_object_id from pms_expand"
        ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeOracle Then
            sSelect = sSelect & " from (select ilevel as lvl, par_object_id, son_object_id from pms_expand"
        End If
        sSelect = sSelect & " where  current_id = " & CType(SmSession.UserMetaInfo, ISmUserMetaInfo).UserId
        sSelect = sSelect & " and session_name = '" & Replace(SmSession.SessionName, "'", "''") & "'"
        sSelect = sSelect & " and current_id = " & CType(SmSession.UserMetaInfo, ISmUserMetaInfo).UserId
        sSelect = sSelect & " ) a, tn_pms b, tn_pms c"
        sSelect = sSelect & " where a.son_object_id = c.object_id"
        sSelect = sSelect & " and a.par_object_id = b.object_id"
        sSelect = sSelect & " order by a.lvl desc"

        sqlQuery.SelectStatement = sSelect
        sqlQuery.Run()
        nRecordCount = sqlQuery.QueryResult.RecordCount
        ' The temporary rows are not removed on this path here, but Page_Unload still removes
        ' them.
        If nRecordCount = 0 Then
            Throw New Exception(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGECALCALLPROGRESS.ALERTMSG3", "There are no children of the schedule."))
        End If

        ' Each row is one child–parent pair. A parent with n children is recomputed n times, and
        ' each pass gives the same sum.
        For j = 0 To nRecordCount - 1

            'Retrieve the son and parent objects
            oChildObj = SmSession.ObjectStore.RetrieveObject(
                CShort(sqlQuery.QueryResult.Value("CLASS_ID", j)), CInt(sqlQuery.QueryResult.Value("SON_OBJECT_ID", j)))

            oParentObj = SmSession.ObjectStore.RetrieveObject(
                CShort(sqlQuery.QueryResult.Value("PAR_CLASS_ID", j)), CInt(sqlQuery.QueryResult.Value("PAR_OBJECT_ID", j)))


            If Not oChildObj Is Nothing And Not oParentObj Is Nothing Then
                ' Calculate Summery Task progress
                sSelect = "select sum(b.cn_weight * b.cn_progress / 100) as progress"
                sSelect = sSelect & " from pms_tree a, tn_pms b"
                sSelect = sSelect & " where a.son_object_id = b.object_id and"
                sSelect = sSelect & " a.par_object_id = " & oParentObj.ObjectId
                sqlQuery2.SelectStatement = sSelect
                sqlQuery2.Run()
                ' Calculate Summery Task progress
                oParentObj.Data.ValueAsString("CN_PROGRESS") = CStr(sqlQuery2.QueryResult.Value("PROGRESS", 0))
                ' Status is assigned but not checked, so a failed update does not stop the loop.
                Status = oParentObj.UpdateEx(SmBehavior)
            End If
        Next j

        ' Remove_Temp_Record is also called from Page_Unload, so cleanup runs even when this
        ' method throws.
        Remove_Temp_Record(SmSession)


    End Function
    ''' <summary>
    ''' Finds the schedule related to ProjectObject in the PMS_PRJ_REL table, which must already be
    ''' set. The schedule can sit on either side of the relation. If class_id1 is the schedule class
    ''' and object_id2 is the project, object_id1 is returned; otherwise object_id2 is returned.
    ''' Only the first row is used. ScheduleObject is set only when a row exists.
    ''' </summary>
    Function GetProjectSchedule(ByRef ScheduleObject As ISmObject) As Integer
        Dim sSelect As String = ""
        Dim intScheduleClassId As Integer
        intScheduleClassId = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "Schedule")).ClassId
        Dim sqlQuery As ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
        sqlQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
        sSelect = "select case when class_id1 = " & intScheduleClassId & " and object_id2 = " & ProjectObject.ObjectId & " then object_id1 else object_id2 end as object_id1 from " & SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "PMS_PRJ_REL")).TableName & " where "
        sSelect = sSelect & " (class_id1 = " & intScheduleClassId & " and object_id2 = " & ProjectObject.ObjectId & ")"
        sSelect = sSelect & " or (class_id2 = " & intScheduleClassId & " and object_id1 = " & ProjectObject.ObjectId & ")"
        sqlQuery.SelectStatement = sSelect
        sqlQuery.Run()
        If sqlQuery.QueryResult.RecordCount > 0 Then
            ScheduleObject = SmSession.ObjectStore.RetrieveObject(CShort(intScheduleClassId), CInt(CType(sqlQuery.QueryResult.Value("OBJECT_ID1", 0), Long)))
            If ScheduleObject Is Nothing Then
                Return ERR_GEN
            Else
                Return ERR_NONE
            End If
        Else
            Return ERR_GEN
        End If


    End Function

    ''' <summary>
    ''' Runs at the end of every request, including the first load, and shows cleanup errors as
    ''' alerts.
    ''' </summary>
    Private Sub Page_Unload(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Unload
        Try
            Remove_Temp_Record(SmSession)
        Catch ex As Exception
            PMS.SmShowAlert(Me.Page, ex, False)
        End Try
    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnOk.Click
        Try
            ' This guard stops recalculation when Page_Load failed before the authorization check
            ' passed.
            If Not blnAuthorized Then Exit Sub
            Call RecalcAllProgressRate()
            ' On success, the script hides the button and progress elements, shows the completion
            ' message and closes the window.
            Page.ClientScript.RegisterStartupScript(Me.GetType(), "SmScript", "<script language='javascript'>getRef('button').style.display='none';getRef('progress').style.display='none';alert('" & SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGECALCALLPROGRESS.ALERTMSG4", "It is completed.") & "');window.close();</script>")
        Catch ex As Exception
            SmShowAlert(Me.Page, ex, False)
        End Try

    End Sub

End Class
