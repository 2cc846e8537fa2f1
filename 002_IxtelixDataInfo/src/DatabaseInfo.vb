Option Strict Off
Imports System.Collections.ObjectModel
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Data
Imports System.Data.Common
Imports Ixtelix.Data.Core
''' <summary>
''' Represents a database
''' </summary>
Public NotInheritable Class DatabaseInfo
    Inherits DBInfoBase

#Region "Variables"
    ''' <summary>
    ''' Each cache below is filled from the database on first access and kept. Nothing means not
    ''' loaded yet; an empty collection is a loaded result and is never fetched again.
    ''' </summary>
    Private _dataTypes As DataTable
    Private _ShemaTables As ReadOnlyCollection(Of ShemaTable)
    Private _ShemaViews As ReadOnlyCollection(Of ShemaView)
    Private _Tables As ReadOnlyCollection(Of String)
    Private _Views As ReadOnlyCollection(Of String)
    ''' <summary>
    ''' Friend, so other code in this assembly can read or replace this cache directly.
    ''' </summary>
    Friend _ForeignKeys As ReadOnlyCollection(Of ForeignKey)
    Private _PrimaryKeys As ReadOnlyCollection(Of PrimaryKey)
    Private _UniqueKeys As ReadOnlyCollection(Of UniqueKey)
    Private _Constraints As ReadOnlyCollection(Of Constraint)
    Private _AllColumns As ReadOnlyCollection(Of ShemaColumn)
    Private _ExtendedProperties As ReadOnlyCollection(Of ExtendedProperty)
