Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic

' PMSModule's cost and roll-up over the sample schedule of 004_PMS/db/01_pms.sql (project PRJ-101, 52):
'   101 Front Bumper Development (schedule)  04.03-29.03  20 days  progress 38  cost 2400  budget 8000
'     102 01   Planning        weight 40  04.03-15.03  progress 75  cost 1800  budget 3000
'       104 0101 Requirements  weight 50  04.03-08.03  progress 100 cost 1000  budget 1000  actual 04.03-08.03
'       105 0102 Concept design weight 50 11.03-15.03  progress 50  cost 800   budget 2000  actual from 11.03
'     103 02   Design          weight 60  18.03-29.03  progress 14  cost 600   budget 5000
'       106 0201 Detail design weight 70  18.03-29.03  progress 20  cost 600   budget 4000  actual from 18.03
'       107 0202 Design review weight 30  25.03-29.03  progress 0   cost 0     budget 1000
' 105's engineers: pms_eng1 (daily rate 200) and pms_eng2 (180) at 50 % each; 106's: pms_eng2 at 100 %.
' Saturdays, Sundays and 1 March are off.
Public Class RollUpTests

    Public Sub New()
        FreshDatabase()
    End Sub

    Private Shared Function Day(ByVal T As ISmObject, ByVal Name As String) As Date
        Return Date.FromOADate(T.Data.ValueAsDate(Name))
    End Function

    ' As the engineers page does after saving a task's engineers: the task's cost from its engineers,
    ' then the roll-up of progress, dates, cost and budget to its parents and the schedule's phase.
    <Fact>
    Public Sub ATasksCostAndProgressRollUpTheTree()
        Dim S As ISmSession = SessionUtility.SmSession
        Using Kept("tn_pms", "tn_task", "tn_schedule")
            ' Concept design: done to 80 % from 11.03 to Friday 15.03 (5 working days); its plan runs
            ' on to Tuesday 19.03.
            Dim T As ISmObject = Task(105)
            T.Data.Value("CN_PROGRESS") = 80
            T.Data.ValueAsDate("CN_RESULT_END") = #3/15/2024#.ToOADate()
            T.Data.ValueAsDate("CN_PLAN_END") = #3/19/2024#.ToOADate()
            T.UpdateEx(S.ObjectStore.DefaultBehavior.Clone())

            ' Each engineer: 5 days x 80 % x 50 % x daily rate: 5*80*50*200/10000 + 5*80*50*180/10000.
            Update_Cost(S, T)
            T = Task(105)
            Assert.Equal(760D, CDec(T.Data.Value("CN_LABOR_COST")))
            Assert.Equal(760D, CDec(T.Data.Value("CN_COST")))

            Assert.Equal(0, Propagation2(S, T, T.ClassId))
            ' Planning: 04.03-19.03 = 12 working days, progress 50*100% + 50*80% = 90, cost 1000 + 760.
            Dim Planning As ISmObject = Task(102)
            Assert.Equal(#3/4/2024#, Day(Planning, "CN_PLAN_START"))
            Assert.Equal(#3/19/2024#, Day(Planning, "CN_PLAN_END"))
            Assert.Equal(#3/4/2024#, Day(Planning, "CN_RESULT_START"))
            Assert.Equal(#3/15/2024#, Day(Planning, "CN_RESULT_END"))
            Assert.Equal(12D, CDec(Planning.Data.Value("CN_TERM")))
            Assert.Equal(90D, CDec(Planning.Data.Value("CN_PROGRESS")))
            Assert.Equal(1760D, CDec(Planning.Data.Value("CN_COST")))
            Assert.Equal(3000D, CDec(Planning.Data.Value("CN_BUDGET")))
            ' The schedule, from Planning's new values: progress 40*90% + 60*14% = 44.4, rounded; cost
            ' 1760 + 600; its actual end the latest of its children's.
            Dim Schedule As ISmObject = Task(101)
            Assert.Equal(#3/4/2024#, Day(Schedule, "CN_PLAN_START"))
            Assert.Equal(#3/29/2024#, Day(Schedule, "CN_PLAN_END"))
            Assert.Equal(#3/15/2024#, Day(Schedule, "CN_RESULT_END"))
            Assert.Equal(20D, CDec(Schedule.Data.Value("CN_TERM")))
            Assert.Equal(44D, CDec(Schedule.Data.Value("CN_PROGRESS")))
            Assert.Equal(2360D, CDec(Schedule.Data.Value("CN_COST")))
            Assert.Equal(8000D, CDec(Schedule.Data.Value("CN_BUDGET")))
            ' Planning is WBS 01, the schedule's first phase (pl).
            Assert.Equal(#3/19/2024#, Day(Schedule, "CN_PLAN_PL_E"))
            Assert.Equal(#3/15/2024#, Day(Schedule, "CN_ACTUAL_PL_E"))
        End Using
    End Sub

    ' A task right under the schedule is its own phase: its dates go to the schedule's phase columns.
    <Fact>
    Public Sub ATaskRightUnderTheScheduleRollsUpIntoItsOwnPhase()
        Dim S As ISmSession = SessionUtility.SmSession
        Using Kept("tn_pms", "tn_schedule")
            Sql("update tn_schedule set cn_plan_cd_s = null, cn_plan_cd_e = null where object_id = 101")
            Dim Design As ISmObject = Task(103)
            Assert.Equal(0, Propagation2(S, Design, Design.ClassId))
            Dim Schedule As ISmObject = Task(101)
            ' Design is WBS 02, the second phase (cd).
            Assert.Equal(#3/18/2024#, Day(Schedule, "CN_PLAN_CD_S"))
            Assert.Equal(#3/29/2024#, Day(Schedule, "CN_PLAN_CD_E"))
        End Using
    End Sub

    ' PropagationWeb on the schedule, which has no parent to roll up into: nothing to do, as in
    ' Propagation2.
    <Fact>
    Public Sub PropagationWebOnAnObjectWithNoParentsReturnsOne()
        Dim S As ISmSession = SessionUtility.SmSession
        Dim Script As New Text.StringBuilder
        Using Kept("tn_pms", "tn_schedule")
            Assert.Equal(1, PropagationWeb(S, Task(101), 411, Script, 0))
        End Using
        Assert.Equal("", Script.ToString())
    End Sub

    ' The labor cost is only worked out from both actual dates; without them the stored one stays.
    ' A negative additional cost is stored as 0; the cost is labor plus additional cost.
    <Fact>
    Public Sub UpdateCostNeedsBothActualDatesAndNoNegativeAdditionalCost()
        Dim S As ISmSession = SessionUtility.SmSession
        Using Kept("tn_pms", "tn_task")
            ' Detail design: actual start, no actual end.
            Dim T As ISmObject = Task(106)
            T.Data.Value("CN_ADDITIONAL_COST") = 150
            Update_Cost(S, T)
            T = Task(106)
            Assert.Equal(600D, CDec(T.Data.Value("CN_LABOR_COST")))
            Assert.Equal(750D, CDec(T.Data.Value("CN_COST")))
            ' Design review: actual end, no actual start.
            T = Task(107)
            T.Data.Value("CN_PROGRESS") = 10
            T.Data.ValueAsDate("CN_RESULT_END") = #3/29/2024#.ToOADate()
            T.Data.Value("CN_ADDITIONAL_COST") = -50
            Update_Cost(S, T)
            T = Task(107)
            Assert.Equal(0D, CDec(T.Data.Value("CN_LABOR_COST")))
            Assert.Equal(0D, CDec(T.Data.Value("CN_ADDITIONAL_COST")))
            Assert.Equal(0D, CDec(T.Data.Value("CN_COST")))
        End Using
    End Sub

End Class
