''' <summary>
''' Exposes the address records of a late-bound accounting object as an indexable, enumerable
''' collection of Address wrappers. Lookup by id reads one record directly with Lesen. Index access
''' and For Each both drive the single private AddressEnum, which steps through records with
''' LesenRel and builds an Address each time a read returns status 0. Every Address is built over
''' the same underlying object that these reads move through. The total count comes from the
''' manager's client rather than from the address object.
''' </summary>
Public Class Addresses
  Implements IDisposable
  Implements IEnumerable(Of Address)

  Private _manager As Manager
  Private fibuAddresses As Object
  Private _addressEnum As AddressEnum


  Friend Sub New(fibuAddresses As Object, manager As Manager)

    Me.fibuAddresses = fibuAddresses
    Me._manager = manager
    ' The enumerator is created once and reused by every GetEnumerator call and by index access.
    ' Its constructor throws ArgumentException when fibuAddresses is Nothing, so a collection
    ' cannot be built without it.
    Me._addressEnum = New AddressEnum(fibuAddresses, manager)

  End Sub

  Public Default ReadOnly Property Item(index As Integer) As Address
    Get
      ' Each call walks again from the first record, and an index past the last record throws
      ' IndexOutOfRangeException.
      Return _addressEnum.FindByIndex(index)
    End Get
  End Property

  Public Default ReadOnly Property Item(AddrId As String) As Address
    Get
      If fibuAddresses Is Nothing Then Return Nothing

      ' Status 0 from Lesen means the record was read; any other status yields Nothing rather than
      ' an exception.
      If CShort(fibuAddresses.Lesen(AddrId)) <> 0 Then Return Nothing

      Return New Address(fibuAddresses, Me._manager)
    End Get
  End Property

  Public ReadOnly Property Count() As Integer
    Get
      ' The count is 0 when the manager has no client set.
      If _manager.FibuClient Is Nothing Then Return 0

      Return _manager.FibuClient.AnzPK
    End Get
  End Property

  Public Sub SetIndex(sortKey As SortKey)
    If fibuAddresses Is Nothing Then Exit Sub

    ' The sort key's numeric value is handed to the underlying object as the index number.
    fibuAddresses.SetIndex(CInt(sortKey))
  End Sub

  Public Function GetEnumerator() As IEnumerator(Of Address) Implements IEnumerable(Of Address).GetEnumerator
    ' Every call resets and hands out the same enumerator, so two loops over one Addresses share
    ' one position, and starting the second loop restarts the first.
    Me._addressEnum.Reset()

    Return Me._addressEnum
  End Function

  Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
    Me._addressEnum.Reset()

    Return Me._addressEnum
  End Function


#Region "IDisposable Support"
  Private disposedValue As Boolean ' Dient zur Erkennung redundanter Aufrufe.

  Protected Overridable Sub Dispose(disposing As Boolean)

    If Not Me.disposedValue Then
      If disposing Then
        ' For Each disposes its enumerator when the loop ends, but AddressEnum.Dispose only sets a
        ' flag, so the collection stays usable; only here is the enumerator disposed and dropped.
        If Me._addressEnum IsNot Nothing Then
          Me._addressEnum.Dispose()
          Me._addressEnum = Nothing
        End If
      End If

      fibuAddresses = Nothing

    End If
    Me.disposedValue = True
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    Me.Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
#End Region


  Private Class AddressEnum
    Implements IEnumerator(Of Address)

    Private _manager As Manager
    Private _current As Address
    Private position As Integer = -1
    Private fibuAddresses As Object

    Public Sub New(fibuAddresses As Object, manager As Manager)
      If fibuAddresses Is Nothing Then Throw New ArgumentException("Das übergebene Objekt ist nicht instanziert!", "fibuAddresses")

      Me.fibuAddresses = fibuAddresses
      Me._manager = manager
    End Sub

    Protected Friend Function FindByIndex(index As Integer) As Address
      Reset()
      ' Item(2) runs this loop three times, reading First, Next_ and Next_, and returns the
      ' wrapper built on the third read.
      For i = 0 To index
        If MoveNext() = False Then Throw New IndexOutOfRangeException()
      Next

      Return Me._current
    End Function

    Public ReadOnly Property Current() As Address Implements IEnumerator(Of Address).Current
      Get
        Try
          Return Me._current
        Catch ex As IndexOutOfRangeException
          Throw New InvalidOperationException()
        End Try
      End Get
    End Property

    Private ReadOnly Property Current1() As Object Implements IEnumerator.Current
      Get
        Try
          Return Me._current
        Catch ex As IndexOutOfRangeException
          Throw New InvalidOperationException()
        End Try
      End Get
    End Property

    Public Function MoveNext() As Boolean Implements IEnumerator(Of Address).MoveNext
      Me.position += 1
      Dim state As Integer

      ' Reset sets the position back to -1, so the first call after it reads First and every later
      ' call reads Next_.
      If Me.position = 0 Then
        state = Me.fibuAddresses.LesenRel(AccountNavigation.First)
      Else
        state = Me.fibuAddresses.LesenRel(AccountNavigation.Next_)
      End If

      If state = 0 Then
        Me._current = New Address(Me.fibuAddresses, Me._manager)
      End If

      Return state = 0
    End Function

    Public Sub Reset() Implements IEnumerator(Of Address).Reset
      Me.position = -1
    End Sub


#Region "IDisposable Support"
    Private disposedValue As Boolean ' Dient zur Erkennung redundanter Aufrufe.

    Protected Overridable Sub Dispose(disposing As Boolean)

      If Not Me.disposedValue Then
      End If
      Me.disposedValue = True

    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
      Me.Dispose(True)
      GC.SuppressFinalize(Me)
    End Sub
#End Region


  End Class

End Class