#End Region

    Public Sub New(provider As Data.Core.ProviderName,
                   connectionString As String,
                   Optional forceInitLists As Boolean = False,
                   Optional keepOpenConnection As Boolean = False)
        ' VB requires MyBase.New first, so the argument checks below run only after the base
        ' constructor has received the arguments.
        MyBase.New(provider, connectionString, forceInitLists, keepOpenConnection)
        If provider = Core.ProviderName.None Then Throw New ArgumentException("Es muss ein Provider angegeben werden.", NameOf(provider))
        ' A blank or whitespace-only connection string is reported as ArgumentNullException,
        ' not ArgumentException.
        If String.IsNullOrWhiteSpace(connectionString) Then Throw New ArgumentNullException(NameOf(connectionString))
    End Sub

    Public ReadOnly Property ShemaTables As ReadOnlyCollection(Of ShemaTable)
        Get
            If _ShemaTables Is Nothing Then _ShemaTables = GetShemaTables()
            Return _ShemaTables
        End Get
    End Property
    ''' <summary>
    ''' Return a list of all tables from database (no internal tables as MSys...)
    ''' ADS: No Mapping between table name an physical file name (case sensitive names)
    ''' MSS: Contains qualified names Catalog.schema.table or table if default schema (usaly 'dbo')
    ''' </summary>
    Public ReadOnly Property Tables As ReadOnlyCollection(Of String)
        Get
            If _Tables Is Nothing Then _Tables = GetTables()
            Return _Tables
        End Get
    End Property

    Public ReadOnly Property ShemaViews As ReadOnlyCollection(Of ShemaView)
        Get
            If _ShemaViews Is Nothing Then _ShemaViews = GetShemaViews()
            Return _ShemaViews
        End Get
    End Property
    ''' <summary>
    ''' Gibt eine Liste aller View's in der DB zurück
    ''' (Ausgenommen sind alle internen Views als MSys...)
    ''' </summary>
    Public ReadOnly Property Views As ReadOnlyCollection(Of String)
        Get
            If _Views Is Nothing Then _Views = GetViews()
            Return _Views
        End Get
    End Property

    Public ReadOnly Property ForeignKeys As ReadOnlyCollection(Of ForeignKey)
        Get
            If _ForeignKeys Is Nothing Then _ForeignKeys = GetForeignKeys()
            Return _ForeignKeys
        End Get
    End Property

    Public ReadOnly Property PrimaryKeys As ReadOnlyCollection(Of PrimaryKey)
        Get
            If _PrimaryKeys Is Nothing Then _PrimaryKeys = GetPrimaryKeys()
            Return _PrimaryKeys
        End Get
    End Property

    Public ReadOnly Property UniqueKeys As ReadOnlyCollection(Of UniqueKey)
        Get
            If _UniqueKeys Is Nothing Then _UniqueKeys = GetUniqueKeys()
            Return _UniqueKeys
        End Get
    End Property

    Public ReadOnly Property Constraints As ReadOnlyCollection(Of Constraint)
        Get
            If _Constraints Is Nothing Then _Constraints = GetConstraints()
            Return _Constraints
        End Get
    End Property

    Public ReadOnly Property AllColumns As ReadOnlyCollection(Of ShemaColumn)
        Get
            If _AllColumns Is Nothing Then _AllColumns = GetAllColumns()
            Return _AllColumns
        End Get
    End Property

    Public ReadOnly Property ExtendedProperties As ReadOnlyCollection(Of ExtendedProperty)
        Get
            If _ExtendedProperties Is Nothing Then _ExtendedProperties = GetExtendedProperties()
            Return _ExtendedProperties
        End Get
    End Property

    Protected Overrides Sub Init(Optional keepOpenConnection As Boolean = False)
        ' The base always receives True. The caller's keepOpenConnection is applied only at
        ' the end, after the data types have been read through the shared Connection.
        MyBase.Init(True)
        _dataTypes = GetDataTypes()
        ' ShemaTables and ShemaViews are loaded before Tables and Views, so GetTables and
        ' GetViews reuse the cached lists instead of querying again. Each list opens its own
        ' connection from ConnectionString, not the shared one.
        If forceInit Then
            _ShemaTables = GetShemaTables()
            _Tables = GetTables()

            _ShemaViews = GetShemaViews()
            _Views = GetViews()
            _AllColumns = GetAllColumns()
            _ForeignKeys = GetForeignKeys()
            _Constraints = GetConstraints()
            _PrimaryKeys = GetPrimaryKeys()
            _UniqueKeys = GetUniqueKeys()
            _ExtendedProperties = GetExtendedProperties()
        End If

        ' The connection is closed before KeepOpenConnection is updated from the argument.
        If Not keepOpenConnection Then CloseConnection()
        Me.KeepOpenConnection = keepOpenConnection
    End Sub
    ''' <summary>
    ''' Prüfen ob die Tabelle existiert
    ''' </summary>
    ''' <param name="tableName">Der interne Tabellenname</param>
    ''' <remarks>Groß-Kleinschreibung wird nicht beachtet!</remarks>
    Public Function ExistsTable(tableName As String) As Boolean
        ' A blank name returns False without loading Tables. Otherwise the first call loads
        ' the table list, and names are compared case-insensitively with the current culture.
        If String.IsNullOrWhiteSpace(tableName) Then
            Return False
        ElseIf Tables.Count = 0 Then
            Return False
        ElseIf (From itm In Tables Where String.Equals(itm, tableName, StringComparison.CurrentCultureIgnoreCase)).Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Prüfen ob eine Tabelle Spalten mit binary data hat. 
    ''' Byte Arrays (Sql variant).
    ''' varbinary, (binary, timestamp - FixedLen), (image - skip intern)
    ''' </summary>
    ''' <param name="tableName">Interner Tabllenname</param>
    ''' <remarks>Birnary wird nicht in lists geladen!</remarks>
    Public Function TableHasBinaryData(tableName As String) As Boolean
        ' The blank check keeps GetColumnsWithBinaryData from throwing. ExistsTable runs
        ' before any column filtering.
        If String.IsNullOrWhiteSpace(tableName) Then
            Return False
        ElseIf Tables.Count = 0 Then
            Return False
        ElseIf Not ExistsTable(tableName) Then
            Return False
        ElseIf GetColumnsWithBinaryData(tableName).Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

#Region "Shema List"
    ''' <summary>
    ''' Return a list of all tables from database (no internal tables as MSys...)
    ''' </summary>
    Private Function GetShemaTables() As ReadOnlyCollection(Of ShemaTable)
        Dim lst As New List(Of ShemaTable)
        Using conn As DbConnection = Provider.CreateDbConnection(ConnectionString)
            conn.Open()
            Dim tbl As DataTable = conn.GetSchemaCollection("Tables") 'Get Shema
            For Each row As DataRow In tbl.Rows
                'System Tables must be filtered because they can not be identified with the table def names.
                If CStr(row.Item(1)).ToUpperInvariant <> "SYS" AndAlso CStr(row.Item(3)).ToUpperInvariant <> "SYSTEM TABLE" Then
                    ' Fields are read by position: catalog, schema, name, type. Catalog is
                    ' read with ToString, which accepts DBNull, while CStr on a DBNull schema
                    ' or name throws.
                    Dim stbl As New ShemaTable(DBAppType) With {
                        .Catalog = row.Item(0).ToString,
                        .Schema = CStr(row.Item(1)),
                        .Name = CStr(row.Item(2))
                    }
                    ' Contains relies on ShemaTable's equality, so duplicates are dropped only
                    ' as far as that equality recognises them.
                    If Not lst.Contains(stbl) Then lst.Add(stbl)
                End If
            Next
        End Using
        Return New ReadOnlyCollection(Of ShemaTable)(lst)
    End Function
    ''' <summary>
    ''' Gibt eine Liste aller Tabellen in der DB zurück
    ''' (Ausgenommen sind alle internen Tabellen als MSys...)
    ''' </summary>
    Private Function GetTables() As ReadOnlyCollection(Of String)
        Dim tableNames As New List(Of String)
        ' An empty schema list yields an empty list, and the Tables property caches it.
        If ShemaTables.Count = 0 Then Return New ReadOnlyCollection(Of String)(tableNames)
        tableNames.AddRange(ShemaTables.ToTableNameArray)
        Return New ReadOnlyCollection(Of String)(tableNames)
    End Function
    ''' <summary>
    ''' Prüfen ob die View existiert
    ''' </summary>
    ''' <param name="viewName">Der interne View name</param>
    ''' <remarks>Für add in Where Query keine Prüfung da Log oder Understandig</remarks>
    Public Function ExistsView(viewName As String, Optional resetViewList As Boolean = False) As Boolean
        If String.IsNullOrWhiteSpace(viewName) Then
            Return False
        Else
            ' In a single-line If, both statements after the colon belong to Then. Both caches
            ' are cleared, so Views is rebuilt from a fresh ShemaViews rather than from the
            ' cached one.
            If resetViewList Then _ShemaViews = Nothing : _Views = Nothing
            If Views.Count = 0 Then
                Return False
            ElseIf (From itm In Views Where String.Equals(itm, viewName, StringComparison.CurrentCultureIgnoreCase)).Count > 0 Then
                Return True
            Else
                Return False
            End If
        End If
    End Function
    Private Function GetShemaViews() As ReadOnlyCollection(Of ShemaView)
        Dim lst As New List(Of ShemaView)
        Using conn As DbConnection = Provider.CreateDbConnection(ConnectionString)
            conn.Open()
            Dim tbl As DataTable = conn.GetSchemaCollection("Views") 'Get Shema
            For Each row As DataRow In tbl.Rows
                'System Tables must be filtered because they can not be identified with the table def names.
                If String.Equals(CStr(row.Item(1)).ToUpperInvariant, "SYS") = False AndAlso String.Equals(CStr(row.Item(3)).ToUpperInvariant, "SYSTEM TABLE") = False Then
                    ' Same positional reading and DBNull behaviour as for tables. Rows whose
                    ' schema is SYS in any case are skipped.
                    Dim sview As New ShemaView(DBAppType) With {
                        .Catalog = row.Item(0).ToString,
                        .Schema = CStr(row.Item(1)),
                        .Name = CStr(row.Item(2))}
                    ' Duplicates are dropped only as far as ShemaView's equality recognises
                    ' them.
                    If Not lst.Contains(sview) Then lst.Add(sview)
                End If
            Next
        End Using

        Return New ReadOnlyCollection(Of ShemaView)(lst)
    End Function
    Private Function GetViews() As ReadOnlyCollection(Of String)
        Dim viewNames As New List(Of String)
        If ShemaViews.Count = 0 Then Return New ReadOnlyCollection(Of String)(viewNames)
        viewNames.AddRange(ShemaViews.ToViewNameArray)
        Return New ReadOnlyCollection(Of String)(viewNames)
    End Function
#End Region

#Region "Foreign keys"
    ''' <summary>
    ''' List all Foreign Keys for a list of tables. 
    ''' ADS: with start at any table (FkTableName, FkColumnName, FKName, PkTableName, PkColumnName sorted by ...)
    ''' MSS: from system views
    '''         (From system objects, sysconstraints where Pk table = FK table(self ref))
    ''' </summary>
    ''' <param name="tableNames">Tablenames as Array of String</param>
    Public Function GetForeignKeys(ByVal tableNames() As String) As ReadOnlyCollection(Of ForeignKey)
        ' A null entry inside the array throws from GetForeignKeys(tableName). An empty array
        ' returns an empty list without loading ForeignKeys.
        If tableNames Is Nothing Then Throw New ArgumentNullException(NameOf(tableNames))
        If tableNames.Length = 0 Then
            Return New ReadOnlyCollection(Of ForeignKey)(New List(Of ForeignKey))
        ElseIf ForeignKeys.Count = 0 Then
            Return New ReadOnlyCollection(Of ForeignKey)(New List(Of ForeignKey))
        End If
        Dim lst As New List(Of ForeignKey)

        ' A key between two listed tables is found once for each of them, so Contains drops
        ' the second copy.
        For Each tableName As String In tableNames
            For Each rel As ForeignKey In GetForeignKeys(tableName)
                If lst.Contains(rel) = False Then lst.Add(rel)
            Next
        Next
        Return New ReadOnlyCollection(Of ForeignKey)(lst)
    End Function
    Public Function GetRelations(ByVal tableNames() As String) As ShemaRelations
        If tableNames Is Nothing Then Throw New ArgumentNullException(NameOf(tableNames))
        If tableNames.Length = 0 Then
            Return New ShemaRelations
        ElseIf ForeignKeys.Count = 0 Then
            Return New ShemaRelations
        End If
        Dim lst As New ShemaRelations

        For Each tableName As String In tableNames
            For Each rel As ShemaRelation In GetRelations(tableName)
                If lst.Contains(rel) = False Then lst.Add(rel)
            Next
        Next
        ' The per-table results are merged in input order, so the combined list is sorted
        ' again.
        lst.Sort()
        Return lst
    End Function
    ''' <summary>
    ''' List Foreign Keys by pass Table name as FkTableName or PkTableName
    ''' </summary>
    ''' <param name="tableName">Tablename</param>
    Public Function GetRelations(tableName As String) As ShemaRelations
        Dim rels As ReadOnlyCollection(Of ForeignKey) = Me.GetForeignKeys(tableName)
        Dim lst As New ShemaRelations

        For Each rel As ForeignKey In rels
            lst.Add(rel)
        Next
        lst.Sort()
        Return lst
    End Function
    ''' <summary>
    ''' List Parent Foreign Keys by pass TableName
    '''         (start at dependend table, sorted by PkColumn) (Parent join to this table on)
    ''' ADS: from system object
    ''' MSS: from system views
    '''         (From system objects, sysconstraints where FKTable = Tablename join to Pk table)
    ''' </summary>
    ''' <param name="tableName">Dependent table name</param>
    Friend Function GetForeignKeysParent(tableName As String) As ReadOnlyCollection(Of ForeignKey)
        ' Parent rows are those where this table is the foreign-key side, ordered by PK table
        ' and then PK column. A self-reference also appears in GetForeignKeysChild.
        If String.IsNullOrWhiteSpace(tableName) Then Throw New ArgumentNullException(NameOf(tableName))
        If ForeignKeys.Count = 0 Then
            Return New ReadOnlyCollection(Of ForeignKey)(New List(Of ForeignKey))
        Else
            Dim query = From itm In ForeignKeys
                        Where String.Equals(itm.FKTableName, tableName, StringComparison.CurrentCultureIgnoreCase)
                        Select itm
            Dim lst As List(Of ForeignKey) = query.OrderBy(Function(itm) itm.PKTableName).ThenBy(Function(itm) itm.PKColumnName).ToList
            Return New ReadOnlyCollection(Of ForeignKey)(lst)
        End If
    End Function
    ''' <summary>
    ''' List Child Foreign Keys over pass on TableName
    '''         (start at dependend table, sorted by FKColumnName) (Child joined on this table, self ref allowed)
    ''' ADS: from system object
    ''' MSS: from system views
    '''         (From system objects, sysconstraints where PK table = Tablename join FK table)
    ''' </summary>
    ''' <param name="tableName">Master table name</param>
    Friend Function GetForeignKeysChild(tableName As String) As ReadOnlyCollection(Of ForeignKey)
        ' Child rows are those where this table is the primary-key side, ordered by FK table
        ' and then FK column.
        If String.IsNullOrWhiteSpace(tableName) Then Throw New ArgumentNullException(NameOf(tableName))
        If ForeignKeys.Count = 0 Then
            Return New ReadOnlyCollection(Of ForeignKey)(New List(Of ForeignKey))
        Else
            Dim query = From itm In ForeignKeys
                        Where String.Equals(itm.PKTableName, tableName, StringComparison.CurrentCultureIgnoreCase)
                        Select itm
            Dim lst As List(Of ForeignKey) = query.OrderBy(Function(itm) itm.FKTableName).ThenBy(Function(itm) itm.FKColumnName).ToList
            Return New ReadOnlyCollection(Of ForeignKey)(lst)
        End If
    End Function
    ''' <summary>
    ''' List all relations
    ''' ADS: from system object
    ''' MSS: where FKTableName = PKTableName (self join parent or child) or 
    '''      where PKTableName = tableName or where FKTableName = tablename
    '''         (all parent and child relations from list)
    ''' </summary>
    ''' <param name="tableName">tablename</param>
    Public Function GetForeignKeys(tableName As String) As ReadOnlyCollection(Of ForeignKey)
        If String.IsNullOrWhiteSpace(tableName) Then Throw New ArgumentNullException(NameOf(tableName))
        If ForeignKeys.Count = 0 Then
            Return New ReadOnlyCollection(Of ForeignKey)(New List(Of ForeignKey))
        Else
            ' A self-referencing key matches both conditions, but Where yields it only once.
            ' Distinct additionally removes entries that are equal under ForeignKey's
            ' equality.
            Dim lst As List(Of ForeignKey) = (From itm In ForeignKeys
                             Where String.Equals(itm.PKTableName, tableName, StringComparison.CurrentCultureIgnoreCase) _
                             OrElse String.Equals(itm.FKTableName, tableName, StringComparison.CurrentCultureIgnoreCase)
                             Distinct).ToList
            ' Sort uses ForeignKey's default comparison.
            lst.Sort()
            Return New ReadOnlyCollection(Of ForeignKey)(lst)
        End If
    End Function
    ''' <summary>
    ''' Read all foreign keys and relations
    ''' </summary>
    Private Function GetForeignKeys() As ReadOnlyCollection(Of ForeignKey)
        Using conn As DbConnection = Provider.CreateDbConnection(ConnectionString)
            Dim eCmd As DbCommand = Provider.CreateDbCommand(conn, 60)
            eCmd.CommandType = CommandType.Text
            ' The prefix selects the resource entry per provider, e.g. MSS_SelectForeignKeys
            ' or Any_SelectForeignKeys. Any other provider type gives the key
            ' _SelectForeignKeys.
            eCmd.CommandText = ResMngr.Get(GetPrefix() & "_SelectForeignKeys")
            conn.Open()
            ' The list is fully built before the reader and the connection are disposed.
            ' Returning from inside Using still disposes both.
            Using rdr As DbDataReader = eCmd.ExecuteReader
                Return FillRelList(rdr)
            End Using
        End Using
    End Function
    Private Function FillRelList(ByVal reader As DbDataReader) As ReadOnlyCollection(Of ForeignKey)
        Dim fkList As New List(Of ForeignKey)
        If reader Is Nothing Then Return New ReadOnlyCollection(Of ForeignKey)(fkList)
        Try
            While reader.Read
                Dim fk As New ForeignKey(DBAppType)
                ' Ordinals are fixed by the resource query: 0 name, 1 FK table, 2 FK column, 3
                ' PK table, 4 PK column, 7 disabled, 8 not trusted, 9 sequence. Ordinals 5 and
                ' 6 are not read. GetString and GetBoolean throw on DBNull, so these columns
                ' must never be null.
                fk.Name = reader.GetString(0)
                fk.FKTableName = reader.GetString(1)
                fk.FKColumnName = reader.GetString(2)
                fk.PKTableName = reader.GetString(3)
                fk.PKColumnName = reader.GetString(4)
                fk.IsDisabled = CBool(reader.GetValue(7))
                fk.IsNotTrusted = CBool(reader.GetValue(8))
                fk.Sequence = DbProviderExtensions.GetSqlInt32(reader, 9)
                fkList.Add(fk)
            End While
        Catch ex As Exception
            ' Any read failure discards the partial list. The original exception is kept as
            ' InnerException.
            Throw New InvalidOperationException("FillRelList - Fehler beim laden der Relationen:" & vbNewLine & ex.Message, ex)
        End Try
        ' The full list is sorted once here, so the cached ForeignKeys are already in
        ' ForeignKey order.
        fkList.Sort()
        Return New ReadOnlyCollection(Of ForeignKey)(fkList)
    End Function

#End Region

#Region "Primary keys"
    ''' <summary>
    ''' Prüfen ob die Tabelle einen Primary Key hat. 
    ''' </summary>
    ''' <param name="tableName">Interner Tabllenname</param>
    ''' <returns>Prüft ob für die Tabelle ein pk existiert.</returns>
    Public Function ExistsPrimaryKey(tableName As String) As Boolean
        If String.IsNullOrWhiteSpace(tableName) Then
            Return False
        ElseIf PrimaryKeys.Count = 0 Then
            Return False
        ElseIf (From itm In PrimaryKeys Where String.Equals(itm.TableName, tableName, StringComparison.CurrentCultureIgnoreCase)).Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Prüfen ob die Tabelle einen Primary mit dem gegebenen Namen hat. 
    ''' </summary>
    ''' <param name="tableName">Interner Tabllenname</param>
    ''' <param name="pkName">Name des Keys</param>
    ''' <returns>Prüft ob ein Primary key mit dem Namen existiert. (ohne Berücksichtigung Columns)</returns>
    Public Function ExistsPrimaryKey(tableName As String, pkName As String) As Boolean
        If String.IsNullOrWhiteSpace(tableName) Then
            Return False
        ElseIf String.IsNullOrWhiteSpace(pkName) Then
            Return False
        ElseIf PrimaryKeys.Count = 0 Then
            Return False
        ElseIf (From itm In PrimaryKeys Where String.Equals(itm.Name, pkName, StringComparison.CurrentCultureIgnoreCase) _
            AndAlso String.Equals(itm.TableName, tableName, StringComparison.CurrentCultureIgnoreCase)).Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Prüfen ob die Tabelle einen Primary mit den gegebenen Columns hat. 
    ''' Funktioniert bei beiden Provider identisch.
    ''' </summary>
    ''' <param name="tableName">Interner Tabllenname</param>
    ''' <param name="pkCols">Die Column namen in der Reihenfolge des Keys</param>
    ''' <param name="pkName">Der Name des Key</param>
    ''' <returns>Prüft ob ein Primary key mit den Columns existiert. (ohne Berücksichtigung Namen)</returns>
    Public Function ExistsPrimaryKey(tableName As String, pkCols As List(Of String), Optional ByRef pkName As String = Nothing) As Boolean
        If String.IsNullOrWhiteSpace(tableName) Then
            Return False
        ElseIf pkCols Is Nothing Then
            Return False
        ElseIf pkCols.Count = 0 Then
            Return False
        ElseIf PrimaryKeys.Count = 0 Then
            Return False
        Else
            Dim pks As ReadOnlyCollection(Of PrimaryKey) = GetPrimaryKeys(tableName)
            If pks.Count = 0 Then
                Return False
            Else
                Dim cpos As Integer
                Dim ckName As String = ""
                Dim gcnt As Integer
                ' Rows arrive one per key column, in the order GetPrimaryKeys returns them,
                ' and all rows of one key must be adjacent. cpos counts the rows of the
                ' current key name whose column is in pkCols, gcnt counts all its rows, and a
                ' key matches when both counts equal pkCols.Count. Column order is not compared: rows ID, Nr of key
                ' PK_A checked against pkCols {Nr, ID} give cpos 2 and return True with pkName
                ' "PK_A".
                For Each pk As PrimaryKey In pks
                    ' A new name closes the previous group, so the count is tested before it
                    ' is reset. On the first row ckName is "", so the test compares 0 with a
                    ' non-zero pkCols.Count and only starts the first group.
                    If ckName <> pk.Name Then
                        If cpos = pkCols.Count AndAlso gcnt = pkCols.Count Then
                            ' pkName is written only when True is returned. On False it keeps
                            ' whatever the caller passed in.
                            pkName = ckName
                            Return True
                        Else
                            cpos = 0
                            gcnt = 0
                            ckName = pk.Name
                        End If
                    End If
                    ' List.Contains uses default string equality, so column names must match
                    ' in case here, unlike the case-insensitive table filter. A name listed
                    ' twice in pkCols raises the required count by one.
                    If pkCols.Contains(pk.ColumnName) Then cpos += 1
                    gcnt += 1
                Next
                ' The last group is not followed by a name change, so it is tested here after
                ' the loop.
                If cpos = pkCols.Count AndAlso gcnt = pkCols.Count Then
                    pkName = ckName
                    Return True
                Else
                    Return False
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' Der Name des Key (falls nur eine PK dann immer der gleiche Name Anywhere = DefaultIndex!)
    ''' ADS: Index = PrimaryKey
    ''' MSS: don't know but they can have one with default name.
    ''' </summary>
    ''' <param name="tableName">Name der Tabelle</param>
    ''' <returns>Der Index der den Primary Key unterstützt.</returns>
    Public Function GetPrimaryKeyName(tableName As String) As String
        If String.IsNullOrWhiteSpace(tableName) Then Throw New ArgumentNullException(NameOf(tableName))
        Dim pks As ReadOnlyCollection(Of PrimaryKey) = GetPrimaryKeys(tableName)
        If pks.Count = 0 Then
            Return Nothing
        Else
            ' With several keys on the table, only the name on the first row is returned.
            Return pks.First.Name
        End If
    End Function
    ''' <summary>
    ''' Alle Index Informationen zum Primary key
    ''' ADS: from system object
    ''' MSS: fron system views
    ''' </summary>
    ''' <param name="tableName">Name der Tabelle</param>
    ''' <returns>Eine Liste mit allen Index Informationen für den Primary Key</returns>
    Public Function GetPrimaryKeys(tableName As String) As ReadOnlyCollection(Of PrimaryKey)
        If String.IsNullOrWhiteSpace(tableName) Then Throw New ArgumentNullException(NameOf(tableName))
        If PrimaryKeys.Count = 0 Then
            Return New ReadOnlyCollection(Of PrimaryKey)(New List(Of PrimaryKey))
        Else
            Dim query = From itm In PrimaryKeys
                        Where String.Equals(itm.TableName, tableName, StringComparison.CurrentCultureIgnoreCase)
                        Select itm
            ' The result keeps database order and is not sorted. ExistsPrimaryKey needs the
            ' rows of one key to stay together, and GetPrimaryKeyName takes whichever key
            ' comes first.
            Dim lst As List(Of PrimaryKey) = query.ToList
            Return New ReadOnlyCollection(Of PrimaryKey)(lst)
        End If
    End Function
    ''' <summary>
    ''' Gibt eine Liste mit allen Primary Keys in der DB zurück
    ''' An unique index qualifyed as PrimaryKey where Index name = 'PrimaryKey' (Driver doku)
    ''' An unique index Qualifyed as PrimaryKey by IdxUnique.bpk = 1 (MSS Doku)
    ''' </summary>
    Private Function GetPrimaryKeys() As ReadOnlyCollection(Of PrimaryKey)
        Using conn As DbConnection = Provider.CreateDbConnection(ConnectionString)
            Dim eCmd As DbCommand = Provider.CreateDbCommand(conn, 60)
            eCmd.CommandType = CommandType.Text
            eCmd.CommandText = ResMngr.Get(GetPrefix() + "_SelectAllPrimaryKeys")
            conn.Open()
            Using rdr As DbDataReader = eCmd.ExecuteReader
                Return FillPkList(rdr)
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Fill pk list
    ''' </summary>
    ''' <param name="reader">The dr read.</param>
    ''' <returns>The list</returns>
    Private Function FillPkList(ByVal reader As DbDataReader) As ReadOnlyCollection(Of PrimaryKey)
        Dim pkList As New List(Of PrimaryKey)
        If reader Is Nothing Then Return New ReadOnlyCollection(Of PrimaryKey)(pkList)
        Try
            While reader.Read
                Dim pk As New PrimaryKey(DBAppType)
                ' Ordinal 0 is not read. The mapping is 1 key name, 2 composite value, 3
                ' column, 4 table. GetInt32 needs ordinal 2 to be a 32-bit integer.
                pk.Name = reader.GetString(1)
                pk.CompositeKey = reader.GetInt32(2)
                pk.ColumnName = reader.GetString(3)
                pk.TableName = reader.GetString(4)
                pkList.Add(pk)
            End While
        Catch ex As Exception
            ' Failure discards all rows read so far. The cause is kept as InnerException.
            Throw New InvalidOperationException("FillPkList - Fehler beim laden der Primary keys:" & vbNewLine & ex.Message, ex)
        End Try
        Return New ReadOnlyCollection(Of PrimaryKey)(pkList)
    End Function
