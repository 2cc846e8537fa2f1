' Root of the serialized settings tree: holds the schema version and the user list, and passes its
' manager down to the users.
Imports System.ComponentModel
Imports System.Xml.Serialization
Imports Ixtelix.Core

<Serializable(), XmlType(), XmlRoot()>
Public Class DgMngrSetting
    Inherits EditableObjectExtended

    Private _manager As DgManager

    ''' <summary>
    ''' Not stored in the XML; Load sets it again after reading.
    ''' </summary>
    <XmlIgnore()>
    Public Property Manager As DgManager
        Get
            Return _manager
        End Get
        Friend Set(ByVal value As DgManager)
            _manager = value
            ' Reading DgUsers here creates the list if needed, so it always receives the manager.
            Me.DgUsers.Manager = _manager
        End Set
    End Property

    ''' <summary>
    ''' The element name is what existing files store, so changing it would stop the version being
    ''' read back from them.
    ''' </summary>
    <XmlElement("ShemaVersion")>
    Public Property Version As Integer
        Get
            Return GetData(Of Integer)("Version", 1)
        End Get
        Set(ByVal value As Integer)
            SetData(Of Integer)("Version", value)
        End Set
    End Property

    <XmlElement(GetType(DgUsers))>
    Public ReadOnly Property DgUsers As DgUsers
        Get
            ' Created on first access with the current manager, so this property never returns
            ' Nothing.
            If GetRelObject(Of DgUsers)("DgUsers") Is Nothing Then SetRelObject(Of DgUsers)("DgUsers", New DgUsers() With {.Manager = Me.Manager})
            Return GetRelObject(Of DgUsers)("DgUsers")
        End Get
    End Property

    ''' <summary>
    ''' Accepts every state.
    ''' </summary>
    Protected Overrides Function Validating() As Boolean
        Return True
    End Function


    Friend Sub SetDefaultSort()
        DgUsers.SetDefaultSort()
    End Sub

End Class
