Imports Ixtelix.Data
Imports Ixtelix.Data.Encryption

''' <summary>
''' Base class for the tables of row type T that belong to a manager. Every instance is bound to the
''' single dataset returned by LicCheckMngrDataSet.GetInstance.
''' </summary>
Public MustInherit Class Table(Of T As {New, DataRowObject(Of TManager)}, TManager)
    Inherits DataTableObject(Of T, TManager)

    Protected Sub New(manager As TManager)
        MyBase.New(manager, Nothing, Nothing, Nothing, False, False)
    End Sub

    Protected Sub New(manager As TManager, noLoadData As Boolean)
        MyBase.New(manager, Nothing, Nothing, Nothing, noLoadData, False)
    End Sub

    Protected Sub New(manager As TManager, dbArgs() As Object, filterExpression As String, sort As String)
        MyBase.New(manager, dbArgs, filterExpression, sort, False, False)
    End Sub

    Protected Sub New(manager As TManager, getList As Func(Of IEnumerable(Of T)), sort As String, sourceList As DataTableObject(Of T))
        MyBase.New(manager, getList, sort, sourceList)
    End Sub

    Protected Overrides ReadOnly Property Connection As Object
        Get
            Return DataSet.Connection
        End Get
    End Property

    Protected Overrides ReadOnly Property DataSet As BaseDataSet
        Get
            Return LicCheckMngrDataSet.GetInstance
        End Get
    End Property

End Class

''' <summary>
''' Same as Table, for rows whose columns are encrypted as the table schema says.
''' </summary>
Public MustInherit Class TableEncryption(Of T As {New, DataRowObjectEncryption(Of TManager)}, TManager)
    Inherits DataTableObjectEncryption(Of T, TManager)

    Protected Sub New(manager As TManager)
        MyBase.New(manager, Nothing, Nothing, Nothing, False, False)
    End Sub

    Protected Sub New(manager As TManager, noLoadData As Boolean)
        MyBase.New(manager, Nothing, Nothing, Nothing, noLoadData, False)
    End Sub

    Protected Sub New(manager As TManager, dbArgs() As Object, filterExpression As String, sort As String)
        MyBase.New(manager, dbArgs, filterExpression, sort, False, False)
    End Sub

    Protected Sub New(manager As TManager, getList As Func(Of IEnumerable(Of T)), sort As String, sourceList As DataTableObject(Of T))
        MyBase.New(manager, getList, sort, sourceList)
    End Sub

    Protected Overrides ReadOnly Property Connection As Object
        Get
            Return DataSet.Connection
        End Get
    End Property

    Protected Overrides ReadOnly Property DataSet As BaseDataSet
        Get
            Return LicCheckMngrDataSet.GetInstance
        End Get
    End Property

End Class

''' <summary>
''' Row of a TableEncryption. Which columns are encrypted comes from the schema of the row's data
''' table (EntityClassMetadata DataTableName) in LicCheckMngrDataSet.
''' </summary>
Public MustInherit Class RowEncryption(Of TManager)
    Inherits DataRowObjectEncryption(Of TManager)

    Private _tableSchema As DataTable

    Protected Overrides ReadOnly Property TableSchema As DataTable
        Get
            If _tableSchema Is Nothing Then
                _tableSchema = LicCheckMngrDataSet.GetInstance.GetTableSchema(Me.GetType.GetDataTableName)
            End If
            Return _tableSchema
        End Get
    End Property

End Class
