' Represents a version number with Major, Minor and optional Build and Revision components,
' editable and serializable like the other EditableObject types. A Build or Revision of -1 marks
' that component as absent. Parsing, the range-checked constructors, ToString and the ordering
' operators all follow this rule, so "1.2" orders below "1.2.0". Components are held in the base
' class's data store under their property names. Equality, hashing, the comparison operators,
' Compare and both CompareTo methods are all built on the four component values, with Compare
' delegating to the = and > operators.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Resources
Imports System.Drawing.Design
Imports Ixtelix.Core
Imports System.Xml.Serialization

''' <summary>
''' The class is sealed so that Equals, which requires the exact same runtime type, stays consistent
''' with the IEquatable implementation.
''' </summary>
<Serializable()>
<XmlType()>
<Description("Stellt eine Version dar mit den üblichen Versionskomponenten Major, Minor, Build und Revision.")>
<Editor(GetType(EditorVersion), GetType(UITypeEditor))>
<TypeConverter(GetType(ConverterVersion))>
Public NotInheritable Class Version
    Inherits EditableObject
    Implements IEquatable(Of Version)
    Implements IComparable
    Implements IComparable(Of Version)
    Implements ICloneable

    <Description("Initialisiert eine neue Version.")>
    Public Sub New()
        ' Only Build and Revision are set explicitly, to -1, so a new instance counts as a
        ' two-part version.
        Me.Build = -1
        Me.Revision = -1
    End Sub

    <Description("Initialisiert eine neue Version.")>
    Public Sub New(version As String)
        ' Unlike the overload with a delimiter, an empty or missing string does not throw here.
        ' Build and Revision become -1, and Major and Minor are left as the base store supplies
        ' them.
        If version Is Nothing OrElse String.IsNullOrEmpty(version) Then
            Me.Build = -1
            Me.Revision = -1

            Exit Sub
        End If

        ' The text is parsed with "." as delimiter and the four components are copied over; parse
        ' errors such as FormatException propagate to the caller.
        Dim v As Ixtelix.Utilities.Version = Ixtelix.Utilities.Version.Parse(version, "."c)
        Me.Major = v.Major
        Me.Minor = v.Minor
        Me.Build = v.Build
        Me.Revision = v.Revision

        v = Nothing
    End Sub

    <Description("Initialisiert eine neue Version.")>
    Public Sub New(version As String, delimiter As Char)
        ' This overload requires non-empty text and throws ArgumentException instead of producing
        ' a default version.
        If version Is Nothing OrElse String.IsNullOrEmpty(version) Then
            Throw New ArgumentException("Es wurde keine Version übergeben.", "version")
        End If

        If String.IsNullOrEmpty(delimiter) Then
            Throw New ArgumentException("Es wurde kein Delimiter übergeben.", "delimiter")
        End If

        Dim v As Ixtelix.Utilities.Version = Ixtelix.Utilities.Version.Parse(version, delimiter)
        Me.Major = v.Major
        Me.Minor = v.Minor
        Me.Build = v.Build
        Me.Revision = v.Revision

        v = Nothing
    End Sub

    <Description("Initialisiert eine neue Version.")>
    Public Sub New(major As Integer, minor As Integer)
        If major < 0 Then
            Throw New ArgumentOutOfRangeException("major", "Die Hauptversionsnummer muss mindestens 0 sein!")
        End If

        If minor < 0 Then
            Throw New ArgumentOutOfRangeException("minor", "Die Nebenversionsnummer muss mindestens 0 sein!")
        End If

        Me.Major = major
        Me.Minor = minor
        Me.Build = -1
        Me.Revision = -1
    End Sub

    <Description("Initialisiert eine neue Version.")>
    Public Sub New(major As Integer, minor As Integer, build As Integer)
        If major < 0 Then
            Throw New ArgumentOutOfRangeException("major", "Die Hauptversionsnummer muss mindestens 0 sein!")
        End If

        If minor < 0 Then
            Throw New ArgumentOutOfRangeException("minor", "Die Nebenversionsnummer muss mindestens 0 sein!")
        End If

        If build < 0 Then
            Throw New ArgumentOutOfRangeException("build", "Die Buildnummer muss mindestens 0 sein!")
        End If

        Me.Major = major
        Me.Minor = minor
        Me.Build = build
        Me.Revision = -1
    End Sub

    <Description("Initialisiert eine neue Version.")>
    Public Sub New(major As Integer, minor As Integer, build As Integer, revision As Integer)
        If major < 0 Then
            Throw New ArgumentOutOfRangeException("major", "Die Hauptversionsnummer muss mindestens 0 sein!")
        End If

        If minor < 0 Then
            Throw New ArgumentOutOfRangeException("minor", "Die Nebenversionsnummer muss mindestens 0 sein!")
        End If

        If build < 0 Then
            Throw New ArgumentOutOfRangeException("build", "Die Buildnummer muss mindestens 0 sein!")
        End If

        If revision < 0 Then
            Throw New ArgumentOutOfRangeException("revision", "Die Revisionsnummer muss mindestens 0 sein!")
        End If

        Me.Major = major
        Me.Minor = minor
        Me.Build = build
        Me.Revision = revision
    End Sub

