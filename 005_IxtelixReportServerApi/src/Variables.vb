' Keeps report variable values in a dictionary keyed by "@"-prefixed names, compared
' case-sensitively by the default string comparer. Keys must first be added through the inherited
' Add. Update then only overwrites existing entries and never creates one. RefreshVariables
' rewrites whichever date entries are present, working from today's date. The RptVariables
' overload of Update turns the member into a name with GetRptVariableName and then follows the
' same path.
Imports Ixtelix.Core
Imports Ixtelix.Data.Info.BaseData
Imports Ixtelix.Data.Info.ExtensionMethods

Public Class Variables
    Inherits Dictionary(Of String, Object)

    Public Sub New()
        MyBase.New
    End Sub

    Public Function Update(name As String, value As Object) As Boolean
        If String.IsNullOrWhiteSpace(name) Then Return False

        Dim result As Boolean = False
        If name.StartsWith("@") Then
            If ContainsKey(name) Then
                Me.Item(name) = value
                result = True
            End If
        End If
        Return result
    End Function

    Public Function Update(name As RptVariables, value As Object) As Boolean
        Return Update(name.GetRptVariableName, value)
    End Function

    Public Sub RefreshVariables()
        ' Today is midnight of the current day, so every date written here has no time part. Keys
        ' that are absent stay absent, and keys outside these date names keep their values.
        Dim dtNow As DateTime = DateTime.Today

        If ContainsKey("@ActualDate") Then Me.Item("@ActualDate") = DateTime.Today
        If ContainsKey("@Yesterday") Then Me.Item("@Yesterday") = DateTime.Today.AddDays(-1)
        If ContainsKey("@BeginDateLast7Days") Then Me.Item("@BeginDateLast7Days") = dtNow.AddDays(-7)
        If ContainsKey("@BeginDateLast30Days") Then Me.Item("@BeginDateLast30Days") = dtNow.AddDays(-30)


        ' The week, month, quarter, trimester and semester bounds come from extension methods on
        ' dtNow, so each is worked out from the current date.
        If ContainsKey("@BeginActualWeek") Then Me.Item("@BeginActualWeek") = dtNow.GetWeekBeginDate
        If ContainsKey("@EndActualWeek") Then Me.Item("@EndActualWeek") = dtNow.GetWeekEndDate
        If ContainsKey("@BeginLastWeek") Then Me.Item("@BeginLastWeek") = dtNow.GetLastWeekBeginDate
        If ContainsKey("@EndLastWeek") Then Me.Item("@EndLastWeek") = dtNow.GetLastWeekEndDate

        If ContainsKey("@BegMonth") Then Me.Item("@BegMonth") = dtNow.GetMonthBeginDate
        If ContainsKey("@EndMonth") Then Me.Item("@EndMonth") = dtNow.GetMonthEndDate
        If ContainsKey("@BeginLastMonth") Then Me.Item("@BeginLastMonth") = dtNow.GetLastMonthBeginDate
        If ContainsKey("@EndLastMonth") Then Me.Item("@EndLastMonth") = dtNow.GetLastMonthEndDate

        If ContainsKey("@BegQtr") Then Me.Item("@BegQtr") = dtNow.GetQuarterBeginDate
        If ContainsKey("@EndQtr") Then Me.Item("@EndQtr") = dtNow.GetQuarterEndDate
        If ContainsKey("@BeginLastQuarter") Then Me.Item("@BeginLastQuarter") = dtNow.GetLastQuarterBeginDate
        If ContainsKey("@EndLastQuarter") Then Me.Item("@EndLastQuarter") = dtNow.GetLastQuarterEndDate

        If ContainsKey("@BegTrim") Then Me.Item("@BegTrim") = dtNow.GetTrimesterBeginDate
        If ContainsKey("@EndTrim") Then Me.Item("@EndTrim") = dtNow.GetTrimesterEndDate
        If ContainsKey("@BeginLastTrim") Then Me.Item("@BeginLastTrim") = dtNow.GetLastTrimesterBeginDate
        If ContainsKey("@EndLastTrim") Then Me.Item("@EndLastTrim") = dtNow.GetLastTrimesterEndDate

        If ContainsKey("@BegSem") Then Me.Item("@BegSem") = dtNow.GetSemesterBeginDate
        If ContainsKey("@EndSem") Then Me.Item("@EndSem") = dtNow.GetSemesterEndDate
        If ContainsKey("@BeginLastSem") Then Me.Item("@BeginLastSem") = dtNow.GetLastSemesterBeginDate
        If ContainsKey("@EndLastSem") Then Me.Item("@EndLastSem") = dtNow.GetLastSemesterEndDate
    End Sub

End Class
