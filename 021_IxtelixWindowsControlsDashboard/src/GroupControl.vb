Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' The name cell at the left of a group's row in DashBoardControl.
''' </summary>
Public Class GroupControl
    Inherits ContentControl

    ''' <summary>
    ''' The default "" raises no change, so Content stays Nothing until GroupName is given a
    ''' different value; setting it to "" again does nothing.
    ''' </summary>
    Public Shared ReadOnly GroupNameProperty As DependencyProperty =
        DependencyProperty.Register("GroupName", GetType(String), GetType(GroupControl), New FrameworkPropertyMetadata("", AddressOf OnGroupNameChanged))

    ''' <summary>
    ''' SubGroups is only stored, with no callback, and nothing in this class reads it.
    ''' </summary>
    Public Shared ReadOnly SubGroupsProperty As DependencyProperty =
        DependencyProperty.Register("SubGroups", GetType(IEnumerable), GetType(GroupControl), New FrameworkPropertyMetadata(Nothing))

    Public Property GroupName As String
        Get
            Return CStr(GetValue(GroupNameProperty))
        End Get
        Set(value As String)
            SetValue(GroupNameProperty, value)
        End Set
    End Property

    Public Property SubGroups As IEnumerable
        Get
            Return CType(GetValue(SubGroupsProperty), IEnumerable)
        End Get
        Set(value As IEnumerable)
            SetValue(SubGroupsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' The name is shown as the content.
    ''' </summary>
    Private Shared Sub OnGroupNameChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        ' Each name change overwrites Content, so a Content set directly is lost at the next
        ' change of GroupName.
        DirectCast(d, GroupControl).Content = e.NewValue
    End Sub

End Class
