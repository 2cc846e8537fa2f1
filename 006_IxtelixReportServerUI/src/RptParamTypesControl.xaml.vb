' Edits the ParameterTypes collection, set as the DataContext, through a grid, a details panel and
' shared edit buttons. New selects an existing blank entry or adds one, and it disables the
' extra-buttons panel until Cancel or Save enables it again. Delete asks for confirmation, then
' saves the collection at once and reinitializes the manager's variables. Save also reinitializes
' the variables. Clearing the grid selection resets the edit buttons to their cancel state.
Imports System.Windows
Imports System.Windows.Controls
Imports Ixtelix.Windows.Controls
Imports Ixtelix.Windows.Controls.Core
Imports Ixtelix.ReportServer.Api
Imports Ixtelix.Windows.Tools

Class RptParamTypesControl

    Sub New()

        ' This call is required by the designer.
        ThemeSelector.ApplyTheme(Me, ReportServerManager.StyleTemplateNr)
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Gives Nothing when the DataContext isn't a ParameterTypes; the New and Delete handlers then
    ''' exit early.
    ''' </summary>
    Private ReadOnly Property ParameterTypes As ParameterTypes
        Get
            Return TryCast(Me.DataContext, ParameterTypes)
        End Get
    End Property

    ''' <summary>
    ''' Focuses the first-column cell of the selected row; it is skipped when GetCell returns
    ''' Nothing.
    ''' </summary>
    Private Sub SetFocusOnSelectedCell()
        Dim c = Me.edgParamTypes.GetCell(Me.edgParamTypes.SelectedIndex, 0)
        If c IsNot Nothing Then
            c.Focus()
        End If
    End Sub

    Private Sub ctrlEditButtons_NewButtonClick(sender As Object, e As RoutedEventArgs) Handles ctrlEditButtons.NewButtonClick
        If Me.ParameterTypes Is Nothing Then Exit Sub
        ' Stays disabled until the Cancel or Save handler enables it again.
        Me.ctrlExtraButtons.IsEnabled = False

        ' An entry with an empty AppVarName is reused rather than adding another one, so clicking
        ' New repeatedly doesn't pile up blank rows.
        For Each paramType As ParameterType In Me.edgParamTypes.Items
            If paramType.AppVarName = "" Then
                Me.edgParamTypes.SelectedItem = paramType
                SetFocusOnSelectedCell()
                Me.ctrlParamDetails.Focus()
                Exit Sub
            End If
        Next

        ' AddNew returns the added item, which is then selected so that focus lands on its row.
        Dim newType As ParameterType = Me.ParameterTypes.AddNew()
        Me.edgParamTypes.SelectedItem = newType

        SetFocusOnSelectedCell()
        Me.ctrlParamDetails.Focus()
    End Sub

    Private Sub ctrlEditButtons_DeleteButtonClick(sender As Object, e As RoutedEventArgs) Handles ctrlEditButtons.DeleteButtonClick
        If Me.ParameterTypes Is Nothing OrElse Me.edgParamTypes.SelectedItem Is Nothing Then Exit Sub

        Dim selPtyp As ParameterType = DirectCast(Me.edgParamTypes.SelectedItem, ParameterType)

        Dim resp = MessageBox.Show(String.Format(RptSrvUIStrings.MsgQstnSureDeleteFilePermanently,
                                                                                selPtyp.ToString()), UIHelper.GetWindowTitle(Me),
                                    MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No)
        ' No is the default button. On Yes, the removal is saved right away and the variables are
        ' reloaded, without waiting for the Save button.
        If resp = MessageBoxResult.Yes Then
            Me.ParameterTypes.Remove(selPtyp)
            Me.ParameterTypes.Save(False)
            Me.ParameterTypes.Manager.InitVariables(True)
        End If
    End Sub

    Private Sub ctrlEditButtons_CancelButtonClick(sender As Object, e As RoutedEventArgs) Handles ctrlEditButtons.CancelButtonClick
        Me.ctrlExtraButtons.IsEnabled = True
    End Sub

    Private Sub RptParamTypesControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' The details panel is enabled only if the grid already has a selection when the control
        ' loads.
        If Me.edgParamTypes.SelectedItems.Count = 0 Then
            Me.ctrlParamDetails.IsEnabled = False
        Else
            Me.ctrlParamDetails.IsEnabled = True
        End If
    End Sub

    Private Sub edgParamTypes_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles edgParamTypes.SelectionChanged
        ' When the selection is cleared, the edit buttons go back to the same state as after
        ' Cancel.
        If Me.edgParamTypes.SelectedItem Is Nothing Then
            Me.ctrlEditButtons.ManageButtonsActivity(DataAction.Cancel)
        End If
    End Sub

    Private Sub ctrlEditButtons_SaveButtonClick(sender As Object, e As RoutedEventArgs) Handles ctrlEditButtons.SaveButtonClick
        ' Reloads the manager's variables so the saved edits take effect, then enables the extra
        ' buttons that New disabled.
        Me.ParameterTypes.Manager.InitVariables(True)
        Me.ctrlExtraButtons.IsEnabled = True
    End Sub

End Class
