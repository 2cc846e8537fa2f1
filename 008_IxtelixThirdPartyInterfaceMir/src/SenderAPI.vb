' A BaseAPI whose request path ends with a mandant number. It can copy scheme, host, port, path
' pieces, credentials and Url from another BaseAPI, and PreparePost switches the category and
' number before a post.
Imports Ixtelix.ThirdParty.PreInterface

Public Class SenderAPI
    Inherits BaseAPI

    Private _mandantNr As Integer
    Protected Friend Sub New()
    End Sub

    Public Sub New(ByVal baseAPI As BaseAPI)
        With baseAPI
            Me.Scheme = .Scheme
            Me.Host = .Host
            Me.Port = .Port
            Me.PathBeginning = .PathBeginning
            Me.PathCategory = .PathCategory
            Me.PathEnding = .PathEnding
            Me.SetCredentials(.Username, .Password)
            Me.Url = .Url
        End With
    End Sub

    ''' <summary>
    ''' Setting the number rebuilds builder.Path at once through BuildPath.
    ''' </summary>
    Public Property ParamMandantNr() As Integer
        Get
            Return _mandantNr
        End Get
        Set(value As Integer)
            _mandantNr = value
            BuildPath()
        End Set
    End Property

    ''' <summary>
    ''' Example: PathBeginning "a/", PathCategory "konto", PathEnding "_rest" and number 12 give the
    ''' path "a/konto_rest/12", which becomes "a/{}_rest" in the returned URI string.
    ''' </summary>
    Public Overrides ReadOnly Property ParamlessUri As String
        Get
            Return builder.Uri.ToString().Replace(PathCategory, "{}").Replace("/" & _mandantNr, "")
        End Get
    End Property

    Protected Overrides Sub SetUriFromString(inputString As String)
        HelperFuncs.SplitUriFromString(Me, inputString)
    End Sub

    Protected Overrides Function BuildPath() As String
        builder.Path = $"{PathBeginning}{PathCategory}{PathEnding}/{_mandantNr}"
        Return builder.Path
    End Function

    ''' <summary>
    ''' The category is set first, so the BuildPath call triggered by the ParamMandantNr setter
    ''' already uses it.
    ''' </summary>
    Public Sub PreparePost(ByVal category As String, ByVal mandantnr As Integer)
        PathCategory = category
        ParamMandantNr = mandantnr
    End Sub
End Class
