' Extends DataRowObject with a typed manager reference that every constructor taking a manager
' stores through SetManager, which rejects Nothing. The manager is readable through Manager and
' through the obsolete Parent property. ShallowCopy builds a new instance of a derived type and
' copies the manager and the properties into it.
Imports System.ComponentModel
Imports System.Xml.Serialization

#Region "Business Object Base Class"
<Serializable()>
Public MustInherit Class DataRowObject(Of TManager)
    Inherits DataRowObject
    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Standard-Ctor mit Übergabe von abhängigen Objekten wie Manager, etc.
    ''' </summary>
    Protected Sub New(ByVal manager As TManager)
        MyBase.New()
        SetManager(manager)
    End Sub

    Protected Sub New(ByVal dataRow As DataRow, ByVal manager As TManager)
        MyBase.New(dataRow)
        SetManager(manager)
    End Sub

    <Browsable(False), XmlIgnore(), Obsolete("Bitte verwenden Sie ab sofort das Property ""Manager""!" & vbNewLine & "Please use the ""Manager"" property from now on!")>
    Protected ReadOnly Property Parent() As TManager
        Get
            Return _manager
        End Get
    End Property

    ''' <summary>
    ''' The manager is not serialized, so a deserialized object has no manager until SetManager is
    ''' called again.
    ''' </summary>
    <NonSerialized>
    Private _manager As TManager

    <Browsable(False), XmlIgnore()>
    Public ReadOnly Property Manager() As TManager
        Get
            Return _manager
        End Get
    End Property

    Protected Friend Overridable Sub SetManager(ByVal manager As TManager)
        If manager Is Nothing Then Throw New ArgumentNullException("manager")
        _manager = manager
    End Sub

    Public Function ShallowCopy(Of T As {DataRowObject(Of TManager), New})() As T
        ' Change events are switched off during the copy and the previous setting is restored
        ' afterwards.
        Dim rc As Boolean = Me.RaiseChangeEvents()
        Me.RaiseChangeEvents = False
        Dim obj As New T

        ' The copy gets this object's manager directly, without going through SetManager.
        obj._manager = Me._manager
        Me.CopyPrps(obj)
        Me.RaiseChangeEvents = rc
        Return obj
    End Function

End Class
#End Region
