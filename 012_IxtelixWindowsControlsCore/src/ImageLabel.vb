Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

''' <summary>
''' A text with an image (ImgPath) before it. The template is in Themes/Generic.xaml.
''' </summary>
Public Class ImageLabel
  Inherits Control

  Shared Sub New()
    ' Makes the ImageLabel style in Themes/Generic.xaml the default one. Without it the control
    ' would take Control's style and show no template.
    DefaultStyleKeyProperty.OverrideMetadata(GetType(ImageLabel), New FrameworkPropertyMetadata(GetType(ImageLabel)))
  End Sub

  ''' <summary>
  ''' Default Nothing, with no metadata options, so a change does not by itself remeasure the
  ''' control.
  ''' </summary>
  Public Shared ReadOnly TextProperty As DependencyProperty =
    DependencyProperty.Register(NameOf(Text), GetType(String), GetType(ImageLabel), New FrameworkPropertyMetadata(Nothing))

  ''' <summary>
  ''' The image as an ImageSource, default Nothing, with the same metadata as Text.
  ''' </summary>
  Public Shared ReadOnly ImgPathProperty As DependencyProperty =
    DependencyProperty.Register(NameOf(ImgPath), GetType(ImageSource), GetType(ImageLabel), New FrameworkPropertyMetadata(Nothing))

  Public Property Text As String
    Get
      Return CStr(GetValue(TextProperty))
    End Get
    Set(value As String)
      SetValue(TextProperty, value)
    End Set
  End Property

  Public Property ImgPath As ImageSource
    Get
      Return CType(GetValue(ImgPathProperty), ImageSource)
    End Get
    Set(value As ImageSource)
      SetValue(ImgPathProperty, value)
    End Set
  End Property

End Class
