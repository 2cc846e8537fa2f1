Imports System.Runtime.InteropServices
Imports System.Windows

<Assembly: ComVisible(False)>
