Imports System.Globalization
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports System.Xml
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic

' The jobs of BuildDocDefaultStructure, CalcAllProgress, CopyLinkFromPreviousRevision, GanttBar2 and
' OutputReport on the sample project PRJ-101 and its schedule 101 (see the header of RollUpTests),
' each through the page's own code behind the licence check: Page_Load runs up to the check, the test
' sets the fields that Page_Load sets behind it, then calls the job as the postback does.
Public Class PageJobsTests

    ' BuildDocDefaultStructure on PRJ-102: Start copies the project picked in the group's list
    ' (PRJ-101) into it. Its documents have no file and are checked in; the folder is not.
    <Fact>
    Public Sub BuildDocDefaultStructureCopiesThePickedProjectsDocumentsCheckedIn()
        Dim Page As PMS.BuildDocDefaultStructure = Loaded(Of PMS.BuildDocDefaultStructure)("cid=402&oid=53")
        Dim S As ISmSession = Field(Page, "SmSession")
        SetField(Page, "TargetProject", S.ObjectStore.RetrieveObject(402, 53))
        CType(Ctl(Page, "cboSourceGroup"), DropDownList).Items.Add("GRP-10 , Bumper Programs")
        [Call](Page, "cboSourceGroup_SelectedIndexChanged", Nothing, Nothing)
        Dim Before As Integer = CInt(Sql("select max(object_id) from tn_document"))
        ' After the refused Page_Load (the licence stand-in refuses), Start copies nothing.
        [Call](Page, "btnStart_Click", Nothing, New Web.UI.ImageClickEventArgs(0, 0))
        Assert.Equal(Before, CInt(Sql("select max(object_id) from tn_document")))
        SetField(Page, "LoadFailed", False)

        [Call](Page, "btnStart_Click", Nothing, New Web.UI.ImageClickEventArgs(0, 0))

        Assert.Equal({"Design documents | PRJ-102 | -", "Bumper concept report | PRJ-102 | Checked In", "Bumper detail drawing | PRJ-102 | Checked In"},
                     Lines(Table("select d.cn_doc_name, d.cn_doc_prjcode, s.tdm_name from tn_document d left join state s on s.object_id = d.state " &
                                 "where d.object_id > @p0 order by d.object_id", Before)))
    End Sub

    ' The same Start when the detail drawing (63) hangs from PRJ-101 as well as from its folder: it is
    ' copied at both places and the copy goes on.
    <Fact>
    Public Sub BuildDocDefaultStructureCopiesADocumentReachedTwiceAtBothPlaces()
        Dim Page As PMS.BuildDocDefaultStructure = Loaded(Of PMS.BuildDocDefaultStructure)("cid=402&oid=53")
        SetField(Page, "TargetProject", Field(Page, "SmSession").ObjectStore.RetrieveObject(402, 53))
        CType(Ctl(Page, "cboSourceGroup"), DropDownList).Items.Add("GRP-10 , Bumper Programs")
        [Call](Page, "cboSourceGroup_SelectedIndexChanged", Nothing, Nothing)
        SetField(Page, "LoadFailed", False)
        Dim Before As Integer = CInt(Sql("select max(object_id) from tn_document"))
        Using Kept("tn_document_projects")
            Sql("insert into tn_document_projects (class_id, class_id1, object_id1, class_id2, object_id2) values (433, 420, 63, 402, 52)")

            [Call](Page, "btnStart_Click", Nothing, New Web.UI.ImageClickEventArgs(0, 0))

            Assert.Equal({"Bumper detail drawing", "Design documents"},
                         Lines(Table("select d.cn_doc_name from tn_document d join tn_document_projects p on p.object_id1 = d.object_id " &
                                     "where p.object_id2 = 53 and d.object_id > @p0 order by 1", Before)))
        End Using
        Assert.Equal({"Bumper concept report", "Bumper detail drawing", "Bumper detail drawing", "Design documents"},
                     Lines(Table("select cn_doc_name from tn_document where object_id > @p0 order by 1", Before)))
    End Sub

    ' CalcAllProgress: every parent's progress becomes the sum of weight * progress / 100 of its
    ' children, the lower levels first. Concept design at 80 % and Design at 0: Design 70*20% + 30*0%
    ' = 14, Planning 50*100% + 50*80% = 90, the schedule 40*90% + 60*14% = 44.4, kept as 44.
    <Fact>
    Public Sub CalcAllProgressSetsEveryParentToItsChildrensWeightedProgress()
        Dim Page As PMS.CalcAllProgress = Loaded(Of PMS.CalcAllProgress)("cid=411&oid=101")
        SetField(Page, "ProjectSchedule", Task(101))
        Using Kept("tn_pms")
            Sql("update tn_pms set cn_progress = @p1 where object_id = @p0", 105, 80)
            Sql("update tn_pms set cn_progress = @p1 where object_id = @p0", 103, 0)

            [Call](Page, "RecalcAllProgressRate")

            Assert.Equal({"101 | 44", "102 | 90", "103 | 14"}, Lines(Table("select object_id, cn_progress from tn_pms where object_id between @p0 and @p1 order by 1", 101, 103)))
        End Using
    End Sub

    ' CopyLinkFromPreviousRevision on revision B of schedule 101 in PRJ-101: its tree copied from
    ' revision A as WBSCopy copies a schedule, then checked out without precedence and with its tasks
    ' still referring to revision A. The page brings revision A's precedence over by WBS code and
    ' refers the tasks to revision B.
    <Fact>
    Public Sub CopyLinksBringsThePreviousRevisionsPrecedenceByWBSCode()
        Dim Page As PMS.CopyLinkFromPreviousRevision = Loaded(Of PMS.CopyLinkFromPreviousRevision)("cid=411&oid=101")
        Dim S As ISmSession = Field(Page, "SmSession")
        Using Kept("tn_pms", "pms_prectask", "tn_pms_projects")
            Dim Project As ISmObject = S.ObjectStore.RetrieveObject(402, 52)
            Dim WBS As New WBSClass(S, Project, Project)
            WBS.AddAsCopySchedule()
            Dim B As Integer = WBS.ObjectCollection.Cast(Of STObject).Single(Function(C) C.OrgObjectID = 101).ObjectID
            Sql("delete from pms_prectask where cn_task_id in (select object_id from tn_pms where cn_ref_pms_id = @p0)", B)
            Sql("update tn_pms set cn_ref_pms_id = @p1 where cn_ref_pms_id = @p0 and object_id <> @p0", B, 101)
            Sql("update tn_pms set cn_pms_id = (select cn_pms_id from tn_pms where object_id = @p1), revision = @p2, " &
                "state = (select object_id from state where tdm_name = @p3) where object_id = @p0", B, 101, "B", "Checked Out")
            SetField(Page, "ScheduleObject", S.ObjectStore.RetrieveObject(411, B))

            [Call](Page, "CopyLinks")

            Assert.Equal({"0102 | FS | 0101", "0201 | FS | 0102", "0201 | SS | 0101", "0202 | FF | 0201", "0202 | SF | 0101"},
                         Lines(Table("select t.cn_wbs_code, r.cn_relation, p.cn_wbs_code from pms_prectask r join tn_pms t on t.object_id = r.cn_task_id " &
                                     "join tn_pms p on p.object_id = r.cn_reltask_id where t.cn_ref_pms_id = @p0 and p.cn_ref_pms_id = @p0 order by 1, 2", B)))
            Assert.Equal({"01", "0101", "0102", "02", "0201", "0202"}, Lines(Table("select cn_wbs_code from tn_pms where cn_ref_pms_id = @p0 and object_id <> @p0 order by 1", B)))
        End Using
    End Sub

    ' GanttBar2's Go over March 2024 at 804 px: 124 px for the month, 4 a day. A task's plan bar
    ' runs from its plan start to its plan end; its actual bar shows Requirements (100 %) finished
    ' on time, and Planning (75 %, its actual end past) delayed, three quarters of it done.
    <Fact>
    Public Sub GanttBar2DrawsThePlanAndActualBarsOfTheSchedulesTasks()
        Dim Page As PMS.GanttBar2 = Loaded(Of PMS.GanttBar2)("cid=411&oid=101&Width=804&Height=600")
        SetField(Page, "ClassID", 411S)
        SetField(Page, "ObjectID", 101)
        SetField(Page, "ImageWidth", 804)
        SetField(Page, "ImageHeight", 600)
        SetField(Page, "ProjectSchedule", Task(101))
        CType(Ctl(Page, "txtStartDate"), HtmlInputText).Value = "2024-03-01"
        CType(Ctl(Page, "txtEndDate"), HtmlInputText).Value = "2024-03-31"

        [Call](Page, "ImageButton1_Click", Nothing, New Web.UI.ImageClickEventArgs(0, 0))

        Dim Rows() As String = Split(CType(Ctl(Page, "LiteralBar"), Literal).Text, "<Table")
        Dim Requirements As String = Rows.Single(Function(R) R.Contains(">0101 Requirements</a>"))
        Assert.Contains("spacer_white.gif' width='12' border='0'><IMG height='8' src='./images/planned.gif' width='16' border='0'>", Requirements)
        Assert.Contains("spacer_white.gif' width='12' border='0'><IMG height='8' src='./images/finishedontime.gif' width='16' border='0'>", Requirements)
        Dim Planning As String = Rows.Single(Function(R) R.Contains(">01 Planning"))
        Assert.Contains("spacer_white.gif' width='12' border='0'><IMG height='8' src='./images/planned.gif' width='44' border='0'>", Planning)
        Assert.Contains("spacer_white.gif' width='12' border='0'><IMG height='8' src='./images/delayed.gif' width='12' border='0'><IMG height='8' src='./images/delayed2.gif' width='4' border='0'>", Planning)
    End Sub

    ' OutputReport's Go on the schedule, every filter at "All": each task, indented by its depth, with
    ' its progress and engineers, and under it a row for each deliverable with its ID, name,
    ' revision and state, numbered on together.
    <Fact>
    Public Sub OutputReportListsTheTasksWithTheirDeliverables()
        Dim Page As PMS.OutputReport = Loaded(Of PMS.OutputReport)("cid=411&oid=101")
        Dim S As ISmSession = Field(Page, "SmSession")
        SetField(Page, "SmObject", Task(101))
        SetField(Page, "ProjectSchedule", Task(101))
        SetField(Page, "DocumentID", PMSModule.GetRealName(S, "DOC_ID"))
        ' The deliverable classes, OEMs and divisions as Page_Load reads them, and its filter lists.
        Dim Deliverables As XmlElement = PMSModule.GetRealXML(S, "deliverables")
        Dim Links As New Collection
        For Each D As XmlElement In Deliverables.ChildNodes
            Links.Add(New PMS.OutputReport.SelectedDeliverable With {.TableName = S.MetaInfo.SmClassByName(D("targetClassName").InnerText).TableName,
                      .LinkTableName = S.MetaInfo.SmClassByName(D("linkClassName").InnerText).TableName, .ID = D("ID").InnerText, .Name = D("Name").InnerText},
                      D("targetClassName").InnerText)
        Next
        Dim OEMs As New Collection From {{"All", "All"}}
        For Each O As XmlElement In PMSModule.GetRealXML(S, "OEMs").ChildNodes
            OEMs.Add(O("AttributeName").InnerText, O("OEMName").InnerText)
        Next
        Dim Divisions As New Collection From {{"All", "All"}}
        For Each L As ISmLookUpObject In S.ObjectStore.GetLookUpList(S.MetaInfo.SmClassByName(PMSModule.GetRealName(S, "TASK_CLASS")).Attributes.ItemByName(PMSModule.GetRealName(S, "DivisionName")).ReferencedClassId)
            Divisions.Add(L.Id, L.DisplayName)
        Next
        SetField(Page, "xe", Deliverables)
        SetField(Page, "LinkClassCollection", Links)
        SetField(Page, "OEMCollection", OEMs)
        SetField(Page, "DivisionCollection", Divisions)
        CType(Ctl(Page, "ddlOEM"), DropDownList).Items.Add("All")
        CType(Ctl(Page, "ddlDivision"), DropDownList).Items.Add("All")
        Using Kept("tn_document", "tn_task", "tn_pms")
            ' Document 62 checked in, as the sample has it (the workflow tests release it).
            Sql("update tn_document set state = (select object_id from state where tdm_name = @p1) where object_id = @p0", 62, "Checked In")

            [Call](Page, "ImageButton1_Click", Nothing, New Web.UI.ImageClickEventArgs(0, 0))

            Const Level As String = "&nbsp;&nbsp;&nbsp;&nbsp;"
            Assert.Equal({"000 | " & Level & "Planning | 75 |  | - | - | - | -",
                          "001 | " & Level & Level & "Requirements | 100 | Lim,Yuna | - | - | - | -",
                          "002 | " & Level & Level & "Concept design | 50 | Lim,Yuna; Oh,Seojin | - | - | - | -",
                          "003 | - | - | - | DOC-000002 | Bumper concept report | A | Checked In",
                          "004 | " & Level & "Design | 14 |  | - | - | - | -",
                          "005 | " & Level & Level & "Detail design | 20 | Oh,Seojin | - | - | - | -",
                          "006 | - | - | - | DOC-000003 | Bumper detail drawing | A | Released",
                          "007 | " & Level & Level & "Design review | 0 | Kang,Junho | - | - | - | -"},
                         Lines(Page.Session("dtOutput"), "No", "Task Name", "Progress", "Owner", "Output ID", "Output Name", "Output Revision", "Output W/F State"))

            ' No OEMs configured, Design review with no division and Requirements with no name: both
            ' are still listed, the name empty.
            Sql("update tn_task set cn_division = null where object_id = 107")
            Sql("update tn_pms set cn_pms_name = null where object_id = 104")
            SetField(Page, "OEMCollection", New Collection)
            [Call](Page, "ImageButton1_Click", Nothing, New Web.UI.ImageClickEventArgs(0, 0))
            Dim Rows() As String = Lines(Page.Session("dtOutput"), "No", "Task Name", "Progress")
            Assert.Contains("001 |  | 100", Rows)
            Assert.Contains("007 | " & Level & Level & "Design review | 0", Rows)
        End Using
    End Sub

End Class
