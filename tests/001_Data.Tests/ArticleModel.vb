Imports System.Data
Imports System.Data.Odbc
Imports System.Resources
Imports Ixtelix.DataAdapter

' A small application model over the table t001_articles, joined the way the programs join
' theirs (007 UserControlDs, 016 ReportServerDataSet): a singleton data set with the resources
' SqlStrings and TableSchemas, a manager, a list and its entity.

Public NotInheritable Class TestDataSet
    Inherits BaseDataSet

    ''' <summary>
    ''' This one shared instance serves every ArticleManager and every Articles list. A
    ''' SetConnection call on it therefore changes the connection that all of them use.
    ''' </summary>
    Public Shared ReadOnly Instance As New TestDataSet

    ''' <summary>
    ''' Each base name is built from the type's namespace. The embedded SqlStrings and TableSchemas
    ''' resources must therefore sit under that same root namespace in this assembly. If they do
    ''' not, the ResourceManager only fails with a MissingManifestResourceException when a resource
    ''' is first looked up.
    ''' </summary>
    Private ReadOnly _sql As New ResourceManager(GetType(TestDataSet).Namespace & ".SqlStrings", GetType(TestDataSet).Assembly)
    Private ReadOnly _schemas As New ResourceManager(GetType(TestDataSet).Namespace & ".TableSchemas", GetType(TestDataSet).Assembly)

    Protected Overrides ReadOnly Property RMSqlStrings As ResourceManager
        Get
            Return _sql
        End Get
    End Property

    Protected Overrides ReadOnly Property RMTableSchemas As ResourceManager
        Get
            Return _schemas
        End Get
    End Property

    ''' <summary>
    ''' Both LoadFromTable overloads pass straight through to OdbcAdapter, so this data set only
    ''' works over an ODBC connection.
    ''' </summary>
    Protected Overrides Function LoadFromTable(dt As DataTable, sql As String, conn As Object, tx As Object, missingSchemaAction As MissingSchemaAction, acceptChanges As Boolean) As DataTable
        Return OdbcAdapter.LoadFromTable(dt, sql, conn, tx, missingSchemaAction, acceptChanges)
    End Function

    Protected Overrides Function LoadFromTable(ds As DataSet, tableName As String, sql As String, conn As Object, tx As Object, missingSchemaAction As MissingSchemaAction, acceptChanges As Boolean) As DataSet
        Return OdbcAdapter.LoadFromTable(ds, tableName, sql, conn, tx, missingSchemaAction, acceptChanges)
    End Function

    ''' <summary>While set, every store reports failure, as the adapters do after a concurrency conflict.</summary>
    Public Shared FailStore As Boolean

    Protected Overrides Function StoreTable(dataTable As DataTable, sql As String, conflictOption As ConflictOption, conn As Object, tx As Object, sourceIdx As Integer) As Boolean
        ' This check comes before the adapter call, so a failed store reaches neither the adapter
        ' nor the database. FailStore is Shared, so a test that sets it must reset it, as
        ' DataTests does in a Finally block.
        If FailStore Then Return False
        Return OdbcAdapter.StoreTable(dataTable, sql, conflictOption, conn, tx, sourceIdx)
    End Function

    Protected Overrides Function ExecuteNonQuery(sqlStr As String, conn As Object, tx As Object, commandTimeout As Integer) As Integer
        ' The DirectCast calls mean a non-ODBC connection object throws InvalidCastException here.
        ' A Nothing transaction casts to Nothing and goes through unchanged.
        Return OdbcAdapter.ExecuteNonQuery(sqlStr, DirectCast(conn, OdbcConnection), DirectCast(tx, OdbcTransaction), commandTimeout)
    End Function

    Protected Overrides Function ExecuteScalar(sqlStr As String, conn As Object, tx As Object, commandTimeout As Integer) As Object
        Return OdbcAdapter.ExecuteScalar(sqlStr, DirectCast(conn, OdbcConnection), DirectCast(tx, OdbcTransaction), commandTimeout)
    End Function
End Class

Public Class ArticleManager
    Inherits BaseManager(Of TestDataSet)

    Public Sub New()
        MyBase.New(TestDataSet.Instance)
    End Sub

    Public ReadOnly Property Articles As Articles
        Get
            ' The list is created on first access and stored under the name "Articles". Later
            ' calls on the same manager return that same instance, along with its unsaved changes.
            If GetCollection(NameOf(Articles)) Is Nothing Then SetCollection(NameOf(Articles), New Articles(Me))
            Return DirectCast(GetCollection(NameOf(Articles)), Articles)
        End Get
    End Property
End Class

<EntityClassMetadata(TableName:="t001_articles", DataTableName:="Articles")>
Public Class Articles
    Inherits DataTableObject(Of Article, ArticleManager)

    Public Sub New(manager As ArticleManager)
        ' Nothing is passed as dbArgs, so this list works on the data set's shared "Articles"
        ' table.
        MyBase.New(manager, Nothing, Nothing, Nothing, False, False)
    End Sub

    ' Other dbArgs give the list a working table of its own.
    Public Sub New(manager As ArticleManager, dbArgs As Object())
        MyBase.New(manager, dbArgs, Nothing, Nothing, False, False)
    End Sub

    Protected Overrides ReadOnly Property DataSet As BaseDataSet
        Get
            Return TestDataSet.Instance
        End Get
    End Property

    Protected Overrides ReadOnly Property Connection As Object
        Get
            ' The connection is read from the shared data set on each access. It therefore follows
            ' the most recent TestDataSet.Instance.SetConnection call.
            Return DataSet.Connection
        End Get
    End Property
End Class

<EntityClassMetadata(TableName:="t001_articles", DataTableName:="Articles")>
Public Class Article
    Inherits DataRowObject(Of ArticleManager)

    ''' <summary>
    ''' Id is a view-only primary key with no setter. Its value comes from the table's
    ''' AUTO_INCREMENT column and is read back after a save, as DataTests checks with Id 4.
    ''' </summary>
    <EntityMemberMetadata(FieldName:="Id", Usage:=Usage.View, IsPrimaryKey:=True)>
    Public ReadOnly Property Id As Integer
        Get
            Return GetRowValue(Of Integer)("Id")
        End Get
    End Property

    ''' <summary>
    ''' A MaxLength of 20 matches the VARCHAR(20) NOT NULL column that DataTests creates.
    ''' </summary>
    <EntityMemberMetadata(FieldName:="Name", Usage:=Usage.Mandatory, MaxLength:=20)>
    Public Property Name As String
        Get
            Return GetRowValue("Name", "")
        End Get
        Set(value As String)
            SetRowValue("Name", value)
        End Set
    End Property

    <EntityMemberMetadata(FieldName:="Price", Usage:=Usage.Edit)>
    Public Property Price As Double
        Get
            Return GetRowValue("Price", 0.0)
        End Get
        Set(value As Double)
            SetRowValue("Price", value)
        End Set
    End Property

    ''' <summary>
    ''' A second list of the table, kept as a related list the way 005 Report keeps its children.
    ''' </summary>
    Public ReadOnly Property Related As Articles
        Get
            ' The first access builds a list whose dbArgs hold this article's Id, for example {1}
            ' for Apfel, and caches it under "Related". Later accesses return the cached list
            ' until the relation is replaced. DataTests shows that a save of the parent list gives
            ' a new one.
            If GetRelObject(Of Articles)(NameOf(Related)) Is Nothing Then SetRelObject(NameOf(Related), New Articles(Manager, {Id}))
            Return GetRelObject(Of Articles)(NameOf(Related))
        End Get
    End Property

    ''' <summary>
    ''' Only Name is checked. An empty or whitespace-only name records the column error "Name
    ''' fehlt.", which DataTests reads back through GetRelErrorMsgs. Returning False marks the row
    ''' as invalid, while Price may hold any value.
    ''' </summary>
    Protected Overrides Function Validating() As Boolean
        If String.IsNullOrWhiteSpace(Name) Then
            SetColumnError("Name fehlt.", NameOf(Name))
            Return False
        End If
        Return True
    End Function
End Class
