Imports System.Runtime.CompilerServices

''' <summary>
''' First and last day of the week (Monday to Sunday), month, quarter, trimester (4 months) and
''' semester (6 months) containing a date, and of the period before it. Used by
''' Variables.RefreshVariables; every result is a date at midnight.
''' </summary>
Friend Module DateExtensions

    ''' <summary>First day of the period of the given length in months that contains the date.</summary>
    Private Function GetPeriodBeginDate(value As Date, months As Integer) As Date
        ' Integer division rounds the month down to the start of its block, with blocks counted
        ' from January. For August (8) with months 3, (7 \ 3) * 3 + 1 = 7, giving 1 July; with
        ' months 4, (7 \ 4) * 4 + 1 = 5, giving 1 May. Building the date from year and month alone
        ' drops the time of day. The callers pass only 1, 3, 4 and 6, which divide 12, so a block
        ' never spans two years.
        Return New Date(value.Year, ((value.Month - 1) \ months) * months + 1, 1)
    End Function

    <Extension>
    Friend Function GetWeekBeginDate(value As Date) As Date
        ' DayOfWeek runs from Sunday = 0 to Saturday = 6, and (n + 6) Mod 7 gives the days since
        ' Monday. For Sunday, (0 + 6) Mod 7 = 6, so it steps back to the Monday six days earlier;
        ' for Monday, (1 + 6) Mod 7 = 0.
        Return value.Date.AddDays(-((CInt(value.DayOfWeek) + 6) Mod 7))
    End Function

    <Extension>
    Friend Function GetWeekEndDate(value As Date) As Date
        ' The week ends on Sunday, six days after its Monday.
        Return value.GetWeekBeginDate.AddDays(6)
    End Function

    <Extension>
    Friend Function GetLastWeekBeginDate(value As Date) As Date
        Return value.GetWeekBeginDate.AddDays(-7)
    End Function

    <Extension>
    Friend Function GetLastWeekEndDate(value As Date) As Date
        ' The day before this week's Monday is the Sunday that closed the previous week.
        Return value.GetWeekBeginDate.AddDays(-1)
    End Function

    <Extension>
    Friend Function GetMonthBeginDate(value As Date) As Date
        Return GetPeriodBeginDate(value, 1)
    End Function

    <Extension>
    Friend Function GetMonthEndDate(value As Date) As Date
        ' Taking the first day of the next month and subtracting one day copes with every month
        ' length and leap year. For February 2024, 1 March minus one day gives 29 February.
        Return GetPeriodBeginDate(value, 1).AddMonths(1).AddDays(-1)
    End Function

    <Extension>
    Friend Function GetLastMonthBeginDate(value As Date) As Date
        ' AddMonths on the 1st crosses the year boundary. For January 2024 it gives 1 December
        ' 2023.
        Return GetPeriodBeginDate(value, 1).AddMonths(-1)
    End Function

    <Extension>
    Friend Function GetLastMonthEndDate(value As Date) As Date
        Return GetPeriodBeginDate(value, 1).AddDays(-1)
    End Function

    <Extension>
    Friend Function GetQuarterBeginDate(value As Date) As Date
        Return GetPeriodBeginDate(value, 3)
    End Function

    <Extension>
    Friend Function GetQuarterEndDate(value As Date) As Date
        Return GetPeriodBeginDate(value, 3).AddMonths(3).AddDays(-1)
    End Function

    <Extension>
    Friend Function GetLastQuarterBeginDate(value As Date) As Date
        Return GetPeriodBeginDate(value, 3).AddMonths(-3)
    End Function

    <Extension>
    Friend Function GetLastQuarterEndDate(value As Date) As Date
        Return GetPeriodBeginDate(value, 3).AddDays(-1)
    End Function

    <Extension>
    Friend Function GetTrimesterBeginDate(value As Date) As Date
        Return GetPeriodBeginDate(value, 4)
    End Function

    <Extension>
    Friend Function GetTrimesterEndDate(value As Date) As Date
        ' Trimesters are January to April, May to August and September to December. For August, 1
        ' May plus four months is 1 September, and minus one day that is 31 August.
        Return GetPeriodBeginDate(value, 4).AddMonths(4).AddDays(-1)
    End Function

    <Extension>
    Friend Function GetLastTrimesterBeginDate(value As Date) As Date
        Return GetPeriodBeginDate(value, 4).AddMonths(-4)
    End Function

    <Extension>
    Friend Function GetLastTrimesterEndDate(value As Date) As Date
        Return GetPeriodBeginDate(value, 4).AddDays(-1)
    End Function

    <Extension>
    Friend Function GetSemesterBeginDate(value As Date) As Date
        Return GetPeriodBeginDate(value, 6)
    End Function

    <Extension>
    Friend Function GetSemesterEndDate(value As Date) As Date
        Return GetPeriodBeginDate(value, 6).AddMonths(6).AddDays(-1)
    End Function

    <Extension>
    Friend Function GetLastSemesterBeginDate(value As Date) As Date
        ' For March, 1 January minus six months gives 1 July of the previous year.
        Return GetPeriodBeginDate(value, 6).AddMonths(-6)
    End Function

    <Extension>
    Friend Function GetLastSemesterEndDate(value As Date) As Date
        Return GetPeriodBeginDate(value, 6).AddDays(-1)
    End Function

End Module
