' Holds the ReportSort rows of tblASReportSorts as a typed list built on the Dal.Table base, with
' constructors that load all rows, skip loading, filter and sort, or wrap a list function together
' with a source list. The report constructor limits the rows to one report and records it as
' parent, and InsertItemCore then stamps that report's key on each inserted item.
Imports System.ComponentModel

Imports Ixtelix.Data

<DisplayName("Sortierungen")>
<System.ComponentModel.Description("Tabelle: tblASReportSorts. Table keeping sorting information to a areport")>
<GridEditable(False)>
<EntityClassMetadata(TableName:="tblASReportSorts", DataTableName:="ReportSorts", ConflictOption:=ConflictOption.OverwriteChanges, FilteringOnServer:=False)>
Public Class ReportSorts
    Inherits Ixtelix.ReportServer.Dal.Table(Of ReportSort, ReportServerManager)

#Region " Konstruktoren "

    Friend Sub New(manager As ReportServerManager)
        MyBase.New(manager)
    End Sub

    Friend Sub New(manager As ReportServerManager, noLoadData As Boolean)
        MyBase.New(manager, noLoadData)
    End Sub

    ''' <summary>
    ''' Konstruktor zum Suchen
    ''' </summary>
    ''' <param name="filterExpression"></param>
    ''' <param name="sort"></param>
    Friend Sub New(manager As ReportServerManager, filterExpression As String, sort As String)
        MyBase.New(manager, Nothing, filterExpression, sort)
    End Sub

    Friend Sub New(manager As ReportServerManager, filterExpression As String)
        MyBase.New(manager, Nothing, filterExpression, "")
    End Sub

    Friend Sub New(manager As ReportServerManager, getList As Func(Of IEnumerable(Of ReportSort)), sort As String, sourceList As ReportSorts)
        MyBase.New(manager, getList, sort, sourceList)
    End Sub

    Friend Sub New(manager As ReportServerManager, getList As Func(Of IEnumerable(Of ReportSort)), sourceList As ReportSorts)
        MyBase.New(manager, getList, "", sourceList)
    End Sub

    Friend Sub New(manager As ReportServerManager, report As Report)
        ' Example: a report whose Key is some Guid g yields the filter ([ReportKey] = 'g'); the
        ' report is then stored as parent under "Report", which the Report property and
        ' InsertItemCore read.
        MyBase.New(manager, Nothing, "([ReportKey] = '" & report.Key.ToString & "')", "")
        Me.SetParentObj("Report", report)
    End Sub

#End Region

#Region " Beziehungen "

    Friend ReadOnly Property Report As Report
        Get
            ' Set by the report constructor; none of the other constructors here set a parent.
            Return GetParentObj(Of Report)("Report")
        End Get
    End Property

#End Region


#Region " Properties "

    <Obsolete("Bitte verwenden Sie ab sofort das Property ""Manager""!" + vbCrLf + "Please use the ""Manager"" property from now on!")>
    <Browsable(False), [ReadOnly](True)>
    Public ReadOnly Property ReportServerManager As Api.ReportServerManager
        Get
            Return Manager
        End Get
    End Property

#End Region

#Region " Methods "

    Public Overloads Function ItemByPk(key As Guid) As ReportSort
        ' Linear search over the loaded items; an empty list or an unknown key gives Nothing.
        If Me.Count <= 0 Then Return Nothing
        Return Me.Where(Function(itm) itm.Key = key).FirstOrDefault
    End Function

#End Region

#Region " Overrides "

    Protected Overrides Sub InsertItemCore(index As Integer, item As ReportSort)
        If item IsNot Nothing Then
            ' Items added to a report-scoped list take that report's key before insertion,
            ' overwriting any key they had; a Nothing item goes to the base unchanged.
            If Report IsNot Nothing Then
                item.ReportKey = Report.Key
            End If
        End If
        MyBase.InsertItemCore(index, item)
    End Sub

#End Region

End Class
