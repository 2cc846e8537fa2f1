Imports System.Data
Imports System.Data.Odbc
Imports System.IO
Imports System.Resources
Imports Ixtelix.Data.Core
Imports Ixtelix.DataAdapter
Imports Xunit

' A list of secrets over t023_secrets, joined as 007 joins its users: a data set with the
' resources SqlStrings and TableSchemas, a DataTableObjectEncryption list and its entity, whose
' schema marks Pin (an Integer) and Note (a String, with its own key) as encrypted.

Public NotInheritable Class SecretDataSet
    Inherits BaseDataSet

    ''' <summary>
    ''' This single shared instance is the data set that every list returns from its DataSet
    ''' property, so one SetConnection call serves them all.
    ''' </summary>
    Public Shared ReadOnly Instance As New SecretDataSet
    ''' <summary>
    ''' The schemas are shared so that ReadSchema can serve the entity types' shared fields without
    ''' an instance.
    ''' </summary>
    Public Shared ReadOnly Schemas As New ResourceManager(GetType(SecretDataSet).Namespace & ".TableSchemas", GetType(SecretDataSet).Assembly)
    Private ReadOnly _sql As New ResourceManager(GetType(SecretDataSet).Namespace & ".SqlStrings", GetType(SecretDataSet).Assembly)

    ''' <summary>
    ''' ReadSchema builds an empty table named by the resource key and fills its columns from the
    ''' XML schema text stored under that key.
    ''' </summary>
    Public Shared Function ReadSchema(name As String) As DataTable
        Dim schema As New DataTable(name)
        schema.ReadXmlSchema(New StringReader(Schemas.GetString(name)))
        Return schema
    End Function

    ''' <summary>
    ''' The base data set draws its SQL text from this manager.
    ''' </summary>
    Protected Overrides ReadOnly Property RMSqlStrings As ResourceManager
        Get
            Return _sql
        End Get
    End Property

    ''' <summary>
    ''' The same shared manager serves both the base class and ReadSchema.
    ''' </summary>
    Protected Overrides ReadOnly Property RMTableSchemas As ResourceManager
        Get
            Return Schemas
        End Get
    End Property

    ''' <summary>
    ''' Each data-access override below forwards unchanged to OdbcAdapter.
    ''' </summary>
    Protected Overrides Function LoadFromTable(dt As DataTable, sql As String, conn As Object, tx As Object, missingSchemaAction As MissingSchemaAction, acceptChanges As Boolean) As DataTable
        Return OdbcAdapter.LoadFromTable(dt, sql, conn, tx, missingSchemaAction, acceptChanges)
    End Function

    Protected Overrides Function LoadFromTable(ds As DataSet, tableName As String, sql As String, conn As Object, tx As Object, missingSchemaAction As MissingSchemaAction, acceptChanges As Boolean) As DataSet
        Return OdbcAdapter.LoadFromTable(ds, tableName, sql, conn, tx, missingSchemaAction, acceptChanges)
    End Function

    Protected Overrides Function StoreTable(dataTable As DataTable, sql As String, conflictOption As ConflictOption, conn As Object, tx As Object, sourceIdx As Integer) As Boolean
        Return OdbcAdapter.StoreTable(dataTable, sql, conflictOption, conn, tx, sourceIdx)
    End Function

    Protected Overrides Function ExecuteNonQuery(sqlStr As String, conn As Object, tx As Object, commandTimeout As Integer) As Integer
        ' DirectCast passes Nothing through for a missing transaction. A connection or transaction
        ' of another type fails with InvalidCastException.
        Return OdbcAdapter.ExecuteNonQuery(sqlStr, DirectCast(conn, OdbcConnection), DirectCast(tx, OdbcTransaction), commandTimeout)
    End Function

    Protected Overrides Function ExecuteScalar(sqlStr As String, conn As Object, tx As Object, commandTimeout As Integer) As Object
        Return OdbcAdapter.ExecuteScalar(sqlStr, DirectCast(conn, OdbcConnection), DirectCast(tx, OdbcTransaction), commandTimeout)
    End Function
End Class

' The lists over SecretDataSet; each names its table in its own metadata.
Public MustInherit Class SecretDataSetList(Of T As {DataRowObjectEncryption, New})
    Inherits DataTableObjectEncryption(Of T)

    ''' <summary>
    ''' The list is built with the base constructor's Nothing and False arguments; its data set and
    ''' connection come from the overridden properties below.
    ''' </summary>
    Public Sub New()
        MyBase.New(Nothing, Nothing, Nothing, False, False)
    End Sub

    Protected Overrides ReadOnly Property DataSet As BaseDataSet
        Get
            Return SecretDataSet.Instance
        End Get
    End Property

    ''' <summary>
    ''' The connection is read from the data set on each access, so it follows the SetConnection
    ''' call that CreateTable makes before any list is used.
    ''' </summary>
    Protected Overrides ReadOnly Property Connection As Object
        Get
            Return DataSet.Connection
        End Get
    End Property
End Class

''' <summary>
''' DataTableName "Secrets" is also the schema key that Secret reads.
''' </summary>
<EntityClassMetadata(TableName:="t023_secrets", DataTableName:="Secrets")>
Public Class Secrets
    Inherits SecretDataSetList(Of Secret)
