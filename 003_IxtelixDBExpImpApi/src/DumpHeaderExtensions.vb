' Reads the header record of a data dump into an existing DumpHeader, then records which of the
' BabDir, RptDir, ZipDir and BinaryData folders sit beside the dump. The dump can be a plain file
' or the "data_dmp.txt" entry of a zip archive. Both public entry points check their input, open a
' StreamReader and pass it to the private line scanner, which parses the first header line it
' finds. CheckHasDirs then runs against either the file's folder or the archive. The Boolean
' result only says whether a header line was found, not whether its field count was recognised.
Imports Ixtelix.Data.Info

Public Module DumpHeaderExtensions
    ''' <summary>
    ''' Reads the header of the specified dump file.
    ''' </summary>
    ''' <param name="filePath">The dumpfile path and filename.</param>
    ''' <returns>True, if successfully read.</returns>
    <Extension()>
    Public Function ReadDumpHeader(dumpHeader As DumpHeader, filePath As String) As Boolean
        If dumpHeader Is Nothing Then
            Throw New ArgumentNullException(NameOf(dumpHeader))
        End If
        If String.IsNullOrWhiteSpace(filePath) Then
            Throw New ArgumentException(GlobalStrings.ErrFilePathIsEmpty, NameOf(filePath))
        End If
        If Not IO.File.Exists(filePath) Then
            Throw New IO.FileNotFoundException(String.Format(GlobalStrings.ErrFileNotFound, filePath), filePath)
        End If

        Dim ret As Boolean = False

        ' The reader detects the encoding from a byte order mark. Disposing it also closes the
        ' file, and CheckHasDirs afterwards uses only the folder of filePath.
        Using reader As IO.StreamReader = New IO.StreamReader(filePath, True)
            ret = ReadDumpHeader(dumpHeader, reader)
            CheckHasDirs(dumpHeader, IO.Path.GetDirectoryName(filePath))
        End Using
        Return ret
    End Function
    ''' <summary>
    ''' Reads the header of the specified dump file.
    ''' </summary>
    ''' <param name="dmpFile">The stream of the dump.</param>
    ''' <returns>True, if successfully read.</returns>
    <Extension()>
    Friend Function ReadDumpHeader(dumpHeader As DumpHeader, dmpFile As IO.Stream) As Boolean
        If dumpHeader Is Nothing Then
            Throw New ArgumentNullException(NameOf(dumpHeader))
        End If

        If dmpFile Is Nothing Then
            Throw New ArgumentNullException(NameOf(dmpFile))
        End If

        Dim ret As Boolean = False

        ' Disposing this reader also closes the passed stream, so callers cannot reuse dmpFile
        ' after this call.
        Using reader As IO.StreamReader = New IO.StreamReader(dmpFile)
            ret = ReadDumpHeader(dumpHeader, reader)
        End Using
        Return ret
    End Function

    ''' <summary>
    ''' Reads the header in the archive.
    ''' </summary>
    ''' <param name="archiveFileName">The archive path and filename.</param>
    ''' <returns>True if reading header is succeeded.</returns>
    <Extension()>
    Public Function ReadDumpHeaderFromZip(dumpHeader As DumpHeader, archiveFileName As String) As Boolean
        If dumpHeader Is Nothing Then
            Throw New ArgumentNullException(NameOf(dumpHeader))
        End If

        If String.IsNullOrWhiteSpace(archiveFileName) Then
            Throw New ArgumentException(GlobalStrings.ErrFilePathIsEmpty, NameOf(archiveFileName))
        End If
        If Not IO.File.Exists(archiveFileName) Then
            Throw New IO.FileNotFoundException(String.Format(GlobalStrings.ErrFileNotFound, archiveFileName), archiveFileName)
        End If
        Dim ret As Boolean = False
        Using zipH As ZipHelper = New ZipHelper(archiveFileName, IO.Compression.ZipArchiveMode.Read)
            If zipH Is Nothing Then Return False
            ' The dump must be stored at the archive root under this exact entry name. A missing
            ' entry is raised as an error rather than returned as False.
            Dim dmpStream As IO.Stream = zipH.OpenFileStreamFromArchive("data_dmp.txt")
            If dmpStream Is Nothing Then
                Throw New InvalidOperationException(String.Format(GlobalStrings.ErrDumpFileNotFound, archiveFileName))
            End If
            ret = ReadDumpHeader(dumpHeader, dmpStream)
            ' Here the folder flags come from the archive's entries, not from the file system next
            ' to the archive.
            CheckHasDirs(dumpHeader, zipH)
        End Using

        Return ret
    End Function

    Private Function ReadDumpHeader(dumpHeader As DumpHeader, reader As IO.StreamReader) As Boolean
        If dumpHeader Is Nothing Then
            Throw New ArgumentNullException(NameOf(dumpHeader))
        End If
        If reader Is Nothing Then
            Throw New ArgumentNullException(NameOf(reader))
        End If
        Dim ret As Boolean = False

        ' The encryption state carries across lines: each line starting with "#" sets it, and it
        ' applies to that line and every following one until the next such line. Before any "#"
        ' line it is False, so lines are read as plain text.
        Dim isEncrypted As Boolean
        While Not reader.EndOfStream
            Dim line As String = reader.ReadLine()

            line = Utils.RemoveLastCharIfSeparator(line)
            If Not String.IsNullOrWhiteSpace(line) Then
                If line.StartsWith("#", StringComparison.InvariantCultureIgnoreCase) Then
                    ' Only this exact marker (ignoring case) switches decryption off. Any other
                    ' comment line switches it on, and that comment line is then decrypted as
                    ' well.
                    If line.Equals("# Uncompilierte Datei", StringComparison.CurrentCultureIgnoreCase) Then
                        isEncrypted = False
                    Else
                        isEncrypted = True
                    End If
                End If
                If (isEncrypted) Then
                    line = DecryptData.DecryptLine(line)
                End If
                ' The first line starting with "O" (either case) ends the scan. For example,
                ' "O|a|b|c|d|e|f|g|h" leaves nine fields once the indicator is removed and goes to
                ' InitHeaderOld. Sixteen fields go to InitHeader and eight to InitHeader8Fields.
                If line.StartsWith("O", StringComparison.InvariantCultureIgnoreCase) Then
                    'header lesen
                    Dim list As List(Of String) = line.Split("|"c).ToList()
                    list.RemoveAt(0) 'remove first from array, its only the headerIndicator
                    If (list.Count = 16) Then
                        dumpHeader.InitHeader(list)
                    End If
                    If list.Count = 8 Then
                        dumpHeader.InitHeader8Fields(list)
                    End If
                    If list.Count = 9 Then
                        dumpHeader.InitHeaderOld(list)
                    End If
                    ' True is returned even when the field count matches none of the three
                    ' layouts, in which case no Init method is called.
                    Return True
                End If
            End If
        End While
        ' Reached only when the stream holds no header line, so the result is False.
        Return ret
    End Function


    ''' <summary>
    ''' check dumpheader has Dirs (BabDir, RptDir, ZipDir, BinaryData)
    ''' </summary>
    <Extension()>
    Friend Sub CheckHasDirs(dumpHeader As DumpHeader, rootDir As String)
        If dumpHeader Is Nothing Then
            Throw New ArgumentNullException(NameOf(dumpHeader))
        End If
        ' A blank or missing folder returns quietly, leaving the four flags as they were.
        If String.IsNullOrWhiteSpace(rootDir) Then
            Return
        End If
        If IO.Directory.Exists(rootDir) = False Then Return

        dumpHeader.HasBabDir = UtilsFile.ExistDirectory(IO.Path.Combine(rootDir, "BabDir"))

        dumpHeader.HasRptDir = UtilsFile.ExistDirectory(IO.Path.Combine(rootDir, "RptDir"))

        dumpHeader.HasZipDir = UtilsFile.ExistDirectory(IO.Path.Combine(rootDir, "ZipDir"))

        dumpHeader.HasBinaryDir = UtilsFile.ExistDirectory(IO.Path.Combine(rootDir, "BinaryData"))

    End Sub

    ''' <summary>
    ''' check DumpHeader has Dirs (BabDir, RptDir, ZipDir, BinaryData)
    ''' </summary>
    <Extension()>
    Friend Sub CheckHasDirs(dumpHeader As DumpHeader, archive As ZipHelper)
        If dumpHeader Is Nothing Then
            Throw New ArgumentNullException(NameOf(dumpHeader))
        End If
        If archive Is Nothing Then
            Throw New ArgumentNullException(NameOf(archive))
        End If
        dumpHeader.HasBabDir = archive.ExistsDirectory("BabDir")
        dumpHeader.HasRptDir = archive.ExistsDirectory("RptDir")
        dumpHeader.HasZipDir = archive.ExistsDirectory("ZipDir")
        dumpHeader.HasBinaryDir = archive.ExistsDirectory("BinaryData")
    End Sub

End Module
