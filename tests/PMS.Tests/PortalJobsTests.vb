Imports System.Globalization
Imports System.Text.RegularExpressions
Imports System.Web.UI.WebControls
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic

' The jobs of the PMS pages from SubProject to WorkCalendar and of the lower-case pages on the sample
' project PRJ-101 and its schedule 101 (see the header of RollUpTests): each through the page's own
' code. Behind the licence check Page_Load runs up to the check, the test sets the fields that
' Page_Load sets behind it, then calls the job as the postback does.
Public Class PortalJobsTests

    ' The rows of a server table below its header, each its cells' text without markup joined by " | ".
    Private Shared Function Cells(ByVal Table As Table) As String()
        Return Table.Rows.Cast(Of TableRow).Skip(1).Select(Function(R) String.Join(" | ", R.Cells.Cast(Of TableCell).Select(Function(C) Regex.Replace(CType(C.Controls(0), Web.UI.LiteralControl).Text, "<[^>]*>", "").Trim()))).ToArray()
    End Function

    ' A second schedule, 201, of PRJ-102 (53), not yet started.
    Private Shared Sub AddSchedule201()
        Sql("insert into tn_pms (object_id, class_id, cn_pms_id, cn_pms_name, revision, state, cn_project_id, cn_ref_pms_id, cn_term, cn_progress, cn_cost) " &
            "values (@p0, @p1, @p2, @p3, @p4, 2, @p5, @p0, 10, 0, 0)", 201, 411, "PMS-000201", "Bumper Carry-over", "A", 53)
        Sql("insert into tn_schedule (object_id, class_id) values (@p0, @p1)", 201, 411)
    End Sub

    ' SubProject's Save on Detail design (106): schedule 201, posted as a new sub-project with weight
    ' 40, is linked to the task as "PMS Dependent Of" with that weight and listed with its project.
    <Fact>
    Public Sub SubProjectSaveLinksTheSubScheduleWithItsWeight()
        Dim Form As New Specialized.NameValueCollection From {{"DocCurList", ",201|411"}, {"DocDelList", ","}, {"WeightList", ",40"}}
        Dim Page As PMS.SubProject = Loaded(Of PMS.SubProject)("oid=106&cid=412", Form)
        SetField(Page, "TaskObjectId", 106L)
        SetField(Page, "TaskClassId", 412)
        SetField(Page, "TaskObject", Task(106))
        Using Kept("tn_pms", "tn_schedule", "tn_pms_dependent_of")
            AddSchedule201()

            [Call](Page, "btnSave_Click", Nothing, New Web.UI.ImageClickEventArgs(0, 0))

            Assert.Equal({"414 | 412 | 106 | 411 | 201 | 40.00"}, Lines(Table("select class_id, class_id1, object_id1, class_id2, object_id2, cn_weight from tn_pms_dependent_of")))
            Assert.Equal({"201 | PMS-000201 | Bumper Carry-over | SUV U2 Front Bumper"}, Lines(Field(Page, "dtDocuments"), "ObjectId", "DocNo", "Description", "Project"))
        End Using
    End Sub

    ' TaskAttrib's dossier of Detail design (106), in progress: its place in the schedule, its
    ' engineer, its predecessors with their dates as yyyy-mm-dd (Concept design not finished yet),
    ' and its deliverable.
    <Fact>
    Public Sub TaskAttribShowsTheTasksPlaceEngineersPredecessorsAndDeliverables()
        Dim Page As PMS.TaskAttrib = Loaded(Of PMS.TaskAttrib)("oid=106&cid=412")
        SetField(Page, "SelectedTask", Task(106))

        [Call](Page, "ShowInfo")
        [Call](Page, "ShowLocation")
        [Call](Page, "ShowOperator")
        [Call](Page, "ShowPrecedence")
        [Call](Page, "ShowDeliverables", "Document", "PMS Documents", "CN_DOC_ID", "CN_DOC_NAME", Ctl(Page, "tblDeliver"))

        Assert.Contains("STATUS | In Progress", Cells(Ctl(Page, "tblMsg")))
        Dim Schedule As TreeNode = CType(Ctl(Page, "TreeView1"), TreeView).Nodes.Cast(Of TreeNode).Single()
        Assert.Equal("Front Bumper Development > Design 14 > Detail design 20", Schedule.Text & " > " & Schedule.ChildNodes(0).Text & " > " & Schedule.ChildNodes(0).ChildNodes(0).Text)
        Assert.Equal({"pms_eng2 | Oh,Seojin | 100.00 | Production | +82-2-555-0114 | pms_eng2@example.com"}, Cells(Ctl(Page, "tblOperator")))
        Assert.Equal({"PMS-000004 | Requirements | SS | 2024-03-04 | 2024-03-08 | 5.0 | 100 | 2024-03-04 | 2024-03-08",
                      "PMS-000005 | Concept design | FS | 2024-03-11 | 2024-03-15 | 5.0 | 50 | 2024-03-11 | "},
                     Cells(Ctl(Page, "tblPrecedence")).OrderBy(Function(L) L))
        Assert.Equal({"DOC-000003 | 100.00 | A | Released | Bumper detail drawing"}, Cells(Ctl(Page, "tblDeliver")))
    End Sub

    ' TaskAttrib shows markup stored in a task's or a predecessor's name, in the engineer's profile
    ' and in a deliverable's name as text.
    <Fact>
    Public Sub TaskAttribShowsStoredMarkupAsText()
        Using Kept("tn_pms", "users", "tn_document")
            Sql("update tn_pms set cn_pms_name = '<b>' || cn_pms_name || '</b>' where object_id = 106 or cn_pms_id = 'PMS-000004'")
            Sql("update users set user_division = '<i>Production</i>' where object_id = 14")
            Sql("update tn_document set cn_doc_name = '<u>drawing</u>' where object_id = 63")
            Dim Page As PMS.TaskAttrib = Loaded(Of PMS.TaskAttrib)("oid=106&cid=412")
            SetField(Page, "SelectedTask", Task(106))

            [Call](Page, "ShowInfo")
            [Call](Page, "ShowOperator")
            [Call](Page, "ShowPrecedence")
            [Call](Page, "ShowDeliverables", "Document", "PMS Documents", "CN_DOC_ID", "CN_DOC_NAME", Ctl(Page, "tblDeliver"))

            Assert.Contains("TASK NAME | &lt;b&gt;Detail design&lt;/b&gt;", Cells(Ctl(Page, "tblMsg")))
            Assert.Contains("| &lt;i&gt;Production&lt;/i&gt; |", Cells(Ctl(Page, "tblOperator")).Single())
            Assert.Contains(Cells(Ctl(Page, "tblPrecedence")), Function(L) L.StartsWith("PMS-000004 | &lt;b&gt;Requirements&lt;/b&gt; |"))
            Assert.EndsWith("| &lt;u&gt;drawing&lt;/u&gt;", Cells(Ctl(Page, "tblDeliver")).Single())
        End Using
    End Sub

    ' UserPortalInfo's save by pms_eng1 (13), no administrator: Concept design (105), assigned to
    ' them, takes the progress; Detail design (106), pms_eng2's alone, keeps its own.
    <Fact>
    Public Sub UserPortalInfoSavesOnlyTheSignedInEngineersOwnTasks()
        FreshDatabase()
        Using Kept("tn_pms", "tn_task", "tn_schedule")
            Dim Before As Object = Sql("select cn_progress from tn_pms where object_id = 106")
            For Each Id As String In {"105", "106"}
                Dim Form As New Specialized.NameValueCollection From {{"ObjectId", Id}, {"ClassId", "412"}, {"newRatio", "80"}, {"newAsDate", "2024-03-11"}, {"newAeDate", ""}}
                Dim Page As PMS.UserPortalInfo = NewPage(Of PMS.UserPortalInfo)("key=ALLTASKS&vo=a", Form)
                Dim Engineer As SmSession = New SmEngine().CreateSession("pms_eng1")
                Engineer.UserLogin("pms_eng1")
                Page.Session("PdmSession") = Engineer
                [Call](Page, "Page_Load", Nothing, EventArgs.Empty)
                [Call](Page, "lbnSubmit_Click", Nothing, EventArgs.Empty)
            Next
            Assert.Equal({80D, CDec(Before)}, {CDec(Sql("select cn_progress from tn_pms where object_id = 105")), CDec(Sql("select cn_progress from tn_pms where object_id = 106"))})
        End Using
    End Sub

    ' TaskLinkOutput's Find: the documents whose name holds the text, with their ID, revision and
    ' state.
    <Fact>
    Public Sub TaskLinkOutputFindsTheDocumentsByName()
        Dim Page As PMS.TaskLinkOutput = Loaded(Of PMS.TaskLinkOutput)("oid=105&cid=412")
        CType(Ctl(Page, "txtDescription"), TextBox).Text = "drawing"

        [Call](Page, "btnFind_Click", Nothing, New Web.UI.ImageClickEventArgs(0, 0))

        ' Other tests' copies of it may be found too, numbered before it.
        Assert.Contains("63 | 420 | DOC-000003 | A | Released | Bumper detail drawing", Lines(Field(Page, "dtDocuments")).Select(Function(L) L.Substring(L.IndexOf("| ") + 2)))
    End Sub

    ' tasklinksubproject's Find by progress and cost, numbers matched as text: of the schedules 101
    ' (38 %, 2400) and 201 (0 %, 0), 101; and by revision.
    <Fact>
    Public Sub TaskLinkSubProjectFindsTheSchedulesByProgressAndCost()
        Dim Page As PMS.TaskLinkSubProject = Loaded(Of PMS.TaskLinkSubProject)("oid=106&cid=412")
        CType(Ctl(Page, "txtProgress"), TextBox).Text = "3"
        CType(Ctl(Page, "txtCost"), TextBox).Text = "40"
        Using Kept("tn_pms", "tn_schedule")
            AddSchedule201()

            [Call](Page, "btnFind_Click", Nothing, New Web.UI.ImageClickEventArgs(0, 0))

            Assert.Equal({"1 | 101 | 411 | PMS-000001 | 20.0 | 2400.00 | 38 | Front Bumper Development | A | Sedan S1 Front Bumper"}, Lines(Field(Page, "dtDocuments")))

            ' By revision: 201 at revision B.
            Sql("update tn_pms set revision = 'B' where object_id = 201")
            CType(Ctl(Page, "txtProgress"), TextBox).Text = ""
            CType(Ctl(Page, "txtCost"), TextBox).Text = ""
            CType(Ctl(Page, "txtRevision"), TextBox).Text = "B"
            [Call](Page, "btnFind_Click", Nothing, New Web.UI.ImageClickEventArgs(0, 0))
            Assert.Equal({"201"}, Lines(Field(Page, "dtDocuments"), "ObjectId"))
        End Using
    End Sub

    ' TopCockpit gives its markup the year asked for and the address of the cockpit's data, encoded.
    <Fact>
    Public Sub TopCockpitGivesTheYearAndTheDataAddress()
        Dim Page As PMS.TopCockpit = Loaded(Of PMS.TopCockpit)("Year=2024")

        Assert.Equal(2024, Page.intYear)
        Assert.Equal("/WebEditor/PMS/MycockpitData.aspx", HttpUtility.UrlDecode(Page.strDataURL))
        Assert.DoesNotContain("/", Page.strDataURL)
    End Sub

    ' UserPortalList: under pms_eng1 (13), the projects the user takes part in, each opening the
    ' user's tasks in it in the detail frame.
    <Fact>
    Public Sub UserPortalListPutsTheUsersProjectsUnderTheUser()
        Dim Page As PMS.UserPortalList = Loaded(Of PMS.UserPortalList)("uid=13")
        Dim User As New TreeNode

        [Call](Page, "GetProjectList", User)

        Assert.Contains("Sedan S1 Front Bumper | UserPortalInfo.aspx?key=S52&uid=13 | frUserPortalDetail",
                        User.ChildNodes.Cast(Of TreeNode).Select(Function(N) N.Text & " | " & N.NavigateUrl & " | " & N.Target))
    End Sub

    ' The user tables the searches fill, as their Page_Load makes them.
    Private Shared Function Users(ByVal ParamArray Extra() As String) As DataTable
        Dim Result As New DataTable("tblUser")
        For Each Name As String In {"OBJECT_ID", "LOGIN", "USER_NAME", "USER_TITLE", "USER_DIVISION", "CN_SKILL_CATEGORY1", "CN_SKILL_CATEGORY2"}.Concat(Extra)
            Result.Columns.Add(Name, GetType(String))
        Next
        Return Result
    End Function

    ' A search page's role, and-or and division lists as its Page_Load fills them, each on the item given.
    Private Shared Sub Choose(ByVal Page As Web.UI.Page, ByVal Role As String, ByVal AndOr As String, ByVal Division As String)
        Dim Lists As New Dictionary(Of String, String()) From {
            {"cboRole", {"All", "Project Manager", "Project Leader", "PMS Engineer"}}, {"cboAndOr", {"And", "Or"}}, {"cboDivision", {"Design", "Production", "All"}}}
        For Each L As KeyValuePair(Of String, String()) In Lists
            CType(Ctl(Page, L.Key), DropDownList).Items.AddRange(L.Value.Select(Function(V) New ListItem(V)).ToArray())
        Next
        CType(Ctl(Page, "cboRole"), DropDownList).SelectedValue = Role
        CType(Ctl(Page, "cboAndOr"), DropDownList).SelectedValue = AndOr
        CType(Ctl(Page, "cboDivision"), DropDownList).SelectedValue = Division
    End Sub

    ' UserSearch's Find: the PMS engineers of the Design division, with their title and skills.
    <Fact>
    Public Sub UserSearchFindsTheUsersOfARoleInADivision()
        Dim Page As PMS.UserSearch = Loaded(Of PMS.UserSearch)("AddMode=6")
        SetField(Page, "dtUser", Users("TASKNUM"))
        Choose(Page, "PMS Engineer", "And", "Design")

        [Call](Page, "btnFind_Click", Nothing, New Web.UI.ImageClickEventArgs(0, 0))

        Assert.Equal({"13 | pms_eng1 | Lim Yuna | Design Engineer | Design | Engineering | CAD | -"}, Lines(Field(Page, "dtUser")))
    End Sub

    ' usersearchforresource's Find: the users of any PMS role whose first or last name holds the
    ' text, with their title and skills.
    <Fact>
    Public Sub UserSearchForResourceFindsTheUsersByName()
        Dim Page As PMS.UserSearchForResource = Loaded(Of PMS.UserSearchForResource)("AddMode=6")
        SetField(Page, "dtUser", Users())
        Choose(Page, "All", "And", "All")
        CType(Ctl(Page, "txtSearchName"), TextBox).Text = "Oh"

        [Call](Page, "btnFind_Click", Nothing, New Web.UI.ImageClickEventArgs(0, 0))

        Assert.Equal({"14 | pms_eng2 | Oh Seojin | Process Engineer | Production | Manufacturing | Tooling"}, Lines(Field(Page, "dtUser")))
    End Sub

    ' usersearchforresource's Find: Or joins the role and the division before the name applies
    ' (Project Leader Or Production, named Oh); Others finds the users with a blank division.
    <Fact>
    Public Sub UserSearchForResourceJoinsRoleAndDivisionBeforeTheNameAndFindsOthers()
        FreshDatabase()
        Using Kept("users")
            Sql("update users set user_division = '' where object_id = 11")
            Dim Page As PMS.UserSearchForResource = Loaded(Of PMS.UserSearchForResource)("AddMode=6")
            SetField(Page, "dtUser", Users())
            Choose(Page, "Project Leader", "Or", "Production")
            CType(Ctl(Page, "txtSearchName"), TextBox).Text = "Oh"
            [Call](Page, "btnFind_Click", Nothing, New Web.UI.ImageClickEventArgs(0, 0))
            Assert.Equal({"14"}, Lines(Field(Page, "dtUser"), "OBJECT_ID"))

            Page = Loaded(Of PMS.UserSearchForResource)("AddMode=6")
            SetField(Page, "dtUser", Users())
            Choose(Page, "All", "And", "All")
            CType(Ctl(Page, "cboDivision"), DropDownList).Items.Add("Others")
            CType(Ctl(Page, "cboDivision"), DropDownList).SelectedValue = "Others"
            [Call](Page, "btnFind_Click", Nothing, New Web.UI.ImageClickEventArgs(0, 0))
            Assert.Equal({"11"}, Lines(Field(Page, "dtUser"), "OBJECT_ID"))
        End Using
    End Sub

    ' WBS: a node opened shows the children of its object in WBS order, each a task to select and
    ' to open in turn.
    <Fact>
    Public Sub WBSOpensANodeOntoItsChildrenInWBSOrder()
        Dim Page As PMS.WBS = NewPage(Of PMS.WBS)("oid=106&cid=412")
        Dim Schedule As New TreeNode("Front Bumper Development", "101,411")

        [Call](Page, "TreeView1_TreeNodePopulate1", Nothing, New TreeNodeEventArgs(Schedule))

        Assert.Equal({"01 Planning | 102,412 | images/treeimages/task.gif | Select | True", "02 Design | 103,412 | images/treeimages/task.gif | Select | True"},
                     Schedule.ChildNodes.Cast(Of TreeNode).Select(Function(N) N.Text & " | " & N.Value & " | " & N.ImageUrl & " | " & N.SelectAction.ToString() & " | " & N.PopulateOnDemand))
    End Sub

    ' WBSCopy into PRJ-102 (53): the group GRP-10 lists its projects but the target, and Start copies
    ' the schedule of the one picked, PRJ-101, into the target with its tasks.
    <Fact>
    Public Sub WBSCopyListsTheGroupsProjectsAndCopiesThePickedOnesSchedule()
        Dim Page As PMS.WBSCopy = Loaded(Of PMS.WBSCopy)("oid=53&cid=402")
        Dim S As ISmSession = Field(Page, "SmSession")
        SetField(Page, "TargetProject", S.ObjectStore.RetrieveObject(402, 53))
        CType(Ctl(Page, "cboSourceGroup"), DropDownList).Items.Add("GRP-10 , Bumper Programs")
        Using Kept("tn_pms", "tn_schedule", "tn_task", "pms_tree", "tn_pms_projects", "tn_users_projects", "pms_taskuser", "pms_prectask", "sm_sequence")
            [Call](Page, "cboSourceGroup_SelectedIndexChanged", Nothing, Nothing)
            Dim Listed As String() = CType(Ctl(Page, "cboSourceProject"), DropDownList).Items.Cast(Of ListItem).Select(Function(I) I.Text).ToArray()
            Assert.Contains(". / Sedan S1 Front Bumper , PRJ-101", Listed)
            Assert.DoesNotContain(Listed, Function(I) I.EndsWith("PRJ-102"))

            Dim Last As Object = Sql("select max(object_id) from tn_pms")
            ' After the refused Page_Load (the licence stand-in refuses), Start copies nothing.
            [Call](Page, "btnStart_Click", Nothing, New Web.UI.ImageClickEventArgs(0, 0))
            Assert.Equal(Last, Sql("select max(object_id) from tn_pms"))
            SetField(Page, "IsAllowed", True)

            [Call](Page, "btnStart_Click", Nothing, New Web.UI.ImageClickEventArgs(0, 0))

            ' The rows of this copy (other tests may have copied into PRJ-102 before).
            Assert.Equal({"Front Bumper Development | -", "Planning | 01", "Requirements | 0101", "Concept design | 0102", "Design | 02", "Detail design | 0201", "Design review | 0202"},
                         Lines(Table("select cn_pms_name, cn_wbs_code from tn_pms where cn_project_id = @p0 and object_id > @p1 order by cn_wbs_code nulls first", 53, Last)))
        End Using
    End Sub

    ' WorkCalendar on March 2024: clearing the month deletes its off days (the holiday of 1 March
    ' too) and no other month's; the Saturday/Sunday button then gives every Sunday off, the
    ' Saturdays of the first and third weeks off and the other Saturdays half off.
    <Fact>
    Public Sub WorkCalendarClearsTheMonthAndSetsItsWeekends()
        Dim Page As PMS.WorkCalendar = Loaded(Of PMS.WorkCalendar)("")
        SetField(Page, "curDate", #3/1/2024#)
        [Call](Page, "MakeMonthCalendar", #3/1/2024#)
        Using Kept("off_day")
            Const Outside As String = "select count(*) from off_day where off_day < @p0 or off_day >= @p1"
            Dim Others As Object = Sql(Outside, #3/1/2024#, #4/1/2024#)

            [Call](Page, "btnInitCalendar_Click", Nothing, New Web.UI.ImageClickEventArgs(0, 0))
            Assert.Equal(0L, Sql("select count(*) from off_day where off_day >= @p0 and off_day < @p1", #3/1/2024#, #4/1/2024#))
            [Call](Page, "btnSetDefault_Click", Nothing, New Web.UI.ImageClickEventArgs(0, 0))

            Assert.Equal({"02 | 1.0 | First Week Saturday", "03 | 1.0 | Sunday", "09 | 0.5 | Saturday", "10 | 1.0 | Sunday", "16 | 1.0 | Third Week Saturday",
                          "17 | 1.0 | Sunday", "23 | 0.5 | Saturday", "24 | 1.0 | Sunday", "30 | 0.5 | Saturday", "31 | 1.0 | Sunday"},
                         Lines(Table("select to_char(off_day, 'DD'), yes_no, description from off_day where off_day >= @p0 and off_day < @p1 order by 1", #3/1/2024#, #4/1/2024#)))
            Assert.Equal(Others, Sql(Outside, #3/1/2024#, #4/1/2024#))
        End Using
    End Sub

End Class
