' Builds a review report of a project schedule's tasks and their linked output documents.
' Page_Load checks the license and the user's permissions, loads the schedule object named in the
' query string, and rebuilds the deliverable, OEM and division collections on every request. On
' the first request it also fills the dropdowns and calls DrawDeliverable. DrawDeliverable expands
' the schedule tree through a stored procedure, queries and filters the expanded rows, adds one
' row per task and per linked document, and binds the table to rptOutput. Later redraws happen in
' ImageButton1_Click, which reuses the collections Page_Load rebuilt earlier in the same request.
Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.Foundation.Specialized
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports System.Text
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml
Public Class OutputReport
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Object retrieved from the oid and cid query parameters. Page_Load also assigns it to
    ''' ProjectSchedule, and DrawDeliverable reads that field's ObjectId.
    ''' </summary>
    Protected SmObject As ISmObject
    Protected SmSession As ISmSession
    Protected ProjectSchedule As ISmObject
    Protected DocumentID As String
    ''' <summary>
    ''' Item 1 is "All" under the key "All". Each later item is an OEM attribute column name, keyed
    ''' by the OEM display name. Because of that first item, DrawDeliverable starts its column loops
    ''' at index 2. Count 0 means no OEM configuration was loaded.
    ''' </summary>
    Protected OEMCollection As Collection
    ''' <summary>
    ''' "All", then the division lookup Ids keyed by their display names. DrawDeliverable uses it to
    ''' turn the selected display name into the value compared with each task's division column.
    ''' </summary>
    Protected DivisionCollection As Collection
    ''' <summary>
    ''' One SelectedDeliverable per child of the deliverables XML, in XML order and keyed by target
    ''' class name. DrawDeliverable reads it by position 1..n alongside xe.ChildNodes. A repeated
    ''' target class name makes Collection.Add throw, which ends in the alert.
    ''' </summary>
    Protected LinkClassCollection As Collection
    ''' <summary>
    ''' Deliverables configuration element. It is kept in a field so that ImageButton1_Click can
    ''' pass it to DrawDeliverable.
    ''' </summary>
    Private xe As XmlElement
    Protected WithEvents rptOutput As System.Web.UI.WebControls.Repeater
    Protected WithEvents lblPageSubject As System.Web.UI.WebControls.Label
    Protected WithEvents lblPageNav As System.Web.UI.WebControls.Label
    Protected WithEvents lblOutput As System.Web.UI.WebControls.Label
    Protected WithEvents ddlDivision As System.Web.UI.WebControls.DropDownList
    Protected WithEvents ddlOEM As System.Web.UI.WebControls.DropDownList
    Protected WithEvents cbShowSteps As System.Web.UI.WebControls.CheckBox
    Protected WithEvents ImageButton1 As System.Web.UI.WebControls.ImageButton
    Protected WithEvents lblTblHead1 As System.Web.UI.WebControls.TableCell

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    ''' <summary>
    ''' Report table filled by DrawDeliverable. On a new page instance it stays Nothing until
    ''' DrawDeliverable runs and gets past its empty-result exit.
    ''' </summary>
    Protected Dim dtOutput As DataTable
    Protected WithEvents rptParticipants As System.Web.UI.WebControls.Repeater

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
    ''' Every step runs inside one Try. Any failure (license, retrieval, permission, bad query
    ''' string, configuration) is shown as an alert and the rest of the load is skipped.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' These three headers keep browsers and proxies from caching the report, so each request
        ' shows current data.
        Response.AddHeader("Cache-Control", "no-cache")
        Response.AddHeader("Expires", "-1")
        Response.AddHeader("Pragma", "no-cache")
        Try
            Dim NlsUtilityObj As New NlsUtility()

            SmSession = SessionUtility.SmSession
            ' The license check must return one exact token. Any other return value aborts the
            ' load, and that value is appended to the translated message.
            Dim strLicense As String = IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)
            If strLicense <> "iTiSoK" Then
                Throw New Exception(SmartProjectGetTranslatedMessage(NlsUtilityObj, "LBLLICENSE", "It is faild to get license.") & " : " & strLicense)
            End If

            ' Request values are converted implicitly. A non-numeric oid or cid throws an
            ' InvalidCastException, which lands in the outer Catch.
            Dim oid As Long = Request.QueryString("oid")
            Dim cid As Integer = CInt(Request.QueryString("cid"))
            ' Optional breadcrumb text. It is HTML-encoded and then placed before the navigation
            ' label, separated by ">".
            Dim nb As String = Request.QueryString("nb")
            SmObject = SmSession.ObjectStore.RetrieveObject(cid, oid)
            If SmObject Is Nothing Then
                Throw New System.Exception(SmartProjectGetTranslatedMessage(NlsUtilityObj, "COMMON.MSG1", "Can't retrieve object."))
            Else
                ProjectSchedule = SmObject
                ' Or, not OrElse, is used, so both authorization checks always run. Failing either
                ' one raises the permission message.
                If (CheckAuthorization(SmSession, SmObject, 14) = False Or CheckDevisionAuthorization(SmSession, ProjectSchedule) = False) Then
                    Throw New System.Exception(SmartProjectGetTranslatedMessage(NlsUtilityObj, "AUTHORIZATION.ALERTMSG", "You don't have permission. Contact system administrator."))
                End If
                DocumentID = GetRealName(SmSession, "DOC_ID")
                lblPageSubject.Text = SmartProjectGetTranslatedMessage(NlsUtilityObj, "PAGEOUTPUTREPORT.PAGESUBJECT", "Review Outputs")
                lblPageNav.Text = SmartProjectGetTranslatedMessage(NlsUtilityObj, "PAGEOUTPUTREPORT.PAGESUBJECT", "Review Outputs")
                If nb <> "" Then
                    lblPageNav.Text = Server.HtmlEncode(nb) & ">" & lblPageNav.Text
                End If

                lblOutput.Text = SmartProjectGetTranslatedMessage(NlsUtilityObj, "PAGEOUTPUTREPORT.LBLOUTPUT", "Output")
                cbShowSteps.Text = SmartProjectGetTranslatedMessage(NlsUtilityObj, "PAGEOUTPUTREPORT.CBSHOWSTEPS", "Show Steps")

                ' Builds a startup script that fills the report's header cells on the client with
                ' translated captions. The whole block is guarded by the presence of lblTblHead1,
                ' so it does nothing when no header was rendered.
                Dim strResource As New StringBuilder
                strResource = strResource.Append("<script language='javascript'>")
                strResource = strResource.Append(ControlChars.Cr)
                strResource = strResource.Append("if (getRef('lblTblHead1')) {")
                strResource = strResource.Append(ControlChars.Cr)
                strResource = strResource.Append("getRef('lblTblHead1').innerText='" & SmartProjectGetTranslatedMessage(NlsUtilityObj, "PAGEOUTPUTREPORT.LBLTABLEHEAD1", "No.") & "';")
                strResource = strResource.Append(ControlChars.Cr)
                strResource = strResource.Append("getRef('lblTblHead2').innerText='" & SmartProjectGetTranslatedMessage(NlsUtilityObj, "PAGEOUTPUTREPORT.LBLTABLEHEAD2", "Task Name") & "';")
                strResource = strResource.Append(ControlChars.Cr)
                strResource = strResource.Append("getRef('lblTblHead9').innerText='" & SmartProjectGetTranslatedMessage(NlsUtilityObj, "PAGEOUTPUTREPORT.LBLTABLEHEAD9", "Progress") & "';")
                strResource = strResource.Append(ControlChars.Cr)
                strResource = strResource.Append("getRef('lblTblHead10').innerText='" & SmartProjectGetTranslatedMessage(NlsUtilityObj, "PAGEOUTPUTREPORT.LBLTABLEHEAD10", "Owner") & "';")
                strResource = strResource.Append(ControlChars.Cr)
                strResource = strResource.Append("getRef('lblTblHead3').innerText='" & SmartProjectGetTranslatedMessage(NlsUtilityObj, "PAGEOUTPUTREPORT.LBLTABLEHEAD3", "Output ID") & "';")
                strResource = strResource.Append(ControlChars.Cr)
                strResource = strResource.Append("getRef('lblTblHead5').innerText='" & SmartProjectGetTranslatedMessage(NlsUtilityObj, "PAGEOUTPUTREPORT.LBLTABLEHEAD5", "Output Name") & "';")
                strResource = strResource.Append(ControlChars.Cr)
                strResource = strResource.Append("getRef('lblTblHead7').innerText='" & SmartProjectGetTranslatedMessage(NlsUtilityObj, "PAGEOUTPUTREPORT.LBLTABLEHEAD7", "Output Revision") & "';")
                strResource = strResource.Append(ControlChars.Cr)
                strResource = strResource.Append("getRef('lblTblHead8').innerText='" & SmartProjectGetTranslatedMessage(NlsUtilityObj, "PAGEOUTPUTREPORT.LBLTABLEHEAD8", "Output W/F State") & "';")
                strResource = strResource.Append("}")
                strResource = strResource.Append(ControlChars.Cr)
                strResource = strResource.Append("</script>")

                Page.ClientScript.RegisterStartupScript(Me.GetType(), "SmScript", strResource.ToString)
                ' The collections are not persisted between requests, so they are rebuilt on
                ' postbacks too. DrawDeliverable needs them when the image button handler runs
                ' after this method.
                LinkClassCollection = New Collection
                DivisionCollection = New Collection
                OEMCollection = New Collection

                xe = GetRealXML(SmSession, "deliverables")
                ' For each deliverable node, the target and link class names are resolved to table
                ' names through the metadata. ID and Name are column names that ShowDocumentsPMS
                ' selects. A node missing one of these elements makes Item return Nothing, and the
                ' resulting exception ends the load.
                For i As Integer = 0 To xe.ChildNodes.Count - 1
                    Dim SelectedDeliverables As New SelectedDeliverable
                    SelectedDeliverables.TableName = SmSession.MetaInfo.SmClassByName(xe.ChildNodes.Item(i).Item("targetClassName").InnerText).TableName
                    SelectedDeliverables.LinkTableName = SmSession.MetaInfo.SmClassByName(xe.ChildNodes.Item(i).Item("linkClassName").InnerText).TableName
                    SelectedDeliverables.ID = xe.ChildNodes.Item(i).Item("ID").InnerText
                    SelectedDeliverables.Name = xe.ChildNodes.Item(i).Item("Name").InnerText
                    LinkClassCollection.Add(SelectedDeliverables, xe.ChildNodes.Item(i).Item("targetClassName").InnerText)
                Next
                ' OEM configuration is optional. A failure here only hides the OEM dropdown. A
                ' Nothing result leaves OEMCollection empty, which DrawDeliverable treats as "no
                ' OEM filter".
                Try
                    Dim myoem As XmlElement = GetRealXML(SmSession, "OEMs")
                    If Not myoem Is Nothing Then
                        OEMCollection.Add("All", "All")
                        For i As Integer = 0 To myoem.ChildNodes.Count - 1
                            ' Item is the attribute column and the key is the display name. For
                            ' example, a node with OEMName "A" and AttributeName "COL_A" gives
                            ' OEMCollection("A") = "COL_A".
                            OEMCollection.Add(myoem.ChildNodes.Item(i).Item("AttributeName").InnerText, myoem.ChildNodes.Item(i).Item("OEMName").InnerText)
                        Next
                    End If
                Catch ex As Exception
                    ddlOEM.Visible = False
                End Try
                Try
                    ' The division values come from the lookup list of the class referenced by the
                    ' task class's division attribute. The item is the lookup Id and the key is
                    ' the display name.
                    Dim mybom As ISmLookUpObjects = SmSession.ObjectStore.GetLookUpList(SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "TASK_CLASS")).Attributes.ItemByName(GetRealName(SmSession, "DivisionName")).ReferencedClassId)
                    If Not mybom Is Nothing Then
                        DivisionCollection.Add("All", "All")
                        For i As Integer = 0 To mybom.Count - 1
                            DivisionCollection.Add(mybom(i).Id, mybom(i).DisplayName)
                        Next
                    End If
                    mybom = Nothing
                Catch ex As Exception
                    ddlDivision.Visible = False
                End Try

                ' Dropdown items are added only on the first request, because view state restores
                ' the items and the user's selection on postbacks. The initial report is drawn
                ' here, and later redraws come from the image button.
                If IsPostBack = False Then
                    Try
                        Dim myoem1 As XmlElement = GetRealXML(SmSession, "OEMs")
                        If myoem1 Is Nothing Then
                            ddlOEM.Visible = False
                        Else
                            ddlOEM.Visible = True
                            ' Items are added as plain text, so SelectedValue is the OEM display
                            ' name. That name is exactly the key DrawDeliverable uses in
                            ' OEMCollection.
                            ddlOEM.Items.Add("All")
                            For i As Integer = 0 To myoem1.ChildNodes.Count - 1
                                ddlOEM.Items.Add(myoem1.ChildNodes.Item(i).Item("OEMName").InnerText)
                            Next
                        End If
                        myoem1 = Nothing
                    Catch ex As Exception
                        ddlOEM.Visible = False
                    End Try
                    Try
                        Dim myDiv As ISmLookUpObjects = SmSession.ObjectStore.GetLookUpList(SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "TASK_CLASS")).Attributes.ItemByName(GetRealName(SmSession, "DivisionName")).ReferencedClassId)
                        If myDiv Is Nothing Then
                            ddlDivision.Visible = False
                        Else
                            ddlDivision.Visible = True
                            ' Display names only, so SelectedValue is a display name.
                            ' DrawDeliverable maps it through DivisionCollection to the lookup Id.
                            ddlDivision.Items.Add("All")
                            For i As Integer = 0 To myDiv.Count - 1
                                ddlDivision.Items.Add(myDiv(i).DisplayName)
                            Next
                        End If
                        myDiv = Nothing
                    Catch ex As Exception
                        ddlDivision.Visible = False
                    End Try
                    ' The first drawing runs with the default state: "All" in both dropdowns and
                    ' Show Steps unchecked.
                    DrawDeliverable(LinkClassCollection, OEMCollection, xe)
                Else

                End If
                ' On a postback this stores whatever dtOutput holds at this point.
                ' ImageButton1_Click runs after Load and stores the redrawn table afterwards.
                Session("dtOutput") = dtOutput
            End If
        Catch ex As Exception
            ' The alert is rendered into the page, and the page still renders its controls.
            SmShowAlert(Me.Page, ex, False)
        End Try
    End Sub
    ''' <summary>
    ''' Works in four steps. First, get_expand_pms fills pms_expand for this schedule, user and
    ''' session, and the work is committed. Second, the expanded rows are selected together with
    ''' their task attributes. Third, each row is filtered against the dropdowns and Show Steps and
    ''' becomes a task row followed by its document rows. Fourth, the table is stored in view state
    ''' and bound to rptOutput.
    ''' </summary>
    Private Function DrawDeliverable(ByRef LinkClassCollection As Collection, ByRef OEMCollection As Collection, ByRef xe As XmlElement) As String
        Dim strResult As String
        Dim p_StrSelect As String = ""

        ' Class id of the task class. Expanded rows of this class are treated as tasks, and rows
        ' of any other class are treated as steps.
        Dim ProjectClassID As Integer = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "TASK_CLASS")).ClassId
        Dim SmQuery As ISmSimpleQuery = SmSession.ObjectStore.NewSimpleQuery
        ' The same procedure takes the schedule object id, the user id and the session name. SQL
        ' Server calls it with exec and Oracle with call and parentheses.
        If SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeMSSQLServer Then
            'SQLServer
            p_StrSelect = "exec get_expand_pms " & Me.ProjectSchedule.ObjectId & ","
            p_StrSelect = p_StrSelect & SmSession.UserMetaInfo.UserId & ","
            p_StrSelect = p_StrSelect & "'" & SmSession.SessionName & "'"
        ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeOracle Then
            'Oracle
            p_StrSelect = "call get_expand_pms (" & Me.ProjectSchedule.ObjectId & ","
            p_StrSelect = p_StrSelect & SmSession.UserMetaInfo.UserId & ","
            p_StrSelect = p_StrSelect & "'" & SmSession.SessionName & "')"
        End If
        Dim num As Integer = SmSession.DatabaseConnection.ExecSQL3(p_StrSelect)
        ' Commits the procedure's work before the select below reads pms_expand.
        SmSession.DatabaseConnection.TransactionCommit()
        p_StrSelect = ""
        If SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeMSSQLServer Then
            ' Selects depth, WBS code, class, object, revision and progress. Then come one task
            ' column per OEM attribute, the division column when one is configured, and the name
            ' column. The subquery keeps distinct expanded rows for this user and session, and the
            ' left join keeps rows that have no task record. Sorting by WBS code sets the report
            ' order.
            p_StrSelect = p_StrSelect + " select pms.depth, "
            p_StrSelect = p_StrSelect + " pms.cn_wbs_code, "
            p_StrSelect = p_StrSelect + " pms.class_id, "
            p_StrSelect = p_StrSelect + " pms.object_id, "
            p_StrSelect = p_StrSelect + " pms.revision, "
            p_StrSelect = p_StrSelect + " pms.cn_progress, "
            ' Index 1 is "All", so it is skipped. For example, ["All", "COL_A", "COL_B"] adds "
            ' task.COL_A,  task.COL_B, ". With a count of 0 or 1 the loop adds nothing.
            For i As Integer = 2 To OEMCollection.Count
                p_StrSelect = p_StrSelect & " task." & OEMCollection.Item(i) & ", "
            Next
            If GetRealName(SmSession, "DivisionName") Is Nothing = False Then
                p_StrSelect = p_StrSelect & " task." & GetRealName(SmSession, "DivisionName") & ", "
            End If
            p_StrSelect = p_StrSelect & GetRealName(SmSession, "PMS_NAME")
            p_StrSelect = p_StrSelect & " from (select DISTINCT a.ilevel as depth,"
            p_StrSelect = p_StrSelect & "a.par_object_id,"
            p_StrSelect = p_StrSelect & "a.son_object_id as object_id,"
            p_StrSelect = p_StrSelect & "b.class_id,"
            p_StrSelect = p_StrSelect & "b.revision,"
            p_StrSelect = p_StrSelect & "b.cn_wbs_code,"
            p_StrSelect = p_StrSelect & "b." & GetRealName(SmSession, "PMS_NAME") & ","
            p_StrSelect = p_StrSelect & "b.cn_progress"
            p_StrSelect = p_StrSelect & " from pms_expand a, tn_pms b"
            p_StrSelect = p_StrSelect & " where a.current_id = " & SmSession.UserMetaInfo.UserId
            p_StrSelect = p_StrSelect + " and a.session_name = '" & SmSession.SessionName & "'"
            ' Without Show Steps, rows of other classes are excluded here in SQL. The filter loop
            ' below also drops them.
            If cbShowSteps.Checked = False Then
                p_StrSelect = p_StrSelect + " and b.class_id = " & ProjectClassID.ToString
            End If
            p_StrSelect = p_StrSelect + " and b.object_id = a.son_object_id) pms left outer join "
            p_StrSelect = p_StrSelect & SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "TASK_CLASS")).TableName & " task on pms.object_id = task.object_id"
            p_StrSelect = p_StrSelect + " order by pms.cn_wbs_code"
        ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeOracle Then
            ' Same column list and filters as the SQL Server branch. Here the task table is joined
            ' with a comma and the (+) outer-join marker.
            p_StrSelect = p_StrSelect + " select pms.depth,"
            p_StrSelect = p_StrSelect + " pms.cn_wbs_code,"
            p_StrSelect = p_StrSelect + " pms.class_id,"
            p_StrSelect = p_StrSelect + " pms.object_id,"
            p_StrSelect = p_StrSelect + " pms.revision,"
            p_StrSelect = p_StrSelect + " pms.cn_progress, "
            For i As Integer = 2 To OEMCollection.Count
                p_StrSelect = p_StrSelect & " itask." & OEMCollection.Item(i) & ", "
            Next
            If GetRealName(SmSession, "DivisionName") Is Nothing = False Then
                p_StrSelect = p_StrSelect & " itask." & GetRealName(SmSession, "DivisionName") & ", "
            End If
            p_StrSelect = p_StrSelect & GetRealName(SmSession, "PMS_NAME")
            p_StrSelect = p_StrSelect & " from (select DISTINCT a.ilevel as depth,"
            p_StrSelect = p_StrSelect & "a.par_object_id,"
            p_StrSelect = p_StrSelect & "a.son_object_id as object_id,"
            p_StrSelect = p_StrSelect & "b.class_id,"
            p_StrSelect = p_StrSelect & "b.revision,"
            p_StrSelect = p_StrSelect & "b.cn_wbs_code,"
            p_StrSelect = p_StrSelect & "b." & GetRealName(SmSession, "PMS_NAME") & ","
            p_StrSelect = p_StrSelect & "b.cn_progress"
            p_StrSelect = p_StrSelect & " from pms_expand a, tn_pms b"
            p_StrSelect = p_StrSelect & " where a.current_id = " & SmSession.UserMetaInfo.UserId
            p_StrSelect = p_StrSelect + " and a.session_name = '" & SmSession.SessionName & "'"
            If cbShowSteps.Checked = False Then
                p_StrSelect = p_StrSelect + " and b.class_id = " & ProjectClassID.ToString
            End If
            p_StrSelect = p_StrSelect + " and b.object_id = a.son_object_id) pms, "
            ' The (+) on the itask side keeps expanded rows that have no matching task row, as the
            ' left outer join does for SQL Server.
            p_StrSelect = p_StrSelect & SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "TASK_CLASS")).TableName & " itask" & " where pms.object_id = itask.object_id(+)"
            p_StrSelect = p_StrSelect + " order by pms.cn_wbs_code"
        End If
        SmQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct

        SmQuery.SelectStatement = p_StrSelect
        SmQuery.Run()
        Dim strOidList As SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecordList = SmQuery.QueryResult
        ' With no rows the function returns before the table is built. dtOutput keeps its earlier
        ' value and the repeater is not rebound.
        If strOidList.RecordCount < 1 Then
            Page.ClientScript.RegisterStartupScript(Me.GetType(), "SmScript", "There is no child.")
            Exit Function
        End If
        Dim DocumentClassID As Integer
        Dim ProjectRevision As String = SmQuery.QueryResult.ValueAsString("REVISION", 0)
        DocumentClassID = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "DOC_CLASS")).ClassId
        Dim icount As Integer = 0
        Dim LowerQuery As ISmQueryDefinition = SmSession.ObjectStore.NewQueryDefinition
        LowerQuery.Roles.Add(0, "L")
        LowerQuery.Select.Add("OBJECT_ID", "S", False)
        LowerQuery.Select.Add("CLASS_ID", "S", False)
        LowerQuery.RecordLimit = 1000
        ' The eight text columns match the header cells the startup script fills. ObjectId and
        ' ClassId identify the task, and DocObjectId and DocClassId identify the document. Task
        ' rows leave the output columns empty, and document rows leave Task Name and Progress
        ' empty.
        dtOutput = New DataTable("tblOutput")
        dtOutput.Columns.Add("No", GetType(String))
        dtOutput.Columns.Add("Task Name", GetType(String))
        dtOutput.Columns.Add("Progress", GetType(String))
        dtOutput.Columns.Add("Owner", GetType(String))
        dtOutput.Columns.Add("Output ID", GetType(String))
        dtOutput.Columns.Add("Output Name", GetType(String))
        dtOutput.Columns.Add("Output Revision", GetType(String))
        dtOutput.Columns.Add("Output W/F State", GetType(String))
        dtOutput.Columns.Add("ObjectId", GetType(Integer))
        dtOutput.Columns.Add("ClassId", GetType(Int16))

        dtOutput.Columns.Add("DocObjectId", GetType(Integer))
        dtOutput.Columns.Add("DocClassId", GetType(Int16))
        For i As Integer = 0 To SmQuery.QueryResult.RecordCount - 1

            Dim bln As Boolean
            ' Task rows are filtered. Rows of other classes are kept only when Show Steps is
            ' checked.
            If ProjectClassID = SmQuery.QueryResult.Value("CLASS_ID", i) Then
                ' Count 0 means no OEM configuration was loaded, so only the division filter
                ' applies. If the OEM XML exists but has no children, Count is 1 and the OEM
                ' branch runs with only "All" to choose from.
                If OEMCollection.Count = 0 Then
                    If GetRealName(SmSession, "DivisionName") Is Nothing = True Then
                        bln = True
                    Else
                        ' "All" keeps every task. Otherwise the task's division value must equal
                        ' the lookup Id of the selected name. For example, if "North" maps to Id
                        ' 5, only rows whose division column reads "5" are kept.
                        If ddlDivision.SelectedValue = "All" OrElse SmQuery.QueryResult.ValueAsString(GetRealName(SmSession, "DivisionName"), i) = DivisionCollection(ddlDivision.SelectedValue) Then
                            bln = True
                        Else
                            bln = False
                        End If
                    End If
                Else
                    ' OEMCollection turns the selected OEM name into its column name. A task
                    ' passes only when that boolean column is true, after which the division rules
                    ' below apply.
                    If ddlOEM.SelectedValue = "All" OrElse SmQuery.QueryResult.ValueAsBoolean(OEMCollection.Item(ddlOEM.SelectedValue), i) = True Then
                        If GetRealName(SmSession, "DivisionName") Is Nothing = True Then
                            bln = True
                        Else
                            If ddlDivision.SelectedValue = "All" Then
                                bln = True
                            Else
                                ' A task with no division value is excluded whenever a specific
                                ' division is selected.
                                If SmQuery.QueryResult.ValueAsString(GetRealName(SmSession, "DivisionName"), i) Is Nothing = True Then
                                    bln = False
                                Else
                                    If SmQuery.QueryResult.ValueAsString(GetRealName(SmSession, "DivisionName"), i) = DivisionCollection(ddlDivision.SelectedValue) Then
                                        bln = True
                                    Else
                                        bln = False
                                    End If
                                End If
                            End If
                        End If
                    Else
                        bln = False
                    End If
                End If
            Else
                If cbShowSteps.Checked = True Then
                    bln = True
                Else
                    bln = False
                End If
            End If
            If bln = True Then
                Dim dr As DataRow = dtOutput.NewRow
                ' Three-digit numbering shared with document rows, because ShowDocumentsPMS
                ' advances icount by reference. For example, the first task gets "000", its two
                ' documents get "001" and "002", and the next task gets "003".
                dr.Item("No") = Format(icount, "000")
                ' A null or empty name gives an empty cell without indentation.
                If IsDBNull(SmQuery.QueryResult.Value(GetRealName(SmSession, "PMS_NAME"), i)) = True OrElse SmQuery.QueryResult.Value(GetRealName(SmSession, "PMS_NAME"), i) = "" Then
                    dr.Item("Task Name") = ""
                Else
                    ' The indentation is DEPTH copies of four non-breaking-space entities. For
                    ' example, depth 2 gives eight spaces before the name.
                    For k As Integer = 0 To SmQuery.QueryResult.Value("DEPTH", i) - 1
                        dr("Task Name") += "&nbsp;&nbsp;&nbsp;&nbsp;"
                    Next
                    dr("Task Name") += SmQuery.QueryResult.Value(GetRealName(SmSession, "PMS_NAME"), i)
                End If
                dr.Item("ObjectId") = SmQuery.QueryResult.Value("OBJECT_ID", i)
                dr.Item("ClassId") = SmQuery.QueryResult.Value("CLASS_ID", i)
                dr.Item("Progress") = SmQuery.QueryResult.Value("CN_PROGRESS", i)
                ' One query per kept task lists its related users.
                dr.Item("Owner") = ShowOperators(SmQuery.QueryResult.Value("OBJECT_ID", i))
                icount = icount + 1
                dtOutput.Rows.Add(dr)
                ' Runs one document query per deliverable configuration. Item is u+1 because
                ' Collection is 1-based. LinkClassCollection was built from the same xe nodes, so
                ' the two counts match.
                For u As Integer = 0 To xe.ChildNodes.Count - 1
                    ShowDocumentsPMS(CType(LinkClassCollection.Item(u + 1), SelectedDeliverable), SmQuery.QueryResult.Value("CLASS_ID", i), SmQuery.QueryResult.Value("OBJECT_ID", i), dtOutput, icount)
                Next
            End If
        Next
        ' Marks all rows unchanged before the table is saved in view state and bound to the
        ' repeater.
        dtOutput.AcceptChanges()
        Me.ViewState("dtOutput") = dtOutput
        Me.rptOutput.DataSource = dtOutput
        Me.rptOutput.DataBind()
        Return strResult
    End Function
    ''' <summary>
    ''' Returns "Last,First" for each user linked to the task through pms_taskuser, joined with ";
    ''' ". For example, two users give "L1,F1; L2,F2". With no linked users it returns an empty
    ''' string. Both database branches build the same SQL.
    ''' </summary>
    Private Function ShowOperators(ByVal ObjectID As Integer) As String
        Dim StrSelect As String = ""
        Dim strOwner As String = ""
        Dim SmQuery As ISmSimpleQuery
        SmQuery = SmSession.ObjectStore.NewSimpleQuery
        SmQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
        If SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeMSSQLServer Then
            'SQLServer
            StrSelect = "select b.first_name, b.last_name"
            StrSelect = StrSelect & " from pms_taskuser a, users b"
            StrSelect = StrSelect & " where cn_task_id = " & ObjectID
            StrSelect = StrSelect & " and a.cn_reluser_id = b.object_id"
        ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeOracle Then
            'Oracle
            StrSelect = "select b.first_name, b.last_name"
            StrSelect = StrSelect & " from pms_taskuser a, users b"
            StrSelect = StrSelect & " where cn_task_id = " & ObjectID
            StrSelect = StrSelect & " and a.cn_reluser_id = b.object_id"
        End If
        SmQuery.SelectStatement = StrSelect
        SmQuery.Run()
        For i As Integer = 0 To SmQuery.QueryResult.RecordCount - 1
            If i > 0 Then
                strOwner += "; "
            End If
            strOwner += SmQuery.QueryResult.ValueAsString("LAST_NAME", i) & "," & SmQuery.QueryResult.ValueAsString("FIRST_NAME", i)
        Next
        SmQuery.QueryResult.Clear()
        SmQuery = Nothing
        StrSelect = ""
        Return strOwner
    End Function
    ''' <summary>
    ''' Adds one row for each document of Selected's class that is linked to the task in either
    ''' direction of the link table. Numbering continues from iLine, and the caller's count is
    ''' advanced. The workflow state name comes from an outer join to the State class table, so
    ''' documents without a state are still listed.
    ''' </summary>
    Private Sub ShowDocumentsPMS(ByVal Selected As SelectedDeliverable, ByVal TaskClassId As String, ByVal TaskObjectID As String, ByRef dtOutput As DataTable, ByRef iLine As Integer)
        Dim strSelect As String = ""
        Dim StateClass As String = SmSession.MetaInfo.SmClassByName("State").TableName
        Dim SmQuery As ISmSimpleQuery
        SmQuery = SmSession.ObjectStore.NewSimpleQuery
        If SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeMSSQLServer Then
            'SQLServer
            strSelect = "SELECT d.OBJECT_ID, d.CLASS_ID, d." & Selected.ID & ", dp.CN_WEIGHT, d.REVISION, d." & Selected.Name & ", s.TDM_NAME AS STATE, d.USER_OBJECT_ID"
            strSelect = strSelect & " FROM " & Selected.TableName & " d LEFT OUTER JOIN " & StateClass & " s ON d.STATE = s.OBJECT_ID, "
            strSelect = strSelect & Selected.LinkTableName & " dp"
            strSelect = strSelect & " WHERE d.OBJECT_ID IS NOT NULL"
        ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeOracle Then
            'Oracle
            strSelect = "SELECT d.OBJECT_ID, d.CLASS_ID, d." & Selected.ID & ", dp.CN_WEIGHT, d.REVISION, d." & Selected.Name & ", s.TDM_NAME AS STATE, d.USER_OBJECT_ID"
            strSelect = strSelect & " FROM " & Selected.TableName & " d, " & StateClass & " s, " & Selected.LinkTableName & " dp"
            ' The Oracle WHERE clause begins with the state outer join, and the shared link
            ' conditions are appended to it.
            strSelect = strSelect & " WHERE d.STATE = s.OBJECT_ID(+)"
        End If
        ' The link can store the document on either side. For example, for task 100 of class 20, a
        ' row matches when the document is OBJECT_ID1 with 100 and 20 on side 2, or the reverse.
        strSelect = strSelect & " AND ((d.OBJECT_ID = dp.OBJECT_ID1 AND dp.OBJECT_ID2 = " & TaskObjectID & " AND dp.CLASS_ID2 = " & TaskClassId & ")"
        strSelect = strSelect & " OR (d.OBJECT_ID = dp.OBJECT_ID2 AND dp.OBJECT_ID1 = " & TaskObjectID & " AND dp.CLASS_ID1 = " & TaskClassId & "))"

        SmQuery.SelectStatement = strSelect
        SmQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
        SmQuery.Run()
        For i As Integer = 0 To SmQuery.QueryResult.RecordCount - 1
            Dim dr As DataRow = dtOutput.NewRow
            dr.Item("No") = Format(iLine, "000")
            ' The document ids are set only when an output ID is present. Otherwise DocObjectId
            ' and DocClassId stay DBNull for that row.
            If IsDBNull(SmQuery.QueryResult.ValueAsString(Selected.ID, i)) = True Or SmQuery.QueryResult.ValueAsString(Selected.ID, i) = "" Then
                dr.Item("Output ID") = ""
            Else
                dr.Item("Output ID") = SmQuery.QueryResult.ValueAsString(Selected.ID, i)
                dr.Item("DocObjectId") = SmQuery.QueryResult.ValueAsString("OBJECT_ID", i)
                dr.Item("DocClassId") = SmQuery.QueryResult.ValueAsString("CLASS_ID", i)
            End If
            If IsDBNull(SmQuery.QueryResult.ValueAsString(Selected.Name, i)) = True Or SmQuery.QueryResult.ValueAsString(Selected.Name, i) = "" Then
                dr.Item("Output Name") = ""
            Else
                dr.Item("Output Name") = SmQuery.QueryResult.ValueAsString(Selected.Name, i)
            End If
            If IsDBNull(SmQuery.QueryResult.ValueAsString("REVISION", i)) = True Or SmQuery.QueryResult.ValueAsString("REVISION", i) = "" Then
                dr.Item("Output Revision") = ""
            Else
                dr.Item("Output Revision") = SmQuery.QueryResult.ValueAsString("REVISION", i)
            End If
            dr.Item("Output W/F State") = SmQuery.QueryResult.ValueAsString("STATE", i)
            ' Document rows carry their task's ids, so every row refers back to the task it
            ' belongs to. The string arguments are converted to the columns' Integer and Int16
            ' types.
            dr.Item("ObjectId") = TaskObjectID
            dr.Item("ClassId") = TaskClassId
            iLine = iLine + 1
            dtOutput.Rows.Add(dr)
        Next
    End Sub
