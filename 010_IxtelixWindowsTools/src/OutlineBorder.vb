Imports System.Globalization
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

''' <summary>
''' A Border that draws a second outline (OutlineTile, OutlineWidth) just inside its edge, e.g. as a
''' mouse-over mark (021 DashBoardControl's scroll buttons).
''' </summary>
Public Class OutlineBorder
    Inherits Border

    ''' <summary>
    ''' Default Nothing. AffectsRender makes WPF call OnRender again whenever the brush changes, so
    ''' the outline appears or disappears without further code.
    ''' </summary>
    Public Shared ReadOnly OutlineTileProperty As DependencyProperty =
        DependencyProperty.Register("OutlineTile", GetType(Brush), GetType(OutlineBorder), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.AffectsRender))

    ''' <summary>
    ''' Pen thickness in device-independent units, default 0. A new OutlineBorder therefore draws no
    ''' outline until both OutlineTile and a positive width are set.
    ''' </summary>
    Public Shared ReadOnly OutlineWidthProperty As DependencyProperty =
        DependencyProperty.Register("OutlineWidth", GetType(Double), GetType(OutlineBorder), New FrameworkPropertyMetadata(0.0, FrameworkPropertyMetadataOptions.AffectsRender))

    Public Property OutlineTile As Brush
        Get
            Return CType(GetValue(OutlineTileProperty), Brush)
        End Get
        Set(value As Brush)
            SetValue(OutlineTileProperty, value)
        End Set
    End Property

    Public Property OutlineWidth As Double
        Get
            Return CDbl(GetValue(OutlineWidthProperty))
        End Get
        Set(value As Double)
            SetValue(OutlineWidthProperty, value)
        End Set
    End Property

    Protected Overrides Sub OnRender(dc As DrawingContext)
        ' The border and background are drawn first, so the outline is painted over them.
        MyBase.OnRender(dc)
        If OutlineTile Is Nothing OrElse OutlineWidth <= 0 Then Return
        ' The pen is centred on the rectangle edge, so half the width is added.
        ' BorderThickness.Left 2 and OutlineWidth 4 give inset 4 and a stroke from 2 to 6, just
        ' inside the border. Only the left thickness is used, for all four sides.
        Dim inset As Double = BorderThickness.Left + OutlineWidth / 2
        ' Math.Max keeps the size at 0 or more when the control is smaller than twice the inset,
        ' since Rect rejects negative sizes. At 100 wide with inset 4, the width is 92.
        Dim rect As New Rect(inset, inset, Math.Max(0, ActualWidth - 2 * inset), Math.Max(0, ActualHeight - 2 * inset))
        ' CornerRadius.TopLeft serves as both radii of every corner.
        dc.DrawRoundedRectangle(Nothing, New Pen(OutlineTile, OutlineWidth), rect, CornerRadius.TopLeft, CornerRadius.TopLeft)
    End Sub

End Class

''' <summary>
''' Text drawn with an outline (Stroke, StrokeThickness) around the letters, in the control's font.
''' </summary>
Public Class OutlineTextBlock
    Inherits Control

    ''' <summary>
    ''' AffectsMeasure is set because MeasureOverride sizes the control from the text.
    ''' </summary>
    Public Shared ReadOnly TextProperty As DependencyProperty =
        DependencyProperty.Register("Text", GetType(String), GetType(OutlineTextBlock), New FrameworkPropertyMetadata("", FrameworkPropertyMetadataOptions.AffectsMeasure Or FrameworkPropertyMetadataOptions.AffectsRender))

    Public Shared ReadOnly StrokeProperty As DependencyProperty =
        DependencyProperty.Register("Stroke", GetType(Brush), GetType(OutlineTextBlock), New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.AffectsRender))

    Public Shared ReadOnly StrokeThicknessProperty As DependencyProperty =
        DependencyProperty.Register("StrokeThickness", GetType(Double), GetType(OutlineTextBlock), New FrameworkPropertyMetadata(1.0, FrameworkPropertyMetadataOptions.AffectsRender))

    Public Property Text As String
        Get
            Return CStr(GetValue(TextProperty))
        End Get
        Set(value As String)
            SetValue(TextProperty, value)
        End Set
    End Property

    Public Property Stroke As Brush
        Get
            Return CType(GetValue(StrokeProperty), Brush)
        End Get
        Set(value As Brush)
            SetValue(StrokeProperty, value)
        End Set
    End Property

    Public Property StrokeThickness As Double
        Get
            Return CDbl(GetValue(StrokeThicknessProperty))
        End Get
        Set(value As Double)
            SetValue(StrokeThicknessProperty, value)
        End Set
    End Property

    Private Function GetFormattedText() As FormattedText
        ' Built anew on each call from the control's font, Foreground and the monitor's
        ' PixelsPerDip, so measure and render use the same metrics. A Nothing Text is shown as
        ' empty.
        Return New FormattedText(If(Text, ""), CultureInfo.CurrentUICulture, FlowDirection, New Typeface(FontFamily, FontStyle, FontWeight, FontStretch), FontSize, Foreground, VisualTreeHelper.GetDpi(Me).PixelsPerDip)
    End Function

    Protected Overrides Function MeasureOverride(constraint As Size) As Size
        Dim ft As FormattedText = GetFormattedText()
        ' The constraint is not used: the text is never wrapped or trimmed, and the desired size
        ' is its full extent plus Padding.
        Return New Size(ft.Width + Padding.Left + Padding.Right, ft.Height + Padding.Top + Padding.Bottom)
    End Function

    ''' <summary>
    ''' Without a Stroke the letters are only filled.
    ''' </summary>
    Protected Overrides Sub OnRender(dc As DrawingContext)
        If String.IsNullOrEmpty(Text) Then Return
        ' The geometry starts at the padding offset, matching the space MeasureOverride reserved.
        Dim geometry As Geometry = GetFormattedText().BuildGeometry(New Point(Padding.Left, Padding.Top))
        ' DrawGeometry fills with Foreground and then strokes with the pen, centred on the letter
        ' outlines.
        dc.DrawGeometry(Foreground, If(Stroke Is Nothing, Nothing, New Pen(Stroke, StrokeThickness)), geometry)
    End Sub

End Class
