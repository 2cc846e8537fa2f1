Public Enum NSubType
    ''' <summary>
    ''' Values count up from 50: Aktiv is 51, Passiv 52, Aufwand 53 and Ertrag 54.
    ''' </summary>
    Keine = 50

    Aktiv
    Passiv

    Aufwand
    Ertrag

    ''' <summary>
    ''' Names the web service connector uses for its account assignments 1 to 4.
    ''' </summary>
    Treasury = Aktiv
    BOND = Passiv
    STOCK = Aufwand
    REALSTATE = Ertrag
End Enum
