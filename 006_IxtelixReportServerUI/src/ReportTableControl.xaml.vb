' Edits the tables of the Report bound as DataContext through the dgTables grid. The Add and
' Remove buttons work on Report.Tables, and a separate button asks for confirmation before calling
' Report.UpdateTables. Remove is enabled only while focus is inside the control, since GotFocus
' and LostFocus bubble up from child elements. After an add, the first column of the chosen row
' gets focus and enters edit mode.
Imports System.Windows
Imports System.Windows.Controls
Imports Ixtelix.ReportServer.Api
Imports Ixtelix.ReportServer.Utility
Imports Ixtelix.Windows.Tools
Imports Ixtelix.Windows.Controls.Core

''' <summary>
''' Interaction logic for ReportTableControl.xaml
''' </summary>
Friend Class ReportTableControl
    Inherits UserControl


    Public Sub New()
        ' Apply Theme
        ThemeSelector.ApplyTheme(Me, ReportServerManager.StyleTemplateNr)

        InitializeComponent()
    End Sub

    Private ReadOnly Property Report() As Report
        Get
            Return TryCast(Me.DataContext, Report)
        End Get
    End Property

    Private Sub ReportTableControl_GotFocus(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.GotFocus
        Me.cmdRemove.IsEnabled = True

    End Sub

    Private Sub ReportTableControl_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        Me.cmdRemove.IsEnabled = False

    End Sub

    Private Sub ReportTableControl_LostFocus(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.LostFocus
        Me.cmdRemove.IsEnabled = False

    End Sub

    Private Sub SetFocusOnSelectedCell()
        Dim dgc As DataGridCell = Me.dgTables.GetCell(Me.dgTables.SelectedIndex, 0)
        If dgc IsNot Nothing Then
            dgc.Focus()
            Me.dgTables.BeginEdit()
        End If
    End Sub

    Private Sub cmdAdd_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdAdd.Click
        If Report Is Nothing Then Exit Sub

        ' IsNullOrWhiteSpace treats null, empty and all-space names as blank. Any such row is
        ' selected for editing instead of adding a new one.
        For Each oTable As Table In dgTables.Items
            If String.IsNullOrWhiteSpace(oTable.TableName) Then
                Me.dgTables.SelectedItem = oTable
                SetFocusOnSelectedCell()
                Exit Sub
            End If
        Next


        ' New tables start as main tables and carry the owning report's key.
        Dim oNewTable As Table = Report.Tables.AddNew()
        oNewTable.ReportKey = Report.Key
        oNewTable.TableType = Base.enuTableType.MainTable

        Me.dgTables.SelectedItem = oNewTable
        SetFocusOnSelectedCell()
    End Sub

    Private Sub cmdRemove_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdRemove.Click
        If Report Is Nothing Then Exit Sub
        Report.Tables.Remove(CType(Me.dgTables.SelectedItem, Table))

    End Sub

    Private Sub cmdUpdateTables_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdUpdateTables.Click

        Dim resp As MessageBoxResult = MessageBox.Show(RptSrvUIStrings.MsgQstnWantUpdateTables, UIHelper.GetWindowTitle(Me), MessageBoxButton.YesNo, MessageBoxImage.Question)
        If resp = MessageBoxResult.Yes Then
            ' The wait cursor is shown and the window disabled around the update. Finally restores
            ' both even if UpdateTables throws, and the exception still propagates to the caller.
            Try
                UIHelper.SetWaitCursor()
                UIHelper.GetWindow(Me).IsEnabled = False
                System.Threading.Thread.Sleep(25)

                Report.UpdateTables()
            Finally
                UIHelper.GetWindow(Me).IsEnabled = True
                UIHelper.RemoveWaitCursor()
            End Try
        End If


    End Sub

End Class
