' Code-behind for a XAML view whose DataContext must be a MirusUrlViewModel. On load it sets the
' host window's minimum size and restores its saved size and position. It closes the window when
' the view model raises CloseWindow and saves the window's size and position when it closes. It
' also copies the view model's password into the password box.
Imports System.Windows.Controls
Imports System.Windows

Public Class MirusUrlControl

    ''' <summary>
    ''' Minimum width and height given to the hosting window when the control loads.
    ''' </summary>
    Private minBreite As Integer = 400
    Private minHoehe As Integer = 150

    Sub New()
        InitializeComponent()
    End Sub

    Protected Overrides Sub OnInitialized(e As EventArgs)

        btn_debug_fill.Visibility = Visibility.Collapsed

        MyBase.OnInitialized(e)
    End Sub

    Private Sub MirusUrlControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Precondition: the control must sit inside a Window, because GetWindow's result is used
        ' without a check.
        Dim window As Window = Window.GetWindow(Me)

        window.MinWidth = minBreite
        window.MinHeight = minHoehe
        Ixtelix.Windows.Tools.WinStateSaver.Current.GetWindowSizeAndPosition(window)

        ' DirectCast throws unless DataContext is a MirusUrlViewModel, so the DataContext must be
        ' set before Loaded fires.
        Dim vm As MirusUrlViewModel = DirectCast(DataContext, MirusUrlViewModel)

        AddHandler vm.CloseWindow, Sub() window.Close()

        AddHandler window.Closed, Sub()
                                      ' Do not depend on size change events
                                      Ixtelix.Windows.Tools.WinStateSaver.Current.SetWindowSizeAndPosition(window)
                                  End Sub

        ' The password box is filled in code; its Pass binding carries what the user types back to
        ' the view model.
        txt_password.Pass = vm.Password

    End Sub

    Private Sub btn_debug_fill_Click(sender As Object, e As RoutedEventArgs) Handles btn_debug_fill.Click
        Dim vm As MirusUrlViewModel = DirectCast(DataContext, MirusUrlViewModel)

        vm.Url = "https://testws.mirus.ch/00000000-0000-0000-0000-000000000000%7Cfibu_0000%7Cfibu_0000/servoy-service/rest_ws/fibuWebservices/{}_rest"
        vm.Username = "<username>"
        txt_password.Pass = "<password>"

    End Sub

End Class
