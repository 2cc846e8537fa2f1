Imports Ixtelix.Data.Core

''' <summary>
''' Represents the foreign constraint of a database table.
''' </summary>
Public Class ForeignKey
    Inherits BaseDBObject
    Implements IComparable(Of ForeignKey)

    Public Sub New(ByVal dbAppType As DBAppType)
        MyBase.New(dbAppType)
    End Sub

    ''' <summary>
    ''' Gets or set the name of the constaint.
    ''' </summary>
    Public Property Name As String
    ''' <summary>
    ''' Gets or set the table-name of the primary key.
    ''' </summary>
    Public Property PKTableName As String

    ''' <summary>
    ''' Gets or set the column-name of the primary key.
    ''' </summary>
    Public Property PKColumnName As String

    ''' <summary>
    ''' Gets or set the table-name of the foreign key.
    ''' </summary>
    Public Property FKTableName As String
    ''' <summary>
    ''' Gets or set the column-name of the foreign key.
    ''' </summary>
    Public Property FKColumnName As String

    ''' <summary>
    ''' Gets or set a value that indicates whether the specified constraint is disabled (yes or no).
    ''' </summary>
    Public Property IsDisabled As Boolean

    ''' <summary>
    ''' Gets or set a value that specifies whether to validate or check existing data.
    ''' </summary>
    Public Property IsNotTrusted As Boolean

    ''' <summary>
    ''' Gets or set the sort-sequence
    ''' </summary>
    Public Property Sequence As Integer

    ''' <summary>
    ''' Returns a string that represents the current object.
    ''' </summary>
    Public Overrides Function ToString() As String
        ' Returns Name, which may be Nothing.
        Return Name
    End Function

    ''' <summary>
    ''' Determines whether the specified a is equal to the current object.
    ''' </summary>
    Public Overrides Function Equals(ByVal obj As Object) As Boolean

        ' An exact type match is required, so a subclass instance is never equal to a
        ' ForeignKey.
        If obj Is Nothing OrElse Not Me.GetType.Equals(obj.GetType) Then
            Return False
        End If

        'Compare the two values
        Dim other As ForeignKey = DirectCast(obj, ForeignKey)

        ' Equality uses only the four table and column names, ignoring case under the current
        ' culture. Name, Sequence, IsDisabled and IsNotTrusted play no part.
        If Not String.Equals(Me.PKTableName, other.PKTableName, StringComparison.CurrentCultureIgnoreCase) Then
            Return False
        End If

        If Not String.Equals(Me.PKColumnName, other.PKColumnName, StringComparison.CurrentCultureIgnoreCase) Then
            Return False
        End If

        If Not String.Equals(Me.FKTableName, other.FKTableName, StringComparison.CurrentCultureIgnoreCase) Then
            Return False
        End If

        If Not String.Equals(Me.FKColumnName, other.FKColumnName, StringComparison.CurrentCultureIgnoreCase) Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Compares this instance with a specified object and indicates.
    ''' </summary>
    Public Function CompareTo(ByVal other As ForeignKey) As Integer Implements IComparable(Of ForeignKey).CompareTo
        ' Ordering uses Name and Sequence as well and is case-sensitive, so two keys that are
        ' Equal can still compare as non-zero.
        Return Compare(Me, other)
    End Function

    ''' <summary>
    ''' Compares two objects and indicates.
    ''' </summary>
    ''' <remarks>
    ''' Less than zero is returned when objA is Nothing and objB is not Nothing,
    ''' or when objA.Name is less than objB.Name.
    ''' 
    ''' Zero is returned when objA is Nothing and objB is Nothing,
    ''' or when objA.Name is equal to objB.Name.
    ''' </remarks>
    Public Shared Function [Compare](ByVal a As ForeignKey, ByVal b As ForeignKey) As Integer

        ' Nothing sorts before any key, and two Nothings compare equal.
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

                Dim result As Integer

                ' String.Compare here is culture-sensitive and case-sensitive, and a Nothing
                ' name sorts first.
                result = String.Compare(a.Name, b.Name)
                If result <> 0 Then Return result

                result = String.Compare(a.PKTableName, b.PKTableName)
                If result <> 0 Then Return result

                ' Sequence is compared after the referenced table and before the columns. The
                ' columns of one multi-column key therefore keep their order; for example,
                ' entries with Sequence 1 and 2 sort 1 first.
                If a.Sequence < b.Sequence Then
                    result = -1
                ElseIf a.Sequence > b.Sequence Then
                    result = 1
                Else
                    result = 0
                End If
                If result <> 0 Then Return result

                result = String.Compare(a.PKColumnName, b.PKColumnName)
                If result <> 0 Then Return result

                result = String.Compare(a.FKTableName, b.FKTableName)
                If result <> 0 Then Return result

                result = String.Compare(a.FKColumnName, b.FKColumnName)
                Return result
            End If
        End If

    End Function

End Class
