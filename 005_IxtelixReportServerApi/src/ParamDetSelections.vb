' Holds the ParamDetSelection rows for a ReportServerManager, sorted by SelSort unless a caller
' passes another sort. Inserting an item gives it the next free sort number. A list built for one
' parameter detail filters to that detail's key and stamps it on each inserted selection.
Imports System.ComponentModel
Imports Ixtelix.Data
Imports Ixtelix.ReportServer.Dal

<DisplayName("Paramaterselektionsdetails")>
<Description("Tabelle: tblASParamDetSelection. only used by DD into database for selection to display in the drop box")>
<GridEditable(False)>
<EntityClassMetadata("tblASParamDetSelection", DataTableName:="ParamDetSelection", ConflictOption:=ConflictOption.OverwriteChanges, FilteringOnServer:=False, DefaultSort:="SelSort")>
Public Class ParamDetSelections
    Inherits Table(Of ParamDetSelection, ReportServerManager)

    Protected Overrides Sub InsertItem(index As Integer, item As ParamDetSelection)
        ' Any SelSort the caller set is overwritten, so an inserted selection gets the highest
        ' number whatever index it is inserted at.
        If item IsNot Nothing Then
            item.SelSort = GetNextSort()
        End If
        MyBase.InsertItem(index, item)
    End Sub

    ''' <summary>
    ''' Returns 1 for an empty list, otherwise the highest SelSort plus one; for example, sorts 1, 2
    ''' and 5 give 6, so gaps are never refilled.
    ''' </summary>
    Private Function GetNextSort() As Integer
        If MyBase.Count = 0 Then
            Return 1
        Else
            Return Me.Max(Function(itm) itm.SelSort) + 1
        End If
    End Function

#Region "Constructors"
    Friend Sub New(manager As ReportServerManager)
        MyBase.New(manager)
    End Sub
    Friend Sub New(manager As ReportServerManager, noLoadData As Boolean)
        MyBase.New(manager, noLoadData)
    End Sub
    Friend Sub New(manager As ReportServerManager, filterExpression As String, sort As String)
        MyBase.New(manager, Nothing, filterExpression, sort)
    End Sub
    Friend Sub New(manager As ReportServerManager, filterExpression As String)
        ' Constructors without an explicit sort use SelSort, matching the DefaultSort in the class
        ' metadata.
        MyBase.New(manager, Nothing, filterExpression, "SelSort")
    End Sub
    Friend Sub New(manager As ReportServerManager, getList As Func(Of IEnumerable(Of ParamDetSelection)), sort As String, sourceList As ParamDetSelections)
        MyBase.New(manager, getList, sort, sourceList)
    End Sub
    Friend Sub New(manager As ReportServerManager, getList As Func(Of IEnumerable(Of ParamDetSelection)), sourceList As ParamDetSelections)
        MyBase.New(manager, getList, "SelSort", sourceList)
    End Sub
    Friend Sub New(manager As ReportServerManager, parameterDetail As ParameterDetail)
        ' Filters rows to the detail's key, giving ([ParamDetKey] = 'K') for a key that prints as
        ' K. It sorts by SelSort and records the detail as the parent that InsertItemCore reads.
        MyBase.New(manager, Nothing, $"([ParamDetKey] = '{parameterDetail.Key.ToString}')", "SelSort")
        SetParentObj("ParamDet", parameterDetail)
    End Sub

#End Region
#Region "Parent Objects"
    Friend ReadOnly Property ParamDet As ParameterDetail
        Get
            Return GetParentObj(Of ParameterDetail)("ParamDet")
        End Get
    End Property

#End Region

#Region "Public Properties"
    <Obsolete("Bitte verwenden Sie ab sofort das Property ""Manager""!" & vbCrLf & "Please use the ""Manager"" property from now on!", False)>
    <Browsable(False)>
    <[ReadOnly](True)>
    Public ReadOnly Property ReportServerManager As ReportServerManager
        Get
            Return Me.Manager
        End Get
    End Property


    Public Function ItemByPk(key As Guid) As ParamDetSelection
        ' Returns Nothing for an empty list; otherwise the first selection whose Key equals key by
        ' value, or Nothing.
        If MyBase.Count <= 0 Then
            Return Nothing
        Else
            Return Me.Where(Function(itm) Object.Equals(itm.Key, key)).FirstOrDefault
        End If
    End Function


#End Region

#Region "Overridable Methods"
    Protected Overrides Sub InsertItemCore(index As Integer, item As ParamDetSelection)
        ' When the list has a parent detail, each inserted selection takes that detail's key,
        ' replacing any ParamDetKey it carried.
        If item IsNot Nothing AndAlso ParamDet IsNot Nothing Then
            item.ParamDetKey = ParamDet.Key

        End If
        MyBase.InsertItemCore(index, item)
    End Sub
#End Region


End Class
