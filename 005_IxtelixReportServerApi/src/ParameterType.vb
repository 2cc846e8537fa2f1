' Maps three parameter tables to objects: the Parameters and ParameterDetails collections and the
' ParameterType row object. A collection built from a parent object does two things. It filters
' rows with an expression made from the parent's key, and it registers the parent with
' SetParentObj, so that items inserted later get that parent's key in InsertItemCore.
' ParameterDetails built from a report instead copies matching details from the manager's list,
' and each detail inserted into it gets the next free DetailSort. ParameterType picks its display
' name from the name column for the manager's DisplayLanguage. It caches that choice and clears
' the cache when the language or a name column changes.
Imports Ixtelix.Data
Imports Ixtelix.Data.Core
Imports Ixtelix.Data.Info
Imports Ixtelix.ReportServer.Dal
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations

''' <summary>
''' Collection of Parameter rows; ParSort is the default sort both here and in the constructors that
''' do not take a sort argument.
''' </summary>
<DisplayName("Parameterdefinitionen")>
<[Description]("Tabelle: tblASParameters. Table keeping main data of parameter fields")>
<GridEditable(False)>
<EntityClassMetadata(TableName:="tblASParameters", DataTableName:="Parameters",
                    ConflictOption:=ConflictOption.OverwriteChanges, FilteringOnServer:=False, DefaultSort:="ParSort")>
Public Class Parameters
    Inherits Table(Of Parameter, ReportServerManager)

    ''' <summary>
    ''' Matches ParName case-insensitively under the current culture and returns the first match, or
    ''' Nothing when the collection is empty or nothing matches; for example "startdate" finds an
    ''' item named "StartDate".
    ''' </summary>
    Public Function Find(parName As String) As Parameter
        If Count = 0 Then Return Nothing
        Return Me.Where(Function(itm) String.Equals(itm.ParName, parName, StringComparison.CurrentCultureIgnoreCase)).FirstOrDefault()
    End Function

    ''' <summary>
    ''' Uses the same comparison as Find, so the two agree on whether a name is present; it counts
    ''' every match instead of stopping at the first, and any count above zero gives True.
    ''' </summary>
    Public Function Exists(parName As String) As Boolean
        If Count = 0 Then Return False
        If Me.Where(Function(itm) String.Equals(itm.ParName, parName, StringComparison.CurrentCultureIgnoreCase)).Count() > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

#Region "Constructors"

    Friend Sub New(manager As ReportServerManager)
        MyBase.New(manager)
    End Sub

    Friend Sub New(manager As ReportServerManager, noLoadData As Boolean)
        MyBase.New(manager, noLoadData)
    End Sub

    ''' <summary>
    ''' Passes Nothing in the list-source position, so rows come from the filter expression and sort
    ''' rather than from a delegate.
    ''' </summary>
    Friend Sub New(manager As ReportServerManager, filterExpression As String, sort As String)
        MyBase.New(manager, Nothing, filterExpression, sort)
    End Sub

    ''' <summary>
    ''' Same as the overload above, but the sort falls back to "ParSort", matching the DefaultSort
    ''' in the class metadata.
    ''' </summary>
    Friend Sub New(manager As ReportServerManager, filterExpression As String)
        MyBase.New(manager, Nothing, filterExpression, "ParSort")
    End Sub

    ''' <summary>
    ''' Builds the collection from a delegate that supplies the items, together with an existing
    ''' collection passed on as the source list.
    ''' </summary>
    Friend Sub New(manager As ReportServerManager, getList As Func(Of IEnumerable(Of Parameter)), sort As String, sourceList As Parameters)
        MyBase.New(manager, getList, sort, sourceList)
    End Sub

    Friend Sub New(manager As ReportServerManager, getList As Func(Of IEnumerable(Of Parameter)), sourceList As Parameters)
        MyBase.New(manager, getList, "ParSort", sourceList)
    End Sub

    ''' <summary>
    ''' The report must not be Nothing, because its Key is read here; the Guid is quoted into the
    ''' filter, e.g. ([ReportKey] = '&lt;guid&gt;'). NameOf(Parameters.Report) yields "Report", the
    ''' same string the Report property reads back, so both names must change together.
    ''' </summary>
    Friend Sub New(manager As ReportServerManager, report As Report)
        MyBase.New(manager, Nothing, "([ReportKey] = '" & report.Key.ToString & "')", "ParSort")
        SetParentObj(NameOf(Parameters.Report), report)
    End Sub

    ''' <summary>
    ''' Same pattern as the report constructor, scoped to one parameter type; the parent is stored
    ''' under "ParameterType", the key read by the ParameterType property.
    ''' </summary>
    Friend Sub New(manager As ReportServerManager, parameterType As ParameterType)
        MyBase.New(manager, Nothing, "([ParameterTypeKey] = '" & parameterType.Key.ToString & "')", "ParSort")
        SetParentObj(NameOf(Parameters.ParameterType), parameterType)
    End Sub

