Public Class RootBudget
  ''' <summary>
  ''' Wraps one Budget, which is set only through the constructor.
  ''' </summary>
  Public ReadOnly Property budget As Budget
    Get
      Return _butget
    End Get
  End Property
  Private _butget As Budget

  Sub New(budget As Budget)
    _butget = budget
  End Sub
End Class
