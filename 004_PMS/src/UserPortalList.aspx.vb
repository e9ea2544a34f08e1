#Region "Imports statements"
Imports Ds.Bpc.NLS.Controls
Imports Ds.Bpc.UI.Web
Imports Ds.Bpc.Foundation
Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports System.Data.SqlClient
Imports Ds.Bpc.Enterprise
Imports Ds.Bpc.Foundation.Specialized
Imports SmarTeam.Std.Web.Specialized
Imports SmarTeam.Std.Foundation.Specialized
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports System.Web.UI.WebControls
#End Region

Partial Public Class UserPortalList
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Session from SessionUtility, read on each load and used for the metadata lookups, the
    ''' license check and the project query.
    ''' </summary>
    Protected SmSession As ISmSession
    ''' <summary>
    ''' User whose projects are listed: either the logged-in user or the one named by the uid query
    ''' value. Its ObjectId is used in the query filter and in every link.
    ''' </summary>
    Protected SelectedUser As ISmObject

    ''' <summary>
    ''' Passed to the message translation call when the license error text is built.
    ''' </summary>
    Dim MyNlsUtility As NlsUtility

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
    ''' Builds the tree: a root node for the selected user, then one child per related project. Any
    ''' failure is caught and shown as an alert instead of ending the request.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
      Try
        ' These three headers tell browsers and proxies not to cache, so the tree reflects current
        ' project assignments.
        Response.AddHeader("Cache-Control", "no-cache")
        Response.AddHeader("Expires", "-1")
        Response.AddHeader("Pragma", "no-cache")

        SmSession = SessionUtility.SmSession

        ' A missing uid yields Nothing, which VB treats as equal to "", so both a missing and an
        ' empty uid fall back to the logged-in user.
        If Request.QueryString("uid") = "" Then
          SelectedUser = SmSession.UserMetaInfo.GetUserObject(SmSession.MetaInfo.SmClassByName("Users").ClassId, SmSession.UserMetaInfo.UserId)
        Else
          ' A non-numeric uid makes CType throw an InvalidCastException, which the Catch below
          ' reports as an alert.
          SelectedUser = SmSession.UserMetaInfo.GetUserObject(SmSession.MetaInfo.SmClassByName("Users").ClassId, CType(Request.QueryString("uid"), Integer))
        End If

        SmSession = SessionUtility.SmSession
        Dim licenseResult As String = LicenseModule.IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)
        ' Any result other than the expected string counts as a failure, and that result is
        ' appended to the translated message.
        If licenseResult <> "iTiSoK" Then
          Throw New Exception(SmartProjectGetTranslatedMessage(MyNlsUtility, "LBLLICENSE", "It is faild to get license.") & " : " & licenseResult)
        End If

        Dim Node As New TreeNode
        Node.Text = SelectedUser.Data.Value("LOGIN")
        Node.ImageUrl = "images/user.gif"
        Node.Target = "frUserPortalDetail"

        ' The root links to the all-tasks view for this user, opened in the detail frame.
        Node.NavigateUrl = "UserPortalInfo.aspx?key=ALLTASKS&uid=" & SelectedUser.ObjectId
        TreeView1.Nodes.Add(Node)

        ' Runs only after the root node is added, because the project nodes are attached as its
        ' children.
        GetProjectList(Node)

      Catch ex As Exception
        ' Nodes added before the exception stay in the tree, so a later failure can leave a partly
        ' built tree.
        Call SmShowAlert(Me.Page, ex, False)
      End Try
    End Sub

    ''' <summary>
    ''' Queries the user-project relation and adds one child node under nodeP for each project that
    ''' is linked to SelectedUser and whose name does not contain "TEMPLATE".
    ''' </summary>
    Private Sub GetProjectList(ByVal nodeP As TreeNode)
      Dim strQuery As String = ""
      Dim intProjectClass As Integer
      Dim intTemplateClass As Integer

      Dim indx, view_count As Integer
      Dim NodeP1 As TreeNode

      ' Logical names are mapped to real class names through GetRealName, and the class ids found
      ' are placed straight into the SQL text.
      Dim intRelationClass As Integer = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "USR_PRJ_REL")).ClassId
      intTemplateClass = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PRJ_LEAF_CLASS")).ClassId
      '06/10/2016 - Bug 196727 - Sending the user Id to get the relevant projects.
      Dim oQuery As ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
      oQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct

      strQuery = "select a.class_id1, a.object_id1, a.class_id2, a.object_id2, b." & PMSModule.GetRealName(SmSession, "PRJ_CODE") & ", b." & PMSModule.GetRealName(SmSession, "PRJ_NAME")
      strQuery += " from " & SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "USR_PRJ_REL")).TableName & " a, " & SmSession.MetaInfo.SmClassByName("Projects").TableName & " b"
      strQuery += " where a.class_id = " & intRelationClass

      ' The relation can store the project on either side, so the OR matches both orders. Example:
      ' class_id1 = template class, object_id1 = the project and object_id2 = the user.
      strQuery += " and ( (a.object_id1 = b.object_id and a.class_id1 = " & intTemplateClass & " and a.object_id2 = " & SelectedUser.ObjectId

      strQuery += " ) or ( a.object_id2 = b.object_id and a.class_id2 = " & intTemplateClass & " and a.object_id1 = " & SelectedUser.ObjectId & " )) order by b." & PMSModule.GetRealName(SmSession, "PRJ_NAME")

      oQuery.SelectStatement = strQuery
      oQuery.Run()
      ' With zero rows the loop is skipped, and the user node has no children.
      view_count = oQuery.QueryResult.RecordCount
      If view_count > 0 Then
        For indx = 0 To view_count - 1
          ' InStr with CompareMethod.Text ignores case and returns 0 when the text is not found. A
          ' project named "Site Template A" is therefore skipped.
          If InStr(1, oQuery.QueryResult.Value(PMSModule.GetRealName(SmSession, "PRJ_NAME"), indx), "TEMPLATE", CompareMethod.Text) = 0 Then
            ' Decides which side of the relation row holds the project, so that the right object
            ' id goes into the link.
            If ((oQuery.QueryResult.ValueAsInteger("CLASS_ID1", indx) = intTemplateClass) Or (oQuery.QueryResult.ValueAsInteger("CLASS_ID1", indx) = intProjectClass)) Then
              NodeP1 = New TreeNode
              If oQuery.QueryResult.ValueAsInteger("CLASS_ID1", indx) = intTemplateClass Then
                NodeP1.Text = oQuery.QueryResult.ValueAsString(PMSModule.GetRealName(SmSession, "PRJ_NAME"), indx)
                NodeP1.ImageUrl = "images/treeimages/Projects.gif"
                NodeP1.Target = "frUserPortalDetail"
                ' The key is "S" followed by the project's object id. For example, project 42 and
                ' user 7 give UserPortalInfo.aspx?key=S42&uid=7.
                NodeP1.NavigateUrl = "UserPortalInfo.aspx?key=S" & oQuery.QueryResult.ValueAsString("OBJECT_ID1", indx) & "&uid=" & SelectedUser.ObjectId
                nodeP.ChildNodes.Add(NodeP1)
              Else
                NodeP1.Text = oQuery.QueryResult.ValueAsString(PMSModule.GetRealName(SmSession, "PRJ_NAME"), indx)
                NodeP1.ImageUrl = "images/treeimages/classes.gif"
                NodeP1.Target = "frUserPortalDetail"
                NodeP1.NavigateUrl = "UserPortalInfo.aspx?key=S" & oQuery.QueryResult.ValueAsString("OBJECT_ID1", indx) & "&uid=" & SelectedUser.ObjectId
                nodeP.ChildNodes.Add(NodeP1)
              End If
            Else
              ' This is the reverse case: the project is on side 2, so OBJECT_ID2 supplies the id
              ' in the link.
              If oQuery.QueryResult.ValueAsInteger("CLASS_ID2", indx) = intTemplateClass Then
                NodeP1 = New TreeNode
                If oQuery.QueryResult.ValueAsInteger("CLASS_ID2", indx) = intTemplateClass Then
                  NodeP1.Text = oQuery.QueryResult.ValueAsString(PMSModule.GetRealName(SmSession, "PRJ_NAME"), indx)
                  NodeP1.ImageUrl = "images/treeimages/Projects.gif"
                  NodeP1.Target = "frUserPortalDetail"
                  NodeP1.NavigateUrl = "UserPortalInfo.aspx?key=S" & oQuery.QueryResult.ValueAsString("OBJECT_ID2", indx) & "&uid=" & SelectedUser.ObjectId

                  nodeP.ChildNodes.Add(NodeP1)
                Else
                  NodeP1.Text = oQuery.QueryResult.ValueAsString(PMSModule.GetRealName(SmSession, "PRJ_NAME"), indx)
                  NodeP1.ImageUrl = "images/treeimages/classes.gif"
                  NodeP1.Target = "frUserPortalDetail"
                  NodeP1.NavigateUrl = "UserPortalInfo.aspx?key=S" & oQuery.QueryResult.ValueAsString("OBJECT_ID2", indx) & "&uid=" & SelectedUser.ObjectId
                  nodeP.ChildNodes.Add(NodeP1)
                End If
              End If
            End If
          End If
        Next
      End If
    End Sub
  End Class
