Imports System.Data.Common

Namespace Global.Ixtelix.Data.Core

    ''' <summary>
    ''' Liest und setzt die Teile eines Connectionstrings (DSN, Server, Datenbank, Login) unter den
    ''' Schlüsselnamen des jeweiligen Providers.
    ''' </summary>
    Public Class DbConnectionStringHelper

        ''' <summary>
        ''' Chooses every key name below: ODBC gets its own keywords, any other provider the
        ''' SqlClient-style ones.
        ''' </summary>
        Private ReadOnly _provider As ProviderName
        ''' <summary>
        ''' Holds the whole connection string; each property reads or writes one key of it, so
        ''' values set through different properties end up in the same string.
        ''' </summary>
        Private ReadOnly _builder As DbConnectionStringBuilder

        Public Sub New(provider As ProviderName)
            _provider = provider
            _builder = provider.CreateDbConnectionStringBuilder()
        End Sub

        Public Sub New(provider As ProviderName, connectionString As String)
            ' Runs first so _builder exists before the connection string is parsed into it.
            Me.New(provider)
            Me.ConnectionString = connectionString
        End Sub

        Public Property ConnectionString As String
            Get
                Return _builder.ConnectionString
            End Get
            Set(value As String)
                ' Replaces all keys at once; values set earlier through the properties are lost.
                _builder.ConnectionString = value
            End Set
        End Property

        ''' <summary>
        ''' Nur bei ODBC vorhanden; sonst immer leer.
        ''' </summary>
        Public Property DSN As String
            Get
                If _provider <> ProviderName.Odbc Then Return ""
                Return GetValue("Dsn")
            End Get
            Set(value As String)
                ' On other providers the value is dropped without an error.
                If _provider = ProviderName.Odbc Then SetValue("Dsn", value)
            End Set
        End Property

        Public Property Database As String
            Get
                ' For ODBC this reads the Database key, for any other provider Initial Catalog;
                ' the server, user and password properties below pick their keys the same way.
                Return GetValue(If(_provider = ProviderName.Odbc, "Database", "Initial Catalog"))
            End Get
            Set(value As String)
                SetValue(If(_provider = ProviderName.Odbc, "Database", "Initial Catalog"), value)
            End Set
        End Property

        Public Property DbServer As String
            Get
                Return GetValue(If(_provider = ProviderName.Odbc, "Server", "Data Source"))
            End Get
            Set(value As String)
                SetValue(If(_provider = ProviderName.Odbc, "Server", "Data Source"), value)
            End Set
        End Property

        Public Property UserName As String
            Get
                Return GetValue(If(_provider = ProviderName.Odbc, "Uid", "User ID"))
            End Get
            Set(value As String)
                SetValue(If(_provider = ProviderName.Odbc, "Uid", "User ID"), value)
            End Set
        End Property

        Public Property Password As String
            Get
                Return GetValue(If(_provider = ProviderName.Odbc, "Pwd", "Password"))
            End Get
            Set(value As String)
                SetValue(If(_provider = ProviderName.Odbc, "Pwd", "Password"), value)
            End Set
        End Property

        ''' <summary>
        ''' Windows-Anmeldung (Trusted_Connection bzw. Integrated Security).
        ''' </summary>
        Public ReadOnly Property IsTrusted As Boolean
            Get
                Dim value As String = GetValue(If(_provider = ProviderName.Odbc, "Trusted_Connection", "Integrated Security"))
                ' The value is upper-cased first, so Trusted_Connection=yes or Integrated
                ' Security=sspi both give True, while a missing key gives "" and so False.
                Return {"YES", "TRUE", "SSPI"}.Contains(value.ToUpperInvariant)
            End Get
        End Property

        Private Function GetValue(key As String) As String
            Dim value As Object = Nothing
            ' A missing key and a Nothing value both give "", so callers such as IsTrusted never
            ' get Nothing.
            If _builder.TryGetValue(key, value) AndAlso value IsNot Nothing Then Return value.ToString
            Return ""
        End Function

        ''' <summary>
        ''' Ein leerer Wert entfernt den Schlüssel.
        ''' </summary>
        Private Sub SetValue(key As String, value As String)
            ' Example: setting Password to "" or "  " deletes the key, so the string gets no empty
            ' Password= entry.
            If String.IsNullOrWhiteSpace(value) Then
                _builder.Remove(key)
            Else
                _builder(key) = value
            End If
        End Sub

    End Class

End Namespace
