Imports System.Windows

''' <summary>
''' A TextBox with a Header, as 003's ExpImpProgressInfoControl uses it (Header, Text, IsReadOnly).
''' </summary>
Public Class HeaderTextBox
    Inherits System.Windows.Controls.TextBox

    Public Shared ReadOnly HeaderProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(Header), GetType(Object), GetType(HeaderTextBox))

    Public Property Header As Object
        Get
            Return GetValue(HeaderProperty)
        End Get
        Set(value As Object)
            SetValue(HeaderProperty, value)
        End Set
    End Property

End Class

''' <summary>
''' A RadioButton carrying a GroupBox with the details of its option, as 003's DumpInfoWindow
''' uses it.
''' </summary>
Public Class RadioButton
    Inherits System.Windows.Controls.RadioButton

    Public Shared ReadOnly GroupBoxProperty As DependencyProperty =
        DependencyProperty.Register(NameOf(GroupBox), GetType(GroupBox), GetType(RadioButton))

    Public Property GroupBox As GroupBox
        Get
            Return CType(GetValue(GroupBoxProperty), GroupBox)
        End Get
        Set(value As GroupBox)
            SetValue(GroupBoxProperty, value)
        End Set
    End Property

End Class

''' <summary>
''' The GroupBox that a RadioButton of this namespace carries.
''' </summary>
Public Class GroupBox
    Inherits System.Windows.Controls.GroupBox
End Class