#End Region

#Region "Parent & Manager properties"
    ''' <summary>
    ''' Returns the report registered by the report constructor; InsertItemCore uses it to stamp
    ''' ReportKey onto new items.
    ''' </summary>
    Friend ReadOnly Property Report As Report
        Get
            Return GetParentObj(Of Report)("Report")
        End Get
    End Property

    ''' <summary>
    ''' Returns the parameter type registered by the parameter-type constructor; InsertItemCore uses
    ''' it to stamp ParameterTypeKey.
    ''' </summary>
    Friend ReadOnly Property ParameterType As ParameterType
        Get
            Return GetParentObj(Of ParameterType)("ParameterType")
        End Get
    End Property

    ''' <summary>
    ''' Obsolete alias that simply returns Manager; Shadows hides any base member with the same
    ''' name.
    ''' </summary>
    <Obsolete("Bitte verwenden Sie ab sofort das Property ""Manager""!" + vbCrLf +
               "Please use the ""Manager"" property from now on!")>
    <Browsable(False)>
    <[ReadOnly](True)>
    Public Shadows ReadOnly Property ReportServerManager As ReportServerManager
        Get
            Return Manager
        End Get
    End Property

#End Region

#Region "Public Methods"

#Region "ItemByPk"
    ''' <summary>
    ''' Linear scan by primary key; an empty collection returns Nothing at once.
    ''' </summary>
    Public Overloads Function ItemByPk(key As Guid) As Parameter
        If Count <= 0 Then Return Nothing
        Return Me.Where(Function(i) i.Key = key).FirstOrDefault()
    End Function

#End Region

#Region "ItemByUk"
    ''' <summary>
    ''' Unlike Find, ParName is compared with Object.Equals, which is case-sensitive and ordinal for
    ''' strings: "StartDate" does not match "startdate" here. The non-short-circuit And evaluates
    ''' both comparisons for every item.
    ''' </summary>
    Public Function ItemByUk(reportKey As Guid, parName As String) As Parameter
        If Count <= 0 Then Return Nothing
        Return Me.Where(Function(itm) Object.Equals(itm.ReportKey, reportKey) And Object.Equals(itm.ParName, parName)).FirstOrDefault()
    End Function

#End Region

#End Region

