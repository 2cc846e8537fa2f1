Public Enum NPlanArt
    Undefined = 70
    Root
    Group
    Account
    ''' <summary>
    ''' Root is 71, Group 72 and Account 73. Counter is fixed at 75, leaving 74 unused, and
    ''' WhiteLine is 76.
    ''' </summary>
    Counter = 75
    WhiteLine

    ''' <summary>
    ''' The node kinds of the web service's chart of accounts: Gruppe is Group, Zaehler is Counter and
    ''' ToBeSet (an unknown kind) is Undefined; Summe, Ergebnis and Mieter follow from 77 on.
    ''' </summary>
    Gruppe = Group
    Zaehler = Counter
    ToBeSet = Undefined
    Summe = 77
    Ergebnis
    Mieter
End Enum
