''' <summary>
''' Checks VAT rates (in percent) against the rates a VAT system has had.
''' </summary>
Public NotInheritable Class NTaxRate
    Private Shared ReadOnly _rates As New Dictionary(Of String, Decimal()) From {
        {"SwissVat.CH", {0D, 2.4D, 2.5D, 2.6D, 3.6D, 3.7D, 3.8D, 7.6D, 7.7D, 8D, 8.1D}}}

    Private Sub New()
    End Sub

    ''' <summary>
    ''' True when the rate, rounded to one decimal, is one of the system's rates, so a rate computed
    ''' from amounts (7.69) still counts. An unknown system gives False.
    ''' </summary>
    Public Shared Function isProbablyValidTaxRate(taxRate As Decimal, vatSystem As String) As Boolean
        Dim rates As Decimal() = Nothing
        If Not _rates.TryGetValue(vatSystem, rates) Then Return False
        Return rates.Contains(Decimal.Round(taxRate, 1))
    End Function
End Class
