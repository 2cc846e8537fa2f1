Imports System.Runtime.CompilerServices

' The report server UI (006) and the tests call the Friend ReportExtensions of this part.
<Assembly: InternalsVisibleTo("Ixtelix.ReportServer.UI")>
<Assembly: InternalsVisibleTo("ReportServerUtility.Tests")>
