Imports Ixtelix.Core.Logging

Friend Module DecryptData

    ''' <summary>
    ''' Decodes one line; any exception is logged and swallowed rather than rethrown.
    ''' </summary>
    Public Function DecryptLine(ByVal line As String) As String
        Dim lineDecrypted As String = String.Empty
        Try
            lineDecrypted = Text.Crypting.Decode(line)
        Catch ex As Exception
            Log.Error(ex)
            ' Still String.Empty here, because the failed assignment never completed.
            Return lineDecrypted
        End Try
        Return lineDecrypted
    End Function
End Module
