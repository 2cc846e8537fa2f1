' Builds the column-name line of the migration format for one table: "F|" followed by each column
' name and a pipe. For example, columns Id and Name give "F|Id|Name|". The names come, in schema
' order, from the DatabaseInfo held by the shared SingletonPattern instance.
Imports System.Collections.ObjectModel
Imports Ixtelix.Data.Info

''' <summary>
''' Read the name of the tables and the column name.
''' </summary>
Friend Class ReadColumnNameOfTableStrategy
    Implements IStrategy

    Public Function ConvertToMigrationFormat(tableName As String) As String Implements IStrategy.ConvertToMigrationFormat
        Dim result As String = "F" & "|"

        Dim ListColName() As String = GetColumnNameOfTable(tableName)
        For i As Integer = 0 To ListColName.Count - 1
            result &= ListColName(i) & "|"
        Next
        Return result
    End Function

    Public Function GetColumnNameOfTable(tableName As String) As String()
        Dim dbInfo As DatabaseInfo = SingletonPattern.GetInstance().DBInfo
        Dim columns As ReadOnlyCollection(Of ShemaColumn) = dbInfo.GetColumns(tableName)
        Return columns.ToColNameArray
    End Function

End Class
