Imports System.Web.UI
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Foundation

''' <summary>
''' Renders a Gantt-style schedule report for one project object named in the query string.
''' Page_Load checks the license and permissions, finds the date span across all revisions, fixes
''' the pixel scale and writes the year and month header rows into LiteralHeader. It then hands the
''' last-revision object to DrawBarGraph. DrawBarGraph writes one small table per WBS row into
''' LiteralBar and calls DrawLinePlan and DrawLineActual for the bars of each revision. SmSession
''' and Me.ScreenWidth are set in Page_Load before DrawBarGraph reads them, so DrawBarGraph cannot
''' be called on its own.
''' </summary>
Public Class GanttBar4
    Inherits System.Web.UI.Page

    ' Member Variables of global in Page 
    Protected SmSession As ISmSession
    ''' <summary>
    ''' Passed to every SmartProjectGetTranslatedMessage call, which looks up display text by key
    ''' and falls back to the English literal given with it.
    ''' </summary>
    Private MyNlsUtility As SmarTeam.Std.Foundation.NlsUtility
    ''' <summary>
    ''' Raw "nb" query value; it is only written to the page after Server.HtmlEncode in the
    ''' navigation label.
    ''' </summary>
    Private NLSString As String
    ''' <summary>
    ''' Pixel width of the month grid, equal to NOOfInterval times the number of month columns.
    ''' Page_Load sets it through Me because its own local ScreenWidth hides this field, and
    ''' DrawBarGraph reads it as the width of each bar cell.
    ''' </summary>
    Protected ScreenWidth As Integer

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

