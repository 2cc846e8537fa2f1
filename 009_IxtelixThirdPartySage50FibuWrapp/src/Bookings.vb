''' <summary>
''' Exposes the booking records of a late-bound accounting object as an indexable, enumerable
''' collection of Booking wrappers, with optional filtering by one key. SetSearchObj stores a sort
''' key and search value in the single private BookingEnum. Reset then selects the index and sets up
''' the start of the search. Each MoveNext reads a record and compares it with the search value.
''' Index access and For Each both run through that one enumerator, and Count comes from the
''' manager's client whatever search is set.
''' </summary>
Public Class Bookings
  Implements IDisposable
  Implements IEnumerable(Of Booking)

  Private _manager As Manager
  Private fibuBookings As Object
  Private _bookingEnum As BookingEnum

  Friend Sub New(fibuBookings As Object, manager As Manager)

    Me.fibuBookings = fibuBookings
    Me._manager = manager
    Me._bookingEnum = New BookingEnum(fibuBookings, manager)

  End Sub

  Public Default ReadOnly Property Item(index As Integer) As Booking
    Get
      Return _bookingEnum.FindByIndex(index)
    End Get
  End Property

  Public ReadOnly Property Count() As Integer
    Get
      ' This is the client's total booking count, which ignores any search value, so it can differ
      ' from the number of items an enumeration yields.
      If _manager.FibuClient Is Nothing Then Return 0

      Return _manager.FibuClient.AnzBuchungen
    End Get
  End Property

  Public Sub SetSearchObj(sortKey As SortKey, searchObj As String)
    ' The new key and value take effect at the next Reset, which both GetEnumerator and index
    ' access perform.
    _bookingEnum.SetSearchObj(sortKey, searchObj)
  End Sub

  Public Function GetEnumerator() As IEnumerator(Of Booking) Implements IEnumerable(Of Booking).GetEnumerator
    _bookingEnum.Reset()

    Return _bookingEnum
  End Function

  Public Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
    _bookingEnum.Reset()

    Return _bookingEnum
  End Function

#Region "IDisposable Support"
  Private disposedValue As Boolean ' Dient zur Erkennung redundanter Aufrufe.

  Protected Overridable Sub Dispose(disposing As Boolean)

    If Not Me.disposedValue Then
      If disposing Then
        ' BookingEnum.Dispose only sets a flag, so the For Each that disposes the enumerator after
        ' each loop leaves the collection usable.
        If Me._bookingEnum IsNot Nothing Then
          Me._bookingEnum.Dispose()
          Me._bookingEnum = Nothing
        End If
      End If

      fibuBookings = Nothing

    End If
    Me.disposedValue = True
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    Me.Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub

