Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

''' <summary>
''' A button that shows an image (ImgPath) before its content. The template is in Themes/Generic.xaml.
''' </summary>
Public Class ImageButton
  Inherits Button

  Shared Sub New()
    DefaultStyleKeyProperty.OverrideMetadata(GetType(ImageButton), New FrameworkPropertyMetadata(GetType(ImageButton)))
  End Sub

  Public Shared ReadOnly ImgPathProperty As DependencyProperty =
    DependencyProperty.Register(NameOf(ImgPath), GetType(ImageSource), GetType(ImageButton), New FrameworkPropertyMetadata(Nothing))

  Public Property ImgPath As ImageSource
    Get
      Return CType(GetValue(ImgPathProperty), ImageSource)
    End Get
    Set(value As ImageSource)
      SetValue(ImgPathProperty, value)
    End Set
  End Property

End Class
