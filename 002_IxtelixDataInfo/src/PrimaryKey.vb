''' <summary>
''' Holds one row of primary-key metadata: a constraint name, its table, a single column name and a
''' CompositeKey integer, with the database type passed to the BaseDBObject constructor. There is
''' only one column name per instance, so describing a key over several columns takes several
''' instances.
''' </summary>
Public Class PrimaryKey
    Inherits BaseDBObject

    Private _Name As String
    Private _TableName As String
    Private _ColumnName As String
    Private _CompositeKey As Integer

    Public Sub New(ByVal dbAppType As DBAppType)
        MyBase.New(dbAppType)
    End Sub

    Public Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property

    Public Property TableName() As String
        Get
            Return _TableName
        End Get
        Set(ByVal Value As String)
            _TableName = Value
        End Set
    End Property

    Public Property ColumnName() As String
        Get
            Return _ColumnName
        End Get
        Set(ByVal Value As String)
            _ColumnName = Value
        End Set
    End Property

    Public Property CompositeKey() As Integer
        Get
            Return _CompositeKey
        End Get
        Set(ByVal Value As Integer)
            _CompositeKey = Value
        End Set
    End Property
End Class
