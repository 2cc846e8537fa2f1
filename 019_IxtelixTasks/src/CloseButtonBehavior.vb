' Defines an attached Boolean property, defaulting to True, that greys out or restores a WPF
' window's system-menu Close command by passing each new value to SetCloseButtonEnabled. Because
' WPF only raises the change callback when the value actually changes, setting True on an
' untouched window does nothing.
Imports System.Windows

Public NotInheritable Class CloseButtonBehavior

    Private Sub New()
    End Sub


    ' Property: IsEnabled  
    Public Shared ReadOnly IsEnabledProperty As DependencyProperty = DependencyProperty.RegisterAttached("IsEnabled", GetType(Boolean), GetType(CloseButtonBehavior), New PropertyMetadata(True, AddressOf OnIsEnabledChanged))

    Public Shared Sub SetIsEnabled(ByVal d As DependencyObject, ByVal value As Boolean)
        d.SetValue(IsEnabledProperty, value)
    End Sub

    Public Shared Function GetIsEnabled(ByVal d As DependencyObject) As Boolean
        Return CBool(d.GetValue(IsEnabledProperty))

    End Function

    Private Shared Sub OnIsEnabledChanged(ByVal d As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)

        ' Elements that are not Windows are ignored, so the property can sit on any element
        ' without error.
        Dim win = TryCast(d, System.Windows.Window)
        If win Is Nothing Then Exit Sub
        SetCloseButtonEnabled(win, CBool(e.NewValue))

    End Sub
End Class
