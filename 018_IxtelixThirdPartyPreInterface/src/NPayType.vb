''' <summary>
''' How a booking is paid. Values count up from 100: BankBesr is 101 up to CashPay 107.
''' </summary>
Public Enum NPayType
    None = 100
    BankBesr
    BankEsr
    BankTransfer
    BankEft
    CreditCard
    CashRecive
    CashPay
End Enum
