Imports Ixtelix.DataAdapter
Imports Ixtelix.Data
Imports Ixtelix.Data.Core

'*************************************************************************************************
'Klasse: LicCheckMngrDataSet (Singleton)
'
'Beschreibung: Datensatz für die Lizenzprüfung (Tabellen def_ver und tblLCProof)
'*************************************************************************************************
Public NotInheritable Class LicCheckMngrDataSet
    Inherits BaseDataSet
#Region "Class Variables"
    ''' <summary>
    ''' The one instance, created on the first GetInstance call; Table, TableEncryption and
    ''' RowEncryption all reach the data through it.
    ''' </summary>
    Private Shared _instance As LicCheckMngrDataSet
    ''' <summary>
    ''' Lock object for the check-and-create in GetInstance.
    ''' </summary>
    Private Shared _lock As Object = New Object
    ''' <summary>
    ''' Created on first use by RMSqlStrings and RMTableSchemas; Nothing until then.
    ''' </summary>
    Private _resMngrSql As Resources.ResourceManager
    Private _resMngrTbl As Resources.ResourceManager
    ''' <summary>
    ''' Starts as the Windows user name of the process at the time the single instance is built.
    ''' </summary>
    Private _currentUser As String = Environment.UserName
#End Region
#Region "Ctor"
    ''' <summary>
    ''' Private, so GetInstance is the only way to get a LicCheckMngrDataSet.
    ''' </summary>
    Private Sub New()

    End Sub
#End Region
#Region "Instance Property"
    Public Shared ReadOnly Property GetInstance() As LicCheckMngrDataSet
        Get
            ' Both the Nothing check and the creation run under the lock, so two threads calling
            ' at once cannot build two instances.
            SyncLock _lock
                If _instance Is Nothing Then
                    _instance = New LicCheckMngrDataSet
                End If
            End SyncLock
            ' Read after the lock is left; once set, the field is never reset here.
            Return _instance
        End Get
    End Property

#End Region
#Region "Protected Properties"
    'Returns the Default(VisualBasic) Ressource Manager that will searh for the related ressources
    Protected Overrides ReadOnly Property RMSqlStrings As Resources.ResourceManager
        Get
            If _resMngrSql Is Nothing Then
                ' Looks up resources with the base name of this class's namespace plus
                ' ".SqlStrings", embedded in this class's assembly.
                _resMngrSql = New Resources.ResourceManager(GetType(LicCheckMngrDataSet).Namespace & ".SqlStrings", GetType(LicCheckMngrDataSet).Assembly)
            End If
            Return _resMngrSql
        End Get
    End Property
    Protected Overrides ReadOnly Property RMTableSchemas As System.Resources.ResourceManager
        Get
            If _resMngrTbl Is Nothing Then
                ' Same as RMSqlStrings with the base name TableSchemas; GetTableSchema reads from
                ' it.
                _resMngrTbl = New Resources.ResourceManager(GetType(LicCheckMngrDataSet).Namespace & ".TableSchemas", GetType(LicCheckMngrDataSet).Assembly)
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
            ' Object.Equals also copes with Nothing on either side; setting the same value raises
            ' no notification.
            If Not Object.Equals(_currentUser, value) Then
                ' Changing is raised before the field changes and Changed after, so listeners can
                ' see both the old and the new value.
                OnPropertyChanging("CurrentUser")
                _currentUser = value
                OnPropertyChanged("CurrentUser")
            End If
        End Set
    End Property
#End Region
#Region "Friend Functions"
    'Liefert das Schema der Tabelle, u.a. mit den Verschlüsselungs-Angaben der Spalten (RowEncryption)
    Friend Function GetTableSchema(ByVal schemaName As String) As DataTable
        ' Looked up with the invariant culture, so the neutral resource is used whatever the
        ' thread's UI culture is.
        Dim ts = RMTableSchemas.GetString(schemaName, Globalization.CultureInfo.InvariantCulture)
        ' A name with no resource, or an empty one, throws instead of returning an empty table.
        If String.IsNullOrEmpty(ts) Then Throw New InvalidOperationException("Schema für die Tabelle wurde nicht gefunden!")
        ' Invariant locale, so sorting and comparisons in the table don't depend on the machine's
        ' culture.
        Dim table As New DataTable(schemaName) With {.Locale = Globalization.CultureInfo.InvariantCulture}
        Using reader As New IO.StringReader(ts)
            ' Reads only the schema (columns, types, constraints); the table returned has no rows,
            ' and each call builds a new one.
            table.ReadXmlSchema(reader)
        End Using
        Return table
    End Function
#End Region
#Region "Protected Functions"
    'Prepaired die übergebene Datatable vor.
    Protected Overrides Sub PrepareRowItems(ByVal table As System.Data.DataTable, ByVal dataRows As System.Data.DataRow())
        ' Passes straight to the base class; no preparation of its own.
        MyBase.PrepareRowItems(table, dataRows)
    End Sub
    'Generische Funktion zum Laden der Daten in eine DataTable
    Protected Overrides Function LoadFromTable(ByVal dt As System.Data.DataTable, ByVal sql As String, ByVal conn As Object, ByVal tx As Object, missingSchemaAction As MissingSchemaAction, acceptChanges As Boolean) As DataTable
        ' Dispatch on the exact runtime type: GetType() Is compares types, so a class derived from
        ' one of these connections is not matched and ends in the exception below; conn must not
        ' be Nothing, since conn.GetType() is called first.
        If GetType(SqlClient.SqlConnection) Is conn.GetType() Then
            Return Ixtelix.DataAdapter.SqlAdapter.LoadFromTable(dt, sql, conn, tx, missingSchemaAction, acceptChanges)
        ElseIf GetType(Odbc.OdbcConnection) Is conn.GetType() Then
            Return Ixtelix.DataAdapter.OdbcAdapter.LoadFromTable(dt, sql, conn, tx, missingSchemaAction, acceptChanges)
        ElseIf GetType(OleDb.OleDbConnection) Is conn.GetType() Then
            Return Ixtelix.DataAdapter.OleDbAdapter.LoadFromTable(dt, sql, conn, tx, missingSchemaAction, acceptChanges)
        End If
        ' Reached for any connection type other than the three above.
        Throw New InvalidOperationException("Unbekannter Connection Typ")
    End Function
    ''' <summary>
    ''' Overload that loads into the table named tableName of an existing DataSet, with the same
    ''' type dispatch.
    ''' </summary>
    Protected Overrides Function LoadFromTable(ByVal ds As System.Data.DataSet, tableName As String, ByVal sql As String, ByVal conn As Object, ByVal tx As Object, missingSchemaAction As MissingSchemaAction, acceptChanges As Boolean) As DataSet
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
        ' conflictOption and sourceIdx go to the adapter unchanged, and the Boolean result is the
        ' adapter's.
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
        ' Same dispatch; the returned count is whatever the adapter reports, and the fifth adapter
        ' argument is always Nothing here.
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
        ' Same dispatch as ExecuteNonQuery, returning the adapter's scalar result unchanged.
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
