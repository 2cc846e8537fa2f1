''' <summary>
''' Löst Events aus, in einer WPF-Anwendung auf deren UI-Thread.
''' </summary>
Public NotInheritable Class RaiseEventHelper

    ''' <summary>
    ''' Application.Current (WPF), ohne PresentationFramework zu referenzieren; Nothing, wo WPF fehlt (z.B. unter Mono).
    ''' </summary>
    Private Shared ReadOnly s_appCurrent As Reflection.PropertyInfo =
        Type.GetType("System.Windows.Application, PresentationFramework, Version=4.0.0.0, Culture=neutral, PublicKeyToken=31bf3856ad364e35", False)?.GetProperty("Current")

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Führt die Aktion aus, die ein Event auslöst (mit Nothing geschieht nichts). Von einem anderen
    ''' Thread aus wird sie über den Dispatcher der WPF-Anwendung ausgeführt, sofern es eine gibt.
    ''' </summary>
    Public Shared Sub SafeRaiseEvent(action As Action)
        If action Is Nothing Then Return
        Dim app = TryCast(s_appCurrent?.GetValue(Nothing), System.Windows.Threading.DispatcherObject)
        If app IsNot Nothing AndAlso Not app.CheckAccess() Then
            app.Dispatcher.Invoke(System.Windows.Threading.DispatcherPriority.Send, action)
        Else
            action()
        End If
    End Sub

End Class