#End Region

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#Region "Picture function"
    ''' <summary>
    ''' Order matters: cache headers, license, query values, object lookup, authorization, date
    ''' span, header HTML, then bars. Any exception along the way skips the remaining steps and is
    ''' reported by SmShowAlert in the Catch block.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' The three headers stop browsers and proxies from reusing an old copy, so each
            ' request reads the schedule again.
            Response.AddHeader("Cache-Control", "no-cache")
            Response.AddHeader("Expires", "-1")
            Response.AddHeader("Pragma", "no-cache")

            Dim Keycode As String
            ' This local hides the field of the same name. It holds only the requested browser
            ' width, which is used to size the month columns, and the computed chart width is
            ' written to Me.ScreenWidth further down.
            Dim ScreenWidth As Integer
            Dim ScreenHeight As Integer
            Dim CurrentColumn As Short
            Dim MultiProjectObjectId As Integer

            ScreenWidth = 0
            ScreenHeight = 0
            CurrentColumn = 0
            MultiProjectObjectId = 0
            SmSession = SessionUtility.SmSession

            ' The license helper returns a key string, and only that exact literal passes. Any
            ' other value is appended to the translated error text so the reason is shown to the
            ' user.
            Keycode = LicenseModule.IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)
            If Keycode <> "iTiSoK" Then
                Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "LBLLICENSE", "It is faild to get license.") & " : " & Keycode)
            End If

            ' A missing query key gives Nothing, and CType turns it into 0. A non-numeric value
            ' throws, which the Catch block reports.
            CurrentColumn = CType(Request.QueryString("cid"), Short)
            MultiProjectObjectId = CType(Request.QueryString("oid"), Integer)
            ScreenWidth = CType(Request.QueryString("Width"), Integer)
            ScreenHeight = CType(Request.QueryString("Height"), Integer)
            NLSString = CType(Request.QueryString("nb"), String)

            Dim BaseProjectObj As ISmObject

            ' cid is the class id and oid the object id of the project that the report is built
            ' for.
            BaseProjectObj = SmSession.ObjectStore.RetrieveObject(CurrentColumn, MultiProjectObjectId)

            If BaseProjectObj Is Nothing Then
                Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "COMMON.MSG1", "Can't retrieve object."))
            End If

            ' Or, not OrElse, so both checks always run; the page needs read authorization and the
            ' division check to both pass.
            If CheckAuthorization(SmSession, BaseProjectObj, CType(SmAuthorizationValue.smAuthorizationRead, SmarTeam.Std.Interop.SmarTeam.SmApplic.SmAuthorizationValue)) = False Or CheckDevisionAuthorization(SmSession, BaseProjectObj) = False Then
                Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "AUTHORIZATION.ALERTMSG", "You don't have permission. Contact system administrator."))
            End If
            ' If either dimension is missing or zero, both fall back to 800 by 600 together.
            If ScreenWidth = 0 Or ScreenHeight = 0 Then
                ScreenWidth = 800
                ScreenHeight = 600
            End If

            Dim OmClass As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmClassAttributes
            OmClass = BaseProjectObj.SmClass.Attributes()
            Dim AllActualRevision As ISmObjects
            ' Every revision of the base project is scanned so the chart range covers plan and
            ' result dates of old and new revisions alike.
            AllActualRevision = BaseProjectObj.RetrieveAllRevisions(OmClass)
            If AllActualRevision Is Nothing Then
                Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "COMMON.MSG1", "Can't retrieve object."))
            End If
            Dim ProjectSchedule As ISmObject
            ' MinStartDate starts at DateTime.MaxValue so the first real start replaces it.
            ' MaxEndDate starts at the Date default (MinValue) so the first real end replaces it.
            Dim MinStartDate As Date = DateTime.MaxValue
            Dim MaxEndDate As Date
            Dim A As Integer
            For A = 0 To AllActualRevision.Count - 1
                ProjectSchedule = AllActualRevision.Item(A)
                ' A ValueAsDouble of 0 is taken as an empty date and skipped. Plan and result
                ' starts both compete for the minimum, and plan and result ends both compete for
                ' the maximum.
                If CType(ProjectSchedule.Data, SmarTeam.Std.Interop.SmarTeam.SmRecList.ISmRecord).ValueAsDouble("CN_PLAN_START") <> 0 Then
                    If CType(ProjectSchedule.Data, SmarTeam.Std.Interop.SmarTeam.SmRecList.ISmRecord).Value("CN_PLAN_START") < MinStartDate Then
                        MinStartDate = CType(ProjectSchedule.Data, SmarTeam.Std.Interop.SmarTeam.SmRecList.ISmRecord).Value("CN_PLAN_START")
                    End If
                End If
                If CType(ProjectSchedule.Data, SmarTeam.Std.Interop.SmarTeam.SmRecList.ISmRecord).ValueAsDouble("CN_RESULT_START") <> 0 Then
                    If CType(ProjectSchedule.Data, SmarTeam.Std.Interop.SmarTeam.SmRecList.ISmRecord).Value("CN_RESULT_START") < MinStartDate Then
                        MinStartDate = CType(ProjectSchedule.Data, SmarTeam.Std.Interop.SmarTeam.SmRecList.ISmRecord).Value("CN_RESULT_START")
                    End If
                End If
                If CType(ProjectSchedule.Data, SmarTeam.Std.Interop.SmarTeam.SmRecList.ISmRecord).ValueAsDouble("CN_PLAN_END") <> 0 Then
                    If CType(ProjectSchedule.Data, SmarTeam.Std.Interop.SmarTeam.SmRecList.ISmRecord).Value("CN_PLAN_END") > MaxEndDate Then
                        MaxEndDate = CType(ProjectSchedule.Data, SmarTeam.Std.Interop.SmarTeam.SmRecList.ISmRecord).Value("CN_PLAN_END")
                    End If
                End If
                If CType(ProjectSchedule.Data, SmarTeam.Std.Interop.SmarTeam.SmRecList.ISmRecord).ValueAsDouble("CN_RESULT_END") <> 0 Then
                    If CType(ProjectSchedule.Data, SmarTeam.Std.Interop.SmarTeam.SmRecList.ISmRecord).Value("CN_RESULT_END") > MaxEndDate Then
                        MaxEndDate = CType(ProjectSchedule.Data, SmarTeam.Std.Interop.SmarTeam.SmRecList.ISmRecord).Value("CN_RESULT_END")
                    End If
                End If
            Next

            Dim NOOfYear As Integer
            Dim NOOfMonth As Integer
            Dim MaxEndResultDateForCalc As Date
            Dim MinStartDateForCalc As Date
            Dim NOOfInterval As Integer

            ' NumRev is passed as is; the object returned here is the one whose WBS tree
            ' DrawBarGraph expands.
            Dim NumRev As Integer = 2
            ProjectSchedule = BaseProjectObj.RetrieveLastRevisionObject(NumRev)
            If ProjectSchedule Is Nothing Then
                Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "COMMON.MSG1", "Can't retrieve object."))
            End If


            ' When no revision has any date, or every start lies after every end, the start is
            ' pulled back to the end so the day and month counts below are never negative.
            If MinStartDate > MaxEndDate Then
                MinStartDate = MaxEndDate
            End If

            ' DateDiff counts calendar boundaries crossed, not elapsed time. For example, a start
            ' in mid-November and an end in mid-February of the next year give NOOfYear 1 and
            ' NOOfMonth 3, so there are four month columns, November to February.
            NOOfYear = DateDiff(DateInterval.Year, MinStartDate, MaxEndDate)
            NOOfMonth = DateDiff(DateInterval.Month, MinStartDate, MaxEndDate)
            MinStartDateForCalc = DateAdd(DateInterval.Day, -Day(MinStartDate) + 1, MinStartDate)
            MaxEndResultDateForCalc = DateAdd(DateInterval.Day, -Day(MaxEndDate) + 1, MaxEndDate)
            MaxEndResultDateForCalc = DateAdd(DateInterval.Month, 1, MaxEndResultDateForCalc)
            ' The requested width less 680 pixels is shared evenly by the NOOfMonth+1 columns, and
            ' CInt rounds the result. For example, 800 wide with 4 columns gives 120/4 = 30, while
            ' 800 wide with 12 columns gives 10, which is raised to the 15-pixel minimum.
            NOOfInterval = CInt((ScreenWidth - 680) / (NOOfMonth + 1))
            If NOOfInterval < 15 Then
                NOOfInterval = 15
            End If
            ' Because of the 15-pixel floor, the grid can be wider than the requested screen
            ' width.
            Me.ScreenWidth = NOOfInterval * (NOOfMonth + 1)

            Dim Ratio As Double
            ' Ratio is pixels per day. For example, 4 columns of 30 pixels over four months
            ' totalling 120 days give 120/120 = 1.0, so a task starting 10 days after the grid
            ' start is drawn 10 pixels in.
            Ratio = Me.ScreenWidth / DateDiff(DateInterval.Day, MinStartDateForCalc, MaxEndResultDateForCalc)
            Dim sb As New System.Text.StringBuilder(3000)
            Dim MonthOfYear As Integer
            ' Page Subject 
            lblPageSubject.Text = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "LBLGANTTCHART", "Project Schedule Report")
            ' The nb text is HTML-encoded, while the translated subject is inserted as is, with an
            ' encoded ">" between them.
            lblPageNav.Text = Server.HtmlEncode(NLSString) + "&gt;" + lblPageSubject.Text
            ' Header row one is a WBS cell spanning two rows, then one cell per calendar year
            ' whose colspan is that year's month count, then four date headings. Row two holds the
            ' month numbers.
            sb.Append("<tr><td width='100%' rowspan='2'>" + MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "LBLWBS", "WBS") + "</td>")
            ' The first year gets the months from the start month through December, and middle
            ' years get 12 columns labelled start year plus A. The last year gets NOOfMonth+1 -
            ' 12*(NOOfYear-1) - first-year columns, labelled with MaxEndDate's year. With a
            ' November start and NOOfMonth 3, that is 2 columns (Nov, Dec) and then 4 - 0 - 2 = 2
            ' (Jan, Feb).
            For A = 0 To NOOfYear
                If A = 0 Then
                    ' 13 minus the start month is the number of months left in the start year,
                    ' counting the start month. If that exceeds NOOfMonth, the whole range fits in
                    ' one year, NOOfYear is 0 and this is the only pass.
                    If 13 - Month(MinStartDateForCalc) > NOOfMonth Then
                        'Same Year
                        MonthOfYear = NOOfMonth
                        sb.Append("<td colspan='" + CType(MonthOfYear + 1, String) + "'>" + CType(Year(MinStartDateForCalc), String) + "</td>")
                    Else
                        'Other Year
                        MonthOfYear = 13 - Month(MinStartDateForCalc)
                        sb.Append("<td colspan='" + CType(MonthOfYear, String) + "'>" + CType(Year(MinStartDateForCalc), String) + "</td>")
                    End If
                ElseIf A = NOOfYear Then
                    'Target Year
                    sb.Append("<td colspan='" + CType(NOOfMonth + 1 - (12 * (NOOfYear - 1)) - MonthOfYear, String) + "'>" + CType(Year(MaxEndDate), String) + "</td>")
                Else
                    'Other Year
                    sb.Append("<td colspan='12'>" + CType(A + Year(MinStartDateForCalc), String) + "</td>")
                End If
            Next
            sb.Append("<td width='70' nowrap rowspan='2'>" + MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "LBLSTARTPLAN", "Start Plan") + "</td>" + _
                    "<td width='70' nowrap rowspan='2'>" + MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "LBLENDPLAN", "End Plan") + "</td>" + _
                    "<td width='70' nowrap rowspan='2'>" + MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "LBLSTARTRESULT", "Start Result") + "</td>" + _
                    "<td width='70' nowrap rowspan='2'>" + MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "LBLENDRESULT", "End Result") + "</td></tr><tr>")

            ' Month labels start at the grid's first month and wrap from 12 to 1, giving one cell
            ' of width NOOfInterval per column so they line up with the year spans above.
            MonthOfYear = Month(MinStartDateForCalc)
            For A = 0 To NOOfMonth
                sb.Append("<td width='" + CType(NOOfInterval, String) + "' nowrap >" + CType(MonthOfYear, String) + "</td>")
                If MonthOfYear = 12 Then
                    MonthOfYear = 1
                Else
                    MonthOfYear = MonthOfYear + 1
                End If
            Next

            sb.Append("</tr>")
            LiteralHeader.Text = sb.ToString
            Dim SbBar As New System.Text.StringBuilder(1000)
            ' The count of the base project's revisions fixes how many bar rows every WBS entry
            ' gets. Each entry's own revision count is compared against it.
            DrawBarGraph(SbBar, ProjectSchedule, MinStartDateForCalc, Ratio, AllActualRevision.Count)
            LiteralBar.Text = SbBar.ToString
        Catch ex As Exception
            ' Output already assigned to the literals before the failure is left in place, and the
            ' error is shown through SmShowAlert.
            SmShowAlert(Page, ex, False)
        End Try
    End Sub
