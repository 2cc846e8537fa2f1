' A stand-in for Ixtelix.Windows.Styles.Modern, the theme assembly that is not in the repository:
' Themes/ControlTemplatesAndStyles.xaml with the keys that 020 and 021 use, and blank arrow images.
<Assembly: System.Reflection.AssemblyTitle("Ixtelix.Windows.Styles.Modern")>
