' Renders an HTML timeline report of one user's task assignments inside a chosen date window, with
' planned and actual person-month totals for each month. Page_Load reads the user id, image size
' and breadcrumb text from the query string, checks the license, seeds the date boxes on the first
' request and validates them before calling DrawBarHeader. DrawBarHeader queries the overall span
' of the user's tasks, derives the month columns, pixel widths and a pixels-per-day ratio, and
' writes the year and month header rows. It then calls DrawBarGraph, which appends one two-row bar
' table per task and adds into the shared PlanMMbyMonth and ResultMMbyMonth arrays. DrawBarHeader
' must create those arrays and set ScreenWidth before that call, and reads the arrays afterwards
' to write the two total rows into Literal2.
Imports System.Web.UI.WebControls

Public Class ResourceByPerson
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    ''' <summary>
    ''' Receives the whole generated report in a single assignment at the end of DrawBarHeader; it
    ''' is left untouched when drawing is skipped by an exception.
    ''' </summary>
    Protected WithEvents Literal2 As System.Web.UI.WebControls.Literal
    Protected WithEvents Label1 As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' The two inputs hold the window bounds as text. Page_Load writes them only on the first
    ''' request, so dates the user edits survive a postback.
    ''' </summary>
    Protected WithEvents txtStartDate As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtEndDate As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents btnFind As System.Web.UI.WebControls.ImageButton
    ''' <summary>
    ''' Page_Load copies this label's text into lblPageNav, and DrawBarHeader later replaces both
    ''' with the translated report title.
    ''' </summary>
    Protected WithEvents lblPageSubject As System.Web.UI.WebControls.Label 'Don't delete this line.
    Protected WithEvents lblPageNav As System.Web.UI.WebControls.Label

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    'NOTE: The following procedure is required by the Web Form Designer
    'It can be modified using the Web Form Designer.  
    'Do not modify it using the code editor.
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region
    ''' <summary>
    ''' Set in Page_Load from the session utility; both drawing methods use it for queries, the
    ''' database type and real column names, so it must be assigned before either runs.
    ''' </summary>
    Protected SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession
    ''' <summary>
    ''' Created per request before any translated message is requested; every
    ''' SmartProjectGetTranslatedMessage call in this page is passed it.
    ''' </summary>
    Dim MyNlsUtility As SmarTeam.Std.Foundation.NlsUtility
    Dim NLSString As String
    ''' <summary>
    ''' Total pixel width of the month area, equal to the month cell width times the month count;
    ''' DrawBarHeader sets it and DrawBarGraph reads it for the width of each bar cell.
    ''' </summary>
    Protected ScreenWidth As Integer

    ''' <summary>
    ''' Read from the query string and defaulted to 800 by 600 when either is zero; only ImageWidth
    ''' affects the layout, through the month cell width.
    ''' </summary>
    Protected ImageWidth As Integer
    Protected ImageHeight As Integer
    ''' <summary>
    ''' One Double slot per month column, index 0 being the first month of the timeline.
    ''' DrawBarGraph adds every task's planned share into PlanMMbyMonth and its progress-weighted
    ''' share into ResultMMbyMonth.
    ''' </summary>
    Dim PlanMMbyMonth As Array
    Dim ResultMMbyMonth As Array

    ''' <summary>
    ''' Any failure in the chain, whether license, date parsing or a query, is caught at the end and
    ''' shown through SmShowAlert, so the page still renders without the chart.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Dim EndDateBound As Date
        Dim strLicense As String
        Dim StartDateBound As Date
        ' The uid value converts implicitly to Int16: a missing parameter becomes 0, while
        ' non-numeric text or a value beyond the Int16 range throws and ends in the alert.
        Dim UserID As Int16

        Dim nb As String
        Try

            ImageWidth = 0
            ImageHeight = 0
            UserID = 0

            UserID = Request.QueryString("uid")
            ' Missing Width or Height parameters convert to 0, which triggers the 800 by 600
            ' default below.
            ImageWidth = Request.QueryString("Width")
            ImageHeight = Request.QueryString("Height")
            ' Breadcrumb text supplied by the calling page; it is HTML-encoded before being placed
            ' in the label.
            nb = Request.QueryString("nb")

            Me.MyNlsUtility = New SmarTeam.Std.Foundation.NlsUtility
            SmSession = SmarTeam.Std.Foundation.SessionUtility.SmSession
            ' The license check must return the expected token before anything is drawn; any other
            ' returned text is appended to the exception message shown to the user.
            strLicense = LicenseModule.IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)
            If strLicense <> "iTiSoK" Then Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(Me.MyNlsUtility, "LBLLICENSE", "It is faild to get license.") & " : " & strLicense)
            Me.lblPageNav.Text = Me.lblPageSubject.Text

            ' DrawBarHeader rebuilds this label, so the value set here only remains when drawing
            ' is not reached, for instance after a date error.
            If nb <> "" Then Me.lblPageNav.Text = Server.HtmlEncode(nb) & ">" & Me.lblPageNav.Text

            ' Both dimensions fall back together, so a request with only one of them still gets
            ' 800 by 600.
            If (ImageWidth = 0 Or ImageHeight = 0) Then
                ImageWidth = 800
                ImageHeight = 600
            End If
            If Not IsPostBack Then
                ' The default window runs from five months before today to five months after,
                ' giving an eleven-month span; the Date result is converted to text in the
                ' server's culture format.
                Me.txtStartDate.Value = DateAdd("m", -5, Date.Today)
                Me.txtEndDate.Value = DateAdd("m", 5, Date.Today)
            End If

            ' Checks run in order: the start text must parse, then the end text, then the end must
            ' not precede the start. Equal dates are accepted as a one-day window.
            If IsDate(Me.txtStartDate.Value) Then
                StartDateBound = CType(Me.txtStartDate.Value, Date)
                If IsDate(Me.txtEndDate.Value) Then
                    EndDateBound = CType(Me.txtEndDate.Value, Date)
                    If EndDateBound >= StartDateBound Then
                        Me.DrawBarHeader(UserID, StartDateBound, EndDateBound, nb)
                    Else
                        Throw New Exception("Dates entered are not proper.")
                    End If
                Else
                    Throw New Exception("Date type is not correct.")
                End If
            Else
                Throw New Exception("Date type is not correct.")
            End If
        Catch ex As Exception
            MyPMSModule.SmShowAlert(Page, ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the header table and month totals around the per-task rows. The window bounds only
    ''' filter which tasks are included; the drawn timeline spans the earliest start to the latest
    ''' end of the matched tasks, snapped to whole months.
    ''' </summary>
    Protected Sub DrawBarHeader(ByVal UserID As Integer, ByVal StartDateBound As Date, ByVal EndDateBound As Date, ByVal nb As String)

        Dim sb As New System.Text.StringBuilder(3000)
        Dim StartDate As Date
        Dim EndDate As Date
        Dim TableObject As Object
        Dim MonthIndex As Integer
        Dim MonthStart As Integer
        ' The translated title goes into both labels; the breadcrumb prefix uses the &gt; entity
        ' here because the label renders its text as HTML.
        NLSString = MyPMSModule.SmartProjectGetTranslatedMessage(Me.MyNlsUtility, "LBLRESOURCEBYPERSON", "Individual Resource Report")
        Me.lblPageSubject.Text = NLSString
        Me.lblPageNav.Text = NLSString
        If nb <> "" Then Me.lblPageNav.Text = Server.HtmlEncode(nb) & "&gt;" & NLSString

        Dim SMQry As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery
        SMQry = Me.SmSession.ObjectStore.NewSimpleQuery

        ' The physical table name of the Projects class is concatenated into the SQL below under
        ' the alias p.
        TableObject = SmSession.MetaInfo.SmClassByName("Projects").TableName

        Dim strStartDateBound As String
        Dim strEndDateBound As String

        Dim sql As String
        Dim YearDiff As Integer
        Dim MonthDiff As Integer
        Dim cellwidth As Int32
        Dim BarRatio As Double
        Dim TempDateHolder As Date
        Dim ExpenditureSum As Double

        ' Date literals are built as yyyyMMdd inside the database's own conversion call. SQL Server
        ' gets a T-SQL convert and Oracle a to_date.
        If Me.SmSession.Database.DatabaseType = SmarTeam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.SmDbTypeMSSQLServer Then
            strStartDateBound = "convert(datetime, '" & StartDateBound.ToString("yyyyMMdd") & "', 120)"
            strEndDateBound = "convert(datetime, '" & EndDateBound.ToString("yyyyMMdd") & "', 120)"
        ElseIf Me.SmSession.Database.DatabaseType = SmarTeam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.SmDbTypeOracle Then
            strStartDateBound = "to_date('" & StartDateBound.ToString("yyyyMMdd") & "', 'YYYYMMDD')"
            strEndDateBound = "to_date('" & EndDateBound.ToString("yyyyMMdd") & "', 'YYYYMMDD')"
        Else
            ' Any other database type leaves both date fragments empty.
            strStartDateBound = ""
            strEndDateBound = ""
        End If

        ' Returns the earliest plan start, latest plan end, earliest result start and latest
        ' result end over the user's tasks. The inner query keeps, per assignment of user, task id
        ' and rate, the highest revision whose plan start is strictly after the window start and
        ' plan end strictly before the window end; the outer part joins that revision back to the
        ' task table and requires a matching project row.
        sql = "select min(b.CN_PLAN_START) as CN_PLAN_START, max(b.CN_PLAN_END) as CN_PLAN_END, min(b.CN_RESULT_START) as CN_RESULT_START, max(b.CN_RESULT_END) as CN_RESULT_END "

        sql = sql & " from (select a.cn_reluser_id as cn_reluser_id, c." & PMSModule.GetRealName(SmSession, "PMS_ID") & " as " & PMSModule.GetRealName(SmSession, "PMS_ID") & ", a.cn_prate as cn_prate, max(c.Revision) As Revision from PMS_TASKUSER A, tn_pms c" _
        & " Where(A.CN_RELUSER_ID = " & UserID & " And A.cn_task_id = c.OBJECT_ID and c.CN_PLAN_START > " & strStartDateBound & " and c.CN_PLAN_END < " & strEndDateBound & ") group by a.cn_reluser_id, c." & PMSModule.GetRealName(SmSession, "PMS_ID") & ", a.cn_prate) a, tn_pms B, " _
        & TableObject & " p" _
        & " Where(A." & PMSModule.GetRealName(SmSession, "PMS_ID") & " = b." & PMSModule.GetRealName(SmSession, "PMS_ID") & ") and   a.revision = b.revision and p.object_id = b.cn_project_id "


        SMQry.SelectStatement = sql

        ' Runs with connection and structure retrieval so that QueryResult exposes values by
        ' column name.
        SMQry.RunQueryMode = CInt(SmarTeam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.SmConnectionAndStruct)
        SMQry.Run()
        ' An aggregate without GROUP BY yields a single row even when nothing matches, so the
        ' empty CN_PLAN_START text is what detects a user with no tasks; then no table is written
        ' and Literal2 gets an empty string.
        If SMQry.QueryResult.RecordCount > 0 AndAlso SMQry.QueryResult.ValueAsString("CN_PLAN_START", 0) <> "" Then

            ' The timeline starts at the earlier of plan start and result start, but a side whose
            ' numeric value is 0 is treated as unset and the other side is used instead.
            If SMQry.QueryResult.ValueAsDate("CN_PLAN_START", 0) < SMQry.QueryResult.ValueAsDate("CN_RESULT_START", 0) Then
                If SMQry.QueryResult.ValueAsDouble("CN_PLAN_START", 0) = 0.0 Then
                    StartDate = SMQry.QueryResult.Value("CN_RESULT_START", 0)
                Else
                    StartDate = SMQry.QueryResult.Value("CN_PLAN_START", 0)
                End If
            Else
                If SMQry.QueryResult.ValueAsDouble("CN_RESULT_START", 0) = 0.0 Then
                    StartDate = SMQry.QueryResult.Value("CN_PLAN_START", 0)
                Else
                    StartDate = SMQry.QueryResult.Value("CN_RESULT_START", 0)
                End If
            End If

            ' The timeline end is chosen by comparing plan end with result end; in the plan-later
            ' branch a zero plan end falls back to the result end.
            If SMQry.QueryResult.ValueAsDate("CN_PLAN_END", 0) > SMQry.QueryResult.ValueAsDate("CN_RESULT_END", 0) Then
                If SMQry.QueryResult.ValueAsDouble("CN_PLAN_END", 0) = 0.0 Then
                    TempDateHolder = SMQry.QueryResult.Value("CN_RESULT_END", 0)
                Else
                    TempDateHolder = SMQry.QueryResult.Value("CN_PLAN_END", 0)
                End If
            Else
                If SMQry.QueryResult.ValueAsDouble("CN_RESULT_END", 0) = 0.0 Then
                    TempDateHolder = SMQry.QueryResult.Value("CN_RESULT_END", 0)
                Else
                    TempDateHolder = SMQry.QueryResult.Value("CN_RESULT_END", 0)
                End If
            End If

            ' DateDiff with yyyy counts year-number changes, so from month 11 of one year to month
            ' 2 of the next YearDiff is 1 while MonthDiff is 3, giving four month columns.
            YearDiff = DateDiff("yyyy", StartDate, TempDateHolder, Microsoft.VisualBasic.FirstDayOfWeek.Sunday, Microsoft.VisualBasic.FirstWeekOfYear.Jan1)

            MonthDiff = DateDiff("m", StartDate, TempDateHolder, Microsoft.VisualBasic.FirstDayOfWeek.Sunday, Microsoft.VisualBasic.FirstWeekOfYear.Jan1)

            ' Snaps the start to day 1 of its month; the end below is moved to day 1 of the month
            ' after the last one, so the day span covers whole months.
            StartDate = DateAdd("d", -StartDate.Day + 1, StartDate)

            EndDate = DateAdd("d", -TempDateHolder.Day + 1, TempDateHolder)
            EndDate = DateAdd("m", 1, EndDate)
            ' Width left after 600 pixels for the project and WBS columns is split among the
            ' months and raised to at least 30. With width 800 and four months this gives 200 / 4
            ' = 50; with eleven months 200 / 11 rounds to 18 and is raised to 30.
            cellwidth = (ImageWidth - 600) / (MonthDiff + 1)
            If cellwidth < 30 Then
                cellwidth = 30
            End If
            ' With 30-pixel cells and eleven months the month area is 330 pixels wide.
            ScreenWidth = cellwidth * (MonthDiff + 1)
            ' Pixels per day across the snapped span. For four months totalling 120 days and a
            ' 200-pixel area the ratio is about 1.667, so a bar starting 30 days in is offset by
            ' 50 pixels.
            BarRatio = ScreenWidth / DateDiff("d", StartDate, EndDate, Microsoft.VisualBasic.FirstDayOfWeek.Sunday, Microsoft.VisualBasic.FirstWeekOfYear.Jan1)

            ' Arrays get nine slots beyond the MonthDiff + 1 that are displayed; only indexes 0 to
            ' MonthDiff are read back below.
            PlanMMbyMonth = Array.CreateInstance(GetType(Double), MonthDiff + 10)
            ResultMMbyMonth = Array.CreateInstance(GetType(Double), MonthDiff + 10)


            ' Opens the header table with project and WBS cells that span both the year row and
            ' the month row.
            sb.Append("<table cellSpacing='0' cellPadding='0' border='1' ID='Table3' bgcolor='#D5E0E6' style='FONT-SIZE:8pt;FONT-FAMILY:Arial;border-collapse:collapse;border:none;mso-border-alt:solid'>" _
            & "<tr><td width='40%' rowspan='2'>" & MyPMSModule.SmartProjectGetTranslatedMessage(Me.MyNlsUtility, "PAGEWBSCOPY.LBLPROJECT", "Project") & "</td>" _
            & "<td width='60%' rowspan='2'>" & MyPMSModule.SmartProjectGetTranslatedMessage(Me.MyNlsUtility, "LBLWBS", "WBS") & "</td>")


            ' Writes one year cell per calendar year: the first spans the months left in the start
            ' year, middle years span 12 and the last takes the remainder. Starting at month 11
            ' with MonthDiff 3 and YearDiff 1, the first cell spans 13 - 11 = 2 and the last 3 + 1
            ' - 0 - 2 = 2.
            For MonthIndex = 0 To YearDiff

                If MonthIndex = 0 Then
                    ' When the whole range sits inside the start year, 13 - month exceeds
                    ' MonthDiff and a single cell spans MonthDiff + 1 months.
                    If 13 - (StartDate.Month) > MonthDiff Then
                        MonthStart = MonthDiff
                        sb.Append("<td colspan='" & MonthStart + 1 & "'>" & StartDate.Year & "</td>")
                    Else
                        MonthStart = 13 - (StartDate.Month)
                        sb.Append("<td colspan='" & MonthStart & "'>" & StartDate.Year & "</td>")
                    End If
                ElseIf MonthIndex = YearDiff Then
                    ' MonthStart still holds the first year's span here, which the remainder
                    ' formula subtracts along with the full middle years.
                    sb.Append("<td colspan='" & MonthDiff + 1 - 12 * (YearDiff - 1) - MonthStart & "'>" & TempDateHolder.Year & "</td>")
                Else
                    sb.Append("<td colspan='12'>" & MonthIndex + StartDate.Year & "</td>")
                End If
            Next
            sb.Append("<td width='50' nowrap rowspan='2'>" & MyPMSModule.SmartProjectGetTranslatedMessage(Me.MyNlsUtility, "LBLSUM", "Sum") & "</td>")
            sb.Append("</tr><tr>")
            ' The month row numbers each column by calendar month, wrapping from 12 back to 1.
            MonthStart = StartDate.Month
            For MonthIndex = 0 To MonthDiff
                sb.Append("<td width='" & cellwidth & "' nowrap>" & MonthStart & "</td>")
                If MonthStart = 12 Then
                    MonthStart = 1
                Else
                    MonthStart = MonthStart + 1
                End If
            Next
            sb.Append("</tr></table>")

            ' Passes the month count rather than the month difference, and must run before the
            ' totals below because it fills the monthly arrays.
            Call DrawBarGraph(sb, UserID, StartDate, MonthDiff + 1, BarRatio, 0, StartDateBound, EndDateBound)
            ' Totals table: the first row holds planned person-months per month and the second the
            ' progress-weighted result, each ending with its row sum.
            sb.Append("<table cellSpacing='0' cellPadding='0' border='1' ID='Table3' bgcolor='#D5E0E6' style='FONT-SIZE:8pt;FONT-FAMILY:Arial;border-collapse:collapse;border:none;mso-border-alt:solid'>" _
            & "<tr><td width='40%' rowspan='2'></td>" _
            & "<td width='60%' rowspan='2'></td>")
            ExpenditureSum = 0
            For MonthIndex = 0 To MonthDiff
                ExpenditureSum = ExpenditureSum + PlanMMbyMonth.GetValue(MonthIndex)
                ' The #0.# format shows at most one decimal and drops the decimal point for whole
                ' values.
                sb.Append("<td  width='" & CInt(ScreenWidth / (MonthDiff + 1)) & "' nowrap >" & Format(PlanMMbyMonth.GetValue(MonthIndex), "#0.#") & "</td>")
            Next

            sb.Append("<td width='50' >" & Format(ExpenditureSum, "#0.#") & "</td>")
            sb.Append("</tr><tr>")

            ExpenditureSum = 0
            For MonthIndex = 0 To MonthDiff
                ExpenditureSum = ExpenditureSum + ResultMMbyMonth.GetValue(MonthIndex)
                sb.Append("<td  width='" & CInt(ScreenWidth / (MonthDiff + 1)) & "'>" & Format(ResultMMbyMonth.GetValue(MonthIndex), "#0.#") & "</td>")
            Next
            sb.Append("<td width='50' nowrap >" & Format(ExpenditureSum, "#0.#") & "</td>")
            sb.Append("</tr></table>")

        End If

        ''Write String To Literal
        Me.Literal2.Text = sb.ToString

    End Sub

    ''' <summary>
    ''' Re-runs the assignment query without aggregation and, for each task row, fills the monthly
    ''' arrays and appends a two-row table: the planned bar on top and the actual bar below. Bars
    ''' are positioned by day offsets from StartDate multiplied by Ratio, so StartDate must be the
    ''' month-snapped timeline start used by the header.
    ''' </summary>
    Protected Sub DrawBarGraph(ByRef sb As System.Text.StringBuilder, ByVal UserID As Integer, ByVal StartDate As Date, ByVal MonthDiff As Integer, _
     ByVal Ratio As Double, ByVal WBSLevel As Integer, ByVal StartDateBound As Date, ByVal EndDateBound As Date)

        Dim i As Integer
        Dim PlanStartDate As Date
        Dim PlanEndDate As Date
        Dim ResultStartDate As Date
        Dim ResultEndDate As Date
        Dim ExpenditureSum As Double
        Dim ProgressExpenditureSum As Double
        Dim ResultExpenditureSum As Double
        Dim SMQry As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery
        Dim TableObject As Object
        SMQry = Me.SmSession.ObjectStore.NewSimpleQuery

        TableObject = SmSession.MetaInfo.SmClassByName("Projects").TableName

        Dim strStartDateBound As String
        Dim strEndDateBound As String

        Dim sql As String
        Dim startX As Integer
        Dim MonthStart As Integer
        Dim ElapsedStartDate As Date
        Dim ElapsedEndDate As Date
        If Me.SmSession.Database.DatabaseType = SmarTeam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.SmDbTypeMSSQLServer Then
            strStartDateBound = "convert(datetime, '" & StartDateBound.ToString("yyyyMMdd") & "', 120)"
            strEndDateBound = "convert(datetime, '" & EndDateBound.ToString("yyyyMMdd") & "', 120)"
        ElseIf Me.SmSession.Database.DatabaseType = SmarTeam.Std.Interop.SmarTeam.SmApplic.DatabaseTypeEnum.SmDbTypeOracle Then
            strStartDateBound = "to_date('" & StartDateBound.ToString("yyyyMMdd") & "', 'YYYYMMDD')"
            strEndDateBound = "to_date('" & EndDateBound.ToString("yyyyMMdd") & "', 'YYYYMMDD')"
        Else
            strStartDateBound = ""
            strEndDateBound = ""
        End If

        ' Same filter and joins as the header query, so each row falls inside the span the header
        ' measured; cn_prate is the assignment rate used in every person-month calculation.
        sql = "select p." & PMSModule.GetRealName(SmSession, "PRJ_NAME") & ", b.object_id, b.CN_WBS_CODE, b." & PMSModule.GetRealName(SmSession, "PMS_NAME") & ", b.revision, b.CN_PLAN_START, b.CN_PLAN_END, b.CN_RESULT_START, b.CN_RESULT_END , b.cn_progress,a.cn_prate"
        sql = sql & " from (select a.cn_reluser_id as cn_reluser_id, c." & PMSModule.GetRealName(SmSession, "PMS_ID") & " as " & PMSModule.GetRealName(SmSession, "PMS_ID") & ", a.cn_prate as cn_prate, max(c.Revision) As Revision from PMS_TASKUSER A, tn_pms c" _
        & " Where(A.CN_RELUSER_ID = " & UserID & " And A.cn_task_id = c.OBJECT_ID and c.CN_PLAN_START > " & strStartDateBound & " and c.CN_PLAN_END < " & strEndDateBound & ")group by a.cn_reluser_id, c." & PMSModule.GetRealName(SmSession, "PMS_ID") & ", a.cn_prate) a, tn_pms B, " _
        & TableObject & " p" _
        & " Where(A." & PMSModule.GetRealName(SmSession, "PMS_ID") & " = b." & PMSModule.GetRealName(SmSession, "PMS_ID") & ") and   a.revision = b.revision and p.object_id = b.cn_project_id"


        SMQry.SelectStatement = sql

        SMQry.RunQueryMode = CInt(SmarTeam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.SmConnectionAndStruct)
        SMQry.Run()

        ' With no rows nothing is appended and the totals stay at zero.
        For i = 0 To SMQry.QueryResult.RecordCount - 1

            ' An empty date column yields Nothing and is replaced by the timeline start; present
            ' values are parsed by CDate in the server's culture.
            If SMQry.QueryResult.ValueAsString("CN_PLAN_START", i) Is Nothing Then
                PlanStartDate = StartDate
            Else
                PlanStartDate = CDate(SMQry.QueryResult.ValueAsString("CN_PLAN_START", i))
            End If

            If SMQry.QueryResult.ValueAsString("CN_PLAN_END", i) Is Nothing Then
                PlanEndDate = StartDate
            Else
                PlanEndDate = CDate(SMQry.QueryResult.ValueAsString("CN_PLAN_END", i))
            End If

            If SMQry.QueryResult.ValueAsString("CN_RESULT_START", i) Is Nothing Then
                ResultStartDate = StartDate
            Else
                ResultStartDate = CDate(SMQry.QueryResult.ValueAsString("CN_RESULT_START", i))
            End If

            If SMQry.QueryResult.ValueAsString("CN_RESULT_END", i) Is Nothing Then
                ResultEndDate = StartDate
            Else
                ResultEndDate = CDate(SMQry.QueryResult.ValueAsString("CN_RESULT_END", i))
            End If

            startX = 0
            ' Column index of the plan start month relative to the timeline start; it offsets
            ' every write into PlanMMbyMonth for this task.
            MonthStart = DateDiff("m", StartDate, PlanStartDate, Microsoft.VisualBasic.FirstDayOfWeek.Sunday, Microsoft.VisualBasic.FirstWeekOfYear.Jan1)

            ExpenditureSum = 0.0
            ProgressExpenditureSum = 0.0
            ResultExpenditureSum = 0.0

            'Monthly Data Compute
            Dim eachMM As Double
            ' Iterates over each calendar month from plan start to plan end inclusive, using year
            ' * 12 + month so year changes count correctly; months 3 to 5 of one year give t = 0
            ' to 2.
            For t As Integer = 0 To PlanEndDate.Year * 12 + PlanEndDate.Month - PlanStartDate.Year * 12 - PlanStartDate.Month

                ' A month's share is the days worked in it divided by its length, times rate /
                ' 100. A task from the 10th to the 19th of a 30-day month at rate 50 adds (1 + 9)
                ' * 50 / 3000, about 0.167.
                If t = 0 Then
                    If PlanEndDate.Year * 12 + PlanEndDate.Month = PlanStartDate.Year * 12 + PlanStartDate.Month Then
                        eachMM = (1 + DateDiff(Microsoft.VisualBasic.DateInterval.Day, PlanStartDate, PlanEndDate)) * SMQry.QueryResult.Value("CN_PRATE", i) / (100 * DateTime.DaysInMonth(PlanStartDate.Year, PlanStartDate.Month))
                        ExpenditureSum = ExpenditureSum + eachMM

                        PlanMMbyMonth.SetValue(PlanMMbyMonth.GetValue(MonthStart + t) + eachMM, MonthStart + t)
                    Else
                        ' First of several months counts the days up to the first of the next
                        ' month, so starting on the 21st of a 30-day month at rate 100 adds 10 /
                        ' 30, about 0.333.
                        eachMM = DateDiff(Microsoft.VisualBasic.DateInterval.Day, PlanStartDate, DateSerial(Year(PlanStartDate), Month(PlanStartDate) + 1, 1)) * SMQry.QueryResult.Value("CN_PRATE", i) / (100 * DateTime.DaysInMonth(DateAdd(Microsoft.VisualBasic.DateInterval.Month, t, PlanStartDate).Year, DateAdd(Microsoft.VisualBasic.DateInterval.Month, t, PlanStartDate).Month))
                        ExpenditureSum = ExpenditureSum + eachMM

                        PlanMMbyMonth.SetValue(PlanMMbyMonth.GetValue(MonthStart + t) + eachMM, MonthStart + t)
                    End If
                Else
                    If t = PlanEndDate.Year * 12 + PlanEndDate.Month - PlanStartDate.Year * 12 - PlanStartDate.Month Then
                        ' The last month counts from its first day through the end date inclusive.
                        eachMM = (1 + DateDiff(Microsoft.VisualBasic.DateInterval.Day, DateSerial(Year(PlanEndDate), Month(PlanEndDate), 1), PlanEndDate)) * SMQry.QueryResult.Value("CN_PRATE", i) / (100 * DateTime.DaysInMonth(PlanEndDate.Year, PlanEndDate.Month))
                        ExpenditureSum = ExpenditureSum + eachMM

                        PlanMMbyMonth.SetValue(PlanMMbyMonth.GetValue(MonthStart + t) + eachMM, (MonthStart + t))
                    Else
                        ' Each full middle month adds rate / 100, for example 0.5 at rate 50.
                        eachMM = SMQry.QueryResult.Value("CN_PRATE", i) / 100
                        ExpenditureSum = ExpenditureSum + eachMM
                        PlanMMbyMonth.SetValue(PlanMMbyMonth.GetValue(MonthStart + t) + eachMM, MonthStart + t)
                    End If
                End If

            Next


            ' The elapsed span runs from the earlier of today and plan start to the earlier of
            ' today and plan end; a task entirely in the future collapses to today alone, and one
            ' entirely past keeps its full plan span.
            ElapsedStartDate = Date.Today
            ElapsedEndDate = Date.Today

            If (ElapsedStartDate > PlanStartDate) Then
                ElapsedStartDate = PlanStartDate
            End If

            If (ElapsedEndDate > PlanEndDate) Then
                ElapsedEndDate = PlanEndDate
            End If

            'Monthly Data Compute
            For t As Integer = 0 To ElapsedEndDate.Year * 12 + ElapsedEndDate.Month - ElapsedStartDate.Year * 12 - ElapsedStartDate.Month

                ' Same month-by-month scheme as the plan loop, but the results only go into
                ' ProgressExpenditureSum and not into the shared arrays.
                If t = 0 Then
                    If ElapsedEndDate.Year * 12 + ElapsedEndDate.Month = ElapsedStartDate.Year * 12 + ElapsedStartDate.Month Then
                        eachMM = (1 + DateDiff(Microsoft.VisualBasic.DateInterval.Day, ElapsedStartDate, ElapsedEndDate)) * SMQry.QueryResult.Value("CN_PRATE", i) / (100 * DateTime.DaysInMonth(ElapsedStartDate.Year, ElapsedStartDate.Month))
                        ProgressExpenditureSum = ProgressExpenditureSum + eachMM
                    Else
                        If PlanStartDate.Month < 12 Then
                            eachMM = (1 + DateDiff(Microsoft.VisualBasic.DateInterval.Day, ElapsedStartDate, DateSerial(Year(ElapsedStartDate), Month(ElapsedStartDate) + 1, 1))) * SMQry.QueryResult.Value("CN_PRATE", i) / (100 * DateTime.DaysInMonth(DateAdd(Microsoft.VisualBasic.DateInterval.Month, t, ElapsedStartDate).Year, DateAdd(Microsoft.VisualBasic.DateInterval.Month, t, ElapsedStartDate).Month))
                        Else
                            eachMM = (1 + DateDiff(Microsoft.VisualBasic.DateInterval.Day, ElapsedStartDate, DateSerial(Year(ElapsedStartDate) + 1, 1, 1))) * SMQry.QueryResult.Value("CN_PRATE", i) / (100 * DateTime.DaysInMonth(DateAdd(Microsoft.VisualBasic.DateInterval.Month, t, ElapsedStartDate).Year, DateAdd(Microsoft.VisualBasic.DateInterval.Month, t, ElapsedStartDate).Month))
                        End If
                        ProgressExpenditureSum = ProgressExpenditureSum + eachMM
                    End If
                Else
                    If t = ElapsedEndDate.Year * 12 + ElapsedEndDate.Month - ElapsedStartDate.Year * 12 - ElapsedStartDate.Month Then
                        eachMM = (1 + DateDiff(Microsoft.VisualBasic.DateInterval.Day, DateSerial(Year(ElapsedEndDate), Month(ElapsedEndDate), 1), ElapsedEndDate)) * SMQry.QueryResult.Value("CN_PRATE", i) / (100 * DateTime.DaysInMonth(ElapsedEndDate.Year, ElapsedEndDate.Month))

                        ProgressExpenditureSum = ProgressExpenditureSum + eachMM
                    Else
                        eachMM = eachMM + 1
                        ProgressExpenditureSum = ProgressExpenditureSum + eachMM
                    End If
                End If

            Next


            'Monthly Data Compute
            MonthStart = DateDiff("m", StartDate, ResultStartDate, Microsoft.VisualBasic.FirstDayOfWeek.Sunday, Microsoft.VisualBasic.FirstWeekOfYear.Jan1)
            ' Result months scale the rate by the progress percentage, hence the division by
            ' 10000; a full middle month at rate 50 and progress 40 adds 50 * 40 / 10000 = 0.2.
            ' MonthStart was recomputed from the result start just above, so these sums land in
            ' the result start's columns.
            For t As Integer = 0 To ResultEndDate.Year * 12 + ResultEndDate.Month - ResultStartDate.Year * 12 - ResultStartDate.Month

                If t = 0 Then
                    If ResultEndDate.Year * 12 + ResultEndDate.Month = ResultStartDate.Year * 12 + ResultStartDate.Month Then
                        eachMM = (1 + DateDiff(Microsoft.VisualBasic.DateInterval.Day, ResultStartDate, ResultEndDate)) * SMQry.QueryResult.Value("CN_PRATE", i) * SMQry.QueryResult.Value("CN_PROGRESS", i) / (10000 * DateTime.DaysInMonth(ResultStartDate.Year, ResultStartDate.Month))
                        ResultExpenditureSum = ResultExpenditureSum + eachMM

                        ResultMMbyMonth.SetValue(ResultMMbyMonth.GetValue(MonthStart + t) + eachMM, MonthStart + t)
                    Else

                        eachMM = DateDiff(Microsoft.VisualBasic.DateInterval.Day, ResultStartDate, DateSerial(Year(ResultStartDate), Month(ResultStartDate) + 1, 1)) * SMQry.QueryResult.Value("CN_PRATE", i) * SMQry.QueryResult.Value("CN_PROGRESS", i) / (10000 * DateTime.DaysInMonth(DateAdd(Microsoft.VisualBasic.DateInterval.Month, t, ResultStartDate).Year, DateAdd(Microsoft.VisualBasic.DateInterval.Month, t, ResultStartDate).Month))
                        ResultExpenditureSum = ResultExpenditureSum + eachMM
                        ResultMMbyMonth.SetValue(ResultMMbyMonth.GetValue(MonthStart + t) + eachMM, MonthStart + t)
                    End If
                Else
                    If t = ResultEndDate.Year * 12 + ResultEndDate.Month - ResultStartDate.Year * 12 - ResultStartDate.Month Then
                        eachMM = (1 + DateDiff(Microsoft.VisualBasic.DateInterval.Day, DateSerial(Year(ResultEndDate), Month(ResultEndDate), 1), ResultEndDate)) * SMQry.QueryResult.Value("CN_PRATE", i) * SMQry.QueryResult.Value("CN_PROGRESS", i) / (10000 * DateTime.DaysInMonth(ResultEndDate.Year, ResultEndDate.Month))

                        ResultExpenditureSum = ResultExpenditureSum + eachMM
                        ResultMMbyMonth.SetValue(ResultMMbyMonth.GetValue(MonthStart + t) + eachMM, MonthStart + t)
                    Else
                        eachMM = SMQry.QueryResult.Value("CN_PRATE", i) * SMQry.QueryResult.Value("CN_PROGRESS", i) / 10000
                        ResultExpenditureSum = ResultExpenditureSum + eachMM
                        ResultMMbyMonth.SetValue(ResultMMbyMonth.GetValue(MonthStart + t) + eachMM, MonthStart + t)
                    End If
                End If

            Next

            ' Per-task table: the first row holds the HTML-encoded project and task names, the
            ' planned bar and the totals cell; the second row holds the actual bar.
            sb.Append("<Table cellSpacing='0' cellPadding='0' border='1' style='font-size:8pt;font-family:Arial;border-collapse:collapse;border:none;mso-border-alt:solid'><tr>")
            sb.Append("<td width='40%' rowspan='2' style='BORDER-TOP:medium none;BORDER-BOTTOM:medium none;'>" & Server.HtmlEncode(SMQry.QueryResult.ValueAsString(PMSModule.GetRealName(SmSession, "PRJ_NAME"), i)) & "</td>")
            sb.Append("<td width='60%' rowspan='2' style='BORDER-TOP:medium none;BORDER-BOTTOM:medium none;'>" & Server.HtmlEncode(SMQry.QueryResult.ValueAsString(PMSModule.GetRealName(SmSession, "PMS_NAME"), i)) & "</td>")
            ' A white spacer sized to the days from the timeline start to the plan start pushes
            ' the planned bar to its position, for example 30 days at 1.667 gives 50 pixels.
            sb.Append("<td width='" & ScreenWidth & "' nowrap vAlign='bottom'  style='BORDER-TOP:medium none;BORDER-BOTTOM:medium none;'>" & "<IMG height='8' src='/images/spacer_white.gif' width='" & (DateDiff("d", StartDate, PlanStartDate) * Ratio) & "' border='0'>")

            ' The planned bar width is the difference between the pixel offsets of plan end and
            ' plan start.
            sb.Append("<IMG height='8' src='./images/planned.gif' width='" & (DateDiff("d", StartDate, PlanEndDate) * Ratio) - (DateDiff("d", StartDate, PlanStartDate) * Ratio) & "' border='0'>")
            sb.Append("</td>")

            ' Shows the planned total with at most one decimal, a carriage return, then the result
            ' total in the fixed format with the culture's default decimals.
            sb.Append("<td width='50' nowrap rowspan='2' style='BORDER-TOP:medium none;BORDER-BOTTOM:medium none;'>" & Format(ExpenditureSum, "#0.#") & Chr(13) & Format(ResultExpenditureSum, "f") & "</td>")

            sb.Append("</tr>")
            sb.Append("<tr>")


            ' The second row starts with a spacer up to the result start, mirroring the planned
            ' bar above.
            sb.Append("<td nowrap vAlign='top' style='BORDER-TOP:medium none;'>" & "<IMG height='8' src='/images/spacer_white.gif' width='" & DateDiff("d", StartDate, ResultStartDate) * Ratio & "' border='0'>")
            ' For completed tasks the image depends on the actual end against the plan end: later
            ' is delayed, equal is on time, earlier is finished early.
            If SMQry.QueryResult.ValueAsString("CN_PROGRESS", i) = 100 Then
                If ResultEndDate > PlanEndDate Then
                    sb.Append("<IMG height='8' src='./images/delayed.gif' width='" & (DateDiff("d", StartDate, ResultEndDate) * Ratio - DateDiff("d", StartDate, ResultStartDate) * Ratio) & "' border='0'>")
                ElseIf ResultEndDate = PlanEndDate Then
                    sb.Append("<IMG height='8' src='./images/finishedontime.gif' width='" & (DateDiff("d", StartDate, ResultEndDate) * Ratio - DateDiff("d", StartDate, ResultStartDate) * Ratio) & "' border='0'>")
                Else
                    sb.Append("<IMG height='8' src='./images/earlyfinished.gif' width='" & (DateDiff("d", StartDate, ResultEndDate) * Ratio - DateDiff("d", StartDate, ResultStartDate) * Ratio) & "' border='0'>")
                End If
            Else

                ' An unfinished task whose actual end has passed, or lies beyond the plan end,
                ' gets a split bar: its progress share in delayed.gif and the rest in
                ' delayed2.gif. With a 120-pixel bar at progress 25 that is 30 and 90 pixels;
                ' negative progress is treated as 0.
                If (ResultEndDate < Date.Today) Or (ResultEndDate > PlanEndDate) Then
                    Dim BarLeft As Integer
                    If SMQry.QueryResult.ValueAsInteger("CN_PROGRESS", i) < 0 Then
                        BarLeft = 0
                    Else
                        BarLeft = SMQry.QueryResult.ValueAsInteger("CN_PROGRESS", i)
                    End If
                    ' The pixel difference is stored in an Integer, so the fractional part is
                    ' rounded before the split.
                    Dim BarTotal As Integer = (DateDiff("d", StartDate, ResultEndDate) * Ratio) - (DateDiff("d", StartDate, ResultStartDate) * Ratio)
                    sb.Append("<IMG height='8' src='./images/delayed.gif' width='" & (BarTotal * BarLeft) / 100 & "' border='0'>")
                    sb.Append("<IMG height='8' src='./images/delayed2.gif' width='" & (BarTotal - (BarTotal * BarLeft) / 100) & "' border='0'>")
                Else
                    ' Otherwise a single in-progress bar spans the result start to the result end.
                    sb.Append("<IMG height='8' src='./images/inprogress.gif' width='" & (DateDiff("d", StartDate, ResultEndDate) * Ratio - DateDiff("d", StartDate, ResultStartDate) * Ratio) & "' border='0'>")
                End If

            End If

            sb.Append("</td>")

            sb.Append("</tr>")
            sb.Append("</Table>")

        Next

    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' The click only triggers a postback; Page_Load then reads the posted dates and redraws the
    ''' report.
    ''' </summary>
    Private Sub btnFind_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnFind.Click

    End Sub

End Class
