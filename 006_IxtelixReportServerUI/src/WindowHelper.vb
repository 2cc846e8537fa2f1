' Optional icon that each window here uses instead of its own.
Imports System.Windows.Media.Imaging

Public Module WindowHelper

    Property SpecialWindowIcon As BitmapImage

End Module
