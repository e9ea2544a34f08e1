' Renders a cost review page for one project schedule object, chosen by the oid and cid query
' string values. On the first request, Page_Load checks the license and the user's authorization.
' It then has the database expand the schedule's task tree through the get_expand_pms procedure,
' selects the expanded rows with their budget and cost, and copies them into a DataTable bound to
' the rptOutput repeater. The table is kept in ViewState so that postbacks restore it instead of
' querying again, and each load that reaches the end also stores it in Session. Column headings
' are localized and written into the page by a startup script, and any exception becomes an alert
' through SmShowAlert.
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports System.Text
Imports System.Web.UI
Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.Web.Specialized
Imports SmarTeam.Std.SystemConfiguration

''' <summary>
''' All work happens in Page_Load; the fields below are filled there and live only for one request,
''' except dtOutput, which is carried across postbacks through ViewState.
''' </summary>
Public Class CostSummary
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Set from the oid and cid query values; Page_Load throws before any later step if the object
    ''' cannot be retrieved.
    ''' </summary>
    Protected SmObject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
    Protected SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession
    ''' <summary>
    ''' Holds the same object reference as SmObject; the division check and the expansion queries
    ''' read it through this name.
    ''' </summary>
    Protected ProjectSchedule As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
    Protected DocumentID As String

    Private MMRecordList As SmRecordList
    Private MMRecordList2 As SmRecordList
    ''' <summary>
    ''' Built from the query result on the first load and read back from ViewState on postbacks.
    ''' </summary>
    Protected dtOutput As System.Data.DataTable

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

    ''' <summary>
    ''' Every failure along the way, including license, parsing, retrieval, authorization and
    ''' database errors, is thrown or raised inside the Try and ends in the single Catch at the
    ''' bottom. In that case no table is bound.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Response.AddHeader("Cache-Control", "no-cache")
        Response.AddHeader("Expires", "-1")
        Response.AddHeader("Pragma", "no-cache")
        Dim lngObjId As Long
        Dim intClsID As Integer
        Dim strNaviB As String

        Try
            Dim nlsUtility As New NlsUtility

            SmSession = SessionUtility.SmSession

            'for License
            Dim licenseMsg As String = LicenseModule.IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)
            ' The check passes only when IsItOK returns exactly this token; any other return value
            ' is appended to the localized message so the user sees the reason.
            If Not licenseMsg = "iTiSoK" Then
                Throw New Exception(SmartProjectGetTranslatedMessage(nlsUtility, "LBLLICENSE", "It is failed to get license.") & " : " & licenseMsg)
            End If

            ' CLng and CInt throw when oid or cid is missing or not numeric, which ends in the
            ' alert. A cid above 32767 also fails later at CShort with an overflow, and an oid
            ' beyond the Integer range fails at CInt.
            lngObjId = CLng(Request.QueryString("oid"))
            intClsID = CInt(Request.QueryString("cid"))
            strNaviB = CStr(Request.QueryString("nb"))

            SmObject = SmSession.ObjectStore.RetrieveObject(CShort(intClsID), CInt(lngObjId))
            If SmObject Is Nothing Then
                Throw New Exception(SmartProjectGetTranslatedMessage(nlsUtility, "COMMON.MSG1", "Can't retrieve object."))
            End If

            Me.ProjectSchedule = SmObject

            ' Or, not OrElse, is used, so both authorization checks always run. Failing either one
            ' throws.
            If (Not MyPMSModule.CheckAuthorization(SmSession, SmObject, 14) Or Not MyPMSModule.CheckDevisionAuthorization(SmSession, Me.ProjectSchedule)) Then
                Throw New Exception(SmartProjectGetTranslatedMessage(nlsUtility, "AUTHORIZATION.ALERTMSG", "You don't have permission. Contact system administrator."))
            End If

            DocumentID = GetRealName(SmSession, "DOC_ID")

            Me.lblPageSubject.Text = SmartProjectGetTranslatedMessage(nlsUtility, "PAGECOSTSUMMARY.PAGESUBJECT", "Review Cost")
            ' Uses the same message key as the subject but a different default text.
            Me.lblPageNav.Text = SmartProjectGetTranslatedMessage(nlsUtility, "PAGECOSTSUMMARY.PAGESUBJECT", "Review cost")
            ' A missing nb value compares equal to an empty string in VB, so no prefix is added.
            ' For example, nb=Projects gives "Projects>Review cost". Only the query string part is
            ' HTML encoded.
            If strNaviB <> "" Then
                Me.lblPageNav.Text = Server.HtmlEncode(strNaviB) + ">" + Me.lblPageNav.Text
            End If
            Me.lblOutput.Text = SmartProjectGetTranslatedMessage(nlsUtility, "PAGECOSTSUMMARY.LBLOUTPUT", "Cost")

            Dim sbScript As StringBuilder = New StringBuilder
            sbScript = sbScript.Append("<script language='javascript'>")
            sbScript = sbScript.Append(ControlChars.Cr)

            ' Only the first heading's existence is tested; the script assumes the other three
            ' heading elements are present whenever the first one is.
            sbScript = sbScript.Append("if (getRef('lblTblHead1')) {")
            sbScript = sbScript.Append(ControlChars.Cr)
            sbScript = sbScript.Append("getRef('lblTblHead1').innerText='" + SmartProjectGetTranslatedMessage(nlsUtility, "PAGECOSTSUMMARY.LBLTABLEHEAD1", "No.") + "';")
            sbScript = sbScript.Append(ControlChars.Cr)
            sbScript = sbScript.Append("getRef('lblTblHead2').innerText='" + SmartProjectGetTranslatedMessage(nlsUtility, "PAGECOSTSUMMARY.LBLTABLEHEAD2", "Task Name") + "';")
            sbScript = sbScript.Append(ControlChars.Cr)
            sbScript = sbScript.Append("getRef('lblTblHead3').innerText='" + SmartProjectGetTranslatedMessage(nlsUtility, "PAGECOSTSUMMARY.LBLTABLEHEAD3", "Budget") + "';")
            sbScript = sbScript.Append(ControlChars.Cr)
            sbScript = sbScript.Append("getRef('lblTblHead4').innerText='" + SmartProjectGetTranslatedMessage(nlsUtility, "PAGECOSTSUMMARY.LBLTABLEHEAD4", "Real cost") + "';")
            sbScript = sbScript.Append("}")

            sbScript = sbScript.Append(ControlChars.Cr)
            sbScript = sbScript.Append("</script>")
            ' Registered on every request, postbacks included, because it sits outside the
            ' IsPostBack branch.
            Page.ClientScript.RegisterStartupScript(Me.GetType(), "SmScript", sbScript.ToString)

            If Not IsPostBack Then
                ' The expansion and select run only on the first request. Postbacks reuse the
                ' table saved in ViewState.
                Dim strQuery As String = ""
                Dim simpleQuery As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
                If SmSession.Database.DatabaseType = SmarTeam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.SmDbTypeMSSQLServer Then
                    ' For object 1024, user 5 and session S1 this builds: exec get_expand_pms
                    ' 1024,5,'S1'. The Oracle branch builds: call get_expand_pms (1024,5,'S1').
                    strQuery = "exec get_expand_pms " & CStr(Me.ProjectSchedule.ObjectId) & ","
                    strQuery = strQuery & CStr(SmSession.UserMetaInfo.UserId) & ","
                    strQuery = strQuery & "'" & SmSession.SessionName & "'"
                ElseIf SmSession.Database.DatabaseType = SmarTeam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.SmDbTypeOracle Then
                    strQuery = "call get_expand_pms (" & CStr(Me.ProjectSchedule.ObjectId) & ","
                    strQuery = strQuery & CStr(SmSession.UserMetaInfo.UserId) & ","
                    strQuery = strQuery & "'" & SmSession.SessionName & "')"
                End If
                Dim IntResult As Integer = SmSession.DatabaseConnection.ExecSQL3(strQuery)
                ' Committed before the select so that the expansion runs as its own committed
                ' transaction. The select then reads pms_expand rows filtered by the same user id
                ' and session name that were passed to the procedure.
                SmSession.DatabaseConnection.TransactionCommit()

                strQuery = ""
                If SmSession.Database.DatabaseType = SmarTeam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.SmDbTypeMSSQLServer Then
                    strQuery = strQuery + " select pms.depth, "
                    strQuery = strQuery + " pms.cn_wbs_code, "
                    strQuery = strQuery + " pms.class_id, "
                    strQuery = strQuery + " pms.object_id, "
                    strQuery = strQuery + " pms.revision, "
                    strQuery = strQuery & " pms.CN_COST,"
                    strQuery = strQuery & " pms.CN_BUDGET,"
                    strQuery = strQuery & " pms.CN_LABOR_COST,"
                    ' Indents the task name by depth with four &nbsp; per level below 1, so depth
                    ' 3 gets eight. Any depth other than 1 to 4 gets an empty name.
                    strQuery = strQuery & " " & GetRealName(SmSession, "PMS_NAME") & " = case pms.depth"
                    strQuery = strQuery & " when 1 then pms." & GetRealName(SmSession, "PMS_NAME")
                    strQuery = strQuery & " when 2 then '&nbsp;&nbsp;&nbsp;&nbsp;' + pms." & GetRealName(SmSession, "PMS_NAME")
                    strQuery = strQuery & " when 3 then '&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;' + pms." & GetRealName(SmSession, "PMS_NAME")
                    strQuery = strQuery & " when 4 then '&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;' + pms." & GetRealName(SmSession, "PMS_NAME")
                    strQuery = strQuery & " else ''"
                    strQuery = strQuery & " end"
                    ' The inner DISTINCT query pairs each expanded child (son_object_id) with its
                    ' tn_pms row. The outer query then left-joins the task class table, so rows
                    ' without a matching task are still returned.
                    strQuery = strQuery + " from (select DISTINCT a.ilevel as depth,"
                    strQuery = strQuery + "a.par_object_id,"
                    strQuery = strQuery + "a.son_object_id as object_id,"
                    strQuery = strQuery + "b.class_id,"
                    strQuery = strQuery + "b.revision,"
                    strQuery = strQuery + "b.cn_wbs_code,"
                    strQuery = strQuery + "b." & GetRealName(SmSession, "PMS_NAME") & ","
                    strQuery = strQuery + "b.CN_COST,"
                    strQuery = strQuery + "b.CN_BUDGET,"
                    strQuery = strQuery + "b.CN_LABOR_COST"
                    strQuery = strQuery + " from pms_expand a, tn_pms b"
                    strQuery = strQuery + " where a.current_id = " & CStr(SmSession.UserMetaInfo.UserId)
                    strQuery = strQuery + " and a.session_name = '" + SmSession.SessionName + "'"
                    strQuery = strQuery + " and b.object_id = a.son_object_id) pms left outer join "
                    ' The task table name is looked up at run time from the class metadata, using
                    ' the class name returned by GetRealName.
                    strQuery = strQuery + SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "TASK_CLASS")).TableName & " task on pms.object_id = task.object_id"
                    ' Rows come back in WBS code order, which is the order they appear in the
                    ' output table.
                    strQuery = strQuery + " order by pms.cn_wbs_code"
                ElseIf SmSession.Database.DatabaseType = SmarTeam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.SmDbTypeOracle Then
                    strQuery = strQuery + " select pms.depth,"
                    strQuery = strQuery + " pms.cn_wbs_code,"
                    strQuery = strQuery + " pms.class_id,"
                    strQuery = strQuery + " pms.object_id,"
                    strQuery = strQuery + " pms.revision,"
                    strQuery = strQuery & " pms.CN_COST,"
                    strQuery = strQuery & " pms.CN_BUDGET,"
                    strQuery = strQuery & " pms.CN_LABOR_COST,"
                    ' Oracle equivalent of the SQL Server CASE above: decode gives the same
                    ' indentation per depth, with || concatenation and the (+) outer join syntax
                    ' below.
                    strQuery = strQuery & " decode( pms.depth,"
                    strQuery = strQuery & " 1, pms." & GetRealName(SmSession, "PMS_NAME") & ","
                    strQuery = strQuery & " 2, '&nbsp;&nbsp;&nbsp;&nbsp;' || pms." & GetRealName(SmSession, "PMS_NAME") & ","
                    strQuery = strQuery & " 3, '&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;' || pms." & GetRealName(SmSession, "PMS_NAME") & ","
                    strQuery = strQuery & " 4, '&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;' || pms." & GetRealName(SmSession, "PMS_NAME") & ","
                    strQuery = strQuery & " '' ) as " & GetRealName(SmSession, "PMS_NAME") & ""
                    strQuery = strQuery + " from (select DISTINCT a.ilevel as depth,"
                    strQuery = strQuery + "a.par_object_id,"
                    strQuery = strQuery + "a.son_object_id as object_id,"
                    strQuery = strQuery + "b.class_id,"
                    strQuery = strQuery + "b.revision,"
                    strQuery = strQuery + "b.cn_wbs_code,"
                    strQuery = strQuery + "b." & GetRealName(SmSession, "PMS_NAME") & ","
                    strQuery = strQuery + "b.CN_COST,"
                    strQuery = strQuery + "b.CN_BUDGET,"
                    strQuery = strQuery + "b.CN_LABOR_COST"
                    strQuery = strQuery + " from pms_expand a, tn_pms b"
                    strQuery = strQuery + " where a.current_id = " & CStr(SmSession.UserMetaInfo.UserId)
                    strQuery = strQuery + " and a.session_name = '" + SmSession.SessionName + "'"
                    strQuery = strQuery + " and b.object_id = a.son_object_id) pms, "
                    strQuery = strQuery + SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "TASK_CLASS")).TableName + " itask" & " where pms.object_id = itask.object_id(+)"
                    strQuery = strQuery + " order by pms.cn_wbs_code"
                End If

                simpleQuery.RunQueryMode = SmarTeam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.SmConnectionAndStruct
                simpleQuery.SelectStatement = strQuery
                simpleQuery.Run()

                Dim rds As SmRecordList = simpleQuery.QueryResult

                ' With no rows, the method exits inside the Try. Neither ViewState nor
                ' Session("dtOutput") is set, and the repeater is not bound.
                If rds.RecordCount < 1 Then
                    Page.ClientScript.RegisterStartupScript(Me.GetType(), "SmNoChildScript", "alert('There is no child.');", True)
                    Exit Sub
                End If

                Dim strProjectRevision As String = simpleQuery.QueryResult.ValueAsString("REVISION", 0)

                ' MMRecordList receives a TASK_NAME entry at the same index as each output row, in
                ' the loop below.
                MMRecordList = New SmRecordList
                MMRecordList2 = New SmRecordList
                MMRecordList.AddHeader("TASK_NAME", 100, 1)
                MMRecordList.AddHeader("REAL_COST", 30, 1)
                MMRecordList.AddHeader("BUDGET", 30, 1)
                Dim DOC_CLASS As Integer = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "DOC_CLASS")).ClassId

                Dim RecCount As Integer = 0

                Dim Query As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmQueryDefinition = SmSession.ObjectStore.NewQueryDefinition
                Query.Roles.Add(0, "L")
                Query.Select.Add("OBJECT_ID", "S", False)
                Query.Select.Add("CLASS_ID", "S", False)
                Query.RecordLimit = 1000

                Dim Query2 As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmQueryDefinition = SmSession.ObjectStore.NewQueryDefinition
                Query2.Roles.Add(0, "L")
                Query2.Select.Add("OBJECT_ID", "S", False)
                Query2.Select.Add("CLASS_ID", "S", False)
                Query2.RecordLimit = 1000

                ' Column names contain spaces, so anything reading these columns must use the
                ' exact strings, such as "Task Name" and "Real cost".
                dtOutput = New System.Data.DataTable("tblOutput")
                dtOutput.Columns.Add("No", GetType(System.String))
                dtOutput.Columns.Add("Task Name", GetType(System.String))
                dtOutput.Columns.Add("Budget", GetType(System.String))
                dtOutput.Columns.Add("Real cost", GetType(System.String))
                dtOutput.Columns.Add("ObjectId", GetType(System.Int32))
                dtOutput.Columns.Add("ClassId", GetType(System.Int16))

                Dim icount As Integer
                ' RecCount starts at 0 and grows by one per row, so it always equals icount. The
                ' No column reads "000" for the first row and "011" for the twelfth.
                For icount = 0 To simpleQuery.QueryResult.RecordCount - 1
                    Dim drOutput As System.Data.DataRow = dtOutput.NewRow()
                    drOutput("No") = Format(RecCount, "000")

                    ' OrElse keeps the empty-string comparison from running on a DBNull value.
                    ' Null and empty names both become an empty task name.
                    If IsDBNull(simpleQuery.QueryResult.Value(GetRealName(SmSession, "PMS_NAME"), icount)) OrElse simpleQuery.QueryResult.Value(GetRealName(SmSession, "PMS_NAME"), icount) = "" Then
                        drOutput("Task Name") = ""
                        MMRecordList.ValueAsString("TASK_NAME", RecCount) = ""
                    Else
                        drOutput("Task Name") = simpleQuery.QueryResult.Value(GetRealName(SmSession, "PMS_NAME"), icount)
                        MMRecordList.ValueAsString("TASK_NAME", RecCount) = CStr(simpleQuery.QueryResult.Value(GetRealName(SmSession, "PMS_NAME"), icount))
                    End If
                    ' CN_BUDGET and CN_COST are stored into string columns as returned.
                    ' CN_LABOR_COST is selected but not copied.
                    drOutput("Budget") = simpleQuery.QueryResult.Value("CN_BUDGET", icount)

                    drOutput("Real cost") = simpleQuery.QueryResult.Value("CN_COST", icount)

                    ' The object and class ids are converted into the Int32 and Int16 columns as
                    ' each row is filled.
                    drOutput("ObjectId") = simpleQuery.QueryResult.Value("OBJECT_ID", icount)
                    drOutput("ClassId") = simpleQuery.QueryResult.Value("CLASS_ID", icount)

                    RecCount = RecCount + 1
                    dtOutput.Rows.Add(drOutput)
                Next

                ' Marks all added rows as unchanged before the table is serialized into ViewState.
                dtOutput.AcceptChanges()
                ViewState("dtOutput") = dtOutput

                rptOutput.DataSource = dtOutput
                rptOutput.DataBind()
            Else
                ' On postback the repeater is not rebound; only the field is restored. It is
                ' Nothing if the first load exited early.
                dtOutput = CType(ViewState("dtOutput"), System.Data.DataTable)
            End If

            ' Runs on both first load and postback, so Session always holds the table from the
            ' latest load that reaches this line.
            Session("dtOutput") = dtOutput

        Catch ex As Exception
            ' Any exception in the load ends here, including the license, permission and retrieval
            ' failures thrown above. The page then shows an alert instead of a table.
            SmShowAlert(Page, ex, False)
        End Try
    End Sub

End Class
