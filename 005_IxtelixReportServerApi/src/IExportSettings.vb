''' <summary>
''' Settings a report export reads: target folder, file name, optional date prefix, auto-open
''' program.
''' </summary>
Public Interface IExportSettings

    Property ExportPath As String
    Property ExportFileName As String
    Property ExportAddDatePrefix As Boolean
    Property ExportPrefixDateFormat As String
    Property ExportAutoOpen As Boolean
    Property ExportOpenWith As String

End Interface
