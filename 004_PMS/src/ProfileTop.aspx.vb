Public Class ProfileTop
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents lblPageSubject As System.Web.UI.WebControls.Label
    Protected WithEvents lblPageNav As System.Web.UI.WebControls.Label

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

        Dim objUID As String = Request.QueryString("uid")
        Dim objCats As String = Request.QueryString("nb")
        Dim objNLSKEY As String = Request.QueryString("NLSKEY")
        Dim objDef As String = Server.HtmlEncode(Request.QueryString("Default"))
        Dim nlsObject As New SmarTeam.Std.Foundation.NlsUtility

        lblPageSubject.Text = SmartProjectGetTranslatedMessage(nlsObject, objNLSKEY, objDef)
        lblPageNav.Text = SmartProjectGetTranslatedMessage(nlsObject, objNLSKEY, objDef)
        If Not (objCats = "") Then
            lblPageNav.Text = Server.HtmlEncode(objCats) & ">" & lblPageNav.Text
        End If
        If (objUID = "") Then
            lblPageNav.Text = "Smart Project>" & lblPageNav.Text
        End If
    End Sub

End Class
