Imports System.IO
Imports System.Text

''' <summary>
''' Access-class for binary commandfiles (.dat) 
''' </summary>
Public NotInheritable Class GetPutStrings
    Private Sub New()
    End Sub
    ''' <summary>
    ''' Return Integer: 0=fully read; 1=partially read; 2=failure
    ''' </summary>
    Public Shared Function GetString(fileName As String, ByRef ioString As String, ByRef pos As Integer) As Integer
        Dim ascii As System.Text.Encoding
        Dim pathFileName As String
        Dim byBuf() As Byte
        Dim fs As FileStream

        pathFileName = fileName
        Try
            fs = File.Open(pathFileName, FileMode.Open, FileAccess.Read)
        Catch ex As Exception
            'Warning Error Problems with file CRM.DAT
            Return 3
        End Try

        Using fs
            Try
                ' A FileStream may seek past the end, so a record beyond the file shows up as
                ' a short read returning 1. 1024 * pos overflows for pos above 2097151.
                If fs.Seek(1024 * pos, SeekOrigin.Begin) < 1024 * pos Then
                    'Warning seek-error in CRM.DAT ;
                    Return 2
                End If
            Catch ex As Exception
                Throw
            End Try

            If ioString Is Nothing Then Throw New ArgumentNullException(NameOf(ioString))
            ' The buffer holds exactly one record of 1024 bytes, whatever the length of
            ' ioString.
            ReDim byBuf(1023)

            Try
                If fs.Read(byBuf, 0, 1024) < 1024 Then
                    'Warning Read error in CRM.DAT
                    Return 1
                End If
            Catch ex As Exception
                Throw
            End Try
            ' Code page 1252 maps one byte to one character, so 1024 bytes give 1024
            ' characters.
            ascii = System.Text.Encoding.GetEncoding(1252)
            ioString = ascii.GetString(byBuf)

        End Using
        Return 0
    End Function
    ''' <summary>
    ''' Return Integer: 0=fully read; 1=partially read; 2=failure
    ''' </summary>
    Public Shared Function PutString(fileName As String, ByRef ioString As String, ByRef pos As Integer) As Integer
        Dim pathFileName As String
        Dim byBuf() As Byte
        Dim fs As FileStream

        pathFileName = fileName
        Try
            ' OpenOrCreate creates a missing file, and writing past the end extends it.
            fs = File.Open(pathFileName, FileMode.OpenOrCreate, FileAccess.Write)
        Catch ex As Exception
            'Warning Error Problems with file " + FILNA + ".DAT
            Return 3
        End Try

        Using fs
            Try
                If fs.Seek(1024 * pos, SeekOrigin.Begin) < 1024 * pos Then
                    'Warning seek-error in file " + FILNA + ".DAT
                    Return 2
                End If
            Catch ex As Exception
                Throw
            End Try

            If ioString Is Nothing Then Throw New ArgumentNullException(NameOf(ioString))
            ReDim byBuf(ioString.Length - 1)
            ' ioString must be at least 1024 characters, because exactly 1024 bytes are
            ' written; characters past 1024 are not stored.
            Encoding.GetEncoding(1252).GetBytes(ioString, 0, ioString.Length, byBuf, 0)

            Try
                fs.Write(byBuf, 0, 1024)
                ' A full write returns 1.
                Return 1
            Catch ex As Exception
                Throw
            End Try
        End Using
    End Function
    ''' <summary>
    ''' Return Integer>=0: last pos in file
    ''' Returnvalue -1 the pos-length is shorter than 1024.
    ''' Returnvalue -2 file not found.
    ''' </summary>
    Public Shared Function GetLastPos(fileName As String) As Integer
        Dim pathFileName As String
        Dim sLength As Integer
        Dim fs As FileStream

        pathFileName = fileName
        Try
            fs = File.Open(pathFileName, FileMode.Open, FileAccess.Read)
        Catch ex As Exception
            'File not found " + FILNA + ".DAT
            Return -2
        End Try

        Using fs
            sLength = CInt(fs.Seek(0, SeekOrigin.End))
            If sLength < 0 Then
                ' seek-error auf dem LaufAb-File des Datensatzes
                Return -1
            ElseIf sLength = 0 Then
                'seek-error auf dem LaufAb-File des Datensatzes
                Return -1
            Else
                ' 3072 bytes give 2, the index of the last record. An empty file gives -1. A
                ' trailing partial record is not counted: 1600 bytes gives 0.
                Return (sLength \ 1024) - 1
            End If

        End Using

    End Function
End Class
