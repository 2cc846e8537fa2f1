''' <summary>
''' One line of a booking with its amount and the VAT code and VAT amount it carries.
''' </summary>
Public Class NLine
    Public Property Amount As Decimal
    Public Property VatCode As String
    Public Property VatTaxAmount As Decimal
End Class

''' <summary>
''' One VAT line of a booking: the VAT code and the VAT amount.
''' </summary>
Public Class NVatLine
    Public Property VatCode As String
    Public Property VatAmount As Decimal
End Class
