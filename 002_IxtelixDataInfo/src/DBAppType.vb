''' <summary>
''' Unknown is 0, the default of an unassigned DBAppType.
''' </summary>
Public Enum DBAppType
    Unknown
    MSSql
    Anywhere
    ''' <summary>
    ''' Further back ends the dump code (003) tells apart; InfoMasterApp is its default.
    ''' </summary>
    PervasiveSql
    Oracle
    InfoMasterApp
End Enum
