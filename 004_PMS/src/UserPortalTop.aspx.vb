Imports SmarTeam.Std.Foundation

Partial Public Class UserPortalTop
  Inherits System.Web.UI.Page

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

  Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
    Response.AddHeader("Cache-Control", "no-cache")
    Response.AddHeader("Expires", "-1")
    Response.AddHeader("Pragma", "no-cache")

    Dim Uid As String = Request.QueryString("uid")
    Dim NavBar As String = Request.QueryString("nb")

    lblPageSubject.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERPORTALTOP.PAGESUBJECT", "User Project")
    lblPageNav.Text = NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERPORTALTOP.PAGENAV", "Project")
    If NavBar <> "" Then
      lblPageNav.Text = Server.HtmlEncode(NavBar) & ">" & lblPageNav.Text
    End If

    If Uid = "" Then
      lblPageNav.Text = "Smart Project>" & lblPageNav.Text
    End If

    lblDate.Text = System.DateTime.Now.ToLongDateString

  End Sub

End Class
