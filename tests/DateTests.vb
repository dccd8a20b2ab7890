''' <summary>
''' The date calculations that place bars: PreciseDateAdd and PreciseDateDiff, PreciseDateFloor and
''' PreciseDateCeiling.
''' </summary>
Public Class DateTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit makes a new DateTests for each test, so each test gets its own shown Host, closed
    ''' again through Dispose.
    ''' </summary>
    Private ReadOnly H As New Host
    ''' <summary>
    ''' Field initializers run in order, so H already exists when V reads it.
    ''' </summary>
    Private ReadOnly V As TimeView = H.View

    Public Sub Dispose() Implements IDisposable.Dispose
        H.Dispose()
    End Sub

    ''' <summary>
    ''' For a fixed interval the expected date is Start plus Number times the interval's length; 1.5
    ''' hours is 5400 seconds, giving 12:00.
    ''' </summary>
    <Fact> Public Sub FixedIntervalsAddAndMeasureByTheirLengthInSeconds()
        Dim Start As Date = #1/3/2001 10:30:00 AM#
        For Each Fixed In {(DateInterval.Minute, 60), (DateInterval.Hour, 3600), (DateInterval.Day, 86400), (DateInterval.WeekOfYear, 604800)}
            For Each Number As Double In {1.5, -1.5}
                Dim Later As Date = Start.AddSeconds(Number * Fixed.Item2)
                Assert.Equal(Later, V.PreciseDateAdd(Fixed.Item1, Number, Start))
                Assert.Equal(Number, V.PreciseDateDiff(Fixed.Item1, Start, Later))
            Next
        Next
        ' Seconds are checked with a whole count of -90.
        Assert.Equal(Start.AddSeconds(-90), V.PreciseDateAdd(DateInterval.Second, -90, Start))
        Assert.Equal(90.0, V.PreciseDateDiff(DateInterval.Second, Start, Start.AddSeconds(90)))
    End Sub

    <Fact> Public Sub CalendarIntervalsScaleAFractionByTheRealLengthOfItsPeriod()
        ' January 2001 has 31 days, so half a month is 15.5 days, ending at 16 Jan 12:00; February
        ' has 28, so half is 14 days, ending on 15 Feb.
        Assert.Equal(#1/16/2001 12:00:00 PM#, V.PreciseDateAdd(DateInterval.Month, 0.5, #1/1/2001#))
        Assert.Equal(#2/15/2001#, V.PreciseDateAdd(DateInterval.Month, 0.5, #2/1/2001#))
        ' A quarter of January's 31 days is 7.75 days, so going back from 16 Jan ends on 8 Jan
        ' 06:00.
        Assert.Equal(#1/8/2001 6:00:00 AM#, V.PreciseDateAdd(DateInterval.Month, -0.25, #1/16/2001#))
        ' One whole month reaches 1 Feb, and a quarter of February's 28 days adds 7 more.
        Assert.Equal(#2/8/2001#, V.PreciseDateAdd(DateInterval.Month, 1.25, #1/1/2001#))
        Assert.Equal(#2/28/2001 1:09:41 PM#, V.PreciseDateAdd(DateInterval.Month, 1.5, #1/16/2001#))
        ' Stepping back half a month from 1 Mar measures February: 14 days back gives 15 Feb.
        Assert.Equal(#2/15/2001#, V.PreciseDateAdd(DateInterval.Month, -0.5, #3/1/2001#))
        ' The first quarter of 2001 has 90 days, and half of it, 45 days, ends on 15 Feb.
        Assert.Equal(#2/15/2001#, V.PreciseDateAdd(DateInterval.Quarter, 0.5, #1/1/2001#))
        ' 2001 has 365 days, so half a year is 182.5 days, and 2 Jul plus 182.5 days is 31 Dec
        ' 12:00.
        Assert.Equal(#12/31/2001 12:00:00 PM#, V.PreciseDateAdd(DateInterval.Year, 0.5, #7/2/2001#))
        ' 2004 is a leap year: half of 366 days is 183 days, which lands on 2 Jul.
        Assert.Equal(#7/2/2004#, V.PreciseDateAdd(DateInterval.Year, 0.5, #1/1/2004#))
        Assert.Equal(1.0, V.PreciseDateDiff(DateInterval.Month, #2/1/2001#, #3/1/2001#))
        ' 15 days of a 31-day January, compared to 9 decimal places.
        Assert.Equal(15 / 31, V.PreciseDateDiff(DateInterval.Month, #1/1/2001#, #1/16/2001#), 9)
        Assert.Equal(1.0, V.PreciseDateDiff(DateInterval.Quarter, #4/1/2001#, #7/1/2001#))
        ' An end before the start gives a negative count.
        Assert.Equal(-1.0, V.PreciseDateDiff(DateInterval.Year, #7/2/2002#, #7/2/2001#))
    End Sub

    ''' <summary>
    ''' Adding and then measuring must give back the number to within 0.00001, for starts both
    ''' inside a month and on its first day.
    ''' </summary>
    <Fact> Public Sub CalendarAddAndDiffUndoEachOtherForwardsAndBackwards()
        For Each Interval As DateInterval In {DateInterval.Month, DateInterval.Quarter, DateInterval.Year}
            For Each Start As Date In {#1/16/2001#, #3/1/2001#}
                For Each Number As Double In {0.3, 1.8, 2.25, -0.3, -1.8, -2.25}
                    Dim Reached As Date = V.PreciseDateAdd(Interval, Number, Start)
                    Assert.True(Math.Abs(Number - V.PreciseDateDiff(Interval, Start, Reached)) < 0.00001, Interval.ToString() & " " & Start & " " & Number & " reached " & Reached)
                Next
            Next
        Next
    End Sub

    <Fact> Public Sub FloorAndCeilingFindTheIntervalBoundaries()
        Dim Wednesday As Date = #1/3/2001 10:30:15 AM#
        Assert.Equal(Wednesday, V.PreciseDateFloor(DateInterval.Second, Wednesday))
        Assert.Equal(#1/3/2001 10:30:00 AM#, V.PreciseDateFloor(DateInterval.Minute, Wednesday))
        Assert.Equal(#1/3/2001 10:00:00 AM#, V.PreciseDateFloor(DateInterval.Hour, Wednesday))
        Assert.Equal(#1/3/2001#, V.PreciseDateFloor(DateInterval.Day, Wednesday))
        ' 3 Jan 2001 is a Wednesday, and the week floor goes back to the Sunday before.
        Assert.Equal(#12/31/2000#, V.PreciseDateFloor(DateInterval.WeekOfYear, Wednesday))
        Assert.Equal(#1/1/2001#, V.PreciseDateFloor(DateInterval.Month, Wednesday))
        Assert.Equal(#4/1/2001#, V.PreciseDateFloor(DateInterval.Quarter, #5/20/2001 8:00:00 AM#))
        Assert.Equal(#1/1/2001#, V.PreciseDateFloor(DateInterval.Year, #5/20/2001#))

        Assert.Equal(#1/3/2001 11:00:00 AM#, V.PreciseDateCeiling(DateInterval.Hour, Wednesday))
        ' A date already on a boundary is its own ceiling.
        Assert.Equal(#1/3/2001 10:00:00 AM#, V.PreciseDateCeiling(DateInterval.Hour, #1/3/2001 10:00:00 AM#))
        Assert.Equal(#7/1/2001#, V.PreciseDateCeiling(DateInterval.Quarter, #5/20/2001#))
    End Sub

End Class
