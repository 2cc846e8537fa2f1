' Dialog for creating or editing one client row bound through DataContext. Save validates with
' UIHelper.CheckData and closes with DialogResult True, Cancel closes with False, and Enter and
' Escape route to these handlers. Any other close goes through Closing, which asks whether to save
' and validates on Yes. Size and position are restored on Initialized and stored whenever a close
' goes ahead.
Imports System.Windows
Imports System.ComponentModel
Imports Ixtelix.Windows.Tools
Imports Ixtelix.Data

''' <summary>
''' Eine Client anlegen oder bearbeiten
''' </summary>
Partial Public Class WindowCreateEditClient
   ''' <summary>
   ''' Set by the button handlers just before Close, so Closing treats the outcome as decided and
   ''' skips the save prompt.
   ''' </summary>
   Private buttonClicked As Boolean = False

   Public Sub New()
      InitializeComponent()
   End Sub

   Private ReadOnly Property Client As DataRowObject
      Get
         Return TryCast(DataContext, DataRowObject)
      End Get
   End Property

   ''' <summary>Restore previous state and save state on window close event</summary>
   Private Sub WindowCreateEditClient_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
      WinStateSaver.Current.GetWindowSizeAndPosition(Me)
      txtClientName.Focus()
   End Sub

   Private Sub WindowCreateEditClient_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
      If Not buttonClicked Then
         ' Cancel is the default result, so confirming the box without choosing keeps the dialog
         ' open.
         Dim result As MessageBoxResult = MessageBox.Show("Möchten Sie Änderungen speichern?", Me.Title, MessageBoxButton.YesNoCancel, MessageBoxImage.Question, MessageBoxResult.Cancel)
         Select Case result
            Case MessageBoxResult.Cancel
               e.Cancel = True
               Return
            Case MessageBoxResult.Yes
               ' Invalid data on Yes cancels the close, leaving the user in the dialog to correct
               ' it.
               If Not UIHelper.CheckData(Client, Title, True, True) Then
                  e.Cancel = True
                  Return
               Else
                  Me.DialogResult = True
               End If
            Case MessageBoxResult.No
               Me.DialogResult = False
            Case Else
         End Select
      End If

      'even if cancel save window size
      WinStateSaver.Current.SetWindowSizeAndPosition(Me)
   End Sub

   Private Sub btnCancel_Click() Handles btnCancel.Click
      buttonClicked = True
      Me.DialogResult = False
      Me.Close()
   End Sub

   Private Sub btnSave_Click() Handles btnSave.Click
      If Not UIHelper.CheckData(Client, Title, True, True) Then
         txtClientName.Focus()
      Else
         buttonClicked = True
         Me.DialogResult = True
         Me.Close()
      End If
   End Sub

   'Key short-cuts
   Private Sub WindowCreateEditClient_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.KeyDown
      Select Case e.Key
         Case Input.Key.Enter
            btnSave_Click()
            e.Handled = True
         Case Input.Key.Escape
            btnCancel_Click()
            e.Handled = True
      End Select
   End Sub
End Class
