' Shows the length of a string DataContext against a configured maximum, as "current/max". The
' constructor merges a shared style dictionary into the control's resources. When DataContext
' changes to a different value, the handler recomputes Text. It clears the text for null or empty
' strings, and leaves it unchanged for non-string contexts or in the designer.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

Public Class LimitedTextBlock

  Inherits TextBlock

#Region "Fields "
  ''' <summary>
  ''' Registered under "MaximumLength" so XAML and bindings reach the same wrapper property below;
  ''' defaults to 0.
  ''' </summary>
  Public Shared ReadOnly MaxLengthProperty As DependencyProperty = DependencyProperty.Register("MaximumLength", GetType(Integer), GetType(LimitedTextBlock), New FrameworkPropertyMetadata(0))
#End Region

#Region "Ctor"
  Public Sub New()
    If Resources Is Nothing Then Resources = New ResourceDictionary

    Resources.MergedDictionaries.Add(New ResourceDictionary With {.Source = New Uri("pack://application:,,,/Ixtelix.Windows.Styles.Modern;component/Themes/ControlTemplatesAndStyles.xaml", UriKind.RelativeOrAbsolute)})
  End Sub


  Private ReadOnly Property Length As Integer
    Get
      If DataContext Is Nothing Then Return 0

      ' Reached only after the handler has filtered out non-string contexts.
      Return CStr(DataContext).Length
    End Get
  End Property
#End Region

#Region "Methods"
  Private Sub LimitedTextBlock_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged
    If DesignerProperties.GetIsInDesignMode(Me) Then Exit Sub

    If DataContext IsNot Nothing AndAlso Not TypeOf DataContext Is String Then Exit Sub

    If Equals(e.NewValue, e.OldValue) Then Exit Sub

    With Length
      If .Equals(0) Then
        Text = String.Empty

        Exit Sub
      End If

      ' For example, "abcde" with MaximumLength 20 gives "5/20".
      Text = $"{ .ToString}/{MaximumLength}"
    End With
  End Sub
#End Region

#Region "Properties"
  <Category("Data")>
  <Bindable(True)>
  <DefaultValue(0)>
  Public Property MaximumLength As Integer
    Get
      Return GetValue(MaxLengthProperty)
    End Get
    Set(value As Integer)
      SetValue(MaxLengthProperty, value)
    End Set
  End Property
#End Region
End Class
