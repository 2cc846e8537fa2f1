Imports System.ComponentModel
Imports System.Text
Imports System.Windows.Controls
Imports System.Xml.Serialization
Imports Ixtelix.Core

''' <summary>
''' Hält die XML-Informationen einer Datagrid-Columns
''' </summary>
<Serializable>
<XmlType("Column")>
Public Class DataGridColumnSetting
  Inherits EditableObjectExtended

  Sub New()
  End Sub

  ''' <summary>
  ''' Return or set the current index of the column
  ''' </summary>
  <XmlAttribute("ID")>
  Public Property Index As Integer
    Get
      ' -1 marks a column without a position. SetIndex ignores -1 as a target value.
      Return GetData("Index", -1)
    End Get
    Set(value As Integer)
      SetData("Index", value)
    End Set
  End Property

  ''' <summary>
  ''' Gets or sets the display index of the column.
  ''' </summary>
  <XmlAttribute("DisplayIdx")>
  Public Property DisplayIndex As Integer
    Get
      ' -1 means no display position yet. CheckDisplayIndex and ResetDisplayIndex rely on this
      ' value.
      Return GetData("DisplayIndex", -1)
    End Get
    Set(value As Integer)
      SetData("DisplayIndex", value)
    End Set
  End Property

  ''' <summary>
  ''' Name of Column
  ''' </summary>
  <XmlAttribute("Name")>
  <DefaultValue("")>
  Public Property Name As String
    Get
      Return GetData(Of String)("Name", "")
    End Get
    Set(value As String)
      SetData("Name", value)
    End Set
  End Property

  ''' <summary>
  ''' The current width or value ot the column
  ''' </summary>
  <XmlAttribute("Value")>
  <DefaultValue(0)>
  Public Property Value As Double
    Get
      Return GetData("Value", 0)
    End Get
    Set(value As Double)
      SetData("Value", value)
    End Set
  End Property

  ''' <summary>
  ''' The unit type of the width or value of the column
  ''' </summary>
  <XmlAttribute("UnitType")>
  <DefaultValue(0)>
  Public Property UnitType As DataGridLengthUnitType
    Get
      ' Falls back to Auto when no unit type has been stored.
      Return GetData("UnitType", DataGridLengthUnitType.Auto)
    End Get
    Set(value As DataGridLengthUnitType)
      SetData("UnitType", value)
    End Set
  End Property

  <XmlAttribute("DesiredValue")>
  <DefaultValue(0)>
  Public Property DesiredValue As Double
    Get
      Return GetData("DesiredValue", 0)
    End Get
    Set(value As Double)
      SetData("DesiredValue", value)
    End Set
  End Property

  <XmlAttribute("DisplayValue")>
  <DefaultValue(0)>
  Public Property DisplayValue As Double
    Get
      Return GetData("DisplayValue", 0)
    End Get
    Set(value As Double)
      SetData("DisplayValue", value)
    End Set
  End Property

  ''' <summary>
  ''' Indicates whether the column is hidden
  ''' </summary>
  <XmlAttribute("Hidden")>
  <DefaultValue(False)>
  Public Property IsHidden As Boolean
    Get
      Return GetData("IsHidden", False)
    End Get
    Set(value As Boolean)
      SetData("IsHidden", value)
    End Set
  End Property

  ''' <summary>
  ''' Not written to XML, so it is always False after loading.
  ''' </summary>
  Private _Checked As Boolean
  ''' <summary>
  ''' Wird verwendet um den Namsraum bei der Übergabe zu prüfen
  ''' </summary>
  <XmlIgnore>
  Public Property Checked As Boolean
    Get
      Return _Checked
    End Get
    Set(value As Boolean)
      _Checked = value
    End Set
  End Property


  ''' <summary>
  ''' Return index, display index, name and state of the column
  ''' </summary>
  Public Overrides Function ToString() As String
    Dim dInf As New StringBuilder
    dInf.Append(Index)
    dInf.Append(" - DId: ")
    dInf.Append(DisplayIndex)
    dInf.Append(" - ")
    dInf.Append(Name)
    If IsHidden Then
      dInf.Append(" - Hidden")
    Else
      dInf.Append(" - Visible")
    End If
    If Checked Then
      dInf.Append(" > Checked")
    End If
    Return dInf.ToString
  End Function

  Protected Overrides Function Validating() As Boolean
    Return True
  End Function
