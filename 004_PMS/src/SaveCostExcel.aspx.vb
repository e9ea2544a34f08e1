Public Class SaveCostExcel
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents rptOutput As System.Web.UI.WebControls.Repeater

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

        ' Reads the same session key as the output export, so this file gets whatever table that
        ' key holds.
        rptOutput.DataSource = Session("dtOutput")
        rptOutput.DataBind()

        Dim szExcelFileName As String = "Cost.xls"

        'Tell the browser that what is comming is an excel file.
        Response.ContentType = "application/vnd.ms-excel"
        Response.CacheControl = "public"
        Response.AddHeader("Content-Disposition", "attachment;filename=" & szExcelFileName)
        ' Flushing sends the headers at once, so they must be set before this call; the markup
        ' rendered after Load becomes the file body.
        Response.Flush()

    End Sub
End Class
