' Maps table def_ver to a collection, RegisteredLicenses, and its row type, RegisteredLicense,
' whose properties read and write named row values through GetRowValue and SetRowValue. The
' collection's constructors only forward a manager plus either a filter and sort or a
' list-producing function and source list to the TableEncryption base, and its lookups scan the
' loaded items in memory. On the row, the dver_cod column behind DateRegistered holds two values
' joined as "custKey|True" or "custKey|False". DecryptedCustKey and DecryptedIsDemo each split
' that text at its first "|" and rebuild it, so either part can be changed without losing the
' other.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports Ixtelix.Data, Ixtelix.Data.Encryption.DataRowObjectEncryption

<DisplayName("")>
<Description("Tabelle: def_ver")>
<GridEditable(False)>
<EntityClassMetadata(TableName:="def_ver", DataTableName:="RegisteredLicenses", ConflictOption:=ConflictOption.OverwriteChanges, FilteringOnServer:=False)>
Public Class RegisteredLicenses
  Inherits TableEncryption(Of RegisteredLicense, LicCheckManager)

  Friend Sub New(manager As LicCheckManager)
    MyBase.New(manager)
  End Sub

  Friend Sub New(manager As LicCheckManager, noLoadData As Boolean)
    MyBase.New(manager, noLoadData)
  End Sub

  ''' <summary>
  ''' Passes Nothing as the list function, so the rows are selected by filterExpression and sort;
  ''' the single-filter overload below sends an empty sort.
  ''' </summary>
  Friend Sub New(manager As LicCheckManager, filterExpression As String, sort As String)
    MyBase.New(manager, Nothing, filterExpression, sort)
  End Sub

  Friend Sub New(manager As LicCheckManager, filterExpression As String)
    MyBase.New(manager, Nothing, filterExpression, "")
  End Sub

  Friend Sub New(manager As LicCheckManager, getList As Func(Of IEnumerable(Of RegisteredLicense)), sort As String, sourceList As RegisteredLicenses)
    MyBase.New(manager, getList, sort, sourceList)
  End Sub

  Friend Sub New(manager As LicCheckManager, getList As Func(Of IEnumerable(Of RegisteredLicense)), sourceList As RegisteredLicenses)
    MyBase.New(manager, getList, "", sourceList)
  End Sub

  ''' <summary>
  ''' Obsolete alias for the base Manager; with IsError False, uses only produce a compiler warning,
  ''' and Browsable(False) keeps it out of property grids.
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
  ''' Linear scan over the loaded rows comparing Key with Object.Equals, which for strings is
  ''' ordinal and case-sensitive; returns Nothing when the collection is empty or no row matches.
  ''' </summary>
  Public Function ItemByPk(key As String) As RegisteredLicense
    Return If(Count <= 0, Nothing, Me.Where(Function(itm) Object.Equals(itm.Key, key)).FirstOrDefault())
  End Function

  ''' <summary>
  ''' Matches on Key exactly as ItemByPk does, returning the first hit or Nothing.
  ''' </summary>
  Public Function ItemByUk(key As String) As RegisteredLicense
    Return If(Count <= 0, Nothing, Me.Where(Function(itm) Object.Equals(itm.Key, key)).FirstOrDefault())
  End Function

  ''' <summary>
  ''' Default indexer: compares LicenseRefNumber case-insensitively under the current culture, so
  ''' licenses("ab12") finds a row stored as "AB12"; the first match wins and an empty collection
  ''' gives Nothing.
  ''' </summary>
  Default Public ReadOnly Property ItemByLicenseRefNumber(val As String) As RegisteredLicense
    Get
      Return If(Count = 0, Nothing, Me.FirstOrDefault(Function(itm) String.Equals(itm.LicenseRefNumber, val, StringComparison.CurrentCultureIgnoreCase)))
    End Get
  End Property

End Class

