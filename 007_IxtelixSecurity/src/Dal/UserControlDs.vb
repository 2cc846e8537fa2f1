Imports Ixtelix.DataAdapter
Imports Ixtelix.Data
Imports Ixtelix.Data.Core
Imports Ixtelix.Coding

Namespace Dal

'*************************************************************************************************
'Klasse: UserControlDs (Singleton)
'
'Beschreibung: Datensatz für die Benutzerverwaltung
'*************************************************************************************************
Public NotInheritable Class UserControlDs
    Inherits BaseDataSet
#Region "Class Variables"
    ''' <summary>
    ''' The single shared instance, created on the first GetInstance call and then handed to every
    ''' caller.
    ''' </summary>
    Private Shared _instance As UserControlDs
    ''' <summary>
    ''' Lock object held by GetInstance while it checks for and creates the instance.
    ''' </summary>
    Private Shared _lock As Object = New Object
    ''' <summary>
    ''' Cached managers built on first use by RMSqlStrings and RMTableSchemas and reused after that.
    ''' </summary>
    Private _resMngrSql As Resources.ResourceManager
    Private _resMngrTbl As Resources.ResourceManager
    ''' <summary>
    ''' Starts as the Windows account name of the running process, and can be replaced through
    ''' CurrentUser.
    ''' </summary>
    Private _currentUser As String = Environment.UserName
