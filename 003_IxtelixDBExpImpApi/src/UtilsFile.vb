' Stateless shared helpers for the file system work of export and import: copying directory trees,
' copying single files under a relative path, deleting files and trees, appending text and reading
' text files into lists or a TableInfoCollection. CopyDirectories is the one entry point that
' chains steps: it may first zip the current destination through CreateBackup, then hand the copy
' to CopyDir. No fields are shared, so calls do not depend on each other's order. The copy methods
' also print a banner with source and destination to the console. A small module declares two
' KERNEL32 imports for adjusting the process working set.
Imports System.IO
Imports System.Reflection
Imports System.Text
Imports Ixtelix.Core

''' <summary>
''' With the handle from GetCurrentProcess, SetProcessWorkingSetSize lets the process change its own
''' working-set limits.
''' </summary>
Public Module ProcessWorking
    Declare Function SetProcessWorkingSetSize Lib "KERNEL32.DLL" (
    ByVal pProcess As IntPtr, ByVal dwMinimumWorkingSetSize As Integer,
    ByVal dwMaximumWorkingSetSize As Integer) As Boolean
    Declare Function GetCurrentProcess Lib "KERNEL32.DLL" (
    ) As IntPtr
End Module

Friend Class UtilsFile

    ''' <summary>
    ''' A blank source skips both the backup and the copy. The backup runs before the copy, so the
    ''' zip holds the destination as it was. A backslash is appended to the source, e.g. "C:\a"
    ''' becomes "C:\a\".
    ''' </summary>
    Public Shared Sub CopyDirectories(sourceDirectoryName As String,
                                      destinationDirectoryName As String,
                                      createDirBackup As Boolean)
        If Not String.IsNullOrWhiteSpace(sourceDirectoryName) Then
            If createDirBackup Then
                CreateBackup(destinationDirectoryName)
            End If
            CopyDir(String.Format("{0}\",
                                  sourceDirectoryName),
                    destinationDirectoryName)
        End If
    End Sub

    ''' <summary>
    ''' Each target path is built by replacing SourcePath inside the source path: with "C:\src" to
    ''' "D:\dst", "C:\src\a\b.txt" becomes "D:\dst\a\b.txt". Folders are created first so every
    ''' File.Copy has its target folder. DestinationPath itself is created only as a parent of some
    ''' subfolder. Existing files are overwritten.
    ''' </summary>
    Public Shared Sub CopyDirectory(SourcePath As String, DestinationPath As String)
        For Each dirPath As String In Directory.GetDirectories(SourcePath, "*", SearchOption.AllDirectories)
            Directory.CreateDirectory(dirPath.Replace(SourcePath, DestinationPath))
        Next
        For Each newPath As String In Directory.GetFiles(SourcePath, "*.*", SearchOption.AllDirectories)
            File.Copy(newPath, newPath.Replace(SourcePath, DestinationPath), True)
        Next
    End Sub

    Private Shared Sub CopyDir(sourceDirectoryName As String,
                               destinationDirectoryName As String)
        Console.WriteLine(
            "-----------------------------------------------------------------------------------")
        Console.WriteLine("Copy Files:")
        Console.WriteLine(String.Format("From: {0}", sourceDirectoryName))
        Console.WriteLine(String.Format("To: {0}", destinationDirectoryName))
        Console.WriteLine(
            "-----------------------------------------------------------------------------------")
        Console.WriteLine()
        ' Existing files are overwritten. Extra files already in the destination are kept.
        ' (FileIO.FileSystem is what My.Computer.FileSystem calls; My here also loads WPF types.)
        FileIO.FileSystem.CopyDirectory(sourceDirectoryName, destinationDirectoryName, True)
    End Sub

    ''' <summary>
    ''' Every branch returns True. A blank or missing destination needs no backup. Otherwise the
    ''' folder is zipped into a sibling "&lt;name&gt;_Bak.zip".
    ''' </summary>
    Private Shared Function CreateBackup(destinationDirectoryName As String) As Boolean
        Dim result As Boolean
        If String.IsNullOrWhiteSpace(destinationDirectoryName) Then
            result = True
        Else
            If Not Directory.Exists(destinationDirectoryName) Then
                result = True
            Else
                ' The trailing backslash is removed first. With it, "D:\data\out\" would give the
                ' folder "D:\data\out" and an empty file name, not "D:\data" and "out". Example:
                ' "D:\data\out\" gives "D:\data\out_Bak.zip".
                If destinationDirectoryName.EndsWith("\") Then
                    destinationDirectoryName = destinationDirectoryName.Substring(0,
                                                                                 destinationDirectoryName.Length - 1)
                End If

                Dim rootDir As String = Path.GetDirectoryName(destinationDirectoryName)
                Dim fileName As String = String.Format("{0}{1}",
                                                       Path.GetFileName(destinationDirectoryName), "_Bak.zip")
                Dim targetFile As String = Path.Combine(rootDir,
                                                        fileName)
                ' A previous backup zip is deleted so only the new one remains at that path.
                If File.Exists(targetFile) Then
                    File.Delete(targetFile)
                End If
                FileExport.SaveFileToZip(destinationDirectoryName,
                                         targetFile)
                result = True
            End If

        End If
        Return result
    End Function

    ''' <summary>
    ''' The relative path below rootSourcePath is kept: source "C:\in\sub\x.txt" with root "C:\in"
    ''' and destination "D:\out" gives "D:\out\sub\x.txt". The +1 skips the separator after the
    ''' root, so the root is given without a trailing backslash. With a blank root, or a source
    ''' outside it (the prefix test ignores case), only the file name is used.
    ''' </summary>
    Public Shared Sub CopyFiles(sourceFileName As String, destinationPath As String, rootSourcePath As String)
        If String.IsNullOrWhiteSpace(rootSourcePath) Then
            destinationPath = Path.Combine(destinationPath, Path.GetFileName(sourceFileName))
        ElseIf ((sourceFileName.Length > rootSourcePath.Length) AndAlso
                sourceFileName.StartsWith(rootSourcePath, StringComparison.CurrentCultureIgnoreCase)) Then
            destinationPath = Path.Combine(destinationPath, sourceFileName.Substring(rootSourcePath.Length + 1))
        Else
            destinationPath = Path.Combine(destinationPath, Path.GetFileName(sourceFileName))
        End If

        Console.WriteLine(
            "-----------------------------------------------------------------------------------")
        Console.WriteLine("Copy Files:")
        Console.WriteLine(String.Format("From: {0}", sourceFileName))
        Console.WriteLine(String.Format("To: {0}", destinationPath))
        Console.WriteLine(
            "-----------------------------------------------------------------------------------")
        Console.WriteLine()
        ' The value from IsFileReadOnly is kept, so SetFileReadAccess(True) is called again after
        ' the copy only when it was true before.
        Dim oldIsFileReadOnly As Boolean = sourceFileName.IsFileReadOnly()
        sourceFileName.SetFileReadAccess(False)
        FileIO.FileSystem.CopyFile(sourceFileName, destinationPath, True)
        If oldIsFileReadOnly Then
            sourceFileName.SetFileReadAccess(True)
        End If
    End Sub

    Public Shared Function GetBytes(path As String) As Byte()
        Return File.ReadAllBytes(path)
    End Function

    ''' <summary>
    ''' Only files directly in the folder are deleted. Subfolders and the folder itself remain.
    ''' </summary>
    Public Shared Sub DeleteFileDirectoryIfExist(path As String)
        If ExistDirectory(path) Then
            Dim array As String() = IO.Directory.GetFiles(path)
            For Each item As String In array
                IO.File.Delete(item)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Returns True when the file is absent or was deleted. With silent, the file is deleted
    ''' without asking. Otherwise it is deleted when Utils.QuestionError returns False. When that
    ''' call returns True, an error is shown and False is returned, and the file is left in place.
    ''' </summary>
    Public Shared Function DeleteFileIfExist(path As String, silent As Boolean) As Boolean
        If ExistFile(path) Then
            If silent Then
                File.Delete(path)
            Else
                If Not Utils.QuestionError(String.Format("File '{0}' Already exists{1}{2}Do you want to replace the file?",
                                               path, vbCrLf, vbCrLf), "Allready Exist") Then
                    File.Delete(path)
                Else
                    Utils.ShowError(String.Format("You need delete directory: {0}{1}{2}",
                                            vbCrLf, vbCrLf, path), silent)
                    Return False
                End If
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Appends one line to "&lt;path&gt;\&lt;fileName&gt;.&lt;fileExtension&gt;" and creates the
    ''' file when missing. Example: "C:\tmp", "log", "txt" gives "C:\tmp\log.txt".
    ''' </summary>
    Public Shared Sub SaveText(path As String, fileName As String, fileExtension As String, content As String)
        Dim archivo As StreamWriter
        Dim fileCompose As String = String.Format("{0}\{1}.{2}", path, fileName, fileExtension)
        archivo = New StreamWriter(fileCompose, True)
        archivo.WriteLine(content)
        archivo.Close()
    End Sub

    ''' <summary>
    ''' The first open and close with OpenOrCreate makes sure the file exists. The second stream,
    ''' opened in Append mode, writes each item as its own line after the existing content.
    ''' </summary>
    Public Shared Sub AddTextToFile(path As String, content As List(Of String))
        Dim write As New FileStream(path, FileMode.OpenOrCreate, FileAccess.ReadWrite)
        Dim writeSW As New StreamWriter(write)
        writeSW.Close()
        write.Close()

        write = New FileStream(path, FileMode.Append, FileAccess.Write)
        writeSW = New StreamWriter(write)
        For Each item As String In content
            writeSW.WriteLine(item)
        Next
        writeSW.Close()
        write.Close()
    End Sub

    ''' <summary>
    ''' Same two-step open as the list overload, but it appends a single line.
    ''' </summary>
    Public Shared Sub AddTextToFile(path As String, content As String)
        Dim write As New FileStream(path, FileMode.OpenOrCreate, FileAccess.ReadWrite)
        Dim writeSW As New StreamWriter(write)
        writeSW.Close()
        write.Close()

        write = New FileStream(path, FileMode.Append, FileAccess.Write)
        writeSW = New StreamWriter(write)
        writeSW.WriteLine(content)
        writeSW.Close()
        write.Close()
    End Sub

    Public Shared Sub CreateFile(filePath As String, imageBytes As Byte())
        File.WriteAllBytes(filePath, imageBytes)
    End Sub

    Public Shared Function ExistDirectory(path As String) As Boolean
        Return Directory.Exists(path)
    End Function

    Public Shared Sub CreateDirectory(path As String)
        If Not ExistDirectory(path) Then
            IO.Directory.CreateDirectory(path)
        End If
    End Sub

    ''' <summary>
    ''' Attributes are reset on the folder only, then the whole tree is deleted recursively.
    ''' </summary>
    Public Shared Sub DeleteDirectory(path As String)
        If ExistDirectory(path) Then
            File.SetAttributes(path, FileAttributes.Normal)
            IO.Directory.Delete(path, True)
        End If
    End Sub

    ''' <summary>
    ''' Works depth first. Each file's attributes are set to Normal so read-only files can be
    ''' deleted. Subfolders recurse with False so they are removed too. Each folder is empty by the
    ''' time the non-recursive Directory.Delete runs. With notDeleteTargetDir, the top folder is
    ''' emptied but kept.
    ''' </summary>
    Public Shared Sub DeleteDirectoryForce(targetDir As String, Optional notDeleteTargetDir As Boolean = False)
        If Not String.IsNullOrWhiteSpace(targetDir) AndAlso Directory.Exists(targetDir) Then
            Dim files As String() = Directory.GetFiles(targetDir)
            Dim dirs As String() = Directory.GetDirectories(targetDir)
            For Each filePath As String In files
                File.SetAttributes(filePath, FileAttributes.Normal)
                File.Delete(filePath)
            Next
            For Each dir As String In dirs
                DeleteDirectoryForce(dir, False)
            Next
            If Not notDeleteTargetDir Then
                Directory.Delete(targetDir, False)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Compares the last four characters with ".zip" case-sensitively, so "a.ZIP" gives False. A
    ''' value shorter than four characters gives a negative Substring start, which throws.
    ''' </summary>
    Public Shared Function ContaintExtensionZip(value As String) As Boolean
        value = value.Substring(value.Count() - 4, 4)
        Return value.Equals(".zip")
    End Function

    Public Shared Function GetFileNameWithExtension(pathFile As String) As String
        Return Path.GetFileName(pathFile)
    End Function

    Public Shared Function GetFileNameWithOutExtension(pathFile As String) As String
        Return Path.GetFileNameWithoutExtension(pathFile)
    End Function

    ''' <summary>
    ''' FileInfo does not need the file to exist. The parent folder's full path comes from the path
    ''' text alone.
    ''' </summary>
    Public Shared Function GetFullNameOfDirectory(path As String) As String
        Return (New FileInfo(path)).Directory.FullName
    End Function

    ''' <summary>
    ''' Drops only the extension and keeps the folder: "C:\x\data.zip" becomes "C:\x\data".
    ''' </summary>
    Public Shared Function RemoveExtensionFileOfDirectory(zipPath As String) As String
        Dim pathDirectory As String = GetFullNameOfDirectory(zipPath)
        Dim nameFileWithOutExtension As String = GetFileNameWithOutExtension(zipPath)
        Return String.Format("{0}\{1}", pathDirectory, nameFileWithOutExtension)
    End Function

    Public Shared Function ExistFile(path As String) As Boolean
        Return IO.File.Exists(path)
    End Function

    ''' <summary>
    ''' Only lines that are null or empty are skipped. Trimming happens after that check, so a
    ''' whitespace-only line is still added as "".
    ''' </summary>
    Public Shared Function FileToList(path As String) As List(Of String)
        Dim rdr As IO.StreamReader = New IO.StreamReader(path, Encoding.UTF8)
        Dim result As List(Of String) = New List(Of String)
        Dim linea As String = rdr.ReadLine
        While linea IsNot Nothing
            If String.IsNullOrEmpty(linea) = False Then
                linea = linea.Trim
                result.Add(linea)
            End If
            linea = rdr.ReadLine
        End While
        rdr.Close()
        Return result
    End Function

    ''' <summary>
    ''' The argument is either an existing file, read with '|' as separator, or a comma-separated
    ''' list of table names. For example, "A,B,,C" yields A, B and C. Items are not trimmed, so "A,
    ''' B" gives " B". A blank argument returns an empty collection.
    ''' </summary>
    Public Shared Function FileToTableInfo(path As String) As TableInfoCollection
        Dim result As New TableInfoCollection
        If String.IsNullOrWhiteSpace(path) Then
            Return result
        End If
        If File.Exists(path) Then
            result.ReadFromTxt(path, False, "|"c)
        Else
            For Each item As String In path.Split(","c)
                If Not String.IsNullOrWhiteSpace(item) Then
                    result.Add(New TableInfo With {.TableName = item})
                End If
            Next
        End If
        Return result
    End Function

    Public Shared Function GetTempPath() As String
        Return Path.GetTempPath()
    End Function

    Public Shared Function GetMyDocumentsPath() As String
        Return Environment.GetFolderPath(Environment.SpecialFolder.Personal)
    End Function

    ''' <summary>
    ''' Returns the folder of the assembly holding this code, which need not be the folder of the
    ''' running executable.
    ''' </summary>
    Public Shared Function GetExePath() As String
        Dim codebase As String = Assembly.GetExecutingAssembly().CodeBase
        ' CodeBase is a URI; LocalPath turns it back into a local path, whose folder is returned.
        ' (The folder of the URI text itself is no valid URI under Mono: "file:/...".)
        Dim uriCB As Uri = New Uri(codebase)
        Return Path.GetDirectoryName(uriCB.LocalPath)
    End Function

    ''' <summary>
    ''' Returns full paths, not bare names, of the files directly in the folder.
    ''' </summary>
    Public Shared Function GetListNamesOfPath(path As String) As List(Of String)
        Dim result As List(Of String) = New List(Of String)
        Dim lista As String() = IO.Directory.GetFiles(path)
        For Each item As String In lista
            result.Add(item)
        Next
        Return result
    End Function

    Public Shared Function GetExtension(pathFile As String) As String
        Return Path.GetExtension(pathFile)
    End Function

End Class
