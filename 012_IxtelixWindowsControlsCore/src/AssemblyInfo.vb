Imports System.Windows

' The default templates of DataNavigationControl, EditButtonsControl, ImageButton and ImageLabel
' are in Themes/Generic.xaml of this assembly.
<Assembly: ThemeInfo(ResourceDictionaryLocation.None, ResourceDictionaryLocation.SourceAssembly)>
