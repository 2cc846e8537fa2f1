Imports System.Globalization

''' <summary>
''' Merkt sich alle verwendeten DTO mit den Parametern und deren DataTableName
''' DTO werden gleichen Typs anhand ihrer Abfrageparameter (args) als dieselbe Instanz erkannt.
''' </summary>
''' <remarks></remarks>
Friend Module TableNameStore
    ''' <summary>
    ''' Enthält die aus Tabellenname und Abfrageparametern gebildeten Schlüssel mit dem zugehörigen Tabellennamen.
    ''' </summary>
    ''' <remarks>Key: Tabellenname + Parameter(argsAsString); Value: Neuer Tabellenname</remarks>
    Private ReadOnly _usedTableNames As New Dictionary(Of String, String)
    ''' <summary>
    ''' Bewahrt alle eindeutigen Tabellenamen auf.
    ''' </summary>
    ''' <remarks>Enthält die Tabellennamen als Value (eindeutige Liste) wie "tabellenname01"; "tabellenname02" ...</remarks>
    Private ReadOnly _tableNames As New List(Of String)
    ''' <summary>
    ''' Enthält als Schlüssel die jeweilige Instanz-id einer Tabelle, es wird als Wert der jetzige Tabellenname gespeichert.
    ''' </summary>
    ''' <remarks>Key: Instance-id; Value: Aktueller Tabellenname</remarks>
    Private ReadOnly usedDtNamesPerInstancId As New Dictionary(Of Guid, String)()

    Private Sub AddToUdtn(instanceId As Guid, dataTableName As String)
        ' Guid.Empty is rejected, and it is reported as ArgumentNullException.
        If instanceId = Guid.Empty Then Throw New ArgumentNullException(NameOf(instanceId))
        If String.IsNullOrWhiteSpace(dataTableName) Then Throw New ArgumentNullException(NameOf(dataTableName))
        ' Each instance holds exactly one current name; a later call replaces the earlier one.
        If usedDtNamesPerInstancId.ContainsKey(instanceId) Then
            'setze den Tabellennamen zur instanceId
            usedDtNamesPerInstancId(instanceId) = dataTableName
        Else
            usedDtNamesPerInstancId.Add(instanceId, dataTableName)
        End If
    End Sub

    Friend Sub RemoveFromUdtn(instanceId As Guid)
        If instanceId = Guid.Empty Then Throw New ArgumentNullException(NameOf(instanceId))
        If usedDtNamesPerInstancId.ContainsKey(instanceId) Then usedDtNamesPerInstancId.Remove(instanceId)
    End Sub

    Friend Function IsDataTableInUse(instanceId As Guid, dataTableName As String) As Boolean
        If instanceId = Guid.Empty Then Throw New ArgumentNullException(NameOf(instanceId))
        If String.IsNullOrWhiteSpace(dataTableName) Then Throw New ArgumentNullException(NameOf(dataTableName))
        ' The caller's own entry is excluded and the name comparison ignores case. The result
        ' is True only when another instance uses the name.
        Return (From itm In usedDtNamesPerInstancId Where (itm.Key <> instanceId) AndAlso String.Equals(itm.Value, dataTableName, StringComparison.InvariantCultureIgnoreCase)).Count() <> 0
    End Function

    ''' <summary>
    ''' Clears all three stores, so numbering restarts at 01 afterwards.
    ''' </summary>
    Friend Sub ClearTableNameStore()
        _usedTableNames.Clear()
        _tableNames.Clear()
        usedDtNamesPerInstancId.Clear()
    End Sub

    ''' <summary>
    ''' Erstellt den Tabellennamen für eine Metadaten-Tabelle
    ''' </summary>
    ''' <param name="tableName">Der Name der Tabelle oder Abfrage</param>
    ''' <param name="args">Parameter, die auf die Tabelle angewendet werden sollen</param>
    ''' <param name="filteringOnServer">Parameters disjunct table</param>
    ''' <returns>Ein neu generierter Name für die temporäre Tabelle</returns>
    ''' <remarks></remarks>
    Friend Function CreateTableName(instanceId As Guid, tableName As String, args() As Object, filteringOnServer As Boolean) As String
        If String.IsNullOrWhiteSpace(tableName) Then Throw New ArgumentNullException(NameOf(tableName))
        ' The same key always maps to the same name, so equal requests share one working
        ' table.
        Dim keyString = CreateKey(tableName, args, filteringOnServer, instanceId)
        Dim dataTableName As String = GetTableName(tableName, keyString)
        ' The name is reserved in the key map before AddToUdtn runs. A Guid.Empty instance id
        ' throws here with the reservation already made.
        AddToUdtn(instanceId, dataTableName)
        Return dataTableName
    End Function

    ''' <summary>
    ''' Findet den Tabellennamen anhand der Parameter
    ''' </summary>
    ''' <param name="tableName"></param>
    ''' <param name="args"></param>
    ''' <param name="filteringOnServer"></param>
    ''' <param name="instanceId"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function FindDataTableName(tableName As String, args() As Object, filteringOnServer As Boolean, instanceId As Guid) As String
        If String.IsNullOrWhiteSpace(tableName) Then Throw New ArgumentNullException(NameOf(tableName))
        Dim keyString = CreateKey(tableName, args, filteringOnServer, instanceId)
        ' Unlike CreateTableName this never reserves a name; an unknown key throws
        ' InvalidOperationException.
        Return FindDataTableName(tableName, keyString)
    End Function

    ''' <summary>
    ''' Removes a specific table name from the store. This does not delete the associated database table.
    ''' </summary>
    ''' <param name="tableName">The name of the table to remove.</param>
    ''' <remarks></remarks>
    Friend Sub RemoveDataTableName(tableName As String)
        ' Only names issued by CreateNewTableName are removed. Entries in
        ' usedDtNamesPerInstancId stay, and the freed number can be issued again.
        If ExistTable(tableName) Then
            _tableNames.Remove(tableName)
            If _usedTableNames.ContainsValue(tableName) Then
                ' The keys are copied into a list first, because a Dictionary cannot be
                ' changed while it is being enumerated.
                Dim itms As List(Of String) = (From itm In _usedTableNames Where String.Equals(itm.Value, tableName, StringComparison.InvariantCultureIgnoreCase) Select itm.Key).ToList()
                If itms.Count > 0 Then
                    For Each key In itms
                        _usedTableNames.Remove(key)
                    Next
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Generates a table name for the supplied key string and table name. If the key (argsAsString) string exists, that table name will be returned. Otherwise, a new table name will be returned.
    ''' </summary>
    ''' <param name="tableName">The name of the table to generate a name for.</param>
    ''' <param name="keyString">The key string used to determine if an existing temp table name should be used. If no key string is supplied, just the table name will be returned.</param>
    ''' <returns>A temp table name.</returns>
    ''' <remarks></remarks>
    Private Function GetTableName(tableName As String, keyString As String) As String
        If String.IsNullOrWhiteSpace(tableName) Then Throw New ArgumentNullException(NameOf(tableName))
        If String.IsNullOrWhiteSpace(keyString) Then
            Return tableName
        ElseIf _usedTableNames.ContainsKey(keyString) Then
            Return _usedTableNames(keyString)
        Else
            ' The first use of a key reserves a new numbered name.
            _usedTableNames.Add(keyString, CreateNewTableName(tableName))
            Return _usedTableNames(keyString)
        End If
    End Function

    ''' <summary>
    ''' Generates a table name for the supplied key string and table name. If the key string exists, that table name will be returned. Otherwise, an exception will be raised.
    ''' </summary>
    ''' <param name="tableName">The name of the table to generate a name for.</param>
    ''' <param name="keyString">The key string used to determine if an existing temp table name should be used.</param>
    ''' <returns>A temp table name.</returns>
    ''' <remarks></remarks>
    Private Function FindDataTableName(tableName As String, keyString As String) As String
        If String.IsNullOrWhiteSpace(tableName) Then Throw New ArgumentNullException(NameOf(tableName))
        If String.IsNullOrWhiteSpace(keyString) Then
            Return tableName
        Else
            Try
                If _usedTableNames.ContainsKey(keyString) Then
                    Return _usedTableNames(keyString)
                Else
                    Throw New InvalidOperationException("Tabellenname konnte nicht gefunden werden!")
                End If
            Catch ex As Exception
                ' Rethrows the exception unchanged, with its stack trace.
                Throw
            End Try
        End If
    End Function

    ''' <summary>
    ''' Generates a key string that can be used to determine if an existing temporary table can be used for the supplied
    ''' table name and parameters.
    ''' </summary>
    ''' <param name="tableName">The name of the table to generate a key string for.</param>
    ''' <param name="args">The parameters to be used to generate the key string.</param>
    ''' <param name="filteringOnServer">Parameters disjunct table</param>
    ''' <param name="instanceId"></param>
    ''' <returns>A key string that identifies the name of the temporary table.</returns>
    ''' <remarks></remarks>
    Private Function CreateKey(tableName As String, args() As Object, filteringOnServer As Boolean, instanceId As Guid) As String
        If String.IsNullOrWhiteSpace(tableName) Then Throw New ArgumentNullException(NameOf(tableName))

        Dim argsStr As String = ""

        If args IsNot Nothing Then
            For Each obj As Object In args
                ' Each value is prefixed with its length, so args (1, 23) and (12, 3) give
                ' different keys. A Nothing element throws NullReferenceException.
                Dim objStr As String = obj.ToString
                argsStr &= objStr.Length.ToString(CultureInfo.InvariantCulture) & ":" & objStr
            Next
        End If

        ' Adding the instance id gives each instance its own name even when table and args
        ' match.
        If filteringOnServer Then
            'Serverseitig gefilterte Daten werden mit der instanceId dedizert behandelt
            Return (tableName & argsStr & instanceId.ToString).ToUpperInvariant()
        Else
            ' Upper-casing makes keys ignore case, so "Orders" and "ORDERS" share a name.
            Return (tableName & argsStr).ToUpperInvariant()
        End If

    End Function

    ''' <summary>
    ''' Creates a unique temp table name based on the supplied table name.
    ''' </summary>
    ''' <param name="tableName">The name of the table to generate a name for.</param>
    ''' <returns>A temp table name.</returns>
    ''' <remarks></remarks>
    Private Function CreateNewTableName(tableName As String) As String
        Dim version As Integer = 1
        ' The lowest unused number is taken: "Orders" gives "Orders01", then "Orders02". The
        ' format "00" pads only to two digits, so number 100 gives "Orders100".
        Dim tableNameAndVersion As String = tableName & version.ToString("00", CultureInfo.InvariantCulture)
        While ExistTable(tableNameAndVersion)
            version += 1
            tableNameAndVersion = tableName & version.ToString("00", CultureInfo.InvariantCulture)
        End While
        _tableNames.Add(tableNameAndVersion)
        Return tableNameAndVersion
    End Function

    ''' <summary>
    ''' Determines if the supplied temp table name has already been used.
    ''' </summary>
    ''' <param name="tableName">The temp table name.</param>
    ''' <returns>True if the table name has already been used, otherwise False.</returns>
    ''' <remarks></remarks>
    Private Function ExistTable(tableName As String) As Boolean
        ' The comparison ignores case, so "ORDERS01" counts as already used when "Orders01" is
        ' stored.
        If _tableNames.Count = 0 Then
            Return False
        ElseIf String.IsNullOrWhiteSpace(_tableNames.Find(Function(itm) String.Equals(itm, tableName, StringComparison.InvariantCultureIgnoreCase))) Then
            Return False
        Else
            Return True
        End If
    End Function

End Module
