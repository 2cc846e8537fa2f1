''' <summary>
''' Describes how one entity property maps to a database field: the field name, its usage, maximum
''' length, format, search and filter flags, RTF, primary, unique and foreign key flags, and the
''' referenced key table and field. Each constructor leaves Usage at Editable unless a usage is
''' passed or set by name, and the full constructor rejects a foreign key that has no target.
''' IsReadOnly and IsRequired are computed from Usage and are not stored.
''' </summary>
<AttributeUsage(AttributeTargets.Property, AllowMultiple:=False, Inherited:=True)>
Public Class EntityMemberMetadataAttribute : Inherits Attribute

    Private _FieldName As String
    Private _Usage As Usage
    Private _MaxLength As Integer
    Private _Format As String
    Private _NoSearch As Boolean
    Private _NoFilter As Boolean
    Private _IsRtfText As Boolean
    Private _IsPrimaryKey As Boolean
    Private _IsUnique As Boolean
    Private _IsForeignKey As Boolean
    Private _PkTableName As String
    Private _PkFieldName As String

    Public Sub New()
        'constructor ohne Parameter ist wichtig, damit man im DBModel dieses Attribut nicht
        'angeben muss (mit leeren ()), wenn zB nur conflictOption angegeben werden möchte!
        Me.Usage = Usage.Editable
    End Sub

    ''' <summary>
    ''' Only the field name; the other values are given as named arguments (005 Favorite).
    ''' </summary>
    Public Sub New(ByVal fieldName As String)
        ' Chaining to the parameterless constructor is what sets Usage to Editable here; without
        ' it Usage would keep the enum's zero value. MaxLength stays 0 and Format stays Nothing
        ' unless they are given as named arguments.
        Me.New()
        Me.FieldName = fieldName
    End Sub

    Public Sub New(ByVal fieldName As String,
                   ByVal usage As Usage,
                   ByVal maxLength As Integer,
                   Optional ByVal format As String = "",
                   Optional ByVal noSearch As Boolean = False,
                   Optional ByVal noFilter As Boolean = False,
                   Optional ByVal isRtfText As Boolean = False,
                   Optional ByVal isPrimaryKey As Boolean = False,
                   Optional ByVal isUnique As Boolean = False,
                   Optional ByVal isForeignKey As Boolean = False,
                   Optional ByVal pkTableName As String = "",
                   Optional ByVal pkFieldName As String = "")
        MyBase.New()
        Me.Usage = Ixtelix.Data.Usage.Editable
        Me.FieldName = fieldName
        Me.Usage = usage
        Me.MaxLength = maxLength
        ' Format defaults to an empty string here, while the other two constructors leave it
        ' Nothing, so a missing format can arrive as either value.
        Me.Format = format
        Me.NoSearch = noSearch
        Me.NoFilter = noFilter
        Me.IsRtfText = isRtfText
        Me.IsPrimaryKey = isPrimaryKey
        Me.IsUnique = isUnique
        Me.IsForeignKey = isForeignKey
        ' The target check runs only in this constructor and only when isForeignKey is True. A
        ' blank or whitespace-only pkTableName or pkFieldName throws ArgumentException when the
        ' attribute is instantiated, which .NET does when the attribute is read through
        ' reflection.
        If isForeignKey Then
            If String.IsNullOrWhiteSpace(pkTableName) Then Throw New ArgumentException("Wenn isForeignKey dann darf pkTableName nicht leer sein!")
            If String.IsNullOrWhiteSpace(pkFieldName) Then Throw New ArgumentException("Wenn isForeignKey dann darf pkFieldName nicht leer sein!")
        End If
        ' Both names are stored as passed, even when isForeignKey is False.
        Me.PkTableName = pkTableName
        Me.PkFieldName = pkFieldName
    End Sub

#Region " Public "

    Public Property FieldName() As String
        Get
            Return Me._FieldName
        End Get
        Set(ByVal value As String)
            Me._FieldName = value
        End Set
    End Property

    Public Property Usage() As Usage
        Get
            Return Me._Usage
        End Get
        Set(ByVal value As Usage)
            Me._Usage = value
        End Set
    End Property

    Public Property MaxLength() As Integer
        Get
            Return Me._MaxLength
        End Get
        Set(ByVal value As Integer)
            Me._MaxLength = value
        End Set
    End Property

    Public Property Format() As String
        Get
            Return Me._Format
        End Get
        Set(ByVal value As String)
            Me._Format = value
        End Set
    End Property

    Public Property NoSearch() As Boolean
        Get
            Return Me._NoSearch
        End Get
        Set(ByVal value As Boolean)
            Me._NoSearch = value
        End Set
    End Property

    Public Property NoFilter() As Boolean
        Get
            Return Me._NoFilter
        End Get
        Set(ByVal value As Boolean)
            Me._NoFilter = value
        End Set
    End Property

    Public Property IsRtfText() As Boolean
        Get
            Return Me._IsRtfText
        End Get
        Set(ByVal value As Boolean)
            Me._IsRtfText = value
        End Set
    End Property

    Public Property IsPrimaryKey() As Boolean
        Get
            Return Me._IsPrimaryKey
        End Get
        Set(ByVal value As Boolean)
            Me._IsPrimaryKey = value
        End Set
    End Property

    Public Property IsUnique() As Boolean
        Get
            Return Me._IsUnique
        End Get
        Set(ByVal value As Boolean)
            Me._IsUnique = value
        End Set
    End Property

    ''' <summary>
    ''' Assigning this through the setter does not check PkTableName or PkFieldName.
    ''' </summary>
    Public Property IsForeignKey() As Boolean
        Get
            Return Me._IsForeignKey
        End Get
        Set(ByVal value As Boolean)
            Me._IsForeignKey = value
        End Set
    End Property

    Public Property PkTableName() As String
        Get
            Return Me._PkTableName
        End Get
        Set(ByVal value As String)
            Me._PkTableName = value
        End Set
    End Property

    Public Property PkFieldName() As String
        Get
            Return Me._PkFieldName
        End Get
        Set(ByVal value As String)
            Me._PkFieldName = value
        End Set
    End Property

    ''' <summary>
    ''' Derived from Usage: Usage.ReadOnly gives IsReadOnly True and IsRequired False,
    ''' Usage.Required gives the reverse, and Usage.Editable gives False for both, so the two can
    ''' never be True together.
    ''' </summary>
    Public ReadOnly Property IsReadOnly() As Boolean
        Get
            Return (Me.Usage = Ixtelix.Data.Usage.ReadOnly)
        End Get
    End Property

    Public ReadOnly Property IsRequired() As Boolean
        Get
            Return (Me.Usage = Ixtelix.Data.Usage.Required)
        End Get
    End Property

#End Region

End Class
