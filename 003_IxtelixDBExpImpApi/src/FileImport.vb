' Extracts the zip into tempDir, or into a directory from Utils when none is given, and returns
' the directory used.
Imports System.IO.Compression.ZipFile
Imports System.IO.Compression
Friend Class FileImport

  Public Shared Function OpenFileZip(zipPath As String, tempDir As String) As String

    If String.IsNullOrWhiteSpace(tempDir) Then
      tempDir = Utils.GetIxtelixTempDir()
    End If

    ExtractToDirectory(zipPath, tempDir)

    Return tempDir
  End Function

End Class
