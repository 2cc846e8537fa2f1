''' <summary>
''' Dialog that closes itself, with DialogResult True from the import button and False from the
''' cancel button.
''' </summary>
Class DumpInfoWindow

  Private Sub cmdImport_Click(sender As Object, e As RoutedEventArgs) Handles cmdImport.Click
    Me.DialogResult = True
    Me.Close()
  End Sub

  Private Sub cmdCancel_Click(sender As Object, e As RoutedEventArgs) Handles cmdCancel.Click
    Me.DialogResult = False
    Me.Close()
  End Sub

End Class