#Region "Insert"

    ''' <summary>
    ''' Stamps the parent keys before the base insert so the new item matches this collection's
    ''' filter. A collection built for a report sets only ReportKey, and one built for a type sets
    ''' only ParameterTypeKey; a Nothing item goes to the base unchanged.
    ''' </summary>
    Protected Overrides Sub InsertItemCore(index As Integer, item As Parameter)
        If item IsNot Nothing Then
            If Report IsNot Nothing Then item.ReportKey = Report.Key
            If ParameterType IsNot Nothing Then item.ParameterTypeKey = ParameterType.Key
        End If
        MyBase.InsertItemCore(index, item)
    End Sub


#End Region

End Class

#Region "Parameters"

''' <summary>
''' Collection of ParameterDetail rows, sorted by DetailSort by default; it is either filtered by
''' one Parameter or copied from the manager for one report.
''' </summary>
<ComponentModel.DisplayName("Parameterdetails")>
<[Description]("Tabelle: tblASParameterDetails. Table keeping details of parameter fields	" +
               " used by """"DD manual"" & DD into Database")>
<GridEditable(False)>
<EntityClassMetadata(TableName:="tblASParameterDetails", DataTableName:="ParameterDetails",
                    ConflictOption:=ConflictOption.OverwriteChanges, FilteringOnServer:=False, DefaultSort:="DetailSort")>
Public Class ParameterDetails
    Inherits Table(Of ParameterDetail, ReportServerManager)

#Region "Constructors"
    ''' <summary>
    ''' Fills the collection from a list computed up front by GetList. GetList is Shared because a
    ''' MyBase.New argument cannot use instance members.
    ''' </summary>
    Friend Sub New(parent As ReportServerManager, report As Report)
        MyBase.New(parent, GetList(report))
    End Sub

    ''' <summary>
    ''' Throws ArgumentNullException for a Nothing report and returns an empty list when the report
    ''' has no manager. Otherwise it keeps the manager's details whose parameter belongs to this
    ''' report and has the ManualComboBox type, ordered by the parameter's ParSort, then DetailSort.
    ''' For example, a detail with ParSort 1 and DetailSort 3 comes before one with ParSort 2 and
    ''' DetailSort 1.
    ''' </summary>
    Private Shared Function GetList(ByVal report As Report) As List(Of ParameterDetail)
        If report Is Nothing Then Throw New ArgumentNullException(NameOf(report))

        If report.Manager Is Nothing Then Return New List(Of ParameterDetail)

        Return report.Manager.ParameterDetails.Where(Function(itm) itm.Param.ReportKey = report.Key And itm.Param.ParameterType.ParType = ParType.ManualComboBox _
                                            ).OrderBy(Function(itm) itm.Param.ParSort).ThenBy(Function(itm) itm.DetailSort).ToList()
    End Function

    ''' <summary>
    ''' Overwrites any DetailSort already on the item. The number is computed before the base
    ''' insert, so the item itself is not yet counted.
    ''' </summary>
    Protected Overrides Sub InsertItem(index As Integer, item As ParameterDetail)
        If Not item Is Nothing Then
            item.DetailSort = GetNextSort()
        End If
        MyBase.InsertItem(index, item)
    End Sub

    ''' <summary>
    ''' Returns 1 for an empty collection, otherwise the highest DetailSort plus one. Gaps are not
    ''' reused: existing sorts 1, 4 and 2 give 5.
    ''' </summary>
    Private Function GetNextSort() As Integer
        If Count = 0 Then
            Return 1
        Else
            Return Me.Max(Function(itm) itm.DetailSort) + 1
        End If
    End Function

    Friend Sub New(manager As ReportServerManager)
        MyBase.New(manager)
    End Sub

    Friend Sub New(manager As ReportServerManager, noLoadData As Boolean)
        MyBase.New(manager, noLoadData)
    End Sub

    Friend Sub New(manager As ReportServerManager, filterExpression As String, sort As String)
        MyBase.New(manager, Nothing, filterExpression, sort)
    End Sub

    ''' <summary>
    ''' Falls back to "DetailSort" as the sort, matching the class metadata.
    ''' </summary>
    Friend Sub New(manager As ReportServerManager, filterExpression As String)
        MyBase.New(manager, Nothing, filterExpression, "DetailSort")
    End Sub

    Friend Sub New(manager As ReportServerManager, getList As Func(Of IEnumerable(Of ParameterDetail)), sort As String, sourceList As ParameterDetails)
        MyBase.New(manager, getList, sort, sourceList)
    End Sub

    Friend Sub New(manager As ReportServerManager, getList As Func(Of IEnumerable(Of ParameterDetail)), sourceList As ParameterDetails)
        MyBase.New(manager, getList, "DetailSort", sourceList)
    End Sub

    ''' <summary>
    ''' The parameter must not be Nothing; its Key becomes the ParamKey filter. The parent is stored
    ''' under "Param", the name the Param property reads.
    ''' </summary>
    Friend Sub New(manager As ReportServerManager, parameter As Parameter)
        MyBase.New(manager, Nothing, "([ParamKey] = '" & parameter.Key.ToString & "')", "DetailSort")
        SetParentObj(NameOf(ParameterDetails.Param), parameter)
    End Sub

#End Region

#Region "Parent & Manager properties"
    ''' <summary>
    ''' Returns the parameter registered by the parameter constructor; InsertItemCore copies its Key
    ''' into new details.
    ''' </summary>
    Friend ReadOnly Property Param As Parameter
        Get
            Return GetParentObj(Of Parameter)("Param")
        End Get
    End Property

    ''' <summary>
    ''' Obsolete alias for Manager, hiding any base member of the same name.
    ''' </summary>
    <Obsolete("Bitte verwenden Sie ab sofort das Property ""Manager""!" + vbCrLf +
               "Please use the ""Manager"" property from now on!")>
    <Browsable(False)>
    <[ReadOnly](True)>
    Public Shadows ReadOnly Property ReportServerManager As ReportServerManager
        Get
            Return Manager
        End Get
    End Property

