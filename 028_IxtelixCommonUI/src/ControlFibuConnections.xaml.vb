''' <summary>
''' Code-behind with no logic of its own.
''' </summary>
Public Class ControlFibuConnections

End Class
