' Tree node behind IKontenplanNode that carries account data and counter definitions and keeps
' Parent consistent with the parents' DirectChildren lists in both directions. The list events
' wired in the constructor set or clear a child's Parent when the child list changes, while the
' Parent setter edits the old and new parents' lists. The same-parent return, the Contains check
' and the ownership test in ItemRemoved keep these two paths from looping or undoing each other.
' AllChildren rebuilds the whole subtree on every read.
Imports System.Collections.Generic
Imports Ixtelix.Windows.Tools

Public Class NPlanNode
    Implements IKontenplanNode
    Public Sub New()
        ' Adding a child B to A sets B.Parent = A; if B sat under C, the setter removes B from C's
        ' list and then finds B already in A's list, so nothing is added twice.
        AddHandler _DirectChildren.ItemAdded, Sub(item)
                                                  item.Parent = Me
                                              End Sub
        AddHandler _DirectChildren.ItemRemoved, Sub(item)
                                                    ' During such a move B.Parent already points to A
                                                    ' when C's list raises ItemRemoved, so C must not
                                                    ' clear it.
                                                    If item.Parent Is Me Then
                                                        item.Parent = Nothing
                                                    End If
                                                End Sub
    End Sub

    ''' <summary>
    ''' VB runs this initializer before the constructor body, so the handlers attach to a real list.
    ''' </summary>
    Private _DirectChildren As New NotifyList(Of INode)

    Private _Parent As INode

    Private _Id As String

    ''' <summary>
    ''' Internal parent id in FibuConnection
    ''' </summary>
    Public Property Id As String Implements IKontenplanNode.Id
        Get
            Return _Id
        End Get
        Set(ByVal value As String)
            _Id = value
        End Set
    End Property

    Public Property Parent As INode Implements IKontenplanNode.Parent
        Get
            Return _Parent
        End Get
        Set(ByVal value As INode)
            ' Assigning a parent also puts this node into that parent's DirectChildren. Assigning
            ' a different parent or Nothing also removes this node from the previous parent's list.
            If value Is _Parent Then
                Return
            End If
            Dim oldParent As INode = _Parent
            ' Assigned before touching the old list so the old parent's ItemRemoved handler sees
            ' the new parent and leaves it.
            _Parent = value
            If oldParent IsNot Nothing Then
                oldParent.DirectChildren.Remove(Me)
            End If
            If value IsNot Nothing AndAlso Not value.DirectChildren.Contains(Me) Then
                value.DirectChildren.Add(Me)
            End If
        End Set
    End Property


    Private _Position As Single
    Public Property Position As Single Implements IKontenplanNode.Position
        Get
            Return _Position
        End Get
        Set(ByVal value As Single)
            _Position = value
        End Set
    End Property

    Private _Bezeichnung As String
    Public Property Bezeichnung As String Implements IKontenplanNode.Bezeichnung
        Get
            Return _Bezeichnung
        End Get
        Set(ByVal value As String)
            _Bezeichnung = value
        End Set
    End Property

    Public Property Artung As NPlanArt Implements IKontenplanNode.Artung

    Private _Zuweisung As Integer

    Public Property Zuweisung As Integer Implements IKontenplanNode.Zuweisung
        Get
            Return _Zuweisung
        End Get
        Set(ByVal value As Integer)
            _Zuweisung = value
        End Set
    End Property

    Private _KontoOid As Guid

    Public Property KontoOid As Guid Implements IKontenplanNode.KontoOid
        Get
            Return _KontoOid
        End Get
        Set(ByVal value As Guid)
            _KontoOid = value
        End Set
    End Property

    Private _KontoNumber As String

    Public Property KontoNr As String Implements IKontenplanNode.KontoNr
        Get
            Return _KontoNumber
        End Get
        Set(ByVal value As String)
            _KontoNumber = value
        End Set
    End Property

    Private _KontoBezeichnung As String

    Public Property KontoBezeichnung As String Implements IKontenplanNode.KontoBezeichnung
        Get
            Return _KontoBezeichnung
        End Get
        Set(ByVal value As String)
            _KontoBezeichnung = value
        End Set
    End Property

    Private _ZaehlerDefinition As IEnumerable(Of NCounterDefinition)

    Public Property ZaehlerDefinition As IEnumerable(Of NCounterDefinition) Implements IKontenplanNode.ZaehlerDefinition
        Get
            Return _ZaehlerDefinition
        End Get
        Set(ByVal value As IEnumerable(Of NCounterDefinition))
            _ZaehlerDefinition = value
        End Set
    End Property


    Public ReadOnly Property DirectChildren As NotifyList(Of INode) Implements IKontenplanNode.DirectChildren
        Get
            Return _DirectChildren
        End Get
    End Property


    ''' <summary>
    ''' Depth-first, each child followed by its descendants: children A and B with A1 under A and B1
    ''' under B give A, A1, B, B1.
    ''' </summary>
    Public ReadOnly Property AllChildren As List(Of INode) Implements IKontenplanNode.AllChildren
        Get
            Dim buffer As New List(Of INode)
            For Each child In DirectChildren
                buffer.Add(child)
                For Each item In child.AllChildren
                    buffer.Add(item)
                Next
            Next
            Return buffer
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' Reads AllChildren, so every call walks the whole subtree.
        Return $"Node:id:{Id} bez:{Bezeichnung} all:{AllChildren.Count} direct:{DirectChildren.Count}"
    End Function

End Class
