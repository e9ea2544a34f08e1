' SaveCostExcel sends the cost table that CostSummary left in the session as an Excel download.
Public Class CostExcelTests

    <Fact>
    Public Sub TheCostTableInTheSessionGoesOutAsAnExcelFile()
        Dim Page As PMS.SaveCostExcel = NewPage(Of PMS.SaveCostExcel)("")
        Dim Rows As New DataTable("tblOutput")
        Rows.Columns.Add("No")
        Rows.Columns.Add("Task Name")
        Rows.Rows.Add("000", "Planning")
        Rows.Rows.Add("001", "Requirements")
        Page.Session("dtOutput") = Rows
        [Call](Page, "Page_Load", Nothing, EventArgs.Empty)
        Assert.Equal("application/vnd.ms-excel", Page.Response.ContentType)
        Assert.Equal(2, CType(Ctl(Page, "rptOutput"), Web.UI.WebControls.Repeater).Items.Count)
    End Sub

End Class
