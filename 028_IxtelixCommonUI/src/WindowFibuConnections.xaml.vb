' Window listing fibu connections; its code only restores size and position on Initialized and
' stores them on every Closing, with no save prompt or validation.
Imports System.Windows
Imports System.ComponentModel
Imports Ixtelix.Windows.Tools

''' <summary>
''' Show the fibu connections
''' </summary>
Partial Public Class WindowFibuConnections

   Public Sub New()
      InitializeComponent()
   End Sub

   Private Sub WindowFibuConnections_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
      WinStateSaver.Current.GetWindowSizeAndPosition(Me)
   End Sub

   Private Sub WindowFibuConnections_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
      WinStateSaver.Current.SetWindowSizeAndPosition(Me)
   End Sub
End Class
