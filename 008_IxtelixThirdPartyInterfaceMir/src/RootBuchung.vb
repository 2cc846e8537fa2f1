''' <summary>
''' Read-only wrapper that holds one Buchung, fixed at construction.
''' </summary>
Public Class RootBuchung
  Public ReadOnly Property buchung As Buchung
    Get
      Return _buchung
    End Get
  End Property
  Private _buchung As Buchung

  Sub New(buchung As Buchung)
    _buchung = buchung
  End Sub
End Class
