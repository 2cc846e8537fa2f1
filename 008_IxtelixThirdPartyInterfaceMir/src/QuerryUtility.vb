' Posts JSON-serialized booking and budget records to an HTTP endpoint and fetches JSON lists by
' GET, turning every outcome into an NResult instead of throwing. Send methods serialize a root
' wrapper and post it through SendStringToHttpServer, then let RegexMatcher interpret the server's
' text. Get methods call GetHttpResponse and, only on success, deserialize the body as a list of
' the requested item type. The shared ShowErrorMessage and Timeout settings apply to every
' request, and HasWpf decides whether a wait cursor is set and cleared around each call.
Imports System.Windows
Imports System.Net
Imports System.IO

Imports System.Web
Imports System.Web.Script.Serialization
Imports Ixtelix.Windows.Tools

Imports Newtonsoft.Json
Imports Ixtelix.ThirdParty.PreInterface

''' <summary>
''' Holds only shared members; the private constructor prevents instances.
''' </summary>
Public NotInheritable Class QuerryUtility

#Region "Constructors / Properties"
    Private Sub New()
    End Sub

    ''' <summary>
    ''' When True, connection and deserialization errors also open a message box; the error text
    ''' goes into the returned result either way.
    ''' </summary>
    Public Shared Property ShowErrorMessage As Boolean

    ''' <summary>
    ''' Value in milliseconds, handed to HttpWebRequest.Timeout for both GET and POST requests.
    ''' </summary>
    Private Shared _timeout As Integer = 600000 ' 10 min

    Public Shared Property Timeout As Integer
        Get
            Return _timeout
        End Get
        Set(value As Integer)
            _timeout = value
        End Set
    End Property
#End Region

#Region "Public Methods - Send"
    ''' <summary>
    ''' Wraps the booking in RootBuchung and posts it as indented JSON without null members. The
    ''' post result, whose message holds the server body on success, goes to RegexMatcher, which
    ''' produces the Integer result.
    ''' </summary>
    Public Shared Function SendBuchung(buchung As Buchung, uriString As String, credential As NetworkCredential) As NResult(Of Integer)
        Dim jsonDoc As String = SerializeToJSON(New RootBuchung(buchung))
        Dim postResult As NResult = SendStringToHttpServer(jsonDoc, uriString, credential)
        Return RegexMatcher.InterpretServerResponse(postResult)
    End Function

    ''' <summary>
    ''' Same flow as SendBuchung, but with the RootBudget wrapper.
    ''' </summary>
    Public Shared Function SendBudget(budget As Budget, uriString As String, credential As NetworkCredential) As NResult(Of Integer)
        Dim jsonDoc As String = SerializeToJSON(New RootBudget(budget))
        Dim postResult As NResult = SendStringToHttpServer(jsonDoc, uriString, credential)
        Return RegexMatcher.InterpretServerResponse(postResult)
    End Function

#End Region

#Region "Public Methods - Get"
    ''' <summary>
    ''' Builds the credential from the request's username and password and fetches the full Uri,
    ''' query included.
    ''' </summary>
    Public Shared Function GetMirusList(Of TItem)(request As RequestAPI) As NResult(Of IEnumerable(Of TItem))

        Dim credential As NetworkCredential = New NetworkCredential(request.Username, request.Password)

        Return GetMirusList(Of TItem)(request.Uri.ToString(), credential)
    End Function


    Public Shared Function GetMirusList(Of TItem)(uriString As String, credentials As NetworkCredential) As NResult(Of IEnumerable(Of TItem))

        Dim response As NResult(Of String) = GetHttpResponse(uriString, credentials)

        ' Only a Success result reaches deserialization; any other code is piped on with a Nothing
        ' list.
        If response.Code = NResponseCode.Success Then
            Return DeserializeString(Of TItem)(response)
        Else
            Return NResult(Of IEnumerable(Of TItem)).Pipe(response, Nothing)
        End If

    End Function


#End Region

