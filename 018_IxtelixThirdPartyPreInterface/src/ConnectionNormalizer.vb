''' <summary>
''' Keeps a connection in two forms, a holder of type TOrigin and an NConnection, and derives
''' whichever is missing on first read through the subclass's Normalize or Denormalize. Each
''' constructor fills one side. Setting either property clears the other, so the next read rebuilds
''' it from the side just set. GenericConverter turns each item of an origin sequence into a target
''' item through one overridden method and caches the resulting list.
''' </summary>
Public MustInherit Class ConnectionNormalizer(Of TOrigin)

    Protected _connHolder As TOrigin
    Protected _NConnection As NConnection

    Protected MustOverride Function Normalize() As NConnection
    Protected MustOverride Function Denormalize() As TOrigin

    Public Sub New(connectionHolder As TOrigin)
        _connHolder = connectionHolder
    End Sub

    Public Sub New(nConnection As NConnection)
        _NConnection = nConnection
    End Sub

    Public Property ConnHolder As TOrigin
        Get
            ' The derived value is cached; if Denormalize returns Nothing, it is called again on
            ' the next read.
            If _connHolder Is Nothing Then _connHolder = Denormalize()
            Return _connHolder
        End Get
        Set(ByVal value As TOrigin)
            _connHolder = value
            _NConnection = Nothing
        End Set
    End Property

    Public Property NConnection As NConnection
        Get
            If _NConnection Is Nothing Then _NConnection = Normalize()
            Return _NConnection
        End Get
        Set(ByVal value As NConnection)
            _NConnection = value
            _connHolder = Nothing
        End Set
    End Property

End Class

Public MustInherit Class GenericConverter(Of TOriginItem, TTargetItem)

    Private _originList As IEnumerable(Of TOriginItem)
    Private _targetList As List(Of TTargetItem)

    Protected MustOverride Function ConvertOriginItemToTarget(originItem As TOriginItem) As TTargetItem

    Public Property OriginList As IEnumerable(Of TOriginItem)
        Get
            Return _originList
        End Get
        Set(ByVal value As IEnumerable(Of TOriginItem))
            _originList = value
        End Set
    End Property

    Public ReadOnly Property TargetList As List(Of TTargetItem)
        Get
            ' Built once on first read; assigning OriginList afterwards does not rebuild it.
            If _targetList Is Nothing Then CreateTargetList()
            Return _targetList
        End Get
    End Property

    Private Sub CreateTargetList()
        _targetList = New List(Of TTargetItem)
        If OriginList IsNot Nothing Then
            For Each origin As TOriginItem In OriginList
                _targetList.Add(ConvertOriginItemToTarget(origin))
            Next
        End If
    End Sub

End Class
