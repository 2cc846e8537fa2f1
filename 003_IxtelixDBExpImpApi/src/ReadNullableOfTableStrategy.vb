' Produces a table's nullability line for the migration format: "E|" followed by "NULL|" or "NOT
' NULL|" for each column, in the order GetColumns returns them. For a nullable column followed by
' a required one, the result is "E|NULL|NOT NULL|", ending with a separator.
Imports System.Collections.ObjectModel
Imports Ixtelix.Data.Info

Friend Class ReadNullableOfTableStrategy
    Implements IStrategy

    Public Function ConvertToMigrationFormat(tableName As String) As String Implements IStrategy.ConvertToMigrationFormat
        Dim ret As String = "E|"
        Dim columns As ReadOnlyCollection(Of ShemaColumn) = SingletonPattern.GetInstance().DBInfo.GetColumns(tableName)
        Dim counter As Integer = 0
        For Each column As ShemaColumn In columns
            counter += 1
            ' Writes a progress line to the console for each column.
            Console.WriteLine("convertIsNullableOfTableToMigrationFormat: {0} of {1}", counter, columns.Count)
            If column.IsNullable Then
                ret &= "NULL|"
            Else
                ret &= "NOT NULL|"
            End If
        Next
        Return ret
    End Function

End Class
