' Represents one report row as an editable data object. Typed properties read and write the row's
' columns and supply defaults where a column has no value. Child collections for parameters,
' sorts, tables, text variables, per-user settings, favourites and views are created the first
' time they are read. Derived properties choose the name, description and button text for the
' manager's display language, and build the report's file path from the manager's report folder.
' Property-change handling cascades: a changed column re-raises the properties derived from it,
' and a change to a button or window field makes the manager renumber and rebuild its report
' buttons. Validation, deleting child rows and favourites, and choosing between the report's own
' export settings and a per-user copy complete the row's life cycle.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.IO
Imports System.Runtime.CompilerServices
Imports Ixtelix.Core
Imports Ixtelix.Data

''' <summary>
''' Tabelle: tblASReports. Table keeping the report installed
''' </summary>
<EntityClassMetadata(TableName:="tblASReports", DataTableName:="Reports", ConflictOption:=System.Data.ConflictOption.OverwriteChanges, DefaultSort:="SortNbr", FilteringOnServer:=False)>
<DisplayName("Reporte")>
<Description("Tabelle: tblASReports. Table keeping the report installed")>
<GridEditable(False)>
Public Class Report
    Inherits DataRowObject(Of ReportServerManager)
    Implements IReportTreeNode, IComboBoxSource, IExportSettings

#Region " Primitive Properties "

    ''' <summary>
    ''' On first read the collection is created with this report's Manager and the report itself as
    ''' owner, and stored under the relation name Parameters; later reads return the stored object.
    ''' After storing, the getter reads the store again instead of returning the new instance, so it
    ''' hands back whatever the store holds. DeepCopy, DeleteReferenceData, ParamDetForLanguages and
    ''' HasParameterDefinition all read through this getter, so any of them creates the collection
    ''' if it is still missing.
    ''' </summary>
    <DisplayName("Parameterdefinitionen")>
    <Browsable(False)>
    Public ReadOnly Property Parameters As Parameters
        Get
            If GetRelObject(Of Parameters)("Parameters") Is Nothing Then
                SetRelObject("Parameters", New Parameters(Manager, Me))
            End If
            Return GetRelObject(Of Parameters)("Parameters")
        End Get
    End Property

    ''' <summary>
    ''' Uses the same create-on-first-read pattern as Parameters, stored under ReportSorts. DeepCopy
    ''' copies every sort into the copy, and DeleteReferenceData deletes and saves them before the
    ''' report row goes.
    ''' </summary>
    <DisplayName("Sortierungen")>
    <Browsable(False)>
    Public ReadOnly Property ReportSorts As ReportSorts
        Get
            If GetRelObject(Of ReportSorts)("ReportSorts") Is Nothing Then
                SetRelObject("ReportSorts", New ReportSorts(Manager, Me))
            End If
            Return GetRelObject(Of ReportSorts)("ReportSorts")
        End Get
    End Property

    ''' <summary>
    ''' Uses the same create-on-first-read pattern, stored under Tables. It is copied by DeepCopy,
    ''' and deleted and saved by DeleteReferenceData.
    ''' </summary>
    <DisplayName("Tabellenverwendung")>
    <Browsable(False)>
    Public ReadOnly Property Tables As Tables
        Get
            If GetRelObject(Of Tables)("Tables") Is Nothing Then
                SetRelObject("Tables", New Tables(Manager, Me))
            End If
            Return GetRelObject(Of Tables)("Tables")
        End Get
    End Property

    ''' <summary>
    ''' Uses the same create-on-first-read pattern, stored under TextVars. It is the fourth
    ''' collection that DeepCopy copies and DeleteReferenceData clears.
    ''' </summary>
    <DisplayName("Textvariabeln")>
    <Browsable(False)>
    Public ReadOnly Property TextVars As TextVars
        Get
            If GetRelObject(Of TextVars)("TextVars") Is Nothing Then
                SetRelObject("TextVars", New TextVars(Manager, Me))
            End If
            Return GetRelObject(Of TextVars)("TextVars")
        End Get
    End Property

    ''' <summary>
    ''' Holds the per-user export settings of this report. GetExportSettings searches it by the
    ''' UserIs column for the current user and adds a new entry when none is found. It is Friend, so
    ''' only this assembly reaches it directly.
    ''' </summary>
    <DisplayName("Customized Reportsettings")>
    <Browsable(False)>
    Friend ReadOnly Property CustReportSettings As CustReportSettings
        Get
            If GetRelObject(Of CustReportSettings)("CustReportSettings") Is Nothing Then
                SetRelObject("CustReportSettings", New CustReportSettings(Manager, Me))
            End If
            Return GetRelObject(Of CustReportSettings)("CustReportSettings")
        End Get
    End Property

    ''' <summary>
    ''' This collection is owned by the report. IsFavorite, AddToFavorite, RemoveFromFavorite and
    ''' DeleteReferenceData all work on Manager.Favorites instead, not on this collection.
    ''' </summary>
    <DisplayName("Favoriten")>
    <Browsable(False)>
    Public ReadOnly Property Favorites As Favorites
        Get
            If GetRelObject(Of Favorites)("Favorites") Is Nothing Then
                SetRelObject("Favorites", New Favorites(Manager, Me))
            End If
            Return GetRelObject(Of Favorites)("Favorites")
        End Get
    End Property

    ''' <summary>
    ''' OnAfterSaving calls CreateSqlViews on this collection after every save, so the first save
    ''' creates the collection if nothing read it before.
    ''' </summary>
    <DisplayName("Views")>
    <Browsable(False)>
    Public ReadOnly Property Views As Views
        Get
            If GetRelObject(Of Views)("Views") Is Nothing Then
                SetRelObject("Views", New Views(Manager, Me))
            End If
            Return GetRelObject(Of Views)("Views")
        End Get
    End Property

#End Region 'Relations

#Region "Field Properties"

    ''' <summary>
    ''' Feld: Key. <caption=Key> <fielduse=hidden> <prompt=> <sort=1>
    ''' </summary>
    <EntityMemberMetadata(FieldName:="Key", Usage:=Usage.Hidden, NoSearch:=True, NoFilter:=True, IsPrimaryKey:=True)>
    <DisplayName("Key")>
    <Display(Name:="Key", ShortName:="Key", Order:=1, AutoGenerateField:=False, AutoGenerateFilter:=False)>
    <Description("Feld: Key. <caption=Key> <fielduse=hidden> <prompt=> <sort=1>")>
    <Editable(True)>
    <Browsable(False)>
    Public ReadOnly Property Key As Guid
        Get
            ' Primary key with no setter here. The getter passes no default, unlike the other
            ' columns. IsFavorite, the favourite methods and the explicit IReportTreeNode.Key all
            ' use this value.
            Return GetRowValue(Of Guid)("Key")
        End Get
    End Property

    ''' <summary>
    ''' Feld: ReportNameD. <caption=Reportname D> <fielduse=edit> <prompt=Reportname auf Deutsch> <sort=2>
    ''' </summary>
    <EntityMemberMetadata(FieldName:="ReportNameD", MaxLength:=100)>
    <DisplayName("Reportname D")>
    <Display(Name:="Reportname D", ShortName:="Reportname D", Prompt:="Reportname auf Deutsch", Order:=2, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <Description("Feld: ReportNameD. <caption=Reportname D> <fielduse=edit> <prompt=Reportname auf Deutsch> <sort=2>")>
    <Editable(True)>
    <Browsable(True)>
    Public Property ReportNameD As String
        Get
            ' Returns an empty string when the row holds no value. The German name is also the
            ' fallback for DisplayName when there is no Manager, when the language is not E, F or
            ' I, or when the current-language name is blank outside admin mode.
            Return GetRowValue(Of String)("ReportNameD", "")
        End Get
        Set(value As String)
            ' Writing any of the four names reaches the name case in OnPropertyChanged. That case
            ' clears the cached display name and re-raises DisplayName.
            SetRowValue("ReportNameD", value)
        End Set
    End Property

    ''' <summary>
    ''' Feld: ReportNameF. <caption=Reportname F> <fielduse=edit> <prompt=Reportname auf Franz.> <sort=3>
    ''' </summary>
    <EntityMemberMetadata(FieldName:="ReportNameF", MaxLength:=100)>
    <DisplayName("Reportname F")>
    <Display(Name:="Reportname F", ShortName:="Reportname F", Prompt:="Reportname auf Franz.", Order:=3, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <Description("Feld: ReportNameF. <caption=Reportname F> <fielduse=edit> <prompt=Reportname auf Franz.> <sort=3>")>
    <Editable(True)>
    <Browsable(True)>
    Public Property ReportNameF As String
        Get
            ' DisplayName and InitDisplayName use the French name when the manager's display
            ' language is F, and setting DisplayName under that language writes here.
            Return GetRowValue(Of String)("ReportNameF", "")
        End Get
        Set(value As String)
            SetRowValue("ReportNameF", value)
        End Set
    End Property

    ''' <summary>
    ''' Feld: ReportNameI. <caption=Reportname I> <fielduse=edit> <prompt=Reportname auf Ital.> <sort=4>
    ''' </summary>
    <EntityMemberMetadata(FieldName:="ReportNameI", MaxLength:=100)>
    <DisplayName("Reportname I")>
    <Display(Name:="Reportname I", ShortName:="Reportname I", Prompt:="Reportname auf Ital.", Order:=4, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <Description("Feld: ReportNameI. <caption=Reportname I> <fielduse=edit> <prompt=Reportname auf Ital.> <sort=4>")>
    <Editable(True)>
    <Browsable(True)>
    Public Property ReportNameI As String
        Get
            ' Used for display language I, in the same way as the other language columns.
            Return GetRowValue(Of String)("ReportNameI", "")
        End Get
        Set(value As String)
            SetRowValue("ReportNameI", value)
        End Set
    End Property

    ''' <summary>
    ''' Feld: ReportNameE. <caption=Reportname E> <fielduse=edit> <prompt=Reportname auf Englisch> <sort=5>
    ''' </summary>
    <EntityMemberMetadata(FieldName:="ReportNameE", MaxLength:=100)>
    <DisplayName("Reportname E")>
    <Display(Name:="Reportname E", ShortName:="Reportname E", Prompt:="Reportname auf Englisch", Order:=5, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <Description("Feld: ReportNameE. <caption=Reportname E> <fielduse=edit> <prompt=Reportname auf Englisch> <sort=5>")>
    <Editable(True)>
    <Browsable(True)>
    Public Property ReportNameE As String
        Get
            ' Used for display language E. Unlike BtnText, the name lookup never uses English as
            ' the fallback for a missing Manager; it uses German.
            Return GetRowValue(Of String)("ReportNameE", "")
        End Get
        Set(value As String)
            SetRowValue("ReportNameE", value)
        End Set
    End Property

    ''' <summary>
    ''' Feld: ReportFileName. <caption=Dateiname> <fielduse=edit> <prompt=Dateiname des Reports> <sort=6>
    ''' </summary>
    <EntityMemberMetadata(FieldName:="ReportFileName", MaxLength:=100)>
    <DisplayName("Dateiname")>
    <Display(Name:="Dateiname", ShortName:="Dateiname", Prompt:="Dateiname des Reports", Order:=6, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <Description("Feld: ReportFileName. <caption=Dateiname> <fielduse=edit> <prompt=Dateiname des Reports> <sort=6>")>
    <Editable(True)>
    <Browsable(True)>
    Public Property ReportFileName As String
        Get
            ' Holds only a file name. ReportPath joins it to the manager's folders, and its
            ' extension decides between the .rpt folders and the document folders. The
            ' ReportFileName case in OnPropertyChanged drops the cached FileInfo and re-raises
            ' ReportPath, FileInfo, IsReportFile, ReportFileExtension and IsRptFileExists.
            Return GetRowValue(Of String)("ReportFileName", "")
        End Get
        Set(value As String)
            SetRowValue("ReportFileName", value)
        End Set
    End Property

    ''' <summary>
    ''' Feld: ReportTreeKey. <caption=Knoten> <fielduse=view> <prompt=Relation zu ReportTrees> <sort=7>
    ''' </summary>
    <EntityMemberMetadata(FieldName:="ReportTreeKey", Usage:=Usage.View, NoSearch:=True, NoFilter:=True, IsForeignKey:=True, PkFieldName:="Key", PkTableName:="tblASReportTree")>
    <DisplayName("Knoten")>
    <Display(Name:="Knoten", ShortName:="Knoten", Prompt:="Relation zu ReportTrees", AutoGenerateField:=False, AutoGenerateFilter:=False)>
    <Description("Feld: ReportTreeKey. <caption=Knoten> <fielduse=view> <prompt=Relation zu ReportTrees> <sort=7>")>
    <Editable(False)>
    <Browsable(False)>
    Public Property ReportTreeKey As Guid
        Get
            ' Holds the key of the parent node in tblASReportTree, as the metadata says.
            ' ReportTree uses it to find the node object.
            Return GetRowValue(Of Guid)("ReportTreeKey")
        End Get
        Set(value As Guid)
            ' The third argument is ReportTree. This is the name under which the ReportTree
            ' property caches its node, and the name handled by the ReportTree case in
            ' OnPropertyChanged, which derives SystemReport from the node's security.
            SetRowValue("ReportTreeKey", value, "ReportTree")
        End Set
    End Property

    ''' <summary>
    ''' Feld: ReportTreeKey. <caption=Knoten> <fielduse=view> <prompt=Relation zu ReportTrees> <sort=7>
    ''' </summary>
    <EntityMemberMetadata(FieldName:="ReportTreeKey", Usage:=Usage.View, NoSearch:=True, IsForeignKey:=True, PkFieldName:="Key", PkTableName:="tblASReportTree")>
    <DisplayName("Knoten")>
    <Display(Name:="Knoten", ShortName:="Knoten", Prompt:="Relation zu ReportTrees", Order:=7, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <Description("Feld: ReportTreeKey. <caption=Knoten> <fielduse=view> <prompt=Relation zu ReportTrees> <sort=7>")>
    <Editable(False)>
    <Browsable(True)>
    Public ReadOnly Property ReportTree As ReportTree
        Get
            ' Finds the node in Manager.ReportTrees by its Key column and caches it under
            ' ReportTree. When FindItem finds nothing, the cache stays empty and the lookup runs
            ' again on the next read. Without a Manager the getter returns Nothing and caches
            ' nothing, so Level then reports -1.
            If GetRelObject(Of ReportTree)("ReportTree") Is Nothing Then
                If Manager Is Nothing Then
                    Return Nothing
                End If
                SetRelObject("ReportTree", Manager.ReportTrees.FindItem("Key", ReportTreeKey))
            End If
            Return GetRelObject(Of ReportTree)("ReportTree")
        End Get
    End Property


    ''' <summary>
    ''' Feld: SystemReport. 1=if non cheageable report;0=if custom report <caption=Reportherkunft> <fielduse=edit> <prompt=True wenn Standardreport> <sort=8>
    ''' </summary>
    <EntityMemberMetadata(FieldName:="SystemReport")>
    <DisplayName("Reportherkunft")>
    <Display(Name:="Reportherkunft", Description:="1=if non cheageable report;0=if custom report", ShortName:="Reportherkunft", Prompt:="True wenn Standardreport", Order:=8, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <Description("Feld: SystemReport. 1=if non cheageable report;0=if custom report <caption=Reportherkunft> <fielduse=edit> <prompt=True wenn Standardreport> <sort=8>")>
    <Editable(True)>
    <Browsable(True)>
    Public Property SystemReport As Boolean
        Get
            ' True marks a standard report, False a user report. It picks the folders in
            ' ReportPath (the report root and Docs, or User and DocsUser) and it decides TreeType.
            ' A new ReportTree sets it from the node's security, and its own change re-raises
            ' TreeType.
            Return GetRowValue(Of Boolean)("SystemReport", False)
        End Get
        Set(value As Boolean)
            SetRowValue("SystemReport", value)
        End Set
    End Property

    ''' <summary>
    ''' Feld: InfoDescD. Comment to a report german <caption=Beschreibung D> <fielduse=edit> <prompt=Ergänzende Informationen D> <sort=9>
    ''' </summary>
    <EntityMemberMetadata(FieldName:="InfoDescD", MaxLength:=5000)>
    <DisplayName("Beschreibung D")>
    <Display(Name:="Beschreibung D", Description:="Comment to a report german", ShortName:="Beschreibung D", Prompt:="Ergänzende Informationen D", Order:=9, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <Description("Feld: InfoDescD. Comment to a report german <caption=Beschreibung D> <fielduse=edit> <prompt=Ergänzende Informationen D> <sort=9>")>
    <Editable(True)>
    <Browsable(True)>
    Public Property InfoDescD As String
        Get
            ' DisplayDesc returns the German description when there is no Manager or when the
            ' language is not E, F or I. When the text is blank, DisplayDesc returns the literal
            ' No description instead.
            Return GetRowValue(Of String)("InfoDescD", "")
        End Get
        Set(value As String)
            SetRowValue("InfoDescD", value)
        End Set
    End Property

    ''' <summary>
    ''' Feld: InfoDescF. Comment to a report french <caption=Beschreibung F> <fielduse=edit> <prompt=Ergänzende Informationen F> <sort=10>
    ''' </summary>
    <EntityMemberMetadata(FieldName:="InfoDescF", MaxLength:=5000)>
    <DisplayName("Beschreibung F")>
    <Display(Name:="Beschreibung F", Description:="Comment to a report french", ShortName:="Beschreibung F", Prompt:="Ergänzende Informationen F", Order:=10, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <Description("Feld: InfoDescF. Comment to a report french <caption=Beschreibung F> <fielduse=edit> <prompt=Ergänzende Informationen F> <sort=10>")>
    <Editable(True)>
    <Browsable(True)>
    Public Property InfoDescF As String
        Get
            ' DisplayDesc reads this for language F. A blank value gives No description, not the
            ' German text.
            Return GetRowValue(Of String)("InfoDescF", "")
        End Get
        Set(value As String)
            SetRowValue("InfoDescF", value)
        End Set
    End Property

    ''' <summary>
    ''' Feld: InfoDescI. Comment to a report italian <caption=Beschreibung I> <fielduse=edit> <prompt=Ergänzende Informationen I> <sort=11>
    ''' </summary>
    <EntityMemberMetadata(FieldName:="InfoDescI", MaxLength:=5000)>
    <DisplayName("Beschreibung I")>
    <Display(Name:="Beschreibung I", Description:="Comment to a report italian", ShortName:="Beschreibung I", Prompt:="Ergänzende Informationen I", Order:=11, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <Description("Feld: InfoDescI. Comment to a report italian <caption=Beschreibung I> <fielduse=edit> <prompt=Ergänzende Informationen I> <sort=11>")>
    <Editable(True)>
    <Browsable(True)>
    Public Property InfoDescI As String
        Get
            ' Read by DisplayDesc for language I, with the same No description fallback and no
            ' fallback to German.
            Return GetRowValue(Of String)("InfoDescI", "")
        End Get
        Set(value As String)
            SetRowValue("InfoDescI", value)
        End Set
    End Property

    ''' <summary>
    ''' Feld: InfoDescE. Comment to a report english <caption=Beschreibung E> <fielduse=edit> <prompt=Ergänzende Informationen E> <sort=12>
    ''' </summary>
    <EntityMemberMetadata(FieldName:="InfoDescE", MaxLength:=5000)>
    <DisplayName("Beschreibung E")>
    <Display(Name:="Beschreibung E", Description:="Comment to a report english", ShortName:="Beschreibung E", Prompt:="Ergänzende Informationen E", Order:=12, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <Description("Feld: InfoDescE. Comment to a report english <caption=Beschreibung E> <fielduse=edit> <prompt=Ergänzende Informationen E> <sort=12>")>
    <Editable(True)>
    <Browsable(True)>
    Public Property InfoDescE As String
        Get
            ' Read by DisplayDesc for language E. Each of the four description columns re-raises
            ' DisplayDesc through OnPropertyChanged.
            Return GetRowValue(Of String)("InfoDescE", "")
        End Get
        Set(value As String)
            SetRowValue("InfoDescE", value)
        End Set
    End Property

    ''' <summary>
    ''' Feld: InfoDescShowAsToolTip. Beschreibung als Tooltip anzeigen <caption=Beschreibung als Tooltip anzeigen> <fielduse=edit> <prompt=Beschreibung als Tooltip anzeigen> <sort=13>
    ''' </summary>
    <EntityMemberMetadata(FieldName:="InfoDescShowAsToolTip")>
    <DisplayName("Beschreibung als Tooltip anzeigen")>
    <Display(Name:="Beschreibung als Tooltip anzeigen", Description:="Beschreibung als Tooltip anzeigen", ShortName:="Beschreibung als Tooltip anzeigen", Prompt:="Beschreibung als Tooltip anzeigen", Order:=13, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <Description("Feld: InfoDescShowAsToolTip. Beschreibung als Tooltip anzeigen <caption=Beschreibung als Tooltip anzeigen> <fielduse=edit> <prompt=Beschreibung als Tooltip anzeigen> <sort=13>")>
    <Editable(True)>
    <Browsable(True)>
    Public Property InfoDescShowAsToolTip As Boolean
        Get
            Return GetRowValue(Of Boolean)("InfoDescShowAsToolTip", False)
        End Get
        Set(value As Boolean)
            SetRowValue("InfoDescShowAsToolTip", value)
        End Set
    End Property

    ''' <summary>
    ''' Feld: MailAllowed. if true the report can be directly mailed <caption=Mail erlaubt> <fielduse=edit> <prompt=Direktes mailen möglich> <sort=14>
    ''' </summary>
    <EntityMemberMetadata(FieldName:="MailAllowed")>
    <DisplayName("Mail erlaubt")>
    <Display(Name:="Mail erlaubt", Description:="if true the report can be directly mailed", ShortName:="Mail erlaubt", Prompt:="Direktes mailen möglich", Order:=14, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <Description("Feld: MailAllowed. if true the report can be directly mailed <caption=Mail erlaubt> <fielduse=edit> <prompt=Direktes mailen möglich> <sort=14>")>
    <Editable(True)>
    <Browsable(True)>
    Public Property MailAllowed As Boolean
        Get
            Return GetRowValue(Of Boolean)("MailAllowed", False)
        End Get
        Set(value As Boolean)
            SetRowValue("MailAllowed", value)
        End Set
    End Property

    ''' <summary>
    ''' Feld: ExportAllowed. if true the report can be directly exported to csv, text usw. <caption=Spezial Export erlaubt> <fielduse=edit> <prompt=Spezieller Export möglich z.B. csv> <sort=15>
    ''' </summary>
    <EntityMemberMetadata(FieldName:="ExportAllowed")>
    <DisplayName("Spezial Export erlaubt")>
    <Display(Name:="Spezial Export erlaubt", Description:="if true the report can be directly exported to csv, text usw.", ShortName:="Spezial Export erlaubt", Prompt:="Spezieller Export möglich z.B. csv", Order:=15, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <Description("Feld: ExportAllowed. if true the report can be directly exported to csv, text usw. <caption=Spezial Export erlaubt> <fielduse=edit> <prompt=Spezieller Export möglich z.B. csv> <sort=15>")>
    <Editable(True)>
    <Browsable(True)>
    Public Property ExportAllowed As Boolean
        Get
            Return GetRowValue(Of Boolean)("ExportAllowed", False)
        End Get
        Set(value As Boolean)
            SetRowValue("ExportAllowed", value)
        End Set
    End Property

    ''' <summary>
    ''' Feld: ExportFormat. In was exportiert werden soll 0=Nicht Exportieren, 5=CSV, 6=Text, (1 bis 4 ist reserviert für 1=PDF, 2=Excel nur Daten, 3=Excel Formatiert, 4=Word, ist immer möglich) <caption=Exportziel> <fielduse=edit> <prompt=Exportziel PDF, Excel, Word usw.> <sort=16>
    ''' </summary>
    <EntityMemberMetadata(FieldName:="ExportFormat")>
    <DisplayName("Exportziel")>
    <Display(Name:="Exportziel", Description:="In was exportiert werden soll 0=Nicht Exportieren, 5=CSV, 6=Text, (1 bis 4 ist reserviert für 1=PDF, 2=Excel nur Daten, 3=Excel Formatiert, 4=Word, ist immer möglich)", ShortName:="Exportziel", Prompt:="Exportziel PDF, Excel, Word usw.", Order:=16, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <Description("Feld: ExportFormat. In was exportiert werden soll 0=Nicht Exportieren, 5=CSV, 6=Text, (1 bis 4 ist reserviert für 1=PDF, 2=Excel nur Daten, 3=Excel Formatiert, 4=Word, ist immer möglich) <caption=Exportziel> <fielduse=edit> <prompt=Exportziel PDF, Excel, Word usw.> <sort=16>")>
    <Editable(True)>
    <Browsable(True)>
    Public Property ExportFormat As Integer
        Get
            ' Returns 0 when the row holds no value. The meaning of each number is the one in the
            ' field description; this class stores the number and does not check it.
            Return GetRowValue(Of Integer)("ExportFormat", 0)
        End Get
        Set(value As Integer)
            SetRowValue("ExportFormat", value)
        End Set
    End Property

    ''' <summary>
    ''' Feld: ExportPath. Pfad zum Verzeichnis in das der Report ausgegeben wird <caption=Exportverzeichnis> <fielduse=edit> <prompt=Pfad zum Exportverzeichnis> <sort=17>
    ''' </summary>
    <EntityMemberMetadata(FieldName:="ExportPath", MaxLength:=250)>
    <DisplayName("Exportverzeichnis")>
    <Display(Name:="Exportverzeichnis", Description:="Pfad zum Verzeichnis in das der Report ausgegeben wird", ShortName:="Exportverzeichnis", Prompt:="Pfad zum Exportverzeichnis", Order:=17, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <Description("Feld: ExportPath. Pfad zum Verzeichnis in das der Report ausgegeben wird <caption=Exportverzeichnis> <fielduse=edit> <prompt=Pfad zum Exportverzeichnis> <sort=17>")>
    <Editable(True)>
    <Browsable(True)>
    Public Property ExportPath As String
        Get
            ' This is the report-wide export folder. When GetExportSettings creates a user's own
            ' setting, it copies this value, and from then on that user reads their copy instead.
            Return GetRowValue(Of String)("ExportPath", "")
        End Get
        Set(value As String)
            SetRowValue("ExportPath", value)
        End Set
    End Property

    ''' <summary>
    ''' Feld: RemoveQuotationMark. If true, all quotation marks are removed. <caption=Anführungszeichen entfernen> <fielduse=edit> <prompt=Sollen alle Anführungszeichen entfernt werden?> <sort=18>
    ''' </summary>
    <EntityMemberMetadata(FieldName:="RemoveQuotationMark")>
    <DisplayName("Anführungszeichen entfernen")>
    <Display(Name:="Anführungszeichen entfernen", Description:="If true, all quotation marks are removed.", ShortName:="Anführungszeichen entfernen", Prompt:="Sollen alle Anführungszeichen entfernt werden?", Order:=18, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <Description("Feld: RemoveQuotationMark. If true, all quotation marks are removed. <caption=Anführungszeichen entfernen> <fielduse=edit> <prompt=Sollen alle Anführungszeichen entfernt werden?> <sort=18>")>
    <Editable(True)>
    <Browsable(True)>
    Public Property RemoveQuotationMark As Boolean
        Get
            Return GetRowValue(Of Boolean)("RemoveQuotationMark", False)
        End Get
        Set(value As Boolean)
            SetRowValue("RemoveQuotationMark", value)
        End Set
    End Property

    ''' <summary>
    ''' Feld: ExportFileName. Optionaler Dateiname inkl. Dateierweiterung <caption=Dateiname> <fielduse=edit> <prompt=Dateiname inkl. Erweiterung der Exportdatei> <sort=19>
    ''' </summary>
    <EntityMemberMetadata(FieldName:="ExportFileName", MaxLength:=50)>
    <DisplayName("Dateiname")>
    <Display(Name:="Dateiname", Description:="Optionaler Dateiname inkl. Dateierweiterung", ShortName:="Dateiname", Prompt:="Dateiname inkl. Erweiterung der Exportdatei", Order:=19, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <Description("Feld: ExportFileName. Optionaler Dateiname inkl. Dateierweiterung <caption=Dateiname> <fielduse=edit> <prompt=Dateiname inkl. Erweiterung der Exportdatei> <sort=19>")>
    <Editable(True)>
    <Browsable(True)>
    Public Property ExportFileName As String
        Get
            ' Copied into a new per-user setting together with the other export columns.
            ' IExportSettings.ExportFileName on the report reads and writes this column directly.
            Return GetRowValue(Of String)("ExportFileName", "")
        End Get
        Set(value As String)
            SetRowValue("ExportFileName", value)
        End Set
    End Property

    ''' <summary>
    ''' Feld: ExportAddDatePrefix. Aktuelles Datum als Prefix anfügen <caption=Datum hinzufügen> <fielduse=edit> <prompt=Datum dem Dateinamen vorne hinzufügen> <sort=20>
    ''' </summary>
    <EntityMemberMetadata(FieldName:="ExportAddDatePrefix")>
    <DisplayName("Datum hinzufügen")>
    <Display(Name:="Datum hinzufügen", Description:="Aktuelles Datum als Prefix anfügen", ShortName:="Datum hinzufügen", Prompt:="Datum dem Dateinamen vorne hinzufügen", Order:=20, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <Description("Feld: ExportAddDatePrefix. Aktuelles Datum als Prefix anfügen <caption=Datum hinzufügen> <fielduse=edit> <prompt=Datum dem Dateinamen vorne hinzufügen> <sort=20>")>
    <Editable(True)>
    <Browsable(True)>
    Public Property ExportAddDatePrefix As Boolean
        Get
            ' Defaults to True when the row holds no value, unlike most other flags here, which
            ' default to False.
            Return GetRowValue(Of Boolean)("ExportAddDatePrefix", True)
        End Get
        Set(value As Boolean)
            SetRowValue("ExportAddDatePrefix", value)
        End Set
    End Property

    ''' <summary>
    ''' Feld: ExportPrefixDateFormat. Format des Datums, das angefügt werden soll <caption=Datumsformat> <fielduse=edit> <prompt=Format des Datums, das als Prefix verwendet wird> <sort=21>
    ''' </summary>
    <EntityMemberMetadata(FieldName:="ExportPrefixDateFormat", MaxLength:=25)>
    <DisplayName("Datumsformat")>
    <Display(Name:="Datumsformat", Description:="Format des Datums, das angefügt werden soll", ShortName:="Datumsformat", Prompt:="Format des Datums, das als Prefix verwendet wird", Order:=21, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <Description("Feld: ExportPrefixDateFormat. Format des Datums, das angefügt werden soll <caption=Datumsformat> <fielduse=edit> <prompt=Format des Datums, das als Prefix verwendet wird> <sort=21>")>
    <Editable(True)>
    <Browsable(True)>
    Public Property ExportPrefixDateFormat As String
        Get
            ' Default pattern when the row holds no value. Formatted as a date, it gives a
            ' four-digit year, two-digit month and day, an underscore, then the hour in 24-hour
            ' form and the minutes, for example 13 characters such as 20991231_2359.
            Return GetRowValue(Of String)("ExportPrefixDateFormat", "yyyyMMdd_HHmm")
        End Get
        Set(value As String)
            SetRowValue("ExportPrefixDateFormat", value)
        End Set
    End Property

    ''' <summary>
    ''' Feld: ExportCodePage. Codepage, Zeichensatz der zum erstellen der Exportdate verwendet werden soll <caption=Codepage> <fielduse=edit> <prompt=Zeichensatz der zum erstellen verwendet werden soll> <sort=22>
    ''' </summary>
    <EntityMemberMetadata(FieldName:="ExportCodePage")>
    <DisplayName("Codepage")>
    <Display(Name:="Codepage", Description:="Codepage, Zeichensatz der zum erstellen der Exportdate verwendet werden soll", ShortName:="Codepage", Prompt:="Zeichensatz der zum erstellen verwendet werden soll", Order:=22, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <Description("Feld: ExportCodePage. Codepage, Zeichensatz der zum erstellen der Exportdate verwendet werden soll <caption=Codepage> <fielduse=edit> <prompt=Zeichensatz der zum erstellen verwendet werden soll> <sort=22>")>
    <Editable(True)>
    <Browsable(True)>
    Public Property ExportCodePage As Integer
        Get
            ' Falls back to code page 1252, the Windows Western European code page, when the row
            ' holds no value.
            Return GetRowValue(Of Integer)("ExportCodePage", 1252)
        End Get
        Set(value As Integer)
            SetRowValue("ExportCodePage", value)
        End Set
    End Property

    ''' <summary>
    ''' Feld: ExportAutoOpen. Soll die exportierte Datei automatisch geöffnet werden? <caption=Automatisch öffnen> <fielduse=edit> <prompt=Soll die Datei automatisch geöffnet werden?> <sort=23>
    ''' </summary>
    <EntityMemberMetadata(FieldName:="ExportAutoOpen")>
    <DisplayName("Automatisch öffnen")>
    <Display(Name:="Automatisch öffnen", Description:="Soll die exportierte Datei automatisch geöffnet werden?", ShortName:="Automatisch öffnen", Prompt:="Soll die Datei automatisch geöffnet werden?", Order:=23, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <Description("Feld: ExportAutoOpen. Soll die exportierte Datei automatisch geöffnet werden? <caption=Automatisch öffnen> <fielduse=edit> <prompt=Soll die Datei automatisch geöffnet werden?> <sort=23>")>
    <Editable(True)>
    <Browsable(True)>
    Public Property ExportAutoOpen As Boolean
        Get
            ' Defaults to True when the row holds no value. It is copied into a new per-user
            ' setting like the other export columns.
            Return GetRowValue(Of Boolean)("ExportAutoOpen", True)
        End Get
        Set(value As Boolean)
            SetRowValue("ExportAutoOpen", value)
        End Set
    End Property

    ''' <summary>
    ''' Feld: ExportOpenWith. Mit welchem Programm soll die Datei automatisch geöffnet werden? <caption=Öffnen mit> <fielduse=edit> <prompt=Programm mit dem die exportierte Datei geöffnet werden soll> <sort=24>
    ''' </summary>
    <EntityMemberMetadata(FieldName:="ExportOpenWith", MaxLength:=255)>
    <DisplayName("Öffnen mit")>
    <Display(Name:="Öffnen mit", Description:="Mit welchem Programm soll die Datei automatisch geöffnet werden?", ShortName:="Öffnen mit", Prompt:="Programm mit dem die exportierte Datei geöffnet werden soll", Order:=24, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <Description("Feld: ExportOpenWith. Mit welchem Programm soll die Datei automatisch geöffnet werden? <caption=Öffnen mit> <fielduse=edit> <prompt=Programm mit dem die exportierte Datei geöffnet werden soll> <sort=24>")>
    <Editable(True)>
    <Browsable(True)>
    Public Property ExportOpenWith As String
        Get
            ' Program used to open the exported file. It is empty by default and copied into new
            ' per-user settings.
            Return GetRowValue(Of String)("ExportOpenWith", "")
        End Get
        Set(value As String)
            SetRowValue("ExportOpenWith", value)
        End Set
    End Property

    ''' <summary>
    ''' Feld: DirectPrint. Soll der Report direkt gedruckt werden? Wird beim automatischen öffnen verwendet. <caption=Direkt drucken> <fielduse=edit> <prompt=Direkt drucken, anstatt die Vorschau anzeigen> <sort=25>
    ''' </summary>
    <EntityMemberMetadata(FieldName:="DirectPrint")>
    <DisplayName("Direkt drucken")>
    <Display(Name:="Direkt drucken", Description:="Soll der Report direkt gedruckt werden? Wird beim automatischen öffnen verwendet.", ShortName:="Direkt drucken", Prompt:="Direkt drucken, anstatt die Vorschau anzeigen", Order:=25, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <Description("Feld: DirectPrint. Soll der Report direkt gedruckt werden? Wird beim automatischen öffnen verwendet. <caption=Direkt drucken> <fielduse=edit> <prompt=Direkt drucken, anstatt die Vorschau anzeigen> <sort=25>")>
    <Editable(True)>
    <Browsable(True)>
    Public Property DirectPrint As Boolean
        Get
            Return GetRowValue(Of Boolean)("DirectPrint", False)
        End Get
        Set(value As Boolean)
            SetRowValue("DirectPrint", value)
        End Set
    End Property

    ''' <summary>
    ''' Feld: DirectPrintVar. name of variable to fill for direct printing <caption=@Variablenname> <fielduse=edit> <prompt=Name der Variable für Direktdruck> <sort=26>
    ''' </summary>
    <EntityMemberMetadata(FieldName:="DirectPrintVar", MaxLength:=50)>
    <DisplayName("@Variablenname")>
    <Display(Name:="@Variablenname", Description:="name of variable to fill for direct printing", ShortName:="@Variablenname", Prompt:="Name der Variable für Direktdruck", Order:=26, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <Description("Feld: DirectPrintVar. name of variable to fill for direct printing <caption=@Variablenname> <fielduse=edit> <prompt=Name der Variable für Direktdruck> <sort=26>")>
    <Editable(True)>
    <Browsable(True)>
    Public Property DirectPrintVar As String
        Get
            Return GetRowValue(Of String)("DirectPrintVar", "")
        End Get
        Set(value As String)
            SetRowValue("DirectPrintVar", value)
        End Set
    End Property

    ''' <summary>
    ''' Feld: Debuging. If true a Debug var will be set to true <caption=Debugging aktiv> <fielduse=edit> <prompt=Debugging aktivieren> <sort=27>
    ''' </summary>
    <EntityMemberMetadata(FieldName:="Debuging")>
    <DisplayName("Debugging aktiv")>
    <Display(Name:="Debugging aktiv", Description:="If true a Debug var will be set to true", ShortName:="Debugging aktiv", Prompt:="Debugging aktivieren", Order:=27, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <Description("Feld: Debuging. If true a Debug var will be set to true <caption=Debugging aktiv> <fielduse=edit> <prompt=Debugging aktivieren> <sort=27>")>
    <Editable(True)>
    <Browsable(True)>
    Public Property Debuging As Boolean
        Get
            Return GetRowValue(Of Boolean)("Debuging", False)
        End Get
        Set(value As Boolean)
            SetRowValue("Debuging", value)
        End Set
    End Property

    ''' <summary>
    ''' Feld: IsHidden. <caption=Unsichtbar> <fielduse=edit> <prompt=Nicht im Baum Sichtbar> <sort=28>
    ''' </summary>
    <EntityMemberMetadata(FieldName:="IsHidden")>
    <DisplayName("Unsichtbar")>
    <Display(Name:="Unsichtbar", ShortName:="Unsichtbar", Prompt:="Nicht im Baum Sichtbar", Order:=28, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <Description("Feld: IsHidden. <caption=Unsichtbar> <fielduse=edit> <prompt=Nicht im Baum Sichtbar> <sort=28>")>
    <Editable(True)>
    <Browsable(True)>
    Public Property IsHidden As Boolean
        Get
            Return GetRowValue(Of Boolean)("IsHidden", False)
        End Get
        Set(value As Boolean)
            SetRowValue("IsHidden", value)
        End Set
    End Property

    ''' <summary>
    ''' Feld: WindowId. Fenster identifikation, Klassenname des Fensters <caption=Fenster> <fielduse=edit> <prompt=Fenster wählen> <sort=29>
    ''' </summary>
    <EntityMemberMetadata(FieldName:="WindowId", MaxLength:=255)>
    <DisplayName("Fenster")>
    <Display(Name:="Fenster", Description:="Fenster identifikation, Klassenname des Fensters", ShortName:="Fenster", Prompt:="Fenster wählen", Order:=29, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <Description("Feld: WindowId. Fenster identifikation, Klassenname des Fensters <caption=Fenster> <fielduse=edit> <prompt=Fenster wählen> <sort=29>")>
    <Editable(True)>
    <Browsable(True)>
    Public Property WindowId As String
        Get
            ' Names the window whose buttons include this report. In OnPropertyChanged, a
            ' non-blank value saves a new report first and then takes the next button number. A
            ' blank value sets BtnNr to 0 and renumbers the buttons of the previous window.
            Return GetRowValue(Of String)("WindowId", "")
        End Get
        Set(value As String)
            SetRowValue("WindowId", value)
        End Set
    End Property

    ''' <summary>
    ''' Feld: BtnNr. <caption=Button Nr./Sortierung> <fielduse=edit> <prompt=Button Nr./Sortierung> <sort=30>
    ''' </summary>
    <EntityMemberMetadata(FieldName:="BtnNr")>
    <DisplayName("Button Nr./Sortierung")>
    <Display(Name:="Button Nr./Sortierung", ShortName:="Button Nr./Sortierung", Prompt:="Button Nr./Sortierung", Order:=30, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <Description("Feld: BtnNr. <caption=Button Nr./Sortierung> <fielduse=edit> <prompt=Button Nr./Sortierung> <sort=30>")>
    <Editable(True)>
    <Browsable(True)>
    Public Property BtnNr As Integer
        Get
            ' Position of the report's button within its window. Validating rejects values below 1
            ' for saved reports that have a window. A change makes
            ' Manager.Reports.RefreshBtnNumbers adjust the window's other buttons, using the old
            ' number saved in OnPropertyChanging.
            Return GetRowValue(Of Integer)("BtnNr", 0)
        End Get
        Set(value As Integer)
            SetRowValue("BtnNr", value)
        End Set
    End Property

    ''' <summary>
    ''' Feld: DisplayBtn. 1= Button wird angezeigt, 0=In Combobox anzeigen <caption=Button Anzeigen> <fielduse=edit> <prompt=Button anzeigen> <sort=31>
    ''' </summary>
    <EntityMemberMetadata(FieldName:="DisplayBtn")>
    <DisplayName("Button Anzeigen")>
    <Display(Name:="Button Anzeigen", Description:="1= Button wird angezeigt, 0=In Combobox anzeigen", ShortName:="Button Anzeigen", Prompt:="Button anzeigen", Order:=31, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <Description("Feld: DisplayBtn. 1= Button wird angezeigt, 0=In Combobox anzeigen <caption=Button Anzeigen> <fielduse=edit> <prompt=Button anzeigen> <sort=31>")>
    <Editable(True)>
    <Browsable(True)>
    Public Property DisplayBtn As Boolean
        Get
            ' A change resets the manager's report collections and raises the manager's
            ' button-changed notification, the same as a change of BtnText.
            Return GetRowValue(Of Boolean)("DisplayBtn", False)
        End Get
        Set(value As Boolean)
            SetRowValue("DisplayBtn", value)
        End Set
    End Property

    ''' <summary>
    ''' Feld: BtnTextD. Optional Text deutsch des Buttons wenn angezeigt <caption=Button Text D> <fielduse=edit> <prompt=Button Text D> <sort=32>
    ''' </summary>
    <EntityMemberMetadata(FieldName:="BtnTextD", MaxLength:=100)>
    <DisplayName("Button Text D")>
    <Display(Name:="Button Text D", Description:="Optional Text deutsch des Buttons wenn angezeigt", ShortName:="Button Text D", Prompt:="Button Text D", Order:=32, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <Description("Feld: BtnTextD. Optional Text deutsch des Buttons wenn angezeigt <caption=Button Text D> <fielduse=edit> <prompt=Button Text D> <sort=32>")>
    <Editable(True)>
    <Browsable(True)>
    Public Property BtnTextD As String
        Get
            ' BtnText returns this only when the display language is D. Each of the four
            ' button-text columns re-raises BtnText through OnPropertyChanged.
            Return GetRowValue(Of String)("BtnTextD", "")
        End Get
        Set(value As String)
            SetRowValue("BtnTextD", value)
        End Set
    End Property

    ''' <summary>
    ''' Feld: BtnTextF. Optional Text Franz. des Buttons wenn angezeigt <caption=Button Text F> <fielduse=edit> <prompt=Button Text F> <sort=33>
    ''' </summary>
    <EntityMemberMetadata(FieldName:="BtnTextF", MaxLength:=100)>
    <DisplayName("Button Text F")>
    <Display(Name:="Button Text F", Description:="Optional Text Franz. des Buttons wenn angezeigt", ShortName:="Button Text F", Prompt:="Button Text F", Order:=33, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <Description("Feld: BtnTextF. Optional Text Franz. des Buttons wenn angezeigt <caption=Button Text F> <fielduse=edit> <prompt=Button Text F> <sort=33>")>
    <Editable(True)>
    <Browsable(True)>
    Public Property BtnTextF As String
        Get
            ' BtnText reads and writes this for language F.
            Return GetRowValue(Of String)("BtnTextF", "")
        End Get
        Set(value As String)
            SetRowValue("BtnTextF", value)
        End Set
    End Property

    ''' <summary>
    ''' Feld: BtnTextI. Optional Text Italienisch des Buttons wenn angezeigt <caption=Button Text I> <fielduse=edit> <prompt=Button Text I> <sort=34>
    ''' </summary>
    <EntityMemberMetadata(FieldName:="BtnTextI", MaxLength:=100)>
    <DisplayName("Button Text I")>
    <Display(Name:="Button Text I", Description:="Optional Text Italienisch des Buttons wenn angezeigt", ShortName:="Button Text I", Prompt:="Button Text I", Order:=34, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <Description("Feld: BtnTextI. Optional Text Italienisch des Buttons wenn angezeigt <caption=Button Text I> <fielduse=edit> <prompt=Button Text I> <sort=34>")>
    <Editable(True)>
    <Browsable(True)>
    Public Property BtnTextI As String
        Get
            ' BtnText reads and writes this for language I.
            Return GetRowValue(Of String)("BtnTextI", "")
        End Get
        Set(value As String)
            SetRowValue("BtnTextI", value)
        End Set
    End Property

    ''' <summary>
    ''' Feld: BtnTextE. Optional Text englisch des Buttons wenn angezeigt <caption=Button Text E> <fielduse=edit> <prompt=Button Text E> <sort=35>
    ''' </summary>
    <EntityMemberMetadata(FieldName:="BtnTextE", MaxLength:=100)>
    <DisplayName("Button Text E")>
    <Display(Name:="Button Text E", Description:="Optional Text englisch des Buttons wenn angezeigt", ShortName:="Button Text E", Prompt:="Button Text E", Order:=35, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <Description("Feld: BtnTextE. Optional Text englisch des Buttons wenn angezeigt <caption=Button Text E> <fielduse=edit> <prompt=Button Text E> <sort=35>")>
    <Editable(True)>
    <Browsable(True)>
    Public Property BtnTextE As String
        Get
            ' BtnText returns the English text when there is no Manager and for every language
            ' other than D, F and I. DisplayName uses German in those cases instead.
            Return GetRowValue(Of String)("BtnTextE", "")
        End Get
        Set(value As String)
            SetRowValue("BtnTextE", value)
        End Set
    End Property

    ''' <summary>
    ''' Feld: RepCode. Reportcode der beim Event mitgegeben wird, damit die aufrufende Anwendung weis welchen Report Sie öffnen muss. Oder umgekehrt damit der Reportserver weis welchen report geöffnet werden soll. <caption=Roportcode> <fielduse=edit> <prompt=Reportcode> <sort=36>
    ''' </summary>
    <EntityMemberMetadata(FieldName:="RepCode", MaxLength:=100)>
    <DisplayName("Roportcode")>
    <Display(Name:="Roportcode", Description:="Reportcode der beim Event mitgegeben wird, damit die aufrufende Anwendung weis welchen Report Sie öffnen muss. Oder umgekehrt damit der Reportserver weis welchen report geöffnet werden soll.", ShortName:="Roportcode", Prompt:="Reportcode", Order:=36, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <Description("Feld: RepCode. Reportcode der beim Event mitgegeben wird, damit die aufrufende Anwendung weis welchen Report Sie öffnen muss. Oder umgekehrt damit der Reportserver weis welchen report geöffnet werden soll. <caption=Roportcode> <fielduse=edit> <prompt=Reportcode> <sort=36>")>
    <Editable(True)>
    <Browsable(True)>
    Public Property RepCode As String
        Get
            ' Validating requires a value when NoReport is set. It also rejects the row whenever
            ' Manager.Reports.RepCodeExists returns True for this code.
            Return GetRowValue(Of String)("RepCode", "")
        End Get
        Set(value As String)
            SetRowValue("RepCode", value)
        End Set
    End Property

    ''' <summary>
    ''' Feld: NoReport. Es wird kein Report oder Datei geöffnet nur ein Event ausgelöst mit der Angabe des Codes, Report wird den von der Aufrufenden Anwendung geöffnet. <caption=Kein Reportfile> <fielduse=edit> <prompt=Kein Reportfile> <sort=37>
    ''' </summary>
    <EntityMemberMetadata(FieldName:="NoReport")>
    <DisplayName("Kein Reportfile")>
    <Display(Name:="Kein Reportfile", Description:="Es wird kein Report oder Datei geöffnet nur ein Event ausgelöst mit der Angabe des Codes, Report wird den von der Aufrufenden Anwendung geöffnet.", ShortName:="Kein Reportfile", Prompt:="Kein Reportfile", Order:=37, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <Description("Feld: NoReport. Es wird kein Report oder Datei geöffnet nur ein Event ausgelöst mit der Angabe des Codes, Report wird den von der Aufrufenden Anwendung geöffnet. <caption=Kein Reportfile> <fielduse=edit> <prompt=Kein Reportfile> <sort=37>")>
    <Editable(True)>
    <Browsable(True)>
    Public Property NoReport As Boolean
        Get
            ' When set, IsRptFileExists returns True without looking at the disk,
            ' ReportFileExtension returns an empty string, and Validating requires a RepCode.
            Return GetRowValue(Of Boolean)("NoReport", False)
        End Get
        Set(value As Boolean)
            SetRowValue("NoReport", value)
        End Set
    End Property

    ''' <summary>
    ''' Feld: VersionFrom. Für export z.H. Setup <caption=Gültig von> <fielduse=edit> <prompt=Aktiv ab Version> <sort=38>
    ''' </summary>
    <EntityMemberMetadata(FieldName:="VersionFrom")>
    <DisplayName("Gültig von")>
    <Display(Name:="Gültig von", Description:="Für export z.H. Setup", ShortName:="Gültig von", Prompt:="Aktiv ab Version", Order:=38, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <Description("Feld: VersionFrom. Für export z.H. Setup <caption=Gültig von> <fielduse=edit> <prompt=Aktiv ab Version> <sort=38>")>
    <Editable(True)>
    <Browsable(True)>
    Public Property VersionFrom As Integer
        Get
            Return GetRowValue(Of Integer)("VersionFrom", 0)
        End Get
        Set(value As Integer)
            SetRowValue("VersionFrom", value)
        End Set
    End Property

    ''' <summary>
    ''' Feld: VersionTo. Für export z.H. Setup <caption=Gültig bis> <fielduse=edit> <prompt=Aktiv bis Version> <sort=39>
    ''' </summary>
    <EntityMemberMetadata(FieldName:="VersionTo")>
    <DisplayName("Gültig bis")>
    <Display(Name:="Gültig bis", Description:="Für export z.H. Setup", ShortName:="Gültig bis", Prompt:="Aktiv bis Version", Order:=39, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <Description("Feld: VersionTo. Für export z.H. Setup <caption=Gültig bis> <fielduse=edit> <prompt=Aktiv bis Version> <sort=39>")>
    <Editable(True)>
    <Browsable(True)>
    Public Property VersionTo As Integer
        Get
            Return GetRowValue(Of Integer)("VersionTo", 0)
        End Get
        Set(value As Integer)
            SetRowValue("VersionTo", value)
        End Set
    End Property

    ''' <summary>
    ''' Feld: SortNbr. <caption=Sortierungs-Nr> <fielduse=hidden> <prompt=Nummer für Sortierung> <sort=40>
    ''' </summary>
    <EntityMemberMetadata(FieldName:="SortNbr", Usage:=Usage.Hidden, NoSearch:=True, NoFilter:=True)>
    <DisplayName("Sortierungs-Nr")>
    <Display(Name:="Sortierungs-Nr", ShortName:="Sortierungs-Nr", Prompt:="Nummer für Sortierung", Order:=40, AutoGenerateField:=False, AutoGenerateFilter:=False)>
    <Description("Feld: SortNbr. <caption=Sortierungs-Nr> <fielduse=hidden> <prompt=Nummer für Sortierung> <sort=40>")>
    <Editable(True)>
    <Browsable(True)>
    Public Property SortNbr As Integer
        Get
            ' The class metadata names this column as the default sort, so reports are listed in
            ' SortNbr order. The value is 0 when the row holds no value.
            Return GetRowValue(Of Integer)("SortNbr", 0)
        End Get
        Set(value As Integer)
            SetRowValue("SortNbr", value)
        End Set
    End Property

    ''' <summary>
    ''' Feld: IsExternalCall. True if external call should be called <caption=Externer Programmaufruf> <fielduse=edit> <prompt=Flag ob externes Programm aufgerufen werden soll> <sort=41>
    ''' </summary>
    <EntityMemberMetadata(FieldName:="IsExternalCall")>
    <DisplayName("Externer Programmaufruf")>
    <Display(Name:="Externer Programmaufruf", Description:="True if external call should be called", ShortName:="Externer Programmaufruf", Prompt:="Flag ob externes Programm aufgerufen werden soll", Order:=41, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <Description("Feld: IsExternalCall. True if external call should be called <caption=Externer Programmaufruf> <fielduse=edit> <prompt=Flag ob externes Programm aufgerufen werden soll> <sort=41>")>
    <Editable(True)>
    <Browsable(True)>
    Public Property IsExternalCall As Boolean
        Get
            Return GetRowValue(Of Boolean)("IsExternalCall", False)
        End Get
        Set(value As Boolean)
            SetRowValue("IsExternalCall", value)
        End Set
    End Property

    ''' <summary>
    ''' Feld: ExternalCMDLine. Field for defining external call <caption=Externer Befehl> <fielduse=edit> <prompt=Definitionsfeld für externen Befehll> <sort=42>
    ''' </summary>
    <EntityMemberMetadata(FieldName:="ExternalCMDLine", MaxLength:=250)>
    <DisplayName("Externer Befehl")>
    <Display(Name:="Externer Befehl", Description:="Field for defining external call", ShortName:="Externer Befehl", Prompt:="Definitionsfeld für externen Befehll", Order:=42, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <Description("Feld: ExternalCMDLine. Field for defining external call <caption=Externer Befehl> <fielduse=edit> <prompt=Definitionsfeld für externen Befehll> <sort=42>")>
    <Editable(True)>
    <Browsable(True)>
    Public Property ExternalCMDLine As String
        Get
            Return GetRowValue(Of String)("ExternalCMDLine", "")
        End Get
        Set(value As String)
            SetRowValue("ExternalCMDLine", value)
        End Set
    End Property

    ''' <summary>
    ''' Feld: ExternalNote. Remarks <caption=Bemerkungen> <fielduse=edit> <prompt=Bemerkungen zu externem Aufruf> <sort=43>
    ''' </summary>
    <EntityMemberMetadata(FieldName:="ExternalNote", MaxLength:=2000)>
    <DisplayName("Bemerkungen")>
    <Display(Name:="Bemerkungen", Description:="Remarks", ShortName:="Bemerkungen", Prompt:="Bemerkungen zu externem Aufruf", Order:=43, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <Description("Feld: ExternalNote. Remarks <caption=Bemerkungen> <fielduse=edit> <prompt=Bemerkungen zu externem Aufruf> <sort=43>")>
    <Editable(True)>
    <Browsable(True)>
    Public Property ExternalNote As String
        Get
            Return GetRowValue(Of String)("ExternalNote", "")
        End Get
        Set(value As String)
            SetRowValue("ExternalNote", value)
        End Set
    End Property

    ''' <summary>
    ''' Feld: DateEdited. <caption=Aenderungsdatum> <fielduse=view> <prompt=Aenderungsdatum> <sort=45>
    ''' </summary>
    <EntityMemberMetadata(FieldName:="DateEdited", Usage:=Usage.View)>
    <DisplayName("Aenderungsdatum")>
    <Display(Name:="Aenderungsdatum", ShortName:="Aenderungsdatum", Prompt:="Aenderungsdatum", Order:=45, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <Description("Feld: DateEdited. <caption=Aenderungsdatum> <fielduse=view> <prompt=Aenderungsdatum> <sort=45>")>
    <Editable(False)>
    <Browsable(True)>
    Public ReadOnly Property DateEdited As Date
        Get
            ' Has no setter here. A row without a value returns the date literal in the getter,
            ' not DateTime.MinValue.
            Return GetRowValue(Of Date)("DateEdited", #1/1/1900#)
        End Get
    End Property

    ''' <summary>
    ''' Feld: UserEdited. <caption=Erfasser> <fielduse=view> <prompt=Erfasser> <sort=46>
    ''' </summary>
    <EntityMemberMetadata(FieldName:="UserEdited", Usage:=Usage.View, MaxLength:=25)>
    <DisplayName("Erfasser")>
    <Display(Name:="Erfasser", ShortName:="Erfasser", Prompt:="Erfasser", Order:=46, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <Description("Feld: UserEdited. <caption=Erfasser> <fielduse=view> <prompt=Erfasser> <sort=46>")>
    <Editable(False)>
    <Browsable(True)>
    Public ReadOnly Property UserEdited As String
        Get
            ' Has no setter here, and returns sys when the row holds no value.
            Return GetRowValue(Of String)("UserEdited", "sys")
        End Get
    End Property


#End Region

#Region "Property ReportServerManager obsolete"

    ''' <summary>
    ''' Returns the same object as Manager. The Obsolete attribute, with its German and English
    ''' message, flags every use of this name and points to Manager.
    ''' </summary>
    <Obsolete("Bitte verwenden Sie ab sofort das Property ""Manager""!" & vbCrLf & "Please use the ""Manager"" property from now on!")>
    <Browsable(False)>
    <[ReadOnly](True)>
    Public ReadOnly Property ReportServerManager As ReportServerManager
        Get
            Return Manager
        End Get
    End Property

#End Region 'obsolete


#Region "Special Properties"

    ''' <summary>
    ''' Returns the instance itself, so anything that can only read properties of the report can
    ''' still reach the whole report object.
    ''' </summary>
    <Browsable(True)>
    <[ReadOnly](True)>
    Public ReadOnly Property Myself As Report
        Get
            Return Me
        End Get
    End Property

    ''' <summary>
    ''' Without a Manager the result is an empty string. With ReportPath C:\Rpt and ReportFileName
    ''' Sales.rpt, a standard report gives C:\Rpt\Sales.rpt and a user report gives
    ''' C:\Rpt\User\Sales.rpt. For a non-.rpt file Guide.pdf, the results are C:\Rpt\Docs\Guide.pdf
    ''' and C:\Rpt\DocsUser\Guide.pdf. Path.Combine with an empty file name returns just the folder.
    ''' </summary>
    Public ReadOnly Property ReportPath As String
        Get
            If Manager Is Nothing Then
                Return ""
            Else
                If IsReportFile Then
                    If SystemReport Then
                        Return Path.Combine(Manager.ReportPath, ReportFileName)
                    Else
                        Return Path.Combine(Manager.ReportPath, "User", ReportFileName)
                    End If
                End If

                Dim reportDocPath As String
                If SystemReport Then
                    reportDocPath = "Docs"
                Else
                    reportDocPath = "DocsUser"
                End If

                Return Path.Combine(Manager.ReportPath, reportDocPath, ReportFileName)
            End If

        End Get
    End Property

    ''' <summary>
    ''' Compares only the last extension, ignoring case: Sales.RPT counts, Sales.rpt.bak does not. A
    ''' name without an extension gives an empty extension and therefore False.
    ''' </summary>
    Public ReadOnly Property IsReportFile As Boolean
        Get
            Return String.Equals(Path.GetExtension(ReportFileName), ".rpt", StringComparison.CurrentCultureIgnoreCase)
        End Get
    End Property

    ''' <summary>
    ''' A report without a file counts as present. Otherwise a blank ReportPath, which happens when
    ''' there is no Manager, gives False, and any other path is checked on disk at each read,
    ''' without caching.
    ''' </summary>
    Public ReadOnly Property IsRptFileExists As Boolean
        Get
            If NoReport Then
                Return True
            Else
                If String.IsNullOrWhiteSpace(ReportPath) Then
                    Return False
                Else
                    Return File.Exists(ReportPath)
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' Builds a bracketed tag from the extension: Sales.rpt gives [.rpt]. It returns an empty
    ''' string for NoReport reports and for names without an extension.
    ''' </summary>
    Public ReadOnly Property ReportFileExtension As String
        Get
            If NoReport OrElse String.IsNullOrWhiteSpace(Path.GetExtension(ReportFileName)) Then
                Return String.Empty
            Else
                Return "[" & Path.GetExtension(ReportFileName) & "]"
            End If
        End Get
    End Property

    ''' <summary>
    ''' A private explicit implementation, so the tree interface sees the row's primary key without
    ''' a second public Key member.
    ''' </summary>
    Private ReadOnly Property IReportTreeNode_Key As Guid Implements IReportTreeNode.Key
        Get
            Return Key
        End Get
    End Property

    ''' <summary>
    ''' Caches the name for the current language. InitDisplayName clears it when the language
    ''' changes, the name case in OnPropertyChanged clears it when any of the four names changes,
    ''' and the DisplayName setter writes it.
    ''' </summary>
    Private _displayName As String
    ''' <summary>
    ''' The getter first brings the cache up to date for the language. Example: with language F,
    ''' ReportNameF blank and ReportNameD Umsatz, the cache holds an empty string. A normal user
    ''' gets Umsatz, while admin mode gets the blank name, which Validating then reports as missing.
    ''' </summary>
    <Browsable(False)>
    Property DisplayName As String Implements IReportTreeNode.DisplayName
        Get
            InitDisplayName()
            If String.IsNullOrWhiteSpace(_displayName) AndAlso Not Me.IsAdminMode Then
                Return ReportNameD
            Else
                Return _displayName
            End If
        End Get
        Set(value As String)
            ' Compares against the cached name, not the stored column. The value goes into the
            ' column of the current language, or into the German column when there is no Manager
            ' or the language is not E, F or I, so it lands where the getter reads it.
            If Not Equals(_displayName, value) Then
                MyBase.OnPropertyChanging(NameOf(DisplayName))
                If Manager Is Nothing Then
                    ReportNameD = value
                Else
                    Select Case Manager.DisplayLanguage
                        Case "E"c
                            ReportNameE = value
                        Case "F"c
                            ReportNameF = value
                        Case "I"c
                            ReportNameI = value
                        Case Else
                            ReportNameD = value
                    End Select
                End If
                _displayName = value
                MyBase.OnPropertyChanged(NameOf(DisplayName))
            End If
        End Set
    End Property

    ''' <summary>
    ''' The language for which _displayName was last filled. It starts as the default Char, so the
    ''' first read with a Manager of any other language clears and rebuilds the cache.
    ''' </summary>
    Private lastLanguage As Char
    Public ReadOnly Property DisplayDesc As String
        Get
            If Manager Is Nothing Then
                Return If(String.IsNullOrWhiteSpace(InfoDescD), "No description", InfoDescD)
            Else
                Select Case Manager.DisplayLanguage
                    Case "E"c
                        Return If(String.IsNullOrWhiteSpace(InfoDescE), "No description", InfoDescE)
                    Case "F"c
                        Return If(String.IsNullOrWhiteSpace(InfoDescF), "No description", InfoDescF)
                    Case "I"c
                        Return If(String.IsNullOrWhiteSpace(InfoDescI), "No description", InfoDescI)
                End Select
                Return If(String.IsNullOrWhiteSpace(InfoDescD), "No description", InfoDescD)
            End If
        End Get
    End Property

    ''' <summary>
    ''' Filled on the first read of ParamDetForLanguages and kept afterwards. Parameters or details
    ''' added or removed later do not appear until this field is cleared.
    ''' </summary>
    Private _paramDetForLanguages As ObservableCollection(Of ParameterDetail)
    ''' <summary>
    ''' Collects, in parameter order, the details of every parameter whose type is a manual combo
    ''' box or a checked manual combo box into one observable list. Other parameter types contribute
    ''' nothing, so a report with only such parameters gets an empty list.
    ''' </summary>
    Public ReadOnly Property ParamDetForLanguages As ObservableCollection(Of ParameterDetail)
        Get
            If _paramDetForLanguages Is Nothing Then
                _paramDetForLanguages = New ObservableCollection(Of ParameterDetail)
                For Each par In Parameters.Where(Function(itm As Parameter)
                                                     Return itm.ParameterType.ParType = ParType.ManualComboBox OrElse itm.ParameterType.ParType = ParType.ChkManualComboBox 'Normal or Filter
                                                 End Function)
                    For Each detail In par.ParameterDetails
                        _paramDetForLanguages.Add(detail)
                    Next
                Next
            End If
            Return _paramDetForLanguages
        End Get
    End Property

    ''' <summary>
    ''' The current user's custom export setting found or created by GetExportSettings. Once set, it
    ''' is returned without another search for the rest of the object's life.
    ''' </summary>
    Private _UserCustRptSetting As CustReportSetting
    Private _fileInfo As FileInfo
    ''' <summary>
    ''' Created only when the file exists at ReportPath. A missing file returns Nothing and is
    ''' checked again on the next read, while a found file stays cached until ReportFileName
    ''' changes.
    ''' </summary>
    Public ReadOnly Property FileInfo As FileInfo
        Get
            If _fileInfo Is Nothing Then
                If File.Exists(ReportPath) Then
                    _fileInfo = New FileInfo(ReportPath)
                End If
            End If
            Return _fileInfo
        End Get
    End Property

    ''' <summary>
    ''' Comes only from SystemReport: True maps to DefaultTree, False to UserTree. The setter treats
    ''' any value other than DefaultTree as UserTree, and changes SystemReport, wrapped in TreeType
    ''' change notices, only when it differs.
    ''' </summary>
    Property TreeType As ReportTreeType Implements IReportTreeNode.TreeType
        Get
            If SystemReport Then
                Return ReportTreeType.DefaultTree
            Else
                Return ReportTreeType.UserTree
            End If
        End Get
        Set(value As ReportTreeType)
            If value = ReportTreeType.DefaultTree Then
                If SystemReport = False Then
                    OnPropertyChanging(NameOf(TreeType))
                    SystemReport = True
                    OnPropertyChanged(NameOf(TreeType))
                End If
            Else
                If SystemReport = True Then
                    OnPropertyChanging(NameOf(TreeType))
                    SystemReport = False
                    OnPropertyChanged(NameOf(TreeType))
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' One level below the parent node. Example: a report under a node of level 2 has level 3. A
    ''' report whose node cannot be found, or that has no Manager, returns -1.
    ''' </summary>
    Public ReadOnly Property Level As Integer Implements IReportTreeNode.Level
        Get
            If ReportTree IsNot Nothing Then
                Return ReportTree.NodeLevel + 1
            Else
                Return -1
            End If
        End Get
    End Property

    ''' <summary>
    ''' A report is always a leaf in the tree: never a root, always a report.
    ''' </summary>
    Public ReadOnly Property IsRoot As Boolean Implements IReportTreeNode.IsRoot
        Get
            Return False
        End Get
    End Property

    Public ReadOnly Property IsReport As Boolean Implements IReportTreeNode.IsReport
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Holds the last value given to the BtnText setter. The setter compares against this field,
    ''' and the getter never reads it.
    ''' </summary>
    Private _btnText As String
    ''' <summary>
    ''' The getter returns the button text for the display language straight from its column. It
    ''' uses English when there is no Manager and for any language other than D, F or I.
    ''' </summary>
    Property BtnText As String
        Get
            If Manager Is Nothing Then
                Return BtnTextE
            End If
            Select Case Manager.DisplayLanguage
                Case "D"c
                    Return BtnTextD
                Case "F"c
                    Return BtnTextF
                Case "I"c
                    Return BtnTextI
                Case Else
                    Return BtnTextE
            End Select
        End Get
        Set(value As String)
            ' The value is written to the column for the display language, following the same
            ' language choice as the getter, so a later read returns it. Notifications are raised
            ' around the write only when the value differs from the last one set.
            If _btnText <> value Then
                MyBase.OnPropertyChanging(NameOf(BtnText))
                If Manager Is Nothing Then
                    BtnTextE = value
                Else
                    Select Case Manager.DisplayLanguage
                        Case "D"c
                            BtnTextD = value
                        Case "F"c
                            BtnTextF = value
                        Case "I"c
                            BtnTextI = value
                        Case Else
                            BtnTextE = value
                    End Select
                End If
                _btnText = value
                MyBase.OnPropertyChanged(NameOf(BtnText))
            End If
        End Set
    End Property

    ''' <summary>
    ''' True as soon as WindowId is non-empty. The WindowId handling in OnPropertyChanged uses a
    ''' whitespace-aware check instead.
    ''' </summary>
    Public ReadOnly Property HasWindowDefinition As Boolean
        Get
            Return Not String.IsNullOrEmpty(WindowId)
        End Get
    End Property

    ''' <summary>
    ''' The combo box stores the report object itself as the selected value, not its key.
    ''' </summary>
    ReadOnly Property CboValueMember As Object Implements IComboBoxSource.CboValueMember
        Get
            Return Me
        End Get
    End Property

    ''' <summary>
    ''' Shows the button text for the display language. When that text is blank it shows
    ''' DisplayName, which itself can fall back to the German name.
    ''' </summary>
    ReadOnly Property CboDisplayMember As String Implements IComboBoxSource.CboDisplayMember
        Get
            If String.IsNullOrWhiteSpace(BtnText) Then
                Return DisplayName
            Else
                Return BtnText
            End If
        End Get
    End Property

    ''' <summary>
    ''' Returns either the report itself or the current user's custom setting, as chosen by
    ''' GetExportSettings.
    ''' </summary>
    Public ReadOnly Property ExportSettings As IExportSettings
        Get
            Return GetExportSettings()
        End Get
    End Property

    ''' <summary>
    ''' Evaluated again on every read by looking this report's key up in the manager's favourites.
    ''' It needs a Manager, since there is no check for a missing one here.
    ''' </summary>
    Public ReadOnly Property IsFavorite As Boolean Implements IReportTreeNode.IsFavorite
        Get
            Return Manager.Favorites.FindByRptKey(Key) IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' The image of the report in the tree (006 ReportTreesControl), a pack URI into the UI assembly.
    ''' </summary>
    Public ReadOnly Property ImgPath As String
        Get
            Return "pack://application:,,,/Ixtelix.ReportServer.UI;component/Resources/Images/Report.png"
        End Get
    End Property

    ''' <summary>
    ''' True if the report has parameters; the tree shows its definition menu entry only then.
    ''' </summary>
    Public ReadOnly Property HasParameterDefinition As Boolean
        Get
            ' Reading it creates the Parameters collection if it does not exist yet.
            Return Parameters.Count > 0
        End Get
    End Property

    ''' <summary>
    ''' Text and tooltip of the tree's favourite menu entry, which removes a favourite and adds
    ''' any other report.
    ''' </summary>
    Public ReadOnly Property FavoriteText As String
        Get
            ' IsFavorite is evaluated at each read, so the text follows the favourites list. The
            ' favourite methods raise IsFavorite, whose case in OnPropertyChanged re-raises this
            ' property and FavoriteTooltip.
            Return If(IsFavorite, RptSrvApiStrings.FavoriteRemove, RptSrvApiStrings.FavoriteAdd)
        End Get
    End Property

    ''' <summary>
    ''' Follows the same switch as FavoriteText, with the tooltip strings.
    ''' </summary>
    Public ReadOnly Property FavoriteTooltip As String
        Get
            Return If(IsFavorite, RptSrvApiStrings.FavoriteRemoveToolTip, RptSrvApiStrings.FavoriteAddToolTip)
        End Get
    End Property

    ''' <summary>
    ''' Snapshot taken in OnPropertyChanging, so that the BtnNr case can give RefreshBtnNumbers both
    ''' the new and the old button number.
    ''' </summary>
    Private _oldBtnNr As Integer
    ''' <summary>
    ''' Snapshot of the window before a WindowId change. When the window is cleared, its old value
    ''' tells Manager.Reports which window to renumber.
    ''' </summary>
    Private _oldWindowId As String

#End Region

#Region "Methods"

    ''' <summary>
    ''' Lists and combo boxes that fall back to ToString show the localized name.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return DisplayName
    End Function

    ''' <summary>
    ''' Returns a new report with the same column values and its own copies of every parameter,
    ''' sort, table and text variable. Custom settings, favourites and views are not copied.
    ''' RaiseChangeEvents is switched off on both objects while children are added. The source gets
    ''' back its earlier value, while the copy ends with True whatever the source had.
    ''' </summary>
    Public Function DeepCopy() As Report
        Dim oldState As Boolean = RaiseChangeEvents
        RaiseChangeEvents = False
        Dim dst As Report
        ' ShallowCopy copies the row-level state. The loops below then add child copies through
        ' the copy's own relation getters.
        dst = Me.ShallowCopy(Of Report)()
        dst.RaiseChangeEvents = False
        For Each itm In Parameters
            dst.Parameters.Add(itm.DeepCopy)
        Next
        For Each itm In Me.ReportSorts
            dst.ReportSorts.Add(itm.DeepCopy)
        Next
        For Each itm In Tables
            dst.Tables.Add(itm.DeepCopy)
        Next
        For Each txt In TextVars
            dst.TextVars.Add(txt.DeepCopy)
        Next
        dst.RaiseChangeEvents = True
        RaiseChangeEvents = oldState
        Return dst
    End Function

    ''' <summary>
    ''' Does nothing when the report is already a favourite. Otherwise it adds a favourite with this
    ''' key, the current display name and the current user, saves it, and raises IsFavorite so the
    ''' menu texts and the tree node refresh.
    ''' </summary>
    Friend Sub AddToFavorite()
        If IsFavorite = False Then
            Dim newFav As Favorite
            newFav = Manager.Favorites.AddNew
            newFav.ReportKey = Key
            newFav.ReportName = DisplayName
            newFav.UserLogin = Manager.CurrentUser
            newFav.Save(False)
            OnPropertyChanged(NameOf(IsFavorite))
        End If
    End Sub

    ''' <summary>
    ''' Removes the manager's favourite entry for this key, saves the favourites and raises
    ''' IsFavorite. It does nothing when the report is not a favourite.
    ''' </summary>
    Friend Sub RemoveFromFavorite()
        If IsFavorite = True Then
            Manager.Favorites.Remove(Manager.Favorites.FindByRptKey(Key))
            Manager.Favorites.Save(False)
            OnPropertyChanged(NameOf(IsFavorite))
        End If
    End Sub

    ''' <summary>
    ''' Records the values of BtnNr and WindowId before they change, because the matching cases in
    ''' OnPropertyChanged need the old value after the new one is stored. The base notification is
    ''' raised after the snapshot.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanging(propertyName As String)
        Select Case propertyName
            Case NameOf(BtnNr)
                _oldBtnNr = BtnNr
            Case NameOf(WindowId)
                _oldWindowId = WindowId
        End Select
        MyBase.OnPropertyChanging(propertyName)
    End Sub

    ''' <summary>
    ''' Raises the base notification first, then cascades to derived properties and to manager-wide
    ''' button handling. Inner calls to OnPropertyChanged re-enter this method and run their own
    ''' cases, while calls to MyBase.OnPropertyChanged only notify.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(propertyName As String)
        MyBase.OnPropertyChanged(propertyName)
        Select Case propertyName
            ' A changed name invalidates the cached display name. Buttons are rebuilt only when
            ' the report sits on a window and its button text is blank, because CboDisplayMember
            ' then shows DisplayName on the button.
            Case NameOf(ReportNameD), NameOf(ReportNameF), NameOf(ReportNameI), NameOf(ReportNameE)
                _displayName = Nothing
                MyBase.OnPropertyChanged(NameOf(DisplayName))
                If Not String.IsNullOrWhiteSpace(WindowId) Then
                    If Not String.IsNullOrWhiteSpace(BtnText) Then Return 'Only Refresh if Btn Text is used
                    Manager.OnRptButtonsChanged()
                End If
            ' Re-enters this method with BtnText, so the BtnText case below resets the collections
            ' and refreshes the buttons.
            Case NameOf(BtnTextD), NameOf(BtnTextF), NameOf(BtnTextI), NameOf(BtnTextE)
                OnPropertyChanged(NameOf(BtnText))
            ' Button labels and button visibility affect the manager's report lists, so those
            ' lists are reset before the button-changed notice.
            Case NameOf(BtnText), NameOf(DisplayBtn)
                Manager.ResetRptCollections()
                Manager.OnRptButtonsChanged()
            ' Every property derived from the file name is re-raised, and the cached FileInfo is
            ' cleared so that the next read looks at the new path.
            Case NameOf(ReportFileName)
                MyBase.OnPropertyChanged(NameOf(ReportPath))
                _fileInfo = Nothing
                MyBase.OnPropertyChanged(NameOf(FileInfo))
                MyBase.OnPropertyChanged(NameOf(IsReportFile))
                MyBase.OnPropertyChanged(NameOf(ReportFileExtension))
                MyBase.OnPropertyChanged(NameOf(IsRptFileExists))
            ' A node whose security is UserReadOnly makes the report a standard report; any other
            ' node makes it a user report. Without a node, SystemReport keeps its value.
            Case NameOf(ReportTree)
                If ReportTree IsNot Nothing Then
                    If ReportTree.NodeSecurity = ReportTreeNodeSecurity.UserReadOnly Then
                        SystemReport = True
                    Else
                        SystemReport = False
                    End If
                End If
            ' Assigning a non-blank window to a new report saves it and refreshes the report list
            ' first, so the numbering includes this row and all others. The report then gets the
            ' next button number from GetNextBtnNr. Each BtnNr assignment here also goes through
            ' the BtnNr case.
            Case NameOf(WindowId)
                MyBase.OnPropertyChanged(NameOf(HasWindowDefinition))
                If Not String.IsNullOrWhiteSpace(WindowId) Then
                    If IsNew Then
                        Save(False)
                        Manager.Reports.Refresh() 'Load all others
                    End If
                    'New Button Nr
                    BtnNr = Manager.Reports.GetNextBtnNr(Me)
                Else
                    ' Without a window the report has no button: its number becomes 0, and the
                    ' previous window, if any, has its button count redone.
                    BtnNr = 0
                    If Not String.IsNullOrWhiteSpace(_oldWindowId) Then
                        Manager.Reports.NewCountForBtnNr(_oldWindowId)
                    End If
                End If
                Manager.ResetRptCollections()
                Manager.OnRptButtonsChanged()
            ' Only a report that sits on a window makes the manager renumber that window's buttons
            ' from the old number to the new one. The collections are reset and the buttons
            ' refreshed either way.
            Case NameOf(BtnNr)
                If Not String.IsNullOrWhiteSpace(WindowId) Then
                    Manager.Reports.RefreshBtnNumbers(Me, BtnNr, _oldBtnNr)
                End If
                Manager.ResetRptCollections()
                Manager.OnRptButtonsChanged()
            ' TreeType is derived from SystemReport alone, so every change of SystemReport
            ' re-raises it.
            Case NameOf(SystemReport)
                MyBase.OnPropertyChanged(NameOf(TreeType))
            ' Re-enters this method for DisplayDesc, which has no case of its own, so the call
            ' only notifies listeners.
            Case NameOf(InfoDescD), NameOf(InfoDescF), NameOf(InfoDescE), NameOf(InfoDescI)
                OnPropertyChanged(NameOf(DisplayDesc))
            ' Updates the menu texts, then lets the parent node refresh its favourite state. A
            ' report without a node stops after the texts.
            Case NameOf(IsFavorite)
                MyBase.OnPropertyChanged(NameOf(FavoriteText))
                MyBase.OnPropertyChanged(NameOf(FavoriteTooltip))
                Dim n As ReportTree = ReportTree
                If n Is Nothing Then Return
                n.UpdateFavoriteProps()
        End Select
    End Sub

    ''' <summary>
    ''' Checks run in order and stop at the first failure, which marks the offending column through
    ''' SetColumnError. The method needs a Manager when the display name is empty, and always for
    ''' the code check.
    ''' </summary>
    Protected Overrides Function Validating() As Boolean
        ' A report on a window needs button number 1 or higher once it has been saved. A new
        ' report is let through because GetNextBtnNr assigns its number in OnPropertyChanged.
        If BtnNr < 1 AndAlso Not String.IsNullOrWhiteSpace(WindowId) Then
            If Not IsNew Then 'Error not new
                SetColumnError(RptSrvApiStrings.ErrorBtnNrMustBeHigher1, NameOf(BtnNr))
                Return False
            End If
        End If

        ' The error is set on the column for the current language. Outside admin mode DisplayName
        ' falls back to German, so this fails only when both the current-language name and the
        ' German name are blank. In admin mode a blank current-language name is enough.
        If String.IsNullOrEmpty(DisplayName) Then
            Select Case Manager.DisplayLanguage
                Case "E"c
                    SetColumnError(RptSrvApiStrings.ErrorMustEnterReportName, NameOf(ReportNameE))
                Case "F"c
                    SetColumnError(RptSrvApiStrings.ErrorMustEnterReportName, NameOf(ReportNameF))
                Case "I"c
                    SetColumnError(RptSrvApiStrings.ErrorMustEnterReportName, NameOf(ReportNameI))
                Case Else
                    SetColumnError(RptSrvApiStrings.ErrorMustEnterReportName, NameOf(ReportNameD))
            End Select
            Return False
        End If

        ' A report without a file is identified only by its code, so the code is required.
        If NoReport AndAlso String.IsNullOrWhiteSpace(RepCode) Then
            SetColumnError("Report without file must have a code.", NameOf(RepCode))
            Return False
        End If

        ' Whether the code counts as taken is decided entirely by Manager.Reports.RepCodeExists.
        If Manager.Reports.RepCodeExists(RepCode) Then
            SetColumnError("Report with this code already exists.", NameOf(RepCode))
            Return False
        End If

        Return True 'Validation OK
    End Function

    ''' <summary>
    ''' Deletes all parameters, sorts, tables and text variables, returning False at the first
    ''' delete or save that fails. It then deletes this report's favourites from the manager's list.
    ''' The favourite deletes and the favourite save do not affect the result.
    ''' </summary>
    Protected Overrides Function DeleteReferenceData() As Boolean
        Dim ret As Boolean = True 'all chieldren will be deleted, but they will be saved at the end to avoid fk violation

        ' Runs from the last index down, so the indexes still to be visited stay valid if Delete
        ' removes items from the collection.
        For i As Integer = Parameters.Count - 1 To 0 Step -1
            If Not Parameters(i).Delete Then Return False
        Next
        For i As Integer = ReportSorts.Count - 1 To 0 Step -1
            If Not ReportSorts(i).Delete Then Return False
        Next
        For i As Integer = Tables.Count - 1 To 0 Step -1
            If Not Tables(i).Delete Then Return False
        Next
        For i As Integer = TextVars.Count - 1 To 0 Step -1
            If Not TextVars(i).Delete Then Return False
        Next
        ' The saves run only after every delete has succeeded, collection by collection in this
        ' order. The first failing save aborts the rest.
        If Not Parameters.Save(False) Then Return False
        If Not ReportSorts.Save(False) Then Return False
        If Not Tables.Save(False) Then Return False
        If Not TextVars.Save(False) Then Return False

        'Delete Favorites
        For Each favItem In (From fav In Manager.Favorites Where fav.ReportKey = Key).ToArray
            ' The query is turned into an array first, so deleting favourites does not change the
            ' sequence being looped over.
            favItem.Delete()
        Next
        Manager.Favorites.Save(False)
        Return ret 'Return success
    End Function

    ''' <summary>
    ''' All child collections are saved on their own, so the report has nothing extra to save.
    ''' </summary>
    Protected Overrides Function SaveReferenceData() As Boolean
        Return True 'Nothing to do
    End Function

#End Region

#Region "Privates"

    ''' <summary>
    ''' Clears the cache when the manager's language differs from the last one seen, then fills a
    ''' blank cache from the column for that language. It uses German without a Manager or for
    ''' languages other than E, F and I. A blank column leaves the cache blank, so the cache is
    ''' filled again on every read until a name is set.
    ''' </summary>
    Private Sub InitDisplayName()
        If Manager IsNot Nothing Then
            If lastLanguage <> Manager.DisplayLanguage Then
                lastLanguage = Manager.DisplayLanguage
                _displayName = Nothing
            End If
        End If
        If String.IsNullOrWhiteSpace(_displayName) Then
            If Manager Is Nothing Then
                _displayName = ReportNameD
            Else
                Select Case Manager.DisplayLanguage
                    Case "E"c
                        _displayName = ReportNameE
                    Case "F"c
                        _displayName = ReportNameF
                    Case "I"c
                        _displayName = ReportNameI
                    Case Else
                        _displayName = ReportNameD
                End Select
            End If
        End If
    End Sub

    ''' <summary>
    ''' The report itself serves as the settings when there is no Manager, when the manager runs
    ''' stand-alone, or in admin mode. Other users get their own CustReportSetting.
    ''' </summary>
    Private Function GetExportSettings() As IExportSettings
        If Manager Is Nothing Then Return Me
        If Manager.IsStandAlone Then Return Me
        If Manager.IsAdminMode Then
            Return Me
        End If
        'User
        If _UserCustRptSetting Is Nothing Then 'see if setting exist for current user
            ' Looks the user up by the UserIs column. When no setting exists, a new one is created
            ' that starts with the report's six export values and the current user.
            _UserCustRptSetting = CustReportSettings.FindItem("UserIs", Manager.CurrentUser)
            If _UserCustRptSetting Is Nothing Then 'Create a new one
                ' The report's pending-change state is taken before the new setting is added. If
                ' the report already had unsaved edits, it is not saved here, so those edits are
                ' not committed as a side effect. The new setting then waits for the next save.
                Dim hadChanges As Boolean = HasChanges
                _UserCustRptSetting = CustReportSettings.AddNew
                _UserCustRptSetting.ExportPath = ExportPath
                _UserCustRptSetting.ExportFileName = ExportFileName
                _UserCustRptSetting.ExportAddDatePrefix = ExportAddDatePrefix
                _UserCustRptSetting.ExportPrefixDateFormat = ExportPrefixDateFormat
                _UserCustRptSetting.ExportAutoOpen = ExportAutoOpen
                _UserCustRptSetting.ExportOpenWith = ExportOpenWith
                _UserCustRptSetting.UserIs = Manager.CurrentUser
                If hadChanges = False Then Save(False)
            End If
        End If
        Return _UserCustRptSetting
    End Function

#End Region 'Privates

#Region "IsExportReportSetting"

    ''' <summary>
    ''' Rebuilds the report's SQL views after the base save handling, on every save, whether or not
    ''' items were added or removed.
    ''' </summary>
    Protected Overrides Sub OnAfterSaving(hasItemAddedOrRemoved As Boolean)
        MyBase.OnAfterSaving(hasItemAddedOrRemoved)
        Views.CreateSqlViews()
    End Sub

    ''' <summary>
    ''' Each IExportSettings member below maps straight to the report's own column of the same name.
    ''' This lets GetExportSettings return the report itself when no per-user setting applies.
    ''' </summary>
    Private Property IExportSettings_ExportPath As String Implements IExportSettings.ExportPath
        Get
            Return ExportPath
        End Get
        Set(value As String)
            ExportPath = value
        End Set
    End Property

    Private Property IExportSettings_ExportFileName As String Implements IExportSettings.ExportFileName
        Get
            Return ExportFileName
        End Get
        Set(value As String)
            ExportFileName = value
        End Set
    End Property

    ''' <summary>
    ''' Passes through the column's default of True when the row holds no value.
    ''' </summary>
    Private Property IExportSettings_ExportAddDatePrefix As Boolean Implements IExportSettings.ExportAddDatePrefix
        Get
            Return ExportAddDatePrefix
        End Get
        Set(value As Boolean)
            ExportAddDatePrefix = value
        End Set
    End Property

    ''' <summary>
    ''' Passes through the default date pattern when the row holds no value.
    ''' </summary>
    Private Property IExportSettings_ExportPrefixDateFormat As String Implements IExportSettings.ExportPrefixDateFormat
        Get
            Return ExportPrefixDateFormat
        End Get
        Set(value As String)
            ExportPrefixDateFormat = value
        End Set
    End Property

    ''' <summary>
    ''' Passes through the column's default of True.
    ''' </summary>
    Private Property IExportSettings_ExportAutoOpen As Boolean Implements IExportSettings.ExportAutoOpen
        Get
            Return ExportAutoOpen
        End Get
        Set(value As Boolean)
            ExportAutoOpen = value
        End Set
    End Property

    Private Property IExportSettings_ExportOpenWith As String Implements IExportSettings.ExportOpenWith
        Get
            Return ExportOpenWith
        End Get
        Set(value As String)
            ExportOpenWith = value
        End Set
    End Property

#End Region

End Class
