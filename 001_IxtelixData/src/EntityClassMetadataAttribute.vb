''' <summary>
''' At most once per type. Inherited lets a derived entity class use the metadata declared on its
''' base class.
''' </summary>
<AttributeUsage(AttributeTargets.Class Or AttributeTargets.Interface, AllowMultiple:=False, Inherited:=True)>
Public Class EntityClassMetadataAttribute
    Inherits Attribute

#Region " Felder "

    ''' <summary>
    ''' Without an explicit value, ConflictOption is OverwriteChanges in both constructors. The
    ''' parameterless one leaves TableName and DataTableName as Nothing, while the other leaves
    ''' DataTableName as an empty string, so readers meet both forms.
    ''' </summary>
    Private _TableName As String
    Private _DataTableName As String
    Private _ConflictOption As ConflictOption
    Private _FilteringOnServer As Boolean
    Private _DefaultSort As String

#End Region

#Region " Konstruktoren "

    ''' <summary>
    ''' Erzeugt eine neue Instanz der Metainformationen einer Entity-Klasse
    ''' </summary>
    Public Sub New()
        'constructor ohne Parameter ist wichtig, damit man im DBModel dieses Attribut nicht
        'angeben muss (mit leeren ()), wenn zB nur conflictOption angegeben werden möchte!
        ConflictOption = ConflictOption.OverwriteChanges
    End Sub

    ''' <summary>
    ''' Erzeugt eine neue Instanz der Metainformationen einer Entity-Klasse
    ''' </summary>
    ''' <param name="tableName">Name der Tabelle in der Datenbank</param>
    ''' <param name="dataTableName">Name der DataTable im untertypisierten DataSet</param>
    Public Sub New(ByVal tableName As String,
                  Optional ByVal dataTableName As String = "",
                  Optional ByVal conflictOption As ConflictOption = System.Data.ConflictOption.OverwriteChanges,
                  Optional ByVal filteringOnServer As Boolean = False,
                  Optional ByVal defaultSort As String = Nothing)

        ' No checks happen here; an empty or whitespace table name is stored as given.
        Me.TableName = tableName
        Me.DataTableName = dataTableName
        Me.ConflictOption = conflictOption
        Me.FilteringOnServer = filteringOnServer
        ' Nothing is the default here and stays distinct from an empty string.
        Me.DefaultSort = defaultSort

    End Sub

#End Region

#Region " öffentliche Eigenschaften "

    ''' <summary>
    ''' Name der Tabelle in der Datenbank
    ''' </summary>
    Public Property TableName() As String
        Get
            Return Me._TableName
        End Get
        Set(ByVal value As String)
            Me._TableName = value
        End Set
    End Property

    ''' <summary>
    ''' Name der DataTable im untertypisierten DataSet
    ''' </summary>
    Public Property DataTableName() As String
        Get
            Return Me._DataTableName
        End Get
        Set(ByVal value As String)
            Me._DataTableName = value
        End Set
    End Property

    ''' <summary>
    ''' Beim Update, welcher Wert soll überschrieben werden - ClientValue oder ServerValue ?
    ''' </summary>
    ''' <remarks>Standardmäßig werden die Client Werte in die Datenbank übertragen</remarks>
    Public Property ConflictOption() As ConflictOption
        Get
            Return Me._ConflictOption
        End Get
        Set(ByVal value As ConflictOption)
            Me._ConflictOption = value
        End Set
    End Property

    ''' <summary>
    ''' Ist der Inhalt der Felder in dieser Tabelle gefiltert (nicht ausreichend Berechtigungen, oder User möchte manche NICHT sehen)
    ''' </summary>
    Public Property FilteringOnServer() As Boolean
        Get
            Return Me._FilteringOnServer
        End Get
        Set(ByVal value As Boolean)
            Me._FilteringOnServer = value
        End Set
    End Property

    ''' <summary>
    ''' Soll bei SELECT TOP 500 die Anzahl innerhalb der Datenbank abgerufen werden? 
    ''' Wenn diese Klausel leer (NULL) ist, dann wird mit der Klausel TOP 500 immer die letzten 500 Datensätze geholt!
    ''' </summary>
    Public Property DefaultSort() As String
        Get
            Return Me._DefaultSort
        End Get
        Set(ByVal value As String)
            Me._DefaultSort = value
        End Set
    End Property

#End Region

End Class
