' A plain XML-serializable record of a window's identity (namespace and window name) and its
' placement: window state, top, left, width and height. Every property just reads or writes its
' own backing field. There is no validation, and nothing links State to the stored bounds.
' XmlSerializer matches the short attribute names NS, Name, State, T, L, W and H when reading, so
' renaming any of them stops previously written values from being read back into that property.
Imports System.Windows
Imports System.Xml.Serialization

<Serializable, XmlType()>
Public Class WindowPosition

#Region " Properties "
  ''' <summary>
  ''' The namespace and the window name together identify which window this position belongs to.
  ''' </summary>
  Private _NameSpace As String
  ''' <summary>
  ''' Namespace
  ''' </summary>
  <XmlAttribute("NS")>
  Public Property [NameSpace] As String
    Get
      Return _NameSpace
    End Get
    Set(value As String)
      _NameSpace = value
    End Set
  End Property

  Private _WindowName As String
  ''' <summary>
  ''' Fenster
  ''' </summary>
  <XmlAttribute("Name")>
  Public Property WindowName As String
    Get
      Return _WindowName
    End Get
    Set(value As String)
      _WindowName = value
    End Set
  End Property

  ''' <summary>
  ''' Held independently of the bounds, so a maximized or minimized state can be stored next to the
  ''' size and position values.
  ''' </summary>
  Private _State As WindowState
  ''' <summary>
  ''' Aktuelle Größe eventuell maxmalisiert oder minimalisiert
  ''' </summary>
  <XmlAttribute("State")>
  Public Property State As WindowState
    Get
      Return _State
    End Get
    Set(value As WindowState)
      _State = value
    End Set
  End Property

  ''' <summary>
  ''' Top, Left, Width and Height are kept as Double, the same type that WPF windows use for these
  ''' values.
  ''' </summary>
  Private _Top As Double
  ''' <summary>
  ''' Oben
  ''' </summary>
  <XmlAttribute("T")>
  Public Property Top As Double
    Get
      Return _Top
    End Get
    Set(value As Double)
      _Top = value
    End Set
  End Property

  Private _Left As Double
  ''' <summary>
  ''' Links
  ''' </summary>
  <XmlAttribute("L")>
  Public Property Left As Double
    Get
      Return _Left
    End Get
    Set(value As Double)
      _Left = value
    End Set
  End Property

  Private _Width As Double
  ''' <summary>
  ''' Width
  ''' </summary>
  <XmlAttribute("W")>
  Public Property Width As Double
    Get
      Return _Width
    End Get
    Set(value As Double)
      _Width = value
    End Set
  End Property

  Private _Height As Double
  ''' <summary>
  ''' Height
  ''' </summary>
  <XmlAttribute("H")>
  Public Property Height As Double
    Get
      Return _Height
    End Get
    Set(value As Double)
      _Height = value
    End Set
  End Property

#End Region

End Class
