Imports System.Xml.Serialization

Namespace PositionSaver

    ''' <summary>
    ''' List of stored control entries. Names are matched case-insensitively, as in CtlState.Equals.
    ''' </summary>
    <Serializable()> _
    Public Class CtlStates
        Inherits List(Of CtlState)

        ''' <summary>
        ''' Returns the entry with the given name, or Nothing.
        ''' </summary>
        Public Overloads Function Find(name As String) As CtlState
            Return MyBase.Find(Function(c) String.Equals(c.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>
        ''' Adds a new entry and returns it.
        ''' </summary>
        Public Overloads Function Add(name As String, width As Double) As CtlState
            Dim state As New CtlState(name, width)
            MyBase.Add(state)
            Return state
        End Function

        Default Public Overloads ReadOnly Property Item(name As String) As CtlState
            Get
                Return Find(name)
            End Get
        End Property
    End Class
End Namespace
