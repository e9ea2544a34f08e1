' The pages that check no licence and send what the session holds.
Public Class ChartAndExcelTests

    ''' <summary>
    ''' No query string is given; the chart XML is put in the session before Page_Load, and the test
    ''' expects the page to send it verbatim as text/xml.
    ''' </summary>
    <Fact>
    Public Sub FMEAChartDataSendsTheSessionsChartXml()
        Dim Page As FMEAChartData = NewPage(Of FMEAChartData)("")
        Page.Session("FMEAChartXmlData") = "<graph caption='RPN'></graph>"
        [Call](Page, "Page_Load", Nothing, EventArgs.Empty)
        Assert.Contains("<graph caption='RPN'></graph>", Output(Page))
        Assert.Equal("text/xml", Page.Response.ContentType)
    End Sub

    ''' <summary>
    ''' Each Excel page reads its sheet from a session key of its own (DFMEA_Excel, Gage_Excel); the
    ''' test checks the content type on the FMEA page only.
    ''' </summary>
    <Fact>
    Public Sub TheExcelPagesSendTheSessionsSheetAsAnExcelDownload()
        Dim Fmea As FMEAViewExcel = NewPage(Of FMEAViewExcel)("")
        Fmea.Session("DFMEA_Excel") = "<table><tr><td>DFMEA</td></tr></table>"
        [Call](Fmea, "Page_Load", Nothing, EventArgs.Empty)
        Assert.Contains("<td>DFMEA</td>", Output(Fmea))
        Assert.Equal("application/vnd.ms-excel", Fmea.Response.ContentType)
        Dim Gage As GageViewExcel = NewPage(Of GageViewExcel)("")
        Gage.Session("Gage_Excel") = "<table><tr><td>Gage</td></tr></table>"
        [Call](Gage, "Page_Load", Nothing, EventArgs.Empty)
        Assert.Contains("<td>Gage</td>", Output(Gage))
    End Sub

End Class
