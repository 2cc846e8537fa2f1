Imports System.Runtime.CompilerServices
Imports Ixtelix.DataAdapter

''' <summary>
''' Extension helpers over DataTable. The lookup helpers answer permissively when the table is
''' Nothing; the key and id helpers throw ArgumentNullException instead.
''' </summary>
Friend Module DataTableExtensions

    ''' <summary>
    ''' A column named this prefix plus another column's name, such as "GetMaxId" beside "Id",
    ''' is treated as the max-id column for that column.
    ''' </summary>
    Private Const GetMaxPrefix As String = "GetMax"

#Region "Validieren"

    ''' <summary>
    ''' Validiert den Wert gegen die Eigenschaften der Spalte
    ''' </summary>
    ''' <param name="dataTable">DataTable</param>
    ''' <param name="columnName">Der Name der Spalte</param>
    ''' <param name="value">Der zu validierde Wert</param>
    ''' <remarks></remarks>
    <Extension>
    Friend Sub ValidateValue(dataTable As DataTable, columnName As String, value As Object)
        ' With no table there are no limits to check, so any value is accepted.
        If dataTable Is Nothing Then Return
        Dim maxLen As Integer
        Dim dc As DataColumn = dataTable.Columns(columnName)
        ' Only string columns holding a real value are checked. Nothing, DBNull and unknown
        ' column names pass without error.
        If dc IsNot Nothing AndAlso dc.DataType Is GetType(String) AndAlso value IsNot Nothing AndAlso Not DBNull.Value.Equals(value) Then
            ' A negative MaxLength (ADO.NET uses -1) means no length limit.
            If dc.MaxLength < 0 Then
                maxLen = Integer.MaxValue
            Else
                maxLen = dc.MaxLength
            End If
            ' The length of ToString is compared. With MaxLength 10, an 11-character value
            ' throws and a 10-character value passes.
            If value.ToString.Length > maxLen Then
                Throw New ArgumentException(String.Format("Der übergebene Wert ist grösser als für die Spalte ""{0}"" in der Tabelle ""{1}"" erlaubt ist." & vbCrLf & "MaxLength: {2} / ValueLength: {3}", columnName, dc.Table.TableName, maxLen, value.ToString.Length), NameOf(value))
            End If
        End If
    End Sub

    <Extension>
    Friend Function DataColumnAcceptsNull(dataTable As DataTable, columnName As String) As Boolean
        ' A missing table or unknown column counts as nullable, so callers do not reject a
        ' value they cannot check.
        If dataTable Is Nothing Then Return True
        Dim dc As DataColumn = dataTable.Columns(columnName)
        If dc IsNot Nothing Then
            Return dc.AllowDBNull
        Else
            Return True
        End If
    End Function

    <Extension>
    Friend Function GetDefaultValue(dataTable As DataTable, columnName As String) As Object
        ' A missing table or column yields Nothing, while a known column without a default
        ' yields its DefaultValue, which is a different value.
        If dataTable Is Nothing Then Return Nothing
        Dim dc As DataColumn = dataTable.Columns(columnName)
        If dc IsNot Nothing Then
            Return dc.DefaultValue
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Prüft ob die Spalte zum Primary Key gehört
    ''' </summary>
    ''' <param name="dataTable"></param>
    ''' <param name="columnName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Extension>
    Friend Function IsPrimaryKeyColumn(dataTable As DataTable, columnName As String) As Boolean
        If dataTable Is Nothing Then Throw New ArgumentNullException(NameOf(dataTable))
        If String.IsNullOrWhiteSpace(columnName) Then Return False
        If dataTable.PrimaryKey IsNot Nothing AndAlso dataTable.PrimaryKey.Length > 0 Then
            For Each dc As DataColumn In dataTable.PrimaryKey
                ' The match ignores case, so "id" finds key column "ID".
                If String.Equals(dc.ColumnName, columnName, StringComparison.InvariantCultureIgnoreCase) Then Return True
            Next
        End If
        Return False
    End Function

#End Region

