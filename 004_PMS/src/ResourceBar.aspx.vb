' Builds a resource report page for one project item. It checks the license and the caller's
' rights on the object named by the cid and oid query values. From that object's plan and result
' dates it derives a month range and writes a header of years and months into LiteralHeader and
' LiteralHeader2. It then lists the users related to the item's project into LiteralBar, one row
' each with name, login, division and title. Beside those rows sits one chart cell whose image is
' requested from Images.aspx with the same month geometry and the users' object IDs. All work
' happens in Page_Load, and any failure along the way is shown as an alert.
Imports Microsoft.VisualBasic
Imports System
Imports System.Web.UI
Imports System.Web.UI.WebControls

Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Interop.SmarTeam.SmRecList
Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.Web.Specialized

''' <summary>
''' Code-behind page whose state lives in local variables of Page_Load, apart from the session and
''' translation helper kept in fields.
''' </summary>
Public Class ResourceBar
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Taken from SessionUtility at the start of each load and used for the license check, object
    ''' retrieval, metadata lookups and both queries.
    ''' </summary>
    Protected SmSession As ISmSession
    ''' <summary>
    ''' Created on each load; it supplies translated labels and messages, and each call passes an
    ''' English fallback text.
    ''' </summary>
    Private MyNlsUtility As NlsUtility
    Private NLSString As String

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        '
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        '
        InitializeComponent()
    End Sub

