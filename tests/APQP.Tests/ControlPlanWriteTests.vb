Imports System.Collections.Specialized
Imports System.Text.RegularExpressions
Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic

' ControlPlan.aspx's writing jobs, each on a control plan of its own: items and elements inserted,
' updated and deleted, the header saved, and nothing changed on a Released object.
Public Class ControlPlanWriteTests

    ''' <summary>
    ''' The STATE value these tests treat as Released; the last test gives it to header, item and
    ''' element alike.
    ''' </summary>
    Private Const Released As Integer = 3

    ' A control plan object (header 201, item 202, element 203) with the attribute values given in
    ' pairs, linked under Parent when there is one.
    Private Shared Function NewPlanObject(ByVal ClassId As Short, ByVal Parent As ISmObject, ByVal ParamArray Values() As Object) As ISmObject
        FreshDatabase()
        Dim Obj As ISmObject = SessionUtility.SmSession.ObjectStore.NewObject(ClassId)
        Obj.AddAllAttributes()
        ' Values is read two at a time, a name at the even index and its value after it, e.g.
        ' "CN_NO", "10"; the values must come in pairs or Values(i + 1) runs past the end.
        For i As Integer = 0 To Values.Length - 1 Step 2
            Obj.Data.Value(CStr(Values(i))) = Values(i + 1)
        Next
        Obj.InsertEx()
        ' The object is inserted before any link; a header is passed with Parent Nothing, so it is
        ' stored unlinked.
        If Parent IsNot Nothing Then Parent.LinkToChildEx(204, Obj)
        Return Obj
    End Function

    Private Shared Function Item(ByVal Header As ISmObject, ByVal State As Integer) As ISmObject
        ' Blanking and Press 200 t are the values the update, other-plan and Released tests later
        ' expect to find still stored or shown; State is 0 or Released.
        Return NewPlanObject(202, Header, "CN_NO", "10", "CN_PROCESS_FLOW", 311, "CN_NAME", "Blanking", "CN_FACILITIES", "Press 200 t", "STATE", State)
    End Function

    Private Shared Function Element(ByVal Item As ISmObject, ByVal State As Integer) As ISmObject
        ' The specification 2.00 mm is what the other-plan and Released tests expect to survive
        ' the page's element actions.
        Return NewPlanObject(203, Item, "CN_NO", 1, "CN_CHARACTERISTICS", -1, "CN_SPECIFICATION", "2.00 mm", "CN_RESPONSIBLE", -1, "STATE", State)
    End Function

    ' The page for the header in a request with the form fields given, loaded.
    Private Shared Function Loaded(ByVal Header As ISmObject, ByVal Form As NameValueCollection) As ControlPlan
        ' The header's id goes in the query string and Form supplies the posted fields, so every
        ' action in these tests works on that header's plan.
        Dim Page As ControlPlan = NewPage(Of ControlPlan)("cid=201&oid=" & Header.ObjectId, Form)
        [Call](Page, "Page_Load", Nothing, EventArgs.Empty)
        Return Page
    End Function

    Private Shared Function Stored(ByVal Obj As ISmObject, ByVal Attr As String) As Object
        ' The value is read from the object as retrieved from the store after the page ran, not
        ' from Obj, so the asserts see what was written.
        Return SessionUtility.SmSession.ObjectStore.RetrieveObject(Obj.ClassId, Obj.ObjectId).Data.Value(Attr)
    End Function

    Private Shared Function HeadForm(ByVal CoreTeam As String) As NameValueCollection
        ' txtCusQualityAppr is empty while the save test starts from a stored customer quality
        ' approval, and that test expects the field to show empty afterwards.
        Return New NameValueCollection From {{"lstStage", "303"}, {"hidCarModel", "332"}, {"lstSupplierCode", "352"}, {"hidPartNo", "402"},
            {"txtCoreTeam", CoreTeam}, {"txtCusEngAppr", "2024-05-02"}, {"txtCusQualityAppr", ""}, {"txtOtherAppr", "2024-06-01"}}
    End Function

    Private Shared Function ItemForm(ByVal Obj As ISmObject) As NameValueCollection
        ' txtFacilities is posted empty; the update test still expects Press 200 t in the row, as
        ' its name says an empty field keeps the old value.
        Return New NameValueCollection From {{"ClassId", "202"}, {"ObjectId", CStr(Obj.ObjectId)}, {"txtProcessNo", "30"}, {"lstProcessFlow", "313"}, {"txtProcessName", "Painting"}, {"txtFacilities", ""}}
    End Function

    ' An element's fields; Key is ObjectId (the element) or ParentId (the item of a new one).
    Private Shared Function ElementForm(ByVal Key As String, ByVal Id As Object) As NameValueCollection
        ' The asserts expect the element row to show Product after the element number and QA
        ' before the reaction plan.
        Return New NameValueCollection From {{"ClassId", "203"}, {Key, CStr(Id)}, {"txtElementNo", "2"}, {"lstCharateristics", "-1"},
            {"txtSpecial", "CC"}, {"txtSpecification", "6 mm weld"}, {"txtEvaluation", "Visual"}, {"txtFrequency", "Each part"},
            {"txtControlMethod", "Check sheet"}, {"lstResponsible", "1"}, {"txtReactionPlan", "Rework"}, {"txtRemarks", "None"}}
    End Function

    <Fact>
    Public Sub AnItemAndAnElementUnderItAreInsertedAndShown()
        Dim Header As ISmObject = NewPlanObject(201, Nothing, "TDM_DESCRIPTION", "Insert test")
        ' No ClassId or ObjectId is posted, so lbnInsert_Click makes a new item; its row has
        ' rowspan 1 because it has no element yet.
        Dim Page As ControlPlan = Loaded(Header, New NameValueCollection From {{"txtProcessNo", "20"}, {"lstProcessFlow", "312"}, {"txtProcessName", "Welding"}, {"txtFacilities", "Robot W-3"}})
        [Call](Page, "lbnInsert_Click", Nothing, EventArgs.Empty)
        Dim Rows As String = Ctl(Page, "lblList").Text
        Assert.Contains("<NOBR>20</NOBR></td>" & vbCrLf & "<td class='off' rowspan='1'><NOBR>Inspection</NOBR></td>" & vbCrLf & "<td class='off' rowspan='1'><NOBR>Welding</NOBR></td>" & vbCrLf & "<td class='off' rowspan='1'><NOBR>Robot W-3</NOBR>", Rows)
        ' The item's add button gives the element form its ParentId.
        Dim ItemId As String = Regex.Match(Rows, "fnAddElement\((\d+)\)").Groups(1).Value

        ' The second request posts the element form with ParentId set to the new item's id, taken
        ' from the fnAddElement(<id>) call in the first page's list.
        Page = Loaded(Header, ElementForm("ParentId", ItemId))
        [Call](Page, "lbnInsertElement_Click", Nothing, EventArgs.Empty)
        Rows = Ctl(Page, "lblList").Text
        ' A row id starting TR_<item>- shows the new element nested under that item.
        Assert.Contains("<tr id='TR_" & ItemId & "-", Rows)
        Assert.Contains("<NOBR>2</NOBR></td>" & vbCrLf & "<td class='off'><NOBR>Product</NOBR></td>" & vbCrLf & "<td class='off'><NOBR>CC</NOBR></td>" & vbCrLf & "<td class='off'><NOBR>6 mm weld</NOBR>", Rows)
        Assert.Contains("<NOBR>QA</NOBR></td>" & vbCrLf & "<td class='off'><NOBR>Rework</NOBR>", Rows)
    End Sub

    <Fact>
    Public Sub AnItemAndAnElementAreUpdatedAndAnEmptyFieldKeepsTheOldValue()
        Dim Header As ISmObject = NewPlanObject(201, Nothing, "TDM_DESCRIPTION", "Update test")
        Dim It As ISmObject = Item(Header, 0)
        Dim El As ISmObject = Element(It, 0)
        Dim Page As ControlPlan = Loaded(Header, ItemForm(It))
        [Call](Page, "lbnUpdate_Click", Nothing, EventArgs.Empty)
        ' Rowspan is the item's elements plus one: no element gave 1 in the insert test, one
        ' element gives 2 here. Flow 313 is expected to show as Transport, and the empty
        ' facilities field leaves Press 200 t.
        Assert.Contains("<NOBR>30</NOBR></td>" & vbCrLf & "<td class='off' rowspan='2'><NOBR>Transport</NOBR></td>" & vbCrLf & "<td class='off' rowspan='2'><NOBR>Painting</NOBR></td>" & vbCrLf & "<td class='off' rowspan='2'><NOBR>Press 200 t</NOBR>", Ctl(Page, "lblList").Text)
        Page = Loaded(Header, ElementForm("ObjectId", El.ObjectId))
        [Call](Page, "lbnUpdateElement_Click", Nothing, EventArgs.Empty)
        Assert.Contains("<tr id='TR_" & It.ObjectId & "-" & El.ObjectId & "'", Ctl(Page, "lblList").Text)
        Assert.Contains("<NOBR>2</NOBR></td>" & vbCrLf & "<td class='off'><NOBR>Product</NOBR></td>" & vbCrLf & "<td class='off'><NOBR>CC</NOBR></td>" & vbCrLf & "<td class='off'><NOBR>6 mm weld</NOBR>", Ctl(Page, "lblList").Text)
    End Sub

    <Fact>
    Public Sub TheListedItemsAndElementsAreDeleted()
        Dim Header As ISmObject = NewPlanObject(201, Nothing, "TDM_DESCRIPTION", "Delete test")
        Dim It As ISmObject = Item(Header, 0)
        Dim El As ISmObject = Element(It, 0)
        ' ClassId and ObjectId are comma lists paired by position, 203 with El and 202 with It,
        ' the element listed before its item.
        Dim Page As ControlPlan = Loaded(Header, New NameValueCollection From {{"ClassId", "203,202"}, {"ObjectId", El.ObjectId & "," & It.ObjectId}})
        [Call](Page, "lbnDelete_Click", Nothing, EventArgs.Empty)
        Assert.Equal("", Ctl(Page, "lblList").Text)
        ' An object the store returns with no attribute data is taken as deleted.
        Assert.Equal(0, SessionUtility.SmSession.ObjectStore.RetrieveObject(202, It.ObjectId).Data.Count)
        Assert.Equal(0, SessionUtility.SmSession.ObjectStore.RetrieveObject(203, El.ObjectId).Data.Count)
    End Sub

    <Fact>
    Public Sub AnotherPlansItemsAndElementsAreNeitherChangedNorDeleted()
        Dim Header As ISmObject = NewPlanObject(201, Nothing, "TDM_DESCRIPTION", "Own plan")
        Dim Other As ISmObject = NewPlanObject(201, Nothing, "TDM_DESCRIPTION", "Other plan")
        Dim It As ISmObject = Item(Other, 0)
        Dim El As ISmObject = Element(It, 0)
        ' It and El hang under Other, while each of the four actions (update item, update element,
        ' insert element under It, delete both) is posted on Header's page.
        [Call](Loaded(Header, ItemForm(It)), "lbnUpdate_Click", Nothing, EventArgs.Empty)
        [Call](Loaded(Header, ElementForm("ObjectId", El.ObjectId)), "lbnUpdateElement_Click", Nothing, EventArgs.Empty)
        [Call](Loaded(Header, ElementForm("ParentId", It.ObjectId)), "lbnInsertElement_Click", Nothing, EventArgs.Empty)
        [Call](Loaded(Header, New NameValueCollection From {{"ClassId", "203,202"}, {"ObjectId", El.ObjectId & "," & It.ObjectId}}), "lbnDelete_Click", Nothing, EventArgs.Empty)
        Assert.Equal({"Blanking", "2.00 mm"}, {Stored(It, "CN_NAME"), Stored(El, "CN_SPECIFICATION")})
        ' It still having one child shows that the insert added nothing and the delete left El in
        ' place.
        Assert.Equal(1, It.RetrieveChildren(Nothing).Count)
    End Sub

    <Fact>
    Public Sub TheHeaderIsSavedAndShown()
        Dim Header As ISmObject = NewPlanObject(201, Nothing, "TDM_DESCRIPTION", "Save test", "CN_CUSTOMER_QUALITY_APPROVAL", New Date(2024, 3, 20))
        ' The core team is posted with spaces around it, and the test expects it trimmed when
        ' shown.
        [Call](Loaded(Header, HeadForm(" Quality, Paint ")), "btnSaveHead_Click", Nothing, Nothing)
        ' The page is loaded again with no form, so AddHeader shows what the save stored.
        Dim Page As ControlPlan = Loaded(Header, Nothing)
        [Call](Page, "AddHeader")
        ' The posted ids are expected to come back as text: stage 303 as Production, car model 332
        ' as SUV U2, supplier 352 as SUP-02 Beta Molding and part 402 as P-1002.
        Assert.Equal("Production", Ctl(Page, "lstStage").SelectedItem.Text)
        Assert.Equal("SUV U2", Ctl(Page, "txtCarModel").Value)
        Assert.Equal("SUP-02 Beta Molding", Ctl(Page, "lstSupplierCode").SelectedItem.Text)
        Assert.Equal("P-1002", Ctl(Page, "txtPartNo").Value)
        Assert.Equal("Quality, Paint", Ctl(Page, "txtCoreTeam").Value)
        Assert.Equal("2024-05-02", Ctl(Page, "txtCusEngAppr").Value)
        Assert.Equal("", Ctl(Page, "txtCusQualityAppr").Value)
        Assert.Equal("2024-06-01", Ctl(Page, "txtOtherAppr").Value)
    End Sub

    <Fact>
    Public Sub AReleasedHeaderItemOrElementIsNotChanged()
        ' Header, item and element are all stored as Released; each save or update below posts new
        ' values, and the stored ones are expected unchanged.
        Dim Header As ISmObject = NewPlanObject(201, Nothing, "CN_ID", "CP-900001", "TDM_DESCRIPTION", "Released test", "CN_CORE_TEAM", "Quality", "STATE", Released)
        Dim It As ISmObject = Item(Header, Released)
        Dim El As ISmObject = Element(It, Released)
        [Call](Loaded(Header, HeadForm("Paint")), "btnSaveHead_Click", Nothing, Nothing)
        Assert.Equal("Quality", Stored(Header, "CN_CORE_TEAM"))
        [Call](Loaded(Header, ItemForm(It)), "lbnUpdate_Click", Nothing, EventArgs.Empty)
        Assert.Equal("Blanking", Stored(It, "CN_NAME"))
        [Call](Loaded(Header, ElementForm("ObjectId", El.ObjectId)), "lbnUpdateElement_Click", Nothing, EventArgs.Empty)
        Assert.Equal("2.00 mm", Stored(El, "CN_SPECIFICATION"))
    End Sub

End Class