#Region "AutoId"

    ''' <summary>
    ''' Ermittelt ob die Datentabelle Auto-Id Felder hat
    ''' </summary>
    ''' <param name="dataTable"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Extension>
    Friend Function HasAutoId(dataTable As DataTable) As Boolean
        If dataTable Is Nothing Then Throw New ArgumentNullException(NameOf(dataTable))
        For Each dc As DataColumn In dataTable.Columns
            If dc.AutoIncrement Then Return True
        Next
        Return False
    End Function

#End Region

#Region "PrimaryKey"

    ''' <summary>
    ''' Entfernt den Wert des Primary Key im DataRow
    ''' </summary>
    ''' <param name="dataTable">DataTable</param>
    ''' <param name="dataRow">Datenzeile</param>
    ''' <remarks></remarks>
    <Extension>
    Friend Sub RemovePrimaryKey(dataTable As DataTable, dataRow As DataRow)
        If dataTable Is Nothing Then Throw New ArgumentNullException(NameOf(dataTable))
        If dataRow Is Nothing Then Throw New ArgumentNullException(NameOf(dataRow))
        For Each dc As DataColumn In dataTable.Columns
            If IsPrimaryKeyColumn(dataTable, dc.ColumnName) Then
                ' Every key column is cleared, including each part of a composite key, because
                ' all columns are walked and tested individually.
                dataRow(dc) = Nothing
            End If
        Next
    End Sub

#End Region

#Region "Check Changes"

    ''' <summary>
    ''' Ermittelt ob die Datentabelle zu speichernde Änderungen enthält
    ''' </summary>
    ''' <param name="dataTable">DataTable</param>
    ''' <returns>True: Die Datentabelle enthält zu speichernde Änderungen, ansonsten False</returns>
    ''' <remarks></remarks>
    <Extension>
    Friend Function HasChanges(dataTable As DataTable) As Boolean
        If dataTable Is Nothing Then Throw New ArgumentNullException(NameOf(dataTable))
        Dim rows() As DataRow = GetChangedRows(dataTable)
        If rows IsNot Nothing AndAlso rows.Length > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Erzeugt ein Array der Datenzeilen die zu speichernde Änderungen enthält
    ''' </summary>
    ''' <param name="dataTable">DataTable</param>
    ''' <returns>Array mit den zu speichernden Datenzeilen</returns>
    ''' <remarks></remarks>
    <Extension>
    Friend Function GetChangedRows(dataTable As DataTable) As DataRow()
        If dataTable Is Nothing Then Throw New ArgumentNullException(NameOf(dataTable))
        ' The empty filter and sort mean "all rows, no order". The state mask keeps modified,
        ' added and deleted rows, so a pending delete alone counts as a change; unchanged rows
        ' do not.
        Return dataTable.Select("", "", DataViewRowState.ModifiedCurrent Or DataViewRowState.Added Or DataViewRowState.Deleted)
    End Function

#End Region

