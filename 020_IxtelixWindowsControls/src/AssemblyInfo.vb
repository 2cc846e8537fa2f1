Imports System.Runtime.CompilerServices

' The tests reach the saved browser filters through DBFilterMigHelper's Friend members, as
' BrowserControl does.
<Assembly: InternalsVisibleTo("WindowsControls.Tests")>
