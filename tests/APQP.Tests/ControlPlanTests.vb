Imports SmarTeam.Std.Foundation

' ControlPlan.aspx: the control plan header, its items and elements of the sample plan 201/601.
Public Class ControlPlanTests

    <Fact>
    Public Sub TheLicenceCheckRefusesAndThePageShowsIt()
        ' The query string picks the sample header, class 201 with object 601. The licence call is
        ' asserted to answer "1008" first, and with that answer the test expects the SmScript
        ' block registered and lblList left empty.
        Dim Page As ControlPlan = NewPage(Of ControlPlan)("cid=201&oid=601")
        Assert.Equal("1008", LicenseModule.IsItOK2(SessionUtility.SmSession, "admin"))
        [Call](Page, "Page_Load", Nothing, EventArgs.Empty)
        Assert.True(Page.ClientScript.IsClientScriptBlockRegistered(GetType(ControlPlan), "SmScript"))
        Assert.Equal("", Ctl(Page, "lblList").Text)
    End Sub

    <Fact>
    Public Sub BehindTheCheckTheHeaderAndItsItemsAndElementsAreShown()
        Dim Page As ControlPlan = NewPage(Of ControlPlan)("cid=201&oid=601")
        [Call](Page, "Page_Load", Nothing, EventArgs.Empty)
        ' AddHeader and AddItems are called by name after Page_Load; the list keys an item's row
        ' as TR_<item> and an element's as TR_<item>-<element>, so TR_602-603 is a row nested
        ' under item 602.
        [Call](Page, "AddHeader")
        [Call](Page, "AddItems")
        Assert.Contains("<tr id='TR_602'", Ctl(Page, "lblList").Text)
        Assert.Contains("Blanking", Ctl(Page, "lblList").Text)
        Assert.Contains("<tr id='TR_602-603'", Ctl(Page, "lblList").Text)
        Assert.Contains("X-bar R chart", Ctl(Page, "lblList").Text)
    End Sub

End Class
