''' <summary>
''' Dialog that edits a copy of a <see cref="Version"/>; OK hands the copy back, Cancel leaves the
''' original unchanged.
''' </summary>
Public Class DialogVersion

    Public Property Version As Version
        Get
            Return vbxVersion.Version
        End Get
        Set(value As Version)
            vbxVersion.Version = If(value Is Nothing, Nothing, CType(value.Clone(), Version))
        End Set
    End Property

End Class
