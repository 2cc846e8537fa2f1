' Splits SQL WHERE conditions into field/value pairs and rewrites SQL text with them.
' ParseWhereStatement cuts the condition at every listed operator, keyword and bracket and pairs
' the remaining tokens. ConvertWhere uses those pairs to rewrite date values into an invariant
' form and to replace field names with each column's first source. SqlCleanupStatement and
' SqlGetWhereStatement normalise a statement and extract the text between WHERE and GROUP BY or
' ORDER BY, which AddFilterToWhere combines with an extra filter. Keyword searches ignore case,
' while the splitting does not.
Imports System.Linq.Enumerable
Imports System.Collections.ObjectModel
Imports Ixtelix.Core
Imports System.Linq
Imports Ixtelix.DataAdapter

Public Module SqlWhereAnalyzer

    ''' <summary>
    ''' Alle als WHERE-Bedingungsoperatoren verfügbaren Operatoren.
    ''' </summary>
    Private ReadOnly ComparisonOperators As String() = New String() {
        ">=",
        "<=",
        "<>",
        "!=",
        "!<",
        "!>",
        "=",
        ">",
        "<"
    }


    ''' <summary>
    ''' Used as split separators with ordinal comparison, so only upper-case keywords split; 'IN '
    ''' includes a trailing space, so IN directly followed by another character is not a separator.
    ''' </summary>
    Private ReadOnly LogicalOperators As String() = New String() {
        "ALL",
        "AND",
        "ANY",
        "BETWEEN",
        "EXISTS",
        "IN ",
        "LIKE",
        "IS",
        "OR",
        "SOME"
    }

    Private ReadOnly Brackets As String() = New String() {"(", ")", "[", "]"}

    ''' <summary>
    ''' Ruft die WhereFieldInfos ab und zerlegt die Where-Bedingung in deren einzelteile.
    ''' </summary>
    ''' <param name="whereStatement">Where-Bedingung die Analysiert werden soll.</param>
    Public Function ParseWhereStatement(ByVal whereStatement As String) As ReadOnlyCollection(Of WhereFieldInfo)

        Dim WhereFieldInfos As New List(Of WhereFieldInfo)

        If String.IsNullOrWhiteSpace(whereStatement) Then
            Return New ReadOnlyCollection(Of Ixtelix.Data.WhereFieldInfo)(WhereFieldInfos)
        End If

        ' Only the text after the first WHERE is parsed; a statement without WHERE is treated as a
        ' bare condition.
        Dim i As Integer = whereStatement.IndexOf("WHERE", StringComparison.InvariantCultureIgnoreCase)

        If i > -1 Then
            whereStatement = whereStatement.Substring(i + "WHERE".Length)
        End If

        Dim splitStrings As String() = New String() {}
        ' At each position Split takes the first listed separator that matches there, so the
        ' two-character comparison operators come before '=', '>' and '<'.
        splitStrings = splitStrings.Concat(ComparisonOperators).ToArray
        splitStrings = splitStrings.Concat(LogicalOperators).ToArray
        splitStrings = splitStrings.Concat(Brackets).ToArray

        Dim tmpstr = whereStatement.Split(splitStrings, StringSplitOptions.RemoveEmptyEntries)
        Dim WhereFields As String() = New String() {}
        Dim l As Integer = 0

        'Alle Felder ermitteln
        For cnt = 0 To tmpstr.Length - 1
            ' Whitespace-only tokens, such as the gap between AND and an opening bracket, are
            ' dropped; the kept tokens stay untrimmed until they are paired.
            If Not String.IsNullOrWhiteSpace(tmpstr(cnt).Trim) Then

                ReDim Preserve WhereFields(l)

                WhereFields(l) = tmpstr(cnt)
                l += 1
            End If

        Next

        ' Tokens pair up as field then value, so 'WHERE Name = 'A' AND Id >= 5' gives Name with
        ' 'A' (quotes kept) and Id with 5; an odd last token has no value and is dropped.
        For cntWF = 0 To WhereFields.Length - 1 Step 2

            'Ein Feld ohne zugehörigen Wert wird nicht übernommen
            If cntWF + 1 > WhereFields.Length - 1 Then Exit For

            Dim fieldName As String = WhereFields(cntWF).Trim
            Dim value As String = WhereFields(cntWF + 1).Trim
            WhereFieldInfos.Add(New WhereFieldInfo(fieldName, value))
        Next


        Return New ReadOnlyCollection(Of Ixtelix.Data.WhereFieldInfo)(WhereFieldInfos)

    End Function

    ''' <summary>
    ''' Gibt die nur die WHERE-Bedingung zurück.
    ''' </summary>
    ''' <param name="sql">SQL-Statement, welches die Where-Bedingung enthällt.</param>
    Public Function SqlGetWhereStatement(ByVal sql As String) As String

        If String.IsNullOrWhiteSpace(sql) Then Return ""

        Dim tmp As String = SqlCleanupStatement(sql)

        Dim i As Integer = tmp.IndexOf("WHERE", StringComparison.InvariantCultureIgnoreCase)

        ' After this step i points just past WHERE, and a statement without WHERE yields an empty
        ' string.
        If i > -1 Then i += "WHERE".Length
        If i <= -1 Then Return ""

        ' The condition ends at GROUP BY if present, otherwise at ORDER BY, otherwise at the end
        ' of the statement.
        Dim iGroup As Integer = tmp.IndexOf("GROUP BY", StringComparison.InvariantCultureIgnoreCase)
        If iGroup > -1 Then
            Return tmp.Substring(i, iGroup - i).Trim
        End If

        Dim iOrder As Integer = tmp.IndexOf("ORDER BY", StringComparison.InvariantCultureIgnoreCase)

        If iOrder > -1 Then
            Return tmp.Substring(i, iOrder - i).Trim
        End If

        Return tmp.Substring(i).Trim
    End Function

    ''' <summary>
    ''' Entfernt alle unnötigen Zeichen aus dem übergebenen SQL-Statement
    ''' </summary>
    ''' <param name="sql"></param>
    Public Function SqlCleanupStatement(ByVal sql As String) As String

        If String.IsNullOrWhiteSpace(sql) Then Return ""

        ' Line breaks become spaces and tabs become two spaces; the single Replace pass then
        ' halves runs of spaces rather than collapsing them, so four spaces end as two.
        Return sql.Replace(vbCr, " ") _
                .Replace(vbLf, " ") _
                .Replace(vbTab, "  ") _
                .Replace("  ", " ") _
                .Trim

    End Function

    Friend Function ConvertWhere(ByVal table As DataTable, ByVal whereStatement As String, ByVal forEntity As Boolean) As String
        If table Is Nothing Then
            Throw New ArgumentNullException("table")
        End If

        If String.IsNullOrWhiteSpace(whereStatement) Then
            Return ""
        End If

        ' Each pair is applied to the whole text by plain string replacement, so every occurrence
        ' of the same text changes, not only the one belonging to this field.
        Dim fields As ReadOnlyCollection(Of WhereFieldInfo) = ParseWhereStatement(whereStatement)

        For Each fld In fields

            ' forEntity selects the lookup: True matches a column by its source names, False by
            ' column name ignoring case; fields with no column are left as they are.
            Dim col As DataColumn = GetColumn(table, fld.FieldName, forEntity)

            If col Is Nothing Then Continue For

            If col.DataType Is GetType(DateTime) Then
                Dim wv As String = Ixtelix.Core.TypeExtensions.RemoveBrackets(fld.Value, "'"c, ChrW(0))
                Dim dt As DateTime = Nothing

                ' Parsing uses invariant culture, so a value reading 12/31/1700 is month first; it
                ' is raised to 1 January 1753 and written as '1753-01-01T00:00:00' in the sortable
                ' 's' format.
                If DateTime.TryParse(wv, System.Globalization.DateTimeFormatInfo.InvariantInfo, System.Globalization.DateTimeStyles.None, dt) Then
                    If dt < #1/1/1753# Then dt = #1/1/1753#
                    Dim nDt As String = "'" & dt.ToString("s") & "'"

                    whereStatement = whereStatement.Replace(fld.Value, nDt)
                End If
            End If

            Dim src As String = col.GetSource(0)

            If Not String.Equals(fld.FieldName, src, StringComparison.InvariantCultureIgnoreCase) Then
                whereStatement = whereStatement.Replace(fld.FieldName, src)
            End If

        Next

        Return whereStatement

    End Function

    ''' <summary>
    ''' Sucht die Spaltendefinition zu dem übergebenen Spaltennamen in der angegebenen Tabelle.
    ''' </summary>
    ''' <param name="table"></param>
    ''' <param name="columnName"></param>
    ''' <param name="inSource">Legt fest ob nur nach dem Namen der Spalte im Source-Feld gesucht werden soll (Für Export).</param>
    Private Function GetColumn(ByVal table As DataTable, ByVal columnName As String, ByVal inSource As Boolean) As DataColumn

        If table Is Nothing Then
            Throw New ArgumentNullException("table")
        End If

        If String.IsNullOrWhiteSpace(columnName) Then
            Return Nothing
        End If

        Dim dcList As List(Of DataColumn) = ToList(table.Columns)

        If inSource Then
            Return dcList.Where(Function(itm) itm.ExistsSource(columnName)).FirstOrDefault()
        End If

        Return dcList.Where(Function(itm) String.Equals(itm.ColumnName, columnName, StringComparison.InvariantCultureIgnoreCase)).FirstOrDefault()

    End Function

    ''' <summary>
    ''' Konvertiertes das angegeben DataColumnCollection in eine Liste.
    ''' </summary>
    ''' <param name="columns"></param>
    ''' <returns></returns>
    Private Function ToList(ByVal columns As DataColumnCollection) As List(Of DataColumn)

        If columns Is Nothing Then
            Throw New ArgumentNullException("columns")
        End If

        Dim lst As New List(Of DataColumn)

        For Each dc As DataColumn In columns
            lst.Add(dc)
        Next

        Return lst

    End Function

    ''' <summary>
    ''' Interpretiert die SQL-Anweisung und gibt diese mit dem angefügten Filterstring zurück.
    ''' </summary>
    ''' <param name="sql">SQL-Anweisung.</param>
    ''' <param name="filterString">Die hinzuzufügenden Filtereigenschaften.</param>
    Friend Function AddFilterToWhere(ByVal sql As String, ByVal filterString As String) As String

        If String.IsNullOrWhiteSpace(sql) Then
            Return ""
        End If

        'Wenn kein Filterstring übergeben wird, SQL unverändert zurückgeben.
        If String.IsNullOrWhiteSpace(filterString) Then
            Return sql
        End If

        ' Positions come from the original text, while the existing condition comes from the
        ' cleaned text through SqlGetWhereStatement.
        Dim iWhere As Integer = sql.IndexOf("WHERE", StringComparison.InvariantCultureIgnoreCase)

        'Suchen nach GroupBy
        Dim iGroupBY As Integer = sql.IndexOf("GROUP BY", StringComparison.InvariantCultureIgnoreCase)
        'Suchen nach ORDER BY
        Dim iOrderBy As Integer = sql.IndexOf("ORDER BY", StringComparison.InvariantCultureIgnoreCase)

        Dim sqlStmt As String = "" 'Das Anfangs Statement
        Dim whereStmt As String = SqlGetWhereStatement(sql).Trim(" "c, Chr(13), Chr(10)).RemoveBrackets
        Dim clauseStmt As String = ""

        If iWhere > -1 Then
            ' The head is everything before WHERE minus the one character in front of it; the tail
            ' starts at GROUP BY, or else at ORDER BY.
            sqlStmt = sql.Substring(0, iWhere - 1)

            If iGroupBY > -1 Then
                clauseStmt = sql.Substring(iGroupBY)
            ElseIf iOrderBy > -1 Then
                clauseStmt = sql.Substring(iOrderBy)
            End If

        ElseIf iGroupBY > -1 Then
            sqlStmt = sql.Substring(0, iGroupBY - 1)
            clauseStmt = sql.Substring(iGroupBY)
        ElseIf iOrderBy > -1 Then
            sqlStmt = sql.Substring(0, iOrderBy - 1)
            clauseStmt = sql.Substring(iOrderBy)
        End If

        ' With none of the three keywords, the whole statement becomes the head.
        If String.IsNullOrWhiteSpace(sqlStmt) Then sqlStmt = sql


        ' For 'SELECT * FROM T WHERE X ORDER BY B' and filter 'C=2', the result is 'SELECT * FROM
        ' T WHERE (X) AND (C=2) ORDER BY B', X being the existing condition after RemoveBrackets;
        ' without a condition only ' WHERE (C=2)' is added.
        Dim newWhere As String = sqlStmt
        If Not String.IsNullOrWhiteSpace(whereStmt) Then
            newWhere = newWhere & " WHERE (" & whereStmt & ") AND"
        Else
            newWhere = newWhere & " WHERE"
        End If

        newWhere = newWhere & " (" & filterString & ")"

        If Not String.IsNullOrWhiteSpace(clauseStmt) Then
            newWhere = newWhere & " " & clauseStmt
        End If

        Return newWhere
    End Function

End Module
