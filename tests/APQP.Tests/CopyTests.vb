Imports System.Collections.Specialized
Imports System.Web.UI
Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic

' ControlPlanCopy.aspx and fmeaCopy.aspx: the sample plans of project PRJ-001 (502) copied into the
' empty project PRJ-002 (503), the target in the query.
Public Class CopyTests

    ' Sets what Page_Load sets behind the licence check, as it sets it (ControlPlanCopy 115-143, 185-187;
    ' fmeaCopy sets its class ids before the check, then 173 and 199-201), and lists the project group
    ' that the first load put in cboSourceGroup.
    Private Shared Sub PastTheCheck(ByVal Page As Page, ByVal Cid As Short, ByVal Oid As Integer)
        ' The shared session supplies both the meta info used for the class lookups below and the
        ' object store from which the target project is retrieved.
        Dim S As SmSession = SessionUtility.SmSession
        ' The block runs only for a control plan page, so an FMEA copy page gets only the target,
        ' the behavior and the group entry from this helper.
        If TypeOf Page Is ControlPlanCopy Then
            Dim Meta As ISmMetaInfo = S.MetaInfo
            SetField(Page, "SmSession", S)
            SetField(Page, "ProjectsName", GetRealName(S, "PRJ_NAME"))
            ' Every config key goes through GetRealName first, so the meta info is asked for the
            ' configured class name and not for the key itself.
            SetField(Page, "ControlPlanPjtRelClsId", Meta.SmClassByName(GetRealName(S, "CP_PROJECTS_RELATION")).ClassId)
            SetField(Page, "PjtClassId", Meta.SmClassByName(GetRealName(S, "PROJECT_UNITY_CLASS")).ClassId)
            SetField(Page, "ControlPlanClassId", Meta.SmClassByName(GetRealName(S, "CP_CLASS")).ClassId)
            SetField(Page, "ControlPlanHeaderClassId", Meta.SmClassByName(GetRealName(S, "CP_HEADER_CLASS")).ClassId)
            SetField(Page, "ControlPlanItemClassId", Meta.SmClassByName(GetRealName(S, "CP_ITEM_CLASS")).ClassId)
            SetField(Page, "ControlPlanElementClassId", Meta.SmClassByName(GetRealName(S, "CP_ELEMENT_CLASS")).ClassId)
            SetField(Page, "ProjectGroupClassId", Meta.SmClassByName(GetRealName(S, "PROJECT_GROUP_CLASS")).ClassId)
            ' PjtClassId and ProjectUnityClassId are read from the same key, PROJECT_UNITY_CLASS,
            ' so the two fields hold the same class id.
            SetField(Page, "ProjectUnityClassId", Meta.SmClassByName(GetRealName(S, "PROJECT_UNITY_CLASS")).ClassId)
            ' The relation table name is taken from the same class as ControlPlanPjtRelClsId, so
            ' the id and the table name match.
            SetField(Page, "RelTableName", Meta.SmClassByName(GetRealName(S, "CP_PROJECTS_RELATION")).TableName)
            SetField(Page, "ControlPlanTableName", Meta.SmClassByName(GetRealName(S, "CP_CLASS")).TableName)
            ' These three fields hold the class objects themselves, not only their ids.
            SetField(Page, "ProjectsClass", Meta.SmClassByName(GetRealName(S, "PROJECTS_CLASS")))
            SetField(Page, "ProcessFlowClass", Meta.SmClassByName(GetRealName(S, "PROCESSFLOW_LOOKUP")))
            SetField(Page, "CharacteristicsClass", Meta.SmClassByName(GetRealName(S, "CP_CHARACTERRISTICS")))
            SetField(Page, "ControlPlanSequenceName", GetRealName(S, "CP_SEQUENCE"))
        End If
        ' The class and object ids are the ones the page's query carries, so the page copies into
        ' the project its query names.
        Dim Target As ISmObject = S.ObjectStore.RetrieveObject(Cid, Oid)
        SetField(Page, "TargetProject", Target)
        ' The behavior starts from a clone of the store's default and is set to confirm nothing
        ' and to invoke scripts before the page gets it.
        Dim Behavior As ISmBehavior = S.ObjectStore.DefaultBehavior.Clone()
        Behavior.ConfirmOperations = ConfirmOperationEnum.coConfirmNone
        Behavior.InvokeScripts = True
        SetField(Page, "Behavior", Behavior)
        ' CopyPage selects index 0 of this list, which works only because exactly one group entry
        ' has been added here.
        Ctl(Page, "cboSourceGroup").Items.Add("GRP-01 , Bumper Programs")
    End Sub

    ' The objects that a project relation link table links to a project.
    Private Shared Function Linked(ByVal Table As String, ByVal Project As Integer) As List(Of Integer)
        Dim Query As ISmSimpleQuery = SessionUtility.SmSession.ObjectStore.NewSimpleQuery()
        ' object_id2 holds the project and object_id1 the linked object; ordering by object_id1
        ' keeps the list stable for the before-and-after comparison the tests make.
        Query.SelectStatement = "select object_id1 from " & Table & " where object_id2 = " & Project & " order by object_id1"
        Query.Run()
        ' OBJECT_ID1 is read for each record index from 0 to RecordCount - 1; with no records the
        ' range is empty and so is the list.
        Return Enumerable.Range(0, Query.QueryResult.RecordCount).Select(Function(i) CInt(Query.QueryResult.Value("OBJECT_ID1", i))).ToList()
    End Function

    ' The table of plans the page lists, as the browser gets it.
    Private Shared Function Listed(ByVal Table As Table) As String
        ' Every cell of every row is taken in order and the cell texts are joined with line feeds,
        ' so a test can search the checkbox markup with Contains whatever row or cell holds it.
        Return String.Join(vbLf, Table.Rows.Cast(Of TableRow).SelectMany(Function(R) R.Cells.Cast(Of TableCell)).Select(Function(C) C.Text))
    End Function

    ' The copy page for target project 503 with the boxes ticked, the source group and project chosen
    ' by its own handlers.
    Private Shared Function CopyPage(Of T As Page)(ByVal Ticked As NameValueCollection) As T
        ' Ticked becomes the posted form: each name is a box and each value the ticked object id,
        ' e.g. Head=601 or Item601=602.
        Dim Page As T = NewPage(Of T)("cid=242&oid=503", Ticked)
        ' Page_Load runs before PastTheCheck, so the fields that the load leaves unset past the
        ' licence check are then set by the helper.
        [Call](Page, "Page_Load", Nothing, EventArgs.Empty)
        PastTheCheck(Page, 242, 503)
        ' Index 0 is the one group that PastTheCheck added; the tests then read the source project
        ' list and the plan table after this handler has run.
        Ctl(Page, "cboSourceGroup").SelectedIndex = 0
        [Call](Page, "cboSourceGroup_SelectedIndexChanged", Nothing, EventArgs.Empty)
        Return Page
    End Function

    <Fact>
    Public Sub TheTickedControlPlanIsCopiedWithItsItemsAndElementsIntoTheTargetProject()
        ' Head 601, Item601 602 and Element602 603 tick the header, its item and that item's
        ' element; each item and element key carries its parent's id in its name.
        Dim Page As ControlPlanCopy = CopyPage(Of ControlPlanCopy)(New NameValueCollection From {{"Head", "601"}, {"Item601", "602"}, {"Element602", "603"}})
        ' The project's links are taken before the copy, so the new header is the single id that
        ' appears afterwards.
        Dim Before As List(Of Integer) = Linked("APQP_CP_PROJECTS", 503)
        ' The target is left out of the projects; the source's plan is listed with the boxes ticked here.
        Assert.Equal(". / Sedan S1 Bumper , PRJ-001", CType(Ctl(Page, "cboSourceProject"), DropDownList).Items.Cast(Of ListItem).Single().Text)
        Dim Boxes As String = Listed(Ctl(Page, "tblControlPlan"))
        Assert.Contains("name='Head' value='601'", Boxes)
        ' Item and element boxes carry a poid naming their parent object; for example Item601 has
        ' poid 601.
        Assert.Contains("name='Item601' poid='601' value='602'", Boxes)
        Assert.Contains("name='Element602' poid='602' value='603'", Boxes)
        [Call](Page, "btnStart_Click", Nothing, Nothing)

        Dim Store As ISmObjectStore = SessionUtility.SmSession.ObjectStore
        ' Except(Before).Single() needs exactly one new link on project 503, and that id is
        ' retrieved as class 201.
        Dim Header As ISmObject = Store.RetrieveObject(201, Linked("APQP_CP_PROJECTS", 503).Except(Before).Single())
        Assert.Equal("Front Bumper Bracket Control Plan", Header.Data.Value("TDM_DESCRIPTION"))
        ' The copy must have a CN_ID of its own, not the source's CP-000001.
        Assert.NotEqual("CP-000001", Header.Data.Value("CN_ID"))
        Assert.Equal(351, Header.Data.Value("CN_SUPPLIER_CODE"))
        ' Single checks that exactly one item was copied under the header; the element check below
        ' does the same under the item.
        Dim Item As ISmObject = Header.RetrieveChildren().Single()
        Assert.Equal("Blanking", Item.Data.Value("CN_NAME"))
        Assert.Equal("1", Item.Data.Value("CN_NO"))
        Dim Element As ISmObject = Item.RetrieveChildren().Single()
        Assert.Equal(203, Element.ClassId)
        Assert.Equal("2.00 +/- 0.10 mm", Element.Data.Value("CN_SPECIFICATION"))
        ' The element's CN_NO is compared as the integer 1, while the item's CN_NO above is
        ' compared as the string "1".
        Assert.Equal(1, Element.Data.Value("CN_NO"))
    End Sub

    <Fact>
    Public Sub OnlyTheTickedObjectsAreCopied()
        ' Only Head is ticked, so neither an item box nor an element box is posted.
        Dim Page As ControlPlanCopy = CopyPage(Of ControlPlanCopy)(New NameValueCollection From {{"Head", "601"}})
        Dim Before As List(Of Integer) = Linked("APQP_CP_PROJECTS", 503)
        [Call](Page, "btnStart_Click", Nothing, Nothing)
        Dim Header As ISmObject = SessionUtility.SmSession.ObjectStore.RetrieveObject(201, Linked("APQP_CP_PROJECTS", 503).Except(Before).Single())
        Assert.Equal("Front Bumper Bracket Control Plan", Header.Data.Value("TDM_DESCRIPTION"))
        ' With no item ticked, the copied header must have no children.
        Assert.Empty(Header.RetrieveChildren())
    End Sub

    <Fact>
    Public Sub TheTickedDesignAndProcessFMEAsAreCopiedWithTheirElementsIntoTheTargetProject()
        ' Design header 701 with element 702 and process header 711 with element 712 are ticked;
        ' each FMEA element key carries its header's id in its name.
        Dim Page As FMEACopy = CopyPage(Of FMEACopy)(New NameValueCollection From {{"DFMEAHead", "701"}, {"DFMEAElement701", "702"}, {"PFMEAHead", "711"}, {"PFMEAElement711", "712"}})
        ' FMEA copies are linked through APQP_FMEA_PROJECTS, not through the control plan relation
        ' table.
        Dim Before As List(Of Integer) = Linked("APQP_FMEA_PROJECTS", 503)
        Assert.Contains("name='DFMEAHead' value='701'", Listed(Ctl(Page, "tblDFMEA")))
        Assert.Contains("name='DFMEAElement701' value='702'", Listed(Ctl(Page, "tblDFMEA")))
        Assert.Contains("name='PFMEAHead' value='711'", Listed(Ctl(Page, "tblPFMEA")))
        Assert.Contains("name='PFMEAElement711' value='712'", Listed(Ctl(Page, "tblPFMEA")))
        [Call](Page, "btnStart_Click", Nothing, Nothing)

        Dim Store As ISmObjectStore = SessionUtility.SmSession.ObjectStore
        ' The new ids are retrieved with class 0 and are then told apart by ClassId, 211 for the
        ' design copy and 212 for the process copy.
        Dim Copies As List(Of ISmObject) = Linked("APQP_FMEA_PROJECTS", 503).Except(Before).Select(Function(Id) Store.RetrieveObject(0, Id)).ToList()
        ' Single with the class filter requires exactly one new copy of each kind.
        Dim Design As ISmObject = Copies.Single(Function(C) C.ClassId = 211)
        Assert.Equal("Front Bumper Bracket Design FMEA", Design.Data.Value("TDM_DESCRIPTION"))
        Assert.Equal("Body Design", Design.Data.Value("CN_RESPONSIBLETEAM"))
        ' The copy must get an FMEA number of its own, not the source's FMEA-0001.
        Assert.NotEqual("FMEA-0001", Design.Data.Value("CN_FMEA_NO"))
        Dim DesignElement As ISmObject = Design.RetrieveChildren().Single()
        Assert.Equal(213, DesignElement.ClassId)
        Assert.Equal("Hold the bumper", DesignElement.Data.Value("CN_FUNCTION"))
        ' 84 is the source element's Sev 7 × Occ 4 × Det 3, carried over into the copy.
        Assert.Equal(84, DesignElement.Data.Value("CN_RPN"))
        Dim Process As ISmObject = Copies.Single(Function(C) C.ClassId = 212)
        Assert.Equal("Front Bumper Bracket Process FMEA", Process.Data.Value("TDM_DESCRIPTION"))
        Dim ProcessElement As ISmObject = Process.RetrieveChildren().Single()
        Assert.Equal("Blank and bend the bracket", ProcessElement.Data.Value("CN_FUNCTION"))
        ' 36 is the process element's revised 6 × 2 × 3, carried over into the copy.
        Assert.Equal(36, ProcessElement.Data.Value("CN_REV_RPN"))
    End Sub

End Class
