' Password input that uses a toggle button to switch between a masked PasswordBox and a plain
' TextBox, keeping the Pass dependency property equal to what the user typed in either one.
' Setting Pass from code writes into the visible control, typing writes back into Pass, and
' switching copies the text across.
Imports System.Windows.Controls

''' <summary>
''' Interaktionslogik für ImprovedPasswordBox.xaml
''' </summary>
Public Class ImprovedPasswordBox
    Private _hidePW As Boolean

    Public Shared ReadOnly PassProperty As System.Windows.DependencyProperty =
        System.Windows.DependencyProperty.Register("Pass", GetType(String), GetType(ImprovedPasswordBox), New System.Windows.PropertyMetadata(""))

    Public Property Pass As String
        Get
            Return Me.GetValue(PassProperty).ToString
        End Get
        Set(ByVal value As String)
            Me.SetValue(PassProperty, value)
            ' Only the visible control gets the value; the hidden one receives it when
            ' HidePassword copies it across on the next switch.
            If _hidePW Then
                Me.txt_pw.Password = value
            Else
                Me.txt_tb.Text = value
            End If
        End Set
    End Property

    Public Property HidePW As Boolean
        Get
            Return _hidePW
        End Get
        Set(ByVal value As Boolean)
            _hidePW = value
            HidePassword(value)
        End Set
    End Property

    Private Sub HidePassword(ByVal bool As Boolean)
        If bool Then
            Me.txt_pw.Visibility = System.Windows.Visibility.Visible
            Me.txt_tb.Visibility = System.Windows.Visibility.Collapsed
            Me.txt_pw.Password = Me.txt_tb.Text
        Else
            Me.txt_pw.Visibility = System.Windows.Visibility.Collapsed
            Me.txt_tb.Visibility = System.Windows.Visibility.Visible
            Me.txt_tb.Text = Me.txt_pw.Password
        End If
    End Sub

    Private Sub ImprovedPasswordBox_Initialized(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Initialized
        ' Starts masked; going through the property setter also applies the matching visibility.
        HidePW = True

        AddHandler Me.btn_show.Click, Sub() HidePW = Not btn_show.IsChecked.Value
        AddHandler Me.txt_pw.PasswordChanged, Sub()
                                                  ' Uses SetValue instead of the Pass setter so the
                                                  ' typed text is not written back into the control.
                                                  Me.SetValue(PassProperty, txt_pw.Password)
                                              End Sub

        AddHandler Me.txt_tb.TextChanged, Sub()
                                              Me.SetValue(PassProperty, txt_tb.Text)
                                          End Sub
    End Sub
End Class
