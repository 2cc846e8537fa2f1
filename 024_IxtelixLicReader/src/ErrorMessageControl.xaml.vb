Imports Ixtelix.Core

Public Class ErrorMessageControl
    Public Sub New()

        Resolver.AddResolveEventHandler(Nothing)

        ' This call is required by the designer.
        InitializeComponent()

    End Sub

End Class
