Imports System.ComponentModel

''' <summary>
''' CheckBox that HelpFunc.ViewOnly leaves enabled when NotDisable is set.
''' </summary>
Public Class ExtendedCheckBox
    Inherits CheckBox

    <DefaultValue(False)>
    Public Property NotDisable As Boolean
End Class

''' <summary>
''' Button that HelpFunc.ViewOnly leaves enabled when NotDisable is set.
''' </summary>
Public Class ExtendedButton
    Inherits Button

    <DefaultValue(False)>
    Public Property NotDisable As Boolean
End Class

''' <summary>
''' RadioButton that HelpFunc.ViewOnly leaves enabled when NotDisable is set.
''' </summary>
Public Class ExtendedRadioButton
    Inherits RadioButton

    <DefaultValue(False)>
    Public Property NotDisable As Boolean
End Class

''' <summary>
''' Base for user controls; HelpFunc.ViewOnly sets ViewOnly on the controls derived from it.
''' </summary>
Public Class ExtendedUserControl
    Inherits UserControl

    <DefaultValue(False)>
    Public Overridable Property ViewOnly As Boolean
End Class
