' Stores each user's data grid column layouts as XML-serializable objects. DgUser holds a name, an
' IsGlobal flag for the shared default user, and its DgSettings. DgColSettings is the ordered list
' of column settings for one grid. A DgManager reference passes from the user to DgSettings and
' from DgColSettings to each column as it is inserted. It is never serialized.
Imports System.Text

Imports Ixtelix.Core

<System.Serializable(), System.Xml.Serialization.XmlType()>
Public Class DgUser
    Inherits EditableObjectExtended

#Region " Properties "

    ''' <summary>
    ''' Runtime back-reference only. XmlIgnore keeps it out of the stored layout, and only this
    ''' assembly can set it.
    ''' </summary>
    Private _manager As DgManager
    <System.Xml.Serialization.XmlIgnore()>
    Public Property Manager() As DgManager
        Get
            Return _manager
        End Get
        Friend Set(value As DgManager)
            _manager = value
        End Set
    End Property

    <Xml.Serialization.XmlAttribute("Name")>
    Public Property Name As String
        Get
            Return GetData(Of String)("Name", "")
        End Get
        Set(value As String)
            SetData("Name", value)
        End Set
    End Property

    <Xml.Serialization.XmlAttribute("HiddenColsMoveDown")>
    Public Property HiddenColsMoveDown As Boolean
        Get
            Return GetData(Of Boolean)("HiddenColsMoveDown", False)
        End Get
        Set(value As Boolean)
            SetData("HiddenColsMoveDown", value)
        End Set
    End Property

    <Xml.Serialization.XmlAttribute("IsGlobal")>
    Public Property IsGlobal As Boolean
        Get
            ' True for the shared default user. The manager control treats that user's layout as
            ' read-only unless admin mode is on.
            Return GetData(Of Boolean)("IsGlobal", False)
        End Get
        Set(value As Boolean)
            SetData("IsGlobal", value)
        End Set
    End Property

    <Xml.Serialization.XmlElement(GetType(DgSettings))>
    Public ReadOnly Property DgSettings As DgSettings
        Get
            ' Created on first read with the Manager current at that moment. Setting Manager later
            ' does not reach a DgSettings that already exists.
            If GetRelObject(Of DgSettings)("DgSettings") Is Nothing Then
                SetRelObject(Of DgSettings)("DgSettings", New DgSettings With {.Manager = Manager})
            End If
            Return GetRelObject(Of DgSettings)("DgSettings")
        End Get
    End Property

#End Region

