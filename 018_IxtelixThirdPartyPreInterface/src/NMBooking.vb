''' <summary>
''' A booking in a currency of its own (CurrencyCode); Nothing there means the client's currency.
''' </summary>
Public Class NMBooking
    Inherits NBooking
End Class
