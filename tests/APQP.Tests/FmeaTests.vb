Imports System.Collections.Specialized
Imports System.Xml.Linq
Imports SmarTeam.Std.Foundation

' FMEA_Report.aspx, FMEAExport.aspx and FMEAChart.aspx on the sample Design FMEA 211/701 (element 702:
' Sev 7, Occ 4, Det 3, RPN 84, no results) and Process FMEA 212/711 (element 712: results 6/2/3, RPN 36).
Public Class FmeaTests

    ' The class a config key names.
    Private Shared Function ClassOf(ByVal Session As Object, ByVal Key As String) As Object
        ' The key is resolved to a class name through GetRealName and then looked up in the
        ' session's meta info; the result is late bound, so callers read ClassId or TableName from
        ' it without a cast.
        Return Session.MetaInfo.SmClassByName(CommonModule1.GetRealName(Session, Key))
    End Function

    ' The FMEA ID field and the part and failure classes, which FMEA_Report and FMEAExport both set
    ' behind the check; the page's session.
    Private Shared Function SetLookups(ByVal Page As Web.UI.Page) As Object
        ' The session is read back from the page, so Page_Load must already have stored it there;
        ' Report and Export both call this helper only after Page_Load.
        Dim S As Object = Field(Page, "SmSession")
        SetField(Page, "FmeaIDFieldName", CommonModule1.GetRealName(S, "FMEA_ID"))
        SetField(Page, "partClass", ClassOf(S, "PARTS_CLASS"))
        SetField(Page, "fmeaFMLibClass", ClassOf(S, "FAILURE_MODE_LOOKUP"))
        SetField(Page, "fmeaFELibClass", ClassOf(S, "FAILURE_EFFECT_LOOKUP"))
        SetField(Page, "fmeaFCLibClass", ClassOf(S, "FAILURE_CAUSE_LOOKUP"))
        Return S
    End Function

    ' FMEA_Report after its Page_Load: the fields it sets behind the check, from the same keys and query.
    Private Shared Function Report(ByVal Query As String, Optional ByVal Form As NameValueCollection = Nothing) As FMEAReport
        ' Form becomes the posted data; when it is Nothing, the page loads with only the query.
        Dim Page As FMEAReport = NewPage(Of FMEAReport)(Query, Form)
        [Call](Page, "Page_Load", Nothing, EventArgs.Empty)
        ' SetLookups returns the page's own session, and every class below is resolved from that
        ' session.
        Dim S As Object = SetLookups(Page)
        SetField(Page, "MasterTable", ClassOf(S, "MASTER_CLASS").TableName)
        SetField(Page, "VehicleClassId", ClassOf(S, "VEHICLE_LOOKUP").ClassId)
        SetField(Page, "FmeaSodClassId", ClassOf(S, "FMEASOD_LOOKUP").ClassId)
        SetField(Page, "DFmeaClassId", ClassOf(S, "DFMEA_CLASS").ClassId)
        SetField(Page, "DFmeaElementClassId", ClassOf(S, "DFMEA_ELEMENT_CLASS").ClassId)
        SetField(Page, "PFmeaElementClassId", ClassOf(S, "PFMEA_ELEMENT_CLASS").ClassId)
        SetField(Page, "FmeaElementSequenceName", CommonModule1.GetRealName(S, "FMEA_ELEMENT_SEQUENCE"))
        ' The FMEA class and object ids are parsed from the query's cid and oid, and fmeaObj is
        ' then retrieved from these two fields, so they must be set first.
        SetField(Page, "FmeaClassId", CShort(Page.Request.QueryString("cid")))
        SetField(Page, "FmeaObjectId", CInt(Page.Request.QueryString("oid")))
        SetField(Page, "fmeaObj", S.ObjectStore.RetrieveObject(Field(Page, "FmeaClassId"), Field(Page, "FmeaObjectId")))
        Return Page
    End Function

    ' A posted element form as FMEA_Report's markup sends it: every field, empty unless given.
    Private Shared Function ElementForm(ByVal ParamArray NamesAndValues() As String) As NameValueCollection
        Dim Form As New NameValueCollection
        ' Every field starts as an empty string, so each key the markup would send is present even
        ' when a test supplies only a few.
        For Each Name As String In {"ClassId", "ObjectId", "ElementPartObjectId", "txtFunction", "lstFailureMode", "lstFailureEffect", "lstSev", "txtClass", "lstFailureCause", "lstOccur", "txtCurrentControls", "txtCurrentControls2", "lstDetec", "txtRPN", "txtRecomAction", "txtResponsibility", "txtTargetComDate", "txtActionsTaken", "lstResultSev", "lstResultOcc", "lstResultDet", "txtResultRPN"}
            Form(Name) = ""
        Next
        ' The arguments are read as name-then-value pairs, so their count must be even; for
        ' example ("lstSev", "5") overwrites the empty default of lstSev with 5.
        For i As Integer = 0 To NamesAndValues.Length - 1 Step 2
            Form(NamesAndValues(i)) = NamesAndValues(i + 1)
        Next
        Return Form
    End Function

    ' A new Design FMEA header of the test's own, so that what a test writes is seen by no other test.
    Private Shared Function NewDesignFmea(Optional ByVal State As Integer = 0) As Integer
        ' FreshDatabase runs first; the header is then inserted with number FMEA-T and the given
        ' STATE, and tests pass 3 for the header they treat as released.
        FreshDatabase()
        Dim Header As Object = SessionUtility.SmSession.ObjectStore.NewObject(211)
        Header.Data.Value("CN_FMEA_NO") = "FMEA-T"
        Header.Data.Value("STATE") = State
        Header.InsertEx()
        Return Header.ObjectId
    End Function

    ' Inserts an element into a new Design FMEA as the page does on a postback of lbnInsert.
    Private Shared Function Insert(ByVal Form As NameValueCollection) As DataRow
        ' Each insert goes into a brand new Design FMEA, so the session table is expected to hold
        ' exactly the one inserted row.
        Dim Page As FMEAReport = Report("cid=211&oid=" & NewDesignFmea(), Form)
        ' The mode, effect and cause lists are built before the click; the inserted row then shows
        ' names, for example Deformation for mode 362.
        [Call](Page, "makeFailureModeList")
        [Call](Page, "makeFailureEffectList")
        [Call](Page, "makeFailureCauseList")
        [Call](Page, "lbnInsert_Click", Nothing, EventArgs.Empty)
        ' The handler's rows are read from the session under dtFMEAElements.
        Dim Rows As DataTable = Page.Session("dtFMEAElements")
        Assert.Equal(1, Rows.Rows.Count)
        Return Rows.Rows(0)
    End Function

    ' The header save of a Design FMEA, as a postback of btnSaveHead runs it.
    Private Shared Sub SaveHead(ByVal Oid As Integer, ByVal Team As String, ByVal CoreTeam As String, ByVal TargetDate As String, ByVal FinishDate As String)
        ' hidCarModel 332 and hidPartNo 402 are posted with the teams and dates, and the test
        ' reads them back as CN_VEHICLE and CN_PART.
        Dim Form As New NameValueCollection From {{"txtFMEANo", "FMEA-T"}, {"hidCarModel", "332"}, {"hidPartNo", "402"}, {"txtResponsibleTeam", Team}, {"txtCoreTeam", CoreTeam}, {"txtProductionTargetDate", TargetDate}, {"txtDateToFinish", FinishDate}}
        Dim Page As FMEAReport = Report("cid=211&oid=" & Oid, Form)
        ' Report sets no alert text, so the message for a missing mandatory field is set here
        ' before the save runs.
        SetField(Page, "AlertMsgAll", "Please enter a value in all mandatory fields.")
        Dim Behavior As Object = SessionUtility.SmSession.ObjectStore.DefaultBehavior.Clone
        Behavior.InvokeScripts = True
        SetField(Page, "Behavior", Behavior)
        ' The handler receives an ImageClickEventArgs at 0,0, the argument type of an image button
        ' click.
        [Call](Page, "btnSaveHead_Click", Nothing, New UI.ImageClickEventArgs(0, 0))
    End Sub

    Private Shared Function Fmea(ByVal Cid As Short, ByVal Oid As Integer) As Object
        Return SessionUtility.SmSession.ObjectStore.RetrieveObject(Cid, Oid)
    End Function

    <Fact>
    Public Sub TheReportShowsTheHeaderAndTheElementsWithTheirRatingsAndRPN()
        Dim Page As FMEAReport = Report("cid=211&oid=701")
        ' AddHeader fills the header controls and AddHeadElements builds the element rows kept in
        ' the session.
        [Call](Page, "AddHeader")
        [Call](Page, "AddHeadElements")
        Assert.Equal("FMEA-0001", Ctl(Page, "lblFMEANo").Text)
        Assert.Equal("Sedan S1", Ctl(Page, "txtCarModel").Value)
        Assert.Equal("P-1001", Ctl(Page, "txtPartNo").Value)
        Assert.Equal("2024-12-20", Ctl(Page, "txtDateToFinish").Value)
        Assert.Equal("2025-03-01", Ctl(Page, "txtProductionTargetDate").Value)
        Assert.Equal("Body Design", Ctl(Page, "txtResponsibleTeam").Value)
        Dim Rows As DataTable = Page.Session("dtFMEAElements")
        ' The repeater must be bound to the very DataTable kept in the session, which Assert.Same
        ' checks by reference.
        Assert.Same(Rows, Ctl(Page, "rptFMEAElements").DataSource)
        Dim Row As DataRow = Rows.Rows(0)
        ' Item holds the part name, and the failure columns hold lookup names rather than ids.
        Assert.Equal({"Front Bumper Bracket", "Hold the bumper", "Crack", "Bumper comes loose", "Sheet too thin"}, {Row("Item"), Row("Function"), Row("FailureMode"), Row("EffectOfFailure"), Row("Cause")})
        ' RPN 84 = Sev 7 × Occ 4 × Det 3.
        Assert.Equal({"7", "4", "3", "84"}, {Row("Sev"), Row("Occur"), Row("Detec"), Row("RPN")})
        ' With no results, each result column holds a single space, not an empty string.
        Assert.Equal({" ", " ", " ", " "}, {Row("ResultSev"), Row("ResultOcc"), Row("ResultDet"), Row("ResultRPN")})
        Assert.Equal(702, Row("ObjectId"))
    End Sub

    <Fact>
    Public Sub InsertingAnElementLinksItUnderTheFmeaWithRPNsOfItsRatings()
        ' Ratings Sev 5, Occ 3, Det 2 and results 5, 2, 1 are posted; every other field keeps
        ' ElementForm's empty default.
        Dim Row As DataRow = Insert(ElementForm("txtFunction", "Hold the lamp", "lstFailureMode", "362", "lstFailureEffect", "371",
                                                "lstSev", "5", "lstFailureCause", "382", "lstOccur", "3", "lstDetec", "2",
                                                "txtTargetComDate", "2024-09-30", "lstResultSev", "5", "lstResultOcc", "2", "lstResultDet", "1"))
        Assert.Equal({"Hold the lamp", "Deformation", "Rattle noise", "Wrong bend radius"}, {Row("Function"), Row("FailureMode"), Row("EffectOfFailure"), Row("Cause")})
        ' RPN 30 = 5 × 3 × 2.
        Assert.Equal({"5", "3", "2", "30"}, {Row("Sev"), Row("Occur"), Row("Detec"), Row("RPN")})
        ' The revised RPN is 10 = 5 × 2 × 1.
        Assert.Equal({"5", "2", "1", "10"}, {Row("ResultSev"), Row("ResultOcc"), Row("ResultDet"), Row("ResultRPN")})
        Dim Element As Object = Fmea(213, Row("ObjectId"))
        ' The description joins the function, mode and cause names with hyphens; the effect is not
        ' part of it.
        Assert.Equal("Hold the lamp-Deformation-Wrong bend radius", Element.Data.Value("TDM_DESCRIPTION"))
        Assert.StartsWith("FMEA-E-", Element.Data.Value("CN_FMEA_NO"))
    End Sub

    <Fact>
    Public Sub AnElementLackingARatingGetsNoRPN()
        ' Det is left empty, so only two of the three ratings are given.
        Dim Row As DataRow = Insert(ElementForm("txtFunction", "Seal the lamp", "lstSev", "6", "lstOccur", "2"))
        ' The missing Det is shown as a single space.
        Assert.Equal({"6", "2", " "}, {Row("Sev"), Row("Occur"), Row("Detec")})
        ' Convert.ToString yields "" whether RPN is an empty string or DBNull, so the check holds
        ' in both cases.
        Assert.Equal("", Convert.ToString(Row("RPN")))
        ' With no result ratings posted, ResultRPN is a single space.
        Assert.Equal(" ", Row("ResultRPN"))
    End Sub

    <Fact>
    Public Sub SavingTheHeaderStoresTheTeamsAndDates()
        Dim Oid As Integer = NewDesignFmea()
        ' Target 2030-05-01 and finish 2030-04-15 both lie after the header's creation, so this
        ' save is accepted.
        SaveHead(Oid, "Lamp Design", "Design, Quality", "2030-05-01", "2030-04-15")
        Dim Header As Object = Fmea(211, Oid)
        Assert.Equal({"Lamp Design", "Design, Quality"}, {Header.Data.Value("CN_RESPONSIBLETEAM"), Header.Data.Value("CN_CORETEAM")})
        Assert.Equal({332, 402}, {Header.Data.Value("CN_VEHICLE"), Header.Data.Value("CN_PART")})
        ' Each date is stored at 11:59 on its day: CN_MP_DATE from the target date and CN_DUE_DATE
        ' from the finish date.
        Assert.Equal({New Date(2030, 5, 1, 11, 59, 0), New Date(2030, 4, 15, 11, 59, 0)}, {Header.Data.Value("CN_MP_DATE"), Header.Data.Value("CN_DUE_DATE")})
    End Sub

    <Fact>
    Public Sub TheHeaderSaveRefusesMissingTeamsAReleasedFmeaAndAFinishDateBeforeItsCreation()
        Dim Oid As Integer = NewDesignFmea()
        ' An empty team, then a core team of a single space, then a finish date in 2001, before
        ' the header was created, are each refused.
        SaveHead(Oid, "", "Design", "2030-05-01", "2030-04-15")
        SaveHead(Oid, "Lamp Design", " ", "2030-05-01", "2030-04-15")
        SaveHead(Oid, "Lamp Design", "Design", "2030-05-01", "2001-04-15")
        ' No refused save wrote, so the team is still DBNull.
        Assert.True(TypeOf Fmea(211, Oid).Data.Value("CN_RESPONSIBLETEAM") Is DBNull)
        ' A header in STATE 3 is refused even with valid input.
        Dim Released As Integer = NewDesignFmea(3)
        SaveHead(Released, "Lamp Design", "Design", "2030-05-01", "2030-04-15")
        Assert.True(TypeOf Fmea(211, Released).Data.Value("CN_RESPONSIBLETEAM") Is DBNull)
    End Sub

    ' An element under the Design FMEA Oid, with no ratings set (the "none" marker).
    Private Shared Function NewElement(ByVal Oid As Integer) As Object
        Dim El As Object = SessionUtility.SmSession.ObjectStore.NewObject(213)
        El.AddAllAttributes()
        ' The array holds attribute names and values in pairs; -2147483647 in SEV, OCC, DET and
        ' RPN is the "none" marker.
        Dim Values() As Object = {"CN_FUNCTION", "Hold the lamp", "CN_FAILURE_MODE", 361, "CN_FAILURE_EFFECT", 372, "CN_FAILURE_CAUSE", 381, "CN_PROC_NEEDS", "SC", "CN_PART", 401,
                                  "CN_CURRENT_CONTROL", "Design review", "CN_CURRENT_CONTROL2", "Durability test", "CN_RECOMMAND_ACTION", "None", "CN_TAKEN_ACTION", "Not yet",
                                  "CN_SEV", -2147483647, "CN_OCC", -2147483647, "CN_DET", -2147483647, "CN_RPN", -2147483647}
        For i As Integer = 0 To Values.Length - 1 Step 2
            El.Data.Value(Values(i)) = Values(i + 1)
        Next
        El.InsertEx()
        ' The element is linked under its header through link class 215.
        Fmea(211, Oid).LinkToChildEx(215, El)
        Return El
    End Function

    ' An element update or delete, as a postback of the FMEA Oid's page runs it.
    Private Shared Sub Post(ByVal Oid As Integer, ByVal Handler As String, ByVal Form As NameValueCollection)
        Dim Page As FMEAReport = Report("cid=211&oid=" & Oid, Form)
        ' The behavior is a plain clone of the store's default, left unchanged.
        SetField(Page, "Behavior", SessionUtility.SmSession.ObjectStore.DefaultBehavior.Clone)
        [Call](Page, Handler, Nothing, EventArgs.Empty)
    End Sub

    <Fact>
    Public Sub AnElementWithNoRatingsIsUpdatedAndDeletedOnItsOwnFmeasPage()
        Dim Oid As Integer = NewDesignFmea()
        Dim El As Object = NewElement(Oid)
        ' ClassId 213 and ObjectId name the element to update; only txtRecomAction carries a new
        ' value.
        Post(Oid, "lbnUpdate_Click", ElementForm("ClassId", "213", "ObjectId", CStr(El.ObjectId), "txtRecomAction", "Add a rib"))
        ' The RPN keeps the "none" marker after the update and is not recomputed from ratings that
        ' are missing.
        Assert.Equal({"Add a rib", -2147483647}, {Fmea(213, El.ObjectId).Data.Value("CN_RECOMMAND_ACTION"), Fmea(213, El.ObjectId).Data.Value("CN_RPN")})
        Post(Oid, "lbnDelete_Click", ElementForm("ClassId", "213", "ObjectId", CStr(El.ObjectId)))
        ' A deleted element is retrieved with no data values, so a count of 0 shows the delete.
        Assert.Equal(0, Fmea(213, El.ObjectId).Data.Count)
    End Sub

    <Fact>
    Public Sub AnotherFmeasElementOrAReleasedFmeasElementIsNeitherUpdatedNorDeleted()
        Dim Released As Integer = NewDesignFmea(3)
        Dim El As Object = NewElement(Released)
        ' Element 702 belongs to the sample FMEA 701, so a page for a different FMEA must leave it
        ' unchanged.
        Post(NewDesignFmea(), "lbnUpdate_Click", ElementForm("ClassId", "213", "ObjectId", "702", "txtRecomAction", "Add a rib"))
        Assert.Equal("Raise sheet thickness to 2.0 mm", Fmea(213, 702).Data.Value("CN_RECOMMAND_ACTION"))
        Post(NewDesignFmea(), "lbnDelete_Click", ElementForm("ClassId", "213", "ObjectId", "702"))
        ' The released FMEA's own element is posted for deletion and must remain.
        Post(Released, "lbnDelete_Click", ElementForm("ClassId", "213", "ObjectId", CStr(El.ObjectId)))
        Assert.NotEqual(0, Fmea(213, El.ObjectId).Data.Count)
        Assert.NotEqual(0, Fmea(213, 702).Data.Count)
    End Sub

    <Fact>
    Public Sub AHeaderWithNoDueDateIsShown()
        Dim Oid As Integer = NewDesignFmea()
        Dim Header As Object = Fmea(211, Oid)
        ' Vehicle 331 and part 401 are set, but no due date, so the header load meets a missing
        ' date.
        Header.Data.Value("CN_VEHICLE") = 331
        Header.Data.Value("CN_PART") = 401
        Header.UpdateEx()
        Dim Page As FMEAReport = Report("cid=211&oid=" & Oid)
        [Call](Page, "AddHeader")
        Assert.Equal("FMEA-T", Ctl(Page, "lblFMEANo").Text)
        ' A missing due date is shown as empty text.
        Assert.Equal("", Ctl(Page, "txtDateToFinish").Value)
    End Sub

    ' FMEAExport after its Page_Load: the fields it sets behind the check, from the same keys and query.
    Private Shared Function Export(ByVal Query As String, Optional ByVal Form As NameValueCollection = Nothing) As FMEAExport
        ' Export sets fewer fields than Report; it needs only the lookups, two class ids and
        ' fmeaObj.
        Dim Page As FMEAExport = NewPage(Of FMEAExport)(Query, Form)
        [Call](Page, "Page_Load", Nothing, EventArgs.Empty)
        Dim S As Object = SetLookups(Page)
        SetField(Page, "VehicleClassId", ClassOf(S, "VEHICLE_LOOKUP").ClassId)
        SetField(Page, "FmeaSodClassId", ClassOf(S, "FMEASOD_LOOKUP").ClassId)
        SetField(Page, "fmeaObj", S.ObjectStore.RetrieveObject(CShort(Page.Request.QueryString("cid")), CInt(Page.Request.QueryString("oid"))))
        Return Page
    End Function

    <Fact>
    Public Sub TheExportSheetShowsTheHeaderAndTheElementRows()
        Dim Page As FMEAExport = Export("cid=211&oid=701")
        [Call](Page, "AddHeader")
        [Call](Page, "AddHeadElements")
        ' The export shows labels, not inputs, and adds the core team and the part name.
        Assert.Equal({"FMEA-0001", "Sedan S1", "Body Design", "Design, Quality, Production", "P-1001", "Front Bumper Bracket"},
                     {Ctl(Page, "lblFMEANo").Text, Ctl(Page, "lblCarModel").Text, Ctl(Page, "lblResponsibleTeam").Text, Ctl(Page, "lblCoreTeam").Text, Ctl(Page, "lblPartNo").Text, Ctl(Page, "lblPartName").Text})
        ' Dates are compared in the current culture's short date format, so the check follows the
        ' machine's culture.
        Assert.Equal({New Date(2024, 12, 20).ToShortDateString(), New Date(2025, 3, 1).ToShortDateString()}, {Ctl(Page, "lblDataToFinish").Text, Ctl(Page, "lblProductionTargetDate").Text})
        Dim Rows As DataTable = Ctl(Page, "rptFMEAElements").DataSource
        Assert.Equal(1, Rows.Rows.Count)
        Dim Row As DataRow = Rows.Rows(0)
        ' Item joins the part name and the function with <br>, unlike the report, which keeps them
        ' in separate columns.
        Assert.Equal({"Front Bumper Bracket<br>Hold the bumper", "Crack", "Bumper comes loose", "Sheet too thin", "Design review", "Durability test"}, {Row("Item"), Row("FailureMode"), Row("EffectOfFailure"), Row("Cause"), Row("CurrentControls"), Row("CurrentControls2")})
        Assert.Equal({"7", "4", "3", "84", " "}, {Row("Sev"), Row("Occur"), Row("Detec"), Row("RPN"), Row("ResultRPN")})
        ' TargetComDate joins the responsibility and the target completion date with <br>.
        Assert.Equal("Body Design<br>2024-06-30", Row("TargetComDate"))
    End Sub

    <Fact>
    Public Sub TheExcelButtonKeepsThePostedSheetForTheExcelPage()
        Dim Page As FMEAExport = Export("cid=211&oid=701", New NameValueCollection From {{"content", "<table><tr><td>FMEA-0001</td></tr></table>"}})
        [Call](Page, "btnExcel_Click", Nothing, New UI.ImageClickEventArgs(0, 0))
        ' The posted content is kept in the session under DFMEA_Excel exactly as sent.
        Assert.Equal("<table><tr><td>FMEA-0001</td></tr></table>", Page.Session("DFMEA_Excel"))
        Assert.True(Page.ClientScript.IsStartupScriptRegistered(GetType(FMEAExport), "SmScript"))
    End Sub

    ' FMEAChart after its Page_Load: the fields and the empty table it sets behind the check, then the
    ' table and the chart as it fills them.
    Private Shared Function Chart(ByVal Query As String) As FMEAChart
        Dim Page As FMEAChart = NewPage(Of FMEAChart)(Query)
        [Call](Page, "Page_Load", Nothing, EventArgs.Empty)
        Dim S As Object = Field(Page, "SmSession")
        ' The cid chooses the element class: matching the Design FMEA class id gives the design
        ' element class, and any other id gives the process one.
        Dim Cid As Short = CShort(Page.Request.QueryString("cid"))
        SetField(Page, "DFmeaClassId", ClassOf(S, "DFMEA_CLASS").ClassId)
        SetField(Page, "PFmeaClassId", ClassOf(S, "PFMEA_CLASS").ClassId)
        SetField(Page, "PartClass", ClassOf(S, "PARTS_CLASS"))
        SetField(Page, "FmeaSodClassId", ClassOf(S, "FMEASOD_LOOKUP").ClassId)
        SetField(Page, "FmeaClassId", Cid)
        SetField(Page, "FmeaObjectId", CInt(Page.Request.QueryString("oid")))
        SetField(Page, "FmeaObj", S.ObjectStore.RetrieveObject(Cid, CInt(Page.Request.QueryString("oid"))))
        SetField(Page, "FmeaElementClass", ClassOf(S, If(Cid = Field(Page, "DFmeaClassId"), "DFMEA_ELEMENT_CLASS", "PFMEA_ELEMENT_CLASS")))
        ' The seven string columns must exist before FindFmeaElement runs, since the test reads
        ' the rows in this same column order.
        Dim Table As New DataTable("tblFMEAElements")
        For Each Column As String In {"Label", "PartName", "Sev", "Occur", "Detec", "RPN", "Description"}
            Table.Columns.Add(Column, GetType(String))
        Next
        SetField(Page, "dtFMEAElements", Table)
        ' FindFmeaElement fills the table starting from FmeaObj, and putDataChart then writes the
        ' chart XML into the session.
        [Call](Page, "FindFmeaElement", Field(Page, "FmeaObj"))
        [Call](Page, "putDataChart")
        Return Page
    End Function

    ' The chart's sets, by series name: the values in category order.
    Private Shared Function ChartSets(ByVal Page As FMEAChart) As Dictionary(Of String, String())
        Dim Graph As XElement = XElement.Parse(Page.Session("FMEAChartXmlData"))
        ' Series names are trimmed before they become keys, and ToDictionary throws if two series
        ' share a name.
        Return Graph.Elements("dataset").ToDictionary(Function(D) D.Attribute("seriesname").Value.Trim(), Function(D) D.Elements("set").Select(Function(V) V.Attribute("value").Value).ToArray())
    End Function

    <Fact>
    Public Sub TheChartShowsEachElementsSevTimesOccSevTimesDetAndRPN()
        Dim Page As FMEAChart = Chart("cid=211&oid=701")
        Dim Row As DataRow = CType(Field(Page, "dtFMEAElements"), DataTable).Rows.Cast(Of DataRow).Single()
        ' The first element gets the label A, which is also the chart's only category.
        Assert.Equal({"A", "Front Bumper Bracket", "7", "4", "3", "84", "Hold the bumper-Crack-Sheet too thin"}, Row.ItemArray)
        Dim Graph As XElement = XElement.Parse(Page.Session("FMEAChartXmlData"))
        Assert.Equal("Front Bumper Bracket Design FMEA Analysis Chart", Graph.Attribute("caption").Value)
        Assert.Equal({"A"}, Graph.Element("categories").Elements("category").Select(Function(C) C.Attribute("name").Value.Trim()))
        Dim Sets As Dictionary(Of String, String()) = ChartSets(Page)
        ' Sev × Occ = 7 × 4 = 28, and Sev × Det = 7 × 3 = 21 on the next line.
        Assert.Equal({"28"}, Sets("Sev X Occur"))
        Assert.Equal({"21"}, Sets("Sev X Detec"))
        Assert.Equal({"84"}, Sets("R.P.N"))
    End Sub

    <Fact>
    Public Sub AnElementWithResultsIsChartedByItsRevisedRatings()
        Dim Page As FMEAChart = Chart("cid=212&oid=711")
        Dim Row As DataRow = CType(Field(Page, "dtFMEAElements"), DataTable).Rows.Cast(Of DataRow).Single()
        ' Take(6) leaves out the Description column; the row shows the revised 6, 2, 3 and 36
        ' rather than the original ratings.
        Assert.Equal({"A", "Front Bumper Bracket", "6", "2", "3", "36"}, Row.ItemArray.Take(6))
        Dim Sets As Dictionary(Of String, String()) = ChartSets(Page)
        ' 12 = 6 × 2, 18 = 6 × 3, and 36 = 6 × 2 × 3, all from the revised ratings.
        Assert.Equal({"12"}, Sets("Sev X Occur"))
        Assert.Equal({"18"}, Sets("Sev X Detec"))
        Assert.Equal({"36"}, Sets("R.P.N"))
    End Sub

End Class
