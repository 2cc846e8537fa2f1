' Converts budgets in both directions between NBudget and Budget. Guids travel as strings: the
' denormalizer writes them with ToString and the normalizer parses them back, so OidKonto and
' OidPeriode survive a round trip.
Imports Ixtelix.ThirdParty.PreInterface

Public Class BudgetDenormalizer
    Inherits GenericConverter(Of NBudget, Budget)

    Private Shared _emptyNormalizer As BudgetDenormalizer

    ''' <summary>
    ''' Reuses one lazily created instance that holds no state, as BuchungDenormalizer.Convert does.
    ''' </summary>
    Public Shared Function Convert(ByVal nBudget As NBudget) As Budget
        If _emptyNormalizer Is Nothing Then
            _emptyNormalizer = New BudgetDenormalizer()
        End If
        Return _emptyNormalizer.ConvertOriginItemToTarget(nBudget)
    End Function


    Protected Overrides Function ConvertOriginItemToTarget(originItem As NBudget) As Budget
        Return New Budget() With {
                .budget = originItem.Betrag,
                .oidkonto = originItem.OidKonto.ToString(),
                .oidperiode = originItem.OidPeriode.ToString()
                }
    End Function
End Class

Public Class BudgetNormalizer
    Inherits GenericConverter(Of Budget, NBudget)

    ''' <summary>
    ''' Unlike the booking normalizer, this requires both oids, so blank or malformed strings throw.
    ''' </summary>
    Protected Overrides Function ConvertOriginItemToTarget(originItem As Budget) As NBudget
        Return New NBudget() With {
                .Betrag = originItem.budget,
                .OidKonto = New Guid(originItem.oidkonto),
                .OidPeriode = New Guid(originItem.oidperiode)
            }
    End Function
End Class
