' Maps user records onto rows of the Users table. Each User property reads or writes a named
' column through the inherited GetRowValue and SetRowValue, and each instance loads the table
' schema once, on first use. Users whose user names differ only in case count as equal and hash
' alike, while sorting compares names in the current culture. Users is the table-backed collection
' of these rows: it adds linear lookups by Id and by user name and passes indexing, counting,
' adding, removing and saving to its base class.
Imports Ixtelix.Coding
Imports Ixtelix.Data.Encryption
Imports System.Runtime.InteropServices

<ComVisible(False)>
<ClassInterface(ClassInterfaceType.None)>
<ComDefaultInterface(GetType(IUser))>
<Guid("348D7B02-15FF-4D40-91D6-2875218870DE")>
Public Class User
    Inherits DataRowObjectEncryption(Of Security)
    Implements IUser
    Implements IComparable(Of User)

#Region "Private Members"

#Region "Felder"

    ''' <summary>
    ''' Caches the Users schema for this instance; it stays Nothing until TableSchema is first read.
    ''' </summary>
    Private _tableSchema As DataTable

#End Region

#End Region

#Region "Constructor"

    Public Sub New()
        MyBase.New()
    End Sub

#End Region

#Region "Properties"

    Public ReadOnly Property Id() As Integer Implements IUser.Id
        Get
            ' Id has no setter, so its value can only come from the row itself.
            Return Me.GetRowValue(Of Integer)("Id")
        End Get
    End Property

    Public Property UserName() As String Implements IUser.UserName
        Get
            Return Me.GetRowValue(Of String)("UserName")
        End Get
        Set(ByVal value As String)
            Me.SetRowValue("UserName", value)
        End Set
    End Property

    Public Property Password() As String Implements IUser.Password
        Get
            Return Me.GetRowValue(Of String)("Password")
        End Get
        Set(ByVal value As String)
            Me.SetRowValue("Password", value)
        End Set
    End Property

    Public Property Name() As String Implements IUser.Name
        Get
            Return Me.GetRowValue(Of String)("Name")
        End Get
        Set(ByVal value As String)
            Me.SetRowValue("Name", value)
        End Set
    End Property

    Public Property Description() As String Implements IUser.Description
        Get
            Return Me.GetRowValue(Of String)("Description")
        End Get
        Set(ByVal value As String)
            Me.SetRowValue("Description", value)
        End Set
    End Property

    Public Property LogOnType() As LogOnTypes Implements IUser.LogOnType
        Get
            Return Me.GetRowValue(Of LogOnTypes)("LogOnType")
        End Get
        Set(ByVal value As LogOnTypes)
            ' The enum is stored as its integer, so NoPasswordPrompt is written as 1, and the
            ' getter converts the stored number back to LogOnTypes.
            Me.SetRowValue("LogOnType", CInt(value))
        End Set
    End Property

    Public Property LastLogOn() As DateTime Implements IUser.LastLogOn
        Get
            Return Me.GetRowValue(Of DateTime)("LastLogOn")
        End Get
        Set(ByVal value As DateTime)
            Me.SetRowValue("LastLogOn", value)
        End Set
    End Property

    Public Property LogOnCount() As Integer Implements IUser.LogOnCount
        Get
            Return Me.GetRowValue(Of Integer)("LogOnCount")
        End Get
        Set(ByVal value As Integer)
            Me.SetRowValue("LogOnCount", value)
        End Set
    End Property

    Protected Overrides ReadOnly Property TableSchema() As DataTable
        Get
            ' The schema is fetched only on the first call; later calls reuse the cached table.
            If Me._tableSchema Is Nothing Then
                Me._tableSchema = SchemaMngr.GetTableSchema("Users")
            End If

            Return Me._tableSchema
        End Get
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' Gibt die Zeichenfolgendarstellung dieses Objekts zurück.
    ''' </summary>
    ''' <returns>Eine <see cref="T:System.String"></see>, die dieses Objekt repräsentiert.</returns>
    Public Overrides Function ToString() As String
        ' Builds "UserName (Name)" and skips empty parts: "abc" with Name "Admin" gives "abc
        ' (Admin)", an empty user name with Name "X" gives " (X)" with a leading space, and two
        ' empty values give "".
        Dim result As String = ""

        If Me.UserName <> "" Then
            result = result & Me.UserName
        End If

        If Me.Name <> "" Then
            result = result & " (" & Me.Name & ")"
        End If

        Return result
    End Function

    ''' <summary>
    ''' User has no dependent data of its own, so deleting reference data reports success without
    ''' doing anything.
    ''' </summary>
    Protected Overrides Function DeleteReferenceData() As Boolean
        Return True
    End Function

    ''' <summary>
    ''' Speichert mögliche referenzierte Daten des Objekts.
    ''' </summary>
    Protected Overrides Function SaveReferenceData() As Boolean
        ' Likewise, there is no referenced data to save, so this reports success at once.
        Return True
    End Function

    ''' <summary>
    ''' Prüft die Eigenschaften des Objekts auf Gültigkeit.
    ''' </summary>
    ''' <returns>Ist True, wenn die Eigenschaften gültig sind, andernfalls False.</returns>
    Protected Overrides Function Validating() As Boolean
        Return False
    End Function

    Public Overrides Function Equals(ByVal obj As Object) As Boolean
        ' Requires the exact same runtime type, so an instance of a class derived from User never
        ' equals a plain User.
        If obj Is Nothing OrElse Not Me.GetType().Equals(obj.GetType()) Then
            Return False
        End If

        Dim objB As User = DirectCast(obj, User)

        ' Names are upper-cased with the invariant culture, so "Admin" equals "ADMIN".
        Return (Me.UserName.ToUpperInvariant() = objB.UserName.ToUpperInvariant())
    End Function

    ''' <summary>
    ''' Returns False whenever either argument is Nothing or the two types differ; otherwise it
    ''' compares user names in the same case-insensitive way as the instance Equals.
    ''' </summary>
    Public Overloads Shared Function Equals(ByVal a As Object, ByVal b As Object) As Boolean
        If b Is Nothing OrElse Not (a IsNot Nothing AndAlso a.GetType().Equals(b.GetType())) Then
            Return False
        End If

        Dim objA As User = DirectCast(a, User)
        Dim objB As User = DirectCast(b, User)

        Return (objA.UserName.ToUpperInvariant() = objB.UserName.ToUpperInvariant())
    End Function

    Public Overrides Function GetHashCode() As Integer
        ' Hashes the same upper-cased name that Equals compares, so equal users always produce
        ' equal hash codes.
        Return Me.UserName.ToUpperInvariant.GetHashCode()
    End Function

    ''' <summary>
    ''' Nothing sorts before any user. Names are ordered with the current culture and case ignored,
    ''' whereas Equals uses invariant upper-casing.
    ''' </summary>
    Public Overloads Shared Function Compare(ByVal a As User, ByVal b As User) As Integer
        If a Is Nothing Then
            If b Is Nothing Then
                Return 0
            Else
                Return -1
            End If
        Else
            If b Is Nothing Then
                Return 1
            Else
                Return String.Compare(a.UserName, b.UserName, StringComparison.CurrentCultureIgnoreCase)
            End If
        End If
    End Function

