''' <summary>
''' Unknown is 0, the default of an unassigned DBAppType.
''' </summary>
Public Enum DBAppType
    Unknown
    MSSql
    Anywhere
End Enum
