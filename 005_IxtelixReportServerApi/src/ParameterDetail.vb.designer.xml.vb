' Maps each column of the tblASParameterDetails row to a typed property that reads and writes the
' row by column name through the base class methods GetRowValue and SetRowValue. The key strings
' all come from NameOf, so each equals its property name, which here matches the FieldName in the
' property's EntityMemberMetadata; renaming a property alone would break that match. Getters other
' than Key pass a second argument as the column's default. The attributes supply the metadata for
' generated grids and forms: captions, prompts, display order, usage, maximum lengths and the key
' relation to tblASParameters. Key, DateEdited and UserEdited have no setter, so code can only
' read them here.
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations

Imports Ixtelix.Data

Partial Public Class ParameterDetail


#Region "Columns"

  ''' <summary>Feld: Key. </summary>
  <Editable(True),
  Browsable(False),
  DisplayName("Key"),
  Description("Feld: Key. <caption=Key> <fielduse=hidden> <prompt=> <sort=1>"),
  Display(Name:="Key", ShortName:="Key", Order:=1, AutoGenerateField:=False, AutoGenerateFilter:=False),
  EntityMemberMetadata(FieldName:="Key", Usage:=Usage.Keyinvisible, NoSearch:=True, NoFilter:=True, IsPrimaryKey:=True)>
  Public ReadOnly Property Key As System.Guid
    Get
      ' Key is the primary key and has no setter, so it cannot be changed through this object;
      ' unlike the other getters it passes no default value.
      Return GetRowValue(Of System.Guid)(NameOf(Key))
    End Get

  End Property

  ''' <summary>Feld: ParamKey. </summary>
  <Editable(False),
  Browsable(False),
  DisplayName("Parameter"),
  Description("Feld: ParamKey. <caption=Parameter> <fielduse=hidden> <prompt=> <sort=2>"),
  Display(Name:="Parameter", ShortName:="Parameter", AutoGenerateField:=False, AutoGenerateFilter:=False),
  EntityMemberMetadata(FieldName:="ParamKey", Usage:=Usage.Keyinvisible, NoSearch:=True, NoFilter:=True, IsForeignKey:=True, PkTableName:="tblASParameters", PkFieldName:="Key")>
  Public Property ParamKey As System.Guid
    Get
      ' ParamKey is the foreign key to Key in tblASParameters and links this detail to its owning
      ' parameter; it is marked not editable for generated forms but still has a setter for code.
      Return GetRowValue(Of System.Guid)(NameOf(ParamKey))
    End Get

    Set(value As System.Guid)
      ' The third argument passes the name of the related Param property together with the new
      ' key, tying a key change to that property as well.
      SetRowValue(Of System.Guid)(NameOf(ParamKey), value, "Param")
    End Set
  End Property

  ''' <summary>Feld: DetailSort. Sort Order by "DD Manual" Empty</summary>
  <Editable(True),
  Browsable(True),
  DisplayName("Sortierung der Anzeige"),
  Description("Feld: DetailSort. Sort Order by ""DD Manual"" Empty <caption=Sortierung der Anzeige> <fielduse=hidden> <prompt=Anzeigesortierung> <sort=3>"),
  Display(Name:="Sortierung der Anzeige", Description:="Sort Order by ""DD Manual"" Empty", ShortName:="Sortierung der Anzeige", Prompt:="Anzeigesortierung", Order:=3, AutoGenerateField:=False, AutoGenerateFilter:=False),
  EntityMemberMetadata(FieldName:="DetailSort", Usage:=Usage.Keyinvisible, NoSearch:=True, NoFilter:=True)>
  Public Property DetailSort As Int32
    Get
      ' DetailSort is named as DefaultSort in the class metadata, so it orders the detail rows; 0
      ' is passed as its default.
      Return GetRowValue(Of Int32)(NameOf(DetailSort), 0)
    End Get

    Set(value As Int32)
      ' This setter itself does no range or duplicate check, so equal or negative sort positions
      ' pass through unchanged.
      SetRowValue(Of Int32)(NameOf(DetailSort), value)
    End Set
  End Property

  ''' <summary>Feld: DetSelectionDesc. by "DD manual" editeable description D, by dd to DB the name of the field for the sorting</summary>
  <Editable(True),
  Browsable(True),
  DisplayName("Anzeigtext D"),
  Description("Feld: DetSelectionDesc. by ""DD manual"" editeable description D, by dd to DB the name of the field for the sorting <caption=Anzeigtext D> <fielduse=edit> <prompt=Anzeigetext D> <sort=4>"),
  Display(Name:="Anzeigtext D", Description:="by ""DD manual"" editeable description D, by dd to DB the name of the field for the sorting", ShortName:="Anzeigtext D", Prompt:="Anzeigetext D", Order:=4, AutoGenerateField:=True, AutoGenerateFilter:=True),
  EntityMemberMetadata(FieldName:="DetSelectionDesc", Usage:=Usage.Edit, MaxLength:=100)>
  Public Property DetSelectionDesc As String
    Get
      ' DetSelectionDesc is also what ToString returns, what DisplayName uses when there is no
      ' manager or the language is not E, F or I, and the fallback for a blank DisplayName outside
      ' admin mode.
      Return GetRowValue(Of String)(NameOf(DetSelectionDesc), "")
    End Get

    Set(value As String)
      ' When a change arrives under this name, the OnPropertyChanged override clears the cached
      ' display name and announces DisplayName, so it is rebuilt on its next read.
      SetRowValue(Of String)(NameOf(DetSelectionDesc), value)
    End Set
  End Property

  ''' <summary>Feld: DetSelectionVal. by "DD manual" editeable for return value , by dd to DB the content of the field with the return value</summary>
  <Editable(True),
  Browsable(True),
  DisplayName("Rückgabewert"),
  Description("Feld: DetSelectionVal. by ""DD manual"" editeable for return value , by dd to DB the content of the field with the return value <caption=Rückgabewert> <fielduse=edit> <prompt=Wert welcher verwendet wird> <sort=5>"),
  Display(Name:="Rückgabewert", Description:="by ""DD manual"" editeable for return value , by dd to DB the content of the field with the return value", ShortName:="Rückgabewert", Prompt:="Wert welcher verwendet wird", Order:=5, AutoGenerateField:=True, AutoGenerateFilter:=True),
  EntityMemberMetadata(FieldName:="DetSelectionVal", Usage:=Usage.Edit, MaxLength:=50)>
  Public Property DetSelectionVal As String
    Get
      ' DetSelectionVal holds the return value; Validating requires it for both table and manual
      ' combo box parameter types.
      Return GetRowValue(Of String)(NameOf(DetSelectionVal), "")
    End Get

    Set(value As String)
      ' For manual combo box types Validating also needs this text to convert through
      ' TryParseToParamType of the parameter, otherwise it sets a column error on this property.
      SetRowValue(Of String)(NameOf(DetSelectionVal), value)
    End Set
  End Property

  ''' <summary>Feld: DetTable. Table used for table DD</summary>
  <Editable(True),
  Browsable(True),
  DisplayName("Tabellenname"),
  Description("Feld: DetTable. Table used for table DD <caption=Tabellenname> <fielduse=edit> <prompt=Quelltabelle für Tabellen-Kombinationsfeld> <sort=6>"),
  Display(Name:="Tabellenname", Description:="Table used for table DD", ShortName:="Tabellenname", Prompt:="Quelltabelle für Tabellen-Kombinationsfeld", Order:=6, AutoGenerateField:=True, AutoGenerateFilter:=True),
  EntityMemberMetadata(FieldName:="DetTable", Usage:=Usage.Edit, MaxLength:=50)>
  Public Property DetTable As String
    Get
      ' DetTable names the source table of the table combo boxes; Validating reports an error when
      ' it is blank for those types, and DBTableColumns loads its column list from it.
      Return GetRowValue(Of String)(NameOf(DetTable), "")
    End Get

    Set(value As String)
      ' The OnPropertyChanged override reacts to this name by reloading DBTableColumns for this
      ' detail and for the detail of each entry in ParamDetSelections.
      SetRowValue(Of String)(NameOf(DetTable), value)
    End Set
  End Property

  ''' <summary>Feld: DetSortType. True = ascending; false=descending</summary>
  <Editable(True),
  Browsable(True),
  DisplayName("Sortierung"),
  Description("Feld: DetSortType. True = ascending; false=descending <caption=Sortierung> <fielduse=edit> <prompt=Sortierungsreihenfolge Aufsteigend/Absteigend> <sort=7>"),
  Display(Name:="Sortierung", Description:="True = ascending; false=descending", ShortName:="Sortierung", Prompt:="Sortierungsreihenfolge Aufsteigend/Absteigend", Order:=7, AutoGenerateField:=True, AutoGenerateFilter:=True),
  EntityMemberMetadata(FieldName:="DetSortType", Usage:=Usage.Edit)>
  Public Property DetSortType As Boolean
    Get
      ' True is passed as default, so a row without a value here reads as ascending by the field's
      ' own description.
      Return GetRowValue(Of Boolean)(NameOf(DetSortType), True)
    End Get

    Set(value As Boolean)
      ' Stores the flag as given; the ascending and descending meaning comes from the field
      ' description, not from code in this class.
      SetRowValue(Of Boolean)(NameOf(DetSortType), value)
    End Set
  End Property

  ''' <summary>Feld: Distinct. by dd to DB: suppress double lines</summary>
  <Editable(True),
  Browsable(True),
  DisplayName("DISTINCT"),
  Description("Feld: Distinct. by dd to DB: suppress double lines <caption=DISTINCT> <fielduse=edit> <prompt=Unterdeückt doppelte Zeilen> <sort=8>"),
  Display(Name:="DISTINCT", Description:="by dd to DB: suppress double lines", ShortName:="DISTINCT", Prompt:="Unterdeückt doppelte Zeilen", Order:=8, AutoGenerateField:=True, AutoGenerateFilter:=True),
  EntityMemberMetadata(FieldName:="Distinct", Usage:=Usage.Edit)>
  Public Property Distinct As Boolean
    Get
      ' Distinct is written in brackets because it is a Visual Basic query keyword; NameOf still
      ' yields the plain column name Distinct.
      Return GetRowValue(Of Boolean)(NameOf([Distinct]), False)
    End Get

    Set(value As Boolean)
      SetRowValue(Of Boolean)(NameOf([Distinct]), value)
    End Set
  End Property

  ''' <summary>Feld: Prefix1. Empty</summary>
  <Editable(True),
  Browsable(True),
  DisplayName("Prefix 1"),
  Description("Feld: Prefix1. Empty <caption=Prefix 1> <fielduse=edit> <prompt=Prefix 1> <sort=9>"),
  Display(Name:="Prefix 1", Description:="Empty", ShortName:="Prefix 1", Prompt:="Prefix 1", Order:=9, AutoGenerateField:=True, AutoGenerateFilter:=True),
  EntityMemberMetadata(FieldName:="Prefix1", Usage:=Usage.Edit, MaxLength:=5)>
  Public Property Prefix1 As String
    Get
      ' Prefix1 to Prefix5 share one pattern: a string column limited to five characters by
      ' metadata and read with an empty string as default.
      Return GetRowValue(Of String)(NameOf(Prefix1), "")
    End Get

    Set(value As String)
      SetRowValue(Of String)(NameOf(Prefix1), value)
    End Set
  End Property

  ''' <summary>Feld: Prefix2. Empty</summary>
  <Editable(True),
  Browsable(True),
  DisplayName("Prefix 2"),
  Description("Feld: Prefix2. Empty <caption=Prefix 2> <fielduse=edit> <prompt=Prefix 2> <sort=10>"),
  Display(Name:="Prefix 2", Description:="Empty", ShortName:="Prefix 2", Prompt:="Prefix 2", Order:=10, AutoGenerateField:=True, AutoGenerateFilter:=True),
  EntityMemberMetadata(FieldName:="Prefix2", Usage:=Usage.Edit, MaxLength:=5)>
  Public Property Prefix2 As String
    Get
      Return GetRowValue(Of String)(NameOf(Prefix2), "")
    End Get

    Set(value As String)
      SetRowValue(Of String)(NameOf(Prefix2), value)
    End Set
  End Property

  ''' <summary>Feld: Prefix3. Empty</summary>
  <Editable(True),
  Browsable(True),
  DisplayName("Prefix 3"),
  Description("Feld: Prefix3. Empty <caption=Prefix 3> <fielduse=edit> <prompt=Prefix 3> <sort=11>"),
  Display(Name:="Prefix 3", Description:="Empty", ShortName:="Prefix 3", Prompt:="Prefix 3", Order:=11, AutoGenerateField:=True, AutoGenerateFilter:=True),
  EntityMemberMetadata(FieldName:="Prefix3", Usage:=Usage.Edit, MaxLength:=5)>
  Public Property Prefix3 As String
    Get
      Return GetRowValue(Of String)(NameOf(Prefix3), "")
    End Get

    Set(value As String)
      SetRowValue(Of String)(NameOf(Prefix3), value)
    End Set
  End Property

  ''' <summary>Feld: Prefix4. Empty</summary>
  <Editable(True),
  Browsable(True),
  DisplayName("Prefix 4"),
  Description("Feld: Prefix4. Empty <caption=Prefix 4> <fielduse=edit> <prompt=Prefix 4> <sort=12>"),
  Display(Name:="Prefix 4", Description:="Empty", ShortName:="Prefix 4", Prompt:="Prefix 4", Order:=12, AutoGenerateField:=True, AutoGenerateFilter:=True),
  EntityMemberMetadata(FieldName:="Prefix4", Usage:=Usage.Edit, MaxLength:=5)>
  Public Property Prefix4 As String
    Get
      Return GetRowValue(Of String)(NameOf(Prefix4), "")
    End Get

    Set(value As String)
      SetRowValue(Of String)(NameOf(Prefix4), value)
    End Set
  End Property

  ''' <summary>Feld: Prefix5. Empty</summary>
  <Editable(True),
  Browsable(True),
  DisplayName("Prefix 5"),
  Description("Feld: Prefix5. Empty <caption=Prefix 5> <fielduse=edit> <prompt=Prefix 5> <sort=13>"),
  Display(Name:="Prefix 5", Description:="Empty", ShortName:="Prefix 5", Prompt:="Prefix 5", Order:=13, AutoGenerateField:=True, AutoGenerateFilter:=True),
  EntityMemberMetadata(FieldName:="Prefix5", Usage:=Usage.Edit, MaxLength:=5)>
  Public Property Prefix5 As String
    Get
      ' Prefix5 carries display order 13, directly before Dispfield1 at 14, which places it in
      ' generated fields.
      Return GetRowValue(Of String)(NameOf(Prefix5), "")
    End Get

    Set(value As String)
      ' Like the other setters, passes the value on unchanged; the five-character limit is only
      ' declared in metadata and is not checked in this code.
      SetRowValue(Of String)(NameOf(Prefix5), value)
    End Set
  End Property

  ''' <summary>Feld: Dispfield1. by manual DD then desc F else by table DD then the field name</summary>
  <Editable(True),
  Browsable(True),
  DisplayName("Anzeigtext F"),
  Description("Feld: Dispfield1. by manual DD then desc F else by table DD then the field name <caption=Anzeigtext F> <fielduse=edit> <prompt=Anzeigtext F> <sort=14>"),
  Display(Name:="Anzeigtext F", Description:="by manual DD then desc F else by table DD then the field name", ShortName:="Anzeigtext F", Prompt:="Anzeigtext F", Order:=14, AutoGenerateField:=True, AutoGenerateFilter:=True),
  EntityMemberMetadata(FieldName:="Dispfield1", Usage:=Usage.Edit, MaxLength:=100)>
  Public Property Dispfield1 As String
    Get
      ' DisplayName reads and writes this column when the manager's display language is F; for
      ' table combo boxes Validating requires it as the first display field.
      Return GetRowValue(Of String)(NameOf(Dispfield1), "")
    End Get

    Set(value As String)
      ' A change under this name makes the OnPropertyChanged override drop the cached display name
      ' and announce DisplayName as changed.
      SetRowValue(Of String)(NameOf(Dispfield1), value)
    End Set
  End Property

  ''' <summary>Feld: Dispfield2. by manual DD then desc I else by table DD then the field name</summary>
  <Editable(True),
  Browsable(True),
  DisplayName("Anzeigtext I"),
  Description("Feld: Dispfield2. by manual DD then desc I else by table DD then the field name <caption=Anzeigtext I> <fielduse=edit> <prompt=Anzeigtext I> <sort=15>"),
  Display(Name:="Anzeigtext I", Description:="by manual DD then desc I else by table DD then the field name", ShortName:="Anzeigtext I", Prompt:="Anzeigtext I", Order:=15, AutoGenerateField:=True, AutoGenerateFilter:=True),
  EntityMemberMetadata(FieldName:="Dispfield2", Usage:=Usage.Edit, MaxLength:=100)>
  Public Property Dispfield2 As String
    Get
      Return GetRowValue(Of String)(NameOf(Dispfield2), "")
    End Get

    Set(value As String)
      ' Triggers the same display name reset as Dispfield1 and Dispfield3 when the change reaches
      ' OnPropertyChanged.
      SetRowValue(Of String)(NameOf(Dispfield2), value)
    End Set
  End Property

  ''' <summary>Feld: Dispfield3. by manual DD then desc I else by table DD then the field name</summary>
  <Editable(True),
  Browsable(True),
  DisplayName("Anzeigtext E"),
  Description("Feld: Dispfield3. by manual DD then desc I else by table DD then the field name <caption=Anzeigtext E> <fielduse=edit> <prompt=Anzeigtext E> <sort=16>"),
  Display(Name:="Anzeigtext E", Description:="by manual DD then desc I else by table DD then the field name", ShortName:="Anzeigtext E", Prompt:="Anzeigtext E", Order:=16, AutoGenerateField:=True, AutoGenerateFilter:=True),
  EntityMemberMetadata(FieldName:="Dispfield3", Usage:=Usage.Edit, MaxLength:=100)>
  Public Property Dispfield3 As String
    Get
      ' DisplayName maps display language E to this column.
      Return GetRowValue(Of String)(NameOf(Dispfield3), "")
    End Get

    Set(value As String)
      ' Also part of the display name reset in OnPropertyChanged.
      SetRowValue(Of String)(NameOf(Dispfield3), value)
    End Set
  End Property

  ''' <summary>Feld: Dispfield4. Empty</summary>
  <Editable(True),
  Browsable(True),
  DisplayName("Browsefeld 4"),
  Description("Feld: Dispfield4. Empty <caption=Browsefeld 4> <fielduse=edit> <prompt=Browsefeld 4> <sort=17>"),
  Display(Name:="Browsefeld 4", Description:="Empty", ShortName:="Browsefeld 4", Prompt:="Browsefeld 4", Order:=17, AutoGenerateField:=True, AutoGenerateFilter:=True),
  EntityMemberMetadata(FieldName:="Dispfield4", Usage:=Usage.Edit, MaxLength:=50)>
  Public Property Dispfield4 As String
    Get
      ' Dispfield4 and Dispfield5 take part in no display name logic in this class and are limited
      ' to 50 characters rather than 100.
      Return GetRowValue(Of String)(NameOf(Dispfield4), "")
    End Get

    Set(value As String)
      ' Limited to 50 characters by metadata; the setter passes the value on unchanged.
      SetRowValue(Of String)(NameOf(Dispfield4), value)
    End Set
  End Property

  ''' <summary>Feld: Dispfield5. Empty</summary>
  <Editable(True),
  Browsable(True),
  DisplayName("Browsefeld 5"),
  Description("Feld: Dispfield5. Empty <caption=Browsefeld 5> <fielduse=edit> <prompt=Browsefeld 5> <sort=18>"),
  Display(Name:="Browsefeld 5", Description:="Empty", ShortName:="Browsefeld 5", Prompt:="Browsefeld 5", Order:=18, AutoGenerateField:=True, AutoGenerateFilter:=True),
  EntityMemberMetadata(FieldName:="Dispfield5", Usage:=Usage.Edit, MaxLength:=50)>
  Public Property Dispfield5 As String
    Get
      Return GetRowValue(Of String)(NameOf(Dispfield5), "")
    End Get

    Set(value As String)
      SetRowValue(Of String)(NameOf(Dispfield5), value)
    End Set
  End Property

  ''' <summary>Feld: Suffix1. Empty</summary>
  <Editable(True),
  Browsable(True),
  DisplayName("Suffix 1"),
  Description("Feld: Suffix1. Empty <caption=Suffix 1> <fielduse=edit> <prompt=Suffix 1> <sort=19>"),
  Display(Name:="Suffix 1", Description:="Empty", ShortName:="Suffix 1", Prompt:="Suffix 1", Order:=19, AutoGenerateField:=True, AutoGenerateFilter:=True),
  EntityMemberMetadata(FieldName:="Suffix1", Usage:=Usage.Edit, MaxLength:=5)>
  Public Property Suffix1 As String
    Get
      ' Suffix1 to Suffix5 mirror the prefix columns: five-character strings read with an empty
      ' string as default.
      Return GetRowValue(Of String)(NameOf(Suffix1), "")
    End Get

    Set(value As String)
      SetRowValue(Of String)(NameOf(Suffix1), value)
    End Set
  End Property

  ''' <summary>Feld: Suffix2. Empty</summary>
  <Editable(True),
  Browsable(True),
  DisplayName("Suffix 2"),
  Description("Feld: Suffix2. Empty <caption=Suffix 2> <fielduse=edit> <prompt=Suffix 2> <sort=20>"),
  Display(Name:="Suffix 2", Description:="Empty", ShortName:="Suffix 2", Prompt:="Suffix 2", Order:=20, AutoGenerateField:=True, AutoGenerateFilter:=True),
  EntityMemberMetadata(FieldName:="Suffix2", Usage:=Usage.Edit, MaxLength:=5)>
  Public Property Suffix2 As String
    Get
      Return GetRowValue(Of String)(NameOf(Suffix2), "")
    End Get

    Set(value As String)
      SetRowValue(Of String)(NameOf(Suffix2), value)
    End Set
  End Property

  ''' <summary>Feld: Suffix3. Empty</summary>
  <Editable(True),
  Browsable(True),
  DisplayName("Suffix 3"),
  Description("Feld: Suffix3. Empty <caption=Suffix 3> <fielduse=edit> <prompt=Suffix 3> <sort=21>"),
  Display(Name:="Suffix 3", Description:="Empty", ShortName:="Suffix 3", Prompt:="Suffix 3", Order:=21, AutoGenerateField:=True, AutoGenerateFilter:=True),
  EntityMemberMetadata(FieldName:="Suffix3", Usage:=Usage.Edit, MaxLength:=5)>
  Public Property Suffix3 As String
    Get
      Return GetRowValue(Of String)(NameOf(Suffix3), "")
    End Get

    Set(value As String)
      SetRowValue(Of String)(NameOf(Suffix3), value)
    End Set
  End Property

  ''' <summary>Feld: Suffix4. Empty</summary>
  <Editable(True),
  Browsable(True),
  DisplayName("Suffix 4"),
  Description("Feld: Suffix4. Empty <caption=Suffix 4> <fielduse=edit> <prompt=Suffix 4> <sort=22>"),
  Display(Name:="Suffix 4", Description:="Empty", ShortName:="Suffix 4", Prompt:="Suffix 4", Order:=22, AutoGenerateField:=True, AutoGenerateFilter:=True),
  EntityMemberMetadata(FieldName:="Suffix4", Usage:=Usage.Edit, MaxLength:=5)>
  Public Property Suffix4 As String
    Get
      Return GetRowValue(Of String)(NameOf(Suffix4), "")
    End Get

    Set(value As String)
      SetRowValue(Of String)(NameOf(Suffix4), value)
    End Set
  End Property

  ''' <summary>Feld: Suffix5. Empty</summary>
  <Editable(True),
  Browsable(True),
  DisplayName("Suffix 5"),
  Description("Feld: Suffix5. Empty <caption=Suffix 5> <fielduse=edit> <prompt=Suffix 5> <sort=23>"),
  Display(Name:="Suffix 5", Description:="Empty", ShortName:="Suffix 5", Prompt:="Suffix 5", Order:=23, AutoGenerateField:=True, AutoGenerateFilter:=True),
  EntityMemberMetadata(FieldName:="Suffix5", Usage:=Usage.Edit, MaxLength:=5)>
  Public Property Suffix5 As String
    Get
      ' Suffix5 carries display order 23; order 24 is unused before DateEdited at 25.
      Return GetRowValue(Of String)(NameOf(Suffix5), "")
    End Get

    Set(value As String)
      ' Last writable column; the two columns below have no setter.
      SetRowValue(Of String)(NameOf(Suffix5), value)
    End Set
  End Property

  ''' <summary>Feld: DateEdited. </summary>
  <Editable(False),
  Browsable(True),
  DisplayName("Aenderungsdatum"),
  Description("Feld: DateEdited. <caption=Aenderungsdatum> <fielduse=view> <prompt=Aenderungsdatum> <sort=25>"),
  Display(Name:="Aenderungsdatum", ShortName:="Aenderungsdatum", Prompt:="Aenderungsdatum", Order:=25, AutoGenerateField:=True, AutoGenerateFilter:=True),
  EntityMemberMetadata(FieldName:="DateEdited", Usage:=Usage.View)>
  Public ReadOnly Property DateEdited As DateTime
    Get
      ' DateEdited has no setter and is marked as a view field, so it is only read here; the
      ' constructed date is passed as its default.
      Return GetRowValue(Of DateTime)(NameOf(DateEdited), New DateTime(1900, 1, 1))
    End Get

  End Property

  ''' <summary>Feld: UserEdited. </summary>
  <Editable(True),
  Browsable(True),
  DisplayName("Mandant"),
  Description("Feld: UserEdited. <caption=Mandant> <fielduse=hidden> <prompt=Mandant> <sort=26>"),
  Display(Name:="Mandant", ShortName:="Mandant", Prompt:="Mandant", Order:=26, AutoGenerateField:=False, AutoGenerateFilter:=False),
  EntityMemberMetadata(FieldName:="UserEdited", Usage:=Usage.Keyinvisible, MaxLength:=25, NoSearch:=True, NoFilter:=True)>
  Public ReadOnly Property UserEdited As String
    Get
      ' UserEdited also has no setter, though its attribute marks it editable; "sys" is passed as
      ' its default.
      Return GetRowValue(Of String)(NameOf(UserEdited), "sys")
    End Get

  End Property

#End Region

End Class
