' Restores the window's saved size and position on initialization and stores them again on
' closing, where the view model also decides whether the close goes ahead.
Imports System.ComponentModel
Imports Ixtelix.Windows.Tools

''' <summary>
''' Interaktionslogik für ActivatedLicensesWindow.xaml
''' </summary>
Public Class ActivatedLicensesWindow

    Private Sub ActivatedLicensesWindow_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        WinStateSaver.Current.GetWindowSizeAndPosition(Me)
    End Sub

    Private Sub ActivatedLicensesWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        WinStateSaver.Current.SetWindowSizeAndPosition(Me)

        Dim vm = TryCast(DataContext, ActivatedLicensesViewModel)

        If vm IsNot Nothing Then
            ' Setting Cancel to True stops the close, so a True result from TrySave keeps the
            ' window open; without this view model as DataContext it always closes.
            e.Cancel = vm.TrySave
        End If
    End Sub
End Class
