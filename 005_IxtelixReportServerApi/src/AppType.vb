''' <summary>
''' Application identifiers with explicit, non-consecutive values, listed out of numeric order.
''' </summary>
Public Enum AppType
    Overall = 0
    Vastum = 1
    LicManager = 2
    Obolus = 21
    Columna = 25
    DBInterface = 31
    ReportServer = 99
    Anbu = 41
    Kore = 42
    WebApp = 50
End Enum
