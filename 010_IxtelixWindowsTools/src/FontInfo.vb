Imports System.Windows
Imports System.Windows.Media

''' <summary>
''' Font settings for text that is built in code (rich text in StringExtensions, the dashboard
''' controls): family, size in points, brush, style, weight and stretch.
''' </summary>
Public Class FontInfo

    Public Sub New()
    End Sub

    Public Sub New(family As FontFamily, size As Double)
        Me.Family = family
        Me.Size = size
    End Sub

#Region " Properties "

    Public Property Family As FontFamily

    ''' <summary>
    ''' The size in points. 0 counts as unset (see StringExtensions.RtfSetFormat).
    ''' </summary>
    Public Property Size As Double

    Public Property BrushColor As Brush = Brushes.Black
    Public Property Style As FontStyle = FontStyles.Normal
    Public Property Weight As FontWeight = FontWeights.Normal
    Public Property Stretch As FontStretch = FontStretches.Normal

    ''' <summary>
    ''' The size in device-independent pixels (1/96 inch), the unit of WPF's FontSize.
    ''' </summary>
    Public ReadOnly Property SizeInPixels As Double
        Get
            Return Size * 96.0 / 72.0
        End Get
    End Property

    ' The names that XAML bindings use (FontInfo.FontFamily, FontInfo.FontSize, FontInfo.Brush ...).
    Public ReadOnly Property FontFamily As FontFamily
        Get
            Return Family
        End Get
    End Property
    Public ReadOnly Property FontSize As Double
        Get
            Return SizeInPixels
        End Get
    End Property
    Public ReadOnly Property FontStyle As FontStyle
        Get
            Return Style
        End Get
    End Property
    Public ReadOnly Property FontWeight As FontWeight
        Get
            Return Weight
        End Get
    End Property
    Public ReadOnly Property FontStretch As FontStretch
        Get
            Return Stretch
        End Get
    End Property
    Public ReadOnly Property Brush As Brush
        Get
            Return BrushColor
        End Get
    End Property

#End Region

End Class
