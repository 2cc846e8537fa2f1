Imports Ixtelix.Core

Public Class LicenseDetailsControl
    Public Sub New()

        Resolver.AddResolveEventHandler(Nothing)

        ' This call is required by the designer.
        InitializeComponent()

    End Sub

End Class
