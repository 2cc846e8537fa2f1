' Holds one database connection profile of a profile file, with every setting kept as a named
' value through the base class's GetData/SetData calls and read back with the fallback given in
' each getter. The owning CesFile supplies the partner used to filter the database-type list and
' the sibling profiles used to keep one default per product. Connection strings are built on
' demand: SqlNative goes through SqlConnectionStringBuilder, and every other type first tries to
' register an ODBC DSN named after the profile and then returns a DSN-based string. Change hooks
' rebuild dependent lists, fill default credentials and clear competing defaults.
Option Strict On
Option Explicit On
Imports System.Drawing
Imports System.Runtime.CompilerServices
Imports Ixtelix.Coding
Imports Ixtelix.Core
Imports Ixtelix.Data
Imports Ixtelix.Data.Core
Public Class CesProfile

    Inherits EditableObjectExtended

    Implements IComboBoxSource

    ''' <summary>
    ''' Lazily built by ProductList and not part of the stored values.
    ''' </summary>
    Private _productList As CboItems
    ''' <summary>
    ''' Built lazily by DatabaseList and rebuilt whenever ProductId changes, so it always matches
    ''' the current product.
    ''' </summary>
    Private _databaseList As CboItems
    Private _testlogs As TestLogs
    Private ReadOnly _cesFile As CesFile

    ''' <summary>
    ''' A profile cannot exist without its owning file, because DatabaseList, Save and the default
    ''' handling all read it.
    ''' </summary>
    Friend Sub New(cesFile As CesFile)

        If (cesFile Is Nothing) Then Throw New ArgumentNullException(NameOf(cesFile))
        _cesFile = cesFile
        ' Seeds the format version and the ODBC connection type; Version can later be changed only
        ' through the Friend SetVersion.
        SetData("Version", 600)
        SetData("ConnectionType", ConnectionType.SqlOdbc)

    End Sub

    Public ReadOnly Property ProductList As CboItems
        Get
            If _productList Is Nothing Then
                ' The list is built from the Products enum type, so every enum member appears as
                ' an entry.
                _productList = New CboItems(GetType(Products))
            End If
            Return _productList
        End Get
    End Property

    Public ReadOnly Property DatabaseList As CboItems
        Get
            If _databaseList Is Nothing Then
                ' Only database types offered for the file's partner and the current product are
                ' listed, with DatabaseType.Unknown as the placeholder entry.
                _databaseList = New CboItems(GetDBListPerPartnerAndProduct(CesFile.ProductPartner, ProductId), DatabaseType.Unknown, "<Bitte einen DB-Typ wählen>")
            End If
            Return _databaseList
        End Get
    End Property
    Public ReadOnly Property Version As Integer
        Get
            Return GetData(Of Integer)("Version", 0)
        End Get
    End Property
    Public Property Name As String
        Get
            Return GetData(Of String)("Name", "")
        End Get
        Set(value As String)
            SetData("Name", value)
        End Set
    End Property

    Public Property IsDefault As Boolean
        Get
            Return GetData(Of Boolean)("IsDefault", False)
        End Get
        Set(value As Boolean)
            SetData("IsDefault", value)
        End Set
    End Property

    Public Property ConnectionType As ConnectionType
        Get
            ' A fallback of Nothing yields the enum's zero value when no connection type is
            ' stored.
            Return GetData(Of ConnectionType)("ConnectionType", Nothing)
        End Get
        Set(value As ConnectionType)
            SetData("ConnectionType", value)
        End Set
    End Property
    Public ReadOnly Property ProviderName As ProviderName
        Get
            ' SqlOdbc maps to the ODBC provider and SqlNative to SqlClient; any other stored value
            ' gives Unknown.
            Select Case ConnectionType
                Case ConnectionType.SqlOdbc
                    Return ProviderName.SqlOdbc
                Case ConnectionType.SqlNative
                    Return ProviderName.SqlClient
                Case Else
                    Return ProviderName.Unknown
            End Select
        End Get
    End Property
    Public Property DBType As DatabaseType
        Get
            Return GetData(Of DatabaseType)("DBType", Nothing)
        End Get
        Set(value As DatabaseType)
            SetData("DBType", value)
        End Set
    End Property
    Public Property ProductId As Products
        Get
            Return GetData(Of Products)("ProductId", Nothing)
        End Get
        Set(value As Products)
            SetData("ProductId", value)
        End Set
    End Property
    Public ReadOnly Property ProductName As String
        Get
            Select Case ProductId
                Case Products.Anbu
                    Return ApiStrings.ProdNameAnbu
                Case Products.Kore
                    Return ApiStrings.ProdNameKore
                Case Products.DBInterface
                    Return ApiStrings.ProdNameDBInterfaces
                Case Else
                    Return ApiStrings.ProdNameUnkown
            End Select
        End Get
    End Property
    Public Property CanCreateDB As Boolean
        Get
            Return GetData(Of Boolean)("CanCreateDB", False)
        End Get
        Set(value As Boolean)
            SetData("CanCreateDB", value)
        End Set
    End Property
    ''' <summary>
    ''' Shadows the base Status, so code holding the profile through a base-class reference does not
    ''' reach this stored value.
    ''' </summary>
    Public Shadows Property Status As StatusType
        Get
            Return GetData(Of StatusType)("Status", Nothing)
        End Get
        Set(value As StatusType)
            SetData("Status", value)
        End Set
    End Property
    Public ReadOnly Property StatusImage As Bitmap
        Get
            ' Successfully shows a check mark and Failed a cancel symbol; unset or other states
            ' fall back to the minus symbol.
            Select Case Status
                Case StatusType.Successfully
                    Return My.Resources.Symbols.Checked_48
                Case StatusType.Failed
                    Return My.Resources.Symbols.Cancel_48
                Case Else
                    Return My.Resources.Symbols.Minus_Filled_50
            End Select
        End Get
    End Property
    Public ReadOnly Property TestLogs As TestLogs
        Get
            ' Created on first access and kept in memory only, outside the stored values.
            If _testlogs Is Nothing Then
                _testlogs = New TestLogs()
            End If
            Return _testlogs
        End Get
    End Property
    Public Property DBServerName As String
        Get
            Return GetData(Of String)("DBServerName", "")
        End Get
        Set(value As String)
            SetData("DBServerName", value)
        End Set
    End Property
    Public Property DBServerMachine As String
        Get
            Return GetData(Of String)("DBServerMachine", "")
        End Get
        Set(value As String)
            SetData("DBServerMachine", value)
        End Set
    End Property
    Public Property DBName As String
        Get
            Return GetData(Of String)("DBName", "")
        End Get
        Set(value As String)
            SetData("DBName", value)
        End Set
    End Property
    Public Property DBUser As String
        Get
            Return GetData(Of String)("DBUser", "")
        End Get
        Set(value As String)
            SetData("DBUser", value)
        End Set
    End Property
    Public Property DBPassword As String
        Get
            Return GetData(Of String)("DBPassword", "")
        End Get
        Set(value As String)
            SetData("DBPassword", value)
        End Set
    End Property
    Public Property TrustedConnection As Boolean
        Get
            Return GetData(Of Boolean)("TrustedConnection", False)
        End Get
        Set(value As Boolean)
            SetData("TrustedConnection", value)
        End Set
    End Property
    Public Property AutoCommit As Boolean
        Get
            Return GetData(Of Boolean)("AutoCommit", False)
        End Get
        Set(value As Boolean)
            SetData("AutoCommit", value)
        End Set
    End Property
    Public Property AnyIsNetworkClient As Boolean
        Get
            Return GetData(Of Boolean)("AnyIsNetworkClient", False)
        End Get
        Set(value As Boolean)
            SetData("AnyIsNetworkClient", value)
        End Set
    End Property
    Public Property AnyNetworkClientOptions As String
        Get
            Return GetData(Of String)("AnyNetworkClientOptions", "")
        End Get
        Set(value As String)
            SetData("AnyNetworkClientOptions", value)
        End Set
    End Property
    Public Property DBPath As String
        Get
            Return GetData(Of String)("DBPath", "")
        End Get
        Set(value As String)
            SetData("DBPath", value)
        End Set
    End Property
    Public Property BabPath As String
        Get
            Return GetData(Of String)("BabPath", "")
        End Get
        Set(value As String)
            SetData("BabPath", value)
        End Set
    End Property
    Public Property ReportsPath As String
        Get
            Return GetData(Of String)("ReportsPath", "")
        End Get
        Set(value As String)
            SetData("ReportsPath", value)
        End Set
    End Property

    Public ReadOnly Property ConnectionString As String
        Get
            ' Throws ArgumentException when the database name is blank, or when user or password
            ' is blank and TrustedConnection is not set.
            Return GetConnectionString(DBUser, DBPassword, DBName)
        End Get
    End Property
    Public ReadOnly Property CboDisplayMember As String Implements IComboBoxSource.CboDisplayMember
        Get
            ' Shows the profile name, or the base type text when the name is blank.
            Return ToString()
        End Get
    End Property
    Public ReadOnly Property CboValueMember As Object Implements IComboBoxSource.CboValueMember
        Get
            ' The profile itself is the combo value, so a selection hands back the whole object.
            Return Me
        End Get
    End Property
    Public ReadOnly Property CesFile As CesFile
        Get
            Return _cesFile
        End Get
    End Property

    Friend WriteOnly Property SetVersion As Integer
        Set(value As Integer)
            SetData("Version", value)
        End Set
    End Property
    Public Overrides Function ToString() As String
        ' A blank or whitespace name falls back to the base representation, so combo entries are
        ' never empty.
        If String.IsNullOrWhiteSpace(Name) Then
            Return MyBase.ToString()
        Else
            Return Name
        End If
    End Function
    Friend Sub Save()
        If CesFile IsNot Nothing Then
            ' The pending edit is closed and accepted before the whole owning file is written, so
            ' the saved file holds the current values.
            EndEdit()
            AcceptChanges()
            CesFile.Save()
        End If
    End Sub
    ''' <summary>
    ''' Example: DBPath "C:\Data" and DBName "Ledger" give "C:\Data\Ledger.db"; a DBName "Ledger.DB"
    ''' is kept unchanged because the suffix test ignores case. Either value blank gives "".
    ''' </summary>
    Friend Function GetAnyDBFullPath() As String
        If String.IsNullOrWhiteSpace(DBPath) Then Return ""
        If String.IsNullOrWhiteSpace(DBName) Then Return ""
        If DBName.EndsWith(".db", StringComparison.CurrentCultureIgnoreCase) Then
            Return System.IO.Path.Combine(DBPath, DBName)
        Else
            Return System.IO.Path.Combine(DBPath, DBName & ".db")
        End If
    End Function
    Friend Function GetAnyDBLogFullPath() As String
        Dim dbf As String = GetAnyDBFullPath()
        If String.IsNullOrWhiteSpace(dbf) Then Return ""
        ' The log always goes into DBPath with the database file's base name, e.g.
        ' "C:\Data\Ledger.db" gives "C:\Data\Ledger.log"; no database path gives "".
        Return System.IO.Path.Combine(DBPath, System.IO.Path.GetFileNameWithoutExtension(dbf) & ".log")
    End Function
    ''' <summary>
    ''' User and password are required only without TrustedConnection, and the name is always
    ''' required. SqlNative uses the SqlClient form; every other connection type, including an unset
    ''' one, goes the ODBC route.
    ''' </summary>
    Friend Function GetConnectionString(dbUser As String, dbPassword As String, dbName As String) As String
        If Not TrustedConnection AndAlso String.IsNullOrWhiteSpace(dbUser) Then Throw New ArgumentException("Kein DB-User angegeben!", NameOf(dbUser))
        If Not TrustedConnection AndAlso String.IsNullOrWhiteSpace(dbPassword) Then Throw New ArgumentException("Kein DB-Passwort angegeben!", NameOf(dbPassword))
        If String.IsNullOrWhiteSpace(dbName) Then Throw New ArgumentException("Kein DBName angegeben!", NameOf(dbName))
        Select Case ConnectionType
            Case ConnectionType.SqlNative
                Return GetSqlClientConnectionString(dbUser, dbPassword, dbName)
            Case Else
                Return GetODBCConnectionString(dbUser, dbPassword, dbName)
        End Select
    End Function
    Private Function GetSqlClientConnectionString(dbUser As String, dbPassword As String, dbName As String) As String
        ' Repeats the caller's checks so this builder raises the same ArgumentException when
        ' called directly.
        If Not TrustedConnection AndAlso String.IsNullOrWhiteSpace(dbUser) Then Throw New ArgumentException("Kein DB-User angegeben!", NameOf(dbUser))
        If Not TrustedConnection AndAlso String.IsNullOrWhiteSpace(dbPassword) Then Throw New ArgumentException("Kein DB-Passwort angegeben!", NameOf(dbPassword))
        If String.IsNullOrWhiteSpace(dbName) Then Throw New ArgumentException("Kein DBName angegeben!", NameOf(dbName))
        Dim builder As New SqlClient.SqlConnectionStringBuilder
        ' The server comes from DBServerName, while the catalog comes from the dbName argument,
        ' which may differ from the stored DBName.
        builder.DataSource = DBServerName
        ' Integrated security leaves out user and password. Example: server "SRV", catalog
        ' "Ledger", trusted gives "Data Source=SRV;Initial Catalog=Ledger;Integrated
        ' Security=True".
        If TrustedConnection Then
            builder.IntegratedSecurity = True
        Else
            builder.IntegratedSecurity = False
            builder.UserID = dbUser
            builder.Password = dbPassword
        End If
        builder.InitialCatalog = dbName
        Return builder.ConnectionString
    End Function
    Private Function GetODBCConnectionString(dbUser As String, dbPassword As String, dbName As String) As String
        If Not TrustedConnection AndAlso String.IsNullOrWhiteSpace(dbUser) Then Throw New ArgumentException("Kein DB-User angegeben!", NameOf(dbUser))
        If Not TrustedConnection AndAlso String.IsNullOrWhiteSpace(dbPassword) Then Throw New ArgumentException("Kein DB-Passwort angegeben!", NameOf(dbPassword))
        If String.IsNullOrWhiteSpace(dbName) Then Throw New ArgumentException("Kein DBName angegeben!", NameOf(dbName))
        ' Registers the DSN as a side step; its Boolean result is not used, and the string below
        ' is returned either way.
        CreateODBCConnection(dbName)
        Dim builder As New Odbc.OdbcConnectionStringBuilder
        ' The DSN name is the profile Name, so dbName reaches the server only through the DSN
        ' registered above.
        builder("Dsn") = Name
        ' With TrustedConnection set, no uid/pwd pair is added and the string carries only the
        ' DSN.
        If Not TrustedConnection Then
            builder("uid") = dbUser
            builder("pwd") = dbPassword
        End If
        Return builder.ConnectionString
    End Function
    Private Function CreateODBCConnection(dbName As String) As Boolean
        If String.IsNullOrWhiteSpace(dbName) Then Throw New ArgumentException("Kein DBName angegeben!", NameOf(dbName))
        Dim result As Boolean = False
        Dim driverName As String = GetOdbcDriver()
        ' Returns False without touching the DSN when no driver is known for the database type or
        ' its registry entry is missing.
        If String.IsNullOrWhiteSpace(driverName) Then Return result
        If Not Data.OdbcDataSources.ExistOdbcDriver(driverName) Then Return result
        Dim dbFileName As String = ""
        ' Only SqlAnywhere passes a database file path from GetAnyDBFullPath; every other type
        ' goes through the MS SQL route with an empty file name.
        If DBType = DatabaseType.SqlAnywhere Then
            dbFileName = GetAnyDBFullPath()
            result = Data.OdbcDataSources.CreateSqlAnywhereOdbcDsn(Name, driverName, DBServerName, dbName, dbFileName, TrustedConnection, GetOdbcDescription(), True, True)
        Else
            result = Data.OdbcDataSources.CreateMsSqlOdbcDsn(Name, driverName, DBServerName, dbName, dbFileName, TrustedConnection, GetOdbcDescription())
        End If
        Return result
    End Function
    Friend Function GetOdbcDriver() As String
        Select Case DBType
            Case DatabaseType.SqlAnywhere
                Return OdbcDriverSettings.GetAnywhereDriverName
            ' These types get no driver name, which makes CreateODBCConnection skip DSN creation
            ' for them.
            Case DatabaseType.Oracle73, DatabaseType.Oracle81, DatabaseType.Topal, DatabaseType.MSSQLCompact, DatabaseType.Mirus
                Return Nothing
            Case Else
                ' All remaining types, including unset ones, use the SQL Server driver name from
                ' the registry.
                Return OdbcDriverSettings.GetSqlDriverName
        End Select
    End Function
    Friend Function GetOdbcDescription() As String
        ' Builds the DSN description text from the product; an unrecognised product gives a
        ' generic text.
        Select Case ProductId
            Case Products.Anbu
                Return "Connection to Asset Accounting (COLUMNA)"
            Case Products.Kore
                Return "Connection to Cost Accounting (OBOLUS)"
            Case Products.DBInterface
                Return "Connection to cost accounting db interface"
            Case Else
                Return "Unknown Connection"
        End Select
    End Function
    Protected Overrides Function Validating() As Boolean
        ' No validation rules are enforced at this level, so every edit passes.
        Return True
    End Function

    Protected Overrides Sub OnPropertyChanged(<CallerMemberName> Optional propertyName As String = Nothing)
        MyBase.OnPropertyChanged(propertyName)
        Select Case propertyName
            Case "ProductId"
                ' The database list depends on the product, so it is rebuilt first and the
                ' dependent properties are then announced.
                _databaseList = New CboItems(GetDBListPerPartnerAndProduct(CesFile.ProductPartner, ProductId), DatabaseType.Unknown, "<Bitte einen DB-Typ wählen>")
                OnPropertyChanged("DatabaseList")
                OnPropertyChanged("DBType")
                OnPropertyChanged("ProductName")

                'SECONDARY PROPERTIES
                If IsNew AndAlso _cesFile.DefaultProfile(ProductId) Is Nothing Then
                    IsDefault = True
                End If

            Case "DBType"
                ' Choosing SqlAnywhere overwrites user and password with the module defaults;
                ' other types leave the credentials untouched.
                If DBType = DatabaseType.SqlAnywhere Then
                    DBUser = DEFAULTANYDBUSER
                    DBPassword = DEFAULTANYDBPASSWORD
                End If

            Case "Status"
                ' StatusImage is derived from Status, so bound views are told to reload it.
                OnPropertyChanged("StatusImage")
        End Select
    End Sub
    Protected Overrides Sub OnPropertyChanging(<CallerMemberName> Optional propertyName As String = Nothing)
        MyBase.OnPropertyChanging(propertyName)
        ' Before any IsDefault change, every profile in the owning file with the same product that
        ' is currently default is reset. After the change only this profile can be the product's
        ' default.
        If propertyName = "IsDefault" AndAlso CesFile IsNot Nothing Then

            ' The shared flag's earlier value is saved and restored, so the resets inside the loop
            ' run with RaiseChangedEvents off.
            Dim default_ As Boolean = EditableObject.RaiseChangedEvents
            EditableObject.RaiseChangedEvents = False

            For Each itm In CesFile.Profiles
                If itm.ProductId = ProductId AndAlso itm.IsDefault = True Then
                    itm.IsDefault = False
                End If
            Next

            EditableObject.RaiseChangedEvents = default_

            ' One binding reset on the profile list replaces the change notices held back during
            ' the loop.
            CesFile.Profiles.ResetBindings()
        End If
    End Sub

