''' <summary>
''' Löst Events aus.
''' </summary>
Public NotInheritable Class RaiseEventHelper

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Führt die Aktion aus, die ein Event auslöst (mit Nothing geschieht nichts).
    ''' </summary>
    Public Shared Sub SafeRaiseEvent(action As Action)
        If action Is Nothing Then Return
        action()
    End Sub

End Class
