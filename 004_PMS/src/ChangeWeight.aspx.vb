Imports System.collections

''' <summary>
''' Fills the weight dialog with localized texts and puts the starting ratio into txtWeight.
''' </summary>
Public Class ChangeWeight
    Inherits System.Web.UI.Page
		''' <summary>
		''' Protected, not private, so the page markup deriving from this class can read these
		''' texts.
		''' </summary>
		Protected sAlertMsg1 As String
		Protected sAlertMsg2 As String
		Protected sLblMsg As String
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
		Try
			Response.AddHeader("Cache-Control", "no-cache")
			Response.AddHeader("Expires", "-1")
			Response.AddHeader("Pragma", "no-cache")

			Dim sWeight As String
			' In VB a string compared with = to Nothing also matches an empty string, so a missing
			' or empty weight parameter falls back to "100".
			If Request.QueryString("weight") = Nothing Then
				sWeight = "100"
			Else
				sWeight = Request.QueryString("weight")
			End If

			Dim sPage As String = Request.QueryString("nb")

			Dim ns As SmarTeam.Std.Foundation.NlsUtility = New SmarTeam.Std.Foundation.NlsUtility()
			lblPageSubject.Text = SmartProjectGetTranslatedMessage(ns, "PAGECHANGEWEIGHT.PAGESUBJECT", "Weight Change")
			lblPageNav.Text = SmartProjectGetTranslatedMessage(ns, "PAGECHANGEWEIGHT.PAGESUBJECT", "Weight Change")
			' Same rule here: with no "nb" value the nav label is just the subject. The value is
			' HTML-encoded because it comes from the query string.
			If Not sPage = "" Then
				lblPageNav.Text = Server.HtmlEncode(sPage) & ">" & lblPageNav.Text
			End If

			lblMsg.Text = SmartProjectGetTranslatedMessage(ns, "PAGECHANGEWEIGHT.LBLMSG1", "Please, input weight ratio.")
			sLblMsg = SmartProjectGetTranslatedMessage(ns, "PAGECHANGEWEIGHT.LBLMSG2", "Value Range")
			sAlertMsg1 = SmartProjectGetTranslatedMessage(ns, "PAGECHANGEWEIGHT.ALERTMSG1", "Input value is not available. Please, retry.")
			sAlertMsg2 = SmartProjectGetTranslatedMessage(ns, "PAGECHANGEWEIGHT.ALERTMSG2", "Input value is out of range. Please, retry.")


			txtWeight.Value = sWeight
		Catch ex As Exception
			SmShowAlert(Page, ex, False)
		End Try

	End Sub


End Class
