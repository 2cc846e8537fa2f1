''' <summary>
''' Writes the text files of a dump directory. Full or filtered dump lines, and values of columns
''' that were not imported, go to data_dmp.txt, data_dmp_filter.txt and
''' not_imported_column_values.txt through UtilsFile.AddTextToFile, after UtilsFile.CreateDirectory
''' runs for the folder. Row counts are written as text to data_sta.txt or data_sta_filter.txt
''' through UtilsFile.SaveText. Because the file names are fixed, they must stay in line with the
''' names ReadFiles opens.
''' </summary>
Friend Class SaveFiles

  Public Shared Sub AddTextToFileDMP(path As String, content_dmp As List(Of String))
    Dim file As String = $"{path}\data_dmp.txt"
    UtilsFile.CreateDirectory(path)
    UtilsFile.AddTextToFile(file, content_dmp)
  End Sub

  Public Shared Sub AddTextToFileNotImportedColumns(path As String, content As List(Of String))
    Dim file As String = System.IO.Path.Combine(path, "not_imported_column_values.txt")
    UtilsFile.CreateDirectory(path)
    UtilsFile.AddTextToFile(file, content)
  End Sub

  Public Shared Sub AddTextToFileDMPFilter(path As String, content_dmp As List(Of String))
    Dim file As String = $"{path}\data_dmp_filter.txt"
    UtilsFile.CreateDirectory(path)
    UtilsFile.AddTextToFile(file, content_dmp)
  End Sub

  Public Shared Sub AddTextToFileDMP(path As String, content_dmp As String)
    Dim file As String = $"{path}\data_dmp.txt"
    UtilsFile.CreateDirectory(path)
    UtilsFile.AddTextToFile(file, content_dmp)
  End Sub

  Public Shared Sub SaveFileSTA(path As String, content_sta As Integer)
    UtilsFile.SaveText(path, "data_sta", "txt", content_sta.ToString())
  End Sub

  Public Shared Sub SaveFileSTAFilter(path As String, content_sta As Integer)
    UtilsFile.SaveText(path, "data_sta_filter", "txt", content_sta.ToString())
  End Sub

End Class
