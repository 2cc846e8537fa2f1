' Represents one saved favorite: a row in tblASFavorites that links a user login to a report by
' its key and keeps the report name alongside. Each property reads or writes a named column
' through the row accessors inherited from DataRowObject, while the attributes describe captions,
' order and metadata. Report turns ReportKey into the matching Report by searching the manager's
' Reports on first read and caching the result. Favorites fills ReportKey itself when a favorite
' is inserted into a list built for one report.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports Ixtelix.Data

<DisplayName("Favoriten")>
<Description("Tabelle: tblASFavorites. table saving the configured favorites in AS for each user")>
<GridEditable(False)>
<EntityClassMetadata("tblASFavorites", DataTableName:="Favorites", ConflictOption:=ConflictOption.OverwriteChanges, FilteringOnServer:=False)>
Public Class Favorite
    Inherits DataRowObject(Of ReportServerManager)

    ''' <summary>
    ''' Shows the favorite by its report name; the ReportName getter passes "" as its fallback, so
    ''' this gives an empty string rather than Nothing for a row without a name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return ReportName
    End Function

#Region "Declarations for Types"


#End Region
#Region "Declarations for Fields"

#End Region
#Region "Declarations for Methods"

#End Region

#Region "Custom Validations"


    ''' <summary>
    ''' Favorites have no field rules: Ok is never set to False, so validation always succeeds.
    ''' </summary>
    Protected Overrides Function Validating() As Boolean

        Dim Ok As Boolean = True


        Return Ok
    End Function
