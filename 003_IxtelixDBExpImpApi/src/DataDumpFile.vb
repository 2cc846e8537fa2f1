' Reads a line-based, pipe-separated data dump, either a file opened by path or a stream that
' belongs to a DumpFile, which may be an archive. The constructor scans the whole dump once: a '#'
' first line decides whether lines must be decrypted, 'O' gives the header, and each table is
' built from 'T', 'F' and 'X' lines, which also record the line range of its 'V' value lines.
' ReadDataFromDump then rereads from the start and turns one table's range into a DataTable,
' loading binary columns from BinaryData/<table>/<key>.<column>. Every read goes through
' OpenForRead, which rewinds the one shared stream, so two readers on one instance move each
' other's position.
Imports System
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Linq
Imports System.Text
Imports Ixtelix.Data.Core
Imports Ixtelix.Data.Info
Imports System.Data

Public Class DataDumpFile
    Implements IDisposable

    ''' <summary>
    ''' The one stream all reads go through; this instance disposes it, and OpenForRead swaps it out
    ''' when it cannot seek.
    ''' </summary>
    Private dataDmpFile As Stream
    Private _Header As DumpHeader
    Public ReadOnly DumpFile As DumpFile

    Private _FilePath As String
    Private _IsCrypted As Boolean
    Private _Tables As ReadOnlyCollection(Of ImportData)
    Private _TableInfos As New TableInfoCollection
    Private _TableFilteringActive As Boolean
    Private _NewlyGeneratedKeys As New Dictionary(Of String, String)
    ''' <summary>
    ''' The table most recently returned by ReadDataFromDump. The next call or Dispose disposes it,
    ''' so a caller must finish with one table before asking for another.
    ''' </summary>
    Private dt As DataTable

    ''' <summary>
    ''' Table infos are loaded before the header scan, because the scan adds every table it
    ''' finds to TableInfos. DumpFile stays Nothing here (see RootDir).
    ''' </summary>
    Public Sub New(filePath As String, filePathTableInfos As String)
        If String.IsNullOrWhiteSpace(filePath) Then Throw New ArgumentNullException(NameOf(filePath))

        Me._FilePath = filePath
        ' OpenOrCreate makes an empty file when none exists, and FileShare.None holds the file
        ' exclusively until Dispose.
        Me.dataDmpFile = New FileStream(Me.FilePath, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)

        If Not String.IsNullOrWhiteSpace(filePathTableInfos) Then
            TableInfos.ReadFromTxt(filePathTableInfos, False, "|"c)
        End If

        Me._Tables = ReadHeaderAndTables()
    End Sub

    Friend Sub New(dumpFile As DumpFile, dataDmpFile As Stream, dmpFileTableInfos As Stream)
        If dumpFile Is Nothing Then Throw New ArgumentNullException(NameOf(dumpFile))
        If dataDmpFile Is Nothing Then Throw New ArgumentNullException(NameOf(dataDmpFile))

        Me.DumpFile = dumpFile
        Me.dataDmpFile = dataDmpFile
        Me._FilePath = Nothing

        If Not dmpFileTableInfos Is Nothing Then
            TableInfos.ReadFromStream(New StreamReader(dmpFileTableInfos), False, "|"c)
        End If
        ' Filtering is on as soon as the stream added any table info.
        _TableFilteringActive = TableInfos.Count > 0

        Try
            Me._Tables = ReadHeaderAndTables()
        Catch
            ' The caller gets no instance to dispose when the scan throws, so the stream handed
            ' over is closed here before rethrowing.
            Me.dataDmpFile.Dispose()
            Throw
        End Try
    End Sub

    Public ReadOnly Property FilePath As String
        Get
            Return _FilePath
        End Get
    End Property

    ''' <summary>
    ''' The folder that holds BinaryData and the other folders: the dump's root, or the file's own
    ''' folder when the file was opened by path.
    ''' </summary>
    Friend ReadOnly Property RootDir As String
        Get
            Return If(DumpFile?.RootDir, Path.GetDirectoryName(FilePath))
        End Get
    End Property

    Public Property IsCrypted As Boolean
        Get
            Return Me._IsCrypted
        End Get
        Set
            Me._IsCrypted = Value
        End Set
    End Property

    Public ReadOnly Property Header As DumpHeader
        Get
            Return Me._Header
        End Get
    End Property

    Friend ReadOnly Property Tables As ReadOnlyCollection(Of ImportData)
        Get
            Return Me._Tables
        End Get
    End Property

    Friend ReadOnly Property TableInfos As TableInfoCollection
        Get
            Return Me._TableInfos
        End Get
    End Property

    Friend ReadOnly Property TableFilteringActive As Boolean
        Get
            Return Me._TableFilteringActive
        End Get
    End Property

    Public ReadOnly Property NewlyGeneratedKeys As Dictionary(Of String, String)
        Get
            Return _NewlyGeneratedKeys
        End Get
    End Property

    Friend Function ReadDataFromDump(impTable As ImportData) As DataTable
        If impTable Is Nothing Then Return Nothing

        If Not dt Is Nothing Then
            dt.Clear() 'Every other row (from other tables) will be deleted then
            dt.Dispose()
        End If

        ' A Nothing from CreateDataTable returns at once, and the previous table has already been
        ' disposed.
        dt = impTable.CreateDataTable()
        If dt Is Nothing Then Return Nothing

        ' The reader wraps the shared stream and is not disposed here, since disposing a
        ' StreamReader also closes the stream under it.
        Dim reader As StreamReader = OpenForRead()
        Dim rowNumber As Integer
        While Not reader.EndOfStream
            Dim line As String = reader.ReadLine()
            ' Lines are counted from 1, blank ones included, just as ReadHeaderAndTables counts
            ' them, so the stored ranges line up.
            rowNumber += 1

            'Wenn es sich nicht um die Value-Zeilen handelt, nächste gehen (diese überlesen)
            If rowNumber < impTable.ValueStartLine OrElse
               rowNumber > impTable.ValueEndLine Then
                ' This check comes before any parsing, so lines of other tables and header lines
                ' are never split or decrypted.
                Continue While
            End If

            If Not String.IsNullOrWhiteSpace(line) Then
                'Read value line
                Dim lineType As Char
                Dim lineData As List(Of String) = LineToList(line, lineType)

                '*** Value line
                If lineType = "V"c Then
                    ' UpdateValues loads this line's fields into the table's details, which the
                    ' loop below reads column by column.
                    impTable.UpdateValues(lineData)

                    'PKValue ermitteln
                    Dim pkValue As String = Nothing

                    Dim dr As DataRow = dt.NewRow()
                    dr.BeginEdit()

                    For Each detail As ImportDataDetail In impTable
                        ' The first primary-key column's value names this row's binary files; a
                        ' binary column uses whatever key has been read up to that point.
                        If detail.ColumnName = impTable.PrimaryKey(0) Then pkValue = detail.Value

                        If detail.IsBinary Then
                            ' Nothing comes back when no binary file exists, and it is stored as
                            ' the cell value.
                            Dim binData As Byte() = ReadBinData(impTable, pkValue, detail.ColumnName)
                            dr(detail.Index) = binData

                        Else
                            Dim dbVal = detail.ConvertValueToDbValue()
                            dr(detail.Index) = dbVal
                        End If
                    Next

                    dr.EndEdit()
                    dt.Rows.Add(dr)
                    pkValue = Nothing
                Else
                    ' Inside a table's range only 'V' lines may appear; any other non-blank line
                    ' type stops the whole read.
                    Throw New InvalidOperationException("Es wurde keine Datenzeile gelesen, sondern den LineTyp " & lineType)
                End If
            End If

            'End of table
            If rowNumber = impTable.ValueEndLine Then
                ' Stops at the table's last value line instead of reading the rest of the dump.
                Exit While
            End If
        End While
        ' Marks the rows as unchanged, so they do not count as newly added rows.
        dt.AcceptChanges()
        Return dt
    End Function

    Friend Function CreateRowReader(impTable As ImportData) As RowReader
        If impTable Is Nothing Then Throw New ArgumentNullException(NameOf(impTable))

        Return New RowReader(Me, impTable, False)
    End Function

    Friend Function ReadBinData(impTable As ImportData, pkValue As String, colName As String) As Byte()
        ' Key "42" and column "Photo" give "42.Photo" under BinaryData/<table>. Archive entries
        ' use '/' separators, files on disk use the platform's own.
        Dim fileName As String = String.Format("{0}.{1}", pkValue, colName)
        Dim relativeArchiveFileName As String = Path.Combine("BinaryData", impTable.TableName, fileName).Replace("\"c, "/"c)
        Dim fullFileName As String = Path.Combine(RootDir, "BinaryData", impTable.TableName, fileName)

        Dim fsRead As Stream = Nothing
        ' An archive entry is copied into a MemoryStream rewound to 0, which gives the known
        ' Length that the read below needs.
        If Me.DumpFile?.IsArchive Then
            Dim fsArc As Stream = DumpFile.Archive.OpenFileStreamFromArchive(relativeArchiveFileName)
            If Not fsArc Is Nothing Then
                fsRead = New MemoryStream()
                fsArc.CopyTo(fsRead)
                If Not fsRead Is Nothing Then fsRead.Seek(0, SeekOrigin.Begin)
            End If

        ElseIf IsInsideFolder(fullFileName, Path.Combine(RootDir, "BinaryData")) AndAlso File.Exists(fullFileName) Then
            ' The file is opened only when its full path lies under RootDir/BinaryData and the
            ' file exists; a key or column holding ".." cannot step out of that folder.
            fsRead = New FileStream(fullFileName, FileMode.Open, FileAccess.Read)
        End If

        If fsRead Is Nothing Then Return Nothing

        Dim binReader As New BinaryReader(fsRead)
        ' The whole stream is read in one call. A length above Integer.MaxValue makes the CType
        ' throw an OverflowException.
        Return binReader.ReadBytes(CType(binReader.BaseStream.Length, Integer))
    End Function

    ''' <summary>
    ''' Fills the header, IsCrypted and each table's value-line range in a single pass over all
    ''' lines.
    ''' </summary>
    Private Function ReadHeaderAndTables() As ReadOnlyCollection(Of ImportData)
        Dim occurrences As New List(Of ImportData)
        Dim mytable As ImportData = Nothing

        Dim rowNbr As Integer
        Dim reader As StreamReader = OpenForRead()
        While Not reader.EndOfStream
            Dim line As String = reader.ReadLine()
            rowNbr += 1

            '*** Analyse line
            line = Utils.RemoveLastCharIfSeparator(line)

            If Not String.IsNullOrWhiteSpace(line) Then
                'Read value line
                Dim lineType As Char
                Dim lineData As List(Of String) = LineToList(line, lineType)

                Select Case lineType
                    '*** Crypted
                    Case "#"c
                        ' Only the first line can set the crypted flag; a '#' line anywhere else
                        ' is ignored.
                        If rowNbr = 1 Then
                            If Not line.Equals("# Uncompilierte Datei", StringComparison.CurrentCultureIgnoreCase) Then
                                ' Any first '#' line other than this marker (case-insensitive)
                                ' marks the dump as crypted, and from then on LineToList decrypts
                                ' each line before splitting it.
                                IsCrypted = True
                            End If
                        End If

                        '*** Header
                    Case "O"c
                        _Header = New DumpHeader(lineData)
                        If Not _Header Is Nothing Then
                            If DumpFile?.IsArchive Then
                                ' Folder checks run against the archive when there is one,
                                ' otherwise against RootDir on disk.
                                _Header.CheckHasDirs(DumpFile.Archive)
                            Else
                                _Header.CheckHasDirs(RootDir)
                            End If
                        End If

                        '*** Table
                    Case "T"c
                        Dim tableName As String = GetTableName(lineData)
                        ' Registers the table in TableInfos when it is missing, so every table
                        ' found ends up there.
                        mytable = New ImportData(Me, TableInfos.AddWhenNotExists(tableName))

                    Case "F"c
                        ' 'F' and 'X' lines must come after a 'T' line; before any table mytable
                        ' is Nothing and the call throws.
                        mytable.UpdateColumns(lineData)

                    Case "X"c
                        mytable.UpdateTypes(lineData)
                        ' A table joins the result only at its 'X' line, and a 'T' block without
                        ' one is left out.
                        occurrences.Add(mytable)

                        '*** Value
                    Case "V"c
                        If mytable.ValueStartLine <= 0 Then
                            mytable.ValueStartLine = rowNbr
                            mytable.ValueEndLine = rowNbr
                        Else
                            mytable.ValueEndLine = rowNbr
                        End If
                End Select
            End If
        End While
        'Assign last EndValue after end trade
        If Not mytable Is Nothing AndAlso mytable.ValueStartLine > 0 Then mytable.ValueEndLine = rowNbr
        ' A last table with value lines has just had its range stretched to the file's final line, so
        ' trailing lines belong to it; an empty one keeps no range.
        Return New ReadOnlyCollection(Of ImportData)(occurrences)
    End Function

    Friend Function LineToList(textLine As String, ByRef lineType As Char) As List(Of String)
        ' A blank line returns Nothing and leaves lineType unchanged.
        If String.IsNullOrWhiteSpace(textLine) Then Return Nothing

        If IsCrypted Then
            textLine = DecryptData.DecryptLine(textLine)
        End If

        ' A trailing pipe is cut off so the split gives no empty last field.
        textLine = RemoveLastCharIfSeparator(textLine)
        Dim valueList As List(Of String) = textLine.Split("|"c).ToList
        ' The first field gives the line type and is removed: "V|1|abc" returns type 'V' and the
        ' list ["1", "abc"].
        lineType = CType(valueList(0), Char)

        valueList.RemoveAt(0)
        Return valueList
    End Function

    Private Shared Function IsInsideFolder(filePath As String, baseDir As String) As Boolean
        ' The trailing separator keeps a sibling such as "BinaryData2" from matching the prefix
        ' "BinaryData".
        Dim fullBase As String = Path.GetFullPath(baseDir).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
        Dim fullPath As String = Path.GetFullPath(filePath)
        ' Case-insensitive ordinal comparison of the fully resolved paths.
        Return fullPath.StartsWith(fullBase, StringComparison.OrdinalIgnoreCase)
    End Function

    Private Shared Function RemoveLastCharIfSeparator(line As String) As String
        If String.IsNullOrWhiteSpace(line) Then Return line
        If line.Last.Equals("|"c) Then line = line.Remove(line.Length - 1)
        Return line
    End Function

    Private Function OpenForWrite() As StreamWriter
        Return New StreamWriter(Me.dataDmpFile)
    End Function

    Friend Function OpenForRead() As StreamReader
        ' A seekable stream is rewound. Any other stream is disposed and replaced by
        ' DumpFile.OpenDataDump.
        If dataDmpFile.CanSeek Then
            dataDmpFile.Seek(0, SeekOrigin.Begin)
        Else
            dataDmpFile.Dispose()
            ' Only a DumpFile can supply a new stream; a file opened by path is a FileStream,
            ' which can seek, so it never reaches this branch.
            dataDmpFile = DumpFile.OpenDataDump()
        End If
        ' The reader for the header scan is created before any header exists, so that whole scan
        ' reads UTF-8; later reads use the header's encoding when it gives one.
        Return New StreamReader(dataDmpFile, If(Me.Header?.TextEncoding, Encoding.UTF8))
    End Function

    Friend Sub UpdateTargetInfos(dbInfo As DatabaseInfo)
        If dbInfo Is Nothing Then Throw New ArgumentNullException(NameOf(dbInfo))
        For Each impTable As ImportData In Tables
            ' Passes the target database info on to each table found by the scan.
            impTable.UpdateTargetInfos(dbInfo)
        Next
    End Sub

    Friend Shared Function GetTableName(arrayList As List(Of String)) As String
        ' One field returns that field, two fields return the second, and any other count returns
        ' Nothing.
        If arrayList.Count = 1 Then
            Return arrayList(0)
        ElseIf arrayList.Count = 2 Then
            Return arrayList(1)
        Else
            Return Nothing
        End If
    End Function

#Region "IDisposable Support"
    Private disposedValue As Boolean ' Dient zur Erkennung redundanter Aufrufe.

    ''' <summary>
    ''' Frees the shared stream and the last DataTable returned; any later call only sets the flag
    ''' again.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                dataDmpFile?.Dispose()

                If Not dt Is Nothing Then
                    dt.Dispose()
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ändern Sie diesen Code nicht. Fügen Sie Bereinigungscode in Dispose(disposing As Boolean) ein.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
