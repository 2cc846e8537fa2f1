Imports System.ComponentModel

''' <summary>
''' Vergleicht Objekte anhand des Werts einer Eigenschaft.
''' </summary>
<Serializable>
Public Class PropertyComparer : Implements Collections.IComparer

  ''' <summary>
  ''' Neither field is serialized. After deserializing, set Property and Direction before
  ''' comparing, since Compare reads _property directly.
  ''' </summary>
  <NonSerialized>
  Private _property As PropertyDescriptor
  <NonSerialized>
  Private _direction As ListSortDirection

  ''' <summary>
  ''' Sichert den Constructor als geschützt
  ''' </summary>
  ''' <param name="propDesc"></param>
  ''' <param name="sortDirection"></param>
  Protected Sub New(propDesc As PropertyDescriptor, sortDirection As ListSortDirection)
    ' Protected, so instances come from PropertyComparer(Of T) or another subclass.
    _property = propDesc
    _direction = sortDirection
  End Sub

  ''' <summary>
  ''' Rückgabe der Eigenschaft die sortiert werden soll.
  ''' </summary>
  <Xml.Serialization.XmlIgnore>
  Public Property [Property] As PropertyDescriptor
    Get
      Return _property
    End Get
    Set(value As PropertyDescriptor)
      _property = value
    End Set
  End Property

  ''' <summary>
  ''' Setzt oder gibt die Richtung der Sortierung zurück.
  ''' </summary>
  ''' <returns></returns>
  <Xml.Serialization.XmlIgnore>
  Public Property Direction As ListSortDirection
    Get
      Return _direction
    End Get
    Set(value As ListSortDirection)
      _direction = value
    End Set
  End Property

  ''' <summary>
  ''' Sichert die Compare Methode als geschützt
  ''' </summary>
  ''' <param name="x"></param>
  ''' <param name="y"></param>
  ''' <returns></returns>
  Protected Function Compare(x As Object, y As Object) As Integer
    ' Both objects must carry the property described by _property.
    Dim vx As Object = _property.GetValue(x)
    Dim vy As Object = _property.GetValue(y)
    ' A Nothing value is not IComparable, so it goes to the text branch and sorts like an empty
    ' string.
    If TypeOf (vx) Is IComparable Then
      If vx Is Nothing Then
        If vy Is Nothing Then
          Compare = 0
        Else
          Compare = -(DirectCast(vy, IComparable).CompareTo(Nothing))
        End If
      Else
        ' CompareTo usually needs both values to be the same type. Example: Integer 5 against
        ' String "5" throws an ArgumentException.
        Compare = DirectCast(vx, IComparable).CompareTo(vy)
      End If
    Else
      If vx Is Nothing Then
        vx = ""
      End If
      If vy Is Nothing Then
        vy = ""
      End If
      ' Values that are not comparable are ordered by their text in the current culture. For
      ' example, text "10" sorts before "9".
      Compare = [String].Compare(vx.ToString(), vy.ToString(), StringComparison.CurrentCulture)
    End If
    ' Descending order just flips the sign of the ascending result.
    If _direction = ListSortDirection.Descending Then
      Compare = -Compare
    End If
  End Function

  ''' <summary>
  ''' Vergleicht die Objekte X und Y.
  ''' </summary>
  ''' <param name="x"></param>
  ''' <param name="y"></param>
  ''' <returns></returns>
  Private Function Icomp_Compare(x As Object, y As Object) As Integer Implements Collections.IComparer.Compare
    Return Compare(x, y)
  End Function
End Class

''' <summary>
''' Generische Variante des PropertyComparer.
''' </summary>
''' <typeparam name="T"></typeparam>
<Serializable>
Public Class PropertyComparer(Of T) : Inherits PropertyComparer : Implements Generic.IComparer(Of T)

  ''' <summary>
  ''' Stellt ein neues Objekt bereit.
  ''' </summary>
  ''' <param name="propDesc"></param>
  ''' <param name="direction"></param>
  Public Sub New(propDesc As PropertyDescriptor, direction As ListSortDirection)
    MyBase.New(propDesc, direction)
  End Sub

  ''' <summary>
  ''' Führt den Vergleich durch.
  ''' </summary>
  ''' <param name="x"></param>
  ''' <param name="y"></param>
  ''' <returns></returns>
  Protected Overloads Function Compare(x As T, y As T) As Integer
    ' T is boxed and handed to the untyped comparison.
    Return MyBase.Compare(x, y)
  End Function

  ''' <summary>
  ''' Vergleicht die Objekte X und Y.
  ''' </summary>
  ''' <param name="x"></param>
  ''' <param name="y"></param>
  ''' <returns></returns>
  Private Function IGenericComp_Compare(x As T, y As T) As Integer Implements Generic.IComparer(Of T).Compare
    Return Compare(x, y)
  End Function
End Class