#End Region

#Region "Public Methods"

#Region "ItemByPk"
    ''' <summary>
    ''' Linear scan by primary key; returns Nothing for an empty collection or no match.
    ''' </summary>
    Public Overloads Function ItemByPk(key As Guid) As ParameterDetail
        If Count <= 0 Then Return Nothing
        Return Me.Where(Function(itm) itm.Key = key).FirstOrDefault()
    End Function

#End Region

#End Region

#Region "Insert"

    ''' <summary>
    ''' Sets ParamKey only when this collection was built for a parameter, so that new details fall
    ''' under its ParamKey filter.
    ''' </summary>
    Protected Overrides Sub InsertItemCore(index As Integer, item As ParameterDetail)
        If item IsNot Nothing AndAlso Param IsNot Nothing Then item.ParamKey = Param.Key

        MyBase.InsertItemCore(index, item)
    End Sub


#End Region

End Class

#End Region

#Region "ParameterTypes"


''' <summary>
''' One row of the parameter type table, editable in a grid. It carries the type code, the variable
''' name, four language name columns, the data type and audit fields.
''' </summary>
<DisplayName("Parametertypen")>
<[Description]("Tabelle: tblASParameterTypes. Keeps all possible types of parameters and there naming e.g @man;DropDwon manuell, etc.	 " +
               "This table doesent hav to be shown in the front end !!!")>
<GridEditable(True)>
<EntityClassMetadata(TableName:="tblASParameterTypes", DataTableName:="ParameterTypes",
                    ConflictOption:=ConflictOption.OverwriteChanges, FilteringOnServer:=False, DefaultSort:="AppVarName")>
Public Class ParameterType
    Inherits DataRowObject(Of ReportServerManager)

    ''' <summary>
    ''' Values of ParType that the manager turns into variables (ParType 1 = Variable).
    ''' </summary>
    Public Enum enumParType
        ''' <summary>
        ''' Its value 1 equals the default that the ParType property returns when the row has no
        ''' value.
        ''' </summary>
        VariableTemp = 1
    End Enum

    ''' <summary>
    ''' Built from the localized DisplayName, so the text changes with the manager's
    ''' DisplayLanguage, e.g. "Datum (X1)".
    ''' </summary>
    Public Overrides Function ToString() As String
        Return DisplayName + " (" + AppVarName + ")"
    End Function

