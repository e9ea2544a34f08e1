' Lets a user find people in the SmarTeam user table and pick one, in a mode taken from the
' AddMode query-string value. On every request Page_Load checks the license, fills translated
' labels and builds an empty dtUser table bound to the rptUser repeater. On the first request
' only, it fills the role and division lists, or in the fixed modes lists every member of one
' group straight away. On a postback btnFind_Click runs after Page_Load, reuses the session and
' the fresh dtUser it prepared, builds a SQL filter from the search controls and rebinds the
' repeater with the matching rows. Errors in either handler are shown as an alert instead of
' failing the page.
Imports System.Text
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.Foundation.Specialized
Imports SmarTeam.Std.SystemConfiguration
Public Class UserSearch
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' SmarTeam session taken from SessionUtility in Page_Load. btnFind_Click uses it without
    ''' fetching it again, so it depends on Page_Load having run earlier in the same request.
    ''' </summary>
    Protected SmSession As ISmSession
    Protected WithEvents cboAndOr As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboDivision As System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' Page mode. 1 or 4 lists the Project Manager group, and 2 or 5 lists the Project Leader
    ''' group. 6 or 7 enables the free search, and mode 6 is also the default when AddMode is
    ''' absent.
    ''' </summary>
    Protected AddMode As Integer
    Protected WithEvents btnFind As System.Web.UI.WebControls.ImageButton
    Protected WithEvents btnOk As System.Web.UI.WebControls.ImageButton
    Protected WithEvents hidAddMode As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents lblPageSubject As System.Web.UI.WebControls.Label
    Protected WithEvents lblPageNav As System.Web.UI.WebControls.Label
    Protected WithEvents lblRole As System.Web.UI.WebControls.Label
    Protected WithEvents lblName As System.Web.UI.WebControls.Label
    Protected WithEvents lblLogonID As System.Web.UI.WebControls.Label
    Protected WithEvents txtSearchID As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblSearchResult As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Result table behind rptUser, rebuilt empty on every request. Both fill loops write its
    ''' columns by position, so the column order must match the indexes used there.
    ''' </summary>
    Protected dtUser As DataTable
    Protected WithEvents txtSearchName As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblSkill As System.Web.UI.WebControls.Label
    Protected WithEvents txtSearchSkill As System.Web.UI.WebControls.TextBox
    Protected WithEvents lblDivision As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Translated "no user selected" text, kept in a protected field so the page's markup can reach
    ''' it.
    ''' </summary>
    Protected sAlertMsg As String
    Protected WithEvents rptUser As System.Web.UI.WebControls.Repeater
    Protected WithEvents cboRole As System.Web.UI.WebControls.DropDownList

    Private designerPlaceholderDeclaration As System.Object


    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This call is required by the ASP.NET Web Form Designer.
        InitializeComponent()
    End Sub

#Region " Web Form Designer Generated Code "

    'This call is required by the ASP.NET Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
   
#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Try
            ' These headers ask browsers and proxies not to cache the page, so each visit reruns
            ' the license check and the queries.
            Response.AddHeader("Cache-Control", "no-cache")
            Response.AddHeader("Expires", "-1")
            Response.AddHeader("Pragma", "no-cache")

            Dim requestdic As System.Collections.Specialized.NameValueCollection = Request.QueryString
            ' A missing or empty AddMode falls back to mode 6. A non-numeric value makes CInt
            ' throw, and the Catch below turns that into an alert.
            If requestdic.Get("AddMode") = "" Then
                Me.AddMode = 6
            Else
                Me.AddMode = CInt(requestdic.Get("AddMode"))
            End If

            Dim strNbPage As String = requestdic.Get("nb")


           
            Dim nls As NlsUtility = New NlsUtility

            Dim licenseProblems As String
            SmSession = SessionUtility.SmSession
            ' The check returns the marker "iTiSoK" when the license is fine. Any other text
            ' describes the problem and is appended to the thrown message.
            licenseProblems = LicenseModule.IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)
            If licenseProblems <> "iTiSoK" Then
                Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(nls, "LBLLICENSE", "It is faild to get license.") & " : " & licenseProblems)
            End If
            Me.lblPageSubject.Text = MyPMSModule.SmartProjectGetTranslatedMessage(nls, "PAGEUSERSEARCH.PAGESUBJECT", "User Search")
            Me.lblPageNav.Text = MyPMSModule.SmartProjectGetTranslatedMessage(nls, "PAGEUSERSEARCH.PAGESUBJECT", "User Search")

            If strNbPage <> "" Then
                ' The nb value is HTML-encoded before it becomes a breadcrumb prefix. For example,
                ' nb=Projects gives "Projects>User Search".
                Me.lblPageNav.Text = Server.HtmlEncode(strNbPage) & ">" & Me.lblPageNav.Text
            End If

            Me.lblRole.Text = MyPMSModule.SmartProjectGetTranslatedMessage(nls, "PAGEUSERSEARCH.LBLROLE", "Role :")
            Me.lblDivision.Text = MyPMSModule.SmartProjectGetTranslatedMessage(nls, "PAGEUSERSEARCH.LBLDIVISION", "Division :")
            Me.lblLogonID.Text = MyPMSModule.SmartProjectGetTranslatedMessage(nls, "PAGEUSERSEARCH.LBLLOGONID", "Logon ID :")
            Me.lblName.Text = MyPMSModule.SmartProjectGetTranslatedMessage(nls, "PAGEUSERSEARCH.LBLNAME", "Name :")
            Me.lblSkill.Text = MyPMSModule.SmartProjectGetTranslatedMessage(nls, "PAGEUSERSEARCH.LBLSKILL", "Skill :")
            Me.lblSearchResult.Text = MyPMSModule.SmartProjectGetTranslatedMessage(nls, "PAGEUSERSEARCH.LBLSEARCHRESULT", "Search Result :")
            Me.sAlertMsg = MyPMSModule.SmartProjectGetTranslatedMessage(nls, "PAGEUSERSEARCH.ALERTMSG", "No user is selected.")

            Dim sbScript As StringBuilder = New StringBuilder
            ' Builds a startup script that replaces the text of the six table header cells with
            ' translated captions, but only if lblTblHead1 exists in the rendered page. It is
            ' registered under the key "SmScript".
            sbScript = sbScript.Append("<script language='javascript'>")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("if (getRef('lblTblHead1')) {")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblTblHead1').innerText='" & MyPMSModule.SmartProjectGetTranslatedMessage(nls, "PAGEUSERSEARCH.LBLTABLEHEAD1", "Logon ID") & "';")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblTblHead2').innerText='" & MyPMSModule.SmartProjectGetTranslatedMessage(nls, "PAGEUSERSEARCH.LBLTABLEHEAD2", "Name") & "';")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblTblHead3').innerText='" & MyPMSModule.SmartProjectGetTranslatedMessage(nls, "PAGEUSERSEARCH.LBLTABLEHEAD3", "Title") & "';")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblTblHead4').innerText='" & MyPMSModule.SmartProjectGetTranslatedMessage(nls, "PAGEUSERSEARCH.LBLTABLEHEAD4", "Division") & "';")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblTblHead5').innerText='" & MyPMSModule.SmartProjectGetTranslatedMessage(nls, "PAGEUSERSEARCH.LBLTABLEHEAD5", "Skill Group") & "';")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblTblHead6').innerText='" & MyPMSModule.SmartProjectGetTranslatedMessage(nls, "PAGEUSERSEARCH.LBLTABLEHEAD6", "Skill") & "';")
            sbScript = sbScript.Append("}")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("</script>")
            Page.ClientScript.RegisterStartupScript(Me.GetType(), "SmScript", sbScript.ToString)

            SmSession = SessionUtility.SmSession
            ' The mode is copied to a hidden field and passed to the client handler fnAddUser, so
            ' client script sees the same mode the server used.
            Me.hidAddMode.Value = CStr(AddMode)
            Me.btnOk.Attributes.Add("onclick", "return fnAddUser(" & AddMode & ")")
            ' Pressing Enter in the name box posts back as a click on btnFind. Returning false
            ' stops the browser from submitting the form by its default route.
            Me.txtSearchName.Attributes.Add("onkeypress", "if (event.keyCode == 13) {" & Page.ClientScript.GetPostBackEventReference(Me.btnFind, ".") & "; return false;}")

            ' Both fill loops set columns 0 to 6 by position, in the order they are added here.
            dtUser = New DataTable("tblUser")
            dtUser.Columns.Add(New DataColumn("OBJECT_ID", GetType(String)))
            dtUser.Columns.Add(New DataColumn("LOGIN", GetType(String)))
            dtUser.Columns.Add(New DataColumn("USER_NAME", GetType(String)))
            dtUser.Columns.Add(New DataColumn("USER_TITLE", GetType(String)))
            dtUser.Columns.Add(New DataColumn("USER_DIVISION", GetType(String)))
            dtUser.Columns.Add(New DataColumn("CN_SKILL_CATEGORY1", GetType(String)))
            dtUser.Columns.Add(New DataColumn("CN_SKILL_CATEGORY2", GetType(String)))
            dtUser.Columns.Add("TASKNUM", GetType(Int32))

            ' Bound on every request. On a postback the table is still empty at this point, and
            ' btnFind_Click adds rows and binds again.
            rptUser.DataSource = dtUser


            ' List items and the enabled state of controls are set only on the first request.
            ' Later postbacks depend on the controls keeping them between requests.
            If IsPostBack = False Then

                Dim SQL As String = ""
                Dim oQuery As ISmSimpleQuery
                ' One query object serves both the role-list query and the user or division query
                ' that follows it.
                oQuery = SmSession.ObjectStore.NewSimpleQuery
                oQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct

                ' Fixed modes get a single role entry. Search modes get "All" followed by every
                ' auth group whose name also appears as a description in TN_USER_PMS_ROLE, in
                ' query order.
                Select Case AddMode
                    Case 1, 4  'Add PM
                        cboRole.Items.Add("Project Manager(PM)")
                    Case 2, 5  'Add PL
                        cboRole.Items.Add("Project Leader(PL)")
                    Case 6, 7  'Add PM_PL
                        Me.cboRole.Items.Clear()
                        Me.cboRole.Items.Add("All")

                        SQL = "select a.group_name from auth_groups a, TN_USER_PMS_ROLE b"
                        SQL = SQL & " where a.group_name = b.description"
                        oQuery.SelectStatement = SQL
                        oQuery.Run()

                        For i As Integer = 0 To oQuery.QueryResult.RecordCount - 1
                            Me.cboRole.Items.Add(oQuery.QueryResult.Value("GROUP_NAME", i))
                        Next
                End Select

                ' Both lists start at their first entry, which for the role list in modes 6 and 7
                ' is "All".
                Me.cboAndOr.SelectedIndex = 0
                Me.cboRole.SelectedIndex = 0

                Select Case AddMode
                    
                    ' Fixed modes load every member of the one group at once and disable the
                    ' search controls, including btnFind.
                    Case 1, 2, 4, 5

                        SQL = "select object_id, login, first_name, last_name, user_title, user_division,"
                        SQL = SQL & " CN_SKILL_CATEGORY1, CN_SKILL_CATEGORY2 from users"

                        ' The subquery picks users linked through user_group to the auth group
                        ' named 'Project Manager' for modes 1 and 4, or 'Project Leader' for modes
                        ' 2 and 5. Results are ordered by last name, then first name.
                        SQL = SQL & " where object_id in ( select a.usr_object_id from user_group a, auth_groups b"
                        If AddMode = 1 Or AddMode = 4 Then
                            SQL = SQL & " where b.group_name = 'Project Manager'"
                        Else
                            SQL = SQL & " where b.group_name = 'Project Leader'"
                        End If
                        SQL = SQL & " and b.object_id = a.grp_object_id) order by last_name, first_name"
                        oQuery.SelectStatement = SQL
                        oQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
                        oQuery.Run()
                        Dim length As Integer = oQuery.QueryResult.RecordCount
                        If length > 0 Then
                            Dim currentLine As DataRow

                            For i As Integer = 0 To length - 1
                                currentLine = Me.dtUser.NewRow
                                currentLine(0) = oQuery.QueryResult.ValueAsString("OBJECT_ID", i)
                                currentLine(1) = oQuery.QueryResult.ValueAsString("LOGIN", i)
                                ' The display name is the last name, a space, then the first name.
                                ' For example, LAST_NAME Park and FIRST_NAME Jo give "Park Jo".
                                currentLine(2) = (oQuery.QueryResult.ValueAsString("LAST_NAME", i) + " " + oQuery.QueryResult.ValueAsString("FIRST_NAME", i))
                                currentLine(3) = (oQuery.QueryResult.ValueAsString("USER_TITLE", i))
                                currentLine(4) = (oQuery.QueryResult.ValueAsString("USER_DIVISION", i))
                                currentLine(5) = (oQuery.QueryResult.ValueAsString("CN_SKILL_CATEGORY1", i))
                                currentLine(6) = (oQuery.QueryResult.ValueAsString("CN_SKILL_CATEGORY2", i))
                                Me.dtUser.Rows.Add(currentLine)
                            Next
                        End If

                        Me.cboDivision.Enabled = False
                        Me.cboAndOr.Enabled = False
                        Me.txtSearchID.Enabled = False
                        Me.txtSearchName.Enabled = False
                        Me.btnFind.Enabled = False
                        Me.cboRole.Enabled = False

                    ' Search modes fill the division list from the user table and enable the
                    ' search controls.
                    Case 6, 7
                        Me.cboDivision.Items.Clear()
                        Me.txtSearchID.Text = ""
                        Me.txtSearchName.Text = ""

                        ' Each database dialect lists the distinct divisions and reports some of
                        ' them as the single entry 'Others'. btnFind_Click turns 'Others' back
                        ' into a null-or-blank test. "order by 1" sorts by that one column.
                        If SmSession.Database.DatabaseType = SmarTeam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.SmDbTypeMSSQLServer Then
                            SQL = "select distinct ( case len(rtrim(user_division)) when 0 then 'Others'"
                            SQL = SQL & " else user_division end) as user_division from users order by 1"
                        ElseIf SmSession.Database.DatabaseType = SmarTeam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.SmDbTypeOracle Then
                            SQL = "select distinct (decode(length(user_division),1,'Others',user_division))"
                            SQL = SQL & " as user_division from users order by 1"
                        End If

                        oQuery.SelectStatement = SQL
                        oQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
                        oQuery.Run()

                        Dim length As Integer = oQuery.QueryResult.RecordCount

                        If length > 0 Then
                            For i As Integer = 0 To length - 1
                                Me.cboDivision.Items.Add(oQuery.QueryResult.Value("USER_DIVISION", i))
                            Next
                        End If

                        ' "All" is added last and selected, so by default a search does not filter
                        ' on division.
                        Me.cboDivision.Items.Add("All")
                        Me.cboDivision.SelectedIndex = Me.cboDivision.Items.Count - 1

                        Me.cboDivision.Enabled = True
                        Me.cboAndOr.Enabled = True
                        Me.txtSearchID.Enabled = True
                        Me.txtSearchName.Enabled = True
                        Me.btnFind.Enabled = True


                End Select

            End If

            ' The table is empty on postbacks and on first loads in search modes, and holds the
            ' group members in fixed modes.
            Me.rptUser.DataBind()

        Catch ex As Exception
            ' Any failure above, including the license exception, is reported through SmShowAlert.
            ' The setup steps after the failing one are skipped.
            MyPMSModule.SmShowAlert(Me.Page, ex, False)
        End Try


    End Sub

    ''' <summary>
    ''' Builds one SELECT from the role, And/Or, division and text controls, runs it, and appends
    ''' each returned row to the dtUser created by Page_Load.
    ''' </summary>
    Private Sub btnFind_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnFind.Click
        Try

            'not PM or PL
            Dim sSQL As String = ""
            Dim userTable As String

            userTable = "users"

            Dim oQuery As ISmSimpleQuery
            oQuery = SmSession.ObjectStore.NewSimpleQuery


            ' Every role branch below opens "where (object_id in (" but closes only the inner
            ' parenthesis, leaving the outer one open for the division clause.
            sSQL = "select object_id, login, first_name, last_name, user_title, user_division, CN_SKILL_CATEGORY1, CN_SKILL_CATEGORY2 from " & userTable
            Dim divisionText As String = Trim(Me.cboDivision.SelectedValue)

            ' Role "All" matches users in any group listed in TN_USER_PMS_ROLE. So does choosing
            ' Or with division "All", in which case the selected role is not used.
            If Me.cboRole.SelectedValue = "All" Then
                sSQL = sSQL & " where (object_id in (select distinct(a.object_id) as object_id"
                sSQL = sSQL & " from users a, user_group b, (select c.object_id from auth_groups c, "
                sSQL = sSQL & " TN_USER_PMS_ROLE d where d.description = c.group_name) f"
                sSQL = sSQL & " Where a.object_id = b.usr_object_id"
                sSQL = sSQL & " and b.grp_object_id = f.object_id)"

            ElseIf Me.cboAndOr.SelectedValue = "Or" And divisionText = "All" Then
                sSQL = sSQL & " where (object_id in (select distinct(a.object_id) as object_id"
                sSQL = sSQL & " from users a, user_group b, (select c.object_id from auth_groups c, "
                sSQL = sSQL & " TN_USER_PMS_ROLE d where d.description = c.group_name) f"
                sSQL = sSQL & " Where a.object_id = b.usr_object_id"
                sSQL = sSQL & " and b.grp_object_id = f.object_id)"

            Else
                ' A single role is matched by exact group name, with quotes doubled. For example,
                ' O'Neil becomes O''Neil inside the literal.
                sSQL = sSQL & " where (object_id in (select distinct(a.object_id) as object_id"
                sSQL = sSQL & " from users a, user_group b, (select c.object_id from auth_groups c"
                sSQL = sSQL & " where c.group_name = '" & Me.cboRole.SelectedValue.Replace("'", "''") & "' ) f"
                sSQL = sSQL & " Where a.object_id = b.usr_object_id"
                sSQL = sSQL & " and b.grp_object_id = f.object_id)"
            End If

            ' The division clause goes after the closing parenthesis of the role subquery and is
            ' joined by And or Or, as chosen in cboAndOr. Both tests are enclosed in parentheses, so
            ' any later login, name or skill filter applies to them together: (role Or division)
            ' And login.
            Select Case divisionText
                Case "All"

                ' "Others" stands for divisions that are null or blank, so it becomes a
                ' null-or-empty test rather than a name comparison.
                Case "Others"
                    sSQL = sSQL & " " & If(Me.cboAndOr.SelectedValue = "Or", "Or", "And") & " (rtrim(user_division) is null or rtrim(user_division) = '')"
                Case Else
                    ' The selected division, already trimmed, is compared to the right-trimmed
                    ' column. For example, And with Sales appends " And rtrim(user_division) =
                    ' 'Sales'".
                    sSQL = sSQL & " " & If(Me.cboAndOr.SelectedValue = "Or", "Or", "And") & " rtrim(user_division) = '" & divisionText.Replace("'", "''") & "'"
            End Select
            ' With division "All" nothing was appended, so this parenthesis encloses the role
            ' subquery alone.
            sSQL = sSQL & ")"

            ' All three branches add the same filters: login contains the ID text, first or last
            ' name contains the name text, and CN_SKILL_CATEGORY2 contains the skill text. Each
            ' filter is skipped when its box is blank after trimming.
            Select Case divisionText
                Case "All"

                    If Trim(Me.txtSearchID.Text) <> "" Then
                        Dim str1 As String = Me.txtSearchID.Text
                        str1 = str1.Replace("'", "''")
                        ' For example, the ID text "ab" appends " and login like '%ab%'", which
                        ' matches any login containing ab.
                        sSQL = sSQL & " and login like '%" & Trim(str1) & "%'"
                    End If

                    If Trim(Me.txtSearchName.Text) <> "" Then
                        Dim str2 As String = Me.txtSearchName.Text
                        str2 = str2.Replace("'", "''")

                        ' The name text may match either column. The or is parenthesised so it
                        ' stays one condition under the surrounding and.
                        sSQL = sSQL & " and (FIRST_NAME like '%" & Trim(str2) & "%'"
                        sSQL = sSQL & " or LAST_NAME like '%" & Trim(str2) & "%')"
                    End If

                    If Trim(Me.txtSearchSkill.Text) <> "" Then
                        ' Only the second skill category column is searched.
                        sSQL = sSQL & " and CN_SKILL_CATEGORY2 like '%" & Trim(Me.txtSearchSkill.Text).Replace("'", "''") & "%'"
                    End If

                Case "Others"
                    If Trim(Me.txtSearchID.Text) <> "" Then
                        Dim str1 As String = Me.txtSearchID.Text
                        str1 = str1.Replace("'", "''")

                        sSQL = sSQL & " and login like '%" & Trim(str1) & "%'"
                    End If

                    If Trim(Me.txtSearchName.Text) <> "" Then
                        Dim str2 As String = Me.txtSearchName.Text
                        str2 = str2.Replace("'", "''")

                        sSQL = sSQL & " and (FIRST_NAME like '%" & Trim(str2) & "%'"
                        sSQL = sSQL & " or LAST_NAME like '%" & Trim(str2) & "%')"
                    End If

                    If Trim(Me.txtSearchSkill.Text) <> "" Then
                        sSQL = sSQL & " and CN_SKILL_CATEGORY2 like '%" & Trim(Me.txtSearchSkill.Text).Replace("'", "''") & "%'"
                    End If

                Case Else
                    If Trim(Me.txtSearchID.Text) <> "" Then
                        Dim str1 As String = Me.txtSearchID.Text
                        str1 = str1.Replace("'", "''")

                        sSQL = sSQL & " and login like '%" & Trim(str1) & "%'"
                    End If

                    If Trim(Me.txtSearchName.Text) <> "" Then
                        Dim str2 As String = Me.txtSearchName.Text
                        str2 = str2.Replace("'", "''")

                        sSQL = sSQL & " and (FIRST_NAME like '%" & Trim(str2) & "%'"
                        sSQL = sSQL & " or LAST_NAME like '%" & Trim(str2) & "%')"
                    End If

                    If Trim(Me.txtSearchSkill.Text) <> "" Then
                        sSQL = sSQL & " and CN_SKILL_CATEGORY2 like '%" & Trim(Me.txtSearchSkill.Text).Replace("'", "''") & "%'"
                    End If
            End Select


            ' The run mode is set here because this query object is new and was created in this
            ' handler.
            oQuery.SelectStatement = sSQL
            oQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
            oQuery.Run()

            ' No matches leave dtUser empty, so the repeater renders no rows.
            Dim length As Integer = oQuery.QueryResult.RecordCount

            If length > 0 Then
                Dim currentLine As DataRow

                For i As Integer = 0 To length - 1
                    currentLine = Me.dtUser.NewRow

                    ' These lines use the same positional mapping and "last first" name format as
                    ' the fixed-mode load in Page_Load.
                    currentLine(0) = oQuery.QueryResult.ValueAsString("OBJECT_ID", i)
                    currentLine(1) = oQuery.QueryResult.ValueAsString("LOGIN", i)
                    currentLine(2) = (oQuery.QueryResult.ValueAsString("LAST_NAME", i) + " " + oQuery.QueryResult.ValueAsString("FIRST_NAME", i))
                    currentLine(3) = (oQuery.QueryResult.ValueAsString("USER_TITLE", i))
                    currentLine(4) = (oQuery.QueryResult.ValueAsString("USER_DIVISION", i))
                    currentLine(5) = (oQuery.QueryResult.ValueAsString("CN_SKILL_CATEGORY1", i))
                    currentLine(6) = (oQuery.QueryResult.ValueAsString("CN_SKILL_CATEGORY2", i))

                    Me.dtUser.Rows.Add(currentLine)
                Next
            End If

            Me.rptUser.DataBind()
        Catch ex As Exception
            ' Query errors are shown as an alert, and the repeater keeps the empty binding made in
            ' Page_Load.
            MyPMSModule.SmShowAlert(Me.Page, ex, False)
        End Try
    End Sub

    Private Sub ImageButton1_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs)

    End Sub
End Class
