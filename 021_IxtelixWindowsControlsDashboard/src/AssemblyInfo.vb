Imports System.Runtime.CompilerServices

' The tests reach the timelines' date arithmetic (DayCalculationsHelper, EventWeekStartConverter).
<Assembly: InternalsVisibleTo("Dashboard.Tests")>
