Imports Ixtelix.Core
Imports Ixtelix.Core.Logging
Imports Ixtelix.Data.Core
Imports Ixtelix.Data.Info
Imports Ixtelix.Tasks

Module DataDumpFileExtensions

#Region "Kopieren von Einträgen"
#Region "Helper-Methoden"
    <Extension()>
    Friend Function ValidateKey(rowReader As RowReader, value As Guid, columnName As String) As Object
        ' An empty Guid is stored as database NULL.
        If value = Guid.Empty Then Return DBNull.Value
        ' For columns other than the one named by PrimaryKey(0), if NewlyGeneratedKeys holds
        ' the value's string form, the mapped Guid is returned in place of the old key.
        If columnName <> rowReader.impTable.PrimaryKey(0) AndAlso rowReader.dataDumpFile.NewlyGeneratedKeys.ContainsKey(value.ToString) Then
            Return Guid.Parse(rowReader.dataDumpFile.NewlyGeneratedKeys(value.ToString))
        End If
        Return value
    End Function

    ''' <summary>
    ''' Proves, if the Column at the given index should be skipped.
    ''' </summary>
    ''' <param name="rowReader"></param>
    ''' <param name="ListOfColumnsToSkip"></param>
    ''' <param name="Column"></param>
    ''' <returns></returns>
    <Extension()>
    Friend Function IsColumnToSkip(rowReader As RowReader, ByRef ListOfColumnsToSkip As List(Of Integer), Column As ImportDataDetail) As Boolean
        If ListOfColumnsToSkip.Contains(Column.Index) Then Return True

        'Following Code block is necessary for upgrade from previous version. There the index of the column-datadetail was not correct in the database.
        If Not rowReader.dt.Columns.Contains(Column.ColumnName) Then
            ' The missing column's index is added to the list, so later rows are skipped by
            ' index without this check.
            ListOfColumnsToSkip.Add(Column.Index)
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Inserts a Value an into the specified column of the row. Copies the value and converts it to the right data type, if necessary.
    ''' </summary>
    ''' <param name="row"></param>
    ''' <param name="columnIndex"></param>
    ''' <param name="value"></param>
    ''' <returns></returns>
    Friend Function InsertValueToRow(ByRef row As DataRow, ByRef columnIndex As Integer, value As Object) As Boolean
        Try
            ' On success columnIndex moves to the next column. On failure it stays unchanged
            ' and False is returned.
            row(columnIndex) = value
            columnIndex += 1
            Return True
        Catch ex As Exception
            Try
                Dim convValue = Convert.ChangeType(value.GetType, row(columnIndex).GetType)
                row(columnIndex) = convValue
                columnIndex += 1
                Return True
            Catch ex1 As Exception
                Return False
            End Try
        End Try
    End Function
#End Region

#End Region

End Module
