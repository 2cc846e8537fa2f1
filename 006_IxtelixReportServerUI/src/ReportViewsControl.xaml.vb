' Code-behind for a data grid of the views that belong to the Report set as DataContext, with add
' and remove buttons that edit Report.Views. The remove button is enabled only while the control
' has focus. Add first looks for a view with a blank Name and selects it again for editing. If
' there is none, it creates a view linked to the report and opens its first cell for editing.
Imports System.ComponentModel
Imports System.ComponentModel.Design.ObjectSelectorEditor
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports Ixtelix.Windows.Controls.Core
Imports Ixtelix.ReportServer.Api


Partial Class ReportViewsControl

  Public Sub New()

    ThemeSelector.ApplyTheme(Me, ReportServerManager.StyleTemplateNr)

    ' DieFolgende Zeile ist für den Designer erforderlich.
    InitializeComponent()

  End Sub


  ' Sichert die Steuerelemente so, daß her kein direkter Zugriff 
  ' auf das Objekt erlaubt ist.

  Private ReadOnly Property Report As Report
    Get
      Return TryCast(Me.DataContext, Report)

    End Get
  End Property

  Private Sub ReportViewsControl_GotFocus(sender As Object, e As RoutedEventArgs) Handles Me.GotFocus
    Me.cmdRemove.IsEnabled = True
  End Sub

  Private Sub ReportViewsControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    Me.cmdRemove.IsEnabled = False
  End Sub

  Private Sub ReportViewsControl_LostFocus(sender As Object, e As RoutedEventArgs) Handles Me.LostFocus
    Me.cmdRemove.IsEnabled = False
  End Sub

  Private Sub SetFocusOnSelectedCell()

    Dim cellToFocus = Me.dgViews.GetCell(Me.dgViews.SelectedIndex, 0)
    If cellToFocus IsNot Nothing Then
      cellToFocus.Focus()
      Me.dgViews.BeginEdit()

    End If

  End Sub
  Private Sub cmdAdd_Click(sender As Object, e As RoutedEventArgs) Handles cmdAdd.Click
    If Me.Report Is Nothing Then Exit Sub

    Dim newView As View

    ' Reusing a nameless row keeps repeated Add clicks from piling up empty views.
    For Each viw As View In Me.dgViews.Items
      If String.IsNullOrWhiteSpace(viw.Name) Then
        Me.dgViews.SelectedItem = viw
        Me.SetFocusOnSelectedCell()
        Exit Sub

      End If

    Next

    newView = Me.Report.Views.AddNew()
    newView.ReportKey = Me.Report.Key
    ' Every new view starts with Type 1 before the user edits it.
    newView.Type = 1
    Me.dgViews.SelectedItem = newView
    Me.SetFocusOnSelectedCell()

  End Sub

  Private Sub cmdRemove_Click(sender As Object, e As RoutedEventArgs) Handles cmdRemove.Click
    If Me.Report Is Nothing Then Exit Sub

    Me.Report.Views.Remove(Me.dgViews.SelectedItem)

  End Sub

End Class
