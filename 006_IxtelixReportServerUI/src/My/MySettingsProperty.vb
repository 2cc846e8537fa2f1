' Exposes the project's settings singleton as My.Settings, returning the Settings.Default instance
' on every access while the module name stays hidden.
Namespace My

    <Global.Microsoft.VisualBasic.HideModuleName(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")> _
        Friend ReadOnly Property Settings() As Global.Ixtelix.ReportServer.UI.Settings
            Get
                Return Global.Ixtelix.ReportServer.UI.Settings.Default
            End Get
        End Property
    End Module
End Namespace
