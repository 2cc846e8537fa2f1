Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Xml.Serialization

''' <summary>
''' Basisklasse für bearbeitbare Objekte. Die Werte der Eigenschaften liegen unter ihrem Namen im
''' Datenspeicher (GetData/SetData); Änderungen werden gemeldet und können mit CancelEdit seit
''' BeginEdit zurückgenommen werden.
''' </summary>
<Serializable()>
Public MustInherit Class EditableObject
    Inherits DataErrorInfo
    Implements INotifyPropertyChanged, INotifyPropertyChanging, IEditableObject

    ''' <summary>
    ''' Schaltet für alle Objekte die Change-Events (und die OnPropertyChanging/-Changed-Aufrufe von SetData) ein oder aus.
    ''' </summary>
    Public Shared Property RaiseChangedEvents As Boolean = True

    Private _data As New ObjectData
    Private _editData As ObjectData
    Friend _isNew As Boolean = True

    Protected Sub New()
    End Sub

    Friend Property Data As ObjectData
        Get
            Return _data
        End Get
        Set(value As ObjectData)
            _data = value
        End Set
    End Property

    ''' <summary>
    ''' Gibt an, ob das Objekt seit seiner Erstellung noch nie angenommen wurde (AcceptChanges).
    ''' </summary>
    <XmlIgnore()>
    <Browsable(False)>
    Public ReadOnly Property IsNew As Boolean
        Get
            Return _isNew
        End Get
    End Property

#Region " Data "

    Protected Function GetData(propertyName As String, Optional defaultValue As Object = Nothing) As Object
        Dim value As Object = Nothing
        If _data.TryGetValue(propertyName, value) Then Return value
        Return defaultValue
    End Function

    Protected Function GetData(Of T)(propertyName As String, Optional defaultValue As Object = Nothing) As T
        Return CType(GetData(propertyName, defaultValue), T)
    End Function

    Protected Sub SetData(propertyName As String, value As Object)
        If _data.ContainsKey(propertyName) AndAlso Object.Equals(_data(propertyName), value) Then Return
        If RaiseChangedEvents Then OnPropertyChanging(propertyName)
        OnDataChanging()
        _data(propertyName) = value
        OnDataChanged()
        If RaiseChangedEvents Then OnPropertyChanged(propertyName)
    End Sub

    Protected Sub SetData(Of T)(propertyName As String, value As T)
        SetData(propertyName, CObj(value))
    End Sub

    Private _relObjects As Dictionary(Of String, Object)

    ''' <summary>
    ''' Verbundene Objekte (Listen, Unterobjekte) unter ihrem Namen; sie sind nicht Teil der Daten
    ''' und haben keine Änderungsverfolgung. Nothing, solange keines gesetzt ist.
    ''' </summary>
    Protected Function GetRelObject(Of T)(propertyName As String) As T
        Dim value As Object = Nothing
        If _relObjects IsNot Nothing AndAlso _relObjects.TryGetValue(propertyName, value) Then Return CType(value, T)
        Return Nothing
    End Function

    Protected Sub SetRelObject(Of T)(propertyName As String, value As T)
        If _relObjects Is Nothing Then _relObjects = New Dictionary(Of String, Object)
        _relObjects(propertyName) = value
    End Sub

    Friend Overridable Sub OnDataChanging()
    End Sub

    Friend Overridable Sub OnDataChanged()
    End Sub

#End Region

#Region " IEditableObject "

    Public Overridable Sub BeginEdit() Implements IEditableObject.BeginEdit
        If _editData Is Nothing Then _editData = DirectCast(_data.Clone(), ObjectData)
    End Sub

    Public Overridable Sub CancelEdit() Implements IEditableObject.CancelEdit
        If _editData Is Nothing Then Return
        _data = _editData
        _editData = Nothing
        OnPropertyChangedCore(String.Empty)
    End Sub

    Public Overridable Sub EndEdit() Implements IEditableObject.EndEdit
        _editData = Nothing
    End Sub

#End Region

#Region " INotifyPropertyChanged / INotifyPropertyChanging "

    <NonSerialized()>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    <NonSerialized()>
    Public Event PropertyChanging As PropertyChangingEventHandler Implements INotifyPropertyChanging.PropertyChanging

    Protected Overridable Sub OnPropertyChanged(<CallerMemberName> Optional propertyName As String = Nothing)
        OnPropertyChangedCore(propertyName)
    End Sub

    Protected Overridable Sub OnPropertyChanging(<CallerMemberName> Optional propertyName As String = Nothing)
        If RaiseChangedEvents Then RaiseEventHelper.SafeRaiseEvent(Sub() RaiseEvent PropertyChanging(Me, New PropertyChangingEventArgs(propertyName)))
    End Sub

    ''' <summary>
    ''' Meldet die Änderung ohne die abgeleitete Logik von OnPropertyChanged (z.B. für verschachtelte Objekte).
    ''' </summary>
    Protected Sub OnPropertyChangedCore(propertyName As String)
        If RaiseChangedEvents Then RaiseEventHelper.SafeRaiseEvent(Sub() RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName)))
    End Sub

#End Region

End Class