#End Region

    '---------------------------------------------------------------------------------
    ' Name    : Page_Load
    '
    ' Params  : None
    ' Return  : None
    '
    ' Descri  : The Page load.
    '---------------------------------------------------------------------------------
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try

            ' These three headers ask browsers and proxies not to cache the page, so each visit
            ' rebuilds the report from current data.
            Response.AddHeader("Cache-Control", "no-cache")
            Response.AddHeader("Expires", "-1")
            Response.AddHeader("Pragma", "no-cache")

            Dim Width As Integer = 0
            Dim Height As Integer = 0
            Dim cd As Short = 0
            Dim ID As Integer = 0
            Dim NextBar As String
            Dim ValueString As String
            Dim MyFileName As String = ""
            Dim YearNo As Integer
            Dim MonthNo As Integer
            Dim RowHeight As Integer
            Dim MySQL As String

            Dim MinDate As Date
            Dim MaxDate As Date
            Dim objStartDate As Date
            Dim objEndDate As Date
            Dim i As Integer
            Dim j As Integer
            Dim Sptr As Integer
            Dim ColumnWidth As Integer
            Dim ChartWidth As Integer

            Dim CurUserNo As Integer

            Dim MySimpleQuery As ISmSimpleQuery
            Dim MyUserCN As ISmSimpleQuery
            Dim MyObject As ISmObject
            Dim CurrentItem As ISmObject
            Dim PrjClassID As Integer
            Dim ProjectRelClass As Object
            Dim ProjectAuthClass As Object


            SmSession = SessionUtility.SmSession
            MyNlsUtility = New NlsUtility
            ' The license check must return one specific token string; any other result is treated
            ' as a failure, and its text is appended to the translated message in the thrown
            ' exception.
            Dim strIsLicenseOK As String = LicenseModule.IsItOK(SmSession, SmSession.UserMetaInfo.UserLogin)
            If strIsLicenseOK <> "iTiSoK" Then
                Throw (New Exception(SmartProjectGetTranslatedMessage(MyNlsUtility, "LBLLICENSE", "It is faild to get license.") & " : " & strIsLicenseOK))
            End If

            ' A missing query value arrives as Nothing and converts to 0, while a non-numeric
            ' value makes the conversion throw, which ends in the Catch alert.
            cd = CShort(Request.QueryString("cid"))

            ID = CInt(Request.QueryString("oid"))
            Width = CInt(Request.QueryString("Width"))
            Height = CInt(Request.QueryString("Height"))

            Dim NavgString As String = Request.QueryString("nb")

            ' The object must pass both the general authorization check with the value 14 and the
            ' division check; failing either throws before any output is built.
            MyObject = SmSession.ObjectStore.RetrieveObject(cd, ID)
            If Not CheckAuthorization(SmSession, MyObject, 14) Or Not CheckDevisionAuthorization(SmSession, MyObject) Then
                Throw (New Exception(SmartProjectGetTranslatedMessage(MyNlsUtility, "AUTHORIZATION.ALERTMSG", "You don't have permission. Contact system administrator.")))
            End If
            ' If either size is 0, for example because the caller omitted it, both fall back to
            ' 1024 by 768 so the column arithmetic below has a usable width.
            If (Width = 0) Or (Height = 0) Then
                Width = 1024
                Height = 768
            End If
            MyFileName = ""

            MySimpleQuery = SmSession.ObjectStore.NewSimpleQuery

            ' Selects the child rows of this object from pms_tree joined to tn_pms, with their
            ' plan and result dates, ordered by WBS code.
            MySQL = "select b.object_id OBJECT_ID, b.class_id CLASS_ID , " & _
                "CN_PLAN_START, b.CN_PLAN_END, " & _
                "b.CN_RESULT_START, b.CN_RESULT_END " & _
                "from pms_tree a, tn_pms b "
            MySQL = MySQL & " Where b.object_id = a.son_object_id And par_object_id = " & ID

            MySQL = MySQL & " order by b.cn_wbs_code "

            MySimpleQuery.SelectStatement = MySQL
            MySimpleQuery.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct
            MySimpleQuery.Run()


            ' MinDate is the earlier of plan start and result start, but an unset date that reads
            ' as 0 never wins: if the earlier one is 0 the other is used, so an unset plan start
            ' with a set result start gives the result start.
            If MyObject.Data.ValueAsDate("CN_PLAN_START") < MyObject.Data.ValueAsDate("CN_RESULT_START") Then
                If MyObject.Data.ValueAsDouble("CN_PLAN_START") = 0 Then
                    MinDate = MyObject.Data.Value("CN_RESULT_START")
                Else
                    MinDate = MyObject.Data.Value("CN_PLAN_START")
                End If
            Else
                If MyObject.Data.ValueAsDouble("CN_RESULT_START") = 0 Then
                    MinDate = MyObject.Data.Value("CN_PLAN_START")
                Else
                    MinDate = MyObject.Data.Value("CN_RESULT_START")
                End If
            End If

            ' MaxDate takes the plan end only when it is later than the result end and not zero;
            ' in every other case the result end is used.
            If MyObject.Data.ValueAsDate("CN_PLAN_END") > MyObject.Data.ValueAsDate("CN_RESULT_END") Then
                If MyObject.Data.ValueAsDouble("CN_PLAN_END") = 0 Then
                    MaxDate = MyObject.Data.Value("CN_RESULT_END")
                Else
                    MaxDate = MyObject.Data.Value("CN_PLAN_END")
                End If

            Else
                If MyObject.Data.ValueAsDouble("CN_RESULT_END") = 0 Then
                    MaxDate = MyObject.Data.Value("CN_RESULT_END")
                Else
                    MaxDate = MyObject.Data.Value("CN_RESULT_END")
                End If
            End If

            ' Pixel height of each user row in the table and of each row in the chart image.
            RowHeight = 20

            ' DateDiff counts calendar boundaries crossed, not elapsed time: mid-November to early
            ' February of the next year gives YearNo 1 and MonthNo 3, so the chart has MonthNo + 1
            ' = 4 month columns.
            YearNo = DateDiff("yyyy", MinDate, MaxDate)

            MonthNo = DateDiff("m", MinDate, MaxDate)


            ' objStartDate is moved back to the first day of MinDate's month; the headers take the
            ' first year and first month number from it.
            objStartDate = DateAdd("d", -Day(MinDate) + 1, MinDate)
            objEndDate = DateAdd("d", -Day(MaxDate) + 1, MaxDate)

            objEndDate = DateAdd("m", 1, objEndDate)


            ' After subtracting 400 pixels, the rest of the page width is shared among the month
            ' columns, never less than 30 each; with Width 1024 and MonthNo 3 this gives (1024 -
            ' 400) / 4 = 156.
            ColumnWidth = CInt((Width - 400) / (MonthNo + 1))
            If ColumnWidth < 30 Then
                ColumnWidth = 30
            End If

            ' Each month column counts one pixel more than ColumnWidth, the same ColumnWidth + 1
            ' passed to the image; in the example above ChartWidth is 157 * 4 = 628.
            ChartWidth = (ColumnWidth + 1) * (MonthNo + 1)


            lblPageSubject.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "LBLRESOURCECHART", "Project Resource Report")
            ' The nb value is decoded and then encoded, so text that arrives already HTML-encoded
            ' is not encoded twice; the page title follows after a '>' separator.
            lblPageNav.Text = Server.HtmlEncode(Server.HtmlDecode(NavgString)) & "&gt;" & lblPageSubject.Text

            ' Titel Header
            NextBar = Nothing

            ' The four label cells span both header rows, so the year cells take the rest of the
            ' first row and the month numbers go into the second.
            NextBar = NextBar & "<td width='25%' rowspan='2'   >" & SmartProjectGetTranslatedMessage(MyNlsUtility, "LBLUSERNAME", "User Name") & _
                    "</td><td width='25%' rowspan='2' >" & SmartProjectGetTranslatedMessage(MyNlsUtility, "LBLUSERID", "User ID") & _
                    "</td><td width='25%' rowspan='2' >" & SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEUSERS.LBLDIVISION", "Division") & _
                    "</td><td width='25%' rowspan='2' >" & SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGESETPARTICIPANTS.LBLTABLEHEAD3", "Title") & _
                    "</td>"

            ' Year spans must add up to MonthNo + 1. The first year gets the months left in it, 13
            ' minus the start month (November gives 2), or all MonthNo + 1 months when the range
            ' ends in that year. Middle years get 12 and the last year gets what remains, so
            ' November to February gives a first span of 2 and a last span of 4 - 12 * 0 - 2 = 2.
            For i = 0 To YearNo
                If i = 0 Then
                    If (13 - Month(objStartDate)) > MonthNo Then
                        Sptr = MonthNo
                        NextBar = NextBar & "<td colspan='" & Sptr + 1 & "' >" & Year(objStartDate) & "</td>"
                    Else
                        Sptr = 13 - Month(objStartDate)
                        NextBar = NextBar & "<td colspan='" & Sptr & " '>" & Year(objStartDate) & "</td>"
                    End If
                ElseIf i = YearNo Then
                    NextBar = NextBar & "<td colspan='" & (MonthNo + 1 - 12 * (YearNo - 1) - Sptr) & "' >" & Year(MaxDate) & "</td>"
                Else

                    NextBar = NextBar & "<td colspan='12' >" & i + Year(objStartDate) & "</td>"
                End If
            Next

            ' The Sum column is 60 pixels wide and spans both header rows; the chart image width
            ' below adds the same 60 to ChartWidth.
            NextBar = NextBar & "<td width='60' rowspan='2' >Sum</td>"
            Me.LiteralHeader.Text = NextBar
            NextBar = Nothing
            ' Sptr is reused as the current month number, starting at the start month and wrapping
            ' from 12 back to 1, with one cell per month column.
            Sptr = Month(objStartDate)
            For j = 0 To MonthNo
                NextBar = NextBar & "<td width='" & ColumnWidth & "' nowrap >" & Sptr & "</td>"
                If Sptr = 12 Then
                    Sptr = 1
                Else
                    Sptr = Sptr + 1
                End If

            Next
            Me.LiteralHeader2.Text = NextBar


            NextBar = Nothing
            MyUserCN = SmSession.ObjectStore.NewSimpleQuery
            MyUserCN.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct


            ' PrjClassID holds the class ID of the Users class and is matched against the user
            ' side of the relation in the query below.
            PrjClassID = SmSession.MetaInfo.SmClassByName("Users").ClassId

            ' The report lists users of the project referenced by this object rather than of the
            ' object itself, so that project object is fetched first.
            CurrentItem = MyObject.GetReferencedObject("CN_PROJECT_ID")
            CurrentItem.Retrieve()


                ' The inner query reads the user-project relation table in both directions, since
                ' a link may store the user on either side. The Union gathers the user object IDs
                ' and drops duplicates, and the outer join to USERS adds their details, ordered by
                ' skill category.
                MySQL = " SELECT B.OBJECT_ID, A.FIRST_NAME, A.LAST_NAME, A.LOGIN, A.USER_DIVISION, A.USER_TITLE, A.CN_SKILL_CATEGORY1"
                MySQL = MySQL & " FROM    USERS A,"
                MySQL = MySQL & "     (select object_id1 as object_id "
                MySQL = MySQL & "     from " & SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "USR_PRJ_REL")).TableName
                MySQL = MySQL & "     where class_id2 = " & SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "PRJ_LEAF_CLASS")).ClassId & " and  object_id2 = " & CurrentItem.ObjectId & " and class_id1 = " & PrjClassID
                MySQL = MySQL & "     Union  "
                MySQL = MySQL & "     select object_id2 as object_id "
                MySQL = MySQL & "     from " & SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "USR_PRJ_REL")).TableName
                MySQL = MySQL & "     where class_id1 = " & SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "PRJ_LEAF_CLASS")).ClassId & " and object_id1 = " & CurrentItem.ObjectId & " and class_id2 = " & PrjClassID

            ProjectAuthClass = SmSession.MetaInfo.SmClassByName(PMSModule.GetRealName(SmSession, "PRJ_LEAF_CLASS")).TableName
            ProjectRelClass = SmSession.MetaInfo.SmClassByName("Projects").TableName
            MySQL = MySQL & " ) B"
            MySQL = MySQL & " WHERE A.OBJECT_ID = B.OBJECT_ID"
            MySQL = MySQL & " ORDER BY A.CN_SKILL_CATEGORY1"

            MyUserCN.SelectStatement = MySQL
            MyUserCN.Run()
            ' With no related users NextBar stays Nothing, so LiteralBar gets no rows and no
            ' chart, and only the headers appear.
            If MyUserCN.QueryResult.RecordCount > 0 Then
                ' The first user's four cells are written before the chart cell so they share one
                ' row with it; the remaining users follow in rows of their own.
                CurUserNo = 0
                ValueString = MyUserCN.QueryResult.ValueAsString("LAST_NAME", CurUserNo) & "," & MyUserCN.QueryResult.ValueAsString("FIRST_NAME", CurUserNo)

                If ValueString Is Nothing Then
                    NextBar = NextBar & "<td Height='" & RowHeight & "'></td>"
                Else
                    ' A value longer than 13 characters is cut to its first 9 and given '..', 11
                    ' characters in all, so a 15-character name shows as 9 letters plus '..';
                    ' shorter values appear in full, and all text is HTML-encoded.
                    If ValueString.Length > 13 Then
                        NextBar = NextBar & vbTab & "<td Height='" & RowHeight & "'><DIV style='OVERFLOW: auto; WIDTH: 100%; HEIGHT: 100%' ms_positioning='FlowLayout'>" & Server.HtmlEncode(ValueString.Remove(9, ValueString.Length - 9).Insert(9, "..")) & "</DIV></td>"
                    Else
                        NextBar = NextBar & vbTab & "<td Height='" & RowHeight & "'><DIV style='OVERFLOW: auto; WIDTH: 100%; HEIGHT: 100%' ms_positioning='FlowLayout'>" & Server.HtmlEncode(MyUserCN.QueryResult.ValueAsString("LAST_NAME", CurUserNo) & "," & MyUserCN.QueryResult.ValueAsString("FIRST_NAME", CurUserNo)) & "</DIV></td>"
                    End If

                End If


                ValueString = MyUserCN.QueryResult.ValueAsString("LOGIN", CurUserNo)
                If ValueString Is Nothing Then
                    NextBar = NextBar & "<td></td>"
                Else
                    If ValueString.Length > 13 Then
                        NextBar = NextBar & vbTab & "<td ><DIV style='OVERFLOW: auto; WIDTH: 100%; HEIGHT: 100%' ms_positioning='FlowLayout'>" & Server.HtmlEncode(ValueString.Remove(9, ValueString.Length - 9).Insert(9, "..")) & "</DIV></td>"
                    Else
                        NextBar = NextBar & vbTab & "<td ><DIV style='OVERFLOW: auto; WIDTH: 100%; HEIGHT: 100%' ms_positioning='FlowLayout'>" & Server.HtmlEncode(MyUserCN.QueryResult.ValueAsString("LOGIN", CurUserNo)) & "</DIV></td>"
                    End If
                End If


                ValueString = MyUserCN.QueryResult.ValueAsString("USER_DIVISION", CurUserNo)
                If ValueString Is Nothing Then
                    NextBar = NextBar & "<td></td>"
                Else
                    If ValueString.Length > 13 Then
                        NextBar = NextBar & vbTab & "<td ><DIV style='OVERFLOW: auto; WIDTH: 100%; HEIGHT: 100%' ms_positioning='FlowLayout'>" & Server.HtmlEncode(ValueString.Remove(9, ValueString.Length - 9).Insert(9, "..")) & "</DIV></td>"
                    Else
                        NextBar = NextBar & vbTab & "<td ><DIV style='OVERFLOW: auto; WIDTH: 100%; HEIGHT: 100%' ms_positioning='FlowLayout'>" & Server.HtmlEncode(MyUserCN.QueryResult.ValueAsString("USER_DIVISION", CurUserNo)) & "</DIV></td>"
                    End If
                End If

                ValueString = MyUserCN.QueryResult.ValueAsString("USER_TITLE", CurUserNo)
                If ValueString Is Nothing Then
                    NextBar = NextBar & "<td></td>"
                Else
                    If ValueString.Length > 13 Then
                        NextBar = NextBar & vbTab & "<td ><DIV style='OVERFLOW: auto; WIDTH: 100%; HEIGHT: 100%' ms_positioning='FlowLayout'>" & Server.HtmlEncode(ValueString.Remove(9, ValueString.Length - 9).Insert(9, "..")) & "</DIV></td>"
                    Else
                        NextBar = NextBar & vbTab & "<td ><DIV style='OVERFLOW: auto; WIDTH: 100%; HEIGHT: 100%' ms_positioning='FlowLayout'>" & Server.HtmlEncode(MyUserCN.QueryResult.ValueAsString("USER_TITLE", CurUserNo)) & "</DIV></td>"
                    End If
                End If

                ' The chart cell spans every user row plus 2, and MonthNo + 2 columns, which
                ' covers the months plus the Sum column.
                NextBar = NextBar & vbTab & "<td width='440' rowspan = '" & MyUserCN.QueryResult.RecordCount + 2 & "' colspan='" & MonthNo + 2 & "'>"

                ' The image URL carries the geometry used for the table: width ChartWidth + 60 for
                ' the Sum column, height one RowHeight per user plus one, and ColumnWidth + 1 per
                ' month, so the drawn bars line up with the header cells.
                NextBar = NextBar & vbTab & vbTab & "<img src='/WebEditor/PMS/Images.aspx?Type=RSRC&cid=" & cd & "&oid=" & ID & "&Width=" & ChartWidth + 60 & "&Height=" & RowHeight * (1 + MyUserCN.QueryResult.RecordCount)
                NextBar = NextBar & "&RowHeight=" & RowHeight & "&ColumnWidth=" & ColumnWidth + 1 & "&UserNo=" & MyUserCN.QueryResult.RecordCount


                ' Each user's object ID is passed as UserID0, UserID1 and so on, in the same
                ' skill-category order as the rows, alongside UserNo, the count of these
                ' parameters.
                For i = 0 To MyUserCN.QueryResult.RecordCount - 1
                    NextBar = NextBar & "&UserID" & i & "=" & MyUserCN.QueryResult.ValueAsString("OBJECT_ID", i)
                Next
                ' A random number from 0 to 9999 makes the image URL differ from one load to the
                ' next, so a cached image is less likely to be reused.
                Dim rnd As New Random
                NextBar = NextBar & "&rd=" & rnd.Next(10000) & "'></tr>"

                ' Starts at 1 because row 0 was written beside the chart cell; with a single user
                ' this loop does not run.
                For i = 1 To MyUserCN.QueryResult.RecordCount - 1
                    NextBar = NextBar & "<tr>"


                    ' Same 13-character truncation as the first row, and only the name cell
                    ' carries RowHeight.
                    ValueString = MyUserCN.QueryResult.ValueAsString("LAST_NAME", i) & "," & MyUserCN.QueryResult.ValueAsString("FIRST_NAME", i)
                    If ValueString Is Nothing Then
                        NextBar = NextBar & "<td></td>"
                    Else
                        If ValueString.Length > 13 Then
                            NextBar = NextBar & vbTab & "<td Height='" & RowHeight & "'><DIV style='OVERFLOW: auto; WIDTH: 100%; HEIGHT: 100%' ms_positioning='FlowLayout'>" & Server.HtmlEncode(ValueString.Remove(9, ValueString.Length - 9).Insert(9, "..")) & "</DIV></td>"
                        Else
                            NextBar = NextBar & vbTab & "<td Height='" & RowHeight & "'><DIV style='OVERFLOW: auto; WIDTH: 100%; HEIGHT: 100%' ms_positioning='FlowLayout'>" & Server.HtmlEncode(ValueString) & "</DIV></td>"
                        End If

                    End If

                    ValueString = MyUserCN.QueryResult.ValueAsString("LOGIN", i)
                    If ValueString Is Nothing Then
                        NextBar = NextBar & "<td></td>"
                    Else
                        If ValueString.Length > 13 Then
                            NextBar = NextBar & vbTab & "<td ><DIV style='OVERFLOW: auto; WIDTH: 100%; HEIGHT: 100%' ms_positioning='FlowLayout'>" & Server.HtmlEncode(ValueString.Remove(9, ValueString.Length - 9).Insert(9, "..")) & "</DIV></td>"
                        Else
                            NextBar = NextBar & vbTab & "<td ><DIV style='OVERFLOW: auto; WIDTH: 100%; HEIGHT: 100%' ms_positioning='FlowLayout'>" & Server.HtmlEncode(MyUserCN.QueryResult.ValueAsString("LOGIN", i)) & "</DIV></td>"
                        End If
                    End If


                    ValueString = MyUserCN.QueryResult.ValueAsString("USER_DIVISION", i)
                    If ValueString Is Nothing Then
                        NextBar = NextBar & "<td></td>"
                    Else


                        If ValueString.Length > 13 Then
                            NextBar = NextBar & vbTab & "<td ><DIV style='OVERFLOW: auto; WIDTH: 100%; HEIGHT: 100%' ms_positioning='FlowLayout'>" & Server.HtmlEncode(ValueString.Remove(9, ValueString.Length - 9).Insert(9, "..")) & "</DIV></td>"
                        Else
                            NextBar = NextBar & vbTab & "<td ><DIV style='OVERFLOW: auto; WIDTH: 100%; HEIGHT: 100%' ms_positioning='FlowLayout'>" & Server.HtmlEncode(MyUserCN.QueryResult.ValueAsString("USER_DIVISION", i)) & "</DIV></td>"

                        End If
                    End If

                    ValueString = MyUserCN.QueryResult.ValueAsString("USER_TITLE", i)
                    If ValueString Is Nothing Then
                        NextBar = NextBar & "<td></td>"
                    Else


                        If ValueString.Length > 13 Then
                            NextBar = NextBar & vbTab & "<td ><DIV style='OVERFLOW: auto; WIDTH: 100%; HEIGHT: 100%' ms_positioning='FlowLayout'>" & Server.HtmlEncode(ValueString.Remove(9, ValueString.Length - 9).Insert(9, "..")) & "</DIV></td>"
                        Else
                            NextBar = NextBar & vbTab & "<td ><DIV style='OVERFLOW: auto; WIDTH: 100%; HEIGHT: 100%' ms_positioning='FlowLayout'>" & Server.HtmlEncode(MyUserCN.QueryResult.ValueAsString("USER_TITLE", i)) & "</DIV></td>"
                        End If
                    End If

                    NextBar = NextBar & "</tr>"
                Next
            End If

            Me.LiteralBar.Text = NextBar
        Catch ex As Exception
            ' Any exception, whether from the license or authorization checks, a bad query value
            ' or a failed query, is shown as an alert, and literals already filled keep their
            ' text.
            SmShowAlert(Me.Page, ex, False)
        End Try
    End Sub

End Class
