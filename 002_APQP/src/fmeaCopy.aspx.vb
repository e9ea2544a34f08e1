Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Foundation
Imports System.Drawing

Public Class FMEACopy
    Inherits System.Web.UI.Page

    Protected SmObject As ISmObject
    Protected SmSession As ISmSession
    ''' <summary>
    ''' Set only in cboSourceProject_SelectedIndexChanged, from the project whose code ends the
    ''' selected list entry, and always retrieved with ProjectUnityClassId.
    ''' </summary>
    Protected SourceProject As ISmObject
    ''' <summary>
    ''' Retrieved on every request from the oid/cid query string, postbacks included. It is left out
    ''' of the source project list, and CopyHeader links each new FMEA header to it.
    ''' </summary>
    Protected TargetProject As ISmObject
    Protected Const ERR_NONE = 0
    Protected Const ERR_GEN = 1
    Private MyNlsUtility As NlsUtility

    ''' <summary>
    ''' Translated alert texts, refilled on each load. They are Protected, so the page's markup can
    ''' reach them.
    ''' </summary>
    Protected sAlertMsg1 As String
    Protected sAlertMsg2 As String

    ''' <summary>
    ''' Class ids resolved by name in Page_Load on each request. Page fields start empty on every
    ''' request, so these must be set before any handler that uses them runs.
    ''' </summary>
    Private FmeaPjtRelClsId As Short
    Private ProjectUnityClassId As Short
    Private DFmeaClassId As Short
    Private DFmeaElementClassId As Short
    Private PFmeaClassId As Short
    Private PFmeaElementClassId As Short
    Private ProjectGroupClassId As Short
    Private ProjectsClassId As Short

    ''' <summary>
    ''' Physical table names, set in Page_Load and joined into the raw SQL built by the combo
    ''' handlers.
    ''' </summary>
    Private RelTableName As String
    Private FmeaTableName As String
    Private ProjectsTableName As String
    Private ProjectsName As String

    ''' <summary>
    ''' Classes of the part and the failure mode, effect and cause lookups. Only their ClassId is
    ''' used, to fetch the objects that element attributes refer to by id.
    ''' </summary>
    Private partDescClass As ISmClass
    Private fmeaFMLibClass As ISmClass
    Private fmeaFELibClass As ISmClass
    Private fmeaFCLibClass As ISmClass

    ''' <summary>
    ''' Sequence names passed to CreateSequence, so each copied header and element gets a new FMEA
    ''' id instead of the source's.
    ''' </summary>
    Private FmeaHeaderSequenceName As String
    Private FmeaElementSequenceName As String
    Private FmeaIDFieldName As String

    ''' <summary>
    ''' Held as a field so that CopyHeader's error handler can reach the object being built and call
    ''' FailOperation on it.
    ''' </summary>
    Private newFMEAObject As ISmObject
    ''' <summary>
    ''' Built in Page_Load with confirmations off and scripts on. CopyHeader and CopyElement use it
    ''' for every insert and link.
    ''' </summary>
    Private Behavior As ISmBehavior
    ''' <summary>
    ''' Scratch row and cell shared by AddFmeaHeader and AddFmeaElement. Each of them assigns a new
    ''' instance before use.
    ''' </summary>
    Private row As TableRow
    Private cell As TableCell

    Protected ProgressMsg As String

