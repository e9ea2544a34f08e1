' GageReport.aspx: the Gage R&R figures of the sample gage 221/801 (3 operators x 3 trials x 10 parts).
Public Class GageReportTests

    <Fact>
    Public Sub BehindTheCheckTheOperatorsRowsAndTheRAndRFiguresAreShown()
        Dim Page As GageReport = NewPage(Of GageReport)("cid=221&oid=801")
        [Call](Page, "Page_Load", Nothing, EventArgs.Empty)
        Dim Session As Object = Field(Page, "SmSession")
        SetField(Page, "GageHeadObj", Session.ObjectStore.RetrieveObject(221, 801))
        [Call](Page, "AddHeader")
        [Call](Page, "AddElements")
        [Call](Page, "AddSummary")
        ' One block per operator with the trials, their average and range over the 10 parts.
        Dim Rows As String = Ctl(Page, "lblList").Text
        Assert.Contains("<td width='7%' rowspan='5'>A</td>" & vbCrLf & "<td width='7%'>1</td>" & vbCrLf & "<td width='7%'>2.014</td>", Rows)
        Assert.Contains("<td width='12%' style='border-left:0;'>2.0053</td>", Rows)
        Assert.Contains("<td width='7%' rowspan='5'>C</td>", Rows)
        Assert.Equal(3, Field(Page, "OperLoop"))
        ' R-double-bar 0.004, Ro 0.007 and Rp 0.129 of the sample, with 5.15 sigma and the d2* of GageData.xml.
        Dim Summary As String = Ctl(Page, "lblList2").Text
        Assert.Contains("<i>EV=</i></td>" & vbCrLf & "<td colspan='2' style='border-left:0;'>0.0122<", Summary)
        Assert.Contains("0.0187<", Summary)
        Assert.Contains("0.2089<", Summary)
        Assert.Contains("0.0223<", Summary)
    End Sub

End Class
