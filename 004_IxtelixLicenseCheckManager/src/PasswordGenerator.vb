''' <summary>
''' Support password, asked before a licence of another customer is registered and before
''' deactivations beyond the licence's deletion limit.
''' </summary>
Public NotInheritable Class PasswordGenerator

    Private Sub New()
    End Sub

    ''' <summary>
    ''' The algorithm that generates and verifies the support password is not part of this code,
    ''' so no password can be verified here: every password is refused.
    ''' </summary>
    Public Shared Function CheckPassword(password As String) As Boolean
        Return False
    End Function

End Class
