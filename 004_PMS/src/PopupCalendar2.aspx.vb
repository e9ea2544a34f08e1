Imports System.Collections.Specialized
Imports System.Globalization


Public Class PopupCalendar2
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents Calendar1 As System.Web.UI.WebControls.Calendar

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private curDate As String

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try

            Dim objReq As NameValueCollection = Me.Request.QueryString
            curDate = objReq.Get("curDate")
            If IsDate(curDate) Then
                Calendar1.SelectedDate = Date.Parse(curDate)
                Calendar1.VisibleDate = Date.Parse(curDate)
            End If
        Catch ex As Exception
            MyPMSModule.SmShowAlert(Page, ex, False)
        End Try

    End Sub

    Private Sub Calendar1_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Calendar1.SelectionChanged
        Try
            Dim str As String
            str = Calendar1.SelectedDate
            Page.ClientScript.RegisterStartupScript(Me.GetType(), "SmScript", "<script language='javascript'>fnSetDate('" & str & "');</script>")
        Catch ex As Exception
            MyPMSModule.SmShowAlert(Page, ex, False)
        End Try
    End Sub
End Class
