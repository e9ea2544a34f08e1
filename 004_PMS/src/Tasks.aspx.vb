Imports System
Imports System.Collections
Imports System.ComponentModel
Imports System.Data
Imports System.Drawing
Imports System.Web
Imports System.Web.SessionState
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls
Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.Foundation.Specialized


''' <summary>
''' Code-behind for a page that lists the tasks one user is assigned to within one project, with the
''' user and project chosen by query-string values. Page_Load does all the work in a single pass: it
''' checks the license, sets translated labels, and injects a client script that fills in translated
''' table headers. It then runs a database-specific SQL query, copies each result row into a
''' DataTable bound to the rptTasks repeater, and shows the user's name and the row total. Any
''' exception along the way is caught and reported through SmShowAlert.
''' </summary>
Public Class Tasks
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Session handle taken from SessionUtility on each load; it is used for the license check,
    ''' metadata lookups, the query and the user lookup.
    ''' </summary>
    Protected SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession
    ''' <summary>
    ''' Rows built from the query result in Page_Load; it is the data source of rptTasks.
    ''' </summary>
    Protected dtTasks As DataTable

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Runs on every request with no postback test, so the query and binding are rebuilt each time
    ''' the page loads.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try
            Dim qstrParams As System.Collections.Specialized.NameValueCollection
            qstrParams = Request.QueryString
            ' Get returns a string that is implicitly converted to Integer; a non-numeric value
            ' throws and lands in the Catch block, so the page shows an alert instead of the task
            ' list.
            Dim intProjectOID As Integer = qstrParams.Get("ProjectObjectId")
            Dim intUid As Integer = qstrParams.Get("uid")

            ' Despite the prefix this is a String, used only as a breadcrumb prefix for the
            ' navigation label.
            Dim intDevision As String = qstrParams.Get("nb")

            Dim NlsUtility As NlsUtility = New NlsUtility

            SmSession = SmarTeam.Std.Foundation.SessionUtility.SmSession
            ' IsItOK returns a status string that must equal the fixed success value compared
            ' below; any other value is appended to the thrown message, so the user sees the
            ' reason in the alert.
            Dim licMessage As String = LicenseModule.IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)
            If licMessage <> "iTiSoK" Then
                Throw New System.Exception(SmartProjectGetTranslatedMessage(NlsUtility, "LBLLICENSE", "It is faild to get license.") + " : " + licMessage)
            End If


            lblPageSubject.Text = SmartProjectGetTranslatedMessage(NlsUtility, "PAGETASKS.PAGESUBJECT", "Task Infomation")
            ' The navigation label reuses the subject key and starts with the same text; the
            ' breadcrumb prefix may be added below.
            lblPageNav.Text = SmartProjectGetTranslatedMessage(NlsUtility, "PAGETASKS.PAGESUBJECT", "Task Infomation")
            ' In VB a missing parameter (Nothing) compares equal to "", so the prefix is added
            ' only when nb has a value; HtmlEncode keeps that query-string text from being
            ' rendered as markup.
            If intDevision <> "" Then
                lblPageNav.Text = Server.HtmlEncode(intDevision) + ">" + lblPageNav.Text
            End If

            ' Builds a startup script that sets header cell text on the client, so the header
            ' captions come from the translation lookup rather than the markup.
            Dim sbScript As New System.Text.StringBuilder
            sbScript = sbScript.Append("<script language='javascript'>")
            sbScript = sbScript.Append(Chr(13))
            ' The block runs only when the first header element exists; the other eleven headers
            ' are then set without their own checks.
            sbScript = sbScript.Append("if (getRef('lblTblHead1')) {")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblTblHead1').innerText='" + SmartProjectGetTranslatedMessage(NlsUtility, "PAGETASKS.LBLTABLEHEAD1", "Schedule ID") + "';")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblTblHead2').innerText='" + SmartProjectGetTranslatedMessage(NlsUtility, "PAGETASKS.LBLTABLEHEAD2", "Parent Task") + "';")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblTblHead3').innerText='" + SmartProjectGetTranslatedMessage(NlsUtility, "PAGETASKS.LBLTABLEHEAD3", "Task") + "';")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblTblHead4').innerText='" + SmartProjectGetTranslatedMessage(NlsUtility, "PAGETASKS.LBLTABLEHEAD4", "Participant Rate") + "';")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblTblHead5').innerText='" + SmartProjectGetTranslatedMessage(NlsUtility, "PAGETASKS.LBLTABLEHEAD5", "Planned Start") + "';")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblTblHead6').innerText='" + SmartProjectGetTranslatedMessage(NlsUtility, "PAGETASKS.LBLTABLEHEAD6", "Planned End") + "';")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblTblHead7').innerText='" + SmartProjectGetTranslatedMessage(NlsUtility, "PAGETASKS.LBLTABLEHEAD7", "Duration") + "';")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblTblHead8').innerText='" + SmartProjectGetTranslatedMessage(NlsUtility, "PAGETASKS.LBLTABLEHEAD8", "Actual Start") + "';")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblTblHead9').innerText='" + SmartProjectGetTranslatedMessage(NlsUtility, "PAGETASKS.LBLTABLEHEAD9", "Actual End") + "';")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblTblHead10').innerText='" + SmartProjectGetTranslatedMessage(NlsUtility, "PAGETASKS.LBLTABLEHEAD10", "Progress Rate") + "';")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblTblHead11').innerText='" + SmartProjectGetTranslatedMessage(NlsUtility, "PAGETASKS.LBLTABLEHEAD11", "Task No.") + "';")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblTblHead12').innerText='" + SmartProjectGetTranslatedMessage(NlsUtility, "PAGETASKS.LBLTABLEHEAD12", "Class ID") + "';")
            sbScript = sbScript.Append("}")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("</script>")
            ' RegisterStartupScript emits the block at the end of the form, after the header
            ' elements it targets. The key SmScript means a second registration with the same type
            ' and key is ignored.
            Page.ClientScript.RegisterStartupScript(Me.GetType(), "SmScript", sbScript.ToString())


            Dim strSelect As String = ""
            SmSession = SmarTeam.Std.Foundation.SessionUtility.SmSession
            ' The class id of "Users" is needed later by GetUserObject to load the user shown in
            ' lblUser.
            Dim intTaskClsId As Integer = SmSession.MetaInfo.SmClassByName("Users").ClassId
            Dim taskClassId As Integer = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "PMS_PRJ_REL")).ClassId
            Dim objQuery As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery()

            ' Sets how the simple query runs before SelectStatement is assigned and Run is called.
            objQuery.RunQueryMode = SmarTeam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.SmConnectionAndStruct

            ' Two SQL dialects produce the same column aliases, so the row-copy loop below works
            ' for either. Only the date format differs: SQL Server style 120 truncated to 10
            ' characters gives a four-digit year with dashes, while the Oracle to_char gives a
            ' two-digit year with slashes.
            If SmSession.Database.DatabaseType = SmarTeam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.SmDbTypeMSSQLServer Then
                strSelect = "select a.cn_task_id as son_task_id,"
                strSelect += "a.cn_prate as participant_rate,"
                strSelect += "b." & PMSModule.GetRealName(SmSession, "PMS_ID") & " as son_task_code,"
                strSelect += "b.class_id as son_class_id,"
                strSelect += "b." & PMSModule.GetRealName(SmSession, "PMS_NAME") & " as son_task_name,"
                strSelect += "b.cn_wbs_code as son_wbs_code,"
                strSelect += "convert(varchar(10), b.cn_plan_start, 120) as son_plan_start,"
                strSelect += "convert(varchar(10), b.cn_plan_end, 120) as son_plan_end,"
                strSelect += "convert(varchar(10), b.cn_result_start, 120) as son_result_start,"
                strSelect += "convert(varchar(10), b.cn_result_end, 120) as son_result_end,"
                strSelect += "b.cn_term as son_term,"
                strSelect += "b.cn_progress as son_progress,"
                strSelect += "d." & PMSModule.GetRealName(SmSession, "PMS_NAME") & " as par_task_name"
                ' Alias a holds the user's task assignments and b the task row. Alias c is the
                ' tree link to the parent, d the parent task and e the project table. All joins
                ' are inner, so a task with no parent link in pms_tree is not listed.
                strSelect += " from pms_taskuser a, tn_pms b, pms_tree c, tn_pms d, " & SmSession.MetaInfo.SmClassByName("Projects").TableName & " e"
                strSelect += " where" & " a.cn_reluser_id = " & intUid
                strSelect += " and a.cn_task_id = b.object_id"
                strSelect += " and b.object_id = c.son_object_id"
                strSelect += " and c.par_object_id = d.object_id"
                strSelect += " and b.cn_project_id = e.object_id"
                strSelect += " and b.cn_project_id = " & intProjectOID
                ' Sorting by WBS code keeps tasks in breakdown-structure order in the repeater.
                strSelect += " order by b.cn_wbs_code"
            ElseIf SmSession.Database.DatabaseType = SmarTeam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.SmDbTypeOracle Then
                strSelect = "select a.cn_task_id as son_task_id,"
                strSelect += "a.cn_prate as participant_rate,"
                strSelect += "b." & PMSModule.GetRealName(SmSession, "PMS_ID") & " as son_task_code,"
                strSelect += "b.class_id as son_class_id,"
                strSelect += "b." & PMSModule.GetRealName(SmSession, "PMS_NAME") & " as son_task_name,"
                strSelect += "b.cn_wbs_code as son_wbs_code,"
                strSelect += "to_char(b.cn_plan_start, 'yy/mm/dd') as son_plan_start,"
                strSelect += "to_char(b.cn_plan_end, 'yy/mm/dd') as son_plan_end,"
                strSelect += "to_char(b.cn_result_start, 'yy/mm/dd ') as son_result_start, "
                strSelect += "to_char(b.cn_result_end, 'yy/mm/dd') as son_result_end, "
                strSelect += "b.cn_term as son_term,"
                strSelect += "b.cn_progress as son_progress,"
                strSelect += "d." & PMSModule.GetRealName(SmSession, "PMS_NAME") & " as par_task_name "
                strSelect += " from pms_taskuser a, tn_pms b, pms_tree c, tn_pms d, " & SmSession.MetaInfo.SmClassByName("Projects").TableName & " e"
                strSelect += " where" & " a.cn_reluser_id = " & intUid
                strSelect += " and a.cn_task_id = b.object_id "
                strSelect += " and b.object_id = c.son_object_id "
                strSelect += " and c.par_object_id = d.object_id "
                strSelect += " and b.cn_project_id = e.object_id "
                strSelect += " and b.cn_project_id = " & intProjectOID
                strSelect += " order by b.cn_wbs_code"
            End If

            objQuery.SelectStatement = strSelect
            objQuery.Run()

            ' Rows are filled by position (dr(0) to dr(12)) below, so the order of these Add calls
            ' must match those indexes. ICON is computed, not read from the query.
            dtTasks = New DataTable("tblTasks")
            dtTasks.Columns.Add(New DataColumn("SON_TASK_CODE", GetType(String)))
            dtTasks.Columns.Add(New DataColumn("ICON", GetType(String)))
            dtTasks.Columns.Add(New DataColumn("PAR_TASK_NAME", GetType(String)))
            dtTasks.Columns.Add(New DataColumn("SON_TASK_NAME", GetType(String)))
            dtTasks.Columns.Add(New DataColumn("PARTICIPANT_RATE", GetType(String)))
            dtTasks.Columns.Add(New DataColumn("SON_PLAN_START", GetType(String)))
            dtTasks.Columns.Add(New DataColumn("SON_PLAN_END", GetType(String)))
            dtTasks.Columns.Add(New DataColumn("SON_TERM", GetType(String)))
            dtTasks.Columns.Add(New DataColumn("SON_RESULT_START", GetType(String)))
            dtTasks.Columns.Add(New DataColumn("SON_RESULT_END", GetType(String)))
            dtTasks.Columns.Add(New DataColumn("SON_PROGRESS", GetType(String)))
            dtTasks.Columns.Add(New DataColumn("SON_TASK_ID", GetType(String)))
            dtTasks.Columns.Add(New DataColumn("SON_CLASS_ID", GetType(String)))

            ' The DataTable is assigned by reference before rows are added; the repeater sees the
            ' filled rows when DataBind runs after the loop.
            rptTasks.DataSource = dtTasks

            Dim int_Recordcount As Integer = objQuery.QueryResult.RecordCount
            ' With zero records the repeater binds an empty table and lblTotal shows 0.
            If int_Recordcount > 0 Then
                Dim dr As DataRow
                For j As Integer = 0 To int_Recordcount - 1
                    dr = dtTasks.NewRow
                    dr(0) = objQuery.QueryResult.ValueAsString("SON_TASK_CODE", j)

                    ' A row whose class id equals the TASK_CLASS class gets the task icon; any
                    ' other class id, for example an event, gets the event icon. The class lookup
                    ' is repeated on every iteration.
                    If objQuery.QueryResult.Value("SON_CLASS_ID", j) = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "TASK_CLASS")).ClassId Then
                        dr(1) = "images/treeimages/TASK_1616.gif"
                    Else
                        dr(1) = "images/treeimages/EVENT_1616.gif"
                    End If

                    dr(2) = objQuery.QueryResult.ValueAsString("PAR_TASK_NAME", j)
                    dr(3) = objQuery.QueryResult.ValueAsString("SON_TASK_NAME", j)
                    dr(4) = objQuery.QueryResult.ValueAsString("PARTICIPANT_RATE", j)
                    dr(5) = objQuery.QueryResult.ValueAsString("SON_PLAN_START", j)
                    dr(6) = objQuery.QueryResult.ValueAsString("SON_PLAN_END", j)
                    dr(7) = objQuery.QueryResult.ValueAsString("SON_TERM", j)
                    dr(8) = objQuery.QueryResult.ValueAsString("SON_RESULT_START", j)
                    dr(9) = objQuery.QueryResult.ValueAsString("SON_RESULT_END", j)
                    dr(10) = objQuery.QueryResult.ValueAsString("SON_PROGRESS", j)
                    dr(11) = objQuery.QueryResult.ValueAsString("SON_TASK_ID", j)
                    dr(12) = objQuery.QueryResult.ValueAsString("SON_CLASS_ID", j)
                    dtTasks.Rows.Add(dr)
                Next
            End If
            ' Binding happens before the user lookup, so a failure in GetUserObject still leaves
            ' the task list rendered while the Catch block shows the alert.
            rptTasks.DataBind()

            Dim curUserObj As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject = SmSession.UserMetaInfo.GetUserObject(intTaskClsId, intUid)
            ' The text is the translated "User :" caption followed by last name, a comma, first
            ' name, a comma and space, then the user's division.
            lblUser.Text = SmartProjectGetTranslatedMessage(NlsUtility, "PAGETASKS.LBLUSER", "User :") & " " & curUserObj.Data.ValueAsString("LAST_NAME") & "," & _
                        curUserObj.Data.ValueAsString("FIRST_NAME") & ", " & curUserObj.Data.ValueAsString("USER_DIVISION")

            ' The total is the query's record count, which equals the number of rows bound,
            ' because every record is copied.
            lblTotal.Text = SmartProjectGetTranslatedMessage(NlsUtility, "PAGETASKS.LBLTOTAL", "Total :") & " " & int_Recordcount


        Catch ex As Exception
            ' Any failure above, such as the license check, a bad parameter or a query error, is
            ' shown as an alert. Controls already set before the failure keep their values.
            SmShowAlert(Page, ex, False)

        End Try

    End Sub


End Class
