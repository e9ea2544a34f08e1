Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports System.Drawing
Imports SmarTeam.Std.Foundation.SessionUtility
Imports SmarTeam.Std.Web.Specialized.GridUtility

''' <summary>
''' Shows one user's portal page, chosen by the query string: uid picks the user (the logged-in user
''' when empty), key picks the section and vo picks a task filter. Page_Load resolves the user and
''' maps the key to the SelectedMenu number. It then draws either a profile table through
''' ShowUserInfo or a tab strip and an editable task grid through ShowTasks; ShowTasks reads
''' SelectedMenu to decide whether the query is limited to one project. A postback through lbnSubmit
''' writes one task's progress and actual dates to the task table and then redraws the grid, because
''' Page_Load draws only on the first request.
''' </summary>
Public Class UserPortalInfo
	Inherits System.Web.UI.Page

    ''' <summary>
    ''' Assigned from SessionUtility at the start of Page_Load. Every query, metadata lookup and
    ''' update in this page goes through it, so no drawing or saving may run before that assignment.
    ''' </summary>
    Protected SmSession As ISmSession
    ''' <summary>
    ''' The user whose profile or tasks are shown. Page_Load throws when it can't be resolved, so
    ''' ShowUserInfo reads its Data without a null check.
    ''' </summary>
    Protected SelectedUser As ISmObject
    ''' <summary>
    ''' Set by ShowTasks only when SelectedMenu is not 9. Its ObjectId then limits both the inner
    ''' revision subquery and the outer task filter to one project.
    ''' </summary>
    Dim ProjectObject As ISmObject

    ''' <summary>
    ''' Numeric code for the chosen section: 1 USER, 2 PROJECTS, 3 RPROJECTS, 4 a key starting with
    ''' S or T, 5 a key starting with R or P, 6 SENDMSG, 7 SMARTBOX, 8 EMAIL and 9 ALLTASKS.
    ''' ShowTasks reads it, so it must be set before ShowTasks is called.
    ''' </summary>
    Protected SelectedMenu As Integer

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    ''' <summary>
    ''' Postback trigger handled by lbnSubmit_Click, which saves one task row from posted form
    ''' fields and redraws the grid.
    ''' </summary>
    Protected WithEvents lbnSubmit As System.Web.UI.WebControls.LinkButton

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
    ''' Passed as the first argument of every SmartProjectGetTranslatedMessage call, together with a
    ''' message key and an English fallback text.
    ''' </summary>
    Dim MyNlsUtility As NlsUtility
    ''' <summary>
    ''' Translated alert texts, loaded before the section key is handled, so they are filled even
    ''' when drawing fails later.
    ''' </summary>
    Protected sAlertMsg1, sAlertMsg2 As String
    ''' <summary>
    ''' Main output table: the task grid from ShowTasks or, for key USER, the label and value
    ''' profile table from ShowUserInfo.
    ''' </summary>
    Protected WithEvents tblList As System.Web.UI.WebControls.Table
	''' <summary>
	''' Section key from the query string: "ALLTASKS" when absent or empty, a fixed word such as
	''' "USER", or one prefix letter (S, T, R, P) followed by an object id, e.g. "S45".
	''' </summary>
	Protected itemKey As String
	''' <summary>
	''' Id of the user being shown. It is built into every tab link and compared with cn_reluser_id
	''' in the task query.
	''' </summary>
	Protected UserId As Integer
    ''' <summary>
    ''' One-row tab strip that ShowTasks rebuilds above the grid.
    ''' </summary>
    Protected WithEvents tblOption As System.Web.UI.WebControls.Table
	''' <summary>
	''' Task filter from the vo parameter: empty for not completed tasks, "a" for all, "b" for today
	''' and "c" for this week. ShowTasks turns it into SQL conditions and tab highlighting.
	''' </summary>
	Protected ViewOption As String

	''' <summary>
	''' Runs on every request, but draws only on the first one. Resolving the user and reading key
	''' and vo happen on postbacks too, because lbnSubmit_Click relies on SmSession being set.
	''' </summary>
	Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
		' These three headers ask browsers and proxies not to reuse a cached copy, so the grid is
		' fetched again after a save instead of showing old values.
		Response.AddHeader("Cache-Control", "no-cache")
		Response.AddHeader("Expires", "-1")
		Response.AddHeader("Pragma", "no-cache")

        Try
            SmSession = SessionUtility.SmSession

            sAlertMsg1 = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEUSERPORTALINFO.LBLALERTMSG1", "assignable progress ratio is not available.")
            sAlertMsg2 = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEUSERPORTALINFO.LBLALERTMSG2", "Actual End Date is earlier than Actual Start Date. Please, Correct this.")
            SmSession = SessionUtility.SmSession

            Dim iuid As Integer
            ' A missing uid returns Nothing, and VB string comparison treats Nothing as equal to
            ' "". So both an absent and an empty uid fall into the first case and show the
            ' logged-in user.
            Select Case Request.QueryString("uid")
                Case ""
                    iuid = SmSession.UserMetaInfo.UserId
                    UserId = SmSession.UserMetaInfo.UserId
                    SelectedUser = SmSession.UserMetaInfo.User
                Case Else
                    ' Implicit string-to-Integer conversion. A non-numeric uid throws here and
                    ' ends in the alert from the Catch block.
                    UserId = Request.QueryString("uid")
                    ' Looks the user up by id in the Users class. The result may be Nothing, which
                    ' the next check turns into an error.
                    SelectedUser = SmSession.UserMetaInfo.GetUserObject(SmSession.MetaInfo.SmClassByName("Users").ClassId, CInt(Request.QueryString("uid")))
            End Select

            If SelectedUser Is Nothing Then
                Throw New Exception(SmartProjectGetTranslatedMessage(MyNlsUtility, "COMMON.MSG1", "Can't retrieve object."))
            End If

            itemKey = Request.QueryString("key")
            ' The same Nothing-equals-"" rule applies, so an absent or empty key both become
            ' ALLTASKS.
            If itemKey = "" Then
                itemKey = "ALLTASKS"
            End If
            ViewOption = Request.QueryString("vo")

            ' Tables are drawn only on the first request. On postbacks lbnSubmit_Click redraws the
            ' grid after saving, and drawing here as well would add a second copy of the rows.
            If Not IsPostBack Then
                If itemKey Is Nothing Then
                    itemKey = ViewState("itemKey")
                End If
                Select Case itemKey
                    Case "ALLTASKS"
                        ' Menu 9 tells ShowTasks to list tasks from all projects and to skip the
                        ' project lookup.
                        SelectedMenu = 9
                        Call ShowTasks(itemKey, ViewOption)
                    Case "USER"
                        SelectedMenu = 1
                        Call ShowUserInfo()
                    ' Sections 2, 3, 6, 7 and 8 only set SelectedMenu. Nothing is added to
                    ' tblOption or tblList for them here.
                    Case "PROJECTS"
                        SelectedMenu = 2
                    Case "RPROJECTS"
                        SelectedMenu = 3
                    Case "SENDMSG"
                        SelectedMenu = 6
                    Case "SMARTBOX"
                        SelectedMenu = 7
                    Case "EMAIL"
                        SelectedMenu = 8
                    Case Else
                        ' Prefixed keys carry an object id after the first letter. "S45" gives
                        ' menu 4, and ShowTasks then resolves project 45. A key matching no
                        ' branch, such as "X1", leaves SelectedMenu at 0 and draws nothing.
                        If Left(itemKey, 1) = "S" Or Left(itemKey, 1) = "T" Then
                            SelectedMenu = 4
                            Call ShowTasks(itemKey, ViewOption)
                        End If
                        If Left(itemKey, 1) = "R" Or Left(itemKey, 1) = "P" Then
                            Dim ClassId As Integer
                            ' Only the P prefix resolves a class id from PRJ_LEAF_CLASS. For R,
                            ' ClassId keeps its default 0 when it is passed on.
                            If Left(itemKey, 1) = "P" Then
                                ClassId = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PRJ_LEAF_CLASS")).ClassId
                            End If
                            ' Mid(itemKey, 2) drops the prefix letter, so "P45" passes "45", which
                            ' is converted to Long. A non-numeric rest throws into the Catch
                            ' block.
                            Call ShowProjectInfo(ClassId, Mid(itemKey, 2))
                            SelectedMenu = 5
                        End If
                End Select
            Else
                ' On postback the current key is kept in ViewState.
                ViewState("itemKey") = itemKey
            End If
        Catch ex As Exception
            ' Any failure while resolving or drawing is shown as an alert instead of an error
            ' page. Cells added before the failure stay in the tables.
            SmShowAlert(Page, ex, False)
        End Try

    End Sub

    Private Sub ShowProjectInfo(ByVal ClassId As Integer, ByVal ObjectId As Long)
    End Sub

    ''' <summary>
    ''' Escapes the key for a query string placed inside a single-quoted href. Any apostrophe left
    ''' by UrlEncode becomes %27 so it cannot end the attribute early. Nothing gives "", so the link
    ''' carries "key=", which Page_Load reads back as ALLTASKS.
    ''' </summary>
    Private Function EncodedItemKey() As String
        If itemKey Is Nothing Then
            Return ""
        End If
        Return System.Web.HttpUtility.UrlEncode(itemKey).Replace("'", "%27")
    End Function

    ''' <summary>
    ''' Maps DayOfWeek (Sunday 0 to Saturday 6) to a Monday-first number from 1 to 7, so Monday
    ''' gives 1 and Sunday gives 7. The this-week filter in ShowTasks builds on this.
    ''' </summary>
    Private Function GetCurrentDayNumber(ByVal [date] As DateTime) As Integer

        Dim currentDay As Integer = [date].DayOfWeek

        Return (If(currentDay = 0, 7, currentDay))
    End Function

    ''' <summary>
    ''' ISO 8601 week number: weeks start on Monday, and week 1 is the week containing 4 January.
    ''' The result counts whole weeks from the Monday of the week-one that the date belongs to, plus
    ''' one.
    ''' </summary>
    Public Shared Function GetWeekNumber(ByVal dt As DateTime) As Integer
        Dim year As Integer
        Dim week1 As DateTime
        Dim ts As TimeSpan

        year = dt.Year
        week1 = New DateTime
        ' From 29 December on, a date may already lie in week 1 of the next year, so that year's
        ' week-one Monday is tried first, with a fallback to this year's. Earlier in the year, a
        ' date before this year's week-one Monday belongs to the last week of the previous year.
        If dt >= New DateTime(year, 12, 29) Then
            week1 = GetWeekOneDate(year + 1)
            If dt < week1 Then
                week1 = GetWeekOneDate(year)
            End If
        Else
            week1 = GetWeekOneDate(year)
            If dt < week1 Then
                week1 = GetWeekOneDate(year - 1)
            End If
        End If
        ts = dt - week1

        ' Integer division of whole days: days 0 to 6 after the Monday are week 1, and days 7 to
        ' 13 are week 2. For example, 10 days gives 10 \ 7 + 1 = 2.
        Return (ts.Days \ 7) + 1

    End Function

    ''' <summary>
    ''' Returns the Monday of the week containing 4 January. That day's DayOfWeek is made
    ''' Monday-first (Sunday 0 becomes 7), and day minus 1 days are subtracted. If 4 January is a
    ''' Thursday (4), the result is 3 days earlier; if it is a Sunday (7), 6 days earlier; if it is
    ''' a Monday, the day itself.
    ''' </summary>
    Public Shared Function GetWeekOneDate(ByVal year As Integer) As DateTime
        Dim jan4 As New DateTime(year, 1, 4)
        Dim day As Integer = jan4.DayOfWeek
        If day = 0 Then day = 7

        Return jan4.AddDays(-day + 1)
    End Function

	''' <summary>
	''' Draws the tab strip into tblOption and a header row plus one row per task assignment into
	''' tblList, then registers a script with the row count. ObjectId is the section key (e.g. "S45"
	''' or "ALLTASKS") and ViewOpt is the vo filter. SmSession, UserId and SelectedMenu must be set
	''' before the call.
	''' </summary>
	Private Sub ShowTasks(ByVal ObjectId As String, Optional ByVal ViewOpt As String = "")
		Dim j, ClassId As Integer
		Dim c As System.Web.UI.WebControls.TableCell
		Dim oRow As System.Web.UI.WebControls.TableRow
        Dim sql As String = ""

        ' Tab strip layout: an 8px spacer, then four tabs, each a 5px left edge, a link cell and a
        ' 5px right edge, then a 100% spacer that pushes the tabs to the left. The tabs are today
        ' (b), this week (c), not completed (no vo) and all (a). The three cells of the tab
        ' matching ViewOpt get the On classes.
        oRow = New System.Web.UI.WebControls.TableRow
        oRow.Height = Unit.Pixel(20)

        'blank space
        c = New System.Web.UI.WebControls.TableCell
        c.Wrap = False
        c.Width = Unit.Pixel(8)
        oRow.Cells.Add(c)

        c = New System.Web.UI.WebControls.TableCell
        c.Wrap = False
        c.Width = Unit.Pixel(5)
        If ViewOpt = "b" Then
            c.Attributes.Add("class", "tabLeftOn")
        Else
            c.Attributes.Add("class", "tabOff")
        End If
        oRow.Cells.Add(c)

        c = New System.Web.UI.WebControls.TableCell
        If ViewOpt = "b" Then
            ' Each tab link reloads this page with the same uid and key and its own vo, so
            ' switching filters keeps the user and section.
            c.Controls.Add(New LiteralControl("&nbsp;&nbsp;&nbsp;<a href='UserPortalInfo.aspx?uid=" & UserId & "&key=" & EncodedItemKey() & "&vo=b' class='mnuon'>" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERPORTALINFO.LBLTABLEOPTIONHEAD3", "View Today's tasks") & "</a>&nbsp;&nbsp;&nbsp;"))
            c.Wrap = False
            c.Attributes.Add("class", "mnuon")
        Else
            c.Controls.Add(New LiteralControl("&nbsp;&nbsp;&nbsp;<a href='UserPortalInfo.aspx?uid=" & UserId & "&key=" & EncodedItemKey() & "&vo=b' class='mnuoff'>" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERPORTALINFO.LBLTABLEOPTIONHEAD3", "View Today's tasks") & "</a>&nbsp;&nbsp;&nbsp;"))
            c.Wrap = False
            c.Attributes.Add("class", "mnuoff")
        End If
        oRow.Cells.Add(c)

        c = New System.Web.UI.WebControls.TableCell
        c.Wrap = False
        c.Width = Unit.Pixel(5)
        If ViewOpt = "b" Then
            c.Attributes.Add("class", "tabRightOn")
        Else
            c.Attributes.Add("class", "tabOff")
        End If
        oRow.Cells.Add(c)

        c = New System.Web.UI.WebControls.TableCell
        c.Wrap = False
        c.Width = Unit.Pixel(5)
        If ViewOpt = "c" Then
            c.Attributes.Add("class", "tabLeftOn")
        Else
            c.Attributes.Add("class", "tabOff")
        End If
        oRow.Cells.Add(c)

        c = New System.Web.UI.WebControls.TableCell
        If ViewOpt = "c" Then
            c.Controls.Add(New LiteralControl("&nbsp;&nbsp;&nbsp;<a href='UserPortalInfo.aspx?uid=" & UserId & "&key=" & EncodedItemKey() & "&vo=c' class='mnuon'>" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERPORTALINFO.LBLTABLEOPTIONHEAD4", "View This week's tasks") & "</a>&nbsp;&nbsp;&nbsp;"))
            c.Wrap = False
            c.Attributes.Add("class", "mnuon")
        Else
            c.Controls.Add(New LiteralControl("&nbsp;&nbsp;&nbsp;<a href='UserPortalInfo.aspx?uid=" & UserId & "&key=" & EncodedItemKey() & "&vo=c' class='mnuoff'>" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERPORTALINFO.LBLTABLEOPTIONHEAD4", "View This week's tasks") & "</a>&nbsp;&nbsp;&nbsp;"))
            c.Wrap = False
            c.Attributes.Add("class", "mnuoff")
        End If
        oRow.Cells.Add(c)

        c = New System.Web.UI.WebControls.TableCell
        c.Wrap = False
        c.Width = Unit.Pixel(5)
        If ViewOpt = "c" Then
            c.Attributes.Add("class", "tabRightOn")
        Else
            c.Attributes.Add("class", "tabOff")
        End If
        oRow.Cells.Add(c)


        c = New System.Web.UI.WebControls.TableCell
        c.Wrap = False
        c.Width = Unit.Pixel(5)
        If ViewOpt = "" Then
            c.Attributes.Add("class", "tabLeftOn")
        Else
            c.Attributes.Add("class", "tabOff")
        End If
        oRow.Cells.Add(c)

        c = New System.Web.UI.WebControls.TableCell
        If ViewOpt = "" Then
            ' This link leaves out vo, so Page_Load reads ViewOption as empty, which is the
            ' not-completed filter and also the default.
            c.Controls.Add(New LiteralControl("&nbsp;&nbsp;&nbsp;<a href='UserPortalInfo.aspx?uid=" & UserId & "&key=" & EncodedItemKey() & "' class='mnuon'>" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERPORTALINFO.LBLTABLEOPTIONHEAD2", "View not completed tasks") & "</a>&nbsp;&nbsp;&nbsp;"))
            c.Wrap = False
            c.Attributes.Add("class", "mnuon")
        Else
            c.Controls.Add(New LiteralControl("&nbsp;&nbsp;&nbsp;<a href='UserPortalInfo.aspx?uid=" & UserId & "&key=" & EncodedItemKey() & "' class='mnuoff'>" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERPORTALINFO.LBLTABLEOPTIONHEAD2", "View not completed tasks") & "</a>&nbsp;&nbsp;&nbsp;"))
            c.Wrap = False
            c.Attributes.Add("class", "mnuoff")
        End If
        oRow.Cells.Add(c)

        c = New System.Web.UI.WebControls.TableCell
        c.Wrap = False
        c.Width = Unit.Pixel(5)
        If ViewOpt = "" Then
            c.Attributes.Add("class", "tabRightOn")
        Else
            c.Attributes.Add("class", "tabOff")
        End If
        oRow.Cells.Add(c)

        c = New System.Web.UI.WebControls.TableCell
        c.Wrap = False
        c.Width = Unit.Pixel(5)
        If ViewOpt = "a" Then
            c.Attributes.Add("class", "tabLeftOn")
        Else
            c.Attributes.Add("class", "tabOff")
        End If
        oRow.Cells.Add(c)

        c = New System.Web.UI.WebControls.TableCell
        If ViewOpt = "a" Then
            c.Controls.Add(New LiteralControl("&nbsp;&nbsp;&nbsp;<a href='UserPortalInfo.aspx?uid=" & UserId & "&key=" & EncodedItemKey() & "&vo=a' class='mnuon'>" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERPORTALINFO.LBLTABLEOPTIONHEAD1", "View all tasks") & "</a>&nbsp;&nbsp;&nbsp;"))
            c.Wrap = False
            c.Attributes.Add("class", "mnuon")
        Else
            c.Controls.Add(New LiteralControl("&nbsp;&nbsp;&nbsp;<a href='UserPortalInfo.aspx?uid=" & UserId & "&key=" & EncodedItemKey() & "&vo=a' class='mnuoff'>" & NlsUtility.GetTranslatedMessage("Ds.Bpc.NLS.Controls.SmartProject", "PAGEUSERPORTALINFO.LBLTABLEOPTIONHEAD1", "View all tasks") & "</a>&nbsp;&nbsp;&nbsp;"))
            c.Wrap = False
            c.Attributes.Add("class", "mnuoff")
        End If
        oRow.Cells.Add(c)

        c = New System.Web.UI.WebControls.TableCell
        c.Wrap = False
        c.Width = Unit.Pixel(5)
        If ViewOpt = "a" Then
            c.Attributes.Add("class", "tabRightOn")
        Else
            c.Attributes.Add("class", "tabOff")
        End If
        oRow.Cells.Add(c)

        'blank space
        c = New System.Web.UI.WebControls.TableCell
        c.Width = Unit.Percentage(100)
        oRow.Cells.Add(c)

        tblOption.Rows.Add(oRow)

        ' Only section 9 spans all projects. In every other section the characters after the
        ' prefix letter are a project id. Mid returns a string, and the implicit conversion to
        ' Long throws on non-digits.
        If SelectedMenu <> 9 Then
            Dim ProjectId As Long
            ProjectId = Mid(ObjectId, 2)
            ' An S prefix resolves PRJ_LEAF_CLASS. For a T key, ClassId keeps 0 when passed to
            ' RetrieveObject.
            If Left(ObjectId, 1) = "S" Then
                ClassId = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PRJ_LEAF_CLASS")).ClassId
            End If
            ProjectObject = SmSession.ObjectStore.RetrieveObject(ClassId, ProjectId)
            If ProjectObject Is Nothing Then
                Throw New Exception(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEUSERPORTALINFO.ALERTMSG1", "Failed to create project object. Please, retry."))
            End If
        End If

        Dim RelationClassId As Integer
        RelationClassId = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PMS_PRJ_REL")).ClassId

        tblList.Style.Add("table-layout", "scroll")

        ' Attaches the sort2.htc file to the grid as an Internet Explorer DHTML behavior.
        tblList.Style.Add("behavior", "url(behavior/sort2.htc)")

        ' Header row of 14 cells, in the same order the data rows add theirs. The first is a
        ' zero-width column above each row's flag image and save/cancel buttons, and the stage
        ' icon falls under Status. The last two, Object ID and Class ID, are hidden with
        ' display:none.
        oRow = New System.Web.UI.WebControls.TableRow
        oRow.Height = Unit.Pixel(20)

        c = New System.Web.UI.WebControls.TableCell
        c.Controls.Add(New LiteralControl(""))
        c.Width = Unit.Pixel(0)
        c.Wrap = False
        c.CssClass = "head"
        oRow.Cells.Add(c)

        c = New System.Web.UI.WebControls.TableCell
        c.Controls.Add(New LiteralControl(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEUSERPORTALINFO.LBLTABLETASKSHEAD3", "Status")))
        c.Wrap = False
        c.CssClass = "head"
        c.Style.Add("letter-spacing", "-0.1em")
        oRow.Cells.Add(c)
        c = New System.Web.UI.WebControls.TableCell
        c.Controls.Add(New LiteralControl(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEUSERPORTALINFO.LBLTABLETASKSHEAD15", "Schedule Name")))
        c.Wrap = False
        c.CssClass = "head"
        c.Style.Add("letter-spacing", "-0.1em")
        oRow.Cells.Add(c)
        c = New System.Web.UI.WebControls.TableCell
        c.Controls.Add(New LiteralControl(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEUSERPORTALINFO.LBLTABLETASKSHEAD14", "WBS Code")))
        c.Wrap = False
        c.CssClass = "head"
        c.Style.Add("letter-spacing", "-0.1em")
        oRow.Cells.Add(c)


        c = New System.Web.UI.WebControls.TableCell
        c.Controls.Add(New LiteralControl(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEUSERPORTALINFO.LBLTABLETASKSHEAD2", "Task Name")))
        c.CssClass = "head"
        c.Style.Add("letter-spacing", "-0.1em")
        oRow.Cells.Add(c)
        c = New System.Web.UI.WebControls.TableCell
        c.Controls.Add(New LiteralControl(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEUSERPORTALINFO.LBLTABLETASKSHEAD8", "Progress Ratio")))
        c.Wrap = False
        c.CssClass = "head"
        c.Style.Add("letter-spacing", "-0.1em")
        oRow.Cells.Add(c)

        c = New System.Web.UI.WebControls.TableCell
        c.Controls.Add(New LiteralControl(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEUSERPORTALINFO.LBLTABLETASKSHEAD9", "Actual Start Date")))
        c.Wrap = False
        c.CssClass = "head"
        c.Style.Add("letter-spacing", "-0.1em")
        oRow.Cells.Add(c)
        c = New System.Web.UI.WebControls.TableCell
        c.Controls.Add(New LiteralControl(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEUSERPORTALINFO.LBLTABLETASKSHEAD10", "Actual End Date")))
        c.Wrap = False
        c.CssClass = "head"
        c.Style.Add("letter-spacing", "-0.1em")
        oRow.Cells.Add(c)

        c = New System.Web.UI.WebControls.TableCell
        c.Controls.Add(New LiteralControl(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEUSERPORTALINFO.LBLTABLETASKSHEAD4", "Participation Ratio")))
        c.Wrap = False
        c.CssClass = "head"
        c.Style.Add("letter-spacing", "-0.1em")
        oRow.Cells.Add(c)

        c = New System.Web.UI.WebControls.TableCell
        c.Controls.Add(New LiteralControl(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEUSERPORTALINFO.LBLTABLETASKSHEAD5", "Duration")))
        c.Wrap = False
        c.CssClass = "head"
        c.Style.Add("letter-spacing", "-0.1em")
        oRow.Cells.Add(c)
        c = New System.Web.UI.WebControls.TableCell
        c.Controls.Add(New LiteralControl(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEUSERPORTALINFO.LBLTABLETASKSHEAD6", "Plan Start Date")))
        c.Wrap = False
        c.CssClass = "head"
        c.Style.Add("letter-spacing", "-0.1em")
        oRow.Cells.Add(c)
        c = New System.Web.UI.WebControls.TableCell
        c.Controls.Add(New LiteralControl(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEUSERPORTALINFO.LBLTABLETASKSHEAD7", "Plan End Date")))
        c.Wrap = False
        c.CssClass = "head"
        c.Style.Add("letter-spacing", "-0.1em")
        oRow.Cells.Add(c)

        c = New System.Web.UI.WebControls.TableCell
        c.Style.Add("display", "none")
        c.Controls.Add(New LiteralControl(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEUSERPORTALINFO.LBLTABLETASKSHEAD12", "Object ID")))
        c.Wrap = False
        c.CssClass = "head"
        c.Style.Add("letter-spacing", "-0.1em")
        oRow.Cells.Add(c)
        c = New System.Web.UI.WebControls.TableCell
        c.Style.Add("display", "none")
        c.Controls.Add(New LiteralControl(SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEUSERPORTALINFO.LBLTABLETASKSHEAD13", "Class ID")))
        c.Wrap = False
        c.CssClass = "head"
        c.Style.Add("letter-spacing", "-0.1em")
        oRow.Cells.Add(c)

        tblList.Rows.Add(oRow)

        Dim oSql As ISmSimpleQuery

        oSql = SmSession.ObjectStore.NewSimpleQuery
        oSql.RunQueryMode = RunQueryModeEnum.SmConnectionAndStruct

        ' Each result row pairs an assignment a from pms_taskuser for this user with b, the task
        ' at its chosen revision, and d, the schedule that b points to through CN_REF_PMS_ID; d's
        ' name is returned as schedule_name. The PMS_ID and PMS_NAME column names and the task
        ' table name are resolved at run time through GetRealName and class metadata.
        sql = "select d.state,a.cn_task_id,"
        sql = sql & "a.cn_prate,"
        sql = sql & "b." & GetRealName(SmSession, "PMS_ID") & ","
        sql = sql & "b.class_id,"
        sql = sql & "b." & GetRealName(SmSession, "PMS_NAME") & ","
        sql = sql & "b.cn_wbs_code,"
        sql = sql & "b.cn_term,"
        sql = sql & "b.cn_progress,"
        sql = sql & "b.cn_plan_start,"
        sql = sql & "b.cn_plan_end,"
        sql = sql & "b.cn_result_start,"
        sql = sql & "b.cn_result_end,"
        sql = sql & "b.CN_COMMENT_ISSUE,"
        sql = sql & "d." & GetRealName(SmSession, "PMS_NAME") & " as schedule_name"
        sql = sql & " from pms_taskuser a,"
        sql = sql & " (select xx.object_id, xx." & GetRealName(SmSession, "PMS_ID") & ", xx.class_id, xx." & GetRealName(SmSession, "PMS_NAME") & ", "
        sql = sql & " xx.cn_wbs_code, xx.cn_term, xx.cn_progress, xx.cn_plan_start , xx.cn_plan_end, "
        sql = sql & " xx.cn_result_start, xx.cn_result_end, xx.Revision, xx.cn_project_id,xx.CN_REF_PMS_ID, xx.CN_COMMENT_ISSUE"
        sql = sql & " from " & SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PMS_CLASS")).TableName & " xx,"
        ' Subquery yy finds, for each PMS_ID among tasks assigned to this user, the highest
        ' assigned revision. Joining xx on PMS_ID and revision then keeps one task row per PMS_ID.
        ' If revisions 1 and 3 are both assigned, only revision 3 is listed; if only revision 1 is
        ' assigned, revision 1 is listed.
        sql = sql & " (select max(revision) revision, " & GetRealName(SmSession, "PMS_ID") & " from pms_taskuser f, " & SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PMS_CLASS")).TableName & " g"
        sql = sql & " Where f.cn_reluser_id = " & UserId
        sql = sql & " and f.cn_task_id = g.object_id"
        ' The project condition goes into both the inner subquery and the outer filter.
        ' ProjectObject is set only when SelectedMenu is not 9, so the same test guards both uses.
        If SelectedMenu <> 9 Then
            sql = sql & " and g.cn_project_id = " & ProjectObject.ObjectId
        End If
        sql = sql & " group by " & GetRealName(SmSession, "PMS_ID") & ") yy"
        sql = sql & " Where xx." & GetRealName(SmSession, "PMS_ID") & " = yy." & GetRealName(SmSession, "PMS_ID")
        sql = sql & " and xx.revision = yy.revision) b,"
        sql = sql & " " & SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PMS_CLASS")).TableName & " d"
        sql = sql & " where a.cn_reluser_id = " & UserId
        sql = sql & " and a.cn_task_id = b.object_id"
        sql = sql & " and b.CN_REF_PMS_ID = d.object_id"
        If SelectedMenu <> 9 Then
            sql = sql & " and b.cn_project_id = " & ProjectObject.ObjectId
        End If
        ' The default view keeps tasks below 100 percent progress. View "a" adds no condition, so
        ' every assigned task is listed.
        If ViewOpt = "" Then
            sql = sql & " and b.cn_progress < 100 "
        End If
        ' Today view: keeps tasks whose planned period includes today. The date is written as
        ' yyyy-MM-dd; SQL Server parses it with style 120, and Oracle parses it with to_date using
        ' the session's default format. Other database types get no date condition.
        If ViewOpt = "b" Then
            Dim TheDay As Date
            TheDay = Date.Today
            If SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeMSSQLServer Then
                sql = sql & " and b.cn_plan_start <= CONVERT(datetime, '" & Format(TheDay, "yyyy-MM-dd") & "', 120)"
                sql = sql & " and b.cn_plan_end >= CONVERT(datetime, '" & Format(TheDay, "yyyy-MM-dd") & "', 120)"
            ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeOracle Then
                sql = sql & " and b.cn_plan_start <= to_date('" & Format(TheDay, "yyyy-MM-dd") & "')"
                sql = sql & " and b.cn_plan_end >= to_date('" & Format(TheDay, "yyyy-MM-dd") & "') "
            End If
        End If
        ' This-week view spans Monday to Sunday around today. For a Wednesday, currentDay is 3,
        ' daysBack is 2 and nextDay is 4, so the week runs from two days back to four days ahead.
        If ViewOpt = "c" Then
            Dim TheDay As Date = Date.Today

            Dim currentDay As Double = GetCurrentDayNumber(TheDay)

            Dim nextDay As Double = 7 - currentDay
            Dim daysBack As Double = currentDay - 1

            Dim weekStartsAt As Date = TheDay.AddDays(-daysBack)
            Dim weekEndsAt As Date = TheDay.AddDays(nextDay)


            ' Three OR'd ranges: the plan spans the whole week, the plan starts within the week,
            ' or it starts by Monday and ends on or after Monday. Together they keep any task
            ' whose plan start falls in the week, or that began by Monday and had not ended before
            ' it.
            If SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeMSSQLServer Then
                sql = sql & " and (( b.cn_plan_start <= CONVERT(datetime, '" & Format(weekStartsAt, "yyyy-MM-dd") & "', 120)"
                sql = sql & " and b.cn_plan_end >= CONVERT(datetime, '" & Format(weekEndsAt, "yyyy-MM-dd") & "', 120))"
                sql = sql & " or (b.cn_plan_start >= CONVERT(datetime, '" & Format(weekStartsAt, "yyyy-MM-dd") & "', 120)"
                sql = sql & " and b.cn_plan_start <= CONVERT(datetime, '" & Format(weekEndsAt, "yyyy-MM-dd") & "', 120))"
                sql = sql & " or (b.cn_plan_start <= CONVERT(datetime, '" & Format(weekStartsAt, "yyyy-MM-dd") & "', 120)"
                sql = sql & " and b.cn_plan_end >= CONVERT(datetime, '" & Format(weekStartsAt, "yyyy-MM-dd") & "', 120))) "
            ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeOracle Then
                sql = sql & " and (( b.cn_plan_start <= to_date('" & Format(weekStartsAt, "yyyy-MM-dd") & "') "
                sql = sql & " and b.cn_plan_end >= to_date('" & Format(weekEndsAt, "yyyy-MM-dd") & "')) "
                sql = sql & " or (b.cn_plan_start >= to_date('" & Format(weekStartsAt, "yyyy-MM-dd") & "') "
                sql = sql & " and b.cn_plan_start <= to_date('" & Format(weekEndsAt, "yyyy-MM-dd") & "')) "
                sql = sql & " or (b.cn_plan_start <= to_date('" & Format(weekStartsAt, "yyyy-MM-dd") & "') "
                sql = sql & " and b.cn_plan_end >= to_date('" & Format(weekStartsAt, "yyyy-MM-dd") & "'))) "

            End If
        End If

        ' Sorting by schedule name and then WBS code keeps each schedule's tasks together, in WBS
        ' order.
        sql = sql & " order by d." & GetRealName(SmSession, "PMS_NAME") & ", b.cn_wbs_code"

        oSql.SelectStatement = sql

        oSql.Run()


        Dim row As Integer
        ' Number of result rows. It also feeds the item-count script at the end, where it is 0
        ' when nothing matches.
        row = oSql.QueryResult.RecordCount
        Dim curDt As Date
        If row > 0 Then
            ' One timestamp is taken before the loop, so every row's overdue check compares
            ' against the same moment.
            curDt = Date.Now
            For j = 0 To row - 1
                Dim Status As String
                ' Save and cancel icons start hidden. Their ids carry the row index j, like the
                ' ratio, asdate, aedate, sCal and eCal controls below, so fnSave(j), fnCancel(j)
                ' and the other client functions find one row's controls by that suffix.
                Status = "<img src='images/btn_iSave.gif' width='18' height='18' id='btnSave" & j & "' name='btnSave" & j & "' onclick='fnSave(" & j & ")' align='absmiddle' style='display:none;cursor:hand'><img src='images/btn_iCancel.gif' width='18' height='18' id='btnCancel" & j & "' name='btnCancel" & j & "' onclick='fnCancel(" & j & ")' align='absmiddle' hspace='1' style='display:none;cursor:hand'>"
                Dim ProgressRatio As Double
                ProgressRatio = oSql.QueryResult.Value("CN_PROGRESS", j)
                Dim PDS, PDE, ADS, ADE As Date
                ' ValueAsString returning Nothing is taken as a null column, and nulls become
                ' DateTime.MinValue, which later prints as a blank. Non-null values come back as
                ' OLE Automation day numbers and are converted with FromOADate.
                If Not oSql.QueryResult.ValueAsString("CN_PLAN_START", j) Is Nothing Then
                    PDS = Date.FromOADate(oSql.QueryResult.ValueAsDate("CN_PLAN_START", j)) 'PlanStartDate
                Else
                    PDS = DateTime.MinValue
                End If
                If Not oSql.QueryResult.ValueAsString("CN_PLAN_END", j) Is Nothing Then
                    PDE = Date.FromOADate(oSql.QueryResult.ValueAsDate("CN_PLAN_END", j)) 'PlanEndDate
                Else
                    PDE = DateTime.MinValue
                End If

                If Not oSql.QueryResult.ValueAsString("CN_RESULT_START", j) Is Nothing Then
                    ADS = Date.FromOADate(oSql.QueryResult.ValueAsDate("CN_RESULT_START", j)) 'ActualStartDate
                Else
                    ADS = DateTime.MinValue
                End If
                If Not oSql.QueryResult.ValueAsString("CN_RESULT_END", j) Is Nothing Then
                    ADE = Date.FromOADate(oSql.QueryResult.ValueAsDate("CN_RESULT_END", j)) 'ActualEndDate
                Else
                    ADE = DateTime.MinValue
                End If

                oRow = New System.Web.UI.WebControls.TableRow
                oRow.Height = Unit.Pixel(20)
                oRow.BackColor = Color.FromName("white")
                ' Every data row gets the client handlers fnClickEdit on click and fnShowAttrib on
                ' double-click.
                oRow.Attributes.Add("onclick", "fnClickEdit()")
                oRow.Attributes.Add("ondblclick", "fnShowAttrib()")

                ' Each branch adds two cells: a green or red flag followed by the hidden buttons,
                ' then a stage icon. At progress 0 the flag is red only when a plan start exists
                ' and now is past it. For example, a plan start yesterday with progress 0 shows
                ' red, and no plan start shows green.
                If ProgressRatio = 0 Then
                    If oSql.QueryResult.ValueAsString("CN_PLAN_START", j) Is Nothing Then
                        c = New System.Web.UI.WebControls.TableCell
                        c.Controls.Add(New LiteralControl("<img src='images/treeimages/green.gif' width='16' height='16' border='0' align='absmiddle'>" & Status))
                        c.CssClass = "off"
                        c.Wrap = False
                        oRow.Cells.Add(c)
                    Else
                        If Date.Compare(curDt, PDS) > 0 Then
                            c = New System.Web.UI.WebControls.TableCell
                            c.Controls.Add(New LiteralControl("<img src='images/treeimages/red.gif' width='16' height='16' border='0' align='absmiddle'>" & Status))
                            c.CssClass = "off"
                            c.Wrap = False
                            oRow.Cells.Add(c)
                        Else
                            c = New System.Web.UI.WebControls.TableCell
                            c.Controls.Add(New LiteralControl("<img src='images/treeimages/green.gif' width='16' height='16' border='0' align='absmiddle'>" & Status))
                            c.CssClass = "off"
                            c.Wrap = False
                            oRow.Cells.Add(c)
                        End If
                    End If

                    c = New System.Web.UI.WebControls.TableCell
                    c.Controls.Add(New LiteralControl("<img src='images/ST Task Initiated.gif' width='16' height='16' border='0' align='absmiddle'>"))
                    c.CssClass = "off"
                    c.Wrap = False
                    oRow.Cells.Add(c)

                ElseIf ProgressRatio < 100 Then
                    ' In-progress tasks are green only while now is before the plan end. A null
                    ' plan end is MinValue, so such a row always shows red. A negative ratio also
                    ' lands in this branch.
                    If Date.Compare(curDt, PDE) < 0 Then
                        c = New System.Web.UI.WebControls.TableCell
                        c.Controls.Add(New LiteralControl("<img src='images/treeimages/green.gif' width='16' height='16' border='0' align='absmiddle'>" & Status))
                        c.CssClass = "off"
                        c.Wrap = False
                        oRow.Cells.Add(c)
                    Else
                        c = New System.Web.UI.WebControls.TableCell
                        c.Controls.Add(New LiteralControl("<img src='images/treeimages/red.gif' width='16' height='16' border='0' align='absmiddle'>" & Status))
                        c.CssClass = "off"
                        c.Wrap = False
                        oRow.Cells.Add(c)
                    End If

                    c = New System.Web.UI.WebControls.TableCell
                    c.Controls.Add(New LiteralControl("<img src='images/ST Task On Hold.gif' width='16' height='16' border='0' align='absmiddle'>"))
                    c.CssClass = "off"
                    c.Wrap = False
                    oRow.Cells.Add(c)

                ElseIf ProgressRatio = 100 Then
                    ' A finished task is always green with the Approved icon. No branch matches a
                    ' ratio above 100, so such a row gets neither the flag cell nor the stage
                    ' cell.
                    c = New System.Web.UI.WebControls.TableCell
                    c.Controls.Add(New LiteralControl("<img src='images/treeimages/green.gif' width='16' height='16' border='0' align='absmiddle'>" & Status))
                    c.CssClass = "off"
                    c.Wrap = False
                    oRow.Cells.Add(c)

                    c = New System.Web.UI.WebControls.TableCell
                    c.Controls.Add(New LiteralControl("<img src='images/ST Task Approved.gif' width='16' height='16' border='0' align='absmiddle'>"))
                    c.CssClass = "off"
                    c.Wrap = False
                    oRow.Cells.Add(c)

                End If

                c = New System.Web.UI.WebControls.TableCell
                c.Controls.Add(New LiteralControl(System.Web.HttpUtility.HtmlEncode(oSql.QueryResult.ValueAsString("schedule_name", j))))
                c.CssClass = "off"
                c.Wrap = False
                oRow.Cells.Add(c)

                c = New System.Web.UI.WebControls.TableCell
                ' The WBS code links to fnGotoProfile with a new "scn_" plus GUID string on every
                ' render, followed by the class id and task id. The displayed code is
                ' HTML-encoded.
                c.Controls.Add(New LiteralControl("<A HREF = ""javascript:fnGotoProfile('scn_" & System.Guid.NewGuid.ToString() & "'," & oSql.QueryResult.ValueAsString("CLASS_ID", j) & "," & oSql.QueryResult.ValueAsString("CN_TASK_ID", j) & ")"">" & System.Web.HttpUtility.HtmlEncode(oSql.QueryResult.ValueAsString("CN_WBS_CODE", j)) & "</A>"))
                c.CssClass = "off"
                c.Wrap = False
                oRow.Cells.Add(c)

                c = New System.Web.UI.WebControls.TableCell
                c.Controls.Add(New LiteralControl(System.Web.HttpUtility.HtmlEncode(oSql.QueryResult.ValueAsString(GetRealName(SmSession, "PMS_NAME"), j))))
                c.CssClass = "off"
                c.Wrap = False
                ' A tooltip is added only when the task has a comment. The text is HTML-encoded
                ' and then JavaScript-string-encoded so it fits inside ShowTip's single-quoted
                ' argument.
                If oSql.QueryResult.ValueAsString("CN_COMMENT_ISSUE", j) <> "" Then
                    c.Attributes.Add("OnMouseOut", "javascript:HideTip()")
                    c.Attributes.Add("onMouseOver", "javascript:ShowTip('" & System.Web.HttpUtility.JavaScriptStringEncode(System.Web.HttpUtility.HtmlEncode(oSql.QueryResult.ValueAsString("CN_COMMENT_ISSUE", j))) & "')")
                End If
                oRow.Cells.Add(c)

                c = New System.Web.UI.WebControls.TableCell
                ' Editable progress box named ratio plus j, limited to 3 characters so values up
                ' to 100 fit. Changes call fnProgressChange(j).
                c.Controls.Add(New LiteralControl("<input type='text' id='ratio" & j & "' name='ratio" & j & "' value='" & oSql.QueryResult.ValueAsString("CN_PROGRESS", j) & "' onchange='fnProgressChange(" & j & ")' maxlength='3' class='udtoff'>"))
                c.CssClass = "off"
                c.Wrap = False
                oRow.Cells.Add(c)

                c = New System.Web.UI.WebControls.TableCell
                ' The actual start box is read-only and holds a single space when the date is
                ' null. It is edited through the sCal calendar image, which starts hidden, and
                ' fnCheckDate(j) runs when its value changes.
                If Date.Compare(ADS, DateTime.MinValue) = 0 Then
                    c.Controls.Add(New LiteralControl("<input type='text' id='asdate" & j & "' name='asdate" & j & "' value=' ' onpropertychange='fnCheckDate(" & j & ")' class='udtoff' readonly><img id='sCal" & j & "' src='images/bCalendar.gif' width='16' height='16' align='absmiddle' onclick=fnSetDate('asdate" & j & "') style='display:none;cursor:hand'>"))
                Else
                    c.Controls.Add(New LiteralControl("<input type='text' id='asdate" & j & "' name='asdate" & j & "' value='" & Format(ADS, "yyyy-MM-dd") & "' onpropertychange='fnCheckDate(" & j & ")' class='udtoff' readonly><img id='sCal" & j & "' src='images/bCalendar.gif' width='16' height='16' align='absmiddle' onclick=fnSetDate('asdate" & j & "') style='display:none;cursor:hand'>"))
                End If
                c.CssClass = "off"
                c.Wrap = False
                oRow.Cells.Add(c)
                c = New System.Web.UI.WebControls.TableCell
                ' Same pattern as the start date, for the actual end date and the eCal image.
                If Date.Compare(ADE, DateTime.MinValue) = 0 Then
                    c.Controls.Add(New LiteralControl("<input type='text' id='aedate" & j & "' name='aedate" & j & "' value=' ' onpropertychange='fnCheckDate(" & j & ")' class='udtoff' readonly><img id='eCal" & j & "' src='images/bCalendar.gif' width='16' height='16' align='absmiddle' onclick=fnSetDate('aedate" & j & "') style='display:none;cursor:hand'>"))
                Else
                    c.Controls.Add(New LiteralControl("<input type='text' id='aedate" & j & "' name='aedate" & j & "' value='" & Format(ADE, "yyyy-MM-dd") & "' onpropertychange='fnCheckDate(" & j & ")' class='udtoff' readonly><img id='eCal" & j & "' src='images/bCalendar.gif' width='16' height='16' align='absmiddle' onclick=fnSetDate('aedate" & j & "') style='display:none;cursor:hand'>"))
                End If
                c.CssClass = "off"
                c.Wrap = False
                oRow.Cells.Add(c)
                c = New System.Web.UI.WebControls.TableCell
                ' Participation ratio comes from the assignment row (a.cn_prate), and duration
                ' from the task (cn_term). Both are written as raw strings.
                c.Controls.Add(New LiteralControl(oSql.QueryResult.ValueAsString("CN_PRATE", j)))
                c.CssClass = "off"
                c.Wrap = False
                oRow.Cells.Add(c)

                c = New System.Web.UI.WebControls.TableCell
                c.Controls.Add(New LiteralControl(oSql.QueryResult.ValueAsString("CN_TERM", j)))
                c.CssClass = "off"
                c.Wrap = False
                oRow.Cells.Add(c)
                c = New System.Web.UI.WebControls.TableCell
                ' Plan dates are shown as yyyy-MM-dd, or as a single space when the column was
                ' null.
                If Date.Compare(PDS, DateTime.MinValue) = 0 Then
                    c.Controls.Add(New LiteralControl(" "))
                Else
                    c.Controls.Add(New LiteralControl(Format(PDS, "yyyy-MM-dd")))
                End If
                c.CssClass = "off"
                c.Wrap = False
                oRow.Cells.Add(c)
                c = New System.Web.UI.WebControls.TableCell
                If Date.Compare(PDE, DateTime.MinValue) = 0 Then
                    c.Controls.Add(New LiteralControl(" "))
                Else
                    c.Controls.Add(New LiteralControl(Format(PDE, "yyyy-MM-dd")))
                End If
                c.CssClass = "off"
                c.Wrap = False
                oRow.Cells.Add(c)

                ' These hidden cells, under the hidden header columns, keep each row's task id and
                ' class id in the page.
                c = New System.Web.UI.WebControls.TableCell
                c.Style.Add("display", "none")
                c.Controls.Add(New LiteralControl(oSql.QueryResult.ValueAsString("CN_TASK_ID", j)))
                c.CssClass = "off"
                c.Wrap = False
                oRow.Cells.Add(c)
                c = New System.Web.UI.WebControls.TableCell
                c.Style.Add("display", "none")
                c.Controls.Add(New LiteralControl(oSql.QueryResult.ValueAsString("CLASS_ID", j)))
                c.CssClass = "off"
                c.Wrap = False
                oRow.Cells.Add(c)

                tblList.Rows.Add(oRow)
            Next
        End If
        ' Registered under the key "SmScript" for this page type. It sets strNumber to the
        ' translated label plus the row count, e.g. "Number of Items : 12", and assigns
        ' window.onload to call fnSetCount, which replaces any earlier window.onload assignment.
        Me.Page.ClientScript.RegisterStartupScript(Me.GetType(), "SmScript", "<script language='javascript'>var strNumber = '" & SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEUSERPORTALINFO.LBLMSG1", "Number of Items :") & " " & row & "';" & "window.onload = function fnOnload() {fnSetCount();}" & "</script>")
    End Sub

	''' <summary>
	''' Fills tblList as a two-column profile: a translated label at 20% width and an HTML-encoded
	''' value at 80%, all read from SelectedUser.Data. Page_Load guarantees that SelectedUser is not
	''' Nothing before calling this.
	''' </summary>
	Private Sub ShowUserInfo()
		Dim c As System.Web.UI.WebControls.TableCell
		Dim oRow As System.Web.UI.WebControls.TableRow

		tblList.Width = Unit.Percentage(100)

		' The first row is an empty band spanning both columns, 28px high and styled td2, above
		' the label rows.
		oRow = New System.Web.UI.WebControls.TableRow
		c = New System.Web.UI.WebControls.TableCell
		c.ColumnSpan = 2
		c.Height = Unit.Pixel(28)
		c.CssClass = "td2"
		oRow.Cells.Add(c)
		tblList.Rows.Add(oRow)

		oRow = New System.Web.UI.WebControls.TableRow
		oRow.Height = Unit.Pixel(26)

		c = New System.Web.UI.WebControls.TableCell
		c.Width = Unit.Percentage(20)
        c.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEUSERS.LBLLOGONID", "Logon ID")
		c.CssClass = "td3"
		oRow.Cells.Add(c)

		c = New System.Web.UI.WebControls.TableCell
		c.Width = Unit.Percentage(80)
		c.Text = System.Web.HttpUtility.HtmlEncode(SelectedUser.Data.ValueAsString("LOGIN"))
		c.CssClass = "td4"
		oRow.Cells.Add(c)

		tblList.Rows.Add(oRow)

		oRow = New System.Web.UI.WebControls.TableRow
		oRow.Height = Unit.Pixel(26)
		c = New System.Web.UI.WebControls.TableCell
        c.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEUSERS.LBLNAME", "Name")
		c.CssClass = "td3"
		oRow.Cells.Add(c)
		c = New System.Web.UI.WebControls.TableCell
		c.Text = System.Web.HttpUtility.HtmlEncode(SelectedUser.Data.ValueAsString("FIRST_NAME"))
		c.CssClass = "td4"
		oRow.Cells.Add(c)
		tblList.Rows.Add(oRow)

		oRow = New System.Web.UI.WebControls.TableRow
		oRow.Height = Unit.Pixel(26)
		c = New System.Web.UI.WebControls.TableCell
        c.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEUSERS.LBLTITLE", "Title")
		c.CssClass = "td3"
		oRow.Cells.Add(c)
		c = New System.Web.UI.WebControls.TableCell
		c.Text = System.Web.HttpUtility.HtmlEncode(SelectedUser.Data.ValueAsString("USER_TITLE"))
		c.CssClass = "td4"
		oRow.Cells.Add(c)
		tblList.Rows.Add(oRow)

		oRow = New System.Web.UI.WebControls.TableRow
		oRow.Height = Unit.Pixel(26)
		c = New System.Web.UI.WebControls.TableCell
        c.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEUSERS.LBLDIVISION", "Division")
		c.CssClass = "td3"
		oRow.Cells.Add(c)
		c = New System.Web.UI.WebControls.TableCell
        c.Text = System.Web.HttpUtility.HtmlEncode(SelectedUser.Data.ValueAsString("USER_DIVISION"))
		c.CssClass = "td4"
		oRow.Cells.Add(c)
		tblList.Rows.Add(oRow)

        oRow = New System.Web.UI.WebControls.TableRow
        oRow.Height = Unit.Pixel(26)
        c = New System.Web.UI.WebControls.TableCell
        c.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEUSERS.LBLSKILLGROUP", "SkillGroup")
        c.CssClass = "td3"
        oRow.Cells.Add(c)
        c = New System.Web.UI.WebControls.TableCell
        c.Text = System.Web.HttpUtility.HtmlEncode(SelectedUser.Data.ValueAsString("CN_SKILL_CATEGORY1"))
        c.CssClass = "td4"
        oRow.Cells.Add(c)
        tblList.Rows.Add(oRow)

        oRow = New System.Web.UI.WebControls.TableRow
        oRow.Height = Unit.Pixel(26)
        c = New System.Web.UI.WebControls.TableCell
        c.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEUSERS.LBLSKILL", "Skill")
        c.CssClass = "td3"
        oRow.Cells.Add(c)
        c = New System.Web.UI.WebControls.TableCell
        c.Text = System.Web.HttpUtility.HtmlEncode(SelectedUser.Data.ValueAsString("CN_SKILL_CATEGORY2"))
        c.CssClass = "td4"
        oRow.Cells.Add(c)
        tblList.Rows.Add(oRow)

        oRow = New System.Web.UI.WebControls.TableRow
        oRow.Height = Unit.Pixel(26)
        c = New System.Web.UI.WebControls.TableCell
        c.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEUSERS.LBLSUBSKILLGROUP", "Sub SkillGroup")
        c.CssClass = "td3"
        oRow.Cells.Add(c)
        c = New System.Web.UI.WebControls.TableCell
        ' The sub-skill attributes are read only when Data has that header and the value is not
        ' DBNull; otherwise the cell stays empty. CStr is needed because Value returns an Object.
        If SelectedUser.Data.Headers.HeaderExists("CN_SKILL_SUBCATEGORY1") Then
            If Not IsDBNull(SelectedUser.Data.Value("CN_SKILL_SUBCATEGORY1")) Then
                c.Text = System.Web.HttpUtility.HtmlEncode(CStr(SelectedUser.Data.Value("CN_SKILL_SUBCATEGORY1")))
            End If
        End If

        c.CssClass = "td4"
        oRow.Cells.Add(c)
        tblList.Rows.Add(oRow)

        oRow = New System.Web.UI.WebControls.TableRow
        oRow.Height = Unit.Pixel(26)
        c = New System.Web.UI.WebControls.TableCell
        c.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEUSERS.LBLSUBSKILL", "Sub Skill")
        c.CssClass = "td3"
        oRow.Cells.Add(c)
        c = New System.Web.UI.WebControls.TableCell
        If SelectedUser.Data.Headers.HeaderExists("CN_SKILL_SUBCATEGORY2") Then
            If Not IsDBNull(SelectedUser.Data.Value("CN_SKILL_SUBCATEGORY2")) Then
                c.Text = System.Web.HttpUtility.HtmlEncode(CStr(SelectedUser.Data.Value("CN_SKILL_SUBCATEGORY2")))
            End If
        End If

        c.CssClass = "td4"
        oRow.Cells.Add(c)
        tblList.Rows.Add(oRow)

        oRow = New System.Web.UI.WebControls.TableRow
        oRow.Height = Unit.Pixel(26)
        c = New System.Web.UI.WebControls.TableCell
        c.Text = SmartProjectGetTranslatedMessage(MyNlsUtility, "PAGEUSERS.LBLADDITIONALSKILL", "Additional Skill")
        c.CssClass = "td3"
        oRow.Cells.Add(c)
        c = New System.Web.UI.WebControls.TableCell
        c.Text = System.Web.HttpUtility.HtmlEncode(SelectedUser.Data.ValueAsString("CN_ADDITIONAL_SKILL"))
        c.CssClass = "td4"
        oRow.Cells.Add(c)
        tblList.Rows.Add(oRow)
    End Sub

    ''' <summary>
    ''' Saves one task's progress and its CN_RESULT_START and CN_RESULT_END values from posted form
    ''' fields, commits, recalculates through Update_Cost and Propagation2, and redraws the grid.
    ''' Any exception, including a missing form field (Trim on Nothing) or a non-numeric id, ends in
    ''' the alert.
    ''' </summary>
    Private Sub lbnSubmit_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbnSubmit.Click
        Dim ObjectId, ClassId, ProjectRatio, PlanStartDate, PlanEndDate As String

        Try
            ObjectId = Request.Form("ObjectId")
            ClassId = Request.Form("ClassId")

            ' The form fields named newRatio, newAsDate and newAeDate must be present;
            ' Request.Form returns Nothing for an absent field, and Trim on it throws.
            ProjectRatio = Request.Form("newRatio").Trim
            PlanStartDate = Request.Form("newAsDate").Trim
            PlanEndDate = Request.Form("newAeDate").Trim

            Dim sql As String = ""
            Dim dbsql As String = SmSession.MetaInfo.SmClassByName(GetRealName(SmSession, "PMS_CLASS")).TableName

            ' An empty ratio is saved as 0. Val reads the leading number, so "75%" gives 75 and
            ' "abc" gives 0. The invariant culture keeps "." as the decimal point inside the SQL
            ' text.
            If ProjectRatio = "" Then ProjectRatio = "0"
            ProjectRatio = Val(ProjectRatio).ToString(System.Globalization.CultureInfo.InvariantCulture)
            ' CInt and CShort reduce both ids to plain digits before they go into the SQL. "12x"
            ' throws, and ClassId must fit in Int16.
            ObjectId = CInt(ObjectId).ToString()
            ClassId = CShort(ClassId).ToString()
            ' An empty date becomes SQL null, which clears the stored value. Otherwise the text is
            ' quoted with apostrophes doubled. SQL Server parses it with style 120 (yyyy-mm-dd
            ' hh:mi:ss), and Oracle uses to_date with the session's default format.
            If SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeMSSQLServer Then
                If PlanStartDate = "" Then
                    PlanStartDate = "null"
                Else
                    PlanStartDate = "CONVERT(datetime, '" & PlanStartDate.Replace("'", "''") & "', 120)"
                End If
                If PlanEndDate = "" Then
                    PlanEndDate = "null"
                Else
                    PlanEndDate = "CONVERT(datetime, '" & PlanEndDate.Replace("'", "''") & "', 120)"
                End If

                sql = "UPDATE " & dbsql & " SET CN_PROGRESS = " & ProjectRatio & ", CN_RESULT_START = " & PlanStartDate & ", CN_RESULT_END = " & PlanEndDate
                sql = sql & " WHERE OBJECT_ID = " & ObjectId & " AND CLASS_ID = " & ClassId
            ElseIf SmSession.Database.DatabaseType = DatabaseTypeEnum.SmDbTypeOracle Then
                If PlanStartDate = "" Then
                    PlanStartDate = "null"
                Else
                    PlanStartDate = "to_date('" & PlanStartDate.Replace("'", "''") & "')"
                End If
                If PlanEndDate = "" Then
                    PlanEndDate = "null"
                Else
                    PlanEndDate = "to_date('" & PlanEndDate.Replace("'", "''") & "')"
                End If

                sql = "UPDATE " & dbsql & " SET CN_PROGRESS = " & ProjectRatio & ", CN_RESULT_START = " & PlanStartDate & ", CN_RESULT_END = " & PlanEndDate
                sql = sql & " WHERE OBJECT_ID = " & ObjectId & " AND CLASS_ID = " & ClassId
            End If
            ' A task is saved only by an engineer assigned to it, or by an administrator.
            If Not IsLoginUserAdmin(SmSession) Then sql = sql & " AND OBJECT_ID IN (SELECT cn_task_id FROM pms_taskuser WHERE cn_reluser_id = " & SmSession.UserMetaInfo.UserId & ")"

            ' The non-admin condition above compares with the logged-in user's id, not the UserId
            ' shown by the page. So viewing another user's tasks lets only that user's assigned
            ' tasks be saved.
            SmSession.DatabaseConnection.ExecSQL3(sql)
            ' The commit comes straight after the update, before the object is reloaded for
            ' recalculation.
            SmSession.DatabaseConnection.TransactionCommit()

            Dim prjobj As ISmObject
            ' The task is reloaded after the commit, so Update_Cost and Propagation2 work from the
            ' newly saved values.
            prjobj = SmSession.ObjectStore.RetrieveObject(ClassId, ObjectId)
            Update_Cost(SmSession, prjobj)
            Propagation2(SmSession, prjobj, prjobj.ClassId)

            ' Same key handling as Page_Load, but only ALLTASKS and S or T keys redraw. Other
            ' sections draw nothing on this postback.
            itemKey = Request.QueryString("key")
            If itemKey = "" Then
                itemKey = "ALLTASKS"
            End If
            ViewOption = Request.QueryString("vo")

            Select Case itemKey
                Case "ALLTASKS"
                    SelectedMenu = 9
                    Call ShowTasks(itemKey, ViewOption)
                Case Else
                    If Left(itemKey, 1) = "S" Or Left(itemKey, 1) = "T" Then
                        SelectedMenu = 4
                        Call ShowTasks(itemKey, ViewOption)
                    End If
            End Select
        Catch ex As Exception
            SmShowAlert(Page, ex, False)
        End Try
    End Sub

End Class
