Imports System.Windows
Imports Ixtelix.ReportServer.Api

''' <summary>
''' The details of a table combo box parameter in ReportVariableControl. DataContext is the
''' Parameter; the fields edit its ParameterDetail, ctrlConditions its conditions.
''' </summary>
Friend Class ParameterDetailsControl
    Public Sub New()
        ThemeSelector.ApplyTheme(Me, ReportServerManager.StyleTemplateNr)
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Shows the statement built from the definition and its result in SqlStatementWindow.
    ''' </summary>
    Private Sub cmdShowSql_Click(sender As Object, e As RoutedEventArgs) Handles cmdShowSql.Click
        Dim param = TryCast(DataContext, Parameter)
        If param Is Nothing Then Exit Sub

        Dim win As New SqlStatementWindow With {.DataContext = param, .Owner = Windows.Tools.UIHelper.GetWindow(Me)}
        win.ShowDialog()
    End Sub
End Class
