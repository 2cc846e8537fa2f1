' On Accept, copies the typed password into the view model and calls its Accept with the hosting
' window.
Imports System.Windows
Partial Public Class PasswordRequestControl

    Public ReadOnly Property ViewModel As PasswordRequestViewModel
        Get
            Return DirectCast(Me.DataContext, PasswordRequestViewModel)
        End Get
    End Property

    Private Sub btnAccept_Click(sender As Object, e As RoutedEventArgs) Handles btnAccept.Click

        If ViewModel IsNot Nothing Then
            ' Copied by hand because a WPF PasswordBox's Password property cannot be data-bound.
            ViewModel.Password = txtPassword.Password
            ViewModel.Accept(Window.GetWindow(Me))
        End If

    End Sub

End Class
