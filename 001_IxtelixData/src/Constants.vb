''' <summary>
''' Backslash escapes make "#" and "/" literal, so the culture's date separator is not used.
''' Example: DT_UNIVERSALDATEFORMAT for 31 Dec 2000 gives "#12/31/2000#".
''' </summary>
Public Module Constants

    ''' <summary>
    ''' Universelles Format zum anzeigen eines Datumswertes.
    ''' </summary>
    Public Const DT_UNIVERSALDATEFORMAT As String = "\#MM\/dd\/yyyy\#"

    ''' <summary>
    ''' Universelles format zum anzeigen eines Datumswertes mit Uhrzeit (ohne #!).
    ''' </summary>
    Public Const DT_UNIVERSALLONGDATEFORMAT As String = "MM\/dd\/yyyy HH:mm:ss"

    ''' <summary>
    ''' Universelles Format zum anzeigen eines Datumswertes (siehe auch <example>#12/31/2000#</example>).
    ''' </summary>
    Public Const SQL_UNIVERSALDATEFORMAT As String = "yyyy-dd-MM HH:mm:ss"

    ''' <summary>
    ''' Universelles Format zum anzeigen eines kurzresn Datumswertes (siehe auch <example>12/31/2000</example>).
    ''' </summary>
    Friend Const SQL_UNIVERSALSHORTDATEFORMAT As String = "yyyy-dd-MM"

End Module
