' Keeps the toolbar of a rich-text editor in step with a TextSelection and lets the font-size list
' be stepped up or down. SynchronizeWith reads the font size, weight, style, underline and family
' of the selection and pushes each one into its toolbar control, skipping properties that have no
' single value.
Imports Ixtelix.Windows.Tools
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Documents
Imports System.Windows.Media

''' <summary>
''' Interaction logic for RtfToolbarEditor.xaml
''' </summary>
Partial Public Class RtfToolbarEditor
    Inherits UserControl

    Private Sub RtbToolbarEditor_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        ' Fills the size list with whole numbers from 6 to 72, which is 67 entries.
        Dim start As Double = 6

        Do
            fontSizeRtf.Items.Add(start)
            start = start + 1
        Loop Until start > 72
    End Sub

    Private Sub mbtnIncreaseSize_Click(sender As Object, e As RoutedEventArgs) Handles mbtnIncreaseSize.Click
        Dim currentVal = CDbl(fontSizeRtf.SelectedValue)
        ' 72 and 6 are the ends of the list filled at load, so these steps stay inside it.
        If currentVal <> 72.0 Then
            fontSizeRtf.SelectedValue = currentVal + 1
        End If
    End Sub

    Private Sub mbtnDecreaseFontSize_Click(sender As Object, e As RoutedEventArgs) Handles mbtnDecreaseFontSize.Click
        Dim currentVal = CDbl(fontSizeRtf.SelectedValue)
        If currentVal <> 6.0 Then
            fontSizeRtf.SelectedValue = currentVal - 1
        End If
    End Sub

    Private Sub SetFontWeight(weight As FontWeight)
        bold.IsChecked = (weight = FontWeights.Bold)
    End Sub

    Private Sub SetFontStyle(style As FontStyle)
        italic.IsChecked = (style = FontStyles.Italic)
    End Sub

    Private Sub SetTextDecoration(decoration As TextDecorationCollection)
        underline.IsChecked = decoration.Equals(TextDecorations.Underline)
    End Sub

    Private Sub SetFontSize(value As Double)
        ' The size is converted from pixels to points and rounded to a whole number so that it can
        ' match a list entry. Math.Round uses banker's rounding, so 12.5 becomes 12.
        fontSizeRtf.SelectedValue = Math.Round(HelpFunc.PixelToPoint(value, Me), 0)
    End Sub

    Private Sub SetFontFamily(value As FontFamily)
        fonts.SelectedItem = value
    End Sub

    Private IsSynchronizing As Boolean

    Private Shared Sub Synchronize(Of T)(selection As TextSelection, ByVal [property] As DependencyProperty, methodToCall As Action(Of T))
        ' A selection with mixed values returns UnsetValue, and the control is then left
        ' unchanged.
        Dim value As Object = selection.GetPropertyValue([property])

        If Not value.Equals(DependencyProperty.UnsetValue) Then
            methodToCall.Invoke(CType(value, T))
        End If
    End Sub

    Public Sub SynchronizeWith(selection As TextSelection)

        ' Stays True while the toolbar controls are being updated from the selection.
        IsSynchronizing = True

        Synchronize(Of Double)(selection, TextElement.FontSizeProperty, AddressOf SetFontSize)
        Synchronize(Of FontWeight)(selection, TextElement.FontWeightProperty, AddressOf SetFontWeight)
        Synchronize(Of FontStyle)(selection, TextElement.FontStyleProperty, AddressOf SetFontStyle)
        Synchronize(Of TextDecorationCollection)(selection, Inline.TextDecorationsProperty, AddressOf SetTextDecoration)
        Synchronize(Of FontFamily)(selection, TextElement.FontFamilyProperty, AddressOf SetFontFamily)

        IsSynchronizing = False
    End Sub
End Class
