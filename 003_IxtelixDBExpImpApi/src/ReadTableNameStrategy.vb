''' <summary>
''' Read the name of the tables.
''' </summary>
Friend Class ReadTableNameStrategy
    Implements IStrategy

    Public Function ConvertToMigrationFormat(tableName As String) As String Implements IStrategy.ConvertToMigrationFormat
        ' For example, the table Orders gives "T|Orders|".
        Return String.Format("T|{0}|", tableName)
    End Function

End Class
