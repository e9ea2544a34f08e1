Imports SmarTeam.Std.Interop.SmarTeam.SmApplic
Imports SmarTeam.Std.Foundation

' The schedule's card, the first frame of ProjectSchedule (URL1): the ID, name, revision, plan dates,
' duration and progress of the schedule that coid ("classId,objectId") names, as ProjectBasicInfo
' shows a project's card. No other page shows a schedule's card.
Public Class ProjectScheduleInfo
    Inherits System.Web.UI.Page

    Protected ScheduleId, ScheduleName, Revision, PlanStart, PlanEnd, Term, Progress As String

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            Dim SmSession As ISmSession = SessionUtility.SmSession
            Dim coid As String() = Request.QueryString("coid").Split(","c)
            Dim Schedule As ISmObject = SmSession.ObjectStore.RetrieveObject(CShort(coid(0)), CInt(coid(1)))
            If Not CheckAuthorization(SmSession, Schedule, 2) Then
                Throw New Exception(SmartProjectGetTranslatedMessage(MyNlsUtility, "AUTHORIZATION.ALERTMSG", "You do not have permission. Contact system administrator."))
            End If
            ScheduleId = Server.HtmlEncode(Schedule.Data.ValueAsString(GetRealName(SmSession, "PMS_ID")))
            ScheduleName = Server.HtmlEncode(Schedule.Data.ValueAsString(GetRealName(SmSession, "PMS_NAME")))
            Revision = Server.HtmlEncode(Schedule.Data.ValueAsString("REVISION"))
            PlanStart = Day(Schedule, "CN_PLAN_START")
            PlanEnd = Day(Schedule, "CN_PLAN_END")
            Term = Schedule.Data.ValueAsString("CN_TERM")
            Progress = Schedule.Data.ValueAsString("CN_PROGRESS")
        Catch ex As Exception
            SmShowAlert(Me.Page, ex)
        End Try
    End Sub

    Private Shared Function Day(ByVal Obj As ISmObject, ByVal Name As String) As String
        If Obj.Data.ValueAsDate(Name) = 0 Then Return ""
        Return Date.FromOADate(Obj.Data.ValueAsDate(Name)).ToString("yyyy-MM-dd")
    End Function

End Class
