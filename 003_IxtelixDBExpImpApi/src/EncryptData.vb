''' <summary>
''' Returns the result of Text.Crypting.Encode. On any exception it hands the message and the silent
''' flag to ShowError, then throws InvalidOperationException carrying the original message.
''' </summary>
Friend Class EncryptData
    Public Function Encrypt(strOriginal As String, ByVal silent As Boolean) As String
        Dim strChiffre As String = String.Empty
        Try
            strChiffre = Text.Crypting.Encode(strOriginal)
        Catch ex As Exception
            ShowError(String.Format("Ixtelix.Coding.dll Not found{0}{1}", vbCrLf, ex.Message), silent)
            Throw New InvalidOperationException(String.Format("Ixtelix.Coding.dll Not found{0}{1}", vbCrLf, ex.Message))
        End Try
        Return strChiffre
    End Function
End Class
