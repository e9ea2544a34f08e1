Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports SmarTeam.Std.Foundation
Imports System.Text

''' <summary>
''' Lets a user look up people to pick as project resources, filling the rptUser repeater from a
''' DataTable of user rows read through the object store session. Page_Load translates the labels,
''' checks the license and reads AddMode from the query string. On the first request it either lists
''' the fixed Project Manager or Project Leader group (modes 1 and 2) or fills the role and division
''' lists for a free search (mode 6). btnFind_Click builds a SELECT from the role, division, And/Or,
''' login and name inputs and binds the result. Both handlers share SmSession and dtUser, which
''' Page_Load sets up on every request before the click handler runs, and every exception goes to
''' SmShowAlert instead of escaping.
''' </summary>
Public Class UserSearchForResource
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Taken from SessionUtility in Page_Load on every request; btnFind_Click runs its queries
    ''' through it, so it depends on Page_Load having already run in the same request.
    ''' </summary>
    Protected SmSession As ISmSession
    ''' <summary>
    ''' Selects the page behaviour: 1 lists Project Manager group members, 2 lists Project Leader
    ''' group members, 6 (the default when the query string has no value) allows a free search.
    ''' </summary>
    Protected AddMode As Integer
    ''' <summary>
    ''' Rebuilt empty on every request, so results are never carried across postbacks; its column
    ''' order (0 to 6) is the order both handlers fill by index.
    ''' </summary>
    Protected dtUser As DataTable
    ''' <summary>
    ''' Translated "no user selected" message, reloaded on each Page_Load.
    ''' </summary>
    Protected sAlertMsg As String

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Runs on every request, postbacks included; only the block under Not IsPostBack fills the
    ''' lists and the initial results.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) _
    Handles MyBase.Load

        Try

            Dim MyNlsUtility As New NlsUtility()
            Me.lblPageSubject.Text = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEUSERSEARCH.PAGESUBJECT", "User Search")
            Me.lblPageNav.Text = "Smart Project>" & MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEUSERSEARCH.PAGESUBJECT", "User Search")
            Me.lblRole.Text = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEUSERSEARCH.LBLROLE", "Role :")
            Me.lblDivision.Text = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEUSERSEARCH.LBLDivision", "Division :")
            Me.lblLogonID.Text = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEUSERSEARCH.LBLLOGONID", "Login :")
            Me.lblName.Text = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEUSERSEARCH.LBLNAME", "Name :")
            Me.lblSearchResult.Text = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEUSERSEARCH.LBLSEARCHRESULT", "Search Result :")
            Me.sAlertMsg = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEUSERSEARCH.ALERTMSG", "No user is selected.")

            ' Must be set before the license check below, which reads the user login from it.
            SmSession = SessionUtility.SmSession

            ' Any return value other than the exact success token is turned into an exception, so
            ' the catch block shows the message plus that value and skips the rest of the page
            ' setup, including DataBind.
            Dim retStr As String = LicenseModule.IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)
            If retStr <> "iTiSoK" Then
                Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "LBLLICENSE", "It is faild to get license.") & " : " & retStr)
            End If

            ' Builds a startup script that sets the six result-table header captions to translated
            ' text in the browser; the check on lblTblHead1 skips all six assignments when that
            ' element is not on the page.
            Dim sbScriptBuffer As New StringBuilder()
            sbScriptBuffer = sbScriptBuffer.Append("<script language='javascript'>")
            sbScriptBuffer = sbScriptBuffer.Append(vbCr)
            sbScriptBuffer = sbScriptBuffer.Append("if (getRef('lblTblHead1')) {")
            sbScriptBuffer = sbScriptBuffer.Append(vbCr)
            sbScriptBuffer = sbScriptBuffer.Append("getRef('lblTblHead1').innerText='" & MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEUSERSEARCH.LBLTABLEHEAD1", "Logon ID") & "';")
            sbScriptBuffer = sbScriptBuffer.Append(vbCr)
            sbScriptBuffer = sbScriptBuffer.Append("getRef('lblTblHead2').innerText='" & MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEUSERSEARCH.LBLTABLEHEAD2", "Name") & "';")
            sbScriptBuffer = sbScriptBuffer.Append(vbCr)
            sbScriptBuffer = sbScriptBuffer.Append("getRef('lblTblHead3').innerText='" & MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEUSERSEARCH.LBLTABLEHEAD3", "Title") & "';")
            sbScriptBuffer = sbScriptBuffer.Append(vbCr)
            sbScriptBuffer = sbScriptBuffer.Append("getRef('lblTblHead4').innerText='" & MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEUSERSEARCH.LBLTABLEHEAD4", "Division") & "';")
            sbScriptBuffer = sbScriptBuffer.Append(vbCr)
            sbScriptBuffer = sbScriptBuffer.Append("getRef('lblTblHead5').innerText='" & MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEUSERSEARCH.LBLTABLEHEAD5", "Skill Group") & "';")
            sbScriptBuffer = sbScriptBuffer.Append(vbCr)
            sbScriptBuffer = sbScriptBuffer.Append("getRef('lblTblHead6').innerText='" & MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEUSERSEARCH.LBLTABLEHEAD6", "Skill") & "';")
            sbScriptBuffer = sbScriptBuffer.Append("}")
            sbScriptBuffer = sbScriptBuffer.Append(vbCr)
            sbScriptBuffer = sbScriptBuffer.Append("</script>")
            Page.ClientScript.RegisterStartupScript(Me.GetType(), "SmScript", sbScriptBuffer.ToString)

            Dim parameters As System.Collections.Specialized.NameValueCollection
            parameters = Request.QueryString
            ' A missing or empty AddMode gives 6; a non-numeric value makes CInt throw, which ends
            ' up in the catch block.
            If parameters.Get("AddMode") = "" Then
                Me.AddMode = 6
            Else
                Me.AddMode = CInt(parameters.Get("AddMode"))
            End If
            ' Copies the mode into a hidden field so it travels to the client.
            hidAddMode.Value = CStr(Me.AddMode)

            ' Pressing Enter (key code 13) in the name box fires the same postback as btnFind, and
            ' return false stops the browser's own form submit; only the name box gets this
            ' handler.
            Me.txtSearchName.Attributes.Add("onkeypress", "if (event.keyCode == 13) {" & Page.ClientScript.GetPostBackEventReference(btnFind, ".") & "; return false;}")

            ' Columns match the row.Item indexes used in both handlers: 0 id, 1 login, 2 display
            ' name, 3 title, 4 division, 5 and 6 skill categories.
            dtUser = New DataTable("tblUser")
            dtUser.Columns.Add(New DataColumn("OBJECT_ID", GetType(System.String)))
            dtUser.Columns.Add(New DataColumn("LOGIN", GetType(System.String)))
            dtUser.Columns.Add(New DataColumn("USER_NAME", GetType(System.String)))
            dtUser.Columns.Add(New DataColumn("USER_TITLE", GetType(System.String)))
            dtUser.Columns.Add(New DataColumn("USER_DIVISION", GetType(System.String)))
            dtUser.Columns.Add(New DataColumn("CN_SKILL_CATEGORY1", GetType(System.String)))
            dtUser.Columns.Add(New DataColumn("CN_SKILL_CATEGORY2", GetType(System.String)))
            ' Set on every request so the DataBind below, and the one in btnFind_Click, both bind
            ' this same table.
            Me.rptUser.DataSource = dtUser

            If Not IsPostBack Then

                Dim sSql As String
                Dim SimpleQuery As ISmSimpleQuery
                Dim RecordCnt As Integer
                Dim ix As Integer

                sSql = ""
                SimpleQuery = Me.SmSession.ObjectStore.NewSimpleQuery
                ' One query object is reused for the role and user or division queries below; each
                ' Run replaces QueryResult.
                SimpleQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
                Select Case Me.AddMode
                    Case 1
                        cboRole.Items.Add("Project Manager(PM)")
                    Case 2
                        cboRole.Items.Add("Project Leader(PL)")
                    ' Free-search mode: "All" goes first, followed by every auth group whose name
                    ' also appears as a description in TN_USER_PMS_ROLE.
                    Case 6
                        Me.cboRole.Items.Clear()
                        Me.cboRole.Items.Add("All")

                        'first, auth group
                        sSql = "select a.group_name from auth_groups a, TN_USER_PMS_ROLE b"
                        sSql = sSql & " where a.group_name = b.description"
                        SimpleQuery.SelectStatement = sSql
                        SimpleQuery.Run()

                        For ix = 0 To SimpleQuery.QueryResult.RecordCount - 1
                            cboRole.Items.Add(SimpleQuery.QueryResult.Value("GROUP_NAME", ix))

                        Next
                End Select
                ' Selects the first entry of each list; in modes 1 and 2 that is the single role
                ' name added above.
                cboAndOr.SelectedIndex = 0
                cboRole.SelectedIndex = 0
                Select Case Me.AddMode
                    ' Lists only members of the one fixed group, ordered by last then first name,
                    ' and then disables every search control, so this list is all the page offers
                    ' in these modes.
                    Case 1, 2
                        sSql = "select object_id, login,  first_name, last_name, user_title, user_division,"
                        sSql = sSql & " CN_SKILL_CATEGORY1, CN_SKILL_CATEGORY2 from users"
                        sSql = sSql & " where object_id in ( select a.usr_object_id from user_group a, auth_groups b"
                        If Me.AddMode = 1 Then
                            sSql = sSql & " where b.group_name = 'Project Manager'"
                        Else
                            sSql = sSql & " where b.group_name = 'Project Leader'"
                        End If
                        sSql = sSql & " and b.object_id = a.grp_object_id) order by last_name, first_name"

                        SimpleQuery.SelectStatement = sSql
                        SimpleQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
                        SimpleQuery.Run()
                        RecordCnt = SimpleQuery.QueryResult.RecordCount
                        Dim row As DataRow
                        If RecordCnt > 0 Then
                            For ix = 0 To RecordCnt - 1
                                row = Me.dtUser.NewRow
                                row.Item(0) = SimpleQuery.QueryResult.ValueAsString("OBJECT_ID", ix)
                                row.Item(1) = SimpleQuery.QueryResult.ValueAsString("LOGIN", ix)
                                ' Display name is last name, a space, then first name; for example
                                ' last name "Kim" and first name "Lee" give "Kim Lee".
                                row.Item(2) = SimpleQuery.QueryResult.ValueAsString("LAST_NAME", ix) & " " & SimpleQuery.QueryResult.ValueAsString("FIRST_NAME", ix)
                                row.Item(3) = SimpleQuery.QueryResult.ValueAsString("USER_TITLE", ix)
                                row.Item(4) = SimpleQuery.QueryResult.ValueAsString("USER_DIVISION", ix)
                                row.Item(5) = SimpleQuery.QueryResult.ValueAsString("CN_SKILL_CATEGORY1", ix)
                                row.Item(6) = SimpleQuery.QueryResult.ValueAsString("CN_SKILL_CATEGORY2", ix)
                                Me.dtUser.Rows.Add(row)
                            Next
                        End If
                        cboDivision.Enabled = False
                        cboAndOr.Enabled = False
                        txtSearchName.Enabled = False
                        btnFind.Enabled = False
                        cboRole.Enabled = False
                    ' Free-search mode starts with no results and fills the division list from the
                    ' distinct divisions in users.
                    Case 6
                        cboDivision.Items.Clear()
                        txtSearchName.Text = ""
                        ' The query depends on the database type. On SQL Server a division that is
                        ' blank after right-trimming becomes 'Others'. On Oracle, decode turns a
                        ' division of length 1 into 'Others'.
                        If Me.SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeMSSQLServer Then
                            sSql = "select distinct ( case len(rtrim(user_division)) when 0 then 'Others'"
                            sSql = sSql & " else user_division end) as user_division from users order by 1"
                        ElseIf Me.SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeOracle Then
                            sSql = "select distinct (decode(length(user_division),1,'Others',user_division))"
                            sSql = sSql & " as user_division from users order by 1"
                        End If
                        SimpleQuery.SelectStatement = sSql
                        SimpleQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
                        SimpleQuery.Run()
                        RecordCnt = SimpleQuery.QueryResult.RecordCount
                        If RecordCnt > 0 Then
                            For ix = 0 To RecordCnt - 1
                                Me.cboDivision.Items.Add(SimpleQuery.QueryResult.Value("USER_DIVISION", ix))
                            Next
                        End If
                        ' "All" is appended after the database divisions and selected as the
                        ' default, index Count - 1; with three divisions it lands at index 3.
                        Me.cboDivision.Items.Add("All")
                        Me.cboDivision.SelectedIndex = Me.cboDivision.Items.Count() - 1
                        Me.cboDivision.Enabled = True
                        Me.cboAndOr.Enabled = True
                        Me.txtSearchName.Enabled = True
                        Me.btnFind.Enabled = True
                End Select

            End If
            ' On a postback this binds the still-empty table; btnFind_Click then fills it and
            ' binds again.
            Me.rptUser.DataBind()


        Catch ex As Exception
            MyPMSModule.SmShowAlert(Page, ex, False)
        End Try

    End Sub

    '############################################################################################
    '# NAME: btnFind_Click
    '# INPUT:  Null
    '# OUT:    Null
    '###########################################################################################
    Private Sub btnFind_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnFind.Click

        ' Page_Load has already run for this postback, so SmSession is set and dtUser is an empty
        ' table with the seven columns.
        Try
            Dim row As DataRow
            Dim RecordCnt As Integer
            Dim SimpleQuery As ISmSimpleQuery

            Dim sSql As String = ""
            Dim tmpDivision As String
            Dim user As String = "users"
            Dim sLoginID As String
            Dim sSearchName As String
            Dim ix As Integer

            SimpleQuery = Me.SmSession.ObjectStore.NewSimpleQuery

            sSql = "select object_id, login, first_name, last_name, user_title, user_division, CN_SKILL_CATEGORY1, CN_SKILL_CATEGORY2 from " & user
            tmpDivision = Trim(cboDivision.SelectedValue)

            'for role
            Select Case cboRole.SelectedValue
                Case "All"
                    sSql = sSql & " where (object_id in (select distinct(a.object_id) as object_id"
                    sSql = sSql & " from users a, user_group b, (select c.object_id from auth_groups c, "
                    sSql = sSql & " TN_USER_PMS_ROLE d where d.description = c.group_name) f"
                    sSql = sSql & " Where a.object_id = b.usr_object_id"
                    sSql = sSql & " and b.grp_object_id = f.object_id)"
                Case Else
                    ' With "Or" and division "All", a specific role is widened to users in any
                    ' group listed in TN_USER_PMS_ROLE, the same filter as role "All".
                    If Me.cboAndOr.SelectedValue = "Or" And tmpDivision = "All" Then
                        sSql = sSql & " where (object_id in (select distinct(a.object_id) as object_id"
                        sSql = sSql & " from users a, user_group b, (select c.object_id from auth_groups c, "
                        sSql = sSql & " TN_USER_PMS_ROLE d where d.description = c.group_name) f"
                        sSql = sSql & " Where a.object_id = b.usr_object_id"
                        sSql = sSql & " and b.grp_object_id = f.object_id)"
                    Else
                        sSql = sSql & " where (object_id in (select distinct(a.object_id) as object_id"
                        sSql = sSql & " from users a, user_group b, (select c.object_id from auth_groups c"
                        ' Single quotes in the role name are doubled so the value stays inside the
                        ' SQL string literal.
                        sSql = sSql & " where c.group_name = '" & cboRole.SelectedValue.Replace("'", "''") & "' ) f"
                        sSql = sSql & " Where a.object_id = b.usr_object_id"
                        sSql = sSql & " and b.grp_object_id = f.object_id)"
                    End If
            End Select

            'for division
            Select Case tmpDivision
                Case "All"
                Case "Others"
                    ' "Others" matches users whose division is null or empty after right-trimming.
                    sSql = sSql & " " & Me.cboAndOr.SelectedValue & " (rtrim(user_division) is null or rtrim(user_division) = '')"
                Case Else
                    sSql = sSql & " " & Me.cboAndOr.SelectedValue & " rtrim(user_division) = '" & tmpDivision.Replace("'", "''") & "'"
            End Select
            ' Closes the "where (" opened by the role clause, so the login and name filters below
            ' are always ANDed onto the whole role/division condition.
            sSql = sSql & ")"

            Select Case tmpDivision
                Case "All"
                    ' A blank login box or "*" adds no login filter. Otherwise the text, with
                    ' quotes doubled, is matched anywhere in the login: "o'b" gives login like
                    ' '%o''b%'. The box is given the escaped text only while the clause is built
                    ' and is then restored, so the user sees what they typed.
                    If (Trim(Me.txtSearchID.Text) <> "") And (Trim(Me.txtSearchID.Text) <> "*") Then
                        sLoginID = ""
                        sLoginID = Me.txtSearchID.Text
                        Dim tmpStr As String = txtSearchID.Text
                        tmpStr = tmpStr.Replace("'", "''")
                        txtSearchID.Text = tmpStr
                        sSql = sSql & " and login like '%" & Trim(txtSearchID.Text) & "%'"
                        Me.txtSearchID.Text = sLoginID
                    End If
                    ' The name filter matches the text anywhere in either the first or the last
                    ' name, and skips blank input or "*" in the same way as the login filter.
                    If (Trim(Me.txtSearchName.Text) <> "") And (Trim(Me.txtSearchName.Text) <> "*") Then
                        sSearchName = ""
                        sSearchName = Me.txtSearchName.Text
                        Dim tmpStr As String = txtSearchName.Text
                        tmpStr = tmpStr.Replace("'", "''")
                        txtSearchName.Text = tmpStr
                        sSql = sSql & " and (FIRST_NAME like '%" & Trim(Me.txtSearchName.Text) & "%'"
                        sSql = sSql & " or LAST_NAME like '%" & Trim(Me.txtSearchName.Text) & "%')"
                        Me.txtSearchName.Text = sSearchName
                    End If
                ' Same login and name filters as the "All" branch.
                Case "Others"
                    If (Trim(Me.txtSearchID.Text) <> "") And (Trim(Me.txtSearchID.Text) <> "*") Then
                        sLoginID = ""
                        sLoginID = Me.txtSearchID.Text
                        Dim tmpStr As String = txtSearchID.Text
                        tmpStr = tmpStr.Replace("'", "''")
                        txtSearchID.Text = tmpStr
                        sSql = sSql & " and login like '%" & Trim(txtSearchID.Text) & "%'"
                        Me.txtSearchID.Text = sLoginID
                    End If
                    If (Trim(Me.txtSearchName.Text) <> "") And (Trim(Me.txtSearchName.Text) <> "*") Then
                        sSearchName = ""
                        sSearchName = Me.txtSearchName.Text
                        Dim tmpStr As String = txtSearchName.Text
                        tmpStr = tmpStr.Replace("'", "''")
                        txtSearchName.Text = tmpStr
                        sSql = sSql & " and (FIRST_NAME like '%" & Trim(Me.txtSearchName.Text) & "%'"
                        sSql = sSql & " or LAST_NAME like '%" & Trim(Me.txtSearchName.Text) & "%')"
                        Me.txtSearchName.Text = sSearchName
                    End If
                ' Same login and name filters as the "All" branch.
                Case Else
                    If (Trim(Me.txtSearchID.Text) <> "") And (Trim(Me.txtSearchID.Text) <> "*") Then
                        sLoginID = ""
                        sLoginID = Me.txtSearchID.Text
                        Dim tmpStr As String = txtSearchID.Text
                        tmpStr = tmpStr.Replace("'", "''")
                        txtSearchID.Text = tmpStr
                        sSql = sSql & " and login like '%" & Trim(txtSearchID.Text) & "%'"
                        Me.txtSearchID.Text = sLoginID
                    End If
                    If (Trim(Me.txtSearchName.Text) <> "") And (Trim(Me.txtSearchName.Text) <> "*") Then
                        sSearchName = ""
                        sSearchName = Me.txtSearchName.Text
                        Dim tmpStr As String = txtSearchName.Text
                        tmpStr = tmpStr.Replace("'", "''")
                        txtSearchName.Text = tmpStr
                        sSql = sSql & " and (FIRST_NAME like '%" & Trim(Me.txtSearchName.Text) & "%'"
                        sSql = sSql & " or LAST_NAME like '%" & Trim(Me.txtSearchName.Text) & "%')"
                        Me.txtSearchName.Text = sSearchName
                    End If
            End Select

            SimpleQuery.SelectStatement = sSql
            SimpleQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
            SimpleQuery.Run()
            RecordCnt = SimpleQuery.QueryResult.RecordCount

            ' With no rows, a script is written into the response that shows the translated
            ' message and reloads the page without a query string, so the reloaded page starts in
            ' mode 6 with its defaults.
            If RecordCnt = 0 Then
                Dim noUser As String = MyPMSModule.SmartProjectGetTranslatedMessage(PMSModule.MyNlsUtility, "PAGEUSERSEARCHFORRESOURCE.NOUSER", "No Users found")
                Me.Page.Response.Write("<script language='javascript'>alert('" & noUser & "'); window.location.replace('usersearchforresource.aspx');</script>")
            End If

            ' Rows are copied in the same column order and name format as the mode 1 and 2 listing
            ' in Page_Load.
            If RecordCnt > 0 Then
                For ix = 0 To RecordCnt - 1
                    row = Me.dtUser.NewRow
                    row.Item(0) = SimpleQuery.QueryResult.ValueAsString("OBJECT_ID", ix)
                    row.Item(1) = SimpleQuery.QueryResult.ValueAsString("LOGIN", ix)
                    row.Item(2) = SimpleQuery.QueryResult.ValueAsString("LAST_NAME", ix) & " " & SimpleQuery.QueryResult.ValueAsString("FIRST_NAME", ix)
                    row.Item(3) = SimpleQuery.QueryResult.ValueAsString("USER_TITLE", ix)
                    row.Item(4) = SimpleQuery.QueryResult.ValueAsString("USER_DIVISION", ix)
                    row.Item(5) = SimpleQuery.QueryResult.ValueAsString("CN_SKILL_CATEGORY1", ix)
                    row.Item(6) = SimpleQuery.QueryResult.ValueAsString("CN_SKILL_CATEGORY2", ix)
                    Me.dtUser.Rows.Add(row)
                Next
            End If
            ' Rebinds the repeater to the filled table; on zero results this binds the empty
            ' table.
            Me.rptUser.DataBind()

        Catch ex As Exception
            MyPMSModule.SmShowAlert(Page, ex, False)
        End Try

    End Sub

End Class
