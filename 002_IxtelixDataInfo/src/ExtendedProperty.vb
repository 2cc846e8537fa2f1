Imports Ixtelix.Data.Core

''' <summary>
''' Describes one extended property: Schema, ObjectName and ColumnName locate its owner, and
''' Name and Value are the property itself, both stored as strings.
''' </summary>
Public Class ExtendedProperty
    Inherits BaseDBObject

    Public Sub New(ByVal dbAppType As DBAppType)
        MyBase.New(dbAppType)
    End Sub

    Public Property Schema As String

    ''' <summary>
    ''' Gets or set the object-name
    ''' </summary>
    Public Property ObjectName As String

    ''' <summary>
    ''' Gets or set the column-name
    ''' </summary>
    Public Property ColumnName As String

    ''' <summary>
    ''' Gets or set the name
    ''' </summary>
    Public Property Name As String

    ''' <summary>
    ''' Gets or set the value
    ''' </summary>
    Public Property Value As String

End Class
