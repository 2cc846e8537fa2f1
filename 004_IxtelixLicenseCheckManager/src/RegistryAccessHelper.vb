' Reads machine and configuration values from the local-machine registry, and the current user's
' SID, returning Nothing when a key or value is absent. Both GetRegistryKeyValue overloads do all
' registry reads: the first picks the 64- or 32-bit view from the operating system, and the second
' takes the view from the caller. The product id and installation type are tried under Windows
' NT\CurrentVersion first, then under Windows\CurrentVersion. Two helpers build and split
' pipe-separated strings.
Imports Microsoft.Win32
Imports System.IO

Public Module RegistryAccessHelper

    Public Function GetRegistryKeyValue(baseRegistryKey As RegistryHive, subRegistryPath As String, valueName As String, Optional defaultValue As Object = Nothing) As Object
        Dim curValue = defaultValue
        ' On a 64-bit OS the 64-bit view is opened even from a 32-bit process, so reads are not
        ' redirected to WOW6432Node.
        Dim curView = If(Environment.Is64BitOperatingSystem, RegistryView.Registry64, RegistryView.Registry32)
        Using baseKey = RegistryKey.OpenBaseKey(baseRegistryKey, curView)
            If baseKey Is Nothing Then
                Return curValue
            End If
            Using regKey = baseKey.OpenSubKey(subRegistryPath)
                If regKey Is Nothing Then
                    Return curValue
                End If
                ' GetValue returns defaultValue when the value name is missing, so a missing key
                ' and a missing value both give defaultValue.
                curValue = regKey.GetValue(valueName, defaultValue)
            End Using
        End Using
        Return curValue
    End Function

    Public Function GetDeviceIdFromRegistry() As String
        Dim returnValue = GetRegistryKeyValue(RegistryHive.LocalMachine, "SOFTWARE\Microsoft\Windows NT\CurrentVersion", "ProductId")
        If returnValue IsNot Nothing Then
            Return returnValue.ToString
        End If
        ' Reached only when the first location had no value.
        returnValue = GetRegistryKeyValue(RegistryHive.LocalMachine, "SOFTWARE\Microsoft\Windows\CurrentVersion", "ProductId")
        If returnValue IsNot Nothing Then
            Return returnValue.ToString
        End If
        Return Nothing
    End Function

    Public Function GetRegistryKeyValue(registryView As RegistryView, baseRegistryKey As RegistryHive, subRegistryPath As String, valueName As String, Optional defaultValue As Object = Nothing) As Object
        Dim curValue = defaultValue
        Using baseKey = RegistryKey.OpenBaseKey(baseRegistryKey, registryView)
            If baseKey Is Nothing Then
                Return curValue
            End If
            Using regKey = baseKey.OpenSubKey(subRegistryPath)
                If regKey Is Nothing Then
                    Return curValue
                End If
                curValue = regKey.GetValue(valueName, defaultValue)
            End Using
        End Using
        Return curValue
    End Function

    Public Function GetLicenseDirectoryFromRegistry() As String
        ' The WOW6432Node branch is named explicitly because the first overload reads the 64-bit
        ' view on 64-bit systems.
        Dim returnValue = GetRegistryKeyValue(RegistryHive.LocalMachine, "SOFTWARE\WOW6432Node\Ixtelix\CES", "Cespfad")
        If returnValue IsNot Nothing Then
            ' The stored value is treated as a file path and only its folder is returned, e.g.
            ' "C:\A\B\x.exe" gives "C:\A\B".
            Return IO.Path.GetDirectoryName(returnValue.ToString)
        Else
            Return Nothing
        End If
    End Function

    Public Function GetUserIdFromRegistry() As String
        Dim userId = System.Security.Principal.WindowsIdentity.GetCurrent
        Try
            If userId IsNot Nothing AndAlso userId.User IsNot Nothing Then
                ' Returns the SID of the current Windows identity as a string.
                Return userId.User.Value
            End If
        Catch ex As NotImplementedException
            ' Mono gives no user SID (WindowsIdentity.User); the user id is then Nothing.
        End Try
        Return Nothing
    End Function

    Public Function GetRegistryInstallationType() As String
        Dim returnValue = GetRegistryKeyValue(RegistryHive.LocalMachine, "SOFTWARE\Microsoft\Windows NT\CurrentVersion", "InstallationType")
        If returnValue IsNot Nothing Then
            Return returnValue.ToString
        End If
        returnValue = GetRegistryKeyValue(RegistryHive.LocalMachine, "SOFTWARE\Microsoft\Windows\CurrentVersion", "InstallationType")
        If returnValue IsNot Nothing Then
            Return returnValue.ToString
        End If
        Return Nothing
    End Function

    Friend Function SplitString(value As String, index As Integer) As String
        If String.IsNullOrWhiteSpace(value) Then Return ""
        Dim values = value.Split("|")
        ' For "a|b|c", index 1 gives "b", while index 3 or -1 gives "".
        If index >= 0 AndAlso index < values.Count Then Return values(index)
        Return ""
    End Function

    Friend Function ConcatString(ParamArray values() As String) As String
        ' SplitString reverses this only when no value itself contains "|".
        Return String.Join("|", values)
    End Function

End Module
