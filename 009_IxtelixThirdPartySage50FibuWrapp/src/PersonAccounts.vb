' Wraps late-bound person-account records. PersonAccount forwards each property to the shared
' account object, and PersonAccounts presents that object as an enumerable collection looked up by
' position or by PKNr. Every PersonAccount handed out is built over the same fibuPersonAccounts
' object, so a later ItemByPkNr, Item or enumeration step works on the object that earlier results
' also hold. One PersonAccountEnum is created with the collection and reused by GetEnumerator and
' Item(index), so they share one position. Address resolves the related address through the
' manager's Addresses collection.
Imports System.Runtime.InteropServices.Marshal
Imports Ixtelix.ThirdParty.PreInterface

Public Class PersonAccount
    ''' <summary>
    ''' Shared with the collection and its enumerator, so every property read and write goes to that
    ''' one object.
    ''' </summary>
    Private _fibuPersonAccounts As Object
    Private _manager As Manager

    Friend Sub New(fibuPersonAccounts As Object, manager As Manager)
        _fibuPersonAccounts = fibuPersonAccounts
        _manager = manager
    End Sub

    Public Property AdressID As String
        Get
            Return (_fibuPersonAccounts.AdressID)
        End Get
        Set(value As String)
            _fibuPersonAccounts.AdressID = value
        End Set
    End Property

    Public Property Bezeichnung As String
        Get
            Return (_fibuPersonAccounts.Bezeichnung)
        End Get
        Set(value As String)
            _fibuPersonAccounts.Bezeichnung = value
        End Set
    End Property

    ''' <summary>
    ''' Converted implicitly from the late-bound value, which relies on Option Strict Off.
    ''' </summary>
    Public Property PKNr As Integer
        Get
            Return _fibuPersonAccounts.PKNr
        End Get
        Set(value As Integer)
            _fibuPersonAccounts.PKNr = value
        End Set
    End Property

    Public Property Kurzname As String
        Get
            Return (_fibuPersonAccounts.Kurzname)
        End Get
        Set(value As String)
            _fibuPersonAccounts.Kurzname = value
        End Set
    End Property

    Public Property Code As String
        Get
            Return (_fibuPersonAccounts.Code)
        End Get
        Set(value As String)
            _fibuPersonAccounts.Code = value
        End Set
    End Property

    Public ReadOnly Property Address() As Address
        Get
            ' An empty or whitespace AdressID gives Nothing without a lookup. Otherwise AdressID
            ' is read again from the object for the lookup.
            If String.IsNullOrWhiteSpace(AdressID) Then
                Return Nothing
            Else
                Return _manager.Addresses.Item(AdressID)
            End If
        End Get
    End Property

    Public Overrides Function ToString() As String
        ' Space-separated: for example, AdressID "A1", PKNr 1000, Bezeichnung "X" and Kurzname "Y"
        ' give "A1 1000 X Y".
        Return AdressID & " " & PKNr.ToString & " " & Bezeichnung & " " & Kurzname
    End Function

End Class


Public Class PersonAccounts
    Implements Generic.IEnumerable(Of PersonAccount), IDisposable

    Private _manager As Manager
    Private fibuPersonAccounts As Object
    Private _personAccountEnum As PersonAccountEnum

    Friend Sub New(fibuPersonAccounts As Object, manager As Manager)
        Me.fibuPersonAccounts = fibuPersonAccounts
        _manager = manager
        ' Throws ArgumentException when fibuPersonAccounts is Nothing, so the Nothing checks below
        ' only fire after Dispose.
        _personAccountEnum = New PersonAccountEnum(fibuPersonAccounts, manager)
    End Sub

    Default Public ReadOnly Property Item(index As Integer) As PersonAccount
        Get
            ' Walks from the first record each time: Item(0) reads First, while Item(2) reads
            ' First, Next_, Next_. It also resets any enumeration in progress.
            Return _personAccountEnum.FindByIndex(index)
        End Get
    End Property
    Public ReadOnly Property ItemByPkNr(ByVal pknr As Integer) As PersonAccount
        Get
            If fibuPersonAccounts Is Nothing Then Return Nothing

            ' Lesen's status is narrowed to Short. 0 is success, and any other value gives
            ' Nothing.
            If CShort(fibuPersonAccounts.Lesen(pknr)) <> 0 Then Return Nothing
            Return New PersonAccount(fibuPersonAccounts, _manager)
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            If _manager.FibuClient Is Nothing Then Return 0

            ' Read from the manager's FibuClient rather than from fibuPersonAccounts. Returns 0
            ' when no client is set.
            Return _manager.FibuClient.AnzPK
        End Get
    End Property


    Public Sub SetIndex(ByVal sortKey As SortKey)
        If fibuPersonAccounts Is Nothing Then Return

        fibuPersonAccounts.SetIndex(sortKey)
    End Sub
    Public Function GetEnumerator() As Generic.IEnumerator(Of PersonAccount) Implements Generic.IEnumerable(Of PersonAccount).GetEnumerator
        ' The same enumerator instance is reset and returned each time, so nested loops over one
        ' collection share a position.
        _personAccountEnum.Reset()
        Return _personAccountEnum
    End Function

    Public Function GetEnumerator1() As Collections.IEnumerator Implements Collections.IEnumerable.GetEnumerator
        _personAccountEnum.Reset()
        Return _personAccountEnum
    End Function

    Private Sub Release()

    End Sub


    Private Class PersonAccountEnum
        Implements Generic.IEnumerator(Of PersonAccount)

        Private _manager As Manager
        Private _current As PersonAccount
        Private position As Integer = -1
        Private fibuPersonAccounts As Object
        Private disposedValue As Boolean = False

        Protected Friend Function FindByIndex(index As Integer) As PersonAccount
            Reset()
            For i = 0 To index
                ' Past the last record MoveNext fails and IndexOutOfRangeException is thrown.
                If Not MoveNext() Then Throw New IndexOutOfRangeException
            Next
            Return _current
        End Function

        Public ReadOnly Property Current As PersonAccount Implements Generic.IEnumerator(Of PersonAccount).Current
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

            position += 1

            ' Position 0 reads First and later positions read Next_. A status of 0 means success.
            If position = 0 Then
                res = fibuPersonAccounts.LesenRel(AccountNavigation.First)
            Else
                res = fibuPersonAccounts.LesenRel(AccountNavigation.Next_)
            End If

            If res = 0 Then
                _current = New PersonAccount(fibuPersonAccounts, _manager)
            Else
                ' Cleared on failure, so Current is Nothing once the end is reached.
                _current = Nothing
            End If
            Return res = 0
        End Function

        Public Sub Reset() Implements IEnumerator.Reset
            position = -1
        End Sub

        Public Sub New(fibuPersonAccounts As Object, manager As Manager)
            If fibuPersonAccounts Is Nothing Then Throw New ArgumentException("Das übergebene Objekt ist nicht instanziert!", NameOf(fibuPersonAccounts))

            Me.fibuPersonAccounts = fibuPersonAccounts
            _manager = manager
        End Sub

        ''' <summary>
        ''' Holds no resources, so the Dispose that For Each issues leaves the enumerator usable for
        ''' the next GetEnumerator.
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
                If _personAccountEnum IsNot Nothing Then
                    _personAccountEnum.Dispose()
                    _personAccountEnum = Nothing
                End If
            End If

            ' Dropping the reference makes ItemByPkNr return Nothing and SetIndex do nothing
            ' afterwards.
            fibuPersonAccounts = Nothing
        End If
        Me.disposedValue = True
    End Sub


    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
