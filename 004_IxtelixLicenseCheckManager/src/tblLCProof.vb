' Maps table tblLCProof to LCProof rows and the LCProofs collection. Per its description, each row
' is one protocol entry of a device and its Windows or application login signing on or off, with
' the database profile, name and server, the licensed module number, an entry type and a result
' text. Every column property goes through GetRowValue with a typed default and SetRowValue on the
' DataRowObject base. The attributes carry captions, prompts, sort order, mandatory flags and
' maximum lengths for generated grids and filters. LCProofs forwards its constructors to the Table
' base and adds a lookup by the Guid key.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports Ixtelix.Data
Imports Ixtelix.Data.Core

<DisplayName("")>
<Description("Tabelle: tblLCProof. Table for protocoll of sign on and sign off users for license checking")>
<GridEditable(True)>
<EntityClassMetadata(TableName:="tblLCProof", DataTableName:="LCProof", ConflictOption:=ConflictOption.OverwriteChanges, FilteringOnServer:=False)>
Public Class LCProof
  Inherits DataRowObject(Of LicCheckManager)

  ''' <summary>
  ''' Uses DeviceName as the display text, so an entry without a device name shows the getter's
  ''' empty-string default.
  ''' </summary>
  Public Overrides Function ToString() As String
    Return DeviceName
  End Function

  ''' <summary>
  ''' Returns True with no checks, so the mandatory-field rules exist only as attributes on the
  ''' properties; the two overrides below report success without saving or deleting other data.
  ''' </summary>
  Protected Overrides Function Validating() As Boolean
    Return True
  End Function

  Protected Overrides Function DeleteReferenceData() As Boolean
    Return True
  End Function

  Protected Overrides Function SaveReferenceData() As Boolean
    Return True
  End Function

  ''' <summary>
  ''' Primary key with no setter, so code here can read but never assign it; unlike the other
  ''' columns, no default is passed to GetRowValue. It is hidden and excluded from search and
  ''' filters.
  ''' </summary>
  <DisplayName("Key")>
  <Description("Feld: Key. <caption=Key> <fielduse=hidden> <prompt=Key> <nosearch> <nofilter> <sort=1>")>
  <Display(Name:="Key", ShortName:="Key", Prompt:="Key", Order:=1, AutoGenerateField:=False, AutoGenerateFilter:=False)>
  <EntityMemberMetadata(FieldName:="Key", Usage:=Usage.Hidden, NoSearch:=True, NoFilter:=True, IsPrimaryKey:=True)>
  <Editable(True)>
  <Browsable(True)>
  Public ReadOnly Property Key As Guid
    Get
      Return MyBase.GetRowValue(Of Guid)("Key")
    End Get
  End Property

  ''' <summary>
  ''' Required, Usage.Mandatory and MaxLength 50 together mark the device name as mandatory text of
  ''' at most 50 characters; the getter's default is an empty string.
  ''' </summary>
  <DisplayName("Systemname")>
  <Description("Feld: DeviceName. Name of the device <caption=Systemname> <fielduse=mand> <prompt=Name des Arbeitsplatzes> <sort=2>")>
  <Display(Name:="Systemname", Description:="Name of the device", ShortName:="Systemname", Prompt:="Name des Arbeitsplatzes", Order:=2, AutoGenerateField:=True, AutoGenerateFilter:=True)>
  <EntityMemberMetadata(FieldName:="DeviceName", Usage:=Usage.Mandatory, MaxLength:=50)>
  <Editable(True)>
  <Required>
  <Browsable(True)>
  Public Property DeviceName As String
    Get
      Return GetRowValue(Of String)("DeviceName", "")
    End Get
    Set(value As String)
      MyBase.SetRowValue(Of String)("DeviceName", value)
    End Set
  End Property

  ''' <summary>
  ''' Same constraints as DeviceName: mandatory, at most 50 characters, empty-string default.
  ''' </summary>
  <DisplayName("System-ID")>
  <Description("Feld: DeviceID. ID of the device <caption=System-ID> <fielduse=mand> <prompt=ID des Arbeitsplatzes> <sort=3>")>
  <Display(Name:="System-ID", Description:="ID of the device", ShortName:="System-ID", Prompt:="ID des Arbeitsplatzes", Order:=3, AutoGenerateField:=True, AutoGenerateFilter:=True)>
  <EntityMemberMetadata(FieldName:="DeviceID", Usage:=Usage.Mandatory, MaxLength:=50)>
  <Editable(True)>
  <Required>
  <Browsable(True)>
  Public Property DeviceID As String
    Get
      Return GetRowValue(Of String)("DeviceID", "")
    End Get
    Set(value As String)
      MyBase.SetRowValue(Of String)("DeviceID", value)
    End Set
  End Property

  ''' <summary>
  ''' Mandatory with MaxLength 50, the third required column after DeviceName and DeviceID.
  ''' </summary>
  <DisplayName("Windows Login")>
  <Description("Feld: WindowsLogin. Name of the deviceWindows Login <caption=Windows Login> <fielduse=mand> <prompt=Name des Windows Login> <sort=4>")>
  <Display(Name:="Windows Login", Description:="Name of the deviceWindows Login", ShortName:="Windows Login", Prompt:="Name des Windows Login", Order:=4, AutoGenerateField:=True, AutoGenerateFilter:=True)>
  <EntityMemberMetadata(FieldName:="WindowsLogin", Usage:=Usage.Mandatory, MaxLength:=50)>
  <Editable(True)>
  <Required>
  <Browsable(True)>
  Public Property WindowsLogin As String
    Get
      Return GetRowValue(Of String)("WindowsLogin", "")
    End Get
    Set(value As String)
      MyBase.SetRowValue(Of String)("WindowsLogin", value)
    End Set
  End Property

  ''' <summary>
  ''' Optional (Usage.Edit, no Required), since the description allows for no application login; the
  ''' getter's default is an empty string.
  ''' </summary>
  <DisplayName("Applikationslogin")>
  <Description("Feld: APPLogin. Name of the Application Login if available <caption=Applikationslogin> <fielduse=edit> <prompt=Name des Appliaktionslogin> <sort=5>")>
  <Display(Name:="Applikationslogin", Description:="Name of the Application Login if available", ShortName:="Applikationslogin", Prompt:="Name des Appliaktionslogin", Order:=5, AutoGenerateField:=True, AutoGenerateFilter:=True)>
  <EntityMemberMetadata(FieldName:="APPLogin", Usage:=Usage.Edit, MaxLength:=50)>
  <Editable(True)>
  <Browsable(True)>
  Public Property APPLogin As String
    Get
      Return GetRowValue(Of String)("APPLogin", "")
    End Get
    Set(value As String)
      MyBase.SetRowValue(Of String)("APPLogin", value)
    End Set
  End Property

  <DisplayName("IP4-Adressen")>
  <Description("Feld: IP4Adress. IP 4 adress of pc <caption=IP4-Adressen> <fielduse=edit> <prompt=IP4 Adresse> <sort=6>")>
  <Display(Name:="IP4-Adressen", Description:="IP 4 adress of pc", ShortName:="IP4-Adressen", Prompt:="IP4 Adresse", Order:=6, AutoGenerateField:=True, AutoGenerateFilter:=True)>
  <EntityMemberMetadata(FieldName:="IP4Adress", Usage:=Usage.Edit, MaxLength:=15)>
  <Editable(True)>
  <Browsable(True)>
  Public Property IP4Adress As String
    Get
      Return GetRowValue(Of String)("IP4Adress", "")
    End Get
    Set(value As String)
      MyBase.SetRowValue(Of String)("IP4Adress", value)
    End Set
  End Property

  ''' <summary>
  ''' Allows 50 characters, enough for the 39-character full IPv6 form of eight four-digit groups
  ''' joined by seven colons.
  ''' </summary>
  <DisplayName("IP6-Adressen")>
  <Description("Feld: IP6Adress. IP 6 adress of pc <caption=IP6-Adressen> <fielduse=edit> <prompt=IP6 Adresse> <sort=7>")>
  <Display(Name:="IP6-Adressen", Description:="IP 6 adress of pc", ShortName:="IP6-Adressen", Prompt:="IP6 Adresse", Order:=7, AutoGenerateField:=True, AutoGenerateFilter:=True)>
  <EntityMemberMetadata(FieldName:="IP6Adress", Usage:=Usage.Edit, MaxLength:=50)>
  <Editable(True)>
  <Browsable(True)>
  Public Property IP6Adress As String
    Get
      Return GetRowValue(Of String)("IP6Adress", "")
    End Get
    Set(value As String)
      MyBase.SetRowValue(Of String)("IP6Adress", value)
    End Set
  End Property

  ''' <summary>
  ''' True records a sign-on and False a sign-off; with a getter default of False, a missing value
  ''' reads as a sign-off.
  ''' </summary>
  <DisplayName("Sign On/off")>
  <Description("Feld: SignOnOff. true sign on; false sign off <caption=Sign On/off> <fielduse=edit> <prompt=True für Einlogen - False für Ausloggen> <sort=8>")>
  <Display(Name:="Sign On/off", Description:="true sign on; false sign off", ShortName:="Sign On/off", Prompt:="True für Einlogen - False für Ausloggen", Order:=8, AutoGenerateField:=True, AutoGenerateFilter:=True)>
  <EntityMemberMetadata(FieldName:="SignOnOff", Usage:=Usage.Edit)>
  <Editable(True)>
  <Browsable(True)>
  Public Property SignOnOff As Boolean
    Get
      Return GetRowValue(Of Boolean)("SignOnOff", False)
    End Get
    Set(value As Boolean)
      MyBase.SetRowValue(Of Boolean)("SignOnOff", value)
    End Set
  End Property

  ''' <summary>
  ''' The getter's default is 1 January 1900 at midnight, not DateTime.MinValue, so a check for an
  ''' unset time must compare against that value.
  ''' </summary>
  <DisplayName("An/Abmeldezeit")>
  <Description("Feld: SignOnOffTime. sign on/off time IP 4 adress of pc <caption=An/Abmeldezeit> <fielduse=edit> <prompt=An- Abmeldezeit> <sort=9>")>
  <Display(Name:="An/Abmeldezeit", Description:="sign on/off time IP 4 adress of pc", ShortName:="An/Abmeldezeit", Prompt:="An- Abmeldezeit", Order:=9, AutoGenerateField:=True, AutoGenerateFilter:=True)>
  <EntityMemberMetadata(FieldName:="SignOnOffTime", Usage:=Usage.Edit)>
  <Editable(True)>
  <Browsable(True)>
  Public Property SignOnOffTime As DateTime
    Get
      Return GetRowValue(Of DateTime)("SignOnOffTime", New DateTime(1900, 1, 1, 0, 0, 0))
    End Get
    Set(value As DateTime)
      MyBase.SetRowValue(Of DateTime)("SignOnOffTime", value)
    End Set
  End Property

  ''' <summary>
  ''' Integer module number with a getter default of 0.
  ''' </summary>
  <DisplayName("Lizenzmodulnummer")>
  <Description("Feld: LicensedModuleNbr. Number of License module <caption=Lizenzmodulnummer> <fielduse=edit> <prompt=Numemr des Lizenzmoduls> <sort=10>")>
  <Display(Name:="Lizenzmodulnummer", Description:="Number of License module", ShortName:="Lizenzmodulnummer", Prompt:="Numemr des Lizenzmoduls", Order:=10, AutoGenerateField:=True, AutoGenerateFilter:=True)>
  <EntityMemberMetadata(FieldName:="LicensedModuleNbr", Usage:=Usage.Edit)>
  <Editable(True)>
  <Browsable(True)>
  Public Property LicensedModuleNbr As Integer
    Get
      Return GetRowValue(Of Integer)("LicensedModuleNbr", 0)
    End Get
    Set(value As Integer)
      MyBase.SetRowValue(Of Integer)("LicensedModuleNbr", value)
    End Set
  End Property

  ''' <summary>
  ''' DBProfile, DBName and DBServerName each hold optional text of up to 50 characters with an
  ''' empty-string default.
  ''' </summary>
  <DisplayName("Datenbankprofilname")>
  <Description("Feld: DBProfile. Name of DB Profile <caption=Datenbankprofilname> <fielduse=edit> <prompt=Name des Datenbankprofils> <sort=11>")>
  <Display(Name:="Datenbankprofilname", Description:="Name of DB Profile", ShortName:="Datenbankprofilname", Prompt:="Name des Datenbankprofils", Order:=11, AutoGenerateField:=True, AutoGenerateFilter:=True)>
  <EntityMemberMetadata(FieldName:="DBProfile", Usage:=Usage.Edit, MaxLength:=50)>
  <Editable(True)>
  <Browsable(True)>
  Public Property DBProfile As String
    Get
      Return GetRowValue(Of String)("DBProfile", "")
    End Get
    Set(value As String)
      MyBase.SetRowValue(Of String)("DBProfile", value)
    End Set
  End Property

  <DisplayName("Datenbankname")>
  <Description("Feld: DBName. Name of Database <caption=Datenbankname> <fielduse=edit> <prompt=Name der Datenbank> <sort=12>")>
  <Display(Name:="Datenbankname", Description:="Name of Database", ShortName:="Datenbankname", Prompt:="Name der Datenbank", Order:=12, AutoGenerateField:=True, AutoGenerateFilter:=True)>
  <EntityMemberMetadata(FieldName:="DBName", Usage:=Usage.Edit, MaxLength:=50)>
  <Editable(True)>
  <Browsable(True)>
  Public Property DBName As String
    Get
      Return GetRowValue(Of String)("DBName", "")
    End Get
    Set(value As String)
      MyBase.SetRowValue(Of String)("DBName", value)
    End Set
  End Property

  <DisplayName("Datenbanknameservername")>
  <Description("Feld: DBServerName. Name of Database server <caption=Datenbanknameservername> <fielduse=edit> <prompt=Name des Datenbankservers> <sort=13>")>
  <Display(Name:="Datenbanknameservername", Description:="Name of Database server", ShortName:="Datenbanknameservername", Prompt:="Name des Datenbankservers", Order:=13, AutoGenerateField:=True, AutoGenerateFilter:=True)>
  <EntityMemberMetadata(FieldName:="DBServerName", Usage:=Usage.Edit, MaxLength:=50)>
  <Editable(True)>
  <Browsable(True)>
  Public Property DBServerName As String
    Get
      Return GetRowValue(Of String)("DBServerName", "")
    End Get
    Set(value As String)
      MyBase.SetRowValue(Of String)("DBServerName", value)
    End Set
  End Property

  ''' <summary>
  ''' The prompt lists codes 1 Normal, 2 Info, 3 Warning and 4 Misuse; the getter's default of 0
  ''' lies outside that list, and no range is enforced here.
  ''' </summary>
  <DisplayName("Eintragungstyp")>
  <Description("Feld: EntryType. type of entry <caption=Eintragungstyp> <fielduse=edit> <prompt=Type des Eintrage 1=Normal; 2=Info; 3=Warnung; 4=Misbrauch> <sort=14>")>
  <Display(Name:="Eintragungstyp", Description:="type of entry", ShortName:="Eintragungstyp", Prompt:="Type des Eintrage 1=Normal; 2=Info; 3=Warnung; 4=Misbrauch", Order:=14, AutoGenerateField:=True, AutoGenerateFilter:=True)>
  <EntityMemberMetadata(FieldName:="EntryType", Usage:=Usage.Edit)>
  <Editable(True)>
  <Browsable(True)>
  Public Property EntryType As Integer
    Get
      Return GetRowValue(Of Integer)("EntryType", 0)
    End Get
    Set(value As Integer)
      MyBase.SetRowValue(Of Integer)("EntryType", value)
    End Set
  End Property

  ''' <summary>
  ''' MaxLength 5000 allows long check results; per the description, the text matters mostly for
  ''' entry types 2 to 4.
  ''' </summary>
  <DisplayName("Protokolltext")>
  <Description("Feld: CheckingText. text for entry speccially for 2-4 <caption=Protokolltext> <fielduse=edit> <prompt=Text zu Protokolleintrag mit Prüfungsergebnis> <sort=15>")>
  <Display(Name:="Protokolltext", Description:="text for entry speccially for 2-4", ShortName:="Protokolltext", Prompt:="Text zu Protokolleintrag mit Prüfungsergebnis", Order:=15, AutoGenerateField:=True, AutoGenerateFilter:=True)>
  <EntityMemberMetadata(FieldName:="CheckingText", Usage:=Usage.Edit, MaxLength:=5000)>
  <Editable(True)>
  <Browsable(True)>
  Public Property CheckingText As String
    Get
      Return GetRowValue(Of String)("CheckingText", "")
    End Get
    Set(value As String)
      MyBase.SetRowValue(Of String)("CheckingText", value)
    End Set
  End Property

  ''' <summary>
  ''' Edit stamp with the same 1 January 1900 default as SignOnOffTime; nothing in this class sets
  ''' it or UserEdited, which is limited to 25 characters.
  ''' </summary>
  <DisplayName("DateEdited")>
  <Description("Feld: DateEdited. <sort=16>")>
  <Display(Order:=16, AutoGenerateField:=True, AutoGenerateFilter:=True)>
  <EntityMemberMetadata(FieldName:="DateEdited", Usage:=Usage.Edit)>
  <Editable(True)>
  <Browsable(True)>
  Public Property DateEdited As DateTime
    Get
      Return GetRowValue(Of DateTime)("DateEdited", New DateTime(1900, 1, 1, 0, 0, 0))
    End Get
    Set(value As DateTime)
      MyBase.SetRowValue(Of DateTime)("DateEdited", value)
    End Set
  End Property

  <DisplayName("UserEdited")>
  <Description("Feld: UserEdited. <sort=17>")>
  <Display(Order:=17, AutoGenerateField:=True, AutoGenerateFilter:=True)>
  <EntityMemberMetadata(FieldName:="UserEdited", Usage:=Usage.Edit, MaxLength:=25)>
  <Editable(True)>
  <Browsable(True)>
  Public Property UserEdited As String
    Get
      Return GetRowValue(Of String)("UserEdited", "")
    End Get
    Set(value As String)
      MyBase.SetRowValue(Of String)("UserEdited", value)
    End Set
  End Property

  ''' <summary>
  ''' With IsError False, Obsolete only turns uses into a compiler warning, and Browsable(False)
  ''' keeps this alias for the base Manager out of property grids.
  ''' </summary>
  <Obsolete("Bitte verwenden Sie ab sofort das Property ""Manager""!" & vbCrLf & "Please use the ""Manager"" property from now on!", False)>
  <Browsable(False)>
  <[ReadOnly](True)>
  Public ReadOnly Property LicCheckManager As LicCheckManager
    Get
      Return MyBase.Manager
    End Get
  End Property

  ''' <summary>
  ''' Returns the row itself, so a data binding or grid column can reach the whole object through a
  ''' property path.
  ''' </summary>
  <Browsable(True)>
  <[ReadOnly](True)>
  Public ReadOnly Property Myself As LCProof
    Get
      Return Me
    End Get
  End Property

