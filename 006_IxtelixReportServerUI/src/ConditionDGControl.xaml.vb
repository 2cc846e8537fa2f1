' Code-behind for a data grid of selection conditions that belong to the ParameterDetail set as
' DataContext. The add and remove buttons edit that detail's ParamDetSelections collection. The
' remove button is enabled only while the control has focus. Add reuses a row with a blank
' SelFieldName instead of appending another one, then puts the first cell into edit mode.
Imports System.ComponentModel
Imports System.ComponentModel.Design.ObjectSelectorEditor
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports Ixtelix.Windows.Controls.Core
Imports Ixtelix.ReportServer.Api


Partial Class ConditionDGControl



  Public Sub New()

    ThemeSelector.ApplyTheme(Me, ReportServerManager.StyleTemplateNr)

    ' DieFolgende Zeile ist für den Designer erforderlich.
    InitializeComponent()

  End Sub


  ' Sichert die Steuerelemente so, daß her kein direkter Zugriff 
  ' auf das Objekt erlaubt ist.

  Private ReadOnly Property ParameterDetail As ParameterDetail
    Get
      ' Returns Nothing when the DataContext is missing or of another type, and both button
      ' handlers then exit at once.
      Return TryCast(Me.DataContext, ParameterDetail)
    End Get
  End Property

  Private Sub cbxCondition_Loaded(sender As Object, e As RoutedEventArgs)
    DirectCast(sender, ComboBox).ItemsSource = HardCodedLists.ConditionsList

  End Sub

  Private Sub cbxConnector_Loaded(sender As Object, e As RoutedEventArgs)
    DirectCast(sender, ComboBox).ItemsSource = HardCodedLists.ConnectorList

  End Sub

  Private Sub ConditionDGControl_GotFocus(sender As Object, e As RoutedEventArgs) Handles Me.GotFocus
    Me.cmdRemove.IsEnabled = True
  End Sub

  Private Sub ConditionDGControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    Me.cmdRemove.IsEnabled = False
  End Sub

  Private Sub ConditionDGControl_LostFocus(sender As Object, e As RoutedEventArgs) Handles Me.LostFocus
    Me.cmdRemove.IsEnabled = False
  End Sub

  Private Sub SetFocusOnSelectedCell()

    ' Targets the first column of the selected row; when GetCell finds no cell, nothing is focused
    ' and no edit begins.
    Dim cellToFocus = Me.dgConditions.GetCell(Me.dgConditions.SelectedIndex, 0)
    If cellToFocus IsNot Nothing Then
      cellToFocus.Focus()
      Me.dgConditions.BeginEdit()

    End If
  End Sub

  Private Sub cmdAdd_Click(sender As Object, e As RoutedEventArgs) Handles cmdAdd.Click
    If Me.ParameterDetail Is Nothing Then Exit Sub

    Dim newCond As ParamDetSelection

    ' A row whose SelFieldName is blank or whitespace counts as unfinished, so it is selected and
    ' edited again and repeated Add clicks do not stack up empty conditions.
    For Each cond As ParamDetSelection In Me.dgConditions.Items
      If String.IsNullOrWhiteSpace(cond.SelFieldName) Then
        Me.dgConditions.SelectedItem = cond
        Me.SetFocusOnSelectedCell()
        Exit Sub

      End If

    Next

    newCond = Me.ParameterDetail.ParamDetSelections.AddNew
    ' The new entry is linked to its parent through ParamDetKey before it is selected and opened
    ' for editing.
    newCond.ParamDetKey = Me.ParameterDetail.Key
    Me.dgConditions.SelectedItem = newCond
    Me.SetFocusOnSelectedCell()

  End Sub

  Private Sub cmdRemove_Click(sender As Object, e As RoutedEventArgs) Handles cmdRemove.Click
    If Me.ParameterDetail Is Nothing Then Exit Sub
    Me.ParameterDetail.ParamDetSelections.Remove(Me.dgConditions.SelectedItem)

  End Sub

End Class
