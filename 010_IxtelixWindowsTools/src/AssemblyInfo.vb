Imports System.Runtime.CompilerServices

' 020 (Ixtelix.Windows.Controls) builds on the Friend members of the layout classes:
' WinStateSaver.ReadColSettings/ApplyColSettings, DataGridColumnSettings.SetDefaultSort (overridden
' in DgColSettings) and RemoveToManyCols.
<Assembly: InternalsVisibleTo("Ixtelix.Windows.Controls")>
