Imports Ixtelix.Windows.Controls.Dashboard
Imports Xunit

''' <summary>
''' The date arithmetic that places events on the dashboard's timelines. The subdivision widths
''' and time units themselves are set in HeaderControl (WPF, not run under Mono); here the time
''' unit of a DaySubdivision (a day divided by its value) places events in the week layout.
''' </summary>
Public Class TimelineArithmeticTests

    Private Shared ReadOnly Monday As New Date(2024, 3, 4)

    Private Shared Function DayUnit(subdivision As DaySubdivision) As TimeSpan
        Return TimeSpan.FromTicks(TimeSpan.FromDays(1).Ticks \ CInt(subdivision))
    End Function

    <Fact>
    Public Sub WeekLayoutPlacesEventsInSubdividedDayUnits()
        ' Wednesday 06:00 is 2.25 days after Monday: 2.25 columns per day, 4.5 halves, 9 quarters.
        Dim start As Date = Monday.AddDays(2).AddHours(6)
        Dim margin = Function(s As DaySubdivision) EventWeekStartConverter.CalculateLeftMargin(Monday, Monday.AddDays(6), start, start.AddHours(3), 100, DayUnit(s), False)
        Assert.Equal(225.0, margin(DaySubdivision.None), 6)
        Assert.Equal(450.0, margin(DaySubdivision.Half), 6)
        Assert.Equal(900.0, margin(DaySubdivision.Quarter), 6)

        ' An event starting before the first shown day is cropped to the left edge.
        Assert.Equal(0.0, EventWeekStartConverter.CalculateLeftMargin(Monday, Monday.AddDays(6), Monday.AddDays(-1), Monday.AddHours(5), 100, DayUnit(DaySubdivision.None), False))
    End Sub

    <Fact>
    Public Sub WorkingDaysOnlySkipsTheWeekend()
        ' Friday before to the following Tuesday 12:00: Saturday and Sunday take no room.
        Dim friday As Date = Monday.AddDays(-3)
        Dim tuesdayNoon As Date = Monday.AddDays(1).AddHours(12)
        Assert.Equal(250.0, EventWeekStartConverter.CalculateLeftMargin(friday, Monday.AddDays(4), tuesdayNoon, tuesdayNoon.AddHours(1), 100, DayUnit(DaySubdivision.None), True), 6)
        ' A visible range starting on Saturday starts on Monday; a Sunday event goes to Monday.
        Assert.Equal(0.0, EventWeekStartConverter.CalculateLeftMargin(Monday.AddDays(-2), Monday.AddDays(4), Monday.AddDays(-1), Monday.AddDays(-1).AddHours(2), 100, DayUnit(DaySubdivision.None), True))
        Assert.Equal(Monday, DayCalculationsHelper.GetNextMonday(Monday.AddDays(-2)))
        Assert.Equal(friday, DayCalculationsHelper.GetLastFriday(Monday.AddDays(-1)))
    End Sub

    <Fact>
    Public Sub EventTimesAreMovedIntoTheShownHours()
        Dim eight As TimeSpan = TimeSpan.FromHours(8), seventeen As TimeSpan = TimeSpan.FromHours(17)
        ' Shown hours 08:00-17:00 cover 08:00 to 18:00.
        Assert.Equal(Monday.AddHours(8), DayCalculationsHelper.GetCorrectedEventFromDate(Monday.AddHours(5), eight, seventeen))
        Assert.Equal(Monday.AddDays(1).AddHours(8), DayCalculationsHelper.GetCorrectedEventFromDate(Monday.AddHours(19), eight, seventeen))
        Assert.Equal(Monday.AddHours(18), DayCalculationsHelper.GetCorrectedEventToDate(Monday.AddHours(20), eight, seventeen))
        Assert.Equal(Monday.AddHours(10), DayCalculationsHelper.GetCorrectedEventToDate(Monday.AddHours(10), eight, seventeen))

        ' An event wholly in the hidden evening hours has nothing left to show.
        Dim fromDate = DayCalculationsHelper.GetCorrectedEventFromDate(Monday.AddHours(19), eight, seventeen)
        Dim toDate = DayCalculationsHelper.GetCorrectedEventToDate(Monday.AddHours(21), eight, seventeen)
        Assert.False(DayCalculationsHelper.AreEventDatesValid(Monday, Monday.AddDays(4), fromDate, toDate, eight, seventeen))
        Assert.True(DayCalculationsHelper.AreEventDatesValid(Monday, Monday.AddDays(4), Monday.AddHours(9), Monday.AddHours(10), eight, seventeen))
        ' Wholly after the last shown day.
        Assert.False(DayCalculationsHelper.AreEventDatesValid(Monday, Monday.AddDays(4), Monday.AddDays(5).AddHours(9), Monday.AddDays(5).AddHours(10), eight, seventeen))
    End Sub

    Private Class AnEvent
        Implements ISchedulableEvent
        Public Sub New(fromHour As Double, toHour As Double)
            FromDate = Monday.AddHours(fromHour)
            ToDate = Monday.AddHours(toHour)
        End Sub
        Public ReadOnly Property FromDate As Date Implements ISchedulableEvent.FromDate
        Public ReadOnly Property ToDate As Date Implements ISchedulableEvent.ToDate
        Public ReadOnly Property DisplayText As String = "" Implements ISchedulableEvent.DisplayText
    End Class

    <Fact>
    Public Sub DailyCellsHoldTheRowsEventsOfTheirSlot()
        ' Slots 08:00, 09:00 and 10:00; the last runs an hour, like the one before it.
        Dim headers = {8, 9, 10}.Select(Function(h) New Header(Monday.AddHours(h))).ToList
        Dim across As New AnEvent(8.5, 9.5), before As New AnEvent(7, 8), atNine As New AnEvent(9, 9), late As New AnEvent(10.5, 11), after As New AnEvent(11, 12)
        Dim cells = Header.CellsFor(headers, {across, before, atNine, late, after})
        Assert.Equal(headers.Select(Function(h) h.HeaderTime), cells.Select(Function(c) c.HeaderTime))
        Assert.Equal(New ISchedulableEvent() {across}, cells(0).Items)
        Assert.Equal(New ISchedulableEvent() {across, atNine}, cells(1).Items)
        Assert.Equal(New ISchedulableEvent() {late}, cells(2).Items)
    End Sub

End Class
