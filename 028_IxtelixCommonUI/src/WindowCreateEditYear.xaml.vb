Imports System.Windows
Imports System.ComponentModel
Imports Ixtelix.Windows.Tools
Imports Ixtelix.Data

''' <summary>
''' Create or edit a business year
''' </summary>
Partial Public Class WindowCreateEditYear
   ''' <summary>
   ''' Same role as in the client dialog: Cancel or a valid Save suppresses the save prompt in Closing.
   ''' </summary>
   Private buttonClicked As Boolean = False

   Public Sub New()
      InitializeComponent()
   End Sub

   Private ReadOnly Property BusinessYear As DataRowObject
      Get
         Return TryCast(DataContext, DataRowObject)
      End Get
   End Property

   Private Sub CreateEditYearWindow_Initialized(sender As Object, e As EventArgs) Handles MyBase.Initialized
      WinStateSaver.Current.GetWindowSizeAndPosition(Me)
   End Sub

   Private Sub CreateEditYearWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
      If Not buttonClicked Then
         ' Cancel is the default button; Yes only closes once the data passes CheckData.
         Dim result As MessageBoxResult = MessageBox.Show("Would you like to save changes?", Me.Title, MessageBoxButton.YesNoCancel, MessageBoxImage.Question, MessageBoxResult.Cancel)
         Select Case result
            Case MessageBoxResult.Cancel
               e.Cancel = True
               Return
            Case MessageBoxResult.Yes
               If Not UIHelper.CheckData(BusinessYear, Title, True, True) Then
                  e.Cancel = True
                  ' This leaves before the window size is saved, and the window stays open.
                  Return
               Else
                  DialogResult = True
               End If
            Case MessageBoxResult.No
               DialogResult = False
            Case Else
         End Select
      End If

      'even if cancel save window size
      WinStateSaver.Current.SetWindowSizeAndPosition(Me)
   End Sub

   Private Sub btnCancel_Click() Handles btnCancel.Click
      buttonClicked = True
      DialogResult = False
      Close()
   End Sub

   Private Sub btnSave_Click() Handles btnSave.Click
      If Not UIHelper.CheckData(BusinessYear, Title, True, True) Then
         ' The window stays open with focus on the year number for correction.
         txtYearNr.Focus()
      Else
         buttonClicked = True
         Me.DialogResult = True
         Close()
      End If
   End Sub

   Private Sub WindowCreateEditYear_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.KeyDown
      Select Case e.Key
         Case Input.Key.Enter
            btnSave_Click()
         Case Input.Key.Escape
            btnCancel_Click()
      End Select
      ' Only Enter and Escape are marked handled here, as in the client dialog.
      e.Handled = (e.Key = Input.Key.Enter OrElse e.Key = Input.Key.Escape)
   End Sub
End Class
