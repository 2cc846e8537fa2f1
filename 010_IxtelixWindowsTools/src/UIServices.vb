Imports System.Windows
Imports System.Windows.Threading

Public Module UIServices

    Private IsBusy As Boolean

    ''' <summary>
    ''' Only turning the busy state on is public. It turns itself off once the dispatcher has
    ''' finished the current work.
    ''' </summary>
    Public Sub SetBusyState()
        ' Without WPF (Mono has no PresentationFramework) there is no application to show a
        ' cursor in, as when Application.Current is Nothing.
        Try
            SetBusyState(True)
        Catch ex As IO.FileNotFoundException
        End Try
    End Sub
    Private Sub SetBusyState(busy As Boolean)
        If Application.Current Is Nothing Then Exit Sub
        ' Repeated calls while already busy change nothing and start no further timer.
        If busy <> IsBusy Then
            IsBusy = busy
            System.Windows.Input.Mouse.OverrideCursor = If(busy, System.Windows.Input.Cursors.Wait, Nothing)
            If IsBusy Then
                ' if we are busy we create a background timer to change the state after userCmd end
                Dim timer As System.Windows.Threading.DispatcherTimer = New System.Windows.Threading.DispatcherTimer(TimeSpan.FromSeconds(0), DispatcherPriority.ApplicationIdle, AddressOf dispatcherTimer_Tick, Application.Current.Dispatcher)
            End If
        End If
    End Sub

    Private Sub dispatcherTimer_Tick(sender As Object, e As EventArgs)
        Dim timer As System.Windows.Threading.DispatcherTimer = TryCast(sender, DispatcherTimer)
        If timer IsNot Nothing Then
            SetBusyState(False)
            ' Stopping the timer makes the reset run only once per busy period.
            timer.[Stop]()
        End If
    End Sub

End Module
