''' <summary>
''' Integer-coded options handed to the late-bound accounting objects: the collection wrappers pass
''' AccountNavigation values to LesenRel and SortKey values to SetIndex.
''' </summary>
Public Enum AccountNavigation As Integer
    First = 0
    Equal = 1
    Previous = 2
    ''' <summary>
    ''' Named with a trailing underscore because Next is a Visual Basic keyword.
    ''' </summary>
    Next_ = 3
End Enum

Public Enum FibuType As Integer
    AktivKonto = 0
    PassivKonto = 1
    AufwandKonto = 2
    ErtragsKonto = 3
    Hilfskonto_Soll = 4
    Hilfskonto_Haben = 5
    Hilfskostenstelle_Soll = 6
    Kostenträger_Haben = 7
    Vorkostenstelle_Soll = 8
    ProjektHaben = 9
    Hauptkostenstelle_Soll = 10
End Enum

Public Enum LoginType As Integer
    IniOnly = 0
    FibuNT = 1
    DebiNT = 2
    KrediNT = 3
End Enum

Public Enum SortKey As Integer
    DocumentNr = 0
    Account = 1
    PKnr = 2
    OPnr = 3
    InputOrder = 4
    DocId = 5
    GFNrDate = 6
    TimeStamp = 7
End Enum

Public Enum Source As Integer
    FibuNT = 0
    DebiNT = 1
    KrediNT = 2
    Other = 3
End Enum
