Imports System.Collections.Specialized

' The PMS pages as web/serve.sh serves them, each at its address for the sample project PRJ-101 (52),
' its schedule (101) and tasks. Pages that call IsItOK show the licence manager's refusal.
Public Class SiteTests
    Implements IClassFixture(Of Site)

    ''' <summary>
    ''' Every page address in this class is relative to the PMS folder, so test data gives only the
    ''' page name and its query. The brackets are needed because Get is a Visual Basic keyword.
    ''' </summary>
    Private Shared Function [Get](ByVal Page As String) As String
        Return Site.Get("PMS/" & Page)
    End Function

    ''' <summary>
    ''' Each entry is one page with a query that points at the sample project, schedule or task rows
    ''' it needs. The page is expected to stop at the licence check before it renders anything else.
    ''' </summary>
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
    <InlineData("PROJECTSEARCHTOP.aspx")>
    <InlineData("PMSWBSOrderChange.aspx?cid=411&oid=101&nb=x")>
    <InlineData("ProjectCopy.aspx?oid=53&cid=402&nb=x")>
    <InlineData("ProjectList.aspx?mode=U&uid=11")>
    <InlineData("ProjectStat.aspx")>
    <InlineData("RegenerateWBS.aspx?oid=101&cid=411")>
    <InlineData("ResourceBar.aspx?cid=411&oid=101&Width=800&Height=600&nb=x")>
    <InlineData("ResourceByPerson.aspx?uid=13&Width=800&Height=600&nb=x")>
    <InlineData("RetrieveOutputs.aspx?oid=104&cid=412&nb=x")>
    <InlineData("Scheduling.aspx?oid=101&cid=411&nb=x")>
    <InlineData("SetParticipants.aspx?oid=52&cid=402&nb=x")>
    <InlineData("SetPrecedence.aspx?oid=105&cid=412&nb=x")>
    <InlineData("SetWeight.aspx?oid=102&cid=412&nb=x")>
    <InlineData("SubProject.aspx?oid=107&cid=412&nb=x")>
    <InlineData("TaskAttrib.aspx?oid=105&cid=412&nb=x")>
    <InlineData("TaskLinkOutput.aspx?oid=105&cid=412&nb=x")>
    <InlineData("Tasks.aspx?ProjectObjectId=52&uid=13&nb=x")>
    <InlineData("UserPortalList.aspx?uid=13")>
    <InlineData("UserSearch.aspx?AddMode=1&nb=x")>
    <InlineData("WBS.aspx?oid=101&cid=411")>
    <InlineData("WBSCopy.aspx?oid=53&cid=402&nb=x")>
    <InlineData("WebForm_Aspx.aspx?cid=411&oid=101&Width=800&Height=600&nb=x")>
    <InlineData("WorkCalendar.aspx")>
    <InlineData("tasklinksubproject.aspx?oid=107&cid=412&nb=x")>
    <InlineData("usersearchforresource.aspx?AddMode=1&nb=x")>
    Public Sub EachPageThatChecksTheLicenceShowsTheRefusal(ByVal Page As String)
        ' A refused page is recognised only by the text " : 1008" appearing anywhere in its
        ' response. A page that stopped rendering for some other reason would fail here.
        Assert.Contains(" : 1008", [Get](Page))
    End Sub

    ''' <summary>
    ''' Each case pairs a page with a fragment that only a fully rendered page holds. Examples are a
    ''' control id, a frame tag, or a value read from the sample rows.
    ''' </summary>
    <Theory>
    <InlineData("ChangeWeight.aspx?weight=50&nb=x", "txtWeight")>
    <InlineData("Changeratio.aspx?nb=x", "txtRatio")>
    <InlineData("DefaultCockpit.aspx", "<body")>
    <InlineData("FrameBottom.aspx", "<body")>
    <InlineData("FrameProgressBar.aspx", "<body")>
    <InlineData("GanttLegend.aspx", "lblDelayed")>
    <InlineData("HelpAboutSP9.aspx", "<h3>SP9</h3>")>
    <InlineData("Approve.aspx?GuiIdForWFEvent=x", "TEXTAREA1")>
    <InlineData("PROJECTSEARCH.aspx", "<frame")>
    <InlineData("ProjectProfile.aspx?coid=402,52", "<frame")>
    <InlineData("ScheduleProfile.aspx?coid=411,101", "<frame")>
    <InlineData("TaskSetting.aspx", "<frame")>
    <InlineData("UserPortal.aspx?uid=13", "<frame")>
    <InlineData("UserProject.aspx?uid=13", "<frame")>
    <InlineData("User_Search.aspx?AddMode=1", "<frame")>
    <InlineData("ProfileTop.aspx?uid=11&nb=x&NLSKEY=K&Default=Project%20Profile", "id=""lblPageSubject"">Project Profile<")>
    <InlineData("UserPortalTop.aspx?uid=13&nb=x", "id=""lblPageNav"">x>Project<")>
    <InlineData("UserProjectTop.aspx?uid=13&nb=x", "id=""lblPageNav"">x>User Project<")>
    <InlineData("TopCockpit.aspx?Year=2024", "2024")>
    <InlineData("ProjectBasicInfo.aspx?coid=402,52", "value=""Sedan S1 Front Bumper""")>
    <InlineData("ProjectScheduleInfo.aspx?coid=411,101", "Front Bumper Development")>
    <InlineData("ProjectSchedule.aspx?coid=411,101", "ProjectScheduleInfo.aspx?coid=411,101")>
    <InlineData("ProjectSchedule.aspx?coid=411,101", "ProjectScheduleChart.aspx?coid=411,101")>
    <InlineData("Users.aspx?UserObjectId=13&nb=x", "Lim,Yuna")>
    <InlineData("precrelation.aspx?PrevOID=104&NextOID=105&nb=x", "FS : After Preceding Task finishes")>
    Public Sub EachPageWithoutACheckShows(ByVal Page As String, ByVal Part As String)
        ' This is a substring match on the raw HTML, so quoting and entity escaping in Part must
        ' match the output exactly.
        Assert.Contains(Part, [Get](Page))
    End Sub

    ' ResourceBar's and WebForm_Aspx's image addresses for the schedule: an image of the size asked for,
    ' with something drawn on it.
    <Theory>
    <InlineData("Type=RSRC&cid=411&oid=101&Width=685&Height=100&RowHeight=20&ColumnWidth=625&UserNo=4&UserID0=12&UserID1=13&UserID2=11&UserID3=14&rd=1", 685, 100)>
    <InlineData("Type=PERT&cid=411&oid=101&Width=794&Height=473&du=1", 794, 473)>
    Public Sub ImagesDrawsTheImageOfTheSchedule(ByVal Query As String, ByVal Width As Integer, ByVal Height As Integer)
        ' The image is downloaded straight from the local server instead of through Site. Its
        ' bytes must decode as a bitmap, or the Bitmap constructor throws before any assertion
        ' runs.
        Using Client As New Net.WebClient, Image As New Drawing.Bitmap(New MemoryStream(Client.DownloadData("http://127.0.0.1:8080/WebEditor/PMS/Images.aspx?" & Query)))
            Assert.Equal(New Drawing.Size(Width, Height), Image.Size)
            ' The nested Any calls stop at the first pixel that is not white, so only a wholly
            ' white image fails. The comparison uses the full ARGB value, so a transparent pixel
            ' also counts as drawn.
            Assert.True(Enumerable.Range(0, Width).Any(Function(X) Enumerable.Range(0, Height).Any(Function(Y) Image.GetPixel(X, Y).ToArgb() <> Drawing.Color.White.ToArgb())))
        End Using
    End Sub

    <Fact>
    Public Sub ConfigurationCheckFindsEachConfiguredNameOfTheDataModel()
        Dim Text As String = [Get]("ConfigurationCheck.aspx?nb=x")
        ' The two named rows must each be reported OK.
        Assert.Contains("<tr><td> PRJ_CLASS </td><td> OK", Text)
        Assert.Contains("<tr><td> PMS_SEQUENCE </td><td> OK", Text)
        ' Any row reporting KO fails the test, including rows not named above.
        Assert.DoesNotContain(" KO", Text)
    End Sub

    ' From 29 February to 5 March are 3 working days (1 March is off); 5 working days from 28 February
    ' end on 6 March.
    <Theory>
    <InlineData("lbnGetDuration", "eDates", "2024-03-05", "2024-02-29", "parent.getRef('txtDuration').value = 3;")>
    <InlineData("lbnGetEndDate", "duration", "5", "2024-02-28", "parent.getRef('txtEndDate').value = '2024-03-06';")>
    Public Sub GetDurationPutsTheWorkingDaysOrTheEndDateIntoTheParentsField(ByVal Button As String, ByVal Field As String, ByVal Value As String, ByVal Start As String, ByVal Script As String)
        ' The __EVENTTARGET value picks which link button's postback runs. Only the field that
        ' button reads is sent, either eDates or duration. For example, lbnGetDuration from
        ' 2024-02-29 to 2024-03-05 yields 3.
        Dim Form As New NameValueCollection From {{"__EVENTTARGET", Button}, {"ObjectId", "52"}, {"sDates", Start}, {Field, Value}}
        Assert.Contains(Script, Site.PostBack("PMS/GetDuration.aspx", Form))
    End Sub

    ' A day of the month shown: the calendar posts its days since 1 January 2000. PopupCalendar2 sends
    ' the date's own text.
    <Theory>
    <InlineData("DatePicker.aspx", "yyyy-MM-dd")>
    <InlineData("PopupCalendar.aspx?curDate=2024-03-05", "yyyy-MM-dd")>
    <InlineData("PopupCalendar2.aspx?curDate=2024-03-05", "")>
    Public Sub ThePickedDateGoesBackToTheParent(ByVal Page As String, ByVal Form As String)
        ' This takes the day argument of the first Calendar1 postback link on the page. If no link
        ' matches, Day is empty and CInt on the next line throws.
        Dim Day As String = Text.RegularExpressions.Regex.Match([Get](Page), "__doPostBack\('Calendar1','(\d+)'\)").Groups(1).Value
        ' The argument counts days since 1 January 2000. For example, 8830 gives 8766 days to 1
        ' January 2024, plus 31 and 29 for January and February, plus 4, which lands on 5 March
        ' 2024.
        Dim Picked As Date = #1/1/2000#.AddDays(CInt(Day))
        Dim Fields As New NameValueCollection From {{"__EVENTTARGET", "Calendar1"}, {"__EVENTARGUMENT", Day}}
        ' An empty Form means the expected date is formatted by CStr, which follows the current
        ' culture's default date format rather than a fixed pattern.
        Assert.Contains("fnSetDate('" & If(Form = "", CStr(Picked), Picked.ToString(Form)) & "');", Site.PostBack("PMS/" & Page, Fields))
    End Sub

    <Fact>
    Public Sub PrecRelationRefusesALinkThatWouldMakeALoop()
        ' Requirements (104) already comes before Design review (107).
        Assert.Contains("alert('Task makes Endless Loop in Precedence.", [Get]("precrelation.aspx?PrevOID=107&NextOID=104&nb=x"))
    End Sub

    ' The tasks of pms_eng1: all of them, the open ones, and none today or this week (they are in 2024).
    <Theory>
    <InlineData("a", True, True)>
    <InlineData("", False, True)>
    <InlineData("b", False, False)>
    <InlineData("c", False, False)>
    Public Sub UserPortalInfoListsTheUsersTasks(ByVal View As String, ByVal Requirements As Boolean, ByVal ConceptDesign As Boolean)
        ' The vo value selects the view. User 13's tasks are checked only by whether the two task
        ' names appear as element text.
        Dim Text As String = [Get]("UserPortalInfo.aspx?uid=13&key=ALLTASKS&vo=" & View)
        ' Both presence flags are compared together as one two-element array, so a failure shows
        ' both results at once.
        Assert.Equal({Requirements, ConceptDesign}, {Text.Contains(">Requirements<"), Text.Contains(">Concept design<")})
    End Sub

    ' Concept design (105) saved at 80 % from 11 to 15 March: Planning (102) becomes 50*100% + 50*80% = 90.
    <Fact>
    Public Sub UserPortalInfoSavesAProgressAndRollsItUp()
        Using Kept("tn_pms", "tn_task", "tn_schedule")
            ' Posting lbnSubmit saves task 105 at 80 % with actual dates from 11 to 15 March.
            Dim Form As New NameValueCollection From {{"__EVENTTARGET", "lbnSubmit"}, {"ObjectId", "105"}, {"ClassId", "412"}, {"newRatio", "80"}, {"newAsDate", "2024-03-11"}, {"newAeDate", "2024-03-15"}}
            Site.PostBack("PMS/UserPortalInfo.aspx?uid=13&key=ALLTASKS&vo=a", Form)
            ' The Sql helper returns Object, so CDec makes both sides Decimal. The expected 90 for
            ' task 102 comes from 50 × 100 % + 50 × 80 %.
            Assert.Equal({80D, 90D}, {CDec(Sql("select cn_progress from tn_pms where object_id = 105")), CDec(Sql("select cn_progress from tn_pms where object_id = 102"))})
        End Using
    End Sub

    ' SaveExcel and SmartBox refuse by throwing, so the host shows the refusal on its error page.
    <Theory>
    <InlineData("SaveExcel.aspx")>
    <InlineData("SmartBox.aspx")>
    Public Sub ThePagesThatThrowTheRefusalShowIt(ByVal Page As String)
        ' These pages fail with an error status, which WebClient raises as a WebException.
        Dim Refused As Net.WebException = Assert.Throws(Of Net.WebException)(Function() [Get](Page))
        ' The host's error page is still available as the body of the failed response.
        Assert.Contains(" : 1008", New StreamReader(Refused.Response.GetResponseStream()).ReadToEnd())
    End Sub

    <Fact>
    Public Sub DelParticipantListsTheUsersTasksAndDeletesThem()
        ' A participant of the test's own: pms_pm on the task Design review (107).
        Sql("insert into pms_taskuser (cn_task_id, cn_reluser_id, cn_prate, cn_delegate) values (107, 11, 100, 'N')")
        ' The same address is used for the GET and for the postback, so both requests carry the
        ' same user, project and query.
        Dim Page As String = "PMS/DelParticipant.aspx?uid=11&ProjectObjectId=52&tblName=t&idx=1&nb=x"
        Assert.Contains("Design review", Site.Get(Page))
        ' An image button's click is posted as its name with .x and .y coordinates. Sending those
        ' two fields is what triggers btnOk's handler.
        Site.PostBack(Page, New NameValueCollection From {{"btnOk.x", "5"}, {"btnOk.y", "5"}})
        ' count(*) comes back as a 64-bit value, hence 0L. It counts every row of user 11, so the
        ' page must delete them all, not only the inserted one.
        Assert.Equal(0L, Sql("select count(*) from pms_taskuser where cn_reluser_id = 11"))
    End Sub

End Class
