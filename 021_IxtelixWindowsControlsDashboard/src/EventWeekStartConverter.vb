''' <summary>
''' Left position of an event when the header shows days (or parts of days): the time from the
''' first shown day to the event's start in time units (a day, or the DaySubdivision's half or
''' quarter day), times the column width. With ShowOnlyWorkingDays, weekends take no room.
''' </summary>
Friend NotInheritable Class EventWeekStartConverter

    Private Sub New()
    End Sub

    ''' <summary>
    ''' 0 for an event that starts on or before the first shown day (it is cropped there) or lies
    ''' outside the shown days. timeUnit must be non-zero.
    ''' </summary>
    Friend Shared Function CalculateLeftMargin(startTimeVisualized As DateTime, endTimeVisualized As DateTime, fromDate As DateTime, toDate As DateTime, columnWidth As Double, timeUnit As TimeSpan, showOnlyWorkingDays As Boolean) As Double
        Dim startDay As Date = startTimeVisualized.Date
        If showOnlyWorkingDays Then
            If DayCalculationsHelper.IsWeekendDay(startDay) Then startDay = DayCalculationsHelper.GetNextMonday(startDay)
            If DayCalculationsHelper.IsWeekendDay(fromDate) Then fromDate = DayCalculationsHelper.GetNextMonday(fromDate)
        End If

        If fromDate <= startDay OrElse toDate <= startDay OrElse fromDate >= endTimeVisualized.Date.AddDays(1) Then Return 0

        Dim span As TimeSpan = fromDate - startDay
        If showOnlyWorkingDays Then
            ' Example: from Friday to the following Tuesday 06:00, Saturday and Sunday drop out,
            ' leaving 2 days and 6 hours.
            Dim day As Date = startDay
            While day < fromDate.Date
                If DayCalculationsHelper.IsWeekendDay(day) Then span -= TimeSpan.FromDays(1)
                day = day.AddDays(1)
            End While
        End If
        Return span.TotalSeconds / timeUnit.TotalSeconds * columnWidth
    End Function

End Class