#Region " Web Form Designer Generated Code "

    Protected WithEvents lblPageNav As Label
    Protected WithEvents btnStart As ImageButton
    Protected WithEvents btnCancel As ImageButton
    Protected WithEvents lblSourceProject As Label
    Protected WithEvents lblProjectGroup As Label
    Protected WithEvents cboSourceGroup As DropDownList
    Protected WithEvents lblProject As Label
    Protected WithEvents cboSourceProject As DropDownList
    Protected WithEvents lblTargetProject As Label
    Protected WithEvents lblMsg As Label
    Protected WithEvents lblProjectID As Label
    Protected WithEvents lblDestProjectID As Label
    Protected WithEvents lblProjectName As Label
    Protected WithEvents lblDestProjectName As Label
    Protected WithEvents lblPageSubject As Label
    Protected WithEvents lblListDFMEA As Label
    Protected WithEvents lblListPFMEA As Label
    Protected WithEvents tblPFMEA As Table
    Protected WithEvents Label1 As Label
    Protected WithEvents tblDFMEA As Table

    Private designerPlaceholderDeclaration As System.Object

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '
        'CODEGEN: This call is required by the ASP .NET Web Form Designer.
        '
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Runs on every request. It reads and checks the query string, resolves class ids and table
    ''' names, sets the translated captions and runs the license check. It then loads the target
    ''' project, fills the group list on first load only, and prepares Behavior for the click
    ''' handler, which runs after Load.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim lObjectID As Long
        Dim lClassID As Integer
        Dim sNaviString As String
        Dim sGroupSelect As String
        Dim cSource As ISmSimpleQuery
        Dim nCounter, nMax As Integer
        Dim v As String

        ' Three anti-caching headers make the browser refetch the page each time instead of
        ' showing stale project and FMEA lists.
        Response.AddHeader("Cache-Control", "no-cache")
        Response.AddHeader("Expires", "-1")
        Response.AddHeader("Pragma", "no-cache")

        ' fnStart and fnCancel run in the browser first. If they return false, the image button
        ' does not submit.
        btnStart.Attributes.Add("onclick", "return fnStart()")
        btnCancel.Attributes.Add("onclick", "return fnCancel()")

        ' A missing oid or cid converts to 0 and ends the response at once. A non-numeric value
        ' raises a conversion error instead.
        lObjectID = CLng(Request.QueryString("oid"))
        lClassID = CInt(Request.QueryString("cid"))
        sNaviString = Request.QueryString("nb")
        If lObjectID = 0 Or lClassID = 0 Then
            Response.End()
        End If
        SmSession = SessionUtility.SmSession

        ' Each logical key goes through GetRealName before use. The class, table, field and
        ' sequence names below therefore come from that lookup, not from literals in this class.
        FmeaIDFieldName = GetRealName(SmSession, "FMEA_ID")
        ProjectsName = GetRealName(SmSession, "PRJ_NAME")
        FmeaPjtRelClsId = Me.SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "FMEA_PROJECTS_RELATION")).ClassId
        ProjectUnityClassId = Me.SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PROJECT_UNITY_CLASS")).ClassId
        ProjectGroupClassId = Me.SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PROJECT_GROUP_CLASS")).ClassId
        ProjectsClassId = Me.SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PROJECTS_CLASS")).ClassId
        DFmeaClassId = Me.SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "DFMEA_CLASS")).ClassId
        DFmeaElementClassId = Me.SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "DFMEA_ELEMENT_CLASS")).ClassId
        PFmeaClassId = Me.SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PFMEA_CLASS")).ClassId
        PFmeaElementClassId = Me.SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PFMEA_ELEMENT_CLASS")).ClassId

        ' FMEA_PROJECTS_RELATION is resolved again here for its table name. The header table comes
        ' from FMEA_CLASS, the shared table that both DFMEA and PFMEA headers are queried from.
        RelTableName = Me.SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "FMEA_PROJECTS_RELATION")).TableName
        FmeaTableName = Me.SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "FMEA_CLASS")).TableName
        ProjectsTableName = Me.SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PROJECTS_CLASS")).TableName
        FmeaHeaderSequenceName = GetRealName(SmSession, "FMEA_HEADER_SEQUENCE")
        FmeaElementSequenceName = GetRealName(SmSession, "FMEA_ELEMENT_SEQUENCE")

        partDescClass = Me.SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PARTS_CLASS"))
        fmeaFMLibClass = Me.SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "FAILURE_MODE_LOOKUP"))
        fmeaFELibClass = Me.SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "FAILURE_EFFECT_LOOKUP"))
        fmeaFCLibClass = Me.SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "FAILURE_CAUSE_LOOKUP"))

        ' Only a cid equal to the DFMEA class gives the Design caption. Any other class id falls
        ' through to the Process caption.
        If lClassID = DFmeaClassId Then
            lblPageSubject.Text = APQPGetTranslatedMessage(MyNlsUtility, "PAGEFMEACOPY.PAGESUBJECT", "Design FMEA Copy")
            lblPageNav.Text = APQPGetTranslatedMessage(MyNlsUtility, "PAGEFMEACOPY.PAGESUBJECT", "Design FMEA Copy")
        Else
            lblPageSubject.Text = APQPGetTranslatedMessage(MyNlsUtility, "PAGEFMEACOPY.PAGESUBJECT2", "Process FMEA Copy")
            lblPageNav.Text = APQPGetTranslatedMessage(MyNlsUtility, "PAGEFMEACOPY.PAGESUBJECT2", "Process FMEA Copy")
        End If
        ' The optional nb value is a breadcrumb prefix. It is HTML-encoded before being joined
        ' with ">".
        If sNaviString <> "" Then
            lblPageNav.Text = Server.HtmlEncode(sNaviString) & ">" & lblPageNav.Text
        End If

        lblSourceProject.Text = APQPGetTranslatedMessage(MyNlsUtility, "PAGEFMEACOPY.LBLSOURCEPROJECT", "Source Project")
        lblProjectGroup.Text = APQPGetTranslatedMessage(MyNlsUtility, "PAGEFMEACOPY.LBLPROJECTGROUP", "Project Group")
        lblProject.Text = APQPGetTranslatedMessage(MyNlsUtility, "PAGEFMEACOPY.LBLPROJECT", "Project")
        lblTargetProject.Text = APQPGetTranslatedMessage(MyNlsUtility, "PAGEFMEACOPY.LBLTARGETPROJECT", "Target Project")
        lblProjectID.Text = APQPGetTranslatedMessage(MyNlsUtility, "PAGEFMEACOPY.LBLPROJECTID", "Project ID")
        lblProjectName.Text = APQPGetTranslatedMessage(MyNlsUtility, "PAGEFMEACOPY.LBLPROJECTNAME", "Project Name")

        lblListDFMEA.Text = APQPGetTranslatedMessage(MyNlsUtility, "PAGEFMEACOPY.LBLLISTDFMEA", "Design FMEA")
        lblListPFMEA.Text = APQPGetTranslatedMessage(MyNlsUtility, "PAGEFMEACOPY.LBLLISTPFMEA", "Process FMEA")
        sAlertMsg1 = APQPGetTranslatedMessage(MyNlsUtility, "PAGEFMEACOPY.ALERTMSG1", "FMEA copy?")
        sAlertMsg2 = APQPGetTranslatedMessage(MyNlsUtility, "PAGEFMEACOPY.ALERTMSG2", "Select object to copy.")
        ProgressMsg = APQPGetTranslatedMessage(MyNlsUtility, "PAGEFMEACOPY.PROGRESSMSG", "Copy FMEA...")

        SmSession = SessionUtility.SmSession
        SmSession = SessionUtility.SmSession
        ' The license check must return exactly the expected marker string. Any other value is
        ' shown in an alert and the window closes. The Return skips loading the target project and
        ' filling the combos.
        v = IsItOK2(SmSession, SmSession.UserMetaInfo.UserLogin)
        If v <> "iTiSoK" Then
            ClientScript.RegisterClientScriptBlock([GetType](), "SmScript", _
                                "<script language='javascript'>" & _
                                "alert('" & APQPGetTranslatedMessage(MyNlsUtility, "LBLLICENSE", "It is failed to get license.") & " : " & v & "'); self.close();" & _
                                "</script>")
            Return
        End If

        SmSession.GlobalData.Value("PRJ_LINK") = "NO"

        ' Loaded on postbacks too, because btnStart_Click links new headers to it and the labels
        ' below read its code and name.
        TargetProject = SmSession.ObjectStore.RetrieveObject(lClassID, lObjectID)
        ' The group list is filled only on first load. On postbacks its items and selection come
        ' back from view state, so refilling here would reset the user's choice.
        If Not IsPostBack Then
            cSource = SmSession.ObjectStore.NewSimpleQuery
            cSource.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct

            ' Example statement: "select <code>, <name> from <projects table> where class_id =
            ' <group class> order by 2". This lists only project groups, sorted by name.
            sGroupSelect = "select " & GetRealName(SmSession, "PRJ_CODE") & ", " & ProjectsName & " from " & ProjectsTableName

            sGroupSelect += " where class_id = " & ProjectGroupClassId

            sGroupSelect += " order by 2"
            cSource.SelectStatement = sGroupSelect
            cSource.Run()
            nMax = cSource.QueryResult.RecordCount
            cboSourceGroup.Items.Clear()
            If nMax > 0 Then
                For nCounter = 0 To nMax - 1
                    ' Item text is "CODE , NAME". cboSourceGroup_SelectedIndexChanged splits it on
                    ' "," and trims the first part. For example, "G01 , Body" gives "G01".
                    cboSourceGroup.Items.Add(cSource.QueryResult.Value(GetRealName(SmSession, "PRJ_CODE"), nCounter) & " , " & cSource.QueryResult.Value(ProjectsName, nCounter))
                Next
                cboSourceGroup.SelectedIndex = 0
                ' Selecting an item in code raises no event, so the handler is called directly.
                ' This fills the project list and FMEA tables for the first group.
                cboSourceGroup_SelectedIndexChanged(Nothing, Nothing)
            End If
        End If

        lblDestProjectID.Text = TargetProject.Data.Value(GetRealName(SmSession, "PRJ_CODE"))
        lblDestProjectName.Text = TargetProject.Data.Value(ProjectsName)

        ' A clone of the default behavior is changed, so the no-confirm and script settings apply
        ' to this page's inserts and links.
        Behavior = SmSession.ObjectStore.DefaultBehavior.Clone()
        Behavior.ConfirmOperations = ConfirmOperationEnum.coConfirmNone
        Behavior.InvokeScripts = True
    End Sub

    ' Changes for SEN-98
    Private Sub cboSourceGroup_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboSourceGroup.SelectedIndexChanged
        ' Rebuilds the source project list for the chosen group. It finds the group's object id by
        ' its code, walks the group's tree with GetAllProjects, then selects the first entry and
        ' rebuilds the FMEA tables for it.
        Dim strSelect As String
        Dim aGroupVals() As String
        ' Text without a comma yields one element, and the handler then leaves both lists
        ' untouched. If the group name itself contains a comma, element 0 is still the code.
        aGroupVals = Split(cboSourceGroup.SelectedItem.Text, ",")
        If aGroupVals.Length > 1 Then 'Empty object_id retrieval - memory exception solution for SEN-98
            If Not (aGroupVals(0) Is Nothing) Then
                strSelect = "select object_id from " & ProjectsTableName
                ' Single quotes in the code are doubled so the value stays inside the SQL string
                ' literal.
                strSelect += " where " & GetRealName(SmSession, "PRJ_CODE") + " = '" & Replace(Trim(aGroupVals(0)), "'", "''") & "'"
                Dim SimpleQuery As ISmSimpleQuery
                SimpleQuery = SmSession.ObjectStore.NewSimpleQuery
                SimpleQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
                SimpleQuery.SelectStatement = strSelect
                SimpleQuery.Run()
                ' The list is cleared before the lookup. If no group matches the code, the list
                ' stays empty.
                cboSourceProject.Items.Clear()
                If (SimpleQuery.QueryResult.RecordCount > 0) Then
                    Dim SourceID As Long
                    SourceID = SimpleQuery.QueryResult.Value("OBJECT_ID", 0)
                    Dim tSourceObj As ISmObject
                    tSourceObj = SmSession.ObjectStore.RetrieveObject(ProjectsClassId, SourceID)
                    Dim Parents As String
                    Dim TotalSource As String
                    Parents = "."
                    TotalSource = Me.GetAllProjects(tSourceObj, cboSourceProject, Parents, TargetProject.ObjectId)
                End If
                ' The first entry is selected and the FMEA tables are built for it by a direct
                ' call, as in Page_Load.
                cboSourceProject.SelectedIndex = 0
                Call cboSourceProject_SelectedIndexChanged(Nothing, Nothing)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Recursive depth-first walk of TempObject's children. Project-unity objects other than
    ''' TargetID are added to ProjectsList. Any other child is treated as a container and walked
    ''' with its name added to the path. Example: starting at a group with Parents ".", folder
    ''' "Doors" and project "Front door" (code P100) give ". / Doors / Front door , P100".
    ''' </summary>
    Function GetAllProjects(ByVal TempObject As ISmObject, ByRef ProjectsList As DropDownList, ByVal Parents As String, ByVal TargetID As Long) As Integer
        Dim tmpchkInstanceObj, tmpObj As Object
        Dim counter As Integer
        Dim ChildTotal As Integer
        Dim ProjChildren As ISmObjects
        Dim ProjParents As String
        ProjChildren = TempObject.RetrieveChildren()
        If ProjChildren.Count > 0 Then
            For counter = 0 To ProjChildren.Count - 1
                ' Each child is retrieved again by class and id so that its Data holds the name
                ' and code read below.
                tmpchkInstanceObj = ProjChildren.Item(counter)
                tmpObj = SmSession.ObjectStore.RetrieveObject(tmpchkInstanceObj.ClassId, tmpchkInstanceObj.ObjectId)
                If tmpchkInstanceObj.ClassId = ProjectUnityClassId Then
                    ' The target project is never offered as a source, so an FMEA cannot be copied
                    ' into the project it came from.
                    If Not TargetID = tmpObj.ObjectId Then
                        ' The code is placed last, after " , ".
                        ' cboSourceProject_SelectedIndexChanged takes the text after the last " ,
                        ' ", so path segments and names may contain that separator without
                        ' breaking the lookup.
                        ProjectsList.Items.Add(Parents + " / " & tmpObj.Data.ValueAsString(ProjectsName) & " , " & tmpObj.Data.ValueAsString(GetRealName(SmSession, "PRJ_CODE")))
                    End If

                Else
                    ' The path grows by one " / name" segment per level. Recursion depth equals
                    ' the depth of the project tree.
                    ProjParents = Parents + " / " + tmpObj.Data.ValueAsString(String.Concat("", ProjectsName, ""))
                    ChildTotal = GetAllProjects(tmpchkInstanceObj, ProjectsList, ProjParents, TargetID)
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Adds one full-width row with a checkbox for an FMEA header to the DFMEA or PFMEA table,
    ''' chosen by the header's class. Every header checkbox of one kind shares the name DFMEAHead or
    ''' PFMEAHead. The browser therefore posts all checked header ids as one comma-joined value,
    ''' which btnStart_Click splits.
    ''' </summary>
    Private Sub AddFmeaHeader(ByVal fmeaObj As ISmObject)
        Dim fmeaClassName As String
        Dim fmeaChkboxName As String
        Dim fhTable As Table

        If fmeaObj.ClassId = DFmeaClassId Then
            fmeaClassName = "DFMEAHead"
            fmeaChkboxName = "DH"
            fhTable = tblDFMEA
        Else
            fmeaClassName = "PFMEAHead"
            fmeaChkboxName = "PH"
            fhTable = tblPFMEA
        End If

        row = New TableRow
        cell = New TableCell

        ' A tinted background marks header rows, while element rows use white.
        row.BackColor = Color.FromArgb(&HE6, &HED, &HF0)

        ' The span of 10 covers the four cells of the element rows beneath it.
        cell.ColumnSpan = 10

        ' The id is class name plus object id, so it is unique per header. The value carries the
        ' object id that btnStart_Click retrieves. fnClick receives DH or PH to tell which kind
        ' was clicked.
        cell.Text = "<input type='checkbox' id='" & fmeaClassName & fmeaObj.Data.Value("OBJECT_ID") & "' name='" & fmeaClassName & "' value='" & fmeaObj.Data.Value("OBJECT_ID") & "' onclick=fnClick('" & fmeaChkboxName & "')>" & _
                        Server.HtmlEncode(fmeaObj.Data.ValueAsString(FmeaIDFieldName)) & " " & Server.HtmlEncode(fmeaObj.Data.ValueAsString("TDM_DESCRIPTION"))

        row.Cells.Add(cell)
        fhTable.Rows.Add(row)
    End Sub

    ''' <summary>
    ''' Adds one row per child of the header, in child order, placed right after that header's row.
    ''' The four cells show part, failure mode, failure effect and failure cause. Children are not
    ''' filtered by class.
    ''' </summary>
    Private Sub AddFmeaElement(ByVal fmeaObj As ISmObject)
        Dim fmeaChildren As ISmObjects
        Dim partObj, tmpObj As ISmObject
        Dim counter, nMax As Integer
        Dim fmeaElementClassName As String
        Dim fmeaElementChkboxName As String
        Dim feTable As Table
        Dim causeID, effectID, modeID As Long
        Dim causeObj, effectObj, modeObj As ISmObject
        Dim partId As Integer

        ' The child count is read once. A header without children adds no rows.
        fmeaChildren = fmeaObj.RetrieveChildren()
        nMax = fmeaChildren.Count

        If fmeaObj.ClassId = DFmeaClassId Then
            fmeaElementClassName = "DFMEAElement"
            fmeaElementChkboxName = "DE"
            feTable = tblDFMEA
        Else
            fmeaElementClassName = "PFMEAElement"
            fmeaElementChkboxName = "PE"
            feTable = tblPFMEA
        End If

        If nMax <> 0 Then
            For counter = 0 To nMax - 1
                ' Each child is cloned and re-retrieved so its full attribute set, including the
                ' reference ids below, is loaded.
                tmpObj = fmeaChildren.Item(counter).Clone()
                tmpObj.Retrieve()

                row = New TableRow
                cell = New TableCell

                ' Cell widths of 30, 15, 15 and 40 percent add up to the full row.
                cell.Width = Unit.Percentage(30)
                cell.Style.Add("padding-left", "50px")

                row.BackColor = Color.White

                ' For each reference here and below, a negative id means no value. The lookup
                ' object is only fetched for ids of 0 or more.
                partId = tmpObj.Data.Value("CN_PART")

                If partId < 0 Then
                    ' The checkbox name is "DFMEAElement" or "PFMEAElement" plus the header's
                    ' object id, and the value is the element's id. Example: header 501 with
                    ' elements 601 and 602 checked posts "DFMEAElement501" = "601,602".
                    cell.Text = "<input type='checkbox' id='" & fmeaElementClassName & fmeaObj.Data.Value("OBJECT_ID") & "' name='" & fmeaElementClassName & fmeaObj.Data.Value("OBJECT_ID") & "' value='" & tmpObj.Data.Value("OBJECT_ID") & "' onclick=fnClick('" & fmeaElementChkboxName & "')>"
                Else
                    partObj = Me.SmSession.ObjectStore.RetrieveObject(partDescClass.ClassId, partId)
                    partObj.Retrieve()
                    cell.Text = "<input type='checkbox' id='" & fmeaElementClassName & fmeaObj.Data.Value("OBJECT_ID") & "' name='" & fmeaElementClassName & fmeaObj.Data.Value("OBJECT_ID") & "' value='" & tmpObj.Data.Value("OBJECT_ID") & "' onclick=fnClick('" & fmeaElementChkboxName & "')>" & _
                                            Server.HtmlEncode(partObj.Data.ValueAsString("CN_PART_NUMBER")) & " " & Server.HtmlEncode(partObj.Data.ValueAsString("TDM_DESCRIPTION"))
                End If

                row.Cells.Add(cell)

                cell = New TableCell
                cell.Width = Unit.Percentage(15)
                modeID = tmpObj.Data.Value("CN_FAILURE_MODE")
                If modeID < 0 Then
                    ' A blank cell keeps the column layout when the reference is unset. The same
                    ' holds for effect and cause below.
                    cell.Text = " "
                Else
                    modeObj = Me.SmSession.ObjectStore.RetrieveObject(fmeaFMLibClass.ClassId, modeID)
                    modeObj.Retrieve()
                    cell.Text = Server.HtmlEncode(modeObj.Data.ValueAsString("TDM_DESCRIPTION"))
                End If
                row.Cells.Add(cell)

                cell = New TableCell
                cell.Width = Unit.Percentage(15)
                effectID = tmpObj.Data.Value("CN_FAILURE_EFFECT")
                If effectID < 0 Then
                    cell.Text = " "
                Else
                    effectObj = Me.SmSession.ObjectStore.RetrieveObject(fmeaFELibClass.ClassId, effectID)
                    effectObj.Retrieve()
                    cell.Text = Server.HtmlEncode(effectObj.Data.ValueAsString("TDM_DESCRIPTION"))
                End If
                row.Cells.Add(cell)

                cell = New TableCell
                cell.Width = Unit.Percentage(40)
                causeID = tmpObj.Data.Value("CN_FAILURE_CAUSE")
                If causeID < 0 Then
                    cell.Text = " "
                Else
                    causeObj = Me.SmSession.ObjectStore.RetrieveObject(fmeaFCLibClass.ClassId, causeID)
                    causeObj.Retrieve()
                    cell.Text = Server.HtmlEncode(causeObj.Data.ValueAsString("TDM_DESCRIPTION"))
                End If
                row.Cells.Add(cell)

                feTable.Rows.Add(row)
            Next
        End If

    End Sub

    ''' <summary>
    ''' Creates a new header of the same class as fmeaObj, with a new FMEA id from the header
    ''' sequence. It copies the listed attributes, inserts the header and links it to TargetProject.
    ''' Any runtime error jumps to Err_Err, and Nothing is returned. Attributes not listed keep the
    ''' values from SetDefaultValues.
    ''' </summary>
    Private Function CopyHeader(ByVal fmeaObj As ISmObject) As ISmObject

        newFMEAObject = Nothing
        ' From here on, any error jumps to Err_Err instead of propagating. The field is cleared
        ' first, so the handler never fails an object left over from an earlier call.
        On Error GoTo Err_Err

        ' The copy keeps the source's class, so a DFMEA header stays a DFMEA and a PFMEA stays a
        ' PFMEA.
        newFMEAObject = SmSession.ObjectStore.NewObject(fmeaObj.ClassId)
        newFMEAObject.AddAllAttributes()
        newFMEAObject.SetDefaultValues()
        ' The id comes from the sequence, not from the source, so the copy gets its own FMEA id.
        newFMEAObject.Data.Value(FmeaIDFieldName) = CreateSequence(CType(SmSession, SmSession), FmeaHeaderSequenceName)

        newFMEAObject.Data.Value("TDM_DESCRIPTION") = fmeaObj.Data.Value("TDM_DESCRIPTION")
        newFMEAObject.Data.Value("CN_VEHICLE") = fmeaObj.Data.Value("CN_VEHICLE")
        newFMEAObject.Data.Value("CN_PART") = fmeaObj.Data.Value("CN_PART")
        newFMEAObject.Data.Value("CN_MANAGER") = fmeaObj.Data.Value("CN_MANAGER")
        newFMEAObject.Data.Value("CN_DUE_DATE") = fmeaObj.Data.Value("CN_DUE_DATE")
        newFMEAObject.Data.Value("CN_MP_DATE") = fmeaObj.Data.Value("CN_MP_DATE")

        newFMEAObject.Data.Value("CN_RESPONSIBLETEAM") = fmeaObj.Data.Value("CN_RESPONSIBLETEAM")
        newFMEAObject.Data.Value("CN_CORETEAM") = fmeaObj.Data.Value("CN_CORETEAM")

        Dim objID As Integer
        Dim fmeacode As String
        Dim description As String
        Dim vehicleID As String
        Dim partID As String
        Dim managerID As String
        Dim dueDate As String
        Dim mpDate As String

        objID = newFMEAObject.ObjectId
        fmeacode = CStr(newFMEAObject.Data.Value(FmeaIDFieldName))
        description = CStr(newFMEAObject.Data.Value("TDM_DESCRIPTION"))
        vehicleID = CStr(newFMEAObject.Data.Value("CN_VEHICLE"))
        partID = CStr(newFMEAObject.Data.Value("CN_PART"))
        managerID = CStr(newFMEAObject.Data.Value("CN_MANAGER"))
        dueDate = CStr(newFMEAObject.Data.Value("CN_DUE_DATE"))
        mpDate = CStr(newFMEAObject.Data.Value("CN_MP_DATE"))

        ' The insert comes before the link, so the project link is made to a stored object.
        newFMEAObject.InsertEx(Behavior)
        LinkProjectNTaget(TargetProject, newFMEAObject, Me.FmeaPjtRelClsId, Behavior)

        Return newFMEAObject
