Imports System.Web.UI.WebControls
Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.Web.Specialized
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList

Public Class TaskLinkOutput
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Session handle, taken from SessionUtility in Page_Load on every request; btnFind_Click
    ''' relies on it because ASP.NET runs Page_Load before postback event handlers.
    ''' </summary>
    Dim SmSession As SmSession
    ''' <summary>
    ''' Search result table, rebuilt from scratch on each Find click and never kept between
    ''' requests.
    ''' </summary>
    Dim dtDocuments As DataTable
    ''' <summary>
    ''' Object loaded in Page_Load from the oid and cid query string values.
    ''' </summary>
    Dim TaskObject As ISmObject
    Dim MyNlsUtility As NlsUtility
    ''' <summary>
    ''' Translated "no document selected" text, set on every load; it is Protected so the page
    ''' markup can reach it.
    ''' </summary>
    Protected sAlertMsg As String

    Protected WithEvents lblPageSubject As System.Web.UI.WebControls.Label
    Protected WithEvents lblPageNav As System.Web.UI.WebControls.Label
    Protected WithEvents btnFind As System.Web.UI.WebControls.ImageButton
    Protected WithEvents lblDocNo As System.Web.UI.WebControls.Label
    Protected WithEvents txtDocNo As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblRevision As System.Web.UI.WebControls.Label
    Protected WithEvents txtRevision As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblState As System.Web.UI.WebControls.Label
    Protected WithEvents cboState As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblDescription As System.Web.UI.WebControls.Label
    Protected WithEvents txtDescription As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblSearchResult As System.Web.UI.WebControls.Label
    Protected WithEvents rptOutput As System.Web.UI.WebControls.Repeater

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Response.AddHeader("Cache-Control", "no-cache")
            Response.AddHeader("Expires", "-1")
            Response.AddHeader("Pragma", "no-cache")

            ' Get variables from Quesry String
            Dim nObjectId As Long
            Dim nClassId As Integer
            Dim sNb As String
            ' The query string values convert implicitly to numbers; a non-numeric oid or cid
            ' throws, and the Catch at the end of Page_Load shows the alert.
            nObjectId = Request.QueryString("oid")
            nClassId = Request.QueryString("cid")
            sNb = Request.QueryString("nb")

            ' Define the NLS object
            MyNlsUtility = New NlsUtility
            ' Get session object
            SmSession = SessionUtility.SmSession
            Dim sLicense As String
            ' Only the exact return value "iTiSoK" lets the load continue; any other value is
            ' appended to the translated error text and thrown.
            sLicense = LicenseModule.IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)
            Select Case sLicense
                Case "iTiSoK"
                Case Else
                    Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "LBLLICENSE", "It is faild to get license.") & " : " & sLicense)
            End Select

            ' Write the page subject
            lblPageSubject.Text = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKLINKOUTPUT.PAGESUBJECT", "Documents Link Output")
            ' This starts from the same translated subject as the page heading, so the breadcrumb
            ' ends with the page title.
            lblPageNav.Text = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKLINKOUTPUT.PAGESUBJECT", "Documents Link Output")

            If sNb <> "" Then
                ' Prefixes the HTML-encoded caller name as a breadcrumb, e.g. nb "Project A" gives
                ' "Project A>Documents Link Output".
                lblPageNav.Text = Server.HtmlEncode(sNb) & ">" & lblPageNav.Text
            End If

            ' Write the search attributes
            lblDocNo.Text = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKLINKOUTPUT.LBLDOCNO", "Doc No.")
            lblRevision.Text = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKLINKOUTPUT.LBLREVISION", "Revision")
            lblState.Text = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKLINKOUTPUT.LBLSTATE", "State")
            lblDescription.Text = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKLINKOUTPUT.LBLDESCRIPTION", "Description")

            ' Write the attributes of search result
            lblSearchResult.Text = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKLINKOUTPUT.LBLSEARCHRESULT", "Search Result")

            ' Write the alert messages
            sAlertMsg = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKLINKOUTPUT.ALERTMSG1", "No document is selected.")

            ' Rewrite the column header captions of table
            Dim smSB As New System.Text.StringBuilder
            ' Builds a client script that replaces the four result table header captions with
            ' translated text, but only when an element named lblTblHead1 exists in the rendered
            ' page.
            smSB = smSB.Append("<script language='javascript'>")
            smSB = smSB.Append(ControlChars.Cr)
            smSB = smSB.Append("if (getRef('lblTblHead1')) {")
            smSB = smSB.Append(ControlChars.Cr)
            smSB = smSB.Append("getRef('lblTblHead1').innerText='" & MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKLINKOUTPUT.LBLTABLEHEAD1", "Doc No.") & "';")
            smSB = smSB.Append(ControlChars.Cr)
            smSB = smSB.Append("getRef('lblTblHead2').innerText='" & MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKLINKOUTPUT.LBLTABLEHEAD2", "Revision") & "';")
            smSB = smSB.Append(ControlChars.Cr)
            smSB = smSB.Append("getRef('lblTblHead3').innerText='" & MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKLINKOUTPUT.LBLTABLEHEAD3", "State") & "';")
            smSB = smSB.Append(ControlChars.Cr)
            smSB = smSB.Append("getRef('lblTblHead4').innerText='" & MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKLINKOUTPUT.LBLTABLEHEAD4", "Description") & "';")
            smSB = smSB.Append("}")
            smSB = smSB.Append(ControlChars.Cr)
            smSB = smSB.Append("</script>")
            ' Registered on every request, postbacks included, under the key "SmScript", so the
            ' captions are rewritten after each search too.
            Page.ClientScript.RegisterStartupScript(Me.GetType, "SmScript", smSB.ToString)

            SmSession = SessionUtility.SmSession
            TaskObject = SmSession.ObjectStore.RetrieveObject(nClassId, nObjectId)


            ' The state list is filled only on the first load; on postback the DropDownList keeps
            ' its items and selection from view state, so refilling would duplicate entries.
            If IsPostBack = False Then
                Dim sSelectStatement As String = ""
                Dim qQuery As ISmSimpleQuery


                ' Create the state list
                qQuery = SmSession.ObjectStore.NewSimpleQuery
                ' States come back in their VALUE_ORDER sequence, so the list follows that order.
                sSelectStatement = "SELECT OBJECT_ID, TDM_NAME FROM STATE ORDER BY VALUE_ORDER"
                qQuery.SelectStatement = sSelectStatement
                qQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
                qQuery.Run()
                Dim nTotalCount As Integer = qQuery.QueryResult.RecordCount
                ' The leading empty item means "any state"; btnFind_Click skips the state filter
                ' when its value is "".
                Dim cboitm As New ListItem("", "")
                cboState.Items.Add(cboitm)
                For i As Integer = 0 To nTotalCount - 1
                    ' Display text is the state name and the value is its OBJECT_ID, which
                    ' btnFind_Click parses as a Long.
                    cboitm = New ListItem(qQuery.QueryResult.ValueAsString("TDM_NAME", i), qQuery.QueryResult.ValueAsString("OBJECT_ID", i))
                    cboState.Items.Add(cboitm)
                Next
                qQuery.QueryResult.Clear()
                qQuery = Nothing
            End If

        Catch ex As Exception
            ' Any failure ends the load at that step and hands the exception to SmShowAlert; steps
            ' after it are skipped, e.g. a license failure leaves the labels untranslated.
            MyPMSModule.SmShowAlert(Page, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one SELECT joining the document class table to STATE, adds an AND filter for each
    ''' non-empty search field, runs it, copies the rows into dtDocuments and binds them to
    ''' rptOutput.
    ''' </summary>
    Private Sub btnFind_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnFind.Click
        Try
            'Declare variables
            Dim selectStatement As String = ""
            Dim qQuery As ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
            Dim fromStr As Object
            ' Table name of the class that GetRealName returns for "DOC_CLASS"; the same mapping
            ' gives the document number and name columns below.
            fromStr = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "DOC_CLASS")).TableName

            ' Results are capped at 1000 rows, with TOP on SQL Server and rownum on Oracle. Both
            ' forms end in a WHERE clause, so each later filter can start with AND.
            If SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeMSSQLServer Then
                selectStatement = "SELECT TOP 1000 d.OBJECT_ID, d.CLASS_ID, d." & GetRealName(SmSession, "DOC_ID") & _
                   ", d.REVISION, d." & GetRealName(SmSession, "DOC_NAME") & ", s.TDM_NAME AS STATE"
                selectStatement = selectStatement + (" from " + fromStr + " d ,STATE s")
                selectStatement &= " where d.state = s.object_id "
            ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeOracle Then
                selectStatement = "SELECT d.OBJECT_ID, d.CLASS_ID, d." & GetRealName(SmSession, "DOC_ID") & _
                    ", d.REVISION, d." & GetRealName(SmSession, "DOC_NAME") & ", s.TDM_NAME AS STATE "
                selectStatement = selectStatement + ("from " + fromStr + " d ,STATE s")
                selectStatement &= " where d.state = s.object_id  AND rownum <= 1000"
            End If

            If txtDocNo.Text.Trim <> "" Then
                ' Substring match on the document number; single quotes are doubled so the text
                ' stays inside the literal, e.g. O'Brien becomes '%O''Brien%'.
                selectStatement = selectStatement & " AND d." & GetRealName(SmSession, "DOC_ID") & " LIKE '%" & txtDocNo.Text.Trim.Replace("'", "''") & "%'"
            End If
            If txtRevision.Text.Trim <> "" Then
                selectStatement = selectStatement & " AND d.REVISION LIKE '%" & txtRevision.Text.Trim.Replace("'", "''") & "%'"
            End If
            If cboState.SelectedValue <> "" Then
                ' The selected value goes through Long.Parse and back to an invariant string, so
                ' only digits reach the SQL; a non-numeric value throws FormatException, which the
                ' Catch at the end of this handler shows.
                selectStatement = selectStatement & " AND d.STATE = " & Long.Parse(cboState.SelectedValue, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
            End If
            If txtDescription.Text.Trim <> "" Then
                ' The Description box filters on the column GetRealName returns for "DOC_NAME",
                ' matched as a substring like the document number.
                selectStatement = selectStatement & " AND d." & GetRealName(SmSession, "DOC_NAME") & " LIKE '%" & txtDescription.Text.Trim.Replace("'", "''") & "%'"
            End If

            qQuery.SelectStatement = selectStatement
            qQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
            qQuery.Run()

            ' The column names and types here are the ones the repeater binds to; the table is
            ' created even when the query returns nothing.
            dtDocuments = New DataTable("tblDocuments")
            dtDocuments.Columns.Add("No", GetType(Int32))
            dtDocuments.Columns.Add("ObjectId", GetType(Int32))
            dtDocuments.Columns.Add("ClassId", GetType(Int32))
            dtDocuments.Columns.Add("DocNo", GetType(String))
            dtDocuments.Columns.Add("Revision", GetType(String))
            dtDocuments.Columns.Add("State", GetType(String))
            dtDocuments.Columns.Add("Description", GetType(String))

            Dim nTotalCount As Integer = qQuery.QueryResult.RecordCount
            Dim newRow As DataRow
            If nTotalCount > 0 Then
                ' Copies each row by index from 0 to RecordCount - 1.
                For i As Integer = 0 To nTotalCount - 1
                    newRow = dtDocuments.NewRow
                    ' 1-based running number, e.g. the first row (i = 0) gets 1.
                    newRow("No") = i + 1
                    newRow("ObjectId") = qQuery.QueryResult.ValueAsInteger("OBJECT_ID", i)
                    newRow("ClassId") = qQuery.QueryResult.ValueAsInteger("CLASS_ID", i)
                    ' Read by the mapped column name, because the SELECT lists that column without
                    ' an alias.
                    newRow("DocNo") = qQuery.QueryResult.ValueAsString(GetRealName(SmSession, "DOC_ID"), i)
                    newRow("Revision") = qQuery.QueryResult.ValueAsString("REVISION", i)
                    ' STATE here is the alias given to s.TDM_NAME in the SELECT, so it holds the
                    ' state name and not its id.
                    newRow("State") = qQuery.QueryResult.ValueAsString("STATE", i)
                    newRow("Description") = qQuery.QueryResult.ValueAsString(GetRealName(SmSession, "DOC_NAME"), i)
                    dtDocuments.Rows.Add(newRow)
                Next
            End If

            ' With no matches the repeater binds to an empty table and shows no rows.
            rptOutput.DataSource = dtDocuments
            rptOutput.DataBind()

        Catch ex As Exception
            ' Errors from building or running the query, or from parsing the state value, are
            ' passed to SmShowAlert, and the repeater keeps its previous content.
            MyPMSModule.SmShowAlert(Page, ex, False)
        End Try
    End Sub

End Class
