Option Strict Off
Option Explicit On 

Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports SmarTeam.Std.Interop.SmarTeam.SmartFlow
Imports SmarTeam.Std.Interop.SmarTeam.SmUtil
Imports System
Imports System.Data.SqlClient
Imports System.Security.Principal
Imports System.Web.Security
Imports System.Web.UI.WebControls

Public Class ProjectList
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Holds the session that Page_Load fetches and that ShowTree and btnSearch_Click reuse for
    ''' every metadata lookup and query.
    ''' </summary>
    Protected SmSession As ISmSession
    ''' <summary>
    ''' Set to 1 by ShowTree when its project query returns no rows; the page object is created per
    ''' request, so the value starts at 0 on each request.
    ''' </summary>
    Dim flag As Integer

#Region " Web Form Designer Generated Code "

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

    ''' <summary>
    ''' On the first request, checks the license, fills the status filter in "U" mode and builds the
    ''' project tree; any exception raised here, including one from ShowTree, is shown as an alert
    ''' instead of an error page.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' These three headers stop the browser from caching the page, so returning to it
            ' reruns the queries rather than showing an old tree.
            Response.AddHeader("Cache-Control", "no-cache")
            Response.AddHeader("Expires", "-1")
            Response.AddHeader("Pragma", "no-cache")

            Dim s As String
            Dim NlsUt As NlsUtility
            Dim i As Integer
            NlsUt = New NlsUtility
            SmSession = SessionUtility.SmSession
            ' The license check passes only when the returned string equals the expected token;
            ' any other return value is added to the exception text.
            s = LicenseModule.IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)
            If s <> "iTiSoK" Then
                Throw New Exception(SmartProjectGetTranslatedMessage(NlsUt, "LBLLICENSE", "It is faild to get license.") & " : " & s)
            End If
            ' Both controls are hidden on every request, including postbacks.
            DropDownList1.Visible = False
            btnSearch.Visible = False

            If Not Page.IsPostBack Then
                If CStr(Request.QueryString("mode")) = "U" Then
                    Dim smCls As ISmClass
                    smCls = SmSession.MetaInfo.SmClassByName("Projects")
                    If smCls.AttributeExists("CN_STATUS") Then
                        Dim lookuplist As ISmLookUpObjects
                        ' Loads the lookup values of the class that CN_STATUS refers to; the empty
                        ' first item lets the user choose "no status filter".
                        lookuplist = SmSession.ObjectStore.GetLookUpList(CType(smCls.Attributes.Item("CN_STATUS").ReferencedClassId, Short))
                        If Not lookuplist Is Nothing Then
                            DropDownList1.Items.Add("")
                            For i = 0 To lookuplist.Count - 1
                                DropDownList1.Items.Add(lookuplist.Item(i).DisplayName())
                            Next
                        End If
                    End If
                End If
                ShowTree(SmSession)
                If flag = 1 Then
                    Exit Sub
                End If
            End If
        Catch ex As System.Exception
            SmShowAlert(Page, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Builds one SQL query for the matching projects and adds a root node for each project, then
    ''' runs a second query per project to add its linked schedules as child nodes.
    ''' </summary>
    Private Sub ShowTree(ByRef SmSession As ISmSession)
        Dim strsqlstring As String
        strsqlstring = ""
        Dim z, i, j As Integer
        Dim treeObj, treeObj1 As TreeNode
        Dim RecordNumber As Integer
        Dim UsersClassId As Short = SmSession.MetaInfo.SmClassByName("Users").ClassId
        Dim mode As String
        mode = ""
        Dim upid As Integer
        ' With no uid in the query string, the logged-in user's id is used; a non-numeric uid
        ' makes CInt throw.
        If CStr(Request.QueryString("uid")) = "" Then
            upid = SmSession.UserMetaInfo.UserId
        Else
            upid = CInt(Request.QueryString("uid"))
        End If

        ' In VB, comparing a string with Nothing treats Nothing as an empty string, so mode is set
        ' only when the parameter is non-empty.
        If CStr(Request.QueryString("mode")) <> Nothing Then
            mode = CStr(Request.QueryString("mode"))
        End If

        Dim objQueryprj As ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
        Dim objQuery As ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery

        Dim smClsPJ As ISmClass = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "PRJ_CLASS"))
        Dim prjLeafTable As Object = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "PRJ_LEAF_CLASS")).TableName
        Dim pmsTab As Object = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "PMS_CLASS")).TableName
        Dim prjPmsRelTbl As Object = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "PMS_PRJ_REL")).TableName
        Dim prjUsrRelTbl As Object = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "USR_PRJ_REL")).TableName
        ' Lookup of the user-project link types, used later to turn the ProjectManager and
        ' ProjectLeader roles into CN_LINK_TYPE ids.
        Dim lookupUsrRel As ISmLookUpObjects = SmSession.ObjectStore.GetLookUpList(CType(SmSession.MetaInfo.SmClassByName(PMSModule.GetClassName(SmSession, Classes.UsersProject)).Attributes.ItemByName("CN_LINK_TYPE").ReferencedClassId, Short))
        Dim dependson As Integer = 0
        Dim smlookup As ISmLookUpObjects
        If smClsPJ.AttributeExists("CN_STATUS") Then smlookup = SmSession.ObjectStore.GetLookUpList(CType(smClsPJ.Attributes.Item("CN_STATUS").ReferencedClassId, Short))
        ' dependson stays 0 unless a division attribute name is configured and the user's
        ' USER_DIVISION value matches a unique name in that lookup; the schedule query below adds
        ' a division filter only when dependson > 0.
        If Not PMSModule.GetRealName(SmSession, "DivisionName") Is Nothing Then
            Dim divisionLookup As ISmLookUpObjects = SmSession.ObjectStore.GetLookUpList(CType(SmSession.MetaInfo.SmClassByName("Schedule").Attributes.ItemByName(PMSModule.GetRealName(SmSession, "DivisionName")).ReferencedClassId, Short))
            If Not divisionLookup Is Nothing Then
                Dim objlkp As ISmLookUpObject = divisionLookup.ItemByUniqueName(CStr(SmSession.UserMetaInfo.User.Value("USER_DIVISION")))
                If objlkp Is Nothing Then dependson = 0 Else dependson = objlkp.Id
            End If
        End If
        ' "U" mode lists only projects linked to the user upid. A link row can store the project
        ' on either side, so both directions are tested, and the user side must have the Users
        ' class id.
        If mode = "U" Then
            strsqlstring = "SELECT p.OBJECT_ID, p.CLASS_ID, p." & GetRealName(SmSession, "PRJ_NAME")
            strsqlstring += " FROM " & smClsPJ.TableName & " p, " & prjUsrRelTbl & " ul"
            strsqlstring += " WHERE "
            strsqlstring += " ((p.OBJECT_ID = ul.OBJECT_ID1 AND ul.OBJECT_ID2 = " & upid & " AND ul.CLASS_ID2 = " & UsersClassId & ") OR "
            strsqlstring += " (p.OBJECT_ID = ul.OBJECT_ID2 AND ul.OBJECT_ID1 = " & upid & " AND ul.CLASS_ID1 = " & UsersClassId & "))"
            If smClsPJ.AttributeExists("CN_STATUS") Then
                ' The status filter is added only when the selected dropdown text matches a lookup
                ' item; otherwise every linked project is returned whatever its status.
                If Not smlookup.ItemByUniqueName(DropDownList1.SelectedValue) Is Nothing Then
                    strsqlstring &= " AND p.CN_STATUS = " & smlookup.ItemByUniqueName(DropDownList1.SelectedValue).Id
                End If
            End If
        Else
            ' Any mode other than "U" is a search driven by posted form fields; a missing field
            ' leaves its filter empty.
            Dim projNo, projName, pmuser, pluser, statval As String
            projNo = ""
            projName = ""
            pmuser = ""
            pluser = ""
            statval = ""
            DropDownList1.Visible = False
            btnSearch.Visible = False
            If Request.Form("txtProjectNo") <> Nothing Then
                projNo = Request.Form("txtProjectNo").Trim
            End If
            If Request.Form("txtProjectName") <> Nothing Then
                projName = Request.Form("txtProjectName").Trim
            End If
            If Request.Form("txtPM") <> Nothing Then
                pmuser = Request.Form("txtPM").Trim
            End If
            If Request.Form("txtPL") <> Nothing Then
                pluser = Request.Form("txtPL").Trim
            End If
            strsqlstring = "SELECT p.OBJECT_ID, p.CLASS_ID, p." & GetRealName(SmSession, "PRJ_NAME")
            strsqlstring += " FROM " & smClsPJ.TableName & " p, " & prjLeafTable & " pu"

            ' Each role filter adds its own alias of the link table and of USERS, so PM and PL
            ' conditions can be applied together without clashing.
            If pmuser <> "" Then
                strsqlstring += ", " & prjUsrRelTbl & " PMUser"
            End If
            If pluser <> "" Then
                strsqlstring += ", " & prjUsrRelTbl & " PLUser "
            End If
            If pmuser <> "" Then
                strsqlstring += " ,USERS PMUSERS "
            End If
            If pluser <> "" Then
                strsqlstring += " ,USERS PLUSERS "
            End If
            strsqlstring += " WHERE p.OBJECT_ID = pu.OBJECT_ID "
            If pmuser <> "" Then
                ' Doubling single quotes keeps a typed apostrophe as a literal character inside
                ' the quoted LIKE pattern.
                pmuser = pmuser.Replace("'", "''")
                ' "*" becomes an empty pattern, so LIKE '%%' accepts any login. The project must
                ' still have a user with this role; for example, txtPM="*" lists only projects
                ' that have some project manager.
                If pmuser = "*" Then
                    pmuser = ""
                End If
                strsqlstring += " AND PMUser.CN_LINK_TYPE = " & lookupUsrRel.ItemByUniqueName(GetUserRole(UserRole.ProjectManager)).Id
                strsqlstring += " AND ((p.OBJECT_ID = PMUser.OBJECT_ID1 AND PMUser.OBJECT_ID2 = PMUSERS.OBJECT_ID AND PMUser.CLASS_ID2 = " & UsersClassId & ")"
                strsqlstring += " OR (p.OBJECT_ID = PMUser.OBJECT_ID2 AND PMUser.OBJECT_ID1 = PMUSERS.OBJECT_ID AND PMUser.CLASS_ID1 = " & UsersClassId & "))"
                strsqlstring += " AND PMUSERS.LOGIN LIKE '%" & pmuser & "%'"
            End If
            If pluser <> "" Then
                pluser = pluser.Replace("'", "''")
                If pluser = "*" Then
                    pluser = ""
                End If
                strsqlstring += " AND PLUser.CN_LINK_TYPE = " & lookupUsrRel.ItemByUniqueName(GetUserRole(UserRole.ProjectLeader)).Id
                strsqlstring += " AND ((p.OBJECT_ID = PLUser.OBJECT_ID1 AND PLUser.OBJECT_ID2 = PLUSERS.OBJECT_ID AND PLUser.CLASS_ID2 = " & UsersClassId & ")"
                strsqlstring += " OR (p.OBJECT_ID = PLUser.OBJECT_ID2 AND PLUser.OBJECT_ID1 = PLUSERS.OBJECT_ID AND PLUser.CLASS_ID1 = " & UsersClassId & "))"
                strsqlstring += " AND PLUSERS.LOGIN LIKE '%" & pluser & "%'"
            End If
            ' For project number and name, "*" or an empty field skips the filter completely,
            ' unlike the role filters above.
            If projNo <> "" And projNo <> "*" Then
                projNo = projNo.Replace("'", "''")
                strsqlstring += " AND p." & GetRealName(SmSession, "PRJ_CODE") & " LIKE '%" & projNo & "%'"
            End If
            '**************PROJECT NAME ********
            If projName <> "" And projName <> "*" Then
                projName = projName.Replace("'", "''")
                strsqlstring += " AND p." & GetRealName(SmSession, "PRJ_NAME") & " LIKE '%" & projName & "%'"
            End If
            '*************STATUS ********
            If smClsPJ.AttributeExists("CN_STATUS") Then
                ' Select1 is read from the raw form post, not from DropDownList1, and must match a
                ' status lookup unique name for the filter to apply.
                If Request.Form("Select1") <> Nothing Then
                    statval = Request.Form("Select1").Trim
                    If Not smlookup.ItemByUniqueName(statval) Is Nothing Then
                        strsqlstring += " AND p.CN_STATUS = " & smlookup.ItemByUniqueName(statval).Id
                    End If
                End If
            End If
        End If

        objQueryprj.SelectStatement = (strsqlstring)
        objQueryprj.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
        objQueryprj.Run()
        RecordNumber = objQueryprj.QueryResult.RecordCount

        ' With no rows, a startup alert is registered and the tree stays empty.
        If RecordNumber = 0 Then
            Me.Page.ClientScript.RegisterStartupScript(Me.GetType(), "SmScript", "<script language='javascript'>alert('No Projects Found To Display')  ;</script>")
            flag = 1
        Else
            z = 0
            For i = 0 To RecordNumber - 1
                ' InStr returns 0 when the text is not found, so names containing "TEMPLATE" in
                ' any letter case are skipped; for example, "Bridge Template v2" gets no node.
                If InStr(1, objQueryprj.QueryResult.Value(GetRealName(SmSession, "PRJ_NAME"), i), "TEMPLATE", CompareMethod.Text) = 0 Then
                    treeObj = New TreeNode
                    treeObj.Text = objQueryprj.QueryResult.ValueAsString(GetRealName(SmSession, "PRJ_NAME"), i)
                    ' The coid parameter has the form "classId,objectId", e.g.
                    ' "ProjectBasicInfo.aspx?coid=12,345", and the link opens in the
                    ' frProjectDetail frame.
                    treeObj.NavigateUrl = "ProjectBasicInfo.aspx?coid=" & objQueryprj.QueryResult.ValueAsString("CLASS_ID", i) & "," & objQueryprj.QueryResult.ValueAsString("OBJECT_ID", i)
                    treeObj.Target = "frProjectDetail"
                    treeObj.ImageUrl = "images/treeimages/Projects.gif"
                    TreeView1.Nodes.Add(treeObj)
                    ' Finds the schedule objects linked to this project through the
                    ' project-schedule relation. Either end of a relation row can hold the
                    ' project, so both orientations are joined.
                    strsqlstring = "select b.OBJECT_ID, b.CLASS_ID, b." & GetRealName(SmSession, "PMS_NAME") & ", b.REVISION"
                    strsqlstring += " from " & prjPmsRelTbl & " a, " & pmsTab & " b"
                    If dependson > 0 Then
                        strsqlstring += ", TN_SCHEDULE S "
                    End If
                    strsqlstring &= " where ((a.object_id2 = " & objQueryprj.QueryResult.ValueAsString("OBJECT_ID", i)
                    strsqlstring += " and a.object_id1 = b.object_id and a.class_id1 = b.class_id )"
                    strsqlstring += " or (a.object_id1 = " & objQueryprj.QueryResult.ValueAsString("OBJECT_ID", i)
                    strsqlstring += " and a.object_id2 = b.object_id and a.class_id2 = b.class_id ))"
                    ' With a known division, only schedules whose division column equals the
                    ' user's division id, or is negative, are kept.
                    If dependson > 0 Then
                        strsqlstring += " and (S." & PMSModule.GetRealName(SmSession, "DivisionName") & " = " & dependson.ToString & " OR S." & PMSModule.GetRealName(SmSession, "DivisionName") & " < 0 ) AND S.OBJECT_ID = b.OBJECT_ID"
                    End If
                    objQuery.SelectStatement = (strsqlstring)
                    objQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
                    ' A failure of one project's schedule query is shown as an alert and the loop
                    ' goes on to the next project.
                    Try
                        objQuery.Run()
                    Catch ex As System.Exception
                        SmShowAlert(Page, ex, False)
                    End Try
                    For j = 0 To objQuery.QueryResult.RecordCount - 1
                        treeObj1 = New TreeNode
                        ' Each child label is the schedule name followed by its revision, for
                        ' example "Plan A" and revision "B" give "Plan A B".
                        treeObj1.Text = objQuery.QueryResult.ValueAsString(GetRealName(SmSession, "PMS_NAME"), j) & " " & objQuery.QueryResult.ValueAsString("REVISION", j)
                        treeObj1.NavigateUrl = "ProjectSchedule.aspx?coid=" & objQuery.QueryResult.ValueAsString("CLASS_ID", j) & "," & objQuery.QueryResult.ValueAsString("OBJECT_ID", j)
                        treeObj1.Target = "frProjectDetail"
                        treeObj1.ImageUrl = "images/treeimages/schedule.gif"
                        treeObj.ChildNodes.Add(treeObj1)
                    Next
                End If
            Next
            ' Clears both result sets and drops the query objects after the tree is built; this
            ' step is skipped when no projects were found.
            objQuery.QueryResult.Clear()
            objQuery = Nothing
            objQueryprj.QueryResult.Clear()
            objQueryprj = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the tree on postback, since Page_Load calls ShowTree only on the first request;
    ''' calls from here are outside Page_Load's error handler.
    ''' </summary>
    Private Sub btnSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnSearch.Click
        ShowTree(SmSession)
    End Sub

End Class
