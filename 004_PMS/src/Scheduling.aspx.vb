Imports Microsoft.VisualBasic.DateAndTime
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Foundation


''' <summary>
''' Code-behind page for planning a project schedule. It builds the WBS grid, and its postback
''' handlers edit, add, delete and reorder schedule items. Each handler reloads the grid through
''' GetWbs after its change.
''' </summary>
Public Class Scheduling
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub


    ''' <summary>
    ''' Session taken from SessionUtility on every Page_Load. All object store, metadata and raw SQL
    ''' calls in this page go through it.
    ''' </summary>
    Protected SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession
    ''' <summary>
    ''' Schedule object named by the oid/cid query string. Every GetWbs call uses its class and
    ''' object id as the root, and IsInCurrentProject compares other objects against its
    ''' CN_PROJECT_ID.
    ''' </summary>
    Public ProjectSchedule As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
    ''' <summary>
    ''' Return codes of GetWbs. ERR_NONE means the expansion found at least one descendant row;
    ''' ERR_GEN means only the root row was built.
    ''' </summary>
    Public Const ERR_NONE As Integer = 0
    Public Const ERR_GEN As Integer = 1
    ''' <summary>
    ''' Class id resolved from the TASK_CLASS real name. GetWbs uses it to choose which rows get the
    ''' task buttons. It is also written to a hidden field and passed to Propagation2.
    ''' </summary>
    Public TaskClassId As Integer
    Public ScheduleClassId As Integer

    ''' <summary>
    ''' Rebuilt from scratch by each GetWbs call and bound to rptSchedule. It holds one row for the
    ''' root schedule plus one row per expanded descendant.
    ''' </summary>
    Protected dtSchedule As DataTable
    Protected oid As Integer
    Protected cid As Short
    Protected WithEvents lbnTest As System.Web.UI.WebControls.LinkButton
    Protected WithEvents hidUpdateIndex As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Translated alert texts, filled in Page_Load on every request, postbacks included, with an
    ''' English default when no translation is found.
    ''' </summary>
    Protected sAlertMsg1 As String
    Protected sAlertMsg2 As String
    Protected sAlertMsg4 As String
    Protected sAlertMsg5 As String
    Protected WithEvents lbnSave As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lbnDelete As System.Web.UI.WebControls.LinkButton
    ''' <summary>
    ''' Translated message for non-numeric duration input, also filled on every request.
    ''' </summary>
    Protected AlertMsgNumberOnly As String

    Protected WithEvents lbnAddOk As System.Web.UI.WebControls.LinkButton

    Private MyNlsUtility As NlsUtility
    ''' <summary>
    ''' Becomes True only after both authorization checks in Page_Load pass. The Save, Delete and
    ''' Add handlers run after Page_Load and return at once while it is still False, which happens
    ''' when Load threw before reaching the assignment.
    ''' </summary>
    Private bAuthorized As Boolean

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