#End Region

#Region "Drawing bar function"

    ''' <summary>
    ''' Calls the get_expand_pms procedure for the given object, user id and session name, then
    ''' selects the pms_expand rows keyed by that same user and session joined to tn_pms, ordered by
    ''' WBS code. Each row becomes one table with a name cell, NORevision+1 bar rows and four date
    ''' cells, wrapped in trigger divs and branch spans that let the client expand and collapse
    ''' children. The result is appended to sb.
    ''' </summary>
    Protected Sub DrawBarGraph(ByRef sb As System.Text.StringBuilder, ByVal ProjectSchedule As ISmObject, ByVal StartDate As Date, ByVal Ratio As Double, ByVal NORevision As Integer)
        Dim ExpandSql As String = ""
        Dim i As Integer 'Loop Number
        Dim StartDateTmp As Date
        Dim EndDateTmp As Date
        Dim RsChildTask As SmarTeam.Std.Interop.SmarTeam.SmRecList.SmRecordList
        Dim EndResultDateTmp As Date
        Dim StartResultDateTmp As Date

        Dim SmQuery1 As ISmSimpleQuery
        Dim SmQuery2 As ISmSimpleQuery
        SmQuery1 = SmSession.ObjectStore.NewSimpleQuery
        Dim ExecuteExpandSql As Integer
        ' Single quotes are doubled because the session name is placed inside SQL string literals
        ' in both statements below.
        Dim SafeSessionName As String = Replace(SmSession.SessionName, "'", "''")

        ' SQL Server takes "exec name args" and Oracle takes "call name(args)". For any other
        ' database type ExpandSql stays empty.
        If SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeMSSQLServer Then
            ExpandSql = "exec get_expand_pms " + CType(ProjectSchedule.ObjectId, String) + ","
            ExpandSql = ExpandSql + CType(SmSession.UserMetaInfo.UserId, String) & ","
            ExpandSql = ExpandSql & "'" & SafeSessionName & "'"
        Else
            If SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeOracle Then
                ExpandSql = "call get_expand_pms (" + CType(ProjectSchedule.ObjectId, String) + ","
                ExpandSql = ExpandSql + CType(SmSession.UserMetaInfo.UserId, String) & ","
                ExpandSql = ExpandSql & "'" & SafeSessionName & "')"
            End If
        End If

        ' The procedure call is committed before the select, which reads pms_expand filtered by
        ' the same user id and session name, so the two statements must run in this order.
        ExecuteExpandSql = SmSession.DatabaseConnection.ExecSQL3(ExpandSql)
        SmSession.DatabaseConnection.TransactionCommit()

        ExpandSql = ""
        ' The inner query takes DISTINCT expand rows with their depth and joins them to tn_pms.
        ' The outer join to the task class table is written as ANSI LEFT OUTER JOIN for SQL Server
        ' and with Oracle's (+) form below. The name column is resolved through GetRealName.
        ' Sorting by cn_wbs_code matters because the rendering loop assumes each parent comes
        ' right before its deeper children.
        If SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeMSSQLServer Then
            ExpandSql = ExpandSql & " select pms.cn_progress, "
            ExpandSql = ExpandSql & " pms.depth, "
            ExpandSql = ExpandSql & " pms.cn_wbs_code, "
            ExpandSql = ExpandSql & " pms.class_id, "
            ExpandSql = ExpandSql & " pms.object_id, "
            ExpandSql = ExpandSql & " pms.revision, "
            ExpandSql = ExpandSql + " " + GetRealName(SmSession, "PMS_NAME") + ","
            ExpandSql = ExpandSql & "pms.cn_plan_start,"
            ExpandSql = ExpandSql & "pms.cn_plan_end,"
            ExpandSql = ExpandSql & "pms.cn_result_start,"
            ExpandSql = ExpandSql & "pms.cn_result_end"
            ExpandSql = ExpandSql & " from (select DISTINCT a.ilevel as depth,"
            ExpandSql = ExpandSql & "a.par_object_id,"
            ExpandSql = ExpandSql & "a.son_object_id as object_id,"
            ExpandSql = ExpandSql & "b.class_id,"
            ExpandSql = ExpandSql & "b.revision,"
            ExpandSql = ExpandSql & "b.cn_wbs_code,"
            ExpandSql = ExpandSql + "b." + GetRealName(SmSession, "PMS_NAME") + ","
            ExpandSql = ExpandSql & "b.cn_plan_start,"
            ExpandSql = ExpandSql & "b.cn_plan_end,"
            ExpandSql = ExpandSql & "b.cn_result_start,"
            ExpandSql = ExpandSql & "b.cn_result_end,"
            ExpandSql = ExpandSql & "b.cn_term,"
            ExpandSql = ExpandSql & "b.cn_progress"
            ExpandSql = ExpandSql & " from pms_expand a, tn_pms b"
            ExpandSql = ExpandSql + " where a.current_id = " + CType(SmSession.UserMetaInfo.UserId, String)
            ExpandSql = ExpandSql & " and a.session_name = '" & SafeSessionName & "'"
            ExpandSql = ExpandSql & " and b.object_id = a.son_object_id) pms left outer join "
            ExpandSql = ExpandSql + SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "TASK_CLASS")).TableName + " task on pms.object_id = task.object_id"
            ExpandSql = ExpandSql & " order by pms.cn_wbs_code"
        Else
            If SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeOracle Then
                ExpandSql = ExpandSql & " select pms.cn_progress, "
                ExpandSql = ExpandSql & " pms.depth,"
                ExpandSql = ExpandSql & " pms.cn_wbs_code,"
                ExpandSql = ExpandSql & " pms.class_id,"
                ExpandSql = ExpandSql & " pms.object_id,"
                ExpandSql = ExpandSql & " pms.revision,"
                ExpandSql = ExpandSql + " pms." + GetRealName(SmSession, "PMS_NAME") + ","
                ExpandSql = ExpandSql & "pms.cn_plan_start,"
                ExpandSql = ExpandSql & "pms.cn_plan_end,"
                ExpandSql = ExpandSql & "pms.cn_result_start,"
                ExpandSql = ExpandSql & "pms.cn_result_end"
                ExpandSql = ExpandSql & " from (select DISTINCT a.ilevel as depth,"
                ExpandSql = ExpandSql & "a.par_object_id,"
                ExpandSql = ExpandSql & "a.son_object_id as object_id,"
                ExpandSql = ExpandSql & "b.class_id,"
                ExpandSql = ExpandSql & "b.revision,"
                ExpandSql = ExpandSql & "b.cn_wbs_code,"
                ExpandSql = ExpandSql + "b." + GetRealName(SmSession, "PMS_NAME") + ","
                ExpandSql = ExpandSql & "b.cn_plan_start,"
                ExpandSql = ExpandSql & "b.cn_plan_end,"
                ExpandSql = ExpandSql & "b.cn_result_start,"
                ExpandSql = ExpandSql & "b.cn_result_end,"
                ExpandSql = ExpandSql & "b.cn_term,"
                ExpandSql = ExpandSql & "b.cn_progress"
                ExpandSql = ExpandSql & " from pms_expand a, tn_pms b"
                ExpandSql = ExpandSql + " where a.current_id = " + CType(SmSession.UserMetaInfo.UserId, String)
                ExpandSql = ExpandSql & " and a.session_name = '" & SafeSessionName & "'"
                ExpandSql = ExpandSql & " and b.object_id = a.son_object_id) pms, "
                ExpandSql = ExpandSql + SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "TASK_CLASS")).TableName + " itask where pms.object_id = itask.object_id(+)"
                ExpandSql = ExpandSql & " order by pms.cn_wbs_code"
            End If
        End If

        ' SmConnectionAndStruct is the mode used here before Run; QueryResult is then read both
        ' through RsChildTask and directly from SmQuery1.
        SmQuery1.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
        SmQuery1.SelectStatement = ExpandSql
        SmQuery1.Run()
        RsChildTask = SmQuery1.QueryResult
        ' With no rows the method returns before writing anything, so LiteralBar ends up empty.
        If RsChildTask.RecordCount < 1 Then
            Page.ClientScript.RegisterStartupScript(Me.GetType(), "SmScript", "There is no child.")
            Exit Sub
        End If
        SmQuery2 = SmSession.ObjectStore.NewSimpleQuery
        ' The loop handles each row in WBS order and compares its depth with the rows before and
        ' after it to open and close the collapsible groups.
        For i = 0 To SmQuery1.QueryResult.RecordCount - 1 'Setting plan date for sub-detail wbs
            If i <> 0 Then
                Dim CloseFolderLoop As Integer
                ' One closing span is written per level the depth drops by since the previous row.
                ' For example, depth 3 followed by depth 1 runs 0 to 1 and closes two branches.
                ' Equal or greater depth gives a negative upper bound and no iterations.
                For CloseFolderLoop = 0 To SmQuery1.QueryResult.ValueAsInteger("depth", i - 1) - SmQuery1.QueryResult.ValueAsInteger("depth", i) - 1
                    sb.Append("</span>")
                Next
            End If
            If i <> SmQuery1.QueryResult.RecordCount - 1 Then
                ' A row whose next row is deeper gets a clickable trigger div, unless its depth is
                ' 0, so the root cannot be collapsed. The click toggles the branch id "B"+code and
                ' the folder image id "folder"+code.
                If SmQuery1.QueryResult.ValueAsInteger("depth", i) < SmQuery1.QueryResult.ValueAsInteger("depth", i + 1) And SmQuery1.QueryResult.ValueAsInteger("depth", i) <> 0 Then
                    ' The WBS code is JavaScript-string encoded for the showBranch/swapFolder
                    ' arguments and then HTML-encoded because the script sits inside an HTML
                    ' attribute.
                    sb.Append("<div class='trigger' onClick='showBranch(""B" + Server.HtmlEncode(HttpUtility.JavaScriptStringEncode(SmQuery1.QueryResult.ValueAsString("CN_WBS_CODE", i))) + """);" + _
                                "swapFolder(""folder" + Server.HtmlEncode(HttpUtility.JavaScriptStringEncode(SmQuery1.QueryResult.ValueAsString("CN_WBS_CODE", i))) + """)'>")
                End If
            End If
            sb.Append("<Table cellSpacing='0' cellPadding='0' border='1' style='font-size:8pt;" + _
                    "font-family:Arial;border-collapse:collapse;border:none;mso-border-alt:solid'>" + _
                    "<tr>")
            ' The name cell spans every revision row plus the first row.
            sb.Append("<td width='100%' nowrap rowspan='" + CStr(NORevision + 1) + "' style='BORDER-TOP:medium none;BORDER-BOTTOM:medium none;'>")
            If i <> SmQuery1.QueryResult.RecordCount - 1 Then 'If current record ot the last record in rs
                ' The folder icon marks rows followed by a deeper row, and the document icon marks
                ' leaves and the last row. The spacer indents by depth times 14 pixels, so depth 2
                ' gives 28.
                If SmQuery1.QueryResult.ValueAsInteger("depth", i) < SmQuery1.QueryResult.ValueAsInteger("depth", i + 1) Then 'If current depth < next one depth than display folder
                    sb.Append("<IMG height='1' src='./images/spacer_white.gif' width='" + CType(CType(SmQuery1.QueryResult.ValueAsString("DEPTH", i), Double) * 14, String) + "' border='0'>")
                    sb.Append("<img src='./images/closed.gif' border='0' id='folder" + Server.HtmlEncode(CStr(SmQuery1.QueryResult.ValueAsString("CN_WBS_CODE", i))) + "'>" + Server.HtmlEncode(CStr(SmQuery1.QueryResult.ValueAsString("CN_WBS_CODE", i))) + " " + Server.HtmlEncode(SmQuery1.QueryResult.ValueAsString(GetRealName(SmSession, "PMS_NAME"), i)))
                Else
                    sb.Append("<IMG height='1' src='./images/spacer_white.gif' width='" + CType(CType(SmQuery1.QueryResult.ValueAsString("DEPTH", i), Double) * 14, String) + "' border='0'>")
                    sb.Append("<img src='./images/doc.gif' border='0'>" + Server.HtmlEncode(SmQuery1.QueryResult.ValueAsString("CN_WBS_CODE", i)) + " " + Server.HtmlEncode(SmQuery1.QueryResult.ValueAsString(GetRealName(SmSession, "PMS_NAME"), i)))
                End If
            Else
                sb.Append("<IMG height='1' src='./images/spacer_white.gif' width='" + CType(CType(SmQuery1.QueryResult.ValueAsString("DEPTH", i), Double) * 14, String) + "' border='0'>")
                sb.Append("<img src='./images/doc.gif' border='0'>" + Server.HtmlEncode(SmQuery1.QueryResult.ValueAsString("CN_WBS_CODE", i)) + " " + Server.HtmlEncode(SmQuery1.QueryResult.ValueAsString(GetRealName(SmSession, "PMS_NAME"), i)))
            End If
            sb.Append("</td>")
            Dim BaseProjectObj As ISmObject
            ' Each WBS object's own revisions are loaded to compare their number with NORevision
            ' and to draw one bar per revision.
            BaseProjectObj = SmSession.ObjectStore.RetrieveObject(SmQuery1.QueryResult.ValueAsString("CLASS_ID", i), SmQuery1.QueryResult.ValueAsString("OBJECT_ID", i))
            Dim OmClass As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmClassAttributes
            OmClass = BaseProjectObj.SmClass.Attributes()
            Dim AllActualRevision As ISmObjects
            AllActualRevision = BaseProjectObj.RetrieveAllRevisions(OmClass)


            ' A missing date falls back to the chart start. Otherwise the string is converted
            ' implicitly to Date; only the text cells below check for a missing value.
            If SmQuery1.QueryResult.ValueAsString("CN_PLAN_START", i) Is Nothing Then
                StartDateTmp = StartDate
            Else
                StartDateTmp = SmQuery1.QueryResult.ValueAsString("CN_PLAN_START", i)
            End If
            If SmQuery1.QueryResult.ValueAsString("CN_PLAN_END", i) Is Nothing Then
                EndDateTmp = StartDate
            Else
                EndDateTmp = SmQuery1.QueryResult.ValueAsString("CN_PLAN_END", i)
            End If
            If SmQuery1.QueryResult.ValueAsString("CN_RESULT_START", i) Is Nothing Then
                StartResultDateTmp = StartDate
            Else
                StartResultDateTmp = SmQuery1.QueryResult.ValueAsString("CN_RESULT_START", i)
            End If
            If SmQuery1.QueryResult.ValueAsString("CN_RESULT_END", i) Is Nothing Then
                EndResultDateTmp = StartDate
            Else
                EndResultDateTmp = SmQuery1.QueryResult.ValueAsString("CN_RESULT_END", i)
            End If
            'Projectスケジュール部分
            'ここから表示

            If NORevision = AllActualRevision.Count() Then
                ' When this entry has exactly NORevision revisions, the first row shows the plan
                ' bar of its last item. Otherwise that row is a blank 8-pixel spacer. DrawLinePlan
                ' writes the closing td for the cell opened here.
                sb.Append("<td width='" + CType(ScreenWidth, String) + "' nowrap vAlign='bottom'  style='BORDER-TOP:medium none;BORDER-BOTTOM:medium none;'>")
                DrawLinePlan(sb, AllActualRevision.Item(AllActualRevision.Count - 1), StartDate, Ratio)
            Else
                sb.Append("<td width='" + CType(ScreenWidth, String) + "' nowrap vAlign='bottom'  style='BORDER-TOP:medium none;BORDER-BOTTOM:medium none;'>" + _
                                "<IMG height='8' src='./images/spacer_white.gif' width='1' border='0'></td>")
            End If

            ' The four date cells span all rows of the entry and show the short date pattern ("d")
            ' only when the stored value exists.
            sb.Append("<td width='70' nowrap rowspan='" + CStr(NORevision + 1) + "' style='BORDER-TOP:medium none;'>")
            If Not SmQuery1.QueryResult.ValueAsString("CN_PLAN_START", i) Is Nothing Then
                sb.Append(StartDateTmp.ToString("d"))
            End If
            sb.Append("</td>")
            sb.Append("<td width='70' nowrap rowspan='" + CStr(NORevision + 1) + "' style='BORDER-TOP:medium none;'>")
            If Not SmQuery1.QueryResult.ValueAsString("CN_PLAN_END", i) Is Nothing Then
                sb.Append(EndDateTmp.ToString("d"))
            End If
            sb.Append("</td>")
            sb.Append("<td width='70' nowrap rowspan='" + CStr(NORevision + 1) + "' style='BORDER-TOP:medium none;'>")
            If Not SmQuery1.QueryResult.ValueAsString("CN_RESULT_START", i) Is Nothing Then
                sb.Append(StartResultDateTmp.ToString("d"))
            End If
            sb.Append("</td>")
            sb.Append("<td width='70' nowrap rowspan='" + CStr(NORevision + 1) + "' style='BORDER-TOP:medium none;'>")
            If Not SmQuery1.QueryResult.ValueAsString("CN_RESULT_END", i) Is Nothing Then
                sb.Append(EndResultDateTmp.ToString("d"))
            End If
            sb.Append("</td>")
            sb.Append("</tr>")

            'Projectスケジュール部分
            Dim NO As Integer
            ' Padding rows for entries with fewer revisions than the base project, so every entry
            ' has NORevision+1 rows. For example, with NORevision 3 and 2 revisions: 1 blank first
            ' row, 1 padding row, 1 plan row and 1 actual row.
            For NO = 1 To NORevision - AllActualRevision.Count
                sb.Append("<tr>")
                sb.Append("<td vAlign='top' style='BORDER-TOP:medium none;BORDER-BOTTOM : medium none;'>" + _
                            "<IMG height='8' src='./images/spacer_white.gif' width='1' border='0'>")
                sb.Append("</td>")
                sb.Append("</tr>")
            Next

            ' Walks the revisions from the highest index down. Indexes above 0 draw the plan bar
            ' of the item just before them, and the final pass draws item 0's actual bar using
            ' this row's CN_PROGRESS.
            For NO = AllActualRevision.Count - 1 To 0 Step -1
                If NO > 0 Then
                    sb.Append("<tr>")
                    sb.Append("<td vAlign='top' style='BORDER-TOP:medium none;BORDER-BOTTOM : medium none;'>")
                    ' DrawLinePlan appends the closing td for the cell opened on the line above.
                    DrawLinePlan(sb, AllActualRevision.Item(NO - 1), StartDate, Ratio)
                    sb.Append("</tr>")
                Else
                    sb.Append("<tr>")
                    DrawLineActual(sb, AllActualRevision.Item(0), StartDate, CInt(SmQuery1.QueryResult.ValueAsString("CN_PROGRESS", i)), Ratio)
                    sb.Append("</tr>")
                End If
            Next

            sb.Append("</Table>")
            If i <> SmQuery1.QueryResult.RecordCount - 1 Then
                If SmQuery1.QueryResult.ValueAsInteger("depth", i) < SmQuery1.QueryResult.ValueAsInteger("depth", i + 1) Then
                    ' A parent row opens a branch span with id "B"+code that holds the deeper rows
                    ' after it; the depth check at the top of the loop closes it when the depth
                    ' drops again.
                    sb.Append("</div><span class='branch' id='B" + Server.HtmlEncode(SmQuery1.QueryResult.ValueAsString("CN_WBS_CODE", i)) + "'>")
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Draws a white spacer sized to the days from the grid start to the plan start, then a planned
    ''' bar sized to the plan length, both times Ratio, and closes the table cell. For example, with
    ''' Ratio 1.0 and a plan 10 to 20 days after the grid start, this gives a 10-pixel spacer and a
    ''' 10-pixel bar. A missing date falls back to StartDate, so with both missing the bar has zero
    ''' width.
    ''' </summary>
    Protected Sub DrawLinePlan(ByRef sb As System.Text.StringBuilder, ByVal SmObject As ISmObject, ByVal StartDate As Date, ByVal Ratio As Double)
        Dim PlanEndDate As Date
        Dim PlanStartDate As Date

        If CType(SmObject.Data, SmarTeam.Std.Interop.SmarTeam.SmRecList.ISmRecord).ValueAsString("CN_PLAN_START") Is Nothing Then
            PlanStartDate = StartDate
        Else
            PlanStartDate = CType(SmObject.Data, SmarTeam.Std.Interop.SmarTeam.SmRecList.ISmRecord).ValueAsString("CN_PLAN_START")
        End If
        If CType(SmObject.Data, SmarTeam.Std.Interop.SmarTeam.SmRecList.ISmRecord).ValueAsString("CN_PLAN_END") Is Nothing Then
            PlanEndDate = StartDate
        Else
            PlanEndDate = CType(SmObject.Data, SmarTeam.Std.Interop.SmarTeam.SmRecList.ISmRecord).ValueAsString("CN_PLAN_END")
        End If


        ' The bar width is the end offset minus the start offset, so the bar ends exactly where
        ' the end date falls on the grid.
        sb.Append("<IMG height='8' src='./images/spacer_white.gif' width='" + CStr(DateDiff(DateInterval.Day, StartDate, PlanStartDate) * Ratio) + "' border='0'>")
        sb.Append("<IMG height='8' src='./images/planned.gif' width='" + CStr(DateDiff(DateInterval.Day, StartDate, PlanEndDate) * Ratio - DateDiff(DateInterval.Day, StartDate, PlanStartDate) * Ratio) + "' border='0'>")
        sb.Append("</td>")

    End Sub
    ''' <summary>
    ''' Opens its own cell, draws a spacer up to the result start and then one bar or a two-part bar
    ''' from result start to result end. The image depends on Progress and on how the result end
    ''' compares with the plan end and today. Missing dates fall back to StartDate.
    ''' </summary>
    Protected Sub DrawLineActual(ByRef sb As System.Text.StringBuilder, ByVal SmObject As ISmObject, ByVal StartDate As Date, ByVal Progress As Integer, ByVal Ratio As Double)
        Dim PlanEndDate As Date
        Dim PlanStartDate As Date
        Dim ResultEndDate As Date
        Dim ResultStartDate As Date

        If CType(SmObject.Data, SmarTeam.Std.Interop.SmarTeam.SmRecList.ISmRecord).ValueAsString("CN_PLAN_START") Is Nothing Then
            PlanStartDate = StartDate
        Else
            PlanStartDate = CType(SmObject.Data, SmarTeam.Std.Interop.SmarTeam.SmRecList.ISmRecord).ValueAsString("CN_PLAN_START")
        End If
        If CType(SmObject.Data, SmarTeam.Std.Interop.SmarTeam.SmRecList.ISmRecord).ValueAsString("CN_PLAN_END") Is Nothing Then
            PlanEndDate = StartDate
        Else
            PlanEndDate = CType(SmObject.Data, SmarTeam.Std.Interop.SmarTeam.SmRecList.ISmRecord).ValueAsString("CN_PLAN_END")
        End If
        If CType(SmObject.Data, SmarTeam.Std.Interop.SmarTeam.SmRecList.ISmRecord).ValueAsString("CN_RESULT_START") Is Nothing Then
            ResultStartDate = StartDate
        Else
            ResultStartDate = CType(SmObject.Data, SmarTeam.Std.Interop.SmarTeam.SmRecList.ISmRecord).ValueAsString("CN_RESULT_START")
        End If
        If CType(SmObject.Data, SmarTeam.Std.Interop.SmarTeam.SmRecList.ISmRecord).ValueAsString("CN_RESULT_END") Is Nothing Then
            ResultEndDate = StartDate
        Else
            ResultEndDate = CType(SmObject.Data, SmarTeam.Std.Interop.SmarTeam.SmRecList.ISmRecord).ValueAsString("CN_RESULT_END")
        End If

        'Skip Space
        sb.Append("<td vAlign='top' style='BORDER-TOP:medium none;'>")

        ' The offset is based on the result start, not the plan start, so actual bars can sit
        ' apart from the plan bars above them.
        sb.Append("<IMG height='8' src='./images/spacer_white.gif' width='" + CStr(DateDiff(DateInterval.Day, StartDate, ResultStartDate) * Ratio) + "' border='0'>")

        ' At 100 percent, the result end decides the image: after the plan end gives delayed,
        ' equal (time of day included) gives finishedontime, and earlier gives earlyfinished.
        ' Below 100, a result end before today or after the plan end leads to the split bar.
        ' Otherwise a single inprogress bar is drawn.
        If Progress = 100 Then
            '100% complete
            If ResultEndDate > PlanEndDate Then
                sb.Append("<IMG height='8' src='./images/delayed.gif' width='" & CStr(DateDiff("d", StartDate, ResultEndDate) * Ratio - DateDiff("d", StartDate, ResultStartDate) * Ratio) & "' border='0'>")
            ElseIf ResultEndDate = PlanEndDate Then
                sb.Append("<IMG height='8' src='./images/finishedontime.gif' width='" & CStr(DateDiff("d", StartDate, ResultEndDate) * Ratio - DateDiff("d", StartDate, ResultStartDate) * Ratio) & "' border='0'>")
            Else
                sb.Append("<IMG height='8' src='./images/earlyfinished.gif' width='" & CStr(DateDiff("d", StartDate, ResultEndDate) * Ratio - DateDiff("d", StartDate, ResultStartDate) * Ratio) & "' border='0'>")
            End If
        ElseIf ResultEndDate < Today Or ResultEndDate > PlanEndDate Then
            'delayed by end date or Not Over End Date
            Dim RealProgress As Integer
            ' Negative progress is treated as 0, so the whole bar is drawn in the second image.
            If Progress < 0 Then
                RealProgress = 0
            Else
                RealProgress = Progress
            End If
            ' The bar is split in proportion to progress. For example, BarWidth 40 at 25 percent
            ' gives 10 pixels of delayed and 30 of delayed2. The division is floating-point, so
            ' odd widths can give fractional values such as 16.5.
            Dim BarWidth As Integer = CInt(DateDiff("d", StartDate, ResultEndDate) * Ratio - DateDiff("d", StartDate, ResultStartDate) * Ratio)
            sb.Append("<IMG height='8' src='./images/delayed.gif' width='" + CType((BarWidth * RealProgress) / 100, String) + "' border='0'>")
            sb.Append("<IMG height='8' src='./images/delayed2.gif' width='" + CType((BarWidth - ((BarWidth * RealProgress) / 100)), String) + "' border='0'>")
        Else
            'normal progress
            sb.Append("<IMG height='8' src='./images/inprogress.gif' width='" & CStr(DateDiff("d", StartDate, ResultEndDate) * Ratio - DateDiff("d", StartDate, ResultStartDate) * Ratio) & "' border='0'>")
        End If

        ' Closes the cell opened at the top of this method. DrawBarGraph writes the surrounding tr
        ' tags.
        sb.Append("</td>")

    End Sub
#End Region

End Class
