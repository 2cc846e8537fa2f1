' Implements a modal password prompt: OK compares the entered password with a constant and sets
' DialogResult True on a match, otherwise warns and keeps the dialog open. Cancel sets False.
Imports System.Windows

Public Class AdminWindow
    Private Const PASSWORD = "gasuta"

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    Private Sub AdminWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Making OK the default button lets Enter in the password box submit.
        btnOk.IsDefault = True
        txtPassword.Focus()
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs)
        If (txtPassword.Password = PASSWORD) Then
            Me.DialogResult = True
            Me.Close()
        Else
            MessageBox.Show("Ungültiges Kennwort.", "Fehler", MessageBoxButton.OK, MessageBoxImage.Error)
            txtPassword.Focus()
            ' Selecting the wrong entry lets the next typing replace it.
            txtPassword.SelectAll()
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()
    End Sub

End Class