End Class

''' <summary>
''' Repeats the class attributes of LCProof so the collection maps to the same table tblLCProof and
''' data table name LCProof.
''' </summary>
<DisplayName("")>
<Description("Tabelle: tblLCProof. Table for protocoll of sign on and sign off users for license checking")>
<GridEditable(True)>
<EntityClassMetadata(TableName:="tblLCProof", DataTableName:="LCProof", ConflictOption:=ConflictOption.OverwriteChanges, FilteringOnServer:=False)>
Public Class LCProofs
  Inherits Table(Of LCProof, LicCheckManager)

  ''' <summary>
  ''' Forwards only the manager to the Table base; the overload below adds the noLoadData flag.
  ''' </summary>
  Friend Sub New(manager As LicCheckManager)
    MyBase.New(manager)
  End Sub

  Friend Sub New(manager As LicCheckManager, noLoadData As Boolean)
    MyBase.New(manager, noLoadData)
  End Sub

  ''' <summary>
  ''' Filter-based constructors send Nothing as the list function; the one-argument form uses an
  ''' empty sort string.
  ''' </summary>
  Friend Sub New(manager As LicCheckManager, filterExpression As String, sort As String)
    MyBase.New(manager, Nothing, filterExpression, sort)
  End Sub

  Friend Sub New(manager As LicCheckManager, filterExpression As String)
    MyBase.New(manager, Nothing, filterExpression, "")
  End Sub

  ''' <summary>
  ''' List-based constructors pass a function producing the rows plus the source collection; the
  ''' shorter form sends an empty sort.
  ''' </summary>
  Friend Sub New(manager As LicCheckManager, getList As Func(Of IEnumerable(Of LCProof)), sort As String, sourceList As LCProofs)
    MyBase.New(manager, getList, sort, sourceList)
  End Sub

  Friend Sub New(manager As LicCheckManager, getList As Func(Of IEnumerable(Of LCProof)), sourceList As LCProofs)
    MyBase.New(manager, getList, "", sourceList)
  End Sub

  ''' <summary>
  ''' Same obsolete alias as on LCProof, returning the collection's Manager.
  ''' </summary>
  <Obsolete("Bitte verwenden Sie ab sofort das Property ""Manager""!" & vbCrLf & "Please use the ""Manager"" property from now on!", False)>
  <Browsable(False)>
  <[ReadOnly](True)>
  Public ReadOnly Property LicCheckManager As LicCheckManager
    Get
      Return MyBase.Manager
    End Get
  End Property

  ''' <summary>
  ''' Linear scan comparing the Guid Key through Object.Equals, which boxes both values and compares
  ''' them by value; returns Nothing when the collection is empty or no row matches.
  ''' </summary>
  Public Function ItemByPk(key As Guid) As LCProof
    Return If(Count <= 0, Nothing, Me.Where(Function(itm) Object.Equals(itm.Key, key)).FirstOrDefault())
  End Function

End Class
