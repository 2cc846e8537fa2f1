' Represents one row of the parameter table as a bindable entity object whose column values are
' read and written through the base row accessors. The parameter's type decides which detail rows
' it may own. Table-combo types keep a single detail, exposed as ParameterDetail. Manual-combo
' types keep a list that must not be empty, and every other type keeps none. A type change is
' handled in two steps: OnPropertyChanging records the old type, then OnPropertyChanged reshapes
' the details, and SaveReferenceData trims them again before saving. DisplayName picks and caches
' the description column that matches the manager's display language letter.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports Ixtelix.Data
Imports Ixtelix.Core
Imports Ixtelix.ReportServer

''' <summary>
''' Parameterdefinitionen
''' </summary>
<DisplayName("Parameterdefinitionen")>
<Description("Tabelle: tblASParameters. Table keeping main data of parameter fields")>
<GridEditable(False)>
<EntityClassMetadata(TableName:="tblASParameters", DataTableName:="Parameters", ConflictOption:=ConflictOption.OverwriteChanges, FilteringOnServer:=False, DefaultSort:="ParSort")>
Public Class Parameter
    Inherits DataRowObject(Of ReportServerManager)

    ''' <summary>
    ''' Cached display text, filled by InitDisplayName and cleared whenever one of the four
    ''' description columns changes or the display language differs from lastLanguage.
    ''' </summary>
    Private _displayName As String
    ''' <summary>
    ''' Display language letter the cache was built for; it starts as the null character, so the
    ''' first read with a manager always rebuilds the cache.
    ''' </summary>
    Private lastLanguage As Char
    ''' <summary>
    ''' ParType value captured in OnPropertyChanging just before ParameterType changes, so
    ''' CheckAndUpdateParameterDetail can compare old and new types; if no type was set, it keeps
    ''' its prior value, initially 0.
    ''' </summary>
    Private oldParType As Integer

    ''' <summary>
    ''' Standard Konstruktor
    ''' </summary>
    Public Sub New()
        ' öffentlicher Konstruktur muss vorhanden sein!
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Only table-combo types expose a single detail; for any other type, or with no type at all,
    ''' this returns Nothing even if detail rows exist.
    ''' </summary>
    Public ReadOnly Property ParameterDetail As ParameterDetail
        Get
            If ParameterType Is Nothing Then
                Return Nothing
            Else
                If ParameterType.ParType = ParType.TableComboBox OrElse ParameterType.ParType = ParType.ChkTableComboBox Then
                    ' Lazily binds the first detail row as the cached relation on first access, so
                    ' later reads return the same object until it is removed or replaced.
                    If GetRelObject(Of ParameterDetail)("ParameterDetail") Is Nothing AndAlso ParameterDetails IsNot Nothing AndAlso
                        ParameterDetails.Count > 0 Then
                        SetRelObject("ParameterDetail", ParameterDetails(0))
                    End If
                    Return GetRelObject(Of ParameterDetail)("ParameterDetail")
                Else
                    Return Nothing
                End If
            End If
        End Get
    End Property

    ''' <summary>
    ''' The getter first lets InitDisplayName refresh the cache for the current language. When that
    ''' text is blank and the object is not in admin mode, it falls back to ParDescD. Example:
    ''' language 'F' with an empty ParDescF returns ParDescD normally, but returns the blank text in
    ''' admin mode, so the empty column stays visible for editing.
    ''' </summary>
    Public Property DisplayName As String
        Get
            InitDisplayName()
            If String.IsNullOrWhiteSpace(_displayName) AndAlso Not Me.IsAdminMode Then
                Return ParDescD
            Else
                Return _displayName
            End If
        End Get
        Set(value As String)
            If Not Equals(_displayName, value) Then
                MyBase.OnPropertyChanging("DisplayName")
                ' Without a manager there is no language, so the value goes to ParDescD, matching
                ' the fallback InitDisplayName uses in the same case.
                If Manager Is Nothing Then
                    ParDescD = value
                Else
                    Select Case Manager.DisplayLanguage
                        Case "E"c
                            ParDescE = value
                        Case "F"c
                            ParDescF = value
                        Case "I"c
                            ParDescI = value
                        Case Else
                            ParDescD = value
                    End Select
                End If
                ' Assigned after the column write, so the cache holds the new text even if the
                ' column's change notification cleared it through OnPropertyChanged.
                _displayName = value
                MyBase.OnPropertyChanged("DisplayName")
            End If
        End Set
    End Property

    Public Overrides Function ToString() As String
        ' Example: ParName "StartDate" with display text "Start" yields "StartDate - Start".
        Return ParName & " - " & DisplayName
    End Function

    ''' <summary>
    ''' Builds a shallow copy of the row and then adds a deep copy of each detail to the copy's own
    ''' detail collection. Change events are suppressed on both objects during the copy. The source
    ''' gets its earlier setting back, while the copy always ends with events switched on.
    ''' </summary>
    Public Function DeepCopy() As Parameter
        Dim tempRaisechangeEvents As Boolean = RaiseChangeEvents
        RaiseChangeEvents = False
        Dim retVal As Parameter = ShallowCopy(Of Parameter)()
        retVal.RaiseChangeEvents = False
        For Each cd As ParameterDetail In ParameterDetails
            retVal.ParameterDetails.Add(cd.DeepCopy)
        Next
        retVal.RaiseChangeEvents = True
        RaiseChangeEvents = tempRaisechangeEvents
        Return retVal
    End Function

    ''' <summary>
    ''' Clearing the cache before raising DisplayName makes the next read rebuild it from the
    ''' changed column. The ParameterType handling runs after the base notification, so listeners
    ''' see the type change before details are reshaped.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(propertyName As String)
        Select Case propertyName
            Case "ParDescD", "ParDescF", "ParDescI", "ParDescE"
                _displayName = Nothing
                MyBase.OnPropertyChanged("DisplayName")
        End Select
        MyBase.OnPropertyChanged(propertyName)
        Select Case propertyName
            Case "ParameterType"
                CheckAndUpdateParameterDetail()
        End Select
    End Sub

    ''' <summary>
    ''' Captures the current type before the base class applies the new key;
    ''' CheckAndUpdateParameterDetail depends on this value being set first.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanging(propertyName As String)
        MyBase.OnPropertyChanging(propertyName)
        Select Case propertyName
            Case "ParameterType"
                If ParameterType IsNot Nothing Then
                    oldParType = ParameterType.ParType
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Reshapes detail rows after a type change, using oldParType for the previous type. Moving
    ''' from a manual list to a table type deletes the list and then adds one default detail keyed
    ''' to this parameter if none remain. Moving from a table type to a non-table type deletes its
    ''' details and drops the cached ParameterDetail. Any other move, for example manual list to
    ''' plain value, leaves details for SaveReferenceData to trim.
    ''' </summary>
    Private Sub CheckAndUpdateParameterDetail()
        If ParameterType IsNot Nothing Then
            If ParameterType.ParType = ParType.TableComboBox OrElse ParameterType.ParType = ParType.ChkTableComboBox Then
                ' neu auswählbarer Parameter
                If oldParType = ParType.ManualComboBox OrElse oldParType = ParType.ChkManualComboBox Then
                    ' vorher Liste
                    ' Liste löschen
                    For i As Integer = ParameterDetails.Count - 1 To 0 Step -1
                        ' Runs from the last index down, so entries that Delete may remove from
                        ' the list do not shift indexes still to be visited.
                        ParameterDetails(i).Delete()
                    Next
                End If
                ' Count taken before the new detail is added, for comparison after the manager's
                ' collection is refreshed.
                Dim countOrg As Integer = Manager.ParameterDetails.Count
                If ParameterDetails.Count = 0 Then
                    ' keine Listeneinträge ==> default Eintrag hinzufügen
                    Dim cd As ParameterDetail = ParameterDetails.AddNew
                    ' Links the new default detail to this parameter's primary key before
                    ' committing the edit, then caches it as the single table-combo detail.
                    cd.ParamKey = Key
                    cd.EndEdit()
                    SetRelObject("ParameterDetail", ParameterDetails(0))
                    If Manager IsNot Nothing Then
                        ' Refreshes the manager-wide detail collection so it reflects the detail
                        ' just added here.
                        Manager.ParameterDetails.Refresh()
                        If countOrg + 1 <> Manager.ParameterDetails.Count Then
                        End If
                    End If
                End If
            Else
                ' nicht auswählbarer Parameter
                If oldParType = ParType.TableComboBox OrElse oldParType = ParType.ChkTableComboBox Then
                    ' vorher festgehalten
                    ' festgehaltenen Eintrag löschen
                    For i As Integer = ParameterDetails.Count - 1 To 0 Step -1
                        ' Same reverse-order deletion as above, here discarding the single detail
                        ' a table type kept.
                        ParameterDetails(i).Delete()
                    Next
                End If
                ' Drops the cached single-detail relation so ParameterDetail no longer returns a
                ' stale object for the non-table type.
                RemoveRelObject("ParameterDetail", False)
            End If
            ' Raised whenever a type is present, so bound views re-read ParameterDetail after any
            ' type change, even when no details were touched.
            MyBase.OnPropertyChanged("ParameterDetail")
        End If
    End Sub

    ''' <summary>
    ''' Returns False when any check fails, attaching a column error to ParDefVal or a row error,
    ''' and keeps checking so all errors are reported together. A blank default value is never
    ''' checked.
    ''' </summary>
    Protected Overrides Function Validating() As Boolean
        Dim retVal As Boolean = True ' Validierung der abgeleiteten Klasse
        If Not String.IsNullOrWhiteSpace(ParDefVal) Then
            ' Defaults marked as variables are checked against the manager's variable list instead
            ' of being parsed as a value.
            If ParDefVal.IsVariable Then
                If Not ParameterExtensions.IsValidVariable(Manager.Variables, ParDefVal) Then
                    SetColumnError(RptSrvApiStrings.ErrorInvalidValue, "ParDefVal")
                    retVal = False
                End If
            Else
                Dim doParse As Boolean = True
                ' For a type whose ParType is 7 or higher, the literal "true" in any letter case
                ' is accepted without parsing; every other default must convert to the type held
                ' in ParCrType.
                If ParameterType IsNot Nothing AndAlso ParameterType.ParType >= 7 Then
                    If String.Equals(ParDefVal, "true", StringComparison.InvariantCultureIgnoreCase) Then
                        doParse = False
                    End If
                End If
                If doParse Then
                    Dim par As Object = Nothing
                    If Not ParameterExtensions.TryParseToParamType(Of Object)(ParCrType, ParDefVal, par) Then
                        SetColumnError(RptSrvApiStrings.ErrorCannotConvertDefaultValue, "ParDefVal")
                        retVal = False
                    End If
                End If
            End If
        End If
        If ParameterType IsNot Nothing Then
            If ParameterType.ParType = ParType.ManualComboBox OrElse ParameterType.ParType = ParType.ChkManualComboBox Then
                ' Manual list types need at least one entry; an empty list fails validation with a
                ' row-level error rather than a column error.
                If ParameterDetails.Count = 0 Then
                    SetError(RptSrvApiStrings.ErrorNoEntriesFotCbo)
                    retVal = False
                End If
            End If
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Deletes every detail, stopping at the first delete that fails, and then saves the detail
    ''' collection so those deletions are persisted. Returns False on either failure, so the
    ''' parameter is not treated as cleanly removed.
    ''' </summary>
    Protected Overrides Function DeleteReferenceData() As Boolean
        ' Parameterdetails
        Dim retVal As Boolean = True
        For i As Integer = ParameterDetails.Count - 1 To 0 Step -1
            If Not ParameterDetails(i).Delete Then Return False
        Next
        If Not ParameterDetails.Save(False) Then Return False
        Return retVal
    End Function

    ''' <summary>
    ''' Enforces the detail count per type just before saving. Table types keep only index 0, manual
    ''' list types keep everything, and all other types keep none. Example: a table type with three
    ''' details deletes indexes 2 and 1, then saves. The detail collection is saved only when
    ''' something was deleted, and nothing happens when no type is set.
    ''' </summary>
    Protected Overrides Function SaveReferenceData() As Boolean
        Dim retVal As Boolean = True
        If ParameterType IsNot Nothing Then
            Dim saveDetailsRequired As Boolean = False
            Select Case ParameterType.ParType
                Case ParType.TableComboBox, ParType.ChkTableComboBox
                    ' festgehalten, nur ein Detaileintrag
                    If ParameterDetails.Count > 1 Then
                        ' Stops at index 1 so the first detail, the one ParameterDetail exposes,
                        ' survives.
                        For i As Integer = ParameterDetails.Count - 1 To 1 Step -1
                            ParameterDetails(i).Delete()
                            If saveDetailsRequired = False Then saveDetailsRequired = True
                        Next
                    End If
                Case ParType.ManualComboBox, ParType.ChkManualComboBox
                    ' Listentypen: nichts zu tun
                Case Else
                    ' alles andere: keine Details zulässig
                    For i As Integer = ParameterDetails.Count - 1 To 0 Step -1
                        ParameterDetails(i).Delete()
                        If saveDetailsRequired = False Then saveDetailsRequired = True
                    Next
            End Select
            If saveDetailsRequired Then
                ' A failed save is reported through the return value but does not stop the method.
                If Not ParameterDetails.Save(False) Then retVal = False
            End If
        End If
        Return retVal
    End Function

    Private Sub InitDisplayName()
        If Manager IsNot Nothing AndAlso lastLanguage <> Manager.DisplayLanguage Then
            lastLanguage = Manager.DisplayLanguage
            _displayName = Nothing
        End If
        If String.IsNullOrWhiteSpace(_displayName) Then
            If Manager Is Nothing Then
                _displayName = ParDescD
            Else
                Select Case Manager.DisplayLanguage
                    Case "E"c
                        _displayName = ParDescE
                    Case "F"c
                        _displayName = ParDescF
                    Case "I"c
                        _displayName = ParDescI
                    Case Else
                        _displayName = ParDescD
                End Select
            End If
        End If
    End Sub

    ''' <summary>
    ''' Parameterdetails
    ''' </summary>
    <DisplayName("Parameterdetails")>
    <Browsable(False)>
    Public ReadOnly Property ParameterDetails As ParameterDetails
        Get
            ' Creates the detail collection lazily, bound to the manager and this parameter, and
            ' caches it as a relation so every later access uses the same collection.
            If GetRelObject(Of ParameterDetails)("ParameterDetails") Is Nothing Then
                SetRelObject("ParameterDetails", New ParameterDetails(Manager, Me))
            End If
            Return GetRelObject(Of ParameterDetails)("ParameterDetails")
        End Get
    End Property

#Region "Fields"

    ''' <summary>
    ''' Feld: Key. <caption=Key> <fielduse=hidden> <prompt=> <sort=1>
    ''' </summary>
    <DisplayName("Key")>
    <Description("Feld: Key. <caption=Key> <fielduse=hidden> <prompt=> <sort=1>")>
    <Display(Name:="Key", ShortName:="Key", AutoGenerateField:=False, AutoGenerateFilter:=False, Order:=1)>
    <EntityMemberMetadata(FieldName:="Key", Usage:=Usage.Key, NoFilter:=True, NoSearch:=True, IsPrimaryKey:=True)>
    <Editable(True)>
    <Browsable(False)>
    Public ReadOnly Property Key As Guid
        Get
            ' Primary key; read-only here, so it is set only through the row itself.
            Return GetRowValue(Of Guid)("Key")
        End Get
    End Property

    ''' <summary>
    ''' Feld: ReportKey. Key to tblReports <caption=Realtion> <fielduse=hidden> <prompt=Relation to Reporttabelle> <sort=2>
    ''' </summary>
    <DisplayName("Realtion")>
    <Description("Feld: ReportKey. Key to tblReports <caption=Realtion> <fielduse=hidden> <prompt=Relation to Reporttabelle> <sort=2>")>
    <Display(Name:="Realtion", Description:="Key to tblReports", ShortName:="Realtion", AutoGenerateField:=False, AutoGenerateFilter:=False, Prompt:="Relation to Reporttabelle")>
    <EntityMemberMetadata(FieldName:="ReportKey", Usage:=Usage.Key, NoFilter:=True, NoSearch:=True, IsForeignKey:=True, IsUnique:=True, PkFieldName:="Key", PkTableName:="tblASReports")>
    <Editable(False)>
    <Browsable(False)>
    Public Property ReportKey As Guid
        Get
            Return GetRowValue(Of Guid)("ReportKey")
        End Get
        Set(value As Guid)
            ' Besides the key, the setter also passes the name of the related Report object to the
            ' base row setter.
            SetRowValue(Of Guid)("ReportKey", value, "Report")
        End Set
    End Property

    ''' <summary>
    ''' Feld: ReportKey. Key to tblReports <caption=Realtion> <fielduse=hidden> <prompt=Relation to Reporttabelle> <sort=2>
    ''' </summary>
    <DisplayName("Realtion")>
    <Description("Feld: ReportKey. Key to tblReports <caption=Realtion> <fielduse=hidden> <prompt=Relation to Reporttabelle> <sort=2>")>
    <Display(Name:="Realtion", Description:="Key to tblReports", ShortName:="Realtion", AutoGenerateField:=False, AutoGenerateFilter:=False, Order:=2, Prompt:="Relation to Reporttabelle")>
    <EntityMemberMetadata(FieldName:="ReportKey", Usage:=Usage.Key, NoFilter:=True, NoSearch:=True, IsForeignKey:=True, IsUnique:=True, PkFieldName:="Key", PkTableName:="tblASReports")>
    <Editable(True)>
    <Browsable(True)>
    Public ReadOnly Property Report As Report
        Get
            ' Resolves the report by ReportKey in the manager's report list and caches it. Without
            ' a manager it returns Nothing without caching, so a later read can still resolve it.
            If GetRelObject(Of Report)("Report") Is Nothing Then
                If Manager Is Nothing Then
                    Return Nothing
                Else
                    SetRelObject("Report", Manager.Reports.FindItem("Key", ReportKey))
                End If
            End If
            Return GetRelObject(Of Report)("Report")
        End Get
    End Property


    ''' <summary>
    ''' Feld: ParName. <caption=Parametername> <fielduse=view> <prompt=Name des Crystalparameters> <sort=3>
    ''' </summary>
    <DisplayName("Parametername")>
    <Description("Feld: ParName. <caption=Parametername> <fielduse=view> <prompt=Name des Crystalparameters> <sort=3>")>
    <Display(Name:="Parametername", ShortName:="Parametername", AutoGenerateField:=True, AutoGenerateFilter:=True, Order:=3, Prompt:="Name des Crystalparameters")>
    <EntityMemberMetadata(FieldName:="ParName", MaxLength:=50, Usage:=Usage.Unique, IsUnique:=True)>
    <Editable(False)>
    <Browsable(True)>
    Public Property ParName As String
        Get
            ' Reads fall back to an empty string, so callers such as ToString never get Nothing
            ' for a missing value.
            Return GetRowValue(Of String)("ParName", "")
        End Get
        Set(value As String)
            SetRowValue(Of String)("ParName", value)
        End Set
    End Property


    ''' <summary>
    ''' Feld: ParameterTypeKey. Key from table tblParameterTypes <caption=Parametertyp> <fielduse=view> <promp=Key des Parametertyps> <sort=4>
    ''' </summary>
    <DisplayName("Parametertyp")>
    <Description("Feld: ParameterTypeKey. Key from table tblParameterTypes <caption=Parametertyp> <fielduse=view> <promp=Key des Parametertyps> <sort=4>")>
    <Display(Name:="Parametertyp", ShortName:="Parametertyp", AutoGenerateField:=False, AutoGenerateFilter:=False, Description:="Key from table tblParameterTypes")>
    <EntityMemberMetadata(FieldName:="ParameterTypeKey", Usage:=Usage.Unique, NoFilter:=True, NoSearch:=True, IsForeignKey:=True, PkFieldName:="Key", PkTableName:="tblASParameterTypes")>
    <Editable(False)>
    <Browsable(False)>
    Public Property ParameterTypeKey As Guid
        Get
            Return GetRowValue(Of Guid)("ParameterTypeKey")
        End Get
        Set(value As Guid)
            ' Changing the key raises the change notifications that drive the detail reshaping
            ' above, and the related ParameterType object name is passed along.
            SetRowValue(Of Guid)("ParameterTypeKey", value, "ParameterType")
        End Set
    End Property


    ''' <summary>
    ''' Feld: ParameterTypeKey. Key from table tblParameterTypes <caption=Parametertyp> <fielduse=view> <promp=Key des Parametertyps> <sort=4>
    ''' </summary>
    <DisplayName("Parametertyp")>
    <Description("Feld: ParameterTypeKey. Key from table tblParameterTypes <caption=Parametertyp> <fielduse=view> <promp=Key des Parametertyps> <sort=4>")>
    <Display(Name:="Parametertyp", ShortName:="Parametertyp", AutoGenerateField:=True, AutoGenerateFilter:=True, Description:="Key from table tblParameterTypes", Order:=4)>
    <EntityMemberMetadata(FieldName:="ParameterTypeKey", Usage:=Usage.Unique, NoSearch:=True, IsForeignKey:=True, PkFieldName:="Key", PkTableName:="tblASParameterTypes")>
    <Editable(False)>
    <Browsable(True)>
    Public ReadOnly Property ParameterType As ParameterType
        Get
            ' Looked up by ParameterTypeKey in the manager's type list and cached. Most logic in
            ' this class treats a Nothing result as "no type" and skips type-dependent rules.
            If GetRelObject(Of ParameterType)("ParameterType") Is Nothing Then
                If Manager Is Nothing Then
                    Return Nothing
                Else
                    SetRelObject("ParameterType", Manager.ParameterTypes.FindItem("Key", ParameterTypeKey))
                End If
            End If
            Return GetRelObject(Of ParameterType)("ParameterType")
        End Get
    End Property

    ''' <summary>
    ''' Feld: ParSort. Sort Order to present <caption=Anzeigesortierung> <fielduse=edit> <prompt=Anzeigesortierung> <sort=5>
    ''' </summary>
    <DisplayName("Anzeigesortierung")>
    <Description("Feld: ParSort. Sort Order to present <caption=Anzeigesortierung> <fielduse=edit> <prompt=Anzeigesortierung> <sort=5>")>
    <Display(Name:="Anzeigesortierung", ShortName:="Anzeigesortierung", AutoGenerateField:=True, AutoGenerateFilter:=True, Description:="Sort Order to present", Order:=5, Prompt:="Anzeigesortierung")>
    <EntityMemberMetadata(FieldName:="ParSort", Usage:=Usage.Normal)>
    <Editable(True)>
    <Browsable(True)>
    Public Property ParSort As Integer
        Get
            ' Default sort column of the entity, per the class metadata; a missing value reads as
            ' 0.
            Return GetRowValue(Of Integer)("ParSort", 0)
        End Get
        Set(value As Integer)
            SetRowValue(Of Integer)("ParSort", value)
        End Set
    End Property


    ''' <summary>
    ''' Feld: ParDescD. <caption=Anzeigename Deutsch> <fielduse=edit> <prompt=Anzeigname> <sort=6>
    ''' </summary>
    <DisplayName("Anzeigename Deutsch")>
    <Description("Feld: ParDescD. <caption=Anzeigename Deutsch> <fielduse=edit> <prompt=Anzeigname> <sort=6>")>
    <Display(Name:="Anzeigename Deutsch", ShortName:="Anzeigename Deutsch", AutoGenerateField:=True, AutoGenerateFilter:=True, Order:=6, Prompt:="Anzeigname")>
    <EntityMemberMetadata(FieldName:="ParDescD", MaxLength:=100, Usage:=Usage.Normal)>
    <Editable(True)>
    <Browsable(True)>
    Public Property ParDescD As String
        Get
            ' Fallback column for DisplayName whenever no manager or no matching language column
            ' applies.
            Return GetRowValue(Of String)("ParDescD", "")
        End Get
        Set(value As String)
            SetRowValue(Of String)("ParDescD", value)
        End Set
    End Property


    ''' <summary>
    ''' Feld: ParDescF. <caption=Anzeigename Franz.> <fielduse=edit> <prompt=Anzeigname> <sort=7>
    ''' </summary>
    <DisplayName("Anzeigename Franz.")>
    <Description("Feld: ParDescF. <caption=Anzeigename Franz.> <fielduse=edit> <prompt=Anzeigname> <sort=7>")>
    <Display(Name:="Anzeigename Franz.", ShortName:="Anzeigename Franz.", AutoGenerateField:=True, AutoGenerateFilter:=True, Order:=7, Prompt:="Anzeigname")>
    <EntityMemberMetadata(FieldName:="ParDescF", MaxLength:=100, Usage:=Usage.Normal)>
    <Editable(True)>
    <Browsable(True)>
    Public Property ParDescF As String
        Get
            Return GetRowValue(Of String)("ParDescF", "")
        End Get
        Set(value As String)
            SetRowValue(Of String)("ParDescF", value)
        End Set
    End Property


    ''' <summary>
    ''' Feld: ParDescI. <caption=Anzeigename Ital.> <fielduse=edit> <prompt=Anzeigname> <sort=8>
    ''' </summary>
    <DisplayName("Anzeigename Ital.")>
    <Description("Feld: ParDescI. <caption=Anzeigename Ital.> <fielduse=edit> <prompt=Anzeigname> <sort=8>")>
    <Display(Name:="Anzeigename Ital.", ShortName:="Anzeigename Ital.", AutoGenerateField:=True, AutoGenerateFilter:=True, Order:=8, Prompt:="Anzeigname")>
    <EntityMemberMetadata(FieldName:="ParDescI", MaxLength:=100, Usage:=Usage.Normal)>
    <Editable(True)>
    <Browsable(True)>
    Public Property ParDescI As String
        Get
            Return GetRowValue(Of String)("ParDescI", "")
        End Get
        Set(value As String)
            SetRowValue(Of String)("ParDescI", value)
        End Set
    End Property


    ''' <summary>
    ''' Feld: ParDescE. <caption=Anzeigename Englisch> <fielduse=edit> <prompt=Anzeigname> <sort=9>
    ''' </summary>
    <DisplayName("Anzeigename Englisch")>
    <Description("Feld: ParDescE. <caption=Anzeigename Englisch> <fielduse=edit> <prompt=Anzeigname> <sort=9>")>
    <Display(Name:="Anzeigename Englisch", ShortName:="Anzeigename Englisch", AutoGenerateField:=True, AutoGenerateFilter:=True, Order:=9, Prompt:="Anzeigname")>
    <EntityMemberMetadata(FieldName:="ParDescE", MaxLength:=100, Usage:=Usage.Normal)>
    <Editable(True)>
    <Browsable(True)>
    Public Property ParDescE As String
        Get
            Return GetRowValue(Of String)("ParDescE", "")
        End Get
        Set(value As String)
            SetRowValue(Of String)("ParDescE", value)
        End Set
    End Property


    ''' <summary>
    ''' Feld: ParMandatory. <caption=Auswahlzwang> <fielduse=edit> <prompt=Ja wenn Auswahl zwingend> <sort=10>
    ''' </summary>
    <DisplayName("Auswahlzwang")>
    <Description("Feld: ParMandatory. <caption=Auswahlzwang> <fielduse=edit> <prompt=Ja wenn Auswahl zwingend> <sort=10>")>
    <Display(Name:="Auswahlzwang", ShortName:="Auswahlzwang", AutoGenerateField:=True, AutoGenerateFilter:=True, Order:=10, Prompt:="Ja wenn Auswahl zwingend")>
    <EntityMemberMetadata(FieldName:="ParMandatory", Usage:=Usage.Normal)>
    <Editable(True)>
    <Browsable(True)>
    Public Property ParMandatory As Boolean
        Get
            Return GetRowValue(Of Boolean)("ParMandatory", False)
        End Get
        Set(value As Boolean)
            SetRowValue(Of Boolean)("ParMandatory", value)
        End Set
    End Property


    ''' <summary>
    ''' Feld: ParDefVal. only used by selection field <caption=Standardwert> <fielduse=edit> <prompt=Vorgabewert> <sort=11>
    ''' </summary>
    <DisplayName("Standardwert")>
    <Description("Feld: ParDefVal. only used by selection field <caption=Standardwert> <fielduse=edit> <prompt=Vorgabewert> <sort=11>")>
    <Display(Name:="Standardwert", ShortName:="Standardwert", AutoGenerateField:=True, AutoGenerateFilter:=True, Description:="only used by selection field", Order:=11, Prompt:="Vorgabewert")>
    <EntityMemberMetadata(FieldName:="ParDefVal", MaxLength:=50, Usage:=Usage.Normal)>
    <Editable(True)>
    <Browsable(True)>
    Public Property ParDefVal As String
        Get
            ' Validated in Validating either as a variable name or as a value of the type in
            ' ParCrType, and limited to 50 characters by its metadata.
            Return GetRowValue(Of String)("ParDefVal", "")
        End Get
        Set(value As String)
            SetRowValue(Of String)("ParDefVal", value)
        End Set
    End Property


    ''' <summary>
    ''' Feld: ParCrType. DataType from Crystal Report 0=NumberParameter;1=CurrencyParameter;2=BooleanParameter;3=DateParameter;4=StringParameter;5=DateTimeParameter;6=TimeParameter <caption=Datentyp in Crystal Report> <fielduse=edit> <prompt=Datentyp in Crystal Report> <sort=12>
    ''' </summary>
    <DisplayName("Datentyp in Crystal Report")>
    <Description("Feld: ParCrType. DataType from Crystal Report 0=NumberParameter;1=CurrencyParameter;2=BooleanParameter;3=DateParameter;4=StringParameter;5=DateTimeParameter;6=TimeParameter <caption=Datentyp in Crystal Report> <fielduse=edit> <prompt=Datentyp in Crystal Report> <sort=12>")>
    <Display(Name:="Datentyp in Crystal Report", ShortName:="Datentyp in Crystal Report", AutoGenerateField:=True, AutoGenerateFilter:=True, Description:="DataType from Crystal Report 0=NumberParameter;1=CurrencyParameter;2=BooleanParameter;3=DateParameter;4=StringParameter;5=DateTimeParameter;6=TimeParameter", Order:=12, Prompt:="Datentyp in Crystal Report")>
    <EntityMemberMetadata(FieldName:="ParCrType", Usage:=Usage.Normal)>
    <Editable(True)>
    <Browsable(True)>
    Public Property ParCrType As Integer
        Get
            ' Passed to the default-value parser in Validating to decide how ParDefVal must
            ' convert; a missing value reads as 0.
            Return GetRowValue(Of Integer)("ParCrType", 0)
        End Get
        Set(value As Integer)
            SetRowValue(Of Integer)("ParCrType", value)
        End Set
    End Property


    ''' <summary>
    ''' Feld: DateEdited. <caption=Aenderungsdatum> <fielduse=view> <prompt=Aenderungsdatum> <sort=14>
    ''' </summary>
    <DisplayName("Aenderungsdatum")>
    <Description("Feld: DateEdited. <caption=Aenderungsdatum> <fielduse=view> <prompt=Aenderungsdatum> <sort=14>")>
    <Display(Name:="Aenderungsdatum", ShortName:="Aenderungsdatum", AutoGenerateField:=True, AutoGenerateFilter:=True, Order:=14, Prompt:="Aenderungsdatum")>
    <EntityMemberMetadata(FieldName:="DateEdited", Usage:=Usage.Unique)>
    <Editable(False)>
    <Browsable(True)>
    Public ReadOnly Property DateEdited As DateTime
        Get
            ' When no value is stored, this reads as 1900-01-01 rather than DateTime.MinValue.
            Return GetRowValue(Of DateTime)("DateEdited", New DateTime(1900, 1, 1))
        End Get
    End Property


    ''' <summary>
    ''' Feld: UserEdited. <caption=Erfasser> <fielduse=view> <prompt=Erfasser> <sort=15>
    ''' </summary>
    <DisplayName("Erfasser")>
    <Description("Feld: UserEdited. <caption=Erfasser> <fielduse=view> <prompt=Erfasser> <sort=15>")>
    <Display(Name:="Erfasser", ShortName:="Erfasser", AutoGenerateField:=True, AutoGenerateFilter:=True, Order:=15, Prompt:="Erfasser")>
    <EntityMemberMetadata(FieldName:="UserEdited", MaxLength:=25, Usage:=Usage.Unique)>
    <Editable(False)>
    <Browsable(True)>
    Public ReadOnly Property UserEdited As String
        Get
            ' A missing editor name reads as "sys".
            Return GetRowValue(Of String)("UserEdited", "sys")
        End Get
    End Property


#End Region



#Region "Compatibility Layer"

    <Obsolete("Bitte verwenden Sie ab sofort das Property ""Manager""!" & vbCrLf &
              "Please use the ""Manager"" property from now on!", False)>
    <Browsable(False)>
    <[ReadOnly](True)>
    Public ReadOnly Property ReportServerManager As ReportServerManager
        Get
            ' Returns the same manager as the Manager property, kept so older callers keep
            ' compiling and receive only a warning.
            Return Manager
        End Get
    End Property

    <Browsable(True)>
    <[ReadOnly](True)>
    Public ReadOnly Property Myself As Parameter
        Get
            ' Exposes the object itself as a browsable, read-only property.
            Return Me
        End Get
    End Property

#End Region

End Class
