''' <summary>
''' Pairs an Oid with a DelDate. Both are plain settable values that read as Guid.Empty and the
''' default Date until assigned.
''' </summary>
Public Class NDelBooking

    Private _Oid As Guid
    Private _DelDate As Date

    Public Property Oid As Guid
        Get
            Return _Oid
        End Get
        Set(ByVal value As Guid)
            _Oid = value
        End Set
    End Property

    Public Property DelDate As Date
        Get
            Return _DelDate
        End Get
        Set(ByVal value As Date)
            _DelDate = value
        End Set
    End Property


End Class
