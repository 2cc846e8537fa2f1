''' <summary>
''' NNrRange
''' </summary>
Public Class NNrRange

    ''' <summary>
    ''' Oid reads Guid.Empty and Name reads Nothing until set. With no Equals override, two
    ''' instances with the same Oid still compare unequal.
    ''' </summary>
    Private _Oid As Guid
    Private _Name As String

    ''' <summary>
    ''' NNrRange.Oid
    ''' </summary>
    Public Property Oid As Guid
        Get
            Return _Oid
        End Get
        Set(ByVal value As Guid)
            _Oid = value
        End Set
    End Property

    ''' <summary>
    ''' NNrRange.Name
    ''' </summary>
    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(ByVal value As String)
            _Name = value
        End Set
    End Property
End Class