End Class

''' <summary>
''' Serializable is needed for the BinaryFormatter round trip in the encryption test.
''' </summary>
<Serializable>
Public Class Secret
    Inherits DataRowObjectEncryption

    ''' <summary>
    ''' The schema is read once, when the type is first used, and every Secret shares it.
    ''' </summary>
    Private Shared ReadOnly _schema As DataTable = SecretDataSet.ReadSchema("Secrets")

    Protected Overrides ReadOnly Property TableSchema As DataTable
        Get
            Return _schema
        End Get
    End Property

    Public Property Label As String
        Get
            Return GetRowValue(Of String)("Label")
        End Get
        Set(value As String)
            SetRowValue("Label", value)
        End Set
    End Property

    ''' <summary>
    ''' Pin is an Integer on the entity, yet the test stores it in a VARCHAR column.
    ''' </summary>
    Public Property Pin As Integer
        Get
            Return GetRowValue(Of Integer)("Pin")
        End Get
        Set(value As Integer)
            SetRowValue("Pin", value)
        End Set
    End Property

    Public Property Note As String
        Get
            Return GetRowValue(Of String)("Note")
        End Get
        Set(value As String)
            SetRowValue("Note", value)
        End Set
    End Property

    ''' <summary>
    ''' Due is also kept in a VARCHAR column, which is why the test checks how the date reads back
    ''' under another culture.
    ''' </summary>
    Public Property Due As Date
        Get
            Return GetRowValue(Of Date)("Due")
        End Get
        Set(value As Date)
            SetRowValue("Due", value)
        End Set
    End Property

    ''' <summary>
    ''' Every entity state is accepted here.
    ''' </summary>
    Protected Overrides Function Validating() As Boolean
        Return True
    End Function
End Class

' A list whose Id column is itself encrypted, so DataTableObjectEncryption numbers its rows.
<EntityClassMetadata(TableName:="t023_codes", DataTableName:="Codes")>
Public Class Codes
    Inherits SecretDataSetList(Of Code)
End Class

