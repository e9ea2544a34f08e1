' Loads one project record, named by a "coid" query value, and fills the form with its ID, code,
' name, start and end dates and comment. Page_Load translates the captions, gets the session,
' parses the class and object ids and checks authorization. It then builds a database-specific SQL
' query that outer-joins the project table to a second class table on OBJECT_ID. The fields are
' made read-only unless a MODE query value is present, and any exception raised in the handler is
' shown through SmShowAlert.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI.HtmlControls

Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.Web.Specialized
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList

Public Class ProjectBasicInfo
    Inherits System.Web.UI.Page
    Protected SmSession As ISmSession
    ''' <summary>
    ''' Class id taken from the first part of coid; a value outside the Int16 range fails conversion
    ''' and is caught by the handler's Catch.
    ''' </summary>
    Protected cid As Int16

    Protected WithEvents txtStartDate As HtmlInputText
    Protected WithEvents txtEndDate As HtmlInputText
    Protected WithEvents lblStartDate As Label
    Protected WithEvents lblEndDate As Label
    Protected WithEvents iMembers As HtmlImage
    Protected WithEvents iWBSCopy As HtmlImage
    Protected WithEvents iDocCopy As HtmlImage
    Protected WithEvents iProjectCopy As HtmlImage

#Region " Web Form Designer Generated Code "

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

    Protected WithEvents lblProjectID As Label
    Protected WithEvents lblPageSubject As Label
    Protected WithEvents lblProjectNo As Label
    Protected WithEvents lblProjectName As Label
    Protected WithEvents lblProductionDate As Label
    Protected WithEvents lblRemark As Label

    Protected WithEvents txtProjectID As HtmlInputText
    Protected WithEvents txtProjectNo As HtmlInputText
    Protected WithEvents txtProjectName As HtmlInputText
    Protected WithEvents txtProductionDate As HtmlInputText
    Protected WithEvents txtRemark As HtmlTextArea
    ''' <summary>
    ''' Object id taken from the second part of coid.
    ''' </summary>
    Protected oid As Integer

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Dim oNlsUtil As NlsUtility
            Dim strSql As String, strModePage As String
            Dim oClassId As Object, oViewClassId As Object
            Dim oSRL As ISmSimpleQuery
            Dim oObjD As ISmObject
            Dim TmpMsg As String

            oNlsUtil = New NlsUtility

            lblPageSubject.Text = SmartProjectGetTranslatedMessage(oNlsUtil, "PAGEPROJECTBASICINFO.PAGESUBJECT", "Project Basic Info")
            lblProjectID.Text = SmartProjectGetTranslatedMessage(oNlsUtil, "PAGEPROJECTBASICINFO.LBLPROJECTID", "Project ID")
            lblProjectNo.Text = SmartProjectGetTranslatedMessage(oNlsUtil, "PAGEPROJECTBASICINFO.LBLPROJECTNO", "Project No")
            lblProjectName.Text = SmartProjectGetTranslatedMessage(oNlsUtil, "PAGEPROJECTBASICINFO.LBLPROJECTNAME", "Project Name")
            lblStartDate.Text = SmartProjectGetTranslatedMessage(oNlsUtil, "PAGEPROJECTBASICINFO.LBLSTARTDATE", "Start Date")
            lblEndDate.Text = SmartProjectGetTranslatedMessage(oNlsUtil, "PAGEPROJECTBASICINFO.LBLENDDATE", "End Date")
            lblRemark.Text = SmartProjectGetTranslatedMessage(oNlsUtil, "PAGEPROJECTBASICINFO.LBLREMARK", "Remark")

            SmSession = SessionUtility.SmSession

            ' Concatenating with an empty string turns a missing coid into "" so Trim is not
            ' called on Nothing.
            Dim coid As String = ("" & Request.QueryString("coid")).Trim()
            ' VB string equality treats Nothing as an empty string, so both a missing MODE and
            ' "MODE=" with no value give read-only mode.
            If Request.QueryString("MODE") = Nothing Then
                strModePage = "ReadOnly"
            Else
                strModePage = ""
            End If

            ' Without a coid the captions are still translated, but no record is loaded and the
            ' fields stay editable.
            If coid = "" Then
                Exit Sub
            End If

            ' coid is expected as "class,object"; for example "120,4567" gives cid 120 and oid
            ' 4567. A coid without a comma raises an index error, which the Catch below reports.
            cid = coid.Split(","c)(0)
            oid = coid.Split(","c)(1)

            ' The project number row is always hidden, although its text box is still filled from
            ' the query.
            lblProjectNo.Visible = False
            txtProjectNo.Visible = False

            strSql = ""
            ' The retrieved object is used only to decide which images show and for the permission
            ' check; the displayed values come from the SQL query below.
            oObjD = SmSession.ObjectStore.RetrieveObject(cid, oid)

            ' When no object is found, the four action images are hidden, but execution continues
            ' to the permission check with Nothing.
            If oObjD Is Nothing Then
                iMembers.Visible = False
                iWBSCopy.Visible = False
                iDocCopy.Visible = False
                iProjectCopy.Visible = False
            End If

            ' Level 2 is required. On failure a script alerts the translated message and closes
            ' the window, and the method returns before any query runs.
            If Not CheckAuthorization(SmSession, oObjD, 2) Then
                TmpMsg = SmartProjectGetTranslatedMessage(oNlsUtil, "AUTHORIZATION.ALERTMSG", "You do not have permission. Contact system administrator.")
                Page.Response.Write("<script language='javascript'>alert('" & TmpMsg & "');window.close();</script>")
                Exit Sub
            End If

            'Get Data
            With SmSession

                ' Both table names are looked up by class name; GetRealName maps the logical key
                ' PRJ_LEAF_CLASS to the actual class name.
                oClassId = .MetaInfo.SmClassByName("Projects").TableName
                oViewClassId = .MetaInfo.SmClassByName(GetRealName(SmSession, "PRJ_LEAF_CLASS")).TableName

                oSRL = .ObjectStore.NewSimpleQuery

                ' Both branches select the same aliased columns. SQL Server uses LEFT OUTER JOIN
                ' and Oracle uses the (+) syntax, so a project with no row in the second table is
                ' still returned, with empty dates. For any other database type strSql stays
                ' empty.
                If .Database.DatabaseType = DatabaseTypeEnum.SmDbTypeMSSQLServer Then
                    strSql = "SELECT p." & GetRealName(SmSession, "PRJ_ID") & " prj_id, "
                    strSql &= "p." & GetRealName(SmSession, "PRJ_CODE") & " prj_code, "
                    strSql &= "p." & GetRealName(SmSession, "PRJ_NAME") & " prj_name, "
                    strSql &= "p.OBJECT_ID, p.CLASS_ID, p.CN_COMMENT, "
                    strSql &= "pu." & GetRealName(SmSession, "PRJ_START") & " prj_start, "
                    strSql &= "pu." & GetRealName(SmSession, "PRJ_END") & " prj_end "
                    strSql += "FROM " & oClassId & " p LEFT OUTER JOIN " & oViewClassId & " pu ON p.OBJECT_ID = pu.OBJECT_ID "
                    ' cid and oid are numeric after conversion, so only digits are concatenated
                    ' into the WHERE clause.
                    strSql += "WHERE p.CLASS_ID = " & cid & " AND p.OBJECT_ID = " & oid
                ElseIf .Database.DatabaseType = DatabaseTypeEnum.SmDbTypeOracle Then
                    strSql = "SELECT p." & GetRealName(SmSession, "PRJ_ID") & " prj_id, "
                    strSql &= "p." & GetRealName(SmSession, "PRJ_CODE") & " prj_code, "
                    strSql &= "p." & GetRealName(SmSession, "PRJ_NAME") & " prj_name, "
                    strSql &= "p.OBJECT_ID, p.CLASS_ID, p.CN_COMMENT, "
                    strSql &= "pu." & GetRealName(SmSession, "PRJ_START") & " prj_start, "
                    strSql &= "pu." & GetRealName(SmSession, "PRJ_END") & " prj_end "
                    strSql += "FROM " & oClassId & " p, " & oViewClassId & " pu "
                    strSql += "WHERE p.CLASS_ID = " & cid & " AND p.OBJECT_ID = " & oid & " AND p.OBJECT_ID = pu.OBJECT_ID(+)"
                End If

                oSRL.SelectStatement = strSql
                oSRL.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct

                oSRL.Run()

                ' Only the first row is read; the aliases set in the SELECT are the names used
                ' here.
                If oSRL.QueryResult.RecordCount > 0 Then
                    txtProjectID.Value = oSRL.QueryResult.ValueAsString("prj_id", 0)
                    txtProjectNo.Value = oSRL.QueryResult.ValueAsString("prj_code", 0)
                    txtProjectName.Value = oSRL.QueryResult.ValueAsString("prj_name", 0)
                    txtStartDate.Value = oSRL.QueryResult.ValueAsString("prj_start", 0)
                    txtEndDate.Value = oSRL.QueryResult.ValueAsString("prj_end", 0)
                    txtRemark.Value = oSRL.QueryResult.ValueAsString("CN_COMMENT", 0)
                End If
                ' The result is cleared once its values have been copied into the fields.
                oSRL.QueryResult.Clear()
                oSRL = Nothing

            End With  'SmSession

            ' The readonly attribute is rendered into the HTML, so it stops editing in the browser
            ' only.
            If strModePage = "ReadOnly" Then
                txtProjectID.Attributes.Add("readonly", "readonly")
                txtProjectNo.Attributes.Add("readonly", "readonly")
                txtProjectName.Attributes.Add("readonly", "readonly")
                txtStartDate.Attributes.Add("readonly", "readonly")
                txtEndDate.Attributes.Add("readonly", "readonly")
                txtRemark.Attributes.Add("readonly", "readonly")
            End If

        Catch ex As Exception
            ' Any failure, such as a malformed coid or a query error, is shown to the user instead
            ' of ending the request with an error page.
            SmShowAlert(Page, ex, False)
        End Try
    End Sub

End Class