#Region " Methods "

    Public Overrides Function ToString() As String
        Dim sb As New StringBuilder
        sb.Append(Name)
        If IsGlobal Then
            sb.Append(" - Is Global")
        End If
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Gibt an ob es nwendig ist zu Validieren.
    ''' </summary>
    ''' <returns>True oder False</returns>
    ''' <remarks></remarks>
    Protected Overrides Function Validating() As Boolean
        Return True
    End Function

    Friend Sub SetDefaultSort()
        DgSettings.SetDefaultSort()
    End Sub

#End Region

End Class

<System.Serializable(), System.Xml.Serialization.XmlType()>
Public Class DgColSettings
    Inherits Tools.DataGridColumnSettings(Of DgColSetting)

#Region " Properties "

Private _manager As DgManager
<System.Xml.Serialization.XmlIgnore()>
Public Property Manager() As DgManager
    Get
        Return _manager
    End Get
    Friend Set(value As DgManager)
        _manager = value
    End Set
End Property

#End Region

#Region " Methods "

Protected Overrides Sub InsertItem(index As Integer, item As DgColSetting)
    ' Hands the list's manager to each column as it is added. A column added while Manager is
    ' Nothing keeps its own value.
    If Not item Is Nothing AndAlso Not Manager Is Nothing Then
        item.Manager = Manager
    End If
    MyBase.InsertItem(index, item)
End Sub

''' <summary>
''' Puts sourceItem at targetItem's display position and shifts the rows in between by one. Example
''' with A0 B1 C2 D3: dropping D on B shifts B and C up, giving A0 D1 B2 C3. Dropping A on C shifts
''' B and C down, giving B0 C1 A2 D3.
''' </summary>
Public Sub Move(ByVal sourceItem As DgColSetting, ByVal targetItem As DgColSetting)
    If Count = 0 Then Exit Sub

    'Temp Store Original Settings
    Dim mRaiseChangedEvents As Boolean = EditableObject.RaiseChangedEvents
    ' Change notification is off while the indexes are rewritten, so intermediate states raise no
    ' change events, and it is restored afterwards. The target's index is read first because a
    ' backward move shifts the target itself.
    EditableObject.RaiseChangedEvents = False

    'Old Index Target Index Item
    Dim tmpIndex As Integer = targetItem.DisplayIndex

    'Ziehe Source Idx aus der Column Settings Items
    If sourceItem.DisplayIndex = -1 Then
        'Prüfe ob Neue Source Columns Setting gekommen ist.
        Dim mItemsGTE As List(Of DgColSetting) = Me.Where(Function(itm) itm.DisplayIndex >= targetItem.DisplayIndex).OrderBy(Function(itm) itm.DisplayIndex).ToList
        ' DisplayIndex -1 marks a column not yet placed. Every row from the target onward moves up
        ' one and the source takes the target's slot. With no such row, the source goes after the
        ' highest index.
        If mItemsGTE.Count > 0 Then
            For Each mItem As DgColSetting In mItemsGTE
                mItem.DisplayIndex += 1
            Next
            'Setze Root Source Columns Setting auf Idx des Targets
            sourceItem.DisplayIndex = tmpIndex
        Else
            'Setze Root Source Columns Setting auf Letzten Idx 
            sourceItem.DisplayIndex = Me.Max(Function(itm) itm.DisplayIndex) + 1
        End If
    Else
        If sourceItem.DisplayIndex > targetItem.DisplayIndex Then
            ' Rows with DisplayIndex below 0 are left out, so unplaced columns are never shifted.
            Dim mItems As List(Of DgColSetting) = Me.Where(Function(itm) itm.DisplayIndex >= 0 AndAlso itm.DisplayIndex >= targetItem.DisplayIndex And itm.DisplayIndex < sourceItem.DisplayIndex).OrderBy(Function(itm) itm.DisplayIndex).ToList
            If mItems.Count > 0 Then
                For Each mItem As DgColSetting In mItems
                    mItem.DisplayIndex += 1
                Next
            End If
            'Setze Die Idx der Ursprüngliche Column des Column Setting
            sourceItem.DisplayIndex = tmpIndex
        Else
            Dim mItems As List(Of DgColSetting) = Me.Where(Function(itm) itm.DisplayIndex >= 0 AndAlso itm.DisplayIndex > sourceItem.DisplayIndex And itm.DisplayIndex <= targetItem.DisplayIndex).OrderBy(Function(itm) itm.DisplayIndex).ToList
            If mItems.Count > 0 Then
                For Each mItem As DgColSetting In mItems
                    mItem.DisplayIndex -= 1
                Next
            End If
            'Setze Die Idx der Ursprüngliche Column des Column Setting
            sourceItem.DisplayIndex = tmpIndex
        End If
    End If

    'Set Saved Settings
    EditableObject.RaiseChangedEvents = mRaiseChangedEvents
    ' Re-sorts by DisplayIndex so the list order follows the new positions.
    SetDefaultSort()

End Sub

''' <summary>
''' Orders by the Index property instead of the display position. SetDefaultSort switches back to
''' display order.
''' </summary>
Friend Sub SetSortByIndex()
    MyBase.Sort = "Index"
    MyBase.ApplySort()

End Sub

Friend Overrides Sub SetDefaultSort()
    MyBase.Sort = "DisplayIndex"
    MyBase.ApplySort()
End Sub

#End Region

End Class
