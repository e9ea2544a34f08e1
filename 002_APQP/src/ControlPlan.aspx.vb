Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports System.Text

''' <summary>
''' Serves a web page that edits one control plan object, chosen by the "cid" and "oid" query string
''' values, together with its child items and each item's child elements. Page_Load resolves class
''' metadata, loads the plan object and checks the license result. On the first request it fills the
''' header controls (AddHeader) and builds the item/element table as raw HTML (AddItems). Postback
''' handlers read values straight from Request.Form fields posted by the page's client script, use
''' IsInPlan to confirm the target belongs to this plan, write through the object store, and call
''' AddItems again to re-render. The shared fields SimpleQuery, sqlStr and recCnt are scratch state
''' that each query method overwrites.
''' </summary>
Public Class ControlPlan
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Taken from SessionUtility in Page_Load, and read again before the license check; every
    ''' object store, metadata and query call in the page goes through it.
    ''' </summary>
    Private SmSession As SmSession
    ''' <summary>
    ''' The plan header object loaded from cid/oid. AddItems, IsInPlan and fnCheckExistElementNo
    ''' start from it, and btnSaveHead_Click writes to it directly.
    ''' </summary>
    Private ControlPlanObj As ISmObject
    Private MyNlsUtility As NlsUtility
    ''' <summary>
    ''' Options for the update handlers and the header save: a clone of the default behavior that
    ''' answers yes to all confirmations and runs scripts. Page_Load assigns it last, and only when
    ''' the license check passes; the insert and delete handlers declare their own local Behavior
    ''' instead.
    ''' </summary>
    Private Behavior As ISmBehavior

    ''' <summary>
    ''' Stays Nothing; AddItems passes it to RetrieveChildren, so children are fetched without a
    ''' query definition.
    ''' </summary>
    Private QueryDef As ISmQueryDefinition
    ''' <summary>
    ''' Scratch query object shared with sqlStr and recCnt: AddHeader, the list builders and
    ''' fnCheckExistElementNo each replace it, then clear its result when done.
    ''' </summary>
    Private SimpleQuery As ISmSimpleQuery
    Private sqlStr As String
    Private recCnt As Integer

    ''' <summary>
    ''' Class handles resolved by logical name through GetRealName on every request, so a page
    ''' instance never keeps metadata from an earlier request.
    ''' </summary>
    Private CotrolPlanClass As ISmClass
    Private CotrolPlanHeaderClass As ISmClass
    Private CotrolPlanItemClass As ISmClass
    Private CotrolPlanElementClass As ISmClass
    Private ControlPlanTreeClass As ISmClass
    Private partClass As ISmClass
    Private ProcessFlowClass As ISmClass
    Private eBomClass As ISmClass

    Private StageClass As ISmClass
    Private PartNameClass As ISmClass
    ''' <summary>
    ''' Only the class ids are kept for vehicles and suppliers: vehicles are fetched by id in
    ''' AddHeader, and suppliers are filtered by CLASS_ID in its query.
    ''' </summary>
    Private VehicleClassId As Short
    Private SupplierClassId As Short

    ''' <summary>
    ''' Table names go straight into SQL text, so they must be the configured physical names
    ''' returned by the metadata.
    ''' </summary>
    Private MasterTableName As String
    Private ProcessFlowTable As String
    Private SupplierTable As String
    ''' <summary>
    ''' Configured sequence name that CreateSequence uses to number new elements in
    ''' lbnInsertElement_Click.
    ''' </summary>
    Private ControlPlanSequenceName As String

    ''' <summary>
    ''' Protected, so the .aspx markup, which derives from this class, can read the ids of the plan
    ''' being edited.
    ''' </summary>
    Protected ControlClassId As Short
    Protected ControlObjectId As Integer

    ''' <summary>
    ''' Parallel arrays where index j of the id array pairs with index j of the name array; they are
    ''' Protected so the page markup can read them.
    ''' </summary>
    Protected PartNameObjectId() As String
    Protected PartNameStdName() As String
    Protected ProcessFlowObjectId() As String
    Protected ProcessFlowName() As String

    'Alert message
    Protected AlertMsgNumberOnly As String
    Protected AlertMsg1 As String
    Protected AlertMsg2, AlertMsg3 As String
    Protected AlertMsg4 As String
    Protected AlertMsg9 As String
    Protected AlertMsg11 As String
    Protected AlertMsg12 As String
    Protected AlertMsg13 As String
    Protected AlertMsg14 As String


    ''' <summary>
    ''' Declared for the markup; none of the code here fills it.
    ''' </summary>
    Protected dtItems As DataTable

    ''' <summary>
    ''' Receives the complete item/element table HTML from AddItems; Label text is emitted
    ''' unencoded, which is why AddItems encodes each data value itself.
    ''' </summary>
    Protected WithEvents lblList As System.Web.UI.WebControls.Label
    Protected WithEvents lbnUpdateElement As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lbnInsertElement As System.Web.UI.WebControls.LinkButton
    Protected WithEvents txtCoreTeam As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtPartName As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents lstSupplierCode As System.Web.UI.WebControls.DropDownList
    Protected WithEvents txtCusQualityAppr As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtOtherAppr As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtCarModel As System.Web.UI.HtmlControls.HtmlInputText

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
    End Sub
    Protected WithEvents lblPageSubject As System.Web.UI.WebControls.Label
    Protected WithEvents lblPageNav As System.Web.UI.WebControls.Label
    Protected WithEvents btnSaveHead As System.Web.UI.WebControls.ImageButton
    Protected WithEvents lbnUpdate As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lbnInsert As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lbnDelete As System.Web.UI.WebControls.LinkButton
    Protected WithEvents txtPartNo As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtCusEngAppr As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents lstStage As System.Web.UI.WebControls.DropDownList
    Protected WithEvents rptControlPlan As System.Web.UI.WebControls.Repeater

    ''' <summary>
    ''' Runs before Load and only wires designer-generated initialisation, which is empty here.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' No-cache headers stop the browser from showing a stored copy of the plan after an
        ' insert, update or delete.
        Response.AppendHeader("Cache-Control", "no-cache")
        Response.AppendHeader("Expires", "-1")
        Response.AppendHeader("Pragma", "no-cache")

        SmSession = SessionUtility.SmSession
        ' Each logical key such as "CP_CLASS" is mapped by GetRealName to the configured class
        ' name, and that name is then looked up in the session metadata.
        CotrolPlanClass = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "CP_CLASS"))
        CotrolPlanHeaderClass = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "CP_HEADER_CLASS"))
        CotrolPlanItemClass = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "CP_ITEM_CLASS"))
        CotrolPlanElementClass = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "CP_ELEMENT_CLASS"))
        ControlPlanTreeClass = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "CP_TREE_CLASS"))

        eBomClass = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PRODUCT_CLASS"))
        partClass = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PARTS_CLASS"))
        StageClass = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "STAGE_LOOKUP"))
        ProcessFlowClass = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PROCESSFLOW_LOOKUP"))
        PartNameClass = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PARTNAME_LOOKUP"))
        VehicleClassId = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "VEHICLE_LOOKUP")).ClassId
        SupplierClassId = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "SUPPLIER_LOOKUP")).ClassId

        ' Supplier rows are read from this master table later, filtered by SupplierClassId, rather
        ' than from SupplierTable.
        MasterTableName = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "MASTER_CLASS")).TableName
        ProcessFlowTable = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PROCESSFLOW_LOOKUP")).TableName
        SupplierTable = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "SUPPLIER_LOOKUP")).TableName
        ControlPlanSequenceName = GetRealName(SmSession, "CP_SEQUENCE")

        ' A missing parameter becomes 0 through CShort/CInt and reaches the 400 branch;
        ' non-numeric text throws here instead.
        ControlClassId = CShort(Request.QueryString("cid"))
        ControlObjectId = CInt(Request.QueryString("oid"))

        ' Response.End stops the request at this point, so no code below runs without both ids.
        If ControlClassId = 0 Or ControlObjectId = 0 Then
            Response.StatusCode = 400
            Response.End()
        End If

        ' Optional "nb" text is placed in front of the page title as a breadcrumb. For example, nb
        ' "Project" gives "Project>Control Plan", with the prefix HTML-encoded.
        Dim Lim As String = Request.QueryString("nb")

        ' Each translated message takes a key plus the English text given as the third argument.
        lblPageSubject.Text = APQPGetTranslatedMessage(MyNlsUtility, "PAGECONTROLPLAN.PAGESUBJECT", "Control Plan")
        lblPageNav.Text = APQPGetTranslatedMessage(MyNlsUtility, "PAGECONTROLPLAN.PAGESUBJECT", "Control Plan")
        If Lim <> "" Then lblPageNav.Text = Server.HtmlEncode(Lim) & ">" & lblPageNav.Text

        ' Alert texts are Protected fields so the markup's client-side validation can show them.
        AlertMsgNumberOnly = APQPGetTranslatedMessage(MyNlsUtility, "COMMON.AlertMsgNumberOnly", "Only number input is possible.")
        AlertMsg2 = APQPGetTranslatedMessage(MyNlsUtility, "PAGECONTROLPLAN.ALERTMSG2", "You must enter a value in the Process Number.")
        AlertMsg3 = APQPGetTranslatedMessage(MyNlsUtility, "PAGECONTROLPLAN.ALERTMSG3", "You must enter a value in the Process Name.")
        AlertMsg9 = APQPGetTranslatedMessage(MyNlsUtility, "PAGECONTROLPLAN.ALERTMSG9", "You must enter a value in the No.")
        AlertMsg11 = APQPGetTranslatedMessage(MyNlsUtility, "PAGECONTROLPLAN.ALERTMSG11", "You must select a value in the Part Number.")
        AlertMsg12 = APQPGetTranslatedMessage(MyNlsUtility, "PAGECONTROLPLAN.ALERTMSG12", "You must select a value in the Car Model.")
        AlertMsg13 = APQPGetTranslatedMessage(MyNlsUtility, "PAGECONTROLPLAN.ALERTMSG13", "You must enter a value in the Core Team.")
        AlertMsg14 = APQPGetTranslatedMessage(MyNlsUtility, "PAGECONTROLPLAN.ALERTMSG14", "You must select a value in the Supplier Code.")

        ' Builds a startup script that sets the header and grid label captions on the client, and
        ' only does so when lblGridHead2 exists. The \n and \' sequences pass through VB unchanged
        ' and are read by JavaScript as a line break and an escaped quote inside the single-quoted
        ' literal.
        Dim sb As StringBuilder = New StringBuilder()
        sb = sb.Append("<script language='javascript'>")
        sb = sb.Append(vbCr)
        sb = sb.Append("if (getRef('lblGridHead2')) {")
        sb = sb.Append(vbCr)
        sb = sb.Append("getRef('lblHead1').innerText='" & APQPGetTranslatedMessage(MyNlsUtility, "PAGECONTROLPLAN.LBLHEAD1", "Stage") & "';")
        sb = sb.Append(vbCr)
        sb = sb.Append("getRef('lblHead2').innerText='" & APQPGetTranslatedMessage(MyNlsUtility, "PAGECONTROLPLAN.LBLHEAD2", "Car Model*") & "';")
        sb = sb.Append(vbCr)
        sb = sb.Append("getRef('lblHead3').innerText='" & APQPGetTranslatedMessage(MyNlsUtility, "PAGECONTROLPLAN.LBLHEAD3", "Customer Engineering\nApproval/Date(If Req\'D)") & "';")
        sb = sb.Append(vbCr)
        sb = sb.Append("getRef('lblHead4').innerText='" & APQPGetTranslatedMessage(MyNlsUtility, "PAGECONTROLPLAN.LBLHEAD4", "Part No.*") & "';")
        sb = sb.Append(vbCr)
        sb = sb.Append("getRef('lblHead5').innerText='" & APQPGetTranslatedMessage(MyNlsUtility, "PAGECONTROLPLAN.LBLHEAD5", "Core Team*") & "';")
        sb = sb.Append(vbCr)
        sb = sb.Append("getRef('lblHead6').innerText='" & APQPGetTranslatedMessage(MyNlsUtility, "PAGECONTROLPLAN.LBLHEAD6", "Customer Quality\nApproval/Date(If Req\'D)") & "';")
        sb = sb.Append(vbCr)
        sb = sb.Append("getRef('lblHead7').innerText='" & APQPGetTranslatedMessage(MyNlsUtility, "PAGECONTROLPLAN.LBLHEAD7", "Part Name") & "';")
        sb = sb.Append(vbCr)
        sb = sb.Append("getRef('lblHead8').innerText='" & APQPGetTranslatedMessage(MyNlsUtility, "PAGECONTROLPLAN.LBLHEAD8", "Suplier Code*") & "';")
        sb = sb.Append(vbCr)
        sb = sb.Append("getRef('lblHead9').innerText='" & APQPGetTranslatedMessage(MyNlsUtility, "PAGECONTROLPLAN.LBLHEAD9", "Other\nApproval/Date(If Req\'D)") & "';")
        sb = sb.Append(vbCr)

        sb = sb.Append("getRef('lblGridHead1').innerText='" & APQPGetTranslatedMessage(MyNlsUtility, "PAGECONTROLPLAN.LBLGRIDHEAD1", "Part/\nProcess\nNumber*") & "';")
        sb = sb.Append(vbCr)
        sb = sb.Append("getRef('lblGridHead2').innerText='" & APQPGetTranslatedMessage(MyNlsUtility, "PAGECONTROLPLAN.LBLGRIDHEAD2", "Process\nFlow") & "';")
        sb = sb.Append(vbCr)
        sb = sb.Append("getRef('lblGridHead3').innerText='" & APQPGetTranslatedMessage(MyNlsUtility, "PAGECONTROLPLAN.LBLGRIDHEAD3", "Process Name/\nOperation\nDescription*") & "';")
        sb = sb.Append(vbCr)
        sb = sb.Append("getRef('lblGridHead4').innerText='" & APQPGetTranslatedMessage(MyNlsUtility, "PAGECONTROLPLAN.LBLGRIDHEAD4", "Machine,Device,\nJig,Tools\nFor Mf\'G.") & "';")
        sb = sb.Append(vbCr)
        sb = sb.Append("getRef('lblGridHead5').innerText='" & APQPGetTranslatedMessage(MyNlsUtility, "PAGECONTROLPLAN.LBLGRIDHEAD5", "No") & "';")
        sb = sb.Append(vbCr)
        sb = sb.Append("getRef('lblGridHead6').innerText='" & APQPGetTranslatedMessage(MyNlsUtility, "PAGECONTROLPLAN.LBLGRIDHEAD6", "Charact\neristics") & "';")
        sb = sb.Append(vbCr)
        sb = sb.Append("getRef('lblGridHead7').innerText='" & APQPGetTranslatedMessage(MyNlsUtility, "PAGECONTROLPLAN.LBLGRIDHEAD7", "Special\nCharact\neristics") & "';")
        sb = sb.Append(vbCr)
        sb = sb.Append("getRef('lblGridHead8').innerText='" & APQPGetTranslatedMessage(MyNlsUtility, "PAGECONTROLPLAN.LBLGRIDHEAD8", "Methods") & "';")
        sb = sb.Append(vbCr)
        sb = sb.Append("getRef('lblGridHead9').innerText='" & APQPGetTranslatedMessage(MyNlsUtility, "PAGECONTROLPLAN.LBLGRIDHEAD9", "Responsible") & "';")
        sb = sb.Append(vbCr)
        sb = sb.Append("getRef('lblGridHead10').innerText='" & APQPGetTranslatedMessage(MyNlsUtility, "PAGECONTROLPLAN.LBLGRIDHEAD10", "Reaction Plan") & "';")
        sb = sb.Append(vbCr)
        sb = sb.Append("getRef('lblGridHead11').innerText='" & APQPGetTranslatedMessage(MyNlsUtility, "PAGECONTROLPLAN.LBLGRIDHEAD11", "Remarks") & "';")
        sb = sb.Append(vbCr)
        sb = sb.Append("getRef('lblGridHead12').innerText='" & APQPGetTranslatedMessage(MyNlsUtility, "PAGECONTROLPLAN.LBLGRIDHEAD12", "Product/Process\nSpecification/\nTolerance") & "';")
        sb = sb.Append(vbCr)
        sb = sb.Append("getRef('lblGridHead13').innerText='" & APQPGetTranslatedMessage(MyNlsUtility, "PAGECONTROLPLAN.LBLGRIDHEAD13", "Evalluation\nMeasurement\nTechnique") & "';")
        sb = sb.Append(vbCr)
        sb = sb.Append("getRef('lblGridHead14').innerText='" & APQPGetTranslatedMessage(MyNlsUtility, "PAGECONTROLPLAN.LBLGRIDHEAD14", "Freq.") & "';")
        sb = sb.Append(vbCr)
        sb = sb.Append("getRef('lblGridHead15').innerText='" & APQPGetTranslatedMessage(MyNlsUtility, "PAGECONTROLPLAN.LBLGRIDHEAD15", "Control Method") & "';")

        sb = sb.Append("}")
        sb = sb.Append(vbCr)
        sb = sb.Append("</script>")
        ' Registered under type and key "SmScript"; a second registration with the same type and
        ' key in the same request is ignored by ASP.NET.
        ClientScript.RegisterStartupScript(Me.GetType(), "SmScript", sb.ToString())

        ' The client function fnSaveHead runs first, and a false return cancels the postback, so
        ' the server never sees a header save the client rejected.
        btnSaveHead.Attributes.Add("onclick", "return fnSaveHead()")

        ' Retrieved on every request, including postbacks, because event handlers run after Load
        ' and depend on ControlPlanObj.
        ControlPlanObj = SmSession.ObjectStore.RetrieveObject(ControlClassId, ControlObjectId)
        ' Rebuilt on each request because the page instance is new each time and the markup reads
        ' the arrays.
        makeProcessFlowList()

        SmSession = SessionUtility.SmSession
        Dim Result As String
        ' Only an exact match with the expected token lets the page continue; any other returned
        ' text is shown in the alert.
        Result = LicenseModule.IsItOK2(SmSession, SmSession.UserMetaInfo.UserLogin)
        If Result <> "iTiSoK" Then
            ' On failure the browser shows the reason and closes the window; header, table and
            ' Behavior are all left unset.
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "SmScript", "<script language='javascript'>alert('" & APQPGetTranslatedMessage(MyNlsUtility, "LBLLICENSE", "It is failed to get license.") & " : " & Result & "'); self.close();</script>")
        Else
            ' Header controls and lblList keep their content through view state on postbacks, so
            ' they are filled only once. The handlers call AddItems themselves to refresh the
            ' table after changes.
            If Not IsPostBack Then
                AddHeader()
                AddItems()
            End If
            ' Unlike the locals in the insert and delete handlers, this clone keeps InvokeScripts
            ' on.
            Behavior = SmSession.ObjectStore.DefaultBehavior.Clone()
            Behavior.ConfirmOperations = ConfirmOperationEnum.SmConfirmOperationYesToAll
            Behavior.InvokeScripts = True
        End If
    End Sub

    Private Sub AddHeader()
        Dim intPartId, intPartNameId, intStageId, intCarModelId, intSupplier As Integer
        Dim PartObj, PartNameObj As ISmObject
        Dim DateString As String
        Dim tableName As String


        ' A DBNull stage leaves intStageId at 0; if no lookup id matches, the list keeps its
        ' default selection.
        If Not (ControlPlanObj.Data.Value("CN_STAGE") Is System.DBNull.Value) Then intStageId = ControlPlanObj.Data.Value("CN_STAGE")
        ' AddHeader runs only on the first request, so appending to lstStage here does not
        ' duplicate entries.
        Dim li As ISmLookUpObjects = SmSession.ObjectStore.GetLookUpList(CShort(StageClass.ClassId))
        For i As Integer = 0 To li.Count - 1
            lstStage.Items.Add(New ListItem(li(i).DisplayName, li(i).Id))
            If intStageId = li(i).Id Then lstStage.SelectedIndex = i
        Next

        If Not (ControlPlanObj.Data.Value("CN_CAR_MODEL") Is System.DBNull.Value) Then intCarModelId = ControlPlanObj.Data.Value("CN_CAR_MODEL")
        ' A car model id of 0 or less, including DBNull, shows a single space; otherwise the
        ' vehicle object is loaded and its description shown.
        If intCarModelId <= 0 Then
            txtCarModel.Value = " "
        Else
            Dim mObjCarModel As ISmObject = SmSession.ObjectStore.RetrieveObject(VehicleClassId, intCarModelId)
            mObjCarModel.Retrieve()
            txtCarModel.Value = mObjCarModel.Data.Value("TDM_DESCRIPTION")
        End If

        tableName = partClass.TableName
        If Not (ControlPlanObj.Data.Value("CN_PART") Is System.DBNull.Value) Then intPartId = ControlPlanObj.Data.Value("CN_PART")
        ' With no part, only the part name is set; txtPartNo keeps its markup value.
        If intPartId <= 0 Then
            txtPartName.Value = " "
        Else
            PartObj = SmSession.ObjectStore.RetrieveObject(partClass.ClassId, intPartId)
            PartObj.Retrieve()
            txtPartNo.Value = PartObj.Data.Value("CN_PART_NUMBER")
            txtPartName.Value = PartObj.Data.Value("TDM_DESCRIPTION")
        End If

        If Not (ControlPlanObj.Data.Value("CN_CORE_TEAM") Is System.DBNull.Value) Then txtCoreTeam.Value = ControlPlanObj.Data.Value("CN_CORE_TEAM")

        ' intSupplier stays 0 for DBNull, and the blank first list entry then stays selected.
        If Not (ControlPlanObj.Data.Value("CN_SUPPLIER_CODE") Is System.DBNull.Value) Then intSupplier = ControlPlanObj.Data.Value("CN_SUPPLIER_CODE")
        SimpleQuery = SmSession.ObjectStore.NewSimpleQuery()
        SimpleQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
        sqlStr = "SELECT OBJECT_ID, TDM_DESCRIPTION FROM " & MasterTableName & " WHERE CLASS_ID = " & SupplierClassId
        SimpleQuery.SelectStatement = sqlStr
        SimpleQuery.Run()
        recCnt = SimpleQuery.QueryResult.RecordCount

        ' The blank entry sits at index 0, so query row j appears at list index j + 1. For
        ' example, the matching supplier in row 2 selects index 3.
        lstSupplierCode.Items.Add(New ListItem("", ""))
        If recCnt > 0 Then
            For j As Integer = 0 To recCnt - 1
                lstSupplierCode.Items.Add(New ListItem(SimpleQuery.QueryResult.Value("TDM_DESCRIPTION", j), SimpleQuery.QueryResult.Value("OBJECT_ID", j)))
                ' Compares the integer with the query value through late-bound conversion; if
                ' several rows match, the last one wins.
                If intSupplier = SimpleQuery.QueryResult.Value("OBJECT_ID", j) Then lstSupplierCode.SelectedIndex = j + 1
            Next
        End If
        SimpleQuery.QueryResult.Clear()

        ' A stored value is shown only when IsDate accepts it and its year is not 1, the year of
        ' Date.MinValue. The output is year-month-day with zero padding: month 3 gives Right("03",
        ' 2) = "03", and day 12 gives Right("012", 2) = "12".
        If Not (ControlPlanObj.Data.Value("CN_CUSTOMER_ENGINEERING_APPR") Is System.DBNull.Value) Then DateString = Trim(ControlPlanObj.Data.Value("CN_CUSTOMER_ENGINEERING_APPR")) Else DateString = ""
        If IsDate(DateString) Then
            If Year(CDate(DateString)) = 1 Then
                txtCusEngAppr.Value = ""
            Else
                txtCusEngAppr.Value = Year(CDate(DateString)) & "-" & Right("0" & Month(CDate(DateString)), 2) & "-" & Right("0" & Day(CDate(DateString)), 2)
            End If
        Else
            txtCusEngAppr.Value = ""
        End If


        ' Same rule as the engineering approval date, applied to the customer quality approval.
        If Not (ControlPlanObj.Data.Value("CN_CUSTOMER_QUALITY_APPROVAL") Is System.DBNull.Value) Then DateString = Trim(ControlPlanObj.Data.Value("CN_CUSTOMER_QUALITY_APPROVAL")) Else DateString = ""
        If IsDate(DateString) Then
            If Year(CDate(DateString)) = 1 Then
                txtCusQualityAppr.Value = ""
            Else
                txtCusQualityAppr.Value = Year(CDate(DateString)) & "-" & Right("0" & Month(CDate(DateString)), 2) & "-" & Right("0" & Day(CDate(DateString)), 2)
            End If
        Else
            txtCusQualityAppr.Value = ""
        End If

        ' Same rule again for the other-approval date.
        If Not (ControlPlanObj.Data.Value("CN_OTHER_APPROVAL_DATE") Is System.DBNull.Value) Then DateString = Trim(ControlPlanObj.Data.Value("CN_OTHER_APPROVAL_DATE")) Else DateString = ""
        If IsDate(DateString) Then
            If Year(CDate(DateString)) = 1 Then
                txtOtherAppr.Value = ""
            Else
                txtOtherAppr.Value = Year(CDate(DateString)) & "-" & Right("0" & Month(CDate(DateString)), 2) & "-" & Right("0" & Day(CDate(DateString)), 2)
            End If
        Else
            txtOtherAppr.Value = ""
        End If

    End Sub

    ''' <summary>
    ''' Produces the table as one HTML string: for each item, one item row followed by one row per
    ''' element, with hidden class and object id cells that the client script reads.
    ''' </summary>
    Private Sub AddItems()
        Dim Objs, SubObjs As ISmObjects
        Dim Obj, SubObj, ProcessFlowObj As ISmObject
        Dim n As Integer
        Dim c As Integer
        Dim ProcessFlowId As Integer
        Dim buffer As New StringBuilder
        Dim m As Integer


        QueryDef = Nothing
        Objs = ControlPlanObj.RetrieveChildren(QueryDef)
        ' Children of the plan are the items; an empty set leaves lblList empty.
        n = Objs.Count
        m = 0

        If n <> 0 Then
            ' Walks from the last child to the first, so rows appear in the reverse of
            ' RetrieveChildren order.
            For i As Integer = n - 1 To 0 Step -1
                m = m + 1
                ' Each child is cloned and retrieved before its Data values are read.
                Obj = Objs(i).Clone
                Obj.Retrieve()
                SubObjs = Obj.RetrieveChildren(QueryDef)
                c = SubObjs.Count

                ' The row id TR_<objectId> and the double-click call fnClickItem(objectId,
                ' classId) are how the client selects an item for editing.
                buffer.Append("<tr id='TR_" + CStr(Obj.ObjectId) + "' ondblclick='fnClickItem(" & CStr(Obj.ObjectId) & "," & CType(CInt(Obj.ClassId), String) & ")'>" & vbCrLf)
                ' rowspan c + 1 lets the item cells cover the item row plus one row per element.
                ' For example, 3 elements give rowspan 4.
                buffer.Append("<td class='off' rowspan='" & (c + 1) & "' style='display:none;'>" & CType(CInt(Obj.ClassId), String) & "</td>" & vbCrLf)
                buffer.Append("<td class='off' rowspan='" & (c + 1) & "' style='display:none;'>" & CType(CInt(Obj.ObjectId), String) & "</td>" & vbCrLf)

                buffer.Append("<td class='off' rowspan='" & (c + 1) & "'><NOBR>" & HtmlText(Obj.Data.Value("CN_NO")) & "</NOBR></td>" & vbCrLf)
                ProcessFlowId = Obj.Data.Value("CN_PROCESS_FLOW")
                ' A negative process flow id leaves the cell empty; otherwise the lookup object is
                ' loaded for its name.
                If ProcessFlowId < 0 Then
                    buffer.Append("<td class='off' rowspan='" & (c + 1) & "'><NOBR></NOBR></td>" & vbCrLf)
                Else
                    ProcessFlowObj = SmSession.ObjectStore.RetrieveObject(ProcessFlowClass.ClassId, ProcessFlowId)
                    ProcessFlowObj.Retrieve()
                    buffer.Append("<td class='off' rowspan='" & (c + 1) & "'><NOBR>" & HtmlText(ProcessFlowObj.Data.Value("TDM_NAME")) & "</NOBR></td>" & vbCrLf)
                End If

                buffer.Append("<td class='off' rowspan='" & (c + 1) & "'><NOBR>" & HtmlText(Obj.Data.Value("CN_NAME")) & "</NOBR></td>" & vbCrLf)
                buffer.Append("<td class='off' rowspan='" & (c + 1) & "'><NOBR>" & HtmlText(Obj.Data.Value("CN_FACILITIES")) & "</NOBR></td>" & vbCrLf)

                ' The item row fills the remaining 10 columns (the number of visible cells in an
                ' element row) with the add button, which calls fnAddElement with the item id.
                buffer.Append("<td class='off' colspan='10' align='right' id='tdItem" & CStr(Obj.ObjectId) & "'>")
                buffer.Append("<img src='images/add_btt.gif' width='66' height='22' id='btnAddElement" & CStr(Obj.ObjectId) & "' onclick='fnAddElement(" & CStr(Obj.ObjectId) & ")' hspace='2' style='cursor:hand'>")
                buffer.Append("&nbsp;</td>" & vbCrLf)
                buffer.Append("</tr>" & vbCrLf)

                For j As Integer = 0 To c - 1
                    SubObj = SubObjs(j).Clone
                    SubObj.Retrieve()
                    ' Element row ids combine the item and element ids, for example TR_12-34, and
                    ' fnClickElement receives the parent item id as well.
                    buffer.Append("<tr id='TR_" + CStr(Obj.ObjectId) & "-" & CStr(SubObj.ObjectId) & "' ondblclick='fnClickElement(" & Obj.ObjectId & "," & CStr(SubObj.ObjectId) & "," & CType(CInt(SubObj.ClassId), String) & ")'>" & vbCrLf)
                    buffer.Append("<td class='off' style='display:none;'>" & CType(CInt(SubObj.ClassId), String) & "</td>" & vbCrLf)
                    buffer.Append("<td class='off' style='display:none;'>" & CType(CInt(SubObj.ObjectId), String) & "</td>" & vbCrLf)

                    buffer.Append("<td class='off'><NOBR>" & HtmlText(SubObj.Data.Value("CN_NO")) & "</NOBR></td>" & vbCrLf)

                    ' -1 is shown as Product and any other value as Process, in fixed English text
                    ' without translation.
                    If SubObj.Data.Value("CN_CHARACTERISTICS") = -1 Then
                        buffer.Append("<td class='off'><NOBR>Product</NOBR></td>" & vbCrLf)
                    Else
                        buffer.Append("<td class='off'><NOBR>Process</NOBR></td>" & vbCrLf)
                    End If

                    buffer.Append("<td class='off'><NOBR>" & HtmlText(SubObj.Data.Value("CN_SPECIAL")) & "</NOBR></td>" & vbCrLf)
                    buffer.Append("<td class='off'><NOBR>" & HtmlText(SubObj.Data.Value("CN_SPECIFICATION")) & "</NOBR></td>" & vbCrLf)
                    buffer.Append("<td class='off'><NOBR>" & HtmlText(SubObj.Data.Value("CN_EVALUATION_MEASUREMENT_TE")) & "</NOBR></td>" & vbCrLf)
                    buffer.Append("<td class='off'><NOBR>" & HtmlText(SubObj.Data.Value("CN_FREQUENCY")) & "</NOBR></td>" & vbCrLf)
                    buffer.Append("<td class='off'><NOBR>" & HtmlText(SubObj.Data.Value("CN_CONTROL_METHOD")) & "</NOBR></td>" & vbCrLf)

                    ' Same encoding as the characteristics flag: -1 is shown as Production and
                    ' anything else as QA.
                    If SubObj.Data.Value("CN_RESPONSIBLE") = -1 Then
                        buffer.Append("<td class='off'><NOBR>Production</NOBR></td>" & vbCrLf)
                    Else
                        buffer.Append("<td class='off'><NOBR>QA</NOBR></td>" & vbCrLf)
                    End If

                    buffer.Append("<td class='off'><NOBR>" & HtmlText(SubObj.Data.Value("CN_REACTION_PLAN")) & "</NOBR></td>" & vbCrLf)
                    buffer.Append("<td class='off'><NOBR>" & HtmlText(SubObj.Data.Value("CN_REMARKS")) & "</NOBR></td>" & vbCrLf)
                    buffer.Append("</tr>" & vbCrLf)
                Next
            Next
        End If

        ' Replaces the whole table at once, so calling AddItems again after a change shows the
        ' current state.
        lblList.Text = buffer.ToString
    End Sub

    ''' <summary>
    ''' Convert.ToString turns DBNull and Nothing into an empty string before encoding, so empty
    ''' fields render as empty cells.
    ''' </summary>
    Private Function HtmlText(ByVal value As Object) As String
        Return Server.HtmlEncode(Convert.ToString(value))
    End Function

    ''' <summary>
    ''' Builds a query definition with the linked class under role "S" and the link class under role
    ''' "L", then returns the relations found from basicObj.
    ''' </summary>
    Public Function getObjectsGLink(ByVal basicObj As ISmObject, ByVal classIDlinked As Long, ByVal linkClassId As Long) As ISmObjects
        Dim GqueryDef As ISmQueryDefinition
        GqueryDef = basicObj.ObjectStore.NewQueryDefinition
        With GqueryDef.Roles
            .Add(CInt(classIDlinked), "S")
            .Add(CInt(linkClassId), "L")
        End With
        Return (basicObj.RetrieveRelations(GqueryDef))
    End Function

    ''' <summary>
    ''' Reads every row of the part name lookup table into PartNameObjectId and PartNameStdName,
    ''' paired by index; zero rows leave the arrays unchanged.
    ''' </summary>
    Private Sub makePartNameList()
        Dim tableName As String = PartNameClass.TableName
        SimpleQuery = SmSession.ObjectStore.NewSimpleQuery()
        SimpleQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
        sqlStr = "SELECT OBJECT_ID, CN_STD_NAME FROM " & tableName
        SimpleQuery.SelectStatement = sqlStr
        SimpleQuery.Run()
        recCnt = SimpleQuery.QueryResult.RecordCount

        If recCnt > 0 Then
            ReDim PartNameStdName(recCnt - 1)
            ReDim PartNameObjectId(recCnt - 1)
            ReDim PartNameStdName(recCnt - 1)
            For j As Integer = 0 To recCnt - 1
                PartNameObjectId(j) = SimpleQuery.QueryResult.Value("OBJECT_ID", j)
                PartNameStdName(j) = SimpleQuery.QueryResult.Value("CN_STD_NAME", j)
            Next
        End If
        SimpleQuery.QueryResult.Clear()
    End Sub

    ''' <summary>
    ''' Fills the process flow arrays in VALUE_ORDER sequence for the markup's list; zero rows leave
    ''' them Nothing for this request.
    ''' </summary>
    Private Sub makeProcessFlowList()
        SimpleQuery = SmSession.ObjectStore.NewSimpleQuery()
        SimpleQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
        sqlStr = "SELECT OBJECT_ID, TDM_NAME FROM " & ProcessFlowTable & " ORDER BY VALUE_ORDER"
        SimpleQuery.SelectStatement = sqlStr
        SimpleQuery.Run()
        recCnt = SimpleQuery.QueryResult.RecordCount

        If recCnt > 0 Then
            ReDim ProcessFlowObjectId(recCnt - 1)
            ReDim ProcessFlowName(recCnt - 1)
            ReDim ProcessFlowObjectId(recCnt - 1)
            ReDim ProcessFlowName(recCnt - 1)
            For j As Integer = 0 To recCnt - 1
                ProcessFlowObjectId(j) = SimpleQuery.QueryResult.Value("OBJECT_ID", j)
                ProcessFlowName(j) = SimpleQuery.QueryResult.Value("TDM_NAME", j)
            Next
        End If
        SimpleQuery.QueryResult.Clear()
    End Sub

    ''' <summary>
    ''' Writes into the process flow arrays, replacing whatever makeProcessFlowList put there in the
    ''' same request.
    ''' </summary>
    Private Sub MakeSupplierList()
        SimpleQuery = SmSession.ObjectStore.NewSimpleQuery()
        SimpleQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
        sqlStr = "SELECT OBJECT_ID FROM " & SupplierTable
        SimpleQuery.SelectStatement = sqlStr
        SimpleQuery.Run()
        recCnt = SimpleQuery.QueryResult.RecordCount

        If recCnt > 0 Then
            ReDim ProcessFlowObjectId(recCnt - 1)
            ReDim ProcessFlowName(recCnt - 1)
            ReDim ProcessFlowObjectId(recCnt - 1)
            ReDim ProcessFlowName(recCnt - 1)
            For j As Integer = 0 To recCnt - 1
                ProcessFlowObjectId(j) = SimpleQuery.QueryResult.Value("OBJECT_ID", j)
                ProcessFlowName(j) = SimpleQuery.QueryResult.Value("TDM_NAME", j)
            Next
        End If
        SimpleQuery.QueryResult.Clear()
    End Sub

    ''' <summary>
    ''' Creates an unsaved object of the plan class only to reach its attribute list. It then finds
    ''' the CN_ID attribute in the primary identifier, reads its sequence and returns the
    ''' incremented value, or "" when no sequence is found. lbnInsert_Click stores the result in a
    ''' new item's CN_ID.
    ''' </summary>
    Public Function CreateCPSequence() As String
        Dim Obj As ISmObject
        Dim attribs As ISmClassAttributes
        Dim i As Integer
        Dim result As String = ""
        Dim seq As ISmSequence

        Obj = SmSession.ObjectStore.NewObject(CotrolPlanClass.ClassId)
        attribs = Obj.SmClass.Attributes

        For i = 0 To attribs.Count - 1
            If attribs(i).InPrimaryIdentifier(attribs(i).Name) And attribs(i).Name = "CN_ID" Then
                seq = Nothing
                seq = SmSession.ObjectStore.Sequences.ItemByAttribute(attribs(i))
                If Not seq Is Nothing Then
                    result = seq.GetCurrentValue
                    result = seq.IncrementValue(result, True)
                    Exit For
                End If
            End If
        Next i

        Return result
    End Function

    ''' <summary>
    ''' Adds a new item under this plan from the txtProcessNo, lstProcessFlow, txtProcessName and
    ''' txtFacilities form fields.
    ''' </summary>
    Private Sub lbnInsert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbnInsert.Click
        Dim ControlPlanItemObj, BasicObj As ISmObject
        Dim linkClassId As Short
        Dim StringValue1, StringValue2, StringValue3 As String
        Dim LinkDataRecord As SmRecord
        Dim id As Short
        Dim FacilityString As String
        Dim Behavior As ISmBehavior
        Dim OS As ISmObjectStore

        StringValue1 = Request.Form("txtProcessNo")
        StringValue2 = Request.Form("lstProcessFlow")
        StringValue3 = Request.Form("txtProcessName")
        FacilityString = Request.Form("txtFacilities")

        OS = SmSession.ObjectStore
        id = CotrolPlanItemClass.ClassId
        Behavior = OS.DefaultBehavior.Clone
        Behavior.ConfirmOperations = ConfirmOperationEnum.SmConfirmOperationYesToAll
        ' Scripts are turned off for this insert, unlike the page-level Behavior.
        Behavior.InvokeScripts = False

        ControlPlanItemObj = OS.NewObject(id)
        ControlPlanItemObj.AddAllAttributes()
        ' Default values fill any attribute the form leaves out, for example CN_NO when
        ' txtProcessNo is blank.
        ControlPlanItemObj.SetDefaultValues()
        ControlPlanItemObj.Data.ValueAsString("CN_ID") = CreateCPSequence()
        If StrComp(StringValue1, "", CompareMethod.Binary) <> 0 Then ControlPlanItemObj.Data.ValueAsString("CN_NO") = StringValue1
        ' The list value is converted implicitly to an integer, so an empty or non-numeric value
        ' throws before anything is inserted.
        ControlPlanItemObj.Data.ValueAsInteger("CN_PROCESS_FLOW") = StringValue2
        ControlPlanItemObj.Data.ValueAsString("CN_NAME") = StringValue3
        If StrComp(FacilityString, "", CompareMethod.Binary) <> 0 Then ControlPlanItemObj.Data.ValueAsString("CN_FACILITIES") = FacilityString
        ' The item is inserted on its own first and linked afterwards; if linking fails, it exists
        ' without a parent and AddItems will not show it.
        ControlPlanItemObj.InsertEx(Behavior)
        ' The link class comes from the parent/child class pair, so the hierarchy is decided by
        ' metadata rather than by this page.
        linkClassId = SmSession.MetaInfo.HierarchicalLinkClassByClasses(ControlPlanObj.ClassId, ControlPlanItemObj.ClassId)
        LinkDataRecord = Nothing
        BasicObj = ControlPlanItemObj.LinkToParent(linkClassId, ControlPlanObj, LinkDataRecord)
        AddItems()

    End Sub

    ''' <summary>
    ''' Updates one item whose ClassId and ObjectId come from hidden form fields that the client
    ''' fills after fnClickItem.
    ''' </summary>
    Private Sub lbnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbnUpdate.Click
        Dim ClassId As Short
        Dim ObjectId As Integer
        Dim ControlPlanItemObj As ISmObject
        Dim StringValue1, StringValue2, StringValue3, FacilityString As String

        ClassId = Request.Form("ClassId")
        ObjectId = Request.Form("ObjectId")

        StringValue1 = Request.Form("txtProcessNo")
        StringValue2 = Request.Form("lstProcessFlow")
        StringValue3 = Request.Form("txtProcessName")
        FacilityString = Request.Form("txtFacilities")

        ' Ids outside this plan are ignored without any message.
        If Not IsInPlan(ClassId, ObjectId) Then Exit Sub
        ControlPlanItemObj = SmSession.ObjectStore.RetrieveObject(ClassId, ObjectId)

        ' Compares the item's displayed state text with "Released"; a released item is left
        ' untouched and no alert is shown.
        If StrComp(ControlPlanItemObj.RetrieveDisplayValue("STATE", LText), "Released") = 0 Then
            'Header가 Release된 상태
        Else
            ' A blank field writes the stored value back, so leaving a box empty keeps the current
            ' number, name or facilities.
            If StrComp(StringValue1, "", CompareMethod.Binary) = 0 Then ControlPlanItemObj.Data.ValueAsString("CN_NO") = ControlPlanItemObj.Data.Value("CN_NO") Else ControlPlanItemObj.Data.ValueAsString("CN_NO") = StringValue1
            ControlPlanItemObj.Data.ValueAsInteger("CN_PROCESS_FLOW") = StringValue2
            If StrComp(StringValue3, "", CompareMethod.Binary) = 0 Then ControlPlanItemObj.Data.ValueAsString("CN_NAME") = ControlPlanItemObj.Data.Value("CN_NAME") Else ControlPlanItemObj.Data.ValueAsString("CN_NAME") = StringValue3
            If StrComp(FacilityString, "", CompareMethod.Binary) = 0 Then ControlPlanItemObj.Data.ValueAsString("CN_FACILITIES") = ControlPlanItemObj.Data.Value("CN_FACILITIES") Else ControlPlanItemObj.Data.ValueAsString("CN_FACILITIES") = FacilityString
            ' Uses the page-level Behavior from Page_Load, which runs scripts.
            ControlPlanItemObj.UpdateEx(Behavior)
            AddItems()
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "SmScript", "<script language='javascript'>alert('" & APQPGetTranslatedMessage(MyNlsUtility, "PAGECONTROLPLAN.ALERTMSG4", "Update completed.") & "');</script>")
        End If


    End Sub

    ''' <summary>
    ''' Deletes several selected rows, items or elements, posted as comma-separated lists that pair
    ''' up by position.
    ''' </summary>
    Private Sub lbnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbnDelete.Click
        Dim ClassId As String
        Dim ClassIdArr() As String
        Dim ObjectId As String
        Dim ObjectIdArr() As String
        Dim Obj As ISmObject
        Dim Behavior As ISmBehavior
        Dim mReturnMsgString, ret As String
        Dim count As Integer
        Dim array_size As Integer

        ClassId = Request.Form("ClassId")
        ' For example, ClassId "5,6" and ObjectId "12,34" give the pairs (5, 12) and (6, 34).
        ClassIdArr = ClassId.Split(","c)

        ObjectId = Request.Form("ObjectId")
        ObjectIdArr = ObjectId.Split(","c)

        count = 0

        ' Splitting an empty string still yields one empty element, so an empty selection is
        ' forced to size 0 here.
        If Request.Form("ObjectId").Trim = "" Then
            array_size = 0
        Else
            array_size = ObjectIdArr.Length
        End If

        If array_size > 0 Then
            For i As Integer = 0 To array_size - 1
                ' String entries are converted implicitly to the Short and Integer parameters;
                ' pairs outside this plan are skipped and not counted.
                If Not IsInPlan(ClassIdArr(i), ObjectIdArr(i)) Then Continue For
                Obj = SmSession.ObjectStore.RetrieveObject(ClassIdArr(i), ObjectIdArr(i))
                Behavior = SmSession.ObjectStore.DefaultBehavior.Clone()
                Behavior.InvokeScripts = False
                Behavior.ConfirmAttachedFileDeletion = ConfirmOperationEnum.SmConfirmOperationYesToAll
                Behavior.ConfirmOperations = ConfirmOperationEnum.SmConfirmOperationYesToAll
                Obj.DeleteEx(Behavior)
                count = count + 1
            Next
            ' The count in the message includes only deleted pairs. For example, 3 selected rows
            ' with 1 outside the plan gives 2.
            ret = String.Format(APQPGetTranslatedMessage(MyNlsUtility, "PAGECONTROLPLAN.ALERTMSG5", "{0} elements deleted."), CType(count, String))
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "SmScript", "<script language='javascript'>alert('" & ret & "');</script>")
        End If
        ' Runs even when nothing was selected, so the table is rebuilt on every delete postback.
        AddItems()

    End Sub

    ' True when the object is one of this control plan's items or one of their elements.
    Private Function IsInPlan(ByVal ClassId As Short, ByVal ObjectId As Integer) As Boolean
        ' Walks two levels, items and then each item's elements, returning on the first match of
        ' both class id and object id. Each call retrieves the children of every item, so the cost
        ' grows with the size of the plan.
        Dim Items As ISmObjects = ControlPlanObj.RetrieveChildren(Nothing)
        For i As Integer = 0 To Items.Count - 1
            If Items(i).ClassId = ClassId And Items(i).ObjectId = ObjectId Then Return True
            Dim Elements As ISmObjects = Items(i).RetrieveChildren(Nothing)
            For j As Integer = 0 To Elements.Count - 1
                If Elements(j).ClassId = ClassId And Elements(j).ObjectId = ObjectId Then Return True
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' Returns True when the query finds at least one row. The query links this plan's OBJECT_ID
    ''' through the tree table's OBJECT_ID1/OBJECT_ID2 pair to rows found in both the plan class
    ''' table and the element table with the given CN_NO.
    ''' </summary>
    Public Function fnCheckExistElementNo(ByVal No As Integer) As Boolean

        Dim tableName, tableName2, tableName3 As String
        tableName = CotrolPlanClass.TableName
        tableName2 = CotrolPlanElementClass.TableName
        tableName3 = ControlPlanTreeClass.TableName

        SimpleQuery = SmSession.ObjectStore.NewSimpleQuery
        SimpleQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
        sqlStr = "SELECT d.CN_NO FROM " & tableName & " a, " & tableName3 & " b, "
        sqlStr = sqlStr & tableName & " c, " & tableName2 & " d"
        sqlStr = sqlStr & " WHERE a.OBJECT_ID = b.OBJECT_ID1 AND c.OBJECT_ID = b.OBJECT_ID2"
        sqlStr = sqlStr & " AND c.OBJECT_ID = d.OBJECT_ID AND a.OBJECT_ID = " & ControlPlanObj.ObjectId
        ' No is an Integer, so only digits, or a minus sign, can enter the SQL text at this point.
        sqlStr = sqlStr & " AND d.CN_NO = " & No
        SimpleQuery.SelectStatement = sqlStr
        SimpleQuery.Run()
        recCnt = SimpleQuery.QueryResult.RecordCount
        ' Only the count is needed, so the result is cleared before deciding.
        SimpleQuery.QueryResult.Clear()
        If recCnt > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Adds an element under the item given by the ParentId form field, after checking that the
    ''' element number is not already used.
    ''' </summary>
    Private Sub lbnInsertElement_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbnInsertElement.Click
        Dim ControlPlanElementObj, BasicObj As ISmObject
        Dim linkClassId As Short
        Dim ElementNoInt As Integer
        Dim ElementClassId As Short
        Dim NumberValue As Integer
        Dim StringValue1, StringValue2, StringValue3 As String
        Dim li As ISmLookUpObjects
        Dim LinkDataRecord As SmRecord = Nothing
        Dim OS As ISmObjectStore
        ' Implicit conversion: a non-numeric txtElementNo or ParentId throws here, before any
        ' check runs.
        ElementNoInt = Request.Form("txtElementNo")
        NumberValue = Request.Form("ParentId")
        Dim IntValue As Short = Request.Form("lstCharateristics")
        Dim StringValue4, StringValue5, StringValue6, StringValue7, StringValue8 As String

        StringValue1 = Request.Form("txtSpecial")
        StringValue2 = Request.Form("txtSpecification")
        StringValue3 = Request.Form("txtEvaluation")
        StringValue4 = Request.Form("txtFrequency")
        StringValue5 = Request.Form("txtControlMethod")
        StringValue8 = Request.Form("lstResponsible")
        StringValue7 = Request.Form("txtReactionPlan")
        StringValue6 = Request.Form("txtRemarks")

        ' The parent must be an item of this plan, so it is checked with the item class id rather
        ' than a posted class id.
        If Not IsInPlan(CotrolPlanItemClass.ClassId, NumberValue) Then Exit Sub
        OS = SmSession.ObjectStore
        ElementClassId = CotrolPlanElementClass.ClassId
        ' A taken number produces only an alert; no element is created.
        If (fnCheckExistElementNo(ElementNoInt)) Then
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "SmScript", "<script language='javascript'>alert('" & APQPGetTranslatedMessage(MyNlsUtility, "PAGECONTROLPLAN.ALERTMSG10", "No is aleady exist. Input another number.") & "');</script>")
        Else
            BasicObj = OS.RetrieveObject(CotrolPlanItemClass.ClassId, NumberValue)
            Dim Behavior As ISmBehavior
            Dim ControlPlanItemObj As ISmObject
            Behavior = OS.DefaultBehavior.Clone
            Behavior.ConfirmOperations = ConfirmOperationEnum.SmConfirmOperationYesToAll
            Behavior.InvokeScripts = False
            ControlPlanElementObj = OS.NewObject(ElementClassId)
            ControlPlanElementObj.AddAllAttributes()

            ControlPlanElementObj.SetDefaultValues()

            ' Elements take their id attribute name from GetRealName("CP_ID") and the value from
            ' the configured sequence, unlike items, which use CreateCPSequence.
            ControlPlanElementObj.Data.ValueAsString(GetRealName(SmSession, "CP_ID")) = CreateSequence(SmSession, ControlPlanSequenceName)
            ' The number is stored as the text of the parsed integer, so a form value of "07" is
            ' saved as "7".
            ControlPlanElementObj.Data.ValueAsString("CN_NO") = ElementNoInt
            ControlPlanElementObj.Data.ValueAsInteger("CN_CHARACTERISTICS") = IntValue
            ControlPlanElementObj.Data.ValueAsString("CN_SPECIAL") = StringValue1
            ControlPlanElementObj.Data.ValueAsString("CN_SPECIFICATION") = StringValue2
            ControlPlanElementObj.Data.ValueAsString("CN_EVALUATION_MEASUREMENT_TE") = StringValue3
            ControlPlanElementObj.Data.ValueAsString("CN_FREQUENCY") = StringValue4
            ControlPlanElementObj.Data.ValueAsString("CN_CONTROL_METHOD") = StringValue5
            ControlPlanElementObj.Data.ValueAsInteger("CN_RESPONSIBLE") = StringValue8
            ControlPlanElementObj.Data.ValueAsString("CN_REACTION_PLAN") = StringValue7
            ControlPlanElementObj.Data.ValueAsString("CN_REMARKS") = StringValue6
            ' As with items, the element is inserted first, then linked to the item through the
            ' link class for that class pair.
            ControlPlanElementObj.InsertEx(Behavior)
            linkClassId = SmSession.MetaInfo.HierarchicalLinkClassByClasses(BasicObj.ClassId, ControlPlanElementObj.ClassId)
            LinkDataRecord = Nothing
            ControlPlanItemObj = ControlPlanElementObj.LinkToParent(linkClassId, BasicObj, LinkDataRecord)
            AddItems()

        End If
    End Sub

    ''' <summary>
    ''' Updates one element chosen through fnClickElement; a released element is skipped without any
    ''' message.
    ''' </summary>
    Private Sub lbnUpdateElement_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbnUpdateElement.Click
        Dim ClassId As Short
        Dim ObjectId As Integer
        Dim ControlPlanElementObj As ISmObject
        Dim ElementNoInt As Integer
        Dim StringValue1, StringValue2, StringValue3 As String

        ClassId = Request.Form("ClassId")
        ObjectId = Request.Form("ObjectId")
        ElementNoInt = Request.Form("txtElementNo")

        Dim IntValue As Short = Request.Form("lstCharateristics")
        Dim StringValue4, StringValue5, StringValue6, StringValue7, StringValue8 As String
        StringValue1 = Request.Form("txtSpecial")
        StringValue2 = Request.Form("txtSpecification")
        StringValue3 = Request.Form("txtEvaluation")
        StringValue4 = Request.Form("txtFrequency")
        StringValue5 = Request.Form("txtControlMethod")
        StringValue8 = Request.Form("lstResponsible")
        StringValue7 = Request.Form("txtReactionPlan")
        StringValue6 = Request.Form("txtRemarks")

        If Not IsInPlan(ClassId, ObjectId) Then Exit Sub
        ControlPlanElementObj = SmSession.ObjectStore.RetrieveObject(ClassId, ObjectId)
        If StrComp(ControlPlanElementObj.RetrieveDisplayValue("STATE", LText), "Released") = 0 Then
            'Header가 Release된 상태
        Else
            ' The duplicate check runs only when the number changes, so keeping an element's own
            ' number does not collide with itself. For example, stored "5" and form "05" give
            ' ElementNoInt 5, the strings match, and no query runs.
            If StrComp(Convert.ToString(ControlPlanElementObj.Data.Value("CN_NO")), CStr(ElementNoInt), CompareMethod.Binary) <> 0 AndAlso fnCheckExistElementNo(ElementNoInt) Then
                ClientScript.RegisterClientScriptBlock(Me.GetType(), "SmScript", "<script language='javascript'>alert('" & APQPGetTranslatedMessage(MyNlsUtility, "PAGECONTROLPLAN.ALERTMSG10", "No is aleady exist. Input another number.") & "');</script>")
                Exit Sub
            End If
            ControlPlanElementObj.Data.ValueAsString("CN_NO") = ElementNoInt
            ControlPlanElementObj.Data.ValueAsInteger("CN_CHARACTERISTICS") = IntValue
            ControlPlanElementObj.Data.ValueAsString("CN_SPECIAL") = StringValue1
            ControlPlanElementObj.Data.ValueAsString("CN_SPECIFICATION") = StringValue2
            ControlPlanElementObj.Data.ValueAsString("CN_EVALUATION_MEASUREMENT_TE") = StringValue3
            ControlPlanElementObj.Data.ValueAsString("CN_FREQUENCY") = StringValue4
            ControlPlanElementObj.Data.ValueAsString("CN_CONTROL_METHOD") = StringValue5
            ControlPlanElementObj.Data.ValueAsInteger("CN_RESPONSIBLE") = StringValue8
            ControlPlanElementObj.Data.ValueAsString("CN_REACTION_PLAN") = StringValue7
            ControlPlanElementObj.Data.ValueAsString("CN_REMARKS") = StringValue6
            ' Uses the page-level Behavior, with scripts on.
            ControlPlanElementObj.UpdateEx(Behavior)
            AddItems()
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "SmScript", "<script language='javascript'>alert('" & APQPGetTranslatedMessage(MyNlsUtility, "PAGECONTROLPLAN.ALERTMSG4", "Update completed.") & "');</script>")
        End If


    End Sub

    ''' <summary>
    ''' Saves the header fields into ControlPlanObj, unless the plan's displayed state is
    ''' "Released".
    ''' </summary>
    Private Sub btnSaveHead_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnSaveHead.Click
        Dim mReturnMsgString, CoreTeam, CusEngAppr, CusQuaAppr, OtherAppr, car, sup, pn As String
        Dim stg_id As Integer

        stg_id = Request.Form("lstStage")
        ' The car model and part number arrive as ids in hidden fields set by the client; a blank
        ' value keeps the stored link.
        car = Request.Form("hidCarModel")
        sup = Request.Form("lstSupplierCode")
        pn = Request.Form("hidPartNo")
        CoreTeam = Request.Form("txtCoreTeam").Trim
        CusEngAppr = Request.Form("txtCusEngAppr")
        CusQuaAppr = Request.Form("txtCusQualityAppr")
        OtherAppr = Request.Form("txtOtherAppr")

        ' A released header cannot be modified.
        If StrComp(ControlPlanObj.RetrieveDisplayValue("STATE", LText), "Released") = 0 Then
            ' The message names the plan by its CN_ID; nothing is written.
            mReturnMsgString = String.Format(APQPGetTranslatedMessage(MyNlsUtility, "PAGECONTROLPLAN.ALERTMSG8", "{0}`s state is released. Can not modity."), CStr(ControlPlanObj.Data.Value("CN_ID")))
            ClientScript.RegisterClientScriptBlock(Me.GetType(), "SmScript", "<script language='javascript'>alert('" & mReturnMsgString & "');</script>")
        Else
            'Stage 변경
            ControlPlanObj.Data.ValueAsInteger("CN_STAGE") = stg_id
            ' CInt throws on non-numeric text, which stops the save before UpdateEx is reached.
            If StrComp(car, "", CompareMethod.Binary) <> 0 Then ControlPlanObj.Data.ValueAsInteger("CN_CAR_MODEL") = CInt(car)
            If StrComp(sup, "", CompareMethod.Binary) <> 0 Then ControlPlanObj.Data.ValueAsInteger("CN_SUPPLIER_CODE") = CInt(sup)
            If StrComp(pn, "", CompareMethod.Binary) <> 0 Then ControlPlanObj.Data.ValueAsInteger("CN_PART") = CInt(pn)

            ' Core team is always overwritten, even with an empty string, unlike the optional ids
            ' above.
            ControlPlanObj.Data.ValueAsString("CN_CORE_TEAM") = CoreTeam
            ' Text accepted by IsDate gets " 11:59" appended, so the stored time is 11:59 on that
            ' day. Blank or unparsable text stores Date.MinValue converted to an OLE Automation
            ' date.
            If IsDate(CusEngAppr) Then
                ControlPlanObj.Data.ValueAsDate("CN_CUSTOMER_ENGINEERING_APPR") = CDate(CusEngAppr & " 11:59").ToOADate
            Else
                ControlPlanObj.Data.ValueAsDate("CN_CUSTOMER_ENGINEERING_APPR") = Date.MinValue.ToOADate
            End If
            If IsDate(CusQuaAppr) Then
                ControlPlanObj.Data.ValueAsDate("CN_CUSTOMER_QUALITY_APPROVAL") = CDate(CusQuaAppr & " 11:59").ToOADate
            Else
                ControlPlanObj.Data.ValueAsDate("CN_CUSTOMER_QUALITY_APPROVAL") = Date.MinValue.ToOADate
            End If
            If IsDate(OtherAppr) Then
                ControlPlanObj.Data.ValueAsDate("CN_OTHER_APPROVAL_DATE") = CDate(OtherAppr & " 11:59").ToOADate
            Else
                ControlPlanObj.Data.ValueAsDate("CN_OTHER_APPROVAL_DATE") = Date.MinValue.ToOADate
            End If

            ' Writes all header changes in one update using the page-level Behavior; the header
            ' controls are not refilled here, because AddHeader runs only on the first request.
            ControlPlanObj.UpdateEx(Behavior)
        End If
    End Sub


End Class