#End Region


  Private Class BookingEnum
    Implements IEnumerator(Of Booking)

    Private _manager As Manager
    Private _current As Booking
    Private position As Integer = -1
    Private fibuBookings As Object
    Private _sortKey As SortKey
    Private _searchObj As String

    Public Sub New(fibuBookings As Object, manager As Manager)
      If fibuBookings Is Nothing Then Throw New ArgumentException("Das übergebene Objekt ist nicht instanziert!", "fibuBookings")

      Me.fibuBookings = fibuBookings
      Me._manager = manager
    End Sub

    Friend Sub SetSearchObj(sortKey As SortKey, searchObj As String)
      ' Clearing the position and current item does not move the record.
      Me.position = -1
      Me._current = Nothing

      Me._sortKey = sortKey
      Me._searchObj = searchObj
    End Sub

    Protected Friend Function FindByIndex(index As Integer) As Booking
      Reset()
      ' Only matching records are counted. With a search set, index 0 is the first match after the
      ' start position, and running out of matches throws IndexOutOfRangeException.
      For i = 0 To index
        If MoveNext() = False Then Throw New IndexOutOfRangeException()
      Next

      Return Me._current
    End Function

    Public ReadOnly Property Current() As Booking Implements IEnumerator(Of Booking).Current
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

    Public Function MoveNext() As Boolean Implements IEnumerator(Of Booking).MoveNext
      Dim result As Boolean = False

      Me.position += 1
      Dim state As Integer

      ' First is read only on an unfiltered first step. When a search value is set, every step
      ' reads Next_, starting from wherever Reset left the record.
      If Me.position = 0 AndAlso String.IsNullOrWhiteSpace(Me._searchObj) Then
        state = Me.fibuBookings.LesenRel(AccountNavigation.First)
      Else
        state = Me.fibuBookings.LesenRel(AccountNavigation.Next_)
      End If

      If state = 0 Then
        If String.IsNullOrWhiteSpace(Me._searchObj) Then
          result = state = 0
        Else
          ' A record that does not match ends the enumeration instead of being skipped, so only
          ' the run of matches directly after the start position is returned.
          result = Me.IsCurrentEqualsSearchObj()
        End If

        If result = True Then
          Me._current = New Booking(Me.fibuBookings, Me._manager)
        Else
          Me._current = Nothing
        End If
      End If

      Return result
    End Function

    Private Function IsCurrentEqualsSearchObj() As Boolean
      Select Case Me._sortKey
        Case SortKey.DocumentNr
          ' Numeric keys convert the search value with CInt, so a non-numeric value throws
          ' InvalidCastException; text keys compare ordinally and ignore case.
          If Me.fibuBookings.BelegNr = CInt(Me._searchObj) Then Return True

        Case SortKey.Account
          If String.Equals(Me.fibuBookings.KontoNr, Me._searchObj, StringComparison.OrdinalIgnoreCase) Then Return True

        Case SortKey.PKnr
          If Me.fibuBookings.PKNr = CInt(Me._searchObj) Then Return True

        Case SortKey.OPnr
          If String.Equals(Me.fibuBookings.OPNr, Me._searchObj, StringComparison.OrdinalIgnoreCase) Then Return True

        Case Else
          Throw New NotImplementedException("Der sortkey """ & Me._sortKey.ToString() & """ wurde nicht implementiert!")
      End Select

      Return False
    End Function

    Public Sub Reset() Implements IEnumerator(Of Booking).Reset
      Dim state As Integer

      Me.position = -1
      Me._current = Nothing

      ' A nonzero status from this read makes Reset throw InvalidOperationException, and so every
      ' GetEnumerator call and index access throws as well.
      state = Me.fibuBookings.LesenRel(AccountNavigation.First)
      If state <> 0 Then Throw New InvalidOperationException("Fehler beim lesen der Buchung. Status " & state.ToString)

      ' Without an earlier SetSearchObj, this passes the SortKey default value of 0.
      Me.fibuBookings.SetIndex(CInt(Me._sortKey))

      If Not String.IsNullOrWhiteSpace(Me._searchObj) Then
        Select Case Me._sortKey
          Case SortKey.DocumentNr
            ' MoveNext always reads Next_ when a search value is set. For that reason the document
            ' case reads Previous from the given number first and then returns. The other cases
            ' only fill the key fields, using the earliest date, and leave the read to MoveNext.
            Me.fibuBookings.BelegNr = CInt(Me._searchObj)
            state = Me.fibuBookings.LesenRel(AccountNavigation.Previous)
            If state <> 0 Then Throw New InvalidOperationException("Fehler beim lesen der Buchung. Status " & state.ToString)

            Return

          Case SortKey.Account
            Me.fibuBookings.BelegNr = 0
            Me.fibuBookings.BelegIndex = 0
            Me.fibuBookings.KontoNr = Me._searchObj
            Me.fibuBookings.Datum = #1/1/1900#

          Case SortKey.PKnr
            Me.fibuBookings.PKNr = CInt(Me._searchObj)
            Me.fibuBookings.Datum = #1/1/1900#

          Case SortKey.OPnr
            Me.fibuBookings.OPNr = Me._searchObj
            Me.fibuBookings.Datum = #1/1/1900#

          Case Else
            Throw New NotImplementedException("Der sortkey """ & Me._sortKey.ToString() & """ wurde nicht implementiert!")
        End Select
      End If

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
