' Internal window whose Closing handler takes no action.
Imports System.ComponentModel

Friend Class ImportProgressWindow

  Private Sub Window_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
  End Sub

End Class
