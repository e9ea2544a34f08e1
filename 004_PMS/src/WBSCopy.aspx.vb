' Implements a web page that copies the WBS schedule of one project onto another project.
' Page_Load checks the license and the user's authorization on the target project named by the oid
' and cid query parameters, then localizes the labels. On first load it also fills the group list
' with project folders. Choosing a group lists the leaf projects beneath it through the recursive
' GetAllProjects, leaving out the target itself. btnStart_Click looks up the chosen project by its
' code and passes source and target to WBSClass.AddAsCopySchedule. Every request runs Page_Load
' before the event handlers, so SmSession, TargetProject and IsAllowed are ready when the handlers
' use them.
Imports SmarTeam.Std.Foundation, SmarTeam.Std.SystemConfiguration
Imports System.Web.UI
Imports System.Web.UI.Page

Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList

Public Class WBSCopy : Inherits System.Web.UI.Page
    Protected SmObject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
    Protected SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession
    ''' <summary>
    ''' Set only in btnStart_Click, after the selected project's code has been found in the projects
    ''' table.
    ''' </summary>
    Protected SourceProject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
    ''' <summary>
    ''' Loaded on every request in Page_Load from the oid and cid query parameters, so each postback
    ''' works with the current stored state of the target.
    ''' </summary>
    Protected TargetProject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject

    Protected Const ERR_NONE = 0
    Protected Const ERR_GEN = 1

    Protected WithEvents lblDestProjectID As System.Web.UI.WebControls.Label
    Protected WithEvents lblDestProjectName As System.Web.UI.WebControls.Label
    Protected WithEvents lblMsg As System.Web.UI.WebControls.Label
    Protected WithEvents btnStart As System.Web.UI.WebControls.ImageButton
    Protected WithEvents btnCancel As System.Web.UI.WebControls.ImageButton
    Protected WithEvents cboSourceGroup As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cboSourceProject As System.Web.UI.WebControls.DropDownList

    Private RefPmsId As Integer
    Private MaxNum As Integer

    Protected WithEvents lblPageSubject As System.Web.UI.WebControls.Label
    Protected WithEvents lblPageNav As System.Web.UI.WebControls.Label
    Protected WithEvents lblSourceProject As System.Web.UI.WebControls.Label
    Protected WithEvents lblProjectGroup As System.Web.UI.WebControls.Label
    Protected WithEvents lblProject As System.Web.UI.WebControls.Label
    Protected WithEvents lblTargetProject As System.Web.UI.WebControls.Label
    Protected WithEvents lblProjectID As System.Web.UI.WebControls.Label
    Protected WithEvents lblProjectName As System.Web.UI.WebControls.Label


    Private CurIdx As Integer

    ''' <summary>
    ''' Turns True only after the license and authorization checks in Page_Load pass; btnStart_Click
    ''' does nothing while it is False. A new page instance is built for each request, so the flag
    ''' reflects only the current request's checks.
    ''' </summary>
    Private IsAllowed As Boolean = False

    Private MyNlsUtility As SmarTeam.Std.Foundation.NlsUtility

    Protected sAlertMsg3 As String

#Region " Web Form Designer Generated Code "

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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' disable the response caching
            Response.AddHeader("Cache-Control", "no-cache")
            Response.AddHeader("Expires", "-1")
            Response.AddHeader("Pragma", "no-cache")
            ' The handlers return the result of the client functions, so a false return from
            ' fnStart or fnCancel stops the browser from posting back.
            btnStart.Attributes.Add("onclick", "return fnStart()")
            btnCancel.Attributes.Add("onclick", "return fnCancel()")

            MyNlsUtility = New SmarTeam.Std.Foundation.NlsUtility()

            SmSession = SmarTeam.Std.Foundation.SessionUtility.SmSession
            ' Any result other than the expected success token counts as a failure, and that
            ' result is appended to the thrown message so the alert shows why.
            Dim sErrorMessage As String = LicenseModule.IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)
            If sErrorMessage <> "iTiSoK" Then
                Throw New Exception(SmartProjectGetTranslatedMessage(MyNlsUtility, "LBLLICENSE", "It is faild to get license.") & " : " & sErrorMessage)
            End If


            Dim pgObjId As Long = Request.QueryString("oid")
            Dim pgClassId As Integer = Request.QueryString("cid")
            Dim NbLabel As String = Request.QueryString("nb")

            ' Missing or non-numeric query values make these conversions throw, and the Catch
            ' block then reports the error as an alert.
            TargetProject = SmSession.ObjectStore.RetrieveObject(CShort(pgClassId), CInt(pgObjId))


            If CheckAuthorization(SmSession, TargetProject, 2) = False Then
                Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "AUTHORIZATION.ALERTMSG", "You don't have permission. Contact system administrator."))
            End If
            ' Reached only when both checks above passed, because each failure throws before this
            ' point.
            IsAllowed = True

            lblPageSubject.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWBSCOPY.PAGESUBJECT", "WBS Copy")
            lblPageNav.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWBSCOPY.PAGESUBJECT", "WBS Copy")
            If NbLabel <> "" Then
                ' The navigation prefix comes from the query string and is HTML-encoded so that it
                ' shows as text in front of the page title.
                lblPageNav.Text = Server.HtmlEncode(NbLabel) & ">" & lblPageNav.Text
            End If
            lblSourceProject.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWBSCOPY.LBLSOURCEPROJECT", "Source Project")
            lblProjectGroup.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWBSCOPY.LBLPROJECTGROUP", "Project Group")
            lblProject.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWBSCOPY.LBLPROJECT", "Project")
            lblTargetProject.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWBSCOPY.LBLTARGETPROJECT", "Target Project")
            lblProjectID.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWBSCOPY.LBLPROJECTID", "Project ID")
            lblProjectName.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWBSCOPY.LBLPROJECTNAME", "Project Name")

            sAlertMsg3 = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWBSCOPY.ALERTMSG3", "WBS copy?")

            SmSession = SmarTeam.Std.Foundation.SessionUtility.SmSession

            ' Stored in the session's global data, where any other code using the same session can
            ' read these values.
            SmSession.GlobalData.Value("PRJ_LINK") = "NO"

            ' Reloads the target's data before its code and name are read into the labels below.
            TargetProject.Retrieve()

            SmSession.GlobalData.Value("SELECTED_OBJECT_ID") = TargetProject.ObjectId

            ' On postbacks the dropdowns keep their items through view state, so the folder query
            ' runs only on the first load.
            If IsPostBack = False Then
                Dim queryString As String = ""

                Dim iclass_id As Integer
                Dim isobject_id As Integer

                Dim MyQuery As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery

                ' Only objects of the configured project-folder class become groups; the table
                ' comes from the "Projects" class and the rows are sorted by the name column.
                iclass_id = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, ("PRJ_FOLDER_CLASS"))).ClassId

                MyQuery = SmSession.ObjectStore.NewSimpleQuery()
                MyQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct

                queryString = "select " & GetRealName(SmSession, "PRJ_CODE") & ", " & GetRealName(SmSession, "PRJ_NAME") & " from " & SmSession.MetaInfo.SmClassByName("Projects").TableName
                queryString = queryString & " where class_id = " & iclass_id

                queryString = queryString & " order by 2"
                MyQuery.SelectStatement = queryString

                MyQuery.Run()
                isobject_id = MyQuery.QueryResult.RecordCount
                cboSourceGroup.Items.Clear()
                If isobject_id > 0 Then
                    Dim i As Integer
                    For i = 0 To isobject_id - 1
                        queryString = "select " & GetRealName(SmSession, "PRJ_CODE") & ", " & GetRealName(SmSession, "PRJ_NAME") & " from " & SmSession.MetaInfo.SmClassByName("Projects").TableName
                        ' Each item reads "code , name", for example code G01 and name Alpha give
                        ' "G01 , Alpha", which the group handler splits at the comma.
                        cboSourceGroup.Items.Add(MyQuery.QueryResult.Value(GetRealName(SmSession, "PRJ_CODE"), i) & " , " & MyQuery.QueryResult.Value(GetRealName(SmSession, "PRJ_NAME"), i))
                    Next
                    cboSourceGroup.SelectedIndex = 0
                    ' The change event is not raised on the first load, so the handler is called
                    ' directly to fill the project list for the first group.
                    cboSourceGroup_SelectedIndexChanged(Nothing, Nothing)
                End If
            End If
            lblDestProjectID.Text = TargetProject.Data.Value(GetRealName(SmSession, "PRJ_CODE"))
            lblDestProjectName.Text = TargetProject.Data.Value(GetRealName(SmSession, "PRJ_NAME"))

        Catch ex As System.Exception
            MyPMSModule.SmShowAlert(Page, ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Takes the group code from the selected item, finds that group's object, and rebuilds the
    ''' source-project list from its subtree.
    ''' </summary>
    Private Sub cboSourceGroup_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboSourceGroup.SelectedIndexChanged
        Dim sqlstr As String = ""
        Try
            Dim sprojvalue As String
            sprojvalue = cboSourceGroup.SelectedItem.Text
            Dim projvalue As String = ""
            Dim projlist() As String
            ' For "G01 , Alpha" this gives "G01 " and " Alpha", and the trimmed first part, G01,
            ' is the code. Text without a comma yields a single part, and the list is then left
            ' unchanged.
            projlist = Split(sprojvalue, ",")
            If projlist.Length > 1 Then
                If projlist(0) Is Nothing = False Then
                    sqlstr = "select object_id from " & SmSession.MetaInfo.SmClassByName("Projects").TableName
                    ' Single quotes are doubled so that the code remains one SQL string literal.
                    sqlstr = sqlstr & " where " & GetRealName(SmSession, "PRJ_CODE") & " = '" & Replace(Trim(projlist(0)), "'", "''") & "'"

                    Dim projectId As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery
                    projectId = SmSession.ObjectStore.NewSimpleQuery()
                    projectId.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
                    projectId.SelectStatement = sqlstr
                    projectId.Run()
                    ' The list is cleared before the query result is checked, so a code with no
                    ' match leaves it empty.
                    cboSourceProject.Items.Clear()
                    If projectId.QueryResult.RecordCount > 0 Then
                        Dim objid As Long = projectId.QueryResult.Value("OBJECT_ID", 0)
                        Dim obj As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
                        obj = SmSession.ObjectStore.RetrieveObject(SmSession.MetaInfo.SmClassByName("Projects").ClassId, objid)
                        Dim ret As String
                        projvalue = "."
                        ' "." is the root of the displayed path, and the target project's id is
                        ' passed so that GetAllProjects leaves the target out of the list.
                        ret = GetAllProjects(obj, cboSourceProject, projvalue, TargetProject.ObjectId)
                    End If

                End If
            End If
        Catch ex As System.Exception
            MyPMSModule.SmShowAlert(Page, ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Walks the children of TempObject depth-first and appends one item per leaf project to
    ''' ProjectsList. Items are built as "path / name , code", with the path growing by one folder
    ''' name per level. The return value is never assigned, and the caller ignores it.
    ''' </summary>
    Function GetAllProjects(ByVal TempObject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject, ByRef ProjectsList As System.Web.UI.WebControls.DropDownList, ByVal Parents As String, ByVal TargetID As Long) As Integer
        Dim MyObject As Object
        Dim MyResult As Integer
        Dim ParentsCode As String
        Dim MyRelationship As Object
        Dim MyID As Integer
        Dim MyChildren As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObjects
        MyChildren = TempObject.RetrieveChildren
        If MyChildren.Count > 0 Then
            For MyID = 0 To MyChildren.Count - 1
                MyRelationship = MyChildren.Item(MyID)
                MyObject = SmSession.ObjectStore.RetrieveObject(MyRelationship.ClassId, MyRelationship.ObjectId)
                ' Children of the leaf class are listed. Every other child is treated as a folder
                ' and walked into.
                If MyRelationship.ClassId = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PRJ_LEAF_CLASS")).ClassId Then
                    ' The target project is skipped so that a project cannot be chosen as the
                    ' source for itself.
                    If TargetID <> MyObject.ObjectId Then
                        ' For example, a leaf named Beta with code P7 under the folder Sub gives
                        ' ". / Sub / Beta , P7". The name comes before the code here, which is the
                        ' reverse of the group list.
                        ProjectsList.Items.Add(Parents & " / " & MyObject.Data.ValueAsString(GetRealName(SmSession, "PRJ_NAME")) & _
                            " , " & MyObject.Data.ValueAsString(GetRealName(SmSession, "PRJ_CODE")))
                    End If
                Else
                    ParentsCode = Parents + " / " + MyObject.Data.ValueAsString(GetRealName(SmSession, "PRJ_NAME"))
                    ' The path passed down already includes this folder's name, so deeper leaves
                    ' show the full chain of folders.
                    MyResult = GetAllProjects(MyRelationship, ProjectsList, ParentsCode, TargetID)
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Resolves the selected source project by its code and runs the copy. Each outcome registers a
    ''' single alert script under the same key, and each branch registers once before it ends.
    ''' </summary>
    Private Sub btnStart_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnStart.Click
        Dim SqlStr As String = ""
        Try
            ' Stops here when the license or authorization check in this request's Page_Load
            ' failed.
            If IsAllowed = False Then
                Exit Sub
            End If
            Dim IsClass As Integer
            IsClass = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PRJ_LEAF_CLASS")).ClassId
            ' An empty list, for example when the group has no leaf projects, leaves nothing
            ' selected, and the user gets the same alert as for a missing code.
            If cboSourceProject.SelectedItem Is Nothing Then
                Page.ClientScript.RegisterStartupScript(Me.GetType(), "SmScript", "<script language='javascript'>alert('" & SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWBSCOPY.ALERTMSG2", "Cannot get Project ID") & "');</script>")
                Exit Sub
            ElseIf cboSourceProject.SelectedItem.Text.Length = 0 Then
                Page.ClientScript.RegisterStartupScript(Me.GetType(), "SmScript", "<script language='javascript'>alert('" & SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWBSCOPY.ALERTMSG2", "Cannot get Project ID") & "');</script>")
                Exit Sub
            Else
                Dim sprojvalue As String
                sprojvalue = cboSourceProject.SelectedItem.Text
                Dim projvalue As String = ""
                Dim projlist() As String
                ' Here the code is after the last comma, so a comma in the path or name does not
                ' matter as long as the code itself contains none.
                projlist = Split(sprojvalue, ",")
                If projlist.Length > 1 Then
                    If projlist(0) Is Nothing = False Then
                        SqlStr = "select object_id from " & SmSession.MetaInfo.SmClassByName("Projects").TableName
                        ' The last part is used because project items end with ", code". For ". /
                        ' Sub / Beta , P7" the trimmed last part is P7.
                        SqlStr = SqlStr & " where " & GetRealName(SmSession, "PRJ_CODE") & " = '" & Replace(Trim(projlist(projlist.Length - 1)), "'", "''") & "'"
                        Dim projectId As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery
                        projectId = SmSession.ObjectStore.NewSimpleQuery()
                        projectId.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
                        projectId.SelectStatement = SqlStr
                        projectId.Run()
                        If projectId.QueryResult.RecordCount > 0 Then
                            ' The first matching row is taken, and the object is retrieved with
                            ' the leaf class id.
                            SourceProject = SmSession.ObjectStore.RetrieveObject(CShort(IsClass), projectId.QueryResult.Value("OBJECT_ID", 0))
                            ' The controls are disabled before the copy starts, so they render as
                            ' disabled in the response that carries the completion alert.
                            cboSourceGroup.Enabled = False
                            cboSourceProject.Enabled = False
                            btnStart.Enabled = False
                            btnCancel.Enabled = False
                            Dim wbs As New WBSClass(SmSession, SourceProject, TargetProject)
                            Dim iret As Integer
                            ' The copy's return value is not checked. The completion alert and
                            ' window close follow any run that does not throw.
                            iret = wbs.AddAsCopySchedule()
                            Page.ClientScript.RegisterStartupScript(Me.GetType(), "SmScript", "<script language='javascript'>alert('" & SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWBSCOPY.ALERTMSG4", "It is completed.") & "');window.close();</script>")
                        Else
                            Page.ClientScript.RegisterStartupScript(Me.GetType(), "SmScript", "<script language='javascript'>alert('" & SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWBSCOPY.ALERTMSG2", "Cannot get Project ID") & "');</script>")
                        End If

                    End If
                End If
            End If
        Catch ex As System.Exception
            ' An exception thrown during the copy lands here and skips the completion script, so
            ' the window stays open with the error alert.
            MyPMSModule.SmShowAlert(Page, ex, False)
        End Try
    End Sub
End Class
