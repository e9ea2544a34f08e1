' Shows a project's work breakdown as a tree that fills itself in as it is expanded. On load it
' checks the license, retrieves the object named by the oid and cid query values, follows its
' CN_REF_PMS_ID reference to the project schedule, and makes that schedule the root node. Each
' node's Value holds "objectId,classId". The populate handler uses the object id as the parent id
' in a child query, and the selection handler splits the value to pass the selected object to the
' parent frame. Errors during load are shown as page alerts.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports SmarTeam.Std.Foundation

Public Class WBS
    Inherits System.Web.UI.Page
    Protected SmObject As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
    Protected SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession
    Protected ProjectObject As Object
    Protected ProjectSchedule As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
    Dim counter As Integer
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Try
            ' The query values are converted implicitly, so a missing or non-numeric oid or cid
            ' throws here and ends up in the outermost Catch.
            Dim lngObjId As Int64 = Request.QueryString("oid")
            Dim intClassId As Integer = Request.QueryString("cid")

            SmSession = SmarTeam.Std.Foundation.SessionUtility.SmSession
            Try
                PMSModule.MyNlsUtility = New NlsUtility
                Dim result As String = LicenseModule.IsItOK(SmSession, DirectCast(SmSession.UserMetaInfo, SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmUserMetaInfo).UserLogin)
                ' Any license result other than the expected token is added to the alert message,
                ' so the caller sees the reason.
                If result <> "iTiSoK" Then
                    Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(PMSModule.MyNlsUtility, "LBLLICENSE", "It is faild to get license.") & " : " & result)
                End If
                SmObject = SmSession.ObjectStore.RetrieveObject(intClassId, lngObjId)
                If SmObject Is Nothing Then Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(PMSModule.MyNlsUtility, "COMMON.MSG1", "Can't retrieve object."))
                ProjectSchedule = SmObject.GetReferencedObject("CN_REF_PMS_ID")
                If ProjectSchedule Is Nothing Then Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(PMSModule.MyNlsUtility, "COMMON.MSG1", "Can't retrieve object."))
                ' The schedule's data is retrieved before Data is read below for the root node's
                ' name.
                ProjectSchedule.Retrieve()
                Dim RootNode As TreeNode
                Try
                    ' The tree keeps its nodes in view state across postbacks, so an existing root
                    ' is updated in place instead of a second root being added.
                    If TreeView1.Nodes.Count > 0 Then
                        TreeView1.Nodes(0).Value = ProjectSchedule.ObjectId & "," & ProjectSchedule.ClassId
                        TreeView1.Nodes(0).Text = CType(ProjectSchedule.Data, SmarTeam.Std.Interop.SmarTeam.SmRecList.ISmRecord).ValueAsString(PMSModule.GetRealName(SmSession, "PMS_NAME"))
                        TreeView1.Nodes(0).ImageUrl = "images/treeimages/Projects.bmp"

                    Else
                        RootNode = New TreeNode
                        RootNode.Value = ProjectSchedule.ObjectId & "," & ProjectSchedule.ClassId
                        RootNode.Text = CType(ProjectSchedule.Data, SmarTeam.Std.Interop.SmarTeam.SmRecList.ISmRecord).ValueAsString(PMSModule.GetRealName(SmSession, "PMS_NAME"))
                        RootNode.ImageUrl = "images/treeimages/Projects.bmp"
                        ' On demand population fires TreeNodePopulate when the root is first
                        ' expanded, which queries its direct children.
                        RootNode.PopulateOnDemand = True
                        TreeView1.Nodes.Add(RootNode)
                    End If

                Catch ex As Exception
                    MyPMSModule.SmShowAlert(Page, ex, False)
                End Try

            Catch ex As Exception
                MyPMSModule.SmShowAlert(Page, ex, False)
            End Try
        Catch ex As Exception
            MyPMSModule.SmShowAlert(Page, ex, False)
        End Try
    End Sub

    Private Sub TreeView1_SelectedNodeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles TreeView1.SelectedNodeChanged
        ' The node value holds an object id and a class id joined by a comma; only a value with
        ' exactly two parts is passed on.
        Dim S As String() = Split(TreeView1.SelectedNode.Value, ",")
        If S.Length = 2 Then
            ' Writes the object id, class id and JavaScript-encoded node text into hidden fields
            ' of the parent document, where another page can read the selection.
            Page.ClientScript.RegisterStartupScript(Me.GetType(), "SmScript1", "<script language='javascript'>parent.document.getElementById('hidSelectedObjectId').value='" & S(0) & "';parent.document.getElementById('hidSelectedClassId').value='" & S(1) & "';parent.document.getElementById('hidSelectedName').value='" & System.Web.HttpUtility.JavaScriptStringEncode(TreeView1.SelectedNode.Text) & "';" + _
                                "</script>")
        End If
    End Sub

    Private Sub TreeView1_TreeNodePopulate1(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.TreeNodeEventArgs) Handles TreeView1.TreeNodePopulate
        Dim S As String() = Split(e.Node.Value, ",")
        If S(0) IsNot Nothing Then
            Dim newChildNode As TreeNode
            Dim SMSquery As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery

            Dim StrQuery As String
            SmSession = SmarTeam.Std.Foundation.SessionUtility.SmSession
            SMSquery = SmSession.ObjectStore.NewSimpleQuery()
            StrQuery = "select b.object_id OBJECT_ID, b.class_id CLASS_ID ,b." & PMSModule.GetRealName(SmSession, "PMS_NAME") & ", b.CN_WBS_CODE from pms_tree a, tn_pms b "
            ' CLng makes sure only a number is placed into the SQL text. For example, a node value
            ' of "1234,56" gives par_object_id = 1234, and a non-numeric id throws.
            StrQuery = StrQuery & " Where b.object_id = a.son_object_id And par_object_id = " & CStr(CLng(S(0)))
            ' Sorting by the WBS code lists the children in breakdown order, such as 1.1, 1.2,
            ' 1.3.
            StrQuery = StrQuery & " order by b.cn_wbs_code "
            SMSquery.SelectStatement = StrQuery
            SMSquery.RunQueryMode = SmarTeam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.SmConnectionAndStruct
            Try
                SMSquery.Run()
            Catch ex As Exception
                Throw New Exception(ex.Message)
            End Try

            For index As Integer = 0 To SMSquery.QueryResult.RecordCount - 1
                newChildNode = New TreeNode()
                ' The text shows the WBS code before the name, so code "1.2" and name "Design"
                ' display as "1.2 Design".
                newChildNode.Text = SMSquery.QueryResult.ValueAsString("CN_WBS_CODE", index) & " " & SMSquery.QueryResult.ValueAsString(PMSModule.GetRealName(SmSession, "PMS_NAME"), index)
                newChildNode.Value = SMSquery.QueryResult.ValueAsString("OBJECT_ID", index) & "," & SMSquery.QueryResult.ValueAsString("CLASS_ID", index)
                ' The row's class id is compared with the id of the class named by TASK_CLASS.
                ' Matching rows get the task icon, and all other rows get the event icon.
                If SMSquery.QueryResult.ValueAsInteger("CLASS_ID", index) = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "TASK_CLASS")).ClassId Then
                    newChildNode.ImageUrl = "images/treeimages/task.gif"
                Else
                    newChildNode.ImageUrl = "images/treeimages/event.gif"
                    ' Non-task nodes expand when clicked instead of being selected, so only task
                    ' nodes raise the selection handler.
                    newChildNode.SelectAction = TreeNodeSelectAction.Expand
                End If
                ' Every child is marked for on demand population, so its own children are queried
                ' the first time it is expanded, even if it turns out to have none.
                newChildNode.PopulateOnDemand = True
                e.Node.ChildNodes.Add(newChildNode)
            Next index
            ' The query result is cleared after all child nodes have been built from it.
            SMSquery.QueryResult.Clear()
            SMSquery = Nothing
        End If
    End Sub

End Class
