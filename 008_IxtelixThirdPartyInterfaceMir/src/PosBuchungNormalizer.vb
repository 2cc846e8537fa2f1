' Maps incoming Buchung data into NBooking objects. Each Buchung carries positions and each
' position carries Kostenschema entries, converted in turn by PositionNormalizer and
' KostenSchemaNormalizer. DelBuchungNormalizer separately maps DelBuchungen into NDelBooking.
' String oids become Guids: required ones throw when missing or malformed, and optional ones are
' parsed only when not blank.
Imports System.Web.Script.Serialization
Imports Ixtelix.ThirdParty.PreInterface
Imports System.Linq

Public Class BuchungNormalizer
    Inherits GenericConverter(Of Buchung, NBooking)

    Protected Overrides Function ConvertOriginItemToTarget(originItem As Buchung) As NBooking
        Dim nBuchung = New NBooking()
        With nBuchung
            ' oid is required, because New Guid throws on Nothing or a malformed string, which
            ' stops the conversion of the whole booking.
            .Oid = New Guid(originItem.oid)
            .BelegNr = originItem.belegnr
            .BelegId = originItem.belegid
            .Datum = originItem.datum
            .Buchungsart = originItem.buchungsart
            .DateEdited = originItem.mdatum
            .UserEdited = originItem.muser
            ' oidperiode and oidnrkreis may be blank or whitespace, in which case the matching
            ' NBooking properties are left as they are instead of throwing.
            If Not String.IsNullOrWhiteSpace(originItem.oidperiode) Then
                .OidPeriode = New Guid(originItem.oidperiode)
            End If
            If Not String.IsNullOrWhiteSpace(originItem.oidnrkreis) Then
                .OidnrKreis = New Guid(originItem.oidnrkreis)
            End If

            .Positionen = BasicUtility _
                .ConvertAll(Of Positionen, NBookPosition, PositionNormalizer)(originItem.positionen).ToList
        End With
        Return nBuchung
    End Function
End Class

Public Class PositionNormalizer
    Inherits GenericConverter(Of Positionen, NBookPosition)

    Protected Overrides Function ConvertOriginItemToTarget(originItem As Positionen) As NBookPosition
        Dim nBookingPosition = New NBookPosition()
        With nBookingPosition
            ' The position oid is required like the booking oid, while oidkostenstelle and
            ' oidkostenschema below are optional.
            .Oid = New Guid(originItem.oid)
            .Pos = originItem.pos
            .Beschreibung = GetDescription(originItem)
            .Betrag = originItem.betrag
            .KontoNr = originItem.kontonr
            .Sollhaben = originItem.sollhaben
            If Not String.IsNullOrWhiteSpace(originItem.oidkostenstelle) Then
                .OidCostCenter = New Guid(originItem.oidkostenstelle)
            End If
            .CostCenterNr = originItem.kostenstellenr
            If Not String.IsNullOrWhiteSpace(originItem.oidkostenschema) Then
                .OidCostShema = New Guid(originItem.oidkostenschema)
            End If

            .KostenSchemas = BasicUtility _
                .ConvertAll(Of Kostenschema, NKostenschema, KostenSchemaNormalizer)(originItem.kostenschema).ToList
        End With

        Return nBookingPosition
    End Function

    ''' <summary>
    ''' Joins both text lines. btext1 "A" with btext2 "B" gives "A", CRLF, "B", and a blank btext2
    ''' leaves only btext1. A blank btext1 returns btext2 unchanged, which may itself be blank or
    ''' Nothing.
    ''' </summary>
    Private Function GetDescription(ByVal pos As Positionen) As String
        If Not String.IsNullOrWhiteSpace(pos.btext1) Then
            GetDescription = pos.btext1
            If Not String.IsNullOrWhiteSpace(pos.btext2) Then
                GetDescription &= vbCrLf & pos.btext2
            End If

        ElseIf String.IsNullOrWhiteSpace(pos.btext1) Then
            GetDescription = pos.btext2
        Else
            GetDescription = ""
        End If
    End Function
End Class

Public Class KostenSchemaNormalizer
    Inherits GenericConverter(Of Kostenschema, NKostenschema)

    ''' <summary>
    ''' The Kostenschema oid goes into OidCostCenter, while kostenstellenr, prozent, betrag and
    ''' fwbetrag are copied unchanged.
    ''' </summary>
    Protected Overrides Function ConvertOriginItemToTarget(originItem As Kostenschema) As NKostenschema
        Return New NKostenschema() With {
                .OidCostCenter = New Guid(originItem.oid),
                .CostCenterNr = originItem.kostenstellenr,
                .Prozent = originItem.prozent,
                .Betrag = originItem.betrag,
                .FwBetrag = originItem.fwbetrag
            }
    End Function
End Class

Public Class DelBuchungNormalizer
    Inherits GenericConverter(Of DelBuchungen, NDelBooking)

    ''' <summary>
    ''' A deletion record needs a valid oid, and datum is passed through as DelDate.
    ''' </summary>
    Protected Overrides Function ConvertOriginItemToTarget(originItem As DelBuchungen) As NDelBooking
        Return New NDelBooking() With {
                        .Oid = New Guid(originItem.oid),
                        .DelDate = originItem.datum
        }
    End Function
End Class
