Imports System.Runtime.InteropServices
Imports System.Windows

<Assembly: ComVisible(False)>
<Assembly: InternalsVisibleTo("DBExpImp.Tests")>
