' Packs a directory into a zip archive, and recursively deletes System-flagged files from a
' directory tree.
Imports System.IO
Imports System.IO.Compression
Friend Class FileExport

  Public Shared Sub SaveFileToZip(path As String, pathZip As String)
    ' The final False leaves out the base directory name, so the entries sit at the root of the
    ' archive.
    ZipFile.CreateFromDirectory(path, pathZip, CompressionLevel.Optimal, False)
  End Sub

  Public Shared Sub CleanupSrcDir(ByVal dirPath As String)
    If String.IsNullOrWhiteSpace(dirPath) Then
      Throw New ArgumentNullException(NameOf(dirPath))
    End If

    If Not Directory.Exists(dirPath) Then
      Throw New DirectoryNotFoundException(String.Format(GlobalStrings.ErrDirectoryNotFound, dirPath))
    End If

    Dim dirInfo As New DirectoryInfo(dirPath)

    ' Only files with the System attribute are deleted; other files and every subdirectory remain,
    ' and subdirectories are only recursed into.
    For Each fsi As FileSystemInfo In dirInfo.GetFileSystemInfos()
      If fsi.Attributes.HasFlag(FileAttributes.Directory) Then
        FileExport.CleanupSrcDir(fsi.FullName)
      ElseIf fsi.Attributes.HasFlag(FileAttributes.System) Then
        ' The read-only flag is reset first because deleting a read-only file fails.
        If fsi.Attributes.HasFlag(FileAttributes.ReadOnly) Then
          fsi.Attributes = FileAttributes.Normal
        End If
        fsi.Delete()
      End If

    Next

  End Sub

End Class
