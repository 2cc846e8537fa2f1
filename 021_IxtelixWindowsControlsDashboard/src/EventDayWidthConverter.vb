' Turns an event into its pixel width on the same column timeline used by EventDayStartConverter.
' It reads the first eight values in the same order, corrects and validates the dates through
' DayCalculationsHelper, and crops the event to the visible range. It then counts only the shown
' hours between the cropped ends and scales by column width.
Imports System.Globalization
Imports System.Windows.Data

''' <summary>
''' Standard IMultiValueConverter to convert a day to the width of the event
''' </summary>
Friend Class EventDayWidthConverter
    Implements IMultiValueConverter

    Public Function Convert(values() As Object, targetType As Type, parameter As Object, culture As CultureInfo) As Object Implements IMultiValueConverter.Convert
        Dim startTimeVisualized As DateTime = CDate(values(0))
        Dim endTimeVisualized As DateTime = CDate(values(1))

        Dim dailyStartTimeShown As TimeSpan = CType(values(2), TimeSpan)
        Dim dailyEndTimeShown As TimeSpan = CType(values(3), TimeSpan)

        Dim trueStartTime As DateTime = CDate(values(4))
        Dim trueEndTime As DateTime = CDate(values(5))
        Dim columnWidth As Double = CDbl(values(6))
        Dim timeUnit As TimeSpan = CType(values(7), TimeSpan)

        Dim width As Double

        Dim fromDate As DateTime = DayCalculationsHelper.GetCorrectedEventFromDate(trueStartTime, dailyStartTimeShown, dailyEndTimeShown)

        Dim toDate As DateTime = DayCalculationsHelper.GetCorrectedEventToDate(trueEndTime, dailyStartTimeShown, dailyEndTimeShown)
        ' check if startTimeVisualized is after toDate --> if so, width is 0
        If Not DayCalculationsHelper.AreEventDatesValid(startTimeVisualized, endTimeVisualized, fromDate, toDate, dailyStartTimeShown, dailyEndTimeShown) Then
            Return 0.0
        End If

        ' check if we need to crop the left side of the event
        If fromDate < DayCalculationsHelper.AddTimeToStartOfDay(startTimeVisualized, dailyStartTimeShown) Then fromDate = DayCalculationsHelper.AddTimeToStartOfDay(startTimeVisualized, dailyStartTimeShown)

        ' check if we need to crop the right side of the event
        If toDate > DayCalculationsHelper.AddTimeToStartOfDay(endTimeVisualized, dailyEndTimeShown.Add(TimeSpan.FromHours(1))) Then toDate = DayCalculationsHelper.AddTimeToStartOfDay(endTimeVisualized, dailyEndTimeShown.Add(TimeSpan.FromHours(1)))

        If dailyStartTimeShown = TimeSpan.Zero AndAlso dailyEndTimeShown.Add(TimeSpan.FromHours(1)) = TimeSpan.FromDays(1) Then


            Dim span = toDate - fromDate
            ' This gives the width in columns; it is multiplied by columnWidth at the end.
            width = span.TotalSeconds / timeUnit.TotalSeconds
        Else
            Dim dailyTimeHiddenSpan As TimeSpan = dailyStartTimeShown + (TimeSpan.FromDays(1) - dailyEndTimeShown.Add(TimeSpan.FromHours(1)))

            ' Whole days between the two dates each lose their hidden hours below.
            Dim span = toDate.Date - fromDate.Date
            Dim days As Integer = span.Days
            span = toDate.Date - fromDate.Date
            width = span.TotalSeconds
            width -= days * dailyTimeHiddenSpan.TotalSeconds
            ' Example with shown hours 08:00 to 17:00 and 14 hidden hours, for 10:00 to 12:00 next
            ' day: 24 − 14 − 2 = 8 hours so far.
            width -= (fromDate.TimeOfDay - dailyStartTimeShown).TotalSeconds


            ' Time on the last day counts only after display starts; in the example 4 more hours
            ' make 12, matching 8 on the first day and 4 on the second.
            If (toDate.TimeOfDay > dailyStartTimeShown) Then
                width += (toDate.TimeOfDay - dailyStartTimeShown).TotalSeconds
            End If
            width = width / timeUnit.TotalSeconds
        End If
        Return width * columnWidth
    End Function

    ''' <summary>
    ''' Only forward conversion is supported; converting back throws.
    ''' </summary>
    Public Function ConvertBack(value As Object, targetTypes() As Type, parameter As Object, culture As CultureInfo) As Object() Implements IMultiValueConverter.ConvertBack
        Throw New NotImplementedException()
    End Function
End Class
