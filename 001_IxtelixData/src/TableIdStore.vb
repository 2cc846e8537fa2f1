''' <summary>
''' Hands out new integer IDs per table from a process-wide cache of the highest ID seen. GetNextId
''' adds one to the cached value. On a cache miss, GetMaxId queries the database through a statement
''' built by the BaseDataSet, or reads the DataTable when no statement exists, and then caches the
''' result. GetNextId does not store what it returns, so callers report each used ID through
''' SetLastId; otherwise the same ID comes back again.
''' </summary>
Friend Module TableIdStore

    ''' <summary>
    ''' Keyed by the DataTable's database table name, not by the tableName argument used to build
    ''' the SQL; -1 marks a table whose maximum is not known yet.
    ''' </summary>
    Private ReadOnly lastIds As New Dictionary(Of String, Integer)

    Friend Function GetMaxId(ByVal baseDataSet As BaseDataSet,
                            ByVal tableName As String,
                            ByVal args As Object(),
                            ByVal dataTable As DataTable) As Integer

        If baseDataSet Is Nothing Then Throw New ArgumentNullException("baseDataSet")
        If String.IsNullOrWhiteSpace(tableName) Then Throw New ArgumentNullException("tableName")
        If dataTable Is Nothing Then Throw New ArgumentNullException("dataTable")

        Dim dbTableName As String = dataTable.GetDBTableName
        Dim newID As Integer = GetMaxId(dbTableName)
        If newID > -1 Then Return newID

        Dim sqlStatment As String = baseDataSet.GetSqlStatment(tableName, SqlStringTypes.GetMaxId, args)
        Dim execScalarResult As Object

        If String.IsNullOrWhiteSpace(sqlStatment) Then
            Trace.WriteLine($"Max Id aus DB-Tabelle ""{dbTableName}"" konnte nicht abgerufen werden, weil SQL Statement fehlt!")
            newID = dataTable.GetMaxId
            ' Negative results from the in-memory table are clamped to 0, so the next ID becomes
            ' 1.
            If newID < 0 Then newID = 0
        Else
            execScalarResult = baseDataSet.ExecuteScalar(sqlStatment, 120)
            ' Nothing or DBNull counts as 0, so an empty table starts at ID 1.
            If execScalarResult Is Nothing OrElse IsDBNull(execScalarResult) Then
                newID = 0
            ElseIf TypeOf execScalarResult Is Integer Then
                newID = CInt(execScalarResult)
            Else
                ' Only a boxed Integer is accepted; a Long or Decimal result throws here and is
                ' not converted.
                Throw New InvalidOperationException("Der ausgeführte SQL Befehl gibt keine Zahl zurück!")
            End If
        End If

        SetMaxId(dbTableName, newID)
        Return newID

    End Function

    Private Function GetMaxId(ByVal tableName As String) As Integer

        If String.IsNullOrWhiteSpace(tableName) Then Throw New ArgumentNullException("tableName")

        ' A lookup miss inserts -1, so after this call GetLastId also reports -1 until a real
        ' value is stored.
        If Not lastIds.ContainsKey(tableName) Then lastIds.Add(tableName, -1)
        Return lastIds.Item(tableName)

    End Function

    Private Sub SetMaxId(ByVal tableName As String, ByVal value As Integer)

        If String.IsNullOrWhiteSpace(tableName) Then Throw New ArgumentNullException("tableName")

        If Not lastIds.ContainsKey(tableName) Then lastIds.Add(tableName, value) : Return
        lastIds.Item(tableName) = value

    End Sub

    Friend Function GetNextId(ByVal baseDataSet As BaseDataSet,
                            ByVal tableName As String,
                            ByVal args As Object(),
                            ByVal dataTable As DataTable) As Integer

        If baseDataSet Is Nothing Then Throw New ArgumentNullException("baseDataSet")
        If dataTable Is Nothing Then Throw New ArgumentNullException("dataTable")

        Dim newID As Integer = GetLastId(dataTable)
        ' Example: with nothing cached and a database maximum of 41, 41 is cached and 42 is
        ' returned; after SetLastId(42), the next call returns 43 without querying.
        If newID < 0 Then
            newID = GetMaxId(baseDataSet, tableName, args, dataTable)
            If newID < 0 Then
                newID = 1
            Else
                newID += 1
            End If
        Else
            newID += 1
        End If

        Return newID

    End Function

    Friend Function GetLastId(ByVal dataTable As DataTable) As Integer

        If dataTable Is Nothing Then Throw New ArgumentNullException("dataTable")

        Dim dbTableName As String = dataTable.GetDBTableName
        Return If(lastIds.ContainsKey(dbTableName), lastIds.Item(dbTableName), -1)

    End Function

    Friend Sub SetLastId(ByVal dataTable As DataTable, ByVal lastId As Integer)

        If dataTable Is Nothing Then Throw New ArgumentNullException("dataTable")

        Dim dbTableName As String = dataTable.GetDBTableName
        If lastIds.ContainsKey(dbTableName) Then
            lastIds.Item(dbTableName) = lastId
        Else
            lastIds.Add(dbTableName, lastId)
        End If

    End Sub

    Friend Sub ClearTableIdStore()
        lastIds.Clear()
    End Sub

End Module
