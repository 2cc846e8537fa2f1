' Models one selection condition that belongs to a parameter detail and is stored as a row in
' tblASParamDetSelection: a field name, a comparison operator, a comparison value and a connector,
' ordered by SelSort. Properties read and write named columns through the inherited row accessors,
' and ParamDet resolves ParamDetKey to a ParameterDetail from the manager on first read.
' Validating checks that field name, operator and value are filled in and that the value passes
' the manager's variable check, and it records a column error for each failure. ParamDetSelections
' assigns SelSort and ParamDetKey when a selection is inserted.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports Ixtelix.Data

<DisplayName("Paramaterselektionsdetails")>
<Description("Tabelle: tblASParamDetSelection. only used by DD into database for selection to display in the drop box")>
<GridEditable(False)>
<EntityClassMetadata("tblASParamDetSelection", DataTableName:="ParamDetSelection", ConflictOption:=ConflictOption.OverwriteChanges, FilteringOnServer:=False, DefaultSort:="SelSort")>
Public Class ParamDetSelection
    Inherits DataRowObject(Of ReportServerManager)

    ''' <summary>
    ''' Lists show a selection by its field name, which is "" when none is set.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return SelFieldName
    End Function

    ''' <summary>
    ''' Change events are switched off while ShallowCopy builds the copy, so copying raises no
    ''' change notifications. Afterwards the flag returns to its earlier value rather than to True,
    ''' so a caller that had already disabled events keeps them disabled. The result is whatever
    ''' ShallowCopy returns.
    ''' </summary>
    Public Function DeepCopy() As ParamDetSelection
        Dim prevChange = RaiseChangeEvents
        RaiseChangeEvents = False
        Dim ret = ShallowCopy(Of ParamDetSelection)()
        RaiseChangeEvents = prevChange
        Return ret
    End Function


#Region "Custom Validations"


    ''' <summary>
    ''' Every check runs even after an earlier one fails, so one pass can mark several columns; Ok
    ''' ends as False if any check failed.
    ''' </summary>
    Protected Overrides Function Validating() As Boolean
        Dim Ok As Boolean = True

        If String.IsNullOrWhiteSpace(SelFieldName) Then
            SetColumnError(RptSrvApiStrings.ErrorMustSelectTableField, "SelFieldName") : Ok = False
        End If

        If String.IsNullOrWhiteSpace(SelReturnVal) Then
            SetColumnError(RptSrvApiStrings.ErrorMustEnterValue, "SelReturnVal") : Ok = False
        End If

        ' This check runs whether or not the blank check above failed. It passes the value to
        ' Manager.Variables.IsValidVariable and marks SelReturnVal invalid on False.
        If Not Manager.Variables.IsValidVariable(SelReturnVal) Then
            SetColumnError(RptSrvApiStrings.ErrorInvalidValue, "SelReturnVal") : Ok = False
        End If

        ' SelConnector is not checked here.
        If String.IsNullOrWhiteSpace(SelOperator) Then
            SetColumnError(RptSrvApiStrings.ErrorMustSelectOperator, "SelOperator") : Ok = False
        End If


        Return Ok
    End Function


