Imports System
Imports System.ComponentModel
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam

''' <summary>
''' Renders one FMEA report page. Each request loads the FMEA header object named by the query
''' string, fills the header controls and a repeater of its child elements, and builds the failure
''' mode, effect and cause option arrays for the markup. Postbacks arrive through four handlers:
''' insert, update and delete of elements, and saving of the header. Each handler edits objects
''' through SmSession.ObjectStore and then rebuilds the element grid itself, because Page_Load
''' builds the grid only on the first request.
''' </summary>
Public Class FMEAReport
    Inherits System.Web.UI.Page
#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region
    ''' <summary>
    ''' Set from SessionUtility.SmSession at the start of every Page_Load. Every lookup, query and
    ''' object operation in this class goes through it, so no handler can do its work before
    ''' Page_Load has assigned it.
    ''' </summary>
    Public SmSession As SmApplic.SmSession
    Public objID As Long
    ''' <summary>
    ''' Reset to 0 on each load and set to 1 when AddHeader or btnSaveHead_Click finds the finish
    ''' date earlier than the creation date.
    ''' </summary>
    Dim flag As Integer
    Dim userClass As ISmClass
    Dim eBomClass As ISmClass
    Dim carTypeClass As ISmClass
    Dim partDescClass As ISmClass
    Dim partClass As ISmClass

    Dim fmeaClass As ISmClass
    Dim fmeaElementClass As ISmClass
    ''' <summary>
    ''' The FMEA header object identified by the cid and oid query values. Page fields do not
    ''' survive between requests, so Page_Load fetches it again on every request. AddHeader,
    ''' AddHeadElements, IsElementOfFmea and the insert, delete and header save handlers all depend
    ''' on it being set.
    ''' </summary>
    Dim fmeaObj As ISmObject
    Dim copyTargetProject As ISmObject
    Dim ManagerObject As ISmObject
    Dim usersAssignedObjects() As ISmObject
    Dim UserAssignedCnt As Integer

    Dim copyEBOMObjectsLinking As ISmObjects
    Dim copyChaJongObj As ISmObject
    Dim copyPartNameObj As ISmObject
    Dim managerName As String
    Dim usersAssigned As String
    Dim FMEAHeaerUpdate As Boolean
    Dim FMEAElementUpdate As Boolean

    Dim Chajong() As String
    Dim SelectedChajong As String
    Dim FmeaIDFieldName As String
    Dim fmeaFMLibClass As ISmClass
    Dim fmeaFELibClass As ISmClass
    Dim fmeaFCLibClass As ISmClass
    ''' <summary>
    ''' Left as Nothing before RetrieveChildren in AddHeadElements, so the children are requested
    ''' without a query definition.
    ''' </summary>
    Dim QueryDef As ISmQueryDefinition
    Dim nbChildren As Integer
    ''' <summary>
    ''' Shared behavior for updates, cloned from the store default at the end of Page_Load with
    ''' confirmations off and scripts on. lbnUpdate_Click and btnSaveHead_Click pass it to UpdateEx,
    ''' which works because postback event handlers run after Page_Load has finished.
    ''' </summary>
    Dim Behavior As ISmBehavior
    ''' <summary>
    ''' SimpleQuery, sqlStr and recCnt are scratch state reused by the three list builders. Each
    ''' builder replaces all three, so their values only mean something inside the builder that has
    ''' just run.
    ''' </summary>
    Dim SimpleQuery As ISmSimpleQuery
    ''' <summary>
    ''' Table name of the master class, read once per request in Page_Load. The list queries join it
    ''' against each lookup library table to get TDM_DESCRIPTION.
    ''' </summary>
    Dim MasterTable As String
    Dim sqlStr As String
    Dim recCnt As Integer
    Dim VehicleClassId As Short
    Dim FmeaSodClassId As Short
    Dim PartNameClass As ISmClass
    Dim DFmeaClassId As Short
    Dim DFmeaElementClassId As Short
    Dim PFmeaElementClassId As Short
    Dim FmeaElementSequenceName As String

    Protected ChajongObjectId() As String
    Protected ChajongName() As String
    ''' <summary>
    ''' TextFailureMode and ValueFailureMode, and likewise the effect and cause pairs, are parallel
    ''' arrays: entry i holds the description and the object id of the same library record, in
    ''' ascending object id order. They are Protected so the page markup can read them, and they
    ''' stay Nothing when a query returns no rows.
    ''' </summary>
    Protected TextFailureMode() As String
    Protected ValueFailureMode() As String
    Protected TextFailureEffect() As String
    Protected ValueFailureEffect() As String
    Protected TextFailureCause() As String
    Protected ValueFailureCause() As String
    Protected PartNameObjectId() As String
    Protected PartNameStdName() As String
    ''' <summary>
    ''' Rebuilt from the store by every call to AddHeadElements and bound to rptFMEAElements. The
    ''' same table reference is also put in Session under the same name.
    ''' </summary>
    Protected dtFMEAElements As DataTable
    Protected WithEvents lblFMEANo As System.Web.UI.WebControls.Label
    Protected WithEvents txtProductionTargetDate As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtPartName As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtDateToFinish As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtCoreTeam As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtResponsibleTeam As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtPartNo As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents rptFMEAElements As System.Web.UI.WebControls.Repeater
    Protected WithEvents lblPageSubject As System.Web.UI.WebControls.Label
    Protected WithEvents lblPageNav As System.Web.UI.WebControls.Label
    Protected WithEvents lblLastMsg As System.Web.UI.WebControls.Label
    Protected WithEvents chkUpdate As System.Web.UI.WebControls.CheckBox
    Protected WithEvents chkCopy As System.Web.UI.WebControls.CheckBox

    Dim MyNlsUtility As NlsUtility
    ''' <summary>
    ''' The alert strings are Protected so page markup can emit them. Page_Load fills them with
    ''' translated text on every request, falling back to the English default passed with each key.
    ''' </summary>
    Protected AlertMsgNumberOnly As String
    Protected WithEvents lbnInsert As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lbnUpdate As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lbnDelete As System.Web.UI.WebControls.LinkButton
    Protected WithEvents btnSaveHead As System.Web.UI.WebControls.ImageButton


    Protected AlertMsg3 As String
    Protected AlertMsg5 As String
    Protected AlertMsg6 As String
    Protected AlertMsg8 As String
    Protected AlertMsg9 As String
    Protected AlertMsg10 As String
    Protected AlertMsg11 As String
    Protected AlertMsgAll As String
    ''' <summary>
    ''' Taken from the cid query value and compared with DFmeaClassId to choose between the design
    ''' and process variants of the page captions and of newly inserted elements.
    ''' </summary>
    Protected FmeaClassId As Short
    Protected WithEvents txtCarModel As System.Web.UI.HtmlControls.HtmlInputText
    Protected FmeaObjectId As Integer

    ''' <summary>
    ''' Runs on every request, postbacks included, in this order: license check, class and name
    ''' resolution, query validation, captions and client script, header object retrieval,
    ''' first-load rendering, list building, and finally the shared update behavior. The order
    ''' matters because the handlers that fire afterwards rely on fmeaObj, the class ids, the lookup
    ''' arrays and Behavior all being set here.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        ' Verify License if it is valid or not
        Response.AppendHeader("Cache-Control", "no-cache")
        Response.AppendHeader("Expires", "-1")
        Response.AppendHeader("Pragma", "no-cache")
        SmSession = SessionUtility.SmSession
        flag = 0
        Dim retChk As String
        SmSession = SessionUtility.SmSession
        ' IsItOK2 returns a status string. Any value other than the exact token compared below
        ' counts as failure: the page shows the translated alert with the returned text appended,
        ' closes the window and leaves Page_Load before any class lookups are done.
        retChk = LicenseModule.IsItOK2(SmSession, SmSession.UserMetaInfo.UserLogin)

        Select Case retChk
            Case Is <> "iTiSoK"
                ClientScript.RegisterClientScriptBlock(Me.GetType, "SmScript", "<script language='javascript'>alert('" + CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "LBLLICENSE", "It is failed to get license.") + " : " + retChk + "'); self.close();</script>")
                Exit Sub
            Case Else
                ' Continue Code
        End Select

        ' Logical keys such as USERS_CLASS are mapped to real class and attribute names through
        ' CommonModule1.GetRealName, so the code depends on those keys and not on concrete
        ' database names. Each resolved class is looked up once per request here.
        FmeaIDFieldName = CommonModule1.GetRealName(SmSession, "FMEA_ID")
        userClass = SmSession.MetaInfo.SmClassByName(CommonModule1.GetRealName(SmSession, "USERS_CLASS"))
        eBomClass = SmSession.MetaInfo.SmClassByName(CommonModule1.GetRealName(SmSession, "PRODUCT_CLASS"))
        carTypeClass = SmSession.MetaInfo.SmClassByName(CommonModule1.GetRealName(SmSession, "VEHICLE_LOOKUP"))
        partClass = SmSession.MetaInfo.SmClassByName(CommonModule1.GetRealName(SmSession, "PARTS_CLASS"))
        fmeaFMLibClass = SmSession.MetaInfo.SmClassByName(CommonModule1.GetRealName(SmSession, "FAILURE_MODE_LOOKUP"))
        fmeaFELibClass = SmSession.MetaInfo.SmClassByName(CommonModule1.GetRealName(SmSession, "FAILURE_EFFECT_LOOKUP"))
        fmeaFCLibClass = SmSession.MetaInfo.SmClassByName(CommonModule1.GetRealName(SmSession, "FAILURE_CAUSE_LOOKUP"))
        MasterTable = SmSession.MetaInfo.SmClassByName(CommonModule1.GetRealName(SmSession, "MASTER_CLASS")).TableName
        ' VehicleClassId is used to fetch the car model object in AddHeader. FmeaSodClassId is the
        ' lookup class whose list turns the rating ids into display text in AddHeadElements.
        VehicleClassId = SmSession.MetaInfo.SmClassByName(CommonModule1.GetRealName(SmSession, "VEHICLE_LOOKUP")).ClassId
        FmeaSodClassId = SmSession.MetaInfo.SmClassByName(CommonModule1.GetRealName(SmSession, "FMEASOD_LOOKUP")).ClassId

        PartNameClass = SmSession.MetaInfo.SmClassByName(CommonModule1.GetRealName(SmSession, "PARTNAME_LOOKUP"))
        DFmeaClassId = SmSession.MetaInfo.SmClassByName(CommonModule1.GetRealName(SmSession, "DFMEA_CLASS")).ClassId
        DFmeaElementClassId = SmSession.MetaInfo.SmClassByName(CommonModule1.GetRealName(SmSession, "DFMEA_ELEMENT_CLASS")).ClassId
        PFmeaElementClassId = SmSession.MetaInfo.SmClassByName(CommonModule1.GetRealName(SmSession, "PFMEA_ELEMENT_CLASS")).ClassId
        FmeaElementSequenceName = CommonModule1.GetRealName(SmSession, "FMEA_ELEMENT_SEQUENCE")

        ' The query strings convert implicitly to Short and Integer, and a missing value converts
        ' to 0. A request without cid or oid therefore gets status 400, and Response.End stops the
        ' request there. Non-numeric text fails the conversion with an exception instead.
        FmeaClassId = Request.QueryString("cid")
        FmeaObjectId = Request.QueryString("oid")
        Dim PreAddress As String = Request.QueryString("nb")
        If FmeaClassId = 0 Or FmeaObjectId = 0 Then
            Response.StatusCode = 400
            Response.End()
        End If

        ' Any class id other than the design FMEA class is treated as a process FMEA, both for
        ' these captions and later when lbnInsert_Click chooses the element class.
        If FmeaClassId = DFmeaClassId Then
            lblPageSubject.Text = CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.PAGESUBJECT", "Design FMEA")
            lblPageNav.Text = CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.PAGESUBJECT", "Design FMEA")
        Else
            lblPageSubject.Text = CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.PAGESUBJECT2", "Process FMEA")
            lblPageNav.Text = CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.PAGESUBJECT2", "Process FMEA")
        End If

        ' The optional nb value is a breadcrumb prefix. It is HTML-encoded and then joined with
        ' ">" in front of the page title, so nb "Projects" gives "Projects>Design FMEA".
        If PreAddress <> "" Then
            lblPageNav.Text = HttpUtility.HtmlEncode(PreAddress) + ">" + lblPageNav.Text
        End If

        lblLastMsg.Text = CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLLASTMSG", "* RPN (Risk Priority Number)")
        AlertMsgNumberOnly = CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.ALERTMSG1", "R.P.N. only number input is possible.")
        AlertMsg3 = CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.ALERTMSG3", "You must enter a value in the Function.")
        AlertMsg5 = CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.ALERTMSG5", "You must enter a value in Production Target Date.")
        AlertMsg6 = CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.ALERTMSG6", "You must enter a value in the Date To Finish.")
        AlertMsg8 = CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.ALERTMSG8", "You must enter a value in the Serious rate.")
        AlertMsg9 = CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.ALERTMSG9", "You must enter a value in the Occurrence rate.")
        AlertMsg10 = CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.ALERTMSG10", "You must enter a value in the Detection rate.")
        AlertMsgAll = CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.ALERTMSGALL", "Please enter a value in all mandatory fields.")
        AlertMsg11 = CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.ALERTMSG11", "Finish date should be higher than today's date.")

        ' Builds a startup script that overwrites the header and grid captions with translated
        ' text. The whole block is wrapped in a test for lblGridHead2, so a page rendered without
        ' that element runs none of the assignments. In VB, "\n" in the default texts is a
        ' backslash followed by n, which the JavaScript string literal turns into a line break, so
        ' "Func\ntion*" shows on two lines.
        Dim StrScript As New System.Text.StringBuilder
        StrScript = StrScript.Append("<script language='javascript'>")
        StrScript = StrScript.Append(ControlChars.Cr)
        StrScript = StrScript.Append("if (getRef('lblGridHead2')) {")
        StrScript = StrScript.Append(ControlChars.Cr)
        StrScript = StrScript.Append("getRef('lblHead1').innerText='" + CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLHEAD1", "FMEA NO") + "';")
        StrScript = StrScript.Append(ControlChars.Cr)
        StrScript = StrScript.Append("getRef('lblHead2').innerText='" + CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLHEAD2", "Car Model") + "';")
        StrScript = StrScript.Append(ControlChars.Cr)
        StrScript = StrScript.Append("getRef('lblHead3').innerText='" + CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLHEAD3", "Responsible Team*") + "';")
        StrScript = StrScript.Append(ControlChars.Cr)
        StrScript = StrScript.Append("getRef('lblHead4').innerText='" + CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLHEAD4", "Production\nTarget Date*") + "';")
        StrScript = StrScript.Append(ControlChars.Cr)
        StrScript = StrScript.Append("getRef('lblHead5').innerText='" + CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLHEAD5", "Date To Finish*") + "';")
        StrScript = StrScript.Append(ControlChars.Cr)
        StrScript = StrScript.Append("getRef('lblHead6').innerText='" + CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLHEAD6", "Part No.") + "';")
        StrScript = StrScript.Append(ControlChars.Cr)
        StrScript = StrScript.Append("getRef('lblHead7').innerText='" + CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLHEAD7", "Core Team*") + "';")
        StrScript = StrScript.Append(ControlChars.Cr)
        StrScript = StrScript.Append("getRef('lblHead8').innerText='" + CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLHEAD8", "Part Name") + "';")
        StrScript = StrScript.Append(ControlChars.Cr)
        StrScript = StrScript.Append("getRef('lblGridHead1').innerText='" + CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLGRIDHEAD1", "Item") + "';")
        StrScript = StrScript.Append(ControlChars.Cr)
        StrScript = StrScript.Append("getRef('lblGridHead2').innerText='" + CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLGRIDHEAD2", "Func\ntion*") + "';")
        StrScript = StrScript.Append(ControlChars.Cr)
        StrScript = StrScript.Append("getRef('lblGridHead3').innerText='" + CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLGRIDHEAD3", "Potential\nEffect(S) Of\nMode*") + "';")
        StrScript = StrScript.Append(ControlChars.Cr)
        StrScript = StrScript.Append("getRef('lblGridHead4').innerText='" + CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLGRIDHEAD4", "Potential\nEffect(S) Of\nFailure*") + "';")
        StrScript = StrScript.Append(ControlChars.Cr)
        StrScript = StrScript.Append("getRef('lblGridHead5').innerText='" + CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLGRIDHEAD5", "Sev*") + "';")
        StrScript = StrScript.Append(ControlChars.Cr)
        StrScript = StrScript.Append("getRef('lblGridHead6').innerText='" + CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLGRIDHEAD6", "Class*") + "';")
        StrScript = StrScript.Append(ControlChars.Cr)
        StrScript = StrScript.Append("getRef('lblGridHead7').innerText='" + CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLGRIDHEAD7", "Potential\nCause(S)/\nMechanism(S)\nOf Failure*") + "';")
        StrScript = StrScript.Append(ControlChars.Cr)
        StrScript = StrScript.Append("getRef('lblGridHead8').innerText='" + CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLGRIDHEAD8", "Occur*") + "';")
        StrScript = StrScript.Append(ControlChars.Cr)
        StrScript = StrScript.Append("getRef('lblGridHead21').innerText='" + CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLGRIDHEAD21", "Prevention*") + "';")
        StrScript = StrScript.Append(ControlChars.Cr)
        StrScript = StrScript.Append("getRef('lblGridHead22').innerText='" + CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLGRIDHEAD22", "Detection*") + "';")
        StrScript = StrScript.Append(ControlChars.Cr)
        StrScript = StrScript.Append("getRef('lblGridHead10').innerText='" + CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLGRIDHEAD10", "Detec*") + "';")
        StrScript = StrScript.Append(ControlChars.Cr)
        StrScript = StrScript.Append("getRef('lblGridHead11').innerText='" + CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLGRIDHEAD11", "R.P.N.") + "';")
        StrScript = StrScript.Append(ControlChars.Cr)
        StrScript = StrScript.Append("getRef('lblGridHead12').innerText='" + CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLGRIDHEAD12", "Recommended\nAction*") + "';")
        StrScript = StrScript.Append(ControlChars.Cr)
        StrScript = StrScript.Append("getRef('lblGridHead13').innerText='" + CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLGRIDHEAD13", "Responsibility*") + "';")
        StrScript = StrScript.Append(ControlChars.Cr)
        StrScript = StrScript.Append("getRef('lblGridHead14').innerText='" + CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLGRIDHEAD14", "Target\nCompletion Date*") + "';")
        StrScript = StrScript.Append(ControlChars.Cr)
        StrScript = StrScript.Append("getRef('lblGridHead15').innerText='" + CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLGRIDHEAD15", "Action Results*") + "';")
        StrScript = StrScript.Append(ControlChars.Cr)
        StrScript = StrScript.Append("getRef('lblGridHead16').innerText='" + CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLGRIDHEAD16", "Actions\nTaken*") + "';")
        StrScript = StrScript.Append(ControlChars.Cr)
        StrScript = StrScript.Append("getRef('lblGridHead17').innerText='" + CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLGRIDHEAD17", "Sev*") + "';")
        StrScript = StrScript.Append(ControlChars.Cr)
        StrScript = StrScript.Append("getRef('lblGridHead18').innerText='" + CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLGRIDHEAD18", "Occ*") + "';")
        StrScript = StrScript.Append(ControlChars.Cr)
        StrScript = StrScript.Append("getRef('lblGridHead19').innerText='" + CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLGRIDHEAD19", "Det*") + "';")
        StrScript = StrScript.Append(ControlChars.Cr)
        StrScript = StrScript.Append("getRef('lblGridHead20').innerText='" + CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLGRIDHEAD20", "R.P.N.") + "';")
        StrScript = StrScript.Append("}")
        StrScript = StrScript.Append(ControlChars.Cr)
        StrScript = StrScript.Append("</script>")
        ' Registered as a startup script, so it is written at the end of the form, after the
        ' caption elements it targets. It shares its key with the client script blocks used
        ' elsewhere, but startup scripts and script blocks are kept in separate collections.
        ClientScript.RegisterStartupScript(Me.GetType, "SmScript", StrScript.ToString)

        ' The button posts back only when the client function fnSaveHead returns true. Returning
        ' false from the onclick cancels the submit, so btnSaveHead_Click never sees that click.
        btnSaveHead.Attributes.Add("onclick", "return fnSaveHead()")

        fmeaObj = SmSession.ObjectStore.RetrieveObject(FmeaClassId, FmeaObjectId)
        ' Header fields and the grid are filled only on the first load. On postback the header
        ' controls keep their posted values, and each handler calls AddHeadElements itself after
        ' changing data.
        If IsPostBack = False Then
            AddHeader()
            AddHeadElements()
        End If

        ' The option arrays are page fields, so every new page instance starts without them. They
        ' must be rebuilt on each request, postbacks included, before the markup renders.
        makeFailureModeList()
        makeFailureEffectList()
        makeFailureCauseList()

        Behavior = SmSession.ObjectStore.DefaultBehavior.Clone
        Behavior.ConfirmOperations = SmApplic.ConfirmOperationEnum.coConfirmNone
        Behavior.InvokeScripts = True

    End Sub

    ''' <summary>
    ''' Copies the header attributes of fmeaObj into the header controls. Reference attributes hold
    ''' object ids, and a negative id is treated as unset: the control gets a single space instead
    ''' of a looked-up description.
    ''' </summary>
    Private Sub AddHeader()
        Dim viewObjectId As Integer
        Dim currDueDate As String
        Dim carTypeObject As ISmObject
        Dim partNameObject As ISmObject

        Dim ALertMsg As New ALertMsg

        lblFMEANo.Text = fmeaObj.Data.Value(FmeaIDFieldName)
        viewObjectId = fmeaObj.Data.Value("CN_VEHICLE")

        If viewObjectId < 0 Then
            txtCarModel.Value = " "
        Else
            carTypeObject = SmSession.ObjectStore.RetrieveObject(VehicleClassId, viewObjectId)
            carTypeObject.Retrieve()
            txtCarModel.Value = carTypeObject.Data.Value("TDM_DESCRIPTION")
        End If

        ' A DBNull due date becomes an empty string, and the creation date then stands in for it
        ' below. A header without a due date therefore never triggers the finish date warning.
        If fmeaObj.Data.Value("CN_DUE_DATE") IsNot DBNull.Value Then
            currDueDate = Trim(fmeaObj.Data.Value("CN_DUE_DATE"))
        Else
            currDueDate = ""
        End If

        Dim DfCreatedDate As Date
        DfCreatedDate = fmeaObj.Data.Value("CREATION_DATE")

        Dim DfDueDate As Date
        If currDueDate <> "" Then DfDueDate = fmeaObj.Data.Value("CN_DUE_DATE") Else DfDueDate = DfCreatedDate
        ' Only the date parts are compared, so a due date on the same day as the creation date
        ' passes even if its time of day is earlier.
        If DfDueDate.Date < DfCreatedDate.Date Then
            ALertMsg.Show("Finish date is earlier than Start date while cretaing the header.\nPlease check and update before proceeding further.")
            flag = 1
        End If

        ' Dates are shown as year-month-day, with month and day padded to two digits by Right("0"
        ' & n, 2): month 3 gives "03" and month 11 stays "11". A year of 1 is the DateTime minimum
        ' and is shown as empty.
        If IsDate(currDueDate) Then
            If Year(CDate(currDueDate)) = 1 Then
                txtDateToFinish.Value = ""
            Else
                txtDateToFinish.Value = CStr(Year(CDate(currDueDate))) & "-" & _
                Right("0" & Month(CDate(currDueDate)), 2) & "-" & _
                Right("0" & Day(CDate(currDueDate)), 2)
            End If
        Else
            txtDateToFinish.Value = ""
        End If

        If fmeaObj.Data.Value("CN_MP_DATE") IsNot DBNull.Value Then
            currDueDate = Trim(fmeaObj.Data.Value("CN_MP_DATE"))
        Else
            currDueDate = ""
        End If
        If IsDate(currDueDate) Then
            If Year(CDate(currDueDate)) = 1 Then
                txtProductionTargetDate.Value = ""
            Else
                txtProductionTargetDate.Value = CStr(Year(CDate(currDueDate))) & "-" & _
                Right("0" & Month(CDate(currDueDate)), 2) & "-" & _
                Right("0" & Day(CDate(currDueDate)), 2)
            End If
        Else
            txtProductionTargetDate.Value = ""
        End If

        ' CN_PART on the header points to a part object whose number and description fill two
        ' controls. When it is unset, only the part name is blanked and txtPartNo keeps whatever
        ' value it already had.
        viewObjectId = fmeaObj.Data.Value("CN_PART")
        If viewObjectId < 0 Then
            txtPartName.Value = " "
        Else
            partNameObject = SmSession.ObjectStore.RetrieveObject(partClass.ClassId, viewObjectId)
            partNameObject.Retrieve()
            txtPartNo.Value = partNameObject.Data.Value("CN_PART_NUMBER")
            txtPartName.Value = partNameObject.Data.Value("TDM_DESCRIPTION")
        End If

        ' ValueAsString is used for the team fields, so the controls receive the string form of
        ' the stored values.
        txtResponsibleTeam.Value = fmeaObj.Data.ValueAsString("CN_RESPONSIBLETEAM")
        txtCoreTeam.Value = fmeaObj.Data.ValueAsString("CN_CORETEAM")
    End Sub

    ''' <summary>
    ''' Rebuilds dtFMEAElements from the current children of fmeaObj and binds it to
    ''' rptFMEAElements. Every reference or lookup attribute of a child is turned into display text,
    ''' while the ClassId and ObjectId columns keep each row's identity. Insert, update and delete
    ''' call this after changing data so the grid reflects the store.
    ''' </summary>
    Private Sub AddHeadElements()
        Dim itemClassId As Long
        Dim itemObjectId As Long

        Dim ValueDate As String
        Dim lookupList As ISmLookUpObjects
        Dim i As Integer

        Dim failureModeObjectId As Long
        Dim failureModeObj As ISmObject

        Dim failureEffectObjectId As Long
        Dim failureEffectObj As ISmObject

        Dim failureCauseObjectId As Long
        Dim failureCauseObj As ISmObject

        Dim partNameObj As ISmObject

        dtFMEAElements = New DataTable("tblFMEAElements")

        ' These column names are the names the repeater binding sees, so renaming one here changes
        ' what the bound template can read.
        dtFMEAElements.Columns.Add("No", GetType(System.Int32))
        dtFMEAElements.Columns.Add("Item", GetType(System.String))
        dtFMEAElements.Columns.Add("Function", GetType(System.String))
        dtFMEAElements.Columns.Add("FailureMode", GetType(System.String))
        dtFMEAElements.Columns.Add("EffectOfFailure", GetType(System.String))
        dtFMEAElements.Columns.Add("Sev", GetType(System.String))
        dtFMEAElements.Columns.Add("Class", GetType(System.String))
        dtFMEAElements.Columns.Add("Cause", GetType(System.String))
        dtFMEAElements.Columns.Add("Occur", GetType(System.String))
        dtFMEAElements.Columns.Add("CurrentControls", GetType(System.String))
        dtFMEAElements.Columns.Add("CurrentControls2", GetType(System.String))
        dtFMEAElements.Columns.Add("Detec", GetType(System.String))
        dtFMEAElements.Columns.Add("RPN", GetType(System.String))
        dtFMEAElements.Columns.Add("RecomAction", GetType(System.String))
        dtFMEAElements.Columns.Add("Responsiblity", GetType(System.String))
        dtFMEAElements.Columns.Add("TargetComDate", GetType(System.String))
        dtFMEAElements.Columns.Add("ActionsTaken", GetType(System.String))
        dtFMEAElements.Columns.Add("ResultSev", GetType(System.String))
        dtFMEAElements.Columns.Add("ResultOcc", GetType(System.String))
        dtFMEAElements.Columns.Add("ResultDet", GetType(System.String))
        dtFMEAElements.Columns.Add("ResultRPN", GetType(System.String))
        dtFMEAElements.Columns.Add("ClassId", GetType(System.Int16))
        dtFMEAElements.Columns.Add("ObjectId", GetType(System.Int32))
        QueryDef = Nothing
        Dim fmeaObjects As ISmObjects
        fmeaObjects = fmeaObj.RetrieveChildren(QueryDef)

        nbChildren = fmeaObjects.Count

        If nbChildren <> 0 Then
            For AfterCalledFrom As Integer = 0 To nbChildren - 1
                Dim childFMEAObj As ISmObject
                Dim objectId As Integer
                Dim dr As System.Data.DataRow


                ' Each child is cloned and Retrieve is called on the clone so that all its
                ' attributes are loaded before they are read.
                childFMEAObj = fmeaObjects.Item(AfterCalledFrom).Clone
                childFMEAObj.Retrieve()

                dr = dtFMEAElements.NewRow()
                ' No is a 1-based position in retrieval order, a display counter rather than an
                ' identifier. Deleting an element renumbers the rows after it.
                dr.Item("No") = AfterCalledFrom + 1

                objectId = childFMEAObj.Data.Value("CN_PART")
                If objectId < 0 Then
                    dr.Item("Item") = ""
                Else
                    partNameObj = SmSession.ObjectStore.RetrieveObject(partClass.ClassId, objectId)
                    partNameObj.Retrieve()
                    dr.Item("Item") = partNameObj.Data.Value("TDM_DESCRIPTION")
                End If

                dr.Item("Function") = childFMEAObj.Data.Value("CN_FUNCTION")

                failureModeObjectId = childFMEAObj.Data.Value("CN_FAILURE_MODE")
                If failureModeObjectId < 0 Then
                    dr.Item("FailureMode") = " "
                Else
                    failureModeObj = SmSession.ObjectStore.RetrieveObject(fmeaFMLibClass.ClassId, failureModeObjectId)
                    failureModeObj.Retrieve()
                    dr.Item("FailureMode") = failureModeObj.Data.Value("TDM_DESCRIPTION")
                End If

                failureEffectObjectId = childFMEAObj.Data.Value("CN_FAILURE_EFFECT")
                If failureEffectObjectId < 0 Then
                    dr.Item("EffectOfFailure") = " "
                Else
                    failureEffectObj = SmSession.ObjectStore.RetrieveObject(fmeaFELibClass.ClassId, failureEffectObjectId)
                    failureEffectObj.Retrieve()
                    dr.Item("EffectOfFailure") = failureEffectObj.Data.Value("TDM_DESCRIPTION")
                End If

                ' Severity, occurrence and detection values, including their revised forms, are
                ' ids in the FmeaSodClassId lookup list. The list is fetched again for each field
                ' of each row and scanned linearly, and the DisplayName of the matching entry goes
                ' into the cell. An id with no match leaves the cell as DBNull.
                itemObjectId = childFMEAObj.Data.Value("CN_SEV")
                If itemObjectId < 0 Then
                    dr.Item("Sev") = " "
                Else
                    itemClassId = FmeaSodClassId
                    lookupList = SmSession.ObjectStore.GetLookUpList(itemClassId)

                    ' This scan has no Exit For, so if the list held the same id twice the last
                    ' match would be used. The other rating scans stop at the first match.
                    For i = 0 To lookupList.Count - 1
                        If itemObjectId = lookupList.Item(i).Id Then
                            dr.Item("Sev") = lookupList.Item(i).DisplayName
                        End If
                    Next
                End If

                dr.Item("Class") = childFMEAObj.Data.Value("CN_PROC_NEEDS")

                failureCauseObjectId = childFMEAObj.Data.Value("CN_FAILURE_CAUSE")
                If failureCauseObjectId < 0 Then
                    dr.Item("cause") = " "
                Else
                    failureCauseObj = SmSession.ObjectStore.RetrieveObject(fmeaFCLibClass.ClassId, failureCauseObjectId)
                    failureCauseObj.Retrieve()
                    dr.Item("cause") = failureCauseObj.Data.Value("TDM_DESCRIPTION")
                End If

                itemObjectId = childFMEAObj.Data.Value("CN_OCC")
                If itemObjectId < 0 Then
                    dr.Item("Occur") = " "
                Else
                    itemClassId = FmeaSodClassId
                    lookupList = SmSession.ObjectStore.GetLookUpList(itemClassId)

                    For i = 0 To lookupList.Count - 1
                        If itemObjectId = lookupList.Item(i).Id Then
                            dr.Item("Occur") = lookupList.Item(i).DisplayName
                            Exit For
                        End If
                    Next
                End If

                dr.Item("CurrentControls") = childFMEAObj.Data.Value("CN_CURRENT_CONTROL")
                dr.Item("CurrentControls2") = childFMEAObj.Data.Value("CN_CURRENT_CONTROL2")
                itemObjectId = childFMEAObj.Data.Value("CN_DET")
                If itemObjectId < 0 Then
                    dr.Item("Detec") = " "
                Else
                    itemClassId = FmeaSodClassId
                    lookupList = SmSession.ObjectStore.GetLookUpList(itemClassId)

                    For i = 0 To lookupList.Count - 1
                        If itemObjectId = lookupList.Item(i).Id Then
                            dr.Item("Detec") = lookupList.Item(i).DisplayName
                            Exit For
                        End If
                    Next
                End If

                dr.Item("RPN") = childFMEAObj.Data.Value("CN_RPN")
                dr.Item("RecomAction") = childFMEAObj.Data.Value("CN_RECOMMAND_ACTION")
                dr.Item("Responsiblity") = childFMEAObj.Data.Value("CN_RESPONSIBILITY")

                If childFMEAObj.Data.Value("CN_DUE_DATE") IsNot DBNull.Value Then
                    ValueDate = Trim(childFMEAObj.Data.Value("CN_DUE_DATE"))
                Else
                    ValueDate = ""
                End If
                ' The target completion date uses the same handling as the header dates for null,
                ' invalid and year 1 values. A valid date is formatted the same way and added to
                ' the cell with a leading "<br>" tag.
                If IsDate(ValueDate) Then
                    If Year(CDate(ValueDate)) = 1 Then
                        dr.Item("TargetComDate") = ""
                    Else
                        dr.Item("TargetComDate") += "<br>" & CStr(Year(CDate(ValueDate))) & "-" & _
                        Right("0" & Month(CDate(ValueDate)), 2) & "-" & _
                        Right("0" & Day(CDate(ValueDate)), 2)
                    End If
                Else
                    dr.Item("TargetComDate") = ""
                End If
                dr.Item("ActionsTaken") = childFMEAObj.Data.Value("CN_TAKEN_ACTION")

                itemObjectId = childFMEAObj.Data.Value("CN_REV_SEV")
                If itemObjectId < 0 Then
                    dr.Item("ResultSev") = " "
                Else
                    itemClassId = FmeaSodClassId
                    lookupList = SmSession.ObjectStore.GetLookUpList(itemClassId)

                    For i = 0 To lookupList.Count - 1
                        If itemObjectId = lookupList.Item(i).Id Then
                            dr.Item("ResultSev") = lookupList.Item(i).DisplayName
                            Exit For
                        End If
                    Next
                End If

                itemObjectId = childFMEAObj.Data.Value("CN_REV_OCC")
                If itemObjectId < 0 Then
                    dr.Item("ResultOcc") = " "
                Else
                    itemClassId = FmeaSodClassId
                    lookupList = SmSession.ObjectStore.GetLookUpList(itemClassId)

                    For i = 0 To lookupList.Count - 1
                        If itemObjectId = lookupList.Item(i).Id Then
                            dr.Item("ResultOcc") = lookupList.Item(i).DisplayName
                            Exit For
                        End If
                    Next
                End If

                itemObjectId = childFMEAObj.Data.Value("CN_REV_DET")
                If itemObjectId < 0 Then
                    dr.Item("ResultDet") = " "
                Else
                    itemClassId = FmeaSodClassId
                    lookupList = SmSession.ObjectStore.GetLookUpList(itemClassId)

                    For i = 0 To lookupList.Count - 1
                        If itemObjectId = lookupList.Item(i).Id Then
                            dr.Item("ResultDet") = lookupList.Item(i).DisplayName
                            Exit For
                        End If
                    Next
                End If

                ' A revised RPN below zero means unset and is displayed as a blank.
                ' lbnUpdate_Click and lbnInsert_Click store -2147483647 for exactly that case.
                If childFMEAObj.Data.Value("CN_REV_RPN") < 0 Then
                    dr.Item("ResultRPN") = " "
                Else
                    dr.Item("ResultRPN") = childFMEAObj.Data.Value("CN_REV_RPN")
                End If

                ' These two columns carry the element's class id and object id. The update and
                ' delete handlers read form fields with the same names and check them against
                ' fmeaObj's children before touching any object.
                dr.Item("ClassId") = childFMEAObj.ClassId
                dr.Item("ObjectId") = childFMEAObj.ObjectId
                dtFMEAElements.Rows.Add(dr)
            Next
        End If
        'defining the datagrid and the header behavior
        rptFMEAElements.DataSource = dtFMEAElements
        rptFMEAElements.DataBind()
        Session("dtFMEAElements") = dtFMEAElements
    End Sub

    ''' <summary>
    ''' Returns the objects related to basicObj through a query with two roles: classIDlinked under
    ''' role "S" and linkClassId under role "L". RetrieveRelations evaluates the query on the given
    ''' object.
    ''' </summary>
    Private Function getObjectsGLink(ByVal basicObj As ISmObject, ByVal classIDlinked As Long, ByVal linkClassId As Long) As ISmObjects
        Dim linkedObjects As ISmObjects
        Dim gQueryDef As ISmQueryDefinition
        Dim gQueryRoles As ISmQueryRoles

        gQueryDef = basicObj.ObjectStore.NewQueryDefinition
        gQueryRoles = gQueryDef.Roles
        gQueryRoles.Add(classIDlinked, "S")
        gQueryRoles.Add(linkClassId, "L")

        linkedObjects = basicObj.RetrieveRelations(gQueryDef)

        getObjectsGLink = linkedObjects

    End Function

    'Update for FMEA
    Private Sub makeFailureModeList()
        ' Builds the failure mode options with one SQL join of the library table and the master
        ' table on OBJECT_ID, limited to the library class id and ordered by object id. With 3
        ' rows, ReDim to index 2 gives slots 0 to 2, and row i of the result fills slot i of both
        ' arrays. The result is cleared once the values are copied out.
        SimpleQuery = SmSession.ObjectStore.NewSimpleQuery
        SimpleQuery.RunQueryMode = SmApplic.RunQueryModeEnum.SmConnectionAndStruct
        Dim tableName As String = fmeaFMLibClass.TableName
        Dim classId As Short = fmeaFMLibClass.ClassId
        sqlStr = "SELECT m.TDM_DESCRIPTION, f.OBJECT_ID" + _
                " FROM " + tableName + " f, " + MasterTable + " m"
        sqlStr = sqlStr + " WHERE f.OBJECT_ID = m.OBJECT_ID" + _
                " AND m.CLASS_ID = " + CStr(classId) + " ORDER BY f.OBJECT_ID"

        SimpleQuery.SelectStatement = sqlStr
        SimpleQuery.Run()

        recCnt = SimpleQuery.QueryResult.RecordCount

        ' With zero rows the ReDim is skipped, so the arrays keep whatever they held before, which
        ' on a fresh page instance is Nothing.
        If recCnt > 0 Then
            ReDim TextFailureMode(recCnt - 1)
            ReDim ValueFailureMode(recCnt - 1)
            For AfterCalledFrom As Integer = 0 To recCnt - 1
                TextFailureMode(AfterCalledFrom) = CStr(SimpleQuery.QueryResult.Value("TDM_DESCRIPTION", AfterCalledFrom))
                ValueFailureMode(AfterCalledFrom) = CStr(SimpleQuery.QueryResult.Value("OBJECT_ID", AfterCalledFrom))
            Next
        End If

        SimpleQuery.QueryResult.Clear()
    End Sub

    ''' <summary>
    ''' Same query shape as makeFailureModeList, run against the failure effect library class, and
    ''' it fills the effect arrays.
    ''' </summary>
    Private Sub makeFailureEffectList()
        SimpleQuery = SmSession.ObjectStore.NewSimpleQuery
        SimpleQuery.RunQueryMode = SmApplic.RunQueryModeEnum.SmConnectionAndStruct
        Dim tableName As String = fmeaFELibClass.TableName
        Dim classId As Short = fmeaFELibClass.ClassId
        sqlStr = "SELECT m.TDM_DESCRIPTION, f.OBJECT_ID" + _
                " FROM " + tableName + " f, " + MasterTable + " m"
        sqlStr = sqlStr + " WHERE f.OBJECT_ID = m.OBJECT_ID" + _
                " AND m.CLASS_ID = " + CStr(classId) + " ORDER BY f.OBJECT_ID"

        SimpleQuery.SelectStatement = sqlStr
        SimpleQuery.Run()

        recCnt = SimpleQuery.QueryResult.RecordCount

        If recCnt > 0 Then
            ReDim TextFailureEffect(recCnt - 1)
            ReDim ValueFailureEffect(recCnt - 1)
            For AfterCalledFrom As Integer = 0 To recCnt - 1
                TextFailureEffect(AfterCalledFrom) = CStr(SimpleQuery.QueryResult.Value("TDM_DESCRIPTION", AfterCalledFrom))
                ValueFailureEffect(AfterCalledFrom) = CStr(SimpleQuery.QueryResult.Value("OBJECT_ID", AfterCalledFrom))
            Next
        End If

        SimpleQuery.QueryResult.Clear()
    End Sub

    ''' <summary>
    ''' Same query shape as makeFailureModeList, run against the failure cause library class, and it
    ''' fills the cause arrays.
    ''' </summary>
    Private Sub makeFailureCauseList()
        SimpleQuery = SmSession.ObjectStore.NewSimpleQuery
        SimpleQuery.RunQueryMode = SmApplic.RunQueryModeEnum.SmConnectionAndStruct
        Dim tableName As String = fmeaFCLibClass.TableName
        Dim classId As Short = fmeaFCLibClass.ClassId
        sqlStr = "SELECT m.TDM_DESCRIPTION, f.OBJECT_ID" + _
                " FROM " + tableName + " f, " + MasterTable + " m"
        sqlStr = sqlStr + " WHERE f.OBJECT_ID = m.OBJECT_ID" + _
                " AND m.CLASS_ID = " + CStr(classId) + " ORDER BY f.OBJECT_ID"

        SimpleQuery.SelectStatement = sqlStr
        SimpleQuery.Run()

        recCnt = SimpleQuery.QueryResult.RecordCount

        If recCnt > 0 Then
            ReDim TextFailureCause(recCnt - 1)
            ReDim ValueFailureCause(recCnt - 1)
            For AfterCalledFrom As Integer = 0 To recCnt - 1
                TextFailureCause(AfterCalledFrom) = CStr(SimpleQuery.QueryResult.Value("TDM_DESCRIPTION", AfterCalledFrom))
                ValueFailureCause(AfterCalledFrom) = CStr(SimpleQuery.QueryResult.Value("OBJECT_ID", AfterCalledFrom))
            Next
        End If

        SimpleQuery.QueryResult.Clear()
    End Sub
    ' End Update

    Private Sub lbnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbnUpdate.Click
        ' Updates one element from the posted row editor. Most empty fields keep the stored value
        ' by writing it back unchanged, while Responsibility and target date are simply left alone
        ' when empty. The element must be a child of fmeaObj and must not be Released; otherwise
        ' the handler ends without saving and without the completion alert.
        Dim failureModeObj As ISmObject
        Dim failureCauseObj As ISmObject

        Dim FunctionValue As String
        Dim FailureModeValue As String
        Dim EffectOfFailureValue As String
        Dim SevValue As String
        Dim ClassValue As String
        Dim CauseValue As String
        Dim OccurValue As String
        Dim CurrentControlsValue As String
        Dim CurrentControls2Value As String
        Dim DetecValue As String
        Dim RPNValue As String
        Dim RecomActionValue As String
        Dim ResponsiblityValue As String
        Dim TargetComDateValue As String
        Dim ActionsTakenValue As String
        Dim ResultSevValue As String
        Dim ResultOccValue As String
        Dim ResultDetValue As String
        Dim ResultRPNValue As String

        Dim FMValue As String

        'row가 잡혀있는 상태의 Class Id가 넘어온다.
        Dim ClassId As Short
        Dim ObjectId As Integer
        ' ClassId and ObjectId come from form fields. IsElementOfFmea below checks that the pair
        ' belongs to this page's FMEA before any object is retrieved.
        ClassId = Request.Form("ClassId")
        ObjectId = Request.Form("ObjectId")

        'textbox나 html control(input)에서는 id값으로서 값을 넘겨받은 것을 Request.Form로써 읽고, 
        'Combo box에서는 id값을 통해 값을 읽을 수 없다.
        FunctionValue = Request.Form("txtFunction")
        FailureModeValue = Request.Form("lstFailureMode")
        EffectOfFailureValue = Request.Form("lstFailureEffect")
        SevValue = Request.Form("lstSev")
        ClassValue = Request.Form("txtClass").Trim
        CauseValue = Request.Form("lstFailureCause")
        OccurValue = Request.Form("lstOccur")
        CurrentControlsValue = Request.Form("txtCurrentControls").Trim
        CurrentControls2Value = Request.Form("txtCurrentControls2").Trim
        DetecValue = Request.Form("lstDetec")
        RPNValue = Request.Form("txtRPN").Trim
        RecomActionValue = Request.Form("txtRecomAction").Trim
        ResponsiblityValue = Request.Form("txtResponsibility").Trim
        TargetComDateValue = Request.Form("txtTargetComDate").Trim
        ActionsTakenValue = Request.Form("txtActionsTaken").Trim
        ResultSevValue = Request.Form("lstResultSev")
        ResultOccValue = Request.Form("lstResultOcc")
        ResultDetValue = Request.Form("lstResultDet")
        ResultRPNValue = Request.Form("txtResultRPN").Trim
        ' FMValue builds the element description from function, failure mode and failure cause
        ' joined by "-". For example, "Seal" with mode "Leak" and cause "Wear" gives
        ' "Seal-Leak-Wear". It is written to TDM_DESCRIPTION once the cause is known.
        FMValue = ""

        Dim fmeaObject As ISmObject
        If Not IsElementOfFmea(ClassId, ObjectId) Then Exit Sub
        fmeaObject = SmSession.ObjectStore.RetrieveObject(ClassId, ObjectId)

        ' The state is compared by its display value with the literal "Released", so this check
        ' depends on that display text. A match shows an alert with the element's FMEA ID and
        ' stops the handler.
        If StrComp(fmeaObject.RetrieveDisplayValue("STATE", 0), "Released") = 0 Then
            ClientScript.RegisterClientScriptBlock(Me.GetType, "SmScript", "<script language='javascript'>alert('" + String.Format(CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.ALERTMSG7", "{0}`s state is released. Can not modify."), fmeaObject.Data.ValueAsString(FmeaIDFieldName)) + "');</script>")
            Exit Sub
        Else
            'Function value update
            If StrComp(FunctionValue, "") = 0 Then
                fmeaObject.Data.ValueAsString("CN_FUNCTION") = fmeaObject.Data.Value("CN_FUNCTION")
                FMValue = fmeaObject.Data.Value("CN_FUNCTION")
            Else
                fmeaObject.Data.ValueAsString("CN_FUNCTION") = FunctionValue
                FMValue = FunctionValue
            End If

            'FailureModeValue
            If StrComp(FailureModeValue, "") = 0 Then
                fmeaObject.Data.ValueAsInteger("CN_FAILURE_MODE") = fmeaObject.Data.Value("CN_FAILURE_MODE")
            Else
                fmeaObject.Data.ValueAsInteger("CN_FAILURE_MODE") = FailureModeValue
            End If
            ' The failure mode object is fetched with the id now on the element, whether just
            ' posted or kept from before, so the description always uses the saved mode.
            failureModeObj = SmSession.ObjectStore.RetrieveObject(fmeaFMLibClass.ClassId, fmeaObject.Data.ValueAsInteger("CN_FAILURE_MODE"))
            failureModeObj.Retrieve()
            FMValue += "-" & failureModeObj.Data.Value("TDM_DESCRIPTION")
            ' End Update

            'EffectOfFailureValue update
            If StrComp(EffectOfFailureValue, "") = 0 Then
                fmeaObject.Data.ValueAsInteger("CN_FAILURE_EFFECT") = fmeaObject.Data.Value("CN_FAILURE_EFFECT")
            Else
                fmeaObject.Data.ValueAsInteger("CN_FAILURE_EFFECT") = EffectOfFailureValue
            End If

            'SevValue update
            If StrComp(SevValue, "") = 0 Then
                ' When no severity is posted, SevValue is replaced by the stored value if that
                ' value is numeric. The RPN below can then be computed from a mix of posted and
                ' stored ratings.
                fmeaObject.Data.ValueAsInteger("CN_SEV") = fmeaObject.Data.Value("CN_SEV")
                If IsNumeric(fmeaObject.Data.Value("CN_SEV")) Then
                    SevValue = CInt(fmeaObject.Data.Value("CN_SEV"))
                Else
                    SevValue = ""
                End If
            Else
                fmeaObject.Data.ValueAsInteger("CN_SEV") = SevValue
            End If

            'ClassValue update
            If StrComp(ClassValue, "") = 0 Then
                fmeaObject.Data.ValueAsString("CN_PROC_NEEDS") = fmeaObject.Data.Value("CN_PROC_NEEDS")
            Else
                fmeaObject.Data.ValueAsString("CN_PROC_NEEDS") = ClassValue
            End If

            'CauseValue update
            If StrComp(CauseValue, "") = 0 Then
                fmeaObject.Data.ValueAsInteger("CN_FAILURE_CAUSE") = fmeaObject.Data.Value("CN_FAILURE_CAUSE")
            Else
                fmeaObject.Data.ValueAsInteger("CN_FAILURE_CAUSE") = CauseValue
            End If
            failureCauseObj = SmSession.ObjectStore.RetrieveObject(fmeaFCLibClass.ClassId, fmeaObject.Data.Value("CN_FAILURE_CAUSE"))
            failureCauseObj.Retrieve()
            FMValue += "-" & failureCauseObj.Data.Value("TDM_DESCRIPTION")
            fmeaObject.Data.ValueAsString("TDM_DESCRIPTION") = FMValue

            'OccurValue update
            If StrComp(OccurValue, "") = 0 Then
                fmeaObject.Data.ValueAsInteger("CN_OCC") = fmeaObject.Data.Value("CN_OCC")
                If IsNumeric(fmeaObject.Data.Value("CN_OCC")) Then
                    OccurValue = CInt(fmeaObject.Data.Value("CN_OCC"))
                Else
                    OccurValue = ""
                End If
            Else
                fmeaObject.Data.ValueAsInteger("CN_OCC") = OccurValue
            End If

            'CurrentControlsValue update
            If StrComp(CurrentControlsValue, "") = 0 Then
                fmeaObject.Data.ValueAsString("CN_CURRENT_CONTROL") = fmeaObject.Data.Value("CN_CURRENT_CONTROL")
            Else
                fmeaObject.Data.ValueAsString("CN_CURRENT_CONTROL") = CurrentControlsValue
            End If

            'CurrentControls2Value update
            If StrComp(CurrentControls2Value, "") = 0 Then
                fmeaObject.Data.ValueAsString("CN_CURRENT_CONTROL2") = fmeaObject.Data.Value("CN_CURRENT_CONTROL2")
            Else
                fmeaObject.Data.ValueAsString("CN_CURRENT_CONTROL2") = CurrentControls2Value
            End If

            'DetecValue update
            If StrComp(DetecValue, "") = 0 Then
                fmeaObject.Data.ValueAsInteger("CN_DET") = fmeaObject.Data.Value("CN_DET")
                If IsNumeric(fmeaObject.Data.Value("CN_DET")) Then
                    DetecValue = CInt(fmeaObject.Data.Value("CN_DET"))
                Else
                    DetecValue = ""
                End If
            Else
                fmeaObject.Data.ValueAsInteger("CN_DET") = DetecValue
            End If

            'RPN update
            If Val(SevValue) > 0 And Val(OccurValue) > 0 And Val(DetecValue) > 0 Then
                ' Reached only when all three ratings are above zero, since Val of an empty string
                ' is 0. For example, 7, 4 and 3 give 84. Otherwise CN_RPN keeps its previous
                ' value.
                fmeaObject.Data.ValueAsInteger("CN_RPN") = CInt(SevValue) * CInt(OccurValue) * CInt(DetecValue)
            End If

            'RecomActionValue update
            If StrComp(RecomActionValue, "") = 0 Then
                fmeaObject.Data.ValueAsString("CN_RECOMMAND_ACTION") = fmeaObject.Data.Value("CN_RECOMMAND_ACTION")
            Else
                fmeaObject.Data.ValueAsString("CN_RECOMMAND_ACTION") = RecomActionValue
            End If

            'ResponsiblityValue update
            If ResponsiblityValue = "" Then
            Else
                fmeaObject.Data.ValueAsString("CN_RESPONSIBILITY") = ResponsiblityValue
            End If

            'TargetComDateValue update
            If TargetComDateValue = "" Then
            Else
                ' The posted date gets " 11:59" appended before conversion and is stored as an OLE
                ' Automation date number through ToOADate.
                fmeaObject.Data.ValueAsDate("CN_DUE_DATE") = CDate(TargetComDateValue + " 11:59").ToOADate
            End If

            'ActionsTaken update
            If StrComp(ActionsTakenValue, "") = 0 Then
                fmeaObject.Data.ValueAsString("CN_TAKEN_ACTION") = fmeaObject.Data.Value("CN_TAKEN_ACTION")
            Else
                fmeaObject.Data.ValueAsString("CN_TAKEN_ACTION") = ActionsTakenValue
            End If

            'ResultSevValue update
            If StrComp(ResultSevValue, "") = 0 Then
                ' An empty revised rating is stored as -2147483647, which AddHeadElements treats
                ' as unset. That value is below zero, so the revised RPN test fails and CN_REV_RPN
                ' gets the same marker.
                ResultSevValue = -2147483647
                fmeaObject.Data.ValueAsInteger("CN_REV_SEV") = ResultSevValue
            Else
                fmeaObject.Data.ValueAsInteger("CN_REV_SEV") = ResultSevValue
            End If


            'ResultOccValue update
            If StrComp(ResultOccValue, "") = 0 Then
                ResultOccValue = -2147483647
                fmeaObject.Data.ValueAsInteger("CN_REV_OCC") = ResultOccValue
            Else
                fmeaObject.Data.ValueAsInteger("CN_REV_OCC") = ResultOccValue
            End If

            'ResultDetValue update
            If StrComp(ResultDetValue, "") = 0 Then
                ResultDetValue = -2147483647
                fmeaObject.Data.ValueAsInteger("CN_REV_DET") = ResultDetValue
            Else
                fmeaObject.Data.ValueAsInteger("CN_REV_DET") = ResultDetValue

            End If

            'ResultRPNValue update
            If CDbl(ResultSevValue) > 0 And CDbl(ResultOccValue) > 0 And CDbl(ResultDetValue) > 0 Then
                ' Reached only when all three revised ratings are above zero. For example, 5, 2
                ' and 2 give a revised RPN of 20.
                fmeaObject.Data.ValueAsInteger("CN_REV_RPN") = CInt(ResultSevValue) * CInt(ResultOccValue) * CInt(ResultDetValue)
            Else
                fmeaObject.Data.ValueAsInteger("CN_REV_RPN") = -2147483647
            End If

            ' UpdateEx with the shared Behavior runs with confirmations off and scripts invoked.
            ' The grid is rebuilt afterwards so the row shows the saved values.
            fmeaObject.UpdateEx(Behavior)

            AddHeadElements()
        End If

        ClientScript.RegisterClientScriptBlock(Me.GetType, "SmScript", "<script language='javascript'>alert('" + CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.ALERTMSG2", "Update completed.") + "');</script>")
    End Sub

    ''' <summary>
    ''' Creates a new element from the posted row editor and links it under fmeaObj. The element
    ''' class follows the FMEA type: the design element class for a design FMEA, the process element
    ''' class otherwise. Only non-empty posted fields are written; the rest keep the values from
    ''' SetDefaultValues.
    ''' </summary>
    Private Sub lbnInsert_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbnInsert.Click
        Dim ElementPartObjectId As String
        Dim FunctionValue As String
        Dim FailureModeValue As String
        Dim EffectOfFailureValue As String
        Dim SevValue As String
        Dim ClassValue As String
        Dim CauseValue As String
        Dim OccurValue As String
        Dim CurrentControlsValue As String
        Dim CurrentControls2Value As String
        Dim DetecValue As String
        Dim RPNValue As String
        Dim RecomActionValue As String
        Dim ResponsiblityValue As String
        Dim TargetComDateValue As String
        Dim ActionsTakenValue As String
        Dim ResultSevValue As String
        Dim ResultOccValue As String
        Dim ResultDetValue As String
        Dim ResultRPNValue As String
        Dim FMValue As String

        ElementPartObjectId = Request.Form("ElementPartObjectId")

        FunctionValue = Request.Form("txtFunction")
        FailureModeValue = Request.Form("lstFailureMode")
        EffectOfFailureValue = Request.Form("lstFailureEffect")
        SevValue = Request.Form("lstSev")
        ClassValue = Request.Form("txtClass").Trim
        CauseValue = Request.Form("lstFailureCause")
        OccurValue = Request.Form("lstOccur")
        CurrentControlsValue = Request.Form("txtCurrentControls").Trim
        CurrentControls2Value = Request.Form("txtCurrentControls2").Trim
        DetecValue = Request.Form("lstDetec")
        RPNValue = Request.Form("txtRPN").Trim
        RecomActionValue = Request.Form("txtRecomAction").Trim
        ResponsiblityValue = Request.Form("txtResponsibility").Trim
        TargetComDateValue = Request.Form("txtTargetComDate").Trim
        ActionsTakenValue = Request.Form("txtActionsTaken").Trim
        ResultSevValue = Request.Form("lstResultSev")
        ResultOccValue = Request.Form("lstResultOcc")
        ResultDetValue = Request.Form("lstResultDet")
        ResultRPNValue = Request.Form("txtResultRPN").Trim
        FMValue = ""

        Dim failureModeObj As ISmObject
        Dim failureCauseObj As ISmObject
        Dim objClassId As Short
        Dim myObjStore As ISmObjectStore
        Dim sampleBehavior As ISmBehavior
        Dim NewObj As ISmObject

        myObjStore = SmSession.ObjectStore

        If FmeaClassId = DFmeaClassId Then
            objClassId = DFmeaElementClassId
        Else
            objClassId = PFmeaElementClassId
        End If

        ' This insert uses its own behavior with scripts off, unlike the shared Behavior used for
        ' updates, which invokes scripts.
        sampleBehavior = myObjStore.DefaultBehavior.Clone
        sampleBehavior.ConfirmOperations = SmApplic.ConfirmOperationEnum.coConfirmNone
        sampleBehavior.InvokeScripts = False

        ' AddAllAttributes and SetDefaultValues prepare a full attribute record before any field
        ' is set. The element id is then taken from the sequence named by FmeaElementSequenceName.
        NewObj = myObjStore.NewObject(objClassId)
        NewObj.AddAllAttributes()
        NewObj.SetDefaultValues()

        NewObj.Data.ValueAsString(FmeaIDFieldName) = CommonModule1.CreateSequence(SmSession, FmeaElementSequenceName)
        If StrComp(ElementPartObjectId, "") <> 0 Then
            'Default 값을 임시로 설정해놓았다.
            NewObj.Data.ValueAsInteger("CN_PART") = ElementPartObjectId
        End If

        If StrComp(FunctionValue, "") <> 0 Then
            NewObj.Data.ValueAsString("CN_FUNCTION") = FunctionValue
            FMValue = FunctionValue
        End If

        If StrComp(FailureModeValue, "") <> 0 Then
            NewObj.Data.ValueAsInteger("CN_FAILURE_MODE") = FailureModeValue
            failureModeObj = SmSession.ObjectStore.RetrieveObject(fmeaFMLibClass.ClassId, FailureModeValue)
            failureModeObj.Retrieve()
            FMValue += "-" & failureModeObj.Data.Value("TDM_DESCRIPTION")
        End If

        If StrComp(EffectOfFailureValue, "") <> 0 Then
            NewObj.Data.ValueAsInteger("CN_FAILURE_EFFECT") = EffectOfFailureValue
        End If

        If StrComp(SevValue, "") <> 0 Then
            NewObj.Data.ValueAsInteger("CN_SEV") = SevValue
        Else
            ' Missing severity, occurrence and detection become -1 so the RPN test below fails.
            ' For example, ratings 6, empty and 2 become 6, -1 and 2 and CN_RPN is not set, while
            ' 6, 3 and 2 give 36.
            SevValue = -1
        End If

        If StrComp(ClassValue, "") <> 0 Then
            NewObj.Data.ValueAsString("CN_PROC_NEEDS") = ClassValue
        End If


        If StrComp(CauseValue, "") <> 0 Then
            NewObj.Data.ValueAsInteger("CN_FAILURE_CAUSE") = CauseValue
            failureCauseObj = SmSession.ObjectStore.RetrieveObject(fmeaFCLibClass.ClassId, CauseValue)
            failureCauseObj.Retrieve()
            FMValue += "-" & failureCauseObj.Data.Value("TDM_DESCRIPTION")
        End If

        ' TDM_DESCRIPTION is set even when FMValue is empty. When the function is empty but a mode
        ' is given, the text starts with "-".
        NewObj.Data.ValueAsString("TDM_DESCRIPTION") = FMValue

        If StrComp(OccurValue, "") <> 0 Then
            NewObj.Data.ValueAsInteger("CN_OCC") = OccurValue
        Else
            OccurValue = -1
        End If

        If StrComp(CurrentControlsValue, "") <> 0 Then
            NewObj.Data.ValueAsString("CN_CURRENT_CONTROL") = CurrentControlsValue
        End If

        If StrComp(CurrentControls2Value, "") <> 0 Then
            NewObj.Data.ValueAsString("CN_CURRENT_CONTROL2") = CurrentControls2Value
        End If

        If StrComp(DetecValue, "") <> 0 Then
            NewObj.Data.ValueAsInteger("CN_DET") = DetecValue
        Else
            DetecValue = -1
        End If

        If CDbl(SevValue) >= 0 And CDbl(OccurValue) >= 0 And CDbl(DetecValue) >= 0 Then
            NewObj.Data.ValueAsInteger("CN_RPN") = CInt(SevValue) * CInt(OccurValue) * CInt(DetecValue)
        End If

        If StrComp(RecomActionValue, "") <> 0 Then
            NewObj.Data.ValueAsString("CN_RECOMMAND_ACTION") = RecomActionValue
        End If

        If StrComp(ResponsiblityValue, "") <> 0 Then
            NewObj.Data.ValueAsString("CN_RESPONSIBILITY") = ResponsiblityValue
        End If

        If TargetComDateValue <> "" Then
            NewObj.Data.ValueAsDate("CN_DUE_DATE") = CDate(TargetComDateValue + " 11:59").ToOADate
        End If

        If StrComp(ActionsTakenValue, "") <> 0 Then
            NewObj.Data.ValueAsString("CN_TAKEN_ACTION") = ActionsTakenValue
        End If

        If StrComp(ResultSevValue, "") <> 0 Then
            NewObj.Data.ValueAsInteger("CN_REV_SEV") = ResultSevValue
        Else
            ResultSevValue = -1
        End If

        If StrComp(ResultOccValue, "") <> 0 Then
            NewObj.Data.ValueAsInteger("CN_REV_OCC") = ResultOccValue
        Else
            ResultOccValue = -1
        End If

        If StrComp(ResultDetValue, "") <> 0 Then
            NewObj.Data.ValueAsInteger("CN_REV_DET") = ResultDetValue
        Else
            ResultDetValue = -1
        End If

        ' Missing revised ratings are -1 at this point, so the else branch stores -2147483647, the
        ' marker AddHeadElements shows as blank.
        If CDbl(ResultSevValue) >= 0 And CDbl(ResultOccValue) >= 0 And CDbl(ResultDetValue) >= 0 Then
            NewObj.Data.ValueAsInteger("CN_REV_RPN") = CInt(ResultSevValue) * CInt(ResultOccValue) * CInt(ResultDetValue)
        Else
            NewObj.Data.ValueAsInteger("CN_REV_RPN") = -2147483647
        End If

        ' USER_ID_MOD is set to the current user's object id before the insert.
        NewObj.Data.ValueAsInteger("USER_ID_MOD") = SmSession.UserMetaInfo.User.ObjectId

        ' The element is inserted first and linked only afterwards. The link uses the hierarchical
        ' link class that the metadata defines between the header's class and the element's class,
        ' and passing Nothing as link data adds no link attributes.
        NewObj.InsertEx(sampleBehavior)
        Dim hierarchicalLinkClassId As Short

        hierarchicalLinkClassId = SmSession.MetaInfo.HierarchicalLinkClassByClasses(fmeaObj.ClassId, NewObj.ClassId)
        Dim LinkToParentData As SmRecList.SmRecord
        Dim linkObj As ISmObject
        LinkToParentData = Nothing
        linkObj = NewObj.LinkToParent(hierarchicalLinkClassId, fmeaObj, LinkToParentData)
        ' Rebuilds the grid so the new element appears with the next row number.
        AddHeadElements()
    End Sub

    ''' <summary>
    ''' Deletes the selected elements. ClassId and ObjectId arrive as comma-separated lists read in
    ''' parallel, so the n-th class id belongs to the n-th object id; "12,12" with "501,502" names
    ''' two elements.
    ''' </summary>
    Private Sub lbnDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbnDelete.Click
        Dim chkID As String
        Dim result As String
        Dim sampleBehavior As ISmBehavior
        Dim InvestChecked() As String
        Dim itemObj As ISmObject
        Dim k As Integer
        Dim nbselect As Integer
        Dim selectedObjectId() As String
        Dim loopStartNum As Integer

        chkID = Request.Form("ClassId")
        InvestChecked = chkID.Split(","c)

        chkID = Request.Form("ObjectId")
        selectedObjectId = chkID.Split(","c)
        k = 0

        ' A blank ObjectId list gives a loop count of zero. Nothing is deleted and no count alert
        ' is shown, though the grid is still rebuilt.
        If Request.Form("ObjectId").Trim = "" Then
            loopStartNum = 0
        Else
            loopStartNum = selectedObjectId.Length
        End If

        ' This Released check is made on the header fmeaObj, not on each element, so a released
        ' FMEA blocks every deletion.
        If StrComp(fmeaObj.RetrieveDisplayValue("STATE", 0), "Released") = 0 Then
            result = String.Format(CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.ALERTMSG7", "{0}`s state is released. Can not modify."), CStr(fmeaObj.Data.Value(FmeaIDFieldName)))
            ClientScript.RegisterClientScriptBlock(Me.GetType, "SmScript", "<script language='javascript'>alert('" + result + "');</script>")
            Exit Sub
        End If

        If loopStartNum > 0 Then
            For nbselect = 0 To loopStartNum - 1
                ' Pairs that are not children of fmeaObj are skipped without counting, so k
                ' reports only the elements actually deleted.
                If Not IsElementOfFmea(CShort(InvestChecked(nbselect)), CInt(selectedObjectId(nbselect))) Then Continue For
                itemObj = SmSession.ObjectStore.RetrieveObject(CShort(InvestChecked(nbselect)), CInt(selectedObjectId(nbselect)))
                ' A fresh behavior is built for each element with scripts off and both
                ' attached-file and operation confirmations disabled, so DeleteEx runs without
                ' prompting.
                sampleBehavior = SmSession.ObjectStore.DefaultBehavior.Clone
                sampleBehavior.InvokeScripts = False
                sampleBehavior.ConfirmAttachedFileDeletion = ConfirmOperationEnum.coConfirmNone
                sampleBehavior.ConfirmOperations = ConfirmOperationEnum.coConfirmNone
                itemObj.DeleteEx(sampleBehavior)
                k = k + 1
            Next

            result = String.Format(CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.ALERTMSG4", "{0} elements deleted."), CStr(k))
            ClientScript.RegisterClientScriptBlock(Me.GetType, "SmScript", "<script language='javascript'>alert('" + result + "');</script>")

        End If

        AddHeadElements()
    End Sub

    ' True when the object is one of this FMEA's elements.
    Private Function IsElementOfFmea(ByVal ClassId As Short, ByVal ObjectId As Integer) As Boolean
        ' Retrieves the children again on each call and scans them linearly, so the delete loop
        ' does one retrieval per selected pair. Both id comparisons are evaluated because And does
        ' not short-circuit.
        Dim Elements As ISmObjects = fmeaObj.RetrieveChildren(Nothing)
        For i As Integer = 0 To Elements.Count - 1
            If Elements(i).ClassId = ClassId And Elements(i).ObjectId = ObjectId Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Saves the header fields from the posted form. The two team fields are required. Vehicle and
    ''' part come from hidden fields and are written only when non-empty. Both dates get " 11:59"
    ''' appended and are stored through ToOADate.
    ''' </summary>
    Private Sub btnSaveHead_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnSaveHead.Click
        Dim errmsg As String

        Dim FMEAValue As String
        Dim carModelValue As String
        Dim PartNoValue As String
        Dim prdctnTargetDateValue As String
        Dim respondingTeamValue As String
        Dim DateToFinishValue As String
        Dim CoreTeamValue As String

        FMEAValue = Request.Form("txtFMEANo")
        carModelValue = Request.Form("hidCarModel").Trim
        prdctnTargetDateValue = Request.Form("txtProductionTargetDate")
        PartNoValue = Request.Form("hidPartNo")
        respondingTeamValue = Request.Form("txtResponsibleTeam").Trim

        ' An empty team value shows AlertMsgAll and stops the handler before anything is written.
        If respondingTeamValue Is DBNull.Value Or respondingTeamValue = "" Then
            Dim teamAlertMsg As New ALertMsg
            teamAlertMsg.Show(AlertMsgAll)
            Exit Sub
        End If

        DateToFinishValue = Request.Form("txtDateToFinish")
        CoreTeamValue = Request.Form("txtCoreTeam").Trim

        If CoreTeamValue Is DBNull.Value Or CoreTeamValue = "" Then
            Dim coreAlertMsg As New ALertMsg
            coreAlertMsg.Show(AlertMsgAll)
            Exit Sub
        End If

        ' The Released check comes after the required-field checks, so a released FMEA with an
        ' empty team field reports the missing field instead.
        If StrComp(fmeaObj.RetrieveDisplayValue("STATE", 0), "Released") = 0 Then
            errmsg = String.Format(CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.ALERTMSG7", "{0}`s state is released. Can not modify."), CStr(fmeaObj.Data.Value(FmeaIDFieldName)))
            ClientScript.RegisterClientScriptBlock(Me.GetType, "SmScript", "<script language='javascript'>alert('" + errmsg + "');</script>")
            Exit Sub
        End If

        If StrComp(carModelValue, "") <> 0 Then
            fmeaObj.Data.ValueAsInteger("CN_VEHICLE") = carModelValue
        End If

        If StrComp(PartNoValue, "") <> 0 Then
            fmeaObj.Data.ValueAsInteger("CN_PART") = PartNoValue
        End If
        fmeaObj.Data.ValueAsString("CN_RESPONSIBLETEAM") = respondingTeamValue
        fmeaObj.Data.ValueAsString("CN_CORETEAM") = CoreTeamValue
        fmeaObj.Data.ValueAsDate("CN_MP_DATE") = CDate(prdctnTargetDateValue + " 11:59").ToOADate
        fmeaObj.Data.ValueAsDate("CN_DUE_DATE") = CDate(DateToFinishValue + " 11:59").ToOADate

        ' The new due date is compared with the creation date by date part. When it is earlier,
        ' the handler alerts and exits before UpdateEx, so the values already set on fmeaObj are
        ' discarded with the page instance and nothing is stored.
        Dim DfCreatedDate As Date
        DfCreatedDate = fmeaObj.Data.Value("CREATION_DATE")

        Dim DfDueDate As Date
        DfDueDate = fmeaObj.Data.Value("CN_DUE_DATE")

        Dim ALertMsg As New ALertMsg
        If DfDueDate.Date < DfCreatedDate.Date Then
            ALertMsg.Show("Finish date is earlier than Production Target Date.")
            flag = 1
            ALertMsg = Nothing
            Exit Sub
        End If

        ' Stores the header through the shared Behavior, with confirmations off and scripts on.
        fmeaObj.UpdateEx(Behavior)
        ALertMsg.Show("update complete")

    End Sub

End Class
