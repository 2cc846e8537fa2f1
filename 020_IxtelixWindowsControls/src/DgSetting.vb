Imports System.ComponentModel
Imports System.Xml.Serialization
Imports Ixtelix.Core

''' <summary>
''' One grid's layout for one user in DgManager's file: window namespace, window name and grid name
''' as key, plus its columns. Manager is not serialised; DgManager.UpdateManager sets it after
''' loading.
''' </summary>
<Serializable(), XmlType()>
Public Class DgSetting
    Inherits Tools.DataGridSetting(Of DgColSetting, DgColSettings)

    Private _manager As DgManager

    <XmlIgnore()>
    Public Property Manager As DgManager
        Get
            Return _manager
        End Get
        Friend Set(ByVal value As DgManager)
            _manager = value
        End Set
    End Property

    <XmlElement(GetType(DgColSettings))>
    Public Overrides ReadOnly Property Columns As DgColSettings
        Get
            ' Like DgUser.DgSettings, the manager is handed over only when the list is created.
            If GetRelObject(Of DgColSettings)("Columns") Is Nothing Then SetRelObject("Columns", New DgColSettings With {.Manager = Manager})
            Return GetRelObject(Of DgColSettings)("Columns")
        End Get
    End Property

End Class

''' <summary>
''' One column of a DgSetting: the stored width, position and visibility of DataGridColumnSetting,
''' plus the header last shown and whether the column's cells are tab stops.
''' </summary>
<Serializable(), XmlType()>
Public Class DgColSetting
    Inherits Tools.DataGridColumnSetting

    Private _manager As DgManager

    <XmlIgnore()>
    Public Property Manager As DgManager
        Get
            Return _manager
        End Get
        Friend Set(ByVal value As DgManager)
            _manager = value
        End Set
    End Property

    ''' <summary>
    ''' Copied from the grid column by DgManager.ReadColSettings and ApplyColSettings.
    ''' </summary>
    <XmlAttribute("Header")>
    <DefaultValue("")>
    Public Property Header As String
        Get
            Return GetData(Of String)("Header", "")
        End Get
        Set(value As String)
            SetData("Header", value)
        End Set
    End Property

    ''' <summary>
    ''' Handed to the cell style's IsTabStop by DgManager.ApplyColSettings.
    ''' </summary>
    <XmlAttribute("TabOrder")>
    Public Property TabOrder As Boolean
        Get
            Return GetData("TabOrder", False)
        End Get
        Set(value As Boolean)
            SetData("TabOrder", value)
        End Set
    End Property

End Class
