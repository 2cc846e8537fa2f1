Imports System.Runtime.CompilerServices

' The report server UI (006) and the tests call Friend members of this part.
<Assembly: InternalsVisibleTo("Ixtelix.ReportServer.UI")>
<Assembly: InternalsVisibleTo("ReportServerApi.Tests")>
