Imports System.Text
Imports Ixtelix.Core
Imports Ixtelix.Data
Imports Ixtelix.Data.Core
Imports Ixtelix.Data.Info
Imports Ixtelix.ReportServer.Dal



''' <summary>
''' Builds the SELECT statement that fills a parameter's selection list from a ParameterDetail: a
''' display expression, the value column, the table, a WHERE clause from the selections and an
''' optional ORDER BY. ParameterExtensions.CreateSqlString is the caller shown here.
''' </summary>
Friend Module ParameterDetailExtensions

#Region "ParamDetSelection - Stmnts"

    ''' <summary>Erzeugt einen Select-Statement, der nach durch Selektionen(ParamDetSelection) verfeinert ist.</summary>
    ''' <param name="parameterDetail">Das <see cref="ParameterDetail"/> Object.</param>
    ''' <param name="wrapText">Gibt an das die Einzelnen Klauseln in einer eigenen Zeile ausgegeben werden.</param>
    ''' <returns>Erzeugter SQL-Select-Statement als <see cref="String"/>.</returns>
    Friend Function CreateSqlStmntForTableCbo(parameterDetail As ParameterDetail, wrapText As Boolean) As String

        If parameterDetail Is Nothing Then
            Throw New ArgumentNullException(NameOf(parameterDetail))
        End If

        ' Without a table there is nothing to select from, so an empty string is returned instead
        ' of a partial statement.
        If String.IsNullOrWhiteSpace(parameterDetail.DetTable) Then
            Return ""
        End If

        'From das SQL String
        Dim queryBuilder As New StringBuilder

        'Daten Selektion
        queryBuilder.Append("SELECT ")
        If parameterDetail.Distinct Then
            queryBuilder.Append(" DISTINCT ")
        End If

        'Display bzw. Anzeige Spalte an SQL anhängen
        CreateDisplayString(parameterDetail, queryBuilder)

        'Value bzw. tatsächliche Wert Spalte an SQL anhängen
        queryBuilder.Append(",")
        ' The 7 spaces match the length of "SELECT ", so a wrapped value column lines up under the
        ' display expression. Unwrapped output looks like "SELECT ISNULL([Name],'') AS
        ' DisplayMember, [Id] AS ValueMember FROM [Customer]".
        If wrapText Then
            queryBuilder.Append(vbCrLf + Space(7))
        Else
            queryBuilder.Append(" ")
        End If
        queryBuilder.Append("[")
        queryBuilder.Append(parameterDetail.DetSelectionVal)
        queryBuilder.Append("]")
        ' The alias gives the value column a fixed name, so consumers of the filled table can find
        ' it whatever the source column is called.
        queryBuilder.Append(" AS " + ParameterExtensions.cSELECTEDVALUEPATH)

        If wrapText Then
            queryBuilder.Append(vbCrLf)
        Else
            queryBuilder.Append(" ")
        End If
        queryBuilder.Append("FROM ")
        queryBuilder.Append("[" + parameterDetail.DetTable + "]")

        ' A WHERE clause is added only when there are selections. That method writes its own
        ' leading space or line break.
        CreateWhereFromDetSel(parameterDetail, queryBuilder, wrapText)

        ' With DISTINCT, sorting always uses the DisplayMember alias, which keeps the ORDER BY
        ' item inside the select list as SQL Server requires for DISTINCT. Without DISTINCT,
        ' sorting uses DetSelectionDesc, and there is no ORDER BY at all when that is blank.
        If parameterDetail.Distinct Then
            'sortieren
            If wrapText Then
                queryBuilder.Append(vbCrLf)
            Else
                queryBuilder.Append(" ")
            End If

            CreateOrderByString(parameterDetail, "DisplayMember", queryBuilder)
        Else
            If Not String.IsNullOrWhiteSpace(parameterDetail.DetSelectionDesc) Then

                'sortieren
                If wrapText Then
                    queryBuilder.Append(vbCrLf)
                Else
                    queryBuilder.Append(" ")
                End If

                CreateOrderByString(parameterDetail, parameterDetail.DetSelectionDesc, queryBuilder)
            End If
        End If

        Return queryBuilder.ToString
    End Function

    ''' <summary>Erzeugt einen "OrderyBy" Klausel.</summary>
    ''' <param name="parameterDetail">Das <see cref="ParameterDetail"/> Object</param>
    ''' <param name="orderByColName"> Der Name der Spalte die durch den "OrderByClausel" sortiert werden soll.</param>
    ''' <param name="queryBuilder"> Die <see cref="StringBuilder"/> mit welche der Text gebildet werden soll.</param>
    Private Sub CreateOrderByString(
        parameterDetail As ParameterDetail,
        orderByColName As String,
        queryBuilder As StringBuilder)

        If queryBuilder Is Nothing Then
            Throw New ArgumentNullException(NameOf(queryBuilder))
        End If

        ' The column is always bracketed, so passing "DisplayMember" gives "ORDER BY
        ' [DisplayMember] ASC" or "... DESC".
        queryBuilder.Append("ORDER BY ")
        queryBuilder.Append("[" + orderByColName + "]")
        ' A true DetSortType means ascending and false means descending.
        If parameterDetail.DetSortType Then
            queryBuilder.Append(" ASC")
        Else
            queryBuilder.Append(" DESC")
        End If
    End Sub

    ''' <summary>Erzeugt einen Select-Statement mit dem Anzeige-Feldern welche für ein <see cref="ParameterDetail"/>  Object verfügbar sind.</summary>
    ''' <param name="parameterDetail">Das <see cref="ParameterDetail"/>  Object.</param>
    ''' <param name="queryBuilder">Der <see cref="StringBuilder"/> mit welchem der query-String erstellt werden soll.</param>
    Private Sub CreateDisplayString(parameterDetail As ParameterDetail, queryBuilder As StringBuilder)

        If parameterDetail Is Nothing Then
            Throw New ArgumentNullException(NameOf(parameterDetail))
        End If

        If queryBuilder Is Nothing Then
            Throw New ArgumentNullException(NameOf(queryBuilder))
        End If

        ' Returns without appending anything, matching the empty-string result of
        ' CreateSqlStmntForTableCbo for the same case.
        If String.IsNullOrWhiteSpace(parameterDetail.DetTable) Then
            Return
        End If

        'Mit Präfixen und "+" zeichen
        Dim firstField As Boolean = False

        ' Concatenates up to five groups, each made of a prefix, a display field and a suffix,
        ' with SQL "+". Prefixes and suffixes become quoted literals, and fields become
        ' ISNULL(CAST(...)) expressions. firstField records whether anything has been written yet,
        ' so " + " appears only between parts. For example, Prefix1 "(", a varchar Dispfield1
        ' "Code" and Suffix1 ")" give "'(' + ISNULL([Code],'') + ')' AS DisplayMember".
        With parameterDetail
            ' Prefixes and suffixes are tested with IsNullOrEmpty, so a whitespace-only prefix is
            ' still emitted as a literal. Display fields are tested with IsNullOrWhiteSpace and
            ' are skipped when blank.
            If Not String.IsNullOrEmpty(.Prefix1) Then
                If Not firstField Then firstField = True
                queryBuilder.Append("'")
                queryBuilder.Append(.Prefix1)
                queryBuilder.Append("'")
            End If
            If Not String.IsNullOrWhiteSpace(.Dispfield1) Then
                If Not firstField Then firstField = True
                ' For the first field only Prefix1 can come before it, so checking Prefix1 here
                ' gives the same result as checking firstField.
                If Not String.IsNullOrEmpty(.Prefix1) Then queryBuilder.Append(" + ")
                queryBuilder.Append(CreateIsNullStmnt(CreateCastStmnt(.Manager.RepDataDBInfo, .DetTable, .Dispfield1)))
            End If
            If Not String.IsNullOrEmpty(.Suffix1) Then
                If firstField Then queryBuilder.Append(" + ")
                If Not firstField Then firstField = True
                queryBuilder.Append("'")
                queryBuilder.Append(.Suffix1)
                queryBuilder.Append("'")
            End If

            If Not String.IsNullOrEmpty(.Prefix2) Then
                If firstField Then queryBuilder.Append(" + ")
                If Not firstField Then firstField = True
                queryBuilder.Append("'")
                queryBuilder.Append(.Prefix2)
                queryBuilder.Append("'")
            End If
            If Not String.IsNullOrWhiteSpace(.Dispfield2) Then
                If firstField Then queryBuilder.Append(" + ")
                If Not firstField Then firstField = True
                queryBuilder.Append(CreateIsNullStmnt(CreateCastStmnt(.Manager.RepDataDBInfo, .DetTable, .Dispfield2)))
            End If
            If Not String.IsNullOrEmpty(.Suffix2) Then
                If firstField Then queryBuilder.Append(" + ")
                If Not firstField Then firstField = True
                queryBuilder.Append("'")
                queryBuilder.Append(.Suffix2)
                queryBuilder.Append("'")
            End If

            If Not String.IsNullOrEmpty(.Prefix3) Then
                If firstField Then queryBuilder.Append(" + ")
                If Not firstField Then firstField = True
                queryBuilder.Append("'")
                queryBuilder.Append(.Prefix3)
                queryBuilder.Append("'")
            End If
            If Not String.IsNullOrWhiteSpace(.Dispfield3) Then
                If firstField Then queryBuilder.Append(" + ")
                If Not firstField Then firstField = True
                queryBuilder.Append(CreateIsNullStmnt(CreateCastStmnt(.Manager.RepDataDBInfo, .DetTable, .Dispfield3)))
            End If
            If Not String.IsNullOrEmpty(.Suffix3) Then
                If firstField Then queryBuilder.Append(" + ")
                If Not firstField Then firstField = True
                queryBuilder.Append("'")
                queryBuilder.Append(.Suffix3)
                queryBuilder.Append("'")
            End If

            If Not String.IsNullOrEmpty(.Prefix4) Then
                If firstField Then queryBuilder.Append(" + ")
                If Not firstField Then firstField = True
                queryBuilder.Append("'")
                queryBuilder.Append(.Prefix4)
                queryBuilder.Append("'")
            End If
            If Not String.IsNullOrWhiteSpace(.Dispfield4) Then
                If firstField Then queryBuilder.Append(" + ")
                If Not firstField Then firstField = True
                queryBuilder.Append(CreateIsNullStmnt(CreateCastStmnt(.Manager.RepDataDBInfo, .DetTable, .Dispfield4)))
            End If
            If Not String.IsNullOrEmpty(.Suffix4) Then
                If firstField Then queryBuilder.Append(" + ")
                If Not firstField Then firstField = True
                queryBuilder.Append("'")
                queryBuilder.Append(.Suffix4)
                queryBuilder.Append("'")
            End If

            If Not String.IsNullOrEmpty(.Prefix5) Then
                If firstField Then queryBuilder.Append(" + ")
                If Not firstField Then firstField = True
                queryBuilder.Append("'")
                queryBuilder.Append(.Prefix5)
                queryBuilder.Append("'")
            End If
            If Not String.IsNullOrWhiteSpace(.Dispfield5) Then
                If firstField Then queryBuilder.Append(" + ")
                If Not firstField Then firstField = True
                queryBuilder.Append(CreateIsNullStmnt(CreateCastStmnt(.Manager.RepDataDBInfo, .DetTable, .Dispfield5)))
            End If
            If Not String.IsNullOrEmpty(.Suffix5) Then
                If firstField Then queryBuilder.Append(" + ")
                If Not firstField Then firstField = True
                queryBuilder.Append("'")
                queryBuilder.Append(.Suffix5)
                queryBuilder.Append("'")
            End If

            'Wenn irgendwas hinzugefügt wurde, Display als Spalte definieren
            If firstField Then
                ' When every prefix, field and suffix is empty, no alias is written and no display
                ' expression exists.
                queryBuilder.Append(" AS " + ParameterExtensions.cDISPLAYMEMBERPATH)
            End If
        End With
    End Sub

    ''' <summary>Erzeugt ein CAST-Statement</summary>
    ''' <param name="dbInfo">Das dbInfo Object.</param>
    ''' <param name="dbTableName">Der Name der Tabelle in der sich dbColName befindet.</param>
    ''' <param name="dbColName">Der Name der Spalte die in ein String umgewandelt werden soll.</param>
    ''' <returns>SQL Command als <see cref="String"/>.</returns>
    Private Function CreateCastStmnt(dbInfo As DatabaseInfo, dbTableName As String, dbColName As String) As String

        ' A blank table or column name throws ArgumentNullException, even when the name is
        ' whitespace rather than null.
        If dbInfo Is Nothing Then
            Throw New ArgumentNullException(NameOf(dbInfo))
        End If

        If String.IsNullOrWhiteSpace(dbTableName) Then
            Throw New ArgumentNullException(NameOf(dbTableName))
        End If

        If String.IsNullOrWhiteSpace(dbColName) Then
            Throw New ArgumentNullException(NameOf(dbColName))
        End If

        Dim schmaColumn As ShemaColumn

        Dim artCastQueryBuilder As New StringBuilder()

        ' Reads the column's schema from the report data database, so the choice of cast depends
        ' on the column's real type.
        schmaColumn = dbInfo.GetColumn(dbTableName, dbColName)

        ' Only a column whose schema type is exactly "varchar" is used unconverted. Any other
        ' type, and any column not found in the schema, is cast to varchar(max) so it can be
        ' joined with the string literals. An int column Id becomes "CAST([Id] AS varchar(max))".
        If schmaColumn IsNot Nothing Then
            If Not schmaColumn.DataType = "varchar" Then
                artCastQueryBuilder.Append("CAST(")
                artCastQueryBuilder.Append("[" + dbColName + "]")
                artCastQueryBuilder.Append(" AS varchar(max))")
            Else
                artCastQueryBuilder.Append("[" + dbColName + "]")
            End If
        Else
            artCastQueryBuilder.Append("CAST(")
            artCastQueryBuilder.Append("[" + dbColName + "]")
            artCastQueryBuilder.Append(" AS varchar(max))")
        End If

        Return artCastQueryBuilder.ToString
    End Function

    ''' <summary>
    ''' Wraps an expression as ISNULL(x,''), so one NULL field does not make the whole "+"
    ''' concatenation NULL. For example, "[Name]" becomes "ISNULL([Name],'')". Blank input is
    ''' returned unchanged.
    ''' </summary>
    Private Function CreateIsNullStmnt(stmnt As String) As String

        If String.IsNullOrWhiteSpace(stmnt) Then
            Return stmnt
        End If

        Dim queryBuilder As New StringBuilder

        queryBuilder.Append("ISNULL(")
        queryBuilder.Append(stmnt)
        queryBuilder.Append(",'')")

        Return queryBuilder.ToString
    End Function

    ''' <summary>Erzeugt der "Where" Klauseln als ein Text und hängt es an einen <see cref="StringBuilder"/> an.</summary>
    ''' <param name="parameterDetail">Das <see cref="ParameterDetail"/> Object mit den Selektionen.</param>
    ''' <param name="queryBuilder">Der <see cref="StringBuilder"/> mit welche der Text gebildet werden soll.</param>
    ''' <param name="wrapText">Gibt an das die Einzelnen Klauseln in einer eigenen Zeile ausgegeben werden.</param>
    Private Sub CreateWhereFromDetSel(
        parameterDetail As ParameterDetail,
        queryBuilder As StringBuilder,
        wrapText As Boolean)

        If parameterDetail Is Nothing Then
            Throw New ArgumentNullException(NameOf(parameterDetail))
        End If

        ' Having no selections means no WHERE clause, and the builder is left untouched.
        If parameterDetail.ParamDetSelections.Count = 0 Then
            Return
        End If

        If queryBuilder Is Nothing Then
            Throw New ArgumentNullException(NameOf(queryBuilder))
        End If

        If String.IsNullOrWhiteSpace(parameterDetail.DetTable) Then
            Return
        End If

        If wrapText Then
            queryBuilder.Append(vbCrLf)
        Else
            queryBuilder.Append(" ")
        End If

        Dim provider As ProviderName
        provider = parameterDetail.Manager.RepDataProviderName

        queryBuilder.Append("WHERE ")
        ' Each selection appends "column operator value" followed by its own SelConnector if one
        ' is set. No connector is added by the code itself, so the text between conditions comes
        ' entirely from the selection data.
        For Each Paramdetsel As ParamDetSelection In parameterDetail.ParamDetSelections
            ' The column is looked up in the detail's table, so a selection field that does not
            ' exist there is treated as unknown.
            Dim newDBColumn As ShemaColumn = Paramdetsel.Manager.RepDataDBInfo.GetColumn(parameterDetail.DetTable, Paramdetsel.SelFieldName)
            ' A column missing from the schema is compared as CAST([field] AS Varchar). This
            ' matches the varchar DbType that GetParameters assigns in the same case.
            If newDBColumn Is Nothing Then
                queryBuilder.Append(" CAST(")
            End If

            queryBuilder.Append("[" + Paramdetsel.SelFieldName + "] ")
            If newDBColumn Is Nothing Then
                queryBuilder.Append(" AS ")
                queryBuilder.Append("Varchar")
                queryBuilder.Append(")")
            End If

            queryBuilder.Append(Paramdetsel.SelOperator)
            queryBuilder.Append(" ")
            ' A value starting with "@" is a variable. SqlClient keeps the named placeholder,
            ' while other providers get a positional "?", whose value comes from GetParameters in
            ' the same order as these selections.
            If Paramdetsel.SelReturnVal.StartsWith("@") Then
                If provider = ProviderName.SqlClient Then
                    'SqlClient Parameter start mit "@"
                    queryBuilder.Append(Paramdetsel.SelReturnVal)
                Else
                    'OleDbClient Parameter start mit "?" und die Werte müssen in der richtigen Reihenfolge übergeben werden
                    queryBuilder.Append("?")
                End If
            Else
                ' For unknown or string-typed columns, the value goes through RemoveBrackets, has
                ' embedded single quotes doubled and is re-quoted, so O'Brien becomes 'O''Brien'.
                ' Values for other column types, such as 42, are inserted exactly as written.
                If newDBColumn Is Nothing OrElse DatabaseInfo.GetDataTypeId(newDBColumn.DataType, newDBColumn.MaxLength, newDBColumn.DBAppType) = AtDataType.DBString Then
                    'Anführungszeichen beim String entfernen
                    Dim val As String = Paramdetsel.SelReturnVal.RemoveBrackets("'"c, "'"c)
                    queryBuilder.Append("'")
                    queryBuilder.Append(val.Replace("'", "''"))
                    queryBuilder.Append("'")
                Else
                    queryBuilder.Append(Paramdetsel.SelReturnVal)
                End If
            End If

            If Not String.IsNullOrWhiteSpace(Paramdetsel.SelConnector) Then
                'Es wurde ein Bedingunspostfix angegeben; zB. "UND"
                queryBuilder.Append(" ")
                queryBuilder.Append(Paramdetsel.SelConnector)
                queryBuilder.Append(" ")
            End If
        Next

    End Sub

#End Region

End Module
