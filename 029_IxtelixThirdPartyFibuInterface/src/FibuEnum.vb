''' <summary>
'''     Fibu possibilities
''' </summary>
Public Enum FibuEnum
    ''' <summary>
    ''' Numbers are explicit and gapped; QueryFactory keys on them, so keep them fixed.
    ''' </summary>
    Sage = 1
    Mirus = 2
    Topal = 6
    MirusWeb = 7
End Enum