#End Region

#Region "Operators"

    Public Overloads Shared Operator =(ByVal objA As User, ByVal objB As User) As Boolean
        If objA Is Nothing Then
            Return False
        End If

        ' Delegates to the overridable Equals, so the match is on user name with case ignored.
        Return objA.Equals(objB)
    End Operator

    Public Overloads Shared Operator <>(ByVal objA As User, ByVal objB As User) As Boolean
        If objA Is Nothing Then
            Return objB IsNot Nothing
        End If

        ' Negates Equals, so names that differ only in case are not unequal.
        Return Not objA.Equals(objB)
    End Operator

#End Region

#Region "Implements IComparable(Of T)"

    Public Function CompareTo(ByVal other As User) As Integer Implements IComparable(Of User).CompareTo
        ' Compare(Me, Nothing) returns 1, so this user sorts after a null entry.
        Return Compare(Me, other)
    End Function

#End Region

End Class

''' <summary>
''' Collection of User rows bound to the Users table through the metadata attribute; its interface
''' members mostly forward to the Dal.Table base.
''' </summary>
<ComVisible(False)>
<ClassInterface(ClassInterfaceType.None)>
<ComDefaultInterface(GetType(IUsers))>
<Guid("B5632809-63A7-458A-91C0-A18C99352388")>
<Ixtelix.Data.EntityClassMetadata(TableName:="Users", DataTableName:="Users")>
Public Class Users
    Inherits Dal.Table(Of User, Security)
    Implements IUsers

#Region "Constructor"

    ''' <summary>
    ''' The constructor is Friend, so only code in this assembly can create the collection and
    ''' supply its parent Security.
    ''' </summary>
    Friend Sub New(ByVal parent As Security)
        MyBase.New(parent)
    End Sub

#End Region

#Region "Properties"

    Public Overloads ReadOnly Property Item(ByVal index As Integer) As User Implements IUsers.Item
        Get
            Return MyBase.Item(index)
        End Get
    End Property

    ''' <summary>
    ''' Looks up by user Id through a linear search; returns Nothing when no row has that Id.
    ''' </summary>
    Public Overloads ReadOnly Property ItemById(ByVal id As Integer) As User Implements IUsers.ItemById
        Get
            Return Me.FindById(id)
        End Get
    End Property

    Public Overloads ReadOnly Property Count() As Integer Implements IUsers.Count
        Get
            Return MyBase.Count
        End Get
    End Property

#End Region

#Region "Methods"

    Public Overloads Sub Add(ByVal user As User) Implements IUsers.Add
        MyBase.Add(user)
    End Sub

    Public Overloads Sub Remove(ByVal user As User) Implements IUsers.Remove
        MyBase.Remove(user)
    End Sub

    Public Function FindById(ByVal id As Integer) As User Implements IUsers.FindById
        ' Scans every loaded user in order and returns the first whose Id matches, so the cost
        ' grows with the list.
        For Each item As User In Me
            If item.Id = id Then
                Return item
            End If
        Next

        Return Nothing
    End Function

    Public Function FindByUserName(ByVal userName As String) As User Implements IUsers.FindByUserName
        For Each item As User In Me
            ' Compares invariant upper-cased names, matching User.Equals, so "ADMIN" finds
            ' "admin"; the first match wins.
            If item.UserName.ToUpperInvariant = userName.ToUpperInvariant Then
                Return item
            End If
        Next

        Return Nothing
    End Function

    Public Overloads Function Save() As Boolean Implements IUsers.Save
        ' IUsers.Save takes no arguments, so the base overload is always called with False.
        Return MyBase.Save(False)
    End Function

    Public Function GetEnumerator() As IEnumerator Implements IUsers.GetEnumerator
        Return MyBase.GetEnumerator
    End Function

#End Region

End Class
