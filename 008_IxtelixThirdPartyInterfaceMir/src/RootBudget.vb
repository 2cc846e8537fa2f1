''' <summary>
''' Read-only wrapper that holds one Budget, fixed at construction.
''' </summary>
Public Class RootBudget
  Public ReadOnly Property budget As Budget
    Get
      Return _budget
    End Get
  End Property
  Private _budget As Budget

  Sub New(budget As Budget)
    _budget = budget
  End Sub
End Class
