' Empty code-behind for a WPF control, adding no members or event handlers.
Imports System.Windows
Public Class ActivatedLicensesControl

End Class
