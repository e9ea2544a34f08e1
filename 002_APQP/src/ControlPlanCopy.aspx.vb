Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Foundation.Specialized

Imports System.Runtime.InteropServices.Marshal
Imports System.Web.UI.WebControls

''' <summary>
''' Web page that copies control plans from one project to another. The user picks a project group,
''' then a source project inside it. The page shows that project's control plan headers, items and
''' elements as a tree of checkboxes. When the user starts the copy, each checked branch is copied
''' under the target project named in the query string.
''' </summary>
Public Class ControlPlanCopy
    Inherits System.Web.UI.Page
    Protected SmObject As ISmObject
    ''' <summary>
    ''' Taken from SessionUtility on every request in Page_Load. Every handler and copy routine
    ''' below reads metadata and objects through it.
    ''' </summary>
    Protected SmSession As ISmSession


    Dim sAlertMsg5 As String

    ''' <summary>
    ''' Class ids are looked up again on every request in Page_Load. ASP.NET raises Load before
    ''' control events, so the selection and click handlers can rely on these being filled.
    ''' PjtClassId and ProjectUnityClassId are read from the same logical name, so they hold the
    ''' same id.
    ''' </summary>
    Dim ControlPlanPjtRelClsId, PjtClassId As Short
    Dim ControlPlanClassId, ControlPlanHeaderClassId, ControlPlanItemClassId, ControlPlanElementClassId As Short
    Dim ProjectGroupClassId, ProjectUnityClassId As Short

    ''' <summary>
    ''' Physical table names, used to build the raw SQL join of project relations to control plan
    ''' rows in cboSourceProject_SelectedIndexChanged.
    ''' </summary>
    Dim RelTableName, ControlPlanTableName As String

    Dim ProjectsClass As ISmClass

    Dim ProjectsName As String

    Dim ProcessFlowClass As ISmClass
    Dim CharacteristicsClass As ISmClass

    ''' <summary>
    ''' Only CopyItem uses this sequence for new CN_ID values. CopyHeader and CopyElement pass the
    ''' literal sequence name "ControlPlan ID" instead.
    ''' </summary>
    Dim ControlPlanSequenceName As String
    Dim MyNlsUtility As NlsUtility
    ''' <summary>
    ''' Set by CopyHeader to the header it creates. It is a field rather than a local so the error
    ''' handler there can reach the object being built.
    ''' </summary>
    Dim NewControlPlanHead As ISmObject
    ''' <summary>
    ''' Prepared at the end of Page_Load. It is passed to every InsertEx, LinkToChildEx and
    ''' AddToDesktopEx call, so the copy runs with confirmations switched off and scripts invoked.
    ''' </summary>
    Dim Behavior As ISmBehavior
    ''' <summary>
    ''' Scratch row and cell shared by the Add* rendering routines. Each routine assigns a new
    ''' instance before filling it, so nothing carries over between rows.
    ''' </summary>
    Dim row As TableRow
    Dim cell As TableCell


    ''' <summary>
    ''' Protected so the page markup, which derives from this class, can read the localized text.
    ''' </summary>
    Protected ProgressMsg As String

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object
#End Region
    'Declare constant for no errors occured when rendering the page
    Protected Const ERR_NONE = 0

    'Declare constant for general errors
    Protected Const ERR_GEN = 1


    Protected sAlertMsg1 As String
    Protected sAlertMsg2 As String

    ''' <summary>
    ''' The project named by the oid and cid query values. New headers are linked to it, and it is
    ''' left out of the source project list so a project is never offered as its own source.
    ''' </summary>
    Protected TargetProject As ISmObject
    ''' <summary>
    ''' Set each time a source project is resolved from the second dropdown.
    ''' </summary>
    Protected SourceProject As ISmObject

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Runs on every request, postbacks included. It fills the metadata fields and Behavior that
    ''' the event handlers and copy routines depend on.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Turns off browser and proxy caching so the tree always reflects current data.
        Response.AddHeader("Cache-Control", "no-cache")
        Response.AddHeader("Expires", "-1")
        Response.AddHeader("Pragma", "no-cache")

        ' The onclick handlers return the client function's result. A false result stops the
        ' postback, so the server click runs only after the client check passes.
        btnStart.Attributes.Add("onclick", "return fnStart()")
        btnCancel.Attributes.Add("onclick", "return fnCancel()")

        Dim OID As Long
        Dim cid As Integer
        Dim node As String

        ' A non-numeric oid or cid makes the conversion throw before the zero check below is
        ' reached.
        OID = CLng(Request.QueryString("oid"))
        cid = CInt(Request.QueryString("cid"))

        node = Request.QueryString("nb")

        ' When either id converts to zero, the reply is a 400 status. Response.End stops the rest
        ' of the page from running.
        If OID = 0 Or cid = 0 Then
            Response.StatusCode = 400
            Response.End()
        End If

        lblPageSubject.Text = APQPGetTranslatedMessage(MyNlsUtility, "PAGECONTROLPLANCOPY.PAGESUBJECT", "Control Plan Copy")
        lblPageNav.Text = APQPGetTranslatedMessage(MyNlsUtility, "PAGECONTROLPLANCOPY.PAGESUBJECT", "Control Plan Copy")
        ' The nb value comes from the query string, so it is HTML-encoded before it becomes the
        ' breadcrumb prefix. For example, nb "Projects" gives "Projects>Control Plan".
        If node <> "" Then lblPageNav.Text = Server.HtmlEncode(node) & ">" & lblPageNav.Text

        lblSourceProject.Text = APQPGetTranslatedMessage(MyNlsUtility, "PAGECONTROLPLANCOPY.LBLSOURCEPROJECT", "Source Project")
        lblProjectGroup.Text = APQPGetTranslatedMessage(MyNlsUtility, "PAGECONTROLPLANCOPY.LBLPROJECTGROUP", "Project Group")
        lblProject.Text = APQPGetTranslatedMessage(MyNlsUtility, "PAGECONTROLPLANCOPY.LBLPROJECT", "Project")
        lblTargetProject.Text = APQPGetTranslatedMessage(MyNlsUtility, "PAGECONTROLPLANCOPY.LBLTARGETPROJECT", "Target Project")
        lblProjectID.Text = APQPGetTranslatedMessage(MyNlsUtility, "PAGECONTROLPLANCOPY.LBLPROJECTID", "Project ID")
        lblProjectName.Text = APQPGetTranslatedMessage(MyNlsUtility, "PAGECONTROLPLANCOPY.LBLPROJECTNAME", "Project Name")
        lblList.Text = APQPGetTranslatedMessage(MyNlsUtility, "PAGECONTROLPLANCOPY.LBLLIST", "Control Plan")

        sAlertMsg1 = APQPGetTranslatedMessage(MyNlsUtility, "PAGECONTROLPLANCOPY.ALERTMSG1", "Control Plan copy?")
        sAlertMsg2 = APQPGetTranslatedMessage(MyNlsUtility, "PAGECONTROLPLANCOPY.ALERTMSG2", "Select object to copy.")
        ProgressMsg = APQPGetTranslatedMessage(MyNlsUtility, "PAGECONTROLPLANCOPY.PROGRESSMSG", "Copy control plan...")

        Dim sValResult As String

        SmSession = SessionUtility.SmSession

        SmSession = SessionUtility.SmSession

        ' Only the exact string "iTiSoK" lets the page proceed. Any other result is shown in a
        ' license alert and the window closes. In that branch none of the class ids, table names
        ' or Behavior are assigned.
        sValResult = IsItOK2(SmSession, SmSession.UserMetaInfo.UserLogin)
        If sValResult <> "iTiSoK" Then
            ClientScript.RegisterClientScriptBlock(Me.GetType, "SmScript", "<script language='javascript'>alert('" & APQPGetTranslatedMessage(MyNlsUtility, "LBLLICENSE", "") & " : " & sValResult & "'); self.close();</script>")
        Else
            SmSession.GlobalData.Value("PRJ_LINK") = "NO"

            ProjectsName = GetRealName(SmSession, "PRJ_NAME")

            ' Real class names come from GetRealName, which maps logical keys to the configured
            ' names. Each class is then resolved through the session metadata to get its id.
            ControlPlanPjtRelClsId = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "CP_PROJECTS_RELATION")).ClassId
            PjtClassId = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PROJECT_UNITY_CLASS")).ClassId

            ControlPlanClassId = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "CP_CLASS")).ClassId
            ControlPlanHeaderClassId = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "CP_HEADER_CLASS")).ClassId
            ControlPlanItemClassId = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "CP_ITEM_CLASS")).ClassId
            ControlPlanElementClassId = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "CP_ELEMENT_CLASS")).ClassId
            ProjectGroupClassId = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PROJECT_GROUP_CLASS")).ClassId
            ProjectUnityClassId = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PROJECT_UNITY_CLASS")).ClassId

            ' Both table names feed the SQL join that finds the headers linked to a project.
            RelTableName = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "CP_PROJECTS_RELATION")).TableName
            ControlPlanTableName = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "CP_CLASS")).TableName

            ProjectsClass = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PROJECTS_CLASS"))

            ProcessFlowClass = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PROCESSFLOW_LOOKUP"))

            CharacteristicsClass = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "CP_CHARACTERRISTICS"))
            ControlPlanSequenceName = GetRealName(SmSession, "CP_SEQUENCE")

            ' The class id is narrowed to Short with CShort, so a cid above 32767 throws. Retrieve
            ' loads the attributes that the labels at the end of Page_Load read.
            TargetProject = SmSession.ObjectStore.RetrieveObject(CShort(cid), OID)

            TargetProject.Retrieve()

            SmSession.GlobalData.Value("SELECTED_OBJECT_ID") = TargetProject.ObjectId

            ' The group list is built only on the first request. On postback the dropdown keeps
            ' its items from view state, so the user's selection survives.
            If Not IsPostBack Then
                Dim SimpleQuery As ISmSimpleQuery
                Dim QueryString As String
                Dim RecCnt As Integer

                SimpleQuery = SmSession.ObjectStore.NewSimpleQuery
                SimpleQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct

                'sQuery을 정의한다

                QueryString = "select " & GetRealName(SmSession, "PRJ_CODE") & ", " & ProjectsName _
                            & " from " & ProjectsClass.TableName

                QueryString = QueryString & " where class_id = " & ProjectGroupClassId
                QueryString = QueryString & " order by 2"

                SimpleQuery.SelectStatement = QueryString
                SimpleQuery.Run()

                RecCnt = SimpleQuery.QueryResult.RecordCount

                Dim i As Integer

                cboSourceGroup.Items.Clear()

                If RecCnt > 0 Then
                    For i = 0 To RecCnt - 1
                        cboSourceGroup.Items.Add(SimpleQuery.QueryResult.Value(GetRealName(SmSession, "PRJ_CODE"), i) & " , " & SimpleQuery.QueryResult.Value(ProjectsName, i))
                    Next

                    ' The first group is selected, and the handler is called directly to fill the
                    ' project list and tree on the first view. The handler does not use its sender
                    ' or event arguments, so Nothing is passed.
                    cboSourceGroup.SelectedIndex = 0
                    cboSourceGroup_SelectedIndexChanged(Nothing, Nothing)
                End If

            End If

            lblDestProjectID.Text = TargetProject.Data.Value(GetRealName(SmSession, "PRJ_CODE"))
            lblDestProjectName.Text = TargetProject.Data.Value(ProjectsName)


            ' The cloned behavior turns confirmations off so no prompt is raised on the server. It
            ' also makes the store run scripts on insert and link.
            Behavior = SmSession.ObjectStore.DefaultBehavior.Clone
            Behavior.ConfirmOperations = ConfirmOperationEnum.coConfirmNone
            Behavior.InvokeScripts = True

        End If

    End Sub

    ''' <summary>
    ''' Resolves the selected group back to its object and fills the source project list from that
    ''' group's subtree. It then selects the first project, which builds the checkbox tree.
    ''' </summary>
    Private Sub cboSourceGroup_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboSourceGroup.SelectedIndexChanged
        Dim txtstring As String
        Dim CodeStr() As String
        Dim oid As Long
        Dim SimpleQuery As ISmSimpleQuery
        Dim ProjectGroupObj As ISmObject

        ' The code is the text before the first comma. For example, "PG01 , Body" gives "PG01".
        ' Text without a comma is ignored.
        CodeStr = Split(cboSourceGroup.SelectedItem.Text, ",")
        If CodeStr.Length > 1 Then
            If Not (CodeStr(0) Is Nothing) Then
                txtstring = "select object_id from " & ProjectsClass.TableName _
                & " where " & GetRealName(SmSession, "PRJ_CODE") & " = '" & Trim(CodeStr(0)).Replace("'", "''") & "'"

                SimpleQuery = SmSession.ObjectStore.NewSimpleQuery
                SimpleQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct

                SimpleQuery.SelectStatement = txtstring
                SimpleQuery.Run()

                cboSourceProject.Items.Clear()

                If SimpleQuery.QueryResult.RecordCount > 0 Then
                    ' If several rows share the code, only the first row's object id is used.
                    oid = CLng(SimpleQuery.QueryResult.Value("OBJECT_ID", 0))

                    ProjectGroupObj = SmSession.ObjectStore.RetrieveObject(ProjectsClass.ClassId, oid)

                    'Comment : 프로젝트 리스트를 찾는다
                    Dim parents As String
                    Dim level As String

                    ' "." is the root of the path text. Each nested group name is appended to it
                    ' as the tree is walked.
                    parents = "."
                    level = GetAllProjects(ProjectGroupObj, cboSourceProject, parents, TargetProject.ObjectId)

                End If

                ' With at least one project listed, the first one is selected and its control
                ' plans are rendered. With none, the tree is not touched.
                If cboSourceProject.Items.Count <> 0 Then
                    cboSourceProject.SelectedIndex = 0
                    cboSourceProject_SelectedIndexChanged(Nothing, Nothing)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Depth-first walk of a group's children. A child of the project unity class is added to the
    ''' list as "path / Name , Code", unless it is the target project. Any other child is treated as
    ''' a subgroup: its cn_PROJECT_NM is appended to the path and the walk recurses into it. For
    ''' example, root "." with subgroup "Body" holding project "Door" coded "P1" adds ". / Body /
    ''' Door , P1".
    ''' </summary>
    Function GetAllProjects(ByVal TempObject As ISmObject, ByRef ProjectsList As DropDownList, ByVal Parents As String, ByVal TargetID As Long) As Integer
        Dim objs As ISmObjects
        Dim obj As Object
        Dim i As Integer
        Dim vResult As Integer
        Dim vParents As String

        objs = TempObject.RetrieveChildren()
        If objs.Count = 0 Then
            vResult = 0
        End If

        If objs.Count > 0 Then
            For i = 0 To CInt(objs.Count - 1)
                obj = objs(i)
                ' The full object is retrieved to read its data. The recursion still passes the
                ' child entry obj, whose RetrieveChildren drives the next level.
                Dim NewObj As Object = SmSession.ObjectStore.RetrieveObject(obj.ClassId, obj.ObjectId)

                If obj.ClassId = ProjectUnityClassId Then
                    If TargetID <> NewObj.ObjectId Then
                        ProjectsList.Items.Add(Parents & " / " & NewObj.Data.ValueAsString(ProjectsName) & " , " & NewObj.Data.ValueAsString(GetRealName(SmSession, "PRJ_CODE")))
                    End If
                Else
                    vParents = Parents + " / " + NewObj.Data.ValueAsString("cn_PROJECT_NM")
                    vResult = GetAllProjects(obj, ProjectsList, vParents, TargetID)
                End If
            Next i

            vResult = 1
        End If

    End Function

    ''' <summary>
    ''' Adds one full-width header row. Every header checkbox shares the name "Head" and carries the
    ''' header OBJECT_ID as its value. Browsers post checked boxes with the same name as one
    ''' comma-joined list, which btnStart_Click splits. The description is HTML-encoded.
    ''' </summary>
    Private Sub AddControlPlanHeader(ByVal CPHeaderObj As ISmObject)

        row = New TableRow
        cell = New TableCell
        row.BackColor = Drawing.Color.FromArgb(230, 237, 240)

        cell.ColumnSpan = 10
        cell.Text = "<input type='checkbox' id='Head" & CPHeaderObj.Data.Value("OBJECT_ID") & "' name='Head' value='" & CPHeaderObj.Data.Value("OBJECT_ID") _
                & "' onclick=fnClick('H')>" & CPHeaderObj.Data.Value("CN_FMEA_NO") & " " & Server.HtmlEncode(Convert.ToString(CPHeaderObj.Data.Value("TDM_DESCRIPTION")))

        row.Cells.Add(cell)

        tblControlPlan.Rows.Add(row)
    End Sub

    ''' <summary>
    ''' Renders each child item of a header, followed at once by that item's elements. The table
    ''' order is therefore header, item, its elements, next item. Each item checkbox is named "Item"
    ''' plus the header id, so the click handler can read the checked items per header. poid records
    ''' the parent id for the client script.
    ''' </summary>
    Private Sub AddControlPlanItem(ByVal CPHeaderObj As ISmObject)

        Dim SmObjs As ISmObjects
        Dim i As Integer
        Dim NewSmObj As ISmObject
        Dim ProcessFlowid As Integer
        Dim ObjCnt As Integer
        Dim ProcessFlowObj As ISmObject

        SmObjs = CPHeaderObj.RetrieveChildren()

        ObjCnt = SmObjs.Count


        If ObjCnt <> 0 Then
            For i = 0 To ObjCnt - 1
                ' A clone of each child is retrieved so all its attributes are loaded before they
                ' are read.
                NewSmObj = SmObjs.Item(i).Clone
                NewSmObj.Retrieve()

                row = New TableRow
                cell = New TableCell

                cell.ColumnSpan = 10
                cell.Style.Add("padding-left", "50px")
                row.BackColor = Drawing.Color.FromName("#F6F8FA")

                cell.Text = "<input type='checkbox' id='Item" & NewSmObj.Data.Value("OBJECT_ID") & "' name='Item" _
                        & CPHeaderObj.Data.Value("OBJECT_ID") & "' poid='" & CPHeaderObj.Data.Value("OBJECT_ID") _
                        & "' value='" & NewSmObj.Data.Value("OBJECT_ID") _
                        & "' onclick=fnClick('T')>"

                ' CN_PROCESS_FLOW holds the object id of a process-flow lookup object. A negative
                ' id leaves the name blank. Otherwise the lookup object is retrieved and its
                ' TDM_NAME is shown.
                ProcessFlowid = NewSmObj.Data.Value("CN_PROCESS_FLOW")

                If ProcessFlowid < 0 Then

                    cell.Text += " &nbsp; "

                Else

                    ProcessFlowObj = SmSession.ObjectStore.RetrieveObject(ProcessFlowClass.ClassId, ProcessFlowid)
                    ProcessFlowObj.Retrieve()

                    cell.Text += " &nbsp; " & ProcessFlowObj.Data.Value("TDM_NAME")

                End If

                cell.Text += " &nbsp; " & NewSmObj.Data.Value("CN_NAME")
                cell.Text += " &nbsp; " & NewSmObj.Data.Value("CN_FACILITIES")
                row.Cells.Add(cell)

                tblControlPlan.Rows.Add(row)

                AddControlPlanElement(NewSmObj)

            Next
        End If

    End Sub

    ''' <summary>
    ''' Renders each element of an item as a row of seven cells: characteristic with checkbox,
    ''' special, specification, evaluation technique, frequency, control method and responsible.
    ''' Checkbox names are "Element" plus the item id, matching the form key the click handler reads
    ''' for each copied item.
    ''' </summary>
    Private Sub AddControlPlanElement(ByVal CPItemObj As ISmObject)

        Dim SmObjs As ISmObjects
        Dim i As Integer
        Dim NewSmObj As ISmObject
        Dim CharacteristicsID As Long
        Dim ObjCnt As Integer
        Dim CharacteristicsObj As ISmObject

        SmObjs = CPItemObj.RetrieveChildren()

        ObjCnt = SmObjs.Count

        If ObjCnt <> 0 Then
            For i = 0 To ObjCnt - 1
                NewSmObj = SmObjs.Item(i).Clone
                NewSmObj.Retrieve()

                row = New TableRow
                row.BackColor = Drawing.Color.White

                cell = New TableCell

                cell.Width = Unit.Percentage(20)

                cell.Wrap = False
                cell.Style.Add("padding-left", "100px")
                cell.Width = Unit.Percentage(16)
                cell.Text = "<input type='checkbox' id='Element" & NewSmObj.Data.Value("OBJECT_ID") & "' name='Element" _
                        & CPItemObj.Data.Value("OBJECT_ID") & "' poid='" & CPItemObj.Data.Value("OBJECT_ID") _
                        & "' value='" & NewSmObj.Data.Value("OBJECT_ID") _
                        & "' onclick=fnClick('E')>"

                ' A negative characteristic id leaves the name blank. Otherwise the name is read
                ' from the characteristics class object with that id.
                CharacteristicsID = CLng(NewSmObj.Data.Value("CN_CHARACTERISTICS"))
                If CharacteristicsID < 0 Then
                    cell.Text += " &nbsp; "

                Else

                    CharacteristicsObj = SmSession.ObjectStore.RetrieveObject(CharacteristicsClass.ClassId, CharacteristicsID)
                    CharacteristicsObj.Retrieve()

                    cell.Text += " &nbsp; " & CharacteristicsObj.Data.Value("TDM_NAME")

                End If

                row.Cells.Add(cell)

                cell = New TableCell
                cell.Width = Unit.Percentage(14)
                cell.Text = NewSmObj.Data.Value("CN_SPECIAL")
                row.Cells.Add(cell)

                cell = New TableCell
                cell.Width = Unit.Percentage(14)
                cell.Text = NewSmObj.Data.Value("CN_SPECIFICATION")
                row.Cells.Add(cell)

                cell = New TableCell
                cell.Width = Unit.Percentage(14)
                cell.Text = NewSmObj.Data.Value("CN_EVALUATION_MEASUREMENT_TE")
                row.Cells.Add(cell)

                cell = New TableCell
                cell.Width = Unit.Percentage(14)
                cell.Text = NewSmObj.Data.Value("CN_FREQUENCY")
                row.Cells.Add(cell)

                cell = New TableCell
                cell.Width = Unit.Percentage(14)
                cell.Text = NewSmObj.Data.Value("CN_CONTROL_METHOD")
                row.Cells.Add(cell)

                cell = New TableCell
                cell.Width = Unit.Percentage(10)
                ' The responsible id is resolved to a name through the process-flow lookup class.
                ' A negative id shows a non-breaking space.
                CharacteristicsID = CLng(NewSmObj.Data.Value("CN_RESPONSIBLE"))

                If CharacteristicsID < 0 Then

                    cell.Text = "&nbsp;"

                Else

                    CharacteristicsObj = SmSession.ObjectStore.RetrieveObject(ProcessFlowClass.ClassId, CharacteristicsID)
                    CharacteristicsObj.Retrieve()

                    cell.Text = CharacteristicsObj.Data.Value("TDM_NAME")

                End If
                row.Cells.Add(cell)


                tblControlPlan.Rows.Add(row)

            Next

        End If
    End Sub

    ''' <summary>
    ''' Finds the selected source project, then lists every control plan header linked to it and
    ''' renders each header with its items and elements.
    ''' </summary>
    Private Sub cboSourceProject_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles cboSourceProject.SelectedIndexChanged
        Dim txtstring As String
        Dim CodeStr() As String
        Dim ClassId As Short
        Dim oid As Integer
        Dim SimpleQuery As ISmSimpleQuery
        Dim TempObj As ISmObject

        ClassId = ProjectUnityClassId

        If Not (cboSourceProject.SelectedItem Is Nothing) Then
            CodeStr = Split(cboSourceProject.SelectedItem.Text, ",")

            If CodeStr.Length > 1 Then
                If Not (CodeStr(1) Is Nothing) Then

                    ClassId = ProjectUnityClassId
                    txtstring = "select object_id from " & ProjectsClass.TableName _
                            & " where " & GetRealName(SmSession, "PRJ_CODE") & " = '" & Trim(CodeStr(UBound(CodeStr))).Replace("'", "''") & "'"

                    SimpleQuery = SmSession.ObjectStore.NewSimpleQuery
                    SimpleQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
                    SimpleQuery.SelectStatement = txtstring
                    SimpleQuery.Run()

                    If SimpleQuery.QueryResult.RecordCount > 0 Then

                        oid = CInt(SimpleQuery.QueryResult.Value("OBJECT_ID", 0))
                        SourceProject = SmSession.ObjectStore.RetrieveObject(ClassId, oid)
                        ' The join keeps relation rows of the control plan to project relation
                        ' class that have a header on side 1 and this project on side 2. It
                        ' matches side 1 to control plan rows, which yields the headers linked to
                        ' the project.
                        txtstring = "select b.OBJECT_ID, b.CN_ID, b.TDM_DESCRIPTION"
                        txtstring = txtstring & " FROM " & RelTableName & " a, " & ControlPlanTableName & " b"
                        txtstring = txtstring & " WHERE a.CLASS_ID = " & ControlPlanPjtRelClsId
                        txtstring = txtstring & " AND a.CLASS_ID1 = " & ControlPlanHeaderClassId
                        txtstring = txtstring & " AND a.CLASS_ID2 = " & PjtClassId
                        txtstring = txtstring & " AND a.OBJECT_ID2 = " & oid
                        txtstring = txtstring & " AND b.OBJECT_ID = a.OBJECT_ID1"

                        SimpleQuery = SmSession.ObjectStore.NewSimpleQuery
                        SimpleQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct

                        SimpleQuery.SelectStatement = txtstring
                        SimpleQuery.Run()

                        Dim RecCnt As Integer
                        Dim i As Integer

                        RecCnt = SimpleQuery.QueryResult.RecordCount


                        If RecCnt > 0 Then
                            For i = 0 To RecCnt - 1
                                ' Headers are rendered in the order the query returns them. Each
                                ' header's items and elements follow it before the next header.
                                TempObj = SmSession.ObjectStore.RetrieveObject(ControlPlanHeaderClassId, CInt(SimpleQuery.QueryResult.Value("OBJECT_ID", i)))
                                AddControlPlanHeader(TempObj)

                                AddControlPlanItem(TempObj)
                            Next
                        End If
                    End If
                    SimpleQuery.QueryResult.Clear()
                    SimpleQuery = Nothing
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Creates a new header of the same class as the source, with defaults and a fresh CN_ID from
    ''' the "ControlPlan ID" sequence. It copies the listed attributes, inserts the header, and
    ''' links it to TargetProject through the control plan to project relation. Any runtime error
    ''' jumps to the handler, which fails the new object's operation and returns Nothing. The click
    ''' handler then skips every item under that header.
    ''' </summary>
    Private Function CopyHeader(ByVal ControlPlanHeadObj As ISmObject) As ISmObject

        On Error GoTo ErrorHandler
        ' 헤더복사
        NewControlPlanHead = SmSession.ObjectStore.NewObject(ControlPlanHeadObj.ClassId)
        NewControlPlanHead.AddAllAttributes()
        NewControlPlanHead.SetDefaultValues()

        NewControlPlanHead.Data.Value("CN_ID") = CreateSequence(SmSession, "ControlPlan ID")
        NewControlPlanHead.Data.Value("TDM_DESCRIPTION") = ControlPlanHeadObj.Data.Value("TDM_DESCRIPTION")

        NewControlPlanHead.Data.Value("CN_STAGE") = ControlPlanHeadObj.Data.Value("CN_STAGE")
        NewControlPlanHead.Data.Value("CN_CAR_MODEL") = ControlPlanHeadObj.Data.Value("CN_CAR_MODEL")
        NewControlPlanHead.Data.Value("CN_SUPPLIER_CODE") = ControlPlanHeadObj.Data.Value("CN_SUPPLIER_CODE")
        NewControlPlanHead.Data.Value("CN_CUSTOMER_ENGINEERING_APPR") = ControlPlanHeadObj.Data.Value("CN_CUSTOMER_ENGINEERING_APPR")
        NewControlPlanHead.Data.Value("CN_CUSTOMER_QUALITY_APPROVAL") = ControlPlanHeadObj.Data.Value("CN_CUSTOMER_QUALITY_APPROVAL")

        NewControlPlanHead.Data.Value("CN_CORE_TEAM") = ControlPlanHeadObj.Data.Value("CN_CORE_TEAM")
        NewControlPlanHead.Data.Value("CN_PART") = ControlPlanHeadObj.Data.Value("CN_PART")

        NewControlPlanHead.InsertEx(Behavior)

        LinkProjectNTaget(TargetProject, NewControlPlanHead, ControlPlanPjtRelClsId, Behavior)

        Return NewControlPlanHead

