Imports Ixtelix.Data.Info
Imports System.Text
Imports System.Globalization

''' <summary>
''' Builds SQL statement text for one imported row held in an ImportData, whose ImportDataDetail
''' items each carry a column name, a parameter name, a stored text value and a type. The CreateCmd
''' functions emit statements with parameter placeholders and leave the values to be bound by the
''' caller. The Create functions instead embed each value as a literal produced by
''' GetSqlCompliantData. That literal path first restores escape tokens in the stored text, then
''' doubles apostrophes, then formats the value by SQL type in DataToSql. Only details flagged
''' IsExistsInDB take part in any statement, and UPDATE and existence checks match rows by primary
''' key when there is one, else by every non-binary column.
''' </summary>
Module ImportDataExtensions

    ''' <summary>
    ''' Columns and placeholders are appended in the same pass over the details, so the nth column
    ''' always lines up with the nth parameter; a detail not flagged IsExistsInDB adds neither.
    ''' </summary>
    <Extension()>
    Friend Function CreateCmdInsertStmt(impData As ImportData) As String
        If impData Is Nothing Then Throw New ArgumentNullException(NameOf(impData))

        Dim sb As New StringBuilder
        sb.Append("INSERT INTO ")
        sb.Append(DBInfoConstants.GetQuotedString(impData.TableName))
        sb.Append("(")

        Dim sbCols As New StringBuilder
        Dim sbParams As New StringBuilder
        For Each impDataDet As ImportDataDetail In impData
            If impDataDet.IsExistsInDB Then
                If sbCols.Length > 0 Then sbCols.Append(",")
                sbCols.Append(DBInfoConstants.GetQuotedString(impDataDet.ColumnName))
                If sbParams.Length > 0 Then sbParams.Append(",")
                sbParams.Append(impDataDet.ParamName)
            End If
        Next

        sb.Append(sbCols)
        sb.Append(")")
        sb.Append(" VALUES (")
        sb.Append(sbParams)
        sb.Append(")")

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Primary-key columns are left out of SET because they identify the row in the WHERE clause;
    ''' if every existing column is a key, the SET list comes out empty.
    ''' </summary>
    <Extension()>
    Friend Function CreateCmdUpdateStmt(impData As ImportData) As String
        If impData Is Nothing Then Throw New ArgumentNullException(NameOf(impData))

        Dim sb As New StringBuilder
        sb.Append("UPDATE ")
        sb.Append(DBInfoConstants.GetQuotedString(impData.TableName))
        sb.Append(" SET ")

        Dim sbCols As New StringBuilder
        For Each impDataDet As ImportDataDetail In impData
            If impDataDet.IsExistsInDB AndAlso
               Not impData.IsPkColumn(impDataDet.ColumnName) Then
                If sbCols.Length > 0 Then sbCols.Append(",")
                sbCols.Append(DBInfoConstants.GetQuotedString(impDataDet.ColumnName))
                sbCols.Append(" = ")
                sbCols.Append(impDataDet.ParamName)
            End If
        Next

        sb.Append(sbCols)
        sb.Append(" WHERE ")
        sb.Append(CreateCmdIfExistsWhere(impData))

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Produces one T-SQL batch: when a matching row is found it only prints a message, otherwise
    ''' it runs the parameterized INSERT, so the same parameters serve both the test and the insert.
    ''' </summary>
    <Extension()>
    Friend Function CreateCmdInsertIfNotExist(impData As ImportData) As String
        If impData Is Nothing Then Throw New ArgumentNullException(NameOf(impData))

        Dim sb As New StringBuilder
        sb.Append("IF EXISTS(SELECT * FROM ")
        sb.Append(DBInfoConstants.GetQuotedString(impData.TableName))
        sb.Append(" WHERE ")
        sb.Append(CreateCmdIfExistsWhere(impData))
        sb.Append(")")
        sb.Append(" BEGIN PRINT('YES') END ELSE BEGIN ")
        sb.Append(CreateCmdInsertStmt(impData))
        sb.Append(" END")

        Return sb.ToString
    End Function

    ''' <summary>
    ''' With a primary key, each key name is looked up through Find and compared by plain equality;
    ''' a key with no detail, or one not in the database, is skipped. Returns an empty string when
    ''' no column qualifies.
    ''' </summary>
    Private Function CreateCmdIfExistsWhere(impData As ImportData) As String
        If impData Is Nothing Then Throw New ArgumentNullException(NameOf(impData))

        Dim sb As New StringBuilder
        If impData.HasPrimaryKey Then
            For Each pk As String In impData.PrimaryKey
                Dim impDataDet As ImportDataDetail = impData.Find(pk)
                If impDataDet IsNot Nothing AndAlso impDataDet.IsExistsInDB Then
                    If sb.Length > 0 Then sb.Append(" AND ")
                    sb.Append("(")
                    sb.Append(DBInfoConstants.GetQuotedString(impDataDet.ColumnName))
                    sb.Append(" = ")
                    sb.Append(impDataDet.ParamName)
                    sb.Append(")")
                End If
            Next
        Else
            ' Without a key, every non-binary existing column is compared null-safely, e.g. column
            ' A with placeholder P gives (A = P OR (A IS NULL AND P IS NULL)).
            For Each impDataDet As ImportDataDetail In impData
                If impDataDet.IsExistsInDB AndAlso
                   Not impDataDet.IsBinary Then
                    If sb.Length > 0 Then sb.Append(" AND ")
                    sb.Append("(")
                    sb.Append(DBInfoConstants.GetQuotedString(impDataDet.ColumnName))
                    sb.Append(" = ")
                    sb.Append(impDataDet.ParamName)
                    ' Plain = never matches NULL in SQL, so this second branch lets a NULL column
                    ' match a NULL parameter.
                    sb.Append(" OR (")
                    sb.Append(DBInfoConstants.GetQuotedString(impDataDet.ColumnName))
                    sb.Append(" IS NULL AND ")
                    sb.Append(impDataDet.ParamName)
                    sb.Append(" IS NULL)")
                    sb.Append(")")
                End If
            Next
        End If

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Literal counterpart of CreateCmdInsertStmt with the same columns; each value comes from
    ''' GetSqlCompliantData, which throws InvalidOperationException for an unrecognized type.
    ''' </summary>
    <Extension()>
    Friend Function CreateInsertStmt(impData As ImportData) As String
        If impData Is Nothing Then Throw New ArgumentNullException(NameOf(impData))

        Dim sb As New StringBuilder
        sb.Append("INSERT INTO ")
        sb.Append(DBInfoConstants.GetQuotedString(impData.TableName))
        sb.Append("(")

        Dim sbCols As New StringBuilder
        Dim sbVals As New StringBuilder
        For Each impDataDet As ImportDataDetail In impData
            If impDataDet.IsExistsInDB Then
                If sbCols.Length > 0 Then sbCols.Append(",")
                sbCols.Append(DBInfoConstants.GetQuotedString(impDataDet.ColumnName))
                If sbVals.Length > 0 Then sbVals.Append(",")
                sbVals.Append(GetSqlCompliantData(impDataDet))
            End If
        Next

        sb.Append(sbCols)
        sb.Append(")")
        sb.Append(" VALUES (")
        sb.Append(sbVals)
        sb.Append(")")

        Return sb.ToString
    End Function

    ''' <summary>
    ''' Literal counterpart of CreateCmdUpdateStmt; its WHERE clause comes from CreateIfExistsWhere
    ''' rather than the parameterized builder.
    ''' </summary>
    <Extension()>
    Friend Function CreateUpdateStmt(impData As ImportData) As String
        If impData Is Nothing Then Throw New ArgumentNullException(NameOf(impData))

        Dim sb As New StringBuilder
        sb.Append("UPDATE ")
        sb.Append(DBInfoConstants.GetQuotedString(impData.TableName))
        sb.Append(" SET ")

        Dim sbCols As New StringBuilder
        For Each impDataDet As ImportDataDetail In impData
            If impDataDet.IsExistsInDB AndAlso
               Not impData.IsPkColumn(impDataDet.ColumnName) Then
                If sbCols.Length > 0 Then sbCols.Append(",")
                sbCols.Append(DBInfoConstants.GetQuotedString(impDataDet.ColumnName))
                sbCols.Append(" = ")
                sbCols.Append(GetSqlCompliantData(impDataDet))
            End If
        Next

        sb.Append(sbCols)
        sb.Append(" WHERE ")
        sb.Append(CreateIfExistsWhere(impData))

        Return sb.ToString
    End Function

    <Extension()>
    Friend Function CreateIfExistsWhere(impData As ImportData) As String
        If impData Is Nothing Then Throw New ArgumentNullException(NameOf(impData))

        Dim sb As New StringBuilder
        If impData.HasPrimaryKey Then
            For Each pk As String In impData.PrimaryKey
                Dim impDataDet As ImportDataDetail = impData.Find(pk)
                If impDataDet IsNot Nothing AndAlso impDataDet.IsExistsInDB Then
                    If sb.Length > 0 Then sb.Append(" AND ")
                    sb.Append("(")
                    sb.Append(DBInfoConstants.GetQuotedString(impDataDet.ColumnName))
                    sb.Append(" = ")
                    sb.Append(GetSqlCompliantData(impDataDet))
                    sb.Append(")")
                End If
            Next
        Else
            For Each impDataDet As ImportDataDetail In impData
                If impDataDet.IsExistsInDB AndAlso
                   Not impDataDet.IsBinary Then
                    ' A column whose literal comes out blank is left out of the filter entirely
                    ' rather than compared.
                    Dim val As String = GetSqlCompliantData(impDataDet)
                    If Not String.IsNullOrWhiteSpace(val) Then
                        If sb.Length > 0 Then sb.Append(" AND ")
                        sb.Append("(")
                        sb.Append(DBInfoConstants.GetQuotedString(impDataDet.ColumnName))
                        ' A NULL literal, such as a blank numeric value, becomes IS NULL, since =
                        ' NULL would match no row; the test ignores case under the current
                        ' culture.
                        If val.Equals("NULL", StringComparison.CurrentCultureIgnoreCase) Then
                            sb.Append(" IS NULL")
                        Else
                            sb.Append(" = ")
                            sb.Append(val)
                        End If
                        sb.Append(")")
                    End If
                End If
            Next
        End If

        Return sb.ToString
    End Function

    <Extension()>
    Friend Function GetValidValue(impDataDet As ImportDataDetail) As String
        If impDataDet Is Nothing Then Throw New ArgumentNullException(NameOf(impDataDet))

        Return RevertFormatingLineBreakText(RevertFormatingDelimiters(impDataDet.Value))
    End Function

    <Extension()>
    Friend Function GetSqlCompliantData(impDataDet As ImportDataDetail) As String
        If impDataDet Is Nothing Then Throw New ArgumentNullException(NameOf(impDataDet))

        Return DataToSql(GetValidValue(impDataDet), impDataDet.DataType, impDataDet.ImportData.DbAppType)
    End Function

    Private Function RevertFormatingDelimiters(text As String) As String
        ' Each <\d> token is turned back into a pipe, e.g. a<\d>b gives a|b.
        If text.Contains("<\d>") Then text = text.Replace("<\d>", "|")

        Return text
    End Function

    Private Function RevertFormatingLineBreakText(text As String) As String
        ' VB string literals have no escapes, so these are literal backslash sequences. The
        ' bracketed CRLF token is replaced before the bare \r\n sequence; the reverse order would
        ' turn <\r\n> into < CRLF >.
        If text.Contains("<\r\n>") Then text = text.Replace("<\r\n>", ControlChars.CrLf)
        If text.Contains("<\n>") Then text = text.Replace("<\n>", vbLf)
        If text.Contains("<\r>") Then text = text.Replace("<\r>", ControlChars.Cr)

        If text.Contains("\r\n") Then text = text.Replace("\r\n", ControlChars.CrLf)

        Return text
    End Function

    ''' <summary>
    ''' Doubling apostrophes keeps a value inside a quoted SQL literal, e.g. O'Neil becomes O''Neil;
    ''' blank or whitespace-only input returns an empty string.
    ''' </summary>
    Private Function CheckApostrophe(text As String) As String
        If String.IsNullOrWhiteSpace(text) Then Return ""

        If text.Contains("'") Then Return text.Replace("'", "''")

        Return text
    End Function

    ''' <summary>
    ''' Blank text gives NULL, and null in any case passes through. Text that parses as a finite
    ''' invariant-culture number, such as 1.5 or 2e3, stays unquoted. Anything else, such as 1,5
    ''' (thousands separators are not allowed by NumberStyles.Float), is wrapped in quotes.
    ''' </summary>
    Private Function NumericLiteral(txt As String) As String
        If String.IsNullOrWhiteSpace(txt) Then Return "NULL"
        If txt.Equals("NULL", StringComparison.OrdinalIgnoreCase) Then Return txt

        Dim number As Double
        If Double.TryParse(txt, NumberStyles.Float, CultureInfo.InvariantCulture, number) AndAlso
           Not Double.IsNaN(number) AndAlso Not Double.IsInfinity(number) Then Return txt

        Return "'" & txt & "'"
    End Function

    ''' <summary>
    ''' Blank or NULL text passes through unchanged. An optional 0x prefix is skipped while checking
    ''' digits: 0x1F stays unquoted, 0xZZ becomes '0xZZ', and a bare 0x has no digits to check so it
    ''' is returned as is.
    ''' </summary>
    Private Function BinaryLiteral(txt As String) As String
        If String.IsNullOrWhiteSpace(txt) OrElse txt.Equals("NULL", StringComparison.OrdinalIgnoreCase) Then Return txt

        Dim digits As String = txt
        If digits.StartsWith("0x", StringComparison.OrdinalIgnoreCase) Then digits = digits.Substring(2)
        For Each c As Char In digits
            If Not Uri.IsHexDigit(c) Then Return "'" & txt & "'"
        Next

        Return txt
    End Function

    ''' <summary>
    ''' DataType holds an identifier that Utils.ConvertIdToTypeName turns into the type name matched
    ''' below. Apostrophes are doubled before any quoting is added, and blank text becomes an empty
    ''' string.
    ''' </summary>
    Private Function DataToSql(text As String, indexingStr As String, dbAppType As DBAppType) As String
        indexingStr = Utils.ConvertIdToTypeName(indexingStr, dbAppType)

        Dim txt As String = ""
        If Not String.IsNullOrWhiteSpace(text) Then txt = CheckApostrophe(text)

        Dim result As String
        Select Case indexingStr
            Case "smallint", "int", "integer"
                result = NumericLiteral(txt)

            ' The date and time casts test for NULL with case-sensitive Equals, unlike
            ' NumericLiteral, and blank text yields e.g. CAST('' AS DateTime).
            Case "datetime"
                If txt.Equals("NULL") Then
                    result = txt
                Else
                    result = String.Format("CAST('{0}' AS DateTime)", txt)
                End If

            Case "timestamp"
                If txt.Equals("NULL") Then
                    result = txt
                Else
                    result = String.Format("CAST('{0}' AS timestamp)", txt)
                End If

            Case "bigint"
                result = NumericLiteral(txt)

            Case "decimal",
                 "smallmoney",
                 "numeric",
                 "tinyint",
                 "money",
                 "float",
                 "double",
                 "real"
                result = NumericLiteral(txt)

            Case "date"
                If txt.Equals("NULL") Then
                    result = txt
                Else
                    result = String.Format("CAST('{0}' AS Date)", txt)
                End If

            Case "datetimeoffset"
                If txt.Equals("NULL") Then
                    result = txt
                Else
                    result = String.Format("CAST('{0}' AS DATETIMEOFFSET)", txt)
                End If

            ' These types, like time, the text types, image and xml, are passed to
            ' Utils.ValidateVarchar instead of being cast.
            Case "datetime2",
                 "smalldatetime"
                result = Utils.ValidateVarchar(txt)

            Case "bit"
                result = NumericLiteral(txt)

            Case "time"
                result = Utils.ValidateVarchar(txt)

            Case "char",
                 "varchar",
                 "long varchar",
                 "text",
                 "nchar",
                 "nvarchar",
                 "ntext"
                result = Utils.ValidateVarchar(txt)

            Case "binary",
                 "long binary"
                result = BinaryLiteral(txt)

            Case "varbinary"
                result = BinaryLiteral(txt)

            Case "image"
                result = Utils.ValidateVarchar(txt)

            ' GUID text is quoted unless it is exactly NULL, so blank text gives ''.
            Case "uniqueidentifier", "uniqueidentifierstr"
                If Not txt.Equals("NULL") Then txt = "'" & txt & "'"
                result = txt

            Case "xml"
                result = Utils.ValidateVarchar(txt)

            ' Any type name not listed above, after conversion, stops building the whole statement
            ' with InvalidOperationException.
            Case Else
                'Se pueden dar varios casos:
                'Casos que no hemos identificado o porque no suelen ser utilizables o porque no se usan en grandes sistemas.
                Throw New InvalidOperationException(String.Format("ERROR Type of data ({0}) not recognized ", indexingStr))
        End Select

        Return result
    End Function

End Module
