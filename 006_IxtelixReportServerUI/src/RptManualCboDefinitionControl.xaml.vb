' Code-behind for a data grid that edits the ParameterDetails of the Parameter set as DataContext.
' The remove button is enabled only while the control has focus. Add selects an existing detail
' with a blank DisplayName if one exists. If there is none, it appends a new detail keyed to the
' parameter. In both cases, the second cell of the selected row enters edit mode.
Imports System.ComponentModel
Imports System.ComponentModel.Design.ObjectSelectorEditor
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports Ixtelix.Windows.Controls.Core
Imports Ixtelix.ReportServer.Api


Partial Class RptManualCboDefinitionControl


  Public Sub New()

    ThemeSelector.ApplyTheme(Me, ReportServerManager.StyleTemplateNr)

    ' DieFolgende Zeile ist für den Designer erforderlich.
    InitializeComponent()

  End Sub


  ' Sichert die Steuerelemente so, daß her kein direkter Zugriff 
  ' auf das Objekt erlaubt ist.

  Private ReadOnly Property Parameter As Parameter
    Get
      Return TryCast(Me.DataContext, Parameter)
    End Get
  End Property

  Private Sub RptManualCboDefinitionControl_GotFocus(sender As Object, e As RoutedEventArgs) Handles Me.GotFocus
    Me.cmdRemove.IsEnabled = True
  End Sub

  Private Sub RptManualCboDefinitionControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    Me.cmdRemove.IsEnabled = False
  End Sub

  Private Sub RptManualCboDefinitionControl_LostFocus(sender As Object, e As RoutedEventArgs) Handles Me.LostFocus
    Me.cmdRemove.IsEnabled = False
  End Sub

  Private Sub SetFocusOnSelectedCell()

    ' Column index 1, the second column, gets the focus here, while the condition and view grids
    ' start at index 0.
    Dim cellToFocus = Me.dgParamDet.GetCell(Me.dgParamDet.SelectedIndex, 1)
    If cellToFocus IsNot Nothing Then
      cellToFocus.Focus()
      Me.dgParamDet.BeginEdit()

    End If

  End Sub

  Private Sub cmdAdd_Click(sender As Object, e As RoutedEventArgs) Handles cmdAdd.Click
    If Me.Parameter Is Nothing Then Exit Sub

    Dim newParamDet As ParameterDetail

    For Each paramDet As ParameterDetail In Me.dgParamDet.Items
      If String.IsNullOrWhiteSpace(paramDet.DisplayName) Then
        Me.dgParamDet.SelectedItem = paramDet
        Me.SetFocusOnSelectedCell()
        Exit Sub

      End If

    Next

    newParamDet = Me.Parameter.ParameterDetails.AddNew()
    ' ParamKey links the new detail to its parameter before the grid selects it.
    newParamDet.ParamKey = Me.Parameter.Key
    Me.dgParamDet.SelectedItem = newParamDet
    Me.SetFocusOnSelectedCell()

  End Sub

  Private Sub cmdRemove_Click(sender As Object, e As RoutedEventArgs) Handles cmdRemove.Click
    If Me.Parameter Is Nothing Then Exit Sub
    ' Removes the row the grid has selected; both handlers do nothing when the DataContext is not
    ' a Parameter.
    Me.Parameter.ParameterDetails.Remove(Me.dgParamDet.SelectedItem)
  End Sub

End Class
