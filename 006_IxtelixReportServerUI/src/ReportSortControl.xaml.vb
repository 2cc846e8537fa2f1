' Edits the sort entries of the Report bound as DataContext through the dgReportSort grid. The Add
' and Remove buttons change Report.ReportSorts, and after an add, SetFocusOnSelectedCell moves
' focus and editing to the third column of the chosen row. The Remove button follows keyboard
' focus: it is off when the control loads or focus leaves, and on when focus enters the control or
' any child, because GotFocus and LostFocus bubble. Grid layout settings go through WinStateSaver
' when the grid loads and unloads.
Imports System.Windows
Imports System.Windows.Controls
Imports Ixtelix.ReportServer.Api
Imports Ixtelix.ReportServer.Utility
Imports Ixtelix.Windows.Tools
Imports Ixtelix.Windows.Controls.Core

''' <summary>
''' Interaction logic for ReportSortControl.xaml
''' </summary>
Friend Class ReportSortControl
    Inherits UserControl


    Public Sub New()
        ' Apply Theme
        ThemeSelector.ApplyTheme(Me, ReportServerManager.StyleTemplateNr)

        InitializeComponent()
    End Sub

    ''' <summary>
    ''' TryCast yields Nothing when DataContext is unset or is not a Report, so the handlers test
    ''' for that and quietly exit.
    ''' </summary>
    Private ReadOnly Property Report() As Report
        Get
            Return TryCast(Me.DataContext, Report)
        End Get
    End Property

    Private Sub ReportSortControl_GotFocus(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.GotFocus
        Me.cmdRemove.IsEnabled = True

    End Sub

    Private Sub ReportSortControl_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Me.cmdRemove.IsEnabled = False

    End Sub

    Private Sub ReportSortControl_LostFocus(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.LostFocus
        Me.cmdRemove.IsEnabled = False

    End Sub

    Private Sub cmdAdd_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdAdd.Click
        If Report Is Nothing Then Exit Sub

        ' An existing blank row is reused instead of adding another one. VB's = treats Nothing as
        ' equal to "", so a null FieldName also matches, but a name made only of spaces does not.
        For Each oSort As ReportSort In dgReportSort.Items
            If oSort.FieldName = "" Then
                Me.dgReportSort.SelectedItem = oSort
                SetFocusOnSelectedCell()
                Exit Sub
            End If
        Next

        ' The new entry is tagged with the owning report's key before it is selected.
        Dim oNewSort As ReportSort = Report.ReportSorts.AddNew()
        oNewSort.ReportKey = Report.Key

        Me.dgReportSort.SelectedItem = oNewSort
        SetFocusOnSelectedCell()

    End Sub

    Private Sub cmdRemove_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdRemove.Click
        If Report Is Nothing OrElse Me.dgReportSort.SelectedItem Is Nothing Then Exit Sub
        Report.ReportSorts.Remove(CType(Me.dgReportSort.SelectedItem, ReportSort))

    End Sub

    ''' <summary>
    ''' The column index 2 is fixed. If GetCell returns Nothing, no cell gets focus and no edit
    ''' begins.
    ''' </summary>
    Private Sub SetFocusOnSelectedCell()
        Dim dgc As DataGridCell = Me.dgReportSort.GetCell(Me.dgReportSort.SelectedIndex, 2)
        If dgc IsNot Nothing Then
            dgc.Focus()
            Me.dgReportSort.BeginEdit()
        End If
    End Sub

    ''' <summary>
    ''' Runs for each field combo box as it loads, so every editor gets the report's column list at
    ''' that moment. Without a Report, the combo box keeps whatever ItemsSource it already had.
    ''' </summary>
    Private Sub cbxField_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim cbx As ComboBox = CType(sender, ComboBox)

        If Report IsNot Nothing Then
            cbx.ItemsSource = Report.GetTableColumns()
        End If
    End Sub

    Private Sub dgReportSort_Unloaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles dgReportSort.Unloaded
        WinStateSaver.Current.SetDataGridSettings(dgReportSort, False, Nothing)

    End Sub

    Private Sub dgReportSort_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles dgReportSort.Loaded
        WinStateSaver.Current.GetDataGridSettings(dgReportSort, False, Nothing)

    End Sub

End Class
