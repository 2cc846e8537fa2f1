''' <summary>
''' Repräsentiert ein Feld einer Where-Bedingung mit dessen Wert.
''' </summary>
Public Class WhereFieldInfo

    Private _FieldName As String
    Private _Value As String

    ''' <summary>
    ''' There is no validation, so Nothing is stored as given. ParseWhereStatement passes both
    ''' strings trimmed.
    ''' </summary>
    Public Sub New(ByVal fieldName As String, ByVal value As String)
        _FieldName = fieldName
        _Value = value
    End Sub

    ''' <summary>
    ''' Der Name des Feldes.
    ''' </summary>
    Public ReadOnly Property FieldName As String
        Get
            Return _FieldName
        End Get
    End Property

    ''' <summary>
    ''' Der Wert des Feldes.
    ''' </summary>
    Public ReadOnly Property Value As String
        Get
            Return _Value
        End Get
    End Property

End Class