#End Region
#Region "Ctor"
    ''' <summary>
    ''' Private, so GetInstance is the only way to obtain an instance.
    ''' </summary>
    Private Sub New()

    End Sub
#End Region
#Region "Instance Property"
    Public Shared ReadOnly Property GetInstance() As UserControlDs
        Get
            ' Every call takes the lock, so two threads arriving together cannot both see Nothing
            ' and create two instances.
            SyncLock _lock
                If _instance Is Nothing Then
                    _instance = New UserControlDs
                End If
            End SyncLock
            Return _instance
        End Get
    End Property

#End Region
#Region "Protected Properties"
    'Returns the Default(VisualBasic) Ressource Manager that will searh for the related ressources
    Protected Overrides ReadOnly Property RMSqlStrings As Resources.ResourceManager
        Get
            If _resMngrSql Is Nothing Then
                ' The base name is this type's full namespace followed by ".SqlStrings", looked up
                ' in this type's assembly, so moving the class to another namespace or renaming
                ' the resource breaks the lookup of SQL text.
                _resMngrSql = New Resources.ResourceManager(GetType(UserControlDs).Namespace & ".SqlStrings", GetType(UserControlDs).Assembly)
            End If
            Return _resMngrSql
        End Get
    End Property
    Protected Overrides ReadOnly Property RMTableSchemas As System.Resources.ResourceManager
        Get
            If _resMngrTbl Is Nothing Then
                ' Same lookup rule as RMSqlStrings, with ".TableSchemas" as the resource name.
                _resMngrTbl = New Resources.ResourceManager(GetType(UserControlDs).Namespace & ".TableSchemas", GetType(UserControlDs).Assembly)
            End If
            Return _resMngrTbl
        End Get
    End Property
#End Region
#Region "Public Properties"
    Public Property CurrentUser() As String
        Get
            Return _currentUser
        End Get
        Set(ByVal value As String)
            ' Object.Equals treats two Nothing values as equal and compares strings by value, so
            ' the events fire only on a real change.
            If Not Object.Equals(_currentUser, value) Then
                ' Changing is raised before the field is written and Changed after, so listeners
                ' see the old value first and the new one second.
                OnPropertyChanging("CurrentUser")
                _currentUser = value
                OnPropertyChanged("CurrentUser")
            End If
        End Set
    End Property
#End Region
#Region "Protected Functions"
    'Prepaired die übergebene Datatable vor.
    Protected Overrides Sub PrepareRowItems(ByVal table As System.Data.DataTable, ByVal dataRows As System.Data.DataRow())
        ' Adds nothing to the base preparation; it only forwards both arguments.
        MyBase.PrepareRowItems(table, dataRows)
    End Sub
    'Gibt die Sql-Anweisung zur jeweiligen Tabelle zurück
    Protected Overloads Overrides Function GetSqlStatment(ByVal tableName As String, ByVal type As SqlStringTypes, ByVal args() As Object) As String
        ' SelectAll passes args to the base untouched, even when args is Nothing.
        If type = SqlStringTypes.SelectAll Then
            Return MyBase.GetSqlStatment(tableName, type, args)
        Else
            ' The prefix is empty, so Concat only produces a new array with the same elements in
            ' the same order, e.g. {5, "abc"} becomes {5, "abc"}.
            Dim leadingArgs = New Object() {}
            If args IsNot Nothing Then
                Dim allArgs = leadingArgs.Concat(args).ToArray()
                Return MyBase.GetSqlStatment(tableName, type, allArgs)
            Else
                ' For every type other than SelectAll, an args value of Nothing is replaced by an
                ' empty array, so the base always receives an array here.
                Return MyBase.GetSqlStatment(tableName, type, leadingArgs)
            End If
        End If

    End Function
    'Gibt ein Dynamisches Sql-Statment zurück, basierend auf tableName und customSuffix
    Protected Overloads Overrides Function GetSqlStatment(ByVal tableName As String, ByVal customSuffix As String, ByVal args() As Object) As String
        ' Uses the same normalisation as the overload above, with no SelectAll exception.
        Dim leadingArgs = New Object() {}
        If args IsNot Nothing Then
            Dim allArgs = leadingArgs.Concat(args).ToArray()
            Return MyBase.GetSqlStatment(tableName, customSuffix, allArgs)
        Else
            Return MyBase.GetSqlStatment(tableName, customSuffix, leadingArgs)
        End If
    End Function
    'Generische Funktion zum Laden der Daten in eine DataTable
    Protected Overrides Function LoadFromTable(ByVal dt As System.Data.DataTable, ByVal sql As String, ByVal conn As Object, ByVal tx As Object, missingSchemaAction As MissingSchemaAction, acceptChanges As Boolean) As DataTable
        ' Dispatch compares the exact runtime type of conn using Is, so a subclass of these
        ' connection classes does not match and ends in the exception below; a Nothing connection
        ' fails already at conn.GetType() with a NullReferenceException.
        If GetType(SqlClient.SqlConnection) Is conn.GetType() Then
            Return Ixtelix.DataAdapter.SqlAdapter.LoadFromTable(dt, sql, conn, tx, missingSchemaAction, acceptChanges)
        ElseIf GetType(Odbc.OdbcConnection) Is conn.GetType() Then
            Return Ixtelix.DataAdapter.OdbcAdapter.LoadFromTable(dt, sql, conn, tx, missingSchemaAction, acceptChanges)
        ElseIf GetType(OleDb.OleDbConnection) Is conn.GetType() Then
            Return Ixtelix.DataAdapter.OleDbAdapter.LoadFromTable(dt, sql, conn, tx, missingSchemaAction, acceptChanges)
        End If
        ' Reached only when conn is none of the three connection classes.
        Throw New InvalidOperationException("Unbekannter Connection Typ")
    End Function
    Protected Overrides Function LoadFromTable(ByVal ds As System.Data.DataSet, tableName As String, ByVal sql As String, ByVal conn As Object, ByVal tx As Object, missingSchemaAction As MissingSchemaAction, acceptChanges As Boolean) As DataSet
        ' Uses the same dispatch order as the DataTable overload, but fills the table named
        ' tableName inside the given DataSet.
        If GetType(SqlClient.SqlConnection) Is conn.GetType() Then
            Return Ixtelix.DataAdapter.SqlAdapter.LoadFromTable(ds, tableName, sql, conn, tx, missingSchemaAction, acceptChanges)
        ElseIf GetType(Odbc.OdbcConnection) Is conn.GetType() Then
            Return Ixtelix.DataAdapter.OdbcAdapter.LoadFromTable(ds, tableName, sql, conn, tx, missingSchemaAction, acceptChanges)
        ElseIf GetType(OleDb.OleDbConnection) Is conn.GetType() Then
            Return Ixtelix.DataAdapter.OleDbAdapter.LoadFromTable(ds, tableName, sql, conn, tx, missingSchemaAction, acceptChanges)
        End If
        Throw New InvalidOperationException("Unbekannter Connection Typ")
    End Function
    'Generische Funktion zum Speichern der Daten in die DB
    Protected Overrides Function StoreTable(ByVal dataTable As System.Data.DataTable, ByVal sql As String, ByVal conflictOption As ConflictOption, ByVal conn As Object, ByVal tx As Object, ByVal sourceIdx As Integer) As Boolean
        ' The Boolean from the matching adapter is returned unchanged.
        If GetType(SqlClient.SqlConnection) Is conn.GetType() Then
            Return Ixtelix.DataAdapter.SqlAdapter.StoreTable(dataTable, sql, conflictOption, conn, tx, sourceIdx)
        ElseIf GetType(Odbc.OdbcConnection) Is conn.GetType() Then
            Return Ixtelix.DataAdapter.OdbcAdapter.StoreTable(dataTable, sql, conflictOption, conn, tx, sourceIdx)
        ElseIf GetType(OleDb.OleDbConnection) Is conn.GetType() Then
            Return Ixtelix.DataAdapter.OleDbAdapter.StoreTable(dataTable, sql, conflictOption, conn, tx, sourceIdx)
        End If
        Throw New InvalidOperationException("Unbekannter Connection Typ")
    End Function
    'Führt ein vorbereitetes Sql-Statment aus und gibt die Anzahl der Betroffenen Datensätze wieder
    Protected Overrides Function ExecuteNonQuery(ByVal sqlStr As String, conn As Object, tx As Object, commandTimeout As Integer) As Integer
        ' Same three-way dispatch; commandTimeout is forwarded as given, and the last adapter
        ' argument is always Nothing.
        If GetType(SqlClient.SqlConnection) Is conn.GetType() Then
            Return Ixtelix.DataAdapter.SqlAdapter.ExecuteNonQuery(sqlStr, conn, tx, commandTimeout, Nothing)
        ElseIf GetType(Odbc.OdbcConnection) Is conn.GetType() Then
            Return Ixtelix.DataAdapter.OdbcAdapter.ExecuteNonQuery(sqlStr, conn, tx, commandTimeout, Nothing)
        ElseIf GetType(OleDb.OleDbConnection) Is conn.GetType() Then
            Return Ixtelix.DataAdapter.OleDbAdapter.ExecuteNonQuery(sqlStr, conn, tx, commandTimeout, Nothing)
        End If
        Throw New InvalidOperationException("Unbekannter Connection Typ")
    End Function
    'Führt ein vorbereitetes Sql-Statment aus und gibt das Ergebniss als Object zurück
    Protected Overrides Function ExecuteScalar(ByVal sqlStr As String, conn As Object, tx As Object, commandTimeout As Integer) As Object
        ' Same dispatch as ExecuteNonQuery; the adapter's object result is returned without
        ' conversion.
        If GetType(SqlClient.SqlConnection) Is conn.GetType() Then
            Return Ixtelix.DataAdapter.SqlAdapter.ExecuteScalar(sqlStr, conn, tx, commandTimeout, Nothing)
        ElseIf GetType(Odbc.OdbcConnection) Is conn.GetType() Then
            Return Ixtelix.DataAdapter.OdbcAdapter.ExecuteScalar(sqlStr, conn, tx, commandTimeout, Nothing)
        ElseIf GetType(OleDb.OleDbConnection) Is conn.GetType() Then
            Return Ixtelix.DataAdapter.OleDbAdapter.ExecuteScalar(sqlStr, conn, tx, commandTimeout, Nothing)
        End If
        Throw New InvalidOperationException("Unbekannter Connection Typ")
    End Function
#End Region
End Class
End Namespace