Public Class Code
    Inherits DataRowObjectEncryption

    Private Shared ReadOnly _schema As DataTable = SecretDataSet.ReadSchema("Codes")

    Protected Overrides ReadOnly Property TableSchema As DataTable
        Get
            Return _schema
        End Get
    End Property

    ''' <summary>
    ''' Id has no setter, so its value must come from the list, as the empty-list test shows.
    ''' </summary>
    Public ReadOnly Property Id As Integer
        Get
            Return GetRowValue(Of Integer)("Id")
        End Get
    End Property

    Protected Overrides Function Validating() As Boolean
        Return True
    End Function
End Class

''' <summary>
''' Runs against the MariaDB database named by IXTELIX_TEST_ODBC (see .ci/db).
''' </summary>
Public Class EncryptionTests

    ''' <summary>
    ''' ConnStr is Nothing when the environment variable is not set.
    ''' </summary>
    Private Shared ReadOnly ConnStr As String = Environment.GetEnvironmentVariable("IXTELIX_TEST_ODBC")

    ''' <summary>Creates the table anew and points SecretDataSet at the database.</summary>
    Private Shared Sub CreateTable(name As String, columns As String)
        ' The connection is passed closed; the OdbcAdapter test shows that ExecuteNonQuery opens
        ' such a connection and closes it again.
        Using conn As New OdbcConnection(ConnStr)
            OdbcAdapter.ExecuteNonQuery($"DROP TABLE IF EXISTS [{name}]", conn, Nothing)
            OdbcAdapter.ExecuteNonQuery($"CREATE TABLE [{name}] ({columns})", conn, Nothing)
        End Using
        ' SetConnection points the shared SecretDataSet.Instance at the database. Each list then
        ' reaches it through its DataSet property.
        Assert.True(SecretDataSet.Instance.SetConnection(ProviderName.Odbc, ConnStr, Nothing))
    End Sub

    <Fact>
    Public Sub EncryptedColumnsAreStoredEncodedAndReadBackEqual()
        ' Pin, Note and Due are text columns so that they can hold the encoded values.
        CreateTable("t023_secrets", "[Id] INT AUTO_INCREMENT PRIMARY KEY, [Label] VARCHAR(50), [Pin] VARCHAR(100), [Note] VARCHAR(200), [Due] VARCHAR(200)")

        Dim list As New Secrets()
        Dim item = list.AddNew()
        item.Label = "Tresor"
        item.Pin = 4711
        item.Note = "geheim"
        item.Due = New Date(2020, 5, 1, 13, 0, 0)
        Assert.True(list.Save())

        Using conn As New OdbcConnection(ConnStr)
            ' The raw row is read past the entity. Passing Nothing as the table makes
            ' LoadFromTable return a new table.
            Dim stored = OdbcAdapter.LoadFromTable(Nothing, "SELECT [Label], [Pin], [Note] FROM [t023_secrets]", conn, Nothing, MissingSchemaAction.Add, True).Rows(0)
            Assert.Equal("Tresor", stored("Label"))
            ' The Pin column holds something other than the plain number.
            Assert.NotEqual("4711", stored("Pin"))
            Assert.DoesNotContain("geheim", CStr(stored("Note")))
            ' The stored Note is the encoded form, and Text.Crypting.Decode turns it back into the
            ' plain text.
            Assert.Equal("geheim", Text.Crypting.Decode(CStr(stored("Note"))))
        End Using

        Dim reloaded As New Secrets()
        ' A new list filled by Requery reads the rows from the database, so the values below were
        ' decoded on load and are not cached from the first list.
        reloaded.Requery()
        Assert.Equal(4711, reloaded(0).Pin)
        Assert.Equal("geheim", reloaded(0).Note)
        Assert.Equal("Tresor", reloaded(0).Label)
        ' An entity serializes with its settings cache filled by a field access.
        Using stream As New MemoryStream()
            Dim formatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter()
            ' This Secret is never saved; it only shows that the entity survives serialization
            ' with its Note intact.
            formatter.Serialize(stream, New Secret With {.Note = "geheim"})
            stream.Position = 0
            Assert.Equal("geheim", DirectCast(formatter.Deserialize(stream), Secret).Note)
        End Using

        ' Written with the invariant culture, the date reads back the same in a day-first culture.
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        ' Under de-DE a date written month-first as 05/01/2020 would read as 5 January. Reading
        ' back 1 May shows the value is parsed with the invariant culture.
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Assert.Equal(New Date(2020, 5, 1, 13, 0, 0), reloaded(0).Due)
        Finally
            ' The thread's culture is restored in Finally so that later tests on the thread keep
            ' their own culture.
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub

    <Fact>
    Public Sub TheFirstRowOfAnEmptyListGetsEncryptedIdOne()
        ' Id is a text primary key with no auto-increment, so the list itself must supply each
        ' encrypted number.
        CreateTable("t023_codes", "[Id] VARCHAR(100) PRIMARY KEY")

        Dim list As New Codes()
        ' The first row of the empty list gets Id 1 and the next gets 2. EndEdit commits each row
        ' to the list; nothing is saved to the database.
        For expected = 1 To 2
            Dim item = list.AddNew()
            item.EndEdit()
            Assert.Equal(expected, item.Id)
        Next
    End Sub

End Class
