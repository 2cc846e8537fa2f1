Imports System.ComponentModel
Imports System.Windows.Forms

''' <summary>
''' Klasse, welche ein Auswahlitem für eine Combobox aufnimmt oder selbst direkt implementiert werden kann.
''' </summary>
Public Class CboItem
  ''' <summary>
  ''' Value is held as Object. Only the three-argument constructor sets a sub-list, and SubList
  ''' has no setter, so it stays fixed after construction.
  ''' </summary>
  Private _value As Object
  Private _name As String
  Private _subList As CboItems

  ''' <summary>
  ''' Stellt ein neues Objekt bereit.
  ''' </summary>
  Public Sub New()
  End Sub

  ''' <summary>
  ''' Stellt ein neues Objekt bereit.
  ''' </summary>
  ''' <param name="value">Wert</param>
  ''' <param name="name">Anzeigename in der Combobox</param>
  Public Sub New(value As String, name As String)
    _value = value
    _name = name
  End Sub

  ''' <summary>
  ''' Stellt ein neues Objekt bereit.
  ''' </summary>
  ''' <param name="value">Wert</param>
  ''' <param name="name">Anzeigename in der Combobox</param>
  Public Sub New(value As Object, name As String)
    _value = value
    _name = name
  End Sub

  ''' <summary>
  ''' Stellt ein neues Objekt bereit.
  ''' </summary>
  ''' <param name="value">Wert</param>
  ''' <param name="name">Anzeigename in der Combobox</param>
  Public Sub New(value As Object, name As String, subList As CboItems)
    _value = value
    _name = name
    _subList = subList
  End Sub
  ''' <summary>
  ''' Wert des Objekts.
  ''' </summary>
  Public Property Value() As Object
    Get
      Value = _value
    End Get
    Set(value As Object)
      _value = value
    End Set
  End Property
  ''' <summary>
  ''' Anzeigetext in der Combobox.
  ''' </summary>
  Public Property Name() As String
    Get
      Name = _name
    End Get
    Set(value As String)
      _name = value
    End Set
  End Property

  Public ReadOnly Property SubList As CboItems
    Get
      Return _subList
    End Get
  End Property

  ''' <summary>
  ''' A missing name returns an empty string so the row shows blank instead of the type name.
  ''' </summary>
  Public Overrides Function ToString() As String
    If Name Is Nothing Then
      Return ""
    Else
      Return Name
    End If
  End Function
End Class

