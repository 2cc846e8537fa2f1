' Keeps query parameters in a dictionary and renders them as key=value pairs joined by &, caching
' the rendered string. Add, Update and FromString change the dictionary and set a change flag.
' ToString rebuilds the string only while that flag is set and then clears it. Add and Update also
' raise QueryChanged.
Imports System.Text

''' <summary>
''' builds the full parameter string, to pass it to the query string of the API
''' </summary>
Public Class QueryParamBuilder

    Public Event QueryChanged()
    ''' <summary>
    ''' Holds the last rendered string. It is empty until the first rebuild, so ToString on a new
    ''' builder returns an empty string.
    ''' </summary>
    Dim builder As New StringBuilder
    Dim dictionary As New Dictionary(Of String, String)
    Dim _flagChanged As Boolean = False


#Region "Create String from Dictionary"
    Public Overrides Function ToString() As String
        ' The cached string is reused until an Add, Update or FromString sets the change flag.
        If Not _flagChanged Then
            Return builder.ToString
        End If

        builder = New StringBuilder
        ' Pairs appear in dictionary enumeration order, with & only between pairs, so a=1 and b=2
        ' give a=1&b=2. Values are appended without escaping.
        For Each kvp In dictionary
            If builder.Length <> 0 Then
                builder.Append("&")
            End If
            builder.Append(kvp.Key)
            builder.Append("=")
            builder.Append(kvp.Value)
        Next

        _flagChanged = False
        Return builder.ToString
    End Function

#End Region


#Region "Extract Dictionary from String"

    Public Sub FromString(queryString As String)
        dictionary = New Dictionary(Of String, String)
        ' Old pairs are discarded even for empty input, and the flag forces the next ToString to
        ' rebuild; no QueryChanged event is raised here.
        _flagChanged = True

        If queryString = "" Then Exit Sub

        ' A leading ? is stripped, so "?a=1&b=2" yields a→1 and b→2; a repeated key makes
        ' Dictionary.Add throw.
        If queryString(0) = "?" Then queryString = queryString.Remove(0, 1)

        Dim param = queryString.Split("&")
        For Each workstring In param
            Dim kvp = workstring.Split("=")
            dictionary.Add(kvp(0), kvp(1))
        Next
    End Sub

#End Region

    Public Sub New()

    End Sub

#Region "Add and Update entries to Dictionary"
    Public Sub Add(key As String, value As String)
        ' Blank keys or values are ignored and no event is raised; an existing key gets the new
        ' value.
        If String.IsNullOrWhiteSpace(value) OrElse String.IsNullOrWhiteSpace(key) Then Exit Sub

        If dictionary.ContainsKey(key) Then
            dictionary(key) = value
        Else
            dictionary.Add(key, value)
        End If
        _flagChanged = True
        RaiseEvent QueryChanged()
    End Sub

    Public Sub Add(parameters As Dictionary(Of String, String))
        ' Unlike the single-pair overload, this one does not check keys or values for blanks.
        If parameters Is Nothing OrElse parameters.Count = 0 Then Exit Sub

        For Each kvp In parameters
            If dictionary.ContainsKey(kvp.Key) Then
                dictionary(kvp.Key) = kvp.Value
            Else
                dictionary.Add(kvp.Key, kvp.Value)
            End If
        Next
        _flagChanged = True
        RaiseEvent QueryChanged()
    End Sub


    Public Sub Update(key As String, newValue As String)
        ' Indexer assignment also inserts a missing key, so Update acts like Add without the blank
        ' check.
        dictionary(key) = newValue
        _flagChanged = True
        RaiseEvent QueryChanged()
    End Sub

#End Region

End Class