#End Region
#Region "Reference Data"
    ''' <summary>
    ''' Neither reference-data hook does any work for a selection; both return True.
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
            ' There is no setter here; the primary key is only read from the row.
            Return GetRowValue(Of Guid)("Key")
        End Get
    End Property


    <DisplayName("Parameterdetails")>
    <Description("Feld: ParamDetKey. Key to tblParamDetails <caption=Parameterdetails> <fielduse=hidden> <prompt=> <sort=2>")>
    <Display(Name:="Parameterdetails", ShortName:="Parameterdetails",
             AutoGenerateField:=False, AutoGenerateFilter:=False, Description:="Key to tblParamDetails")>
    <EntityMemberMetadata("ParamDetKey", Usage:=Usage.System, NoSearch:=True, NoFilter:=True, IsForeignKey:=True, PkTableName:="tblASParameterDetails", PkFieldName:="Key")>
    <Editable(False)>
    <Browsable(False)>
    Public Property ParamDetKey As Guid
        Get
            Return GetRowValue(Of Guid)("ParamDetKey")
        End Get
        Set(value As Guid)
            ' The setter also names the relation "ParamDet", the name under which the ParamDet
            ' property caches its lookup.
            SetRowValue(Of Guid)("ParamDetKey", value, "ParamDet")
        End Set
    End Property
    <DisplayName("Parameterdetails")>
    <Description("Feld: ParamDetKey. Key to tblParamDetails <caption=Parameterdetails> <fielduse=hidden> <prompt=> <sort=2>")>
    <Display(Name:="Parameterdetails", ShortName:="Parameterdetails", Order:=2,
             AutoGenerateField:=False, AutoGenerateFilter:=False, Description:="Key to tblParamDetails")>
    <EntityMemberMetadata("ParamDetKey", Usage:=Usage.System, NoSearch:=True, NoFilter:=True, IsForeignKey:=True, PkTableName:="tblASParameterDetails", PkFieldName:="Key")>
    <Editable(True)>
    <Browsable(True)>
    Public ReadOnly Property ParamDet As ParameterDetail
        Get
            ' The search in Manager.ParameterDetails for Key = ParamDetKey runs only while nothing
            ' is cached. Without a manager, Nothing is returned and nothing is cached. A key with
            ' no match leaves Nothing stored, so the search repeats on the next read.
            If GetRelObject(Of ParameterDetail)("ParamDet") Is Nothing Then
                If Manager Is Nothing Then
                    Return Nothing
                End If
                SetRelObject("ParamDet", Manager.ParameterDetails.FindItem("Key", ParamDetKey))
            End If
            Return GetRelObject(Of ParameterDetail)("ParamDet")
        End Get
    End Property


    <DisplayName("Anzeigesortierung")>
    <Description("Feld: SelSort. sort order to schow in the screen <caption=Anzeigesortierung> <fielduse=view> <prompt=Anzeigesortierung> <sort=3>")>
    <Display(Name:="Anzeigesortierung", ShortName:="Anzeigesortierung", Prompt:="Anzeigesortierung", Description:="sort order to schow in the screen", Order:=3,
             AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <EntityMemberMetadata("SelSort", Usage:=Usage.Info)>
    <Editable(False)>
    <Browsable(True)>
    Public Property SelSort As Integer
        Get
            ' Reads 0 for an unset column. The attribute marks the field as not editable, and
            ' ParamDetSelections.InsertItem sets it to one more than the highest sort already in
            ' the list.
            Return GetRowValue(Of Integer)("SelSort", 0)
        End Get
        Set(ByVal value As Integer)
            SetRowValue(Of Integer)("SelSort", value)
        End Set
    End Property
    <DisplayName("Slektionsfeld")>
    <Description("Feld: SelFieldName. fieldname from the table <caption=Slektionsfeld> <fielduse=edit> <prompt=Selektionsfeld> <sort=4>")>
    <Display(Name:="Slektionsfeld", ShortName:="Slektionsfeld", Description:="fieldname from the table", Prompt:="Selektionsfeld", Order:=4,
             AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <EntityMemberMetadata("SelFieldName", Usage:=Usage.Data, MaxLength:=25)>
    <Editable(True)>
    <Browsable(True)>
    Public Property SelFieldName As String
        Get
            ' A blank name fails validation with ErrorMustSelectTableField; the metadata caps it
            ' at 25 characters.
            Return GetRowValue(Of String)("SelFieldName", "")
        End Get
        Set(value As String)
            SetRowValue(Of String)("SelFieldName", value)
        End Set
    End Property


    <DisplayName("Vergeichsoperator")>
    <Description("Feld: SelOperator. like =, , =, like,... <caption=Vergeichsoperator> <fielduse=edit> <prompt=Selektionsoperator> <sort=5>")>
    <Display(Name:="Vergeichsoperator", ShortName:="Vergeichsoperator", Description:="like =, , =, like,...", Prompt:="Selektionsoperator", Order:=5,
             AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <EntityMemberMetadata("SelOperator", Usage:=Usage.Data, MaxLength:=5)>
    <Editable(True)>
    <Browsable(True)>
    Public Property SelOperator As String
        Get
            ' Operator text of at most 5 characters according to the metadata; a blank value fails
            ' validation.
            Return GetRowValue(Of String)("SelOperator", "")
        End Get
        Set(value As String)
            SetRowValue(Of String)("SelOperator", value)
        End Set
    End Property


    <DisplayName("Vergleichswert")>
    <Description("Feld: SelReturnVal. Either a global var from the app or a entered value <caption=Vergleichswert> <fielduse=edit> <prompt=Rückgabewert> <sort=6>")>
    <Display(Name:="Vergleichswert", ShortName:="Vergleichswert", Description:="Either a global var from the app or a entered value", Prompt:="Rückgabewert", Order:=6,
             AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <EntityMemberMetadata("SelReturnVal", Usage:=Usage.Data, MaxLength:=25)>
    <Editable(True)>
    <Browsable(True)>
    Public Property SelReturnVal As String
        Get
            ' To pass validation, this must be non-blank and accepted by
            ' Manager.Variables.IsValidVariable.
            Return GetRowValue(Of String)("SelReturnVal", "")
        End Get
        Set(value As String)
            SetRowValue(Of String)("SelReturnVal", value)
        End Set
    End Property

    <DisplayName("Verknüpfungsoperator")>
    <Description("Feld: SelConnector. Connector between opeator AND or OR <caption=Verknüpfungsoperator> <fielduse=edit> <prompt=Verknüpfungsoperator> <sort=7>")>
    <Display(Name:="Verknüpfungsoperator", ShortName:="Verknüpfungsoperator", Description:="Connector between opeator AND or OR", Prompt:="Verknüpfungsoperator", Order:=7,
             AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <EntityMemberMetadata("SelConnector", Usage:=Usage.Data, MaxLength:=5)>
    <Editable(True)>
    <Browsable(True)>
    Public Property SelConnector As String
        Get
            ' Holds the connector to the next condition as free text of up to 5 characters;
            ' nothing in this class checks its content.
            Return GetRowValue(Of String)("SelConnector", "")
        End Get
        Set(value As String)
            SetRowValue(Of String)("SelConnector", value)
        End Set
    End Property


    <DisplayName("Aenderungsdatum")>
    <Description("Feld: DateEdited. <caption=Aenderungsdatum> <fielduse=view> <prompt=Aenderungsdatum> <sort=9>")>
    <Display(Name:="Aenderungsdatum", ShortName:="Aenderungsdatum", Prompt:="Aenderungsdatum", Order:=9,
             AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <EntityMemberMetadata("DateEdited", Usage:=Usage.Info)>
    <Editable(False)>
    <Browsable(True)>
    Public ReadOnly Property DateEdited As Date
        Get
            ' Falls back to midnight on 1 January 1900 when no edit date is stored.
            Return GetRowValue(Of Date)("DateEdited", New DateTime(1900, 1, 1, 0, 0, 0))
        End Get
    End Property


    <DisplayName("Erfasser")>
    <Description("Feld: UserEdited. <caption=Erfasser> <fielduse=view> <prompt=Erfasser> <sort=10>")>
    <Display(Name:="Erfasser", ShortName:="Erfasser", Prompt:="Erfasser", Order:=10,
             AutoGenerateField:=True, AutoGenerateFilter:=True)>
    <EntityMemberMetadata("UserEdited", Usage:=Usage.Info, MaxLength:=25)>
    <Editable(False)>
    <Browsable(True)>
    Public ReadOnly Property UserEdited As String
        Get
            ' Returns "sys" when no editor is recorded.
            Return GetRowValue(Of String)("UserEdited", "sys")
        End Get
    End Property
#End Region
#Region "Parent Objects"

#End Region

    <Obsolete("Bitte verwenden Sie ab sofort das Property ""Manager""!" & vbCrLf & "Please use the ""Manager"" property from now on!", False)>
    <Browsable(False)>
    <[ReadOnly](True)>
    Public ReadOnly Property ReportServerManager As ReportServerManager
        Get
            ' Alias that returns the same Manager; Obsolete with False only produces a warning.
            Return Me.Manager
        End Get
    End Property


#Region "application Properties"

    <Browsable(True)>
    <[ReadOnly](True)>
    Public ReadOnly Property Myself As ParamDetSelection
        Get
            ' Returns the instance itself, so a property path ending in Myself yields the whole
            ' selection.
            Return Me
        End Get
    End Property

#End Region


End Class
