Imports System.Runtime.CompilerServices

' The report server UI (006), the utility part (026) and the tests call Friend members of this part.
<Assembly: InternalsVisibleTo("Ixtelix.ReportServer.UI")>
<Assembly: InternalsVisibleTo("Ixtelix.ReportServer.Utility")>
<Assembly: InternalsVisibleTo("ReportServerApi.Tests")>
