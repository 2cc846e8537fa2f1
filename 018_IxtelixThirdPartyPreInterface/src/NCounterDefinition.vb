''' <summary>
''' Immutable definition of one counter step: a node, a constant, a position and an operation, all
''' fixed by the constructor and exposed read-only. The constructor accepts a Nothing node without
''' complaint, and no member applies the operation itself.
''' </summary>
Public Class NCounterDefinition
    Private _node As IKontenplanNode
    Private _constValue As Double
    Private _position As Integer
    Private _operation As NCounterOperation
    Public Sub New(ByVal node As IKontenplanNode, ByVal constValue As Double, ByVal position As Integer, ByVal operation As NCounterOperation)
        _node = node
        _constValue = constValue
        _position = position
        _operation = operation
    End Sub
    ReadOnly Property Node As IKontenplanNode
        Get
            Return _node
        End Get
    End Property

    ReadOnly Property ConstValue As Double
        Get
            Return _constValue
        End Get
    End Property

    ReadOnly Property Position As Integer
        Get
            Return _position
        End Get
    End Property

    ReadOnly Property Operation As NCounterOperation
        Get
            Return _operation
        End Get
    End Property
End Class
