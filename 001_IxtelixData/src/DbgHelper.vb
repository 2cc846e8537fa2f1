' Debug-only output hook: calls to DtObjDebugPrint are dropped unless DEBUG_DTOBJ is defined.
Imports System.Diagnostics

Friend Module DbgHelper
    Friend Const isDbgObjActive As Boolean = False

    <Conditional("DEBUG_DTOBJ")>
    <DebuggerStepThrough()>
    Friend Sub DtObjDebugPrint(message As String)
        ' Do nothing
    End Sub
End Module
