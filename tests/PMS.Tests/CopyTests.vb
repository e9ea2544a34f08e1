Imports System.Globalization
Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmUtil

' The copy jobs as WBSCopy.aspx, BuildDocDefaultStructure.aspx and ProjectCopy.aspx run them: the
' sample project PRJ-101 (52: schedule 101 with its tasks, folder 61 holding documents 62 and 63) into
' PRJ-102 (53), which starts four weeks later (see the header of 004_PMS/db/01_pms.sql).
Public Class CopyTests

    ' The rows of a query whose values are bound to @p0, @p1 ...: each its columns joined by " | ",
    ' NULL as "-".
    Private Shared Function Rows(ByVal Sql As String, ByVal ParamArray Args() As Object) As List(Of String)
        Return Table(Sql, Args).Rows.Cast(Of DataRow).Select(Function(R) String.Join(" | ", R.ItemArray.Select(Function(V) If(TypeOf V Is DBNull, "-", Convert.ToString(V, CultureInfo.InvariantCulture))))).ToList()
    End Function

    ' The copies a job made, as ObjectCollection keys them: by the id of the object copied.
    Private Shared Function Copies(ByVal ObjectCollection As Collection) As Dictionary(Of Integer, Integer)
        Return ObjectCollection.Cast(Of STObject).ToDictionary(Function(C) C.OrgObjectID, Function(C) C.ObjectID)
    End Function

    ' A project (the leaf class) starting on Start, or without a start.
    Private Shared Function NewProject(ByVal Code As String, ByVal Start As Object) As ISmObject
        Dim S As ISmSession = SessionUtility.SmSession
        Dim Project As ISmObject = S.ObjectStore.NewObject(402)
        Project.AddAllAttributes()
        Project.Data.Value("CN_PROJECT_CODE") = Code
        Project.Data.Value("CN_PROJECT_NM") = Code
        Project.Data.Value("CN_UNT_SYR") = Start
        Project.InsertEx()
        Return S.ObjectStore.RetrieveObject(402, Project.ObjectId)
    End Function

    <Fact>
    Public Sub WBSCopyCopiesTheScheduleTreeIntoTheTargetProjectMovedToItsStart()
        FreshDatabase()
        Dim S As ISmSession = SessionUtility.SmSession
        Dim WBS As New WBSClass(S, S.ObjectStore.RetrieveObject(402, 52), S.ObjectStore.RetrieveObject(402, 53))

        Assert.Equal(0, WBS.AddAsCopySchedule())

        Dim Copy As Dictionary(Of Integer, Integer) = Copies(WBS.ObjectCollection)
        Assert.Equal({101, 102, 103, 104, 105, 106, 107}, Copy.Keys.OrderBy(Function(Id) Id))
        Dim Root As Integer = Copy(101)
        ' The schedule starts with PRJ-102 on Monday 1 April, 20 working days after PRJ-101's start on
        ' 4 March, and every task moves by those 20 working days.
        Assert.Equal({"411 | Front Bumper Development | 20.0 | 2024-04-01 | 2024-04-26 | 53 | True | 8000.00 | 430 53"},
                     Rows("select class_id, cn_pms_name, cn_term, to_char(cn_plan_start, 'YYYY-MM-DD'), to_char(cn_plan_end, 'YYYY-MM-DD'), " &
                          "cn_project_id, cn_ref_pms_id = object_id, cn_budget, " &
                          "(select string_agg(class_id || ' ' || object_id2, ', ') from tn_pms_projects where object_id1 = @p0) " &
                          "from tn_pms where object_id = @p0", Root))
        Assert.Equal({"01 | Planning | 40.00 | 10.0 | 2024-04-01 | 2024-04-12 | False | Front Bumper Development | 53 | 27 | - | -",
                      "0101 | Requirements | 50.00 | 5.0 | 2024-04-01 | 2024-04-05 | True | Planning | 53 | 27 | Labor | Signed off by the customer",
                      "0102 | Concept design | 50.00 | 5.0 | 2024-04-08 | 2024-04-12 | True | Planning | 53 | 27 | Labor | -",
                      "02 | Design | 60.00 | 10.0 | 2024-04-15 | 2024-04-26 | False | Front Bumper Development | 53 | 27 | - | -",
                      "0201 | Detail design | 70.00 | 10.0 | 2024-04-15 | 2024-04-26 | True | Design | 53 | 27 | Labor | -",
                      "0202 | Design review | 30.00 | 5.0 | 2024-04-22 | 2024-04-26 | True | Design | 53 | 28 | Labor | -"},
                     Rows("select p.cn_wbs_code, p.cn_pms_name, p.cn_weight, p.cn_term, to_char(p.cn_plan_start, 'YYYY-MM-DD'), " &
                          "to_char(p.cn_plan_end, 'YYYY-MM-DD'), p.cn_is_leaf, q.cn_pms_name, p.cn_project_id, t.cn_division, t.cn_cost_type, p.cn_comment_pl " &
                          "from tn_pms p join tn_task t on t.object_id = p.object_id join pms_tree l on l.son_object_id = p.object_id " &
                          "join tn_pms q on q.object_id = l.par_object_id where p.cn_ref_pms_id = @p0 order by p.cn_wbs_code", Root))
        ' Every copy draws a new number.
        Assert.Empty(Rows("select c.cn_pms_id from tn_pms c, tn_pms o where c.cn_ref_pms_id = @p0 and o.cn_ref_pms_id = 101 and c.cn_pms_id = o.cn_pms_id", Root))
        Assert.Equal(7, Rows("select distinct cn_pms_id from tn_pms where cn_ref_pms_id = @p0", Root).Count)
        ' The engineers and their ratios, the precedence, and the project's participants, all of them
        ' engineers now.
        Assert.Equal({"0101 | 13 | 100.00 | Y", "0102 | 13 | 50.00 | Y", "0102 | 14 | 50.00 | N", "0201 | 14 | 100.00 | Y", "0202 | 12 | 100.00 | Y"},
                     Rows("select p.cn_wbs_code, u.cn_reluser_id, u.cn_prate, u.cn_delegate from pms_taskuser u join tn_pms p on p.object_id = u.cn_task_id " &
                          "where p.cn_ref_pms_id = @p0 order by 1, 2", Root))
        Assert.Equal({"0102 | FS | 0101", "0201 | FS | 0102", "0201 | SS | 0101", "0202 | FF | 0201", "0202 | SF | 0101"},
                     Rows("select t.cn_wbs_code, r.cn_relation, p.cn_wbs_code from pms_prectask r join tn_pms t on t.object_id = r.cn_task_id " &
                          "join tn_pms p on p.object_id = r.cn_reltask_id where t.cn_ref_pms_id = @p0 and p.cn_ref_pms_id = @p0 order by 1, 2", Root))
        Assert.Equal({"11 | PMS Engineer", "12 | PMS Engineer", "13 | PMS Engineer", "14 | PMS Engineer"},
                     Rows("select l.object_id2, k.tdm_name from tn_users_projects l join tn_project_link_type k on k.object_id = l.cn_link_type " &
                          "where l.object_id1 = 53 order by 1"))
    End Sub

    ' The shift follows the target's start: back by the working days to an earlier one, none where
    ' the target has no start. Without a schedule in the source there is nothing to copy.
    <Fact>
    Public Sub WBSCopyMovesTheDatesToTheTargetStartOnlyWhereItHasOne()
        FreshDatabase()
        Dim S As ISmSession = SessionUtility.SmSession
        Dim Dates As String = "select coalesce(cn_wbs_code, 'schedule'), to_char(cn_plan_start, 'YYYY-MM-DD'), to_char(cn_plan_end, 'YYYY-MM-DD') from tn_pms where cn_ref_pms_id = @p0 order by cn_wbs_code nulls first"

        ' Monday 5 February, 19 working days before 4 March (1 March is a holiday).
        Dim Earlier As New WBSClass(S, S.ObjectStore.RetrieveObject(402, 52), NewProject("PRJ-EARLY", New Date(2024, 2, 5)))
        Assert.Equal(0, Earlier.AddAsCopySchedule())
        Assert.Equal({"schedule | 2024-02-05 | 2024-03-04", "01 | 2024-02-05 | 2024-02-16", "0101 | 2024-02-05 | 2024-02-09", "0102 | 2024-02-12 | 2024-02-16",
                      "02 | 2024-02-19 | 2024-03-04", "0201 | 2024-02-19 | 2024-03-04", "0202 | 2024-02-26 | 2024-03-04"},
                     Rows(Dates, Copies(Earlier.ObjectCollection)(101)))

        Dim Undated As New WBSClass(S, S.ObjectStore.RetrieveObject(402, 52), NewProject("PRJ-UNDATED", DBNull.Value))
        Assert.Equal(0, Undated.AddAsCopySchedule())
        Assert.Equal(Rows(Dates, 101), Rows(Dates, Copies(Undated.ObjectCollection)(101)))

        Dim Empty As New WBSClass(S, NewProject("PRJ-EMPTY", New Date(2024, 4, 1)), S.ObjectStore.RetrieveObject(402, 53))
        Assert.Equal("Can't get source schedule object.", Assert.Throws(Of Exception)(Function() Empty.AddAsCopySchedule()).Message)
    End Sub

    <Fact>
    Public Sub DOCCopyCopiesTheDocumentTreeIntoTheTargetProject()
        FreshDatabase()
        Dim S As ISmSession = SessionUtility.SmSession
        Dim DOC As New DOCClass(S, S.ObjectStore.RetrieveObject(402, 52), S.ObjectStore.RetrieveObject(402, 53))

        Assert.Null(DOC.BUILD_DOC_DEFAULT_STRUCTURE())

        Assert.True(String.IsNullOrEmpty(DOC.ErrString))
        Dim Copy As Dictionary(Of Integer, Integer) = Copies(DOC.ObjectCollection)
        Assert.Equal({61, 62, 63}, Copy.Keys.OrderBy(Function(Id) Id))
        ' The folder goes on PRJ-102's desktop, the documents under it; each takes the target's code
        ' and name and a new number.
        Assert.Equal({"421 | Design documents | PRJ-102 | SUV U2 Front Bumper | - | 53",
                      "420 | Bumper concept report | PRJ-102 | SUV U2 Front Bumper | Design documents | -",
                      "420 | Bumper detail drawing | PRJ-102 | SUV U2 Front Bumper | Design documents | -"},
                     {61, 62, 63}.Select(Function(Id) Rows("select d.class_id, d.cn_doc_name, d.cn_doc_prjcode, d.cn_doc_prjname, " &
                                                            "(select f.cn_doc_name from tn_document_tree t join tn_document f on f.object_id = t.par_object_id where t.son_object_id = d.object_id), " &
                                                            "(select p.object_id2 from tn_document_projects p where p.object_id1 = d.object_id) " &
                                                            "from tn_document d where d.object_id = @p0", Copy(Id)).Single()))
        Assert.Empty(Rows("select 1 from tn_document where object_id = any(@p0) and cn_doc_id in ('DOC-000001', 'DOC-000002', 'DOC-000003')", Copy.Values.ToArray()))
        Assert.Equal(3, Rows("select distinct cn_doc_id from tn_document where object_id = any(@p0)", Copy.Values.ToArray()).Count)
    End Sub

    ' A document that is checked in or released brings its file from the vault, and its copy is
    ' checked in with it; a file missing from the vault is reported in ErrString and leaves its copy
    ' unchecked; a CAD file type brings no file.
    <Fact>
    Public Sub DOCCopyBringsTheFilesFromTheVaultAndReportsTheMissingOnes()
        FreshDatabase()
        Dim S As ISmSession = SessionUtility.SmSession
        Dim Util As ISmSessionUtil = S.Services("SmUtil.SmSessionUtil")
        Dim Source As ISmObject = NewProject("PRJ-FILES", New Date(2024, 3, 4))
        Dim Folder As ISmObject = S.ObjectStore.NewObject(421)
        Folder.AddAllAttributes()
        Folder.Data.Value("CN_DOC_NAME") = "Fixture documents"
        Folder.InsertEx()
        Folder.AddToDesktopEx(Source, 433)
        Dim Work As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
        Directory.CreateDirectory(Work)
        Dim Tag As String = Guid.NewGuid().ToString("N")
        Dim Document = Function(Name As String, FileName As String, FileType As Integer) As ISmObject
                           Dim D As ISmObject = S.ObjectStore.NewObject(420)
                           D.AddAllAttributes()
                           D.Data.Value("CN_DOC_NAME") = Name
                           D.Data.Value("FILE_NAME") = FileName
                           D.Data.Value("CAD_REF_FILE_NAME") = FileName
                           D.Data.Value("FILE_TYPE") = FileType
                           D.Data.Value("DIRECTORY") = Work
                           D.InsertEx()
                           D.LinkToParentEx(0, Folder)
                           File.WriteAllText(Path.Combine(Work, FileName), Name)
                           Return D
                       End Function
        Util.CheckIn(Document("Fixture drawing", "fixture-" & Tag & ".pdf", 1))
        Util.Approve(Document("Gauge plan", "gauge-" & Tag & ".docx", 2))
        Util.CheckIn(Document("Clip model", "clip-" & Tag & ".ipt", 4))

        Dim DOC As New DOCClass(S, Source, S.ObjectStore.RetrieveObject(402, 53))
        Assert.Null(DOC.BUILD_DOC_DEFAULT_STRUCTURE())

        Dim Scratch As String = S.Config.HomeDirectory & "\Work\" & S.SessionName
        Assert.StartsWith("Copy Error : " & Scratch & "\gauge-" & Tag & ".docx\n", DOC.ErrString)
        Assert.Equal(1, DOC.ErrString.Split(vbCr).Length - 1)
        Dim Copied As List(Of String) = DOC.ObjectCollection.Cast(Of STObject).Where(Function(C) C.ClassID = 420).Select(Function(C) Rows(
            "select d.cn_doc_name, d.file_name, d.file_type, s.tdm_name from tn_document d left join state s on s.object_id = d.state " &
            "where d.object_id = @p0", C.ObjectID).Single()).ToList()
        Assert.Equal({"Fixture drawing | fixture-" & Tag & ".pdf | 1 | Checked In", "Gauge plan | gauge-" & Tag & ".docx | 2 | -"}, Copied.Take(2))
        Assert.StartsWith("Clip model |  | - | ", Copied(2))
        ' The scratch folder the files came through is gone.
        Assert.False(Directory.Exists(Scratch))
        Directory.Delete(Work, True)
    End Sub

    ' ProjectCopy.aspx: the schedule, then the documents, then the links between them. A deliverable
    ' that is not part of the copied documents has no copy to link.
    <Fact>
    Public Sub CopyLinkLinksTheCopiedTasksToTheCopiedDocuments()
        FreshDatabase()
        Dim S As ISmSession = SessionUtility.SmSession
        Dim Elsewhere As ISmObject = S.ObjectStore.NewObject(420)
        Elsewhere.AddAllAttributes()
        Elsewhere.Data.Value("CN_DOC_NAME") = "Customer standard"
        Elsewhere.InsertEx()
        Try
            Dim Link As ISmObject = S.ObjectStore.RetrieveObject(412, 104).LinkOneLevelEx(432, Elsewhere)
            Link.Data.Value("CN_WEIGHT") = 50
            Link.UpdateEx()
            Dim Source As ISmObject = S.ObjectStore.RetrieveObject(402, 52)
            Dim Target As ISmObject = S.ObjectStore.RetrieveObject(402, 53)
            Dim WBS As New WBSClass(S, Source, Target)
            WBS.AddAsCopySchedule()
            Dim DOC As New DOCClass(S, Source, Target)
            DOC.BUILD_DOC_DEFAULT_STRUCTURE()

            Dim Copy As New CopyLinkClass(S)
            Copy.Copy(DOC, WBS)

            Dim Tasks As Dictionary(Of Integer, Integer) = Copies(WBS.ObjectCollection)
            Dim Documents As Dictionary(Of Integer, Integer) = Copies(DOC.ObjectCollection)
            Assert.Equal({"0102 | Bumper concept report | 100.00", "0201 | Bumper detail drawing | 100.00"},
                         Rows("select t.cn_wbs_code, d.cn_doc_name, l.cn_weight from tn_pms_documents l join tn_pms t on t.object_id = l.object_id1 " &
                              "join tn_document d on d.object_id = l.object_id2 where l.object_id1 = any(@p0) order by 1",
                              Tasks.Values.ToArray()))
            Assert.Equal({Tasks(105) & " | " & Documents(62), Tasks(106) & " | " & Documents(63)},
                         Rows("select object_id1, object_id2 from tn_pms_documents where object_id1 = any(@p0) order by 1", Tasks.Values.ToArray()))
        Finally
            Elsewhere.DeleteEx()
        End Try
    End Sub

End Class
