Imports System.ComponentModel

''' <summary>
''' Eine Fehlermeldung eines Objekts (SetError) oder einer seiner Eigenschaften (SetColumnError).
''' </summary>
Public Class ErrorMsg

    Private ReadOnly _type As Type
    Private ReadOnly _property As PropertyDescriptor
    Private ReadOnly _message As String

    Public Sub New(type As Type, [property] As PropertyDescriptor, message As String)
        _type = type
        _property = [property]
        _message = message
    End Sub

    ''' <summary>
    ''' Typ des Objekts, das den Fehler meldet.
    ''' </summary>
    Public ReadOnly Property Type As Type
        Get
            Return _type
        End Get
    End Property

    ''' <summary>
    ''' Eigenschaft mit dem Fehler oder Nothing für einen Fehler des ganzen Objekts.
    ''' </summary>
    Public ReadOnly Property [Property] As PropertyDescriptor
        Get
            Return _property
        End Get
    End Property

    Public ReadOnly Property Message As String
        Get
            Return _message
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return Message
    End Function
End Class
