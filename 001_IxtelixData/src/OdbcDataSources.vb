' ReSharper disable InconsistentNaming

Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Text
Imports Microsoft.Win32

''' <summary>
''' Provides methods for creating and deleting ODBC Data Source Names (DSNs).
''' </summary>
<SecurityCritical()>
Public Module OdbcDataSources

#Region "Inner Types"

    ''' <summary>
    ''' The values are the installer's fRequest codes and must not be renumbered. Only the user-DSN
    ''' requests 1, 2 and 3 are sent.
    ''' </summary>
    Friend Enum RequestFlags As System.UInt16
        ODBC_ADD_DSN = 1
        ODBC_CONFIG_DSN = 2
        ODBC_REMOVE_DSN = 3
        ODBC_ADD_SYS_DSN = 4
        ODBC_CONFIG_SYS_DSN = 5
        ODBC_REMOVE_SYS_DSN = 6
        ODBC_REMOVE_DEFAULT_DSN = 7
    End Enum

#End Region

#Region "Consts"

    ''' <summary>
    ''' Passed as hwndParent. A zero window handle makes the installer run without showing any
    ''' dialog.
    ''' </summary>
    Private Const vbAPINull As Int32 = 0
    Private Const vbREGKEY_ODBCINI As String = "SOFTWARE\ODBC\ODBC.INI"
    Private Const vbREGKEY_ODBCList As String = "SOFTWARE\ODBC\ODBC.INI\ODBC Data Sources"
    Private Const vbREGKEY_ODBCDriverList As String = "SOFTWARE\ODBC\ODBCINST.INI\ODBC Drivers"

#End Region

#Region "API"

    <SecurityCritical()>
    <DllImport("ODBCCP32.dll", CharSet:=CharSet.Unicode, SetLastError:=True)>
    Private Function SQLConfigDataSourceW(hwndParent As System.IntPtr, fRequest As System.UInt16, lpszDriver As String, lpszAttributes As String) As <MarshalAs(UnmanagedType.Bool)> Boolean
    End Function

    ''' <summary>
    ''' CharSet.Auto resolves to Unicode on Windows NT, which matches the StringBuilder buffer and
    ''' the W entry point used for configuring.
    ''' </summary>
    <SecurityCritical()>
    <DllImport("ODBCCP32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Function SQLInstallerError(iError As Int32, ByRef pfErrorCode As Int32, ByVal lpszErrorMsg As StringBuilder, cbErrorMsgMax As Int32, ByRef pcbErrorMsg As Int32) As Int32
    End Function

#End Region

#Region "Dsn Management"

    ''' <summary>
    ''' Creates an ODBC Data Source Name (DSN) for a SQL Server database.
    ''' </summary>
    ''' <param name="dsnName">The name of the Data Source Name (DSN) to create.</param>
    ''' <param name="driverName">The name of the ODBC Driver e. g.: "SQL Server".</param>
    ''' <param name="serverName">The hostname or IP address of the database server, e. g.: "server.company.com", "127.0.0.1", "localhost:1433".</param>
    ''' <param name="databaseName">The name of the database, e. g.: "database_name".</param>
    ''' <param name="databaseFile">The path to the database file, e. g.: "C:\databases\database_name.mdf".</param>
    ''' <param name="trustedConnection">True for Windows authentication, false for SQL authentication.</param>
    ''' <param name="description">The description of the DSN to create.</param>
    ''' <returns>True if the DSN was successfully created; otherwise false.</returns>
    <System.Security.SecurityCritical()>
    Public Function CreateMsSqlOdbcDsn(
        dsnName As String,
        driverName As String,
        serverName As String,
        databaseName As String,
        databaseFile As String,
        trustedConnection As Boolean,
        Optional description As String = ""
    ) As Boolean
        ' Empty or whitespace names also raise ArgumentNullException, not just Nothing.
        If String.IsNullOrWhiteSpace(dsnName) Then
            Throw New ArgumentNullException("dsnName")
        End If

        If String.IsNullOrWhiteSpace(driverName) Then
            Throw New ArgumentNullException("driverName")
        End If

        Dim attributes = New StringBuilder()
        ' SQL Server
        attributes.Append("DSN=") : attributes.Append(dsnName) : attributes.Append(vbNullChar)

        ' Blank optional values are omitted entirely rather than written as empty pairs.
        If Not String.IsNullOrWhiteSpace(databaseName) Then
            attributes.Append("Database=") : attributes.Append(databaseName) : attributes.Append(vbNullChar)
        End If

        If Not String.IsNullOrWhiteSpace(databaseFile) Then
            attributes.Append("DatabaseFile=") : attributes.Append(databaseFile) : attributes.Append(vbNullChar)
        End If

        If Not String.IsNullOrWhiteSpace(description) Then
            attributes.Append("Description=") : attributes.Append(description) : attributes.Append(vbNullChar)
        End If

        If Not String.IsNullOrWhiteSpace(serverName) Then
            attributes.Append("Server=") : attributes.Append(serverName) : attributes.Append(vbNullChar)
        End If

        ' TRUSTED_CONNECTION is always written, so an update can switch authentication in either
        ' direction.
        If trustedConnection Then
            attributes.Append("TRUSTED_CONNECTION=YES") : attributes.Append(vbNullChar)
        Else
            attributes.Append("TRUSTED_CONNECTION=NO") : attributes.Append(vbNullChar)
        End If

        Return OdbcDataSources.CreateOdbcDsn(dsnName, driverName, attributes.ToString(), deleteDsn:=False)
    End Function

    ''' <summary>
    ''' Creates an ODBC Data Source Name (DSN) for a SQL Anywhere database.
    ''' </summary>
    ''' <param name="dsnName">The name of the Data Source Name (DSN) to create.</param>
    ''' <param name="driverName">The name of the ODBC Driver e. g.: "SQL Anywhere".</param>
    ''' <param name="serverName">The name of the database server engine.</param>
    ''' <param name="databaseName">The name of the database.</param>
    ''' <param name="databaseFile">The path to the database file.</param>
    ''' <param name="trustedConnection">True for Windows authentication, false for SQL authentication.</param>
    ''' <param name="description">The description of the DSN to create.</param>
    ''' <param name="autoStart">True to auto start the engine, otherwise false.</param>
    ''' <param name="autoStop">True to auto stop the engine, otherwise false.</param>
    ''' <returns>True if the DSN was successfully created; otherwise false.</returns>
    <System.Security.SecurityCritical()>
    Public Function CreateSqlAnywhereOdbcDsn(
        dsnName As String,
        driverName As String,
        serverName As String,
        databaseName As String,
        databaseFile As String,
        trustedConnection As Boolean,
        Optional description As String = "",
        Optional autoStart As Boolean = True,
        Optional autoStop As Boolean = True
    ) As Boolean
        If String.IsNullOrWhiteSpace(dsnName) Then
            Throw New ArgumentNullException("dsnName")
        End If

        If String.IsNullOrWhiteSpace(driverName) Then
            Throw New ArgumentNullException("driverName")
        End If

        Dim attributes = New StringBuilder()
        ' SQl Anywhere
        attributes.Append("DSN=") : attributes.Append(dsnName) : attributes.Append(vbNullChar)

        If Not String.IsNullOrWhiteSpace(databaseName) Then
            attributes.Append("Database=") : attributes.Append(databaseName) : attributes.Append(vbNullChar)
        End If

        If Not String.IsNullOrWhiteSpace(databaseFile) Then
            attributes.Append("DatabaseFile=") : attributes.Append(databaseFile) : attributes.Append(vbNullChar)
        End If

        If Not String.IsNullOrWhiteSpace(description) Then
            attributes.Append("Description=") : attributes.Append(description) : attributes.Append(vbNullChar)
        End If

        If Not String.IsNullOrWhiteSpace(serverName) Then
            attributes.Append("Server=") : attributes.Append(serverName) : attributes.Append(vbNullChar)
        End If

        ' SQL Anywhere uses Integrated instead of TRUSTED_CONNECTION. This flag, AutoStart and
        ' AutoStop are always written explicitly.
        If trustedConnection Then
            attributes.Append("Integrated=Yes") : attributes.Append(vbNullChar)
        Else
            attributes.Append("Integrated=No") : attributes.Append(vbNullChar)
        End If

        If autoStart Then
            attributes.Append("AutoStart=Yes") : attributes.Append(vbNullChar)
        Else
            attributes.Append("AutoStart=No") : attributes.Append(vbNullChar)
        End If

        If autoStop Then
            attributes.Append("AutoStop=Yes") : attributes.Append(vbNullChar)
        Else
            attributes.Append("AutoStop=No") : attributes.Append(vbNullChar)
        End If

        Return OdbcDataSources.CreateOdbcDsn(dsnName, driverName, attributes.ToString(), deleteDsn:=False)
    End Function

    ''' <summary>
    ''' Deletes the ODBC Data Source Name (DSN).
    ''' </summary>
    ''' <param name="dsnName">The name of the Data Source Name (DSN) to delete.</param>
    ''' <param name="driverName">The name of the ODBC Driver.</param>
    ''' <returns>True if the DSN was successfully deleted; otherwise false.</returns>
    <System.Security.SecurityCritical()>
    Public Function DeleteOdbcDsn(
        dsnName As String,
        driverName As String
    ) As Boolean
        If String.IsNullOrWhiteSpace(dsnName) Then
            Throw New ArgumentNullException("dsnName")
        End If

        If String.IsNullOrWhiteSpace(driverName) Then
            Throw New ArgumentNullException("driverName")
        End If

        Dim attributes = New StringBuilder()
        ' Removal needs only the DSN pair to identify the entry.
        attributes.Append("DSN=") : attributes.Append(dsnName) : attributes.Append(vbNullChar)
        Return OdbcDataSources.CreateOdbcDsn(dsnName, driverName, attributes.ToString(), deleteDsn:=True)
    End Function

    ''' <summary>
    ''' Creates or deletes an ODBC Data Source Name (DSN).
    ''' </summary>
    ''' <param name="dsnName">The name of the Data Source Name (DSN) to create or delete.</param>
    ''' <param name="driverName">The name of the ODBC Driver.</param>
    ''' <param name="attributes">The attributes/properties of the DSN entry.</param>
    ''' <param name="deleteDsn">True to delete the DSN entry, otherwise false to create it.</param>
    ''' <returns>True if the DSN was successfully created or deleted; otherwise false.</returns>
    <System.Security.SecurityCritical()>
    Private Function CreateOdbcDsn(
        dsnName As String,
        driverName As String,
        attributes As String,
        Optional deleteDsn As Boolean = False
    ) As Boolean
        If String.IsNullOrWhiteSpace(dsnName) Then
            Throw New ArgumentNullException("dsnName")
        End If

        If String.IsNullOrWhiteSpace(driverName) Then
            Throw New ArgumentNullException("driverName")
        End If

        ' The order decides the request. Existing and delete removes it, existing alone configures
        ' it, missing and delete returns False, and missing alone adds it. The existence check
        ' sees only user DSNs.
        If ExistOdbcDataSource(dsnName) Then

            If deleteDsn Then

                ' Only reached for a DSN in the current user's list, so ODBC_REMOVE_DSN (the
                ' user-DSN variant) is used. Any failure becomes an InvalidOperationException, so
                ' False is never returned on this path.
                If Not SQLConfigDataSourceW(vbAPINull, CType(RequestFlags.ODBC_REMOVE_DSN, UInt16), driverName, attributes) Then

                    Dim builder = New StringBuilder(512)
                    Dim errorCode = 0
                    Dim pcbBufferMax = 0

                    ' Index 1 reads the first queued installer error. The 512-char capacity caps
                    ' the message length, and pcbBufferMax only receives the message length, which
                    ' is not used.
                    SQLInstallerError(1, errorCode, builder, builder.Capacity, pcbBufferMax)
                    Throw New InvalidOperationException(String.Format("Error {0}: {1}", errorCode, builder))

                End If

                Return True

            End If

            ' An existing DSN is updated in place with ODBC_CONFIG_DSN rather than added a second
            ' time, so the Create methods also serve as "create or update".
            If Not SQLConfigDataSourceW(vbAPINull, CType(RequestFlags.ODBC_CONFIG_DSN, UInt16), driverName, attributes) Then

                Dim builder = New StringBuilder(512)
                Dim errorCode = 0
                Dim pcbBufferMax = 0

                SQLInstallerError(1, errorCode, builder, builder.Capacity, pcbBufferMax)
                Throw New InvalidOperationException(String.Format("Error {0}: {1}", errorCode, builder))

            End If

            Return True

        End If

        ' Deleting a DSN that is not listed makes no installer call and returns False instead of
        ' throwing.
        If deleteDsn Then
            Return False
        End If

        If Not SQLConfigDataSourceW(vbAPINull, CType(RequestFlags.ODBC_ADD_DSN, UInt16), driverName, attributes) Then

            Dim builder = New StringBuilder(512)
            Dim errorCode = 0
            Dim pcbBufferMax = 0

            SQLInstallerError(1, errorCode, builder, builder.Capacity, pcbBufferMax)
            Throw New InvalidOperationException(String.Format("Error {0}: {1}", errorCode, builder))

        End If

        Return True
    End Function

#End Region

#Region "Dsn functions"

    ''' <summary>
    ''' Gets a value indicating whether the Data Source Name (DSN) exists.
    ''' </summary>
    ''' <param name="dsnName">The name of the Data Source Name (DSN) to check.</param>
    ''' <returns>True if the DSN exists; otherwise false.</returns>
    Public Function ExistOdbcDataSource(dsnName As String) As Boolean
        ' Blank names count as absent instead of throwing, so callers can probe freely.
        If String.IsNullOrWhiteSpace(dsnName) Then
            Return False
        End If

        Dim entries = OdbcDataSources.GetOdbcDsnList()

        For Each entry In entries

            ' Names are compared case-insensitively, so "MyDsn" matches "MYDSN".
            If String.Equals(dsnName, entry, StringComparison.InvariantCultureIgnoreCase) Then
                Return True
            End If

        Next

        Return False
    End Function

    ''' <summary>
    ''' Gets a value indicating whether the ODBC driver exists.
    ''' </summary>
    ''' <param name="driverName">The name of the ODBC driver to check.</param>
    ''' <returns>True if the driver exists; otherwise false.</returns>
    Public Function ExistOdbcDriver(driverName As String) As Boolean
        If String.IsNullOrWhiteSpace(driverName) Then
            Return False
        End If

        Dim entries = OdbcDataSources.GetDriverList()

        For Each entry In entries

            If String.Equals(driverName, entry, StringComparison.InvariantCultureIgnoreCase) Then
                Return True
            End If

        Next

        Return False
    End Function

    ''' <summary>
    ''' Gets a list of all Data Source Names (DSNs).
    ''' </summary>
    ''' <returns>A list of DSNs.</returns>
    Public Function GetOdbcDsnList() As List(Of String)
        Dim output = New List(Of String)()

        ' Value names under this HKCU key are the user DSNs. System DSNs under HKLM are not
        ' included. A missing key yields an empty list rather than Nothing.
        Using branch As RegistryKey = Registry.CurrentUser.OpenSubKey(OdbcDataSources.vbREGKEY_ODBCList)

            If branch IsNot Nothing Then
                output.AddRange(branch.GetValueNames())
            End If

        End Using

        Return output
    End Function

    ''' <summary>
    ''' Gets a list of all ODBC drivers.
    ''' </summary>
    ''' <returns>A list of ODBC drivers.</returns>
    Public Function GetDriverList() As List(Of String)
        Dim output = New List(Of String)()

        ' Read from HKLM, which a 32-bit process sees through the WOW64 redirected view. The
        ' result therefore lists drivers of the process's own bitness. A missing key gives an
        ' empty list.
        Using branch As RegistryKey = Registry.LocalMachine.OpenSubKey(OdbcDataSources.vbREGKEY_ODBCDriverList)

            If branch IsNot Nothing Then
                output.AddRange(branch.GetValueNames())
            End If

        End Using

        Return output
    End Function

    ''' <summary>
    ''' Reads the value of the specified DSN attribute.
    ''' </summary>
    ''' <param name="dsnName">The name of the Data Source Name (DSN) to check.</param>
    ''' <param name="attributeName">The name of the DSN attribute to read.</param>
    ''' <returns>The value of the specified attribute.</returns>
    Public Function ReadAttribute(
        dsnName As String,
        attributeName As String
    ) As String
        If String.IsNullOrWhiteSpace(dsnName) Then
            Throw New ArgumentNullException("dsnName")
        End If

        If String.IsNullOrWhiteSpace(attributeName) Then
            Throw New ArgumentNullException("attributeName")
        End If

        ' Checked against the user DSN list first, so a DSN known only as a system DSN is reported
        ' as not found.
        If Not OdbcDataSources.ExistOdbcDataSource(dsnName) Then
            Throw New InvalidOperationException(String.Format("Der ODBC Eintrag ""{0}"" konnte nicht gefunden werden.", dsnName))
        End If

        ' Each user DSN keeps its settings as values under a subkey named after the DSN, e.g.
        ' SOFTWARE\ODBC\ODBC.INI\MyDsn.
        Dim subKey As String = OdbcDataSources.vbREGKEY_ODBCINI & "\" & dsnName

        Using branch As RegistryKey = Registry.CurrentUser.OpenSubKey(subKey)

            ' Reached when the DSN is listed but has no settings subkey.
            If branch Is Nothing Then
                Throw New InvalidOperationException(String.Format("Der Registry-Pfad ""{0}"" konnte nicht gefunden werden.", subKey))
            End If

            ' The "" default means a missing attribute returns an empty string, not Nothing.
            ' Environment variables such as %TEMP% are returned unexpanded.
            Dim result As Object = branch.GetValue(attributeName, "", RegistryValueOptions.DoNotExpandEnvironmentNames)

            If result Is Nothing Then
                Return Nothing
            End If

            Return CType(result, String)
        End Using
    End Function

#End Region

End Module
