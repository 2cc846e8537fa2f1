' Describes one supported database type as a read-only value: its id, display name, a
' colon-terminated markup code, the partner flags it is offered for, its connection type and the
' products it serves. In combo boxes it shows the name and yields the id.
Option Explicit On
Option Strict On
Imports System.ComponentModel
Imports Ixtelix.Core

#Region "DTO's"
Public Structure DatabaseInfo
    Implements IComboBoxSource
    Sub New(id As DatabaseType, name As String, markup As String, productPartner As ProductPartner, connectionType As ConnectionType, ParamArray products() As Products)
        Me.Id = id
        Me.Name = name
        ' The markup is normalised to end with a colon, e.g. "AF" becomes "AF:", while "AF:" stays
        ' as given.
        If Not markup.EndsWith(":") Then
            markup = String.Concat(markup, ":")
        End If
        Me.Markup = markup
        Me.ProductPartner = productPartner
        Me.ConnectionType = connectionType
        Me.Products = products
    End Sub
    Public ReadOnly Property Id As DatabaseType
    Public ReadOnly Property Name As String
    Public ReadOnly Property Markup As String
    Public ReadOnly Property ProductPartner As ProductPartner
    Public ReadOnly Property ConnectionType As ConnectionType
    ''' <summary>
    ''' A single Products.None entry marks the type as not offered for any product list.
    ''' </summary>
    Public ReadOnly Property Products As Products()

    Public ReadOnly Property CboValueMember As Object Implements IComboBoxSource.CboValueMember
        Get
            Return Id
        End Get
    End Property

    Public ReadOnly Property CboDisplayMember As String Implements IComboBoxSource.CboDisplayMember
        Get
            Return Name
        End Get
    End Property
    Public Overrides Function ToString() As String
        Return Name
    End Function
End Structure
#End Region
