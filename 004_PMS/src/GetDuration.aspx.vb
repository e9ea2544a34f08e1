' Serves a hidden helper page that works out task durations and end dates for a parent frame. The
' parent posts ObjectId, sDates and either eDates or duration to one of two link buttons. The
' handler hands these values to a calculation routine. It then registers a startup script that
' writes the result into a text box on the parent page. Page_Load runs before either click handler
' and gets the session and the task class id they rely on.
Imports SmarTeam.Std.Igc.SDK
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Foundation
Imports System.Text

Public Class GetDuration
    Inherits System.Web.UI.Page
    Dim SmSession As ISmSession
    Dim TaskClassId As Short

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try

            ' Click events fire only on postback, so the session is stored in the field whenever a
            ' handler can run.
            If Me.IsPostBack Then
                SmSession = SessionUtility.SmSession
            End If

            ' Looks up the class id again on each request, by the real name mapped to
            ' "TASK_CLASS".
            TaskClassId = SessionUtility.SmSession.MetaInfo.SmClassByName(GetRealName(SessionUtility.SmSession, "TASK_CLASS")).ClassId

        Catch exp As Exception
            MyPMSModule.SmShowAlert(Me.Page, exp, False)
        End Try
    End Sub

    Private Sub lbnGetDuration_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbnGetDuration.Click
        Dim iObjectId As Long
        Dim sStartDates, sEndDates As String
        Dim dbResultDuration As Single
        Dim sbScript As New StringBuilder

        Try
            iObjectId = Request.Form("ObjectId")
            sStartDates = Request.Form("sDates")
            sEndDates = Request.Form("eDates")

            ' The script runs in this hidden page and sets txtDuration through the parent's
            ' getRef.
            sbScript = sbScript.Append("<script language='javascript'>")
            dbResultDuration = GetDurationAsSingle(SmSession, iObjectId, sStartDates, sEndDates)
            ' InvariantCulture keeps a period as the decimal separator, so 2.5 is written as 2.5
            ' and not 2,5, which JavaScript would not read as one number.
            sbScript = sbScript.Append("parent.getRef('txtDuration').value = " & dbResultDuration.ToString(System.Globalization.CultureInfo.InvariantCulture) & ";")
            sbScript = sbScript.Append("</script>")

            Me.Page.Page.ClientScript.RegisterStartupScript(Me.GetType(), "SmScript", sbScript.ToString())
        Catch exp As Exception
            MyPMSModule.SmShowAlert(Me.Page, exp, False)
        End Try
    End Sub

    Private Sub lbnGetEndDate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbnGetEndDate.Click
        Dim iObjectId As Long
        Dim sStartDate As String
        Dim sDuration As String
        Dim sEndDate As String

        Try
            iObjectId = Request.Form("ObjectId")
            sStartDate = Request.Form("sDates")
            sDuration = Request.Form("duration")
            sEndDate = GetEndDate(SmSession, iObjectId, sStartDate, sDuration)

            ' The end date is put between single quotes, so the parent text box receives it as a
            ' string literal.
            Me.Page.Page.ClientScript.RegisterStartupScript(Me.GetType(), "SmScript", "<script language='javascript'>parent.getRef('txtEndDate').value = '" & sEndDate & "';</script>")
        Catch exp As Exception
            MyPMSModule.SmShowAlert(Me.Page, exp, False)
        End Try
    End Sub
#Region " Utility Functions "

    ''' <summary>
    ''' Turns the date into a year-month-day string and parses it back, which drops any time of day.
    ''' </summary>
    Function RefineDate(ByVal dInDate As Date) As Date

        Return CDate(Year(dInDate) & "-" & Month(dInDate) & "-" & Day(dInDate))

    End Function

#End Region

End Class
