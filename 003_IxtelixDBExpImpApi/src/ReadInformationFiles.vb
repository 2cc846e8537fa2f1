' Answers which tables and columns hold file contents, using the DatabaseInfo of the shared
' SingletonPattern instance. GetListTablesWithFilesOnTable builds on ExistFilesOnTable, which
' requires both binary columns and at least one row.
Imports Ixtelix.Data.Info

Friend Module ReadInformationFiles
    ''' <summary>
    ''' The shared instance is fetched on every access rather than stored.
    ''' </summary>
    Private ReadOnly Property DBConn As SingletonPattern
        Get
            Return SingletonPattern.GetInstance()
        End Get
    End Property

    ''' <summary>
    ''' Check table has collum with file-content
    ''' </summary>
    Public Function TableHasBinaryData(tableName As String) As Boolean
        Return DBConn.DBInfo.TableHasBinaryData(tableName)
    End Function

    Public Function ExistFilesOnTable(tableInfo As TableInfo) As Boolean
        If tableInfo Is Nothing Then
            Throw New ArgumentNullException(NameOf(tableInfo))
        End If
        If Not DBConn.DBInfo.TableHasBinaryData(tableInfo.TableName) Then
            Return False
        End If
        ' A table with no rows has no files to export, even when it has binary columns.
        If ReadInformationSchema.GetCountRowsOfTableInfo(tableInfo) <= 0 Then
            Return False
        End If
        Return True
    End Function

    Public Function GetListTablesWithFilesOnTable(tableInfos As TableInfoCollection) As List(Of String)
        If tableInfos Is Nothing Then Throw New ArgumentNullException(NameOf(tableInfos))
        Dim retList As New List(Of String)()
        For Each tableInfo As TableInfo In tableInfos
            If (ExistFilesOnTable(tableInfo)) Then
                retList.Add(tableInfo.TableName)
            End If
        Next
        ' The names keep the order of the passed collection.
        Return retList
    End Function

    Public Function GetColumListWithFiles(tableName As String) As List(Of String)
        Return New List(Of String)(DBConn.DBInfo.GetColumnsWithBinaryData(tableName).ToColNameArray())
    End Function

End Module
