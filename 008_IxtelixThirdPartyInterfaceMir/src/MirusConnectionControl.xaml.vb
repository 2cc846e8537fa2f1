' Runs a two-step dialog in which the user first picks a client from one grid and then a fiscal
' year for that client from a second grid, swapping each step's control into placeholder_control.
' Edits go into a separate ConnectionHolder whose RequestAPI is a deep copy of the shared
' connection's, so the shared ConnectionSetter changes only when SaveNewSettings runs on the final
' step. The CurrControl setter drives every step switch: it saves the outgoing grid's layout,
' wires up the new grid through ChangeToControl and restores that grid's layout. Selection
' handlers enable the next button, and closing the host window stores grid and window state.
Imports System.Windows
Imports System.Windows.Controls
Imports Ixtelix.Windows.Tools
Imports Ixtelix.ThirdParty.PreInterface

Public Class MirusConnectionControl

    Private Const NEXT_BUTTON_TEXT = "Weiter"
    Private Const SAVE_BUTTON_TEXT = "Speichern"
    Private minBreite As Integer = 300
    Private minHoehe As Integer = 350
    ''' <summary>
    ''' heightOffset is subtracted from this control's ActualHeight to cap the grid height; for
    ''' example, an ActualHeight of 500 gives a MaxHeight of 425.
    ''' </summary>
    Private heightOffset As Integer = 75

    Private _currControl As UserControl
    Private _oldCon As ConnectionSetter
    Private _newCon As ConnectionHolder

    Private Sub MirusConnectionControl_Initialized(sender As Object, e As System.EventArgs) Handles Me.Initialized
        ' The working holder must exist before CurrControl is set, because ChangeToControl loads
        ' the client list through _newCon.
        _oldCon = MirusClassFactory.ConnectionInstance
        _newCon = New ConnectionHolder
        _newCon.RequestAPI = _oldCon.RequestAPI.DeepCopy
        CurrControl = New MandantNrPickerControl()
    End Sub

    Public Property CurrControl() As UserControl
        Set(ByVal value As UserControl)
            ' The outgoing grid's layout is saved before it is replaced; on the first assignment
            ' _currControl is Nothing and there is nothing to save.
            If _currControl IsNot Nothing Then SaveGridSize(_currControl)
            Me.placeholder_control.Content = value
            ' _currControl must be updated before ChangeToControl, which casts it to reach the new
            ' grid; LoadGridSize runs last so stored settings are applied after the columns exist.
            _currControl = value
            ChangeToControl(value.GetType)
            LoadGridSize(value)
        End Set
        Get
            Return _currControl
        End Get
    End Property

    Private Sub SaveGridSize(control As UserControl)
        If TypeOf control Is MandantNrPickerControl Then
            WinStateSaver.Current.SetDataGridSettings(CType(control, MandantNrPickerControl).dgFibuMandantPicker, True, Nothing)
        ElseIf TypeOf control Is GjahrPickerControl Then
            WinStateSaver.Current.SetDataGridSettings(CType(control, GjahrPickerControl).dgFibuGjahrPicker, True, Nothing)
        End If
    End Sub

    Private Sub LoadGridSize(control As UserControl)
        If TypeOf control Is MandantNrPickerControl Then
            WinStateSaver.Current.GetDataGridSettings(CType(control, MandantNrPickerControl).dgFibuMandantPicker, True, Nothing)
        ElseIf TypeOf control Is GjahrPickerControl Then
            WinStateSaver.Current.GetDataGridSettings(CType(control, GjahrPickerControl).dgFibuGjahrPicker, True, Nothing)
        End If
    End Sub

    Private Sub ChangeToControl(controlType As Type)
        Select Case controlType
            Case GetType(MandantNrPickerControl)
                ' On the first step, back has nowhere to go, and next stays off until
                ' Mandant_Selected sees a client.
                btn_back.IsEnabled = False
                btn_next.IsEnabled = False
                btn_next.Content = NEXT_BUTTON_TEXT
                With CType(_currControl, MandantNrPickerControl).dgFibuMandantPicker
                    .ItemsSource = _newCon.ReloadMandanten
                    .Columns.Add(PreInterface.BasicUtility.CreateGridColumn("Nr", "mandantnr"))
                    .Columns.Add(PreInterface.BasicUtility.CreateGridColumn("Name", "name"))
                    AddHandler .SelectionChanged, AddressOf Mandant_Selected
                    AddHandler .PreviewKeyDown, AddressOf OnEnterKeyDown
                End With
            Case GetType(GjahrPickerControl)
                btn_back.IsEnabled = True
                btn_next.IsEnabled = False
                ' On the final step the next button becomes the save button, still disabled until
                ' a year is selected.
                btn_next.Content = SAVE_BUTTON_TEXT
                With CType(_currControl, GjahrPickerControl).dgFibuGjahrPicker
                    ' The year list comes from the client chosen in the first step and is queried
                    ' with the working RequestAPI; this step is only reachable once
                    ' Mandant_Selected has set a non-null client.
                    .ItemsSource = _newCon.CurrMandant.SetGjahrList(_newCon.RequestAPI)
                    .MaxHeight = Me.ActualHeight - heightOffset
                    With .Columns
                        .Add(PreInterface.BasicUtility.CreateGridColumn("bez", "bez"))
                        .Add(PreInterface.BasicUtility.CreateGridColumn("Jahr", "startjahr"))
                        .Add(PreInterface.BasicUtility.CreateGridColumn("StartMonat", "startmonat"))
                        .Add(PreInterface.BasicUtility.CreateGridColumn("Perioden", "anzahlperioden"))
                        .Add(PreInterface.BasicUtility.CreateGridColumn("Zusatzperioden", "anzahlzusatzperioden"))
                    End With
                    AddHandler .SelectionChanged, AddressOf Gjahr_Selected
                    AddHandler .PreviewKeyDown, AddressOf OnEnterKeyDown
                End With
        End Select
    End Sub

    Private Sub SaveNewSettings()
        With _oldCon
            ' Only the client list and the two selections are copied back; the shared connection's
            ' RequestAPI is left as it was.
            .Mandanten = _newCon.Mandanten
            .CurrMandant = _newCon.CurrMandant
            .CurrGjahr = _newCon.CurrGjahr
        End With
    End Sub

    ''' <summary>
    ''' Recomputes the active grid's height cap from the current ActualHeight, using the same offset
    ''' as ChangeToControl.
    ''' </summary>
    Public Sub SetGridMaxHeight()
        If TypeOf _currControl Is MandantNrPickerControl Then
            CType(_currControl, MandantNrPickerControl).dgFibuMandantPicker.MaxHeight = Me.ActualHeight - heightOffset
        ElseIf TypeOf _currControl Is GjahrPickerControl Then
            CType(_currControl, GjahrPickerControl).dgFibuGjahrPicker.MaxHeight = Me.ActualHeight - heightOffset
        End If
    End Sub

    Private Sub GoNext()
        Select Case CurrControl.GetType
            Case GetType(MandantNrPickerControl)
                CurrControl = New GjahrPickerControl()
            Case GetType(GjahrPickerControl)
                ' On the last step, next commits the working selections and closes the host window
                ' with a positive dialog result.
                SaveNewSettings()
                Dim win = UIHelper.GetWindow(Me)
                If win IsNot Nothing Then
                    win.DialogResult = True
                    win.Close()
                End If
        End Select
    End Sub

    Private Sub btn_next_Click(sender As Object, e As RoutedEventArgs) Handles btn_next.Click
        GoNext()
    End Sub

    Private Sub btn_back_Click(sender As Object, e As RoutedEventArgs) Handles btn_back.Click
        Select Case CurrControl.GetType
            Case GetType(MandantNrPickerControl)

            Case GetType(GjahrPickerControl)
                CurrControl = New MandantNrPickerControl
                ' Going back builds a fresh client step and reselects the previously chosen
                ' client; if that object is in the reloaded list, the SelectionChanged handler
                ' turns next on again.
                CType(CurrControl, MandantNrPickerControl).dgFibuMandantPicker.SelectedItem = _newCon.CurrMandant
        End Select
    End Sub

    Private Sub btn_cancel_Click(sender As Object, e As RoutedEventArgs) Handles btn_cancel.Click
        Dim win = UIHelper.GetWindow(Me)
        If win IsNot Nothing Then
            win.DialogResult = False
            win.Close()
        End If
    End Sub


    Private Sub Mandant_Selected(sender As Object, e As SelectionChangedEventArgs)
        ' TryCast leaves CurrMandant as Nothing when the selection is cleared, which disables
        ' next.
        _newCon.CurrMandant = TryCast(CType(_currControl, MandantNrPickerControl).dgFibuMandantPicker.SelectedItem, Mandant)
        If _newCon.CurrMandant IsNot Nothing Then
            btn_next.IsEnabled = True
        Else
            btn_next.IsEnabled = False
        End If
    End Sub

    Private Sub Gjahr_Selected(sender As Object, e As SelectionChangedEventArgs)
        _newCon.CurrGjahr = TryCast(CType(_currControl, GjahrPickerControl).dgFibuGjahrPicker.SelectedItem, Gjahr)
        If _newCon.CurrGjahr IsNot Nothing Then
            btn_next.IsEnabled = True
        Else
            btn_next.IsEnabled = False
        End If
    End Sub

    Private Sub WindowClosing(sender As Object, e As EventArgs)
        ' QuerryUtility error messages are switched on in Loaded and off again once the window
        ' closes, and the layout of whichever step is showing is stored.
        QuerryUtility.ShowErrorMessage = False
        SaveGridSize(CurrControl)
    End Sub

    Private Sub MirusConnectionControl_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Dim win = Window.GetWindow(Me)
        ' Window.GetWindow needs the control to be attached to its window, which holds by Loaded;
        ' the grid layout is loaded again here for the first step.
        WinStateSaver.Current.GetWindowSizeAndPosition(win)
        LoadGridSize(CurrControl)
        AddHandler win.Closed, AddressOf WindowClosing
        win.MinWidth = minBreite
        win.MinHeight = minHoehe
        AddHandler win.Closed, Sub() WinStateSaver.Current.SetWindowSizeAndPosition(win)
        QuerryUtility.ShowErrorMessage = True
    End Sub

    Private Sub MirusConnectionControl_KeyUp(sender As Object, e As Input.KeyEventArgs) Handles Me.KeyUp
        ' Enter advances only when next is enabled; when the button itself has keyboard focus, its
        ' own click already handles Enter, so skipping it here keeps GoNext from running twice.
        If e.Key = Input.Key.Enter AndAlso btn_next.IsEnabled AndAlso Not btn_next.IsKeyboardFocused Then
            GoNext()
        End If
    End Sub

    ''' <summary>
    ''' Attached to each grid's PreviewKeyDown so that Enter does not reach the DataGrid, which
    ''' would otherwise move the selection down a row; the key-up handler then advances the step.
    ''' </summary>
    Private Sub OnEnterKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)
        If e.Key = Input.Key.Enter Then
            e.Handled = True
        End If

    End Sub


End Class
