' Request description for the web service, extending BaseAPI with a category path segment and a
' query. The path is PathBeginning, PathCategory and PathEnding joined together. ParamlessUri
' turns the built URI back into a template by putting "{}" where the category was and dropping the
' query. The PrepareRequest overloads set the category plus a raw query or key-value pairs, and
' DeepCopy and DeepCopyFrom copy parts and credentials between instances.
Imports System.Web
Imports Ixtelix.ThirdParty.PreInterface

Public Class RequestAPI
    Inherits BaseAPI

    Protected Friend Sub New()

    End Sub

    Public Const PARALESS_TESTAPI As String = "https://testws.mirus.ch/00000000-0000-0000-0000-000000000000%7Cfibu_0000%7Cfibu_0000/servoy-service/rest_ws/fibuWebservices/{}_rest"

    ''' <summary>
    ''' Example: with PathBeginning "/ws/", category "konto" and query "a=1", the URI
    ''' ".../ws/konto?a=1" yields ".../ws/{}". Every occurrence of the category text in the URI is
    ''' replaced, not only the path segment.
    ''' </summary>
    Public Overrides ReadOnly Property ParamlessUri As String
        Get
            Dim noQueryString As String = builder.Uri.ToString

            If PathCategory IsNot Nothing Then
                noQueryString = noQueryString.Replace(PathCategory, "{}")
            End If

            Return noQueryString.Split("?"c).FirstOrDefault

        End Get
    End Property

    Protected Overrides Sub SetUriFromString(inputString As String)
        Query = HelperFuncs.SplitUriFromString(Me, inputString)
    End Sub

    ''' <summary>
    ''' Copies every part, including the query and credentials, and assigns Url last.
    ''' </summary>
    Public Function DeepCopy() As RequestAPI
        Dim other As RequestAPI = New RequestAPI()
        other.Scheme = Me.Scheme
        other.Host = Me.Host
        other.Port = Me.Port
        other.PathCategory = Me.PathCategory
        other.PathBeginning = Me.PathBeginning
        other.PathEnding = Me.PathEnding
        other.Query = Me.Query
        other.SetCredentials(Me.Username, Me.Password)

        ' ReadOnly. Set through everything
        other.Url = Me.Url

        Return other
    End Function

    ''' <summary>
    ''' Unlike DeepCopy, this leaves the current query in place, and it also assigns Url after the
    ''' other parts.
    ''' </summary>
    Public Sub DeepCopyFrom(api As BaseAPI)

        With api
            Me.Scheme = .Scheme
            Me.Host = .Host
            Me.Port = .Port
            Me.PathCategory = .PathCategory
            Me.PathBeginning = .PathBeginning
            Me.PathEnding = .PathEnding
            ' No Query from APIs
            Me.SetCredentials(.Username, .Password)

            ' ReadOnly. Set through everything
            Me.Url = .Url
        End With


    End Sub

    Protected Overrides Function BuildPath() As String
        ' Rebuilds the builder's path from the three parts in fixed order; a Nothing part
        ' contributes an empty string.
        builder.Path = String.Format("{0}{1}{2}", PathBeginning, PathCategory, PathEnding)

        Return builder.Path
    End Function

    Public Overrides Function ToString() As String
        Return BasicUtility.FormatString("RequestAPI:: uri: {0} \ncredentials: {1},{2}", Uri.ToString, Username, Password)
    End Function

    Public Sub PrepareRequest(category As String, queryString As String)
        PathCategory = category
        Query = queryString
    End Sub

    ''' <summary>
    ''' Starts a new QueryBuilder, so earlier pairs are dropped; the second pair is added only when
    ''' both its key and its value are non-Nothing.
    ''' </summary>
    Public Sub PrepareRequest(category As String, qKey As String, qValue As String, Optional qKey2 As String = Nothing, Optional qValue2 As String = Nothing)
        PathCategory = category

        QueryBuilder = New QueryParamBuilder()
        QueryBuilder.Add(qKey, qValue)

        If qKey2 IsNot Nothing And qValue2 IsNot Nothing Then
            QueryBuilder.Add(qKey2, qValue2)
        End If

    End Sub

    ''' <summary>
    ''' Also starts a fresh QueryBuilder, so only this dictionary's entries remain.
    ''' </summary>
    Public Sub PrepareRequest(category As String, parameters As Dictionary(Of String, String))
        PathCategory = category

        QueryBuilder = New QueryParamBuilder()
        QueryBuilder.Add(parameters)

    End Sub

End Class
