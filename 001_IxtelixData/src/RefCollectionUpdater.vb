' Keeps a module-wide list of registered collections, each with the property name it is held
' under. Registering a collection subscribes to its AfterSaving notice. When that notice fires,
' UpdateRefCollections takes every other entry with the same DBTableName and either refreshes it
' or requeries it. Those updates run only when EnableRefCollectionUpdater is set and
' DisableRefCollectionUpdater is not, unless forced, and a flag blocks nested runs.
Imports System.Collections.Generic
Imports System.Text
Public Module RefCollectionUpdater
    #Region "Fields Declaration"
    ''' <summary>
    ''' True only while UpdateRefCollections is iterating. A requery or refresh that leads to
    ''' another save notice returns early instead of recursing, and Finally resets the flag even on
    ''' an exception.
    ''' </summary>
    Private updateInProgress As Boolean
    Private _DisableRefCollectionUpdater As Boolean
    Private _EnableRefCollectionUpdater As Boolean
    ''' <summary>
    ''' Holds at most one entry per InstanceId, since RefCollectionRegister checks Exists before
    ''' adding.
    ''' </summary>
    Private ReadOnly collectionList As New List(Of CollectionInfo)
    #End Region

    #Region "Public Properties"
    <Obsolete("from now on this can be switched on via a parameter in the save function. Default is False (Disabled).")>
    Public Property DisableRefCollectionUpdater As Boolean
        Get
            Return _DisableRefCollectionUpdater
        End Get
        Set(value As Boolean)
            _DisableRefCollectionUpdater = value
        End Set
    End Property

    Friend Property EnableRefCollectionUpdater As Boolean
        Get
            Return _EnableRefCollectionUpdater
        End Get
        Set(value As Boolean)
            _EnableRefCollectionUpdater = value
        End Set
    End Property

    #End Region

    #Region "Public Interface"
    ''' <summary>
    ''' Walks from the end and rechecks the bound because each unregister removes its entry from
    ''' collectionList. The final Clear drops whatever remains, and the reentrancy flag is reset
    ''' too.
    ''' </summary>
    Friend Sub ResetRefCollectionUpdater()
        For id As Integer = collectionList.Count - 1 To 0 Step -1
            If id < collectionList.Count Then
                RefCollectionUnregister(collectionList(id).Instance)
            End If
        Next

        collectionList.Clear()
        updateInProgress = False
    End Sub

    Friend Function RefCollectionRegister(instance As IEnumerable, propertyName As String) As Boolean
        If instance Is Nothing Then Throw New ArgumentNullException("instance")
        If String.IsNullOrWhiteSpace(propertyName) Then Throw New ArgumentNullException("proprtyName")

        ' Objects that do not implement IRefCollectionUpdater are not registered and yield False
        ' rather than an exception.
        Dim obj = TryCast(instance, IRefCollectionUpdater)

        If obj Is Nothing Then
            Return False
        Else
            Return RefCollectionRegister(obj, propertyName)
        End If
    End Function

    Friend Function RefCollectionRegister(instance As IRefCollectionUpdater, propertyName As String) As Boolean
        If instance Is Nothing Then Throw New ArgumentNullException("instance")
        If String.IsNullOrWhiteSpace(propertyName) Then Throw New ArgumentNullException("proprtyName")
        If String.IsNullOrWhiteSpace(instance.PropertyName) Then

        End If

        ' The property name is written to the instance before the duplicate check, so a repeat
        ' registration still renames it. Registering the same instance under "Orders" and then
        ' "Items" leaves one list entry for "Orders" while the instance reports "Items".
        instance.PropertyName = propertyName

        If Exists(instance.InstanceId) Then
            Return False
        Else
            ' CollectionInfo copies DBTableName now, so later lookups match on the table name the
            ' instance had at registration.
            collectionList.Add(New CollectionInfo(instance, propertyName))
            ' From here on, AfterSaving notices of this instance reach instance_AfterSaving until
            ' RefCollectionUnregister removes the handler.
            AfterSavingEventManager.AddHandler(instance, AddressOf instance_AfterSaving)
            Return True
        End If
    End Function

    Friend Function RefCollectionUnregister(instance As IDataTableObject) As Boolean
        Dim obj = TryCast(instance, IRefCollectionUpdater)

        If obj Is Nothing Then
            Return False
        Else
            Return RefCollectionUnregister(obj)
        End If
    End Function

    Friend Function RefCollectionUnregister(instance As IEnumerable) As Boolean
        Dim obj = TryCast(instance, IRefCollectionUpdater)

        If obj Is Nothing Then
            Return False
        Else
            Return RefCollectionUnregister(obj)
        End If
    End Function

    ''' <summary>
    ''' Looks the entry up by InstanceId and returns False when nothing was registered. Otherwise it
    ''' drops the save handler and the entry.
    ''' </summary>
    Friend Function RefCollectionUnregister(instance As IRefCollectionUpdater) As Boolean
        If instance Is Nothing Then
            Return False
        End If

        Dim collection = Find(instance.InstanceId)

        If collection Is Nothing Then
            Return False
        Else
            AfterSavingEventManager.RemoveHandler(instance, AddressOf instance_AfterSaving)
            collectionList.Remove(collection)
            Return True
        End If
    End Function

    Private Sub instance_AfterSaving(sender As Object, e As SavingEventArgs)
        Dim collection = TryCast(sender, IRefCollectionUpdater)

        If collection IsNot Nothing Then
            UpdateRefCollections(collection)
        End If
    End Sub

    Friend Sub UpdateRefCollections(listObj As IRefCollectionUpdater, 
                                    Optional force As Boolean = False)
        If listObj Is Nothing OrElse String.IsNullOrWhiteSpace(listObj.DBTableName) Then
            Exit Sub
        End If

        ' With force False the update runs only when Enable is True and Disable is False. For
        ' example, Enable True with Disable True skips it, while force True ignores both flags.
        If Not force AndAlso (DisableRefCollectionUpdater OrElse Not EnableRefCollectionUpdater) Then Exit Sub
        If updateInProgress Then Exit Sub

        updateInProgress = True

        Try
            Dim collectionItms = GetCollectionsByDBTableName(listObj.DBTableName, 
                                                             listObj.InstanceId)

            If collectionItms Is Nothing Then
                Exit Sub
            ElseIf collectionItms.Count = 0 Then
                Exit Sub
            End If

            For Each itm In collectionItms
                ' Entries with another DataTableName are requeried only when they hold no unsaved
                ' changes and are not bulk importing; otherwise they are skipped. Entries with the
                ' same DataTableName are always refreshed.
                If itm.Instance.DataTableName <> listObj.DataTableName Then
                    If Not itm.Instance.CheckHasChanges AndAlso Not itm.Instance.BulkImport Then
                        itm.Instance.CallRequery(itm.PropertyName, True, False)
                    End If
                Else
                    itm.Instance.CallRefresh(itm.PropertyName, True)
                End If
            Next
        Finally
            updateInProgress = False
        End Try
    End Sub

    #End Region

    #Region "Private Functions"
    Private Function Exists(id As Guid) As Boolean
        If collectionList.Count = 0 Then
            Return False
        ElseIf collectionList.Where(Function(itm) itm.Id = id).FirstOrDefault Is Nothing Then
            Return False
        Else
            Return True
        End If
    End Function

    Private Function Find(id As Guid) As CollectionInfo
        If collectionList.Count = 0 Then
            Return Nothing
        Else
            Return collectionList.Where(Function(itm) itm.Id = id).FirstOrDefault
        End If
    End Function

    ''' <summary>
    ''' Excludes the saving instance by id and sorts the rest by FilteringOnServer, then
    ''' IsListInstance (False before True), then table and property name. This fixes the order in
    ''' which UpdateRefCollections processes them. An empty registry returns Nothing.
    ''' </summary>
    Private Function GetCollectionsByDBTableName(dbTableName As String, instanceId As Guid) As List(Of CollectionInfo)
        If collectionList.Count = 0 Then
            Return Nothing
        Else
            Return collectionList.Where(Function(itm) itm.DBTableName = dbTableName And
                                            itm.Id <> instanceId).
                                OrderBy(Function(itm) itm.Instance.FilteringOnServer).
                                ThenBy(Function(itm) itm.Instance.IsListInstance).
                                ThenBy(Function(itm) itm.DBTableName).
                                ThenBy(Function(itm) itm.PropertyName).ToList()
        End If
    End Function
    #End Region

    #Region "Internal Classes"
    ''' <summary>
    ''' Snapshot of one registration: id, table name and property name are fixed at construction,
    ''' while Instance stays the live object.
    ''' </summary>
    Private Class CollectionInfo
        Private _Id As Guid
        Private _Instance As IRefCollectionUpdater
        Private _DBTableName As String
        Private _PropertyName As String

        Public Sub New(instance As IRefCollectionUpdater, propertyName As String)
            If instance Is Nothing Then Throw New ArgumentNullException("instance")

            _Id = instance.InstanceId
            _Instance = instance
            _DBTableName = instance.DBTableName
            _PropertyName = propertyName
        End Sub

        Public Overrides Function ToString() As String
            Dim sb As New StringBuilder

            sb.Append(DBTableName)
            sb.Append(" - ")
            sb.Append(PropertyName)
            sb.Append(" - ")
            sb.Append("IsListInstance: " & Instance.IsListInstance.ToString)
            sb.Append(" - ")
            sb.Append("FilteringOnServer: " & Instance.FilteringOnServer.ToString)
            sb.Append(" - ")
            sb.Append(Id)

            Return sb.ToString()
        End Function

        Public ReadOnly Property Id As Guid
            Get
                Return _Id
            End Get
        End Property

        Public ReadOnly Property Instance As IRefCollectionUpdater
            Get
                Return _Instance
            End Get
        End Property

        Public ReadOnly Property DBTableName As String
            Get
                Return _DBTableName
            End Get
        End Property

        Public ReadOnly Property PropertyName As String
            Get
                Return _PropertyName
            End Get
        End Property
    End Class
    #End Region
End Module