ErrorHandler:
        NewControlPlanHead.FailOperation()
        Return Nothing

    End Function

    ''' <summary>
    ''' Adds the target object to the project through AddToDesktopEx with the given link class. The
    ''' link class id is narrowed with CShort, and the two returned objects are not used.
    ''' </summary>
    Public Sub LinkProjectNTaget(ByVal projectObj As ISmObject, ByVal targetObj As ISmObject, ByVal plinkClassId As Long, ByVal pLBehavior As ISmBehavior)

        Dim pLProjObj As ISmObject
        Dim pLTargetObj As ISmObject

        targetObj.AddToDesktopEx(projectObj, CShort(plinkClassId), pLBehavior, pLProjObj, pLTargetObj)

    End Sub

    ''' <summary>
    ''' Creates a copy of the item with a new CN_ID from the configured sequence. CN_NO is
    ''' renumbered from No, the zero-based position among the checked items, so the third checked
    ''' item gets "3" whatever its source number was. The item is inserted first and then linked
    ''' under the new header through the header-to-item hierarchical link class. On error, the
    ''' operation fails and the method returns Nothing.
    ''' </summary>
    Private Function CopyItem(ByVal ControlPlanHeadObj As ISmObject, ByVal ControlPlanItemObj As ISmObject, ByVal No As Integer) As ISmObject

        On Error GoTo ErrorHandler

        ' 품목 복사
        Dim NewControlPlanItem As ISmObject

        NewControlPlanItem = SmSession.ObjectStore.NewObject(ControlPlanItemClassId)
        NewControlPlanItem.AddAllAttributes()
        NewControlPlanItem.SetDefaultValues()

        NewControlPlanItem.Data.ValueAsString("CN_ID") = CreateSequence(SmSession, ControlPlanSequenceName)
        NewControlPlanItem.Data.Value("TDM_DESCRIPTION") = ControlPlanItemObj.Data.Value("TDM_DESCRIPTION")

        NewControlPlanItem.Data.ValueAsString("CN_NO") = No + 1
        NewControlPlanItem.Data.Value("CN_PROCESS_FLOW") = ControlPlanItemObj.Data.Value("CN_PROCESS_FLOW")
        NewControlPlanItem.Data.Value("CN_NAME") = ControlPlanItemObj.Data.Value("CN_NAME")
        NewControlPlanItem.Data.Value("CN_FACILITIES") = ControlPlanItemObj.Data.Value("CN_FACILITIES")

        Dim LinkId As Long
        Dim DefaultValue As Object

        LinkId = SmSession.MetaInfo.HierarchicalLinkClassByClasses(ControlPlanHeaderClassId, ControlPlanItemClassId)

        DefaultValue = Nothing
        NewControlPlanItem.InsertEx(Behavior)

        Dim dummy As ISmObject

        dummy = ControlPlanHeadObj.LinkToChildEx(CShort(LinkId), NewControlPlanItem, DefaultValue, Behavior)

        Return NewControlPlanItem

ErrorHandler:
        NewControlPlanItem.FailOperation()
        Return Nothing
    End Function

    ''' <summary>
    ''' Works like CopyItem one level down. CN_NO is renumbered from the element's position among
    ''' the checked elements, and the element is linked under the new item. Because this is a Sub, a
    ''' failure only fails the element's operation and the loop goes on with the next element.
    ''' </summary>
    Private Sub CopyElement(ByVal ControlPlanItemObj As ISmObject, ByVal ControlPlanElementObj As ISmObject, ByVal No As Integer)

        On Error GoTo ErrorHandler

        ' 전개복사
        Dim NewControlPlanElement As ISmObject

        NewControlPlanElement = SmSession.ObjectStore.NewObject(ControlPlanElementClassId)
        NewControlPlanElement.AddAllAttributes()
        NewControlPlanElement.SetDefaultValues()

        NewControlPlanElement.Data.ValueAsString("CN_ID") = CreateSequence(SmSession, "ControlPlan ID")
        NewControlPlanElement.Data.Value("TDM_DESCRIPTION") = ControlPlanElementObj.Data.Value("TDM_DESCRIPTION")

        NewControlPlanElement.Data.Value("CN_NO") = CStr(No + 1)
        NewControlPlanElement.Data.Value("CN_CHARACTERISTICS") = ControlPlanElementObj.Data.Value("CN_CHARACTERISTICS")
        NewControlPlanElement.Data.Value("CN_NAME") = ControlPlanElementObj.Data.Value("CN_NAME")
        NewControlPlanElement.Data.Value("CN_SPECIAL") = ControlPlanElementObj.Data.Value("CN_SPECIAL")
        NewControlPlanElement.Data.Value("CN_SPECIFICATION") = ControlPlanElementObj.Data.Value("CN_SPECIFICATION")
        NewControlPlanElement.Data.Value("CN_EVALUATION_MEASUREMENT_TE") = ControlPlanElementObj.Data.Value("CN_EVALUATION_MEASUREMENT_TE")
        NewControlPlanElement.Data.Value("CN_FREQUENCY") = ControlPlanElementObj.Data.Value("CN_FREQUENCY")
        NewControlPlanElement.Data.Value("CN_CONTROL_METHOD") = ControlPlanElementObj.Data.Value("CN_CONTROL_METHOD")
        NewControlPlanElement.Data.Value("CN_RESPONSIBLE") = ControlPlanElementObj.Data.Value("CN_RESPONSIBLE")
        NewControlPlanElement.Data.Value("CN_REACTION_PLAN") = ControlPlanElementObj.Data.Value("CN_REACTION_PLAN")
        NewControlPlanElement.Data.Value("CN_REMARKS") = ControlPlanElementObj.Data.Value("CN_REMARKS")

        Dim LinkId As Long
        Dim DefaultValue As Object

        LinkId = SmSession.MetaInfo.HierarchicalLinkClassByClasses(ControlPlanItemClassId, ControlPlanElementClassId)

        DefaultValue = Nothing
        NewControlPlanElement.InsertEx(Behavior)

        Dim dummy As ISmObject

        dummy = ControlPlanItemObj.LinkToChildEx(CShort(LinkId), NewControlPlanElement, DefaultValue, Behavior)


        ' Exit Sub keeps the success path from falling into the error handler.
        Exit Sub
