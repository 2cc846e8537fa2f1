' Restores the hosting window's saved size and position and the data grid's saved settings through
' WinStateSaver when the control loads, and registers Closed handlers that save both back.
Imports System.Windows.Controls
Imports Ixtelix.Windows.Tools

Public Class FibuConnectionManagerControl
    Private Sub FibuConnectionManagerControl_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded
        ' In the designer the control skips all of this, so no window settings are read or hooked.
        If System.ComponentModel.DesignerProperties.GetIsInDesignMode(Me) = True Then Return
        Dim win = System.Windows.Window.GetWindow(Me)
        win.MinHeight = 250
        win.MinWidth = 450
        ixtelix.Windows.Tools.WinStateSaver.Current.GetWindowSizeAndPosition(win)

        AddHandler win.Closed, Sub(s, ev)
                                   WinStateSaver.Current.SetWindowSizeAndPosition(win)
                               End Sub

        ixtelix.Windows.Tools.WinStateSaver.Current.GetDataGridSettings(Me.dgFibuConnection, True, Nothing)
        AddHandler win.Closed, Sub(s, ev)
                                   WinStateSaver.Current.SetDataGridSettings(dgFibuConnection, True, Nothing)
                               End Sub
    End Sub

End Class