''' <summary>
''' Stellt eine Auflistung von CboItem Objekten bereit.
''' </summary>
Public Class CboItems : Inherits CustomBindingList(Of CboItem)

  ''' <summary>
  ''' Each constructor sets only one source: an enum type, a BindingSource or a CboItem array.
  ''' Each branch of FillListCore clears the list before filling it.
  ''' </summary>
  Private WithEvents bindingList As BindingSource
  Private _dependList As BindingSource
  Private _enumType As Type
  Private _enumFormat As String = "{1}"
  Private _enumList As CboItem()
  Private _excludeDefaultValue As Boolean = False
  Protected emptyValue As Object = Nothing
  Protected emptyText As String = ""
  ''' <summary>
  ''' This flag is Shared. While any instance fills, the change handlers of all instances skip
  ''' refilling, including the sub-lists built over _dependList while Position moves.
  ''' </summary>
  Protected Shared noRaiseEvents As Boolean

  ''' <summary>
  ''' Stellt ein neues, jedoch leeres Objekt bereit.
  ''' </summary>
  Public Sub New()
  End Sub

  ''' <summary>
  ''' Stellt ein neues Objekt bereit, das mit allen Werten des übergebenen Aufzählungstyps gefüllt wird.
  ''' </summary>
  ''' <param name="enumType">Aufzählungstyp</param>
  ''' <exception cref="ArgumentNullException">type</exception>
  ''' <exception cref="ArgumentException">type</exception>
  Public Sub New(enumType As Type)
    If enumType Is Nothing Then
      Throw New ArgumentNullException("enumType")
    End If
    ' Only enum types get through. Nothing and other types are rejected before any filling
    ' happens.
    If enumType.BaseType IsNot GetType([Enum]) Then
      Throw New ArgumentException("Es wurde kein Enum-Typ übergeben.", "enumType")
    End If
    _enumType = enumType
    FillList()
  End Sub

  ''' <summary>
  ''' Stellt ein neues Objekt bereit, das mit allen Werten des übergebenen Aufzählungstyps gefüllt wird.
  ''' </summary>
  ''' <param name="enumType">Aufzählungstyp</param>
  ''' <param name="excludeDefaultValue">der Standardwert wird ausgenommen</param>
  ''' <exception cref="ArgumentNullException">type</exception>
  ''' <exception cref="ArgumentException">type</exception>
  Public Sub New(enumType As Type, excludeDefaultValue As Boolean)
    If enumType Is Nothing Then
      Throw New ArgumentNullException("enumType")
    End If
    If enumType.BaseType IsNot GetType([Enum]) Then
      Throw New ArgumentException("Es wurde kein Enum-Typ übergeben.", "enumType")
    End If
    _enumType = enumType
    _excludeDefaultValue = excludeDefaultValue
    FillList()
  End Sub

  ''' <summary>
  ''' Stellt ein neues Objekt bereit, das mit dem Inhalt der übergebenen Liste gefüllt wird.
  ''' </summary>
  ''' <param name="list">Auflistungsobjekt</param>
  Public Sub New(list As System.Collections.IEnumerable)
    ' No empty entry is added here, because emptyText is Nothing.
    bindingList = New BindingSource(list, Nothing)
    emptyValue = Nothing
    emptyText = Nothing
    FillList()
  End Sub

  ''' <summary>
  ''' Stellt ein neues Objekt bereit, das mit dem Inhalt der übergebenen Liste gefüllt wird.
  ''' </summary>
  ''' <param name="list">Auflistungsobjekt</param>
  ''' <param name="emptyText">Der Anzeigetext des Objekts, mit dem ein unzugewiesener Eintrag dargestellt wird.</param>
  Public Sub New(list As System.Collections.IEnumerable, emptyValue As Object, emptyText As String)
    bindingList = New BindingSource(list, Nothing)
    Me.emptyValue = emptyValue
    Me.emptyText = emptyText
    FillList()
  End Sub

  ''' <summary>
  ''' Stellt ein neues Objekt bereit, das mit dem Inhalt der übergebenen Liste gefüllt wird.
  ''' </summary>
  ''' <param name="list">Binding-Objekt</param>
  Public Sub New(list As BindingSource)
    bindingList = list
    emptyValue = Nothing
    emptyText = Nothing
    FillList()
  End Sub

  ''' <summary>
  ''' Stellt ein neues Objekt bereit, das mit dem Inhalt der übergebenen Liste gefüllt wird.
  ''' </summary>
  ''' <param name="list">Binding-Objekt</param>
  Public Sub New(list As BindingSource, dependList As BindingSource)
    ' emptyText keeps its default empty string, so no empty entry is added.
    bindingList = list
    _dependList = dependList
    FillList()
  End Sub

  ''' <summary>
  ''' Stellt ein neues Objekt bereit, das mit dem Inhalt der übergebenen Liste gefüllt wird.
  ''' </summary>
  ''' <param name="list">Binding-Objekt</param>
  ''' <param name="emptyText">Der Anzeigetext des Objekts, mit dem ein unzugewiesener Eintrag dargestellt wird.</param>
  Public Sub New(list As BindingSource, emptyValue As Object, emptyText As String)
    bindingList = list
    Me.emptyValue = emptyValue
    Me.emptyText = emptyText
    FillList()
  End Sub

  ''' <summary>
  ''' Stellt ein neues Objekt bereit, das mit dem Inhalt der übergebenen Liste gefüllt wird.
  ''' </summary>
  ''' <param name="list">Binding-Objekt</param>
  ''' <param name="emptyText">Der Anzeigetext des Objekts, mit dem ein unzugewiesener Eintrag dargestellt wird.</param>
  Public Sub New(list As BindingSource, dependList As BindingSource, emptyValue As Object, emptyText As String)
    bindingList = list
    _dependList = dependList
    Me.emptyValue = emptyValue
    Me.emptyText = emptyText
    FillList()
  End Sub

  ''' <summary>
  ''' Stellt ein neues Objekt bereit, das mit dem Inhalt der übergebenen Liste gefüllt wird.
  ''' </summary>
  ''' <param name="list">Liste der Einträge</param>
  Private Sub New(list As CboItem())
    ' This builds the one-entry sub-list of the empty entry. Only Value and Name are copied, so
    ' any sub-lists of the given items are not carried over.
    _enumList = list
    FillList()
  End Sub

  ''' <summary>
  ''' Gibt das CboItem zurück, das dem angegebenen Wert entspricht.
  ''' </summary>
  ''' <param name="item">Wert</param>
  ''' <returns>CboItem</returns>
  Default Public ReadOnly Property ItemByValue(item As Object) As Object
    Get
      ' Object.Equals also compares types, so a boxed Integer 1 does not match an enum member of
      ' value 1. Returns Nothing when nothing matches, and the first item when values repeat.
      Return Linq.Enumerable.FirstOrDefault(Me.Where(Function(itm As CboItem) Object.Equals(itm.Value, item)))
    End Get
  End Property

  ''' <summary>
  ''' Gibt den Text für die Listeneinträge zurück oder legt diesen fest.
  ''' Mit Platzhaltern <i>{0}</i>, <i>{1}</i> oder <i>{2}</i> der die jeweiligen Texte eingefügt.
  ''' </summary>
  ''' <returns>Platzhalter-Text</returns>
  ''' <remarks>Der Standardwert ist <i>{1}</i>.</remarks>
  <System.ComponentModel.Category("Layout"), System.ComponentModel.DefaultValue("{1}"), System.ComponentModel.Description("Format of checkbox or radiobutton label. Use {0} for name of field and {1} for its description (added by DescriptionAttribute) or {2} for its DisplayName (added by DisplayNameAttribute).")>
  Public Property EnumLabelFormat() As String
    Get
      Return _enumFormat
    End Get
    Set(value As String)
      ' A new format only takes effect on the next Refresh. A placeholder above {2} makes
      ' String.Format throw a FormatException while filling.
      _enumFormat = value
    End Set
  End Property

  Public Sub Refresh()
    FillList()
  End Sub

  Private Sub FillList()
    ' Save the flag and restore it in Finally. A nested fill then leaves it set, and an
    ' exception cannot leave refills switched off.
    Dim raiseEvents = noRaiseEvents
    noRaiseEvents = True
    Try
      FillListCore()
    Finally
      noRaiseEvents = raiseEvents
    End Try
  End Sub

  Private Sub FillListCore()
    Dim item As CboItem
    ' Only the enum constructor can set this, so the other sources always start with False.
    Dim exclValue As Boolean = _excludeDefaultValue
    If _enumType IsNot Nothing Then
      Me.Clear()
      For Each field As Reflection.FieldInfo In _enumType.GetFields()
        ' Skips the enum's instance field value__. Only the named members remain.
        If field.IsSpecialName Then Continue For 'Exclude Inherited property

        ' When the flag is set, the first member after value__ is dropped whatever its Browsable
        ' setting. Later members are always checked.
        If exclValue = False Then

          Dim attr = field.GetCustomAttributes(GetType(System.ComponentModel.BrowsableAttribute), False)
          If attr.Length > 0 Then
            If DirectCast(attr(0), System.ComponentModel.BrowsableAttribute).Browsable = False Then
              Continue For
            End If
          End If

          Dim desc As String = ""
          attr = field.GetCustomAttributes(GetType(System.ComponentModel.DescriptionAttribute), False)
          If attr.Length > 0 Then
            desc = DirectCast(attr(0), System.ComponentModel.DescriptionAttribute).Description
          Else
            desc = field.Name
          End If

          Dim dispName As String = ""
          attr = field.GetCustomAttributes(GetType(System.ComponentModel.DisplayNameAttribute), False)
          If attr.Length > 0 Then
            dispName = DirectCast(attr(0), System.ComponentModel.DisplayNameAttribute).DisplayName
          Else
            dispName = field.Name
          End If

          ' Example: format "{0} ({2})" on member Red with DisplayName "Rot" gives "Red (Rot)".
          ' With the default "{1}", a member without a Description shows its field name.
          Dim label As String = String.Format(_enumFormat, field.Name, desc, dispName)
          ' Enum members are static fields, so the argument is ignored.
          Dim val As Object = field.GetValue(0)
          item = New CboItem(val, label)
          Me.Add(item)
        End If

        exclValue = False
      Next
    End If

    If bindingList IsNot Nothing Then
      Me.Clear()
      Dim dependment As CboItems = Nothing
      ' The empty entry comes first and only when emptyText is non-empty. Its value is
      ' emptyValue.
      If emptyText IsNot Nothing AndAlso String.IsNullOrEmpty(emptyText) = False Then
        ' A dependent list that exists but is empty gives the empty entry a one-entry sub-list
        ' with the same empty value and text. Otherwise its sub-list stays Nothing.
        If _dependList IsNot Nothing AndAlso _dependList.Count = 0 Then
          dependment = New CboItems({New CboItem(emptyValue, emptyText)})
        End If
        Me.Add(New CboItem(emptyValue, emptyText, dependment))
      End If
      Dim obj As IComboBoxSource
      Dim oldPosition As Integer = bindingList.Position
      For i As Integer = 0 To bindingList.Count - 1
        ' Reading rows by moving Position changes the caller's current row. It is set back
        ' after the loop.
        bindingList.Position = i
        If bindingList.Current IsNot Nothing Then
          dependment = Nothing
          If _dependList IsNot Nothing AndAlso _dependList.Count > 0 Then
            ' Each row gets its own CboItems with a copy of _dependList as it stands at this
            ' position, with the same empty-entry settings.
            dependment = New CboItems(DependItems())
          End If
          ' Every row must implement IComboBoxSource, or DirectCast throws an
          ' InvalidCastException.
          obj = DirectCast(bindingList.Current, IComboBoxSource)
          If exclValue = False Then
            item = New CboItem(obj.CboValueMember, obj.CboDisplayMember, dependment)
            Me.Add(item)
          End If
          exclValue = False
        End If
      Next
      If bindingList.Count > 0 Then bindingList.Position = oldPosition
    End If

    If _enumList IsNot Nothing Then
      Me.Clear()
      Dim value As Object
      For Each itm In _enumList
        value = itm.Value
        If Not exclValue = True Then
          item = New CboItem(value, itm.Name)
          Me.Add(item)
        End If
        exclValue = False
      Next
    End If
  End Sub

  Private Function DependItems() As CboItem()
    Dim items As New System.Collections.Generic.List(Of CboItem)
    If Not String.IsNullOrEmpty(emptyText) Then items.Add(New CboItem(emptyValue, emptyText))
    For Each row As Object In _dependList
      If row Is Nothing Then Continue For
      Dim src As IComboBoxSource = DirectCast(row, IComboBoxSource)
      items.Add(New CboItem(src.CboValueMember, src.CboDisplayMember))
    Next
    Return items.ToArray()
  End Function

  Private Sub _bindingList_DataMemberChanged(sender As Object, e As EventArgs) Handles bindingList.DataMemberChanged
    If noRaiseEvents = False Then FillList()
  End Sub

  Private Sub _bindingList_DataSourceChanged(sender As Object, e As EventArgs) Handles bindingList.DataSourceChanged
    If noRaiseEvents = False Then FillList()
  End Sub

  ''' <summary>
  ''' Only these change types rebuild the list. Moves and property-descriptor changes leave it as
  ''' it is.
  ''' </summary>
  Private Sub _bindingList_ListChanged(sender As Object, e As ListChangedEventArgs) Handles bindingList.ListChanged
    If noRaiseEvents = False Then
      Select Case e.ListChangedType
        Case ListChangedType.Reset, ListChangedType.ItemAdded, ListChangedType.ItemDeleted, ListChangedType.ItemChanged
          FillList()
      End Select
    End If
  End Sub

End Class
