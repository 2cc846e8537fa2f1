' Reads the ODBC driver names for the two database families from fixed subkeys under
' HKEY_LOCAL_MACHINE, which CesProfile uses when registering DSNs.
Option Explicit On
Option Strict On
Imports Microsoft.Win32
Module OdbcDriverSettings
    Private Const SQLSETTINGS As String = "SOFTWARE\IXTELIX\Driver Settings\SQL Server"
    Private Const ANYSETTINGS As String = "SOFTWARE\IXTELIX\Driver Settings\SQL Anywhere"

    Friend Function GetSqlDriverName() As String
        Using key = Registry.LocalMachine.OpenSubKey(SQLSETTINGS)
            If key IsNot Nothing Then
                ' A missing DriverName value converts to Nothing, which callers treat the same as
                ' a missing key.
                Return CStr(key.GetValue("DriverName"))
            End If
        End Using
        ' Returned when the subkey is absent, so DSN creation is skipped.
        Return Nothing
    End Function
    Friend Function GetAnywhereDriverName() As String
        Using key = Registry.LocalMachine.OpenSubKey(ANYSETTINGS)
            If key IsNot Nothing Then
                Return CStr(key.GetValue("DriverName"))
            End If
        End Using
        Return Nothing
    End Function
End Module
