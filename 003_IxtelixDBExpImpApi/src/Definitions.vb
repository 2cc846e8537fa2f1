''' <summary>
''' Five enumerations for product flavour, connection kind, transfer direction, database engine and
''' load mode; all but ImpExpProcess start with None.
''' </summary>
Public Enum FlavourType
    None
    Obolus
    Columna
    Vastum
    Sage50
    ReportServer
    Seek
    Seek_Obolus
End Enum

Public Enum ConnType
    None
    ODBC
    Manual
End Enum

Public Enum ImpExpProcess
    Export
    Import
End Enum

Public Enum DataBaseType
    None
    MSSqlServer
    Sybase
    Postgress
End Enum

Public Enum LoadType
    None
    Overwrite
    Update
    Add
End Enum
