''' <summary>
''' COM-visible with a fixed GUID, so existing numeric values must not change. Unknown = 0 is
''' the default for an unset field.
''' </summary>
<System.Runtime.InteropServices.Guid("4ec56286-8cd9-4631-8e12-c0796872e7d0"), System.Runtime.InteropServices.ComVisible(True)>
Public Enum ConnectionType
    Unknown = 0

    ''' <summary>
    ''' ODBC Connection for native database connection (options $R für check ODBC connection )
    ''' </summary>
    ''' <remarks></remarks>
    SqlOdbc = 1

    ''' <summary>
    ''' ADO .net Connection for MS SQL Server
    ''' </summary>
    ''' <remarks></remarks>
    SqlNative = 2

    ''' <summary>
    ''' für Hybrid Datenbankansteuerung (sowohl SQL Server als auch Firebird)
    ''' </summary>
    ''' <remarks></remarks>
    SqlAdoNet = 3
End Enum
