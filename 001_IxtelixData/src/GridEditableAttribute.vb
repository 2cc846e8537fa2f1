''' <summary>
''' Marks a class or interface, and its subclasses, with a fixed flag that tells whether grid
''' editing is allowed.
''' </summary>
<AttributeUsage(AttributeTargets.Class Or AttributeTargets.Interface, AllowMultiple:=False, Inherited:=True)>
Public Class GridEditableAttribute : Inherits Attribute

    Private ReadOnly _allowGridEditable As Boolean

    Public Sub New(ByVal allowGridEditable As Boolean)
        Me._allowGridEditable = allowGridEditable
    End Sub

    Public ReadOnly Property AllowGridEditable() As Boolean
        Get
            Return Me._allowGridEditable
        End Get
    End Property

End Class