#Region "IEquatable"
    Public Overrides Function Equals(obj As Object) As Boolean
        ' Only profiles of exactly the same runtime type can be equal, and only Name is compared,
        ' ignoring case; all other settings are ignored.
        If obj Is Nothing OrElse Not Me.GetType().Equals(obj.GetType()) Then Return False
        Dim other As CesProfile = DirectCast(obj, CesProfile)
        Return String.Equals(Name, other.Name, StringComparison.InvariantCultureIgnoreCase)
    End Function
    Public Overrides Function GetHashCode() As Integer
        ' Upper-casing with the invariant culture keeps the hash in step with Equals, so "Main"
        ' and "MAIN" hash alike.
        Return Name.ToUpperInvariant().GetHashCode()
    End Function
    Public Shared Overloads Operator =(obj1 As CesProfile, obj2 As CesProfile) As Boolean

        ' Nothing on the left is equal only to Nothing on the right.
        If obj1 Is Nothing Then Return obj2 Is Nothing

        ' A non-Nothing left side compared with Nothing returns False through Equals.
        Return obj1.Equals(obj2)
    End Operator
    Public Shared Overloads Operator <>(obj1 As CesProfile, obj2 As CesProfile) As Boolean

        ' Mirrors the equality operator: Nothing differs from everything except Nothing.
        If obj1 Is Nothing Then Return obj2 IsNot Nothing

        Return Not obj1.Equals(obj2)
    End Operator
#End Region

End Class