#Region "Public properties"

    ''' <summary>
    ''' Cache of the localized name. InitDisplayName fills it, the DisplayName setter assigns it,
    ''' and a language switch or a change to any name column clears it.
    ''' </summary>
    Private _displayName As String

    ''' <summary>
    ''' The getter first refreshes the cache. If the chosen language column is blank, callers
    ''' outside admin mode get NameD, while admin mode gets the blank value as it is. For example,
    ''' with language "F", an empty NameF and NameD "Datum", a normal user sees "Datum". A blank
    ''' cache is re-read on every access.
    ''' </summary>
    Public Property DisplayName As String
        Get
            InitDisplayName()
            If String.IsNullOrWhiteSpace(_displayName) Then
                If Not Me.IsAdminMode() Then
                    Return NameD
                End If
            End If
            Return _displayName
        End Get
        Set(value As String)
            ' Writes the value into the column for the current language: 'E', 'F' or 'I' select
            ' NameE, NameF or NameI, and any other language, or no manager, selects NameD. The
            ' cache is assigned after the column write, so it ends up holding the new value even
            ' if that write triggered a change notification that cleared it.
            If Not Object.Equals(_displayName, value) Then
                MyBase.OnPropertyChanging(NameOf(DisplayName))
                If Manager Is Nothing Then
                    NameD = value
                Else
                    Select Case Manager.DisplayLanguage
                        Case "E"c
                            NameE = value
                        Case "F"c
                            NameF = value
                        Case "I"c
                            NameI = value
                        Case Else
                            NameD = value
                    End Select
                End If
                _displayName = value
                MyBase.OnPropertyChanged(NameOf(DisplayName))
            End If
        End Set
    End Property
    ''' <summary>
    ''' Combined label for combo boxes; AppVarName "X1" and DisplayName "Date" give "X1 - Date".
    ''' </summary>
    Public ReadOnly Property CboDisplayName As String
        Get
            Return AppVarName + " - " + DisplayName
        End Get
    End Property

#End Region

#Region "PropertyChanged, Validate, Delete and Save"

    ''' <summary>
    ''' A change to any of the four name columns clears the cache and announces DisplayName and
    ''' CboDisplayName, because both derive from those columns; an AppVarName change announces only
    ''' CboDisplayName. In every case the original property name is forwarded last.
    ''' </summary>
    Protected Overrides Sub OnPropertyChanged(propertyName As String)
        Select Case propertyName
            Case NameOf(NameD), NameOf(NameF), NameOf(NameI), NameOf(NameE)
                _displayName = Nothing
                MyBase.OnPropertyChanged(NameOf(DisplayName))
                MyBase.OnPropertyChanged(NameOf(CboDisplayName))
            Case NameOf(AppVarName)
                MyBase.OnPropertyChanged(NameOf(CboDisplayName))
            Case Else
        End Select
        MyBase.OnPropertyChanged(propertyName)
    End Sub

    ''' <summary>
    ''' AppVarName is required: a blank or whitespace value records a column error on that field and
    ''' fails validation.
    ''' </summary>
    Protected Overrides Function Validating() As Boolean
        Dim isOk As Boolean = True

        If String.IsNullOrWhiteSpace(AppVarName) Then
            isOk = False
            SetColumnError(RptSrvApiStrings.ErrorMustEnterVariableName, NameOf(AppVarName))
        End If

        Return isOk
    End Function

    ''' <summary>
    ''' Returns True without deleting any related rows.
    ''' </summary>
    Protected Overrides Function DeleteReferenceData() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Returns True without saving any related rows.
    ''' </summary>
    Protected Overrides Function SaveReferenceData() As Boolean
        Return True
    End Function

