''' <summary>
''' English descriptions of the entity collections of ILicCheckManager.
''' </summary>
Public NotInheritable Class DocDef_en

    Private Sub New()
    End Sub

    Public Const ACTIVATEDMODULES As String = "Activated modules"
    Public Const LCPROOFS As String = "License check proofs"
    Public Const REGISTEREDLICENSES As String = "Registered licenses"

End Class
