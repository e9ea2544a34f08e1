' Copies one project's schedule, document structure and links into the target project named by the
' oid and cid query string values. Page_Load checks the license and authorization, loads the
' target project, fills the group list on first load and fills the project list for the first
' group. Changing the group walks that group's project tree recursively to rebuild the source
' project list. The start button resolves the chosen project and runs WBSClass, then DOCClass,
' then CopyLinkClass. SmSession, TargetProject and PageReady are reset in Page_Load on every
' request, and the event handlers, which ASP.NET runs after Load, depend on them.
Imports SmarTeam.Std.Foundation.Specialized
Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports PMS.PMSModule
Imports ISPLI0BPALUMLib
Imports System.Web.UI.WebControls
Imports System.Web

Partial Class ProjectCopy
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Set from the session on every request in Page_Load; every query and retrieval below goes
    ''' through it.
    ''' </summary>
    Private SmSession As SmSession
    Private MyNlsUtility As NlsUtility
    ''' <summary>
    ''' Assigned only in btnStart_Click, from the project the user picked.
    ''' </summary>
    Private SourceProject As ISmObject
    ''' <summary>
    ''' Retrieved again on every request, including postbacks, because page fields do not persist
    ''' between requests.
    ''' </summary>
    Private TargetProject As ISmObject
    Protected Const ERR_NONE = 0
    Protected Const ERR_GEN = 1
    ''' <summary>
    ''' Protected, so the derived .aspx markup can read this translated confirmation text.
    ''' </summary>
    Protected sAlertMsg3 As String
    ''' <summary>
    ''' Set to True only after the license and authorization checks pass, so btnStart_Click does
    ''' nothing if either check threw.
    ''' </summary>
    Private PageReady As Boolean

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    REM Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' These headers stop the browser from caching the form, so a fresh copy is loaded on
            ' each visit.
            Response.AddHeader("Cache-Control", "no-cache")
            Response.AddHeader("Expires", "-1")
            Response.AddHeader("Pragma", "no-cache")
            ' The client functions run first, and the postback goes ahead only if they return a
            ' true value.
            btnStart.Attributes.Add("onclick", "return fnStart()")
            btnCancel.Attributes.Add("onclick", "return fnCancel()")

            Dim strResult As String
            Dim ObjectId As Long
            Dim ClassId As Integer
            Dim FromName As String
            ' These are implicit conversions, so a non-numeric oid or cid throws and is shown by
            ' the Catch below.
            ObjectId = Request.QueryString("oid")
            ClassId = Request.QueryString("cid")
            FromName = Request.QueryString("nb")
            MyNlsUtility = New NlsUtility
            lblPageSubject.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEPROJECTCOPY.PAGESUBJECT", "Project Copy")
            lblPageNav.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEPROJECTCOPY.PAGESUBJECT", "Project Copy")
            ' nb comes from the URL, so it is HTML-encoded before it goes into the label; for
            ' example, nb=Alpha gives "Alpha>Project Copy".
            If Not FromName = "" Then lblPageNav.Text = HttpUtility.HtmlEncode(FromName) & ">" & lblPageNav.Text
            lblSourceProject.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEBUILDDOCDEFAULTSTRUCTURE.LBLSOURCEPROJECT", "Source Project")
            lblProjectGroup.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEBUILDDOCDEFAULTSTRUCTURE.LBLPROJECTGROUP", "Project Group")
            lblProject.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEBUILDDOCDEFAULTSTRUCTURE.LBLPROJECT", "Project")
            lblTargetProject.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEBUILDDOCDEFAULTSTRUCTURE.LBLTARGETPROJECT", "Target Project")
            lblProjectID.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEBUILDDOCDEFAULTSTRUCTURE.LBLPROJECTID", "Project ID")
            lblProjectName.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEBUILDDOCDEFAULTSTRUCTURE.LBLPROJECTNAME", "Project Name")
            sAlertMsg3 = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEBUILDDOCDEFAULTSTRUCTURE.ALERTMSG5", "IT will copy previous project's structure.Do you want to proceed?")

            SmSession = CType(SessionUtility.SmSession, SmSession)
            ' Success is the exact string "iTiSoK"; any other result is treated as the failure
            ' text and appended to the error.
            strResult = LicenseModule.IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)
            If strResult <> "iTiSoK" Then
                Throw New Exception(SmartProjectGetTranslatedMessage(MyNlsUtility, "LBLLICENSE", "It is faild to get license.") & " : " & strResult)
            End If
            TargetProject = SmSession.ObjectStore.RetrieveObject(ClassId, ObjectId)
            ' If this check fails, the exception is thrown before PageReady is set, so the page
            ' cannot start a copy.
            If Not CheckAuthorization(SmSession, TargetProject, 2) Then
                Throw New Exception(SmartProjectGetTranslatedMessage(MyNlsUtility, "AUTHORIZATION.ALERTMSG", "You don't have permission. Contact system administrator."))
            End If
            PageReady = True
            ' The group list is built only on the first load; postbacks leave the existing items
            ' alone.
            If Not IsPostBack Then
                Dim strSql As String = ""
                Dim i, iCount, classid1 As Integer
                ' Restricting to this class id means only folder-class rows appear as groups.
                classid1 = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PRJ_FOLDER_CLASS")).ClassId
                Dim query As ISmSimpleQuery
                query = SmSession.ObjectStore.NewSimpleQuery
                query.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
                ' Real column and table names are resolved at run time; "order by 2" sorts by the
                ' name column.
                strSql = "select " & GetRealName(SmSession, "PRJ_CODE") & ", " & GetRealName(SmSession, "PRJ_NAME") & " from " & SmSession.MetaInfo.SmClassByName("Projects").TableName
                strSql &= " where class_id = " & classid1
                strSql &= " order by 2"

                query.SelectStatement = strSql
                query.Run()
                iCount = query.QueryResult.RecordCount
                cboSourceGroup.Items.Clear()
                If iCount > 0 Then
                    For i = 0 To iCount - 1
                        ' Each item is "code , name"; the group handler splits on the comma and
                        ' uses the first part, so "P01 , Design" gives "P01".
                        cboSourceGroup.Items.Add(query.QueryResult.Value(GetRealName(SmSession, "PRJ_CODE"), i) & " , " & query.QueryResult.Value(GetRealName(SmSession, "PRJ_NAME"), i))
                    Next
                    cboSourceGroup.SelectedIndex = 0
                    ' Called directly because setting SelectedIndex in code does not raise the
                    ' event, and the project list for the default group would stay empty.
                    cboSourceGroup_SelectedIndexChanged(Nothing, Nothing)
                End If
            End If
            ' Refreshed on every request so the target labels always match the oid and cid of the
            ' current request.
            lblDestProjectID.Text = TargetProject.Data.Value(GetRealName(SmSession, "PRJ_CODE"))
            lblDestProjectName.Text = TargetProject.Data.Value(GetRealName(SmSession, "PRJ_NAME"))

        Catch ex As Exception
            SmShowAlert(Page, ex, False)
        End Try
    End Sub

    Private Sub cboSourceGroup_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboSourceGroup.SelectedIndexChanged
        Dim rstCollection As String = ""
        Dim ProjectID() As String
        Dim strResult As String
        Try
            ' If the text has no comma the result has one element, and nothing is loaded.
            ProjectID = Split(cboSourceGroup.SelectedItem.Text, ",")
            If ProjectID.Length > 1 Then
                If Not ProjectID(0) Is Nothing Then
                    rstCollection = "select object_id from " & SmSession.MetaInfo.SmClassByName("Projects").TableName
                    ' Single quotes are doubled so the code stays inside the SQL literal; for
                    ' example, O'B becomes O''B.
                    rstCollection = rstCollection & " where " & GetRealName(SmSession, "PRJ_CODE") & " = '" & Replace(Trim(ProjectID(0)), "'", "''") & "'"
                    Dim query As ISmSimpleQuery
                    Dim ID As Long
                    Dim ProjectObject As ISmObject

                    query = SmSession.ObjectStore.NewSimpleQuery
                    query.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
                    query.SelectStatement = rstCollection
                    query.Run()
                    ' Cleared only once the lookup query has run; if no row matches, the list
                    ' stays empty.
                    cboSourceProject.Items.Clear()
                    If query.QueryResult.RecordCount > 0 Then
                        ' Only the first matching row is used, even if several projects share the
                        ' code.
                        ID = query.QueryResult.Value("OBJECT_ID", 0)
                        ProjectObject = SmSession.ObjectStore.RetrieveObject(SmSession.MetaInfo.SmClassByName("Projects").ClassId, ID)
                        Dim str As String
                        str = "."
                        ' The path starts as "."; passing the target's id keeps the target itself
                        ' out of the list, so a project cannot be copied onto itself.
                        strResult = GetAllProjects(ProjectObject, cboSourceProject, str, TargetProject.ObjectId)
                    End If

                End If
            End If
        Catch ex As Exception
            SmShowAlert(Page, ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' Depth-first walk of TempObject's children: children of the leaf class are added as "path /
    ''' name , code", and any other child is descended into with its name appended to the path. For
    ''' example, a leaf L01 named Bridge under the folder Sub gives ". / Sub / Bridge , L01".
    ''' </summary>
    Function GetAllProjects(ByVal TempObject As ISmObject, ByRef ProjectsList As DropDownList, ByVal Parents As String, ByVal TargetID As Long) As Integer
        Dim SubObject As Object
        Dim ChildrenCollection As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObjects
        Dim i As Integer
        Dim iResult As Integer
        Dim str As String
        If TempObject Is Nothing Then Response.Write("AAA")
        Dim FilterObj As ISmQueryDefinition
        FilterObj = Nothing
        ChildrenCollection = TempObject.RetrieveChildren(FilterObj)

        If ChildrenCollection.Count > 0 Then
            For i = 0 To ChildrenCollection.Count - 1
                SubObject = ChildrenCollection.Item(i)
                ' The child is retrieved from the store by class and object id, and its Data
                ' supplies the name and code.
                Dim obj As Object = SmSession.ObjectStore.RetrieveObject(SubObject.ClassId, SubObject.ObjectId)
                If SubObject.ClassId = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PRJ_LEAF_CLASS")).ClassId Then
                    If TargetID <> obj.ObjectId Then
                        ProjectsList.Items.Add(Parents & " / " & obj.Data.ValueAsString(GetRealName(SmSession, "PRJ_NAME")) & " , " & obj.Data.ValueAsString(GetRealName(SmSession, "PRJ_CODE")))

                    End If

                Else
                    str = Parents + " / " + obj.Data.ValueAsString(GetRealName(SmSession, "PRJ_NAME"))
                    ' The recursive call is passed the collection item SubObject, while the
                    ' extended path str uses the name read from obj.
                    iResult = GetAllProjects(SubObject, ProjectsList, str, TargetID)
                End If
            Next
        End If

    End Function
    Private Sub btnStart_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnStart.Click
        Dim rstCollection As String = ""
        Dim ProjectID() As String
        Dim cid As Integer
        Dim q1 As ISmSimpleQuery
        Dim strResult As Object
        Dim DOC As DOCClass
        Dim WBS As WBSClass
        Try
            ' Exits quietly when Page_Load failed a check on this postback.
            If Not PageReady Then Exit Sub
            cid = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PRJ_LEAF_CLASS")).ClassId

            ' Both guards stop the copy when no source project is selected or the selected text is
            ' empty.
            If cboSourceProject.SelectedItem Is Nothing Then
                Page.ClientScript.RegisterStartupScript(Me.GetType(), "SmScript", "<script language='javascript'>alert('" & SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWBSCOPY.ALERTMSG2", "Cannot get Project ID") & "');</script>")
                Exit Sub
            End If
            If cboSourceProject.SelectedItem.Text.Length = 0 Then

                Page.ClientScript.RegisterStartupScript(Me.GetType(), "SmScript", "<script language='javascript'>alert('" & SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWBSCOPY.ALERTMSG2", "Cannot get Project ID") & "');</script>")

                Exit Sub
            End If
            ' Project items end with ", code", so the code is taken from the last part. This still
            ' works when the path contains commas: ". / A, B / Bridge , B7" gives "B7".
            ProjectID = Split(cboSourceProject.SelectedItem.Text, ",")
            If ProjectID.Length > 1 Then
                If Not ProjectID(0) Is Nothing Then
                    rstCollection = "select object_id from " & SmSession.MetaInfo.SmClassByName("Projects").TableName
                    rstCollection = rstCollection & " where " & GetRealName(SmSession, "PRJ_CODE") & " = '" & Replace(Trim(ProjectID(UBound(ProjectID))), "'", "''") & "'"
                    q1 = SmSession.ObjectStore.NewSimpleQuery
                    q1.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
                    q1.SelectStatement = rstCollection
                    q1.Run()
                    If q1.QueryResult.RecordCount > 0 Then
                        ' Retrieved with the leaf class id, because the list holds only leaf-class
                        ' projects.
                        SourceProject = SmSession.ObjectStore.RetrieveObject(cid, q1.QueryResult.Value("OBJECT_ID", 0))
                        ' Disabling the controls keeps the rendered page from starting a second
                        ' copy.
                        cboSourceGroup.Enabled = False
                        cboSourceProject.Enabled = False
                        btnStart.Enabled = False
                        btnCancel.Enabled = False
                        ' The schedule copy runs first and the document structure second;
                        ' CopyLinkClass receives both objects only after both have run, so it must
                        ' come last.
                        WBS = New WBSClass(SmSession, SourceProject, TargetProject)
                        strResult = WBS.AddAsCopySchedule()
                        DOC = New DOCClass(SmSession, SourceProject, TargetProject)
                        strResult = DOC.BUILD_DOC_DEFAULT_STRUCTURE

                        Dim Copy As CopyLinkClass = New CopyLinkClass(SmSession)
                        Copy.Copy(DOC, WBS)

                        ' Only DOC.ErrString is checked. Its text is JavaScript-encoded because it
                        ' can contain quotes, and the window closes in both branches.
                        If DOC.ErrString <> "" Then
                            Page.ClientScript.RegisterStartupScript(Me.GetType(), "SmScript", "<script language='javascript'>alert('" & HttpUtility.JavaScriptStringEncode(DOC.ErrString) & "');window.close();</script>")
                            Exit Sub
                        Else
                            Page.ClientScript.RegisterStartupScript(Me.GetType(), "SmScript", "<script language='javascript'>alert('" & SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWBSCOPY.ALERTMSG4", "It is completed.") & "');window.close();</script>")
                        End If
                    Else
                        ' No project row matched the selected code, so nothing is copied and the
                        ' controls stay enabled.
                        Page.ClientScript.RegisterStartupScript(Me.GetType(), "SmScript", "<script language='javascript'>alert('" & SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEBUILDDOCDEFAULTSTRUCTURE.ALERTMSG4", "Cannot get Project ID") & "');</script>")
                        Exit Sub
                    End If
                End If
            End If
        Catch ex As Exception
            ' Any failure during the copy is reported as an alert instead of an error page.
            SmShowAlert(Page, ex, False)
        End Try
    End Sub
End Class