End Class

''' <summary>
''' Hält die XML-Informationen der Datagrid-Columns
''' </summary>
<Serializable>
<XmlType>
Public Class DataGridColumnSettings
  Inherits DataGridColumnSettings(Of DataGridColumnSetting)

  Sub New()
    MyBase.new
  End Sub
End Class

''' <summary>
''' Hält die XML-Informationen der Datagrid-Columns
''' </summary>
<Serializable>
Public MustInherit Class DataGridColumnSettings(Of T As DataGridColumnSetting)
  Inherits EditableObjectsExtended(Of T)

  Protected Sub New()
  End Sub


#Region " Methods "

  ''' <summary>
  ''' This can renumber Index values through FixIndex, so a lookup may change the collection. With
  ''' a name, the match ignores case in the current culture. Only unnamed columns can be found by
  ''' index as a fallback. For example, looking up (2, "Price") never returns a column at index 2
  ''' named "Amount".
  ''' </summary>
  Public Function Find(index As Integer, Optional name As String = Nothing) As T
    If Count <= 0 Then Return Nothing

    FixIndex()

    If String.IsNullOrWhiteSpace(name) Then
      Return Where(Function(itm) itm.Index = index).FirstOrDefault()
    Else
      Dim result As T = Where(Function(itm) (Not String.IsNullOrWhiteSpace(itm.Name)) AndAlso String.Equals(itm.Name, name, StringComparison.CurrentCultureIgnoreCase)).FirstOrDefault()
      If result Is Nothing Then _
        Return Where(Function(itm) itm.Index = index AndAlso String.IsNullOrWhiteSpace(itm.Name)).FirstOrDefault()

      Return result
    End If
  End Function

  Public Sub ResetChecked()
    If Count = 0 Then Return
    Dim column As T
    For Each column In Me
      column.Checked = False
    Next
  End Sub

  ''' <summary>
  ''' Every column goes back to -1, so the next CheckDisplayIndex sets DisplayIndex from Index.
  ''' </summary>
  Public Sub ResetDisplayIndex()
    If Count = 0 Then Return
    Dim column As T
    For Each column In Me
      column.DisplayIndex = -1
    Next
  End Sub

  ''' <summary>
  '''     Sets the index of the column to the given value.
  '''     All columns with the same or a higher index are moved up by one.
  ''' </summary>
  ''' <param name="col"></param>
  ''' <param name="value"></param>
  Public Sub SetIndex(col As T, ByVal value As Integer)
    ' Every column with Index >= value moves up by one, including col itself, before col takes
    ' the value. Example: indexes 0,1,2 and col at 2 set to 1 gives 0,2,1. Any gaps this leaves
    ' are closed by FixIndex on the next Find.
    If value = -1 OrElse Count = 0 OrElse col Is Nothing Then Return

    For Each item As T In From itm As T In Me Where itm.Index >= value
      item.Index += 1
    Next
    col.Index = value
    col.EndEdit()
  End Sub

  Public Sub SetDisplayIndex(col As T, ByVal value As Integer)
    If value = -1 OrElse Count = 0 OrElse col Is Nothing Then Return
    col.DisplayIndex = value

    ' If another column already has this display position, col moves behind the highest one in
    ' use. Example: others at 0,1,2 and col set to 1 gives col 3.
    If (From itm In Me Where itm.DisplayIndex = value).Count > 1 Then
      Dim maxDispIdx = (From itm In Me Where itm.DisplayIndex > -1).Max(Function(itm) itm.DisplayIndex)
      col.DisplayIndex = maxDispIdx + 1
    End If

    col.EndEdit()
  End Sub

  ''' <summary>
  ''' Prüft ob alle Spalten einen DisplayIndex erhalten haben.
  ''' Sollte eine spaltennummer größer sein als der DisplayIndex,
  ''' Dann stimmt die Reihenfolge nicht und müssen alle neu berechnet werden.
  ''' </summary>
  ''' <returns>True wenn Änderungen falls OldOrder abweicht.</returns>
  Public Function CheckDisplayIndex() As Boolean
    ' Only the highest DisplayIndex is compared with Count - 1; duplicates below it are not
    ' detected. Returns True whenever a value was assigned or renumbered.
    If Count = 0 Then Return False

    Dim haveChanged As Boolean
    ' Columns without a position take their Index, in Index order. Collisions are pushed to the
    ' end by SetDisplayIndex.
    Dim itms = (From col In Me Where col.DisplayIndex < 0 Order By col.Index).ToList
    If itms.Count > 0 Then
      Dim oldItem As T
      For Each oldItem In itms
        SetDisplayIndex(oldItem, oldItem.Index)
      Next
      haveChanged = True
    End If

    Dim maxIndex As Integer = (From col In Me Select col.DisplayIndex).Max
    If maxIndex = Count - 1 Then Return haveChanged

    ' Renumbers 0..Count-1 and keeps the current display order. Example: 0,2,5 with three
    ' columns becomes 0,1,2.
    itms = (From col In Me Order By col.DisplayIndex).ToList
    Dim dispIdx As Integer
    For Each oldItem In itms
      oldItem.DisplayIndex = dispIdx
      oldItem.EndEdit()
      dispIdx += 1
    Next

    Return True
  End Function

  ''' <summary>
  ''' Removes the column with the given index from the collection.
  ''' </summary>
  ''' <param name="index"></param>
  Public Sub Remove(index As Integer)
    ' The argument is a column Index, not a list position. The bounds check against Count
    ' assumes indexes are contiguous.
    If index < 0 OrElse index >= Count Then Return
    Dim vItm As T = Find(index)
    If vItm Is Nothing Then Return

    MyBase.Remove(vItm)
  End Sub

  ''' <summary>
  ''' Sets the values of the columns to have a reasonable index.
  ''' </summary>
  Private Sub FixIndex()
    If Count = 0 Then Return
    ' Renumbering only runs when the highest Index exceeds Count - 1. Relative order is kept,
    ' e.g. 0,2,5 becomes 0,1,2. Duplicates within range are left alone.
    If (From itm In Me Select itm.Index).Max > Count - 1 Then
      Dim newIndex As Integer = 0
      For Each col In (From itm In Me Order By itm.Index).ToList
        col.Index = newIndex
        newIndex += 1
        col.EndEdit()
      Next
    End If
  End Sub

  Friend Overridable Sub SetDefaultSort()
    Sort = "Index"
    ApplySort()
  End Sub

  ''' <summary>
  ''' Drops the columns with the highest Index until targetCount remain. Example: 5 columns and
  ''' targetCount 3 removes Index 4 and then 3. Index and display numbering are then closed up,
  ''' and the caller's sort is restored.
  ''' </summary>
  Protected Friend Sub RemoveToManyCols(targetCount As Integer)
    If targetCount >= Count Then Return

    Dim saveSort As String = Me.Sort
    Sort = "Index"
    ApplySort()
    For indx = Count - 1 To targetCount Step -1
      Remove(indx)
    Next
    FixIndex()
    CheckDisplayIndex()
    Me.Sort = saveSort
    ApplySort()

    ' Marked as changed even when nothing was removed.
    SetHasChanges()
  End Sub
#End Region

End Class
