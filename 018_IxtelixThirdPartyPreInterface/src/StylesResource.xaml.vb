' Selects a TextBox's whole text when it receives focus; DirectCast fails for any other sender.
Imports System.Windows.Controls

Partial Public Class UIHandler
    Private Sub TextBox_GotFocus(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        DirectCast(sender, TextBox).SelectAll()
    End Sub
End Class
