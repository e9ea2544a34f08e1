Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports SmarTeam.Std.Web.Specialized
Imports SmarTeam.Std.SystemConfiguration
Imports SmarTeam.Std.Foundation.Specialized
Imports SmarTeam.Std.Foundation
Imports System.Text

''' <summary>
''' Lets a user view and edit who takes part in one project, split into project managers, project
''' leaders and other participants, and stores those choices as user-project links. Page_Load checks
''' the license and the user's authorization on the project named by the query string, sets
''' translated labels and a heading script, and on the first request calls ShowProjectUser.
''' ShowProjectUser queries the links, sorts users into three DataTables with a task count for each,
''' binds the repeaters and seeds the hidden id lists. On postback, btnSave_Click parses the hidden
''' lists of added and removed ids, deletes links before creating or retyping them, then rebinds;
''' the three replace buttons pass one user's link and unfinished tasks to another through
''' ReplaceOwner. bExitPage, set when Page_Load fails, makes every later handler in the same request
''' do nothing.
''' </summary>
Public Class SetParticipants
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Set from SessionUtility in Page_Load; every query, lookup list and link operation on this
    ''' page goes through it.
    ''' </summary>
    Protected SmSession As ISmSession

    ' Project To Be Showed On Page
    Protected ProjectObject As ISmObject
    Protected ProjectClassId As Integer
    Protected AccProjectClassId As Integer     ' Class Id of TN_PMS which is to be linked from TN_PMS

    Protected Const ERR_NONE As Integer = 0
    Protected Const ERR_GEN As Integer = 1
    Protected FirstRec As Object       'ISmObject
    Protected SourceProject As ISmObject
    Protected TargetProject As ISmObject
    Protected IsRelease As Boolean

    Protected RefPmsId As Long
    Protected ScheduleObject As ISmObject
    Protected ReturnValue As Integer

    Protected SmObjects As ISmObjects

    Private MailTo() As String
    Private PM_MailTo() As String
    Private PL_MailTo() As String
    ''' <summary>
    ''' Set by ShowProjectUser to the current row's user just before GetTaskNum runs; GetTaskNum
    ''' builds its query from this object's ObjectId, so the assignment must come first.
    ''' </summary>
    Protected SelectedUser As ISmObject
    Protected DlgReturnOK As Boolean
    Protected iRole As Integer
    Protected AvailWFStatus() As String
    ''' <summary>
    ''' Holds the object id of the last project-leader row ShowProjectUser reads; when several
    ''' leaders are linked, the one the query returns last is kept.
    ''' </summary>
    Protected UserObjectIdPL As Long

    Private FV_sPM_Prv_ObjectID As String
    Private FV_sPL_Prv_ObjectID As String
    Private FV_sPM_Cur_ObjectID As String
    Private FV_sPL_Cur_ObjectID As String

    Private FV_bPM_Flag As Boolean
    Private FV_bPL_Flag As Boolean

    ''' <summary>
    ''' Set to ADMIN on every Page_Load, whatever the user's groups; Protected, so it can be reached
    ''' from the page markup.
    ''' </summary>
    Protected LoginUserRole As String
    ''' <summary>
    ''' The three tables are rebuilt empty on every Page_Load with the same ten columns, and
    ''' ShowProjectUser fills them by column position.
    ''' </summary>
    Protected dtPM As DataTable
    Protected dtPL As DataTable
    Protected dtPart As DataTable

    Protected NumOfPM As Integer
    Protected NumOfPL As Integer
    ''' <summary>
    ''' ShowProjectUser sets this to the raw number of link rows returned, counted before duplicates
    ''' are skipped and across all three roles.
    ''' </summary>
    Protected NumOfParticipant As Integer

    Protected WithEvents rptPM As System.Web.UI.WebControls.Repeater
    Protected WithEvents rptPL As System.Web.UI.WebControls.Repeater
    Protected WithEvents btnSave As System.Web.UI.WebControls.ImageButton
    Protected WithEvents btnAddPL As System.Web.UI.WebControls.ImageButton
    Protected WithEvents btnDeletePart As System.Web.UI.WebControls.ImageButton
    Protected WithEvents btnReplacePM As System.Web.UI.WebControls.ImageButton
    Protected WithEvents btnReplacePL As System.Web.UI.WebControls.ImageButton
    Protected WithEvents btnReplaceEng As System.Web.UI.WebControls.ImageButton
    Protected WithEvents Hidden1 As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents rptParticipants As System.Web.UI.WebControls.Repeater
    ''' <summary>
    ''' Hidden id lists for participants. Ori holds the ids bound at the last ShowProjectUser as
    ''' ',id,id,', while Cur and Del start empty and are read back by btnSave_Click from
    ''' Request.Form.
    ''' </summary>
    Protected WithEvents PartOriList As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents PartCurList As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents PartDelList As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents hidUserId As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents lblPageSubject As System.Web.UI.WebControls.Label
    Protected WithEvents lblPageNav As System.Web.UI.WebControls.Label
    Protected WithEvents lblProjectManager As System.Web.UI.WebControls.Label
    Protected WithEvents lblProjectLeader As System.Web.UI.WebControls.Label
    Protected WithEvents lblParticipants As System.Web.UI.WebControls.Label
    Protected WithEvents hidProjectObjectId As System.Web.UI.HtmlControls.HtmlInputHidden
    Private MyNlsUtility As NlsUtility
    ''' <summary>
    ''' The same Ori/Cur/Del triple for project managers, followed by the one for project leaders.
    ''' </summary>
    Protected WithEvents PMOriList As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents PMCurList As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents PMDelList As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents PLOriList As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents PLCurList As System.Web.UI.HtmlControls.HtmlInputHidden
    Protected WithEvents PLDelList As System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Translated text saying a user cannot remove themselves, filled in Page_Load after the
    ''' authorization check.
    ''' </summary>
    Protected AlertMsg10 As String

