' Keeps a bindable list that can be sorted by any property of T and later put back into the order
' in which items were added. The base Items list, also held as m_listRef, is the visible order
' that ApplySortCore sorts in place with a PropertyComparer. m_OriginalCollection follows every
' insert, remove and replace in arrival order, so RemoveSortCore can copy it back. The Sort and
' Direction properties give string-based access to the same sort core, and FindCore searches the
' visible order. CollectionChanged follows the inherited RaiseListChangedEvents flag, while
' PropertyChanged follows the separate RaiseChangeEvents flag.
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Collections.Specialized
Imports System.Xml.Serialization
Imports System.Runtime.Serialization

''' <summary>
''' Sortierbare Liste basierend auf die BindingList(Of T).
''' 
''' Wichtig:
''' Bei eigenen Sort-Methoden (in abgeleiteten klassen) muss immer der Aufruf zur Original DataBind() oder Sort() Methode vorgenommen werden.
''' Im Binding selbst muss der Add-Event-Handler (Liste.CollectionChanged() += Sub()...) anschließend als NotifyCollectionChanged.
''' </summary>
''' <typeparam name="T"></typeparam>
''' <remarks>CustomBindingList_T.vb</remarks>
<Serializable()>
Public Class CustomBindingList(Of T)
    Inherits BindingList(Of T)
    Implements INotifyCollectionChanged
    Implements INotifyPropertyChanged

#Region " Fields "

    ''' <summary>
    ''' Every item in arrival order; remove and set keep it in step with Items by equality, and
    ''' RemoveSortCore copies it back to restore that order.
    ''' </summary>
    <NonSerialized>
    Private m_OriginalCollection As New List(Of T)

    ''' <summary>
    ''' Live read-only view handed out by OriginalList; it has to be recreated whenever
    ''' m_OriginalCollection is replaced, as the deserialization hook does.
    ''' </summary>
    <NonSerialized>
    Private m_readOnlyOrigList As New ReadOnlyCollection(Of T)(m_OriginalCollection)

    ''' <summary>
    ''' The same list object as the base Items, so sorting or clearing it changes what binding
    ''' clients see without going through the insert and remove overrides.
    ''' </summary>
    <NonSerialized>
    Private m_listRef As List(Of T)

    ''' <summary>
    ''' Current sort property and direction; Nothing means unsorted, and IsSortedCore,
    ''' SortPropertyCore and SortDirectionCore all derive from it.
    ''' </summary>
    <NonSerialized>
    Private m_Comparer As PropertyComparer(Of T)

    ''' <summary>
    ''' Gates only PropertyChanged; ListChanged and CollectionChanged follow RaiseListChangedEvents
    ''' instead.
    ''' </summary>
    Private _raiseChangeEvents As Boolean = True

#End Region

#Region " Constructor "

    Public Sub New()
        ' BindingList's parameterless constructor backs Items with a List(Of T), which this
        ' assignment relies on to reach AddRange and Sort on the same storage.
        m_listRef = Me.Items
    End Sub

    <OnDeserialized>
    Private Sub OnDeserializedRestoreLists(context As StreamingContext)
        ' Non-serialized fields come back empty after deserialization, so they are rebuilt here:
        ' the stored order of Items becomes the new original order, and no sort is active because
        ' m_Comparer stays Nothing.
        m_listRef = DirectCast(Me.Items, List(Of T))
        m_OriginalCollection = New List(Of T)(m_listRef)
        m_readOnlyOrigList = New ReadOnlyCollection(Of T)(m_OriginalCollection)
    End Sub

#End Region

#Region " Methods "

    <XmlIgnore()>
    <Browsable(False)>
    <DefaultValue(True)>
    Public Property RaiseChangeEvents As Boolean
        Get
            Return _raiseChangeEvents
        End Get
        Set(ByVal value As Boolean)
            _raiseChangeEvents = value
        End Set
    End Property

    ''' <summary>
    ''' Add a range of T into the underlying lists whitout raising events.
    ''' This ways is helpful, if we load a lot of data from the DB and not raise
    ''' events for every record.
    ''' </summary>
    ''' <param name="collection"></param>
    ''' <remarks></remarks>
    Public Overridable Overloads Sub AddRange(collection As IEnumerable(Of T))
        If (collection Is Nothing) Then
            Throw New ArgumentNullException("collection")
        End If

        ' Add into both, original collection and currently sorted (list ref) list
        m_OriginalCollection.AddRange(collection)
        ' Items go straight into the storage and bypass InsertItem, so no event is raised. While a
        ' sort is active, the new items sit unsorted at the end.
        m_listRef.AddRange(collection)
    End Sub

    ''' <summary>
    ''' Bei Remove wird niemals das Sort zurückgesetzt!
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub ClearItems()
        m_OriginalCollection.Clear()
        m_listRef.Clear()

        ' The base call raises ListChanged with Reset; m_Comparer is left as it was, so the
        ' emptied list still reports itself as sorted.
        RaiseEventHelper.SafeRaiseEvent(Sub()
                                            MyBase.ClearItems()
                                        End Sub)

        OnPropertyChanged("Count")
        OnPropertyChanged("Item")
        OnCollectionReset()
    End Sub

    ''' <summary>
    ''' The list in the state as it was added.
    ''' </summary>
    ''' <value>ReadOnlyCollection (System.Collections.ObjectModel.ReadOnlyCollection(Of T)</value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <XmlIgnore()>
    <Browsable(False)>
    Protected ReadOnly Property OriginalList As ReadOnlyCollection(Of T)
        Get
            ' Later changes to m_OriginalCollection show through this view, but after
            ' deserialization a new wrapper is made and older references keep the discarded list.
            Return m_readOnlyOrigList
        End Get
    End Property

#End Region

#Region " ISortableBindingList implementation "

    ''' <summary>
    ''' We must use the reference list (or the original BindingList<T> items list), 
    ''' because, the BindingList<T> class is in the sorted state the items in the original list
    ''' so we can change here the sorted list only (the order by state only!).
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <XmlIgnore()>
    <Browsable(False)>
    Protected ReadOnly Property ListRef As List(Of T)
        Get
            ' Changes made through this list raise no events and are not mirrored into
            ' OriginalList.
            Return m_listRef
        End Get
    End Property

    <XmlIgnore()>
    <Browsable(False)>
    Public Overridable Property Sort As String
        Get
            Return SortPropertyCore?.Name
        End Get
        Set(ByVal value As String)
            If (value Is Nothing OrElse String.IsNullOrEmpty(value)) Then
                RemoveSortCore()
            Else
                ' The lookup ignores case. The current direction is kept; with no earlier sort it
                ' starts Ascending.
                Dim prop As PropertyDescriptor = TypeDescriptor.GetProperties(GetType(T)).Find(value, True)

                If (prop IsNot Nothing) Then
                    Dim dir As ListSortDirection = ListSortDirection.Ascending
                    If (m_Comparer IsNot Nothing) Then
                        dir = m_Comparer.Direction
                    End If
                    ApplySortCore(prop, dir)
                Else
                    Throw New System.ArgumentException("Invalid property name: " & value, NameOf(value))
                End If
            End If
        End Set
    End Property

    <XmlIgnore()>
    <Browsable(False)>
    Public Property Direction As ListSortDirection
        Get
            Return SortDirectionCore
        End Get
        Set(ByVal value As ListSortDirection)
            ' Only acts on a sorted list; while unsorted, the value is dropped. Example: after
            ' Sort = "Name", setting Descending re-sorts by Name descending.
            If Sort IsNot Nothing Then
                Dim prop As PropertyDescriptor = Nothing

                If m_Comparer IsNot Nothing Then
                    prop = m_Comparer.Property
                End If

                ApplySortCore(prop, value)
            End If
        End Set
    End Property

#End Region

#Region " Find "

    Protected Overrides Function FindCore(prop As PropertyDescriptor, key As Object) As Integer
        If prop Is Nothing Then Return -1
        If key Is Nothing Then Return -1
        If DBNull.Value.Equals(key) Then Return -1

        ' Walks the visible, possibly sorted, order so the index fits the indexer. Matching uses
        ' Equals, so the types must agree: a boxed Integer 5 does not equal a Long 5. Items whose
        ' value is Nothing are skipped.
        For i As Integer = 0 To Count - 1
            Dim value As Object = prop.GetValue(m_listRef(i))

            If value IsNot Nothing Then
                If value.Equals(key) Then Return i
            End If
        Next

        Return -1
    End Function

    <Browsable(False)>
    <XmlIgnore()>
    Protected Overrides ReadOnly Property SupportsSearchingCore As Boolean
        Get
            ' Enables Find, which the base class routes to FindCore.
            Return True
        End Get
    End Property

#End Region

#Region " Insert, (Remove) & Change "

    ''' <summary>
    ''' Sorted inserts!?
    ''' </summary>
    ''' <param name="index"></param>
    ''' <param name="item"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub InsertItem(index As Integer, item As T)
        ' While sorted, index is a sorted position with no meaning in arrival order, so the item
        ' is appended; unsorted, both lists share indexes and the insert stays aligned.
        If IsSortedCore Then
            m_OriginalCollection.Add(item)
        Else
            m_OriginalCollection.Insert(index, item)
        End If

        ' Inserts at index in the visible list without re-sorting and raises ListChanged.
        MyBase.InsertItem(index, item)
        OnCollectionChanged(NotifyCollectionChangedAction.Add, item, index)
        ' These follow only RaiseChangeEvents; when both flags are on, OnCollectionChanged has
        ' already raised them once.
        OnPropertyChanged("Count")
        OnPropertyChanged("Item")
    End Sub

    Protected Overrides Sub RemoveItem(index As Integer)
        ' Read before the base removal shifts later items into this index.
        Dim item = Me.Items.Item(index)
        ' Found by equality, so with duplicates the first equal entry in arrival order is removed.
        Dim origIndex = m_OriginalCollection.IndexOf(item)
        If origIndex >= 0 Then
            m_OriginalCollection.RemoveAt(origIndex)
        End If
        MyBase.RemoveItem(index)
        OnCollectionChanged(NotifyCollectionChangedAction.Remove, item, index)
    End Sub

    Protected Overrides Sub SetItem(index As Integer, item As T)
        ' Captured before the base call overwrites it, because the Replace notification needs the
        ' old item.
        Dim oldItem = Me.Items.Item(index)
        Dim origIndex = m_OriginalCollection.IndexOf(oldItem)
        If origIndex >= 0 Then
            m_OriginalCollection(origIndex) = item
        End If
        MyBase.SetItem(index, item)
        OnCollectionChanged(NotifyCollectionChangedAction.Replace, oldItem, item, index)
    End Sub

#End Region

#Region " Sort(able) "

    <XmlIgnore()>
    <Browsable(False)>
    Protected Overrides ReadOnly Property IsSortedCore As Boolean
        Get
            ' Only RemoveSortCore resets the comparer.
            Return m_Comparer IsNot Nothing
        End Get
    End Property

    <Browsable(False)>
    <XmlIgnore()>
    Protected Overrides ReadOnly Property SupportsSortingCore As Boolean
        Get
            Return True
        End Get
    End Property

    <Browsable(False)>
    <XmlIgnore()>
    Protected Overrides ReadOnly Property SortDirectionCore As ListSortDirection
        Get
            If m_Comparer Is Nothing Then
                Return ListSortDirection.Ascending
            End If

            Return m_Comparer.Direction
        End Get
    End Property

    ''' <summary>
    ''' Sortiert die Liste (die ReferenceList).
    ''' </summary>
    ''' <param name="prop">Die Eigenschaft, die sortiert werden soll</param>
    ''' <param name="direction">Die Richtung der Sortierung</param>
    ''' <remarks></remarks>
    Protected Overrides Sub ApplySortCore(prop As PropertyDescriptor, direction As ListSortDirection)
        ' A Nothing property is ignored and leaves the current sort in place.
        If (prop IsNot Nothing) Then

            Dim raiseChange = RaiseListChangedEvents
            ' ListChanged is suspended so that observers get a single Reset afterwards; if events
            ' were already off, they stay off and nothing is raised.
            RaiseListChangedEvents = False

            m_Comparer = New PropertyComparer(Of T)(prop, direction)
            ' Sorts the shared Items storage in place. List.Sort is not stable, so equal keys may
            ' swap their relative order. m_OriginalCollection is untouched.
            m_listRef.Sort(m_Comparer)

            If (raiseChange) Then
                RaiseListChangedEvents = True
                OnListChanged(New ListChangedEventArgs(ListChangedType.Reset, -1))
                OnCollectionReset()
            End If
        End If
    End Sub

    <Browsable(False)>
    <XmlIgnore()>
    Protected Overrides ReadOnly Property SortPropertyCore As PropertyDescriptor
        Get
            If m_Comparer Is Nothing Then
                Return Nothing
            End If

            Return m_Comparer.Property
        End Get
    End Property

    Protected Overrides Sub RemoveSortCore()
        ' Clear the reference list (sorted list) and add the items from the original list (in the state as it was added first)
        Dim raiseChange = RaiseListChangedEvents
        RaiseListChangedEvents = False
        ' Replaces Items with the arrival order, which undoes the sort and any direct reordering
        ' done through ListRef.
        m_listRef.Clear()
        m_listRef.AddRange(m_OriginalCollection)

        m_Comparer = Nothing

        If (raiseChange) Then
            RaiseListChangedEvents = True
            OnListChanged(New ListChangedEventArgs(ListChangedType.Reset, -1))
            OnCollectionReset()
        End If
    End Sub

#End Region

#Region " INotifyCollectionChanged implementation "

    Public Event CollectionChanged(sender As Object, e As NotifyCollectionChangedEventArgs) Implements INotifyCollectionChanged.CollectionChanged

    Protected Overridable Sub OnCollectionChanged(e As NotifyCollectionChangedEventArgs)
        ' The same inherited flag that silences ListChanged also silences CollectionChanged.
        If RaiseListChangedEvents Then
            RaiseEventHelper.SafeRaiseEvent(Sub() RaiseEvent CollectionChanged(Me, e))
            OnPropertyChanged("Count")
            OnPropertyChanged("Item")
        End If
    End Sub

    Private Sub OnCollectionChanged(action As NotifyCollectionChangedAction, item As Object, index As Integer)
        Me.OnCollectionChanged(New NotifyCollectionChangedEventArgs(action, item, index))
    End Sub

    Private Sub OnCollectionChanged(action As NotifyCollectionChangedAction, item As Object, index As Integer, oldIndex As Integer)
        OnCollectionChanged(New NotifyCollectionChangedEventArgs(action, item, index, oldIndex))
    End Sub

    Private Sub OnCollectionChanged(action As NotifyCollectionChangedAction, oldItem As Object, newItem As Object, index As Integer)
        ' The arguments are swapped to match the Replace constructor's order: new item, old item,
        ' index.
        OnCollectionChanged(New NotifyCollectionChangedEventArgs(action, newItem, oldItem, index))
    End Sub

    Protected Sub OnCollectionReset()
        ' Reset carries no items, so listeners have to re-read the whole list.
        OnCollectionChanged(New NotifyCollectionChangedEventArgs(NotifyCollectionChangedAction.Reset))
    End Sub

#End Region

#Region " INotifyPropertyChanged "

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Overridable Sub OnPropertyChanged(propertyName As String)
        If RaiseChangeEvents Then
            RaiseEventHelper.SafeRaiseEvent(Sub() RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName)))
        End If
    End Sub

#End Region

End Class
