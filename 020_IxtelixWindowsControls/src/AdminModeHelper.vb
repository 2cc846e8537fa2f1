''' <summary>
''' Shows the password dialog modally and returns True only after a correct password.
''' </summary>
Public Module AdminModeHelper

    Public Function AdminMode() As Boolean
        Dim d As New AdminWindow()
        Return d.ShowDialog().Value
    End Function

End Module
