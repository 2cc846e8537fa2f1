' Maps one row of the tblASReportSorts table to a typed object whose properties read and write row
' fields through the inherited GetRowValue and SetRowValue helpers. A row carries a parent report
' key, four per-language sort captions, a field name and two flags, plus read-only audit fields.
' The parent Report object is looked up lazily through the manager's Reports list and cached as a
' related object. DisplayName picks the caption that matches the manager's DisplayLanguage and
' caches it in _displayName. That cache is dropped when the language changes or when any of the
' four captions is reported changed through OnPropertyChanged.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations

Imports Ixtelix.Data

''' <summary>
''' The class-level metadata binds the type to table tblASReportSorts and data table ReportSorts,
''' with the OverwriteChanges conflict option and filtering not done on the server; ReportSorts
''' carries the same metadata.
''' </summary>
<DisplayName("Sortierungen")>
<System.ComponentModel.Description("Tabelle: tblASReportSorts. Table keeping sorting information to a areport")>
<GridEditable(False)>
<EntityClassMetadata(TableName:="tblASReportSorts", DataTableName:="ReportSorts", ConflictOption:=ConflictOption.OverwriteChanges, FilteringOnServer:=False)>
Public Class ReportSort
    Inherits DataRowObject(Of ReportServerManager)

#Region " Properties "

    <DisplayName("Key"), System.ComponentModel.Description("Feld: Key. <caption=Key> <fielduse=hidden> <prompt=> <sort=1>")>
    <Display(Name:="Key", ShortName:="Key", AutoGenerateField:=False, AutoGenerateFilter:=False, Order:=1)>
    <EntityMemberMetadata(FieldName:="Key", Usage:=Usage.ViewOnly Or Usage.Hidden, NoFilter:=True, NoSearch:=True, IsPrimaryKey:=True)>
    <Browsable(False), Editable(True)>
    Public ReadOnly Property Key As Guid
        Get
            ' Primary key read from the row as a Guid; with no setter, the key can only come from
            ' the row data itself.
            Return GetRowValue(Of Guid)("Key")
        End Get
    End Property

    <DisplayName("Report"), System.ComponentModel.Description("Feld: ReportKey. <caption=Report> <fielduse=hidden> <prompt=Report> <sort=2>")>
    <Display(Name:="Report", ShortName:="Report", Prompt:="Report", AutoGenerateField:=False, AutoGenerateFilter:=False)>
    <EntityMemberMetadata(FieldName:="ReportKey", Usage:=Usage.ViewOnly Or Usage.Hidden, NoFilter:=True, NoSearch:=True, IsForeignKey:=True, PkTableName:="tblASReports", PkFieldName:="Key")>
    <Browsable(False), Editable(False)>
    Public Property ReportKey As Guid
        Get
            Return GetRowValue(Of Guid)("ReportKey")
        End Get
        Set(value As Guid)
            ' Besides the column name and value, the relation name "Report" is passed to the base
            ' setter, the same name the Report property uses for its cached related object.
            SetRowValue(Of Guid)("ReportKey", value, "Report")
        End Set
    End Property

    <DisplayName("Report"), System.ComponentModel.Description("Feld: ReportKey. <caption=Report> <fielduse=hidden> <prompt=Report> <sort=2>")>
    <Display(Name:="Report", ShortName:="Report", Prompt:="Report", Order:=2, AutoGenerateField:=False, AutoGenerateFilter:=False)>
    <EntityMemberMetadata(FieldName:="ReportKey", Usage:=Usage.ViewOnly Or Usage.Hidden, NoFilter:=True, NoSearch:=True, IsForeignKey:=True, PkTableName:="tblASReports", PkFieldName:="Key")>
    <Browsable(True), Editable(True)>
    Public ReadOnly Property Report As Report
        Get
            ' The related Report is fetched only when nothing is cached yet. Without a manager
            ' there is no list to search, so Nothing is returned. When FindItem finds no report
            ' with this key, the slot stays empty and the lookup runs again on the next read.
            If GetRelObject(Of Report)("Report") Is Nothing Then
                If Manager Is Nothing Then Return Nothing
                SetRelObject("Report", Manager.Reports.FindItem("Key", ReportKey))
            End If
            Return GetRelObject(Of Report)("Report")
        End Get
    End Property

    <DisplayName("Sortierungsname Deutsch"), System.ComponentModel.Description("Feld: SortDescD. <caption=Sortierungsname Deutsch> <fielduse=edit> <prompt=Angezeigter Sortierungsname> <sort=3>")>
    <Display(Name:="Sortierungsname Deutsch", ShortName:="Sortierungsname Deutsch", Prompt:="Angezeigter Sortierungsname", AutoGenerateField:=True, AutoGenerateFilter:=True, Order:=3)>
    <EntityMemberMetadata(FieldName:="SortDescD", Usage:=Usage.Editable, MaxLength:=100)>
    <Browsable(True), Editable(True)>
    Public Property SortDescD As String
        Get
            ' A missing caption reads as the empty string passed as default, which lets
            ' DisplayName fall back to SortDescD for a blank translation.
            Return GetRowValue(Of String)("SortDescD", "")
        End Get
        Set(value As String)
            SetRowValue(Of String)("SortDescD", value)
        End Set
    End Property

    <DisplayName("Sortierungsname Franz."), System.ComponentModel.Description("Feld: SortDescF. <caption=Sortierungsname Franz.> <fielduse=edit> <prompt=Angezeigter Sortierungsname> <sort=4>")>
    <Display(Name:="Sortierungsname Franz.", ShortName:="Sortierungsname Franz.", Prompt:="Angezeigter Sortierungsname", AutoGenerateField:=True, AutoGenerateFilter:=True, Order:=4)>
    <EntityMemberMetadata(FieldName:="SortDescF", Usage:=Usage.Editable, MaxLength:=100)>
    <Browsable(True), Editable(True)>
    Public Property SortDescF As String
        Get
            Return GetRowValue(Of String)("SortDescF", "")
        End Get
        Set(value As String)
            SetRowValue(Of String)("SortDescF", value)
        End Set
    End Property

    <DisplayName("Sortierungsname Ital."), System.ComponentModel.Description("Feld: SortDescI. <caption=Sortierungsname Ital.> <fielduse=edit> <prompt=Angezeigter Sortierungsname> <sort=5>")>
    <Display(Name:="Sortierungsname Ital.", ShortName:="Sortierungsname Ital.", Prompt:="Angezeigter Sortierungsname", AutoGenerateField:=True, AutoGenerateFilter:=True, Order:=5)>
    <EntityMemberMetadata(FieldName:="SortDescI", Usage:=Usage.Editable, MaxLength:=100)>
    <Browsable(True), Editable(True)>
    Public Property SortDescI As String
        Get
            Return GetRowValue(Of String)("SortDescI", "")
        End Get
        Set(value As String)
            SetRowValue(Of String)("SortDescI", value)
        End Set
    End Property

    <DisplayName("Sortierungsname Englisch"), System.ComponentModel.Description("Feld: SortDescE. <caption=Sortierungsname Englisch> <fielduse=edit> <prompt=Angezeigter Sortierungsname> <sort=6>")>
    <Display(Name:="Sortierungsname Englisch", ShortName:="Sortierungsname Englisch", Prompt:="Angezeigter Sortierungsname", AutoGenerateField:=True, AutoGenerateFilter:=True, Order:=6)>
    <EntityMemberMetadata(FieldName:="SortDescE", Usage:=Usage.Editable, MaxLength:=100)>
    <Browsable(True), Editable(True)>
    Public Property SortDescE As String
        Get
            Return GetRowValue(Of String)("SortDescE", "")
        End Get
        Set(value As String)
            SetRowValue(Of String)("SortDescE", value)
        End Set
    End Property

    <DisplayName("Feldname"), System.ComponentModel.Description("Feld: FieldName. <caption=Feldname> <fielduse=edit> <prompt=Name des Sortierfeldes> <sort=7>")>
    <Display(Name:="Feldname", ShortName:="Feldname", Prompt:="Name des Sortierfeldes", AutoGenerateField:=True, AutoGenerateFilter:=True, Order:=7)>
    <EntityMemberMetadata(FieldName:="FieldName", Usage:=Usage.Editable, MaxLength:=100)>
    <Browsable(True), Editable(True)>
    Public Property FieldName As String
        Get
            ' Name of the column to sort by, kept as free text up to the MaxLength of 100 declared
            ' in the metadata; nothing here checks it against real columns.
            Return GetRowValue(Of String)("FieldName", "")
        End Get
        Set(value As String)
            SetRowValue(Of String)("FieldName", value)
        End Set
    End Property

    <DisplayName("Sortierreihenfolge"), System.ComponentModel.Description("Feld: SortType. true=ascending;false=descending <caption=Sortierreihenfolge> <fielduse=edit> <prompt=Sortierungstype Aufsteigen/Absteigend> <sort=8>")>
    <Display(Name:="Sortierreihenfolge", ShortName:="Sortierreihenfolge", Prompt:="Sortierungstype Aufsteigen/Absteigend", Description:="true=ascending;false=descending", AutoGenerateField:=True, AutoGenerateFilter:=True, Order:=8)>
    <EntityMemberMetadata(FieldName:="SortType", Usage:=Usage.Editable)>
    <Browsable(True), Editable(True)>
    Public Property SortType As Boolean
        Get
            ' True is passed as the default, so a row without a stored value reads as True.
            Return GetRowValue("SortType", True)
        End Get
        Set(value As Boolean)
            SetRowValue("SortType", value)
        End Set
    End Property

    <DisplayName("Unterdrückt J/N"), System.ComponentModel.Description("Feld: ShowSupress. 1=supress; false=display <caption=Unterdrückt J/N> <fielduse=edit> <prompt=Sortierung Unterdrückt> <sort=9>")>
    <Display(Name:="Unterdrückt J/N", ShortName:="Unterdrückt J/N", Prompt:="Sortierung Unterdrückt", Description:="1=supress; false=display", AutoGenerateField:=True, AutoGenerateFilter:=True, Order:=9)>
    <EntityMemberMetadata(FieldName:="ShowSupress", Usage:=Usage.Editable)>
    <Browsable(True), Editable(True)>
    Public Property ShowSupress As Boolean
        Get
            ' Same pattern as SortType: True is passed as the default.
            Return GetRowValue("ShowSupress", True)
        End Get
        Set(value As Boolean)
            SetRowValue("ShowSupress", value)
        End Set
    End Property

    <DisplayName("Aenderungsdatum"), System.ComponentModel.Description("Feld: DateEdited. <caption=Aenderungsdatum> <fielduse=view> <prompt=Aenderungsdatum> <sort=11>")>
    <Display(Name:="Aenderungsdatum", ShortName:="Aenderungsdatum", Prompt:="Aenderungsdatum", AutoGenerateField:=True, AutoGenerateFilter:=True, Order:=11)>
    <EntityMemberMetadata(FieldName:="DateEdited", Usage:=Usage.ViewOnly)>
    <Browsable(True), Editable(False)>
    Public ReadOnly Property DateEdited As Date
        Get
            ' Both audit fields are view-only with no setter; a row without a value reads as the
            ' fixed default passed here.
            Return GetRowValue("DateEdited", New Date(1900, 1, 1))
        End Get
    End Property

    <DisplayName("Erfasser"), System.ComponentModel.Description("Feld: UserEdited. <caption=Erfasser> <fielduse=view> <prompt=Erfasser> <sort=12>")>
    <Display(Name:="Erfasser", ShortName:="Erfasser", Prompt:="Erfasser", AutoGenerateField:=True, AutoGenerateFilter:=True, Order:=12)>
    <EntityMemberMetadata(FieldName:="UserEdited", Usage:=Usage.ViewOnly, MaxLength:=25)>
    <Browsable(True), Editable(False)>
    Public ReadOnly Property UserEdited As String
        Get
            ' Reads as "sys" when the row holds no user.
            Return GetRowValue("UserEdited", "sys")
        End Get
    End Property

    <Obsolete("Bitte verwenden Sie ab sofort das Property ""Manager""!" + vbCrLf + "Please use the ""Manager"" property from now on!")>
    <Browsable(False), [ReadOnly](True)>
    Public ReadOnly Property ReportServerManager As Api.ReportServerManager
        Get
            ' Obsolete alias that returns Manager unchanged.
            Return Manager
        End Get
    End Property

    <Browsable(True), [ReadOnly](True)>
    Public ReadOnly Property Myself As ReportSort
        Get
            ' Returns the instance itself, so a binding can reach the whole row object through one
            ' property.
            Return Me
        End Get
    End Property

    ''' <summary>
    ''' Der angezeigter Text dieser Zeile, welcher sich je nach der eingestellten Anzeigesprache ändert.
    ''' Um die Anzeigesprache einzustellen, verwenden Sie die Porperty "DisplayLanguage".
    ''' </summary>
    Private _displayName As String
    ''' <summary>
    ''' Language seen on the last InitDisplayName call; as a Char it starts as ChrW(0), so the first
    ''' read with a manager counts as a language change and clears the cache.
    ''' </summary>
    Private lastLanguage As Char
    Public Property DisplayName As String
        Get
            ' InitDisplayName refreshes the cache first. Example: with DisplayLanguage "F" and an
            ' empty SortDescF the cache stays blank, so outside admin mode the German SortDescD is
            ' shown, while in admin mode the blank value is returned as is.
            InitDisplayName()
            If String.IsNullOrWhiteSpace(_displayName) AndAlso Not Me.IsAdminMode Then Return SortDescD
            Return _displayName
        End Get
        Set(value As String)
            ' The value goes into the caption column for the current language, or into SortDescD
            ' when there is no manager or the language is not E, F or I, and is then stored as the
            ' cached display text. An equal value does nothing and raises no events.
            If Not Equals(_displayName, value) Then
                OnPropertyChanging(NameOf(DisplayName))
                If Manager Is Nothing Then
                    SortDescD = value
                Else
                    Select Case Manager.DisplayLanguage
                        Case "E"c : SortDescE = value
                        Case "F"c : SortDescF = value
                        Case "I"c : SortDescI = value
                        Case Else : SortDescD = value
                    End Select
                End If
                ' Cached after the column write; if that write is reported through
                ' OnPropertyChanged under the caption's name, the override clears the cache first,
                ' and this assignment puts the new text back.
                _displayName = value
                OnPropertyChanged(NameOf(DisplayName))
            End If
        End Set
    End Property

#End Region

#Region " Overrides "

    Public Overrides Function ToString() As String
        ' Returns the German caption whatever DisplayLanguage is set.
        Return SortDescD
    End Function

    Public Function DeepCopy() As ReportSort
        ' Change events are switched off while ShallowCopy builds the copy, then the previous
        ' setting is restored.
        Dim saveValue As Boolean = Me.RaiseChangeEvents
        Me.RaiseChangeEvents = False
        DeepCopy = ShallowCopy(Of ReportSort)()
        Me.RaiseChangeEvents = saveValue
    End Function

    Protected Overrides Sub OnPropertyChanged(propertyName As String)
        Select Case propertyName
            ' A change to any of the four captions drops the cached display text and also reports
            ' DisplayName as changed, so bound views reread it; every other property is only
            ' passed on to the base.
            Case NameOf(SortDescD), NameOf(SortDescF), NameOf(SortDescI), NameOf(SortDescE)
                _displayName = Nothing
                MyBase.OnPropertyChanged(NameOf(DisplayName))
        End Select
        MyBase.OnPropertyChanged(propertyName)
    End Sub

    Protected Overrides Function Validating() As Boolean
        ' No field checks are made; every save passes validation here.
        Return True
    End Function

    Protected Overrides Function DeleteReferenceData() As Boolean
        ' Nothing extra is deleted or saved along with a sort row; both reference-data hooks just
        ' return True.
        Return True
    End Function

    Protected Overrides Function SaveReferenceData() As Boolean
        Return True
    End Function

#End Region

#Region " Methods "

    Private Sub InitDisplayName()
        ' The cache is reset only when a manager exists and its language differs from the one seen
        ' last; without a manager lastLanguage stays as it is.
        If Manager IsNot Nothing AndAlso lastLanguage <> Manager.DisplayLanguage Then
            lastLanguage = Manager.DisplayLanguage
            _displayName = Nothing
        End If

        ' A blank cache is rebuilt on each call, so a missing translation is looked up again on
        ' every read. Example: language "I" picks SortDescI, while any letter other than E, F or
        ' I, or no manager at all, picks SortDescD.
        If String.IsNullOrWhiteSpace(_displayName) Then
            If Manager Is Nothing Then
                _displayName = SortDescD ' Default
            Else
                Select Case Manager.DisplayLanguage
                    Case "E"c : _displayName = SortDescE
                    Case "F"c : _displayName = SortDescF
                    Case "I"c : _displayName = SortDescI
                    Case Else : _displayName = SortDescD ' Default
                End Select
            End If
        End If
    End Sub

#End Region

End Class
