Imports System.Collections.Specialized
Imports System.Globalization
Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports System.Xml
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic

' The jobs of the PMS pages P to S on the sample project PRJ-101 and its schedule 101 (see the header
' of RollUpTests), each through the page's own code behind the licence check: Page_Load runs up to
' the check, the test sets the fields that Page_Load sets behind it, then calls the job as the
' postback does.
Public Class ScheduleJobsTests

    Private Shared ReadOnly Click As New ImageClickEventArgs(0, 0)

    ' The WBS codes of the sample's tasks, by id.
    Private Shared Function Codes() As String()
        Return Lines(Table("select object_id, cn_wbs_code from tn_pms where object_id between 102 and 107 order by 1"))
    End Function

    ' PMSWBSOrderChange's Save on schedule 101 with its phases posted in the order Design, Planning:
    ' they become 01 and 02 in that order, and the tasks under each take its new code as prefix.
    <Fact>
    Public Sub WBSOrderChangeRenumbersTheChildrenInTheOrderPostedAndTheirTasksBelow()
        Dim Page As PMS.WBSOrderChange = Loaded(Of PMS.WBSOrderChange)("cid=411&oid=101", New NameValueCollection From {{"ClassIds", "412,412"}, {"ObjectIds", "103,102"}})
        SetField(Page, "SmObject", Task(101))
        Using Kept("tn_pms")
            [Call](Page, "GetList")

            [Call](Page, "btnSave_Click", Nothing, Click)

            Assert.Equal({"102 | 02", "103 | 01", "104 | 0201", "105 | 0202", "106 | 0101", "107 | 0102"}, Codes())
        End Using
    End Sub

    ' RegenerateWBS on schedule 101 whose Design phase is numbered 03 and its tasks 0301 and 0305:
    ' the gaps are closed, each code under its parent's.
    <Fact>
    Public Sub RegenerateWBSClosesTheGapsInTheCodes()
        Dim Page As PMS.RegenerateWBS = Loaded(Of PMS.RegenerateWBS)("cid=411&oid=101")
        SetField(Page, "ScheduleObject", Task(101))
        Using Kept("tn_pms", "pms_expand")
            Sql("update tn_pms set cn_wbs_code = @p1 where object_id = @p0", 103, "03")
            Sql("update tn_pms set cn_wbs_code = @p1 where object_id = @p0", 106, "0301")
            Sql("update tn_pms set cn_wbs_code = @p1 where object_id = @p0", 107, "0305")

            [Call](Page, "btnOk_Click", Nothing, Click)

            Assert.Equal({"102 | 01", "103 | 02", "104 | 0101", "105 | 0102", "106 | 0201", "107 | 0202"}, Codes())
        End Using
    End Sub

    ' ProjectCopy into PRJ-102 from PRJ-101, picked in the group's list: PRJ-102 gets a copy of the
    ' schedule's tree and of the documents, the copied tasks linked to the copied documents.
    <Fact>
    Public Sub ProjectCopyCopiesTheScheduleAndDocumentsWithTheirLinks()
        Dim Page As PMS.ProjectCopy = Loaded(Of PMS.ProjectCopy)("cid=402&oid=53")
        SetField(Page, "TargetProject", SmarTeam.Std.Foundation.SessionUtility.SmSession.ObjectStore.RetrieveObject(402, 53))
        CType(Ctl(Page, "cboSourceGroup"), DropDownList).Items.Add("GRP-10 , Bumper Programs")
        [Call](Page, "cboSourceGroup_SelectedIndexChanged", Nothing, Nothing)
        Assert.Equal({". / Sedan S1 Front Bumper , PRJ-101"}, CType(Ctl(Page, "cboSourceProject"), DropDownList).Items.Cast(Of ListItem).Select(Function(I) I.Text))
        Dim Before As Integer = CInt(Sql("select max(object_id) from tn_pms"))
        Using Kept("tn_pms", "tn_task", "tn_schedule", "pms_tree", "tn_pms_projects", "pms_prectask", "pms_taskuser", "tn_document",
                   "tn_document_tree", "tn_document_projects", "tn_pms_documents", "tn_users_projects", "sm_sequence")
            ' After the refused Page_Load (the licence stand-in refuses), Start copies nothing.
            [Call](Page, "btnStart_Click", Nothing, Click)
            Assert.Equal(Before, CInt(Sql("select max(object_id) from tn_pms")))
            SetField(Page, "PageReady", True)

            [Call](Page, "btnStart_Click", Nothing, Click)

            Assert.Equal({"- | Front Bumper Development", "01 | Planning", "0101 | Requirements", "0102 | Concept design", "02 | Design", "0201 | Detail design", "0202 | Design review"},
                         Lines(Table("select cn_wbs_code, cn_pms_name from tn_pms where cn_project_id = 53 and object_id > @p0 order by cn_wbs_code nulls first", Before)))
            Assert.Equal({"0102 | Bumper concept report | PRJ-102", "0201 | Bumper detail drawing | PRJ-102"},
                         Lines(Table("select t.cn_wbs_code, d.cn_doc_name, d.cn_doc_prjcode from tn_pms_documents l join tn_pms t on t.object_id = l.object_id1 " &
                                     "join tn_document d on d.object_id = l.object_id2 where t.cn_project_id = 53 and t.object_id > @p0 order by 1", Before)))
        End Using
    End Sub

    ' ProjectList's tree of the projects whose PM's login holds "pm": PRJ-101 with its schedule; its
    ' nodes open the project's and the schedule's pages in the detail frame.
    <Fact>
    Public Sub ProjectListShowsTheProjectsFoundWithTheirSchedules()
        Dim Page As PMS.ProjectList = Loaded(Of PMS.ProjectList)("", New NameValueCollection From {{"txtPM", "pm"}})

        [Call](Page, "ShowTree", SmarTeam.Std.Foundation.SessionUtility.SmSession)

        Dim Tree As TreeView = Ctl(Page, "TreeView1")
        Assert.Equal({"Sedan S1 Front Bumper | ProjectBasicInfo.aspx?coid=402,52 | Front Bumper Development A | ProjectSchedule.aspx?coid=411,101"},
                     Tree.Nodes.Cast(Of TreeNode).Select(Function(N) N.Text & " | " & N.NavigateUrl & " | " & String.Join(", ", N.ChildNodes.Cast(Of TreeNode).Select(Function(C) C.Text & " | " & C.NavigateUrl))))
    End Sub

    ' ProjectStat's search of PRJ-101's schedules in progress, the other filters open: its schedule
    ' with its progress bar, 38 % and delayed (its actual end is past). So too in mode U for
    ' pms_eng1 (uid 13), whom PRJ-101 is linked to, though the signed-in admin is not.
    <Theory>
    <InlineData("")>
    <InlineData("mode=U&uid=13")>
    Public Sub ProjectStatListsTheSchedulesWithTheirProgress(ByVal Query As String)
        Dim Page As PMS.ProjectStat = Loaded(Of PMS.ProjectStat)(Query)
        CType(Ctl(Page, "txtProjectNo"), HtmlInputText).Value = "PRJ-101"
        CType(Ctl(Page, "Finish"), DropDownList).Items.Add("In Progress")
        CType(Ctl(Page, "ddlType"), DropDownList).Items.Add("All")
        CType(Ctl(Page, "ddlStatus"), DropDownList).Items.Add("")

        [Call](Page, "Find")

        Dim Rows() As String = Split(CType(Ctl(Page, "LiteralResult"), Literal).Text, "<tr>").Skip(1).ToArray()
        Assert.Single(Rows)
        Assert.Contains("ProjectProfile.aspx?coid=402,52'>Sedan S1 Front Bumper</A>", Rows(0))
        Assert.Contains("ScheduleProfile.aspx?coid=411,101'> Front Bumper Development</A>", Rows(0))
        Assert.Contains("src='./images/delayed.gif' width='38%'", Rows(0))
    End Sub

    ' ProjectStat's search when the project class lacks one of its status and OEM attributes: the
    ' same single row of PRJ-101, with its OEM when that attribute is there.
    <Theory>
    <InlineData("CN_STATUS", True)>
    <InlineData("CN_OEM_NAME", False)>
    Public Sub ProjectStatSearchesAProjectClassWithoutAStatusOrOEM(ByVal Missing As String, ByVal ShowsOEM As Boolean)
        FreshDatabase()
        Using Kept("sm_attribute")
            Sql("delete from sm_attribute where class_id = 400 and attr_name = @p0", Missing)
            Dim Page As PMS.ProjectStat = Loaded(Of PMS.ProjectStat)("")
            CType(Ctl(Page, "txtProjectNo"), HtmlInputText).Value = "PRJ-101"
            CType(Ctl(Page, "Finish"), DropDownList).Items.Add("In Progress")
            If ShowsOEM Then CType(Ctl(Page, "ddlType"), DropDownList).Items.Add("All")

            [Call](Page, "Find")

            Dim Rows() As String = Split(CType(Ctl(Page, "LiteralResult"), Literal).Text, "<tr>").Skip(1).ToArray()
            Assert.Single(Rows)
            Assert.Equal(ShowsOEM, Rows(0).Contains("BORDER-TOP:medium none;'>41</td>"))
        End Using
    End Sub

    ' Images' resource image with Requirements planned from Wednesday 21 February to 8 March: its
    ' February holds 9 of 29 days at 100 % for pms_eng1.
    <Fact>
    Public Sub ImagesCountsAPlansFirstMonthFromItsStartToTheMonthsEnd()
        FreshDatabase()
        Using Kept("tn_pms")
            Sql("update tn_pms set cn_plan_start = '2024-02-21' where object_id in (101, 102, 104)")
            Dim Page As PMS.Images = NewPage(Of PMS.Images)("Type=RSRC&cid=411&oid=101&Width=685&Height=100&RowHeight=20&ColumnWidth=625&UserNo=1&UserID0=13")
            [Call](Page, "Page_Load", Nothing, EventArgs.Empty)
            Assert.Equal(9 / 29, CDbl(Field(Page, "PlanMMbyMonth").GetValue(0)), 6)
        End Using
    End Sub

    ' ResourceByPerson for pms_eng1 from 1 to 10 March: Requirements (planned 4-8 March, done on
    ' time) alone lies inside; March is its one month, 5 days of 31 at 100 %: 0.16 planned and 0.16
    ' done, 0.2 in the sums.
    <Fact>
    Public Sub ResourceByPersonDrawsAUsersTasksAndMonthlySums()
        Dim Page As PMS.ResourceByPerson = Loaded(Of PMS.ResourceByPerson)("uid=13&Width=800&Height=600")
        SetField(Page, "ImageWidth", 800)
        SetField(Page, "ImageHeight", 600)

        [Call](Page, "DrawBarHeader", 13, #3/1/2024#, #3/10/2024#, "")

        Dim Report As String = CType(Ctl(Page, "Literal2"), Literal).Text
        Assert.Contains("<td colspan='1'>2024</td>", Report)
        Assert.Contains("<td width='200' nowrap>3</td>", Report)
        Assert.Contains(">Sedan S1 Front Bumper</td>", Report)
        Assert.Contains(">Requirements</td>", Report)
        Assert.DoesNotContain("Concept design", Report)
        Assert.Contains("src='./images/finishedontime.gif'", Report)
        Assert.Contains(">0.2" & Chr(13) & "0.16</td>", Report)
        Assert.EndsWith("<td  width='200' nowrap >0.2</td><td width='50' >0.2</td></tr><tr><td  width='200'>0.2</td><td width='50' nowrap >0.2</td></tr></table>", Report)
    End Sub

    ' RetrieveOutputs' Save on Concept design (105), which delivers document 62 at 100 %: posted
    ' with 62 at 60 % and 63 at 40 %, 62's weight changes and 63 is linked.
    <Fact>
    Public Sub RetrieveOutputsLinksTheDocumentsPostedWithTheirWeights()
        Dim Page As PMS.RetrieveOutputs = Loaded(Of PMS.RetrieveOutputs)("cid=412&oid=105",
            New NameValueCollection From {{"hidObjectIds", "62,63"}, {"hidClassIds", "420,420"}, {"hidWeights", "60,40"}})
        Dim S As ISmSession = Field(Page, "SmSession")
        SetField(Page, "TaskObjectId", 105L)
        SetField(Page, "TaskClassId", 412)
        SetField(Page, "TaskObject", S.ObjectStore.RetrieveObject(412, 105))
        ' The deliverable types as Page_Load reads them, and its list.
        Dim Types As New Collection
        For Each D As XmlElement In PMS.PMSModule.GetRealXML(S, "deliverables").ChildNodes
            Types.Add(New PMS.RetrieveOutputs.SelectedDeliverable With {.ClassName = D("targetClassName").InnerText, .LinkClassName = D("linkClassName").InnerText,
                      .LinkProjectClassName = D("linkProjectClassName").InnerText, .TreeClassName = D("TreeClassName").InnerText, .ID = D("ID").InnerText, .Name = D("Name").InnerText},
                      D("targetClassName").InnerText)
            CType(Ctl(Page, "cboDeliverableGroup"), DropDownList).Items.Add(D("targetClassName").InnerText)
        Next
        SetField(Page, "LinkClassCollection", Types)
        Using Kept("tn_pms_documents")
            [Call](Page, "ShowDocumentsPMS", Types("Document"))

            [Call](Page, "btnSave_Click", Nothing, Click)

            Assert.Equal({"62 | 60.00", "63 | 40.00"}, Lines(Table("select object_id2, cn_weight from tn_pms_documents where object_id1 = 105 order by 1")))
            Assert.Equal({"1 | DOC-000002 | 60.00", "2 | DOC-000003 | 40.00"}, Lines(Field(Page, "dtDocuments"), "No", "DocNo", "Weight"))
        End Using
    End Sub

    ' The plan-schedule page on schedule 101, its fields as Page_Load sets them behind the check,
    ' with the form posted.
    Private Shared Function Scheduling(ByVal Form As NameValueCollection) As PMS.Scheduling
        Dim Page As PMS.Scheduling = Loaded(Of PMS.Scheduling)("cid=411&oid=101", Form)
        SetField(Page, "ProjectSchedule", SmarTeam.Std.Foundation.SessionUtility.SmSession.ObjectStore.RetrieveObject(411, 101))
        SetField(Page, "ScheduleClassId", 411)
        SetField(Page, "TaskClassId", 412)
        SetField(Page, "bAuthorized", True)
        Return Page
    End Function

    ' The rows of the plan-schedule grid: name, duration, plan start and end.
    Private Shared Function Grid(ByVal Page As PMS.Scheduling) As String()
        Return Lines(Field(Page, "dtSchedule"), "name", "Duration", "StartDate", "DueDate")
    End Function

    ' Scheduling's save of Design review (107) renamed, 7 days from Monday 25 March to Tuesday 2
    ' April: Design and the schedule end with it, their working days counted again (12 and 22), and
    ' the grid shows it.
    <Fact>
    Public Sub SchedulingSavesATasksNameAndDatesAndRollsThemUp()
        Dim Page As PMS.Scheduling = Scheduling(New NameValueCollection From {{"txtTaskName", "Design sign-off "}, {"txtStartDate", "2024-03-25"},
                                                 {"txtEndDate", "2024-04-02"}, {"txtDuration", "7"}, {"ObjectId", "107"}, {"ClassId", "412"}})
        Using Kept("tn_pms", "tn_task", "tn_schedule", "pms_expand")

            [Call](Page, "lbnSave_Click", Nothing, EventArgs.Empty)

            Assert.Equal({"Front Bumper Development | 22 | 2024-03-04 | 2024-04-02", "01: Planning | 10 | 2024-03-04 | 2024-03-15",
                          "0101: Requirements | 5 | 2024-03-04 | 2024-03-08", "0102: Concept design | 5 | 2024-03-11 | 2024-03-15",
                          "02: Design | 12 | 2024-03-18 | 2024-04-02", "0201: Detail design | 10 | 2024-03-18 | 2024-03-29",
                          "0202: Design sign-off | 7 | 2024-03-25 | 2024-04-02"}, Grid(Page))
        End Using
    End Sub

    ' Scheduling's add under Design (02): a new task numbered after its last child, 0203, in the
    ' schedule's tree and project, with the next PMS ID (PMS-000008 in the sample).
    <Fact>
    Public Sub SchedulingAddsATaskUnderTheOneChosen()
        Dim Page As PMS.Scheduling = Scheduling(New NameValueCollection From {{"cboClassType", "412"}, {"txtTaskName", "Release"}, {"txtStartDate", "2024-03-29"},
                                                 {"txtEndDate", "2024-03-29"}, {"txtDuration", "1"}, {"ObjectId", "103"}, {"ClassId", "412"}})
        Using Kept("tn_pms", "tn_task", "tn_schedule", "pms_tree", "pms_expand", "sm_sequence")
            Dim NextId As String = "PMS-" & (CInt(Mid(CStr(Sql("select current_value from sm_sequence where seq_name = @p0", "PMS ID")), 5)) + 1).ToString("000000")

            [Call](Page, "lbnAddOk_Click", Nothing, EventArgs.Empty)

            Assert.Equal({NextId & " | Release | 412 | 52 | 101 | 2024-03-29 | 2024-03-29 | 1.0 | 103"},
                         Lines(Table("select p.cn_pms_id, p.cn_pms_name, p.class_id, p.cn_project_id, p.cn_ref_pms_id, to_char(p.cn_plan_start, 'YYYY-MM-DD'), " &
                                     "to_char(p.cn_plan_end, 'YYYY-MM-DD'), p.cn_term, t.object_id1 from tn_pms p join pms_tree t on t.object_id2 = p.object_id where p.cn_wbs_code = '0203'")))
            Assert.Equal("0203: Release | 1 | 2024-03-29 | 2024-03-29", Grid(Page).Last())
        End Using
    End Sub

    ' Scheduling's delete of Design review (107): the task, its place in the tree and its precedence
    ' are gone, and the grid no longer shows it.
    <Fact>
    Public Sub SchedulingDeletesATaskWithItsLinks()
        Dim Page As PMS.Scheduling = Scheduling(New NameValueCollection From {{"ObjectId", "107"}, {"ClassId", "412"}})
        Using Kept("tn_pms", "tn_task", "pms_tree", "pms_prectask", "pms_expand")
            ' Without Page_Load's authorization (refused here at the licence check), Delete deletes nothing.
            SetField(Page, "bAuthorized", False)
            [Call](Page, "lbnDelete_Click", Nothing, EventArgs.Empty)
            Assert.Equal(1L, Sql("select count(*) from tn_pms where object_id = 107"))
            SetField(Page, "bAuthorized", True)

            [Call](Page, "lbnDelete_Click", Nothing, EventArgs.Empty)

            Assert.Equal(0L, Sql("select (select count(*) from tn_pms where object_id = 107) + (select count(*) from pms_tree where object_id2 = 107) + " &
                                 "(select count(*) from pms_prectask where cn_task_id = 107)"))
            Assert.Equal("0201: Detail design | 10 | 2024-03-18 | 2024-03-29", Grid(Page).Last())
        End Using
    End Sub

    ' Scheduling's swap of Planning (01) and Design (02): they trade codes, and the tasks under each
    ' take its new code as prefix.
    <Fact>
    Public Sub SchedulingSwapsTheCodesOfTwoTasksAndTheirTasksBelow()
        Dim Page As PMS.Scheduling = Scheduling(New NameValueCollection From {{"ObjectId", "102"}, {"ClassId", "412"}, {"ObjectId2", "103"}, {"ClassId2", "412"}})
        Using Kept("tn_pms", "pms_expand")

            [Call](Page, "lbnTest_Click", Nothing, EventArgs.Empty)

            Assert.Equal({"102 | 02", "103 | 01", "104 | 0201", "105 | 0202", "106 | 0101", "107 | 0102"}, Codes())
        End Using
    End Sub

    ' A table of participants as SetParticipants' Page_Load makes it.
    Private Shared Function Participants() As DataTable
        Dim T As New DataTable
        For Each C As String In {"OBJECT_ID", "LOGIN", "USER_NAME", "USER_TITLE", "USER_DIVISION", "ROLE", "CN_SKILL_CATEGORY1", "CN_SKILL_CATEGORY2"}
            T.Columns.Add(C, GetType(String))
        Next
        T.Columns.Add("DELETED", GetType(Boolean))
        T.Columns.Add("TASKNUM", GetType(Integer))
        Return T
    End Function

    ' SetParticipants' Save on PRJ-101 with pms_eng2 removed and pms_eng1 made project leader beside
    ' pms_pl: the project's links say so, and the lists shown again have pms_eng1 with the tasks
    ' they carry in the project.
    <Fact>
    Public Sub SetParticipantsSavesTheProjectsMembersAndRoles()
        Dim Page As PMS.SetParticipants = Loaded(Of PMS.SetParticipants)("cid=402&oid=52", New NameValueCollection From {{"PartDelList", ",14"}, {"PLCurList", ",13"}})
        SetField(Page, "ProjectObject", SmarTeam.Std.Foundation.SessionUtility.SmSession.ObjectStore.RetrieveObject(402, 52))
        SetField(Page, "dtPM", Participants())
        SetField(Page, "dtPL", Participants())
        SetField(Page, "dtPart", Participants())
        Using Kept("tn_users_projects")
            ' After the refused Page_Load (the licence stand-in refuses), Save changes nothing.
            Dim Links As String = "select u.object_id2, t.tdm_name from tn_users_projects u join tn_project_link_type t on t.object_id = u.cn_link_type where u.object_id1 = 52 order by 1"
            Dim Before As String() = Lines(Table(Links))
            [Call](Page, "btnSave_Click", Nothing, Click)
            Assert.Equal(Before, Lines(Table(Links)))
            SetField(Page, "bExitPage", False)

            [Call](Page, "btnSave_Click", Nothing, Click)

            Assert.Equal({"11 | Project Manager", "12 | Project Leader", "13 | Project Leader"}, Lines(Table(Links)))
            Assert.Equal({"pms_pl | 1", "pms_eng1 | 2"}, Lines(Field(Page, "dtPL"), "LOGIN", "TASKNUM"))
            Assert.Contains("1 members have been added to the project.\n1 members have been removed from the project.", Output(Page))
        End Using
    End Sub

    ' SetParticipants' engineer replacement of pms_eng1 (13) by pms_pl (12) on PRJ-101: pms_eng1's rows
    ' of the open tasks go to pms_pl, and pms_eng2's row on the same task stays theirs.
    <Fact>
    Public Sub SetParticipantsReplacesAnEngineerInTheirOwnRowsOnly()
        Dim Page As PMS.SetParticipants = Loaded(Of PMS.SetParticipants)("cid=402&oid=52", New NameValueCollection From {{"hidSelected", "13"}, {"hidToReplace", "12"}})
        SetField(Page, "ProjectObject", SmarTeam.Std.Foundation.SessionUtility.SmSession.ObjectStore.RetrieveObject(402, 52))
        SetField(Page, "bExitPage", False)
        SetField(Page, "dtPM", Participants())
        SetField(Page, "dtPL", Participants())
        SetField(Page, "dtPart", Participants())
        Using Kept("tn_users_projects", "pms_taskuser")

            [Call](Page, "btnReplaceEng_Click", Nothing, Click)

            Assert.Equal({"104 | 13", "105 | 12", "105 | 14", "106 | 14", "107 | 12"}, Lines(Table("select cn_task_id, cn_reluser_id from pms_taskuser where cn_task_id between 101 and 107 order by 1, 2")))
        End Using
    End Sub

    ' SetPrecedence's Save on Design review (107), which follows 106 FF and 104 SF, posted as
    ' following 106 FS and 105 FS: 106's relation changes, 105 is added, 104 dropped, and 107 moves
    ' to the next day after 106's end (Saturday 30 March), its 5 working days to Friday 5 April.
    <Fact>
    Public Sub SetPrecedenceSavesTheTasksPredecessorsAndMovesIt()
        Dim Page As PMS.SetPrecedence = Loaded(Of PMS.SetPrecedence)("cid=412&oid=107", New NameValueCollection From {{"hidObjectIds", "106,105"}, {"hidRelations", "FS,FS"}})
        SetField(Page, "SmObject", SmarTeam.Std.Foundation.SessionUtility.SmSession.ObjectStore.RetrieveObject(412, 107))
        Using Kept("tn_pms", "tn_task", "tn_schedule", "pms_prectask", "pms_expand")
            [Call](Page, "ShowPrecedence", 107)

            [Call](Page, "btnSave_Click", Nothing, Click)

            Assert.Equal({"105 | FS", "106 | FS"}, Lines(Table("select cn_reltask_id, cn_relation from pms_prectask where cn_task_id = 107 order by 1")))
            Assert.Equal({"107 | 2024-03-30 | 2024-04-05", "103 | 2024-03-18 | 2024-04-05"},
                         Lines(Table("select object_id, to_char(cn_plan_start, 'YYYY-MM-DD'), to_char(cn_plan_end, 'YYYY-MM-DD') from tn_pms where object_id in (103, 107) order by 1 desc")))
        End Using
    End Sub

    ' SetWeight's Save on Planning (102) with Requirements at 30 and Concept design at 70: the
    ' weights are written and Planning's progress becomes 30*100% + 70*50% = 65, the schedule's
    ' 40*65% + 60*14% = 34.4, kept as 34.
    <Fact>
    Public Sub SetWeightSavesTheChildrensWeightsAndRollsUpTheProgress()
        Dim Page As PMS.SetWeight = Loaded(Of PMS.SetWeight)("cid=412&oid=102", New NameValueCollection From {{"txtWeight_104", "30"}, {"txtWeight_105", "70"}})
        SetField(Page, "ScheduleObject", SmarTeam.Std.Foundation.SessionUtility.SmSession.ObjectStore.RetrieveObject(412, 102))
        SetField(Page, "TaskClassId", 412S)
        ' The children's rows as Page_Load lists them, Requirements' weight not yet set.
        Dim Children As New DataTable("schedules")
        Children.Columns.Add("ObjectId", GetType(Double))
        Children.Columns.Add("Weight", GetType(String))
        Children.Columns.Add("PreWeight", GetType(String))
        Children.Rows.Add(104, DBNull.Value, DBNull.Value)
        Children.Rows.Add(105, "50.00", "50.00")
        SetField(Page, "schedules", Children)
        SetField(Page, "NumOfChild", 2)
        Using Kept("tn_pms", "tn_task", "tn_schedule")

            [Call](Page, "btnSave_Click", Nothing, Click)

            Assert.Equal({"101 | 100.00 | 34", "102 | 40.00 | 65", "104 | 30.00 | 100", "105 | 70.00 | 50"},
                         Lines(Table("select object_id, cn_weight, cn_progress from tn_pms where object_id in (101, 102, 104, 105) order by 1")))
        End Using
    End Sub

End Class
