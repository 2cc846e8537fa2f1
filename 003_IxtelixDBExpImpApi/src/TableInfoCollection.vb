' Holds the list of tables to process and adds name lookup and a plain-text format. Lookups by
' name ignore case under the current culture and return the first match in list order, while Add
' and the AddRange overloads append without any duplicate check. The text format has one line per
' table, with the name and the WHERE filter each followed by the delimiter. ReadFromTxt opens the
' file and hands the reader to ReadFromStream, which builds each entry through CreateTblInfo and
' marks it as loaded from text.
Imports System.Collections.ObjectModel
Imports System.IO
Imports System.Text
Imports System.Xml.Serialization

<XmlType()>
Public Class TableInfoCollection
    Inherits Collection(Of TableInfo)

    Public Sub New()

    End Sub

    Public Sub New(list As System.Collections.Generic.IList(Of TableInfo))
        MyBase.New(list)
    End Sub

    ''' <summary>
    ''' Matches by name only, so an existing entry is returned even when its filter differs; a blank
    ''' name finds nothing and then makes the TableInfo constructor throw.
    ''' </summary>
    Public Function AddWhenNotExists(tableName As String) As TableInfo
        Dim ti = Me.Find(tableName)
        If ti Is Nothing Then
            ti = New TableInfo(tableName)
            Me.Add(ti)
        End If
        Return ti
    End Function

    Public Overloads Sub AddRange(collection As TableInfoCollection)
        If collection Is Nothing Then Throw New ArgumentNullException(NameOf(collection))
        If collection.Count = 0 Then Return
        For Each ti As TableInfo In collection
            Me.Add(ti)
        Next
    End Sub

    Public Overloads Sub AddRange(collection As TableInfo())
        If collection Is Nothing Then Throw New ArgumentNullException(NameOf(collection))
        If collection.Length = 0 Then Return
        For Each ti As TableInfo In collection
            Me.Add(ti)
        Next
    End Sub

    Public Overloads Sub AddRange(collection As System.Collections.Generic.List(Of TableInfo))
        If collection Is Nothing Then Throw New ArgumentNullException(NameOf(collection))
        If collection.Count = 0 Then Return
        For Each ti As TableInfo In collection
            Me.Add(ti)
        Next
    End Sub

    ''' <summary>
    ''' Compares name and filter through TableInfo.Equals, unlike the name-only overload below.
    ''' </summary>
    Public Function Exists(tableInfo As TableInfo) As Boolean
        If tableInfo Is Nothing Then Return False
        Dim cnt = Me.Where(Function(itm) TableInfo.Equals(itm, tableInfo)).Count
        If cnt = 0 Then Return False
        Return True
    End Function

    Public Function Exists(tableName As String) As Boolean
        If String.IsNullOrWhiteSpace(tableName) Then Return False
        Dim tableExists = Me.Where(Function(itm) String.Equals(itm.TableName, tableName, StringComparison.CurrentCultureIgnoreCase)).Count
        If tableExists = 0 Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Sucht einen Eintrag mit dem als Parameter übergebenen Tabellenamen.
    ''' </summary>
    ''' <param name="tableName">Auf Basis dieses Tabellennamens wird die Suche durchgeführt</param>
    ''' <returns></returns>
    Public Function Find(tableName As String) As TableInfo
        If String.IsNullOrWhiteSpace(tableName) Then Return Nothing
        Return Me.Where(Function(itm) String.Equals(itm.TableName, tableName, StringComparison.CurrentCultureIgnoreCase)).FirstOrDefault
    End Function


#Region "ReadFromTxt, SaveAsTxt"
    Public Function SaveAsTxt(filePath As String, Optional delimiter As Char = "|"c) As Boolean
        If String.IsNullOrWhiteSpace(filePath) Then Throw New ArgumentNullException(NameOf(filePath))
        ' Overwrites any existing file; write errors surface as exceptions, so the result is True
        ' whenever the method returns.
        Using sw As New StreamWriter(filePath, False, System.Text.Encoding.UTF8)
            For Each tblInfo As TableInfo In Me
                sw.WriteLine(CreateRow(tblInfo, delimiter))
            Next
            sw.Close()
        End Using
        Return True
    End Function

    Private Shared Function CreateRow(tblInfo As TableInfo, delimiter As Char) As String
        If tblInfo Is Nothing Then Throw New ArgumentNullException(NameOf(tblInfo))
        Dim sb As New StringBuilder
        ' Example: Orders with filter Id > 5 becomes "Orders|Id > 5|"; a filter of Nothing gives
        ' "Orders||", which reads back as an empty string rather than Nothing.
        sb.Append(tblInfo.TableName)
        sb.Append(delimiter)
        sb.Append(tblInfo.Where)
        sb.Append(delimiter)
        Return sb.ToString
    End Function

    Public Function ReadFromTxt(filePath As String, Optional append As Boolean = False, Optional delimiter As Char = "|"c) As Boolean
        If String.IsNullOrWhiteSpace(filePath) Then Throw New ArgumentNullException(NameOf(filePath))
        If Not File.Exists(filePath) Then Throw New ArgumentException(String.Format(GlobalStrings.ErrFileNotFound, filePath), NameOf(filePath))
        ' The reader opened below detects the encoding from a byte order mark, so UTF-8 files
        ' written by SaveAsTxt read back with the same encoding.
        If Not append Then Me.Clear()

        Using sr As New StreamReader(filePath, True)
            ReadFromStream(sr, append, delimiter)
        End Using
        Return True
    End Function

    Public Function ReadFromStream(reader As StreamReader, Optional append As Boolean = False, Optional delimiter As Char = "|"c) As Boolean
        If reader Is Nothing Then Throw New ArgumentNullException(NameOf(reader))
        If Not append Then Me.Clear()

        Do While Not reader.EndOfStream
            ' Blank lines yield Nothing and are skipped; a line whose first field is blank makes
            ' the TableInfo constructor throw, ending the read with the entries added so far left
            ' in place.
            Dim ti = CreateTblInfo(reader.ReadLine, delimiter)
            If ti IsNot Nothing Then Me.Add(ti)
        Loop
        Return True
    End Function

    Private Shared Function CreateTblInfo(row As String, delimiter As Char) As TableInfo
        If String.IsNullOrWhiteSpace(row) Then Return Nothing
        Dim splt = row.Split(New Char() {delimiter})
        If splt.Length = 0 Then Return Nothing
        Dim tblName As String = Nothing
        Dim where As String = Nothing
        ' Fields past the second are ignored, so the trailing delimiter written by CreateRow does
        ' no harm, and a filter that contains the delimiter is cut off at it.
        If splt.Length > 0 Then tblName = splt(0)
        If splt.Length > 1 Then where = splt(1)
        Return New TableInfo(tblName, True, where)
    End Function
#End Region
End Class
