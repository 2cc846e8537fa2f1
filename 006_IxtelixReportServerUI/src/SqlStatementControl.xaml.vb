Imports System.Windows
Imports Ixtelix.ReportServer.Api

Friend Class SqlStatementControl
    Public Sub New()
        ThemeSelector.ApplyTheme(Me, ReportServerManager.StyleTemplateNr)
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
    End Sub

    Private Sub SqlStatementControl_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
        Dim param = TryCast(e.NewValue, Parameter)
        ' Any other DataContext leaves the previous SQL, grid and error text as they are.
        If param Is Nothing Then Exit Sub

        ' Set before the query runs, so the SQL still shows when the query fails.
        txtSqlStatement.Text = param.CreateSqlString(True)
        Try
            dgSqlResult.ItemsSource = param.GetItemsSource().DefaultView
        Catch ex As Exception
            tbErrorInfo.Visibility = Visibility.Visible
            If ex.InnerException IsNot Nothing Then
                ' Text is appended, not replaced. The inner exception's message is shown;
                ' without one the exception's own message is shown.
                tbErrorInfo.Text += "Es ist folgender SQL Fehler aufgetreten:" & vbCrLf
                tbErrorInfo.Text += ex.InnerException.Message
            Else
                tbErrorInfo.Text += "Es ist folgender SQL Fehler aufgetreten:" & vbCrLf
                tbErrorInfo.Text += ex.Message
            End If
        End Try
    End Sub

    Private Sub txtSqlStatement_GotFocus(sender As Object, e As RoutedEventArgs) Handles txtSqlStatement.GotFocus
        txtSqlStatement.SelectionStart = 0
        txtSqlStatement.SelectionLength = 0
    End Sub

End Class
