' Builds DataGridCell styles whose only added rule is the IsTabStop value, which keeps cells in or
' out of keyboard tab order. AssignStyle picks the path. A given style is copied with IsTabStop
' overridden, and without one a new style holding only that setter is made.
Imports System.Windows
Imports System.Windows.Controls

Imports Ixtelix.Core

Friend Module StyleExtensions

#Region " Style "

    ''' <summary>
    ''' False maps to Collapsed, which also frees the layout space, not to Hidden.
    ''' </summary>
    Public Function BooleanToVisibility(ByVal value As Boolean) As Visibility
        Dim mVisibility As Visibility = Visibility.Visible
        If Not value Then mVisibility = Visibility.Collapsed
        Return mVisibility
    End Function

    Public Function CreateStyle(ByVal isTabStopValue As Boolean) As Style
        Dim style As New Style With {.TargetType = GetType(DataGridCell)}
        Dim tabStopSetter As New Setter With {.Property = Control.IsTabStopProperty,
                                              .Value = isTabStopValue}
        style.Setters.Add(tabStopSetter)
        Return style
    End Function

    ''' <summary>
    ''' A new Style is built instead of editing localStyle, because a style in use is sealed in WPF
    ''' and rejects changes. The triggers, the setters and the Resources dictionary are the same
    ''' instances as in localStyle, not copies.
    ''' </summary>
    Public Function CopyStyle(ByVal localStyle As Style, ByVal isTabStopValue As Boolean) As Style
        Dim tabStopSetter As New Setter With {.Property = Control.IsTabStopProperty,
                                              .Value = isTabStopValue}
        ' BasedOn is kept, so setters inherited from the base style still apply unless they are
        ' overridden here.
        Dim style As New Style(localStyle.TargetType, localStyle.BasedOn) With {.Resources = localStyle.Resources}
        For Each trigger As TriggerBase In localStyle.Triggers
            style.Triggers.Add(trigger)
        Next
        If localStyle.Setters.Count > 0 Then
            For Each existingSetter As SetterBase In localStyle.Setters
                ' An existing IsTabStop setter is replaced by the new value, and all other
                ' setters, event setters too, are carried over unchanged. Without one, the new
                ' value is added after them.
                If TypeOf existingSetter Is Setter AndAlso DirectCast(existingSetter, Setter).Property.Name.Equals("IsTabStop") Then
                    style.Setters.Add(tabStopSetter)
                Else
                    style.Setters.Add(existingSetter)
                End If
            Next
            If Not style.Setters.Contains(tabStopSetter) Then style.Setters.Add(tabStopSetter)
        Else
            style.Setters.Add(tabStopSetter)
        End If
        Return style
    End Function

    Public Function AssignStyle(ByVal localStyle As Style, ByVal isTabStopValue As Boolean) As Style
        If localStyle IsNot Nothing Then
            localStyle = CopyStyle(localStyle, isTabStopValue)
        Else
            localStyle = CreateStyle(isTabStopValue)
        End If
        Return localStyle
    End Function

#End Region

End Module