<DisplayName("")>
<Description("Tabelle: def_ver")>
<GridEditable(False)>
<EntityClassMetadata(TableName:="def_ver", DataTableName:="RegisteredLicenses", ConflictOption:=ConflictOption.OverwriteChanges, FilteringOnServer:=False)>
Public Class RegisteredLicense
  Inherits RowEncryption(Of LicCheckManager)

  <DisplayName("dver_key")>
  <Description("Feld: dver_key. <sort=1>")>
  <Display(Description:="db_version", AutoGenerateField:=True, AutoGenerateFilter:=True)>
  <EntityMemberMetadata(FieldName:="dver_key", Usage:=Usage.Edit, MaxLength:=250, IsPrimaryKey:=True, IsUnique:=True)>
  <Editable(True)>
  <Browsable(True)>
  Public Property Key As String
    Get
      Return GetRowValue(Of String)("Key", "")
    End Get
    Set(value As String)
      MyBase.SetRowValue(Of String)("Key", value)
    End Set
  End Property

  <DisplayName("dver_num")>
  <Description("Feld: dver_num. <sort=2>")>
  <Display(Description:="UG 5.5.97", AutoGenerateField:=True, AutoGenerateFilter:=True)>
  <EntityMemberMetadata(FieldName:="dver_num", Usage:=Usage.Edit, MaxLength:=20)>
  <Editable(True)>
  <Browsable(True)>
  Public Property Number As String
    Get
      Return GetRowValue(Of String)("Number", "")
    End Get
    Set(value As String)
      MyBase.SetRowValue(Of String)("Number", value)
    End Set
  End Property

  <DisplayName("dver_bez")>
  <Description("Feld: dver_bez. <sort=3>")>
  <Display(Description:="Beta", AutoGenerateField:=True, AutoGenerateFilter:=True)>
  <EntityMemberMetadata(FieldName:="dver_bez", Usage:=Usage.Edit, MaxLength:=250)>
  <Editable(True)>
  <Browsable(True)>
  Public Property LicenseRefNumber As String
    Get
      Return GetRowValue(Of String)("LicenseRefNumber", "")
    End Get
    Set(value As String)
      MyBase.SetRowValue(Of String)("LicenseRefNumber", value)
    End Set
  End Property

  <DisplayName("dver_cod")>
  <Description("Feld: dver_cod. <sort=4>")>
  <Display(AutoGenerateField:=True, AutoGenerateFilter:=True)>
  <EntityMemberMetadata(FieldName:="dver_cod", Usage:=Usage.Edit, MaxLength:=250)>
  <Editable(True)>
  <Browsable(True)>
  Public Property DateRegistered As String
    Get
      Return GetRowValue(Of String)("DateRegistered", "")
    End Get
    Set(value As String)
      MyBase.SetRowValue(Of String)("DateRegistered", value)
    End Set
  End Property

  <Obsolete("Bitte verwenden Sie ab sofort das Property ""Manager""!" & vbCrLf & "Please use the ""Manager"" property from now on!", False)>
  <Browsable(False)>
  <[ReadOnly](True)>
  Public ReadOnly Property LicCheckManager As LicCheckManager
    Get
      Return MyBase.Manager
    End Get
  End Property

  <Browsable(True)>
  <[ReadOnly](True)>
  Public ReadOnly Property Myself As RegisteredLicense
    Get
      Return Me
    End Get
  End Property

  ''' <summary>
  ''' Every new row starts with the same fixed Number and Key; because Key is the primary key, rows
  ''' created this way share it until Key is reassigned.
  ''' </summary>
  Public Sub New()
    Number = "80001"
    Key = "Reg_License"
  End Sub

  ''' <summary>
  ''' Order matters: DateRegistered is set to custKey before DecryptedIsDemo, whose setter reads it,
  ''' keeps the part before the first "|" and appends the flag; custKey "C7" with isDemoLicense True
  ''' stores "C7|True".
  ''' </summary>
  Public Sub New(licRefNumber As String, custKey As String, isDemoLicense As Boolean)
    Me.New()
    Me.LicenseRefNumber = licRefNumber
    Me.DateRegistered = custKey
    Me.DecryptedIsDemo = isDemoLicense
  End Sub

  ''' <summary>
  ''' Getter returns the text before the first "|" ("C7|True" gives "C7", "C7" gives "C7"). Setter
  ''' keeps everything from that "|" on, or "|False" when there is none, so setting "D9" on
  ''' "C7|True" stores "D9|True" and on "C7" stores "D9|False".
  ''' </summary>
  Public Property DecryptedCustKey As String
    Get
      Dim lResult = DateRegistered
      Dim pos = lResult.IndexOf("|")

      If pos <> -1 Then
        lResult = lResult.Substring(0, pos)
      End If
      Return lResult
    End Get
    Set(value As String)
      Dim lResult = "|False"
      Dim pos = DateRegistered.IndexOf("|")
      If pos <> -1 Then
        lResult = DateRegistered.Substring(pos)
      End If
      DateRegistered = value & lResult

      OnPropertyChanged("DecryptedCustKey")
    End Set
  End Property

  ''' <summary>
  ''' Getter is True only when the whole text after the first "|" equals "True" ignoring case:
  ''' "C7|true" gives True, while "C7" or "C7|True|x" give False. Setter replaces everything from
  ''' the first "|" with "|" plus Boolean.ToString, so "C7|x" becomes "C7|False".
  ''' </summary>
  Public Property DecryptedIsDemo As Boolean
    Get
      Dim lResult = False
      Dim pos = DateRegistered.IndexOf("|")
      If pos <> -1 Then
        lResult = DateRegistered.Substring(pos + 1).Equals("True", StringComparison.CurrentCultureIgnoreCase)
      End If
      Return lResult
    End Get
    Set(value As Boolean)
      Dim lResult = DateRegistered
      Dim pos = lResult.IndexOf("|")
      If pos <> -1 Then
        lResult = lResult.Substring(0, pos)
      End If
      DateRegistered = lResult & "|" & value.ToString
      OnPropertyChanged("DecryptedIsDemo")
    End Set
  End Property

  Public Overrides Function ToString() As String
    Return Key
  End Function

  ''' <summary>
  ''' Returns True with no checks; the two overrides below likewise report success without touching
  ''' other data.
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
End Class
