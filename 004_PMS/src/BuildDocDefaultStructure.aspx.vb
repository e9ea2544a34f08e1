' Runs a web page that copies a document default structure from a chosen source project into a
' target project named in the query string. Page_Load loads the session, license, authorization
' and target project on every request. On the first request it also fills the group list, then
' calls cboSourceGroup_SelectedIndexChanged, which fills the project list by a recursive walk in
' GetAllProjects. btnStart_Click reads the project code from the selected entry, retrieves that
' project and passes both projects to DOCClass. Page fields are rebuilt on each request, so the
' click handlers depend on Page_Load running first, which ASP.NET ensures because Load comes
' before postback events.
#Region "Imports"
Imports SmarTeam.Std.Foundation
Imports smarTeam.Std.Foundation.Specialized
Imports SmarTeam.Std.WebControls
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmUtil
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports ISPLI0BPALUMLib

Imports SmarTeam.Std.Interop.SmarTeam.SmartFlow
Imports PMS.PMSModule
#End Region

Public Class BuildDocDefaultStructure
    Inherits System.Web.UI.Page

    '--- Global data members and objects
    Dim SmSession As SmSession

    ''' <summary>
    ''' Created in Page_Load on each request and reused by the click handlers for translated
    ''' messages.
    ''' </summary>
    Private MyNlsUtility As NlsUtility

    ''' <summary>
    ''' Assigned only in btnStart_Click, from the project selected in cboSourceProject.
    ''' </summary>
    Dim SourceProject As ISmObject
    ''' <summary>
    ''' Retrieved from the oid and cid query values in Page_Load on every request, postbacks
    ''' included. The group handler uses its ObjectId to keep the target out of the source list.
    ''' </summary>
    Dim TargetProject As ISmObject
    ''' <summary>
    ''' Set when any step of Page_Load throws. btnStart_Click then returns at once, so the build
    ''' never runs without a session or target.
    ''' </summary>
    Dim LoadFailed As Boolean = False

#Region "Web Form Designer Generated Code"

    Protected WithEvents lblPageSubject As System.Web.UI.WebControls.Label
    Protected WithEvents lblPageNav As System.Web.UI.WebControls.Label
    Protected WithEvents btnStart As System.Web.UI.WebControls.ImageButton
    Protected WithEvents btnCancel As System.Web.UI.WebControls.ImageButton
    Protected WithEvents lblSourceProject As System.Web.UI.WebControls.Label
    Protected WithEvents lblProjectGroup As System.Web.UI.WebControls.Label
    Protected WithEvents cboSourceGroup As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblProject As System.Web.UI.WebControls.Label
    Protected WithEvents cboSourceProject As System.Web.UI.WebControls.DropDownList
    Protected WithEvents lblTargetProject As System.Web.UI.WebControls.Label
    Protected WithEvents lblProjectID As System.Web.UI.WebControls.Label
    Protected WithEvents lblDestProjectID As System.Web.UI.WebControls.Label
    Protected WithEvents lblProjectName As System.Web.UI.WebControls.Label
    Protected WithEvents lblDestProjectName As System.Web.UI.WebControls.Label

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

#End Region

    Protected Const ERR_NONE = 0
    Protected Const ERR_GEN = 1
    ''' <summary>
    ''' Protected so the page markup can reach it; Page_Load fills it with the translated
    ''' confirmation text.
    ''' </summary>
    Protected sAlertMsg3 As String

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' These three headers stop browser and proxy caching, so every open of the page runs
            ' the load again and rebuilds the lists.
            Response.AddHeader("Cache-Control", "no-cache")
            Response.AddHeader("Expires", "-1")
            Response.AddHeader("Pragma", "no-cache")
            ' A false value returned from an onclick handler cancels the button's submit, so the
            ' named script functions decide whether a postback happens.
            Me.btnStart.Attributes.Add("onclick", "return fnStart()")
            Me.btnCancel.Attributes.Add("onclick", "return fnCancel()")

            ' The query strings are converted implicitly to numbers. A non-numeric value throws
            ' here, and the catch below then sets LoadFailed.
            Dim ProjectsID As Long = Request.QueryString("oid")
            Dim ProjectsClassID As Integer = Request.QueryString("cid")
            Dim strNavBar As String
            Dim strNavBarBack As String = Request.QueryString("nb")
            '[Up Link]
            MyNlsUtility = New NlsUtility


            ' The subject and the navigation label use the same message key; the navigation label
            ' may get a breadcrumb prefix below.
            Me.lblPageSubject.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEBUILDDOCDEFAULTSTRUCTURE.PAGESUBJECT", "Documents Copy")
            Me.lblPageNav.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEBUILDDOCDEFAULTSTRUCTURE.PAGESUBJECT", "Documents Copy")
            If strNavBarBack <> "" Then
                ' The breadcrumb from the query string is HTML-encoded, so it shows as text and
                ' not as markup, before ">" joins it to the page name.
                Me.lblPageNav.Text = HttpUtility.HtmlEncode(strNavBarBack) & ">" & Me.lblPageNav.Text
            End If
            Me.lblSourceProject.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEBUILDDOCDEFAULTSTRUCTURE.LBLSOURCEPROJECT", "Source Project")
            Me.lblProjectGroup.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEBUILDDOCDEFAULTSTRUCTURE.LBLPROJECTGROUP", "Project Group")
            Me.lblProject.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEBUILDDOCDEFAULTSTRUCTURE.LBLPROJECT", "Project")
            Me.lblTargetProject.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEBUILDDOCDEFAULTSTRUCTURE.LBLTARGETPROJECT", "Target Project")
            Me.lblProjectID.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEBUILDDOCDEFAULTSTRUCTURE.LBLPROJECTID", "Project ID")
            Me.lblProjectName.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEBUILDDOCDEFAULTSTRUCTURE.LBLPROJECTNAME", "Project Name")

            '------------------------
            ' INITIALIZATION
            '------------------------

            sAlertMsg3 = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEBUILDDOCDEFAULTSTRUCTURE.ALERTMSG3", "Building Document Default Structure?")

            '------------------------
            ' Perisitency Manager 
            ' handling the Window Session 
            '------------------------

            Me.SmSession = CType(SessionUtility.SmSession, SmSession)

            Dim sRes As String
            ' Any result other than the fixed marker string stops the load, and the returned text
            ' is added to the license message.
            sRes = IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)
            If sRes <> "iTiSoK" Then
                Throw New Exception(SmartProjectGetTranslatedMessage(MyNlsUtility, "LBLLICENSE", "It is faild to get license.") & " : " & sRes)
            End If

            ' Init
            TargetProject = SmSession.ObjectStore.RetrieveObject(ProjectsClassID, ProjectsID)

            ' The authorization check runs against the target project with argument 2, and a False
            ' result stops the load.
            If CheckAuthorization(SmSession, TargetProject, 2) = False Then
                Throw New Exception(SmartProjectGetTranslatedMessage(MyNlsUtility, "AUTHORIZATION.ALERTMSG", "You don't have permission. Contact system administrator."))
            End If

            ' On postbacks the dropdowns keep their items and selection through view state, so the
            ' queries run only on the first request.
            If Not IsPostBack Then
                Dim sSql As String = ""
                Dim sTempSource As String = ""
                Dim sCode, sName As String
                Dim nProjectClassID As Integer
                Dim SmSimpleQuery As ISmSimpleQuery
                Dim nCounter, nCount As Integer

                ' Logical names go through GetRealName to reach the real class and column names.
                ' The group folder class id limits the query to group rows.
                nProjectClassID = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PRJ_FOLDER_CLASS")).ClassId
                SmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery()
                SmSimpleQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
                sSql = "select " & GetRealName(SmSession, "PRJ_CODE") & ", " & GetRealName(SmSession, "PRJ_NAME") & " from " & SmSession.MetaInfo.SmClassByName("Projects").TableName
                sSql = sSql & " where class_id = " & nProjectClassID
                ' The second selected column is the name, so "order by 2" sorts the groups by
                ' name.
                sSql = sSql & " order by 2"
                SmSimpleQuery.SelectStatement = sSql

                SmSimpleQuery.Run()
                nCount = SmSimpleQuery.QueryResult.RecordCount
                Me.cboSourceGroup.Items.Clear()
                If nCount > 0 Then
                    For nCounter = 0 To nCount - 1
                        ' Each item reads "code , name", for example "G01 , Plant". The group
                        ' handler splits this on the comma and takes element 0 as the code.
                        Me.cboSourceGroup.Items.Add(SmSimpleQuery.QueryResult.Value(GetRealName(SmSession, "PRJ_CODE"), nCounter) & " , " & SmSimpleQuery.QueryResult.Value(GetRealName(SmSession, "PRJ_NAME"), nCounter))
                    Next
                    Me.cboSourceGroup.SelectedIndex = 0
                    ' SelectedIndexChanged does not fire for a selection set in code, so the
                    ' handler is called directly to fill the project list for the first group.
                    cboSourceGroup_SelectedIndexChanged(Nothing, Nothing)
                End If
            End If
            ' The target labels are filled on every request, because labels set on a previous
            ' request are not relied on here.
            Me.lblDestProjectID.Text = CType(TargetProject.Data.Value(GetRealName(SmSession, "PRJ_CODE")), String)
            Me.lblDestProjectName.Text = CType(TargetProject.Data.Value(GetRealName(SmSession, "PRJ_NAME")), String)
        Catch ex As Exception
            LoadFailed = True
            SmShowAlert((Page), ex, False)
        End Try
    End Sub

    Private Sub cboSourceGroup_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboSourceGroup.SelectedIndexChanged
        Dim sSql As String = ""
        Dim sTempC() As String
        Dim sParents As String
        Dim sResult As String
        Dim ProjectsID As Long
        Dim SmSimpleQuery As ISmSimpleQuery
        Dim SmObject As ISmObject

        Try
            ' Only text before the first comma is read as the group code. A text without a comma
            ' gives one element, and the handler then does nothing.
            sTempC = Split(Me.cboSourceGroup.SelectedItem.Text, ",")
            If sTempC.Length() > 1 Then
                If sTempC(0) IsNot Nothing Then
                    sSql = "select object_id from " & SmSession.MetaInfo.SmClassByName("Projects").TableName
                    ' Single quotes in the code are doubled so the value stays inside the SQL
                    ' string literal.
                    sSql = sSql & " where " & GetRealName(SmSession, "PRJ_CODE") & " = '" & Replace(Trim(sTempC(0)), "'", "''") & "'"
                    SmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery()
                    SmSimpleQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
                    SmSimpleQuery.SelectStatement = sSql
                    SmSimpleQuery.Run()

                    ' The list is cleared before the lookup, so a group code with no matching row
                    ' leaves it empty.
                    Me.cboSourceProject.Items.Clear()
                    If SmSimpleQuery.QueryResult.RecordCount > 0 Then
                        ' Only the first matching row is used.
                        ProjectsID = CType(SmSimpleQuery.QueryResult.Value("OBJECT_ID", 0), Long)
                        SmObject = SmSession.ObjectStore.RetrieveObject(SmSession.MetaInfo.SmClassByName("Projects").ClassId, ProjectsID)
                        ' "." is the root of the path shown in each entry, so a nested leaf shows
                        ' as ". / Sub / Line A , P7".
                        sParents = "."
                        sResult = GetAllProjects(SmObject, Me.cboSourceProject, sParents, TargetProject.ObjectId)
                    End If
                End If
            End If
        Catch ex As Exception
            SmShowAlert((Page), ex, False)
        End Try

    End Sub

    '-----------------------------------------------------------
    ' Function: GetAllProjects
    ' Purpose : Retruns all projects daughter of the given project
    '-----------------------------------------------------------
    Function GetAllProjects(ByVal TempObject As ISmObject, ByRef ProjectsList As DropDownList, ByVal Parents As String, ByVal TargetID As Long) As Integer
        ' Walks the child tree depth-first. Children of the leaf project class become list
        ' entries, and all other children are searched again with their name added to the path.
        Dim SmObject As ISmObjects
        Dim SonObject As Object
        Dim Counter As Integer
        Dim ParentsResult As String
        Dim objQueryDef As ISmQueryDefinition
        Dim sResult As Integer
        Dim o As Object
        If TempObject Is Nothing Then
            Response.Write("AAA")
        End If

        objQueryDef = Nothing
        ' Passing Nothing as the query definition retrieves the children without a query
        ' definition.
        SmObject = TempObject.RetrieveChildren(objQueryDef)
        If SmObject.Count > 0 Then
            For Counter = 0 To SmObject.Count - 1
                o = SmObject.Item(Counter)
                ' The full object is retrieved so its name and code fields can be read.
                SonObject = SmSession.ObjectStore.RetrieveObject(o.ClassId, o.ObjectId)
                ' Example: the group has a folder "Sub" holding the leaf "Line A" with code P7.
                ' Parents goes from "." to ". / Sub", and the entry added is ". / Sub / Line A ,
                ' P7".
                If o.ClassId = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PRJ_LEAF_CLASS")).ClassId Then
                    ' Leaving out the target project means the source can never be the same
                    ' project as the target.
                    If TargetID <> SonObject.ObjectId Then
                        ProjectsList.Items.Add(Parents + " / " & SonObject.Data.ValueAsString(GetRealName(SmSession, "PRJ_NAME")) & " , " & SonObject.Data.ValueAsString(GetRealName(SmSession, "PRJ_CODE")))
                    End If
                Else
                    ParentsResult = Parents + " / " + SonObject.Data.ValueAsString(GetRealName(SmSession, "PRJ_NAME"))
                    sResult = GetAllProjects(o, ProjectsList, ParentsResult, TargetID)
                End If
            Next
        End If
    End Function

    Private Sub btnStart_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnStart.Click
        Dim sSql As String = ""
        Dim sTempC() As String
        Dim nProjectClassID As Integer
        Dim SmSimpleQuery As ISmSimpleQuery

        Try
            If LoadFailed Then Exit Sub
            ' The source is retrieved with the leaf project class id, the same class that
            ' GetAllProjects lists.
            nProjectClassID = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PRJ_LEAF_CLASS")).ClassId

            ' An empty selection or empty entry text is rejected before any parsing.
            If cboSourceProject.SelectedItem Is Nothing Then
                Throw New Exception(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWBSCOPY.ALERTMSG2", "Cannot get Project ID"))
            ElseIf cboSourceProject.SelectedItem.Text.Length = 0 Then
                Throw New Exception(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWBSCOPY.ALERTMSG2", "Cannot get Project ID"))
            End If

            ' The source list item text is "path / name , code", so the code is taken from the
            ' last element. The group list puts the code in element 0 instead.
            sTempC = Split(cboSourceProject.SelectedItem.Text, ",")
            If sTempC.Length() > 1 Then
                If sTempC(0) IsNot Nothing Then
                    sSql = "select object_id from " & SmSession.MetaInfo.SmClassByName("Projects").TableName
                    ' For ". / Sub / Line A , P7" the last element " P7" trims to "P7". Taking the
                    ' last element keeps this working when path names contain commas.
                    sSql = sSql & " where " & GetRealName(SmSession, "PRJ_CODE") & " = '" & Replace(Trim(sTempC(UBound(sTempC))), "'", "''") & "'"
                    SmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery()
                    SmSimpleQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
                    SmSimpleQuery.SelectStatement = sSql
                    SmSimpleQuery.Run()

                    If SmSimpleQuery.QueryResult.RecordCount > 0 Then
                        ' The object id of the first matching row identifies the source project.
                        SourceProject = SmSession.ObjectStore.RetrieveObject(nProjectClassID, CType(SmSimpleQuery.QueryResult.Value("OBJECT_ID", 0), Integer))
                        ' The controls are disabled before the build, so the page sent back after
                        ' it shows them inactive.
                        Me.cboSourceGroup.Enabled = False
                        Me.cboSourceProject.Enabled = False
                        Me.btnStart.Enabled = False
                        Me.btnCancel.Enabled = False

                        ' DOCClass gets the session and both projects, and
                        ' BUILD_DOC_DEFAULT_STRUCTURE does the copy. The outcome is read
                        ' afterwards from ErrString.
                        Dim DOC As DOCClass = New DOCClass(SmSession, SourceProject, TargetProject)
                        Dim oTempObj = DOC.BUILD_DOC_DEFAULT_STRUCTURE()

                        ' A non-empty ErrString is shown, encoded for a script string, in place of
                        ' the completion message. Both branches close the window after the alert.
                        If DOC.ErrString <> "" Then
                            ' Both branches register under the key "SmScript", and only one of
                            ' them runs per request.
                            Page.ClientScript.RegisterStartupScript(Me.GetType, "SmScript", "<script language='javascript'>alert('" & HttpUtility.JavaScriptStringEncode(DOC.ErrString) & "');window.close();</script>")
                        Else
                            Page.ClientScript.RegisterStartupScript(Me.GetType, "SmScript", "<script language='javascript'>alert('" & SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWBSCOPY.ALERTMSG4", "It is completed.") & "');window.close();</script>")
                        End If
                    Else
                        ' A code with no matching row is reported through the same alert path as
                        ' other errors.
                        Throw New Exception(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEBUILDDOCDEFAULTSTRUCTURE.ALERTMSG4", "Cannot get Project ID"))
                    End If
                End If
            End If

        Catch ex As Exception
            ' Errors here do not set LoadFailed, so the user can change the selection and try
            ' again.
            SmShowAlert((Page), ex, False)
        End Try

    End Sub

End Class