ErrorHandler:
        NewControlPlanElement.FailOperation()

    End Sub

    ''' <summary>
    ''' Copies the checked tree. Each checked header id is copied first. Then the items checked
    ''' under that source header are copied, then the elements checked under each source item, all
    ''' keyed by the posted checkbox names. An element whose item is not checked is never read, so
    ''' it is not copied.
    ''' </summary>
    Private Sub btnStart_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnStart.Click

        Dim arrHead() As String
        Dim arrItem() As String
        Dim arrElement() As String
        Dim arrCnt As Integer
        Dim itemcnt As Integer
        Dim elementcnt As Integer

        Dim i As Integer
        Dim j As Integer
        Dim z As Integer

        Dim targetHead As ISmObject
        Dim sourceHead As ISmObject
        Dim targetItem As ISmObject
        Dim sourceItem As ISmObject
        Dim sourceElement As ISmObject

        If Request.Form("Head").Trim = "" Then
            arrCnt = 0
        Else
            ' Checked headers post as one comma-joined string. For example, "101,205" gives two
            ' header copies.
            arrHead = Request.Form("Head").Split(",")
            arrCnt = arrHead.Length
        End If

        For i = 0 To arrCnt - 1

            sourceHead = SmSession.ObjectStore.RetrieveObject(ControlPlanHeaderClassId, CInt(arrHead(i)))
            targetHead = CopyHeader(sourceHead)

            ' Items are skipped when the header copy returned Nothing, or when no item under that
            ' source header was checked, so no "Item" key was posted for it.
            If Not (targetHead Is Nothing Or Request.Form("Item" & arrHead(i)) Is Nothing) Then

                If Request.Form("Item" & arrHead(i)).Trim = "" Then
                    itemcnt = 0
                Else
                    arrItem = Request.Form("Item" & arrHead(i)).Split(",")
                    itemcnt = arrItem.Length
                End If

                For j = 0 To itemcnt - 1

                    sourceItem = SmSession.ObjectStore.RetrieveObject(ControlPlanItemClassId, CInt(arrItem(j)))
                    ' j is passed as the position so the new items are numbered 1, 2, 3 in posted
                    ' order.
                    targetItem = CopyItem(targetHead, sourceItem, j)


                    If Not (targetItem Is Nothing Or Request.Form("Element" & arrItem(j)) Is Nothing) Then

                        If Request.Form("Element" & arrItem(j)).Trim = "" Then
                            elementcnt = 0
                        Else
                            arrElement = Request.Form("Element" & arrItem(j)).Split(",")
                            elementcnt = arrElement.Length
                        End If

                        For z = 0 To elementcnt - 1

                            sourceElement = SmSession.ObjectStore.RetrieveObject(ControlPlanElementClassId, CInt(arrElement(z)))
                            CopyElement(targetItem, sourceElement, z)

                        Next

                    End If

                Next

            End If

        Next

        ClientScript.RegisterStartupScript(Me.GetType(), "SmScript", "<script language='javascript'>alert('" & APQPGetTranslatedMessage(MyNlsUtility, "PAGEDFMEACOPY.ALERTMSG3", "It is completed.") & "');window.close();</script>")

        ' Rebuilds the tree for the still-selected source project so the page shows it again after
        ' the copy.
        cboSourceProject_SelectedIndexChanged(Nothing, Nothing)

    End Sub

End Class
