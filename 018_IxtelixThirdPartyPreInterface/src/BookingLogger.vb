' Writes one text file per POST request into a fixed log directory. Each file holds the response,
' the target URI, the user name with a masked password, and the posted data. File names carry a
' running number, the outcome and a timestamp.
Imports System.Net
Imports System.IO
Imports System.Text

Public NotInheritable Class BookingLogger
    Private Shared _buchungCounter As Integer

    Private Shared dir As String = "C:\Users\demo\Desktop\Meine Daten\PostBuchungLog"

    Private Shared Property BuchungCounter As Integer
        Get
            If _buchungCounter = 0 Then
                ' Seeded once from the directory's file count: with 4 files present, the next log
                ' is numbered 005.
                _buchungCounter = Directory.GetFiles(dir).Length + 1
            End If
            Return _buchungCounter
        End Get
        Set(ByVal value As Integer)
            _buchungCounter = value
        End Set
    End Property

    Public Shared Sub LogPostRequest(ByVal dataString As String, ByVal uriString As String, credentials As NetworkCredential, response As String, success As Boolean)
        Dim buffer As New StringBuilder
        buffer.Append($"{response}{vbNewLine}{uriString}{vbNewLine}User: {credentials.UserName}  Password: ****{vbNewLine}{vbNewLine}{dataString}")

        Dim Filename As String = $"{BuchungCounter:000}_{If(success, "Success", "Fail")}__{Date.Now: dd,MM,yy_hh;mm;ss}.txt"
        BuchungCounter += 1
        File.AppendAllText(Path.Combine(dir, Filename), buffer.ToString)

    End Sub
End Class
