' Writes the rows of a WPF DataGrid into a single-sheet .xlsx workbook with the Open XML SDK, then
' opens the file. ExportToExcel asks for a path and calls CreateSpreadsheetWorkbook. That method
' gets the per-column export helpers from DgHelper, builds the stylesheet from them and then fills
' the sheet. GenerateStylesheet must run first, because it stores each column's cell-format index
' in the helper's StyleIndex, which InsertValuesInWorksheet puts on data cells. Column widths are
' estimated by measuring text with a cached GDI+ Graphics, keeping the widest value per column.
Imports System.ComponentModel.DataAnnotations
Imports System.Globalization
Imports System.Reflection
Imports System.Windows.Controls
Imports DocumentFormat.OpenXml
Imports DocumentFormat.OpenXml.Packaging
Imports DocumentFormat.OpenXml.Spreadsheet
Imports Microsoft.Win32
Imports System.Drawing
Imports System.Drawing.Text
Imports System.IO
Imports System.Windows
Imports Ixtelix.Windows.Controls.Core
Imports Ixtelix.Windows.Tools
Imports Ixtelix.Data

Public Module DataGridExcelExport

    ''' <summary>
    ''' Shared by the stylesheet fonts and by the measuring font, so widths are measured with the
    ''' same face and size the workbook declares.
    ''' </summary>
    Private Const FontName As String = "Calibri"
    Private Const FontSize As Double = 11.0
    ''' <summary>
    ''' Bold even though data cells use the regular font, so every measured width follows the bold
    ''' header style; the size is in points.
    ''' </summary>
    Private ReadOnly Font As New System.Drawing.Font(FontName, CSng(FontSize), System.Drawing.FontStyle.Bold,
                                      GraphicsUnit.Point)
    ''' <summary>
    ''' Created on first use by the Graphics property and kept for the lifetime of the module, so
    ''' all width measurements share it.
    ''' </summary>
    Private _Graphics As Graphics
    ''' <summary>
    ''' Custom pattern equivalent to the .NET round-trip "o" specifier; the date expansion returns
    ''' it for 'O' and 'o'.
    ''' </summary>
    Private Const RoundtripFormat As String = "yyyy'-'MM'-'dd'T'HH':'mm':'ss.fffffffK"

    Public Sub ExportToExcel(dataGrid As DataGrid, Optional sheetName As String = Nothing)
        If dataGrid Is Nothing Then Throw New ArgumentNullException(NameOf(dataGrid))

        Try
            Dim dlg As New SaveFileDialog
            dlg.DefaultExt = ".xlsx"
            dlg.Filter = "Excel Workbook (*.xlsx)| *.xlsx"
            dlg.FilterIndex = 2
            dlg.RestoreDirectory = True

            ' ShowDialog returns a nullable Boolean; comparing with True treats both False
            ' (cancel) and Nothing as no export.
            If dlg.ShowDialog() = True Then
                ' OpenFile creates or truncates the chosen file; it is closed at once so
                ' SpreadsheetDocument.Create can write to the same path.
                Dim fsOpenedFile As Stream = dlg.OpenFile
                If fsOpenedFile IsNot Nothing Then
                    fsOpenedFile.Close()
                    fsOpenedFile.Dispose()
                End If

                ' Only a non-blank path is written and then handed to Process.Start to open the
                ' new workbook.
                If Not String.IsNullOrWhiteSpace(dlg.FileName) Then
                    CreateSpreadsheetWorkbook(dataGrid, dlg.FileName, sheetName)
                    System.Diagnostics.Process.Start(dlg.FileName)
                Else
                    MessageBox.Show(UiStrings.MsgPleaseSelectValidPathForExcelFile,
                                    UiStrings.TitleInvalidPathExcelFile, MessageBoxButton.OK, MessageBoxImage.Error)
                End If
            End If
        Catch ex As IO.IOException
            ' Only IO errors, such as the file being locked by another program, become a message
            ' box titled after the grid's window; other exceptions propagate to the caller.
            MessageBox.Show(ex.Message, UIHelper.GetWindowTitle(dataGrid), MessageBoxButton.OK, MessageBoxImage.Error)
        End Try
    End Sub

    Public Sub CreateSpreadsheetWorkbook(dataGrid As DataGrid, filepath As String, Optional sheetName As String = Nothing)
        If dataGrid Is Nothing Then Throw New ArgumentNullException(NameOf(dataGrid))

        ' The wait cursor is set before any work and removed in Finally, so it is restored even
        ' when creation throws.
        UIHelper.SetWaitCursor()

        Try
            ' Create overwrites any existing file at filepath; disposal at End Using writes and
            ' closes the package.
            Using spreadsheet As SpreadsheetDocument = SpreadsheetDocument.Create(filepath, SpreadsheetDocumentType.Workbook)
                Dim workbookpart As WorkbookPart = spreadsheet.AddWorkbookPart()
                workbookpart.Workbook = New Workbook()

                ' GenerateStylesheet writes StyleIndex into these helpers, so it has to run
                ' before the same list is handed to InsertValuesInWorksheet.
                Dim dgColExpHelpers = DgHelper.GetDgColExpHelpers(dataGrid, Nothing)
                Dim stylesheet As Stylesheet = GenerateStylesheet(dgColExpHelpers)
                workbookpart.AddNewPart(Of WorkbookStylesPart)().Stylesheet = stylesheet
                Dim worksheetPart As WorksheetPart = workbookpart.AddNewPart(Of WorksheetPart)
                worksheetPart.Worksheet = New Worksheet(New SheetData)
                ' A workbook lists its sheets in a Sheets element; the Sheet entry reaches the
                ' worksheet part through its relationship id.
                Dim sheets As Sheets = spreadsheet.WorkbookPart.Workbook.AppendChild(Of Sheets)(New Sheets())
                Dim sheet As New Sheet
                sheet.Id = spreadsheet.WorkbookPart.GetIdOfPart(worksheetPart)
                sheet.SheetId = 1
                If Not String.IsNullOrWhiteSpace(sheetName) Then
                    sheet.Name = sheetName
                Else
                    ' A missing or blank sheet name falls back to the fixed name "Tabelle1".
                    sheet.Name = "Tabelle1"
                End If
                sheets.Append(sheet)
                InsertValuesInWorksheet(dataGrid, worksheetPart, dgColExpHelpers)
                workbookpart.Workbook.Save()
            End Using

        Catch ex As Exception
            Throw
        Finally
            UIHelper.RemoveWaitCursor()
        End Try
    End Sub


    'damit Datum in Excel als formatiertes Datum, z.B "dd/MM/yyyy" geschrieben werden kann, ist es dringend notwendig, dass ein geeigneter NumberFormatId für Datums-Formatierung angegeben wird; 
    'Beispiel numberFormatId="165" formatCode="&quot;DatumsFormat zum Prüfen&quot; dd/MM/yyyy"
    'Falls dieses Format in Excel nicht bekannt ist, dann wird automatisch ein passendes Zahl-Format gewählt, was z.B. nur Zahlen aber keinesfalls Buchstaben zulässt
    'D.h. Buchstaben werden kommentarlos ignoriert, auch wenn zuvor als Datums-Format ohne Buchstaben z.B. "dd/MM/yyyy", beim speichern der Datei, falls als CustomFormat Buchstaben vorkommen, werden sie ignoriert und auf eine minimal fehler-vermeidende Art und Weise entfernt
    '---
    'Beispiel NumberFormat-nicht korrekt:
    '<x:numFmt numFmtId="100" formatCode="&quot;DatumsFormat zum Prüfen&quot; dd/MM/yyyy">
    '<x:xf numFmtId="100" fontId="0" fillId="0" borderId="0" xfId="0"  applyNumberFormat="1"/>
    '---
    'Beispiel NumberFormat-korrekt:

    '<numFmt numFmtId="165" formatCode="&quot;Umsatz pro&quot; dd/MM/yyyy"/>
    '<c r="B9" t="s" s="11">
    'x:cell r="B9" s="165">
    '<v>Umsatz pro 12/02/2011</v>
    '</x:cell>
    '<xf numFmtId="165" fontId="0" fillId="0" borderId="0" xfId="0" applyNumberFormat="1"/>
    Private Function GenerateStylesheet(dgCols As List(Of DgColExpHelper)) As Stylesheet
        ' Parts are appended in the order the SpreadsheetML schema requires for a stylesheet:
        ' numFmts, fonts, fills, borders, cellStyleXfs, cellXfs, cellStyles, dxfs, tableStyles.
        ' Reordering the Append calls below gives a stylesheet that no longer matches the schema.
        Dim stylesheet As New Stylesheet

        Dim fonts As New Fonts
        Dim excelFont As Spreadsheet.Font = New Spreadsheet.Font
        excelFont.FontName = New FontName With {
                .Val = FontName
                }
        excelFont.FontSize = New FontSize With {
                .Val = FontSize
                }
        ' Font 0 is regular; the default cell format and every custom number format use it.
        fonts.Append(excelFont)
        excelFont = New Spreadsheet.Font With {
            .Bold = New Bold
            }
        excelFont.FontName = New FontName With {
                .Val = FontName
                }
        excelFont.FontSize = New FontSize With {
                .Val = FontSize
                }
        excelFont.FontFamilyNumbering() = New FontFamilyNumbering With {
        .Val = 2 ' Swiss
        }
        ' Font 1 is bold; only the header format at cell-format index 1 refers to it.
        fonts.Append(excelFont)
        ' Each Count is set after the last Append, so it equals the number of children.
        fonts.Count = fonts.ChildElements.Count
        '------
        Dim fills As New Fills
        Dim fill As Fill = New Fill With {
            .PatternFill = New PatternFill With {
              .PatternType = PatternValues.None
              }
            }
        fills.Append(fill)
        'WICHTIG, DA Nr 0 und Nr 1 immer von Excel reserviert, d.h. Reihenfolge beachten !
        fill = New Fill With {
            .PatternFill = New PatternFill With {
              .PatternType = PatternValues.Gray125
              }
            }
        fills.Append(fill)
        fill = New Fill With {
                .PatternFill = New PatternFill With {
                  .PatternType = PatternValues.Solid,
                  .ForegroundColor = New ForegroundColor With {
                      .Theme = 2
                      },
                  .BackgroundColor = New BackgroundColor With {
                      .Indexed = 64
                      }
                  }
                }
        ' Fill 2 is the solid fill used by the header format.
        fills.Append(fill)
        fills.Count = fills.ChildElements.Count
        '------
        Dim borders As New Borders
        Dim border As Spreadsheet.Border = New Spreadsheet.Border With {
            .LeftBorder = New LeftBorder,
            .RightBorder = New RightBorder,
            .TopBorder = New TopBorder,
            .BottomBorder = New BottomBorder,
            .DiagonalBorder = New DiagonalBorder
            }
        ' A single empty border; every cell format refers to border 0.
        borders.Append(border)
        borders.Count = borders.ChildElements.Count
        '------
        Dim cellStyleFormats As New CellStyleFormats()
        Dim cellStyleFormat As CellFormat = New CellFormat With {
            .NumberFormatId = 0,
            .FontId = 0,
            .FillId = 0,
            .BorderId = 0}
        cellStyleFormats.Append(cellStyleFormat)
        cellStyleFormats.Count = cellStyleFormats.ChildElements.Count
        '------
        Dim numFmtId As UInteger = 164 'Zahlenformate Excel < 164 sind reserviert, deshalb schon schmart an dieser Stelle
        Dim numberingFormats As New NumberingFormats
        Dim cellFormats As New CellFormats
        Dim cellFormat As CellFormat
        cellFormat = New CellFormat With {
             .NumberFormatId = 0,
             .FontId = 0,
             .FillId = 0,
             .BorderId = 0,
            .FormatId = 0
              }
        ' Cell format 0 is the default for cells with StyleIndex 0 or no StyleIndex.
        cellFormats.Append(cellFormat)
        ' Cell format 1 is the header style: built-in number format 49 (text, "@"), bold font 1
        ' and fill 2. InsertValuesInWorksheet hard-codes StyleIndex 1 for header cells.
        cellFormat = New CellFormat With {
           .NumberFormatId = 49,
           .FontId = 1,
           .FillId = 2,
           .BorderId = 0,
           .FormatId = 0,
            .ApplyNumberFormat = True,
            .ApplyFont = True,
            .ApplyFill = True}
        cellFormats.Append(cellFormat)

        ' Maps each distinct pattern to the cell-format index created for it, so columns sharing a
        ' pattern share one numFmt and one cell format. Example: two columns with "dd.MM.yyyy" and
        ' one with "#,##0.00" give numFmtIds 165 and 166 and cell-format indexes 2 and 3.
        Dim CustomNumberFormats As New Dictionary(Of String, UInt32)
        For Each colHelper In dgCols

            ' Columns without a pattern keep whatever StyleIndex DgHelper gave them.
            If String.IsNullOrWhiteSpace(colHelper.CustomFormatPattern) Then
                Continue For
            End If

            If Not CustomNumberFormats.ContainsKey(colHelper.CustomFormatPattern) Then
                numFmtId += 1
                CustomNumberFormats.Add(colHelper.CustomFormatPattern,
                           CreateNumberFormat(numberingFormats, cellFormats, numFmtId, colHelper.CustomFormatPattern))
            End If

            ' This also runs for repeated patterns, so every column that has a pattern gets its
            ' index here.
            colHelper.StyleIndex = CustomNumberFormats(colHelper.CustomFormatPattern)
        Next

        'WICHTIG, DA die Formate alle fortlaufend mit numFmtId von 164 bis n
        'geschrieben werden müssen, kann der Dictionary nicht gleichzeitig Hashtable
        'sein, d.h. die Reihenfolge muß mit numberingFormats übereinstimmen.
        numberingFormats.Count = numberingFormats.ChildElements.Count
        cellFormats.Count = cellFormats.ChildElements.Count

        stylesheet.Append(numberingFormats)
        stylesheet.Append(fonts)
        stylesheet.Append(fills)
        stylesheet.Append(borders)
        stylesheet.Append(cellStyleFormats)
        stylesheet.Append(cellFormats)

        ' The single Normal style points at cell-style format 0.
        Dim cellStyles As New CellStyles
        Dim cellStyle As CellStyle = New CellStyle With {
            .Name = "Normal",
            .FormatId = 0,
            .BuiltinId = 0
              }
        cellStyles.Append(cellStyle)
        cellStyles.Count = cellStyles.ChildElements.Count
        stylesheet.Append(cellStyles)

        ' Empty differential formats and table styles; only the default table and pivot style
        ' names are set.
        Dim differentialFormats As New DifferentialFormats With {
              .Count = 0}
        stylesheet.Append(differentialFormats)

        Dim tableStyles As New TableStyles With {
              .Count = 0,
              .DefaultTableStyle = "TableStyleMedium9",
              .DefaultPivotStyle = "PivotStyleLight16"}
        stylesheet.Append(tableStyles)

        Return stylesheet
    End Function


    ''' <summary>
    ''' Turns the measured widths into a cols element with one col per entry. Positions are 1, 2, 3
    ''' and so on, in the dictionary's enumeration order, whose keys were first added by the header
    ''' loop column by column. Example: three entries give min = max = 1, 2 and 3.
    ''' </summary>
    Private Function AutoFit_Columns(colWidths As Dictionary(Of String, Double)) As Columns
        Dim s As Columns = New Columns()
        Dim colIndex As Integer = 1

        For Each keyValuePair In colWidths
            Dim colExch As Column = New Column

            '<cols>
            '    <col width="12.85546875" min="1" max="1" customWidth="1"/>
            '    <col width="41.5703125" min="2" max="2" customWidth="1"/>
            '    <col width="18.28515625" min="3" max="3" customWidth="1"/>
            '</cols>

            colExch.Min = Convert.ToUInt32(colIndex)
            colExch.Max = Convert.ToUInt32(colIndex)
            colExch.Width = keyValuePair.Value
            ' CustomWidth marks the width as explicitly set instead of the sheet default.
            colExch.CustomWidth = True

            s.Append(colExch)
            colIndex = colIndex + 1
        Next

        Return s
    End Function


    ''' <summary>
    ''' Keeps the largest width seen per key: the first call adds the key, and later calls can only
    ''' raise it. Example: 10.2, then 8.5, then 12.1 leaves 12.1. A Nothing dictionary makes the
    ''' call a no-op.
    ''' </summary>
    Private Sub SetColWidth(dict As Dictionary(Of String, Double), key As String, width As Double)
        If dict Is Nothing Then
            Exit Sub
        End If

        If dict.ContainsKey(key) Then
            If dict(key) < width Then
                dict(key) = width
            End If
        Else
            dict.Add(key, width)
        End If
    End Sub


    ''' <summary>
    ''' Converts the pixel width of text in the bold measuring font into a column width. The result
    ''' is never below 7.6, which blank text gets directly. Example: text measuring 82 px gives (82
    ''' - 12 + 5) / 7 + 1 + 0.4 = 75 / 7 + 1.4 ≈ 12.11.
    ''' </summary>
    Private Function GetWidth(text As String) As Double
        If String.IsNullOrWhiteSpace(text) Then
            Return 7.6
        Else
            Return System.Math.Max((Graphics.MeasureString(text, Font).Width - 12 + 5) / 7 + 1 + 0.4, 7.6)
        End If
    End Function


    ''' <summary>
    ''' Lazily creates a Graphics on a 1x1 bitmap, which serves only as a measuring surface. Pixel
    ''' page units make MeasureString return pixels, which GetWidth expects.
    ''' </summary>
    Private ReadOnly Property Graphics As Graphics
        Get
            If _Graphics Is Nothing Then
                _Graphics = System.Drawing.Graphics.FromImage(New Bitmap(1, 1))
                _Graphics.TextRenderingHint = System.Drawing.Text.TextRenderingHint.AntiAlias
                _Graphics.PageUnit = System.Drawing.GraphicsUnit.Pixel
            End If
            Return _Graphics
        End Get
    End Property


    ''' <summary>
    ''' Reads the culture of the application's dispatcher thread rather than the calling thread, so
    ''' callers on other threads still get the UI thread's formats.
    ''' </summary>
    Friend Function GetDateTimeFormatInfo() As DateTimeFormatInfo
        Return Application.Current.Dispatcher.Thread.CurrentCulture.DateTimeFormat
    End Function


    ''' <summary>
    ''' Maps one .NET standard date/time format specifier to the custom pattern it stands for in
    ''' dtfi. Example with the invariant culture: 'd' gives "MM/dd/yyyy" and 'g' gives "MM/dd/yyyy
    ''' HH:mm". Any character not listed below throws a FormatException.
    ''' </summary>
    Friend Function ExpandStandardFormatToCustomPattern(dtfi As DateTimeFormatInfo, format As Char) As String
        If dtfi Is Nothing Then Throw New System.ArgumentNullException(NameOf(dtfi))

        Dim result As String

        Dim defaultDateTimePattern As String = dtfi.ShortDatePattern & " " & dtfi.ShortTimePattern

        ' A whitespace character, such as a space, falls back to short date plus short time, the
        ' same result as 'g'.
        If String.IsNullOrWhiteSpace(format) Then
            result = defaultDateTimePattern
        Else
            Select Case format
                Case "d"c
                    result = dtfi.ShortDatePattern
                Case "D"c
                    result = dtfi.LongDatePattern
                Case "f"c
                    result = dtfi.LongDatePattern & " " & dtfi.ShortTimePattern
                Case "F"c
                    ' 'F' and 'U' both expand to FullDateTimePattern.
                    result = dtfi.FullDateTimePattern
                Case "g"c
                    result = dtfi.ShortDatePattern & " " & dtfi.ShortTimePattern
                Case "G"c
                    result = dtfi.ShortDatePattern & " " & dtfi.LongTimePattern
                Case "M"c, "m"c
                    result = dtfi.MonthDayPattern
                Case "O"c, "o"c
                    result = RoundtripFormat
                Case "R"c, "r"c
                    result = dtfi.RFC1123Pattern
                Case "s"c
                    result = dtfi.SortableDateTimePattern
                Case "t"c
                    result = dtfi.ShortTimePattern
                Case "T"c
                    result = dtfi.LongTimePattern
                Case "u"c
                    result = dtfi.UniversalSortableDateTimePattern
                Case "U"c
                    result = dtfi.FullDateTimePattern
                Case "Y"c, "y"c
                    result = dtfi.YearMonthPattern
                Case Else
                    Throw New FormatException("Ungültiges Format-Zeichen.")
            End Select
        End If
        Return result
    End Function


    ''' <summary>
    ''' Like GetDateTimeFormatInfo, reads the dispatcher thread's culture.
    ''' </summary>
    Friend Function GetNumberFormatInfo() As NumberFormatInfo
        Return Application.Current.Dispatcher.Thread.CurrentCulture.NumberFormat
    End Function


    ''' <summary>
    ''' Returns a custom numeric pattern for a .NET standard numeric format string; nfi is only
    ''' checked for Nothing. Every path, blank input or not, yields "#,##0.00": the Select Case
    ''' matches the first character, but none of its branches sets the result.
    ''' </summary>
    Friend Function ExpandStandardFormatToCustomPattern(nfi As NumberFormatInfo, format As String) As String
        If nfi Is Nothing Then Throw New System.ArgumentNullException(NameOf(nfi))

        Dim result As String
        Dim defaultPattern As String = "#,##0.00"

        If String.IsNullOrWhiteSpace(format) Then
            result = defaultPattern
        Else
            Select Case format(0)
                Case "b"c
                Case "B"c
                Case "c"c      '	Currency
                Case "C"c      '	Currency
                Case "d"c      '	Decimal (ganze Zahl)
                Case "D"c      '	Decimal (ganze Zahl)
                Case "e"c      '	Exponent (wissenschaftliche Notation)
                Case "E"c      '	Exponent (wissenschaftliche Notation)
                Case "f"c      '	Festpunktnotation (Zahl mit Nachkommastellen)
                Case "F"c      '	Festpunktnotation (Zahl mit Nachkommastellen)
                Case "g"c      '	Allgemein kürzeste Formatierung (Festpunkt oder Exponent)
                Case "G"c      '	Allgemein kürzeste Formatierung (Festpunkt oder Exponent)
                Case "h"c
                Case "H"c
                Case "i"c
                Case "I"c
                Case "j"c
                Case "J"c
                Case "k"c
                Case "K"c
                Case "l"c
                Case "L"c
                Case "m"c
                Case "M"c
                Case "n"c      '	Numerisch
                Case "N"c      '	Numerisch
                Case "o"c
                Case "O"c
                Case "p"c      '	Prozent
                Case "P"c      '	Prozent
                Case "q"c
                Case "Q"c
                Case "r"c
                Case "R"c
                Case "X"c      '	Hexadezimal (ganze Zahl)
            End Select
            result = defaultPattern
        End If
        Return result
    End Function


    ''' <summary>
    ''' Adds numFmtId with the pattern, and a cell format using it, and returns that cell format's
    ''' index: the StyleIndex of the cells in columns with this pattern.
    ''' </summary>
    Private Function CreateNumberFormat(numberingFormats As NumberingFormats, cellFormats As CellFormats, numFmtId As UInteger, formatPattern As String) As UInt32
        numberingFormats.Append(New NumberingFormat With {
            .NumberFormatId = numFmtId,
            .FormatCode = formatPattern
            })
        cellFormats.Append(New CellFormat With {
            .NumberFormatId = numFmtId,
            .FontId = 0,
            .FillId = 0,
            .BorderId = 0,
            .FormatId = 0,
            .ApplyNumberFormat = True
            })
        ' The new cell format is the last child, so its index is the count minus one; with the two
        ' fixed formats in place, the first call returns 2.
        Return CUInt(cellFormats.ChildElements.Count - 1)
    End Function


    ''' <summary>
    ''' Row 1 holds the column headers (style 1), then one row per grid item in the grid's order.
    ''' Dates go in as OLE dates and numbers as numbers, both with the column's format; Booleans
    ''' as TRUE/FALSE; everything else as text, RTF as its plain text. Column widths follow the
    ''' widest text measured in each column.
    ''' </summary>
    Private Sub InsertValuesInWorksheet(dataGrid As DataGrid, worksheetPart As WorksheetPart, dgColExpHelpers As List(Of DgColExpHelper))
        Dim sheetData As SheetData = worksheetPart.Worksheet.GetFirstChild(Of SheetData)()
        Dim colWidths As New Dictionary(Of String, Double)
        ' Spreadsheet rows are 1-based: row 1 is the header and data rows start at 2.
        Dim rowIndex As UInteger = 1

        Dim headerRow As New Row With {.RowIndex = rowIndex}
        For colIndex As Integer = 0 To dgColExpHelpers.Count - 1
            Dim colHelper As DgColExpHelper = dgColExpHelpers(colIndex)
            ' The header comes from the grid column at the helper's Index, while the letter A, B
            ' and so on comes from the helper's position in the list.
            Dim header As Object = dataGrid.Columns(colHelper.Index).Header
            ' A column without a header falls back to the bound property name.
            Dim text As String = If(header Is Nothing, colHelper.PropertyName, header.ToString)
            headerRow.Append(New Cell With {
                .CellReference = GetColumnName(colIndex) & rowIndex,
                .DataType = CellValues.String,
                .CellValue = New CellValue(text),
                .StyleIndex = 1UI})
            ' Widths are keyed by property name, and header text counts toward each column's
            ' width.
            SetColWidth(colWidths, colHelper.PropertyName, GetWidth(text))
        Next
        sheetData.Append(headerRow)

        For Each item As Object In dataGrid.Items
            ' Skips the grid's new-item placeholder row. rowIndex advances only for exported
            ' items, so no blank rows appear.
            If item Is Nothing OrElse item Is System.Windows.Data.CollectionView.NewItemPlaceholder Then Continue For
            rowIndex += 1UI
            Dim row As New Row With {.RowIndex = rowIndex}
            For colIndex As Integer = 0 To dgColExpHelpers.Count - 1
                Dim colHelper As DgColExpHelper = dgColExpHelpers(colIndex)
                Dim value As Object = colHelper.PropertyInfo.GetValue(item, Nothing)
                ' Empty values produce no cell at all; references still come from colIndex, so the
                ' later cells in the row keep their column letters.
                If value Is Nothing OrElse value Is DBNull.Value Then Continue For

                Dim cell As New Cell With {.CellReference = GetColumnName(colIndex) & rowIndex}
                Dim text As String
                ' A date cell needs both the date flag and an actual Date value; other values in
                ' such a column fall through to the later branches.
                If colHelper.IsDateType AndAlso TypeOf value Is Date Then
                    ' Stored as an OLE Automation serial number: whole days before the point and
                    ' the time of day as the fraction, so noon adds 0.5. It is written with the
                    ' invariant culture so the decimal separator is '.', and the style's number
                    ' format makes the value display as a date.
                    cell.CellValue = New CellValue(CDate(value).ToOADate.ToString(CultureInfo.InvariantCulture))
                    cell.StyleIndex = colHelper.StyleIndex
                    ' For width estimation only, the value is formatted with the column pattern as
                    ' a .NET format string in the current culture.
                    text = CDate(value).ToString(colHelper.CustomFormatPattern, CultureInfo.CurrentCulture)
                ElseIf colHelper.IsNumericType Then
                    ' "R" writes the round-trip form of the Double; with no DataType set, the cell
                    ' is read as a number.
                    cell.CellValue = New CellValue(Convert.ToDouble(value, CultureInfo.InvariantCulture).ToString("R", CultureInfo.InvariantCulture))
                    cell.StyleIndex = colHelper.StyleIndex
                    text = Convert.ToDouble(value, CultureInfo.InvariantCulture).ToString(colHelper.CustomFormatPattern, CultureInfo.CurrentCulture)
                ElseIf colHelper.IsBooleanType Then
                    ' Boolean cells store 1 or 0 and get no StyleIndex, so they use cell format 0.
                    cell.DataType = CellValues.Boolean
                    cell.CellValue = New CellValue(If(CBool(value), "1", "0"))
                    text = CBool(value).ToString
                Else
                    text = value.ToString
                    ' RTF content is reduced to plain text, so the cell and the width measurement
                    ' both use the text without markup.
                    If StringExtensions.IsRtfText(text) Then text = StringExtensions.RtfToPlainText(text)
                    ' An inline String cell type, so no shared string table part is needed.
                    cell.DataType = CellValues.String
                    cell.CellValue = New CellValue(text)
                    cell.StyleIndex = colHelper.StyleIndex
                End If
                row.Append(cell)
                SetColWidth(colWidths, colHelper.PropertyName, GetWidth(text))
            Next
            sheetData.Append(row)
        Next

        ' The cols element has to stand before sheetData.
        If colWidths.Count > 0 Then worksheetPart.Worksheet.InsertBefore(AutoFit_Columns(colWidths), sheetData)
    End Sub


    ''' <summary>
    ''' Spreadsheet column letters for a 0-based index: 0 gives A, 25 Z, 26 AA.
    ''' </summary>
    Private Function GetColumnName(index As Integer) As String
        Dim name As String = ""
        Dim number As Integer = index + 1
        While number > 0
            ' Bijective base 26: subtracting 1 before Mod maps 26 to Z instead of carrying.
            ' Example: index 27 gives number 28, remainder 1 ('B'), then number 1, remainder 0
            ' ('A'), so the result is "AB".
            Dim remainder As Integer = (number - 1) Mod 26
            name = Convert.ToChar(65 + remainder) & name
            number = (number - remainder - 1) \ 26
        End While
        Return name
    End Function


End Module