#Region "Public Methods - Http Requests"
    ''' <summary>
    ''' The convenience overloads build a NetworkCredential and defer to the main GET overload
    ''' below.
    ''' </summary>
    Public Shared Function GetHttpResponse(requestApi As RequestAPI) As NResult(Of String)
        Dim credential As NetworkCredential = New NetworkCredential(requestApi.Username, requestApi.Password)
        Return GetHttpResponse(requestApi.Uri.ToString(), credential)
    End Function

    Public Shared Function GetHttpResponse(uriString As String, username As String, password As String) As NResult(Of String)
        Dim networkCredential As NetworkCredential = New NetworkCredential(username, password)

        Return GetHttpResponse(uriString, networkCredential)
    End Function

    ''' <summary>
    ''' Performs a GET and classifies the outcome. An empty body fails whatever the status, and any
    ''' status other than 200 fails with "code - description". A 404 raised as a WebException fails
    ''' with the no-data message and shows no dialog. Any other exception fails with its message and
    ''' source. A body that was read stays in Value even when the result is Failed.
    ''' </summary>
    Public Shared Function GetHttpResponse(uriString As String, credentials As NetworkCredential) As NResult(Of String)
        Dim resp As HttpWebResponse = Nothing
        Dim responseString As String = ""
        Dim responseCode As NResponseCode
        Dim responseMessage As String = ""

        ' The wait cursor set here is removed in Finally, so every path clears it.
        If HasWpf Then UIHelper.SetWaitCursor()

        ' Replaces the process-wide allowed protocols with TLS 1.1 and 1.2, for this request and
        ' every later one.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12

        ' Create the Web Request 
        Dim request As HttpWebRequest = DirectCast(WebRequest.Create(uriString), HttpWebRequest)
        request.Credentials = credentials
        request.Timeout = Timeout

        Try
            resp = DirectCast(request.GetResponse(), HttpWebResponse)

            'Determine Stream
            Dim stream As Stream = resp.GetResponseStream()

            'Get Stream
            Dim reader As StreamReader = New StreamReader(stream)
            responseString = reader.ReadToEnd()

            'Close Reader
            reader.Close()

            ' The empty-body check comes first, so a 200 response with blank content still counts
            ' as a failure.
            If String.IsNullOrWhiteSpace(responseString) Then
                responseCode = NResponseCode.Failed
                responseMessage = "Fibu hat keine Daten zurückgegeben"
            ElseIf resp.StatusCode <> HttpStatusCode.OK Then
                responseCode = NResponseCode.Failed
                ' Only statuses that GetResponse does not throw for reach this branch; for
                ' example, 202 with description Accepted gives "202 - Accepted".
                responseMessage = CType(resp.StatusCode, Integer).ToString() & " - " & resp.StatusDescription
            Else
                responseCode = NResponseCode.Success
            End If

        Catch webExcept As WebException
            ' Protocol errors carry the server response, while timeouts and connection failures
            ' leave it Nothing and fall through to the generic message.
            resp = TryCast(webExcept.Response, HttpWebResponse)
            ' Status Code that comes back from the Response if error is thrown.

            If resp IsNot Nothing AndAlso resp.StatusCode = HttpStatusCode.NotFound Then
                responseCode = NResponseCode.Failed
                responseMessage = "Fibu hat keine Daten zurückgegeben"
            Else
                ' Will always return an error message
                Dim debugString As String = BasicUtility.FormatString("Folgender Fehler is aufgetreten: \n\n{0} \nSource: {1} \n\nStackTrace: {2}", webExcept.Message, webExcept.Source, webExcept.StackTrace)
                ' Only the message and source reach the user and the result; the stack trace is
                ' left out.
                Dim errorMessage As String = BasicUtility.FormatString("Folgender Fehler is aufgetreten: \n\n{0} \n\nSource: {1}", webExcept.Message, webExcept.Source)

                If ShowErrorMessage Then
                    ShowMessage(errorMessage, "Fehler beim Verbinden", MessageBoxButton.OK, MessageBoxImage.Error)
                End If

                responseCode = NResponseCode.Failed
                responseMessage = errorMessage

            End If
        Catch ex As Exception
            ' Handle other exceptions
            Dim debugString As String = BasicUtility.FormatString("Folgender Fehler is aufgetreten: \n\n{0} \nSource: {1} \n\nStackTrace: {2}", ex.Message, ex.Source, ex.StackTrace)
            Dim errorMessage As String = BasicUtility.FormatString("Folgender Fehler is aufgetreten: \n\n{0} \n\nSource: {1}", ex.Message, ex.Source)

            If ShowErrorMessage Then
                ShowMessage(errorMessage, "Fehler beim Verbinden", MessageBoxButton.OK, MessageBoxImage.Error)
            End If
            responseCode = NResponseCode.Failed
            responseMessage = errorMessage

        Finally
            'Close Response
            If resp IsNot Nothing Then
                ' Closes the response on every path, including one taken from a WebException,
                ' which frees the underlying connection.
                resp.Close()
            End If

            If HasWpf Then UIHelper.RemoveWaitCursor()

        End Try

        Return New NResult(Of String)(responseCode, responseMessage, responseString)
    End Function

    ''' <summary>
    ''' Blank input gives ParameterError and keeps the GET's message. Otherwise Json.NET parses the
    ''' body as a JSON array of TItem and ignores null values. A parse failure gives Failed, with
    ''' the exception message and at most the first 200 characters of the body.
    ''' </summary>
    Private Shared Function DeserializeString(Of TItem)(response As NResult(Of String)) As NResult(Of IEnumerable(Of TItem))

        Dim responseString As String = response.Value

        If String.IsNullOrWhiteSpace(responseString) Then
            Return New NResult(Of IEnumerable(Of TItem))(NResponseCode.ParameterError, response.Message, Nothing)
        End If

        If HasWpf Then UIHelper.SetWaitCursor()

        Dim jss As JavaScriptSerializer = New JavaScriptSerializer()

        Try
            Trace.WriteLine("responseString.Length" & responseString.Length.ToString)
            Trace.WriteLine("jss.MaxJsonLength" & jss.MaxJsonLength.ToString)
            If jss.MaxJsonLength < responseString.Length Then
                jss.MaxJsonLength = responseString.Length
            End If

            ' The body must be a JSON array; a single object or any other shape throws and lands
            ' in the Catch.
            Dim result As List(Of TItem) = JsonConvert.DeserializeObject(Of List(Of TItem))(responseString, New JsonSerializerSettings() With {.NullValueHandling = NullValueHandling.Ignore})

            Return NResult(Of IEnumerable(Of TItem)).Pipe(response, result)
        Catch ex As Exception
            Dim debugString As String
            ' Example: a 5000-character body is cut to its first 200 characters plus "...".
            If responseString.Length > 200 Then
                debugString = responseString.Substring(0, 200) & "..."
            Else
                debugString = responseString
            End If

            Dim errorMessage As String = BasicUtility.FormatString("Folgender Fehler is aufgetreten: \n\n{0} \n\nResponseString: \n{1}", ex.Message, debugString)
            debugString = BasicUtility.FormatString("Folgender Fehler is aufgetreten: \n\n{0} \n\nResponseString: \n{1} \n\nSource: {2} \n\nStackTrace: {3}", ex.Message, debugString, ex.Source, ex.StackTrace)

            If ShowErrorMessage Then
                ShowMessage(errorMessage, "Fehler bei der Deserializierung", MessageBoxButton.OK, MessageBoxImage.Error)
            Else
                ' With dialogs off, the fuller text, including source and stack trace, goes to the
                ' trace listeners instead.
                Trace.WriteLine(debugString) ' In der CI fehlt MessageBox.Show
            End If

            Return New NResult(Of IEnumerable(Of TItem))(NResponseCode.Failed, errorMessage, Nothing)
        Finally
            If HasWpf Then UIHelper.RemoveWaitCursor()
        End Try

    End Function


    ''' <summary>
    ''' POSTs the string as UTF-8 JSON. Success needs status 200 and a non-blank body, and that body
    ''' becomes the result message that RegexMatcher later reads. A blank body, any other status, or
    ''' any exception gives Failed.
    ''' </summary>
    Private Shared Function SendStringToHttpServer(dataString As String, uriString As String, credentials As NetworkCredential) As NResult

        Dim resp As HttpWebResponse = Nothing
        Dim responseCode As NResponseCode
        Dim responseMessage As String = ""

        If HasWpf Then UIHelper.SetWaitCursor()

        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls11 Or SecurityProtocolType.Tls12
        ' Turns off the Expect: 100-continue handshake process-wide, so the body goes out with the
        ' headers without waiting for an interim reply.
        ServicePointManager.Expect100Continue = False

        ' Create the Web Request 
        Dim request As HttpWebRequest = DirectCast(WebRequest.Create(uriString), HttpWebRequest)
        request.Credentials = credentials
        request.Timeout = Timeout

        ' ContentLength below is the UTF-8 byte count, not the character count; for example, "ü"
        ' is one character but two bytes.
        request.Method = "POST"

        ' Convert to Buffer
        Dim requestDataBuffer = System.Text.Encoding.UTF8.GetBytes(dataString)

        ' Set ContentType
        request.ContentType = "application/json"

        ' Set buffer, headers, and reponse
        request.ContentLength = requestDataBuffer.Length

        Try
            'Create PostStream
            Dim postStream As Stream = request.GetRequestStream()
            postStream.Write(requestDataBuffer, 0, requestDataBuffer.Length)
            ' The request stream is closed before GetResponse, which sends the request and waits
            ' for the reply.
            postStream.Close()

            resp = DirectCast(request.GetResponse(), HttpWebResponse)
            postStream = resp.GetResponseStream()

            'Read Response
            Dim reader As StreamReader = New StreamReader(postStream)
            Dim responseString As String = reader.ReadToEnd()

            ' Example: 200 with body "12" succeeds with message "12". 200 with a blank body fails
            ' with the empty-string message. 202 with a body fails with the code, the description
            ' and the body.
            If resp.StatusCode <> HttpStatusCode.OK OrElse String.IsNullOrWhiteSpace(responseString) Then
                If String.IsNullOrWhiteSpace(responseString) Then
                    responseCode = NResponseCode.Failed
                    responseMessage = "Http Request returned an empty String"
                Else
                    responseCode = NResponseCode.Failed
                    responseMessage = CType(resp.StatusCode, Integer).ToString() & " - " & resp.StatusDescription & vbCrLf & vbCrLf & responseString
                End If
            Else
                responseCode = NResponseCode.Success
                responseMessage = responseString
            End If

            reader.Close()
            postStream.Close()

        Catch ex As Exception
            Dim webExcept As WebException = TryCast(ex, WebException)
            ' resp is still Nothing on this path, so the error response is closed here; Finally
            ' would not close it.
            If webExcept IsNot Nothing AndAlso webExcept.Response IsNot Nothing Then
                webExcept.Response.Close()
            End If
            Dim debugString As String = BasicUtility.FormatString("Folgender Fehler is aufgetreten: \n\n{0} \nSource: {1} \n\nStackTrace: {2}", ex.Message, ex.Source, ex.StackTrace)
            Dim errorMessage As String = BasicUtility.FormatString("Folgender Fehler is aufgetreten: \n\n{0} \n\nSource: {1}", ex.Message, ex.Source)

            If ShowErrorMessage Then
                ShowMessage(errorMessage, "Fehler beim Verbinden", MessageBoxButton.OK, MessageBoxImage.Error)
            End If
            responseCode = NResponseCode.Failed
            responseMessage = errorMessage

        Finally
            'Close Response
            If resp IsNot Nothing Then
                resp.Close()
            End If
            If HasWpf Then UIHelper.RemoveWaitCursor()

        End Try

        Return New NResult(responseCode, responseMessage)
    End Function


    ''' <summary>
    ''' Indented output with null members omitted; both send methods serialize through this.
    ''' </summary>
    Private Shared Function SerializeToJSON(item As Object) As String

        Dim jsonSerSettings As JsonSerializerSettings = New JsonSerializerSettings()
        jsonSerSettings.NullValueHandling = NullValueHandling.Ignore

        Return JsonConvert.SerializeObject(item, Formatting.Indented, jsonSerSettings)
    End Function

#End Region

End Class
