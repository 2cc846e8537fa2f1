''' <summary>
''' Contract with one method that turns a table name into a migration-format string.
''' </summary>
Friend Interface IStrategy
    Function ConvertToMigrationFormat(tableName As String) As String
End Interface