#End Region

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' These three headers stop the browser from caching the page, so each visit reads the
            ' schedule again from the server.
            Response.AddHeader("Cache-Control", "no-cache")
            Response.AddHeader("Expires", "0")
            Response.AddHeader("Pragma", "no-cache")

            SmSession = SmarTeam.Std.Foundation.SessionUtility.SmSession
            MyNlsUtility = New NlsUtility()
            ' The license module returns one fixed sentinel string on success. Any other string is
            ' treated as the failure reason and appended to the translated license message.
            Dim sLicenseMsg As String = LicenseModule.IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)
            If sLicenseMsg <> "iTiSoK" Then
                Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "LBLLICENSE", "It is failed to get license.") & " : " & sLicenseMsg)
            End If
            Dim ScheduleNameBox5 As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery
            Dim ProjectObject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
            ' oid and cid identify the schedule object. A non-numeric value makes the conversion
            ' throw, and the catch at the end of Page_Load shows it.
            oid = CInt(Request.QueryString("oid"))
            cid = CShort(Request.QueryString("cid"))
            Dim sTmpName As String = Request.QueryString("nb")

            ScheduleNameBox5 = SmSession.ObjectStore.NewSimpleQuery
            ' The schedule is retrieved before the authorization checks because both checks take
            ' this object as input.
            ProjectSchedule = SmSession.ObjectStore.RetrieveObject(cid, oid)

            'Check Authorization
            If MyPMSModule.CheckAuthorization(SmSession, ProjectSchedule, 2) = False Or MyPMSModule.CheckDevisionAuthorization(SmSession, ProjectSchedule) = False Then
                ' Reached when either the general check or the division check fails. Nothing below
                ' runs, so bAuthorized keeps its False value for the event handlers of this
                ' request.
                Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "AUTHORIZATION.ALERTMSG", "You don't have permission. Contact system administrator."))
            End If
            bAuthorized = True

            ' Check Last Revision
            If PMSModule.IsLastRevision(SmSession, ProjectSchedule, "Plan Schedule") = 1 Then
                ' A result of 1 from IsLastRevision is treated as an outdated revision. It stops
                ' the page before the grid or any labels are filled.
                Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGESETPARTICIPANTS.ALERTMSG_NOTMADE", "Not Latest Revision \n Plan Schedule cannot be performed."))
            End If

            ' The project is reached through the schedule's CN_PROJECT_ID reference. Retrieve
            ' loads its attributes, which the name, revision and date labels below read.
            ProjectObject = ProjectSchedule.GetReferencedObject("CN_PROJECT_ID")
            ProjectObject.Retrieve()

            ScheduleClassId = SmSession.MetaInfo.SmClassByName("Schedule").ClassId
            ' TASK_CLASS is mapped to its real class name before lookup, so the task class can
            ' differ between installations while the code stays the same.
            TaskClassId = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "TASK_CLASS")).ClassId

            ScheduleNameBox5.QueryResult.Clear()
            ScheduleNameBox5 = Nothing

            ' Hidden fields pass the task class id and the project object id to the page's client
            ' script.
            hidTaskClassId.Value = CStr(TaskClassId)
            hidProjectObjectId.Value = CStr(ProjectObject.ObjectId)

            ''Populate Tree start
            If IsPostBack = False Then

                ' The grid is built only on the first request. On postbacks it is rebuilt inside
                ' the handlers after they change data.
                GetWbs(ProjectSchedule.ClassId, ProjectSchedule.ObjectId)

            End If

            lblPageSubject.Text = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGESCHEDULING.PAGESUBJECT", "Plan Schedule")
            lblPageNav.Text = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGESCHEDULING.PAGESUBJECT", "Plan Schedule")
            ' The optional nb query value is HTML-encoded and put in front of the navigation label
            ' with a ">" separator. For example, "Alpha" gives "Alpha>Plan Schedule" when the
            ' default text is used.
            If sTmpName <> "" Then
                lblPageNav.Text = Server.HtmlEncode(sTmpName) & ">" & lblPageNav.Text
            End If
            ' The project name attribute is looked up by its real name. The revision is appended
            ' after it, separated by spaces.
            lblProjectName.Text = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGESCHEDULING.LBLPROJECTNAME", "Project Name :") _
                & " " & ProjectObject.Data.ValueAsString(PMSModule.GetRealName(SmSession, "PRJ_NAME")) _
                & " " & ProjectObject.Data.Value("REVISION")
            lblTaskDuration.Text = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGESCHEDULING.LBLTASKDURATION", "Duration :") & " "
            ' Project start and end dates are shown as the object store formats them, not in the
            ' yyyy-MM-dd form used in the grid rows.
            lblStartDate.Text = ProjectObject.Data.ValueAsString("CN_UNT_SYR")
            lblDueDate.Text = ProjectObject.Data.ValueAsString("CN_UNT_END")

            sAlertMsg1 = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGESCHEDULING.ALERTMSG1", "assignable date is not available.")
            sAlertMsg2 = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGESCHEDULING.ALERTMSG2", "Plan End Date is earlier than Plan Start Date. Please, Correct this.")
            sAlertMsg4 = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGESCHEDULING.ALERTMSG4", "Task name is empty. input task name.")
            sAlertMsg5 = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGESCHEDULING.ALERTMSG5", "Delete object?")

            AlertMsgNumberOnly = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGESCHEDULING.ALERTMSG3", "Duration only number input is possible.")

            'Client Script
            Dim sClientScript As New Text.StringBuilder
            ' Startup script that fills the five grid column headers with translated captions once
            ' the page has rendered. The guard on lblTblHead1 skips all five when the header cells
            ' are not present.
            sClientScript = sClientScript.Append("<script language='javascript'>")
            sClientScript = sClientScript.Append(Chr(13))
            sClientScript = sClientScript.Append("if (getRef('lblTblHead1')) {")
            sClientScript = sClientScript.Append(Chr(13))

            sClientScript = sClientScript.Append("getRef('lblTblHead1').innerText='" & MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGESCHEDULING.LBLTABLEHEAD1", "No.") & "';")
            sClientScript = sClientScript.Append(Chr(13))
            sClientScript = sClientScript.Append("getRef('lblTblHead2').innerText='" & MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGESCHEDULING.LBLTABLEHEAD2", "Task Name") & "';")
            sClientScript = sClientScript.Append(Chr(13))
            sClientScript = sClientScript.Append("getRef('lblTblHead3').innerText='" & MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGESCHEDULING.LBLTABLEHEAD3", "Duration") & "';")
            sClientScript = sClientScript.Append(Chr(13))
            sClientScript = sClientScript.Append("getRef('lblTblHead4').innerText='" & MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGESCHEDULING.LBLTABLEHEAD4", "Plan Start Date") & "';")
            sClientScript = sClientScript.Append(Chr(13))
            sClientScript = sClientScript.Append("getRef('lblTblHead5').innerText='" & MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGESCHEDULING.LBLTABLEHEAD5", "Plan End Date") & "';")

            sClientScript = sClientScript.Append("}")
            sClientScript = sClientScript.Append(Chr(13))
            sClientScript = sClientScript.Append("</script>")

            ' Startup scripts and client script blocks are kept in separate registries. Sharing
            ' the key "SmScript" with GenerateClassTypeScript therefore does not make one replace
            ' the other.
            ClientScript.RegisterStartupScript(Me.GetType(), "SmScript", sClientScript.ToString)


            ' Runs on every request, so the class-type function exists on the client for the add
            ' dialog even after postbacks.
            GenerateClassTypeScript()

        Catch ex As Exception
            ' Any failure above, including license, authorization and revision checks, is shown
            ' through SmShowAlert instead of propagating to ASP.NET.
            SmShowAlert(Page, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Emits a client function GetClassTypeList(cid) that returns a select element named
    ''' cboClassType. Each leaf class of the PMS class gets one switch case, and its options list
    ''' the child classes allowed under that class in its default hierarchy, with the name as text
    ''' and the class id as value. lbnAddOk reads the chosen value back from the cboClassType form
    ''' field.
    ''' </summary>
    Private Function GenerateClassTypeScript()
        ' PMS function을 위한 javascript로 변환
        Dim sjs As New Text.StringBuilder
        Dim i As Integer, ordCount As Integer
        Dim pmsClass As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmClass
        Dim classId As Short
        Dim pmsClasses As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmClasses
        Dim classObject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmClass
        Dim childClasses As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmClasses

        pmsClass = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "PMS_CLASS"))
        classId = pmsClass.ClassId
        sjs = sjs.Append("<script language='javascript'>" & vbCrLf)
        sjs = sjs.Append("function GetClassTypeList(cid) {" & vbCrLf)
        sjs = sjs.Append("    var el = document.createElement('select');" & vbCrLf)
        sjs = sjs.Append("    el.id = 'cboClassType';" & vbCrLf)
        sjs = sjs.Append("    el.name = 'cboClassType';" & vbCrLf)
        sjs = sjs.Append("    el.style.width = '100%';" & vbCrLf)
        sjs = sjs.Append("    switch(cid) {" & vbCrLf)
        ' Only leaf classes become cases. A cid that matches none of them reaches the empty
        ' default branch and gets a select with no options.
        pmsClasses = pmsClass.LeafClasses
        For i = 0 To pmsClasses.Count - 1
            sjs = sjs.Append("        case " & pmsClasses.Item(i).ClassId & " :" & vbCrLf)
            classObject = pmsClasses.Item(i)
            ' GetChildClasses may return Nothing. The case then has no options and goes straight
            ' to its break.
            childClasses = classObject.ObjectTree.GetChildClasses(classObject.DefaultHierachicalClassId)
            If Not childClasses Is Nothing Then
                For ordCount = 0 To childClasses.Count - 1
                    ' Option indexes restart at 0 for each case, so each select starts with the
                    ' first allowed child class.
                    sjs = sjs.Append("            el.options[" & ordCount & "] = new Option('" & childClasses.Item(ordCount).Name & "', " & childClasses.Item(ordCount).ClassId & ");" & vbCrLf)
                Next
            End If
            sjs = sjs.Append("            break;" & vbCrLf)
        Next
        sjs = sjs.Append("        default :" & vbCrLf)
        sjs = sjs.Append("    }" & vbCrLf)
        sjs = sjs.Append("    return el;" & vbCrLf)
        sjs = sjs.Append("}" & vbCrLf)

        sjs = sjs.Append("</script>")
        ' Registered as a client script block so the function is defined near the top of the form,
        ' before any page script that calls it.
        ClientScript.RegisterClientScriptBlock(Me.GetType(), "SmScript", sjs.ToString())

    End Function

    ''' <summary>
    ''' Expands the tree under the given object into the session's temporary expansion table, reads
    ''' the rows back joined to tn_pms, and binds them under a root row to rptSchedule. If the
    ''' object cannot be retrieved, nothing is bound and the function returns its default value 0.
    ''' </summary>
    Private Function GetWbs(ByVal ClassID As Short, ByVal ObjectID As Integer) As Integer
        Dim sCmd As String = "", iCount As Integer
        Dim ii As Integer
        Dim drSch As DataRow
        Dim parentObj As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
        Dim query As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery
        Dim ExecSQL3Result As SmarTeam.Std.Interop.SmarTeam.SmApplic.DatabaseOperationResultEnum

        parentObj = SmSession.ObjectStore.RetrieveObject(ClassID, ObjectID)
        If Not parentObj Is Nothing Then
            query = SmSession.ObjectStore.NewSimpleQuery
            ' SmSlctOnlyAtts is set here and again before Run. The second assignment is the one
            ' that applies to the custom select.
            query.RunQueryMode = SmarTeam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.SmConnectionAndStruct
            query.SelectMode = SmarTeam.Std.Interop.SmarTeam.SmApplic.SelectModeEnum.SmSlctOnlyAtts

            ' Clears temporary expansion rows left from earlier calls before the stored procedure
            ' fills them again. Page_Unload clears them once more after each request.
            PMSModule.Remove_Temp_Record(SmSession)

            ' The call syntax differs by database: exec on SQL Server, call with bracketed
            ' arguments on Oracle. The arguments are the parent object id, the user id and the
            ' session name, the same keys the select below filters pms_expand on. For any other
            ' database type, sCmd stays empty.
            If SmSession.Database.DatabaseType = SmarTeam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.SmDbTypeMSSQLServer Then
                sCmd = "exec get_expand_pms " & parentObj.ObjectId & ","
                sCmd = sCmd & SmSession.UserMetaInfo.UserId & ", '" & SmSession.SessionName & "'"
            ElseIf SmSession.Database.DatabaseType = SmarTeam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.SmDbTypeOracle Then
                sCmd = "call get_expand_pms (" & parentObj.ObjectId & ","
                sCmd = sCmd & SmSession.UserMetaInfo.UserId & ", '" & SmSession.SessionName & "')"
            End If

            ExecSQL3Result = SmSession.DatabaseConnection.ExecSQL3(sCmd)
            ' The commit follows the stored procedure so the rows it wrote are committed before
            ' the select below reads them.
            SmSession.DatabaseConnection.TransactionCommit()

            If SmSession.Database.DatabaseType = SmarTeam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.SmDbTypeMSSQLServer Then
                ' Builds a name column of the form "wbs: name", for example "0102: Design". Rows
                ' are ordered by WBS code, so with prefix-built codes each child row follows its
                ' parent.
                sCmd = "select a.son_object_id, c.class_id, a.par_object_id,"
                sCmd = sCmd & " a.lvl , c.cn_wbs_code + ': ' + c." & PMSModule.GetRealName(SmSession, "PMS_NAME") & " as " & PMSModule.GetRealName(SmSession, "PMS_NAME") & ","
                sCmd = sCmd & " c.cn_term, cn_plan_start, cn_plan_end"
                sCmd = sCmd & " from (select ilevel as lvl, par_object_id, son_object_id from pms_expand"
                sCmd = sCmd & " where current_id = " & SmSession.UserMetaInfo.UserId
                sCmd = sCmd & " and session_name = '" & SmSession.SessionName & "'"
                sCmd = sCmd & " and current_id = " & SmSession.UserMetaInfo.UserId
                sCmd = sCmd & " ) a, tn_pms c"
                sCmd = sCmd & " where a.son_object_id = c.object_id order by c.cn_wbs_code"

            ElseIf SmSession.Database.DatabaseType = SmarTeam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.SmDbTypeOracle Then
                ' Same query as the SQL Server branch. The only difference is Oracle's || operator
                ' for string concatenation.
                sCmd = "select a.son_object_id, c.class_id, a.par_object_id,"
                sCmd = sCmd & " a.lvl , c.cn_wbs_code ||': '|| c." & PMSModule.GetRealName(SmSession, "PMS_NAME") & " as " & PMSModule.GetRealName(SmSession, "PMS_NAME") & ","
                sCmd = sCmd & " c.cn_term, cn_plan_start, cn_plan_end"
                sCmd = sCmd & " from (select ilevel as lvl, par_object_id, son_object_id from pms_expand"
                sCmd = sCmd & " where current_id = " & SmSession.UserMetaInfo.UserId
                sCmd = sCmd & " and session_name = '" & SmSession.SessionName & "'"
                sCmd = sCmd & " and current_id = " & SmSession.UserMetaInfo.UserId
                sCmd = sCmd & " ) a, tn_pms c"
                sCmd = sCmd & " where a.son_object_id = c.object_id order by c.cn_wbs_code"
            End If

            query.SelectStatement = sCmd
            query.SelectMode = SmarTeam.Std.Interop.SmarTeam.SmApplic.SelectModeEnum.SmSlctOnlyAtts
            query.Run()
            iCount = query.QueryResult.RecordCount

            ' The pre* columns hold the values as read. Duration, StartDate and DueDate are the
            ' displayed values, with unset dates blanked. No is the display number, and lvl is the
            ' indentation value.
            dtSchedule = New DataTable("tblSchedule")
            dtSchedule.Columns.Add("No", GetType(Integer))
            dtSchedule.Columns.Add("ObjectId", GetType(Long))
            dtSchedule.Columns.Add("ClassId", GetType(Integer))
            dtSchedule.Columns.Add("name", GetType(String))
            dtSchedule.Columns.Add("ParentId", GetType(Long))
            dtSchedule.Columns.Add("preDuration", GetType(Double))
            dtSchedule.Columns.Add("preStartDate", GetType(String))
            dtSchedule.Columns.Add("preDueDate", GetType(String))
            dtSchedule.Columns.Add("Duration", GetType(Double))
            dtSchedule.Columns.Add("StartDate", GetType(String))
            dtSchedule.Columns.Add("DueDate", GetType(String))
            dtSchedule.Columns.Add("lvl", GetType(Integer))
            dtSchedule.Columns.Add("button", GetType(String))
            dtSchedule.Columns.Add("onclick", GetType(String))

            Dim datTmp As Date
            ' The root row is built from the retrieved object itself, not from the expansion
            ' query. It always gets No 1, lvl 0 and the weight-setting button.
            drSch = dtSchedule.NewRow()
            drSch.Item("No") = 1
            drSch.Item("ObjectId") = parentObj.Data.Value("OBJECT_ID")
            drSch.Item("ClassId") = parentObj.Data.Value("CLASS_ID")
            drSch.Item("name") = parentObj.Data.Value(PMSModule.GetRealName(SmSession, "PMS_NAME"))
            drSch.Item("ParentId") = parentObj.Data.Value("PAR_OBJECT_ID")
            drSch.Item("preDuration") = parentObj.Data.Value("CN_TERM")
            ' Stored dates are OLE Automation values. They are formatted as yyyy-MM-dd by padding
            ' with Right: month 3 gives "03", and month 12 gives "012", which Right trims to "12".
            datTmp = Date.FromOADate(parentObj.Data.ValueAsDate("CN_PLAN_START"))
            drSch.Item("preStartDate") = datTmp.Year & "-" & Right("0" & datTmp.Month, 2) & "-" & Right("0" & datTmp.Day, 2)
            datTmp = Date.FromOADate(parentObj.Data.ValueAsDate("CN_PLAN_END"))
            drSch.Item("preDueDate") = datTmp.Year & "-" & Right("0" & datTmp.Month, 2) & "-" & Right("0" & datTmp.Day, 2)
            drSch.Item("Duration") = drSch.Item("preDuration")
            ' OLE date 0 converts to 1899-12-30. A stored zero date is therefore shown as an empty
            ' cell, while the pre* column keeps the raw value.
            If Year(CDate(drSch.Item("preStartDate"))) = 1899 And Month(CDate(drSch.Item("preStartDate"))) = 12 And Day(CDate(drSch.Item("preStartDate"))) = 30 Then
                drSch.Item("StartDate") = ""
            Else
                drSch.Item("StartDate") = drSch.Item("preStartDate")
            End If
            If Year(CDate(drSch.Item("preDueDate"))) = 1899 And Month(CDate(drSch.Item("preDueDate"))) = 12 And Day(CDate(drSch.Item("preDueDate"))) = 30 Then
                drSch.Item("DueDate") = ""
            Else
                drSch.Item("DueDate") = drSch.Item("preDueDate")
            End If

            drSch.Item("lvl") = 0
            drSch.Item("button") = "<img src='images/btn_weightSetting_s.gif' width='66' height='22' onclick='fnWeightSetting()' style='cursor:hand'>&nbsp;"
            drSch.Item("onclick") = " onclick='fnClick2(" & 1 & "," & drSch.Item("ObjectId") & "," & drSch.Item("ClassId") & ")'"
            dtSchedule.Rows.Add(drSch)
            ' Without descendants only the root row is bound and the function returns ERR_GEN. The
            ' grid is still shown.
            If iCount > 0 Then
                For ii = 0 To iCount - 1
                    drSch = dtSchedule.NewRow()
                    ' Child rows are numbered from 2 because the root holds 1. The same number
                    ' goes into the fnClick or fnClick2 call so the client can find the row.
                    drSch.Item("No") = ii + 2
                    drSch.Item("ObjectId") = query.QueryResult.Value("SON_OBJECT_ID", ii)
                    drSch.Item("ClassId") = query.QueryResult.Value("CLASS_ID", ii)
                    drSch.Item("name") = query.QueryResult.Value(PMSModule.GetRealName(SmSession, "PMS_NAME"), ii)
                    drSch.Item("ParentId") = query.QueryResult.Value("PAR_OBJECT_ID", ii)
                    drSch.Item("preDuration") = query.QueryResult.Value("CN_TERM", ii)
                    datTmp = Date.FromOADate(query.QueryResult.ValueAsDate("CN_PLAN_START", ii))
                    drSch.Item("preStartDate") = datTmp.Year & "-" & Right("0" & datTmp.Month, 2) & "-" & Right("0" & datTmp.Day, 2)
                    datTmp = Date.FromOADate(query.QueryResult.ValueAsDate("CN_PLAN_END", ii))
                    drSch.Item("preDueDate") = datTmp.Year & "-" & Right("0" & datTmp.Month, 2) & "-" & Right("0" & datTmp.Day, 2)
                    ' Both branches copy the stored duration, so zero and negative durations are
                    ' shown unchanged.
                    If drSch.Item("preDuration") > 0 Then
                        drSch.Item("Duration") = drSch.Item("preDuration")
                    Else
                        drSch.Item("Duration") = drSch.Item("preDuration")
                    End If

                    If Year(CDate(drSch.Item("preStartDate"))) = 1899 And Month(CDate(drSch.Item("preStartDate"))) = 12 And Day(CDate(drSch.Item("preStartDate"))) = 30 Then
                        drSch.Item("StartDate") = ""
                    Else
                        drSch.Item("StartDate") = drSch.Item("preStartDate")
                    End If
                    If Year(CDate(drSch.Item("preDueDate"))) = 1899 And Month(CDate(drSch.Item("preDueDate"))) = 12 And Day(CDate(drSch.Item("preDueDate"))) = 30 Then
                        drSch.Item("DueDate") = ""
                    Else
                        drSch.Item("DueDate") = drSch.Item("preDueDate")
                    End If

                    ' The expansion level is multiplied by 15 for indentation. For example, level
                    ' 1 gives 15, level 3 gives 45, and the root stays at 0.
                    drSch.Item("lvl") = (query.QueryResult.Value("lvl", ii) - 1 + 1) * 15

                    ' Task-class rows get the output, precedence, engineer and sub-project buttons
                    ' and call fnClick. Rows of any other class get only the weight-setting button
                    ' and call fnClick2, like the root.
                    If query.QueryResult.Value("CLASS_ID", ii) = TaskClassId Then
                        drSch.Item("button") = "<img src='images/btn_linkOutput_s.gif' width='66' height='22' onclick='fnLinkOutput()' style='cursor:hand'>&nbsp;<img src='images/btn_precedence_s.gif' width='66' height='22' onclick='fnPrecedence()' style='cursor:hand'>&nbsp;<img src='images/btn_assignEng_s.gif' width='66' height='22' onclick='fnAssignEngineer()' style='cursor:hand'>&nbsp;<img src='images/btn_SubProject_s.gif' width='66' height='22' onclick='fnLinkSubProject()' style='cursor:hand'>&nbsp;"
                        drSch.Item("onclick") = " onclick='fnClick(" & ii + 2 & "," & drSch.Item("ObjectId") & "," & drSch.Item("ClassId") & ")'"
                    Else
                        drSch.Item("button") = "<img src='images/btn_weightSetting_s.gif' width='66' height='22' onclick='fnWeightSetting()' style='cursor:hand'>&nbsp;"
                        drSch.Item("onclick") = " onclick='fnClick2(" & ii + 2 & "," & drSch.Item("ObjectId") & "," & drSch.Item("ClassId") & ")'"
                    End If
                    dtSchedule.Rows.Add(drSch)
                Next
                GetWbs = ERR_NONE
            Else
                GetWbs = ERR_GEN
            End If

            rptSchedule.DataSource = dtSchedule
            rptSchedule.DataBind()

            ' Query results are cleared after binding, because the DataTable already holds every
            ' value the repeater needs.
            query.QueryResult.Clear()
            query = Nothing
        End If
    End Function


    ''' <summary>
    ''' Removes this session's temporary expansion rows at the end of every request, so they exist
    ''' only while GetWbs needs them.
    ''' </summary>
    Private Sub Page_Unload(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Unload

        Try
            Remove_Temp_Record(SmSession)

        Catch ex As Exception
            SmShowAlert(Me.Page, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Drops the time part by rebuilding the date from its year, month and day. A value with a time
    ''' of day comes back at midnight of the same day. The text is parsed with the current culture.
    ''' </summary>
    Function RefineDate(ByVal dInDate As Date) As Date
        RefineDate = CDate(Year(dInDate) & "-" & Month(dInDate) & "-" & Day(dInDate))
    End Function

    ''' <summary>
    ''' Compares the CN_PROJECT_ID of the given object with the schedule's as strings. If the
    ''' schedule has no project id, the result is False for every object, so save and delete refuse
    ''' all edits.
    ''' </summary>
    Private Function IsInCurrentProject(ByVal obj As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject) As Boolean
        Dim sProjectId As String = Convert.ToString(ProjectSchedule.Data.Value("CN_PROJECT_ID"))
        Return sProjectId <> "" AndAlso Convert.ToString(obj.Data.Value("CN_PROJECT_ID")) = sProjectId
    End Function


    ''' <summary>
    ''' Saves a task edited in the client form: name always, dates and duration only when both dates
    ''' were posted. It then propagates the change, updates the project tree and rebuilds the grid.
    ''' </summary>
    Private Sub lbnSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbnSave.Click
        Try
            Dim SchedulingHtmlStr As New System.Text.StringBuilder
            Dim query As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery
            Dim TaskObject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
            Dim sTaskName As String, sStartDate As String, sEndDate As String, sntTerm As String
            Dim Behavior As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmBehavior
            Dim NameValue As System.Collections.Specialized.NameValueCollection
            Dim editOid As Integer
            Dim editCid As Short
            Dim sErrMsg As String
            Dim datStart As Date
            Dim datEnd As Date
            Dim ProjectObject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
            Dim intProjectOid As Integer

            ' Returns silently without a message when Page_Load did not complete its authorization
            ' checks.
            If Not bAuthorized Then
                Exit Sub
            End If
            ' The client form posts txtTaskName, txtStartDate, txtEndDate, txtDuration, ObjectId
            ' and ClassId. A missing txtTaskName makes Trim throw, and the catch below shows that
            ' error.
            NameValue = Me.Request.Form
            ' The cloned behavior turns off authorization checks, confirmation prompts and scripts
            ' for this update only. Access is checked on this page through bAuthorized and
            ' IsInCurrentProject.
            Behavior = SmSession.ObjectStore.DefaultBehavior.Clone
            Behavior.CheckAuthorization = False
            Behavior.ConfirmOperations = SmarTeam.Std.Interop.SmarTeam.SmApplic.ConfirmOperationEnum.coConfirmNone
            Behavior.InvokeScripts = False
            Behavior.ViewObjectAuthorization = SmarTeam.Std.Interop.SmarTeam.SmApplic.ViewObjectAuthorizationEnum.voaAccepted

            sTaskName = NameValue.Get("txtTaskName").Trim
            sStartDate = NameValue.Get("txtStartDate")
            sEndDate = NameValue.Get("txtEndDate")
            sntTerm = NameValue.Get("txtDuration")
            ' The id fields go through CStr and are then implicitly converted to Integer and
            ' Short. A non-numeric value throws before any object is retrieved.
            editOid = CStr(NameValue.Get("ObjectId"))
            editCid = CStr(NameValue.Get("ClassId"))

            TaskObject = SmSession.ObjectStore.RetrieveObject(editCid, editOid)
            ' If the posted ids match no object, nothing is saved, but the grid is still rebuilt
            ' below.
            If Not TaskObject Is Nothing Then
                If Not IsInCurrentProject(TaskObject) Then
                    Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "AUTHORIZATION.ALERTMSG", "You don't have permission. Contact system administrator."))
                End If
                TaskObject.Data.Value(PMSModule.GetRealName(SmSession, "PMS_NAME")) = sTaskName

                ' If either date field is absent, only the name is saved. Validation, propagation
                ' and the tree update are all skipped.
                If sStartDate Is Nothing Or sEndDate Is Nothing Then
                Else
                    ' CheckPrecValidation returns an empty string when the dates are accepted. Any
                    ' other text becomes the error shown to the user, and nothing is saved.
                    sErrMsg = MyPMSModule.CheckPrecValidation(SmSession, TaskObject, sStartDate, sEndDate)
                    If sErrMsg <> "" Then
                        Throw New Exception(sErrMsg)
                    End If
                    ' The implicit string-to-Date conversion uses the current culture. Rebuilding
                    ' from year, month and day drops any time part before the dates are stored as
                    ' OLE values.
                    datStart = sStartDate
                    datStart = New Date(datStart.Year, datStart.Month, datStart.Day)
                    datEnd = sEndDate
                    datEnd = New Date(datEnd.Year, datEnd.Month, datEnd.Day)

                    TaskObject.Data.ValueAsDate("CN_PLAN_START") = datStart.ToOADate
                    TaskObject.Data.ValueAsDate("CN_PLAN_END") = datEnd.ToOADate
                    ' CN_TERM receives the duration text exactly as posted. This handler does not
                    ' check that it is numeric.
                    TaskObject.Data.Value("CN_TERM") = sntTerm
                End If
                ' The object is stored before Propagation2 and PropergationTreeAdd run on it.
                TaskObject.UpdateEx(Behavior)
                If Not (sStartDate Is Nothing Or sEndDate Is Nothing) Then
                    ' Propagation2 returns 1 on failure. The task update above is already stored
                    ' when this exception is raised.
                    If PMSModule.Propagation2(SmSession, TaskObject, CInt(TaskClassId)) = 1 Then
                        Throw New Exception("Error is occued in propogation")
                    End If

                    ProjectObject = TaskObject.GetReferencedObject("CN_PROJECT_ID")
                    ' Without a referenced project, an alert is registered and the handler returns
                    ' early, so the grid is not rebuilt on this request.
                    If ProjectObject Is Nothing Then
                        ClientScript.RegisterStartupScript(Me.GetType(), "SmScriptNoProject", "<script language='javascript'>alert('Couldn\'t get Project ID');</script>")
                        Exit Sub
                    Else
                        intProjectOid = ProjectObject.ObjectId
                        Dim OkClick2 As Integer
                        OkClick2 = 0
                        ' PropergationTreeAdd receives the project object id, the saved task, the
                        ' same relaxed behavior, a string builder and a counter that starts at 0.
                        MyPMSModule.PropergationTreeAdd(SmSession, query, intProjectOid, TaskObject, Behavior, SchedulingHtmlStr, OkClick2)
                    End If
                End If
            End If
            ' The grid is rebuilt from the root schedule so the saved name, dates and any
            ' propagated changes appear at once.
            Call GetWbs(ProjectSchedule.ClassId, ProjectSchedule.ObjectId)

        Catch ex As Exception
            SmShowAlert(Me.Page, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Deletes a posted schedule item after removing everything that refers to it. Precedence rows
    ''' go first, then participant links, then sub-project relations, then the hierarchical links to
    ''' every parent, and only then the object itself.
    ''' </summary>
    Private Sub lbnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbnDelete.Click
        Try
            Dim Behavior As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmBehavior
            Dim DeleteObjectClassId As Short
            Dim NameValue As System.Collections.Specialized.NameValueCollection
            Dim j As Integer
            Dim ITEM As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
            Dim ITEMS As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObjects
            Dim QueryDef As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmQueryDefinition
            Dim LinkClassId As Short
            Dim DeleteObjectOId As Integer
            Dim targetObject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject

            ' Same relaxed behavior as in save. It applies to the unlink and delete calls made
            ' directly in this handler.
            Behavior = SmSession.ObjectStore.DefaultBehavior.Clone
            Behavior.CheckAuthorization = False
            Behavior.ConfirmOperations = SmarTeam.Std.Interop.SmarTeam.SmApplic.ConfirmOperationEnum.coConfirmNone
            Behavior.InvokeScripts = False
            Behavior.ViewObjectAuthorization = SmarTeam.Std.Interop.SmarTeam.SmApplic.ViewObjectAuthorizationEnum.voaAccepted

            If Not bAuthorized Then
                Exit Sub
            End If
            NameValue = Me.Request.Form
            DeleteObjectOId = CStr(NameValue.Get("ObjectId"))
            DeleteObjectClassId = CStr(NameValue.Get("ClassId"))

            ' An id pair that matches no object stops the handler with the "Can't retrieve object"
            ' message.
            targetObject = SmSession.ObjectStore.RetrieveObject(DeleteObjectClassId, DeleteObjectOId)
            If targetObject Is Nothing Then
                Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "COMMON.MSG1", "Can't retrieve object."))
            End If

            ' Objects from another project are refused with the permission message before any link
            ' is removed.
            If Not IsInCurrentProject(targetObject) Then
                Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "AUTHORIZATION.ALERTMSG", "You don't have permission. Contact system administrator."))
            End If

            ' UnlinkPrecedence, UnlinkParticipants and UnlinkSubProjects each run their own
            ' queries and commits. If a later step throws, the earlier removals stay in place.
            UnlinkPrecedence(targetObject)

            UnlinkParticipants(targetObject)

            UnlinkSubProjects(targetObject)

            QueryDef = Nothing
            ' QueryDef is Nothing, so RetrieveParents uses no query definition. For each parent,
            ' the hierarchical link class is looked up from the parent's class and the target's
            ' class before unlinking.
            ITEMS = targetObject.RetrieveParents(QueryDef)
            For j = 0 To ITEMS.Count - 1
                ITEM = ITEMS.Item(j)
                LinkClassId = SmSession.MetaInfo.HierarchicalLinkClassByClasses(ITEM.ClassId, targetObject.ClassId)
                ITEM.UnlinkChildEx(LinkClassId, targetObject, Behavior)
            Next
            ' Deletion comes last, after every hierarchical parent link has been removed.
            targetObject.DeleteEx(Behavior)

            Call GetWbs(ProjectSchedule.ClassId, ProjectSchedule.ObjectId)
            ' After the rebuild, a client block calls fnReOpen on the page the browser receives
            ' next.
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "SmScriptReOpen", "<script language='javascript'>fnReOpen();</script>")

        Catch ex As Exception
            SmShowAlert(Me.Page, ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Deletes the precedence rows in which the target is the cn_task_id side, joined to tn_pms so
    ''' that only related tasks that exist there are listed. Each row is deleted by its task and
    ''' related-task pair and committed only when the delete reports success. Rows where the target
    ''' appears only as cn_reltask_id are not touched.
    ''' </summary>
    Private Sub UnlinkPrecedence(ByVal TargetObject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject)
        Dim sCmd As String = ""
        Dim query1 As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery
        Dim iCount As Integer, ii As Integer

        query1 = SmSession.ObjectStore.NewSimpleQuery
        sCmd = "select a.cn_task_id, a.cn_reltask_id, a.cn_relation, b.class_id, b." & PMSModule.GetRealName(SmSession, "PMS_NAME") & ", b.cn_wbs_code"
        sCmd = sCmd & " from pms_prectask a, tn_pms b"
        sCmd = sCmd & " where a.cn_reltask_id = b.object_id and cn_task_id = " & TargetObject.ObjectId
        query1.SelectStatement = sCmd
        query1.Run()
        iCount = query1.QueryResult.RecordCount
        For ii = 0 To iCount - 1
            sCmd = "delete from pms_prectask where cn_task_id = " & TargetObject.ObjectId
            sCmd = sCmd & " and cn_reltask_id = " & query1.QueryResult.ValueAsInteger("cn_reltask_id", ii)
            If SmSession.DatabaseConnection.ExecSQL3(sCmd) = SmarTeam.Std.Interop.SmarTeam.SmApplic.DatabaseOperationResultEnum.SmOperationSuccess Then
                SmSession.DatabaseConnection.TransactionCommit()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Removes the participant links between the target and users. The USR_PRJ_REL table may store
    ''' the user on either side, so the query checks both object_id1 and object_id2 against users.
    ''' For each user found, the general links of the UsersProject class between the target and that
    ''' user are retrieved, and only the first one is deleted.
    ''' </summary>
    Private Sub UnlinkParticipants(ByVal TargetObject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject)
        Dim sCmd As String = ""
        Dim ii As Integer
        Dim targetClassId As Short = SmSession.MetaInfo.SmClassByName(PMSModule.GetClassName(SmSession, Classes.UsersProject)).ClassId
        Dim iCount As Integer
        Dim objects As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObjects
        Dim query1 As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery
        Dim userClassId As Short = SmSession.MetaInfo.SmClassByName(PMSModule.GetClassName(SmSession, Classes.Users)).ClassId
        Dim Behavior As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmBehavior
        Dim tableName As String

        Behavior = SmSession.ObjectStore.DefaultBehavior.Clone
        Behavior.ConfirmOperations = SmarTeam.Std.Interop.SmarTeam.SmApplic.ConfirmOperationEnum.coConfirmNone
        Behavior.CheckAuthorization = False
        Behavior.InvokeScripts = False

        query1 = SmSession.ObjectStore.NewSimpleQuery
        query1.RunQueryMode = SmarTeam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.SmConnectionAndStruct
        ' Both the class id and the table name come from the same USR_PRJ_REL class. The class_id
        ' filter keeps rows of other link classes that share the table out of the result.
        Dim classId As Integer = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "USR_PRJ_REL")).ClassId
        tableName = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "USR_PRJ_REL")).TableName

        sCmd = "select b.object_id from " & tableName & " a, users b"
        sCmd = sCmd & " where a.class_id = " & classId
        sCmd = sCmd & " and ((a.object_id1 = " & TargetObject.ObjectId & " and a.object_id2 = b.object_id and a.class_id2 = b.class_id)"
        sCmd = sCmd & " or (a.object_id2 = " & TargetObject.ObjectId & " and a.object_id1 = b.object_id and a.class_id1 = b.class_id))"

        query1.QueryResult.Clear()
        query1.MaxSelectedRecords = -1
        query1.SelectStatement = sCmd
        query1.Run()
        iCount = query1.QueryResult.RecordCount
        For ii = 0 To iCount - 1
            objects = SmSession.ObjectStore.RetrieveGeneralLinks(targetClassId, TargetObject.ClassId, TargetObject.ObjectId, userClassId, query1.QueryResult.ValueAsInteger("OBJECT_ID", ii))
            If Not objects Is Nothing Then
                If objects.Count > 0 Then
                    objects.Item(0).DeleteEx(Behavior)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Removes "PMS Dependent Of" relations between the target and other PMS objects. The first
    ''' query finds PMS objects on either side of any relation row that names the target. For each
    ''' one, a second query confirms that a row of exactly this relation class links the pair before
    ''' UnlinkRelationEx is called.
    ''' </summary>
    Private Sub UnlinkSubProjects(ByVal TargetObject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject)
        Dim sCmd As String
        Dim sTmpTbName As Object, sTmpClassId As Object, sObjectTable As Object, ii As Integer, jj As Integer
        Dim ItemObject1 As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
        Dim Behavior As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmBehavior
        Dim rsCheck As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery
        Dim rsRelCheck As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery
        Const sRelName As String = "PMS Dependent Of"
        Dim oid1 As Integer
        Dim cid As Short

        sTmpTbName = SmSession.MetaInfo.SmClassByName(sRelName).TableName
        sObjectTable = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "PMS_CLASS")).TableName
        sTmpClassId = SmSession.MetaInfo.SmClassByName(sRelName).ClassId

        Behavior = SmSession.ObjectStore.DefaultBehavior.Clone
        Behavior.ConfirmOperations = SmarTeam.Std.Interop.SmarTeam.SmApplic.ConfirmOperationEnum.coConfirmNone
        Behavior.CheckAuthorization = False
        Behavior.InvokeScripts = False

        rsCheck = SmSession.ObjectStore.NewSimpleQuery
        rsRelCheck = SmSession.ObjectStore.NewSimpleQuery
        sCmd = "SELECT d.OBJECT_ID, d.CLASS_ID FROM " & sObjectTable & " d , " & sTmpTbName & " dp"
        ' The target may be stored as OBJECT_ID1 or OBJECT_ID2. The other side is matched against
        ' the PMS class table, so only PMS objects come back.
        sCmd = sCmd & " WHERE ((d.OBJECT_ID = dp.OBJECT_ID1 AND dp.OBJECT_ID2 = " & TargetObject.ObjectId & " AND dp.CLASS_ID2 = " & TargetObject.ClassId & ")"
        sCmd = sCmd & " OR (d.OBJECT_ID = dp.OBJECT_ID2 AND dp.OBJECT_ID1 = " & TargetObject.ObjectId & " AND dp.CLASS_ID1 = " & TargetObject.ClassId & "))"

        rsCheck.SelectStatement = sCmd
        rsCheck.RunQueryMode = SmarTeam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.SmConnectionAndStruct
        rsCheck.Run()
        jj = rsCheck.QueryResult.RecordCount
        For ii = 0 To jj - 1
            oid1 = rsCheck.QueryResult.ValueAsInteger("OBJECT_ID", ii)
            ' The class id is read as an integer and narrowed to Short for RetrieveObject. A class
            ' id outside the Short range would overflow here.
            cid = rsCheck.QueryResult.ValueAsInteger("CLASS_ID", ii)
            sCmd = "SELECT OBJECT_ID FROM " & sTmpTbName
            sCmd = sCmd & " WHERE CLASS_ID = " & sTmpClassId
            sCmd = sCmd & " AND ((OBJECT_ID1 = " & oid1 & " AND OBJECT_ID2 = " & TargetObject.ObjectId & " AND CLASS_ID2 = " & TargetObject.ClassId & ")"
            sCmd = sCmd & " OR (OBJECT_ID2 = " & oid1 & " AND OBJECT_ID1 = " & TargetObject.ObjectId & " AND CLASS_ID1 = " & TargetObject.ClassId & "))"
            rsRelCheck.QueryResult.Clear()
            rsRelCheck.SelectStatement = sCmd
            rsRelCheck.Run()
            ' The first query has no CLASS_ID filter. This re-check keeps other relation classes
            ' stored in the same table from being unlinked through sTmpClassId.
            If (rsRelCheck.QueryResult.RecordCount > 0) Then
                ItemObject1 = SmSession.ObjectStore.RetrieveObject(cid, oid1)
                TargetObject.UnlinkRelationEx(sTmpClassId, ItemObject1, Behavior)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Creates a new child item under the posted ObjectId and ClassId. Its class comes from the
    ''' cboClassType select built by GetClassTypeList. It receives the next free two-digit WBS
    ''' suffix and the parent's project and reference ids, is inserted and linked, and the change is
    ''' propagated.
    ''' </summary>
    Private Sub lbnAddOk_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbnAddOk.Click
        Try
            Dim NewScheduleObject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
            Dim Behavior As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmBehavior
            Dim newClassId As Short
            Dim objects As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObjects
            Dim NameValue As System.Collections.Specialized.NameValueCollection
            Dim sntTerm As String
            Dim j As Integer
            Dim l As Integer
            Dim newWbs As String
            Dim editOid As Integer
            Dim editCid As Short
            Dim VarRefTaskId As String
            Dim QueryDef As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmQueryDefinition
            Dim TargetObject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
            Dim sPMSID As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSequence
            Dim sTaskName As String
            Dim datStart As Date
            Dim datEnd As Date
            Dim sWbsCode As String
            Dim WbsCodes As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
            Dim wbsNo As Integer

            If Not bAuthorized Then
                Exit Sub
            End If
            NameValue = Me.Request.Form
            newClassId = CShort(NameValue.Get("cboClassType"))
            sTaskName = NameValue.Get("txtTaskName").Trim
            sntTerm = NameValue.Get("txtDuration")
            ' Dates are converted implicitly with the current culture. Unlike save, there is no
            ' CheckPrecValidation call and the time part is kept.
            datStart = NameValue.Get("txtStartDate")
            datEnd = NameValue.Get("txtEndDate")
            editOid = CInt(NameValue.Get("ObjectId"))
            editCid = CShort(NameValue.Get("ClassId"))

            TargetObject = SmSession.ObjectStore.RetrieveObject(editCid, editOid)
            If TargetObject Is Nothing Then
                Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "COMMON.MSG1", "Can't retrieve object."))
            End If

            Behavior = SmSession.ObjectStore.DefaultBehavior.Clone
            Behavior.CheckAuthorization = False
            Behavior.ConfirmOperations = SmarTeam.Std.Interop.SmarTeam.SmApplic.ConfirmOperationEnum.coConfirmNone
            Behavior.InvokeScripts = False
            Behavior.ViewObjectAuthorization = SmarTeam.Std.Interop.SmarTeam.SmApplic.ViewObjectAuthorizationEnum.voaAccepted

            ' AddAllAttributes and FillDefaults run first, so the values set below overwrite the
            ' class defaults.
            NewScheduleObject = SmSession.ObjectStore.NewObject(newClassId)
            NewScheduleObject.AddAllAttributes()
            NewScheduleObject.FillDefaults()

            sPMSID = SmSession.ObjectStore.Sequences.ItemByName(PMSModule.GetRealName(SmSession, "PMS_SEQUENCE"))

            QueryDef = Nothing
            ' The next WBS number is one past the largest numeric suffix among the existing
            ' children. For example, parent "0102" with children "010201" and "010203" gives
            ' suffixes 1 and 3, so the new code is "010204". Non-numeric suffixes are skipped.
            objects = TargetObject.RetrieveChildren(QueryDef)
            sWbsCode = TargetObject.Data.ValueAsString("CN_WBS_CODE")

            wbsNo = 0
            For j = 0 To objects.Count - 1
                ' Each child is cloned and retrieved so its CN_WBS_CODE is loaded before the
                ' suffix is read.
                WbsCodes = objects.Item(j).Clone
                WbsCodes.Retrieve()
                Dim sthisWbs As String = WbsCodes.Data.ValueAsString("CN_WBS_CODE")
                Dim sProjectWbs As String = Mid(sthisWbs, Len(sWbsCode) + 1)
                If IsNumeric(sProjectWbs) = True Then
                    l = CInt(sProjectWbs)
                    If l > wbsNo Then
                        wbsNo = l
                    End If
                End If
            Next
            ' Right keeps exactly two digits: 4 becomes "04" and 10 stays "10". Past 99 only the
            ' last two digits remain, so 100 becomes "00".
            newWbs = sWbsCode + Right("0" & CStr(wbsNo + 1), 2)

            NewScheduleObject.Data.Value(PMSModule.GetRealName(SmSession, "PMS_NAME")) = sTaskName
            NewScheduleObject.Data.Value("CN_WBS_CODE") = newWbs
            NewScheduleObject.Data.Value("CN_PLAN_START") = datStart.ToOADate
            NewScheduleObject.Data.Value("CN_PLAN_END") = datEnd.ToOADate
            ' A new item starts with progress 0 and weight 1. Its duration is the posted text,
            ' unchanged.
            NewScheduleObject.Data.Value("CN_PROGRESS") = 0
            NewScheduleObject.Data.Value("CN_TERM") = sntTerm
            NewScheduleObject.Data.Value("CN_WEIGHT") = 1
            NewScheduleObject.Data.Value("CN_PROJECT_ID") = TargetObject.Data.Value("CN_PROJECT_ID")

            ' A parent without a reference id (zero or less) uses its own object id in memory. The
            ' new child then copies the parent's value, so items added under it share that
            ' reference id.
            If TargetObject.Data.Value("CN_REF_PMS_ID") <= 0 Then
                TargetObject.Data.Value("CN_REF_PMS_ID") = TargetObject.Data.Value("OBJECT_ID")
                VarRefTaskId = CStr(TargetObject.Data.Value("CN_REF_PMS_ID"))
            End If


            NewScheduleObject.Data.Value("CN_REF_PMS_ID") = TargetObject.Data.Value("CN_REF_PMS_ID")
            ' PMS_ID comes from the global sequence named by the PMS_SEQUENCE real name, so each
            ' new item gets the next value of that sequence.
            NewScheduleObject.Data.ValueAsString(PMSModule.GetRealName(SmSession, "PMS_ID")) = sPMSID.IncrementGlobal
            ' The object is inserted before LinkToParentEx because the link attaches a stored
            ' object to the parent.
            NewScheduleObject.InsertEx(Behavior)
            NewScheduleObject.LinkToParentEx(0, TargetObject, Nothing, Behavior)

            ' Propagation2 returns 1 on failure. The new item is already inserted and linked when
            ' this exception is raised.
            If PMSModule.Propagation2(SmSession, NewScheduleObject, TaskClassId) = 1 Then
                Throw New Exception("Error is occued in propogation")
            End If

            Call GetWbs(ProjectSchedule.ClassId, ProjectSchedule.ObjectId)

        Catch ex As Exception
            SmShowAlert(Me.Page, ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Swaps the WBS codes of the two posted objects (ObjectId/ClassId and ObjectId2/ClassId2) and
    ''' saves both. It then rewrites the codes of each object's descendants and rebuilds the grid.
    ''' The first pair is stored in the page fields oid and cid.
    ''' </summary>
    Private Sub lbnTest_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbnTest.Click
        Dim Behavior As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmBehavior = SmSession.ObjectStore.DefaultBehavior.Clone
        Behavior.ConfirmOperations = SmarTeam.Std.Interop.SmarTeam.SmApplic.ConfirmOperationEnum.coConfirmNone
        Behavior.InvokeScripts = False
        Dim sdata As System.Collections.Specialized.NameValueCollection = Request.Form
        oid = CInt(sdata.Get("ObjectId"))
        cid = CShort(sdata.Get("ClassId"))
        Dim oid2 As Integer = CInt(sdata.Get("ObjectId2"))
        Dim cid2 As Short = CShort(sdata.Get("ClassId2"))
        Dim obj As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject, obj2 As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
        obj = SmSession.ObjectStore.RetrieveObject(cid, oid)
        obj2 = SmSession.ObjectStore.RetrieveObject(cid2, oid2)
        If obj Is Nothing Or obj2 Is Nothing Then
            Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "COMMON.MSG1", "Can't retrieve object."))
        End If
        ' The first object's code is kept in WBSs before it is overwritten, so the second object
        ' can receive it.
        Dim WBSs As String = obj.Data.ValueAsString("CN_WBS_CODE")
        obj.Data.ValueAsString("CN_WBS_CODE") = obj2.Data.ValueAsString("CN_WBS_CODE")
        obj.UpdateEx(Behavior)
        obj2.Data.ValueAsString("CN_WBS_CODE") = WBSs
        obj2.UpdateEx(Behavior)

        ' After the swap, each object's children still carry the other object's old prefix.
        ' RegenerateWbsCode rewrites them, and then their descendants, from the new code.
        RegenerateWbsCode(obj)
        RegenerateWbsCode(obj2)

        Call GetWbs(ProjectSchedule.ClassId, ProjectSchedule.ObjectId)
    End Sub

    ''' <summary>
    ''' Rewrites the WBS codes below an object after its own code has changed. Each direct child
    ''' found through PMS_TREE keeps its tail but takes the object's code as its prefix. The same is
    ''' then done for that child's children, depth first.
    ''' </summary>
    Private Sub RegenerateWbsCode(ByVal SmObj As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject)
        Dim Behavior As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmBehavior = SmSession.ObjectStore.DefaultBehavior.Clone
        Behavior.ConfirmOperations = SmarTeam.Std.Interop.SmarTeam.SmApplic.ConfirmOperationEnum.coConfirmNone
        Behavior.InvokeScripts = False

        Dim parentObjects As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObjects
        Dim iCount As Integer, ii As Integer
        Dim query As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery
        Dim parentObject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
        Dim oldWbs As String
        Dim newWbs As String

        Dim WBSCode As String = SmObj.Data.ValueAsString("CN_WBS_CODE")
        query = SmSession.ObjectStore.NewSimpleQuery
        query.RunQueryMode = SmarTeam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.SmConnectionAndStruct
        query.SelectStatement = "SELECT A.OBJECT_ID, A.CLASS_ID FROM TN_PMS A, PMS_TREE B " & _
                                " WHERE B.PAR_OBJECT_ID = " & SmObj.Data.ValueAsString("OBJECT_ID") & _
                                " AND A.OBJECT_ID = B.SON_OBJECT_ID  ORDER BY A.CN_WBS_CODE"
        query.Run()
        ' ObjectsFromData builds light objects from the result rows. Each one is retrieved again
        ' below so its full data, including CN_WBS_CODE, can be changed and saved.
        parentObjects = SmSession.ObjectStore.ObjectsFromData(query.QueryResult, True)
        iCount = parentObjects.Count
        If iCount > 0 Then
            For ii = 0 To iCount - 1

                parentObject = SmSession.ObjectStore.RetrieveObject(parentObjects.Item(ii).ClassId, parentObjects.Item(ii).ObjectId)
                oldWbs = parentObject.Data.ValueAsString("CN_WBS_CODE")
                ' The first Len(WBSCode) characters are replaced. For example, a parent now coded
                ' "0105" turns child "010203" into "010503". This assumes the old and new parent
                ' codes have the same length.
                newWbs = WBSCode & Mid(oldWbs, Len(WBSCode) + 1)

                parentObject.Data.ValueAsString("CN_WBS_CODE") = newWbs
                parentObject.UpdateEx(Behavior)
                ' The recursion runs after the child is saved, so the grandchildren are rewritten
                ' against the child's new code.
                RegenerateWbsCode(parentObject)
            Next
        End If

        query.QueryResult.Clear()
        query = Nothing
    End Sub

End Class
