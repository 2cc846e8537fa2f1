''' <summary>
''' Bindable list of TestLog entries whose shadowing Add and Remove reject Nothing with an
''' ArgumentException. These members are shadowed rather than overridden, so calls made through a
''' BindingList or IList reference skip the check. Only code in the same assembly can create
''' instances.
''' </summary>
Public Class TestLogs
    Inherits System.ComponentModel.BindingList(Of TestLog)

    Friend Sub New()
    End Sub

    Default Shadows ReadOnly Property Item(ByVal index As Integer) As TestLog
        Get
            Return MyBase.Item(index)
        End Get
    End Property

    Public Shadows ReadOnly Property Count As Integer
        Get
            Return MyBase.Count
        End Get
    End Property

    Public Shadows Sub Add(ByVal testLog As TestLog)
        If testLog Is Nothing Then
            Throw New ArgumentException("Objekt muss instanziert sein!", NameOf(testLog))
        End If
        MyBase.Add(testLog)
    End Sub

    Public Shadows Sub Remove(ByVal testLog As TestLog)
        If testLog Is Nothing Then
            Throw New ArgumentException("Objekt muss instanziert sein!", NameOf(testLog))
        End If
        MyBase.Remove(testLog)
    End Sub

End Class
