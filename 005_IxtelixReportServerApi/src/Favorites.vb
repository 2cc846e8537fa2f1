' Holds the favorites from tblASFavorites for a ReportServerManager and finds entries by report or
' by primary key. A list built for a single report filters its rows to that report's key and
' stamps the same key on every favorite inserted into it.
Imports System.ComponentModel
Imports Ixtelix.Data
Imports Ixtelix.ReportServer.Dal

<DisplayName("Favoriten")>
<Description("Tabelle: tblASFavorites. table saving the configured favorites in AS for each user")>
<GridEditable(False)>
<EntityClassMetadata("tblASFavorites", DataTableName:="Favorites", ConflictOption:=ConflictOption.OverwriteChanges, FilteringOnServer:=False)>
Public Class Favorites
    Inherits Table(Of Favorite, ReportServerManager)

    ''' <summary>
    ''' Both conditions must hold: UserLogin equals Manager.CurrentUser and ReportKey equals the
    ''' argument. The query is deferred, so Count and FirstOrDefault each run it over the list; the
    ''' result is the first match, or Nothing.
    ''' </summary>
    Public Function FindByRptKey(ReportKey As Guid) As Favorite
        Dim FavRpt = From itm In Me
                     Where itm.UserLogin = Manager.CurrentUser And itm.ReportKey = ReportKey

        If FavRpt.Count = 0 Then Return Nothing

        Return FavRpt.FirstOrDefault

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
        MyBase.New(manager, Nothing, filterExpression, "")
    End Sub
    Friend Sub New(manager As ReportServerManager, getList As Func(Of IEnumerable(Of Favorite)), sort As String, sourceList As Favorites)
        MyBase.New(manager, getList, sort, sourceList)
    End Sub
    Friend Sub New(manager As ReportServerManager, getList As Func(Of IEnumerable(Of Favorite)), sourceList As Favorites)
        MyBase.New(manager, getList, "", sourceList)
    End Sub
    Friend Sub New(manager As ReportServerManager, report As Report)
        ' For a report whose key prints as K, the filter becomes ([ReportKey] = 'K') with no sort,
        ' and the report is recorded as the parent that InsertItemCore reads.
        MyBase.New(manager, Nothing, $"([ReportKey] = '{report.Key.ToString}')", "")
        SetParentObj("Report", report)
    End Sub
#End Region
#Region "Parent Objects"
    Friend ReadOnly Property Report As Report
        Get
            Return GetParentObj(Of Report)("Report")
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

#End Region

#Region "Public Items"


    Public Function ItemByPk(key As Guid) As Favorite
        ' An empty list returns Nothing at once; otherwise the first favorite whose Key equals key
        ' by value through Object.Equals, or Nothing.
        If MyBase.Count <= 0 Then
            Return Nothing
        Else
            Return Me.Where(Function(itm) Object.Equals(itm.Key, key)).FirstOrDefault
        End If
    End Function


#End Region

#Region "Overridable Methods"
    Protected Overrides Sub InsertItemCore(index As Integer, item As Favorite)
        ' Only a list with a parent report changes the item: its ReportKey is overwritten with the
        ' parent's key before the base insert. Lists without a parent leave the key as set.
        If item IsNot Nothing AndAlso Report IsNot Nothing Then
            item.ReportKey = Report.Key

        End If
        MyBase.InsertItemCore(index, item)
    End Sub
#End Region

End Class
