' Declares an internal login dialog that exposes its Security object and returns an integer dialog
' result.
Imports System.Runtime.InteropServices

Namespace UI

    <ComVisible(False)>
    <Guid("02ED8B05-B143-49E4-B910-36C8F16C266C")>
    Friend Interface ILoginWindow

        ReadOnly Property Security() As Security

        Function ShowDialog() As Integer

    End Interface

End Namespace
