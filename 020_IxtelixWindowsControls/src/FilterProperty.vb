' Describes one filter that BrowserWindow hands to its BrowserControl through the FilterProperty
' property. It holds a property name, a value and a message as two-way-by-default dependency
' properties, all Nothing by default and without change callbacks. A PropertyInfo is also kept as
' a plain field, visible only within its assembly.
Imports System.Windows
Imports System.ComponentModel
Imports System.Windows.Markup
Imports System.Windows.Controls

Public Class FilterProperty
    Inherits DependencyObject

#Region " Declaration "

#Region " PropertyName Member "
    ''' <summary>
    ''' All three dependency properties share this shape. A binding to them is two-way unless its
    ''' Mode says otherwise, and setting one raises no event of its own.
    ''' </summary>
    Public Shared ReadOnly PropertyNameProperty As DependencyProperty = _
        DependencyProperty.Register("PropertyName", _
                                    GetType(String), _
                                    GetType(FilterProperty), _
                                    New FrameworkPropertyMetadata(Nothing, _
                                                                  FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))


    Public Property PropertyName() As String
        Get
            Return GetValue(PropertyNameProperty)
        End Get
        Set(ByVal value As String)
            SetValue(PropertyNameProperty, value)
        End Set
    End Property
#End Region

#Region " Value Member "
    Public Shared ReadOnly ValueProperty As DependencyProperty = _
        DependencyProperty.Register("Value", _
                                    GetType(Object), _
                                    GetType(FilterProperty), _
                                    New FrameworkPropertyMetadata(Nothing, _
                                                                  FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

    Public Property Value() As Object
        Get
            Return GetValue(ValueProperty)
        End Get
        Set(ByVal value As Object)
            SetValue(ValueProperty, value)
        End Set
    End Property
#End Region

#Region " FilterMsg Member "
    Public Shared ReadOnly FilterMsgProperty As DependencyProperty = _
        DependencyProperty.Register("FilterMsg", _
                                    GetType(String), _
                                    GetType(FilterProperty), _
                                    New FrameworkPropertyMetadata(Nothing, _
                                                                  FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

    Public Property FilterMsg() As String
        Get
            Return GetValue(FilterMsgProperty)
        End Get
        Set(ByVal value As String)
            SetValue(FilterMsgProperty, value)
        End Set
    End Property
#End Region

#Region " PropertyInfo Member "
    ''' <summary>
    ''' This is a plain field rather than a dependency property, so it cannot be bound or styled and
    ''' gives no change notification. It stays Nothing until code in the same assembly sets it.
    ''' </summary>
    Private _PropertyInfo As System.Reflection.PropertyInfo
    Friend Property PropertyInfo() As System.Reflection.PropertyInfo
        Get
            Return Me._PropertyInfo
        End Get
        Set(ByVal value As System.Reflection.PropertyInfo)
            Me._PropertyInfo = value
        End Set
    End Property
#End Region

#End Region

End Class
