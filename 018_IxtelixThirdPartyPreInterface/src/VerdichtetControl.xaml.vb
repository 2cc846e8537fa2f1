' Code-behind of a control in which a checkbox turns condensing on and off and two radio buttons
' choose Kostenstelle or Anlage. User clicks pass through the handlers into SelectedOption, which
' raises SelectedOptionChanged and remembers the last choice other than Non, so checking the box
' again restores it. DisplaySelectedOption sets the same state from outside while _surpressEvents
' is raised, so the GUI follows without raising the event.
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class VerdichtetControl

    Public Delegate Sub SelectedOptionChangedEventHandler(ByVal op As VerdichtOption)
    Private _selectedOption As VerdichtOption
    Private _oldOption As VerdichtOption
    Private _surpressEvents As Boolean
    Public Event SelectedOptionChanged As SelectedOptionChangedEventHandler

    Private WriteOnly Property SelectedOption() As VerdichtOption
        Set(ByVal value As VerdichtOption)
            If _selectedOption <> value Then
                ' The event fires before _selectedOption changes, so a handler still finds the
                ' previous value in the field; setting the current value raises nothing.
                RaiseEvent SelectedOptionChanged(value)
                _selectedOption = value
                ' Ziehe alten Option, falls nötig.
                If (value <> VerdichtOption.Non) Then
                    _oldOption = value
                End If
            End If
        End Set
    End Property

    Private ReadOnly Property OldOption() As VerdichtOption
        Get
            ' Any value other than Kostenstelle or Anlage, including the initial Non (0), falls
            ' back to Kostenstelle.
            If _oldOption <> VerdichtOption.Kostenstelle And _oldOption <> VerdichtOption.Anlage Then
                Return VerdichtOption.Kostenstelle
            Else
                Return _oldOption
            End If
        End Get
    End Property

    Public Sub DisplaySelectedOption(ByVal op As VerdichtOption)
        ' Gui aktualisieren.
        ' Keine Events für Checkbox, radio-buttons und SelectedOption werden aufgerufen.
        _surpressEvents = True

        ' The fields are written directly rather than through SelectedOption, so no change event
        ' is raised.
        _selectedOption = op
        If (op <> VerdichtOption.Non) Then
            _oldOption = op
        End If
        Select Case op
            Case VerdichtOption.Non
                check_verdichtet.IsChecked = False
            Case VerdichtOption.Kostenstelle
                check_verdichtet.IsChecked = True
                radio_nach_datum.IsChecked = True
            Case VerdichtOption.Anlage
                check_verdichtet.IsChecked = True
                radio_nach_anlagen.IsChecked = True
        End Select

        _surpressEvents = False
    End Sub

    Private Sub radio_option_Checked(sender As Object, e As RoutedEventArgs)
        If Not _surpressEvents Then
            Dim btn As RadioButton = DirectCast(sender, RadioButton)
            ' The button's index in panel_verdichted_options picks the option: 0 gives
            ' Kostenstelle, 1 gives Anlage, and any other index throws.
            Select Case panel_verdichted_options.Children.IndexOf(btn)
                Case 0
                    SelectedOption = VerdichtOption.Kostenstelle
                Case 1
                    SelectedOption = VerdichtOption.Anlage
                Case Else
                    Throw New NotImplementedException
            End Select
        End If
    End Sub

    Private Sub OnCheckBoxChecked(sender As Object, e As RoutedEventArgs) Handles check_verdichtet.Checked
        If Not _surpressEvents Then
            ' Example: choosing Anlage, then unchecking, leaves _oldOption at Anlage, so checking
            ' again selects Anlage.
            SelectedOption = OldOption

            If OldOption = VerdichtOption.Kostenstelle Then
                radio_nach_datum.IsChecked = True
            Else
                radio_nach_anlagen.IsChecked = True
            End If
        End If
    End Sub

    Private Sub OnCheckBoxUnchecked(sender As Object, e As RoutedEventArgs) Handles check_verdichtet.Unchecked
        If Not _surpressEvents Then
            SelectedOption = VerdichtOption.Non
        End If
    End Sub
End Class
