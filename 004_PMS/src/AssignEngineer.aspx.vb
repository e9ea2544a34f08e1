' Serves a page that assigns engineers to a task object. Page_Load checks the license and the
' caller's authorization, then loads the task named by the oid and cid query values. It localizes
' labels both on the server and through a startup script, and fills two repeaters:
' ShowParticipants lists the users linked to the task's project, and ShowOperators lists the users
' already stored for the task in pms_taskuser, with their ratio and delegate mark. btnSave_Click
' compares the posted hidden fields with the operator rows loaded earlier in the same request and
' inserts, updates or deletes pms_taskuser rows one statement at a time. It then reloads the
' operator list, calls Update_Cost and Propagation2 on the task and closes the browser window.
Option Strict Off
Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic

Imports System.Text

''' <summary>
''' Page_Load never checks IsPostBack, so every field below is refilled on every request, postbacks
''' included. btnSave_Click depends on this, because it reads dtOperators and NumOfOperator as
''' Page_Load left them just before the click event runs.
''' </summary>
Public Class AssignEngineer
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' The task being edited, retrieved from the cid and oid query values; its ObjectId is the
    ''' cn_task_id in every pms_taskuser statement on this page.
    ''' </summary>
    Protected SmObject As ISmObject
    Protected SmSession As ISmSession
    ''' <summary>
    ''' The object that the task references through CN_PROJECT_ID; ShowParticipants needs its
    ''' ObjectId, so it must be retrieved before that call.
    ''' </summary>
    Protected ProjectObject As ISmObject

    Protected Engine As SmEngine
    Protected DataBase As SmDatabase

    Private UserClassId As Integer
    ''' <summary>
    ''' Row count of dtOperators as set by the most recent ShowOperators call; btnSave_Click uses it
    ''' as the bound when indexing dtOperators.Rows.
    ''' </summary>
    Private NumOfOperator As Integer

    ''' <summary>
    ''' Users linked to the task's project, bound to rptParticipants; each row carries Login, a
    ''' "Last, First" name, title, division and user object id.
    ''' </summary>
    Protected dtParticipants As DataTable
    Protected WithEvents rptOperators As System.Web.UI.WebControls.Repeater
    Protected WithEvents btnSave As System.Web.UI.WebControls.ImageButton
    Protected WithEvents lblTask As System.Web.UI.WebControls.Label
    Protected WithEvents rptParticipants As System.Web.UI.WebControls.Repeater
    Protected WithEvents lblLeftPaneTitle As System.Web.UI.WebControls.Label
    Protected WithEvents lblRightPaneTitle As System.Web.UI.WebControls.Label
    Protected WithEvents lblComment As System.Web.UI.WebControls.Label
    Protected WithEvents lblPageSubject As System.Web.UI.WebControls.Label
    Protected WithEvents ltlLogin As System.Web.UI.WebControls.Literal
    Protected WithEvents lblPageNav As System.Web.UI.WebControls.Label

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
    ''' The task's pms_taskuser rows as they stood when this request began; btnSave_Click treats
    ''' them as the current state and diffs the posted list against them.
    ''' </summary>
    Protected dtOperators As DataTable

    Protected MyNlsUtility As NlsUtility

    Protected sAlertMsg1, sAlertMsg2, sAlertMsg3 As String
    ''' <summary>
    ''' Gate for saving: Page_Load resets it to 0 and ShowParticipants sets it to 1, so
    ''' btnSave_Click runs only when Page_Load got as far as ShowParticipants without an exception.
    ''' </summary>
    Public flag As Integer

    ''' <summary>
    ''' Runs on every request, first load and postback alike. Any exception, including a failed
    ''' conversion of the query values, is turned into a client alert by the Catch at the end, and
    ''' the rest of the setup is skipped.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim iClassId As Integer
        Dim iObjectId As Long
        Dim strLicense As String
        Dim strNodeName As String
        Dim sbScript As StringBuilder

        Try
            'ÇöÀç ÆäÀÌÁö ÆÄÀÏÀÌ »óühÀúÀåâÁöµøÀ» ÇÏÁöâÊµµâ×ÇØâÏüìâÄ Meta tag¸¦ share
            Response.AddHeader("Cache-Control", "no-cache")
            Response.AddHeader("Expires", "-1")
            Response.AddHeader("Pragma", "no-cache")

            flag = 0

            MyNlsUtility = New NlsUtility

            SmSession = SessionUtility.SmSession
            ' The license result must equal the exact token below; any other string is treated as
            ' the failure reason and appended to the translated message.
            strLicense = LicenseModule.IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)

            If strLicense <> "iTiSoK" Then
                Throw New Exception(SmartProjectGetTranslatedMessage(MyNlsUtility, _
                                                                     "LBLLICENSE", "It is faild to get license.") _
                                                              & " : " & strLicense)
            End If

            ' Option Strict Off lets these query strings convert implicitly to Long and Integer; a
            ' missing or non-numeric oid or cid throws here and ends in the alert.
            iObjectId = Request.QueryString("oid")
            iClassId = Request.QueryString("cid")
            strNodeName = Request.QueryString("nb")

            SmObject = SmSession.ObjectStore.RetrieveObject(iClassId, iObjectId)

            ' The numeric 2 is passed through to CheckAuthorization unchanged; when it returns
            ' False, an exception stops the page before any data is shown.
            If Not CheckAuthorization(SmSession, SmObject, 2) Then
                Throw New Exception(SmartProjectGetTranslatedMessage(MyNlsUtility, _
                                                                     "AUTHORIZATION.ALERTMSG", "You don't have permission. Contact system administrator."))
            End If

            lblPageSubject.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, _
                                                                   "PAGEASSIGNENGINEER.PAGESUBJECT", "Assign Engineer")

            lblPageNav.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, _
                                                               "PAGEASSIGNENGINEER.PAGESUBJECT", "Assign Engineer")

            ' The node name is HTML-encoded before it is placed in the label; for example,
            ' nb=Design gives the breadcrumb "Design>Assign Engineer".
            If strNodeName <> "" Then
                lblPageNav.Text = Server.HtmlEncode(strNodeName) & ">" & _
                                  lblPageNav.Text
            End If

            lblLeftPaneTitle.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, _
                                                                     "PAGEASSIGNENGINEER.LBLLEFTPANELTITLE", "Project Participants :")

            lblRightPaneTitle.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, _
                                                                      "PAGEASSIGNENGINEER.LBLRIGHTPANELTITLE", "Responsible Engineer :")

            lblComment.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, _
                                                               "PAGEASSIGNENGINEER.LBLASSIGNCOMMENT", "Person in charge of the task are checked.")

            'ASP.Net Alert Message
            sAlertMsg1 = SmartProjectGetTranslatedMessage(MyNlsUtility, _
                                                          "PAGEASSIGNENGINEER.ALERTMSG1", "No body is designated as the person in charge of the task. Please, designate person in charge.")
            sAlertMsg2 = SmartProjectGetTranslatedMessage(MyNlsUtility, _
                                                          "PAGEASSIGNENGINEER.ALERTMSG2", "Sum of participation ratio is over 100%. Check input value.")
            sAlertMsg3 = SmartProjectGetTranslatedMessage(MyNlsUtility, _
                                                          "PAGEASSIGNENGINEER.ALERTMSG3", "Sum of participation ratio is less than 100%. Check input value.")

            '½ºÅ©¸³Æ® ¸Þ½ÃÁö
            sbScript = New StringBuilder
            ' Builds one script block that sets the innerText of client elements found through
            ' getRef. Each translation is placed inside a single-quoted JavaScript string, so a
            ' translation used here must not contain a single quote. Chr(13) only separates the
            ' statements.
            sbScript = sbScript.Append("<script language='javascript'>")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblCMenuPart1').innerText='" & _
                                       SmartProjectGetTranslatedMessage(MyNlsUtility, _
                                                                        "PAGEASSIGNENGINEER.CMENUPART1", "Add Participants") & _
                                       "';")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblCMenuPart2').innerText='" & _
                                       SmartProjectGetTranslatedMessage(MyNlsUtility, _
                                                                        "PAGEASSIGNENGINEER.CMENUPART2", "User Infomation") & _
                                       "';")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblCMenuEng1').innerText='" & _
                                       SmartProjectGetTranslatedMessage(MyNlsUtility, _
                                                                        "PAGEASSIGNENGINEER.CMENUENG1", "Change Ratio") & _
                                       "';")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblCMenuEng2').innerText='" & _
                                       SmartProjectGetTranslatedMessage(MyNlsUtility, _
                                                                        "PAGEASSIGNENGINEER.CMENUENG2", "Equalize") & _
                                       "';")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblCMenuEng3').innerText='" & _
                                       SmartProjectGetTranslatedMessage(MyNlsUtility, _
                                                                        "PAGEASSIGNENGINEER.CMENUENG3", "Remove") & _
                                       "';")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblLoginP').innerText='" & _
                                       SmartProjectGetTranslatedMessage(MyNlsUtility, _
                                                                        "PAGETASKATTRIB.LBLTABLEOPERATORHEAD1", "Login") & _
                                       "';")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblNameP').innerText='" & _
                                       SmartProjectGetTranslatedMessage(MyNlsUtility, _
                                                                        "PAGETASKATTRIB.LBLTABLEOPERATORHEAD2", "Name") & _
                                       "';")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblTitleP').innerText='" & _
                                       SmartProjectGetTranslatedMessage(MyNlsUtility, _
                                                                        "PAGEUSERS.LBLTITLE", "Title") & _
                                       "';")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblDeptP').innerText='" & _
                                       SmartProjectGetTranslatedMessage(MyNlsUtility, _
                                                                        "PAGETASKATTRIB.LBLTABLEOPERATORHEAD4", "Dept") & _
                                       "';")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblAuthorityP').innerText='" & _
                                       SmartProjectGetTranslatedMessage(MyNlsUtility, _
                                                                        "PAGEASSIGNENGINEER.CMENUENG3", "Remove") & _
                                       "';")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblObjectP').innerText='" & _
                                       SmartProjectGetTranslatedMessage(MyNlsUtility, _
                                                                        "PAGEUSERPORTALINFO.LBLTABLETASKSHEAD12", "Object ID") & _
                                       "';")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblLogin').innerText='" & _
                                       SmartProjectGetTranslatedMessage(MyNlsUtility, _
                                                                        "PAGETASKATTRIB.LBLTABLEOPERATORHEAD1", "Login") & _
                                       "';")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblName').innerText='" & _
                                       SmartProjectGetTranslatedMessage(MyNlsUtility, _
                                                                        "PAGETASKATTRIB.LBLTABLEOPERATORHEAD2", "Name") & _
                                       "';")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblTitle').innerText='" & _
                                       SmartProjectGetTranslatedMessage(MyNlsUtility, _
                                                                        "PAGEUSERS.LBLTITLE", "Title") & _
                                       "';")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblDept').innerText='" & _
                                       SmartProjectGetTranslatedMessage(MyNlsUtility, _
                                                                        "PAGETASKATTRIB.LBLTABLEOPERATORHEAD4", "Dept") & _
                                       "';")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblRatio').innerText='" & _
                                       SmartProjectGetTranslatedMessage(MyNlsUtility, _
                                                                        "PAGETASKATTRIB.LBLTABLEOPERATORHEAD3", "participation Ratio") & _
                                       "';")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("getRef('lblObject').innerText='" & _
                                       SmartProjectGetTranslatedMessage(MyNlsUtility, _
                                                                        "PAGEUSERPORTALINFO.LBLTABLETASKSHEAD12", "Object ID") & _
                                       "';")
            sbScript = sbScript.Append(Chr(13))
            sbScript = sbScript.Append("<" & "/script>")

            ' As a startup script, it runs after the page elements exist, which getRef needs in
            ' order to find the labels.
            Page.ClientScript.RegisterStartupScript(Me.GetType(), "SmScript", sbScript.ToString)

            ' The button's postback happens only when the client function fnSave does not return
            ' false, so client-side checks run before btnSave_Click.
            btnSave.Attributes.Add("onclick", "return fnSave()")

            SmSession = SessionUtility.SmSession
            ' Loads the project that the task references; ShowParticipants reads
            ' ProjectObject.ObjectId, so this must stay ahead of that call.
            ProjectObject = SmObject.GetReferencedObject("CN_PROJECT_ID")
            ProjectObject.Retrieve()

            UserClassId = SmSession.UserMetaInfo.User.ClassId()

            ' ShowParticipants must run before ShowOperators because it is the step that sets flag
            ' to 1; ShowOperators also fills the snapshot that btnSave_Click compares against.
            Call ShowParticipants()
            Call ShowOperators()

            ' Task label: the translated caption, a space, then the task's name attribute looked
            ' up through GetRealName("PMS_NAME").
            lblTask.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, _
                                                            "PAGEASSIGNENGINEER.LBLTASKNAME", "") & _
                                                 " " & _
                                                 SmObject.Data.ValueAsString(PMSModule.GetRealName(SmSession, _
                                                                                                   "PMS_NAME"))

        Catch ex As System.Exception
            ' Every failure in Page_Load, whether license, authorization, retrieval or query, is
            ' reported through the same alert and is not rethrown.
            SmShowAlert(Page, ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Lists the users who are linked to the task's project through relation objects of the
    ''' USR_PRJ_REL class. It binds the results to rptParticipants and, as its first step, sets flag
    ''' to 1.
    ''' </summary>
    Private Sub ShowParticipants()
        Dim strSql As String = ""
        Dim sRole As String

        flag = 1

        Dim idxParticipants As Integer
        Dim iParCnt As Integer
        Dim RowParticipant As DataRow

        Dim iPRelClassId As Integer
        Dim iPURelClassId As Integer
        Dim sqlSearch As ISmSimpleQuery
        Dim sClassTable As String

        ' Both class ids are resolved from logical names through GetRealName; the query below uses
        ' only iPURelClassId.
        iPRelClassId = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "PMS_PRJ_REL")).ClassId
        iPURelClassId = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "USR_PRJ_REL")).ClassId

        sqlSearch = SmSession.ObjectStore.NewSimpleQuery
        sqlSearch.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct

        ' The relation class's physical table name is put directly into the FROM clause.
        sClassTable = SmSession.MetaInfo.SmClassByName( _
                                PMSModule.GetRealName(SmSession, _
                                "USR_PRJ_REL")).TableName

        '°æ¿ì¿¡µû¶ó objectidÂ lastnameÂ firstnameÂ Å×ÀÌºíÀÇÀ§Ä¡°¡´Ù¸£´Ù.

        If SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeMSSQLServer Then
            ' The select list is set only for SQL Server and Oracle, which join strings with + and
            ' || respectively. Each prefixes the login with 'L', and the loop below strips that
            ' character again.
            strSql = "select b.object_id, 'L' + b.login as login,b.first_name, b.last_name, b.user_title, b.user_division"
        ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeOracle Then
            strSql = "select b.object_id, 'L' || b.login as login, b.first_name, b.last_name, b.user_title, b.user_division"
        End If

        ' A relation row can hold the project on either side. The OR below matches the project as
        ' object_id1 with the user as object_id2, or the reverse, and also checks that the user
        ' side's class matches the users row.
        strSql = strSql + " from " + sClassTable + " a, users b"
        strSql = strSql + " where a.class_id = " + CStr(iPURelClassId)
        strSql = strSql + " and ((a.object_id1 = " + CStr(ProjectObject.ObjectId) + " and a.object_id2 = b.object_id and a.class_id2 = b.class_id)"
        strSql = strSql + " or (a.object_id2 = " + CStr(ProjectObject.ObjectId) + " and a.object_id1 = b.object_id and a.class_id1 = b.class_id))"

        sqlSearch.QueryResult.Clear()
        sqlSearch.MaxSelectedRecords = -1
        sqlSearch.SelectStatement = strSql
        sqlSearch.Run()

        ' With zero records, the table still gets its columns and the repeater is bound empty.
        iParCnt = sqlSearch.QueryResult.RecordCount

        dtParticipants = New DataTable("tblParticipants")

        dtParticipants.Columns.Add("Login", GetType(String))
        dtParticipants.Columns.Add("KoreanName", GetType(String))
        dtParticipants.Columns.Add("UserTitle", GetType(String))
        dtParticipants.Columns.Add("UserDivision", GetType(String))
        dtParticipants.Columns.Add("UserRole", GetType(String))
        dtParticipants.Columns.Add("ObjectId", GetType(Long))

        If iParCnt > 0 Then
            For idxParticipants = 0 To iParCnt - 1
                RowParticipant = dtParticipants.NewRow
                ' Substring(1) removes the 'L' the query added; for example, "Lkim" becomes "kim".
                ' The prefix in the SQL and this Substring must change together.
                RowParticipant("Login") = sqlSearch.QueryResult.ValueAsString("LOGIN", idxParticipants).Substring(1)
                ' Participant names are "Last, First" with a space after the comma, for example
                ' "Lee, Min"; the operator list below uses no space.
                RowParticipant("KoreanName") = sqlSearch.QueryResult.ValueAsString("LAST_NAME", idxParticipants) & ", " & _
                                               sqlSearch.QueryResult.ValueAsString("FIRST_NAME", idxParticipants)
                RowParticipant("UserTitle") = sqlSearch.QueryResult.ValueAsString("USER_TITLE", idxParticipants)
                RowParticipant("UserDivision") = sqlSearch.QueryResult.ValueAsString("USER_DIVISION", idxParticipants)
                RowParticipant("UserRole") = sRole
                RowParticipant("ObjectId") = sqlSearch.QueryResult.Value("OBJECT_ID", idxParticipants)
                dtParticipants.Rows.Add(RowParticipant)
            Next
        End If

        ' AcceptChanges marks the built rows as unchanged before binding; nothing writes this
        ' table back.
        dtParticipants.AcceptChanges()

        rptParticipants.DataSource = dtParticipants
        rptParticipants.DataBind()

        sqlSearch.QueryResult.Clear()
        sqlSearch = Nothing
        strSql = ""

    End Sub

    ''' <summary>
    ''' Loads the pms_taskuser rows for the task, joined to users, into dtOperators. It binds them
    ''' to rptOperators and records their count in NumOfOperator. btnSave_Click calls it again after
    ''' saving so the list shows the stored state.
    ''' </summary>
    Private Sub ShowOperators()
        Dim strSql As String = ""
        Dim idxOperator As Integer
        Dim RowOperators As DataRow
        Dim sqlSearchOperator As ISmSimpleQuery

        sqlSearchOperator = SmSession.ObjectStore.NewSimpleQuery
        sqlSearchOperator.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct

        If SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeMSSQLServer Then
            strSql = "select a.cn_reluser_id, 'L' + b.login login ,b.first_name, b.last_name, b.user_title, b.user_division, a.cn_prate, a.cn_delegate"
            strSql = strSql & " from pms_taskuser a, users b"
            ' The task's ObjectId is concatenated into the WHERE clause; only SQL Server and
            ' Oracle get a select statement.
            strSql = strSql & " where cn_task_id = " & SmObject.ObjectId
            strSql = strSql & " and a.cn_reluser_id = b.object_id"
        ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeOracle Then
            strSql = "select a.cn_reluser_id, 'L' || b.login login , b.first_name, b.last_name, b.user_title, b.user_division, a.cn_prate, a.cn_delegate"
            strSql = strSql & " from pms_taskuser a, users b"
            strSql = strSql & " where cn_task_id = " & SmObject.ObjectId
            strSql = strSql & " and a.cn_reluser_id = b.object_id"
        End If

        sqlSearchOperator.SelectStatement = strSql
        sqlSearchOperator.Run()

        dtOperators = New DataTable("tblOperators")

        dtOperators.Columns.Add("Login", GetType(String))
        dtOperators.Columns.Add("KoreanName", GetType(String))
        dtOperators.Columns.Add("UserTitle", GetType(String))
        dtOperators.Columns.Add("UserDivision", GetType(String))
        dtOperators.Columns.Add("PRate", GetType(String))
        dtOperators.Columns.Add("RelUserId", GetType(String))
        dtOperators.Columns.Add("Delegate", GetType(String))
        dtOperators.Columns.Add("BChecked", GetType(String))

        ' NumOfOperator always matches the number of rows in dtOperators, which the index loops in
        ' btnSave_Click rely on.
        NumOfOperator = sqlSearchOperator.QueryResult.RecordCount
        If NumOfOperator > 0 Then
            For idxOperator = 0 To NumOfOperator - 1
                RowOperators = dtOperators.NewRow
                ' Strips the 'L' prefix that the query adds, as in ShowParticipants.
                RowOperators("Login") = sqlSearchOperator.QueryResult.ValueAsString("LOGIN", idxOperator).Substring(1)
                ' Operator names are "Last,First" with no space, for example "Lee,Min".
                RowOperators("KoreanName") = _
                    sqlSearchOperator.QueryResult.ValueAsString("LAST_NAME", idxOperator) & "," & _
                    sqlSearchOperator.QueryResult.ValueAsString("FIRST_NAME", idxOperator)
                RowOperators("UserTitle") = sqlSearchOperator.QueryResult.ValueAsString("USER_TITLE", idxOperator)
                RowOperators("UserDivision") = sqlSearchOperator.QueryResult.ValueAsString("USER_DIVISION", idxOperator)
                ' Ratio, user id and delegate are kept as strings exactly as returned;
                ' btnSave_Click compares them as strings against the posted values.
                RowOperators("PRate") = sqlSearchOperator.QueryResult.ValueAsString("CN_PRATE", idxOperator)
                RowOperators("RelUserId") = sqlSearchOperator.QueryResult.ValueAsString("CN_RELUSER_ID", idxOperator)
                RowOperators("Delegate") = sqlSearchOperator.QueryResult.ValueAsString("CN_DELEGATE", idxOperator)
                ' Only a trimmed value of exactly "Y" marks the delegate. The leading space in "
                ' checked" lets the markup append it straight after another attribute.
                If Trim(sqlSearchOperator.QueryResult.ValueAsString("CN_DELEGATE", idxOperator)) = "Y" Then
                    RowOperators("BChecked") = " checked"
                Else
                    RowOperators("BChecked") = ""
                End If

                dtOperators.Rows.Add(RowOperators)
            Next
        End If

        dtOperators.AcceptChanges()
        rptOperators.DataSource = dtOperators
        rptOperators.DataBind()

        sqlSearchOperator.QueryResult.Clear()
        sqlSearchOperator = Nothing
        strSql = ""
    End Sub

    ''' <summary>
    ''' Saves the posted assignment list. hidObjectID holds comma-separated user ids, hidRatio holds
    ''' ratios in the same order, and hidCheckbox holds the single id to mark as delegate. Ids that
    ''' are new are inserted, ids whose ratio or delegate mark changed are updated, and stored rows
    ''' whose id was not posted are deleted.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnSave.Click
        Dim blExists As Boolean
        Dim strSql, strDelegate, strChecked As String
        Dim iExists As Integer
        Dim i, j, k As Integer
        Dim iUpdateTa As Object
        Dim aryObj() As String
        Dim aryRatio() As String

        ' Leaves without saving when Page_Load failed before ShowParticipants, since dtOperators
        ' and NumOfOperator would not describe the current rows.
        If flag = 0 Then Exit Sub
        flag = 1
        Try

            strSql = ""
            ' The two arrays are matched by index, so hidRatio must hold at least as many entries
            ' as hidObjectID.
            aryObj = Request.Form("hidObjectID").Split(","c)
            aryRatio = Request.Form("hidRatio").Split(","c)
            strChecked = Request.Form("hidCheckbox")

            iUpdateTa = 0

            ' Splitting an empty string still yields one empty element, so the count is forced to
            ' 0. With nothing posted, no inserts or updates run and every stored operator is
            ' deleted below.
            If Request.Form("hidObjectID").Trim() = "" Then
                i = 0
            Else
                i = aryObj.Length
            End If

            If i > 0 Then
                For j = 0 To i - 1
                    ' iExists codes: 1 means not stored yet (insert), 0 means stored and unchanged
                    ' (no statement), 2 means stored with a different ratio or delegate mark
                    ' (update).
                    iExists = 1

                    ' Exactly one posted id can equal hidCheckbox; every other id is saved with
                    ' delegate "N".
                    If aryObj(j) = strChecked Then
                        strDelegate = "Y"
                    Else
                        strDelegate = "N"
                    End If

                    If NumOfOperator > 0 Then

                        For k = 0 To NumOfOperator - 1
                            ' Option Strict Off lets the string column compare with the Long. CLng
                            ' throws on a non-numeric id, which ends in the outer alert.
                            If dtOperators.Rows(k).Item("RelUserId") = CLng(aryObj(j)) Then
                                iExists = 0
                                ' This is a text comparison, so a stored "50" and a posted "50.0"
                                ' count as different and produce an update even though the numbers
                                ' are equal.
                                If dtOperators.Rows(k).Item("PRate") <> aryRatio(j) Then
                                    iExists = 2
                                End If
                                If dtOperators.Rows(k).Item("Delegate") <> strDelegate Then
                                    iExists = 2
                                End If
                                Exit For
                            End If
                        Next
                    End If

                    ' Inserts the new operator row. Each statement is committed on its own, so an
                    ' exception part way through leaves the earlier statements committed.
                    If iExists = 1 Then
                        '»õ·Î Ãß°¡µÇ´Â Operator

                        strSql = "insert into pms_taskuser " & _
                                     "(cn_task_id, cn_reluser_id, cn_prate, cn_delegate)" & _
                                     " values ("
                        strSql = strSql & SmObject.ObjectId & ","
                        strSql = strSql & CLng(Val(aryObj(j))) & ","
                        ' Val reads the leading number with a period as the decimal separator, and
                        ' Str adds a leading space that Trim removes. For example, "33.5" becomes
                        ' " 33.5" and then "33.5"; text that is not a number becomes 0.
                        strSql = strSql & Str(Val(aryRatio(j))).Trim() & ","
                        strSql = strSql & "'" & strDelegate & "')"
                        ' A return value of 0 from ExecSQL3 is treated as success and is followed
                        ' by a commit; any other value stops the save with an exception.
                        If SmSession.DatabaseConnection.ExecSQL3(strSql) = 0 Then
                            SmSession.DatabaseConnection.TransactionCommit()
                            iUpdateTa += 1
                        Else
                            Throw New Exception("Failed to save the assignments.")
                        End If
                    End If

                    ' Rewrites both the ratio and the delegate mark, even when only one of them
                    ' changed.
                    If iExists = 2 Then
                        'ÀÌ¹Ì Ãß°¡µÇ¾îÀÖ´Â Operator
                        strSql = "update pms_taskuser set" & _
                                 " cn_prate = " & Str(Val(aryRatio(j))).Trim() & ","
                        strSql = strSql & "cn_delegate = '" & strDelegate & "' "
                        strSql = strSql & " where cn_task_id = " & SmObject.ObjectId
                        strSql = strSql & " and cn_reluser_id = " & CLng(Val(aryObj(j)))
                        If SmSession.DatabaseConnection.ExecSQL3(strSql) = 0 Then
                            SmSession.DatabaseConnection.TransactionCommit()
                            iUpdateTa += 1
                        Else
                            Throw New Exception("Failed to save the assignments.")
                        End If
                    End If
                Next
            End If

            '»èÁ¦µÇ¾î¾ß ÇÏ´Â Operator Ã¼Å©
            If NumOfOperator > 0 Then
                ' Second pass: each stored operator whose RelUserId is not among the posted ids is
                ' deleted for this task.
                For j = 0 To NumOfOperator - 1
                    blExists = False
                    If i > 0 Then
                        For k = 0 To i - 1
                            ' Uses CLng without Val, so a non-numeric posted id throws here as
                            ' well.
                            If CLng(aryObj(k)) = dtOperators.Rows(j).Item("RelUserId") Then
                                blExists = True
                                Exit For
                            End If
                        Next
                    End If

                    If Not blExists Then
                        'Operator¸¦ »èÁ¦ÇÑ´Ù

                        strSql = "delete from pms_taskuser where cn_task_id = " & SmObject.ObjectId
                        strSql = strSql & " and cn_reluser_id = " & dtOperators.Rows(j).Item("RelUserId")
                        If SmSession.DatabaseConnection.ExecSQL3(strSql) = 0 Then
                            SmSession.DatabaseConnection.TransactionCommit()
                            iUpdateTa += 1
                        Else
                            Throw New Exception("Failed to save the assignments.")
                        End If
                    End If
                Next
            End If

            ' Reloads the operator list from the database after the writes. Its own Try keeps a
            ' failure here from skipping the cost and propagation calls that follow.
            Try
                Call ShowOperators()
            Catch ex As System.Exception
                SmShowAlert(Page, ex, False)
            End Try

            ' Update_Cost and Propagation2 run after all the pms_taskuser changes and take the
            ' task object and its class id.
            Update_Cost(SmSession, SmObject)
            Propagation2(SmSession, SmObject, SmObject.ClassId)

            ' Closes the window only when every earlier step of the save succeeded. The key
            ' "SmScript" does not clash with Page_Load's startup script, because client script
            ' blocks and startup scripts are registered separately.
            Page.ClientScript.RegisterClientScriptBlock(Me.GetType, "SmScript", "<script language='javascript'>self.close();</" & "script>")

        Catch ex As System.Exception
            ' Any failed statement or conversion in the save shows an alert and leaves the window
            ' open; statements already committed stay in place.
            SmShowAlert(Page, ex, False)
        End Try
    End Sub

End Class
