Imports System.Text
Imports System.Security.Cryptography
Imports System.IO
Public Class ATTripleDES

    Private _3Des As New TripleDESCryptoServiceProvider

    Private Function Truncate(ByVal strKey As String,
        ByVal intLength As Integer) As Byte()

        Dim sha1 As New SHA1CryptoServiceProvider
        Dim bts As Byte() = UnicodeEncoding.Unicode.GetBytes(strKey)
        Dim hash As Byte() = sha1.ComputeHash(bts)
        ReDim Preserve hash(0 To intLength - 1)
        Return hash
    End Function


    ''' <summary>
    ''' Constructor. If Key = Nothing constructor uses Static ENC_KEY for key.
    ''' This key is stored in the source code compiled file so, please use your own hex key
    ''' as Static string in your source.
    ''' </summary>
    ''' <remarks></remarks>
    Sub New(Optional ByVal Key As String = Nothing)

        If String.IsNullOrWhiteSpace(Key) Then
            _3Des.Key = Truncate(ENC_KEY, _3Des.KeySize \ 8)
        Else
            _3Des.Key = Truncate(Key, _3Des.KeySize \ 8)
        End If

        _3Des.IV = Truncate("", _3Des.BlockSize \ 8)
    End Sub

    Private Const ENC_KEY As String = "YOUR_ENCRYPTION_KEY_HERE"

    ''' <summary>
    ''' Encrypt a string using dual encryption method. Return a encrypted cipher Text
    ''' </summary>
    ''' <param name="PlainText">String to be encrypted</param>
    ''' <returns>Return encrypted Cipher text by encoding it to base64.</returns>
    ''' <remarks></remarks>
    Public Function Encrypt(ByVal PlainText As String) As String

        Dim plainBytes As Byte() = Encoding.Unicode.GetBytes(PlainText)
        Using ms As New MemoryStream()

            Using cs As New CryptoStream(ms, _3Des.CreateEncryptor(), CryptoStreamMode.Write)
                Try
                    cs.Write(plainBytes, 0, plainBytes.Length)
                    cs.FlushFinalBlock()
                    Return Convert.ToBase64String(ms.ToArray())
                Catch ex As Exception
                    Return "Could not encrypt the String" & ex.Message
                End Try
            End Using
        End Using

    End Function

    ''' <summary>
    ''' Decrypts a CipherText to a String.
    ''' </summary>
    ''' <param name="cipherText">Base64 formatted cipherText to be Decrypted</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function Decrypt(ByVal cipherText As String) As String

        Dim cipherBytes As Byte() = Convert.FromBase64String(cipherText)

        Using ms As New MemoryStream()
            Using cs As New CryptoStream(ms, _3Des.CreateDecryptor(), CryptoStreamMode.Write)
                Try
                    cs.Write(cipherBytes, 0, cipherBytes.Length)
                    cs.FlushFinalBlock()
                    Return Encoding.Unicode.GetString(ms.ToArray())
                Catch ex As Exception
                    Return "Could not Decrypt the String" & ex.Message
                End Try
            End Using
        End Using
    End Function
End Class
