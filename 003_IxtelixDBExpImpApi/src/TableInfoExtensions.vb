' Merges table entries so that each table name appears once, reads a table list from a zip
' archive, and turns a collection into a name array. OptimizeTableInfoCollection first sorts and
' de-duplicates the passed collection in place, which changes the caller's collection. It then
' builds a new collection in which each table either keeps its unrestricted entry or gets its
' filters joined with OR. RemoveBrackets and IsEnclosedInBrackets strip redundant outer
' parentheses before the filters are wrapped again.
Imports System.IO
Imports System.IO.Compression
Imports System.Text

Public Module TableInfoExtensions

    ''' <summary>
    ''' Removes duplicate entries and optimzes the where expressions.
    ''' </summary>
    ''' <param name="tableInfos"></param>
    ''' <returns></returns>
    <Extension()>
    Public Function OptimizeTableInfoCollection(tableInfos As TableInfoCollection) As TableInfoCollection
        If tableInfos Is Nothing OrElse tableInfos.Count = 0 Then Return New TableInfoCollection
        ' The sort puts entries of the same table next to each other, because the loop below only
        ' skips a name equal to the one seen just before.
        SortTableList(tableInfos)
        RemoveDuplicates(tableInfos)
        Dim retVal As New List(Of TableInfo)
        Dim oldTable As String = ""
        For Each tblInfo As TableInfo In tableInfos
            If Not String.Equals(oldTable, tblInfo.TableName, StringComparison.CurrentCultureIgnoreCase) Then
                oldTable = tblInfo.TableName
                Dim tblInfos = tableInfos.Where(Function(item) String.Equals(item.TableName, tblInfo.TableName, StringComparison.CurrentCultureIgnoreCase)).ToList
                ' Example: Orders with A=1 and Orders with (B=2) become one Orders entry with
                ' "(A=1) OR (B=2)". If a third Orders entry had no filter, only that entry would
                ' be kept, since it already covers every row.
                If tblInfos.Count > 1 Then
                    ' Bei der selben Tabelle gibt es einen Eintrag OHNE Where-Expression
                    ' Wenn ein Eintrag "WHERE = NULL vorhanden ist, dann alle anderen Einträge entfernen.
                    Dim foundItem = tblInfos.Where(Function(item) String.IsNullOrWhiteSpace(item.Where)).FirstOrDefault
                    If foundItem Is Nothing Then
                        ' Gibt keinen Eintrag OHNE Where-Expression
                        ' Es müssen alle Where-Expressions geprüft werden
                        Dim sb As New StringBuilder
                        For Each itm In tblInfos
                            If sb.Length > 0 Then sb.Append(" OR ")
                            sb.Append("(")
                            ' Trim cannot hit Nothing here, because no entry in this group has a
                            ' blank filter.
                            sb.Append(RemoveBrackets(itm.Where.Trim))
                            sb.Append(")")
                        Next
                        retVal.Add(New TableInfo(tblInfo.TableName, sb.ToString))
                    Else
                        retVal.Add(foundItem)
                    End If
                    Continue For
                End If
                retVal.Add(tblInfo)
            End If
        Next

        ' Counts entries whose name still occurs more than once; any such entry throws, so a
        ' returned collection lists each name once.
        Dim dblCnt = retVal.Where(Function(x) retVal.Where(Function(y) String.Equals(x.TableName, y.TableName, StringComparison.CurrentCultureIgnoreCase)).Count > 1).Distinct.ToList.Count
        If dblCnt > 0 Then Throw New InvalidOperationException("OptimizeTableInfoCollection - Es befinden sich immer noch doppelte Tabellennamen in der Liste.")
        Return New TableInfoCollection(retVal)
    End Function

    ''' <summary>
    ''' Sorts the tableInfos fast, just for the OptimizeTableInfoCollection-procedure. Do not make any other usage of this Sub, because it modifies the list...
    ''' </summary>
    ''' <param name="tableInfos"></param>
    Private Sub SortTableList(tableInfos As TableInfoCollection)
        If tableInfos Is Nothing OrElse tableInfos.Count = 0 Then Return
        Dim srtList As List(Of TableInfo) = (From tblInfo In tableInfos Order By tblInfo.TableName).ToList
        tableInfos.Clear()
        tableInfos.AddRange(srtList)
    End Sub

    ''' <summary>
    ''' Duplicates in TableInfoCollection are removed when the name of the table and the Where-expressions are the same.
    ''' </summary>
    ''' <param name="tableInfos"></param>
    Private Sub RemoveDuplicates(tableInfos As TableInfoCollection)
        If tableInfos Is Nothing OrElse tableInfos.Count = 0 Then Return

        ' Collects every entry that has at least one equal entry, where equal means the same name
        ' and filter ignoring case. The loop keeps the first of each group and removes one
        ' matching entry for each later one, so three equal entries end as one.
        Dim temp = tableInfos.Where(Function(x) tableInfos.Where(Function(y) x.Equals(y)).Count > 1).Distinct.ToList
        If temp.Count = 0 Then Return

        Dim keptItems As New List(Of TableInfo)
        For Each itm In temp
            If keptItems.Any(Function(kept) kept.Equals(itm)) Then
                tableInfos.Remove(itm)
            Else
                keptItems.Add(itm)
            End If
        Next
    End Sub

    Private Function RemoveBrackets(text As String) As String
        If String.IsNullOrWhiteSpace(text) Then Return text

        Do While IsEnclosedInBrackets(text)
            text = text.Substring(1, text.Length - 2)
        Loop
        Return text
    End Function

    Private Function IsEnclosedInBrackets(text As String) As Boolean
        ' Tracks nesting depth and fails as soon as it returns to zero before the last character.
        ' So "(a=1) AND (b=2)" is not enclosed, while "((a=1))" is, and RemoveBrackets reduces it
        ' to "a=1".
        If Not (text.StartsWith("(") AndAlso text.EndsWith(")")) Then Return False
        Dim depth As Integer = 0
        For i As Integer = 0 To text.Length - 1
            If text(i) = "("c Then depth += 1
            If text(i) = ")"c Then depth -= 1
            If depth = 0 AndAlso i < text.Length - 1 Then Return False
        Next
        Return depth = 0
    End Function

    Public Function ReadTableInfoFileFromZip(archiveFileName As String) As TableInfoCollection
        If String.IsNullOrWhiteSpace(archiveFileName) Then Throw New ArgumentException(GlobalStrings.ErrFilePathIsEmpty, NameOf(archiveFileName))
        If Not File.Exists(archiveFileName) Then Throw New FileNotFoundException(String.Format(GlobalStrings.ErrFileNotFound, archiveFileName), archiveFileName)

        Dim tableInfos As TableInfoCollection = Nothing
        Using zipHelper As New ZipHelper(archiveFileName, ZipArchiveMode.Read)
            If zipHelper Is Nothing Then Return Nothing
            ' Returns Nothing when the archive has no entry with exactly this name; the entry's
            ' lines are parsed with the default delimiter.
            Dim stream = zipHelper.OpenFileStreamFromArchive("table_names.txt")
            If stream Is Nothing Then Return Nothing
            Using sr As New StreamReader(stream)
                tableInfos = New TableInfoCollection
                tableInfos.ReadFromStream(sr, False)
            End Using
        End Using
        Return tableInfos
    End Function

    <Extension()>
    Public Function ToTblNameArray(tableInfos As TableInfoCollection) As String()
        If tableInfos Is Nothing Then Throw New ArgumentNullException(NameOf(tableInfos))
        ' Keeps collection order and duplicate names; unlike OptimizeTableInfoCollection, a
        ' Nothing collection throws instead of giving an empty result.
        If tableInfos.Count = 0 Then Return New String() {}

        Dim retVal As New List(Of String)
        For Each ti In tableInfos
            retVal.Add(ti.TableName)
        Next
        Return retVal.ToArray
    End Function


End Module