#Region " Control Event "
    ''' <summary>
    ''' Holds one deliverable configuration: the document class table, the link class table, and the
    ''' column names read as Output ID and Output Name.
    ''' </summary>
    Public Class SelectedDeliverable
        Public TableName As String
        Public LinkTableName As String
        Public ID As String
        Public Name As String
    End Class
    ''' <summary>
    ''' Empty handler, so changing the division draws nothing by itself. The new selection takes
    ''' effect when ImageButton1_Click calls DrawDeliverable.
    ''' </summary>
    Protected Sub ddlDivision_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddlDivision.SelectedIndexChanged
    End Sub
    ''' <summary>
    ''' Empty handler, so the OEM selection is applied only on the next DrawDeliverable call from
    ''' the image button.
    ''' </summary>
    Protected Sub ddlOEM_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddlOEM.SelectedIndexChanged
    End Sub
    ''' <summary>
    ''' Redraws with the current dropdown and checkbox state. Page_Load has already rebuilt the
    ''' collections and xe in this request because Load runs before control events. The session copy
    ''' is then replaced with the new table.
    ''' </summary>
    Protected Sub ImageButton1_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ImageButton1.Click
        DrawDeliverable(LinkClassCollection, OEMCollection, xe)
        Session("dtOutput") = dtOutput
    End Sub

#End Region
End Class