#Region "Prüfen und Ermitteln des Primary Key (Guid/ String)"

    ''' <summary>
    ''' Erzeugt eine neue Guid und setzt den Primary Key
    ''' </summary>
    ''' <param name="dataRow"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Extension>
    Friend Function CreateNewGuid4PrimaryKey(dataRow As DataRow) As Guid
        If dataRow Is Nothing Then Throw New ArgumentNullException(NameOf(dataRow))
        If dataRow.Table Is Nothing Then Throw New ArgumentException("Table property von dataRow is Nothing", NameOf(dataRow))
        ' The row's own table supplies the key definition.
        Return CreateNewGuid4PrimaryKey(dataRow.Table, dataRow)
    End Function

    ''' <summary>
    ''' Erzeugt eine neue Guid und setzt den Primary Key
    ''' </summary>
    ''' <param name="dataTable"></param>
    ''' <param name="dataRow"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Extension>
    Friend Function CreateNewGuid4PrimaryKey(dataTable As DataTable, dataRow As DataRow) As Guid
        If dataTable Is Nothing Then Throw New ArgumentNullException(NameOf(dataTable))
        If dataRow Is Nothing Then Throw New ArgumentNullException(NameOf(dataRow))
        Dim returnValue As Guid
        ' Only a single-column Guid key, or a string key of length 36, receives a value. In
        ' every other case the row is untouched and Guid.Empty is returned.
        If HasGuidPrimaryKey(dataTable) Then
            Dim value As Object = dataRow(dataTable.PrimaryKey(0).ColumnName)
            ' An existing key is kept and returned. A new Guid is written only when the key is
            ' Nothing, DBNull, a blank string or Guid.Empty.
            If value Is Nothing OrElse DBNull.Value.Equals(value) OrElse IsEmptyGuid(value) Then
                returnValue = Guid.NewGuid
                dataRow(dataTable.PrimaryKey(0).ColumnName) = returnValue
            Else
                ' A string key is parsed here; a string that is not a valid Guid makes the
                ' Guid constructor throw FormatException.
                returnValue = ValueToGuidCore(value)
            End If
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' Nothing and blank strings give Guid.Empty. Any other type, DBNull included, falls
    ''' through and returns the default Guid, which is Guid.Empty.
    ''' </summary>
    Private Function ValueToGuidCore(value As Object) As Guid
        If value Is Nothing Then
            Return Guid.Empty
        ElseIf TypeOf value Is Guid Then
            Return CType(value, Guid)
        ElseIf TypeOf value Is String Then
            If String.IsNullOrWhiteSpace(value.ToString) Then
                Return Guid.Empty
            Else
                Return New Guid(value.ToString)
            End If
        End If
    End Function

    ''' <summary>
    ''' Same conversion, returned boxed as Object.
    ''' </summary>
    Friend Function ValueToGuid(value As Object) As Object
        Return ValueToGuidCore(value)
    End Function

    Private Function IsEmptyGuid(value As Object) As Boolean
        Return ValueToGuidCore(value) = Guid.Empty
    End Function

    ''' <summary>
    ''' Ermittelt ob die Datentabelle einen Primary Key vom Typ Guid hat
    ''' </summary>
    ''' <param name="dataTable">Datentabelle</param>
    ''' <returns>True = Die Datentabelle hat einen Primary Key vom Typ Guid, ansonsten False</returns>
    ''' <remarks></remarks>
    <Extension>
    Friend Function HasGuidPrimaryKey(dataTable As DataTable) As Boolean
        If dataTable Is Nothing Then Throw New ArgumentNullException(NameOf(dataTable))
        ' A string key qualifies only with MaxLength exactly 36, the length of the hyphenated
        ' Guid text. ChangeGuidToStringCol produces that shape, so converted keys still count.
        Return dataTable.PrimaryKey.Length = 1 AndAlso (dataTable.PrimaryKey(0).DataType Is GetType(Guid) OrElse (dataTable.PrimaryKey(0).DataType Is GetType(String) AndAlso dataTable.PrimaryKey(0).MaxLength = 36))
    End Function

    <Extension>
    Friend Function GetPrimaryKeyColumnName(dataTable As DataTable) As String
        If dataTable Is Nothing Then Throw New ArgumentNullException(NameOf(dataTable))
        ' For a composite key only the first column's name is returned.
        If dataTable.PrimaryKey IsNot Nothing AndAlso dataTable.PrimaryKey.Length >= 1 Then
            Return dataTable.PrimaryKey(0).ColumnName
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Ermittelt ob die Datentabelle Id- und MaxId-Felder hat
    ''' </summary>
    ''' <param name="dataTable">Datentabelle</param>
    ''' <returns>True= Die Datentabelle enthält Id und MaxId-Felder, ansonsten False</returns>
    ''' <remarks></remarks>
    <Extension>
    Friend Function HasIdAndMaxId(dataTable As DataTable) As Boolean
        If dataTable Is Nothing Then Throw New ArgumentNullException(NameOf(dataTable))
        ' FindMaxIdCol already requires both columns to exist, so the Contains checks below
        ' repeat that condition.
        Dim maxIdInfo As MaxIdColInfo = FindMaxIdCol(dataTable)
        If maxIdInfo Is Nothing Then
            Return False
        Else
            If dataTable.Columns.Contains(maxIdInfo.MaxColName) AndAlso
                dataTable.Columns.Contains(maxIdInfo.ColName) Then
                Return True
            Else
                Return False
            End If
        End If
    End Function

    ''' <summary>
    ''' Ermittelt den höchsten Wert der Id-Spalte über die MaxId-Spalte.
    ''' </summary>
    ''' <param name="dataTable">DataTable</param>
    ''' <returns>Der höchste Wert; 0 wenn die Tabelle keine Zeilen hat; -1 wenn keine MaxId-Spalte gefunden wurde</returns>
    ''' <remarks></remarks>
    <Extension>
    Friend Function GetMaxId(dataTable As DataTable) As Integer
        If dataTable Is Nothing Then Throw New ArgumentNullException(NameOf(dataTable))
        Dim maxIdInfo As MaxIdColInfo = FindMaxIdCol(dataTable)
        If maxIdInfo Is Nothing Then Return -1
        Dim returnValue As Integer = -1
        Dim changeMaxColExpr As Boolean = False
        If HasIdAndMaxId(dataTable) Then
            ' A non-empty Expression makes the column computed and read-only. The expression
            ' is therefore added only when absent and removed afterwards only if it was added
            ' here; an expression set elsewhere stays.
            If String.IsNullOrWhiteSpace(dataTable.Columns(maxIdInfo.MaxColName).Expression) Then
                'damit die Expression berechnet wird, muss das Feld noch eine Expression haben
                dataTable.Columns(maxIdInfo.MaxColName).Expression = "Max(" & maxIdInfo.ColName & ")" 'Deshalb muss nach dem lesen des Wertes die Expression wieder rausgenommen werden!
                changeMaxColExpr = True
            End If
            Try
            If dataTable.Rows.Count > 0 Then
                ' The aggregate is the same in every row, so the first readable row is enough.
                ' Deleted rows are skipped because their current values cannot be read.
                For Each dr As DataRow In dataTable.Rows
                    If dr.RowState <> DataRowState.Deleted Then
                        ' If every Id is DBNull the aggregate is DBNull, and CInt throws.
                        returnValue = CInt(dr(maxIdInfo.MaxColName))
                        Exit For
                    End If
                Next
            Else
                ' Result rules: -1 when there is no max-id pair or only deleted rows remain, 0
                ' for an empty table, otherwise the maximum. For example, ids 3, 7 and 5 give
                ' 7.
                If returnValue < 0 Then
                    returnValue = 0
                End If
            End If

            Finally
            If changeMaxColExpr Then
                dataTable.Columns(maxIdInfo.MaxColName).Expression = Nothing
            End If
            End Try
        End If
        Return returnValue
    End Function

    ''' <summary>
    ''' Geht die größte ID durch und gibt eine neue noch nicht vorhandene eindeutige ID zurück
    ''' </summary>
    ''' <param name="dataTable"></param>
    ''' <param name="newId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Extension>
    Friend Function ValidateNextId(dataTable As DataTable, newId As Integer) As Integer
        If dataTable Is Nothing Then Throw New ArgumentNullException(NameOf(dataTable))
        ' An empty table has no ids, so any proposed id is free.
        If dataTable.Rows.Count > 0 Then
            Dim maxIdInfo As MaxIdColInfo = FindMaxIdCol(dataTable)
            ' Without a max-id pair nothing can be checked, and the id is returned unchanged.
            If maxIdInfo Is Nothing Then Return newId
            Dim idStr As String = newId.ToString
            Dim selExpr As String = maxIdInfo.ColName & " = " & idStr
            Dim rows() = dataTable.Select(selExpr)
            ' Probes upward one id at a time with one Select per step. For example, newId 5
            ' with existing ids 5, 6 and 8 returns 7.
            While rows.Length > 0
                ' VB checks integer overflow, so probing past Integer.MaxValue throws
                ' OverflowException.
                newId += 1
                idStr = newId.ToString
                selExpr = maxIdInfo.ColName & " = " & idStr
                rows = dataTable.Select(selExpr)
            End While
            Return newId
        Else
            Return newId
        End If
    End Function

    <Extension>
    Friend Function FindMaxIdCol(dataTable As DataTable) As MaxIdColInfo
        If dataTable Is Nothing Then Throw New ArgumentNullException(NameOf(dataTable))
        If dataTable.Columns.Count = 0 Then Return Nothing
        For Each dc As DataColumn In dataTable.Columns
            ' The first matching column in column order wins. The prefix test ignores case, so
            ' "getmaxId" also pairs with "Id". A column named only "GetMax" leaves an empty
            ' name, which Contains rejects.
            If dc.ColumnName.StartsWith(GetMaxPrefix, StringComparison.InvariantCultureIgnoreCase) Then 'Möglicherweise eine MaxId Spalte
                Dim idColName As String = dc.ColumnName.Substring(GetMaxPrefix.Length)
                If dataTable.Columns.Contains(idColName) Then
                    Return New MaxIdColInfo(dc.ColumnName, idColName)
                End If
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Removes a Expression of MaxId Column in the DataTable
    ''' </summary>
    ''' <param name="dataTable"></param>
    ''' <remarks></remarks>
    <Extension>
    Friend Sub RemoveMaxIdExpression(dataTable As DataTable)
        If dataTable Is Nothing Then Throw New ArgumentNullException(NameOf(dataTable))
        Dim maxIdColInfo = FindMaxIdCol(dataTable)
        ' Removes the expression whoever set it, which makes the max-id column writable again.
        If maxIdColInfo IsNot Nothing AndAlso dataTable.Columns.Contains(maxIdColInfo.MaxColName) AndAlso
            Not String.IsNullOrWhiteSpace(dataTable.Columns(maxIdColInfo.MaxColName).Expression) Then

            dataTable.Columns(maxIdColInfo.MaxColName).Expression = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Calling it again is harmless, since an existing expression is left as it is.
    ''' </summary>
    <Extension>
    Friend Sub AddMaxIdExpression(dataTable As DataTable)
        If dataTable Is Nothing Then Throw New ArgumentNullException(NameOf(dataTable))
        Dim maxIdColInfo = FindMaxIdCol(dataTable)
        If maxIdColInfo IsNot Nothing AndAlso dataTable.Columns.Contains(maxIdColInfo.MaxColName) AndAlso
            String.IsNullOrWhiteSpace(dataTable.Columns(maxIdColInfo.MaxColName).Expression) Then

            dataTable.Columns(maxIdColInfo.MaxColName).Expression = "Max(" & maxIdColInfo.ColName & ")"
        End If
    End Sub

    <Extension>
    Friend Function GetDBTableName(dataTable As DataTable) As String
        If dataTable Is Nothing Then Throw New ArgumentNullException(NameOf(dataTable))
        ' The "Source" extended property must be present; the first source item is taken as
        ' the database table name.
        If Not dataTable.ExtendedProperties.Contains("Source") Then Throw New InvalidOperationException("Die Erweiterte Eigenschaft ""Source"" konnte nicht gefunden werden.")
        Return PropertyCollectionExtensions.GetSourceItems(dataTable)(0)
    End Function

#End Region

#Region "Change Types"

    ''' <summary>
    ''' Replace Guid-Types with String-Types in input dataTable
    ''' </summary>
    ''' <param name="dataTable"></param>
    ''' <remarks></remarks>
    <Extension>
    Friend Sub ChangeGuidToStringCol(dataTable As DataTable)
        If dataTable Is Nothing Then Throw New ArgumentNullException(NameOf(dataTable))
        ' ADO.NET refuses to change DataType once a column holds data, so call this before the
        ' table is filled.
        For Each dc As DataColumn In dataTable.Columns
            If dc.DataType Is GetType(Guid) Then
                dc.DataType = GetType(String)
                ' 36 is the length HasGuidPrimaryKey expects, so a converted key column keeps
                ' being treated as a Guid key.
                dc.MaxLength = 36
            End If
        Next
    End Sub

#End Region

End Module

''' <summary>
''' The pair found by FindMaxIdCol: MaxColName is the aggregate column and ColName the id column
''' it aggregates.
''' </summary>
Friend Class MaxIdColInfo

    Public Sub New(maxColName As String, colName As String)
        Me.MaxColName = maxColName
        Me.ColName = colName
    End Sub

    Public Property MaxColName As String
    Public Property ColName As String

End Class
