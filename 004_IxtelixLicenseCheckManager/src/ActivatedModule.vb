Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports Ixtelix.Data
Imports Ixtelix.Data.Encryption

''' <summary>
''' Enthält die Definitionen und Eigenschaften für den Datensatz "def_ver"
''' </summary>
<DisplayName(""), Description("Tabelle: def_ver")>
<GridEditable(False)>
<EntityClassMetadata(TableName:="def_ver",
    DataTableName:="ActivatedModules",
    ConflictOption:=ConflictOption.OverwriteChanges,
    FilteringOnServer:=False)>
Public Class ActivatedModule :
    Inherits RowEncryption(Of LicCheckManager)
#Region " constructor "

    Public Sub New()
        ' Every new instance starts with this fixed Number. Assign Number after construction
        ' to store a different one.
        Me.Number = "141516"
    End Sub

#End Region ' constructor

#Region " SplitString "
    ''' <summary>
    ''' Gibt den Teil vom Key-String zurück
    ''' </summary>
    Public ReadOnly Property DeviceNameOnly As String
        Get
            ' Key is stored as "deviceName|userName", and segment 0 is the device name. A Key
            ' of "PC1|u1" gives "PC1", and a Key without "|" gives the whole Key.
            Return SplitString(Of String)(Me.Key, 0)
        End Get
    End Property

    ''' <summary>
    ''' Gibt den Teil vom Value-String zurück
    ''' </summary>
    Public ReadOnly Property DeviceIdOnly As String
        Get
            ' Value is stored as "deviceId|userId", and segment 0 is the device id.
            Return SplitString(Of String)(Me.Value, 0)
        End Get
    End Property

    ''' <summary>
    ''' Gibt den Teil vom Key-String zurück
    ''' </summary>
    Public ReadOnly Property UserNameOnly As String
        Get
            ' Segment 1 of Key. A Key without "|" gives Nothing, not an empty string.
            Return SplitString(Of String)(Me.Key, 1)
        End Get
    End Property

    ''' <summary>
    ''' Gibt den Teil vom Value-String zurück
    ''' </summary>
    Public ReadOnly Property UserIdOnly As String
        Get
            ' Segment 1 of Value. Gives Nothing when Value has no "|".
            Return SplitString(Of String)(Me.Value, 1)
        End Get
    End Property

    ''' <summary>
    ''' Gibt den Teil vom Code-String zurück
    ''' </summary>
    Public ReadOnly Property CodeOnly As Integer
        Get
            ' Code is stored as "code|active|count". For "12|True|3" this gives 12, and a
            ' non-numeric first segment gives 0 instead of an exception.
            Return SplitString(Of Integer)(Me.Code, 0)
        End Get
    End Property

    ''' <summary>
    ''' Gibt Status auf Aktivierung zurück
    ''' </summary>
    Public ReadOnly Property IsActive As Boolean
        Get
            ' Segment 1 of Code, converted to Boolean. A blank Code, or one with fewer than
            ' two segments, gives False.
            Return SplitString(Of Boolean)(Me.Code, 1)
        End Get
    End Property

    ''' <summary>
    ''' Gibt die Anzahl der aktiven Nutzer auf einem Device zurück
    ''' </summary>
    Public ReadOnly Property CountOfActivedModule As Integer
        Get
            ' Segment 2 of Code. Gives 0 when the segment is missing or not numeric; for
            ' "12|True|3" it gives 3.
            Return SplitString(Of Integer)(Me.Code, 2)
        End Get
    End Property