Err_Err:
        ' FailOperation is called on the partly built object. The caller sees Nothing and skips
        ' copying that header's elements.
        If Not newFMEAObject Is Nothing Then newFMEAObject.FailOperation()
        Return Nothing
    End Function

    ''' <summary>
    ''' Calls AddToDesktopEx on targetObj (the new FMEA header, from CopyHeader) with projectObj
    ''' (the target project), the link class narrowed to Short, and the given behavior. The parent
    ''' and hierarchicalLink values passed last are not read afterwards.
    ''' </summary>
    Sub LinkProjectNTaget(ByVal projectObj As ISmObject, ByVal targetObj As ISmObject, ByVal plinkClassId As Long, ByVal pLBehavior As ISmBehavior)
        Dim parent As ISmObject
        Dim hierarchicalLink As ISmObject
        targetObj.AddToDesktopEx(projectObj, CType(plinkClassId, Short), pLBehavior, parent, hierarchicalLink)
    End Sub

    ''' <summary>
    ''' Creates a new element of the same class as fmeaElementObj, with a new id from the element
    ''' sequence. It copies the listed attributes, inserts the element, and then links it as a child
    ''' of fmeaObj. There is no On Error handler here, so a failure leaves this method as an
    ''' exception.
    ''' </summary>
    Private Sub CopyElement(ByVal fmeaObj As ISmObject, ByVal fmeaElementObj As ISmObject)
        Dim newFmeaEltObj As ISmObject
        Dim linkObject As Object
        Dim hierClID As Long
        Dim hierlink As ISmObject

        newFmeaEltObj = SmSession.ObjectStore.NewObject(fmeaElementObj.ClassId)
        newFmeaEltObj.AddAllAttributes()
        newFmeaEltObj.SetDefaultValues()
        newFmeaEltObj.Data.ValueAsString(FmeaIDFieldName) = CreateSequence(CType(SmSession, SmSession), FmeaElementSequenceName)

        ' Part, condition and failure references are copied as ids. The copy therefore points at
        ' the same part and lookup objects as the source element.
        newFmeaEltObj.Data.Value("CN_PART") = fmeaElementObj.Data.Value("CN_PART")
        newFmeaEltObj.Data.Value("CN_CONDITION") = fmeaElementObj.Data.Value("CN_CONDITION")
        newFmeaEltObj.Data.Value("CN_FAILURE_MODE") = fmeaElementObj.Data.Value("CN_FAILURE_MODE")
        newFmeaEltObj.Data.Value("CN_FAILURE_EFFECT") = fmeaElementObj.Data.Value("CN_FAILURE_EFFECT")
        newFmeaEltObj.Data.Value("CN_FAILURE_CAUSE") = fmeaElementObj.Data.Value("CN_FAILURE_CAUSE")
        newFmeaEltObj.Data.Value("CN_CURRENT_CONTROL") = fmeaElementObj.Data.Value("CN_CURRENT_CONTROL")
        newFmeaEltObj.Data.Value("CN_CURRENT_CONTROL2") = fmeaElementObj.Data.Value("CN_CURRENT_CONTROL2")
        ' Severity, occurrence, detection and RPN are copied as stored, including RPN. None of
        ' them is recalculated here. The same applies to the revised values below.
        newFmeaEltObj.Data.Value("CN_SEV") = fmeaElementObj.Data.Value("CN_SEV")
        newFmeaEltObj.Data.Value("CN_OCC") = fmeaElementObj.Data.Value("CN_OCC")
        newFmeaEltObj.Data.Value("CN_DET") = fmeaElementObj.Data.Value("CN_DET")
        newFmeaEltObj.Data.Value("CN_RPN") = fmeaElementObj.Data.Value("CN_RPN")
        newFmeaEltObj.Data.Value("CN_COMMENTS") = fmeaElementObj.Data.Value("CN_COMMENTS")
        newFmeaEltObj.Data.Value("CN_RECOMMAND_ACTION") = fmeaElementObj.Data.Value("CN_RECOMMAND_ACTION")
        newFmeaEltObj.Data.Value("CN_DUE_DATE") = fmeaElementObj.Data.Value("CN_DUE_DATE")
        newFmeaEltObj.Data.Value("CN_ENGINEER") = fmeaElementObj.Data.Value("CN_ENGINEER")
        newFmeaEltObj.Data.Value("CN_ACTION_DATE") = fmeaElementObj.Data.Value("CN_ACTION_DATE")
        newFmeaEltObj.Data.Value("CN_TAKEN_ACTION") = fmeaElementObj.Data.Value("CN_TAKEN_ACTION")
        newFmeaEltObj.Data.Value("CN_REV_SEV") = fmeaElementObj.Data.Value("CN_REV_SEV")
        newFmeaEltObj.Data.Value("CN_REV_OCC") = fmeaElementObj.Data.Value("CN_REV_OCC")
        newFmeaEltObj.Data.Value("CN_REV_DET") = fmeaElementObj.Data.Value("CN_REV_DET")
        newFmeaEltObj.Data.Value("CN_REV_RPN") = fmeaElementObj.Data.Value("CN_REV_RPN")
        newFmeaEltObj.Data.Value("CN_REV_COMMENTS") = fmeaElementObj.Data.Value("CN_REV_COMMENTS")
        newFmeaEltObj.Data.Value("CN_PROC_NEEDS") = fmeaElementObj.Data.Value("CN_PROC_NEEDS")
        newFmeaEltObj.Data.Value("CN_FUNCTION") = fmeaElementObj.Data.Value("CN_FUNCTION")

        newFmeaEltObj.Data.Value("TDM_DESCRIPTION") = fmeaElementObj.Data.Value("TDM_DESCRIPTION")

        ' The element is inserted before linking, so the child link is made to a stored object.
        newFmeaEltObj.InsertEx(Behavior)

        ' The link class is looked up from the header class and element class pair. The copy keeps
        ' both classes, so the pair is the same as in the source FMEA.
        hierClID = SmSession.MetaInfo.HierarchicalLinkClassByClasses(fmeaObj.ClassId, fmeaElementObj.ClassId)
        linkObject = Nothing

        hierlink = fmeaObj.LinkToChildEx(hierClID, newFmeaEltObj, linkObject, Behavior)
    End Sub

    ''' <summary>
    ''' Rebuilds both FMEA tables for the selected source project. It takes the project code after
    ''' the last " , ", finds the project, then lists its DFMEA headers and elements, followed by
    ''' its PFMEA headers and elements. Dynamically added table rows do not survive a postback, so
    ''' the tables stay empty unless this runs during the request.
    ''' </summary>
    Private Sub cboSourceProject_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cboSourceProject.SelectedIndexChanged
        If Not cboSourceProject.SelectedItem Is Nothing Then
            Dim aSourceVals() As String
            aSourceVals = Split(cboSourceProject.SelectedItem.Text, ",")
            ' Without a comma the entry is ignored and the tables stay empty for this request.
            If aSourceVals.Length > 1 Then 'Empty object_id retrieval - memory exception solution for SEN-98
                If Not (aSourceVals(1) Is Nothing) Then

                    Dim SourceClassID As Short
                    Dim SourceID As Integer
                    Dim lCounter, lMaxRows As Integer
                    Dim SimpleQuery As ISmSimpleQuery
                    Dim sqlCmd As String

                    SourceClassID = Me.ProjectUnityClassId
                    sqlCmd = "select object_id from " + ProjectsTableName
                    ' Example: ". / Doors / Front door , P100" gives "P100". InStrRev finds the
                    ' last " , ", and +3 skips those three characters. Quotes are doubled for the
                    ' SQL literal.
                    sqlCmd += " where " + GetRealName(SmSession, "PRJ_CODE") + " = '" + Replace(Trim(Mid(cboSourceProject.SelectedItem.Text, InStrRev(cboSourceProject.SelectedItem.Text, " , ") + 3)), "'", "''") + "'"

                    SimpleQuery = Me.SmSession.ObjectStore.NewSimpleQuery
                    SimpleQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
                    SimpleQuery.SelectStatement = sqlCmd
                    SimpleQuery.Run()

                    ' If no project matches the code, no rows are added.
                    If SimpleQuery.QueryResult.RecordCount > 0 Then

                        SourceID = SimpleQuery.QueryResult.Value("OBJECT_ID", 0)
                        SourceProject = Me.SmSession.ObjectStore.RetrieveObject(SourceClassID, SourceID)

                        ' The relation table is joined with the header table. The rows kept are
                        ' FMEA-project links whose side 1 is a DFMEA header and whose side 2 is
                        ' the chosen project. b.OBJECT_ID is the header id retrieved below.
                        sqlCmd = "select b.OBJECT_ID, b." + FmeaIDFieldName + ", b.TDM_DESCRIPTION"
                        sqlCmd += " FROM " + RelTableName + " a, " + FmeaTableName + " b"
                        sqlCmd += " WHERE a.CLASS_ID = " & Me.FmeaPjtRelClsId
                        sqlCmd += " AND a.CLASS_ID1 = " & Me.DFmeaClassId
                        sqlCmd += " AND a.CLASS_ID2 = " & Me.ProjectUnityClassId
                        sqlCmd += " AND a.OBJECT_ID2 = " & SourceID
                        sqlCmd += " AND b.OBJECT_ID = a.OBJECT_ID1"

                        Dim FMEAobj As ISmObject
                        SimpleQuery = Me.SmSession.ObjectStore.NewSimpleQuery
                        SimpleQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
                        SimpleQuery.SelectStatement = sqlCmd
                        SimpleQuery.Run()
                        lMaxRows = SimpleQuery.QueryResult.RecordCount
                        If lMaxRows > 0 Then
                            For lCounter = 0 To lMaxRows - 1

                                ' The header row is followed at once by its element rows, so each
                                ' FMEA appears as a group in the table.
                                FMEAobj = Me.SmSession.ObjectStore.RetrieveObject(DFmeaClassId, SimpleQuery.QueryResult.Value("OBJECT_ID", lCounter))
                                AddFmeaHeader(FMEAobj)
                                AddFmeaElement(FMEAobj)
                            Next
                        End If

                        ' The same query with the PFMEA class, which fills tblPFMEA through the
                        ' class test in AddFmeaHeader and AddFmeaElement.
                        sqlCmd = "select b.OBJECT_ID, b." + FmeaIDFieldName + ", b.TDM_DESCRIPTION"
                        sqlCmd += " FROM " + RelTableName + " a, " + FmeaTableName + " b"
                        sqlCmd += " WHERE a.CLASS_ID = " & Me.FmeaPjtRelClsId
                        sqlCmd += " AND a.CLASS_ID1 = " & Me.PFmeaClassId
                        sqlCmd += " AND a.CLASS_ID2 = " & Me.ProjectUnityClassId
                        sqlCmd += " AND a.OBJECT_ID2 = " & SourceID
                        sqlCmd += " AND b.OBJECT_ID = a.OBJECT_ID1"

                        SimpleQuery = Me.SmSession.ObjectStore.NewSimpleQuery
                        SimpleQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
                        SimpleQuery.SelectStatement = sqlCmd
                        SimpleQuery.Run()
                        lMaxRows = SimpleQuery.QueryResult.RecordCount
                        If lMaxRows > 0 Then
                            For lCounter = 0 To lMaxRows - 1

                                FMEAobj = Me.SmSession.ObjectStore.RetrieveObject(PFmeaClassId, SimpleQuery.QueryResult.Value("OBJECT_ID", lCounter))
                                AddFmeaHeader(FMEAobj)
                                AddFmeaElement(FMEAobj)
                            Next
                        End If
                    End If
                    ' SimpleQuery refers to whichever query ran last. That is the project lookup
                    ' when nothing matched, or the PFMEA query otherwise.
                    SimpleQuery.QueryResult.Clear()
                    SimpleQuery = Nothing

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies the checked FMEAs into TargetProject, DFMEAs first and then PFMEAs. For each checked
    ''' header id it creates a header copy. If that succeeds, it copies each element checked under
    ''' that header into the new header. It then shows a completion alert, closes the window and
    ''' rebuilds the source tables.
    ''' </summary>
    Private Sub btnStart_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnStart.Click
        Dim selectedDFMEAList() As String
        Dim selectedPFMEAList() As String
        Dim totalDFMEANum, totalDFMEAElementNum, totalPFMEANum As Integer
        Dim dfmeaObj, newFmeaObj As ISmObject
        Dim partELtList() As String
        Dim fmeaEltObj As ISmObject
        Dim partCounter, counter As Integer
        Dim partELt2List() As String
        Dim totalPartElt2Num As Integer

        ' Unchecked checkboxes are not posted, so a missing field means no header of that kind was
        ' selected.
        If Request.Form("DFMEAHead") Is Nothing Then
            totalDFMEANum = 0
        Else
            ' Example: headers 501 and 502 checked post "501,502", which splits into two ids and
            ' two copies.
            selectedDFMEAList = Request.Form("DFMEAHead").Split(",")
            totalDFMEANum = selectedDFMEAList.Length
        End If
        For partCounter = 0 To totalDFMEANum - 1
            dfmeaObj = SmSession.ObjectStore.RetrieveObject(Me.DFmeaClassId, selectedDFMEAList(partCounter))
            newFmeaObj = CopyHeader(dfmeaObj)
            ' Elements are copied only when the header copy returned an object and an element
            ' field for that header was posted. A blank posted value counts as zero elements.
            If Not newFmeaObj Is Nothing And Not Request.Form("DFMEAElement" & selectedDFMEAList(partCounter)) Is Nothing Then
                If Request.Form("DFMEAElement" & selectedDFMEAList(partCounter)).Trim() = "" Then
                    totalDFMEAElementNum = 0
                Else
                    partELtList = Request.Form("DFMEAElement" & selectedDFMEAList(partCounter)).Split(",")
                    totalDFMEAElementNum = partELtList.Length
                End If
                For counter = 0 To totalDFMEAElementNum - 1
                    ' Element ids come from the checkbox values written by AddFmeaElement and are
                    ' retrieved with the element class.
                    fmeaEltObj = SmSession.ObjectStore.RetrieveObject(Me.DFmeaElementClassId, partELtList(counter))
                    ' The new header is passed as the parent, so the element copies are linked
                    ' under the copy, not under the source header.
                    CopyElement(newFmeaObj, fmeaEltObj)
                Next
            End If
        Next

        If Request.Form("PFMEAHead") Is Nothing Then
            totalPFMEANum = 0
        Else
            selectedPFMEAList = Request.Form("PFMEAHead").Split(",")
            totalPFMEANum = selectedPFMEAList.Length
        End If
        For partCounter = 0 To totalPFMEANum - 1
            ' Same flow as the DFMEA loop, using the PFMEA header and element classes and the
            ' PFMEAHead and PFMEAElement field names.
            dfmeaObj = SmSession.ObjectStore.RetrieveObject(Me.PFmeaClassId, selectedPFMEAList(partCounter))
            newFmeaObj = CopyHeader(dfmeaObj)
            If Not newFmeaObj Is Nothing And Not Request.Form("PFMEAElement" & selectedPFMEAList(partCounter)) Is Nothing Then

                If Request.Form("PFMEAElement" & selectedPFMEAList(partCounter)).Trim() = "" Then
                    totalPartElt2Num = 0
                Else
                    partELt2List = Request.Form("PFMEAElement" & selectedPFMEAList(partCounter)).Split(",")
                    totalPartElt2Num = partELt2List.Length
                End If
                For counter = 0 To totalPartElt2Num - 1
                    fmeaEltObj = SmSession.ObjectStore.RetrieveObject(Me.PFmeaElementClassId, partELt2List(counter))
                    CopyElement(newFmeaObj, fmeaEltObj)
                Next
            End If
        Next
        ' The alert runs when the returned page loads, and then the window closes.
        Me.ClientScript.RegisterStartupScript(Me.GetType, "SmScript", "<script language='javascript'>" & _
        "alert('" & APQPGetTranslatedMessage(MyNlsUtility, "PAGEFMEACOPY.ALERTMSG3", "It is completed.") & "');" & _
            "window.close();" & _
            "</script>")

        ' Dynamic table rows are lost on postback, so the source tables are rebuilt for the page
        ' that is returned.
        cboSourceProject_SelectedIndexChanged(Nothing, Nothing)
    End Sub

End Class
