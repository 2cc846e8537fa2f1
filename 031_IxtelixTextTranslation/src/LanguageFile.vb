Imports System.IO

''' <summary>
''' The message file of the current product and language: msg_[suffix_]&lt;language&gt;.txt in the
''' product's Datadir, found like the label files (see GetLabelsMessages.GetLabel). Like them it
''' holds 1024-byte records; record n is message number n. The file is read on first use.
''' </summary>
Friend Class LanguageFile

    Private _fileNameSuffix As String
    Private _list As TextLines
    Private _fileError As Boolean

    ''' <summary>
    ''' Suffix of the file name, as GetLabelsMessages.FileNameSuffix for the label files.
    ''' </summary>
    Public Property FileNameSuffix As String
        Get
            Return _fileNameSuffix
        End Get
        Set(value As String)
            _fileNameSuffix = value
            _list = Nothing
        End Set
    End Property

    ''' <summary>
    ''' True when the message file is missing or cannot be read.
    ''' </summary>
    Public ReadOnly Property FileError As Boolean
        Get
            Load()
            Return _fileError
        End Get
    End Property

    ''' <summary>
    ''' The messages by record number; a number past the end throws ArgumentOutOfRangeException.
    ''' </summary>
    Public ReadOnly Property List As TextLines
        Get
            Load()
            Return _list
        End Get
    End Property

    Private Sub Load()
        If _list IsNot Nothing Then
            Return
        End If
        _list = New TextLines()
        Dim fileName As String = GetFileName()
        Dim lastPos As Integer = GetPutStrings.GetLastPos(fileName)
        _fileError = lastPos < 0
        For pos As Integer = 0 To lastPos
            Dim row As String = ""
            GetLabelsMessages.gf_str_pad(row)
            GetPutStrings.GetString(fileName, row, pos)
            _list.Add(New TextLine(row, pos))
        Next
    End Sub

    Private Function GetFileName() As String
        ' Columna (25) keeps its data under "Anlage", every other product under "Obolus".
        Dim product As String = If(GetLabelsMessages.ProductNumber = 25, "Anlage", "Obolus")
        Dim dataDir As String = CType(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\IXTELIX\" & product & "\Projekt", "Datadir", ""), String)
        Dim language As String = CType(My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\IXTELIX\" & product & "\Projekt", "Sprache", "D"), String)
        If String.IsNullOrEmpty(language) Then
            language = "D"
        End If
        If String.IsNullOrWhiteSpace(_fileNameSuffix) Then
            Return Path.Combine(If(dataDir, ""), "msg_" & language & ".txt")
        End If
        Return Path.Combine(If(dataDir, ""), "msg_" & _fileNameSuffix & "_" & language & ".txt")
    End Function

End Class