#End Region

#Region "Unique keys"
    ''' <summary>
    ''' Prüfen ob die Tabelle einen unique index mit den gegebenen Namen hat. 
    ''' Funktioniert bei beiden Provider identisch.
    ''' </summary>
    ''' <param name="tableName">Interner Tabllenname</param>
    ''' <param name="ukName">The name</param>
    ''' <returns>Prüft ob der index mit den Namen in der Tabelle existiert</returns>
    Public Function ExistsUniqueKey(tableName As String, ukName As String) As Boolean
        If String.IsNullOrWhiteSpace(tableName) Then
            Return False
        ElseIf String.IsNullOrWhiteSpace(ukName) Then
            Return False
        ElseIf UniqueKeys.Count = 0 Then
            Return False
        ElseIf (From itm In UniqueKeys Where String.Equals(itm.Name, ukName, StringComparison.CurrentCultureIgnoreCase) _
            AndAlso String.Equals(itm.TableName, tableName, StringComparison.CurrentCultureIgnoreCase)).Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Prüfen ob die Tabelle einen unique key mit den gegebenen columns hat. 
    ''' Funktioniert bei beiden Provider identisch.
    ''' </summary>
    ''' <param name="tableName">Interner Tabllenname</param>
    ''' <param name="ukCols">Die Column namen in der Reihenfolge des Keys</param>
    ''' <param name="ukName">Der Name des index</param>
    ''' <returns>Prüft ob inique index mit den columns existiert</returns>
    Public Function ExistsUniqueKey(tableName As String, ukCols As List(Of String), Optional ByRef ukName As String = Nothing) As Boolean
        If String.IsNullOrWhiteSpace(tableName) Then
            Return False
        ElseIf ukCols Is Nothing Then
            Return False
        ElseIf ukCols.Count = 0 Then
            Return False
        ElseIf UniqueKeys.Count = 0 Then
            Return False
        Else
            Dim uks As ReadOnlyCollection(Of UniqueKey) = GetUniqueKeys(tableName)
            If uks.Count = 0 Then
                Return False
            Else
                Dim cpos As Integer
                Dim ckName As String = ""
                Dim gcnt As Integer
                ' This uses the same grouping and counting as the column overload of
                ' ExistsPrimaryKey. Rows of one unique key must be adjacent, column order is
                ' ignored, column names match case-sensitively, and ukName is set only on
                ' True.
                For Each uc As UniqueKey In uks
                    If ckName <> uc.Name Then
                        If cpos = ukCols.Count AndAlso gcnt = ukCols.Count Then
                            ukName = ckName
                            Return True
                        Else
                            cpos = 0
                            gcnt = 0
                            ckName = uc.Name
                        End If
                    End If
                    If ukCols.Contains(uc.ColumnName) Then cpos += 1
                    gcnt += 1
                Next
                ' The last group has no following name change, so it is checked here.
                If cpos = ukCols.Count AndAlso gcnt = ukCols.Count Then
                    ukName = ckName
                    Return True
                Else
                    Return False
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' Der Name des Key (falls nur eine Key  dann immer der gleiche Name Anywhere = DefaultIndex!)
    ''' ADS: Index = UniqueKey
    ''' MSS: don't know but they can have one with default name.
    ''' </summary>
    ''' <param name="tableName">Name der Tabelle</param>
    ''' <returns>Der Index der den Unique Key unterstützt.</returns>
    Public Function GetUniqueKeyName(tableName As String) As String
        If String.IsNullOrWhiteSpace(tableName) Then Throw New ArgumentNullException(NameOf(tableName))
        Dim ucs As ReadOnlyCollection(Of UniqueKey) = GetUniqueKeys(tableName)
        If ucs.Count = 0 Then
            Return Nothing
        Else
            ' With several unique keys, only the name of the first row is returned.
            Return ucs.First.Name
        End If
    End Function
    ''' <summary>
    ''' Alle Index Informationen zum Unique key
    ''' </summary>
    ''' <param name="tableName">Name der Tabelle</param>
    ''' <returns>Eine Liste mit allen Index Informationen für den Unique Key</returns>
    Public Function GetUniqueKeys(tableName As String) As ReadOnlyCollection(Of UniqueKey)
        If String.IsNullOrWhiteSpace(tableName) Then Throw New ArgumentNullException(NameOf(tableName))
        If UniqueKeys.Count = 0 Then
            Return New ReadOnlyCollection(Of UniqueKey)(New List(Of UniqueKey))
        Else
            Dim query = From itm In UniqueKeys
                        Where String.Equals(itm.TableName, tableName, StringComparison.CurrentCultureIgnoreCase)
                        Select itm
            ' Database order is kept unsorted for the grouping in ExistsUniqueKey and for the
            ' first-row name in GetUniqueKeyName.
            Dim lst As List(Of UniqueKey) = query.ToList
            Return New ReadOnlyCollection(Of UniqueKey)(lst)
        End If
    End Function
    ''' <summary>
    ''' Gibt eine Liste mit allen Unique Keys in der DB zurück
    ''' </summary>
    Private Function GetUniqueKeys() As ReadOnlyCollection(Of UniqueKey)
        Using conn As DbConnection = Provider.CreateDbConnection(ConnectionString)
            Dim eCmd As DbCommand = Provider.CreateDbCommand(conn, 60)
            eCmd.CommandType = CommandType.Text
            eCmd.CommandText = ResMngr.Get(GetPrefix() + "_SelectAllUniqueKeys")
            conn.Open()
            Using rdr As DbDataReader = eCmd.ExecuteReader
                Return FillUkList(rdr)
            End Using
        End Using
    End Function
    Private Function FillUkList(ByVal reader As DbDataReader) As ReadOnlyCollection(Of UniqueKey)
        Dim ukList As New List(Of UniqueKey)
        If reader Is Nothing Then Return New ReadOnlyCollection(Of UniqueKey)(ukList)
        Try
            While reader.Read
                Dim uk As New UniqueKey(DBAppType)
                ' Ordinals: 0 key name, 1 table, 2 column. None of them may be DBNull.
                uk.Name = reader.GetString(0)
                uk.TableName = reader.GetString(1)
                uk.ColumnName = reader.GetString(2)
                ukList.Add(uk)
            End While
        Catch ex As Exception
            Throw New InvalidOperationException("FillUkList - Fehler beim laden der Unique keys:" & vbNewLine & ex.Message, ex)
        End Try
        Return New ReadOnlyCollection(Of UniqueKey)(ukList)
    End Function
