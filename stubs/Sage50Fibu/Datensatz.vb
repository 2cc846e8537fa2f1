' Stand-in for the Sage 50 Fibu COM server: a record object. Its properties hold the current record;
' SetIndex picks the sort key, Lesen reads by the primary key, and LesenRel reads relative to the key
' values the properties hold now: 0 first, 1 equal, 2 the record before, 3 the record after.
' Results are 0 (read), 4 (not found) or 9 (no further record).
Imports System.Globalization
Imports System.Reflection

Public MustInherit Class Datensatz
    Private ReadOnly _rows As New List(Of Dictionary(Of String, Object))
    Private ReadOnly _fields As PropertyInfo()
    Private _index As Integer

    Protected Sub New(root As XElement, element As String)
        _fields = Me.GetType().GetProperties(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly)
        For Each e In root.Elements(element)
            Dim row As New Dictionary(Of String, Object)
            For Each field In _fields
                Dim value = e.Attribute(field.Name)
                row(field.Name) = If(value Is Nothing, If(field.PropertyType Is GetType(String), "", Activator.CreateInstance(field.PropertyType)),
                                     Convert.ChangeType(value.Value, field.PropertyType, CultureInfo.InvariantCulture))
            Next
            _rows.Add(row)
        Next
    End Sub

    ''' <summary>Key fields of a sort key; the first field of index 0 is the primary key.</summary>
    Protected MustOverride Function KeyFields(index As Integer) As String()

    Friend ReadOnly Property Anzahl As Integer
        Get
            Return _rows.Count
        End Get
    End Property

    Public Sub SetIndex(index As Integer)
        _index = index
    End Sub

    Public Function Lesen(key As Object) As Short
        Dim field = _fields.First(Function(f) f.Name = KeyFields(0)(0))
        Dim wanted = Convert.ChangeType(key, field.PropertyType, CultureInfo.InvariantCulture)
        Dim row = _rows.FirstOrDefault(Function(r) r(field.Name).Equals(wanted))
        If row Is Nothing Then Return 4
        Load(row)
        Return 0
    End Function

    Public Function LesenRel(mode As Integer) As Integer
        Dim keys = KeyFields(_index)
        Dim current = keys.Select(Function(k) _fields.First(Function(f) f.Name = k).GetValue(Me)).ToArray()
        Dim sorted = _rows.OrderBy(Function(r) keys.Select(Function(k) r(k)).ToArray(), New KeyComparer).ToList()
        Dim comparer As New KeyComparer
        Dim row As Dictionary(Of String, Object) = Nothing
        Select Case mode
            Case 0
                row = sorted.FirstOrDefault()
            Case 1
                row = sorted.FirstOrDefault(Function(r) comparer.Compare(keys.Select(Function(k) r(k)).ToArray(), current) = 0)
                If row Is Nothing Then Return 4
            Case 2
                row = sorted.LastOrDefault(Function(r) comparer.Compare(keys.Select(Function(k) r(k)).ToArray(), current) < 0)
            Case 3
                row = sorted.FirstOrDefault(Function(r) comparer.Compare(keys.Select(Function(k) r(k)).ToArray(), current) > 0)
        End Select
        If row Is Nothing Then Return 9
        Load(row)
        Return 0
    End Function

    Private Sub Load(row As Dictionary(Of String, Object))
        For Each field In _fields
            field.SetValue(Me, row(field.Name))
        Next
    End Sub

    Private Class KeyComparer
        Implements IComparer(Of Object())
        Public Function Compare(x As Object(), y As Object()) As Integer Implements IComparer(Of Object()).Compare
            For i = 0 To x.Length - 1
                Dim result = If(TypeOf x(i) Is String, String.Compare(CStr(x(i)), CStr(y(i)), StringComparison.OrdinalIgnoreCase), CType(x(i), IComparable).CompareTo(y(i)))
                If result <> 0 Then Return result
            Next
            Return 0
        End Function
    End Class
End Class

Public Class Buchungen
    Inherits Datensatz
    Public Sub New(root As XElement)
        MyBase.New(root, "Buchung")
    End Sub
    Public Property BelegNr As Integer
    Public Property BelegIndex As Short
    Public Property KontoNr As String
    Public Property GKontoNr As String
    Public Property Betrag As Double
    Public Property BetragSteuer As Double
    Public Property IstErsteBOP As Boolean
    Public Property OPNr As String
    Public Property PKNr As Integer
    Public Property Text As String
    Public Property Datum As Date
    Public Property Ursprung As Integer

    ''' <summary>0 Beleg, 1 Konto, 2 PK-Nr., 3 OP-Nr.; each ends with the Beleg to be unique.</summary>
    Protected Overrides Function KeyFields(index As Integer) As String()
        Select Case index
            Case 1
                Return {"KontoNr", "Datum", "BelegNr", "BelegIndex"}
            Case 2
                Return {"PKNr", "Datum", "BelegNr", "BelegIndex"}
            Case 3
                Return {"OPNr", "Datum", "BelegNr", "BelegIndex"}
            Case Else
                Return {"BelegNr", "BelegIndex"}
        End Select
    End Function
End Class

Public Class OffenePosten
    Inherits Datensatz
    Public Sub New(root As XElement)
        MyBase.New(root, "OP")
    End Sub
    Public Property OPNr As String
    Public Property Text As String
    Public Property Datum As Date
    Public Property BetragFaktura As Double
    Public Property PKNr As Integer
    Public Property AdrId As String

    Protected Overrides Function KeyFields(index As Integer) As String()
        Return If(index = 2, {"PKNr", "OPNr"}, {"OPNr"})
    End Function
End Class

Public Class Personenkonten
    Inherits Datensatz
    Public Sub New(root As XElement)
        MyBase.New(root, "PK")
    End Sub
    Public Property PKNr As Integer
    Public Property AdressID As String
    Public Property Bezeichnung As String
    Public Property Kurzname As String
    Public Property Code As String

    Protected Overrides Function KeyFields(index As Integer) As String()
        Return {"PKNr"}
    End Function
End Class

Public Class Adressen
    Inherits Datensatz
    Public Sub New(root As XElement)
        MyBase.New(root, "Adresse")
    End Sub
    Public Property AdrId As String
    Public Property Name As String
    Public Property Vorname As String
    Public Property Strasse As String
    Public Property PLZ As String
    Public Property Ort As String

    Protected Overrides Function KeyFields(index As Integer) As String()
        Return {"AdrId"}
    End Function
End Class
