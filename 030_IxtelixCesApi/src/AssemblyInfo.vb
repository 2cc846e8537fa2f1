Imports System.Runtime.CompilerServices

' The tests of this part and of 007 Security create and save Ces files through the Friend members.
<Assembly: InternalsVisibleTo("CesApi.Tests")>
<Assembly: InternalsVisibleTo("Security.Tests")>