#Region "Web Form Designer Generated Code"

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
    Dim flag As Integer
    ''' <summary>
    ''' Set when the license check, the authorization check or any other step of Page_Load fails.
    ''' ASP.NET raises button click events after Load in the same request, so each click handler
    ''' tests this flag first and saves or replaces nothing after a failed load.
    ''' </summary>
    Private bExitPage As Boolean

    ''' <summary>
    ''' Runs on the first GET and on every postback, before the button handlers. Any exception
    ''' inside it, including a license failure or a bad query-string value, is caught below: it sets
    ''' bExitPage and is shown through SmShowAlert, and the page renders with whatever labels were
    ''' set by then.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load, Me.Load
        Dim ProjectId As Long
        Dim ProjectClassId As Integer
        Dim ProjectName As String
        Dim LicStr As String
        flag = 0

        Try
            ' clear page cache
            Response.Expires = 0
            Response.AddHeader("Pragma", "no-cache")
            Response.AddHeader("Cache-Control", "no-cache,must-revalidate")
            ' A new page instance starts with bExitPage False, so this returns early only when
            ' Load has already run and failed within the same request.
            If bExitPage Then Exit Sub

            ' Each button first runs a client-side function and returns its result from onclick; a
            ' false result cancels the postback, so the server handler never runs.
            btnSave.Attributes.Add("onclick", "return fnSave()")
            btnReplacePM.Attributes.Add("onclick", "return fnReplacePM()")
            btnReplacePL.Attributes.Add("onclick", "return fnReplacePL()")
            btnReplaceEng.Attributes.Add("onclick", "return fnReplaceEng()")
            MyNlsUtility = New NlsUtility

            SmSession = SessionUtility.SmSession
            SmSession = SessionUtility.SmSession
            ' IsItOK receives the session and the login name. Any return value other than the
            ' expected token marks the page as exited and throws, with the returned text appended
            ' to the translated license message.
            LicStr = IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)
            If LicStr <> "iTiSoK" Then
                bExitPage = True
                Throw New Exception(SmartProjectGetTranslatedMessage(MyNlsUtility, "LBLLICENSE", "It is faild to get license.") & " : " & LicStr)
            End If

            ' oid and cid identify the project object and its class; nb only supplies the display
            ' name for the navigation label.
            ProjectId = CLng(Request.QueryString("oid"))
            ProjectClassId = CInt(Request.QueryString("cid"))
            ProjectName = Request.QueryString("nb")

            ' The class id is narrowed to Short for RetrieveObject, so a cid above 32767 raises an
            ' overflow that the Catch turns into an alert.
            ProjectObject = SmSession.ObjectStore.RetrieveObject(CType(ProjectClassId, Short), ProjectId)
            ' Authorization level 2 on the project is required before anything is shown. On
            ' failure a script alerts the translated message and closes the window, and Exit Sub
            ' leaves the labels and repeaters unset.
            If Not CheckAuthorization(SmSession, ProjectObject, 2) Then
                Dim AUTHORIZATION_ALERTMSG As String
                AUTHORIZATION_ALERTMSG = SmartProjectGetTranslatedMessage(MyNlsUtility, _
                                                            "AUTHORIZATION.ALERTMSG", _
                                                            "You do not have permission. Contact system administrator.")
                bExitPage = True
                Page.Response.Write("<script language='javascript'>alert('" & AUTHORIZATION_ALERTMSG & "');window.close();</" + "script>")
                Exit Sub
            End If

            Dim strQuery As String = ""

            lblPageSubject.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, _
                "PAGESETPARTICIPANTS.PAGESUBJECT", "Project Participants Management")

            lblPageNav.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, _
                "PAGESETPARTICIPANTS.PAGESUBJECT", "Project Participants Management")
            ' The name comes from the query string, so it is HTML-encoded before it goes into the
            ' label. The separator is written as the entity &gt;. With nb 'A&B' the label holds
            ' 'A&amp;B&gt;Project Participants Management' and shows 'A&B>Project Participants
            ' Management'.
            If ProjectName <> "" Then
                lblPageNav.Text = Server.HtmlEncode(ProjectName) & "&gt;" & lblPageNav.Text
            End If
            lblProjectManager.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, _
                "PAGESETPARTICIPANTS.LBLPROJECTMANAGER", "Project Manager")
            lblProjectLeader.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, _
                "PAGESETPARTICIPANTS.LBLPROJECTLEADER", "Project Leader")
            lblParticipants.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, _
                "PAGESETPARTICIPANTS.LBLPARTICIPANTS", "Participants")

            AlertMsg10 = SmartProjectGetTranslatedMessage(MyNlsUtility, _
                "PAGESETPARTICIPANTS.ALERTMSG10", "Cant't remove oneself.")

            ' Builds one startup script that writes the translated column headings into the three
            ' repeater header tables. Each block is guarded by a test on its first heading cell,
            ' so that table's assignments are skipped when that cell is not on the page.
            Dim sbClientScript As New StringBuilder  ' Prepare a client script
            sbClientScript = sbClientScript.Append("<script language='javascript'>")
            sbClientScript = sbClientScript.Append(Chr(13))

            ' Project Manager Table Heading
            sbClientScript = sbClientScript.Append("if (getRef('lblTblPMHead1')) {")
            sbClientScript = sbClientScript.Append(Chr(13))
            sbClientScript = sbClientScript.Append("getRef('lblTblPMHead1').innerText='" + _
                                                    SmartProjectGetTranslatedMessage(MyNlsUtility, _
                                                    "PAGESETPARTICIPANTS.LBLTABLEHEAD1", _
                                                    "Logon ID") + "';")
            sbClientScript = sbClientScript.Append(Chr(13))
            sbClientScript = sbClientScript.Append("getRef('lblTblPMHead2').innerText='" + _
                                                    SmartProjectGetTranslatedMessage(MyNlsUtility, _
                                                    "PAGESETPARTICIPANTS.LBLTABLEHEAD2", _
                                                    "Name") + "';")
            sbClientScript = sbClientScript.Append(Chr(13))
            sbClientScript = sbClientScript.Append("getRef('lblTblPMHead3').innerText='" + _
                                                    SmartProjectGetTranslatedMessage(MyNlsUtility, _
                                                    "PAGESETPARTICIPANTS.LBLTABLEHEAD3", _
                                                    "Title") + "';")
            sbClientScript = sbClientScript.Append(Chr(13))
            sbClientScript = sbClientScript.Append("getRef('lblTblPMHead4').innerText='" + _
                                                    SmartProjectGetTranslatedMessage(MyNlsUtility, _
                                                    "PAGESETPARTICIPANTS.LBLTABLEHEAD4", _
                                                    "Division") + "';")
            sbClientScript = sbClientScript.Append(Chr(13))
            sbClientScript = sbClientScript.Append("getRef('lblTblPMHead5').innerText='" + _
                                                    SmartProjectGetTranslatedMessage(MyNlsUtility, _
                                                    "PAGESETPARTICIPANTS.LBLTABLEHEAD5", _
                                                    "Role") + "';")
            sbClientScript = sbClientScript.Append(Chr(13))
            sbClientScript = sbClientScript.Append("getRef('lblTblPMHead6').innerText='" + _
                                                    SmartProjectGetTranslatedMessage(MyNlsUtility, _
                                                    "PAGESETPARTICIPANTS.LBLTABLEHEAD6", _
                                                    "Skill Group") + "';")
            sbClientScript = sbClientScript.Append(Chr(13))
            sbClientScript = sbClientScript.Append("getRef('lblTblPMHead7').innerText='" + _
                                                    SmartProjectGetTranslatedMessage(MyNlsUtility, _
                                                    "PAGESETPARTICIPANTS.LBLTABLEHEAD7", _
                                                    "Skill") + "';")
            sbClientScript = sbClientScript.Append("}")
            sbClientScript = sbClientScript.Append(Chr(13))
            sbClientScript = sbClientScript.Append(Chr(13))

            ' Project Leader Table Heading
            sbClientScript = sbClientScript.Append("if (getRef('lblTblPLHead1')) {")
            sbClientScript = sbClientScript.Append(Chr(13))
            sbClientScript = sbClientScript.Append("getRef('lblTblPLHead1').innerText='" + _
                                                    SmartProjectGetTranslatedMessage(MyNlsUtility, _
                                                    "PAGESETPARTICIPANTS.LBLTABLEHEAD1", _
                                                    "Logon ID") + "';")
            sbClientScript = sbClientScript.Append(Chr(13))
            sbClientScript = sbClientScript.Append("getRef('lblTblPLHead2').innerText='" + _
                                                    SmartProjectGetTranslatedMessage(MyNlsUtility, _
                                                    "PAGESETPARTICIPANTS.LBLTABLEHEAD2", _
                                                    "Name") + "';")
            sbClientScript = sbClientScript.Append(Chr(13))
            sbClientScript = sbClientScript.Append("getRef('lblTblPLHead3').innerText='" + _
                                                    SmartProjectGetTranslatedMessage(MyNlsUtility, _
                                                    "PAGESETPARTICIPANTS.LBLTABLEHEAD3", _
                                                    "Title") + "';")
            sbClientScript = sbClientScript.Append(Chr(13))
            sbClientScript = sbClientScript.Append("getRef('lblTblPLHead4').innerText='" + _
                                                    SmartProjectGetTranslatedMessage(MyNlsUtility, _
                                                    "PAGESETPARTICIPANTS.LBLTABLEHEAD4", _
                                                    "Division") + "';")
            sbClientScript = sbClientScript.Append(Chr(13))
            sbClientScript = sbClientScript.Append("getRef('lblTblPLHead5').innerText='" + _
                                                    SmartProjectGetTranslatedMessage(MyNlsUtility, _
                                                    "PAGESETPARTICIPANTS.LBLTABLEHEAD5", _
                                                    "Role") + "';")
            sbClientScript = sbClientScript.Append(Chr(13))
            sbClientScript = sbClientScript.Append("getRef('lblTblPLHead6').innerText='" + _
                                                    SmartProjectGetTranslatedMessage(MyNlsUtility, _
                                                    "PAGESETPARTICIPANTS.LBLTABLEHEAD6", _
                                                    "Skill Group") + "';")
            sbClientScript = sbClientScript.Append(Chr(13))
            sbClientScript = sbClientScript.Append("getRef('lblTblPLHead7').innerText='" + _
                                                    SmartProjectGetTranslatedMessage(MyNlsUtility, _
                                                    "PAGESETPARTICIPANTS.LBLTABLEHEAD7", _
                                                    "Skill") + "';")
            sbClientScript = sbClientScript.Append("}")
            sbClientScript = sbClientScript.Append(Chr(13))
            sbClientScript = sbClientScript.Append(Chr(13))

            ' Participants Table Heading
            sbClientScript = sbClientScript.Append("if (getRef('lblTblPartHead1')) {")
            sbClientScript = sbClientScript.Append(Chr(13))
            sbClientScript = sbClientScript.Append("getRef('lblTblPartHead1').innerText='" + _
                                                    SmartProjectGetTranslatedMessage(MyNlsUtility, _
                                                    "PAGESETPARTICIPANTS.LBLTABLEHEAD1", _
                                                    "Logon ID") + "';")
            sbClientScript = sbClientScript.Append(Chr(13))
            sbClientScript = sbClientScript.Append("getRef('lblTblPartHead2').innerText='" + _
                                                    SmartProjectGetTranslatedMessage(MyNlsUtility, _
                                                    "PAGESETPARTICIPANTS.LBLTABLEHEAD2", _
                                                    "Name") + "';")
            sbClientScript = sbClientScript.Append(Chr(13))
            sbClientScript = sbClientScript.Append("getRef('lblTblPartHead3').innerText='" + _
                                                    SmartProjectGetTranslatedMessage(MyNlsUtility, _
                                                    "PAGESETPARTICIPANTS.LBLTABLEHEAD3", _
                                                    "Title") + "';")
            sbClientScript = sbClientScript.Append(Chr(13))
            sbClientScript = sbClientScript.Append("getRef('lblTblPartHead4').innerText='" + _
                                                    SmartProjectGetTranslatedMessage(MyNlsUtility, _
                                                    "PAGESETPARTICIPANTS.LBLTABLEHEAD4", _
                                                    "Division") + "';")
            sbClientScript = sbClientScript.Append(Chr(13))
            sbClientScript = sbClientScript.Append("getRef('lblTblPartHead5').innerText='" + _
                                                    SmartProjectGetTranslatedMessage(MyNlsUtility, _
                                                    "PAGESETPARTICIPANTS.LBLTABLEHEAD5", _
                                                    "Role") + "';")
            sbClientScript = sbClientScript.Append(Chr(13))
            sbClientScript = sbClientScript.Append("getRef('lblTblPartHead6').innerText='" + _
                                                    SmartProjectGetTranslatedMessage(MyNlsUtility, _
                                                    "PAGESETPARTICIPANTS.LBLTABLEHEAD6", _
                                                    "Skill Group") + "';")
            sbClientScript = sbClientScript.Append(Chr(13))
            sbClientScript = sbClientScript.Append("getRef('lblTblPartHead7').innerText='" + _
                                                    SmartProjectGetTranslatedMessage(MyNlsUtility, _
                                                    "PAGESETPARTICIPANTS.LBLTABLEHEAD7", _
                                                    "Skill") + "';")
            sbClientScript = sbClientScript.Append("}")
            sbClientScript = sbClientScript.Append(Chr(13))
            sbClientScript = sbClientScript.Append("</script>")

            ' Registered as a startup script, so it runs after the page elements exist. The title
            ' script below uses the same key SmScript but goes into the separate
            ' client-script-block list, so neither registration replaces the other.
            Page.ClientScript.RegisterStartupScript(Me.GetType(), "SmScript", _
                                                    sbClientScript.ToString())


            Dim SmSimpleQuery As ISmSimpleQuery
            ' Created on every request, even when the admin branch below does not run, so the
            ' Clear near the end of the Try always has an instance to work on.
            SmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery

            Dim user As Object
            user = SmSession.UserMetaInfo.User
            LoginUserRole = "ADMIN"
            ' The current user's id and the project id are put in hidden fields where client-side
            ' script can read them.
            hidUserId.Value = SmSession.UserMetaInfo.UserId
            hidProjectObjectId.Value = ProjectObject.ObjectId
            Dim SmObjects As ISmObjects

            SmObjects = SmSession.ObjectStore.NewObjects
            SmObjects.Add(ProjectObject)

            ' Column order matters: ShowProjectUser writes rowUser(0) to rowUser(9) by position,
            ' so OBJECT_ID must stay first, DELETED ninth and TASKNUM tenth in all three tables.
            dtPM = New DataTable("tblPM")
            dtPM.Columns.Add(New DataColumn("OBJECT_ID", GetType(System.String)))
            dtPM.Columns.Add(New DataColumn("LOGIN", GetType(System.String)))
            dtPM.Columns.Add(New DataColumn("USER_NAME", GetType(System.String)))
            dtPM.Columns.Add(New DataColumn("USER_TITLE", GetType(System.String)))
            dtPM.Columns.Add(New DataColumn("USER_DIVISION", GetType(System.String)))
            dtPM.Columns.Add(New DataColumn("ROLE", GetType(System.String)))
            dtPM.Columns.Add(New DataColumn("CN_SKILL_CATEGORY1", GetType(System.String)))
            dtPM.Columns.Add(New DataColumn("CN_SKILL_CATEGORY2", GetType(System.String)))
            dtPM.Columns.Add(New DataColumn("DELETED", GetType(System.Boolean)))
            dtPM.Columns.Add("TASKNUM", GetType(System.Int32))

            dtPL = New DataTable("tblPL")
            dtPL.Columns.Add(New DataColumn("OBJECT_ID", GetType(System.String)))
            dtPL.Columns.Add(New DataColumn("LOGIN", GetType(System.String)))
            dtPL.Columns.Add(New DataColumn("USER_NAME", GetType(System.String)))
            dtPL.Columns.Add(New DataColumn("USER_TITLE", GetType(System.String)))
            dtPL.Columns.Add(New DataColumn("USER_DIVISION", GetType(System.String)))
            dtPL.Columns.Add(New DataColumn("ROLE", GetType(System.String)))
            dtPL.Columns.Add(New DataColumn("CN_SKILL_CATEGORY1", GetType(System.String)))
            dtPL.Columns.Add(New DataColumn("CN_SKILL_CATEGORY2", GetType(System.String)))
            dtPL.Columns.Add(New DataColumn("DELETED", GetType(System.Boolean)))
            dtPL.Columns.Add("TASKNUM", GetType(System.Int32))

            dtPart = New DataTable("tblPart")
            dtPart.Columns.Add("OBJECT_ID", GetType(System.String))
            dtPart.Columns.Add("LOGIN", GetType(System.String))
            dtPart.Columns.Add("USER_NAME", GetType(System.String))
            dtPart.Columns.Add("USER_TITLE", GetType(System.String))
            dtPart.Columns.Add("USER_DIVISION", GetType(System.String))
            dtPart.Columns.Add("ROLE", GetType(System.String))
            dtPart.Columns.Add("CN_SKILL_CATEGORY1", GetType(System.String))
            dtPart.Columns.Add("CN_SKILL_CATEGORY2", GetType(System.String))
            dtPart.Columns.Add("DELETED", GetType(System.Boolean))
            dtPart.Columns.Add("TASKNUM", GetType(System.Int32))  ' Number of Tasks

            ' With view state off, the repeaters hold no rows on a postback unless ShowProjectUser
            ' binds them again. That is why the save and replace handlers end by calling it.
            rptPM.EnableViewState = False
            rptPL.EnableViewState = False
            rptParticipants.EnableViewState = False
            ' Only the first request binds here; on postbacks the click handlers bind after they
            ' have changed the links.
            If Not IsPostBack Then
                ShowProjectUser()
            End If

            If Not IsLoginUserAdmin(SmSession) Then
                SmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
                SmSimpleQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
                ' For users who fail the admin check, this counts the current user's memberships
                ' in the group named 'Project Creator' by joining users, user_group and
                ' auth_groups on the session's user id.
                strQuery = "select count(*) as counting from users a, user_group b, auth_groups c"
                strQuery = strQuery & " where a.object_id = " & SmSession.UserMetaInfo.UserId
                strQuery = strQuery & " and a.object_id = b.usr_object_id"
                strQuery = strQuery & " and b.grp_object_id = c.object_id"
                strQuery = strQuery & " and c.group_name = 'Project Creator'"

                SmSimpleQuery.SelectStatement = strQuery
                SmSimpleQuery.Run()

                If SmSimpleQuery.QueryResult.Value("COUNTING", 0) = 0 Then
                End If
            End If
            ' Sets the browser title to the translated subject plus the project's CN_PROJECT_NM.
            ' The project name goes through JavaScriptStringEncode so that quotes in it do not end
            ' the JavaScript string literal.
            Page.ClientScript.RegisterClientScriptBlock(Me.GetType(), _
                                                "SmScript", _
                                                "<script language='javascript'>" & _
                                                "document.title = '" & _
                                                SmartProjectGetTranslatedMessage(MyNlsUtility, _
                                                "PAGESETPARTICIPANTS.PAGESUBJECT", _
                                                    "Project Participants Management") & _
                                                " - Project : " & _
                                                HttpUtility.JavaScriptStringEncode(ProjectObject.Data.ValueAsString("CN_PROJECT_NM")) & _
                                                "'" & _
                                                "</" + "script>")

            SmSimpleQuery.QueryResult.Clear()
            SmSimpleQuery = Nothing
        Catch ex As Exception
            ' Marks the request as failed, so the save and replace handlers that run after Load
            ' skip their work.
            bExitPage = True
            SmShowAlert(Page, ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Reads every user linked to ProjectObject through the user-project relation and sorts each
    ''' into dtPM, dtPL or dtPart by the link's CN_LINK_TYPE, attaching that user's task count on
    ''' the project. It then binds the three repeaters and resets the hidden lists. It needs
    ''' SmSession, ProjectObject and the three empty tables from Page_Load, and it overwrites
    ''' SelectedUser, UserObjectIdPL and NumOfParticipant.
    ''' </summary>
    Private Sub ShowProjectUser()
        Dim UserClassId As Integer
        Dim LinkTypeList As ISmLookUpObjects
        Dim UsrPrjRelClassId As Integer
        Dim rowUser As DataRow
        Dim SmSimpleQuery As ISmSimpleQuery

        Dim PMList As String = "" 'PM ori. objectid string
        Dim Participants As String = ""
        Dim PLList As String = "" 'PL ori. objectid string

        Dim User_Id As Integer

        Dim strHeadQuery As String = ""
        Dim i As Integer
        Dim j As Integer

        Dim UsrPrjRel As String

        Dim IsUserExistInPart As Boolean

        ' Get "Users" ClassId
        UserClassId = SmSession.MetaInfo.SmClassByName("Users").ClassId

        ' Lookup list that the CN_LINK_TYPE attribute of the users-project class refers to. Role
        ' unique names from GetUserRole are resolved against it to get the ids stored on each
        ' link.
        LinkTypeList = SmSession.ObjectStore.GetLookUpList(CType(SmSession.MetaInfo.SmClassByName(GetClassName(SmSession, Classes.UsersProject)).Attributes.ItemByName("CN_LINK_TYPE").ReferencedClassId, Short))

        SmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
        SmSimpleQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct

        ' The relation's class id and table name both come from the meta info through GetRealName,
        ' so the SQL below follows whichever table that class maps to.
        UsrPrjRelClassId = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "USR_PRJ_REL")).ClassId
        UsrPrjRel = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "USR_PRJ_REL")).TableName


        ' The b columns come from the users table and a.CN_LINK_TYPE from the relation row. The
        ' loop below reads results by column name, not by position.
        strHeadQuery = "SELECT b.object_id, b.login, b.cn_korean_name, b.first_name, b.last_name, b.user_title, b.user_division," & _
                   " b.CN_SKILL_CATEGORY1, b.CN_SKILL_CATEGORY2, a.CN_LINK_TYPE "

        strHeadQuery += " FROM " & UsrPrjRel & " a, users b"
        strHeadQuery += " WHERE a.class_id = " & UsrPrjRelClassId
        ' A link may store the project at either end, so the OR matches both directions. For
        ' project 500 and user 42, a row with object_id1 = 500 and object_id2 = 42 meets the first
        ' branch, and a row with object_id1 = 42 and object_id2 = 500 meets the second. The
        ' class_id tests tie the user end to the users row.
        strHeadQuery += " and ((a.object_id2 = b.object_id AND A.CLASS_ID2 = B.CLASS_ID AND a.object_id1 = " & ProjectObject.ObjectId & ")"
        strHeadQuery += " or   (a.object_id1 = b.object_id AND A.CLASS_ID1 = B.CLASS_ID AND a.object_id2 = " & ProjectObject.ObjectId & "))"
        SmSimpleQuery.QueryResult.Clear()
        SmSimpleQuery.MaxSelectedRecords = -1
        SmSimpleQuery.SelectStatement = strHeadQuery

        SmSimpleQuery.Run()

        Dim intRecordCount As Integer = SmSimpleQuery.QueryResult.RecordCount
        NumOfParticipant = 1
        NumOfParticipant = intRecordCount
        If intRecordCount > 0 Then
            For i = 0 To intRecordCount - 1
                User_Id = SmSimpleQuery.QueryResult.Value("OBJECT_ID", i)
                IsUserExistInPart = False
                ' Only dtPart is searched, so a repeated row is skipped only when that user is
                ' already listed as a participant. For example, user 42 returned twice with an
                ' engineer link type appears once, while rows already placed in dtPM or dtPL are
                ' not checked here.
                For j = 0 To dtPart.Rows.Count - 1
                    If (CInt(dtPart.Rows(j).Item("OBJECT_ID")) = User_Id) Then
                        IsUserExistInPart = True
                        Exit For
                    End If
                Next

                If Not IsUserExistInPart Then
                    ' The link type is compared first with the project-manager id and then with
                    ' the project-leader id from the lookup list. Any other value sends the user
                    ' to the participants table.
                    If SmSimpleQuery.QueryResult.Value("CN_LINK_TYPE", i) = LinkTypeList.ItemByUniqueName(GetUserRole(UserRole.ProjectManager)).Id Then
                        rowUser = dtPM.NewRow
                        rowUser(0) = SmSimpleQuery.QueryResult.ValueAsString("OBJECT_ID", i)
                        rowUser(1) = SmSimpleQuery.QueryResult.ValueAsString("LOGIN", i)
                        ' The display name is LAST_NAME, a comma and a space, then FIRST_NAME:
                        ' LAST_NAME 'L' and FIRST_NAME 'F' give 'L, F'.
                        rowUser(2) = SmSimpleQuery.QueryResult.ValueAsString("LAST_NAME", i) & ", " & SmSimpleQuery.QueryResult.ValueAsString("FIRST_NAME", i)
                        rowUser(3) = SmSimpleQuery.QueryResult.ValueAsString("USER_TITLE", i)
                        rowUser(4) = SmSimpleQuery.QueryResult.ValueAsString("USER_DIVISION", i)
                        rowUser(5) = "Project Manager"
                        rowUser(6) = SmSimpleQuery.QueryResult.ValueAsString("CN_SKILL_CATEGORY1", i)
                        rowUser(7) = SmSimpleQuery.QueryResult.ValueAsString("CN_SKILL_CATEGORY2", i)
                        rowUser(8) = False
                        ' Points SelectedUser at this row's user, because GetTaskNum on the next
                        ' line counts tasks for SelectedUser.ObjectId.
                        SelectedUser = SmSession.UserMetaInfo.GetUserObject(UserClassId, CInt(SmSimpleQuery.QueryResult.ValueAsString("OBJECT_ID", i)))
                        rowUser(9) = GetTaskNum()
                        dtPM.Rows.Add(rowUser)
                        ' Each id is appended after a comma, and a final comma is added after the
                        ' loop. Managers 12 and 34 give PMOriList ',12,34,', and no managers give
                        ' ','.
                        PMList += "," & rowUser(0)
                        ViewState("dtPart") = dtPart
                    ElseIf SmSimpleQuery.QueryResult.Value("CN_LINK_TYPE", i) = LinkTypeList.ItemByUniqueName(GetUserRole(UserRole.ProjectLeader)).Id Then
                        rowUser = dtPL.NewRow
                        rowUser(0) = SmSimpleQuery.QueryResult.ValueAsString("OBJECT_ID", i)
                        rowUser(1) = SmSimpleQuery.QueryResult.ValueAsString("LOGIN", i)
                        rowUser(2) = SmSimpleQuery.QueryResult.ValueAsString("LAST_NAME", i) & ", " & SmSimpleQuery.QueryResult.ValueAsString("FIRST_NAME", i)
                        rowUser(3) = SmSimpleQuery.QueryResult.ValueAsString("USER_TITLE", i)
                        rowUser(4) = SmSimpleQuery.QueryResult.ValueAsString("USER_DIVISION", i)
                        rowUser(5) = "Project Leader"
                        rowUser(6) = SmSimpleQuery.QueryResult.ValueAsString("CN_SKILL_CATEGORY1", i)
                        rowUser(7) = SmSimpleQuery.QueryResult.ValueAsString("CN_SKILL_CATEGORY2", i)
                        rowUser(8) = False
                        SelectedUser = SmSession.UserMetaInfo.GetUserObject(UserClassId, CInt(SmSimpleQuery.QueryResult.ValueAsString("OBJECT_ID", i)))
                        rowUser(9) = GetTaskNum()
                        dtPL.Rows.Add(rowUser)
                        PLList += "," & rowUser(0)
                        ViewState("dtPL") = dtPL
                        UserObjectIdPL = User_Id
                    Else
                        rowUser = dtPart.NewRow
                        rowUser(0) = SmSimpleQuery.QueryResult.ValueAsString("OBJECT_ID", i)
                        rowUser(1) = SmSimpleQuery.QueryResult.ValueAsString("LOGIN", i)
                        rowUser(2) = SmSimpleQuery.QueryResult.ValueAsString("LAST_NAME", i) & ", " & SmSimpleQuery.QueryResult.ValueAsString("FIRST_NAME", i)
                        rowUser(3) = SmSimpleQuery.QueryResult.ValueAsString("USER_TITLE", i)
                        rowUser(4) = SmSimpleQuery.QueryResult.ValueAsString("USER_DIVISION", i)
                        ' Every link type other than manager or leader ends up here, so the Role
                        ' column reads PMS Engineer whatever type is stored.
                        rowUser(5) = "PMS Engineer"
                        rowUser(6) = SmSimpleQuery.QueryResult.ValueAsString("CN_SKILL_CATEGORY1", i)
                        rowUser(7) = SmSimpleQuery.QueryResult.ValueAsString("CN_SKILL_CATEGORY2", i)
                        rowUser(8) = False
                        SelectedUser = SmSession.UserMetaInfo.GetUserObject(UserClassId, CInt(SmSimpleQuery.QueryResult.ValueAsString("OBJECT_ID", i)))
                        rowUser(9) = GetTaskNum()
                        dtPart.Rows.Add(rowUser)
                        Participants += "," & User_Id
                    End If
                End If

            Next
        End If

        ' Binding happens only after all rows are sorted. Because the repeaters keep no view
        ' state, this is the only place their rows come from.
        rptPM.DataSource = dtPM
        rptPM.DataBind()

        rptPL.DataSource = dtPL
        rptPL.DataBind()

        rptParticipants.DataSource = dtPart
        rptParticipants.DataBind()

        ' The Ori lists record what was just bound. Cur and Del are cleared, so a later save sees
        ' only ids placed in them after this render.
        PMOriList.Value = PMList & ","
        PMCurList.Value = ""
        PMDelList.Value = ""

        PLOriList.Value = PLList & ","
        PLCurList.Value = ""
        PLDelList.Value = ""

        PartOriList.Value = Participants & ","
        PartCurList.Value = ""
        PartDelList.Value = ""
    End Sub


    ''' <summary>
    ''' Counts the pms_taskuser rows that assign SelectedUser to tasks in tn_pms whose cn_project_id
    ''' is the current project; the project table name comes from the Projects class. A count query
    ''' without grouping always returns exactly one row, so row 0 is read directly, and a user with
    ''' no tasks gets 0.
    ''' </summary>
    Private Function GetTaskNum() As Integer
        Dim PMS_PRJ_REL_ClassId As Integer
        Dim SQLExpression As String = ""

        Dim SmSimpleQuery As ISmSimpleQuery

        PMS_PRJ_REL_ClassId = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PMS_PRJ_REL")).ClassId
        SmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery

        SmSimpleQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct

        SQLExpression += "select count(a.cn_task_id) as itm_cnt"
        SQLExpression += " from pms_taskuser a, tn_pms b, " & SmSession.MetaInfo.SmClassByName("Projects").TableName & " c"
        SQLExpression += " where b.object_id = a.cn_task_id and"
        SQLExpression += " c.object_id = b.cn_project_id and"
        SQLExpression += " a.cn_reluser_id = " & SelectedUser.ObjectId
        SQLExpression += " and c.object_id = " & ProjectObject.ObjectId

        SmSimpleQuery.SelectStatement = SQLExpression

        SmSimpleQuery.Run()
        GetTaskNum = SmSimpleQuery.QueryResult.Value("ITM_CNT", 0)

    End Function

    ''' <summary>
    ''' Applies the posted role changes. It parses six hidden lists into 1-based Collections and
    ''' deletes the first link for each removed id. Then, for each added id, it links the user or
    ''' retypes an existing link to that role, counting only links whose type actually changed. It
    ''' ends with an alert showing the counts and calls ShowProjectUser, so the repeaters and hidden
    ''' lists match the stored links.
    ''' </summary>
    Private Sub btnSave_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnSave.Click
        Dim i As Integer
        Dim LinkTypeList As ISmLookUpObjects
        Dim user As ISmObject
        Dim PMsNew As New Collection 'PM new user
        Dim PMsDel As New Collection 'PM del user
        Dim PLsNew As New Collection 'PL new user
        Dim PLsDel As New Collection 'PL del user


        ' Tested before the Try. If Page_Load failed in this request, ProjectObject may still be
        ' Nothing, so nothing is saved.
        If bExitPage Then Exit Sub
        Try
            Dim PartsNew As New Collection 'Participant new user
            Dim PartsDel As New Collection 'Participant del user

            Dim PMCurArray() As String
            Dim PMDelArray() As String
            Dim PLCurArray() As String
            Dim PLDelArray() As String
            Dim PartCurArray() As String
            Dim PartDelArray() As String

            flag = 1
            If Not (Request.Form("PMCurList") Is Nothing) Then
                ' Each list is expected to start with a separator. Mid(..., 2) drops the first
                ' character before the split, so ',12,34' yields '12' and '34'. A value of ',' or
                ' an empty value leaves nothing after trimming and adds no ids.
                If Not (Mid(Request.Form("PMCurList"), 2).Trim = "") Then
                    PMCurArray = Mid(Request.Form("PMCurList"), 2).Trim.Split(",")
                    If Not (PMCurArray Is Nothing) Then
                        For i = 0 To PMCurArray.Length - 1
                            PMsNew.Add(PMCurArray(i))
                        Next
                    End If
                End If
            End If
            If Not (Request.Form("PMDelList") Is Nothing) Then
                If Not (Mid(Request.Form("PMDelList"), 2).Trim = "") Then
                    PMDelArray = Mid(Request.Form("PMDelList"), 2).Trim.Split(",")
                    If Not (PMDelArray Is Nothing) Then
                        For i = 0 To PMDelArray.Length - 1
                            PMsDel.Add(PMDelArray(i))
                        Next
                    End If
                End If
            End If
            ' The leader lists are parsed the same way: the Cur lists feed the add loops and the
            ' Del lists feed the delete loops.
            If Not (Request.Form("PLCurList") Is Nothing) Then
                If Not (Mid(Request.Form("PLCurList"), 2).Trim = "") Then
                    PLCurArray = Mid(Request.Form("PLCurList"), 2).Trim.Split(",")
                    If Not (PLCurArray Is Nothing) Then
                        For i = 0 To PLCurArray.Length - 1
                            PLsNew.Add(PLCurArray(i))
                        Next
                    End If
                End If
            End If
            If Not (Request.Form("PLDelList") Is Nothing) Then
                If Not (Mid(Request.Form("PLDelList"), 2).Trim = "") Then
                    PLDelArray = Mid(Request.Form("PLDelList"), 2).Trim.Split(",")
                    If Not (PLDelArray Is Nothing) Then
                        For i = 0 To PLDelArray.Length - 1
                            PLsDel.Add(PLDelArray(i))
                        Next
                    End If
                End If
            End If

            ' The participant lists are parsed the same way as the manager and leader lists.
            If Not Request.Form("PartCurList") Is Nothing Then
                If Not (Mid(Request.Form("PartCurList"), 2).Trim = "") Then
                    PartCurArray = Mid(Request.Form("PartCurList"), 2).Trim.Split(",")
                    If Not (PartCurArray Is Nothing) Then
                        For i = 0 To PartCurArray.Length - 1
                            PartsNew.Add(PartCurArray(i))
                        Next
                    End If
                End If
            End If
            If Not Request.Form("PartDelList") Is Nothing Then
                If Not (Mid(Request.Form("PartDelList"), 2).Trim = "") Then
                    PartDelArray = Mid(Request.Form("PartDelList"), 2).Trim.Split(",")
                    If Not (PartDelArray Is Nothing) Then
                        For i = 0 To PartDelArray.Length - 1
                            PartsDel.Add(PartDelArray(i))
                        Next
                    End If
                End If
            End If

            Dim Prj As ISmObject
            Prj = ProjectObject
            Dim prjuserrel As ISmObject
            Dim projuserrel As ISmObjects
            Dim dftBhv As ISmBehavior
            ' All settings go on a clone of the store's DefaultBehavior. Authorization is checked,
            ' no confirmation is asked and scripts are not run for the deletes, links and updates
            ' below.
            dftBhv = SmSession.ObjectStore.DefaultBehavior.Clone
            dftBhv.CheckAuthorization = True
            dftBhv.ConfirmOperations = ConfirmOperationEnum.coConfirmNone
            dftBhv.InvokeScripts = False

            ' Counters for the closing alert. Deleted grows by one for each link removed; Added
            ' grows by one for each link whose CN_LINK_TYPE is set to a new value.
            Dim UsrProjRelAdded As Integer = 0
            Dim UsrProjRelDeleted As Integer = 0
            ' All deletions run before any additions, and Collections are 1-based, hence 1 To
            ' Count. A user moved from manager to participant is in PMDelList and PartCurList: the
            ' old link is deleted first, and the participant loop then finds no link and creates
            ' one. If the order were reversed, the newly created link would be the one deleted.
            For i = 1 To PMsDel.Count
                ' Finds links of the users-project class between this project and the listed user
                ' id. CType to Integer throws on a non-numeric id, and the Catch turns that into
                ' an alert.
                projuserrel = SmSession.ObjectStore.RetrieveGeneralLinks(CType(SmSession.MetaInfo.SmClassByName(GetClassName(SmSession, Classes.UsersProject)).ClassId, Integer), _
                        CType(Prj.ClassId, Integer), _
                        Prj.ObjectId, _
                        CType(SmSession.MetaInfo.SmClassByName(GetClassName(SmSession, Classes.Users)).ClassId, Integer), _
                        CType(PMsDel(i), Integer))

                If Not (projuserrel Is Nothing) Then
                    If projuserrel.Count > 0 Then
                        user = SmSession.ObjectStore.RetrieveObject(CType(SmSession.MetaInfo.SmClassByName(GetClassName(SmSession, Classes.Users)).ClassId, Integer), CType(PMsDel(i), Integer)).Clone
                        ' Only the first matching link is deleted. If the user has more than one
                        ' link to the project, the others remain and the user is still listed on
                        ' the next render.
                        projuserrel(0).DeleteEx(dftBhv)
                        UsrProjRelDeleted = UsrProjRelDeleted + 1
                    End If
                End If
            Next

            For i = 1 To PLsDel.Count
                projuserrel = SmSession.ObjectStore.RetrieveGeneralLinks(CType(SmSession.MetaInfo.SmClassByName(GetClassName(SmSession, Classes.UsersProject)).ClassId, Integer), _
                        CType(Prj.ClassId, Integer), _
                        Prj.ObjectId, _
                        CType(SmSession.MetaInfo.SmClassByName(GetClassName(SmSession, Classes.Users)).ClassId, Integer), _
                        CType(PLsDel(i), Integer))

                If Not (projuserrel Is Nothing) Then
                    If projuserrel.Count > 0 Then
                        user = SmSession.ObjectStore.RetrieveObject(CType(SmSession.MetaInfo.SmClassByName(GetClassName(SmSession, Classes.Users)).ClassId, Integer), CType(PLsDel(i), Integer)).Clone
                        projuserrel(0).DeleteEx(dftBhv)
                        UsrProjRelDeleted = UsrProjRelDeleted + 1
                    End If
                End If
            Next

            For i = 1 To PartsDel.Count
                projuserrel = SmSession.ObjectStore.RetrieveGeneralLinks(CType(SmSession.MetaInfo.SmClassByName(GetClassName(SmSession, Classes.UsersProject)).ClassId, Integer), _
                        CType(Prj.ClassId, Integer), _
                        Prj.ObjectId, _
                        CType(SmSession.MetaInfo.SmClassByName(GetClassName(SmSession, Classes.Users)).ClassId, Integer), _
                        CType(PartsDel(i), Integer))

                If Not (projuserrel Is Nothing) Then
                    If projuserrel.Count > 0 Then
                        user = SmSession.ObjectStore.RetrieveObject(CType(SmSession.MetaInfo.SmClassByName(GetClassName(SmSession, Classes.Users)).ClassId, Integer), CType(PartsDel(i), Integer)).Clone
                        projuserrel(0).DeleteEx(dftBhv)
                        UsrProjRelDeleted = UsrProjRelDeleted + 1
                    End If
                End If
            Next


            LinkTypeList = SmSession.ObjectStore.GetLookUpList(CType(SmSession.MetaInfo.SmClassByName(GetClassName(SmSession, Classes.UsersProject)).Attributes.ItemByName("CN_LINK_TYPE").ReferencedClassId, Short))

            For i = 1 To PMsNew.Count
                projuserrel = SmSession.ObjectStore.RetrieveGeneralLinks(CType(SmSession.MetaInfo.SmClassByName(GetClassName(SmSession, Classes.UsersProject)).ClassId, Integer), _
                        CType(Prj.ClassId, Integer), _
                        Prj.ObjectId, _
                        CType(SmSession.MetaInfo.SmClassByName(GetClassName(SmSession, Classes.Users)).ClassId, Integer), _
                        CType(PMsNew(i), Integer))

                ' When there is no link yet (Nothing or an empty collection), one is created from
                ' the project to the user with the shared behavior. An existing link is cloned and
                ' retrieved, so the comparison below sees its stored CN_LINK_TYPE.
                If (projuserrel Is Nothing) Then
                    prjuserrel = Prj.LinkOneLevelEx(CType(SmSession.MetaInfo.SmClassByName(GetClassName(SmSession, Classes.UsersProject)).ClassId, Integer), _
                        SmSession.ObjectStore.RetrieveObject(CType(SmSession.MetaInfo.SmClassByName(GetClassName(SmSession, Classes.Users)).ClassId, Integer), _
                        CType(PMsNew(i), Integer)), _
                        Nothing, _
                        dftBhv)
                ElseIf projuserrel.Count = 0 Then
                    prjuserrel = Prj.LinkOneLevelEx(CType(SmSession.MetaInfo.SmClassByName(GetClassName(SmSession, Classes.UsersProject)).ClassId, Integer), _
                        SmSession.ObjectStore.RetrieveObject(CType(SmSession.MetaInfo.SmClassByName(GetClassName(SmSession, Classes.Users)).ClassId, Integer), _
                        CType(PMsNew(i), Integer)), _
                        Nothing, _
                        dftBhv)
                Else
                    prjuserrel = projuserrel(0).Clone
                    prjuserrel.Retrieve()
                End If

                ' Only a change of type is written and counted. Adding a user who is already a
                ' manager writes nothing and leaves UsrProjRelAdded unchanged, while turning a
                ' participant into a manager updates the link and adds 1. A newly created link is
                ' counted only if its initial type differs from the manager id.
                If prjuserrel.Data.Value("CN_LINK_TYPE") <> LinkTypeList.ItemByUniqueName(GetUserRole(UserRole.ProjectManager)).Id Then
                    prjuserrel.Data.Value("CN_LINK_TYPE") = LinkTypeList.ItemByUniqueName(GetUserRole(UserRole.ProjectManager)).Id
                    prjuserrel.UpdateEx(dftBhv)
                    UsrProjRelAdded = UsrProjRelAdded + 1
                End If
            Next

            ' Leaders go through the same steps as managers (find or link, then retype) with the
            ' project-leader link type.
            For i = 1 To PLsNew.Count
                projuserrel = SmSession.ObjectStore.RetrieveGeneralLinks(CType(SmSession.MetaInfo.SmClassByName(GetClassName(SmSession, Classes.UsersProject)).ClassId, Integer), _
                        CType(Prj.ClassId, Integer), _
                        Prj.ObjectId, _
                        CType(SmSession.MetaInfo.SmClassByName(GetClassName(SmSession, Classes.Users)).ClassId, Integer), _
                        CType(PLsNew(i), Integer))

                If (projuserrel Is Nothing) Then
                    prjuserrel = Prj.LinkOneLevelEx(CType(SmSession.MetaInfo.SmClassByName(GetClassName(SmSession, Classes.UsersProject)).ClassId, Integer), _
                        SmSession.ObjectStore.RetrieveObject(CType(SmSession.MetaInfo.SmClassByName(GetClassName(SmSession, Classes.Users)).ClassId, Integer), _
                        CType(PLsNew(i), Integer)), _
                        Nothing, _
                        dftBhv)
                ElseIf projuserrel.Count = 0 Then
                    prjuserrel = Prj.LinkOneLevelEx(CType(SmSession.MetaInfo.SmClassByName(GetClassName(SmSession, Classes.UsersProject)).ClassId, Integer), _
                        SmSession.ObjectStore.RetrieveObject(CType(SmSession.MetaInfo.SmClassByName(GetClassName(SmSession, Classes.Users)).ClassId, Integer), _
                        CType(PLsNew(i), Integer)), _
                        Nothing, _
                        dftBhv)
                Else
                    prjuserrel = projuserrel(0).Clone
                    prjuserrel.Retrieve()
                End If

                If prjuserrel.Data.Value("CN_LINK_TYPE") <> LinkTypeList.ItemByUniqueName(GetUserRole(UserRole.ProjectLeader)).Id Then
                    prjuserrel.Data.Value("CN_LINK_TYPE") = LinkTypeList.ItemByUniqueName(GetUserRole(UserRole.ProjectLeader)).Id
                    prjuserrel.UpdateEx(dftBhv)
                    UsrProjRelAdded = UsrProjRelAdded + 1
                End If
            Next

            ' Participants get the PMSEngineer link type. Because this loop runs after the manager
            ' and leader loops, an id that is in both a manager or leader Cur list and this list
            ' ends with the engineer type and is counted twice.
            For i = 1 To PartsNew.Count
                projuserrel = SmSession.ObjectStore.RetrieveGeneralLinks(CType(SmSession.MetaInfo.SmClassByName(GetClassName(SmSession, Classes.UsersProject)).ClassId, Integer), _
                                        CType(Prj.ClassId, Integer), _
                                        Prj.ObjectId, _
                                        CType(SmSession.MetaInfo.SmClassByName(GetClassName(SmSession, Classes.Users)).ClassId, Integer), _
                                        CType(PartsNew(i), Integer))

                If (projuserrel Is Nothing) Then
                    prjuserrel = Prj.LinkOneLevelEx(CType(SmSession.MetaInfo.SmClassByName(GetClassName(SmSession, Classes.UsersProject)).ClassId, Integer), _
                        SmSession.ObjectStore.RetrieveObject(CType(SmSession.MetaInfo.SmClassByName(GetClassName(SmSession, Classes.Users)).ClassId, Integer), _
                        CType(PartsNew(i), Integer)), _
                        Nothing, _
                        dftBhv)
                ElseIf projuserrel.Count = 0 Then
                    prjuserrel = Prj.LinkOneLevelEx(CType(SmSession.MetaInfo.SmClassByName(GetClassName(SmSession, Classes.UsersProject)).ClassId, Integer), _
                        SmSession.ObjectStore.RetrieveObject(CType(SmSession.MetaInfo.SmClassByName(GetClassName(SmSession, Classes.Users)).ClassId, Integer), _
                        CType(PartsNew(i), Integer)), _
                        Nothing, _
                        dftBhv)
                Else
                    prjuserrel = projuserrel(0).Clone
                    prjuserrel.Retrieve()
                End If

                If prjuserrel.Data.Value("CN_LINK_TYPE") <> LinkTypeList.ItemByUniqueName(GetUserRole(UserRole.PMSEngineer)).Id Then
                    prjuserrel.Data.Value("CN_LINK_TYPE") = LinkTypeList.ItemByUniqueName(GetUserRole(UserRole.PMSEngineer)).Id
                    prjuserrel.UpdateEx(dftBhv)
                    UsrProjRelAdded = UsrProjRelAdded + 1
                End If
            Next

            ' Two changed or new links and one removal produce '2 members have been added to the
            ' project.' and '1 members have been removed from the project.' on two lines; the \n
            ' is written into the JavaScript string as an escape.
            If UsrProjRelAdded > 0 Or UsrProjRelDeleted > 0 Then
                Response.Write("<script language='javascript'>alert('" & CType(UsrProjRelAdded, String) & " " & SmartProjectGetTranslatedMessage(MyNlsUtility, _
                            "PAGESETPARTICIPANTS.ALERTMSG7", _
                            "members have been added to the project.") & "\n" & CType(UsrProjRelDeleted, String) & " " & SmartProjectGetTranslatedMessage(MyNlsUtility, _
                            "PAGESETPARTICIPANTS.ALERTMSG8", _
                            "members have been removed from the project.") & "')" & "</" + "script>")

            Else
                ' When nothing changed, including a post whose Cur and Del lists are all empty,
                ' the 'Not Changed' message is shown instead.
                Response.Write("<script language='javascript'>alert('" & SmartProjectGetTranslatedMessage(MyNlsUtility, _
                        "PAGESETPARTICIPANTS.ALERTMSG9", _
                        "Not Changed. Save Canceled.") & "')" & "</" + "script>")
            End If

            ' Refreshes the project object before the lists are rebuilt from the links just
            ' changed.
            ProjectObject.Retrieve()

            ' Rebinding resets the Ori lists to the saved state and clears Cur and Del, so
            ' clicking Save again without edits changes nothing.
            ShowProjectUser()

        Catch ex As Exception
            SmShowAlert(Page, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' For each schedule linked to the project, calls the get_expand_pms procedure, then sets
    ''' tn_pms.user_object_id to rObjectIdPL for that schedule and for every son_object_id in
    ''' pms_expand rows tagged with this session's name. Schedules are found through the PMS_PRJ_REL
    ''' table in both link directions. The session's pms_expand rows are deleted at the end, and the
    ''' function returns 0.
    ''' </summary>
    Private Function ChangeScheduleOwner(ByVal rProjectObject As ISmObject, ByVal rObjectIdPL As Long) As Integer
        Dim strQuery As String = ""
        Dim ScheduleClassId As Integer
        Dim SmSimpleQuery As ISmSimpleQuery
        Dim i As Integer
        Dim result As DatabaseOperationResultEnum

        ScheduleClassId = SmSession.MetaInfo.SmClassByName("Schedule").ClassId
        SmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
        SmSimpleQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct

        ' The UNION covers both directions: the schedule is object_id2 when the project is end 1
        ' and object_id1 when the project is end 2. Both are aliased object_id, so one column is
        ' read below.
        strQuery = "select object_id2 as object_id from " & SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PMS_PRJ_REL")).TableName
        strQuery = strQuery & " where class_id1 = " & rProjectObject.ClassId
        strQuery = strQuery & " and object_id1 = " & rProjectObject.ObjectId
        strQuery = strQuery & " and class_id2 = " & ScheduleClassId
        strQuery = strQuery & " union"

        strQuery = strQuery & " select object_id1 as object_id from " & SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PMS_PRJ_REL")).TableName
        strQuery = strQuery & " where class_id2 = " & rProjectObject.ClassId
        strQuery = strQuery & " and object_id2 = " & rProjectObject.ObjectId
        strQuery = strQuery & " and class_id1 = " & ScheduleClassId

        SmSimpleQuery.SelectStatement = strQuery

        SmSimpleQuery.Run()
        If SmSimpleQuery.QueryResult.RecordCount > 0 Then
            For i = 0 To SmSimpleQuery.QueryResult.RecordCount - 1
                ' The call syntax depends on the database: exec with bare arguments on SQL Server,
                ' call with a bracketed list on Oracle. The arguments are the schedule id, the
                ' current user id and the session name.
                If SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeMSSQLServer Then
                    strQuery = "exec get_expand_pms " & CStr(SmSimpleQuery.QueryResult.Value("OBJECT_ID", i)) & ","
                    strQuery = strQuery & SmSession.UserMetaInfo.UserId & ","
                    strQuery = strQuery & "'" & SmSession.SessionName & "'"
                ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeOracle Then
                    strQuery = "call get_expand_pms (" & CStr(SmSimpleQuery.QueryResult.Value("OBJECT_ID", i)) & ","
                    strQuery = strQuery & SmSession.UserMetaInfo.UserId & ", '" & SmSession.SessionName & "')"
                End If

                result = SmSession.DatabaseConnection.ExecSQL3(strQuery)
                ' Each statement is committed at once, so the update that follows can read the
                ' rows in pms_expand, and schedules already handled stay updated if a later one
                ' fails.
                SmSession.DatabaseConnection.TransactionCommit()

                ' set the new PL to all expanded schedules
                If SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeMSSQLServer Then
                    ' The SQL Server form joins tn_pms to a derived table; the Oracle form uses IN
                    ' with a subquery that selects from dual. Both add the schedule id itself to
                    ' the son_object_id rows, so schedule 900 with rows 901 and 902 in pms_expand
                    ' updates 900, 901 and 902.
                    strQuery = "update tn_pms set user_object_id = " & rObjectIdPL
                    strQuery = strQuery & " from (select son_object_id from pms_expand"
                    strQuery = strQuery & " where Session_name = '" & SmSession.SessionName & "'"
                    strQuery = strQuery & " union all "
                    strQuery = strQuery & " select " & CStr(SmSimpleQuery.QueryResult.Value("OBJECT_ID", i)) & " as son_object_id"
                    strQuery = strQuery & " ) x"
                    strQuery = strQuery & " where tn_pms.object_id = x.son_object_id"
                ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeOracle Then
                    strQuery = "update tn_pms set user_object_id = " & rObjectIdPL
                    strQuery = strQuery & " where object_id in (select son_object_id from pms_expand" & " where Session_name = '" & SmSession.SessionName & "'"
                    strQuery = strQuery & " union all " & " select " & CStr(SmSimpleQuery.QueryResult.Value("OBJECT_ID", i)) & " as son_object_id from dual)"
                End If

                result = SmSession.DatabaseConnection.ExecSQL3(strQuery)
                SmSession.DatabaseConnection.TransactionCommit()
            Next
            ' Runs once after all schedules are done and removes only rows tagged with this
            ' session's name, leaving other sessions' rows in pms_expand alone.
            strQuery = "delete from pms_expand"
            strQuery = strQuery & " where session_name = '" & SmSession.SessionName & "'"
            result = SmSession.DatabaseConnection.ExecSQL3(strQuery)
            SmSession.DatabaseConnection.TransactionCommit()
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Moves FromUser's place on the project to ToUser. It deletes FromUser's first link, links
    ''' ToUser or reuses ToUser's existing link, and sets that link's type to the one from
    ''' GetUserRole(Role). It then moves FromUser's unfinished task assignments to ToUser. The click
    ''' handlers ignore the returned value.
    ''' </summary>
    Private Function ReplaceOwner(ByVal ProjectObject As ISmObject, _
            ByVal FromUser As Long, _
            ByVal ToUser As Long, _
            ByVal Role As Integer) As Integer

        ' These locals are declared without types, so calls on them are late-bound and resolved at
        ' run time.
        Dim strQuery
        Dim success As Integer

        Dim Behavior
        Dim LinkTypeList
        Dim PrjUserRel
        Dim PrjUserRelNew

        Behavior = SmSession.ObjectStore.DefaultBehavior.Clone
        Behavior.CheckAuthorization = True
        Behavior.ConfirmOperations = ConfirmOperationEnum.coConfirmNone
        Behavior.InvokeScripts = False

        ' FromUser is unlinked before ToUser is looked up. When both ids are the same and the user
        ' has a single link, that link is deleted and then recreated with the new role.
        PrjUserRel = SmSession.ObjectStore.RetrieveGeneralLinks(CType(SmSession.MetaInfo.SmClassByName(GetClassName(SmSession, Classes.UsersProject)).ClassId, Integer), _
                ProjectObject.ClassId, _
                ProjectObject.ObjectId, _
                CType(SmSession.MetaInfo.SmClassByName(GetClassName(SmSession, Classes.Users)).ClassId, Integer), _
                CType(FromUser, Integer))
        If Not PrjUserRel Is Nothing Then
            If PrjUserRel.Count > 0 Then
                PrjUserRel(0).DeleteEx(Behavior)
            End If
        End If

        LinkTypeList = SmSession.ObjectStore.GetLookUpList(CType(SmSession.MetaInfo.SmClassByName(GetClassName(SmSession, Classes.UsersProject)).Attributes.ItemByName("CN_LINK_TYPE").ReferencedClassId, Short))
        PrjUserRel = SmSession.ObjectStore.RetrieveGeneralLinks(CType(SmSession.MetaInfo.SmClassByName(GetClassName(SmSession, Classes.UsersProject)).ClassId, Integer), _
                    ProjectObject.ClassId, _
                    ProjectObject.ObjectId, _
                    CType(SmSession.MetaInfo.SmClassByName(GetClassName(SmSession, Classes.Users)).ClassId, Integer), _
                    CType(ToUser, Integer))
        If PrjUserRel Is Nothing Then
            PrjUserRelNew = ProjectObject.LinkOneLevelEx( _
                        CType(SmSession.MetaInfo.SmClassByName( _
                            GetClassName(SmSession, Classes.UsersProject)).ClassId, Integer), _
                        SmSession.ObjectStore.RetrieveObject( _
                            CType(SmSession.MetaInfo.SmClassByName( _
                                GetClassName(SmSession, Classes.Users)).ClassId, _
                                Integer), CType(ToUser, Integer)), _
                        Nothing, _
                        Behavior)
        ElseIf PrjUserRel.Count = 0 Then
            PrjUserRelNew = ProjectObject.LinkOneLevelEx( _
                        CType(SmSession.MetaInfo.SmClassByName( _
                            GetClassName(SmSession, Classes.UsersProject)).ClassId, Integer), _
                        SmSession.ObjectStore.RetrieveObject( _
                            CType(SmSession.MetaInfo.SmClassByName( _
                                GetClassName(SmSession, Classes.Users)).ClassId, _
                                Integer), CType(ToUser, Integer)), _
                        Nothing, _
                        Behavior)
        Else
            PrjUserRelNew = PrjUserRel(0).Clone
            PrjUserRelNew.Retrieve()
        End If

        ' As in btnSave_Click, the link is updated only when its type differs from the target
        ' role.
        If PrjUserRelNew.Data.Value("CN_LINK_TYPE") <> LinkTypeList.ItemByUniqueName(GetUserRole(Role)).Id Then
            PrjUserRelNew.Data.Value("CN_LINK_TYPE") = LinkTypeList.ItemByUniqueName(GetUserRole(Role)).Id
            PrjUserRelNew.UpdateEx(Behavior)
        End If


        ' Moves only tasks of this project whose CN_PROGRESS is below 100. If user 7 holds tasks
        ' at 40 and 100 and is replaced by user 9, only the task at 40 is reassigned. The outer
        ' CN_RELUSER_ID test leaves other users' rows on the same tasks unchanged.
        strQuery = "UPDATE PMS_TASKUSER SET CN_RELUSER_ID = " & ToUser.ToString & " WHERE CN_TASK_ID IN (SELECT P.OBJECT_ID FROM TN_PMS P, PMS_TASKUSER T"
        strQuery += " WHERE P.OBJECT_ID = T.CN_TASK_ID And P.CN_PROGRESS < 100 And P.CN_PROJECT_ID = " _
                + ProjectObject.ObjectId.ToString _
                + " And T.CN_RELUSER_ID = " _
                + FromUser.ToString + ") AND CN_RELUSER_ID = " + FromUser.ToString

        SmSession.DatabaseConnection.ExecSQL3(strQuery)
        SmSession.DatabaseConnection.TransactionCommit()

        Return success
    End Function

    ''' <summary>
    ''' hidSelected holds the user being replaced and hidToReplace the replacement; both must be
    ''' non-empty or nothing changes. This handler passes role 0.
    ''' </summary>
    Protected Sub btnReplacePM_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnReplacePM.Click
        If bExitPage Then Exit Sub
        If Request.Form("hidSelected") <> "" Then
            If Request.Form("hidToReplace") <> "" Then
                ReplaceOwner(ProjectObject, _
                        CType(Request.Form("hidSelected"), Long), _
                        CType(Request.Form("hidToReplace"), Long), _
                        0)
            End If
        End If
        ' Runs even when nothing was replaced, because without it the repeaters, which keep no
        ' view state, would render empty on this postback.
        ShowProjectUser()
    End Sub

    ''' <summary>
    ''' Same steps as the manager replace, passing role 1, and it always rebinds afterwards.
    ''' </summary>
    Protected Sub btnReplacePL_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnReplacePL.Click
        If bExitPage Then Exit Sub
        If Request.Form("hidSelected") <> "" Then
            If Request.Form("hidToReplace") <> "" Then
                ReplaceOwner(ProjectObject, _
                        CType(Request.Form("hidSelected"), Long), _
                        CType(Request.Form("hidToReplace"), Long), _
                        1)
            End If
        End If

        ShowProjectUser()
    End Sub

    ''' <summary>
    ''' Same steps as the manager replace, passing role 2, and it always rebinds afterwards.
    ''' </summary>
    Protected Sub btnReplaceEng_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnReplaceEng.Click
        If bExitPage Then Exit Sub
        If Request.Form("hidSelected") <> "" Then
            If Request.Form("hidToReplace") <> "" Then
                ReplaceOwner(ProjectObject, _
                        CType(Request.Form("hidSelected"), Long), _
                        CType(Request.Form("hidToReplace"), Long), _
                        2)
            End If
        End If
        ShowProjectUser()
    End Sub

    ''' <summary>
    ''' Pairs a user object id with a flag marking it as deleted.
    ''' </summary>
    Private Class Participant
        Public object_id As Long
        Public deleted As Boolean

        Public Sub New(ByVal _object_id As Long, ByVal _deleted As Boolean)
            object_id = _object_id
            deleted = _deleted
        End Sub
    End Class

End Class
