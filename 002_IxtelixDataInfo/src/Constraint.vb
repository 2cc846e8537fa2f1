Imports Ixtelix.Data.Core
''' <summary>
''' Describes one constraint on TableName, and ColumnName names the column it applies to.
''' Definition holds its text.
''' </summary>
Public Class Constraint
    Inherits BaseDBObject

    Public Sub New(ByVal dbAppType As DBAppType)
        MyBase.New(dbAppType)
    End Sub

    ''' <summary>
    ''' Gets or set the table-name
    ''' </summary>
    Public Property TableName As String

    ''' <summary>
    ''' Gets or set the column-name
    ''' </summary>
    Public Property ColumnName As String

    ''' <summary>
    ''' Gets or set the name
    ''' </summary>
    Public Property Name As String

    ''' <summary>
    ''' Gets or set the Definition
    ''' </summary>
    Public Property Definition As String

End Class
