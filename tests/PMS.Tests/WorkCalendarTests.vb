Imports SmarTeam.Std.Foundation
Imports SmarTeam.Std.Interop.SmarTeam.SmApplic

' PMSModule's work-calendar dates, asked of the database's get_end_date, GET_START_DATE and get_duration
' for project PRJ-101 (52) over the sample calendar of 004_PMS/db/01_pms.sql: in February to April 2024
' every Saturday and Sunday is off, and Friday 1 March is a holiday. Working days count inclusively.
Public Class WorkCalendarTests

    Public Sub New()
        FreshDatabase()
    End Sub

    <Fact>
    Public Sub DatesAndDurationsSkipWeekendsAndHolidays()
        Dim S As ISmSession = SessionUtility.SmSession
        ' Five working days from Wednesday 28 February: 28, 29 February, then (1-3 March off) 4, 5, 6 March.
        Assert.Equal(#3/6/2024#, GetEndDateAsDate(S, 52, "2024-02-28", "5"))
        Assert.Equal(#3/6/2024#, Date.FromOADate(GetEndDateAsDouble(S, 52, #2/28/2024#, 5)))
        ' Three working days that end on Monday 4 March: 4 March, 29 and 28 February.
        Assert.Equal(#2/28/2024#, Date.FromOADate(GetStartDateAsDouble(S, 52, #3/4/2024#, 3)))
        ' Thursday 29 February to Tuesday 5 March: 29 February, 4 and 5 March.
        Assert.Equal(3.0F, PMSModule.GetDuration(S, 52, #2/29/2024#, #3/5/2024#))
        Assert.Equal(3.0F, GetDurationAsSingle(S, 52, "2024-02-29", "2024-03-05"))
    End Sub

    ' The calendar page marks a half day off with YES_NO 0.5: half of it is worked.
    <Fact>
    Public Sub AHalfDayOffCountsHalf()
        Dim S As ISmSession = SessionUtility.SmSession
        Using Kept("off_day")
            Sql("insert into off_day (project_object_id, off_day, yes_no, description) values (0, @p0, 0.5, 'Half day')", #4/3/2024#)
            ' Monday 1 to Friday 5 April with Wednesday 3 April half off.
            Assert.Equal(4.5F, PMSModule.GetDuration(S, 52, #4/1/2024#, #4/5/2024#))
            Assert.Equal(#4/5/2024#, Date.FromOADate(GetEndDateAsDouble(S, 52, #4/1/2024#, 4.5F)))
            ' The fifth working day is done on the next Monday.
            Assert.Equal(#4/8/2024#, Date.FromOADate(GetEndDateAsDouble(S, 52, #4/1/2024#, 5)))
            Assert.Equal(#4/1/2024#, Date.FromOADate(GetStartDateAsDouble(S, 52, #4/5/2024#, 4.5F)))
        End Using
    End Sub

End Class
