' Builds SELECT statements for a table and runs them through the shared SingletonPattern
' connection, returning open data readers. The table clause always comes from Utils.GetClausule.
Imports System.Data.Common
Imports Ixtelix.Data.Info

Friend Module ReadDataOfTable

    Public Function GetDataOfTableToDbDataReader(ByVal table As TableInfo) As DbDataReader
        Dim strSql As String = String.Format("SELECT * FROM {0}", Utils.GetClausule(table))

        Return SingletonPattern.GetInstance().GetSqlDataReaderbyQuery(strSql)
    End Function

    Friend Function GetFileOfFileStorageToDbDataReader(primaryKey As String, columListWithFiles As List(Of String), table As TableInfo) As DbDataReader
        ' The key column is wrapped in brackets, but the file columns are joined with commas
        ' exactly as given.
        Dim strSql As String = String.Format("SELECT [{0}], {1} FROM {2}", primaryKey, Utils.ConvertListToString(columListWithFiles, ","), Utils.GetClausule(table))
        Return SingletonPattern.GetInstance().GetSqlDataReaderbyQuery(strSql)
    End Function
    Friend Function GetFileOfFileStorageToDbDataReaderNotPK(columListWithFiles As List(Of String), table As TableInfo) As DbDataReader
        ' Without a primary key, the first file column orders the rows, and RANK() over it
        ' supplies an NRO column in place of a key. Rows with equal values share a rank.
        Dim primaryKey As String = columListWithFiles(0)

        Dim strSql As String = String.Format("SELECT  RANK() OVER (ORDER BY {0} ASC) as NRO, {1} FROM {2}", primaryKey, Utils.ConvertListToString(columListWithFiles, ","), Utils.GetClausule(table))

        Return SingletonPattern.GetInstance().GetSqlDataReaderbyQuery(strSql)
    End Function

End Module
