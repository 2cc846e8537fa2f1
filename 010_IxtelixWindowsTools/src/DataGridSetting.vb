' Holds the XML-serializable settings for one data grid, identified by namespace, window name and
' grid name, together with its column settings, plus a collection of such grid settings that can
' be searched by that key triple. The generic base holds the three identifying values and declares
' Columns as abstract; the concrete DataGridSetting fixes the column types and creates its column
' collection on demand. Default sorting cascades downward: the grid collection first asks each
' grid to sort its columns by Index, then sorts the grids themselves by namespace, window and
' name.
Imports System.Text
Imports System.Xml.Serialization
Imports Ixtelix.Core

''' <summary>
''' Hält die XML-Informationen eines Datagrids
''' </summary>
<Serializable>
<XmlType>
Public Class DataGridSetting
  Inherits DataGridSetting(Of DataGridColumnSetting, DataGridColumnSettings)

  ''' <summary>
  ''' Gets a collection of columns.
  ''' </summary>
  <XmlElement(GetType(DataGridColumnSettings))>
  Public Overrides ReadOnly Property Columns As DataGridColumnSettings
    Get
      ' The column collection is created and stored on first read, so this property returns a
      ' collection instead of Nothing when none has been stored yet.
      If GetRelObject(Of DataGridColumnSettings)("Columns") Is Nothing _
      Then SetRelObject("Columns", New DataGridColumnSettings)
      Return GetRelObject(Of DataGridColumnSettings)("Columns")
    End Get
  End Property
End Class

''' <summary>
''' Hält die XML-Informationen eines Datagrids
''' </summary>
<Serializable>
Public MustInherit Class DataGridSetting(Of TColumn As DataGridColumnSetting, TColumns As {DataGridColumnSettings(Of TColumn), New})
  Inherits EditableObjectExtended

  ''' <summary>
  ''' Gets a collection of columns.
  ''' </summary>
  <XmlIgnore()>
  Public MustOverride ReadOnly Property Columns As TColumns

  ''' <summary>
  ''' The class is MustInherit, so only subclasses that supply Columns, such as DataGridSetting, can
  ''' be created.
  ''' </summary>
  Protected Sub New()
  End Sub


#Region " Properties "

  ''' <summary>
  ''' The Namespace
  ''' </summary>
  <XmlAttribute("NS")>
  Public Property [NameSpace] As String
    Get
      ' Reads the value stored under the key "NameSpace" and returns an empty string when nothing
      ' has been set.
      Return GetData("NameSpace", "")
    End Get
    Set(value As String)
      SetData("NameSpace", value)
    End Set
  End Property

  ''' <summary>
  ''' The window
  ''' </summary>
  <XmlAttribute("WinName")>
  Public Property WindowName As String
    Get
      Return GetData("WindowName", "")
    End Get
    Set(value As String)
      SetData("WindowName", value)
    End Set
  End Property

  ''' <summary>
  ''' The name of the datagrid
  ''' </summary>
  <XmlAttribute("Name")>
  Public Property Name As String
    Get
      Return GetData("Name", "")
    End Get
    Set(value As String)
      SetData("Name", value)
    End Set
  End Property

#End Region
#Region " Methods "

  ''' <summary>
  ''' Return the name together with namespace and window
  ''' </summary>
  Public Overrides Function ToString() As String
    ' Builds "Name (NameSpace.WindowName)" and leaves out any empty part, e.g. Name "Orders",
    ' NameSpace "App", WindowName "Main" gives "Orders (App.Main)", an empty NameSpace gives
    ' "Orders (.Main)", and an empty WindowName gives "Orders (App)".
    Dim dInf As New StringBuilder
    dInf.Append(Name)
    dInf.Append(" (")
    If Not String.IsNullOrWhiteSpace([NameSpace]) Then dInf.Append([NameSpace])
    If Not String.IsNullOrWhiteSpace(WindowName) Then
      dInf.Append(".")
      dInf.Append(WindowName)
    End If
    dInf.Append(")")
    Return dInf.ToString
  End Function

  ''' <summary>
  ''' Always returns True, so no combination of property values is rejected.
  ''' </summary>
  Protected Overrides Function Validating() As Boolean
    Return True
  End Function

  ''' <summary>
  ''' Passes the call to the column collection, which sets its Sort to "Index" and applies it.
  ''' </summary>
  Protected Friend Sub SetDefaultSort()
    Me.Columns.SetDefaultSort()
  End Sub

#End Region

End Class

''' <summary>
''' Hält die XML-Informationen der Datagrids
''' </summary>
<Serializable>
<XmlType>
Public Class DataGridSettings
  Inherits EditableObjectsExtended(Of DataGridSetting)

#Region " Methods "

  ''' <summary>
  ''' Matches all three keys case-insensitively with ordinal comparison and returns the first match,
  ''' or Nothing if none matches or the collection is empty.
  ''' </summary>
  Public Function Find(ByVal [nameSpace] As String, ByVal windowName As String, ByVal name As String) As DataGridSetting
    If Me.Count <= 0 Then Return Nothing

    Return (From setting In Me
            Where String.Equals(setting.NameSpace, [nameSpace], StringComparison.OrdinalIgnoreCase) AndAlso
                   String.Equals(setting.WindowName, windowName, StringComparison.OrdinalIgnoreCase) AndAlso
                   String.Equals(setting.Name, name, StringComparison.OrdinalIgnoreCase)).FirstOrDefault
  End Function

  Public Function Exists(ByVal [nameSpace] As String, ByVal windowName As String, ByVal name As String) As Boolean
    If Me.Count <= 0 Then Return False
    If Me.Find([nameSpace], windowName, name) Is Nothing Then Return False

    Return True
  End Function

  ''' <summary>
  ''' Returns False for Nothing; otherwise compares by the key triple rather than by reference, so a
  ''' different instance with the same namespace, window and name counts as existing.
  ''' </summary>
  Public Function Exists(ByVal item As DataGridSetting) As Boolean
    If item Is Nothing Then Return False

    Return Me.Exists(item.NameSpace, item.WindowName, item.Name)
  End Function

  Friend Sub SetDefaultSort()
    If Me.Count = 0 Then Return

    ' Each grid's columns are sorted by Index before the grids themselves are sorted.
    For Each setting In Me
      setting.SetDefaultSort()
    Next
    Me.Sort = "[NameSpace], WindowName, Name"
    ApplySort()
  End Sub

#End Region

End Class
