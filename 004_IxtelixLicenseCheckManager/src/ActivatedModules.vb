Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports Ixtelix.Data
Imports Ixtelix.Data.Encryption

''' <summary>
''' Auflistung (Typisierte Liste) mit "ActivatedModule".
''' Enthält getypte DataTable mit dem Namen "ActivatedModules".
''' </summary>
<DisplayName(""), Description("Tabelle: def_ver")>
<GridEditable(False)>
<EntityClassMetadata(TableName:="def_ver",
    DataTableName:="ActivatedModules",
    ConflictOption:=ConflictOption.OverwriteChanges,
    FilteringOnServer:=False)>
Public Class ActivatedModules :
    Inherits TableEncryption(Of ActivatedModule, LicCheckManager)

#Region " Indexers "

    ''' <exclude>Intern</exclude>
    ''' <summary>
    ''' Collection-Indexer:
    ''' Liefert eine Liste mit allen Elementen dieser Collection, deren Code <paramref name="code"/> entspricht.
    ''' Liegt kein Wert nach passender Form vor, wird eine leere Collection-Instanz retourniert.
    ''' </summary>
    ''' <param name="code">
    ''' A valid value from the Code enumerable
    ''' | - Zulässiger Wert aus der Enumeration "Code"
    ''' </param>
    ''' <returns>List(Of ActivatedModule)</returns>
    Default Public ReadOnly Property ItemsByCode(code As String) As List(Of ActivatedModule)
        Get
            ' An empty collection yields a new empty list, never Nothing, so callers can
            ' iterate the result directly. Codes are matched ignoring case under the current
            ' culture.
            If Me.Count = 0 Then Return New List(Of ActivatedModule)
            ' Returns every entry whose Code matches, in collection order, so several entries
            ' with the same Code all come back.
            Return Me.Where(Function(itm) String.Equals(itm.Code, code, StringComparison.CurrentCultureIgnoreCase)).ToList
        End Get
    End Property

    ''' <exclude>Intern</exclude>
    ''' <summary>
    ''' Liefert ein Element nach passendem Identifikation (Value)
    ''' </summary>
    ''' <param name="val">CompareValue for "Value" | - Zu vergleichender Wert für "Value"</param>
    ''' <value>bei Value</value>
    ''' <returns>ActivatedModule</returns>
    Public ReadOnly Property ItemByValue(val As String) As ActivatedModule
        Get
            ' Returns the first entry whose whole Value matches, ignoring case. Returns
            ' Nothing when there is no match or the list is empty.
            If Me.Count = 0 Then Return Nothing
            Return Me.Where(Function(itm) String.Equals(itm.Value, val, StringComparison.CurrentCultureIgnoreCase)).FirstOrDefault
        End Get
    End Property

    ''' <exclude>Intern</exclude>
    ''' <summary>
    ''' Liefert ein Element nach passendem Identifikation (Key und Value)
    ''' </summary>
    ''' <param name="key">CompareValue for "Key" | - Zu vergleichender Wert für "Key"</param>
    ''' <param name="val">CompareValue for "Value" | - Zu vergleichender Wert für "Value"</param>
    ''' <value>bei Key und Value</value>
    ''' <returns>ActivatedModule</returns>
    Public ReadOnly Property ItemByKeyAndValue(key As String, val As String) As ActivatedModule
        Get
            If Me.Count = 0 Then Return Nothing
            ' Both Key and Value must match, each ignoring case, and the first entry that
            ' matches both is returned.
            Return Me.Where(Function(itm) String.Equals(key, itm.Key, StringComparison.CurrentCultureIgnoreCase) AndAlso
                String.Equals(val, itm.Value, StringComparison.CurrentCultureIgnoreCase)).FirstOrDefault
        End Get
    End Property

    ''' <summary>
    ''' Liefert das Element nach passendem Key
    ''' </summary>
    ''' <param name="val">CompareValue | - Vergleichswert</param>
    ''' <returns>ActivatedModule</returns>
    Public ReadOnly Property ItemByKey(val As String) As ActivatedModule
        Get
            If Me.Count = 0 Then Return Nothing
            ' Case-insensitive, unlike ItemByPk, which compares Key exactly. Here both "A" and
            ' "a" find the Key "a".
            Return Me.Where(Function(itm) String.Equals(itm.Key, val, StringComparison.CurrentCultureIgnoreCase)).FirstOrDefault
        End Get
    End Property

    ''' <summary>
    ''' Liefert ein Element nach passender Nutzer-Id
    ''' </summary>
    ''' <param name="userId">CompareValue | - Zu vergleichender Wert</param>
    ''' <returns>ActivatedModule</returns>
    Public ReadOnly Property ItemByUserId(userId As String) As ActivatedModule
        Get
            If Me.Count = 0 Then Return Nothing
            ' Value holds the device id and the user id separated by "|". Segment 1 is the
            ' same part UserIdOnly reads, so for Value "D7|U3" the userId "u3" matches.
            Return Me.Where(Function(itm) String.Equals(RegistryAccessHelper.SplitString(itm.Value, 1), userId, StringComparison.CurrentCultureIgnoreCase)).FirstOrDefault
        End Get
    End Property

    ''' <summary>
    ''' Liefert das Element nach passendem Nutzernamen
    ''' </summary>
    ''' <param name="userName">CompareValue | - Vergleichswert</param>
    ''' <returns>ActivatedModule</returns>
    Public ReadOnly Property ItemByUserName(userName As String) As ActivatedModule
        Get
            If Me.Count = 0 Then Return Nothing
            ' Compares segment 1 of Key, the part UserNameOnly reads. If a user has entries on
            ' several devices, only the first entry is returned.
            Return Me.Where(Function(itm) String.Equals(RegistryAccessHelper.SplitString(itm.Key, 1), userName, StringComparison.CurrentCultureIgnoreCase)).FirstOrDefault
        End Get
    End Property

    ''' <summary>
    ''' Liefert das Element nach passender Geräte-Id
    ''' </summary>
    ''' <param name="deviceId">CompareValue | - Vergleichswert</param>
    ''' <returns>ActivatedModule</returns>
    Public ReadOnly Property ItemByDeviceId(deviceId As String) As ActivatedModule
        Get
            If Me.Count = 0 Then Return Nothing
            ' Compares segment 0 of Value, the part DeviceIdOnly reads. A device with several
            ' entries yields only the first.
            Return Me.Where(Function(itm) String.Equals(RegistryAccessHelper.SplitString(itm.Value, 0), deviceId, StringComparison.CurrentCultureIgnoreCase)).FirstOrDefault
        End Get
    End Property

    ''' <summary>
    ''' Liefert das Element nach passendem Gerätenamen
    ''' </summary>
    ''' <param name="deviceName">CompareValue | - Vergleichswert</param>
    ''' <returns>ActivatedModule</returns>
    Public ReadOnly Property ItemByDeviceName(deviceName As String) As ActivatedModule
        Get
            If Me.Count = 0 Then Return Nothing
            ' Compares segment 0 of Key, the part DeviceNameOnly reads. A device with several
            ' entries yields only the first.
            Return Me.Where(Function(itm) String.Equals(RegistryAccessHelper.SplitString(itm.Key, 0), deviceName, StringComparison.CurrentCultureIgnoreCase)).FirstOrDefault
        End Get
    End Property

#End Region ' Indexers

#Region " constructor "

    Friend Sub New(manager As LicCheckManager)
        MyBase.New(manager)
    End Sub

    Friend Sub New(manager As LicCheckManager, noLoadData As Boolean)
        MyBase.New(manager, noLoadData)
    End Sub

    Friend Sub New(manager As LicCheckManager, filterExpression As String, sort As String)
        ' The second base argument is Nothing here, while filterExpression and sort are passed
        ' on unchanged.
        MyBase.New(manager, Nothing, filterExpression, sort)
    End Sub

    Friend Sub New(manager As LicCheckManager, filterExpression As String)
        ' Same as the constructor above, with an empty sort string.
        MyBase.New(manager, Nothing, filterExpression, "")
    End Sub

    Friend Sub New(manager As LicCheckManager, getList As Func(Of IEnumerable(Of ActivatedModule)), sort As String, sourceList As ActivatedModules)
        MyBase.New(manager, getList, sort, sourceList)
    End Sub

    Friend Sub New(manager As LicCheckManager, getList As Func(Of IEnumerable(Of ActivatedModule)), sourceList As ActivatedModules)
        ' Passes an empty sort string, while getList and sourceList are passed on unchanged.
        MyBase.New(manager, getList, "", sourceList)
    End Sub
#End Region ' constructor

    ''' <summary>
    ''' Gibt den zugehörigen Manager zurück
    ''' </summary>
    <Obsolete("Bitte verwenden Sie ab sofort das Property ""Manager""!" & vbNewLine &
              "Please use the ""Manager"" property from now on!", False)>
    <Browsable(False)>
    <[ReadOnly](True)>
    Public ReadOnly Property LicCheckManager() As LicCheckManager
        Get
            ' This is only an alias and returns the same object as Manager.
            Return Me.Manager
        End Get
    End Property


    ''' <exclude>Intern</exclude>
    ''' <summary>
    ''' Gets the instance of ActivatedModule, defined by the unique Key.
    ''' </summary>
    ''' <param name="key">The unique Key.</param>
    ''' <returns>The instance of ActivatedModule.</returns>
    Public Function ItemByPk(key As String) As ActivatedModule
        If Me.Count <= 0 Then Return Nothing
        ' Object.Equals compares the strings exactly, so case matters here, unlike in
        ' ItemByKey. Count <= 0 behaves the same as Count = 0.
        Return Me.Where(Function(itm) Object.Equals(itm.Key, key)).FirstOrDefault
    End Function

    ''' <exclude>Intern</exclude>
    ''' <summary>
    ''' Gets the instance of ActivatedModule, defined by the unique Key.
    ''' </summary>
    ''' <param name="key">The unique Key.</param>
    ''' <returns>The instance of ActivatedModule.</returns>
    Public Function ItemByUk(key As String) As ActivatedModule
        If Me.Count <= 0 Then Return Nothing
        ' Key is both the primary key and the unique field, so this lookup is identical to
        ' ItemByPk.
        Return Me.Where(Function(itm) Object.Equals(itm.Key, key)).FirstOrDefault
    End Function

End Class
