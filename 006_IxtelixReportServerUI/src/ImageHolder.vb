Imports System.Windows.Media

''' <summary>
''' The images of a theme (Resources/ClassicStyle.xaml, ModernStyle.xaml), held under the key
''' "ImageHolder" and bound by path, e.g. the search buttons of ReportTreesControl.
''' </summary>
Public Class ImageHolder
    Public Property LeftNavigateImg As ImageSource
    Public Property RightNavigateImg As ImageSource
End Class