#End Region

#Region "Constraints"
    ''' <summary>
    ''' Gibt eine Liste von checkConstraints
    ''' </summary>
    ''' <param name="tableName">Name der Tabelle</param>
    Public Function GetConstraints(tableName As String) As ReadOnlyCollection(Of Constraint)
        If String.IsNullOrWhiteSpace(tableName) Then Throw New ArgumentNullException(NameOf(tableName))
        If Constraints.Count = 0 Then
            Return New ReadOnlyCollection(Of Constraint)(New List(Of Constraint))
        Else
            Dim query = From itm In Constraints
                        Where String.Equals(itm.TableName, tableName, StringComparison.CurrentCultureIgnoreCase)
                        Select itm
            Dim lst As List(Of Constraint) = query.ToList
            Return New ReadOnlyCollection(Of Constraint)(lst)
        End If
    End Function
    ''' <summary>
    ''' Gibt eine Liste mit allen checkConstraints in der DB zurück
    ''' ADS 11: Tables with CheckConstraints
    ''' ADS 12: Check constraints - they can also be derived indirectly
    ''' MSS: system view
    ''' </summary>
    Private Function GetConstraints() As ReadOnlyCollection(Of Constraint)
        Using conn As DbConnection = Provider.CreateDbConnection(ConnectionString)
            Dim eCmd As DbCommand = Provider.CreateDbCommand(conn, 60)
            eCmd.CommandType = CommandType.Text
            eCmd.CommandText = ResMngr.Get(GetPrefix() + "_SelectConstraints")
            conn.Open()
            Using rdr As DbDataReader = eCmd.ExecuteReader
                Return FillConstraintList(rdr)
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Fill constraints list
    ''' </summary>
    ''' <param name="reader">The dr read.</param>
    ''' <returns>The list</returns>
    Private Function FillConstraintList(ByVal reader As DbDataReader) As ReadOnlyCollection(Of Constraint)
        Dim constraintList As New List(Of Constraint)
        If reader Is Nothing Then Return New ReadOnlyCollection(Of Constraint)(constraintList)
        Try
            While reader.Read
                Dim constraintItem As New Constraint(DBAppType)
                ' Ordinals: 0 table, 1 column, 2 constraint name, 3 definition. Only the
                ' definition is read through GetSqlString instead of GetString.
                constraintItem.TableName = reader.GetString(0)
                constraintItem.ColumnName = reader.GetString(1)
                constraintItem.Name = reader.GetString(2)
                constraintItem.Definition = DbProviderExtensions.GetSqlString(reader, 3)
                constraintList.Add(constraintItem)
            End While
        Catch ex As Exception
            Throw New InvalidOperationException("FillConstraintsList - Fehler beim laden der Constraints:" & vbNewLine & ex.Message, ex)
        End Try
        Return New ReadOnlyCollection(Of Constraint)(constraintList)
    End Function
#End Region

#Region "Columns"
    ''' <summary>
    ''' prüfen ob eine Identitesspalte existiert 
    ''' </summary>
    ''' <param name="tableName">The name3</param>
    Public Function HasIdentityColumn(tableName As String) As Boolean
        ' Unlike the Exists functions, a blank table name throws here instead of returning
        ' False.
        If String.IsNullOrWhiteSpace(tableName) Then Throw New ArgumentNullException(NameOf(tableName))
        If AllColumns.Count = 0 Then
            Return False
        Else
            Dim ic As ReadOnlyCollection(Of ShemaColumn) = GetColumns(tableName)
            If ic.Count = 0 Then
                Return False
            ElseIf (From itm In ic Where itm.IsIdentity = True).Count > 0 Then
                Return True
            Else
                Return False
            End If
        End If
    End Function
    ''' <summary>
    ''' Gibt die Columns für ein Tabelle (return readonly)  (Interner Tabllenname)
    ''' </summary>
    ''' <param name="tableName">Der Tabllenname.</param>
    ''' <remarks>This functions return all columns of the table. On Datbase definition, not for read data!</remarks>
    Public Function GetColumns(tableName As String) As ReadOnlyCollection(Of ShemaColumn)
        If String.IsNullOrWhiteSpace(tableName) Then Throw New ArgumentNullException(NameOf(tableName))
        If AllColumns.Count = 0 Then
            Return New ReadOnlyCollection(Of ShemaColumn)(New List(Of ShemaColumn))
        Else
            Dim query = From itm In AllColumns
                        Where String.Equals(itm.TableName, tableName, StringComparison.CurrentCultureIgnoreCase)
                        Select itm
            Dim lst As List(Of ShemaColumn) = query.ToList
            Return New ReadOnlyCollection(Of ShemaColumn)(lst)
        End If
    End Function
    ''' <summary>
    ''' Return all columns from table with binary data. Be carefull with select some columns only.
    ''' byte [] or equivalent public type
    ''' '.Anywhere binary, varbinary, long varbinary,
    ''' ' .MSSql binary, varbinary, image
    ''' </summary>
    ''' <param name="tableName">The interne table name</param>
    ''' <remarks>This functions return all columns of the table. On Datbase definition, not for read data!
    ''' Be carefull with select only some columns!</remarks>
    Public Function GetColumnsWithBinaryData(tableName As String) As ReadOnlyCollection(Of ShemaColumn)
        If String.IsNullOrWhiteSpace(tableName) Then Throw New ArgumentNullException(NameOf(tableName))
        If AllColumns.Count = 0 Then
            Return New ReadOnlyCollection(Of ShemaColumn)(New List(Of ShemaColumn))
        Else
            Dim tclist As ReadOnlyCollection(Of ShemaColumn) = GetColumns(tableName)
            If tclist.Count = 0 Then
                Return New ReadOnlyCollection(Of ShemaColumn)(New List(Of ShemaColumn))
            Else
                ' Only these four type names count, compared case-insensitively. Any other
                ' binary type name is not returned.
                Dim query = From itm In tclist Where String.Equals(itm.DataType, "BINARY", StringComparison.CurrentCultureIgnoreCase) OrElse String.Equals(itm.DataType, "VARBINARY", StringComparison.CurrentCultureIgnoreCase) _
                            OrElse String.Equals(itm.DataType, "IMAGE", StringComparison.CurrentCultureIgnoreCase) OrElse String.Equals(itm.DataType, "LONG BINARY", StringComparison.CurrentCultureIgnoreCase)
                Dim bincols As List(Of ShemaColumn) = query.ToList
                Return New ReadOnlyCollection(Of ShemaColumn)(bincols)
            End If
        End If
    End Function
    ''' <summary>
    ''' Gets the col info.
    ''' </summary>
    ''' <param name="tableName">The table name.</param>
    ''' <param name="columnName">The col.</param>
    ''' <remarks>This functions for compatible with old, better to use exists column</remarks>
    Public Function GetColumn(tableName As String, columnName As String) As ShemaColumn
        If String.IsNullOrWhiteSpace(tableName) Then
            Return Nothing
        ElseIf String.IsNullOrWhiteSpace(columnName) Then
            Return Nothing
        ElseIf AllColumns.Count = 0 Then
            Return Nothing
        ElseIf ExistsTable(tableName) = False Then
            Return Nothing
        Else
            Return AllColumns.Find(tableName, columnName)
        End If
    End Function
    ''' <summary>
    ''' Prüfen ob die Columns existiert
    ''' </summary>
    ''' <param name="tableName">Tablename</param>
    ''' <param name="columnName">Columnname</param>
    ''' <remarks>Validation Query</remarks>
    Public Function ExistsColumn(tableName As String, columnName As String) As Boolean
        If String.IsNullOrWhiteSpace(tableName) Then
            Return False
        ElseIf String.IsNullOrWhiteSpace(columnName) Then
            Return False
        ElseIf ExistsTable(tableName) = False Then
            ' ExistsTable is checked here and again inside GetColumn; either check returning
            ' False gives False.
            Return False
        ElseIf GetColumn(tableName, columnName) Is Nothing Then
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' All columns of all tables.
    ''' </summary>
    Private Function GetAllColumns() As ReadOnlyCollection(Of ShemaColumn)
        Using conn As DbConnection = Provider.CreateDbConnection(ConnectionString)
            Dim eCmd As DbCommand = Provider.CreateDbCommand(conn, 60)
            eCmd.CommandType = CommandType.Text
            eCmd.CommandText = ResMngr.Get(GetPrefix() + "_InfoShemaColumns")
            conn.Open()
            Using rdr As DbDataReader = eCmd.ExecuteReader
                Return FillColumnList(rdr)
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Fill column list.
    ''' </summary>
    ''' <param name="reader">The dr read.</param>
    ''' <returns>The list.</returns>
    Private Function FillColumnList(ByVal reader As DbDataReader) As ReadOnlyCollection(Of ShemaColumn)
        Dim ColList As New List(Of ShemaColumn)
        If reader Is Nothing Then Return New ReadOnlyCollection(Of ShemaColumn)(ColList)
        Try
            While reader.Read
                Dim Col As New ShemaColumn(DBAppType)
                With Col
                    .Catalog = reader.GetString(0)
                    .Schema = reader.GetString(1)
                    .TableName = reader.GetString(2)
                    .ColumnName = reader.GetString(3)
                    .ColumnPos = DbProviderExtensions.GetSqlInt32(reader, 4)
                    .ColumnDefault = DbProviderExtensions.GetSqlString(reader, 5)
                    ' Only "YES", compared case-insensitively, marks a column nullable; every
                    ' other value gives False. A DBNull here throws in GetString.
                    If String.Equals(reader.GetString(6), "YES", StringComparison.CurrentCultureIgnoreCase) Then
                        .IsNullable = True
                    Else
                        .IsNullable = False
                    End If
                    .DataType = reader.GetString(7)
                    .MaxLength = DbProviderExtensions.GetSqlInt32(reader, 8)
                    ' On Anywhere only, a length of exactly 32767 is stored as -1. MSSql
                    ' lengths and all other values pass through unchanged.
                    If DBAppType = DBAppType.Anywhere AndAlso .MaxLength = 32767 Then .MaxLength = -1
                    .Scale = DbProviderExtensions.GetSqlInt32(reader, 9)
                    .IsIdentity = CBool(reader.GetValue(10))
                End With
                ColList.Add(Col)
            End While
        Catch ex As Exception
            Throw New InvalidOperationException("FillShemaList - Fehler beim laden der Columns:" & vbNewLine & ex.Message, ex)
        End Try
        Return New ReadOnlyCollection(Of ShemaColumn)(ColList)
    End Function
#End Region

#Region "Props."
    ''' <summary>
    ''' Gibt eine Liste mit allen ExtendedProperties in der DB zurück
    ''' </summary>
    Private Function GetExtendedProperties() As ReadOnlyCollection(Of ExtendedProperty)
        Using conn As DbConnection = Provider.CreateDbConnection(ConnectionString)
            Dim eCmd As DbCommand = Provider.CreateDbCommand(conn, 60)
            eCmd.CommandType = CommandType.Text
            eCmd.CommandText = ResMngr.Get(GetPrefix() + "_ExtendedPropertiesList")
            conn.Open()
            Using rdr As DbDataReader = eCmd.ExecuteReader
                Return FillPropList(rdr)
            End Using
        End Using
    End Function
    Private Function FillPropList(ByVal reader As DbDataReader) As ReadOnlyCollection(Of ExtendedProperty)
        Dim propList As New List(Of ExtendedProperty)
        If reader Is Nothing Then Return New ReadOnlyCollection(Of ExtendedProperty)(propList)
        Try
            While reader.Read
                Dim prop As New ExtendedProperty(DBAppType)
                prop.Schema = reader.GetString(0)
                prop.ObjectName = reader.GetString(1)
                prop.ColumnName = reader.GetString(2)
                prop.Name = reader.GetString(3)
                prop.Value = DbProviderExtensions.GetSqlString(reader, 4)
                propList.Add(prop)
            End While
        Catch ex As Exception
            Throw New InvalidOperationException("FillPropList - Fehler beim laden der Extended Properties:" & vbNewLine & ex.Message, ex)
        End Try
        Return New ReadOnlyCollection(Of ExtendedProperty)(propList)
    End Function
