' The site as web/serve.sh serves it: each page opens at its address for a sample object of the data
' model and shows the licence refusal, the licence manager's only answer here.
Public Class SiteTests
    Implements IClassFixture(Of Site)

    Private Shared Function [Get](ByVal Page As String) As String
        Return Site.Get("APQP/" & Page)
    End Function

    <Theory>
    <InlineData("ControlPlan.aspx?cid=201&oid=601")>
    <InlineData("ControlPlanCopy.aspx?cid=242&oid=503")>
    <InlineData("fmeaCopy.aspx?cid=242&oid=503")>
    <InlineData("FMEA_Report.aspx?cid=211&oid=701")>
    <InlineData("FMEAExport.aspx?cid=211&oid=701")>
    <InlineData("FMEAChart.aspx?cid=211&oid=701")>
    <InlineData("GageReport.aspx?cid=221&oid=801")>
    Public Sub EachPageOpensAndShowsTheRefusal(ByVal Page As String)
        Assert.Contains(" : 1008", [Get](Page))
    End Sub

    ' ControlPlan fills its process flow list before the check: the markup renders it after the blank option.
    <Fact>
    Public Sub TheControlPlanOffersTheProcessFlowsOfTheData()
        Assert.Contains("<option value=""-1""></option><option value=""311"">Operation</option><option value=""312"">Inspection</option>", [Get]("ControlPlan.aspx?cid=201&oid=601"))
    End Sub

    <Fact>
    Public Sub ThePagesThatCheckNoLicenceAnswer()
        Assert.Equal("", [Get]("FMEAChartData.aspx"))
        Assert.Equal("", [Get]("FMEAViewExcel.aspx"))
        Assert.Equal("", [Get]("GageViewExcel.aspx"))
    End Sub

End Class
