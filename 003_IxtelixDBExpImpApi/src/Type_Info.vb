Imports System.Xml.Serialization
''' <summary>
''' Describes a column, which should be imported and is not in the import
'''  file. For example like a userId.
''' </summary>
<XmlType()>
Public Class ColumnInfo

#Region "Constructors"

  ''' <summary>
  ''' The parameterless constructor is needed for XmlSerializer.
  ''' </summary>
  Public Sub New()
  End Sub

  Public Sub New(colName As String, Optional replaceValueWith As String = Nothing)
    Me.ColName = colName
    Me.ReplaceValueWith = replaceValueWith
  End Sub

#End Region

  ''' <summary>Gets or sets the name of the column.</summary>
  <XmlAttribute>
  Public Property ColName As String
  ''' <summary>
  ''' If this value is empty(null) an guid will be generated. You can specify a concrete value
  ''' if needed, for example if it is a fix user, which should be set for every imported record.
  ''' </summary>
  <XmlAttribute>
  Public Property ReplaceValueWith As String

#Region "Overrides, Operators and Equals stuff"

  ''' <summary>
  ''' For example, "UserId (ReplaceValueWith: 1)"; the suffix is left out when ReplaceValueWith is
  ''' Nothing.
  ''' </summary>
  Public Overrides Function ToString() As String
    Dim returnValue As New System.Text.StringBuilder

    returnValue.Append(Me.ColName)
    If Me.ReplaceValueWith IsNot Nothing Then
      returnValue.Append(" (ReplaceValueWith: ")
      returnValue.Append(Me.ReplaceValueWith)
      returnValue.Append(")")
    End If

    Return returnValue.ToString()
  End Function

  ''' <summary>
  ''' The runtime types must match exactly, so a derived instance never equals a base instance.
  ''' </summary>
  Public Overrides Function Equals(ByVal obj As Object) As Boolean
    ' If parameter is null return false.
    If obj Is Nothing OrElse Not Me.GetType().Equals(obj.GetType()) Then
      Return False
    End If

    Dim p As ColumnInfo = DirectCast(obj, ColumnInfo)
    ' Return true if the fields match:
    Return Equals(Me, p)
  End Function

  ''' <summary>
  ''' Determines whether a specific <see cref="ColumnInfo" /> instance is equal to another specific <see cref="ColumnInfo" /> instance.
  '''</summary>
  ''' <param name="objA">The first object to compare. </param>
  ''' <param name="objB">The second object to compare. </param>
  Public Overloads Shared Function Equals(objA As ColumnInfo, objB As ColumnInfo) As Boolean

    ' If both are null, return true.
    If objA Is Nothing Then
      If objB Is Nothing Then
        Return True
      Else
        Return False
      End If
    End If

    ' If parameter is null return false:
    If objB Is Nothing Then
      Return False
    End If

    ' Return true if the fields match:
    If Not String.Equals(objA.ColName, objB.ColName, StringComparison.CurrentCultureIgnoreCase) Then
      Return False
    End If

    Return True
  End Function 'Equals

#End Region

End Class

''' <summary>
''' Represents a collection of <see cref="ColumnInfo"/> objects.
''' </summary>
<XmlType()>
Public Class ColumnInfoCollection : Inherits Collections.ObjectModel.Collection(Of ColumnInfo)

  Public Sub New()
  End Sub

  ''' <summary>
  ''' The given list is wrapped, not copied, and its items do not pass through InsertItem, so
  ''' duplicates in it are not rejected.
  ''' </summary>
  Public Sub New(list As IList(Of ColumnInfo))
    MyBase.New(list)
  End Sub

  Public Overloads Sub AddRange(ByVal collection As ColumnInfoCollection)
    If collection Is Nothing Then
      Throw New ArgumentNullException(NameOf(collection))
    End If

    If collection.Count = 0 Then
      Return
    End If

    ' A duplicate throws midway, and the items added before it stay in the collection.
    For Each tbi As ColumnInfo In collection
      Me.Add(tbi)
    Next
  End Sub

  Public Overloads Sub AddRange(ByVal collection As ColumnInfo())
    If collection Is Nothing Then
      Throw New ArgumentNullException(NameOf(collection))
    End If

    If collection.Length = 0 Then
      Return
    End If

    For Each tbi As ColumnInfo In collection
      Me.Add(tbi)
    Next
  End Sub

  Public Overloads Sub AddRange(ByVal collection As List(Of ColumnInfo))
    If collection Is Nothing Then
      Throw New ArgumentNullException(NameOf(collection))
    End If

    If collection.Count = 0 Then
      Return
    End If

    For Each tbi As ColumnInfo In collection
      Me.Add(tbi)
    Next
  End Sub

  Public Function Exists(columnInfo As ColumnInfo) As Boolean
    If columnInfo Is Nothing Then
      Return False
    End If

    Dim found As Integer = (From itm As ColumnInfo In Me Where ColumnInfo.Equals(itm, columnInfo)).Count

    If found = 0 Then
      Return False
    End If

    Return True
  End Function

  Public Function Find(colName As String) As ColumnInfo
    If String.IsNullOrWhiteSpace(colName) Then
      Return Nothing
    End If

    ' Uses the same case-insensitive name match as Equals and returns the first hit, or Nothing.
    Return (From itm As ColumnInfo In Me Where String.Equals(itm.ColName, colName, StringComparison.CurrentCultureIgnoreCase)).FirstOrDefault()
  End Function

  Protected Overrides Sub InsertItem(index As Integer, item As ColumnInfo)
    ' Names must be unique, ignoring case. Nothing items are allowed.
    If item IsNot Nothing AndAlso Me.Exists(item) Then
      Throw New InvalidOperationException(String.Format("Die Spalte mit dem Namen ""{0}"" wurde der Liste bereits hinzugefügt.", item.ColName))
    End If

    MyBase.InsertItem(index, item)
  End Sub

End Class
