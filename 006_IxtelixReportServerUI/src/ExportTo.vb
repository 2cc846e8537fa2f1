Public Enum ExportTo As Integer
    ''' <summary>
    ''' This is zero, so an unset ExportTo value means no export.
    ''' </summary>
    None = 0
    PDF = 1
    ExcelData = 2
    ExcelFormatted = 3
    Word = 4
    CSV = 5
    Text = 6
End Enum