#Region "Properties"
    ''' <summary>
    ''' Each component is read from and written to the base store by name, so edit transactions and
    ''' change notifications of EditableObject apply to it. The setters accept any integer,
    ''' including values below -1.
    ''' </summary>
    <XmlAttribute()>
    <Browsable(True)>
    <DefaultValue(0)>
    <DisplayName("1) Major")>
    <Description("Major-Nummer (Hauptkomponente)")> '<-- Für lokalisierung im PropertyGrid
    Public Property Major As Integer
        Get
            Return MyBase.GetData(Of Integer)("Major")
        End Get
        Set(value As Integer)
            MyBase.SetData(Of Integer)("Major", value)
        End Set
    End Property

    <XmlAttribute()>
    <Browsable(True)>
    <DefaultValue(0)>
    <DisplayName("2) Minor")>
    <Description("Minor-Nummer (Nebenkomponente)")> '<-- Für lokalisierung im PropertyGrid
    Public Property Minor As Integer
        Get
            Return MyBase.GetData(Of Integer)("Minor")
        End Get
        Set(value As Integer)
            MyBase.SetData(Of Integer)("Minor", value)
        End Set
    End Property

    ''' <summary>
    ''' The default of -1 matches the absent marker, so XmlSerializer omits an absent Build;
    ''' Revision follows the same rule.
    ''' </summary>
    <XmlAttribute()>
    <Browsable(True)>
    <DefaultValue(-1)>
    <DisplayName("3) Build")>
    <Description("Build-Nummer (Buildkomponente)")> '<-- Für lokalisierung im PropertyGrid
    Public Property Build As Integer
        Get
            Return MyBase.GetData(Of Integer)("Build")
        End Get
        Set(value As Integer)
            MyBase.SetData(Of Integer)("Build", value)
        End Set
    End Property

    <XmlAttribute()>
    <Browsable(True)>
    <DefaultValue(-1)>
    <DisplayName("4) Revision")>
    <Description("Revision-Nummer (Revisionskomponente)")> '<-- Für lokalisierung im PropertyGrid
    Public Property Revision As Integer
        Get
            Return MyBase.GetData(Of Integer)("Revision")
        End Get
        Set(value As Integer)
            MyBase.SetData(Of Integer)("Revision", value)
        End Set
    End Property
#End Region

#Region "Shared-Methods"
    <Description("Konvertiert die Zeichenfolgendarstellung einer Versionsnummer in ein entsprechendes ""Version""-Objekt.")>
    Public Shared Function Parse(input As String) As Version
        Return Version.Parse(input, "."c)
    End Function

    <Description("Konvertiert die Zeichenfolgendarstellung einer Versionsnummer in ein entsprechendes ""Version""-Objekt.")>
    Public Shared Function Parse(input As String, delimiter As Char) As Version
        'Ref: https://referencesource.microsoft.com/#mscorlib/system/version.cs

        If input Is Nothing OrElse String.IsNullOrEmpty(input) Then
            Throw New ArgumentException("Es wurde keine Version übergeben.", "input")
        End If
        If String.IsNullOrEmpty(delimiter) Then
            Throw New ArgumentException("Es wurde kein Delimiter übergeben.", "delimiter")
        End If

        Dim result As Version
        Dim _Major As Integer
        Dim _Minor As Integer
        Dim _Build As Integer = -1
        Dim _Revision As Integer = -1
        ' StringSplitOptions.None keeps empty pieces, so "1..2" yields an empty middle part that
        ' fails Integer.TryParse and raises FormatException.
        Dim parts As String() = input.Split(New Char() {delimiter}, StringSplitOptions.None)

        If parts.Length < 1 Then
            Throw New ArgumentException("Der übergebene Versions-String enthält zuwenige Versionskomponenten. Es müssen mindestens zwei enthalten sein.", "input")
        End If
        ' More than four pieces, as in "1.2.3.4.5", are rejected before any number is parsed.
        If parts.Length > 4 Then
            Throw New ArgumentException("Der übergebene Versions-String enthält zuviele Versionskomponenten. Es dürfen maximal vier enthalten sein.", "input")
        End If

        ' Each piece is parsed into its component by position. Pieces that are not present leave
        ' Build and Revision at -1. Integer.TryParse accepts surrounding whitespace and a sign, so
        ' a negative Major or Minor reaches the constructor's range check.
        For i As Integer = 0 To parts.Length - 1
            Select Case i
                Case 0
                    If Not Integer.TryParse(parts(i), _Major) Then
                        Throw New FormatException("Die Major-Komponente enthält keine Zahl.")
                    End If
                Case 1
                    If Not Integer.TryParse(parts(i), _Minor) Then
                        Throw New FormatException("Die Minor-Komponente enthält keine Zahl.")
                    End If
                Case 2
                    If Not Integer.TryParse(parts(i), _Build) Then
                        Throw New FormatException("Die Build-Komponente enthält keine Zahl.")
                    End If
                Case 3
                    If Not Integer.TryParse(parts(i), _Revision) Then
                        Throw New FormatException("Die Revision-Komponente enthält keine Zahl.")
                    End If
            End Select
        Next

        ' The constructor is chosen by which components were found. For example, "3.1" goes to the
        ' two-part constructor and "3.1.7" to the three-part one, so only parsed components leave
        ' the absent state.
        If _Build < 0 Then
            result = New Version(_Major, _Minor)

        ElseIf _Revision < 0 Then
            result = New Version(_Major, _Minor, _Build)

        Else
            result = New Version(_Major, _Minor, _Build, _Revision)

        End If

        Return result
    End Function
#End Region

#Region "Methods"
    ''' <summary>
    ''' No rules apply to a Version on its own; owners such as ProductInfo decide which values are
    ''' acceptable.
    ''' </summary>
    Protected Overrides Function Validating() As Boolean
        Return True
    End Function

    <Description("Gibt die Version als String zurück.")>
    Public Overrides Function ToString() As String
        Return ToString("."c)
    End Function

    <Description("Gibt die Version als String mit dem angegebenen Trennzeichen zurück.")>
    Public Overloads Function ToString(delimiter As Char) As String
        If delimiter = "" Then
            delimiter = "."c
        End If
        ' Components are formatted with CurrentCulture. With Build 5 and Revision -1 the result is
        ' "1.2.5"; with both at -1 it is "1.2".
        Dim result As String = Me.Major.ToString(CultureInfo.CurrentCulture)
        result = result & delimiter & Me.Minor.ToString(CultureInfo.CurrentCulture)
        If (Me.Build > -1) Then
            result = result & delimiter & Me.Build.ToString(CultureInfo.CurrentCulture)
        End If
        If (Me.Revision > -1) Then
            result = result & delimiter & Me.Revision.ToString(CultureInfo.CurrentCulture)
        End If
        Return result
    End Function

    <Description("Gibt die angebenen Versions-Komponenten als String zurück.")>
    Public Overloads Function ToString(fieldCount As Integer) As String
        Return ToString(fieldCount, "."c)
    End Function

    <Description("Gibt die angebenen Versions-Komponenten als String zurück.")>
    Public Overloads Function ToString(fieldCount As Integer, delimiter As Char) As String
        Return ToString(fieldCount, delimiter, Nothing)
    End Function

    <Description("Gibt die angebenen Versions-Komponenten als String zurück.")>
    Public Overloads Function ToString(fieldCount As Integer, delimiter As Char, ParamArray komponentenFormats As String()) As String
        If (fieldCount < 1) Then
            Throw New ArgumentException("Der Wert muss zwischen 1 und 4 liegen!", "fieldCount")
        End If
        If fieldCount > 4 Then
            Throw New ArgumentException("Der Wert muss zwischen 1 und 4 liegen!", "fieldCount")
        End If
        If fieldCount = 3 And Me.Build = -1 Then
            Throw New ArgumentException("Die Komponenten Build und Revision sind nicht initialisiert!", "fieldCount")
        End If
        If fieldCount = 4 And Me.Build = -1 Then
            Throw New ArgumentException("Die Komponenten Build und Revision sind nicht initialisiert!", "fieldCount")
        End If
        If fieldCount = 4 And Me.Revision = -1 Then
            Throw New ArgumentException("Die Komponente Revision ist nicht initialisiert!", "fieldCount")
        End If
        If delimiter = "" Then
            delimiter = "."c
        End If

        If (fieldCount = 0) Then
            Return ""
        End If

        Dim result As String = ""
        ' komponentenFormats gives a numeric format string per component by position. When fewer
        ' formats than fields are given, the later fields reuse the last format; for example
        ' ToString(3, "."c, "00") on 1.2.3 gives "01.02.03".
        If komponentenFormats IsNot Nothing AndAlso komponentenFormats.Length > 0 Then
            'Formatierung je Feld, für fieldCount
            If (fieldCount >= 1) Then
                If komponentenFormats.Length >= 1 Then result &= Me.Major.ToString(komponentenFormats(0), CultureInfo.CurrentCulture) Else result &= Me.Major.ToString(komponentenFormats(komponentenFormats.Length - 1), CultureInfo.CurrentCulture)
            End If
            If (fieldCount >= 2) Then
                If komponentenFormats.Length >= 2 Then result &= delimiter & Me.Minor.ToString(komponentenFormats(1), CultureInfo.CurrentCulture) Else result &= delimiter & Me.Minor.ToString(komponentenFormats(komponentenFormats.Length - 1), CultureInfo.CurrentCulture)
            End If
            If (fieldCount >= 3) Then
                If komponentenFormats.Length >= 3 Then result &= delimiter & Me.Build.ToString(komponentenFormats(2), CultureInfo.CurrentCulture) Else result &= delimiter & Me.Build.ToString(komponentenFormats(komponentenFormats.Length - 1), CultureInfo.CurrentCulture)
            End If
            If (fieldCount >= 4) Then
                If komponentenFormats.Length >= 4 Then result &= delimiter & Me.Revision.ToString(komponentenFormats(3), CultureInfo.CurrentCulture) Else result &= delimiter & Me.Revision.ToString(komponentenFormats(komponentenFormats.Length - 1), CultureInfo.CurrentCulture)
            End If

        Else

            ' Without formats each component is printed with CurrentCulture, the same as the
            ' single-delimiter overload but truncated to fieldCount.
            If (fieldCount >= 1) Then
                result &= Me.Major.ToString(CultureInfo.CurrentCulture)
            End If
            If (fieldCount >= 2) Then
                result &= delimiter & Me.Minor.ToString(CultureInfo.CurrentCulture)
            End If
            If (fieldCount >= 3) Then
                result &= delimiter & Me.Build.ToString(CultureInfo.CurrentCulture)
            End If
            If (fieldCount >= 4) Then
                result &= delimiter & Me.Revision.ToString(CultureInfo.CurrentCulture)
            End If
        End If

        Return result
    End Function

    <Description("Erstellt eine Kopie des aktuellen Objekts.")>
    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' Starting from the parameterless constructor and copying all four values keeps -1 markers
        ' intact, which the range-checked constructors would reject. The copy is a separate
        ' instance, so editing it does not affect the original.
        Dim copy As New Version()
        copy.Major = Me.Major
        copy.Minor = Me.Minor
        copy.Build = Me.Build
        copy.Revision = Me.Revision
        Return copy
    End Function
#End Region

#Region "Operators"
    ''' <summary>
    ''' Only another instance of exactly this type can be equal. Absent components take part in the
    ''' comparison, so 1.2 (Build -1) does not equal 1.2.0.
    ''' </summary>
    Public Overrides Function Equals(obj As Object) As Boolean
        If obj Is Nothing OrElse Me.GetType().Equals(obj.GetType()) = False Then
            Return False
        End If

        With CType(obj, Version)
            If Me.Major <> .Major Then Return False
            If Me.Minor <> .Minor Then Return False
            If Me.Build <> .Build Then Return False
            If Me.Revision <> .Revision Then Return False
        End With

        Return True
    End Function

    Public Overloads Function Equals(other As Version) As Boolean Implements System.IEquatable(Of Version).Equals
        If other Is Nothing Then Return False
        If Me.Major <> other.Major Then Return False
        If Me.Minor <> other.Minor Then Return False
        If Me.Build <> other.Build Then Return False
        If Me.Revision <> other.Revision Then Return False
        Return True
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return Me.Major + Me.Minor + Me.Build + Me.Revision
    End Function

    Public Shared Operator =(objA As Version, objB As Version) As Boolean
        If objA Is Nothing Then
            'objA wurde als nothing übergeben.
            Return False
        Else
            'Vergleich, da objA nicht nothing ist - entweder equal(true) oder nicht.
            Return objA.Equals(objB)
        End If
    End Operator

    Public Shared Operator <>(objA As Version, objB As Version) As Boolean
        If objA Is Nothing Then
            'objA wurde als nothing übergeben.
            Return False
        Else
            'Vergleich, da objA nicht nothing ist - nicht equal(true da ungleich) oder doch equal(false)
            Return Not objA.Equals(objB)
        End If
    End Operator

    ''' <summary>
    ''' A non-null value is greater than Nothing. Otherwise components are compared in order Major,
    ''' Minor, Build, Revision, and the first difference decides. For example 1.2.3 is greater than
    ''' 1.2 because Build 3 is greater than -1.
    ''' </summary>
    Public Shared Operator >(objA As Version, objB As Version) As Boolean
        If objA Is Nothing Then
            'objA wurde als nothing übergeben.
            Return False
        End If

        If objB Is Nothing Then
            'objB wurde als nothing übergeben.
            Return True
        End If

        If objA.Major > objB.Major Then
            Return True
        ElseIf objA.Major = objB.Major Then
            If objA.Minor > objB.Minor Then
                Return True
            ElseIf objA.Minor = objB.Minor Then
                If objA.Build > objB.Build Then
                    Return True
                ElseIf objA.Build = objB.Build Then
                    If objA.Revision > objB.Revision Then
                        Return True
                    End If
                End If
            End If
        End If

        Return False
    End Operator

    ''' <summary>
    ''' Mirror of the greater-than operator: Nothing is below any instance, and the first differing
    ''' component decides.
    ''' </summary>
    Public Shared Operator <(objA As Version, objB As Version) As Boolean
        If objB Is Nothing Then
            'objB wurde als nothing übergeben.
            Return False
        End If

        If objA Is Nothing Then
            'objA wurde als nothing übergeben.
            Return True
        End If

        If objA.Major < objB.Major Then
            Return True
        ElseIf objA.Major = objB.Major Then
            If objA.Minor < objB.Minor Then
                Return True
            ElseIf objA.Minor = objB.Minor Then
                If objA.Build < objB.Build Then
                    Return True
                ElseIf objA.Build = objB.Build Then
                    If objA.Revision < objB.Revision Then
                        Return True
                    End If
                End If
            End If
        End If

        Return False
    End Operator

    ''' <summary>
    ''' Two Nothing values count as greater-or-equal. Nothing on the left only is False, and Nothing
    ''' on the right only is True. Otherwise the result is true when the versions are equal or when
    ''' the left one is greater.
    ''' </summary>
    Public Shared Operator >=(objA As Version, objB As Version) As Boolean
        If objA Is Nothing Then
            'objA wurde als nothing übergeben.
            If objB Is Nothing Then
                'Beide Objekte sind nothing
                Return True
            Else
                'Nur objA ist nothing und ungleich, daher - agressiv - false
                Return False
            End If
        End If

        If objB Is Nothing Then
            'Nur objB ist nothing und ungleich objA, daher true
            Return True
        End If

        'Weder objA noch objB sind nothing

        If (objA = objB) Then
            'Wenn gleich ist objA >= objB - konform zu Framework-Vergleich
            Return True
        End If

        'Version 1 > Version 2? Wenn größer true (konform zu framework)
        Return (objA > objB)
    End Operator

    ''' <summary>
    ''' Mirror of the greater-or-equal operator, with the roles of the two operands swapped.
    ''' </summary>
    Public Shared Operator <=(objA As Version, objB As Version) As Boolean
        If objB Is Nothing Then
            'objB wurde als nothing übergeben.
            If objA Is Nothing Then
                'Beide Objekte sind nothing
                Return True
            Else
                'Nur objB ist nothing und ungleich, daher - agressiv - false
                Return False
            End If
        End If

        If objA Is Nothing Then
            'Nur objA ist nothing und ungleich objB, daher true
            Return True
        End If

        'Weder objA noch objB sind nothing

        If (objA = objB) Then
            'Wenn gleich ist objA <= objB - konform zu Framework-Vergleich
            Return True
        End If

        'Version 1 < Version 2? Wenn kleiner true (konform zu framework)
        Return (objA < objB)
    End Operator

    ''' <summary>
    ''' Returns -1, 0 or 1. Nothing sorts before any instance, and two Nothing values are equal. For
    ''' two instances the = and &gt; operators decide, so for example Compare(1.2, 1.2.0) is -1.
    ''' </summary>
    Public Overloads Shared Function Compare(objA As Version, objB As Version) As Integer
        If objA Is Nothing Then
            'objA wurde als nothing übergeben.
            If objB Is Nothing Then
                'Beide Objekte sind nothing
                Return 0
            Else
                'Nur objA ist nothing, daher objB > objA, also -1
                Return -1
            End If
        End If

        If objB Is Nothing Then
            'Nur objB ist nothing, daher objA > objB, also 1
            Return 1
        End If

        'Weder objA noch objB sind nothing

        If objA = objB Then
            Return 0
        ElseIf objA > objB Then
            'objA > objB
            Return 1
        Else
            'objA < objB
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Any instance is greater than Nothing. An argument of another runtime type throws
    ''' ArgumentException instead of being ordered.
    ''' </summary>
    Public Function CompareTo(obj As Object) As Integer Implements System.IComparable.CompareTo
        If obj Is Nothing Then
            Return 1
        End If

        If Me.GetType().Equals(obj.GetType()) = False Then
            Throw New ArgumentException("Das übergebene Objekt ist keine Version!", "obj")
        End If

        Dim v As Version = CType(obj, Version)
        Return Version.Compare(Me, v)
    End Function

    ''' <summary>
    ''' The typed overload skips the type check and uses the same null rule and Compare.
    ''' </summary>
    Public Function CompareTo(other As Version) As Integer Implements System.IComparable(Of Version).CompareTo
        If other Is Nothing Then
            'Objekt ist größer
            Return 1
        End If

        Return Version.Compare(Me, other)
    End Function
#End Region

End Class
