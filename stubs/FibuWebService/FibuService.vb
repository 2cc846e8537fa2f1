' Stand-in for the accounting web service that InterfaceMir (008) calls: an HttpListener on
' 127.0.0.1 with the paths {any prefix}/{category}_rest (GET) and {category}_rest/{mandantnr} (POST).
' It asks for Basic authentication (401 first, as HttpWebRequest with Credentials expects), serves
' the arrays of its data (JSON: "user", "password" and one array per category), filtered by the
' query values, and keeps what is posted (bookings, budgets), so a later GET serves it back.
Imports System.Net
Imports System.Text
Imports Newtonsoft.Json.Linq

Public Class FibuService
    Implements IDisposable

    Private ReadOnly _data As JObject
    Private ReadOnly _listener As New HttpListener
    Private _thread As Threading.Thread

    Public Sub New(dataJson As String)
        _data = JObject.Parse(dataJson)
    End Sub

    Public Property BaseUrl As String

    ''' <summary>The data as it is now, posted items included.</summary>
    Public ReadOnly Property Data As JObject
        Get
            Return _data
        End Get
    End Property

    Public Sub Start(port As Integer)
        BaseUrl = "http://127.0.0.1:" & port & "/"
        _listener.Prefixes.Add(BaseUrl)
        _listener.Start()
        _thread = New Threading.Thread(AddressOf Listen) With {.IsBackground = True}
        _thread.Start()
    End Sub

    Private Sub Listen()
        While _listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = _listener.GetContext()
            Catch ex As Exception
                Return
            End Try
            Try
                Answer(context)
            Catch ex As Exception
                Reply(context, 500, ex.Message)
            End Try
        End While
    End Sub

    Private Sub Answer(context As HttpListenerContext)
        Dim request = context.Request
        If request.Headers("Authorization") <> "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(CStr(_data("user")) & ":" & CStr(_data("password")))) Then
            context.Response.AddHeader("WWW-Authenticate", "Basic realm=""fibu""")
            Reply(context, 401, "")
            Return
        End If
        ' .../konto_rest?mandantnr=1 or .../buchung_rest/1
        Dim segments = request.Url.AbsolutePath.Trim("/"c).Split("/"c)
        Dim posted = request.HttpMethod = "POST"
        Dim category = segments(segments.Length - If(posted, 2, 1))
        If Not category.EndsWith("_rest") Then
            Reply(context, 404, "")
            Return
        End If
        category = category.Substring(0, category.Length - 5)
        Dim items = TryCast(_data(category), JArray)
        If items Is Nothing Then
            Reply(context, 404, "")
            Return
        End If
        If posted Then
            Dim body As String
            Using reader As New IO.StreamReader(request.InputStream, Encoding.UTF8)
                body = reader.ReadToEnd()
            End Using
            Dim item = CType(JObject.Parse(body)(category), JObject)
            item("mandantnr") = CInt(segments(segments.Length - 1))
            SyncLock _data
                Reply(context, 200, Quoted(If(category = "buchung", PostBuchung(items, item), PostBudget(items, item))))
            End SyncLock
            Return
        End If
        ' A parameter that names a field of the items keeps those with that value; 0 stands for all.
        ' moddatumvon/moddatumbis keep the items changed within those days (a booking's mdatum, a
        ' deleted booking's datum); nurerfolg=1 keeps the bookings with a line on an account of
        ' class 4 to 9 (income statement).
        Dim query = request.QueryString
        Dim result As New JArray
        SyncLock _data
            For Each item As JObject In items
                Dim keep = True
                For Each key As String In query.Keys
                    Dim value = query(key)
                    If item(key) IsNot Nothing AndAlso value <> "0" AndAlso CStr(item(key)) <> value Then keep = False
                Next
                Dim changed = CStr(If(item("mdatum"), item("datum")))
                If query("moddatumvon") IsNot Nothing AndAlso String.CompareOrdinal(changed, query("moddatumvon")) < 0 Then keep = False
                If query("moddatumbis") IsNot Nothing AndAlso String.CompareOrdinal(changed, query("moddatumbis")) > 0 Then keep = False
                If query("nurerfolg") = "1" AndAlso Not item("positionen").Any(Function(line) "456789".Contains(CStr(line("kontonr")).Substring(0, 1))) Then keep = False
                If keep Then result.Add(item)
            Next
        End SyncLock
        Reply(context, 200, result.ToString())
    End Sub

    Private Function PostBuchung(items As JArray, buchung As JObject) As String
        For Each position As JObject In buchung("positionen")
            Dim kontonr = CStr(position("kontonr"))
            If Not CType(_data("konto"), JArray).Any(Function(konto) CStr(konto("kontonr")) = kontonr) Then Return "Konto nicht gefunden: " & kontonr
        Next
        If items.Any(Function(other) CStr(other("belegnr")) = CStr(buchung("belegnr"))) Then
            Return "Eine Buchung mit BelegNr " & CStr(buchung("belegnr")) & " ist bereits vorhanden"
        End If
        Dim belegid = 1000 + items.Count + 1
        buchung("oid") = Guid.NewGuid().ToString()
        buchung("belegid") = belegid
        buchung("mdatum") = Date.Today.ToString("yyyy-MM-dd")
        buchung("muser") = _data("user")
        Dim pos = 0
        For Each position As JObject In buchung("positionen")
            pos += 1
            position("oid") = Guid.NewGuid().ToString()
            position("pos") = pos
        Next
        items.Add(buchung)
        Return "Buchung " & belegid & " gespeichert"
    End Function

    Private Function PostBudget(items As JArray, budget As JObject) As String
        Dim periode = CType(_data("periode"), JArray).FirstOrDefault(Function(p) CStr(p("oid")) = CStr(budget("oidperiode")))
        If periode IsNot Nothing AndAlso CInt(periode("abschluss")) = 1 Then Return "Die Periode " & CStr(periode("bez")) & "  ist schon abgeschlossen."
        Dim old = items.FirstOrDefault(Function(b) CStr(b("oidkonto")) = CStr(budget("oidkonto")) AndAlso CStr(b("oidperiode")) = CStr(budget("oidperiode")))
        If old IsNot Nothing Then old.Remove()
        items.Add(budget)
        Return "Budgetbeträge gespeichert"
    End Function

    Private Shared Function Quoted(text As String) As String
        Return New JValue(text).ToString(Newtonsoft.Json.Formatting.None)
    End Function

    Private Shared Sub Reply(context As HttpListenerContext, status As Integer, body As String)
        Dim bytes = Encoding.UTF8.GetBytes(body)
        context.Response.StatusCode = status
        context.Response.ContentType = "application/json; charset=utf-8"
        context.Response.ContentLength64 = bytes.Length
        context.Response.OutputStream.Write(bytes, 0, bytes.Length)
        context.Response.Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _listener.IsListening Then _listener.Stop()
        _listener.Close()
    End Sub
End Class
