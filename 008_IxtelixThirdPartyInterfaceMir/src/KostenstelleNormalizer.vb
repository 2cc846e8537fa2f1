' Converts a Kostenstelle into an NAccount that carries only kostenstellenr and bez as Id and
' Name. No other member is set here.
Imports Ixtelix.ThirdParty.PreInterface

Friend Class KostenstelleNormalizer
    Inherits GenericConverter(Of Kostenstelle, NAccount)

    Protected Overrides Function ConvertOriginItemToTarget(ByVal mirKostenstelle As Kostenstelle) As NAccount
        Return New NAccount() With {
                .Id = mirKostenstelle.kostenstellenr,
                .Name = mirKostenstelle.bez
         }
    End Function
End Class
