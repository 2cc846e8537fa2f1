''' <summary>
''' A dictionary of named values whose Clone makes a shallow copy: the new dictionary holds the same
''' value objects.
''' </summary>
Public Class ObjectData
    Inherits Dictionary(Of String, Object)
    Implements ICloneable


    Public Function Clone() As Object Implements ICloneable.Clone
        Dim cloned = New ObjectData
        For Each item As KeyValuePair(Of String, Object) In Me
            cloned.Add(item.Key, item.Value)
        Next

        Return cloned
    End Function

End Class
