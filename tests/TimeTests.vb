Imports Xunit

Public Class TimeTests

    Private Shared Function At(ByVal text As String) As Scenario.TTime
        Return New Scenario.TTime(DateTime.Parse(text))
    End Function

    <Fact>
    Public Sub OrdersSubtractsAndFormatsTimes()
        Dim earlier As Scenario.TTime = At("2026-12-15 08:00:00")
        Dim later As Scenario.TTime = At("2026-12-16 07:59:59")
        ' The operators compare the full date and time, not only the time of day.
        Assert.True(earlier < later AndAlso later > earlier AndAlso earlier <> later AndAlso earlier <= earlier)
        Assert.False(later < earlier OrElse earlier = later)
        ' Subtraction returns seconds: from 15 Dec 08:00:00 to 16 Dec 07:59:59 is 86400 - 1 =
        ' 86399, and swapping the operands flips the sign.
        Assert.Equal(86399L, later - earlier)
        Assert.Equal(-86399L, earlier - later)
        Assert.Equal("2026-12-15 08:00:00", earlier.ToString())
        Assert.Equal("Weekly, 2026-12-15 08:00:00", New Scenario.TDate(Scenario.EDate.Weekly, earlier).ToString())
    End Sub

    <Fact>
    Public Sub IsDueOnlyWhenTheScheduleMatches()
        Dim schedule As Scenario.TTime = At("2026-12-14 08:00:00")
        ' 14 Dec 2026 is a Monday: daily matches any date at 08:00:00 exactly, weekly only on
        ' Mondays, and monthly only on the 14th.
        Assert.True(schedule.ReadyForDaily(At("2026-12-20 08:00:00")))
        Assert.False(schedule.ReadyForDaily(At("2026-12-14 08:00:01")))
        Assert.True(schedule.ReadyForWeekly(At("2026-12-21 08:00:00")))
        Assert.False(schedule.ReadyForWeekly(At("2026-12-22 08:00:00")))
        Assert.True(schedule.ReadyForMothly(At("2027-03-14 08:00:00")))
        Assert.False(schedule.ReadyForMothly(At("2027-03-15 08:00:00")))
    End Sub

    <Fact>
    Public Sub GivesTheSecondsToTheNextRun()
        Dim monday As Scenario.TTime = At("2026-12-14 08:00:00")
        Assert.Equal(82800L, monday.DailyDiff(At("2026-12-20 09:00:00")))
        ' When now equals the scheduled time, the next run is a full day away rather than 0
        ' seconds.
        Assert.Equal(86400L, monday.DailyDiff(At("2026-12-20 08:00:00")))
        ' From Wednesday 07:00 to Monday 08:00 is 5 days and 1 hour, which is 435600 seconds.
        Assert.Equal(435600L, monday.WeeklyDiff(At("2026-12-16 07:00:00")))
        Assert.Equal(601200L, monday.WeeklyDiff(At("2026-12-21 09:00:00")))
        Assert.Equal(604800L, monday.WeeklyDiff(At("2026-12-21 08:00:00")))
        Dim fifteenth As Scenario.TTime = At("2026-12-15 08:00:00")
        Assert.Equal(2592000L, fifteenth.MonthlyDiff(At("2026-12-16 08:00:00")))
        Assert.Equal(435600L, fifteenth.MonthlyDiff(At("2027-02-10 07:00:00")))
        Assert.Equal(2678400L, fifteenth.MonthlyDiff(At("2026-12-15 08:00:00")))
        ' November has no 31st, so from 5 Nov the next run is 31 Dec, 25 + 31 = 56 days, which is
        ' 4838400 seconds, rather than 30 Nov.
        Assert.Equal(4838400L, At("2026-12-31 08:00:00").MonthlyDiff(At("2026-11-05 08:00:00")))
    End Sub

End Class
