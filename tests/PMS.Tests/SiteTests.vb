Imports System.Collections.Specialized

' The PMS pages as web/serve.sh serves them, each at its address for the sample project PRJ-101 (52),
' its schedule (101) and tasks. Pages that call IsItOK show the licence manager's refusal.
Public Class SiteTests
    Implements IClassFixture(Of Site)

    Private Shared Function [Get](ByVal Page As String) As String
        Return Site.Get("PMS/" & Page)
    End Function

    <Theory>
    <InlineData("AssignEngineer.aspx?oid=104&cid=412&nb=x")>
    <InlineData("BuildDocDefaultStructure.aspx?oid=53&cid=402&nb=x")>
    <InlineData("CalcAllProgress.aspx?oid=101&cid=411")>
    <InlineData("CopyLinkFromPreviousRevision.aspx?oid=101&cid=411")>
    <InlineData("CostSummary.aspx?oid=101&cid=411&nb=x")>
    <InlineData("DocTree.aspx?oid=52&cid=402")>
    <InlineData("GanttBar2.aspx?cid=411&oid=101&Width=800&Height=600&nb=x")>
    <InlineData("GanttBar4.aspx?cid=411&oid=101&Width=800&Height=600&nb=x")>
    <InlineData("OutputReport.aspx?oid=101&cid=411&nb=x")>
    <InlineData("OnSendBefore.aspx?GuiIdForWFEvent=x")>
    Public Sub EachPageThatChecksTheLicenceShowsTheRefusal(ByVal Page As String)
        Assert.Contains(" : 1008", [Get](Page))
    End Sub

    <Theory>
    <InlineData("ChangeWeight.aspx?weight=50&nb=x", "txtWeight")>
    <InlineData("Changeratio.aspx?nb=x", "txtRatio")>
    <InlineData("DefaultCockpit.aspx", "<body")>
    <InlineData("FrameBottom.aspx", "<body")>
    <InlineData("FrameProgressBar.aspx", "<body")>
    <InlineData("GanttLegend.aspx", "lblDelayed")>
    <InlineData("HelpAboutSP9.aspx", "<h3>SP9</h3>")>
    <InlineData("Approve.aspx?GuiIdForWFEvent=x", "TEXTAREA1")>
    Public Sub EachPageWithoutACheckShows(ByVal Page As String, ByVal Part As String)
        Assert.Contains(Part, [Get](Page))
    End Sub

    ' ResourceBar's and WebForm_Aspx's image addresses for the schedule: an image of the size asked for,
    ' with something drawn on it.
    <Theory>
    <InlineData("Type=RSRC&cid=411&oid=101&Width=685&Height=100&RowHeight=20&ColumnWidth=625&UserNo=4&UserID0=12&UserID1=13&UserID2=11&UserID3=14&rd=1", 685, 100)>
    <InlineData("Type=PERT&cid=411&oid=101&Width=794&Height=473&du=1", 794, 473)>
    Public Sub ImagesDrawsTheImageOfTheSchedule(ByVal Query As String, ByVal Width As Integer, ByVal Height As Integer)
        Using Client As New Net.WebClient, Image As New Drawing.Bitmap(New MemoryStream(Client.DownloadData("http://127.0.0.1:8080/WebEditor/PMS/Images.aspx?" & Query)))
            Assert.Equal(New Drawing.Size(Width, Height), Image.Size)
            Assert.True(Enumerable.Range(0, Width).Any(Function(X) Enumerable.Range(0, Height).Any(Function(Y) Image.GetPixel(X, Y).ToArgb() <> Drawing.Color.White.ToArgb())))
        End Using
    End Sub

    <Fact>
    Public Sub ConfigurationCheckFindsEachConfiguredNameOfTheDataModel()
        Dim Text As String = [Get]("ConfigurationCheck.aspx?nb=x")
        Assert.Contains("<tr><td> PRJ_CLASS </td><td> OK", Text)
        Assert.Contains("<tr><td> PMS_SEQUENCE </td><td> OK", Text)
        Assert.DoesNotContain(" KO", Text)
    End Sub

    <Fact>
    Public Sub GetDurationPutsTheWorkingDaysIntoTheParentsField()
        Dim Form As New NameValueCollection From {{"__EVENTTARGET", "lbnGetDuration"}, {"ObjectId", "52"}, {"sDates", "2024-02-29"}, {"eDates", "2024-03-05"}}
        Assert.Contains("parent.getRef('txtDuration').value = 3;", Site.PostBack("PMS/GetDuration.aspx", Form))
    End Sub

    <Fact>
    Public Sub ThePickedDateGoesBackToTheParent()
        ' A day of the month shown: the calendar posts its days since 1 January 2000.
        Dim Day As String = Text.RegularExpressions.Regex.Match([Get]("DatePicker.aspx"), "__doPostBack\('Calendar1','(\d+)'\)").Groups(1).Value
        Dim Form As New NameValueCollection From {{"__EVENTTARGET", "Calendar1"}, {"__EVENTARGUMENT", Day}}
        Assert.Contains("fnSetDate('" & #1/1/2000#.AddDays(CInt(Day)).ToString("yyyy-MM-dd") & "');", Site.PostBack("PMS/DatePicker.aspx", Form))
    End Sub

    <Fact>
    Public Sub DelParticipantListsTheUsersTasksAndDeletesThem()
        ' A participant of the test's own: pms_pm on the task Design review (107).
        Sql("insert into pms_taskuser (cn_task_id, cn_reluser_id, cn_prate, cn_delegate) values (107, 11, 100, 'N')")
        Dim Page As String = "PMS/DelParticipant.aspx?uid=11&ProjectObjectId=52&tblName=t&idx=1&nb=x"
        Assert.Contains("Design review", Site.Get(Page))
        Site.PostBack(Page, New NameValueCollection From {{"btnOk.x", "5"}, {"btnOk.y", "5"}})
        Assert.Equal(0L, Sql("select count(*) from pms_taskuser where cn_reluser_id = 11"))
    End Sub

End Class
