' Reads the files of an unpacked dump directory. It returns the integer in data_sta.txt and a
' reader over data_dmp.txt or its filtered variant. It also checks that the dump's first line,
' decrypted if needed, is the expected header.
Imports System.IO
Imports System.Text

Friend Class ReadFiles

  Public Shared Function ReadFileDataStaToInt(path As String) As Integer
    Dim content As String = File.ReadAllText($"{path}\data_sta.txt", Encoding.Default)
    Try
      ' Content that does not convert to an integer is logged, then raised as a new exception
      ' naming the file.
      Return CInt(content)
    Catch ex As Exception
      Utils.Log.Error(ex)
      Throw New Exception($"File: {path}\data_sta.txt{vbNewLine}Not is Integer")
    End Try
  End Function

  Public Shared Function ReadFileDataDmpToStreamReader(path As String, filter As Boolean) As StreamReader
    Dim pathDataDmp As String = String.Empty
    If filter Then
      pathDataDmp = $"{path}\data_dmp_filter.txt"
    Else
      pathDataDmp = $"{path}\data_dmp.txt"
    End If

    ' The caller owns the returned reader and must close it, as VerifyIsCrypted does in its
    ' Finally block.
    Return New StreamReader(pathDataDmp, Encoding.UTF8)
  End Function

  Public Shared Function VerifyIsCrypted(pathDirectoryImport As String, filter As Boolean, crypted As Boolean) As Boolean
    Dim reader As StreamReader = ReadFiles.ReadFileDataDmpToStreamReader(pathDirectoryImport, filter)
    Dim line As String = Nothing
    Try
      line = reader.ReadLine()

      If crypted.Equals(True) Then
        line = DecryptData.DecryptLine(line)
      End If
    Finally
      reader.Close()
    End Try

    ' Any other first line, including Nothing from an empty file, deletes the whole import
    ' directory before returning False.
    If line = "# Uncompilierte Datei" Then
      Return True
    Else
      UtilsFile.DeleteDirectory(pathDirectoryImport)
      Return False
    End If

  End Function


End Class
