' Exposes a late-bound open-item object as an enumerable, indexable collection of OpenInvoice
' wrappers. Every wrapper, whether it comes from _Index, either Item overload or enumeration, is
' built over the one shared fibuOpenInvoices object, so each lookup or step calls into the object
' that earlier results also hold. A single OpenInvoiceEnum is created up front and reused:
' GetEnumerator resets and returns it, and Item(index) walks it, so these calls share one
' position. Dispose drops the enumerator and the object reference, after which the Nothing checks
' return early.
Imports System.Runtime.InteropServices.Marshal
Imports Ixtelix.ThirdParty.PreInterface

Public Class OpenInvoices
    Implements Generic.IEnumerable(Of OpenInvoice), IDisposable


    Private _manager As Manager
    ''' <summary>
    ''' Declared As Object so that calls such as Lesen, LesenRel and SetIndex bind at run time. It
    ''' is shared with the enumerator and every wrapper.
    ''' </summary>
    Private fibuOpenInvoices As Object
    Private _openInvoiceEnum As OpenInvoiceEnum

    Friend Sub New(fibuOpenInvoices As Object, manager As Manager)
        Me.fibuOpenInvoices = fibuOpenInvoices
        _manager = manager
        ' Throws ArgumentException when fibuOpenInvoices is Nothing, so the Nothing checks below
        ' only fire after Dispose.
        _openInvoiceEnum = New OpenInvoiceEnum(fibuOpenInvoices, manager)
    End Sub

    Public ReadOnly Property _Index(ByVal sortKey As SortKey) As OpenInvoice
        Get
            If fibuOpenInvoices Is Nothing Then Return Nothing

            ' Sets the sort key and wraps the object as it stands, without reading a record.
            fibuOpenInvoices.SetIndex(sortKey)
            Return New OpenInvoice(fibuOpenInvoices, _manager)
        End Get
    End Property

    Default Public ReadOnly Property Item(index As Integer) As OpenInvoice
        Get
            ' Walks from the first record each time: Item(2) reads First, Next_, Next_. It also
            ' resets any enumeration in progress.
            Return _openInvoiceEnum.FindByIndex(index)
        End Get
    End Property

    Default Public ReadOnly Property Item(opnr As String) As OpenInvoice
        Get
            If fibuOpenInvoices Is Nothing Then Return Nothing

            ' A status of 0 from Lesen means success. Any other value yields Nothing.
            If CShort(fibuOpenInvoices.Lesen(opnr)) <> 0 Then Return Nothing
            Return New OpenInvoice(fibuOpenInvoices, _manager)
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            If _manager.FibuClient Is Nothing Then Return 0

            ' Read from the manager's FibuClient rather than from fibuOpenInvoices. Returns 0 when
            ' no client is set.
            Return _manager.FibuClient.AnzOP
        End Get
    End Property

    Public Sub SetIndex(ByVal sortKey As SortKey)
        If fibuOpenInvoices Is Nothing Then Return

        fibuOpenInvoices.SetIndex(sortKey)
    End Sub

    Public Function GetEnumerator() As Generic.IEnumerator(Of OpenInvoice) Implements Generic.IEnumerable(Of OpenInvoice).GetEnumerator
        ' Returns the shared enumerator instead of a new one, so two loops running over one
        ' collection at the same time move the same position.
        _openInvoiceEnum.Reset()
        Return _openInvoiceEnum
    End Function

    Public Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
        _openInvoiceEnum.Reset()
        Return _openInvoiceEnum
    End Function

    Private Class OpenInvoiceEnum
        Implements Generic.IEnumerator(Of OpenInvoice)

        Private _manager As Manager
        Private _current As OpenInvoice
        Private position As Integer = -1
        Private fibuOpenInvoices As Object
        Private disposedValue As Boolean

        Protected Friend Function FindByIndex(index As Integer) As OpenInvoice
            Reset()
            ' Runs index+1 reads. Past the last record MoveNext returns False and
            ' IndexOutOfRangeException is thrown.
            For i = 0 To index
                If Not MoveNext() Then Throw New IndexOutOfRangeException
            Next
            Return _current
        End Function

        Public ReadOnly Property Current As OpenInvoice Implements Generic.IEnumerator(Of OpenInvoice).Current
            Get
                Try
                    Return _current
                Catch exc As System.IndexOutOfRangeException
                    Throw New InvalidOperationException
                End Try
            End Get
        End Property

        Private ReadOnly Property Current1 As Object Implements IEnumerator.Current
            Get
                Try
                    Return _current
                Catch exc As System.IndexOutOfRangeException
                    Throw New InvalidOperationException
                End Try
            End Get
        End Property

        Public Function MoveNext() As Boolean Implements IEnumerator.MoveNext
            Dim res As Integer

            ' The position only separates the first read from later ones: 0 reads First and
            ' anything higher reads Next_. For example, after Reset three calls pass First, Next_,
            ' Next_.
            position += 1

            If position = 0 Then
                res = fibuOpenInvoices.LesenRel(AccountNavigation.First)
            Else
                res = fibuOpenInvoices.LesenRel(AccountNavigation.Next_)
            End If

            ' On a nonzero status _current keeps the previous wrapper.
            If res = 0 Then
                _current = New OpenInvoice(fibuOpenInvoices, _manager)
            End If

            Return res = 0
        End Function

        Public Sub Reset() Implements IEnumerator.Reset
            position = -1
        End Sub

        Public Sub New(fibuOpenInvoices As Object, manager As Manager)
            If fibuOpenInvoices Is Nothing Then Throw New ArgumentException("Das übergebene Objekt ist nicht instanziert!", NameOf(fibuOpenInvoices))

            Me.fibuOpenInvoices = fibuOpenInvoices
            _manager = manager
        End Sub

        ''' <summary>
        ''' Holds no resources, so the Dispose that ends a For Each leaves this enumerator usable by
        ''' the next GetEnumerator call.
        ''' </summary>
        Protected Overridable Overloads Sub Dispose(disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then

                End If

            End If
            Me.disposedValue = True
        End Sub

        Public Overloads Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub

    End Class

    Private disposedValue As Boolean

    Protected Overridable Overloads Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                If _openInvoiceEnum IsNot Nothing Then
                    _openInvoiceEnum.Dispose()
                    _openInvoiceEnum = Nothing
                End If
            End If

            ' Afterwards _Index and Item(opnr) return Nothing and SetIndex does nothing.
            fibuOpenInvoices = Nothing
        End If
        Me.disposedValue = True
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

End Class
