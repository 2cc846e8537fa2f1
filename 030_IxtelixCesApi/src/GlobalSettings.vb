' Holds process-wide flags set once from the command-line arguments.
Option Explicit On
Option Strict On
Public Class GlobalSettings
    Private Shared _isAdmin As Boolean
    Public Shared Property IsAdmin As Boolean
        Get
            Return _isAdmin
        End Get
        Private Set(value As Boolean)
            _isAdmin = value
        End Set
    End Property
    Public Shared Sub Initialize(args As String())
        ' Either "/admin" or "-admin", in any case, enables admin mode; no argument ever turns it
        ' off again.
        If args.Contains("/admin", StringComparer.OrdinalIgnoreCase) Or args.Contains("-admin", StringComparer.OrdinalIgnoreCase) Then
            IsAdmin = True
        End If
    End Sub
End Class
