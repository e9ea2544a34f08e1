Public Class FMEAViewExcel
    Inherits System.Web.UI.Page

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'Tell the browser that what is comming is an excel file.
        Response.ContentType = "application/vnd.ms-excel"
        Response.CacheControl = "public"
        Response.AddHeader("Content-Disposition", "attachment;filename=FMEA.xls")
        ' The sheet FMEAExport.aspx posted and kept in the session forms the downloaded file.
        Response.Write(Session("DFMEA_Excel"))

    End Sub

End Class
