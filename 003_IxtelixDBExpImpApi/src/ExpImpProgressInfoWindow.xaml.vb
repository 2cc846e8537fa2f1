' Starts the view model's export/import task when the window loads, awaits it, then closes the
' window. If the user tries to close while the task is still running and cancellation was not yet
' requested, QuestionError is asked first. When it returns False and the view model accepts the
' cancel request, the close is vetoed and the progress bars turn red. The window then stays open
' until the awaited task ends.
Imports System.ComponentModel

Imports Ixtelix.Windows.Controls.Utils

Public Class ExpImpProgressInfoWindow

  Private ReadOnly Property ExpImpViewModel As ExpImpViewModel
    Get
      Return TryCast(DataContext, ExpImpViewModel)
    End Get
  End Property

  ''' <summary>
  ''' Set in Loaded from Start(). Closing reads its IsCompleted, so Loaded must have run before a
  ''' close is attempted.
  ''' </summary>
  Private Import As Task

  Private Sub ExpImpProgressInfoWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
    If ExpImpViewModel IsNot Nothing AndAlso ExpImpViewModel.impTask IsNot Nothing Then

      If Not ExpImpViewModel.CancellationTokenSource.IsCancellationRequested AndAlso Not Import.IsCompleted Then

        If Not QuestionError(GlobalStrings.AreYouReallyWantToClose, GlobalStrings.Closing) Then

          If ExpImpViewModel.RequestCancelImport(Me) Then
            Me.Title &= GlobalStrings.ImportCancelling

            ExpImpProgressInfoControl.pb.Foreground = System.Windows.Media.Brushes.Red
            ExpImpProgressInfoControl.pbSub.Foreground = System.Windows.Media.Brushes.Red

            ' Vetoing keeps the window open. Once the cancelled task finishes, Loaded calls
            ' Me.Close again, and with Import completed no question is asked.
            e.Cancel = True
          End If

        End If

      End If
    End If
  End Sub

  Private Async Sub ExpImpProgressInfoWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
    Import = ExpImpViewModel.Start()
    Await Import
    Me.Close()
  End Sub


End Class