#End Region

#Region "Helper methods"
    ''' <summary>
    ''' Gets the internal generic data type for a given foreign data type.
    ''' </summary>
    ''' <param name="dataType">The data type.</param>
    ''' <returns>
    ''' The internal data type or <c>DataType.None</c> if the
    '''   data type could not be mapped to an internal data type.
    ''' </returns>
    Public Shared Function GetDataTypeId(dataType As String, maxLength As Integer, dbAppType As DBAppType) As AtDataType
        ' A blank type name returns None without calling the conversion table.
        If String.IsNullOrWhiteSpace(dataType) Then Return AtDataType.None
        Return DataTypeConversion.ConvertSqlDataTypeToDataType(dataType, maxLength, dbAppType)
    End Function

    ''' <summary>
    ''' Gets the data type for a given internal generic data type for the default backend.
    ''' </summary>
    ''' <param name="id">The internal data type.</param>
    ''' <returns>The data type or null if the data type is <c>DataType.None</c>.</returns>
    Public Shared Function GetDataType(id As AtDataType, dbAppType As DBAppType) As String
        ' Any id below 1, including negative values, returns Nothing without consulting the
        ' conversion table.
        If id < 1 Then
            Return Nothing
        Else
            Return DataTypeConversion.GetSqlDataType(id, dbAppType)
        End If
    End Function

    ''' <summary>
    ''' Read and return string as provider form datatypelist.
    ''' </summary>
    ''' <param name="dataType">The data type.</param>
    Public Function GetProviderDbType(dataType As String) As Integer
        Dim rowsDt() As DataRow

        ' Return Nothing in an Integer function yields 0, the same result as an unknown type
        ' name.
        If _dataTypes Is Nothing Then Return Nothing
        ' Single quotes are doubled so the name stays a literal inside the DataTable filter
        ' expression; a null name becomes an empty literal. Example: O'x becomes TypeName =
        ' 'O''x'.
        rowsDt = _dataTypes.Select("TypeName = '" & If(dataType, "").Replace("'", "''") & "'")
        If rowsDt.Length > 0 Then
            Return CInt(rowsDt(0).Item("ProviderDbType"))
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Read and return string as provider form datatypelist.
    ''' </summary>
    ''' <param name="dataType">The data type.</param>
    Public Function GetProviderDotNetType(dataType As String) As Type
        Dim rowsDt() As DataRow

        If _dataTypes Is Nothing Then Return GetType(String)
        rowsDt = _dataTypes.Select("TypeName = '" & If(dataType, "").Replace("'", "''") & "'")
        If rowsDt.Length > 0 Then
            ' Type.GetType returns Nothing when the stored name cannot be resolved, so this
            ' path can return Nothing although the other paths return String.
            Return Type.GetType(rowsDt(0).Item("DataType").ToString)
        Else
            Return GetType(String)
        End If
    End Function
    Private Function GetDataTypes() As DataTable
        ' Without a shared Connection no type table is kept. GetProviderDbType then yields 0
        ' and GetProviderDotNetType yields String.
        If Connection Is Nothing Then Return Nothing
        ' The state is captured before opening, so only a connection that this method opened
        ' gets closed again. A connection that was already open stays open.
        Dim state As ConnectionState = Connection.State
        Try
            OpenConnection()
            Return Connection.GetSchemaCollection("DataTypes")
        Finally
            ' Finally runs even when GetSchema throws, so a connection opened here does not
            ' stay open after a failure.
            If state.HasFlag(ConnectionState.Open) = False Then CloseConnection()
        End Try
    End Function
#End Region

    Private Function GetPrefix() As String
        Select Case DBAppType
            Case DBAppType.MSSql : Return "MSS"
            Case DBAppType.Anywhere : Return "Any"
            ' An empty prefix gives resource keys that start with an underscore.
            Case Else : Return ""
        End Select
    End Function


    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overrides Sub Dispose(disposing As Boolean)
        ' The flag makes clearing happen only once, but MyBase.Dispose is still called on
        ' every call. After clearing, a property access treats Nothing as not loaded and
        ' queries the database again.
        If Not Me.disposedValue Then
            If disposing Then
                _ShemaTables = Nothing
                _Tables = Nothing
                _ForeignKeys = Nothing
                _PrimaryKeys = Nothing
                _UniqueKeys = Nothing
                _Constraints = Nothing
                _AllColumns = Nothing
                _ExtendedProperties = Nothing
            End If
            Me.disposedValue = True
        End If
        MyBase.Dispose(disposing)
    End Sub

End Class
