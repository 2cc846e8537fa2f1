' Turns an event's start into a WPF Thickness whose left margin places the event on a timeline of
' columns, each column spanning one time unit. Convert unpacks nine bound values, passes them to
' the shared CalculateLeftMargin, which works with DayCalculationsHelper, and asks the bound
' element to measure again. The width converter uses the same date correction and hidden-hours
' arithmetic, so the two stay in step only if both are changed together.
Imports System.Globalization
Imports System.Windows
Imports System.Windows.Data

''' <summary>
''' Standard IMultiValueConverter to convert a day to the position of the start of the event
''' </summary>
Friend Class EventDayStartConverter
    Implements IMultiValueConverter

    ''' <summary>
    ''' Fixed top offset applied to every returned margin.
    ''' </summary>
    Private Const topMargin As Double = 5.0

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        ' Binding order matters: 0-1 are the visible range, 2-3 the daily shown hours, 4-5 the
        ' event's own dates, 6 the column width, 7 the time per column and 8 the element to
        ' re-measure.
        Dim startTimeVisualized As DateTime = CDate(values(0))
        Dim endTimeVisualized As DateTime = CDate(values(1))

        Dim dailyStartTimeShown As TimeSpan = CType(values(2), TimeSpan)
        Dim dailyEndTimeShown As TimeSpan = CType(values(3), TimeSpan)

        Dim trueStartTime As DateTime = CDate(values(4))
        Dim trueEndTime As DateTime = CDate(values(5))
        Dim columnWidth As Double = CDbl(values(6))
        Dim timeUnit As TimeSpan = CType(values(7), TimeSpan)
        Dim uiElement As UIElement = DirectCast(values(8), UIElement)

        Dim leftMargin = CalculateLeftMargin(startTimeVisualized, endTimeVisualized, trueStartTime, trueEndTime, columnWidth, timeUnit, dailyStartTimeShown, dailyEndTimeShown)


        ' A null element is accepted and the margin is still returned.
        If uiElement IsNot Nothing Then
            uiElement.InvalidateMeasure()
        End If

        Return New Thickness(leftMargin, topMargin, 0, 0)
    End Function

    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function

    Friend Shared Function CalculateLeftMargin(startTimeVisualized As DateTime, endTimeVisualized As DateTime, fromDate As DateTime, toDate As DateTime, columnWidth As Double, ByVal timeUnit As TimeSpan, DailyStartTimeShown As TimeSpan, DailyEndTimeShown As TimeSpan) As Double
        ' The event is corrected to the shown hours first, so the validity and crop checks below
        ' compare corrected dates.
        fromDate = DayCalculationsHelper.GetCorrectedEventFromDate(fromDate, DailyStartTimeShown, DailyEndTimeShown)

        toDate = DayCalculationsHelper.GetCorrectedEventToDate(toDate, DailyStartTimeShown, DailyEndTimeShown)

        'check if startTimeVisualized is after toDate --> if so, margin is 0
        If Not DayCalculationsHelper.AreEventDatesValid(startTimeVisualized, endTimeVisualized, fromDate, toDate, DailyStartTimeShown, DailyEndTimeShown) Then
            Return 0
        End If

        'check if we need to crop the left side of the event
        If fromDate <= DayCalculationsHelper.AddTimeToStartOfDay(startTimeVisualized, DailyStartTimeShown) Then
            'start at time 0
            Return 0
        Else
            Dim _leftMargin As Double
            ' The whole day is shown when display starts at midnight and the last shown hour ends
            ' at midnight; DailyEndTimeShown marks the start of that last hour, hence the added
            ' hour.
            If DailyStartTimeShown = TimeSpan.Zero AndAlso DailyEndTimeShown.Add(TimeSpan.FromHours(1)) = TimeSpan.FromDays(1) Then

                ' With a 1-hour unit and 40-wide columns, an event at 06:00 on the first visible
                ' day gives 6 × 40 = 240.
                _leftMargin = (fromDate - startTimeVisualized.Date).TotalSeconds / timeUnit.TotalSeconds * columnWidth
            Else


                ' For shown hours 08:00 to 17:00, the last hour ends at 18:00, so 8 + 6 = 14 hours
                ' are hidden per day.
                Dim dailyTimeHiddenSpan As TimeSpan = DailyStartTimeShown + (TimeSpan.FromDays(1) - DailyEndTimeShown.Add(TimeSpan.FromHours(1)))

                Dim days As Integer = (fromDate.Date - startTimeVisualized.Date).Days
                _leftMargin = (fromDate.Date - startTimeVisualized.Date).TotalSeconds
                _leftMargin -= days * dailyTimeHiddenSpan.TotalSeconds
                ' Example with 14 hidden hours: an event two days later at 10:00 gives 48 − 28 + 2
                ' = 22 hours, which is 880 at 40 per hour.
                _leftMargin += (fromDate.TimeOfDay - DailyStartTimeShown).TotalSeconds

                _leftMargin = _leftMargin / timeUnit.TotalSeconds * columnWidth
            End If
            Return _leftMargin
        End If
    End Function
End Class
