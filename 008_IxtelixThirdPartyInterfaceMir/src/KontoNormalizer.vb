' Maps a Konto record into an NAccount. kontonr and bez become Id and Name, habenbetrag and
' sollbetrag go through BasicUtility.ConvertString into Revenue and Expense, and oid is parsed
' into a Guid. The single zuordnung code drives both helpers, so they must stay in step.
Imports System
Imports Ixtelix.ThirdParty.PreInterface

Friend Class KontoNormalizer
    Inherits GenericConverter(Of Konto, NAccount)

    Protected Overrides Function ConvertOriginItemToTarget(ByVal mirKonto As Konto) As NAccount
        ' If zuordnung is outside 1 to 4, the helpers throw NotSupportedException. A null or
        ' malformed oid makes the Guid constructor throw. In either case the record yields no
        ' NAccount.
        Return New NAccount() With {
                .Id = mirKonto.kontonr,
                .Name = mirKonto.bez,
                .Revenue = BasicUtility.ConvertString(mirKonto.habenbetrag),
                .Expense = BasicUtility.ConvertString(mirKonto.sollbetrag),
                .AccountingType = GetNAccountingType(mirKonto.zuordnung),
                .SubType = GetNSubType(mirKonto.zuordnung),
                .Oid = New Guid(mirKonto.oid)
         }
    End Function

    Private Function GetNSubType(ByVal subtype As Integer) As NSubType
        Select Case subtype
            Case 1
                Return NSubType.Treasury
            Case 2
                Return NSubType.BOND
            Case 3
                Return NSubType.STOCK
            Case 4
                Return NSubType.REALSTATE
            Case Else
                Throw New NotSupportedException
        End Select
    End Function


    ''' <summary>
    ''' Works alongside GetNSubType. Codes 1 and 2 map to Asset, and 3 and 4 map to Liabilities. For
    ''' example, zuordnung 3 gives Liabilities with sub type STOCK.
    ''' </summary>
    Private Function GetNAccountingType(ByVal subtype As Integer) As NAccountingType
        Select Case subtype
            Case 1
                Return NAccountingType.Asset
            Case 2
                Return NAccountingType.Asset
            Case 3
                Return NAccountingType.Liabilities
            Case 4
                Return NAccountingType.Liabilities
            Case Else
                Throw New NotSupportedException
        End Select
    End Function
End Class
