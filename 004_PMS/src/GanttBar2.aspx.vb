Imports System.Text
Imports System.Web.UI

''' <summary>
''' Web page that draws a Gantt-style schedule table for one project object and all of its
''' descendant tasks. Page_Load checks the license and permission, loads the object and draws the
''' default month window on the first request. The image-button handlers then shift or resize that
''' window and redraw. Every redraw calls DrawHeader before DrawBarGraph, because DrawHeader snaps
''' the dates to month boundaries and produces ScreenWidth and Ratio, which DrawBarGraph needs to
''' turn day offsets into pixel widths.
''' </summary>
Public Class GanttBar2
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents lblPageSubject As System.Web.UI.WebControls.Label
    Protected WithEvents lblPageNav As System.Web.UI.WebControls.Label
    Protected WithEvents LabelWBS As System.Web.UI.WebControls.Label
    Protected WithEvents LabelCharger As System.Web.UI.WebControls.Label
    Protected WithEvents LabelSPlan As System.Web.UI.WebControls.Label
    Protected WithEvents LabelEPlan As System.Web.UI.WebControls.Label
    Protected WithEvents LabelSResult As System.Web.UI.WebControls.Label
    Protected WithEvents LabelEResult As System.Web.UI.WebControls.Label
    Protected WithEvents LiteralHeader As System.Web.UI.WebControls.Literal
    Protected WithEvents LiteralBar As System.Web.UI.WebControls.Literal
    Protected WithEvents txtStartDate As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents txtEndDate As System.Web.UI.HtmlControls.HtmlInputText
    Protected WithEvents btAll As System.Web.UI.WebControls.ImageButton
    Protected WithEvents btMonth As System.Web.UI.WebControls.ImageButton
    Protected WithEvents btWeek As System.Web.UI.WebControls.ImageButton
    Protected WithEvents ibBack As System.Web.UI.WebControls.ImageButton
    Protected WithEvents ImageButton1 As System.Web.UI.WebControls.ImageButton
    Protected WithEvents ibForward As System.Web.UI.WebControls.ImageButton

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        InitializeComponent()
    End Sub