#End Region
#Region "Reference Data"
    ''' <summary>
    ''' Neither reference-data hook does any work for a favorite; both simply return True.
    ''' </summary>
    Protected Overrides Function DeleteReferenceData() As Boolean
        Return True
    End Function

    Protected Overrides Function SaveReferenceData() As Boolean
        Return True
    End Function

#End Region

#Region "Public Properties"
    <DisplayName("Key")>
    <Description("Feld: Key. <caption=Key> <fielduse=hidden> <prompt=> <sort=1>")>
    <Display(Name:="Key", ShortName:="Key", Order:=1, AutoGenerateField:=False, AutoGenerateFilter:=False)>
    <EntityMemberMetadata("Key", Usage:=Usage.System, NoSearch:=True, NoFilter:=True, IsPrimaryKey:=True)>
    <Editable(True)>
    <Browsable(False)>
    Public ReadOnly Property Key As Guid
        Get
            ' There is no setter here; this class only reads the primary key from its row.
            Return GetRowValue(Of Guid)("Key")
        End Get
    End Property


    <DisplayName("Reportkey guid")>
    <Description("Feld: ReportKey. <caption=Reportkey guid> <fielduse=hidden> <prompt=Reportschlüssel> <nosearch> <nofilter> <sort=2>")>
    <Display(Name:="Reportkey guid", ShortName:="Reportkey guid", Prompt:="Reportschlüssel", AutoGenerateField:=False, AutoGenerateFilter:=False)>
    <EntityMemberMetadata("ReportKey", Usage:=Usage.System, NoSearch:=True, NoFilter:=True, IsForeignKey:=True, PkTableName:="tblASReports", PkFieldName:="Key")>
    <Editable(False)>
    <Browsable(False)>
    Public Property ReportKey As Guid
        Get
            Return GetRowValue(Of Guid)("ReportKey")
        End Get
        Set(value As Guid)
            ' Besides the column, the setter names the relation "Report", the same name under
            ' which the Report property caches its lookup.
            SetRowValue(Of Guid)("ReportKey", value, "Report")
        End Set
    End Property
    <DisplayName("Reportkey guid")>
    <Description("Feld: ReportKey. <caption=Reportkey guid> <fielduse=hidden> <prompt=Reportschlüssel> <nosearch> <nofilter> <sort=2>")>
    <Display(Name:="Reportkey guid", ShortName:="Reportkey guid", Prompt:="Reportschlüssel", Order:=2,
             AutoGenerateField:=False, AutoGenerateFilter:=False)>
    <EntityMemberMetadata("ReportKey", Usage:=Usage.System, NoSearch:=True, NoFilter:=True, IsForeignKey:=True, PkTableName:="tblASReports", PkFieldName:="Key")>
    <Editable(True)>
    <Browsable(True)>
    Public ReadOnly Property Report As Report
        Get
            ' While nothing is cached, this searches Manager.Reports for the item whose Key equals
            ' ReportKey and stores the result under "Report". Without a manager there is nothing
            ' to search, so Nothing is returned and nothing is cached. If no report matches, the
            ' stored value stays Nothing and the search repeats on the next read.
            If GetRelObject(Of Report)("Report") Is Nothing Then
                If Manager Is Nothing Then
                    Return Nothing
                End If
                SetRelObject("Report", Manager.Reports.FindItem("Key", ReportKey))
            End If
            Return GetRelObject(Of Report)("Report")
        End Get
    End Property


    <DisplayName("Reportname")>
    <Description("Feld: ReportName. <caption=Reportname> <fielduse=edit> <prompt=Reportname> <nosearch> <nofilter> <sort=3>")>
    <Display(Name:="Reportname", ShortName:="Reportname", Prompt:="Reportname", Order:=3,
             AutoGenerateField:=True, AutoGenerateFilter:=False)>
    <EntityMemberMetadata("ReportName", Usage:=Usage.Data, MaxLength:=250, NoSearch:=True, NoFilter:=True)>
    <Editable(True)>
    <Browsable(True)>
    Public Property ReportName As String
        Get
            Return GetRowValue(Of String)("ReportName", "")
        End Get
        Set(value As String)
            SetRowValue(Of String)("ReportName", value)
        End Set
    End Property

    <DisplayName("Userlogin")>
    <Description("Feld: UserLogin. <caption=Userlogin> <fielduse=edit> <prompt=Benutzerlogin> <nosearch> <nofilter> <sort=4>")>
    <Display(Name:="Userlogin", ShortName:="Userlogin", Prompt:="Benutzerlogin", Order:=4,
             AutoGenerateField:=True, AutoGenerateFilter:=False)>
    <EntityMemberMetadata("UserLogin", Usage:=Usage.Data, MaxLength:=50, NoSearch:=True, NoFilter:=True)>
    <Editable(True)>
    <Browsable(True)>
    Public Property UserLogin As String
        Get
            ' FindByRptKey in Favorites compares this login with Manager.CurrentUser to pick the
            ' current user's favorite.
            Return GetRowValue(Of String)("UserLogin", "")
        End Get
        Set(value As String)
            SetRowValue(Of String)("UserLogin", value)
        End Set
    End Property

    <DisplayName("Aenderungsdatum")>
    <Description("Feld: DateEdited. <caption=Aenderungsdatum> <fielduse=view> <prompt=Aenderungsdatum> <nosearch> <nofilter> <sort=5>")>
    <Display(Name:="Aenderungsdatum", ShortName:="Aenderungsdatum", Prompt:="Aenderungsdatum", Order:=5,
             AutoGenerateField:=True, AutoGenerateFilter:=False)>
    <EntityMemberMetadata("DateEdited", Usage:=Usage.Info, NoSearch:=True, NoFilter:=True)>
    <Editable(False)>
    <Browsable(True)>
    Public ReadOnly Property DateEdited As Date
        Get
            ' An unset edit date falls back to midnight on 1 January 1900, a fixed value that
            ' callers can compare against.
            Return GetRowValue(Of Date)("DateEdited", New DateTime(1900, 1, 1, 0, 0, 0))
        End Get
    End Property


    <DisplayName("Erfasser")>
    <Description("Feld: UserEdited. <caption=Erfasser> <fielduse=view> <prompt=Erfasser> <sort=6>")>
    <Display(Name:="Erfasser", ShortName:="Erfasser", Prompt:="Erfasser", Order:=6, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <EntityMemberMetadata("UserEdited", Usage:=Usage.Info, MaxLength:=25)>
    <Editable(False)>
    <Browsable(True)>
    Public ReadOnly Property UserEdited As String
        Get
            ' Falls back to "sys" when no editor is recorded.
            Return GetRowValue(Of String)("UserEdited", "sys")
        End Get
    End Property
#End Region


    <Obsolete("Bitte verwenden Sie ab sofort das Property ""Manager""!" & vbCrLf & "Please use the ""Manager"" property from now on!", False)>
    <Browsable(False)>
    <[ReadOnly](True)>
    Public ReadOnly Property ReportServerManager As ReportServerManager
        Get
            ' Kept only as an alias that returns the same Manager; the Obsolete attribute with
            ' False warns callers but does not fail the build.
            Return Me.Manager
        End Get
    End Property


#Region "application Properties"

    <Browsable(True)>
    <[ReadOnly](True)>
    Public ReadOnly Property Myself As Favorite
        Get
            ' Returns the instance itself, so a property path ending in Myself resolves to the
            ' whole favorite rather than to one field.
            Return Me
        End Get
    End Property

#End Region

End Class
