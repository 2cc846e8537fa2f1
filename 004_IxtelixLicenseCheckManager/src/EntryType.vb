''' <summary>
''' Seven entry kinds with fixed integer values from 0 (None) to 6 (Periodical).
''' </summary>
Public Enum EntryType
    None = 0
    Normal = 1
    Info = 2
    Warning = 3
    [Error] = 4
    Refresh = 5
    Periodical = 6
End Enum