#End Region

    Protected SmSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSession
    Private MyNlsUtility As SmarTeam.Std.Foundation.NlsUtility
    Private NLSString As String
    ''' <summary>
    ''' Pixel width of the whole month grid, equal to MonthWidth times the number of month columns.
    ''' DrawHeader sets it and DrawBarGraph reads it for the width of each bar cell, so DrawHeader
    ''' must run first on every redraw.
    ''' </summary>
    Protected ScreenWidth As Integer
    ''' <summary>
    ''' Requested page width in pixels, taken from the query string. DrawHeader uses it to size the
    ''' month columns, and DrawBarGraph repeats it in the links it writes for leaf tasks.
    ''' </summary>
    Private ImageWidth As Integer
    Private ImageHeight As Integer
    Private ObjectID As Integer
    ''' <summary>
    ''' Breadcrumb text from the "nb" query value. It is HTML-encoded when shown on the page and
    ''' URL-encoded when carried into leaf links.
    ''' </summary>
    Private nb As String
    Private ClassID As Short
    ''' <summary>
    ''' Root schedule object, loaded again in every Page_Load. The click handlers run after
    ''' Page_Load on postback, so they can use it. It stays Nothing when loading failed or was
    ''' refused, and each handler then returns early.
    ''' </summary>
    Private ProjectSchedule As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject
    Private RequestedSDate As Date
    Private RequestedEDate As Date

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim strLicense As String
        Dim sDate As Date
        Dim eDate As Date
        Dim edate_str As String
        Dim sdate_str As String
        Dim MonthDiff As Integer
        Dim Ratio As Double
        Dim htmlbar As StringBuilder

        Try
            ' These three headers ask browsers and proxies not to reuse a cached copy, so each
            ' request rebuilds the chart from current data.
            Response.AddHeader("Cache-Control", "no-cache")
            Response.AddHeader("Expires", "-1")
            Response.AddHeader("Pragma", "no-cache")

            ImageWidth = 0
            ImageHeight = 0
            ClassID = 0
            ObjectID = 0

            MyNlsUtility = New SmarTeam.Std.Foundation.NlsUtility
            SmSession = SmarTeam.Std.Foundation.SessionUtility.SmSession
            ' The license check must pass before any data is read. Any other return value is
            ' appended to the translated message and raised, which ends in the alert shown by the
            ' Catch block.
            strLicense = LicenseModule.IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)
            If strLicense <> "iTiSoK" Then
                Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "LBLLICENSE", "It is faild to get license.") & " : " & strLicense)
            End If



            ' Identifiers and sizes are read from the query string on every request, including
            ' postbacks, because ASP.NET creates a new page instance per request and these fields
            ' start empty each time.
            ClassID = CShort(Request.QueryString("cid"))
            ObjectID = CInt(Request.QueryString("oid"))
            ImageWidth = CInt(Request.QueryString("Width"))
            ImageHeight = CInt(Request.QueryString("Height"))
            nb = Request.QueryString("nb")

            ProjectSchedule = SmSession.ObjectStore.RetrieveObject(ClassID, ObjectID)

            ' The object must pass both the permission check and the division check. Otherwise the
            ' reference is cleared so the click handlers exit early, and an exception carries the
            ' translated message to the alert.
            If (Not MyPMSModule.CheckAuthorization(SmSession, ProjectSchedule, 14) Or Not MyPMSModule.CheckDevisionAuthorization(SmSession, ProjectSchedule)) Then
                ProjectSchedule = Nothing
                Throw New Exception(MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "AUTHORIZATION.ALERTMSG", "You don't have permission. Contact system administrator."))
            End If

            ' If either size is missing or zero, both fall back to 800 by 600, so DrawHeader
            ' always receives a nonzero width.
            If ImageWidth = 0 Or ImageHeight = 0 Then
                ImageWidth = 800
                ImageHeight = 600
            End If

            ' If either id is zero, both are replaced with fixed ids. The object has already been
            ' retrieved above, so these values only reach the cid and oid that DrawBarGraph writes
            ' into leaf links.
            If ClassID = 0 Or ObjectID = 0 Then
                ClassID = 827
                ObjectID = 4203
            End If

            lblPageSubject.Text = MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "LBLGANTTCHART", "Project Schedule Report")
            ' The breadcrumb is the encoded nb text, an HTML-escaped ">" and the translated page
            ' subject.
            lblPageNav.Text = Server.HtmlEncode(nb) & "&gt;" & lblPageSubject.Text

            ' The initial drawing happens only on the first request. On postback, the button
            ' handlers redraw instead.
            If Not IsPostBack Then

                ' Dates passed in the query string, as leaf links do, seed the input boxes.
                ' Without them, the boxes keep whatever values the form posted.
                sdate_str = CStr(Request.QueryString("sdate"))
                If sdate_str <> "" Then
                    txtStartDate.Value = sdate_str
                End If

                edate_str = CStr(Request.QueryString("edate"))
                If edate_str <> "" Then
                    txtEndDate.Value = edate_str
                End If

                ' When no dates are given, the window defaults to five months before today through
                ' five months after, which gives eleven month columns once snapped.
                If txtStartDate.Value = "" Then
                    txtStartDate.Value = DateAdd("m", -5, Today)
                End If
                If txtEndDate.Value = "" Then
                    txtEndDate.Value = DateAdd("m", 5, Today)
                End If
                If IsDate(txtStartDate.Value) Then
                    ' Moves the start back to the first of its month by subtracting Day-1 days;
                    ' for example, the 17th gets -16 days and becomes the 1st.
                    sDate = DateAdd("d", -Day(CDate(txtStartDate.Value)) + 1, CDate(txtStartDate.Value))
                    If IsDate(txtEndDate.Value) Then
                        ' Takes the end to the first of its month, then forward one month and back
                        ' one day. This yields the last day of the end month, so any day in
                        ' February becomes the last day of February.
                        eDate = DateAdd("d", -Day(CDate(txtEndDate.Value)) + 1, CDate(txtEndDate.Value))
                        eDate = DateAdd("m", 1, eDate)
                        eDate = DateAdd("d", -1, eDate)
                        ' DrawHeader takes these by reference and returns MonthDiff and Ratio. It
                        ' also moves eDate to the first day of the following month, and that moved
                        ' value is the EndDate DrawBarGraph clamps against.
                        DrawHeader(ProjectSchedule, sDate, eDate, ImageWidth, MonthDiff, Ratio)
                        htmlbar = New StringBuilder(1000)
                        ' Drawing starts at level 0 for the root, which DrawBarGraph never wraps
                        ' in a collapsible block.
                        Call DrawBarGraph(htmlbar, ProjectSchedule, sDate, eDate, MonthDiff + 1, Ratio, 0)
                        LiteralBar.Text = htmlbar.ToString

                    Else
                        ' An unparsable start or end date raises an exception, which the Catch
                        ' block shows as an alert.
                        Throw New Exception("Date type is not correct.")
                    End If
                Else
                    Throw New Exception("Date type is not correct.")
                End If

            End If

        Catch ex As Exception
            ' Every failure in the load path, including license and permission failures, is shown
            ' to the user through this alert instead of propagating.
            MyPMSModule.SmShowAlert(Page, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the two header rows of month columns and returns its results through ByRef
    ''' parameters. sDate becomes the first day of its month, eDate the first day of the month after
    ''' the end month, MonthDiff the number of month boundaries between the input dates, and Ratio
    ''' the pixels per day. Its ImageWidth parameter hides the field of the same name.
    ''' </summary>
    Protected Sub DrawHeader(ByVal ProjectSchedule As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject, ByRef sDate As Date, ByRef eDate As Date, ByRef ImageWidth As Integer, ByRef MonthDiff As Integer, ByRef Ratio As Double)

        Dim TempDate As Date
        Dim LastDate As Date
        Dim YearDiff As Integer
        Dim MonthInterval As Integer
        Dim MonthWidth As Integer
        Dim msg_html As String
        Dim i As Integer
        Dim j As Integer

        TempDate = sDate
        LastDate = eDate
        msg_html = ""

        ' DateDiff with "yyyy" and "m" counts calendar boundaries crossed, not elapsed time. A
        ' range inside one month gives MonthDiff 0 and one column, and a range from month 11 to
        ' month 2 of the next year gives YearDiff 1 and MonthDiff 3.
        YearDiff = CInt(DateDiff("yyyy", TempDate, LastDate))
        MonthDiff = CInt(DateDiff("m", TempDate, LastDate))
        TempDate = DateAdd("d", -Day(TempDate) + 1, TempDate)
        eDate = DateAdd("d", -Day(LastDate) + 1, LastDate)
        eDate = DateAdd("m", 1, eDate)

        sDate = TempDate

        ' Set screen width
        MonthWidth = CInt(((ImageWidth - 680) / (MonthDiff + 1)))
        ' MonthWidth splits whatever remains of the requested width after a fixed 680 pixels
        ' evenly across the month columns, with 15 pixels as a floor. For example, width 800 and
        ' MonthDiff 5 give (800-680)/6 = 20.
        If MonthWidth < 15 Then MonthWidth = 15

        ' Continuing the example, ScreenWidth is 20*6 = 120. A six-month span of 184 days then
        ' gives Ratio 120/184, about 0.65 pixels per day, which every bar width uses.
        ScreenWidth = MonthWidth * (MonthDiff + 1)
        Ratio = ScreenWidth / CDbl(DateDiff("d", TempDate, eDate))

        ' Draw Header
        msg_html = "<tr><td width='100%' rowspan='2'>" & MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "LBLWBS", "WBS") & "</td>"

        ' In the year row, the first year spans from the start month to December, or all the
        ' columns if the range ends within that year. Middle years span 12 columns, and the last
        ' year takes the remainder so the colspans add up to MonthDiff+1. For months 11 to 2, the
        ' first cell is 13-11 = 2 and the last is 3+1-0-2 = 2.
        For i = 0 To YearDiff
            If i = 0 Then
                ' 13 - Month is the number of months left in the start year, counting the start
                ' month. Only when it exceeds MonthDiff does the whole range fit in one year.
                If 13 - Month(TempDate) > MonthDiff Then
                    MonthInterval = MonthDiff
                    msg_html = msg_html + "<td colspan='" & MonthInterval + 1 & "'>" & Year(TempDate) & "</td>"
                Else
                    MonthInterval = 13 - Month(TempDate)
                    msg_html = msg_html + "<td colspan='" & MonthInterval & "'>" & Year(TempDate) & "</td>"
                End If
            ElseIf i = YearDiff Then
                msg_html = msg_html + "<td colspan='" & MonthDiff + 1 - (12 * (YearDiff - 1)) - MonthInterval & "'>" & Year(LastDate) & "</td>"
            Else
                msg_html = msg_html + "<td colspan='12'>" & i + Year(TempDate) & "</td>"
            End If
        Next i

        ' These fixed columns span both header rows, and their widths match the cells DrawBarGraph
        ' writes for each task so the columns line up.
        msg_html = msg_html & "<td width='30' nowrap rowspan='2'>%</td>"
        msg_html = msg_html & "<td width='60' nowrap rowspan='2'>" & MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGETASKATTRIB.MENUCHARGER", "Charger") & "</td>"
        msg_html = msg_html & "<td width='70' nowrap rowspan='2'>" & MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "LBLSTARTPLAN", "Start Plan") & "</td>"
        msg_html = msg_html & "<td width='70' nowrap rowspan='2'>" & MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "LBLENDPLAN", "End Plan") & "</td>"
        msg_html = msg_html & "<td width='70' nowrap rowspan='2'>" & MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "LBLSTARTRESULT", "Start Result") & "</td>"
        msg_html = msg_html & "<td width='70' nowrap rowspan='2'>" & MyPMSModule.SmartProjectGetTranslatedMessage(MyNlsUtility, "LBLENDRESULT", "End Result") & "</td></tr>"
        msg_html = msg_html & "<tr>"

        ' Reused as a running month number for the second row, wrapping from 12 back to 1.
        MonthInterval = Month(TempDate)

        For j = 0 To MonthDiff
            msg_html = msg_html + "<td width='" & MonthWidth & "' nowrap >" & MonthInterval & "</td>"
            If MonthInterval = 12 Then
                MonthInterval = 1
            Else
                MonthInterval = MonthInterval + 1
            End If

        Next j

        msg_html = msg_html & "</tr>"

        ' Header rows go into LiteralHeader, while the task rows built by DrawBarGraph go
        ' separately into LiteralBar.
        LiteralHeader.Text = msg_html

    End Sub

    ''' <summary>
    ''' Appends one task's table to sb and then recurses into its children, so sb ends up holding
    ''' the whole tree depth-first in WBS code order. Each task gets two rows: a top row with the
    ''' planned bar and the text columns, and a bottom row with the actual-result bar. StartDate,
    ''' EndDate and Ratio must be the snapped values from DrawHeader.
    ''' </summary>
    Protected Sub DrawBarGraph(ByRef sb As StringBuilder, ByVal ProjectSchedule As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObject, _
                            ByVal StartDate As Date, ByVal EndDate As Date, ByVal MonthDiff As Integer, _
                            ByVal Ratio As Double, ByVal WBSLevel As Integer)
        Dim PlanStart As Date
        Dim PlanEnd As Date
        Dim ResultStart As Date
        Dim ResultEnd As Date

        ' Sentinels for the earliest and latest of this task's own plan and result dates. They
        ' stay unchanged when all four dates are empty.
        Dim StartDateTemp As Date = Date.MaxValue
        Dim EndDateTemp As Date = Date.MinValue

        Dim PlanStart_str As String
        Dim PlanEnd_str As String
        Dim ResultStart_str As String
        Dim ResultEnd_str As String
        Dim StartDate_str As String
        Dim EndDate_str As String
        Dim sql As String
        Dim sResultSession As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmSimpleQuery
        Dim sResultSessionSQL As String
        Dim Sons As SmarTeam.Std.Interop.SmarTeam.SmApplic.ISmObjects
        Dim Progress As Integer
        Dim tempprogress As Integer
        Dim i As Integer
        Dim k As Integer

        ' A missing date is parked at StartDate so its offset is zero, and its text stays empty.
        ' The empty text, not the date, later decides whether a bar is drawn.
        If ProjectSchedule.Data.ValueAsString("CN_PLAN_START") Is Nothing Then
            PlanStart = StartDate
            PlanStart_str = ""
        Else
            PlanStart = CDate(ProjectSchedule.Data.ValueAsString("CN_PLAN_START"))
            PlanStart_str = PlanStart.ToString("d")
            If PlanStart < StartDateTemp Then
                StartDateTemp = PlanStart
            End If
        End If
        If ProjectSchedule.Data.ValueAsString("CN_PLAN_END") Is Nothing Then
            PlanEnd = StartDate
            PlanEnd_str = ""
        Else
            PlanEnd = CDate(ProjectSchedule.Data.ValueAsString("CN_PLAN_END"))
            PlanEnd_str = PlanEnd.ToString("d")
            If PlanEnd > EndDateTemp Then
                EndDateTemp = PlanEnd
            End If
        End If

        If ProjectSchedule.Data.ValueAsString("CN_RESULT_START") Is Nothing Then
            ResultStart = StartDate
            ResultStart_str = ""
        Else
            ResultStart = CDate(ProjectSchedule.Data.ValueAsString("CN_RESULT_START"))
            ResultStart_str = ResultStart.ToString("d")
            If ResultStart < StartDateTemp Then
                StartDateTemp = ResultStart
            End If
        End If
        If ProjectSchedule.Data.ValueAsString("CN_RESULT_END") Is Nothing Then
            ResultEnd = StartDate
            ResultEnd_str = ""
        Else
            ResultEnd = CDate(ProjectSchedule.Data.ValueAsString("CN_RESULT_END"))
            ResultEnd_str = ResultEnd.ToString("d")
            If ResultEnd > EndDateTemp Then
                EndDateTemp = ResultEnd
            End If
        End If

        ' Clamps all four dates into the visible range so spacer and bar widths stay between 0 and
        ' ScreenWidth. The text columns still show the unclamped values, while the status
        ' comparisons further down use the clamped ones.
        If PlanStart < StartDate Then PlanStart = StartDate
        If PlanEnd < StartDate Then PlanEnd = StartDate
        If ResultStart < StartDate Then ResultStart = StartDate
        If ResultEnd < StartDate Then ResultEnd = StartDate
        If PlanStart > EndDate Then PlanStart = EndDate
        If PlanEnd > EndDate Then PlanEnd = EndDate
        If ResultStart > EndDate Then ResultStart = EndDate
        If ResultEnd > EndDate Then ResultEnd = EndDate

        ' The task's own span, formatted for the leaf link's sdate and edate. Both are empty when
        ' the task has no dates at all.
        If StartDateTemp = Date.MaxValue Or EndDateTemp = Date.MinValue Then
            StartDate_str = ""
            EndDate_str = ""
        Else
            StartDate_str = StartDateTemp.ToString("d")
            EndDate_str = EndDateTemp.ToString("d")
        End If

        ' Children are the TN_PMS rows linked as sons of this object through PMS_TREE, sorted by
        ' WBS code. The name column is resolved through GetRealName.
        sResultSession = SmSession.ObjectStore.NewSimpleQuery()
        sql = "SELECT b.OBJECT_ID, b.CLASS_ID , b.CN_WBS_CODE,b." & PMSModule.GetRealName(SmSession, "PMS_NAME") & _
        ",CN_PLAN_START, b.CN_PLAN_END, b.CN_RESULT_START, b.CN_RESULT_END , b.CN_PROGRESS, b.CN_COMMENT_ISSUE " & _
        "FROM PMS_TREE a, TN_PMS b "
        sql = sql & " WHERE  b.OBJECT_ID = a.SON_OBJECT_ID And PAR_OBJECT_ID = " & ProjectSchedule.ObjectId
        sql = sql & " ORDER BY b.CN_WBS_CODE"

        sResultSession.SelectStatement = sql
        sResultSession.RunQueryMode = SmarTeam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.SmConnectionAndStruct
        sResultSession.Run()
        Sons = SmSession.ObjectStore.ObjectsFromData(sResultSession.QueryResult, True)

        ' Nested tasks that have children get a clickable wrapper calling showBranch and
        ' swapFolder with ids built from the WBS code. The root level is never wrapped, so its
        ' direct children are always visible.
        If Sons.Count > 0 And WBSLevel <> 0 Then
            sb.Append("<div class='trigger' onClick='showBranch(""B" & ProjectSchedule.Data.ValueAsString("CN_WBS_CODE") & """);swapFolder(""folder" & ProjectSchedule.Data.ValueAsString("CN_WBS_CODE") & """)'>")
        End If

        sb.Append("<Table cellSpacing='0' cellPadding='0' border='1' style='font-size:8pt;font-family:Arial;border-collapse:collapse;border:none;mso-border-alt:solid'><tr>")
        sb.Append("<td width='100%' nowrap rowspan='2' style='BORDER-TOP:medium none;BORDER-BOTTOM:medium none;'")
        ' When an issue comment exists, the cell shows it as a tooltip. The text is
        ' JavaScript-escaped for the string literal and then HTML-escaped for the attribute.
        If ProjectSchedule.Data.ValueAsString("CN_COMMENT_ISSUE") <> "" Then
            sb.Append("onMouseOut = 'javascript:HideTip()' onMouseOver =""javascript:ShowTip('" & Server.HtmlEncode(HttpUtility.JavaScriptStringEncode(ProjectSchedule.Data.ValueAsString("CN_COMMENT_ISSUE"))) & "')"" ")
        End If
        sb.Append(">")
        ' Indentation is a blank spacer WBSLevel*10 pixels wide, so level 2 gets 20 pixels. Tasks
        ' with children show a folder icon and a plain label, while leaves show a document icon
        ' and a link.
        If Sons.Count <> 0 Then
            sb.Append("<IMG height='1' src='./images/spacer_white.gif' width='" & (WBSLevel * 10) & "' border='0'><img src='./images/closed.gif' border='0' id='folder" & Server.HtmlEncode(ProjectSchedule.Data.ValueAsString("CN_WBS_CODE")) & "'>" & Server.HtmlEncode(ProjectSchedule.Data.ValueAsString("CN_WBS_CODE") & " " & ProjectSchedule.Data.ValueAsString(PMSModule.GetRealName(SmSession, "PMS_NAME"))))
        Else
            ' The leaf link reopens this page with the page's cid, oid, size and breadcrumb, plus
            ' this task's own span as sdate and edate. Page_Load copies those dates into the date
            ' boxes on first load.
            sb.Append("<IMG height='1' src='./images/spacer_white.gif' width='" & (WBSLevel * 10) & "' border='0'><img src='./images/doc.gif' border='0'><a href='/WebEditor/PMS/GanttBar2.aspx?cid=" & Me.ClassID.ToString & "&oid=" & Me.ObjectID.ToString & "&Width=" & Me.ImageWidth.ToString & "&Height=" & Me.ImageHeight.ToString & "&nb=" & Server.UrlEncode(Me.nb) & "&sdate=" & StartDate_str & "&edate=" & EndDate_str & "'>" & Server.HtmlEncode(ProjectSchedule.Data.ValueAsString("CN_WBS_CODE") & " " & ProjectSchedule.Data.ValueAsString(PMSModule.GetRealName(SmSession, "PMS_NAME"))) & "</a>")
        End If
        sb.Append("</td>")
        ' The spacer width is the plan start's day offset times Ratio; at 0.65, a start 10 days
        ' into the range gives 6.5 pixels.
        sb.Append("<td width='" & Me.ScreenWidth & "' nowrap vAlign='bottom'  style='BORDER-TOP:medium none;BORDER-BOTTOM:medium none;'><IMG height='8' src='./images/spacer_white.gif' width='" & DateDiff("d", StartDate, PlanStart) * Ratio & "' border='0'>")
        ' The planned bar is drawn only when both plan dates exist, and its width is the
        ' difference of the two offsets. Offsets of 10 and 40 days at 0.65 give 19.5 pixels.
        If PlanStart_str <> "" And PlanEnd_str <> "" Then
            sb.Append("<IMG height='8' src='./images/planned.gif' width='" & DateDiff("d", StartDate, PlanEnd) * Ratio - DateDiff("d", StartDate, PlanStart) * Ratio & "' border='0'>")
        End If
        sb.Append("</td>")

        ' Sons was already built from the first result, so the same query object is reused here to
        ' fetch the task's assigned users.
        sResultSessionSQL = "Select u.login, u.FIRST_NAME, u.LAST_NAME from users u, pms_taskuser tu where TU.CN_RELUSER_ID = U.OBJECT_ID AND TU.CN_TASK_ID=" & ProjectSchedule.ObjectId
        sResultSession.SelectStatement = sResultSessionSQL
        sResultSession.RunQueryMode = SmarTeam.Std.Interop.SmarTeam.SmApplic.RunQueryModeEnum.SmConnectionAndStruct
        sResultSession.Run()

        ' CN_PROGRESS
        sb.Append("<td width='30' nowrap rowspan='2' style='BORDER-TOP:medium none;'>" & ProjectSchedule.Data.ValueAsString("CN_PROGRESS") & "</td>")

        ' Charger
        sb.Append("<td width='60' nowrap rowspan='2' style='BORDER-TOP:medium none;'>")
        ' Assigned users are written as LAST,FIRST and joined with carriage returns. With no
        ' users, the cell stays empty.
        For i = 0 To sResultSession.QueryResult.RecordCount - 1
            If i > 0 Then
                sb.Append(vbCr & sResultSession.QueryResult.ValueAsString("LAST_NAME", i) & "," & sResultSession.QueryResult.ValueAsString("FIRST_NAME", i))
            Else
                sb.Append(sResultSession.QueryResult.ValueAsString("LAST_NAME", i) & "," & sResultSession.QueryResult.ValueAsString("FIRST_NAME", i))
            End If
        Next
        sb.Append("</td>")

        ' PlanStart
        sb.Append("<td width='70' nowrap rowspan='2' style='BORDER-TOP:medium none;'>" & PlanStart_str & "</td>")
        ' PlanEnd
        sb.Append("<td width='70' nowrap rowspan='2' style='BORDER-TOP:medium none;'>" & PlanEnd_str & "</td>")
        ' ResultStart_str
        sb.Append("<td width='70' nowrap rowspan='2' style='BORDER-TOP:medium none;'>" & ResultStart_str & "</td>")
        ' ResultEnd_str
        sb.Append("<td width='70' nowrap rowspan='2' style='BORDER-TOP:medium none;'>" & ResultEnd_str & "</td>")


        ' Ends the top row. The bottom row below carries only the result bar, since the other
        ' cells span both rows.
        sb.Append("</tr>")

        sb.Append("<tr>")
        ' The result row starts with a spacer up to the result start, followed by a bar chosen by
        ' progress and dates.
        sb.Append("<td vAlign='top' style='BORDER-TOP:medium none;'><IMG height='8' src='./images/spacer_white.gif' width='" & DateDiff("d", StartDate, ResultStart) * Ratio & "' border='0'>")
        ' No result bar is drawn when either result date is missing.
        If ResultStart_str = "" Or ResultEnd_str = "" Then
        ElseIf CDbl(ProjectSchedule.Data.ValueAsString("CN_PROGRESS")) = 100 Then
            If ResultEnd > PlanEnd Then
                sb.Append("<IMG height='8' src='./images/delayed.gif' width='" & DateDiff("d", StartDate, ResultEnd) * Ratio - DateDiff("d", StartDate, ResultStart) * Ratio & "' border='0'>")
            ElseIf ResultEnd = PlanEnd Then
                sb.Append("<IMG height='8' src='./images/finishedontime.gif' width='" & DateDiff("d", StartDate, ResultEnd) * Ratio - DateDiff("d", StartDate, ResultStart) * Ratio & "' border='0'>")
            Else
                sb.Append("<IMG height='8' src='./images/earlyfinished.gif' width='" & DateDiff("d", StartDate, ResultEnd) * Ratio - DateDiff("d", StartDate, ResultStart) * Ratio & "' border='0'>")
            End If
        Else
            ' An unfinished task counts as late when its result end has passed or lies beyond the
            ' plan end. Its bar is then split by progress.
            If ResultEnd < Today Or ResultEnd > PlanEnd Then
                ' Negative progress is treated as 0.
                If ProjectSchedule.Data.ValueAsInteger("CN_PROGRESS") < 0 Then Progress = 0 Else Progress = ProjectSchedule.Data.ValueAsInteger("CN_PROGRESS")

                ' tempprogress is an Integer, so the full bar width is rounded to whole pixels
                ' before splitting. A 40-pixel bar at 25 percent gives a 10-pixel delayed part and
                ' a 30-pixel delayed2 part.
                tempprogress = DateDiff("d", StartDate, ResultEnd) * Ratio - DateDiff("d", StartDate, ResultStart) * Ratio
                sb.Append("<IMG height='8' src='./images/delayed.gif' width='" & (tempprogress * Progress) / 100 & "' border='0'>")
                sb.Append("<IMG height='8' src='./images/delayed2.gif' width='" & tempprogress - (tempprogress * Progress) / 100 & "' border='0'>")
            Else
                ' Any other unfinished task gets a single in-progress bar over its whole result
                ' span.
                sb.Append("<IMG height='8' src='./images/inprogress.gif' width='" & DateDiff("d", StartDate, ResultEnd) * Ratio - DateDiff("d", StartDate, ResultStart) * Ratio & "' border='0'>")
            End If
        End If
        sb.Append("</td>")
        sb.Append("</tr>")
        sb.Append("</Table>")
        ' Children of a wrapped task go into a span whose id matches the one passed to showBranch
        ' above.
        If Sons.Count > 0 And WBSLevel <> 0 Then
            sb.Append("</div><span class='branch' id='B" & ProjectSchedule.Data.ValueAsString("CN_WBS_CODE") & "'>")
        End If
        ' Recurses one level deeper with the same range and Ratio, so all bars share one scale.
        For k = 0 To Sons.Count - 1
            DrawBarGraph(sb, Sons(k), StartDate, EndDate, MonthDiff, Ratio, WBSLevel + 1)
        Next k
        If Sons.Count > 0 And WBSLevel <> 0 Then
            sb.Append("</span>")
        End If
    End Sub

    ''' <summary>
    ''' Moves the window back by its own length. The new end is the day before the old start, and
    ''' the new start is that end minus the old length, so a 90-day span becomes the 90 days just
    ''' before it.
    ''' </summary>
    Protected Sub ibBack_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ibBack.Click
        If ProjectSchedule Is Nothing Then Exit Sub
        Dim sDate As Date
        Dim eDate As Date
        Dim MonthDiff As Integer
        Dim Ratio As Double
        Dim htmlbar As StringBuilder
        ' 이전
        Try
            If IsDate(txtStartDate.Value) Then

                sDate = CDate(txtStartDate.Value)
                If IsDate(txtEndDate.Value) Then
                    eDate = CDate(txtEndDate.Value)
                    Dim ts As System.TimeSpan = eDate.Subtract(sDate)
                    eDate = sDate.AddDays(-1)
                    sDate = eDate.AddDays(-1 * ts.TotalDays())
                    ' The boxes keep the unsnapped dates, because DrawHeader only snaps the local
                    ' copies it receives.
                    txtStartDate.Value = CStr(sDate)
                    txtEndDate.Value = CStr(eDate)
                    DrawHeader(ProjectSchedule, sDate, eDate, ImageWidth, MonthDiff, Ratio)
                    htmlbar = New StringBuilder(1000)
                    Call DrawBarGraph(htmlbar, ProjectSchedule, sDate, eDate, MonthDiff + 1, Ratio, 0)
                    LiteralBar.Text = htmlbar.ToString
                End If
            End If

        Catch ex As Exception
            MyPMSModule.SmShowAlert(Page, ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Moves the window forward by its own length. The new start is the day after the old end, and
    ''' the new end is that start plus the old length.
    ''' </summary>
    Protected Sub ibForward_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ibForward.Click
        If ProjectSchedule Is Nothing Then Exit Sub
        Dim sDate As Date
        Dim eDate As Date
        Dim MonthDiff As Integer
        Dim Ratio As Double
        Dim htmlbar As StringBuilder
        ' Next 
        Try
            If IsDate(txtStartDate.Value) Then
                sDate = CDate(txtStartDate.Value)
                If IsDate(txtEndDate.Value) Then
                    eDate = CDate(txtEndDate.Value)
                    Dim ts As System.TimeSpan = eDate.Subtract(sDate)
                    sDate = eDate.AddDays(1)
                    eDate = sDate.AddDays(ts.TotalDays())
                    txtStartDate.Value = CStr(sDate)
                    txtEndDate.Value = CStr(eDate)
                    DrawHeader(ProjectSchedule, sDate, eDate, ImageWidth, MonthDiff, Ratio)
                    htmlbar = New StringBuilder(1000)
                    Call DrawBarGraph(htmlbar, ProjectSchedule, sDate, eDate, MonthDiff + 1, Ratio, 0)
                    LiteralBar.Text = htmlbar.ToString
                End If
            End If

        Catch ex As Exception
            MyPMSModule.SmShowAlert(Page, ex, False)
        End Try

    End Sub

    ' All click
    Protected Sub btAll_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btAll.Click
        If ProjectSchedule Is Nothing Then Exit Sub
        Dim sDate As Date
        Dim eDate As Date
        Dim MonthDiff As Integer
        Dim Ratio As Double
        Dim htmlbar As StringBuilder

        ' Widens the window to the root's own dates. The start is the earlier of plan and result
        ' start, with a zero value treated as unset so the other one is taken.
        If ProjectSchedule.Data.ValueAsDate("CN_PLAN_START") < ProjectSchedule.Data.ValueAsDate("CN_RESULT_START") Then
            If ProjectSchedule.Data.ValueAsDouble("CN_PLAN_START") = 0 Then
                sDate = CDate(ProjectSchedule.Data.Value("CN_RESULT_START"))
            Else
                sDate = CDate(ProjectSchedule.Data.Value("CN_PLAN_START"))
            End If
        Else
            If ProjectSchedule.Data.ValueAsDouble("CN_RESULT_START") = 0 Then
                sDate = CDate(ProjectSchedule.Data.Value("CN_PLAN_START"))
            Else
                sDate = CDate(ProjectSchedule.Data.Value("CN_RESULT_START"))
            End If
        End If

        ' The end uses the plan end only when it is later than the result end and nonzero. Every
        ' other path reads the result end.
        If ProjectSchedule.Data.ValueAsDate("CN_PLAN_END") > ProjectSchedule.Data.ValueAsDate("CN_RESULT_END") Then
            If ProjectSchedule.Data.ValueAsDouble("CN_PLAN_END") = 0 Then
                eDate = CDate(ProjectSchedule.Data.Value("CN_RESULT_END"))
            Else
                eDate = CDate(ProjectSchedule.Data.Value("CN_PLAN_END"))
            End If
        Else
            If ProjectSchedule.Data.ValueAsDouble("CN_RESULT_END") = 0 Then
                eDate = CDate(ProjectSchedule.Data.Value("CN_RESULT_END"))
            Else
                eDate = CDate(ProjectSchedule.Data.Value("CN_RESULT_END"))
            End If
        End If

        ' The boxes get the short date form so later clicks can parse them back with IsDate and
        ' CDate.
        txtStartDate.Value = sDate.ToString("d")
        txtEndDate.Value = eDate.ToString("d")

        DrawHeader(ProjectSchedule, sDate, eDate, ImageWidth, MonthDiff, Ratio)

        htmlbar = New StringBuilder(1000)
        DrawBarGraph(htmlbar, ProjectSchedule, sDate, eDate, MonthDiff + 1, Ratio, 0)

        LiteralBar.Text = htmlbar.ToString

    End Sub

    ' Month click
    Protected Sub btMonth_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btMonth.Click
        If ProjectSchedule Is Nothing Then Exit Sub
        Dim sDate As Date
        Dim eDate As Date
        Dim MonthDiff As Integer
        Dim Ratio As Double
        Dim htmlbar As StringBuilder

        Try
            If IsDate(txtStartDate.Value) Then
                ' In this handler, eDate holds the start date and sDate the end. The end box value
                ' is read, then replaced by the start plus one month, so only the end box changes.
                eDate = CDate(txtStartDate.Value)
                If IsDate(txtEndDate.Value) Then
                    sDate = CDate(txtEndDate.Value)

                    sDate = eDate.AddMonths(1)
                    txtEndDate.Value = CStr(sDate)
                    ' After DrawHeader snaps the range, the window covers the start month and the
                    ' one after it, giving two month columns.
                    DrawHeader(ProjectSchedule, eDate, sDate, ImageWidth, MonthDiff, Ratio)
                    htmlbar = New StringBuilder(1000)
                    DrawBarGraph(htmlbar, ProjectSchedule, eDate, sDate, MonthDiff + 1, Ratio, 0)
                    LiteralBar.Text = htmlbar.ToString
                End If
            End If
        Catch ex As Exception
            MyPMSModule.SmShowAlert(Page, ex, False)
        End Try


    End Sub

    ' Week click
    Protected Sub btWeek_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btWeek.Click
        If ProjectSchedule Is Nothing Then Exit Sub
        Dim sDate As Date
        Dim eDate As Date
        Dim MonthDiff As Integer
        Dim Ratio As Double
        Dim htmlbar As StringBuilder

        Try
            If IsDate(txtStartDate.Value) Then
                eDate = CDate(txtStartDate.Value)
                If IsDate(txtEndDate.Value) Then
                    sDate = CDate(txtEndDate.Value)

                    ' The end becomes the start plus 14 days. After snapping, the header shows one
                    ' column when both dates fall in the same month and two otherwise.
                    sDate = eDate.AddDays(14)
                    txtEndDate.Value = CStr(sDate)
                    DrawHeader(ProjectSchedule, eDate, sDate, ImageWidth, MonthDiff, Ratio)
                    htmlbar = New StringBuilder(1000)
                    DrawBarGraph(htmlbar, ProjectSchedule, eDate, sDate, MonthDiff + 1, Ratio, 0)
                    LiteralBar.Text = htmlbar.ToString
                End If
            End If
        Catch ex As Exception
            MyPMSModule.SmShowAlert(Page, ex, False)
        End Try


    End Sub

    ''' <summary>
    ''' Redraws using the dates currently typed in the boxes, without shifting them.
    ''' </summary>
    Protected Sub ImageButton1_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles ImageButton1.Click
        If ProjectSchedule Is Nothing Then Exit Sub
        Dim sDate As Date
        Dim eDate As Date
        Dim MonthDiff As Integer
        Dim Ratio As Double
        Dim htmlbar As StringBuilder

        Try
            If IsDate(txtStartDate.Value) Then
                sDate = CDate(txtStartDate.Value)
                If IsDate(txtEndDate.Value) Then
                    eDate = CDate(txtEndDate.Value)
                    DrawHeader(ProjectSchedule, sDate, eDate, ImageWidth, MonthDiff, Ratio)
                    htmlbar = New StringBuilder(1000)
                    Call DrawBarGraph(htmlbar, ProjectSchedule, sDate, eDate, MonthDiff + 1, Ratio, 0)
                    LiteralBar.Text = htmlbar.ToString
                End If
            End If
        Catch ex As Exception
            MyPMSModule.SmShowAlert(Page, ex, False)
        End Try

    End Sub
End Class
