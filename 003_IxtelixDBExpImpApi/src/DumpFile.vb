' Opens an export dump, either a zip archive holding the data dump and table-name entries or a
' plain data file with a table_names.txt beside it, and hands both streams to a DataDumpFile that
' parses them. The constructor picks the mode, opens the table-name stream before the data stream,
' builds the DataDumpFile, and can then retarget every table to another company number. The object
' owns the archive and both streams until Dispose releases them.
Imports System.IO
Imports Ixtelix.Coding
Imports Ixtelix.Data.Info

Public Class DumpFile
    Implements IDisposable

    Friend Const DUMPFILENAME As String = "data_dmp.txt"
    Friend Const TABLENAMESFILENAME As String = "table_names.txt"
    Friend Const BINDATADIRNAME As String = "BinaryData"
    Private Shadows ReadOnly dumpFilePath As String
    Private Shadows ReadOnly zipArchive As ZipHelper
    Private Shadows ReadOnly dmpFile As Stream
    Private Shadows ReadOnly dmpFileTableInfos As Stream
    Private disposedValue As Boolean

    Public Sub New(ByVal dumpFilePath As String, Optional ByVal CompanyNbr As Integer = 0, Optional isArchive As Boolean = False)
        If String.IsNullOrWhiteSpace(dumpFilePath) Then Throw New ArgumentNullException(NameOf(dumpFilePath))
        If Not File.Exists(dumpFilePath) Then Throw New FileNotFoundException(String.Format(GlobalStrings.ErrFileNotFound, dumpFilePath), dumpFilePath)
        _IsArchive = isArchive
        ' A ".zip" extension forces archive mode even when isArchive is False, while passing True
        ' opens any existing file as an archive.
        If IsArchiveFile(dumpFilePath) Then _IsArchive = True
        Me.dumpFilePath = dumpFilePath
        _RootDir = Path.GetDirectoryName(dumpFilePath)
        ' A failing constructor never returns an object the caller could dispose, so whatever was
        ' opened before the failure is released here and the exception is rethrown.
        Try
            If Me.IsArchive Then Me.zipArchive = New ZipHelper(dumpFilePath, IO.Compression.ZipArchiveMode.Read)
            Me.dmpFileTableInfos = OpenTableInfos()
            Me.dmpFile = OpenDataDump()
            Me._DataDumpFile = New DataDumpFile(Me, Me.dmpFile, Me.dmpFileTableInfos)
        Catch
            If Me.dmpFile IsNot Nothing Then Me.dmpFile.Dispose()
            If Me.dmpFileTableInfos IsNot Nothing Then Me.dmpFileTableInfos.Dispose()
            If Me.zipArchive IsNot Nothing Then Me.zipArchive.Dispose()
            Throw
        End Try
        ' Runs only after DataDumpFile exists, because the replacement reads Header and TableInfos
        ' from it.
        If CompanyNbr <> 0 Then ClientOrCompanyNbrReplace(CompanyNbr)
    End Sub

    Public ReadOnly Property RootDir As String
    Public ReadOnly Property IsArchive As Boolean
    Public Property DbAppType As DBAppType = DBAppType.InfoMasterApp
    Public ReadOnly Property Header As DumpHeader
        Get
            Return Me.DataDumpFile.Header
        End Get
    End Property

    Public ReadOnly Property DataDumpFile As DataDumpFile
    Friend ReadOnly Property Archive As ZipHelper
        Get
            Return Me.zipArchive
        End Get
    End Property

    Friend Function OpenDataDump() As System.IO.Stream
        If Me.IsArchive AndAlso Me.zipArchive IsNot Nothing Then
            Dim dataDump = Me.zipArchive.OpenFileStreamFromArchive(DumpFile.DUMPFILENAME)
            ' In archive mode a missing data entry is an error, while a missing table-name entry
            ' in OpenTableInfos is not checked.
            If dataDump Is Nothing Then Throw New ArgumentException(String.Format(GlobalStrings.ErrDumpFileNotFound, Me.dumpFilePath))
            Return dataDump
        Else
            ' The dump path itself is opened for exclusive read/write, so no other process can
            ' open the file while this instance holds it.
            Return New FileStream(Me.dumpFilePath, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)
        End If
    End Function

    Friend Function OpenTableInfos() As System.IO.Stream
        If Me.IsArchive AndAlso Me.zipArchive IsNot Nothing Then
            Return Me.zipArchive.OpenFileStreamFromArchive(DumpFile.TABLENAMESFILENAME)

        Else
            ' OpenOrCreate creates an empty table_names.txt next to the dump when none exists.
            Return New FileStream(Path.Combine(Path.GetDirectoryName(Me.dumpFilePath), DumpFile.TABLENAMESFILENAME), FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.None)
        End If
    End Function

    Friend Shared Function IsArchiveFile(ByVal filePath As String) As Boolean
        If String.IsNullOrWhiteSpace(filePath) Then Return False
        If Not File.Exists(filePath) Then Return False
        ' The decision rests only on the extension, compared case-insensitively; paths that are
        ' blank or do not exist are never archives.
        Return filePath.EndsWith(".zip", System.StringComparison.CurrentCultureIgnoreCase)
    End Function


    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If Me.zipArchive IsNot Nothing Then Me.zipArchive.Dispose()
                If dmpFile IsNot Nothing Then
                    dmpFile.Close()
                    dmpFile.Dispose()
                End If
                If dmpFileTableInfos IsNot Nothing Then
                    dmpFileTableInfos.Close()
                    dmpFileTableInfos.Dispose()
                End If
                If Me.DataDumpFile IsNot Nothing Then Me.DataDumpFile.Dispose()

            End If


        End If
        ' Set even when disposing is False, so any later call does nothing.
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in 'Dispose(disposing As Boolean)' method
        Dispose(disposing:=True)
    End Sub

    Public Sub ClientOrCompanyNbrReplace(companyNbr As Integer)
        ' No work when the header already carries this number.
        If Header.CompanyNr = companyNbr Then Exit Sub
        ' Flavour is a 1-based position in FlavourColumns: Flavour 2 skips one entry and takes the
        ' second, whose first value is the column to match.
        Dim colInfo = GlobalValidations.FlavourColumns.Skip(Header.Flavour - 1).First()
        Dim colName As String = colInfo.Value(0)
        Dim iTabInfo As Integer = 0
        ' Tables and TableInfos are walked in step by index, so entry n of TableInfos must belong
        ' to table n.
        For Each tbl In Me.DataDumpFile.Tables
            For Each row In tbl
                If row.ColumnName.ToLower = colName Then
                    Me.DataDumpFile.TableInfos(iTabInfo).ColumnInfos.Add(New ColumnInfo(row.ColumnName, companyNbr.ToString))
                    ' The match compares the lower-cased column name with colName as stored. With
                    ' colName "firma" and companyNbr 42, a matching table gets a ColumnInfo
                    ' holding "42" and the filter "[firma] = 42".
                    Me.DataDumpFile.TableInfos(iTabInfo).Where = String.Format("[{0}] = {1}", colName, companyNbr)
                End If
            Next
            iTabInfo += 1
        Next
    End Sub

End Class
