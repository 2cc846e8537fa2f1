''' <summary>
''' Date arithmetic of the timelines. The shown part of a day runs from dailyStartTimeShown to the
''' end of the hour that starts at dailyEndTimeShown: 08:00 and 17:00 show 08:00 to 18:00.
''' </summary>
Friend Module DayCalculationsHelper

    Friend Function IsWeekendDay(day As Date) As Boolean
        Return day.DayOfWeek = DayOfWeek.Saturday OrElse day.DayOfWeek = DayOfWeek.Sunday
    End Function

    ''' <summary>
    ''' The first Monday after day (midnight); a Saturday or Sunday gives the following Monday.
    ''' </summary>
    Friend Function GetNextMonday(day As Date) As Date
        Dim result As Date = day.Date.AddDays(1)
        While result.DayOfWeek <> DayOfWeek.Monday
            result = result.AddDays(1)
        End While
        Return result
    End Function

    ''' <summary>
    ''' The last Friday before day (midnight); a Saturday or Sunday gives the Friday before.
    ''' </summary>
    Friend Function GetLastFriday(day As Date) As Date
        Dim result As Date = day.Date.AddDays(-1)
        While result.DayOfWeek <> DayOfWeek.Friday
            result = result.AddDays(-1)
        End While
        Return result
    End Function

    ''' <summary>
    ''' The day of value at the given time: (Tuesday 15:20, 08:00) gives Tuesday 08:00.
    ''' </summary>
    Friend Function AddTimeToStartOfDay(value As DateTime, time As TimeSpan) As DateTime
        Return value.Date.Add(time)
    End Function

    ''' <summary>
    ''' An event starting before the shown hours starts at the first shown hour of its day, one
    ''' starting after them at the first shown hour of the next day.
    ''' </summary>
    Friend Function GetCorrectedEventFromDate(fromDate As DateTime, dailyStartTimeShown As TimeSpan, dailyEndTimeShown As TimeSpan) As DateTime
        If fromDate.TimeOfDay < dailyStartTimeShown Then Return AddTimeToStartOfDay(fromDate, dailyStartTimeShown)
        If fromDate.TimeOfDay >= dailyEndTimeShown.Add(TimeSpan.FromHours(1)) Then Return AddTimeToStartOfDay(fromDate.AddDays(1), dailyStartTimeShown)
        Return fromDate
    End Function

    ''' <summary>
    ''' An event ending after the shown hours ends with the last shown hour of its day, one ending
    ''' before them at midnight, so that only the days before count.
    ''' </summary>
    Friend Function GetCorrectedEventToDate(toDate As DateTime, dailyStartTimeShown As TimeSpan, dailyEndTimeShown As TimeSpan) As DateTime
        Dim dayEnd As TimeSpan = dailyEndTimeShown.Add(TimeSpan.FromHours(1))
        If toDate.TimeOfDay > dayEnd Then Return AddTimeToStartOfDay(toDate, dayEnd)
        If toDate.TimeOfDay < dailyStartTimeShown Then Return toDate.Date
        Return toDate
    End Function

    ''' <summary>
    ''' False when the corrected event has no shown time left (it lies within hidden hours) or
    ''' lies wholly before or after the visualized days.
    ''' </summary>
    Friend Function AreEventDatesValid(startTimeVisualized As DateTime, endTimeVisualized As DateTime, fromDate As DateTime, toDate As DateTime, dailyStartTimeShown As TimeSpan, dailyEndTimeShown As TimeSpan) As Boolean
        If fromDate >= toDate Then Return False
        If toDate <= AddTimeToStartOfDay(startTimeVisualized, dailyStartTimeShown) Then Return False
        If fromDate >= AddTimeToStartOfDay(endTimeVisualized, dailyEndTimeShown.Add(TimeSpan.FromHours(1))) Then Return False
        Return True
    End Function

End Module
