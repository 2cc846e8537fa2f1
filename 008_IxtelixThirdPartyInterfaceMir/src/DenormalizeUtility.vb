' Static helpers that turn a normalized booking into values the Buchdet side needs: VAT entries,
' the payment line, and checks on currency, pay type and VAT rate. GetVATLines merges explicit VAT
' lines with tax entries that MatchExisitngTaxEntries derives from the booking lines, and those
' entries take their account numbers from OriginalKontonrFromTaxType. The other members are
' independent read-only checks on the booking.
Imports System.Collections.Generic
Imports Ixtelix.ThirdParty.PreInterface

Public Class DenormalizeUtility

    Public Shared Function GetVATLines(nBuchung As NBooking) As List(Of Buchdet)

        Dim definedTaxes As List(Of Buchdet) = MatchExisitngTaxEntries(nBuchung)

        ' Only a booking with exactly two VAT lines takes this path. With any other count, or
        ' none, the line-derived entries are returned as they are, which is Nothing when the
        ' booking has no Lines.
        If nBuchung.VatLines IsNot Nothing AndAlso nBuchung.VatLines.Count = 2 Then
            Dim vatLines = New List(Of Buchdet) From {
                New Buchdet With {.kontonr = nBuchung.VatLines(0).VatCode.Replace(".", ""),
                                  .USTBetrag = ToBuchwaehr(nBuchung.VatLines(0).VatAmount)},
                New Buchdet With {.kontonr = nBuchung.VatLines(1).VatCode.Replace(".", ""),
                                  .USTBetrag = ToBuchwaehr(nBuchung.VatLines(1).VatAmount)}}

            ' Line-derived taxes are deduplicated by converted amount only. For example, VAT lines
            ' of 7.70 and 2.50 plus line taxes of 7.70 and 1.00 give 7.70, 2.50 and 1.00, and the
            ' line entry of 7.70 is dropped even if its account differs.
            For Each tax In If(definedTaxes, New List(Of Buchdet))
                If Not vatLines.Any(Function(itm) tax.USTBetrag = itm.USTBetrag) Then
                    vatLines.Add(tax)
                End If
            Next

            Return vatLines
        Else
            Return definedTaxes
        End If

    End Function

    Public Shared Function isDetailCurrency(nBuchung As NBooking) As Boolean
        ' True when no currency code is set or the code is EUR.
        Return (CType(nBuchung, NMBooking).CurrencyCode Is Nothing OrElse nBuchung.CurrencyCode = "EUR")
    End Function

    Private Shared Function MatchExisitngTaxEntries(nBuchung As NBooking) As List(Of Buchdet)
        If nBuchung.Lines Is Nothing Then
            Return Nothing
        End If

        ' Only lines with a VAT code and a positive tax amount produce an entry, so lines with
        ' zero or negative tax are skipped.
        Return nBuchung.Lines.Where(Function(x) x.VatCode IsNot Nothing AndAlso x.VatTaxAmount > 0).Select(Function(x) New Buchdet With {
                                        .kontonr = OriginalKontonrFromTaxType(x.VatCode),
                                        .USTBetrag = ToBuchwaehr(x.VatTaxAmount)}).ToList

    End Function

    Public Shared Function OriginalKontonrFromTaxType(taxType As String) As String
        Return $"M.{NTaxType.Parse(taxType, True).ToString("D"c)}"
    End Function

    ''' <summary>
    ''' Sollkonto = PayKto kann Debitoren- Kreditor-, Kassen und Bankkonto sein.
    ''' </summary>
    ''' <param name="nBuchung"></param>
    ''' <returns></returns>
    Public Shared Function payLineIsSKTO(nBuchung As NBooking) As Boolean
        ' True for these seven bank, card and cash pay types; every other pay type gives False.
        Return nBuchung.PayType = NPayType.BankBesr OrElse
                nBuchung.PayType = NPayType.BankEsr OrElse
                nBuchung.PayType = NPayType.BankTransfer OrElse
                nBuchung.PayType = NPayType.BankEft OrElse
                nBuchung.PayType = NPayType.CreditCard OrElse
                nBuchung.PayType = NPayType.CashRecive OrElse
                nBuchung.PayType = NPayType.CashPay
    End Function

    Public Shared Function GetPayLine(nBuchung As NBooking) As NLine
        ' A pay line is chosen only from exactly two lines; any other count returns Nothing.
        If nBuchung.Lines Is Nothing OrElse nBuchung.Lines.Count <> 2 Then
            Return Nothing
        End If

        If nBuchung.Lines(1).Amount <> nBuchung.BookAmountLeft AndAlso Decimal.Round(nBuchung.Lines(0).Amount, 2) = nBuchung.BookAmountLeft Then
            Return nBuchung.Lines(0)
        End If

        Return nBuchung.Lines(1)
    End Function

    Public Shared Function isValidVatRate(taxeRate As Decimal) As Boolean
        Return NTaxRate.isProbablyValidTaxRate(taxeRate, "SwissVat.CH")
    End Function


End Class
