Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports SmarTeam.Std.Interop.SmarTeam.SmFinder
Imports SmarTeam.Std.Interop.SmarTeam.SmVault
Imports SmarTeam.Std.Interop.SmarTeam.SmGlobal
Imports SmarTeam.Std.Interop.SmarTeam.SmApp.IApplication
Imports SmarTeam.Std.Foundation.SmNativeApplication
Imports SmarTeam.Std.Foundation
Imports System.Data

''' <summary>
''' Web page that loads one FMEA object chosen by the query string. It fills the header labels from
''' that object's fields and builds the element table from its children, translating every caption
''' through the NLS helper. The button click posts client-built content back, which is then handed
''' to FMEAViewExcel.aspx through the session.
''' </summary>
Public Class FMEAExport
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Taken from SessionUtility at the start of every request; every object, class and lookup read
    ''' on this page goes through it.
    ''' </summary>
    Private SmSession As SmSession
    Private objID As Long
    Private userClass As ISmClass
    Private eBomClass As ISmClass
    Private partDescClass As ISmClass
    Private partClass As ISmClass

    ''' <summary>
    ''' Assigned in Page_Load from the cid query value: the design FMEA pair when cid matches
    ''' DFmeaClassId, otherwise the process FMEA pair.
    ''' </summary>
    Private fmeaClass, fmeaElementClass As ISmClass
    ''' <summary>
    ''' Loaded in Page_Load before AddHeader and AddHeadElements run; both methods read it without
    ''' checking for Nothing, so that order must be kept.
    ''' </summary>
    Private fmeaObj As ISmObject
    Private copyTargetProject As ISmObject
    Private ManagerObject As ISmObject
    Private usersAssignedObjects() As ISmObject
    Private UserAssignedCnt As Integer
    Private copyEBOMObjectsLinking As ISmObjects
    Private copyChaJongObj As ISmObject
    Private copyPartNameObj As ISmObject
    Private managerName As String
    Private usersAssigned As String

    Private FMEAHeaerUpdate As Boolean
    Private FMEAElementUpdate As Boolean
    Private Chajong() As String
    Private SelectedChajong As String


    ''' <summary>
    ''' Real attribute name behind the logical name FMEA_ID, resolved through GetRealName so the
    ''' header reads the configured column.
    ''' </summary>
    Private FmeaIDFieldName As String
    ''' <summary>
    ''' Lookup classes whose ClassId is used in AddHeadElements to load the failure mode, effect and
    ''' cause objects that an element refers to by id.
    ''' </summary>
    Private fmeaFMLibClass, fmeaFELibClass, fmeaFCLibClass As ISmClass
    Private QueryDef As ISmQueryDefinition
    Private nbChildren As Integer
    Private Behavior As ISmBehavior
    Private SimpleQuery As ISmSimpleQuery
    Private MasterTable As String
    Private sqlStr As String
    Private recCnt As Integer
    ''' <summary>
    ''' Class ids resolved once per request from logical names; FmeaSodClassId feeds every severity,
    ''' occurrence and detection lookup in the element loop.
    ''' </summary>
    Private VehicleClassId As Short
    Private FmeaSodClassId As Short
    Private PartNameClass As ISmClass
    Private DFmeaClassId As Short
    Private DFmeaElementClassId As Short
    Private PFmeaElementClassId As Short

    ''' <summary>
    ''' Passed to every APQPGetTranslatedMessage call together with a key and a default text.
    ''' </summary>
    Dim MyNlsUtility As SmarTeam.Std.Foundation.NlsUtility
    ''' <summary>
    ''' Filled by AddHeadElements with one row per FMEA child, bound to rptFMEAElements and stored
    ''' in the session under "dtFMEAElements".
    ''' </summary>
    Protected dtFMEAElements As DataTable

#Region " Web Form Designer Generated Code "

    Protected WithEvents lblTitle As System.Web.UI.WebControls.Label
    Protected WithEvents lblFMEANo As System.Web.UI.WebControls.Label
    Protected WithEvents lblResponsibleTeam As System.Web.UI.WebControls.Label
    Protected WithEvents lblCarModel As System.Web.UI.WebControls.Label
    Protected WithEvents lblDataToFinish As System.Web.UI.WebControls.Label
    Protected WithEvents lblProductionTargetDate As System.Web.UI.WebControls.Label
    Protected WithEvents lblCoreTeam As System.Web.UI.WebControls.Label
    Protected WithEvents lblPartNo As System.Web.UI.WebControls.Label
    Protected WithEvents lblPartName As System.Web.UI.WebControls.Label
    Protected WithEvents rptFMEAElements As System.Web.UI.WebControls.Repeater
    Protected WithEvents btnExcel As System.Web.UI.WebControls.ImageButton
    Protected WithEvents lblHead1 As System.Web.UI.WebControls.Label
    Protected WithEvents lblHead3 As System.Web.UI.WebControls.Label
    Protected WithEvents lblHead9 As System.Web.UI.WebControls.Label
    Protected WithEvents lblHead11 As System.Web.UI.WebControls.Label
    Protected WithEvents lblHead12 As System.Web.UI.WebControls.Label
    Protected WithEvents lblHead13 As System.Web.UI.WebControls.Label
    Protected WithEvents lblHead14 As System.Web.UI.WebControls.Label
    Protected WithEvents lblHead15 As System.Web.UI.WebControls.Label
    Protected WithEvents lblHead2 As System.Web.UI.WebControls.Label
    Protected WithEvents lblHead5 As System.Web.UI.WebControls.Label
    Protected WithEvents lblHead10 As System.Web.UI.WebControls.Label
    Protected WithEvents lblHead4 As System.Web.UI.WebControls.Label
    Protected WithEvents lblHead7 As System.Web.UI.WebControls.Label
    Protected WithEvents lblHead6 As System.Web.UI.WebControls.Label
    Protected WithEvents lblHead8 As System.Web.UI.WebControls.Label
    Protected WithEvents lblGridHead1 As System.Web.UI.WebControls.Label
    Protected WithEvents lblGridHead3 As System.Web.UI.WebControls.Label
    Protected WithEvents lblGridHead4 As System.Web.UI.WebControls.Label
    Protected WithEvents lblGridHead5 As System.Web.UI.WebControls.Label
    Protected WithEvents lblGridHead6 As System.Web.UI.WebControls.Label
    Protected WithEvents lblGridHead7 As System.Web.UI.WebControls.Label
    Protected WithEvents lblGridHead8 As System.Web.UI.WebControls.Label
    Protected WithEvents lblGridHead9 As System.Web.UI.WebControls.Label
    Protected WithEvents lblGridHead10 As System.Web.UI.WebControls.Label
    Protected WithEvents lblGridHead11 As System.Web.UI.WebControls.Label
    Protected WithEvents lblGridHead12 As System.Web.UI.WebControls.Label
    Protected WithEvents lblGridHead13 As System.Web.UI.WebControls.Label
    Protected WithEvents lblGridHead15 As System.Web.UI.WebControls.Label
    Protected WithEvents lblGridHead16 As System.Web.UI.WebControls.Label
    Protected WithEvents lblGridHead17 As System.Web.UI.WebControls.Label
    Protected WithEvents lblGridHead18 As System.Web.UI.WebControls.Label
    Protected WithEvents lblGridHead19 As System.Web.UI.WebControls.Label
    Protected WithEvents lblGridHead20 As System.Web.UI.WebControls.Label
    Protected WithEvents lblGridHead21 As System.Web.UI.WebControls.Label
    Protected WithEvents lblGridHead22 As System.Web.UI.WebControls.Label
    Protected WithEvents lblRPN As System.Web.UI.WebControls.Label

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Runs on every request in this order: no-cache headers, session, license check, class
    ''' resolution, query string, title choice, label captions, FMEA object load, and, on the first
    ''' request only, header and table filling.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Response.AppendHeader("Cache-Control", "no-cache")
        Response.AppendHeader("Expires", "-1")
        Response.AppendHeader("Pragma", "no-cache")

        SmSession = SmarTeam.Std.Foundation.SessionUtility.SmSession

        SmSession = SmarTeam.Std.Foundation.SessionUtility.SmSession
        ' Any result other than this exact literal registers an alert that includes the returned
        ' text and closes the window; Exit Sub then skips everything below, so no label or table
        ' is filled.
        Dim result As String = LicenseModule.IsItOK2(SmSession, SmSession.UserMetaInfo.UserLogin)
        If result <> "iTiSoK" Then
            Me.ClientScript.RegisterClientScriptBlock(Me.GetType(), "SmScript", "<script language='javascript'>alert('" + CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "LBLLICENSE", "It is failed to get license.") + " : " + result + "'); self.close();</script>")
            Exit Sub
        End If

        FmeaIDFieldName = CommonModule1.GetRealName(SmSession, "FMEA_ID")

        ' Every class is looked up through GetRealName, so the logical names here must exist in
        ' the mapping or SmClassByName gets an unmapped name.
        userClass = SmSession.MetaInfo.SmClassByName(CommonModule1.GetRealName(SmSession, "USERS_CLASS"))
        eBomClass = SmSession.MetaInfo.SmClassByName(CommonModule1.GetRealName(SmSession, "PRODUCT_CLASS"))
        partClass = SmSession.MetaInfo.SmClassByName(CommonModule1.GetRealName(SmSession, "PARTS_CLASS"))
        fmeaFMLibClass = SmSession.MetaInfo.SmClassByName(CommonModule1.GetRealName(SmSession, "FAILURE_MODE_LOOKUP"))
        fmeaFELibClass = SmSession.MetaInfo.SmClassByName(CommonModule1.GetRealName(SmSession, "FAILURE_EFFECT_LOOKUP"))
        fmeaFCLibClass = SmSession.MetaInfo.SmClassByName(CommonModule1.GetRealName(SmSession, "FAILURE_CAUSE_LOOKUP"))
        MasterTable = SmSession.MetaInfo.SmClassByName(CommonModule1.GetRealName(SmSession, "MASTER_CLASS")).TableName
        VehicleClassId = SmSession.MetaInfo.SmClassByName(CommonModule1.GetRealName(SmSession, "VEHICLE_LOOKUP")).ClassId
        FmeaSodClassId = SmSession.MetaInfo.SmClassByName(CommonModule1.GetRealName(SmSession, "FMEASOD_LOOKUP")).ClassId
        PartNameClass = SmSession.MetaInfo.SmClassByName(CommonModule1.GetRealName(SmSession, "PARTNAME_LOOKUP"))
        DFmeaClassId = SmSession.MetaInfo.SmClassByName(CommonModule1.GetRealName(SmSession, "DFMEA_CLASS")).ClassId
        DFmeaElementClassId = SmSession.MetaInfo.SmClassByName(CommonModule1.GetRealName(SmSession, "DFMEA_ELEMENT_CLASS")).ClassId
        PFmeaElementClassId = SmSession.MetaInfo.SmClassByName(CommonModule1.GetRealName(SmSession, "PFMEA_ELEMENT_CLASS")).ClassId

        ' Query values are converted implicitly: a missing key becomes 0, and a non-numeric value
        ' raises an InvalidCastException before any data is read.
        Dim requestedObjId As Integer = Request.QueryString.Item("oid")
        Dim classId As Short = Request.QueryString.Item("cid")
        Dim DorP As String = Request.QueryString.Item("nb")

        ' Only a cid equal to the design FMEA class id selects the design classes and title; every
        ' other value, including 0 from a missing cid, takes the process branch.
        If classId = DFmeaClassId Then
            fmeaClass = SmSession.MetaInfo.SmClassByName(CommonModule1.GetRealName(SmSession, "DFMEA_CLASS"))
            fmeaElementClass = SmSession.MetaInfo.SmClassByName(CommonModule1.GetRealName(SmSession, "DFMEA_ELEMENT_CLASS"))
            lblTitle.Text = CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGEFMEACHART.LBLTITLE", "Potential Failure Mode And Effects Analysis (Design FMEA)")
        Else
            fmeaClass = SmSession.MetaInfo.SmClassByName(CommonModule1.GetRealName(SmSession, "PFMEA_CLASS"))
            fmeaElementClass = SmSession.MetaInfo.SmClassByName(CommonModule1.GetRealName(SmSession, "PFMEA_ELEMENT_CLASS"))
            lblTitle.Text = CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGEFMEACHART.LBLTITLE2", "Potential Failure Mode And Effects Analysis (Process FMEA)")
        End If

        lblRPN.Text = CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGEDFMEACHART.LBLRPN", "* RPN (Risk Priority Number)")
        lblHead1.Text = CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLHEAD1", "FMEA NO")
        lblHead2.Text = CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLHEAD2", "Car Model")
        lblHead3.Text = CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLHEAD3", "Responsible Team")
        ' The "\n" in these texts is a literal backslash-n, since VB strings have no escapes;
        ' Replace turns it into "<br>" so a translated caption can break across lines in the HTML.
        lblHead4.Text = Replace(CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLHEAD4", "Production\nTarget Date"), "\n", "<br>")
        lblHead5.Text = CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLHEAD5", "Date To Finish")
        lblHead6.Text = CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLHEAD6", "Part No.")
        lblHead7.Text = CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLHEAD7", "Core Team")
        lblHead8.Text = CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLHEAD8", "Part Name")
        lblHead9.Text = CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLHEAD9", "Revision")
        lblHead10.Text = CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLHEAD10", "First Issue")
        lblHead11.Text = CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLHEAD11", "DateKK")
        lblHead12.Text = CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLHEAD12", "Major Revision")
        lblHead13.Text = CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLHEAD13", "Prepared(Sign/Date)")
        lblHead14.Text = CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLHEAD14", "Checked(Sign/Date)")
        lblHead15.Text = CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLHEAD15", "Approved(Sign/Date)")

        ' Two translations are joined with "/\n" before the replace, so the cell shows the first
        ' text with a slash and the second on the next line.
        lblGridHead1.Text = Replace(CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLGRIDHEAD1", "Item") + "/\n" + CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLGRIDHEAD2", "Function"), "\n", "<br>")
        lblGridHead3.Text = Replace(CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLGRIDHEAD3", "Potential\nEffect(S) Of\nMode"), "\n", "<br>")
        lblGridHead4.Text = Replace(CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLGRIDHEAD4", "Potential\nEffect(S) Of\nFailure"), "\n", "<br>")
        lblGridHead5.Text = CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLGRIDHEAD5", "Sev")
        lblGridHead6.Text = CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLGRIDHEAD6", "Class")
        lblGridHead7.Text = Replace(CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLGRIDHEAD7", "Potential\nCause(S)/\nMechanism(S)\nOf Failure"), "\n", "<br>")
        lblGridHead8.Text = CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLGRIDHEAD8", "Occur")
        lblGridHead9.Text = Replace(CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLGRIDHEAD9", "Current\nDesign\nControls"), "\n", "<br>")
        lblGridHead10.Text = CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLGRIDHEAD10", "Detec")
        lblGridHead11.Text = CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLGRIDHEAD11", "R.P.N.")
        lblGridHead12.Text = Replace(CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLGRIDHEAD12", "Recommended\nAction(S)"), "\n", "<br>")
        ' Responsibility and target completion date share one header, matching the TargetComDate
        ' column, which holds the responsibility text followed by the due date.
        lblGridHead13.Text = Replace(CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLGRIDHEAD13", "Responsibility") + "\n" + CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLGRIDHEAD14", "Target\nCompletion Date"), "\n", "<br>")
        lblGridHead15.Text = CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLGRIDHEAD15", "Action Results")
        lblGridHead16.Text = Replace(CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLGRIDHEAD16", "Actions\nTaken"), "\n", "<br>")
        lblGridHead17.Text = CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLGRIDHEAD17", "Sev")
        lblGridHead18.Text = CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLGRIDHEAD18", "Occ")
        lblGridHead19.Text = CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLGRIDHEAD19", "Det")
        lblGridHead20.Text = CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLGRIDHEAD20", "R.P.N.")
        lblGridHead21.Text = Replace(CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLGRIDHEAD21", "Prevention"), "\n", "<br>")
        lblGridHead22.Text = Replace(CommonModule1.APQPGetTranslatedMessage(MyNlsUtility, "PAGESATDFMEAREPORT.LBLGRIDHEAD22", "Detection"), "\n", "<br>")

        ' Clicking the image button first runs the client function fnSetContent; btnExcel_Click
        ' then reads the form field "content" from that postback.
        btnExcel.Attributes.Add("onclick", "fnSetContent()")

        ' Loaded on every request, postbacks included, from the cid and oid query values.
        fmeaObj = SmSession.ObjectStore.RetrieveObject(classId, requestedObjId)


        ' Header and table are filled only on the first request; on a postback, such as the Excel
        ' click, they are not rebuilt here.
        If Me.IsPostBack = False Then
            Call AddHeader()
            Call AddHeadElements()
        End If
    End Sub

    ''' <summary>
    ''' Fills the header labels from fmeaObj. Reference fields hold object ids, where a negative id
    ''' means no reference and leaves the label blank; date fields keep only their text up to the
    ''' first space.
    ''' </summary>
    Private Sub AddHeader()
        ' EncodeText HTML-encodes the value, so markup stored in a field shows as text in the
        ' page.
        lblFMEANo.Text = EncodeText(fmeaObj.Data.Value(FmeaIDFieldName))


        Dim cls As Integer
        Dim obj As ISmObject
        Dim partObj As ISmObject
        Dim objIDLong As Long
        Dim txtTemp As String
        Dim txtDueDateY, txtDueDateM, txtDueDateD, txtTargetDateY, txtTargetDateM, txtTargetDateD As String
        Dim objPartId As Long

        ''''-----------Car Model Setting----------------------''''''''''
        objIDLong = fmeaObj.Data.Value("CN_VEHICLE")
        cls = Nothing
        obj = SmSession.ObjectStore.RetrieveObject(cls, objIDLong)
        ' A negative vehicle id means none is set, so no lookup is made and the label gets a
        ' single space.
        If objIDLong < 0 Then
            lblCarModel.Text = " "
        Else
            ' The object is fetched by the vehicle lookup class and id, then Retrieve loads its
            ' data before TDM_DESCRIPTION is read.
            obj = SmSession.ObjectStore.RetrieveObject(VehicleClassId, objIDLong) ''''차종 리뷰 설정
            obj.Retrieve()
            lblCarModel.Text = EncodeText(obj.Data.Value("TDM_DESCRIPTION"))
        End If

        ''''-----------Due Date Setting----------------------''''''''''
        txtTemp = Trim(fmeaObj.Data.Value("CN_DUE_DATE"))
        ' Keeps the text before the first space, so a value shaped like "YYYY-MM-DD hh:mm:ss"
        ' becomes "YYYY-MM-DD". With no space, InStr returns 0 and Left(..., 0) gives "", so the
        ' label ends up empty.
        txtTemp = Trim(Left(txtTemp, InStr(1, txtTemp, " ")))

        ' When the leading token equals this fixed literal, the label is cleared; any other token
        ' is shown as it is.
        If txtTemp = "¿ÀÀü" Then
            txtTemp = ""
        Else
            ' The Mid positions (1 for 4, 6 for 2, 9 for 2) expect a YYYY-MM-DD layout.
            txtDueDateY = Trim(Mid(txtTemp, 1, 4))
            txtDueDateM = Trim(Mid(txtTemp, 6, 2))
            txtDueDateD = Trim(Mid(txtTemp, 9, 2))
        End If
        lblDataToFinish.Text = EncodeText(txtTemp)

        ''''-----------Target Date Setting----------------------
        txtTemp = Trim(fmeaObj.Data.Value("CN_MP_DATE"))
        ' Same cut at the first space and the same literal check as the due date, applied to
        ' CN_MP_DATE for the production target date label.
        txtTemp = Trim(Left(txtTemp, InStr(1, txtTemp, " ")))
        If txtTemp = "¿ÀÀü" Then
            txtTemp = ""
        Else
            txtTargetDateY = Trim(Mid(txtTemp, 1, 4))
            txtTargetDateM = Trim(Mid(txtTemp, 6, 2))
            txtTargetDateD = Trim(Mid(txtTemp, 9, 2))
        End If
        lblProductionTargetDate.Text = EncodeText(txtTemp)

        ''''-----------Part No Setting----------------------''''''''''
        objPartId = fmeaObj.Data.Value("CN_PART")

        ' A negative part id leaves the part number empty and the part name as a single space;
        ' otherwise both come from the part object loaded through partClass.
        If objPartId < 0 Then
            lblPartNo.Text = ""
            lblPartName.Text = " "
        Else
            partObj = SmSession.ObjectStore.RetrieveObject(partClass.ClassId, objPartId)
            partObj.Retrieve()
            lblPartNo.Text = EncodeText(partObj.Data.Value("CN_PART_NUMBER"))
            lblPartName.Text = EncodeText(partObj.Data.Value("TDM_DESCRIPTION"))
        End If

        ' The team fields go through ValueAsString rather than Value, so their string form comes
        ' from the data object itself before encoding.
        lblResponsibleTeam.Text = EncodeText(fmeaObj.Data.ValueAsString("CN_RESPONSIBLETEAM"))
        lblCoreTeam.Text = EncodeText(fmeaObj.Data.ValueAsString("CN_CORETEAM"))


    End Sub

    ''' <summary>
    ''' Builds one table row per child of fmeaObj. Id fields are resolved to descriptions through
    ''' lookup classes, SOD values are matched against the FmeaSodClassId lookup list, and text is
    ''' HTML-encoded. The finished table is bound to the repeater and saved in the session.
    ''' </summary>
    Private Sub AddHeadElements()
        dtFMEAElements = New DataTable("tblFMEAElements")
        ' Rows below are written by these column names. DataRow lookup by name falls back to a
        ' case-insensitive match, which is how "cause" further down reaches the "Cause" column.
        dtFMEAElements.Columns.Add("No", GetType(Integer))
        dtFMEAElements.Columns.Add("Item", GetType(String))
        dtFMEAElements.Columns.Add("FailureMode", GetType(String))
        dtFMEAElements.Columns.Add("EffectOfFailure", GetType(String))
        dtFMEAElements.Columns.Add("Sev", GetType(String))
        dtFMEAElements.Columns.Add("Class", GetType(String))
        dtFMEAElements.Columns.Add("Cause", GetType(String))
        dtFMEAElements.Columns.Add("Occur", GetType(String))
        dtFMEAElements.Columns.Add("CurrentControls", GetType(String))
        dtFMEAElements.Columns.Add("CurrentControls2", GetType(String))
        dtFMEAElements.Columns.Add("Detec", GetType(String))
        dtFMEAElements.Columns.Add("RPN", GetType(String))
        dtFMEAElements.Columns.Add("RecomAction", GetType(String))
        ' Despite its name, this column first gets the responsibility text and then, on a new
        ' line, the formatted due date.
        dtFMEAElements.Columns.Add("TargetComDate", GetType(String)) ''''Responsibility
        dtFMEAElements.Columns.Add("ActionsTaken", GetType(String)) ''''ActionsTaken
        dtFMEAElements.Columns.Add("ResultSev", GetType(String))
        dtFMEAElements.Columns.Add("ResultOcc", GetType(String))
        dtFMEAElements.Columns.Add("ResultDet", GetType(String))
        dtFMEAElements.Columns.Add("ResultRPN", GetType(String))
        ' ClassId and ObjectId keep each row tied to its stored element object.
        dtFMEAElements.Columns.Add("ClassId", GetType(Short))
        dtFMEAElements.Columns.Add("ObjectId", GetType(Integer))

        Dim intTemp As Long
        Dim intTempClass, intTempObj As Integer
        Dim fmeaChildrenObjs As ISmObjects
        Dim calculatedChild, objectList As ISmObject
        Dim i, j As Integer
        Dim longTemp As Long
        Dim SodLookupList As ISmLookUpObjects
        Dim rowTemp As DataRow
        Dim txtTemp As String

        QueryDef = Nothing

        ' Children are fetched with QueryDef set to Nothing, and their count decides whether any
        ' rows are built.
        fmeaChildrenObjs = fmeaObj.RetrieveChildren(QueryDef)
        nbChildren = fmeaChildrenObjs.Count

        ' With no children the table stays empty but is still bound and stored, so the repeater
        ' renders only its fixed parts.
        If nbChildren <> 0 Then
            Dim tempOneItem As ISmObject

            For i = 0 To nbChildren - 1

                ' Each child is cloned and the copy is retrieved, so the fields below are read
                ' from a fully loaded object.
                tempOneItem = fmeaChildrenObjs.Item(i).Clone()
                tempOneItem.Retrieve()
                rowTemp = dtFMEAElements.NewRow()

                ' Row numbers start at 1: child index 0 becomes No = 1.
                rowTemp.Item("No") = i + 1 ''''Index
                ''''Item Field Setting

                intTempObj = tempOneItem.Data.Value("CN_PART")
                ' A negative part id leaves Item as ""; otherwise it is the part's encoded
                ' description.
                If intTempObj < 0 Then
                    rowTemp.Item("Item") = ""
                Else
                    objectList = SmSession.ObjectStore.RetrieveObject(partClass.ClassId, intTempObj)
                    objectList.Retrieve()
                    rowTemp.Item("Item") = EncodeText(objectList.Data.Value("TDM_DESCRIPTION"))
                End If

                ' Only the function text is encoded; the "<br>" before it stays raw so it renders
                ' as a line break. With no part, Item becomes "<br>" plus the function.
                If StrComp(tempOneItem.Data.Value("CN_FUNCTION"), "") <> 0 Then
                    rowTemp.Item("Item") += "<br>" & EncodeText(tempOneItem.Data.Value("CN_FUNCTION"))
                End If

                ''''FailureMode Field Setting
                longTemp = tempOneItem.Data.Value("CN_FAILURE_MODE")
                ' Failure mode, effect and cause each hold an id into their own lookup class. A
                ' negative id shows a single space; otherwise the lookup object is loaded and its
                ' description shown.
                If longTemp < 0 Then
                    rowTemp.Item("FailureMode") = " "
                Else
                    calculatedChild = SmSession.ObjectStore.RetrieveObject(fmeaFMLibClass.ClassId, longTemp)
                    calculatedChild.Retrieve()
                    rowTemp.Item("FailureMode") = EncodeText(calculatedChild.Data.Value("TDM_DESCRIPTION"))
                End If


                ''''Effect Field Setting
                longTemp = tempOneItem.Data.Value("CN_FAILURE_EFFECT")
                If longTemp < 0 Then
                    rowTemp.Item("EffectOfFailure") = " "
                Else
                    calculatedChild = SmSession.ObjectStore.RetrieveObject(fmeaFELibClass.ClassId, longTemp)
                    calculatedChild.Retrieve()
                    rowTemp.Item("EffectOfFailure") = EncodeText(calculatedChild.Data.Value("TDM_DESCRIPTION"))
                End If


                ''''Sev Field Setting
                intTemp = tempOneItem.Data.Value("CN_SEV")
                ' CN_SEV holds a lookup id. The SOD list is fetched and scanned for an entry with
                ' the same Id, and that entry's DisplayName is shown. If no entry matches, the
                ' cell stays DBNull, which EncodeText or the repeater renders as empty.
                If intTemp < 0 Then
                    rowTemp.Item("Sev") = " "
                Else
                    intTempClass = FmeaSodClassId
                    ' The lookup list is fetched again for each SOD field of each row, six times
                    ' per element.
                    SodLookupList = SmSession.ObjectStore.GetLookUpList(intTempClass)
                    For j = 0 To SodLookupList.Count - 1
                        If intTemp = SodLookupList(j).Id Then
                            rowTemp.Item("Sev") = EncodeText(SodLookupList(j).DisplayName)
                        End If
                    Next
                End If


                ''''Class Field Setting
                rowTemp.Item("Class") = EncodeText(tempOneItem.Data.Value("CN_PROC_NEEDS"))


                ''''Cause Field Setting
                longTemp = tempOneItem.Data.Value("CN_FAILURE_CAUSE")
                If longTemp < 0 Then
                    ' The lowercase "cause" resolves to the "Cause" column through the
                    ' case-insensitive name match described where the columns are added.
                    rowTemp.Item("cause") = " "
                Else
                    calculatedChild = SmSession.ObjectStore.RetrieveObject(fmeaFCLibClass.ClassId, longTemp)
                    calculatedChild.Retrieve()
                    rowTemp.Item("cause") = EncodeText(calculatedChild.Data.Value("TDM_DESCRIPTION"))
                End If


                ''''Occur Field Setting
                intTemp = tempOneItem.Data.Value("CN_OCC")
                If intTemp < 0 Then
                    rowTemp.Item("Occur") = " "
                Else
                    intTempClass = FmeaSodClassId
                    SodLookupList = SmSession.ObjectStore.GetLookUpList(intTempClass)
                    For j = 0 To SodLookupList.Count - 1
                        If intTemp = SodLookupList(j).Id Then
                            rowTemp.Item("Occur") = EncodeText(SodLookupList(j).DisplayName)
                            Exit For
                        End If
                    Next

                End If

                ''''CurrentControls Field Setting
                rowTemp.Item("CurrentControls") = EncodeText(tempOneItem.Data.Value("CN_CURRENT_CONTROL"))
                rowTemp.Item("CurrentControls2") = EncodeText(tempOneItem.Data.Value("CN_CURRENT_CONTROL2"))


                ''''Detec Field Setting
                intTemp = tempOneItem.Data.Value("CN_DET")
                If intTemp < 0 Then
                    rowTemp.Item("Detec") = " "
                Else
                    intTempClass = FmeaSodClassId
                    SodLookupList = SmSession.ObjectStore.GetLookUpList(intTempClass)
                    For j = 0 To SodLookupList.Count - 1
                        If intTemp = SodLookupList(j).Id Then
                            rowTemp.Item("Detec") = EncodeText(SodLookupList(j).DisplayName)
                            Exit For
                        End If
                    Next

                End If

                ''''RPN Field Setting
                rowTemp.Item("RPN") = EncodeText(tempOneItem.Data.Value("CN_RPN"))


                ''''RecomAction Field Setting
                rowTemp.Item("RecomAction") = EncodeText(tempOneItem.Data.Value("CN_RECOMMAND_ACTION"))


                ''''Responsibility Field Setting
                rowTemp.Item("TargetComDate") = EncodeText(tempOneItem.Data.Value("CN_RESPONSIBILITY"))


                ''''Target Completion Date Field Setting
                If Not tempOneItem.Data.Value("CN_DUE_DATE") Is System.DBNull.Value Then
                    txtTemp = Trim(tempOneItem.Data.Value("CN_DUE_DATE"))
                Else
                    txtTemp = ""
                End If

                ' Dates with year 1, the minimum DateTime value, are treated as unset and skipped.
                ' Other dates are formatted with zero padding: month 3 gives Right("03", 2) =
                ' "03", month 11 gives Right("011", 2) = "11". The result is built only from
                ' numbers and is appended unencoded after "<br>".
                If IsDate(txtTemp) Then
                    If Year(txtTemp) <> 1 Then
                        rowTemp.Item("TargetComDate") += "<br>" + CStr(Year(txtTemp)) & "-" & Right("0" & Month(txtTemp), 2) & "-" & Right("0" & Day(txtTemp), 2)
                    End If
                End If


                ''''ActionsTaken Field Setting
                rowTemp.Item("ActionsTaken") = EncodeText(tempOneItem.Data.Value("CN_TAKEN_ACTION"))


                ''''ResultSev Field Setting
                intTemp = tempOneItem.Data.Value("CN_REV_SEV")
                ' The revised severity, occurrence and detection use the same SOD lookup match as
                ' the first ratings; a negative id shows a single space.
                If intTemp < 0 Then
                    rowTemp.Item("ResultSev") = " "
                Else
                    intTempClass = FmeaSodClassId
                    SodLookupList = SmSession.ObjectStore.GetLookUpList(intTempClass)
                    For j = 0 To SodLookupList.Count - 1
                        If intTemp = SodLookupList(j).Id Then
                            rowTemp.Item("ResultSev") = EncodeText(SodLookupList(j).DisplayName)
                            Exit For
                        End If
                    Next
                End If


                ''''ResultOcc Field Setting
                intTemp = tempOneItem.Data.Value("CN_REV_OCC")
                If intTemp < 0 Then
                    rowTemp.Item("ResultOcc") = " "
                Else
                    intTempClass = FmeaSodClassId
                    SodLookupList = SmSession.ObjectStore.GetLookUpList(intTempClass)
                    For j = 0 To SodLookupList.Count - 1
                        If intTemp = SodLookupList(j).Id Then
                            rowTemp.Item("ResultOcc") = EncodeText(SodLookupList(j).DisplayName)
                            Exit For
                        End If
                    Next
                End If


                ''''ResultDet Field Setting
                intTemp = tempOneItem.Data.Value("CN_REV_DET")
                If intTemp < 0 Then
                    rowTemp.Item("ResultDet") = " "
                Else
                    intTempClass = FmeaSodClassId
                    SodLookupList = SmSession.ObjectStore.GetLookUpList(intTempClass)
                    For j = 0 To SodLookupList.Count - 1
                        If intTemp = SodLookupList(j).Id Then
                            rowTemp.Item("ResultDet") = EncodeText(SodLookupList(j).DisplayName)
                            Exit For
                        End If
                    Next
                End If

                ''''ResultRPN Field Setting
                If tempOneItem.Data.Value("CN_REV_RPN") < 0 Then
                    rowTemp.Item("ResultRPN") = " "
                Else
                    rowTemp.Item("ResultRPN") = EncodeText(tempOneItem.Data.Value("CN_REV_RPN"))
                End If


                rowTemp.Item("ClassId") = tempOneItem.ClassId
                rowTemp.Item("ObjectId") = tempOneItem.ObjectId

                dtFMEAElements.Rows.Add(rowTemp)

            Next
        End If

        ' Binding happens even when the table is empty; the session copy lets a later request
        ' reuse the same rows without reading the store again.
        Me.rptFMEAElements.DataSource = dtFMEAElements
        Me.rptFMEAElements.DataBind()
        Session.Item("dtFMEAElements") = dtFMEAElements
    End Sub

    ''' <summary>
    ''' Convert.ToString turns Nothing and DBNull into "" before HtmlEncode, so empty fields give an
    ''' empty string rather than an error.
    ''' </summary>
    Private Function EncodeText(ByVal value As Object) As String
        Return HttpUtility.HtmlEncode(Convert.ToString(value))
    End Function

    ''' <summary>
    ''' Builds a relation query with the given class in role "S" and the link class in role "L",
    ''' then returns what RetrieveRelations on basicObj finds for that query.
    ''' </summary>
    Function getObjectsGLink(ByVal basicObj As ISmObject, ByVal classIDlinked As Long, ByVal linkClassId As Long) As ISmObjects
        Dim qyINC As ISmQueryDefinition = Nothing
        'preparing the query
        qyINC = basicObj.ObjectStore.NewQueryDefinition()

        With qyINC.Roles
            .Add(classIDlinked, "S")
            .Add(linkClassId, "L")
        End With

        getObjectsGLink = basicObj.RetrieveRelations(qyINC)

    End Function


    ''''Excel 출력 부분
    Private Sub btnExcel_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnExcel.Click
        ' Takes the HTML posted in the form field "content" and stores it in the session under
        ' "DFMEA_Excel", so the content travels through the session rather than the URL. The
        ' startup script then points the ifrTemp frame at FMEAViewExcel.aspx.
        Dim incomingString As String

        incomingString = Request.Form("content")
        Session.Item("DFMEA_Excel") = incomingString
        ClientScript.RegisterStartupScript(Me.GetType(), "SmScript", "<script language='javascript'>ifrTemp.location.href='FMEAViewExcel.aspx';</script>")

    End Sub
End Class
