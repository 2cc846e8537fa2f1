Imports System.Globalization
Imports System.Windows

Namespace Global.Ixtelix.Core.Settings

    ''' <summary>
    ''' Speichert Größe, Position und Zustand eines Fensters in den Benutzereinstellungen
    ''' (My.UiSettings.WindowPositions) und stellt sie wieder her. Schlüssel ist der Typname des Fensters.
    ''' </summary>
    Public NotInheritable Class WindowPosition

        ''' <summary>
        ''' Saves and restores a WPF window's bounds and state as one
        ''' "FullTypeName|Left|Top|Width|Height|State" string in UiSettings.WindowPositions.
        ''' SaveToSettings removes the type's previous entry found by Find, appends a fresh one
        ''' built from RestoreBounds and saves the settings. LoadFromSettings finds the entry the
        ''' same way and parses its fields back with the invariant culture, so numbers round-trip
        ''' the same under any locale. Because the key is the window's type, all windows of one
        ''' class share one stored position. The private constructor leaves only the Shared members.
        ''' </summary>
        Private Sub New()
        End Sub

        Public Shared Sub LoadFromSettings(ByVal window As Window)
            If window Is Nothing Then Exit Sub
            Dim entry = Find(window)
            If entry Is Nothing Then Exit Sub
            ' Field 0 is the type name. Parsing throws when an entry has fewer than six fields, a
            ' field is not a number, or the state is not a WindowState name.
            Dim values = entry.Split("|"c)
            window.Left = Double.Parse(values(1), CultureInfo.InvariantCulture)
            window.Top = Double.Parse(values(2), CultureInfo.InvariantCulture)
            window.Width = Double.Parse(values(3), CultureInfo.InvariantCulture)
            window.Height = Double.Parse(values(4), CultureInfo.InvariantCulture)
            Dim state = CType([Enum].Parse(GetType(WindowState), values(5)), WindowState)
            ' A window stored as minimized reopens in Normal state.
            window.WindowState = If(state = WindowState.Minimized, WindowState.Normal, state)
        End Sub

        Public Shared Sub SaveToSettings(ByVal window As Window)
            ' A minimized window is not saved, so its last saved entry stays in place.
            If window Is Nothing OrElse window.WindowState = WindowState.Minimized Then Exit Sub
            Dim settings = Global.Ixtelix.Core.Logging.My.UiSettings.Default
            If settings.WindowPositions Is Nothing Then settings.WindowPositions = New Specialized.StringCollection()
            Dim old = Find(window)
            If old IsNot Nothing Then settings.WindowPositions.Remove(old)
            ' RestoreBounds is the normal-state rectangle even while the window is maximized, so a
            ' window saved maximized reopens maximized and later restores to its earlier normal
            ' size.
            Dim bounds = window.RestoreBounds
            settings.WindowPositions.Add(String.Join("|", window.GetType().FullName,
                                                     bounds.Left.ToString(CultureInfo.InvariantCulture), bounds.Top.ToString(CultureInfo.InvariantCulture),
                                                     bounds.Width.ToString(CultureInfo.InvariantCulture), bounds.Height.ToString(CultureInfo.InvariantCulture),
                                                     window.WindowState.ToString()))
            settings.Save()
        End Sub

        Private Shared Function Find(ByVal window As Window) As String
            Dim positions = Global.Ixtelix.Core.Logging.My.UiSettings.Default.WindowPositions
            If positions Is Nothing Then Return Nothing
            ' The "|" after the full type name makes the prefix match exact: "App.Main" does not
            ' match an entry for "App.MainWindow". The first matching entry wins.
            Return positions.Cast(Of String)().FirstOrDefault(Function(s) s.StartsWith(window.GetType().FullName & "|", StringComparison.Ordinal))
        End Function

    End Class

End Namespace
