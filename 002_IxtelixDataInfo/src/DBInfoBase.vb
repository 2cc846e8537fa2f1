Imports System.Data.Common
Imports Ixtelix.Data.Core
Imports Microsoft.Win32

''' <summary>
''' Informationen über die DB die mit e-KIT gearbeitet wird bestimmen.
''' </summary>
Public Class DBInfoBase
  Implements IDisposable

  ''' <summary>
  ''' Set only by the protected constructor. The other constructors leave it False.
  ''' </summary>
  Protected ReadOnly forceInit As Boolean
  ''' <summary>
  ''' Not Nothing only between BeginTransaction and CommitTransaction or RollbackTransaction.
  ''' While it is set, CloseConnection throws.
  ''' </summary>
  Private _Transaction As DbTransaction

  ''' <summary>
  ''' Gibt eine Transaction zurück wenn bereits mit Begintransaction eine erstellt wurde ansonsten Nothing.
  ''' </summary>
  ''' <returns></returns>
  Public Property Transaction As DbTransaction
    Get
      Return _Transaction
    End Get
    Friend Set(value As DbTransaction)
      _Transaction = value
    End Set
  End Property

  Private _ConnectionIsValid As Boolean

  Public ReadOnly Property ConnectionIsValid As Boolean
    Get
      Return _ConnectionIsValid
    End Get
  End Property

  Private _ConnException As Exception

  Public ReadOnly Property ConnException As Exception
    Get
      Return _ConnException
    End Get
  End Property

  ''' <summary>
  ''' Empty when no open attempt has failed since the last attempt. The text includes the
  ''' provider name.
  ''' </summary>
  Public ReadOnly Property ConnErrText As String
    Get
      If ConnException Is Nothing Then
        Return ""
      End If

      Return String.Format("Mit dem Provider ""{0}"" konnte keine Verbindung aufgebaut werden." & vbCrLf &
                           "Fehler: " & ConnException.Message, Provider)
    End Get
  End Property

  Public ReadOnly Property DBAppType As DBAppType
    Get
      Return DBAppInfo.Type
    End Get
  End Property

  Public ReadOnly Property DBAppName As String
    Get
      Return DBAppInfo.Name
    End Get
  End Property

  Public ReadOnly Property DBAppVersion As String
    Get
      Return DBAppInfo.Version
    End Get
  End Property

  Private _DBAppInfo As DBAppInfo

  Protected ReadOnly Property DBAppInfo As DBAppInfo
    Get
      Return _DBAppInfo
    End Get
  End Property


  Private _DBName As String

  Public ReadOnly Property DBName As String
    Get
      Return _DBName
    End Get
  End Property

  Private _DBServerName As String

  Public ReadOnly Property DBServerName As String
    Get
      Return _DBServerName
    End Get
  End Property

  Private _DBFile As String
  Public ReadOnly Property DBFile As String
    Get
      Return _DBFile
    End Get
  End Property


  ''' <summary>
  ''' Init runs with KeepOpenConnection False. An already open connection passed in here is
  ''' therefore closed by the time the constructor returns.
  ''' </summary>
  Friend Sub New(providerName As ProviderName, dbConnection As DbConnection)
    If providerName = Nothing Then Throw New ArgumentException("Es wurde kein Provider angegeben. Gültige Werte sind: sql, odbc oder oledb", "providerName")
    If dbConnection Is Nothing Then Throw New ArgumentNullException("dbConnection")

    _Provider = providerName
    _Connection = dbConnection
    _ConnectionString = Connection.ConnectionString

    Init()
  End Sub

  Friend Sub New(providerName As ProviderName, connectionString As String)
    If providerName = Nothing Then Throw New ArgumentException("Es wurde kein Provider angegeben. Gültige Werte sind: sql, odbc oder oledb", "providerName")
    If String.IsNullOrWhiteSpace(connectionString) Then Throw New ArgumentNullException("connectionString")

    _Provider = providerName
    _ConnectionString = connectionString
    _Connection = providerName.CreateDbConnection(connectionString)
    _OwnsConnection = True

    Try
      Init()
    Catch
      _Connection.Dispose()
      Throw
    End Try
  End Sub

  ''' <summary>
  ''' Only this constructor can keep the connection open after Init.
  ''' </summary>
  Protected Sub New(providerName As ProviderName, connectionString As String, forceInit As Boolean, keepOpenConnection As Boolean)
    If providerName = Nothing Then Throw New ArgumentException("Es wurde kein Provider angegeben. Gültige Werte sind: sql, odbc oder oledb", "providerName")
    If String.IsNullOrWhiteSpace(connectionString) Then Throw New ArgumentNullException("connectionString")

    _Provider = providerName
    _ConnectionString = connectionString
    _Connection = providerName.CreateDbConnection(connectionString)
    _OwnsConnection = True
    Me.forceInit = forceInit

    Try
      Init(keepOpenConnection)
    Catch
      _Connection.Dispose()
      Throw
    End Try
  End Sub

  Private _Provider As ProviderName

  Public ReadOnly Property Provider As ProviderName
    Get
      Return _Provider
    End Get
  End Property

  Private _ConnectionString As String

  Public ReadOnly Property ConnectionString As String
    Get
      Return _ConnectionString
    End Get
  End Property

  ''' <summary>
  ''' Gibt die <see cref="dbConnection"/> zurück die zu dieser DBDef gehört.
  ''' </summary>
  ''' <returns></returns>
  Private _Connection As DbConnection
  Private _OwnsConnection As Boolean
  Public ReadOnly Property Connection As DbConnection
    Get
      Return _Connection
    End Get
  End Property

  Private _KeepOpenConnection As Boolean

  Protected Property KeepOpenConnection As Boolean
    Get
      Return _KeepOpenConnection
    End Get
    Set(value As Boolean)
      _KeepOpenConnection = value
    End Set
  End Property

  ''' <summary>
  ''' The order matters here. The connection must be open before the app info is read, and
  ''' DBAppType must be known before GetDBNameAndServer, which uses it to strip ".db". A failed
  ''' open throws from OpenConnectionWithValidation, so the constructor fails.
  ''' </summary>
  Protected Overridable Sub Init(Optional keepOpenConnection As Boolean = False)
    KeepOpenConnection = keepOpenConnection
    OpenConnectionWithValidation()
    _DBAppInfo = Connection.GetDBAppInfo()
    GetDBNameAndServer(Provider, Connection.ConnectionString)
    If Not KeepOpenConnection Then
      CloseConnection()
    End If
  End Sub

  ''' <summary>
  ''' Stellt eine Verbindung zur Datenbank her und setzt die Eigenschaft ConnectionIsValid auf True
  ''' </summary>
  Public Sub OpenConnectionWithValidation()
    OpenConnection()
    If Not ConnectionIsValid Then Throw New InvalidOperationException(ConnErrText, ConnException)
  End Sub

  ''' <summary>
  ''' Stellt eine Verbindung zur Datenbank her.
  ''' </summary>
  Public Sub OpenConnection()
    ' When the connection is already open, nothing is reset, and ConnectionIsValid keeps its
    ' previous value. Open errors are stored in ConnException instead of being thrown.
    If Not Connection.State.HasFlag(ConnectionState.Open) Then
      Try
        _ConnectionIsValid = False
        _ConnException = Nothing

        Connection.Open()

        _ConnectionIsValid = True
      Catch ex As Exception
        _ConnException = ex
      End Try
    End If
  End Sub

  ''' <summary>
  ''' Trennt die Verbindung zur Datenbank.
  ''' </summary>
  Public Sub CloseConnection()
    If Connection.State.HasFlag(ConnectionState.Open) Then
      ' Closing with a pending transaction throws instead of dropping it silently. Dispose goes
      ' through this path as well.
      If Transaction IsNot Nothing Then Throw New InvalidOperationException("Es wurde eine Transaction erstellt rufen Sie vorher Commit oder Rollback aus.")
      Connection.Close()
    End If
  End Sub

  ''' <summary>
  ''' Startet eine Transaction.
  ''' Achtung bei AnyDB wird für den Zeitraum der Transaction eine Backup erstellt und die Connection geschlossen!
  ''' </summary>
  Public Sub BeginTransaction()
    ' On Anywhere, the connection is closed before the backup and reopened by OpenConnection.
    ' Calling this again while a transaction is pending throws from CloseConnection.
    If DBAppType = DBAppType.Anywhere Then
      CloseConnection()
      DatabaseInfoExtensions.AnyDBCreateBackup(Me)
    End If
    OpenConnection()
    Transaction = Connection.BeginTransaction()
  End Sub

  ''' <summary>
  ''' Beendet die Transaction.
  ''' </summary>
  Public Sub CommitTransaction()
    ' If Commit throws, Transaction stays set and the Anywhere backup is not deleted.
    If Transaction IsNot Nothing Then Transaction.Commit()
    Transaction = Nothing
    If DBAppType = DBAppType.Anywhere Then
      DatabaseInfoExtensions.AnyDBDeleteBackup(Me)
    End If
  End Sub

  ''' <summary>
  ''' Macht alle Änderungen der Transaction rückgängig!
  ''' Achtung bei AnyDB wird die Connection geschlossen und während des Restore durchgeführt, anschließend wieder die Connection geöffnet und wieder ein Backup erstellt!
  ''' </summary>
  Public Sub RollbackTransaction()
    ' Errors from Rollback are swallowed. On Anywhere the restore below reverts the changes
    ' anyway.
    Try
      If Transaction IsNot Nothing Then Transaction.Rollback()
    Catch ex As Exception
    End Try
    ' Must be cleared before CloseConnection, which would otherwise throw because a transaction
    ' is still set.
    Transaction = Nothing
    If DBAppType = DBAppType.Anywhere Then
      CloseConnection()
      DatabaseInfoExtensions.AnyDBRestoreBackup(Me)
      ' Reopened only when the instance was created to keep its connection open.
      If KeepOpenConnection Then OpenConnection()
    End If
  End Sub

  ''' <summary>
  ''' Erstellt ein DBCommand und verbindet dieses mit der aktiven Transaction wenn vorhanden.
  ''' </summary>
  ''' <value></value>
  ''' <returns></returns>
  ''' <remarks></remarks>
  Public Function CreateDbCommand(Optional cmdTimeout As Integer = 60) As DbCommand
    ' Commands enlist in the transaction that is pending at creation. A command created before
    ' BeginTransaction, or kept after the commit, is not attached to it.
    Dim cmd As DbCommand = Provider.CreateDbCommand(Connection, cmdTimeout)
    If Transaction IsNot Nothing Then cmd.Transaction = Transaction
    Return cmd
  End Function

  Private Sub GetDBNameAndServer(providerName As ProviderName, connectionString As String)
    If String.IsNullOrWhiteSpace(connectionString) OrElse providerName = Nothing Then Exit Sub

    Dim oConStr As New DbConnectionStringHelper(providerName) With {
      .ConnectionString = connectionString
    }

    ' Details are read from the current user's ODBC.INI key named after the DSN. If that key is
    ' missing, DBName, DBServerName and DBFile stay Nothing.
    If Not String.IsNullOrWhiteSpace(oConStr.DSN) Then
      'Bei ODBC-Verbindungen Name über die Registry auslesen
      'Korrektur es muss nicht unbedingt eine ODBC-Verbindung sein ich verwende das auch zum pingen!

      Using oHKCU = Registry.CurrentUser
        Using oSubKey = oHKCU.OpenSubKey(String.Format("SOFTWARE\ODBC\ODBC.INI\{0}", oConStr.DSN))
          If oSubKey Is Nothing Then
            Exit Sub
          End If

          Dim obj = oSubKey.GetValue("Database")
          If obj IsNot Nothing Then
            _DBName = obj.ToString
            If DBAppType = DBAppType.Anywhere Then
              ' For example, "sales.db" becomes "sales". The comparison ignores case.
              If _DBName.EndsWith(".db", StringComparison.OrdinalIgnoreCase) Then _DBName = _DBName.Substring(0, _DBName.Length - 3) 'Anycrap fügt beim anlegen von Databases die Endung .db hinzu, ein Create mit der Endung führt zu einem Fehler!
            End If
          End If

          obj = oSubKey.GetValue("Server")
          _DBServerName = If(obj IsNot Nothing, obj.ToString, Nothing)

          obj = oSubKey.GetValue("DatabaseFile")
          _DBFile = If(obj IsNot Nothing, obj.ToString, Nothing)
        End Using
      End Using
    Else
      ' DBFile is set only from the DSN branch.
      _DBName = oConStr.Database
      _DBServerName = oConStr.DbServer
    End If
  End Sub


#Region "IDisposable Support"
  Private disposedValue As Boolean ' Dient zur Erkennung überflüssiger Aufrufe.

  ' IDisposable
  Protected Overridable Sub Dispose(disposing As Boolean)
    If Not Me.disposedValue Then
      If disposing Then
        If Connection IsNot Nothing Then CloseConnection()
        If _OwnsConnection AndAlso Connection IsNot Nothing Then Connection.Dispose()
        ' Assigning Nothing to a Boolean sets it to False.
        _ConnectionIsValid = Nothing
        _ConnException = Nothing
        _DBAppInfo = Nothing
        _DBName = Nothing
        _DBServerName = Nothing
        _DBFile = Nothing
      End If
      Me.disposedValue = True
    End If
  End Sub

  ' Dieser Code wurde von Visual Basic hinzugefügt, um das Dispose-Muster richtig zu implementieren.
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Ändern Sie diesen Code nicht. Fügen Sie oben in Dispose(System.Boolean) Bereinigungscode ein.
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
#End Region


End Class
