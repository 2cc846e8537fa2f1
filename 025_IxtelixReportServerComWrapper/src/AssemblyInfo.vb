Imports System.Runtime.InteropServices

' The type library of the ActiveX control RptTreeViewCtrl: ComRegistration writes this id under
' the control's TypeLib key.
<Assembly: Guid("d7eadd4e-89b1-441e-b486-c11089fc6e00")>
