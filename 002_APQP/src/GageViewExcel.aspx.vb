Public Class GageViewExcel
    Inherits System.Web.UI.Page

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'Tell the browser that what is comming is an excel file.
        Response.ContentType = "application/vnd.ms-excel"
        Response.CacheControl = "public"
        Response.AddHeader("Content-Disposition", "attachment;filename=Gage.xls")
        ' The sheet GageReport.aspx posted and kept in the session forms the downloaded file.
        Response.Write(Session("Gage_Excel"))

    End Sub

End Class
