''' <summary>
''' One module of a licence file, with the number of users it allows.
''' </summary>
Public Class LicensedModule

    Friend Sub New()
    End Sub

    Public ReadOnly Property Code As Integer
    Public ReadOnly Property UserQuantity As Integer
    Public ReadOnly Property IsValid As Boolean

End Class
