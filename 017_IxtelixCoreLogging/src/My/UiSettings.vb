Namespace My

    Partial Friend NotInheritable Class UiSettings

        ''' <summary>
        ''' Fensterpositionen, je Fenster ein Eintrag "Typname|Left|Top|Width|Height|State" (siehe Ixtelix.Core.Settings.WindowPosition).
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute()>
        Public Property WindowPositions() As Global.System.Collections.Specialized.StringCollection
            Get
                ' Keeps window positions as a user-scoped string collection in the settings store;
                ' WindowPosition reads it, replaces or adds one entry per window type, and then
                ' saves the settings.
                Return CType(Me("WindowPositions"), Global.System.Collections.Specialized.StringCollection)
            End Get
            Set
                Me("WindowPositions") = Value
            End Set
        End Property
    End Class
End Namespace
