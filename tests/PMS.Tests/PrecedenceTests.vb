Imports System.Text
Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic

' MyPMSModule's precedence over the sample schedule of 004_PMS/db/01_pms.sql (project PRJ-101, 52):
'   104 Requirements   04.03-08.03  5 days
'   105 Concept design 11.03-15.03  5 days   follows 104 FS
'   106 Detail design  18.03-29.03 10 days   follows 105 FS and 104 SS
'   107 Design review  25.03-29.03  5 days   follows 106 FF and 104 SF
' under 102 Planning (01) and 103 Design (02) of schedule 101; Saturdays, Sundays and 1 March are off.
Public Class PrecedenceTests

    Public Sub New()
        FreshDatabase()
    End Sub

    ' The task saved with new plan dates, as the scheduling page saves it before it propagates.
    Private Shared Function Moved(ByVal Id As Integer, ByVal Start As Date, ByVal Finish As Date) As ISmObject
        Dim T As ISmObject = Task(Id)
        T.Data.ValueAsDate("CN_PLAN_START") = Start.ToOADate()
        T.Data.ValueAsDate("CN_PLAN_END") = Finish.ToOADate()
        T.UpdateEx(SessionUtility.SmSession.ObjectStore.DefaultBehavior.Clone())
        Return T
    End Function

    Private Shared Function Plan(ByVal Id As Integer) As String
        Dim T As ISmObject = Task(Id)
        Return Date.FromOADate(T.Data.ValueAsDate("CN_PLAN_START")).ToString("yyyy-MM-dd") & ".." & Date.FromOADate(T.Data.ValueAsDate("CN_PLAN_END")).ToString("yyyy-MM-dd")
    End Function

    Private Shared Function Propagate(ByVal Changed As ISmObject, ByRef Counter As Integer) As String
        Dim S As ISmSession = SessionUtility.SmSession
        Dim Sb As New StringBuilder
        PropergationTreeAdd(S, S.ObjectStore.NewSimpleQuery(), 52, Changed, S.ObjectStore.DefaultBehavior.Clone(), Sb, Counter)
        Return Sb.ToString()
    End Function

    <Fact>
    Public Sub MovingATaskPushesItsSuccessorsDownTheChain()
        Using Kept("tn_pms", "tn_schedule")
            Dim Counter As Integer = 0
            ' 104 now ends on Tuesday 12 March: 105 (FS) starts the day after and takes its 5 days, which
            ' pushes 106 (FS) to start after it and take its 10, which pushes the end of 107 (FF) out with
            ' it. 104's start (6 March) stays before 106's start (SS) and 107's end (SF): neither is pulled
            ' back. Each pushed task's line is followed by those of its parents that have a WBS code (the
            ' schedule has none), rolled up anew.
            Dim Script As String = Propagate(Moved(104, #3/6/2024#, #3/12/2024#), Counter)
            Assert.Equal("2024-03-13..2024-03-19", Plan(105))
            Assert.Equal("2024-03-20..2024-04-02", Plan(106))
            Assert.Equal("2024-03-27..2024-04-02", Plan(107))
            Assert.Equal("arrPrecInfo[0] = new Array(105,5.0,'2024-03-13','2024-03-19');" &
                         "arrPrecInfo[1] = new Array(102,10.0,'2024-03-06','2024-03-19');" &
                         "arrPrecInfo[2] = new Array(106,10.0,'2024-03-20','2024-04-02');" &
                         "arrPrecInfo[3] = new Array(103,10.0,'2024-03-20','2024-04-02');" &
                         "arrPrecInfo[4] = new Array(107,5.0,'2024-03-27','2024-04-02');" &
                         "arrPrecInfo[5] = new Array(103,10.0,'2024-03-20','2024-04-02');", Script)
            Assert.Equal(6, Counter)
        End Using
    End Sub

    ' 107 (5 days, 25.03-29.03) follows 106 by each relation in turn: 106 moved earlier leaves it
    ' where it is; 106 moved to 01.04-12.04 pushes it, its term kept.
    <Theory>
    <InlineData("FS", "2024-04-13..2024-04-19")>
    <InlineData("FF", "2024-04-08..2024-04-12")>
    <InlineData("SS", "2024-04-01..2024-04-05")>
    <InlineData("SF", "2024-03-26..2024-04-01")>
    Public Sub EachRelationPushesTheSuccessorLaterNeverEarlier(ByVal Relation As String, ByVal Pushed As String)
        Using Kept("tn_pms", "tn_schedule", "pms_prectask")
            Sql("update pms_prectask set cn_relation = @p0 where cn_task_id = 107 and cn_reltask_id = 106", Relation)
            Dim Counter As Integer = 0
            Assert.Equal("", Propagate(Moved(106, #3/11/2024#, #3/22/2024#), Counter))
            Assert.Equal("2024-03-25..2024-03-29", Plan(107))
            Dim Script As String = Propagate(Moved(106, #4/1/2024#, #4/12/2024#), Counter)
            Assert.Equal(Pushed, Plan(107))
            Assert.StartsWith("arrPrecInfo[0] = new Array(107,5.0,'" & Pushed.Replace("..", "','") & "');", Script)
        End Using
    End Sub

    ' A task's new dates against its predecessors' rules: 106 follows 105 (ends 15.03) FS and 104
    ' (starts 04.03) SS; 107 follows 106 (ends 29.03) FF and 104 SF. Each broken rule is reported.
    <Fact>
    Public Sub CheckPrecValidationReportsEachBrokenRule()
        Dim S As ISmSession = SessionUtility.SmSession
        Dim FS As String = "Start Date cannot be earlier than End Date(" & CStr(#3/15/2024#) & ") of Releated Task (0102)."
        Dim SS As String = "Start Date of Task cannot be earlier than Start Date (" & CStr(#3/4/2024#) & ") of Releated Task (0101)."
        Dim FF As String = "End Date of Task cannot be earlier than End Date(" & CStr(#3/29/2024#) & ") of Related Task (0201)."
        Dim SF As String = "End Date of Task cannot be earlier than Start Date (" & CStr(#3/4/2024#) & ") of Related Task (0101)."
        Assert.Equal("", CheckPrecValidation(S, Task(106), #3/18/2024#, #3/29/2024#))
        Assert.Equal(FS, CheckPrecValidation(S, Task(106), #3/15/2024#, #3/29/2024#))
        Assert.Equal(FF, CheckPrecValidation(S, Task(107), #3/25/2024#, #3/28/2024#))
        ' Before 104's start both rules of each task are broken, in either order.
        Dim Both As String = CheckPrecValidation(S, Task(106), #3/1/2024#, #3/29/2024#)
        Assert.True(Both = SS & FS Or Both = FS & SS, Both)
        Both = CheckPrecValidation(S, Task(107), #3/1/2024#, #3/1/2024#)
        Assert.True(Both = SF & FF Or Both = FF & SF, Both)
    End Sub

End Class
