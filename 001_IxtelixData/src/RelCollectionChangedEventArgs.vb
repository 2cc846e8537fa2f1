Imports System.Collections.Specialized

''' <summary>
''' The Event Description of RelCollection contained dataset
''' </summary>
Public Class RelCollectionChangedEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' The name of property that daed changed
    ''' </summary>
    ''' <remarks></remarks>
    Private ReadOnly _propertyName As String

    Public ReadOnly Property PropertyName As String
        Get
            Return _propertyName
        End Get
    End Property

    Private ReadOnly _notifyCollectionChangedEventArgs As NotifyCollectionChangedEventArgs

    Public ReadOnly Property NotifyCollectionChangedEventArgs As NotifyCollectionChangedEventArgs
        Get
            Return _notifyCollectionChangedEventArgs
        End Get
    End Property

    ''' <summary>
    ''' Pairs the original collection-change args with the name of the property that holds the
    ''' collection. Handlers can then tell which related collection raised the change.
    ''' </summary>
    Public Sub New(propertyName As String, notifyCollectionChangedEventArgs As NotifyCollectionChangedEventArgs)
        _propertyName = propertyName
        _notifyCollectionChangedEventArgs = notifyCollectionChangedEventArgs
    End Sub

End Class
