Imports System.ComponentModel

''' <summary>
''' Default value 0.0.0.0 for properties of type <see cref="Version"/>.
''' </summary>
<AttributeUsage(AttributeTargets.Property)>
Public NotInheritable Class DefaultValueVersionAttribute
    Inherits DefaultValueAttribute

    Public Sub New()
        MyBase.New(New Version(0, 0, 0, 0))
    End Sub
End Class
