' Turns an NBooking back into a Buchung with its positions, the reverse direction of
' BuchungNormalizer. Convert reuses one shared instance, and PositionDenormalizer maps each
' NBookPosition.
Imports System.Linq
Imports Ixtelix.ThirdParty.PreInterface

Public Class BuchungDenormalizer
    Inherits GenericConverter(Of NBooking, Buchung)

    ''' <summary>
    ''' Created on the first Convert call and reused afterwards. ConvertOriginItemToTarget reads no
    ''' instance state, so sharing the instance changes no result.
    ''' </summary>
    Private Shared _emptyNormalizer As BuchungDenormalizer

    Public Shared Function Convert(ByVal nBook As NBooking) As Buchung
        If _emptyNormalizer Is Nothing Then
            _emptyNormalizer = New BuchungDenormalizer()
        End If
        Return _emptyNormalizer.ConvertOriginItemToTarget(nBook)
    End Function

    Protected Overrides Function ConvertOriginItemToTarget(originItem As NBooking) As Buchung
        Dim bd = New Buchung
        With bd
            .belegnr = originItem.BelegNr
            ' The date is sent as a four-digit year, month and day joined by dashes, and any time
            ' of day is dropped.
            .datum = originItem.Datum.ToString("yyyy-MM-dd")
            .buchungsart = originItem.Buchungsart.ToString()
            ' A default, unset Guid leaves oidperiode and oidnrkreis unassigned instead of sending
            ' its string form.
            If Not originItem.OidPeriode = New Guid() Then
                .oidperiode = originItem.OidPeriode.ToString()
            End If
            If Not originItem.OidnrKreis = New Guid() Then
                .oidnrkreis = originItem.OidnrKreis.ToString()
            End If

            .positionen = BasicUtility _
                .ConvertAll(Of NBookPosition, Positionen, PositionDenormalizer)(originItem.Positionen).ToList()

        End With
        Return bd
    End Function
End Class

Public Class PositionDenormalizer
    Inherits GenericConverter(Of NBookPosition, Positionen)

    ''' <summary>
    ''' Writes back only text, amount, kontonr, sollhaben and kostenstellenr; oid, pos and btext2
    ''' are not set.
    ''' </summary>
    Protected Overrides Function ConvertOriginItemToTarget(originItem As NBookPosition) As Positionen
        Return New Positionen() With {
                .btext1 = originItem.Beschreibung,
                .betrag = originItem.Betrag,
                .kontonr = originItem.KontoNr,
                .sollhaben = originItem.Sollhaben,
                .kostenstellenr = originItem.CostCenterNr
            }
    End Function
End Class