#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Starts as Chr(0), so the first call to InitDisplayName with a manager normally counts as a
    ''' language change and clears the cache.
    ''' </summary>
    Private lastLanguage As Char

    ''' <summary>
    ''' Clears the cache when the manager's DisplayLanguage differs from the one last seen. It then
    ''' refills a blank cache from the matching language column, or from NameD when there is no
    ''' manager or the language is not 'E', 'F' or 'I'.
    ''' </summary>
    Private Sub InitDisplayName()
        If Manager IsNot Nothing AndAlso lastLanguage <> Manager.DisplayLanguage Then
            lastLanguage = Manager.DisplayLanguage
            _displayName = Nothing
        End If
        If String.IsNullOrWhiteSpace(_displayName) Then
            If Manager Is Nothing Then
                _displayName = NameD
            Else
                Select Case Manager.DisplayLanguage
                    Case "E"c
                        _displayName = NameE
                    Case "F"c
                        _displayName = NameF
                    Case "I"c
                        _displayName = NameI
                    Case Else
                        _displayName = NameD
                End Select
            End If
        End If
    End Sub

#End Region

#Region "Dynamic properties"

    ''' <summary>
    ''' Created on first access as the Parameters collection filtered by this type's Key, then
    ''' cached as a relation object and returned from that cache.
    ''' </summary>
    <ComponentModel.DisplayName("Parameterdefinitionen")>
    <Browsable(False)>
    Public ReadOnly Property Parameters As Parameters
        Get
            If GetRelObject(Of Parameters)(NameOf(Parameters)) Is Nothing Then SetRelObject(NameOf(Parameters), New Parameters(Manager, Me))
            Return GetRelObject(Of Parameters)(NameOf(Parameters))
        End Get
    End Property


    <ComponentModel.DisplayName("Key")>
    <[Description]("Feld: Key. <caption=Key> <fielduse=hidden> <prompt=> <sort=1>")>
    <ComponentModel.DataAnnotations.Display(Name:="Key", ShortName:="Key",
        Order:=1, AutoGenerateField:=False, AutoGenerateFilter:=False)>
    <EntityMemberMetadata(FieldName:="Key", Usage:=Usage.Baselist, NoSearch:=True,
        NoFilter:=True, IsPrimaryKey:=True)>
    <ComponentModel.DataAnnotations.Editable(True)>
    <ComponentModel.Browsable(False)>
    Public ReadOnly Property Key As Guid
        Get
            ' Primary key read from the "Key" column.
            Return GetRowValue(Of Guid)("Key")
        End Get
    End Property

    <ComponentModel.DisplayName("Parametertyp")>
    <[Description]("Feld: ParType. 1 = Variable; 2 = Manual Combobox; 3 = Table Combobox; 4 = Textbox; 5 = Datepicker, etc. relates to table Parametertypes " _
            +
                            "<caption=Parametertyp> <fielduse=edit> <prompt=Parametertyp> <sort=2>")>
    <ComponentModel.DataAnnotations.Display(Name:="Parametertyp", ShortName:="Parametertyp",
                                            Description:="1 = Variable; 2 = Manual Combobox; 3 = Table Combobox; 4 = Textbox; 5 = Datepicker, etc. relates to table Parametertypes",
                                            Prompt:="Parametertyp",
                                            Order:=2, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <EntityMemberMetadata(FieldName:="ParType", Usage:=Usage.Edit)>
    <ComponentModel.DataAnnotations.Editable(True)>
    <ComponentModel.Browsable(True)>
    Public Property ParType As Integer
        Get
            ' Falls back to 1 when the row has no value.
            Return GetRowValue(Of Integer)("ParType", 1)
        End Get
        Set(value As Integer)
            SetRowValue("ParType", value)
        End Set
    End Property

    <ComponentModel.DisplayName("AppVarName")>
    <[Description]("Feld: AppVarName. <caption=AppVarName> <fielduse=edit> <prompt=AppVarName> <sort=3>")>
    <ComponentModel.DataAnnotations.Display(Name:="AppVarName", ShortName:="AppVarName",
            Prompt:="AppVarName",
        Order:=3, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <EntityMemberMetadata(FieldName:="AppVarName", Usage:=Usage.Edit, MaxLength:=25, IsUnique:=True)>
    <ComponentModel.DataAnnotations.Editable(True)>
    <ComponentModel.Browsable(True)>
    Public Property AppVarName As String
        Get
            ' Required by Validating; the metadata limits it to 25 characters and marks it unique.
            Return GetRowValue(Of String)("AppVarName", "")
        End Get
        Set(value As String)
            SetRowValue("AppVarName", value)
        End Set
    End Property

    <ComponentModel.DisplayName("Anzeigename Deutsch")>
    <[Description]("Feld: NameD. <caption=Anzeigename Deutsch> <fielduse=edit> <prompt=Anzeigname> <sort=4>")>
    <ComponentModel.DataAnnotations.Display(Name:="Anzeigename Deutsch", ShortName:="Anzeigename Deutsch",
            Prompt:="Anzeigname",
        Order:=4, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <EntityMemberMetadata(FieldName:="NameD", Usage:=Usage.Edit, MaxLength:=100)>
    <ComponentModel.DataAnnotations.Editable(True)>
    <ComponentModel.Browsable(True)>
    Public Property NameD As String
        Get
            ' German name; it is used whenever the language is not 'E', 'F' or 'I', when there is
            ' no manager, and as the non-admin fallback.
            Return GetRowValue(Of String)("NameD", "")
        End Get
        Set(value As String)
            SetRowValue("NameD", value)
        End Set
    End Property

    <ComponentModel.DisplayName("Anzeigename Franz.")>
    <[Description]("Feld: NameF. <caption=Anzeigename Franz.> <fielduse=edit> <prompt=Anzeigname> <sort=5>")>
    <ComponentModel.DataAnnotations.Display(Name:="Anzeigename Franz.", ShortName:="Anzeigename Franz.",
            Prompt:="Anzeigname",
        Order:=5, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <EntityMemberMetadata(FieldName:="NameF", Usage:=Usage.Edit, MaxLength:=100)>
    <ComponentModel.DataAnnotations.Editable(True)>
    <ComponentModel.Browsable(True)>
    Public Property NameF As String
        Get
            Return GetRowValue(Of String)("NameF", "")
        End Get
        Set(value As String)
            SetRowValue("NameF", value)
        End Set
    End Property

    <ComponentModel.DisplayName("Anzeigename Ital.")>
    <[Description]("Feld: NameI. <caption=Anzeigename Ital.> <fielduse=edit> <prompt=Anzeigname> <sort=6>")>
    <ComponentModel.DataAnnotations.Display(Name:="Anzeigename Ital.", ShortName:="Anzeigename Ital.",
            Prompt:="Anzeigname",
        Order:=6, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <EntityMemberMetadata(FieldName:="NameI", Usage:=Usage.Edit, MaxLength:=100)>
    <ComponentModel.DataAnnotations.Editable(True)>
    <ComponentModel.Browsable(True)>
    Public Property NameI As String
        Get
            Return GetRowValue(Of String)("NameI", "")
        End Get
        Set(value As String)
            SetRowValue("NameI", value)
        End Set
    End Property

    <ComponentModel.DisplayName("Anzeigename Englisch")>
    <[Description]("Feld: NameE. <caption=Anzeigename Englisch> <fielduse=edit> <prompt=Anzeigname> <sort=7>")>
    <ComponentModel.DataAnnotations.Display(Name:="Anzeigename Englisch", ShortName:="Anzeigename Englisch",
            Prompt:="Anzeigname",
        Order:=7, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <EntityMemberMetadata(FieldName:="NameE", Usage:=Usage.Edit, MaxLength:=100)>
    <ComponentModel.DataAnnotations.Editable(True)>
    <ComponentModel.Browsable(True)>
    Public Property NameE As String
        Get
            Return GetRowValue(Of String)("NameE", "")
        End Get
        Set(value As String)
            SetRowValue("NameE", value)
        End Set
    End Property

    <ComponentModel.DisplayName("Datentyp")>
    <[Description]("Feld: DataType. Datentyp der für die Variable vorgesehen ist. 1=String, 2=Number, 3=Dezimal, 4=DateTime, 5=Boolean " _
            +
                            "<caption=Datentyp> <fielduse=edit> <prompt=Datentyp der Variable> <sort=8>")>
    <ComponentModel.DataAnnotations.Display(Name:="Datentyp",
                                            ShortName:="Datentyp",
                                            Description:="Datentyp der für die Variable vorgesehen ist. 1=String, 2=Number, 3=Dezimal, 4=DateTime, 5=Boolean",
                                            Prompt:="Datentyp der Variable",
                                            Order:=8,
                                            AutoGenerateField:=True,
                                            AutoGenerateFilter:=True)>
    <EntityMemberMetadata(FieldName:="DataType", Usage:=Usage.Edit)>
    <ComponentModel.DataAnnotations.Editable(True)>
    <ComponentModel.Browsable(True)>
    Public Property DataType As Object
        Get
            ' Declared as Object; a missing value yields the string "1", not an Integer, so
            ' callers must handle both kinds.
            Return GetRowValue(Of Object)("DataType", "1")
        End Get
        Set(value As Object)
            SetRowValue("DataType", value)
        End Set
    End Property

    <ComponentModel.DisplayName("App Type")>
    <[Description]("Feld: AppType. Code of App which calls the module " +
                            "0 = Overall; 1 = Vastum; 2 = Lic-Manager; 21 = Obolus; 25 = Columna; 31 = DBInterface; 99 = ReportServer " +
                    "<caption=App Type> <fielduse=edit> <prompt=App Type> <sort=9>")>
    <ComponentModel.DataAnnotations.Display(Name:="App Type", ShortName:="App Type",
            Prompt:="App Type",
        Order:=9, AutoGenerateField:=True, AutoGenerateFilter:=True,
                                            Description:="Code of App which calls the module 0 = Overall; 1 = Vastum; 2 = Lic-Manager; 21 = Obolus; 25 = Columna; 31 = DBInterface; 99 = ReportServer")>
    <EntityMemberMetadata(FieldName:="AppType", Usage:=Usage.Edit, IsUnique:=True)>
    <ComponentModel.DataAnnotations.Editable(True)>
    <ComponentModel.Browsable(False)>
    Public Property AppType As Integer
        Get
            ' Falls back to 0 when the row has no value.
            Return GetRowValue(Of Integer)("AppType", 0)
        End Get
        Set(value As Integer)
            SetRowValue("AppType", value)
        End Set
    End Property

    <ComponentModel.DisplayName("Standardwert")>
    <[Description]("Feld: DefaultValue. Default value <caption=Standardwert> <fielduse=view> <prompt=Standardwert> <sort=10>")>
    <ComponentModel.DataAnnotations.Display(Name:="Standardwert", ShortName:="Standardwert",
            Description:="Default value",
            Prompt:="Standardwert",
        Order:=10, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <EntityMemberMetadata(FieldName:="DefaultValue", Usage:=Usage.View, MaxLength:=100)>
    <ComponentModel.DataAnnotations.Editable(False)>
    <ComponentModel.Browsable(True)>
    Public Property DefaultValue As String
        Get
            ' Shown as read-only in the UI (Editable False), but the setter still writes to the
            ' row.
            Return GetRowValue(Of String)("DefaultValue", "")
        End Get
        Set(value As String)
            SetRowValue("DefaultValue", value)
        End Set
    End Property

    <ComponentModel.DisplayName("Aenderungsdatum")>
    <[Description]("Feld: DateEdited. <caption=Aenderungsdatum> <fielduse=view> <prompt=Aenderungsdatum> <sort=11>")>
    <ComponentModel.DataAnnotations.Display(Name:="Aenderungsdatum", ShortName:="Aenderungsdatum",
            Prompt:="Aenderungsdatum",
        Order:=11, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <EntityMemberMetadata(FieldName:="DateEdited", Usage:=Usage.View)>
    <ComponentModel.DataAnnotations.Editable(False)>
    <ComponentModel.Browsable(True)>
    Public ReadOnly Property DateEdited As DateTime
        Get
            ' Falls back to 1900-01-01 when the row has no value.
            Return GetRowValue(Of DateTime)("DateEdited", New DateTime(1900, 1, 1, 0, 0, 0))
        End Get
    End Property

    <ComponentModel.DisplayName("Erfasser")>
    <[Description]("Feld: UserEdited. <caption=Erfasser> <fielduse=view> <prompt=Erfasser> <sort=12>")>
    <ComponentModel.DataAnnotations.Display(Name:="Erfasser", ShortName:="Erfasser",
            Prompt:="Erfasser",
        Order:=12, AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <EntityMemberMetadata(FieldName:="UserEdited", Usage:=Usage.View, MaxLength:=25)>
    <ComponentModel.DataAnnotations.Editable(False)>
    <ComponentModel.Browsable(True)>
    Public ReadOnly Property UserEdited As String
        Get
            ' Falls back to "sys" when the row has no value.
            Return GetRowValue(Of String)("UserEdited", "sys")
        End Get
    End Property

#End Region

#Region "Reference Properties"

    ''' <summary>
    ''' Obsolete alias for Manager, hiding any base member of the same name.
    ''' </summary>
    <Obsolete("Bitte verwenden Sie ab sofort das Property ""Manager""!" + vbCrLf +
               "Please use the ""Manager"" property from now on!")>
    <Browsable(False)>
    <[ReadOnly](True)>
    Public Shadows ReadOnly Property ReportServerManager As ReportServerManager
        Get
            Return Manager
        End Get
    End Property

    ''' <summary>
    ''' Exposes the instance itself as a property, so a binding can select the whole object rather
    ''' than one field.
    ''' </summary>
    <Browsable(True)>
    <[ReadOnly](True)>
    Public ReadOnly Property Myself As ParameterType
        Get
            Return Me
        End Get
    End Property

#End Region

End Class

#End Region
