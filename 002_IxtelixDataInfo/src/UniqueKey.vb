''' <summary>
''' Holds one row of unique-key metadata: a constraint name, its table and a single column name,
''' with the database type passed to BaseDBObject. It has only plain get and set properties, and
''' each instance covers one column.
''' </summary>
Public Class UniqueKey
    Inherits BaseDBObject

    Private _Name As String
    Private _TableName As String
    Private _ColumnName As String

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
End Class
