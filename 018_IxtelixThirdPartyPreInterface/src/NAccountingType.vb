''' <summary>
''' Gibt die Kontoart an: Bilanzkonto oder Erfolgskonto.
''' </summary>
Public Enum NAccountingType
    ''' <summary>
    ''' Values count up from 90: EarningsStatement is 91 and BalanceSheet 92.
    ''' </summary>
    None = 90

    ''' <summary>
    ''' Aufwand oder Ertrag
    ''' </summary>
    EarningsStatement

    ''' <summary>
    ''' Aktiv- oder passivkonto
    ''' </summary>
    BalanceSheet

    ''' <summary>
    ''' Names the web service connector uses: Asset and Bilanzkonto for balance sheet accounts,
    ''' Liabilities for expense and revenue accounts.
    ''' </summary>
    Asset = BalanceSheet
    Bilanzkonto = BalanceSheet
    Liabilities = EarningsStatement
End Enum
