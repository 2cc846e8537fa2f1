''' <summary>
''' Non (0, the default) turns condensing off; Kostenstelle and Anlage select its mode.
''' </summary>
Public Enum VerdichtOption
    Non
    Kostenstelle
    Anlage
End Enum
