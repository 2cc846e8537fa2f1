''' <summary>
''' Holds the connection settings for a web-service endpoint: one UriBuilder carries scheme, host,
''' port, path and query, and a NetworkCredential carries the trimmed username and password. Setting
''' Url passes the string to the derived class's SetUriFromString, and setting a path part calls the
''' derived BuildPath. The query stays in step with a QueryParamBuilder through its QueryChanged
''' event. Scheme, host, port and the outer path parts raise ConnectionUrlChanged, and credential
''' changes raise CredentialsChanged.
''' </summary>
Public MustInherit Class BaseAPI

    Private _pathBeginning As String
    Private _pathCategory As String
    Private _pathEnding As String

    ''' <summary>
    ''' Scheme, Host, Port, Path, Query and Uri all read from or write to this builder, so it is the
    ''' one place the address is held.
    ''' </summary>
    Protected builder As New UriBuilder
    Protected _credentials As New System.Net.NetworkCredential

    ''' <summary>
    ''' Equals compares this value, so two APIs that differ only in their query still count as
    ''' equal.
    ''' </summary>
    Public MustOverride ReadOnly Property ParamlessUri As String
    ''' <summary>
    ''' Called from the Url setter, and only when the new string differs from the stored one.
    ''' </summary>
    Protected MustOverride Overloads Sub SetUriFromString(uriString As String)
    ''' <summary>
    ''' Called after each change to PathBeginning, PathCategory or PathEnding; the returned string
    ''' is discarded here.
    ''' </summary>
    Protected MustOverride Overloads Function BuildPath() As String

    Public Event ConnectionUrlChanged()
    Public Event CredentialsChanged()

    Protected Friend Sub New()
        ' The field initializer has already created _queryBuilder by this point, so the handler
        ' attaches to it and every parameter edit rewrites builder.Query.
        AddHandler QueryBuilder.QueryChanged, AddressOf BuildQuery
    End Sub

    Public Property Url As String
        Get
            Return _Url
        End Get
        Set(value As String)
            ' Object.Equals accepts Nothing on either side, so assigning the same string again
            ' skips the reparse.
            If Not Object.Equals(_Url, value) Then
                _Url = value
                SetUriFromString(_Url)
            End If
        End Set
    End Property
    ''' <summary>
    ''' Keeps the last string given and is not rebuilt when Scheme, Host or Port change, so Url and
    ''' Uri can differ.
    ''' </summary>
    Private _Url As String

    Public Property Scheme As String
        Get
            Return builder.Scheme
        End Get
        Set(value As String)
            builder.Scheme = value
            RaiseEvent ConnectionUrlChanged()
        End Set
    End Property
    Public Property Host As String
        Get
            Return builder.Host
        End Get
        Set(value As String)
            builder.Host = value
            RaiseEvent ConnectionUrlChanged()
        End Set
    End Property
    Public Property Port As Integer
        Get
            Return builder.Port
        End Get
        Set(value As Integer)
            ' UriBuilder takes -1 as the scheme's default port.
            builder.Port = value
            RaiseEvent ConnectionUrlChanged()
        End Set
    End Property
    Public ReadOnly Property Uri As Uri
        Get
            Return builder.Uri
        End Get
    End Property
    Public Property Username As String
        Get
            Return _credentials.UserName
        End Get
        Set(value As String)
            ' Surrounding whitespace is dropped, so " abc " is stored as "abc"; Nothing is not
            ' accepted because Trim is called on it.
            _credentials.UserName = value.Trim()
            RaiseEvent CredentialsChanged()
        End Set
    End Property
    Public Property Password As String
        Get
            Return _credentials.Password
        End Get
        Set(value As String)
            _credentials.Password = value.Trim()
            RaiseEvent CredentialsChanged()
        End Set
    End Property
    Public Property PathCategory As String
        Get
            Return _pathCategory
        End Get
        Set(value As String)
            _pathCategory = value
            ' Unlike PathBeginning and PathEnding, this setter raises no ConnectionUrlChanged.
            BuildPath()
        End Set
    End Property
    Public ReadOnly Property Path As String
        Get
            Return builder.Path
        End Get
    End Property
    Public Property PathBeginning As String
        Get
            Return _pathBeginning
        End Get
        Set(value As String)
            ' "api" becomes "api/" while "api/" stays unchanged; Nothing or an empty string is
            ' stored as it is.
            If Not String.IsNullOrEmpty(value) AndAlso value.Last <> "/" Then
                value &= "/"
            End If
            _pathBeginning = value
            BuildPath()
            RaiseEvent ConnectionUrlChanged()
        End Set
    End Property
    Public Property PathEnding As String
        Get
            Return _pathEnding
        End Get
        Set(value As String)
            _pathEnding = value
            BuildPath()
            RaiseEvent ConnectionUrlChanged()
        End Set
    End Property

    Public Property Query As String
        Get
            Return builder.Query
        End Get
        Set(value As String)
            'Umgekehrt wie wenn man mit dem UriBuilder alles baut
            value = value.Trim("?"c)
            ' "?a=1&b=2" becomes "a=1&b=2"; UriBuilder adds its own '?', and the getter returns
            ' the query with it.
            builder.Query = value
            ' Parses the same text into the parameter builder, so it holds the same parameters as
            ' builder.Query.
            QueryBuilder.FromString(value)
        End Set
    End Property
    Public Property QueryBuilder As QueryParamBuilder
        Get
            Return _queryBuilder
        End Get
        Set(value As QueryParamBuilder)
            _queryBuilder = value
            'Regeneriert die Query von den new queryBuilder
            builder.Query = _queryBuilder.ToString
            ' Later edits to the new parameter builder then flow into builder.Query through
            ' BuildQuery.
            AddHandler QueryBuilder.QueryChanged, AddressOf BuildQuery
        End Set
    End Property
    Private _queryBuilder As New QueryParamBuilder

    Public Sub SetCredentials(username As String, password As String)
        _credentials.UserName = username.Trim()
        _credentials.Password = password.Trim()
        RaiseEvent CredentialsChanged()
    End Sub

    ''' <summary>
    ''' Gibt die Credentials als kopie wieder
    ''' </summary>
    Public Function GetCopyOfCredentials() As System.Net.NetworkCredential
        ' Returns a new instance, so changes the caller makes to it leave this object's
        ' credentials untouched.
        Return New System.Net.NetworkCredential(Me.Username, Me.Password)
    End Function
    Private Sub BuildQuery()
        ' Replaces the whole query with the parameter builder's text rather than merging with it.
        builder.Query = QueryBuilder.ToString
    End Sub

    Public Overrides Function Equals(obj As Object) As Boolean
        Dim API As BaseAPI = TryCast(obj, BaseAPI)
        If API Is Nothing Then Return False
        ' Uses VB string equality, so Nothing and an empty string count as equal; scheme, host,
        ' port and query only count through ParamlessUri.
        Return (API.Username = Me.Username And API.Password = Me.Password) And (API.ParamlessUri = Me.ParamlessUri)
    End Function
End Class
