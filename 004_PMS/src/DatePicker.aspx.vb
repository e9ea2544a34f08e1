''' <summary>
''' Calendar page. The chosen date is handed back through a client-side call rather than a server
''' redirect.
''' </summary>
Public Class DatePicker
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
        'Put user code to initialize the page here
    End Sub

    Private Sub Calendar1_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles Calendar1.SelectionChanged
        ' fnSetDate must exist in the page's client script. The date is passed as a yyyy-MM-dd
        ' string.
        Page.ClientScript.RegisterStartupScript(Me.GetType(), "SmScript", "<script language='javascript'>fnSetDate('" + Calendar1.SelectedDate.ToString("yyyy-MM-dd") + "');</script>")
    End Sub
End Class
