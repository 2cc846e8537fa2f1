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
End Enum
