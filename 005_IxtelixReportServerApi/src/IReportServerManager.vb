' Declares how callers reach the report server's entity collections for a current user and
' application id. Each collection comes as a pair: a plain read-only property and an Nld variant
' that takes a noLoadData flag. What the flag changes is left to the implementing class.
Imports System.ComponentModel

<Description("Lädt die Daten aus der Danbank und ermöglicht den Zugriff auf die Entitätsklassen.")>
Public Interface IReportServerManager

    Property CurrentUser As String
    Property AppId As Integer

    '''<summary>Properties in der Reihenfolge wie sie in der DB eingelesen werden</summary>
    ReadOnly Property Favorites As Favorites
    ''' <summary>
    ''' Being Default, this property can be reached with indexer syntax, so manager(True) is the
    ''' same as manager.FavoritesNld(True). A type may have only one default property.
    ''' </summary>
    Default ReadOnly Property FavoritesNld(noLoadData As Boolean) As Favorites

    ReadOnly Property ParamDetSelections As ParamDetSelections
    ReadOnly Property ParamDetSelectionsNld(noLoadData As Boolean) As ParamDetSelections

    ReadOnly Property ParameterDetails As ParameterDetails
    ReadOnly Property ParameterDetailsNld(noLoadData As Boolean) As ParameterDetails

    ReadOnly Property Parameters As Parameters
    ReadOnly Property ParametersNld(noLoadData As Boolean) As Parameters

    ReadOnly Property ParameterTypes As ParameterTypes
    ReadOnly Property ParameterTypesNld(noLoadData As Boolean) As ParameterTypes

    ReadOnly Property Reports As Reports
    ReadOnly Property ReportsNld(noLoadData As Boolean) As Reports

    ReadOnly Property ReportSorts As ReportSorts
    ReadOnly Property ReportSortsNld(noLoadData As Boolean) As ReportSorts

    ReadOnly Property ReportTrees As ReportTrees
    ReadOnly Property ReportTreesNld(noLoadData As Boolean) As ReportTrees

    ReadOnly Property Tables As Tables
    ReadOnly Property TablesNld(noLoadData As Boolean) As Tables

    ReadOnly Property TextVars As TextVars
    ReadOnly Property TextVarsNld(noLoadData As Boolean) As TextVars

    ReadOnly Property Views As Views
    ReadOnly Property ViewsNld(noLoadData As Boolean) As Views

End Interface
