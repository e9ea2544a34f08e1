' Stand-in for the PDM system's inbox web control (SmartBox): the flow processes whose working node
' has the signed-in user among its users (the tables of stubs/Pdm/db/02_flow.sql), as an HTML table.
' Each row links the process to NavigateUrl in Target, its "(ClassId)", "(ObjectId)" and
' "(NodeObjectId)" replaced by the process's class and id and the node's id, and the node to
' MessageNavigateUrl in MessageTarget with the same three values. DataBind reads the rows; they are
' kept in the view state for postbacks.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Namespace SmarTeam.Std.Web.UI.WebControls.SmartBox

    Public Enum BoxType
        Inbox
    End Enum

    Public Class SmartBox
        Inherits WebControl

        Public NavigateUrl As String
        Public Target As String
        Public BoxType As BoxType
        Public MessageTarget As String
        Public MessageNavigateUrl As String

        ' Each row: class id, process id, process name, node id, node name.
        Private Property Rows As ArrayList
            Get
                Return CType(ViewState("Rows"), ArrayList)
            End Get
            Set(ByVal Value As ArrayList)
                ViewState("Rows") = Value
            End Set
        End Property

        Protected Overrides Sub OnDataBinding(ByVal e As EventArgs)
            MyBase.OnDataBinding(e)
            Dim User As Integer = Global.SmarTeam.Std.Foundation.SessionUtility.SmSession.UserMetaInfo.User.ObjectId
            Dim Result As New ArrayList
            For Each Row As DataRow In PdmDb.Table("select p.class_id, p.object_id, p.tdm_name, n.object_id, n.tdm_name from tdm_sf_node n join tdm_sf_node_user u on u.node_id = n.object_id join tdm_sf_process p on p.object_id = n.process_id where n.working and u.user_id = @p0 order by p.object_id, n.object_id", User).Rows
                Result.Add(Row.ItemArray.Select(Function(V) If(TypeOf V Is DBNull, "", CStr(V))).ToArray())
            Next
            Rows = Result
        End Sub

        Protected Overrides ReadOnly Property TagKey As HtmlTextWriterTag
            Get
                Return HtmlTextWriterTag.Table
            End Get
        End Property

        Protected Overrides Sub RenderContents(ByVal Writer As HtmlTextWriter)
            Writer.Write("<tr><th>Process</th><th>Step</th></tr>")
            If Rows Is Nothing Then Return
            For Each Row As String() In Rows
                Writer.Write("<tr><td>" & Anchor(NavigateUrl, Target, Row, Row(2)) & "</td><td>" & Anchor(MessageNavigateUrl, MessageTarget, Row, Row(4)) & "</td></tr>")
            Next
        End Sub

        Private Shared Function Anchor(ByVal Url As String, ByVal Frame As String, ByVal Row As String(), ByVal Text As String) As String
            If String.IsNullOrEmpty(Url) Then Return HttpUtility.HtmlEncode(Text)
            If Url.Contains("(") Then
                Url = Url.Replace("(ClassId)", Row(0)).Replace("(ObjectId)", Row(1)).Replace("(NodeObjectId)", Row(3))
            Else
                Url &= If(Url.Contains("?"), "&", "?") & "CID=" & Row(0) & "&OID=" & Row(1) & "&CurrentNodeObjectId=" & Row(3)
            End If
            Return "<a href=""" & HttpUtility.HtmlAttributeEncode(Url) & """" & If(String.IsNullOrEmpty(Frame), "", " target=""" & HttpUtility.HtmlAttributeEncode(Frame) & """") & ">" & HttpUtility.HtmlEncode(Text) & "</a>"
        End Function
    End Class

End Namespace
