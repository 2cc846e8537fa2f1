' File helpers. A file counts as locked when an exclusive read-write open fails with one of two
' I/O error codes. The read-only attribute is set or cleared only when it would change. Names can
' be checked against, or stripped of, invalid file and path characters. The program linked to an
' extension is looked up in the registry's classes root.
Imports System.Runtime.InteropServices
Imports System.Security.AccessControl
Imports System.Text.RegularExpressions

Public Module FileExtensions

    ' Determine wether or not the file is locked or within another process
    Public Function IsFileLocked(ByVal file As IO.FileInfo) As Boolean

        Dim stream As IO.FileStream = Nothing
        ' The file is opened with FileShare.None, so any other open handle makes this fail. If no
        ' matching exception occurs, the function returns its default False.
        Try
            ' from MSDN: Open File Method
            stream = file.Open(IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None)

        Catch ex As Exception

            ' Exceptions other than IOException, such as missing access, return False rather than
            ' True.
            If TypeOf ex Is IO.IOException AndAlso IsFileLocked(ex) Then
                Return True
            End If
        Finally
            If stream IsNot Nothing Then
                stream.Close()
            End If
        End Try
    End Function

    Private Function IsFileLocked(ByVal exception As Exception) As Boolean
        ' Only the low 16 bits of the HRESULT are kept, and two codes count as a lock.
        Dim errorCode As Int32 = Marshal.GetHRForException(exception) And 65535
        Return errorCode = &H20 OrElse errorCode = &H21
    End Function

    <System.Runtime.CompilerServices.Extension()>
    Public Sub SetFileReadAccess(ByVal fileName As String, _
        ByVal SetReadOnly As Boolean)

        Dim fAtt = IO.File.GetAttributes(fileName)
        If SetReadOnly AndAlso Not fAtt.HasFlag(IO.FileAttributes.ReadOnly) Then
            IO.File.SetAttributes(fileName, fAtt Or IO.FileAttributes.ReadOnly)
        Else
            If Not SetReadOnly AndAlso fAtt.HasFlag(IO.FileAttributes.ReadOnly) Then
                ' Xor clears the flag here because it is known to be set.
                IO.File.SetAttributes(fileName, fAtt Xor IO.FileAttributes.ReadOnly)
            End If
        End If

    End Sub

    <System.Runtime.CompilerServices.Extension()>
    Public Function IsFileReadOnly(ByVal fileName As String) As Boolean

        Dim fAtt = IO.File.GetAttributes(fileName)
        Return fAtt.HasFlag(IO.FileAttributes.ReadOnly)

    End Function

    Public Function IsValidFileName(ByVal name As String) As Boolean
        ' Intersect compares characters, so a name containing any invalid file or path character
        ' returns False.
        Return Not name.Intersect(IO.Path.GetInvalidFileNameChars).Any AndAlso
            Not name.Intersect(IO.Path.GetInvalidPathChars).Any

    End Function
    ''' <param name="keepSpace">Keep spaces; by default (False) they are removed</param>
    <System.Runtime.CompilerServices.Extension>
    Public Function ValidateFilename(value As String, Optional keepSpace As Boolean = False, Optional replaceWith As Char = Nothing) As String
        ' Null, empty or whitespace-only input returns an empty string.
        If String.IsNullOrWhiteSpace(value) Then
            ValidateFilename = ""
        Else
            Dim invalidchars = New String(IO.Path.GetInvalidFileNameChars) & New String(IO.Path.GetInvalidPathChars)
            ' Escaping keeps characters such as backslash or bracket literal inside the character
            ' class.
            Dim rgx As Regex = New Regex(String.Format("[{0}]", Regex.Escape(invalidchars)))
            value = value.Trim
            If Not keepSpace Then
                value = value.Replace(" ", "")
            End If
            ' When replaceWith is left at its default, invalid characters are removed. Example: "
            ' a<b c " becomes "abc", or "a_bc" with "_".
            ValidateFilename = If(replaceWith <> Nothing, rgx.Replace(value, CStr(replaceWith)), rgx.Replace(value, ""))
        End If
        Return ValidateFilename
    End Function

    Public Function GetAssociatedProgram(ByVal FileExtension As String) As String

        Dim reg As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.ClassesRoot
        Dim regKey As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.ClassesRoot

        Try

            ' An empty extension makes Substring throw, which the catch turns into "".
            If FileExtension.Substring(0, 1) <> "." Then FileExtension = "." & FileExtension
            reg = reg.OpenSubKey(FileExtension.Trim())

            ' The extension key's default value names the file type whose shell open command is
            ' read.
            Dim fileType As String = reg.GetValue("").ToString()
            regKey = regKey.OpenSubKey(fileType & "\shell\open\command")

            If regKey Is Nothing Then Return ""
            ' Splitting on quotes handles both quoted and unquoted commands. A command such as
            ' "C:\x.exe" "%1" gives an empty first part, so s(1) returns C:\x.exe. For x.exe %1,
            ' s(0) returns x.exe with "%1" removed.
            Dim s As String() = Split(regKey.GetValue(Nothing).ToString(), """")
            If s(0).Trim().Length > 0 Then
                Return s(0).Replace("%1", "")
            Else
                Return s(1).Replace("%1", "")
            End If

        Catch ex As Exception
            ' Any failure, including a missing registry key, returns an empty string.
            Return ""
        Finally
            ' Only opened subkeys are closed. The shared ClassesRoot key is left open.
            If reg IsNot Nothing AndAlso reg IsNot Microsoft.Win32.Registry.ClassesRoot Then reg.Close()
            If regKey IsNot Nothing AndAlso regKey IsNot Microsoft.Win32.Registry.ClassesRoot Then regKey.Close()
        End Try

    End Function
End Module
