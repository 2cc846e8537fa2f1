' Code-behind for a WPF control that edits the parameters of the Report bound as its DataContext,
' shown in the dgParams grid. Selecting a row, or picking a new type in a type combo box, shows
' the manual-list editor (ctrlManualCbo) for manual combo types, the details panel (paramDetails)
' for table combo types, and hides both otherwise. Adding creates a string parameter, selects it
' and opens its first cell for editing, while removing drops the selected row. The grid's layout
' is restored through WinStateSaver when the grid loads and saved when it unloads. An update
' command asks for confirmation, then calls Report.UpdateParameters with the window disabled.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports Ixtelix.ReportServer.Api
Imports Ixtelix.ReportServer.Utility
Imports Ixtelix.Windows.Controls.Core
Imports Ixtelix.Windows.Tools

Partial Class ReportVariableControl
    ' Crystal parameters available types
    ' Have a look at this link to see the types
    ' https://wiki.scn.sap.com/wiki/display/BOBJ/Enumerated+Types
    Private _crystalParameterTypes As Dictionary(Of Integer, String)
    ''' <summary>
    ''' Applies the theme chosen by ReportServerManager.StyleTemplateNr to this control before its
    ''' XAML content is built.
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        ThemeSelector.ApplyTheme(Me, ReportServerManager.StyleTemplateNr)
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Built on the first read and cached in the field afterwards, mapping integer type codes to
    ''' display names; the keys are 0 to 6, and 4 (String) is added last, so look names up by key
    ''' rather than by position.
    ''' </summary>
    Public ReadOnly Property CrystalParameterTypes() As Dictionary(Of Integer, String)
        Get
            If _crystalParameterTypes Is Nothing Then
                _crystalParameterTypes = New Dictionary(Of Integer, String)
                _crystalParameterTypes.Add(0, "Number")
                _crystalParameterTypes.Add(1, "Currency")
                _crystalParameterTypes.Add(2, "Boolean")
                _crystalParameterTypes.Add(3, "Date")
                _crystalParameterTypes.Add(5, "DateTime")
                _crystalParameterTypes.Add(6, "Time")
                _crystalParameterTypes.Add(4, "String")
            End If
            Return _crystalParameterTypes
        End Get
    End Property

    Private ReadOnly Property Report As Report
        Get
            ' An unset DataContext gives Nothing, which the handlers check for, but a DataContext
            ' of any other type makes this cast throw InvalidCastException.
            Return CType(DataContext, Report)
        End Get
    End Property

    ''' <summary>
    ''' If the grid already holds rows when the control loads, both detail panels are hidden and the
    ''' selection is cleared, so no panel for a previously chosen parameter remains visible.
    ''' </summary>
    Private Sub ReportVariableControl_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        'Disabing from wizard steps on total
        If dgParams.ItemsSource IsNot Nothing Then
            ctrlManualCbo.Visibility = System.Windows.Visibility.Collapsed
            paramDetails.Visibility = System.Windows.Visibility.Collapsed
            dgParams.UnselectAll()
        End If
    End Sub
    ''' <summary>
    ''' Visibility is left unchanged when no row is selected or the selected parameter has no
    ''' ParameterType.
    ''' </summary>
    Private Sub dgParams_SelectionChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.SelectionChangedEventArgs) Handles dgParams.SelectionChanged
        If dgParams.SelectedItem IsNot Nothing Then
            Dim param As Parameter = CType(dgParams.SelectedItem, Parameter)
            If param.ParameterType IsNot Nothing Then
                If param.ParameterType.ParType = ParType.ManualComboBox OrElse param.ParameterType.ParType = ParType.ChkManualComboBox Then
                    ctrlManualCbo.Visibility = System.Windows.Visibility.Visible
                    paramDetails.Visibility = System.Windows.Visibility.Collapsed
                ElseIf param.ParameterType.ParType = ParType.TableComboBox OrElse param.ParameterType.ParType = ParType.ChkTableComboBox Then
                    ctrlManualCbo.Visibility = System.Windows.Visibility.Collapsed
                    paramDetails.Visibility = System.Windows.Visibility.Visible
                Else
                    ctrlManualCbo.Visibility = System.Windows.Visibility.Collapsed
                    paramDetails.Visibility = System.Windows.Visibility.Collapsed
                End If
            End If
        End If
    End Sub


    ''' <summary>
    ''' Applies the same mapping as the grid handler, but takes the type from the combo box that
    ''' raised the event, and only while a grid row is selected; a combo box with no selected item
    ''' hides both panels.
    ''' </summary>
    Private Sub cbxFunction_SelectionChanged(sender As Object, e As Controls.SelectionChangedEventArgs)
        If dgParams.SelectedItem IsNot Nothing Then
            Dim cbx = TryCast(sender, ComboBox)
            If cbx IsNot Nothing AndAlso cbx.SelectedItem IsNot Nothing Then
                Select Case CType(cbx.SelectedItem, ParameterType).ParType
                    Case ParType.ManualComboBox, ParType.ChkManualComboBox
                        ctrlManualCbo.Visibility = System.Windows.Visibility.Visible
                        paramDetails.Visibility = System.Windows.Visibility.Collapsed
                    Case ParType.TableComboBox, ParType.ChkTableComboBox
                        ctrlManualCbo.Visibility = System.Windows.Visibility.Collapsed
                        paramDetails.Visibility = System.Windows.Visibility.Visible
                    Case Else
                        ctrlManualCbo.Visibility = System.Windows.Visibility.Collapsed
                        paramDetails.Visibility = System.Windows.Visibility.Collapsed
                End Select
            Else
                ctrlManualCbo.Visibility = System.Windows.Visibility.Collapsed
                paramDetails.Visibility = System.Windows.Visibility.Collapsed
            End If
        End If
    End Sub
    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAdd.Click

        If Report IsNot Nothing Then
            ' AddNew creates the parameter inside Report.Parameters and returns it; selecting it
            ' afterwards makes dgParams.SelectedIndex point at the new row, which
            ' SetFocusOnSelectedCellDgParams relies on.
            Dim param As Parameter = Report.Parameters.AddNew
            param.ParCrType = CRParTypeEnum.cString
            dgParams.SelectedItem = param
            SetFocusOnSelectedCellDgParams()
        End If
    End Sub
    ''' <summary>
    ''' Opens column 0 of the selected row for editing and treats the cell's content as a TextBox,
    ''' so that column must present a TextBox in edit mode.
    ''' </summary>
    Private Sub SetFocusOnSelectedCellDgParams()
        Dim cell = dgParams.GetCell(dgParams.SelectedIndex, 0)
        If cell IsNot Nothing Then
            cell.Focus()
            dgParams.BeginEdit()
            ' For reports that are not external calls, the name is prefilled with "fl_p_", and the
            ' caret is then moved past the existing text so typing continues after it.
            If Not Report.IsExternalCall Then
                CType(cell.Content, TextBox).Text = "fl_p_"
            End If
            CType(cell.Content, TextBox).SelectionStart = CType(cell.Content, TextBox).Text.Length
        End If
    End Sub
    Private Sub btnRemove_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnRemove.Click
        If Report IsNot Nothing Then
            Report.Parameters.Remove(CType(dgParams.SelectedItem, Parameter))
        End If
    End Sub
    Private Sub dgParams_Unloaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles dgParams.Unloaded
        WinStateSaver.Current.SetDataGridSettings(dgParams, False, Nothing)
    End Sub
    Private Sub dgParams_Loaded(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles dgParams.Loaded
        WinStateSaver.Current.GetDataGridSettings(dgParams, False, Nothing)
    End Sub
    Private Sub cmdUpdateParameters_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles cmdUpdateParameters.Click
        ' Only a Yes answer starts the update; No leaves the parameters as they are.
        If MessageBox.Show(RptSrvUIStrings.MsgQstnWantUpdateParams, UIHelper.GetWindowTitle(Me), MessageBoxButton.YesNo, MessageBoxImage.Question) = System.Windows.MessageBoxResult.Yes Then
            Try
                UIHelper.SetWaitCursor()
                ' The whole window is disabled while the update runs, and the Finally block
                ' re-enables it and removes the wait cursor even if UpdateParameters throws.
                UIHelper.GetWindow(Me).IsEnabled = False
                System.Threading.Thread.Sleep(25)
                Report.UpdateParameters()
            Finally
                UIHelper.GetWindow(Me).IsEnabled = True
                UIHelper.RemoveWaitCursor()
            End Try
        End If
    End Sub

End Class
