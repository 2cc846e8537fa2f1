Imports System.IO
Imports System.IO.Compression

Public Class ZipHelper
    Implements IDisposable

    Public ReadOnly Property ZipArchive As ZipArchive

    ''' <summary>
    ''' Creates a new instance of the Ziphelper.
    ''' </summary>
    ''' <param name="archiveFileName"></param>
    Public Sub New(archiveFileName As String, mode As ZipArchiveMode)
        If String.IsNullOrWhiteSpace(archiveFileName) Then Throw New ArgumentNullException(NameOf(archiveFileName))
        If mode <> ZipArchiveMode.Create AndAlso Not File.Exists(archiveFileName) Then Throw New FileNotFoundException(String.Format(GlobalStrings.ErrFileNotFound, archiveFileName), archiveFileName)
        ' The archive and its file handle stay open until Dispose.
        Me._ZipArchive = ZipFile.Open(archiveFileName, mode)
    End Sub

    ''' <summary>
    ''' Opens a specific entry from the archive as a stream.
    ''' </summary>
    ''' <param name="entryName"></param>
    ''' <returns></returns>
    Public Function OpenFileStreamFromArchive(entryName As String) As Stream
        If String.IsNullOrWhiteSpace(entryName) Then Throw New ArgumentNullException(NameOf(entryName))
        ' GetEntry matches the full entry path exactly and is case-sensitive.
        Dim zipEntry = Me.ZipArchive.GetEntry(entryName)
        If zipEntry Is Nothing Then Return Nothing
        ' The caller must dispose the stream. It is usable only while this helper is not
        ' disposed.
        Return zipEntry.Open
    End Function

    ''' <summary>
    ''' Checks if the specified zip-entry (directory or filename) exists in the zip-archive.
    ''' </summary>
    ''' <param name="entryName"></param>
    ''' <returns></returns>
    Public Function ExistsEntry(entryName As String) As Boolean
        ' After Dispose the archive is Nothing, so this returns False.
        If Me.ZipArchive Is Nothing Then Return False
        If String.IsNullOrWhiteSpace(entryName) Then Return False
        If Not Me.ZipArchive.GetEntry(entryName) Is Nothing Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Checks if the specified Directory exists in the archive.
    ''' </summary>
    ''' <param name="dirName"></param>
    ''' <returns></returns>
    Public Function ExistsDirectory(dirName As String) As Boolean
        If String.IsNullOrWhiteSpace(dirName) Then Return False
        If Me.ZipArchive.Entries.Count = 0 Then Return False
        ' Path.GetDirectoryName yields only the immediate parent, with backslashes. For
        ' example, "data/sub/t.csv" gives "data\sub", so dirName "data" matches only entries
        ' directly inside it.
        Dim existsDir As Integer = Me.ZipArchive.Entries.Where(Function(itm) String.Equals(IO.Path.GetDirectoryName(itm.FullName), dirName, StringComparison.CurrentCultureIgnoreCase)).Count
        If existsDir > 0 Then Return True
        Return False
    End Function

    ''' <summary>
    ''' Extracts all zip archive contents to the specified destinationDirectoryName.
    ''' </summary>
    ''' <param name="destinationDirectoryName"></param>
    Public Sub ExtractToDirectory(destinationDirectoryName As String)
        If Me.ZipArchive Is Nothing Then Return
        ' Throws if a file being extracted already exists in the destination. Nothing is
        ' overwritten.
        ZipFileExtensions.ExtractToDirectory(Me.ZipArchive, destinationDirectoryName)
    End Sub


#Region "IDisposable Support"
    Private disposedValue As Boolean ' Dient zur Erkennung redundanter Aufrufe.

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If Me._ZipArchive IsNot Nothing Then
                    Me._ZipArchive.Dispose()
                    ' Clearing the field makes ExistsEntry and ExtractToDirectory do nothing
                    ' after Dispose.
                    Me._ZipArchive = Nothing
                End If
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' Dieser Code wird von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ändern Sie diesen Code nicht. Fügen Sie Bereinigungscode in Dispose(disposing As Boolean) weiter oben ein.
        Dispose(True)
    End Sub
#End Region

End Class
