''' <summary>
''' Describes one column from database schema metadata: where it sits (catalog, schema, table), its
''' position, default, nullability, SQL type name with length and scale, identity flag and an Exists
''' flag. GetAtDataTypeInfo turns the SQL type name into an AtDataTypeInfo through
''' DataTypeConversion, using the database type held by BaseDBObject. Equality looks only at the
''' location and the name, so two instances that differ in type, default or nullability still
''' compare equal.
''' </summary>
Public Class ShemaColumn
    Inherits BaseDBObject

    Private _Catalog As String
    Private _Schema As String
    Private _TableName As String
    Private _ColumnName As String
    Private _ColumnPos As Integer
    Private _ColumnDefault As String
    Private _IsNullable As Boolean
    Private _DataType As String
    Private _MaxLength As Integer
    Private _Scale As Integer
    Private _IsIdentity As Boolean
    Private _Exists As Boolean

    Public Sub New(ByVal dbAppType As DBAppType)
        MyBase.New(dbAppType)
    End Sub

    Public Property Catalog() As String
        Get
            Return _Catalog
        End Get
        Set(ByVal Value As String)
            _Catalog = Value
        End Set
    End Property

    Public Property [Schema]() As String
        Get
            Return _Schema
        End Get
        Set(ByVal Value As String)
            _Schema = Value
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

    Public Property ColumnPos() As Integer
        Get
            Return _ColumnPos
        End Get
        Set(ByVal Value As Integer)
            _ColumnPos = Value
        End Set
    End Property

    Public Property ColumnDefault() As String
        Get
            Return _ColumnDefault
        End Get
        Set(ByVal Value As String)
            _ColumnDefault = Value
        End Set
    End Property

    Public Property IsNullable() As Boolean
        Get
            Return _IsNullable
        End Get
        Set(ByVal Value As Boolean)
            _IsNullable = Value
        End Set
    End Property

    Public Property DataType() As String
        Get
            Return _DataType
        End Get
        Set(ByVal Value As String)
            _DataType = Value
        End Set
    End Property

    Public Property MaxLength() As Integer
        Get
            Return _MaxLength
        End Get
        Set(ByVal Value As Integer)
            _MaxLength = Value
        End Set
    End Property

    Public Property Scale() As Integer
        Get
            Return _Scale
        End Get
        Set(ByVal Value As Integer)
            _Scale = Value
        End Set
    End Property

    Public Property IsIdentity() As Boolean
        Get
            Return _IsIdentity
        End Get
        Set(ByVal Value As Boolean)
            _IsIdentity = Value
        End Set
    End Property

    Public Property Exists() As Boolean
        Get
            Return _Exists
        End Get
        Set(ByVal Value As Boolean)
            _Exists = Value
        End Set
    End Property

    ''' <summary>
    ''' The type name, MaxLength and app type decide the converted type, and MaxLength and Scale are
    ''' also passed into the result's constructor.
    ''' </summary>
    Public Function GetAtDataTypeInfo() As AtDataTypeInfo
        Return New AtDataTypeInfo( _
                DataTypeConversion.ConvertSqlDataTypeToDataType(Me.DataType, Me.MaxLength, Me.DBAppType), Me.MaxLength, Me.Scale)
    End Function

    ''' <summary>
    ''' Lists and debug views show just the column name, which is Nothing until it is set.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return ColumnName
    End Function

    ''' <summary>
    ''' The runtime types must match exactly, so a subclass instance never equals a base instance.
    ''' Catalog, schema, table and column are then compared ignoring case under the current culture,
    ''' so "dbo"/"Orders"/"ID" equals "DBO"/"orders"/"id", and two Nothing parts count as equal.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If obj Is Nothing OrElse Not Me.GetType().Equals(obj.GetType()) Then
            Return False
        End If
        Dim other As ShemaColumn
        other = DirectCast(obj, ShemaColumn)
        If Not String.Equals(Catalog, other.Catalog, StringComparison.CurrentCultureIgnoreCase) Then
            Return False
        End If
        If Not String.Equals([Schema], other.[Schema], StringComparison.CurrentCultureIgnoreCase) Then
            Return False
        End If
        If Not String.Equals(TableName, other.TableName, StringComparison.CurrentCultureIgnoreCase) Then
            Return False
        End If
        If Not String.Equals(ColumnName, other.ColumnName, StringComparison.CurrentCultureIgnoreCase) Then
            Return False
        End If
        Return True
    End Function

End Class
