' Shows one month of the work calendar and lets admin users mark single days as a full or half day
' off, with a short description, in the off_day table, or fill or clear the whole month at once.
' Page_Load restores the shown month from ViewState into curDate, loads that month's rows into
' DayAttrib through MakeMonthCalendar, and saves any edit posted from the day editor. The button
' handlers and VisibleMonthChanged then run with that curDate and DayAttrib. PWCalendar_DayRender
' reads DayAttrib while the page renders, to colour each day and to build the editor inside the
' selected cell. Every write is SQL text sent through ExecSQL3, with the date expression picked by
' database type, and is committed only when the call returns success.
Option Explicit On 
Option Strict On

Imports SmarTeam.Std.Interop.SmarTeam
Imports SmarTeam.Std.Interop
Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.ExtCollection
Imports SmarTeam.Std.Foundation.Specialized
Imports SmarTeam.Std.Interop.SmarTeam.SmArray
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls


''' <summary>
''' ASP.NET runs the handlers below in page-lifecycle order: Init, then Load (which always rebuilds
''' DayAttrib), then control events such as the buttons and month change, then DayRender once per
''' cell while rendering.
''' </summary>
Public Class WorkCalendar
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Taken from SessionUtility at the start of every Load; the license check, the admin test and
    ''' all queries go through it, so the handlers that run after Load depend on it being set there.
    ''' </summary>
    Public SmSession As SmApplic.ISmSession
    Private SingleObject As SmApplic.ISmObject
    ''' <summary>
    ''' Month currently shown. It is set from Now on the first request, from e.NewDate on a month
    ''' change, and from ViewState("curDate") on other postbacks; the queries and loops use only its
    ''' year and month.
    ''' </summary>
    Private curDate As DateTime
    Protected WithEvents btnSetDefault As System.Web.UI.WebControls.ImageButton
    Protected WithEvents btnInitCalendar As System.Web.UI.WebControls.ImageButton
    Protected WithEvents lblPageSubject As System.Web.UI.WebControls.Label
    Protected WithEvents lblPageNav As System.Web.UI.WebControls.Label

    ''' <summary>
    ''' One day of the shown month as read from off_day: tOffDay is True only when a row exists for
    ''' that date, tOff holds its yes_no value (0.5 half off, 1 full off, 0 on) and tDesc its
    ''' description. Days with no row keep the defaults False, 0 and Nothing.
    ''' </summary>
    Protected Structure DayInfo
        Public tDate As DateTime
        Public tOffDay As Boolean
        Public tOff As Single
        Public tDesc As String
    End Structure
    ''' <summary>
    ''' Indexed by day of month minus one, so day 1 sits at 0. Each MakeMonthCalendar call replaces
    ''' the whole array, and the insert-skip checks and DayRender read it.
    ''' </summary>
    Protected DayAttrib As DayInfo()
    ''' <summary>
    ''' Translated warning text for clearing the month, filled at the start of every Load.
    ''' </summary>
    Protected sConfirmMsg As String
    Protected WithEvents btnSet5Days As System.Web.UI.WebControls.ImageButton
    Private MyNlsUtility As NlsUtility
    ''' <summary>
    ''' Copy of UserAdmin for this request; DayRender builds the day editor only when it is True.
    ''' </summary>
    Private IsProjectCreator As Boolean
    Protected WithEvents PWCalendar As System.Web.UI.WebControls.Calendar
    ''' <summary>
    ''' These three are created anew inside the selected day's cell by DayRender; on the next
    ''' postback Load reads the posted values with Request.Form("lstOffDay") and
    ''' Request.Form("txtDesc") rather than through these fields.
    ''' </summary>
    Protected WithEvents lstOffDay As System.Web.UI.WebControls.DropDownList
    Protected txtDesc As System.Web.UI.WebControls.TextBox
    Protected btnSave As System.Web.UI.WebControls.Image

#Region "Web Form Designer Generated Code"

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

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
    ''' Runs before the calendar and button events on every request, so it both prepares curDate and
    ''' DayAttrib for them and saves any day edit that the editor posted.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Dim sQuery As String
        Dim dVal As String
        Dim selQuery As SmApplic.ISmSimpleQuery
        Dim sOffday As String
        Dim fval As Single
        Dim sDesc As String
        Dim dTmp As DateTime
        Dim dOffday As DateTime
        Dim Rday As Integer
        Dim RecIndex As Integer

        Try
            MyNlsUtility = New NlsUtility
            lblPageSubject.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWORKCALENDAR.PAGESUBJECT", "Project Work Calendar")
            lblPageNav.Text = "Smart Project>" & SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWORKCALENDAR.PAGESUBJECT", "Project Work Calendar")

            sConfirmMsg = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWORKCALENDAR.ALERTMSG1", "Warning!! The holiday info of this month shall be deleted. \nDelete?")

            SmSession = SessionUtility.SmSession
            '라이센스 체크
            dVal = LicenseModule.IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)
            ' Load continues only when IsItOK returns exactly this token; otherwise the thrown
            ' message, with the returned value appended, goes to the Catch at the end and is shown
            ' as an alert.
            If dVal <> "iTiSoK" Then
                Throw New Exception(SmartProjectGetTranslatedMessage(MyNlsUtility, "LBLLICENSE", "It is faild to get license.") & " : " & dVal)
            End If

            ' Only admin users see the three month-wide buttons and get the day editor; the writes
            ' further down test UserAdmin again on their own.
            If SmSession.UserMetaInfo.UserAdmin Then
                btnSetDefault.Visible = True
                btnInitCalendar.Visible = True
                btnSet5Days.Visible = True
                IsProjectCreator = True
            Else
                btnSetDefault.Visible = False
                btnInitCalendar.Visible = False
                btnSet5Days.Visible = False
                IsProjectCreator = False
            End If

            sQuery = ""

            selQuery = SmSession.ObjectStore.NewSimpleQuery
            selQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct


            '확인메세지 설정
            btnInitCalendar.Attributes.Add("onClick", "return confirm_delete()")

            ' On a postback the month comes back from ViewState. DayAttrib is loaded first so the
            ' tOffDay checks below know which days already have a row.
            If Me.IsPostBack Then
                curDate = CDate(Me.ViewState("curDate"))
                Call MakeMonthCalendar(curDate)

                ' ToShortDateString followed by CDate drops the time part. After the clear at the
                ' end of Load, SelectedDate is DateTime.MinValue, whose yyyyMM never equals
                ' curDate's, so a postback with no day being edited writes nothing here.
                dTmp = Me.PWCalendar.SelectedDate
                dOffday = CDate(dTmp.ToShortDateString)
                Rday = dOffday.Day
                sOffday = dOffday.ToString("yyyyMMdd")
                ' The editor's dropdown posts 0.5, 1 or 0; a value above 0 marks a half or full
                ' day off and 0 turns the day back into a working day.
                fval = CSng(CDbl(Request.Form("lstOffDay")))
                sDesc = Request.Form("txtDesc")

                ' Only a date inside the shown month is written, which keeps Rday between 1 and
                ' the month's length and DayAttrib(Rday - 1) in range; for example day 15 uses
                ' index 14.
                If dOffday.ToString("yyyyMM") = curDate.ToString("yyyyMM") Then
                    If fval > 0 Then
                        If SmSession.UserMetaInfo.UserAdmin = True Then
                            ' An existing row is updated and a missing one inserted, so this path
                            ' leaves at most one row per date.
                            If DayAttrib(Rday - 1).tOffDay = True Then

                                ' DayAttrib is not touched on this path; the reload after the If
                                ' blocks picks up the updated values.
                                sQuery = "update off_day set "
                                sQuery = sQuery & "yes_no = " & fval & ","
                                ' Single quotes are doubled so the description stays inside the
                                ' SQL string literal; leading and trailing spaces are trimmed.
                                sQuery = sQuery & " description = '" & Trim(sDesc).Replace("'", "''") & "'"
                                If SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeMSSQLServer Then
                                    ' Style 112 prints the stored value as yyyyMMdd, the same form
                                    ' as sOffday, so any time part on the stored value is ignored.
                                    sQuery = sQuery & " where convert(varchar(8), off_day.off_day, 112) = '" & sOffday & "'"
                                ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeOracle Then
                                    ' On Oracle the stored value is compared with midnight of the
                                    ' chosen date.
                                    sQuery = sQuery & " where off_day.off_day = to_date('" & sOffday & "','YYYYMMDD')"
                                End If

                                ' Only success commits. The four listed failures register an alert
                                ' under the key SmScript, and any other result is passed over with
                                ' no message.
                                Select Case SmSession.DatabaseConnection.ExecSQL3(sQuery)
                                    Case DatabaseOperationResultEnum.SmOperationSuccess
                                        SmSession.DatabaseConnection.TransactionCommit()
                                    Case DatabaseOperationResultEnum.DatabaseDuplicateRecordError
                                        Page.ClientScript.RegisterClientScriptBlock(Me.GetType, "SmScript", "<script language='javascript'>alert('" & SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWORKCALENDAR.ALERTMSG3", "Error occurred while saving. Failure : Duplicate Record") & "')</script>")
                                    Case DatabaseOperationResultEnum.DatabaseRecordNotFoundError
                                        Page.ClientScript.RegisterClientScriptBlock(Me.GetType, "SmScript", "<script language='javascript'>alert('" & SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWORKCALENDAR.ALERTMSG4", "Error occurred while saving. Failure : Record Not Found") & "')</script>")
                                    Case DatabaseOperationResultEnum.DatabaseInvalidReferenceError
                                        Page.ClientScript.RegisterClientScriptBlock(Me.GetType, "SmScript", "<script language='javascript'>alert('" & SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWORKCALENDAR.ALERTMSG5", "Error occurred while saving. Failure : Invalid Reference") & "')</script>")
                                    Case DatabaseOperationResultEnum.DatabaseOperationCanceled
                                        Page.ClientScript.RegisterClientScriptBlock(Me.GetType, "SmScript", "<script language='javascript'>alert('" & SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWORKCALENDAR.ALERTMSG6", "Error occurred while saving. Failure : Canceled") & "')</script>")
                                End Select
                            Else
                                ' project_object_id is always written as 0; every select and
                                ' delete on this page matches rows by date only.
                                sQuery = "insert into off_day (project_object_id, off_day, yes_no, description) values ("
                                sQuery = sQuery & "0 , "
                                If SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeMSSQLServer Then
                                    sQuery = sQuery & "convert(datetime, '" & sOffday & "', 120), "
                                ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeOracle Then
                                    sQuery = sQuery & "to_date('" & sOffday & "', 'YYYYMMDD'), "
                                End If
                                ' fval is appended as text, so half off goes in as 0.5 and full
                                ' off as 1.
                                sQuery = sQuery & fval & ", "
                                sQuery = sQuery & "'" & Trim(sDesc).Replace("'", "''") & "')"

                                Select Case SmSession.DatabaseConnection.ExecSQL3(sQuery)
                                    Case DatabaseOperationResultEnum.SmOperationSuccess
                                        SmSession.DatabaseConnection.TransactionCommit()
                                        ' The slot is filled right after the commit so the day
                                        ' already reads as set before the reload below.
                                        DayAttrib(Rday - 1).tOffDay = True
                                        DayAttrib(Rday - 1).tOff = fval
                                        DayAttrib(Rday - 1).tDesc = Trim(sDesc)
                                    Case DatabaseOperationResultEnum.DatabaseDuplicateRecordError
                                        Page.ClientScript.RegisterClientScriptBlock(Me.GetType, "SmScript", "<script language='javascript'>alert('" & SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWORKCALENDAR.ALERTMSG3", "Error occurred while saving. Failure : Duplicate Record") & "')</script>")
                                    Case DatabaseOperationResultEnum.DatabaseRecordNotFoundError
                                        Page.ClientScript.RegisterClientScriptBlock(Me.GetType, "SmScript", "<script language='javascript'>alert('" & SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWORKCALENDAR.ALERTMSG4", "Error occurred while saving. Failure : Record Not Found") & "')</script>")
                                    Case DatabaseOperationResultEnum.DatabaseInvalidReferenceError
                                        Page.ClientScript.RegisterClientScriptBlock(Me.GetType, "SmScript", "<script language='javascript'>alert('" & SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWORKCALENDAR.ALERTMSG5", "Error occurred while saving. Failure : Invalid Reference") & "')</script>")
                                    Case DatabaseOperationResultEnum.DatabaseOperationCanceled
                                        Page.ClientScript.RegisterClientScriptBlock(Me.GetType, "SmScript", "<script language='javascript'>alert('" & SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWORKCALENDAR.ALERTMSG6", "Error occurred while saving. Failure : Canceled") & "')</script>")
                                End Select
                            End If

                        End If
                    Else
                        ' A value of 0 (On) removes the date's row, but only when DayAttrib shows
                        ' one exists; with no row there is nothing to change.
                        If SmSession.UserMetaInfo.UserAdmin Then

                            If DayAttrib(Rday - 1).tOffDay = True Then

                                sQuery = "delete from off_day "
                                If SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeMSSQLServer Then
                                    sQuery = sQuery & " where convert(varchar(8), off_day.off_day, 112) = '" & sOffday & "'"
                                ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeOracle Then
                                    ' Here Oracle matches on TO_CHAR text, so a time part on the
                                    ' stored value does not stop the delete.
                                    sQuery = sQuery & " where TO_CHAR (off_day,'YYYYMMDD')  = '" & sOffday & "'"
                                End If

                                Select Case SmSession.DatabaseConnection.ExecSQL3(sQuery)
                                    Case DatabaseOperationResultEnum.SmOperationSuccess
                                        SmSession.DatabaseConnection.TransactionCommit()
                                        ' The slot goes back to the same values as a day that
                                        ' never had a row.
                                        DayAttrib(Rday - 1).tOffDay = False
                                        DayAttrib(Rday - 1).tOff = 0
                                        DayAttrib(Rday - 1).tDesc = ""
                                    Case DatabaseOperationResultEnum.DatabaseDuplicateRecordError
                                        Page.ClientScript.RegisterClientScriptBlock(Me.GetType, "SmScript", "<script language='javascript'>alert('" & SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWORKCALENDAR.ALERTMSG3", "Error occurred while saving. Failure : Duplicate Record") & "')</script>")
                                    Case DatabaseOperationResultEnum.DatabaseRecordNotFoundError
                                        Page.ClientScript.RegisterClientScriptBlock(Me.GetType, "SmScript", "<script language='javascript'>alert('" & SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWORKCALENDAR.ALERTMSG4", "Error occurred while saving. Failure : Record Not Found") & "')</script>")
                                    Case DatabaseOperationResultEnum.DatabaseInvalidReferenceError
                                        Page.ClientScript.RegisterClientScriptBlock(Me.GetType, "SmScript", "<script language='javascript'>alert('" & SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWORKCALENDAR.ALERTMSG5", "Error occurred while saving. Failure : Invalid Reference") & "')</script>")
                                    Case DatabaseOperationResultEnum.DatabaseOperationCanceled
                                        Page.ClientScript.RegisterClientScriptBlock(Me.GetType, "SmScript", "<script language='javascript'>alert('" & SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWORKCALENDAR.ALERTMSG6", "Error occurred while saving. Failure : Canceled") & "')</script>")
                                End Select
                            End If

                        End If
                    End If
                End If

                ' Reloads from the table so the render shows what the database now holds,
                ' including updates that did not touch DayAttrib. Clearing SelectedDate closes the
                ' editor, so the next postback does not repeat this write.
                Call MakeMonthCalendar(curDate)
                Me.PWCalendar.SelectedDate = Nothing
            Else
                ' First request: show the current month and keep it in ViewState for the postbacks
                ' that follow.
                curDate = Date.Now
                Me.ViewState("curDate") = curDate
                Call MakeMonthCalendar(curDate)
            End If


        Catch ex As Exception
            ' Every exception in Load, including the license failure, ends here and is shown to
            ' the user as an alert on this page.
            SmShowAlert(Me.Page, ex, False)
        End Try

    End Sub

    'DayAttrib에 배열에 해당 달의 오프날짜, OFFDAY , 설명을 기록한다.
    Private Sub MakeMonthCalendar(ByVal curDate As DateTime)

        ' Bounds are month/day/year text; month 3 of a 31-day month gives 3/1/yyyy and 3/31/yyyy.
        ' The Oracle branch reads them with the MM/DD/YYYY mask.
        Dim startday As String = curDate.Month & "/1/" & curDate.Year
        Dim lastday As String = curDate.Month & "/" & DateTime.DaysInMonth(curDate.Year, curDate.Month) & "/" & curDate.Year
        Dim sQuery As String
        Dim dVal As String
        Dim RecIndex As Integer
        Dim curQuery As SmApplic.ISmSimpleQuery
        Dim Rday As Integer
        Dim dTmp As DateTime
        Dim ndays As Integer

        sQuery = ""
        sQuery = "select off_day, yes_no, description from off_day"
        If SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeMSSQLServer Then
            sQuery = sQuery & " where off_day >= convert(datetime, '" & startday & "', 120)"
            sQuery = sQuery & " and off_day <= convert(datetime, '" & lastday & "', 120)"
        ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeOracle Then
            sQuery = sQuery & " where off_day >= to_date('" & startday & "', 'MM/DD/YYYY')"
            sQuery = sQuery & " and off_day <= to_date('" & lastday & "', 'MM/DD/YYYY')"
        End If
        ' Sorting by date puts the rows in day order.
        sQuery = sQuery & " order by off_day"

        curQuery = SmSession.ObjectStore.NewSimpleQuery
        curQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
        curQuery.SelectStatement = sQuery
        curQuery.Run()

        ndays = DateTime.DaysInMonth(curDate.Year, curDate.Month)
        ' ReDim with ndays gives indexes 0 to ndays, one more than the days in the month; only 0
        ' to ndays - 1 are filled. The new array also drops every value left from the previous
        ' call.
        ReDim DayAttrib(ndays)

        If curQuery.QueryResult.RecordCount > 0 Then
            For RecIndex = 0 To curQuery.QueryResult.RecordCount - 1
                ' The row's date chooses its slot: a row dated day 9 fills DayAttrib(8). If two
                ' rows share a date, the one read later overwrites the earlier.
                dTmp = CDate(curQuery.QueryResult.ValueAsString("OFF_DAY", RecIndex))
                Rday = dTmp.Day
                DayAttrib(Rday - 1).tDate = dTmp
                DayAttrib(Rday - 1).tOffDay = True
                ' yes_no is read as a Double and narrowed to Single, the type the colour and
                ' dropdown checks compare against.
                DayAttrib(Rday - 1).tOff = CSng(curQuery.QueryResult.ValueAsDouble("YES_NO", RecIndex))
                DayAttrib(Rday - 1).tDesc = curQuery.QueryResult.ValueAsString("DESCRIPTION", RecIndex)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Called for each cell while the calendar renders, after Load and every event handler, so it
    ''' sees the DayAttrib from the last MakeMonthCalendar call.
    ''' </summary>
    Private Sub PWCalendar_DayRender(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DayRenderEventArgs) Handles PWCalendar.DayRender
        ' Cells from the neighbouring months keep the control's default look, since their day
        ' number would point at the wrong slot.
        If e.Day.IsOtherMonth = False Then
            If Not (DayAttrib Is Nothing) Then
                If DayAttrib(e.Day.Date.Day - 1).tDate.ToString <> "" Then
                    ' Colour follows tOff: 0.5 and 1.0 each get their own background, and 0, which
                    ' covers days with no row, gets the plain one. Both 0.5 and 1.0 are exact in
                    ' Single, so these equality tests match the stored values.
                    If DayAttrib(e.Day.Date.Day - 1).tOff = 0.5 Then
                        e.Cell.BackColor = Drawing.Color.FromName("#C0C0FF")
                    ElseIf DayAttrib(e.Day.Date.Day - 1).tOff = 1.0 Then
                        e.Cell.BackColor = Drawing.Color.FromName("#FFC0C0")
                    Else
                        e.Cell.BackColor = Drawing.Color.FromName("#ECF3F9")
                    End If

                    ' The editor goes only into the selected cell and only for admins; its
                    ' controls are built afresh on every render.
                    If e.Day.IsSelected And IsProjectCreator Then
                        lstOffDay = New DropDownList
                        ' Load reads the posted choice under the name lstOffDay, and AutoPostBack
                        ' submits the form as soon as a value is picked.
                        lstOffDay.ID = "lstOffDay"
                        lstOffDay.AutoPostBack = True
                        lstOffDay.Items.Add(New ListItem(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWORKCALENDAR.HALFOFF", "half Off"), "0.5"))
                        lstOffDay.Items.Add(New ListItem(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWORKCALENDAR.FULLOFF", "full Off"), "1")) ' 쉬고..
                        lstOffDay.Items.Add(New ListItem(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWORKCALENDAR.ON", "On"), "0")) ' 일하고..
                        ' tOff.ToString gives 0, 0.5 or 1, the same as the item values, so the
                        ' day's current state is preselected; a day with no row shows On.
                        lstOffDay.SelectedValue = DayAttrib(e.Day.Date.Day - 1).tOff.ToString

                        btnSave = New System.Web.UI.WebControls.Image
                        btnSave.ImageUrl = "images/btn_save.gif"
                        btnSave.Width = Unit.Pixel(38)
                        btnSave.Height = Unit.Pixel(22)
                        btnSave.Attributes.Add("align", "absmiddle")
                        ' btnSave is a plain image with no server event; its click only submits
                        ' the form, and the save itself happens in Load on that postback.
                        btnSave.Attributes.Add("onclick", "document.forms[0].submit()")
                        btnSave.Style.Add("cursor", "hand")
                        txtDesc = New TextBox
                        txtDesc.ID = "txtDesc"
                        ' The description box accepts at most 12 typed characters.
                        txtDesc.MaxLength = 12
                        txtDesc.Width = Unit.Percentage(90)
                        txtDesc.Text = DayAttrib(e.Day.Date.Day - 1).tDesc
                        e.Cell.Controls.Add(New LiteralControl("&nbsp;"))
                        e.Cell.Controls.Add(lstOffDay)
                        e.Cell.Controls.Add(btnSave)
                        e.Cell.Controls.Add(New LiteralControl("<br><br>&nbsp;" & SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWORKCALENDAR.DESCRIPTIOM", "Description :") & "<br><center>"))
                        e.Cell.Controls.Add(txtDesc)
                        e.Cell.Controls.Add(New LiteralControl("</center>"))
                    Else
                        ' Cells outside the editor show the stored description, HTML-encoded,
                        ' under the day number; a day with no row has tDesc Nothing and adds only
                        ' the line break.
                        e.Cell.Controls.Add(New LiteralControl("<br>" & HttpUtility.HtmlEncode(DayAttrib(e.Day.Date.Day - 1).tDesc)))
                    End If
                End If
            Else
                ' When no month has been loaded into DayAttrib, a cell shows just its day number.
                e.Cell.Text = CStr(e.Day.Date.Day)
            End If
        End If
    End Sub

    '다른 달로 이동시 변수curDate를 다시설정하고 변수에 따라 달력을 다시그림
    Private Sub PWCalendar_VisibleMonthChanged(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.MonthChangedEventArgs) Handles PWCalendar.VisibleMonthChanged
        ' Runs after Load, which already loaded the old month; the new month is saved in ViewState
        ' for later postbacks and loaded here so this render shows it.
        curDate = e.NewDate
        Me.ViewState.Item("curDate") = curDate
        Try
            Call MakeMonthCalendar(curDate)
        Catch ex As Exception
            SmShowAlert(Me.Page, ex, False)
        End Try
    End Sub

    '토,일요일 설정 버튼을 클릭햇을 때 토,일요일을 찾아서 해당월 전체를 설정해준다.
    Private Sub btnSetDefault_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnSetDefault.Click

        Dim sOffday As String
        Dim sDesc As String = ""
        Dim sQuery As String
        Dim fOff As Single
        Dim Ival As Integer
        Dim RecIndex As Integer
        Dim dTmp As DateTime
        Dim ndays As Integer

        Try
            ' Walks every day of curDate's month. DayAttrib, loaded in Load for the same month,
            ' shows which days already have a row, and those days are never overwritten.
            ndays = DateTime.DaysInMonth(curDate.Year, curDate.Month)
            For RecIndex = 1 To ndays
                ' The date text is year-month-day with a two-digit day, so day 7 becomes
                ' year-month-07.
                dTmp = CDate(curDate.Year & "-" & curDate.Month & "-" & Right("0" & CStr(RecIndex), 2))

                Select Case dTmp.DayOfWeek()

                    Case DayOfWeek.Sunday
                        ' A Sunday with no row gets a full day off (1) and the translated Sunday
                        ' description.
                        If DayAttrib(RecIndex - 1).tOffDay <> True Then
                            sOffday = dTmp.ToString("yyyyMMdd")
                            sQuery = "insert into off_day (project_object_id, off_day, yes_no, description) values ("
                            sQuery = sQuery & " 0, "
                            If SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeMSSQLServer Then
                                sQuery = sQuery & "convert(datetime, '" & sOffday & "', 120), "
                            ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeOracle Then
                                sQuery = sQuery & "to_date('" & sOffday & "', 'YYYYMMDD'), "
                            End If
                            sQuery = sQuery & "1, '" & SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWORKCALENDAR.OFFDAYSUNDAY", "Sunday") & "')"
                            Ival = SmSession.DatabaseConnection.ExecSQL3(sQuery)
                            ' A failed insert is neither committed nor reported; the loop simply
                            ' goes on to the next day.
                            If Ival = DatabaseOperationResultEnum.SmOperationSuccess Then
                                SmSession.DatabaseConnection.TransactionCommit()
                            End If
                        End If

                    Case DayOfWeek.Saturday
                        ' The expression gives the Saturday's week of the month: days 1 to 7 give
                        ' 0, days 8 to 14 give 1 and days 15 to 21 give 2. For example day 6 gives
                        ' 5/7 - 0.49 = 0.22, which is 0, so full off; day 13 gives 1.22, which is
                        ' 1, so half off; day 20 gives 2.22, which is 2, so full off again.
                        If CInt(((RecIndex - 1) / 7 - 0.49)) = 0 Then
                            fOff = 1.0
                            sDesc = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWORKCALENDAR.OFFDAYSATURDAY1", "First Week Saturday") '첫째주는 1.0
                        ElseIf CInt(((RecIndex - 1) / 7 - 0.49)) = 2 Then
                            fOff = 1.0
                            sDesc = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWORKCALENDAR.OFFDAYSATURDAY3", "Third Week Saturday") '셋째주는 1.0
                        Else
                            fOff = 0.5
                            sDesc = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWORKCALENDAR.OFFDAYSATURDAY", "Saturday") '나머지는 0.5 표시
                        End If
                        ' The Saturday's kind is worked out first, but a Saturday that already has
                        ' a row is left as it is.
                        If DayAttrib(RecIndex - 1).tOffDay <> True Then
                            sOffday = dTmp.ToString("yyyyMMdd")
                            sQuery = "insert into off_day (project_object_id, off_day, yes_no, description) values ("
                            sQuery = sQuery & " 0, "
                            If SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeMSSQLServer Then
                                sQuery = sQuery & "convert(datetime, '" & sOffday & "', 120), "
                            ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeOracle Then
                                sQuery = sQuery & "to_date('" & sOffday & "', 'YYYYMMDD'), "
                            End If

                            ' fOff can only be 1.0 or 0.5 here, so the matching literal is written
                            ' directly.
                            If fOff = 1.0 Then
                                sQuery = sQuery & "1, "
                            Else
                                sQuery = sQuery & "0.5, "
                            End If

                            sQuery = sQuery & "'" & sDesc & "')"
                            Ival = SmSession.DatabaseConnection.ExecSQL3(sQuery)
                            If Ival = DatabaseOperationResultEnum.SmOperationSuccess Then
                                SmSession.DatabaseConnection.TransactionCommit()
                            End If
                        End If
                    Case Else
                End Select

            Next

            ' Reload so the render shows the rows just inserted.
            Call MakeMonthCalendar(curDate)
        Catch ex As Exception
            SmShowAlert(Me.Page, ex, False)
        End Try
    End Sub

    ''' <summary>
    ''' Removes every off_day row in curDate's month, whatever its yes_no value; the client confirm
    ''' added in Load has already run by the time this handler is reached.
    ''' </summary>
    Private Sub btnInitCalendar_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnInitCalendar.Click
        Dim sQuery As String = ""

        Try

            If SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeMSSQLServer Then
                ' Left(..., 6) of the six-character yyyyMM text leaves it unchanged; style 112
                ' puts year and month in the first six characters of the stored date.
                sQuery = "delete from off_day where left(convert(varchar, off_day, 112),6) = '" & Left(curDate.ToString("yyyyMM"), 6) & "'"
            ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeOracle Then
                sQuery = "delete from off_day where TO_CHAR (off_day,'YYYYMM') = '" & Left(curDate.ToString("yyyyMM"), 6) & "'"
            End If
            ' Only success commits and reloads DayAttrib; RecordNotFound is reported to the user
            ' as nothing to clear.
            Select Case SmSession.DatabaseConnection.ExecSQL3(sQuery)
                Case DatabaseOperationResultEnum.SmOperationSuccess
                    SmSession.DatabaseConnection.TransactionCommit()
                    Call MakeMonthCalendar(curDate)
                Case DatabaseOperationResultEnum.DatabaseDuplicateRecordError
                    Page.ClientScript.RegisterClientScriptBlock(Me.GetType, "SmScript", "<script language='javascript'>alert('" & SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWORKCALENDAR.ALERTMSG7", "Error occurred while initiating. Failure : Duplicate Record") & "')</script>")
                Case DatabaseOperationResultEnum.DatabaseRecordNotFoundError
                    Page.ClientScript.RegisterClientScriptBlock(Me.GetType, "SmScript", "<script language='javascript'>alert('" & SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWORKCALENDAR.ALERTMSG8", "There is no data to initiate.") & "')</script>")
                Case DatabaseOperationResultEnum.DatabaseInvalidReferenceError
                    Page.ClientScript.RegisterClientScriptBlock(Me.GetType, "SmScript", "<script language='javascript'>alert('" & SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWORKCALENDAR.ALERTMSG9", "Error occurred while initiating. Failure : Invalid Reference") & "')</script>")
                Case DatabaseOperationResultEnum.DatabaseOperationCanceled
                    Page.ClientScript.RegisterClientScriptBlock(Me.GetType, "SmScript", "<script language='javascript'>alert('" & SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWORKCALENDAR.ALERTMSG10", "Error occurred while initiating. Failure : Canceled") & "')</script>")
            End Select
        Catch ex As Exception
            SmShowAlert(Me.Page, ex, False)
        End Try

    End Sub

    ''' <summary>
    ''' Walks the month the same way as btnSetDefault_Click, but gives every Saturday and every
    ''' Sunday a full day off, leaving five working days a week; days that already have a row are
    ''' skipped.
    ''' </summary>
    Private Sub btnSet5Days_Click(ByVal sender As Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles btnSet5Days.Click
        Dim sOffday As String
        Dim sDesc As String = ""
        Dim sQuery As String
        Dim fOff As Single
        Dim Ival As Integer
        Dim RecIndex As Integer
        Dim dTmp As DateTime
        Dim ndays As Integer

        Try
            ndays = DateTime.DaysInMonth(curDate.Year, curDate.Month)
            For RecIndex = 1 To ndays
                dTmp = CDate(curDate.Year & "-" & curDate.Month & "-" & Right("0" & CStr(RecIndex), 2))

                If dTmp.DayOfWeek() = DayOfWeek.Sunday Then
                    If DayAttrib(RecIndex - 1).tOffDay <> True Then
                        sOffday = dTmp.ToString("yyyyMMdd")
                        sQuery = "insert into off_day (project_object_id, off_day, yes_no, description) values ("
                        sQuery = sQuery & " 0, "
                        If SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeMSSQLServer Then
                            sQuery = sQuery & "convert(datetime, '" & sOffday & "', 120), "
                        ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeOracle Then
                            sQuery = sQuery & "to_date('" & sOffday & "', 'YYYYMMDD'), "
                        End If
                        sQuery = sQuery & "1, '" & SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWORKCALENDAR.OFFDAYSUNDAY", "Sunday") & "')"
                        Ival = SmSession.DatabaseConnection.ExecSQL3(sQuery)
                        If Ival = DatabaseOperationResultEnum.SmOperationSuccess Then
                            SmSession.DatabaseConnection.TransactionCommit()
                        End If
                    End If
                ElseIf dTmp.DayOfWeek() = DayOfWeek.Saturday Then
                    ' Every Saturday gets 1.0 here, unlike btnSetDefault_Click, which gives half
                    ' days to the second, fourth and fifth Saturdays.
                    fOff = 1.0
                    sDesc = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEWORKCALENDAR.OFFDAYSATURDAY", "Saturday")
                    If DayAttrib(RecIndex - 1).tOffDay <> True Then
                        sOffday = dTmp.ToString("yyyyMMdd")
                        sQuery = "insert into off_day (project_object_id, off_day, yes_no, description) values ("
                        sQuery = sQuery & " 0, "
                        If SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeMSSQLServer Then
                            sQuery = sQuery & "convert(datetime, '" & sOffday & "', 120), "
                        ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeOracle Then
                            sQuery = sQuery & "to_date('" & sOffday & "', 'YYYYMMDD'), "
                        End If
                        ' fOff is always 1.0 on this path, so it is written as the text 1.
                        sQuery = sQuery & fOff & ", "
                        sQuery = sQuery & "'" & sDesc & "')"
                        Ival = SmSession.DatabaseConnection.ExecSQL3(sQuery)
                        ' As with the Sunday insert above, only success commits and a failure
                        ' moves straight on to the next day.
                        If Ival = DatabaseOperationResultEnum.SmOperationSuccess Then
                            SmSession.DatabaseConnection.TransactionCommit()
                        End If
                    End If
                End If
            Next

            ' Reload so the render shows the rows just inserted.
            Call MakeMonthCalendar(curDate)
        Catch ex As Exception
            SmShowAlert(Me.Page, ex, False)
        End Try
    End Sub
End Class
