Imports System.Text
Imports SmarTeam.Std.Foundation
Imports System.Data
Imports System.Diagnostics
Imports System.Net.Mail
Imports System.Web.UI
Imports SmarTeam.Std.Foundation.Specialized
Imports SmarTeam.Std.SystemConfiguration
Imports SmarTeam.Std.Web.Specialized
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports SmarTeam.Std.Interop.Smartflow
Imports HelpAbout
''' <summary>
''' ASP.NET page that searches records of the class named "Schedule", joined with their projects,
''' and lists the matches in a repeater so one can be picked as a sub project. On every request
''' Page_Load runs before any click handler. It checks the license, sets localized labels and alert
''' texts, registers a script that renames the result table headers, and loads the task object named
''' by the oid and cid query values. btnFind_Click then uses the session stored by Page_Load to
''' build database-specific SQL from the search boxes, run it, copy the rows into a DataTable and
''' bind it. Any exception in either handler is shown through SmShowAlert rather than propagated.
''' </summary>
Public Class TaskLinkSubProject
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Set in Page_Load, which ASP.NET runs before btnFind_Click, so the click handler can rely on
    ''' it being assigned.
    ''' </summary>
    Dim SmSession As SmSession
    ''' <summary>
    ''' Rebuilt from scratch on each search; it is not kept between requests.
    ''' </summary>
    Dim dtDocuments As DataTable
    Dim TaskObject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject

    Dim MyNlsUtility As NlsUtility
    ''' <summary>
    ''' Protected so the page markup can read these localized alert texts.
    ''' </summary>
    Protected sAlertMsg, sAlertMsg2 As String

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

#End Region

    ''' <summary>
    ''' Each step sits inside one Try, so a failure such as a failed license check skips every later
    ''' step, including loading the task object.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' Fix Response for IE 7
            Response.AddHeader("Cache-Control", "no-cache")
            Response.AddHeader("Expires", "-1")
            Response.AddHeader("Pragma", "no-cache")

            ' The query values are converted implicitly, so a non-numeric oid or cid throws here
            ' and ends up in the Catch block.
            Dim ObjectId As Long = Request.QueryString("oid")
            Dim ClassId As Integer = Request.QueryString("cid")
            Dim PageNavigation As String = Request.QueryString("nb")

            MyNlsUtility = New NlsUtility()

            SmSession = SessionUtility.SmSession
            Dim retLicense As String = LicenseModule.IsItOK(SmSession, _
            CType(SmSession.UserMetaInfo, SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmUserMetaInfo).UserLogin)

            ' The check passes only when LicenseModule returns exactly "iTiSoK". Any other return
            ' value is appended to the localized error text and thrown.
            Select Case retLicense
                Case "iTiSoK"
                    ' do nothing, everything is fine
                Case Else
                    Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "LBLLICENSE", "It is faild to get license.") + " : " + retLicense)
            End Select

            ' Set labels
            lblPageSubject.Text = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKLINKSUBPROJECT.PAGESUBJECT", "SubProject Link")
            lblPageNav.Text = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKLINKSUBPROJECT.PAGESUBJECT", "SubProject Link")
            ' The caller's breadcrumb text is HTML-encoded before it is prefixed. For example,
            ' nb="Projects" yields "Projects>SubProject Link" with the default text.
            If PageNavigation <> "" Then lblPageNav.Text = Server.HtmlEncode(PageNavigation) + ">" + lblPageNav.Text

            lblDocNo.Text = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKLINKOUTPUT.LBLDOCNO", "Doc No.")
            lblCost.Text = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKLINKOUTPUT.LBLCOST", "Cost")
            lblProgress.Text = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKLINKOUTPUT.LBLPROGRESS", "Progress")
            lblRevision.Text = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKLINKOUTPUT.LBLREVISION", "Revision")
            lblDescription.Text = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKLINKOUTPUT.LBLDESCRIPTION", "Description")
            lblSearchResult.Text = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKLINKOUTPUT.LBLSEARCHRESULT", "Search Result")

            ' Set alert message
            sAlertMsg = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKLINKOUTPUT.ALERTMSG1", "No document is selected.")
            sAlertMsg2 = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKLINKOUTPUT.ALERTMSG2", "You can link sub project only one.")

            ' Translation
            Dim sb As StringBuilder = New StringBuilder
            ' Builds a startup script that sets the header captions of the result table on the
            ' client. The whole block is guarded only by the existence of lblTblHead1.
            sb = sb.Append("<script language='javascript'>")
            sb = sb.Append(ControlChars.Cr)
            sb = sb.Append("if (getRef('lblTblHead1')) {")
            sb = sb.Append(ControlChars.Cr)
            sb = sb.Append("getRef('lblTblHead1').innerText='" + MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKLINKOUTPUT.LBLTABLEHEAD1", "Doc No.") + "';")
            sb = sb.Append(ControlChars.Cr)
            sb = sb.Append("getRef('lblTblHead5').innerText='" + MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKLINKOUTPUT.LBLDURATION", "Duration") + "';")
            sb = sb.Append(ControlChars.Cr)
            sb = sb.Append("getRef('lblTblHead2').innerText='" + MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKLINKOUTPUT.LBLCOST", "Cost") + "';")
            sb = sb.Append(ControlChars.Cr)
            sb = sb.Append("getRef('lblTblHead3').innerText='" + MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKLINKOUTPUT.LBLPROGRESS", "Progress") + "';")
            sb = sb.Append(ControlChars.Cr)
            sb = sb.Append("getRef('lblTblHead4').innerText='" + MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKLINKOUTPUT.LBLTABLEHEAD4", "Description") + "';")
            sb = sb.Append(ControlChars.Cr)
            sb = sb.Append("getRef('lblTblHead6').innerText='" + MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKLINKOUTPUT.LBLTABLEHEAD6", "Revision") + "';")
            sb = sb.Append(ControlChars.Cr)
            sb = sb.Append("getRef('lblTblHead7').innerText='" + MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKLINKOUTPUT.LBLTABLEHEAD7", "Project") + "';")
            sb = sb.Append("}")
            sb = sb.Append(ControlChars.Cr)
            sb = sb.Append("</script>")

            ' The type and key pair "SmScript" identifies the script, so it is emitted once per
            ' page render.
            Page.ClientScript.RegisterStartupScript(Me.GetType(), "SmScript", sb.ToString)

            ' Retrieve Smart Task Object
            SmSession = SessionUtility.SmSession
            ' The ids are narrowed to Short and Integer to match RetrieveObject's parameters. A
            ' value outside those ranges throws an overflow exception.
            TaskObject = SmSession.ObjectStore.RetrieveObject(CType(ClassId, Short), CType(ObjectId, Integer))

            If Not IsPostBack Then
            End If

        Catch ex As Exception
            SmShowAlert(Me.Page, ex, False)
        End Try
    End Sub

    Private Sub btnFind_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnFind.Click
        Dim strSql As String = ""
        Dim docQuery As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery
        Try
            ' Both the table name and the class id are resolved at run time from the session's
            ' metadata. The table comes from the name GetRealName gives for "PMS_CLASS", and the
            ' class id filters rows to the "Schedule" class.
            Dim objectTableName As Object = CType(CType(SmSession.MetaInfo, SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmMetaInfo).SmClassByName(GetRealName(SmSession, "PMS_CLASS")), SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmClass).TableName
            Dim objectClassId As Object = CType(SmSession.MetaInfo, SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmMetaInfo).SmClassByName("Schedule").ClassId
            docQuery = SmSession.ObjectStore.NewSimpleQuery

            ' The SQL dialect depends on the database type. SQL Server caps the result with TOP
            ' 1000, and Oracle caps it with rownum <= 1000. The schedule table is joined to the
            ' project table on cn_project_id.
            If (SmSession.Database.DatabaseType = SmarTeam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.SmDbTypeMSSQLServer) Then
                strSql = "SELECT TOP 1000 d.OBJECT_ID, d.CLASS_ID, d." + GetRealName(SmSession, "PMS_ID") + ", d.revision, d.CN_TERM, d.CN_PROGRESS, d.CN_COST, d." + _
                         GetRealName(SmSession, "PMS_NAME") + ", d.CN_PROGRESS, p." + GetRealName(SmSession, "PRJ_NAME") + " as PRJNAME"
                strSql += " FROM " & objectTableName & " d, " & CType(CType(SmSession.MetaInfo, SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmMetaInfo).SmClassByName(GetRealName(SmSession, "PRJ_CLASS")), SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmClass).TableName & " p "
                strSql += " WHERE d.CLASS_ID = " & objectClassId & " AND d.OBJECT_ID IS NOT NULL and p.object_id = d.cn_project_id "
            Else
                If (SmSession.Database.DatabaseType = SmarTeam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.SmDbTypeOracle) Then
                    strSql = "SELECT d.OBJECT_ID, d.CLASS_ID, d." + GetRealName(SmSession, "PMS_ID") + ", d.revision, d.CN_TERM, d.CN_PROGRESS, d.CN_COST, d." + _
                             GetRealName(SmSession, "PMS_NAME") + " , p." + GetRealName(SmSession, "PRJ_NAME") + " as PRJNAME"
                    strSql += " FROM " & objectTableName & " d, " & CType(CType(SmSession.MetaInfo, SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmMetaInfo).SmClassByName(GetRealName(SmSession, "PRJ_CLASS")), SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmClass).TableName & " p "
                    strSql += " WHERE d.CLASS_ID = " & objectClassId & " AND p.object_id = d.cn_project_id and rownum <= 1000"
                End If
            End If

            ' Each non-empty search box adds an AND substring filter. Input is trimmed and single
            ' quotes are doubled, so typing O'B produces LIKE '%O''B%'.
            If txtDocNo.Text.Trim <> "" Then strSql += " AND d." + GetRealName(SmSession, "PMS_ID") + " LIKE '%" & txtDocNo.Text.Trim.Replace("'", "''") & "%'"
            If txtRevision.Text.Trim <> "" Then strSql += " AND d.REVISION LIKE '%" & txtRevision.Text.Trim.Replace("'", "''") & "%'"
            If txtCost.Text.Trim <> "" Then strSql += " AND d.CN_COST LIKE '%" & txtCost.Text.Trim.Replace("'", "''") & "%'"
            If txtProgress.Text.Trim <> "" Then strSql += " AND d.CN_PROGRESS LIKE '%" & txtProgress.Text.Trim.Replace("'", "''") & "%'"
            If txtDescription.Text.Trim <> "" Then strSql += " AND d." + GetRealName(SmSession, "PMS_NAME") + " LIKE '%" & txtDescription.Text.Trim.Replace("'", "''") & "%'"

            docQuery.SelectStatement = strSql
            ' SmConnectionAndStruct is the run mode passed to the query before Run executes the
            ' statement.
            docQuery.RunQueryMode = SmarTeam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.SmConnectionAndStruct
            docQuery.Run()

            ' Columns match the fields the rptOutput template binds to. All values except the ids
            ' and the row number are kept as strings.
            dtDocuments = New DataTable("tblDocuments")
            dtDocuments.Columns.Add("No", GetType(Integer))
            dtDocuments.Columns.Add("ObjectId", GetType(Integer))
            dtDocuments.Columns.Add("ClassId", GetType(Integer))
            dtDocuments.Columns.Add("DocNo", GetType(String))
            dtDocuments.Columns.Add("Duration", GetType(String))
            dtDocuments.Columns.Add("Cost", GetType(String))
            dtDocuments.Columns.Add("Progress", GetType(String))
            dtDocuments.Columns.Add("Description", GetType(String))
            dtDocuments.Columns.Add("Revision", GetType(String))
            dtDocuments.Columns.Add("Project", GetType(String))

            ' With zero records the loop is skipped, and an empty table is still bound, which
            ' clears any earlier results.
            Dim numItems As Integer = docQuery.QueryResult.RecordCount

            Dim myRow As DataRow
            If numItems > 0 Then
                For i As Integer = 0 To numItems - 1
                    myRow = dtDocuments.NewRow
                    ' "No" is a 1-based display index. Result row 0 shows as 1.
                    myRow.Item("No") = i + 1
                    myRow.Item("ObjectId") = docQuery.QueryResult.ValueAsInteger("OBJECT_ID", i)
                    myRow.Item("ClassId") = docQuery.QueryResult.ValueAsInteger("CLASS_ID", i)
                    ' Mapped column names must match the SELECT list. PMS_ID and PMS_NAME go
                    ' through GetRealName the same way they did when the SQL was built.
                    myRow.Item("DocNo") = docQuery.QueryResult.ValueAsString(GetRealName(SmSession, "PMS_ID"), i)
                    myRow.Item("Duration") = docQuery.QueryResult.ValueAsString("CN_TERM", i)
                    myRow.Item("Cost") = docQuery.QueryResult.ValueAsString("CN_COST", i)
                    myRow.Item("Progress") = docQuery.QueryResult.ValueAsString("CN_PROGRESS", i)
                    myRow.Item("Description") = docQuery.QueryResult.ValueAsString(GetRealName(SmSession, "PMS_NAME"), i)
                    myRow.Item("Revision") = docQuery.QueryResult.ValueAsString("REVISION", i)
                    myRow.Item("Project") = docQuery.QueryResult.ValueAsString("PRJNAME", i)
                    dtDocuments.Rows.Add(myRow)
                Next
            End If

            rptOutput.DataSource = dtDocuments
            rptOutput.DataBind()
        Catch ex As Exception
            ' Errors from the query or the binding are shown as an alert, and the repeater keeps
            ' whatever it held before.
            SmShowAlert(Me.Page, ex, False)
        Finally
            strSql = Nothing
        End Try
    End Sub

End Class
