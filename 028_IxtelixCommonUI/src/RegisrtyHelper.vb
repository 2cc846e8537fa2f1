Imports Microsoft.Win32

'schlüssel auf dem rechner merken - für die letzte Verbindung
Module RegisrtyHelper


    Friend Sub SaveToRegisrty(regKeyName As String, valueName As String, value As Object)

        ' Opened read-only just to check that the key exists; SetValue reopens it by full name to
        ' write. If the key is missing, nothing is saved.
        Using Key As RegistryKey = Registry.CurrentUser.OpenSubKey(regKeyName, False)
            If Key Is Nothing Then
                Exit Sub
            End If
            Registry.SetValue(Key.Name, valueName, value, RegistryValueKind.String)
        End Using

    End Sub

End Module