#End Region 'SplitString

    ''' <summary>
    ''' Gibt den Text zurück.
    ''' </summary>
    Public Overrides Function ToString() As String
        ' Lists and grids show the raw Key, for example "PC1|u1".
        Return Me.Key
    End Function

    ''' <summary>
    ''' Enthält Code zur Validierung der Eigenschaften Werte
    ''' </summary>
    ''' <remarks>
    ''' Innerhalb dieser Methode dürfen keine weiteren Eigenschaftswerte 
    ''' nachträglich geändert werden.
    ''' </remarks>
    Protected Overrides Function Validating() As Boolean
        ' Always accepts, because no property is checked here.
        Return True
    End Function

    ''' <summary>
    ''' Enthält Code zum Löschen abhängiger Daten (z.B. Referenztabellen)
    ''' </summary>
    Protected Overrides Function DeleteReferenceData() As Boolean
        ' Returns True without touching any other data.
        Return True
    End Function

    ''' <summary>
    ''' Enthält Code zum Speichern abhängiger Daten (z.B. Referenztabellen)
    ''' </summary>
    Protected Overrides Function SaveReferenceData() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Liefert den Teil an der Stelle <paramref name="index"/> eines mit "|" getrennten Strings
    ''' </summary>
    Private Function SplitString(Of T)(value As String, index As Integer) As T
        Dim result As T
        ' Blank or whitespace-only input yields the default of T: Nothing for String, 0 for
        ' Integer and False for Boolean.
        If String.IsNullOrWhiteSpace(value) Then
            result = Nothing
        Else
            ' Empty segments are kept, so "a||b" splits into three parts and part 1 is an
            ' empty string.
            Dim parts As String() = value.Split("|"c)
            ' A negative index, or one past the last part, also yields the default instead of
            ' throwing.
            If index >= 0 AndAlso index < parts.Length Then
                Dim part As Object = parts(index)
                If GetType(T) Is GetType(Integer) Then
                    Dim number As Integer
                    ' Integer is checked first so that a non-numeric part gives 0 rather than
                    ' failing in CType. Other types are converted without this check.
                    If Integer.TryParse(CStr(part), number) Then
                        result = CType(part, T)
                    Else
                        result = Nothing
                    End If
                Else
                    result = CType(part, T)
                End If
            Else
                result = Nothing
            End If
        End If
        Return result
    End Function

    ''' <summary>
    ''' Key value
    ''' </summary>
    <DisplayName("dver_key")> _
    <Description("Feld: dver_key. <sort=1>")> _
    <Display(AutoGenerateField:=True, AutoGenerateFilter:=True)> _
    <EntityMemberMetadata(FieldName:="dver_key", Usage:=Usage.None, MaxLength:=250, IsPrimaryKey:=True, IsUnique:=True)> _
    <Editable(True)> _
    <Browsable(True)> _
    Public Property Key() As String
        Get
            Return GetRowValue("Key", "")
        End Get
        Set(value As String)
            SetRowValue("Key", value)
        End Set
    End Property

    ''' <summary>
    ''' Eindeutige Seriennr.
    ''' </summary>
    <DisplayName("dver_num")> _
    <Description("Feld: dver_num. <sort=2>")> _
    <Display(AutoGenerateField:=True, AutoGenerateFilter:=True)> _
    <EntityMemberMetadata(FieldName:="dver_num", Usage:=Usage.None, MaxLength:=20)> _
    <Editable(True)> _
    <Browsable(True)> _
    Public Property Number() As String
        Get
            Return GetRowValue("Number", "")
        End Get
        Set(value As String)
            SetRowValue("Number", value)
        End Set
    End Property

    ''' <summary>
    ''' Bezeichnung
    ''' </summary>
    <DisplayName("dver_bez")> _
    <Description("Feld: dver_bez. <sort=3>")> _
    <Display(AutoGenerateField:=True, AutoGenerateFilter:=True)> _
    <EntityMemberMetadata(FieldName:="dver_bez", Usage:=Usage.None, MaxLength:=250)> _
    <Editable(True)> _
    <Browsable(True)> _
    Public Property Value() As String
        Get
            Return GetRowValue("Value", "")
        End Get
        Set(value As String)
            SetRowValue("Value", value)
        End Set
    End Property

    ''' <summary>
    ''' Interne Lizenznr.
    ''' </summary>
    <DisplayName("dver_cod")> _
    <Description("Feld: dver_cod. <sort=4>")> _
    <Display(AutoGenerateField:=True, AutoGenerateFilter:=True)> _
    <EntityMemberMetadata(FieldName:="dver_cod", Usage:=Usage.None, MaxLength:=250)> _
    <Editable(True)> _
    <Browsable(True)> _
    Public Property Code() As String
        Get
            Return GetRowValue("Code", "")
        End Get
        Set(value As String)
            SetRowValue("Code", value)
        End Set
    End Property

    ''' <summary>
    ''' Zugehörige der Manager
    ''' </summary>
    <Obsolete("Bitte verwenden Sie ab sofort das Property ""Manager""!" & vbNewLine &
              "Please use the ""Manager"" property from now on!", False)>
    <Browsable(False)>
    <[ReadOnly](True)>
    Public ReadOnly Property LicCheckManager() As LicCheckManager
        Get
            Return Me.Manager
        End Get
    End Property

    <Browsable(True)> _
    <[ReadOnly](True)> _
    Public ReadOnly Property Myself As ActivatedModule
        Get
            Return Me
        End Get
    End Property

End Class
