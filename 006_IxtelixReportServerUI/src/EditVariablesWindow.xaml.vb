' Window that applies the current style template before loading its XAML, restores its saved size
' and position when initialized, stores them on closing, and closes on the Close button.
Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports Ixtelix.Windows.Tools

Class EditVariablesWindow

    Public Sub New()
        ThemeSelector.ApplyTheme(Me, Api.ReportServerManager.StyleTemplateNr)
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
    End Sub

    Private Sub Window_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        WinStateSaver.Current.GetWindowSizeAndPosition(Me)
    End Sub

    Private Sub Window_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        WinStateSaver.Current.SetWindowSizeAndPosition(Me)
    End Sub

    Private Sub cmdClose_Click(sender As Object, e As RoutedEventArgs) Handles cmdClose.Click
        Me.Close()
    End Sub

End Class
