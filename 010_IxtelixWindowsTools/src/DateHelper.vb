Imports System.Globalization
Imports System.Runtime.CompilerServices

''' <summary>
''' Week arithmetic for date headers (021's HeaderControl groups days by week).
''' </summary>
Public Module DateHelper

    ''' <summary>
    ''' The last day (midnight) of the week that contains value, weeks starting on weekStartsAt:
    ''' Wednesday with weeks from Monday gives the Sunday after.
    ''' </summary>
    <Extension()>
    Public Function GetWeekEndDate(value As Date, weekStartsAt As DayOfWeek) As Date
        Return value.Date.AddDays((CInt(weekStartsAt) + 6 - CInt(value.DayOfWeek)) Mod 7)
    End Function

    ''' <summary>
    ''' The week number of value in the current culture's calendar, with the first week being the
    ''' first one with four days in the new year (ISO 8601 for weeks from Monday).
    ''' </summary>
    <Extension()>
    Public Function GetWeekOfYear(value As Date, weekStartsAt As DayOfWeek) As Integer
        Return CultureInfo.CurrentCulture.Calendar.GetWeekOfYear(value, CalendarWeekRule.FirstFourDayWeek, weekStartsAt)
    End Function

End Module
