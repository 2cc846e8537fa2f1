' Declares the data-access contract exposing three entity collections, each mapped by attributes
' to a database table and labelled through DocDef_en descriptions and translations. Each
' collection has a plain property and a second one taking noLoadData, both carrying the same table
' mapping. CurrentUser carries the current user name and is hidden from property browsers.
Imports System.ComponentModel
Imports Ixtelix.Data
Imports Ixtelix.Data.Attributes
Imports Ixtelix.Data.Core

''' <summary>
''' Enthält die Entitätsklassen
''' </summary>
<Entity>
<Description("Lädt die Daten aus der Danbank und ermöglicht den Zugriff auf die Entitätsklassen.")>
Public Interface ILicCheckManager

    ''' <summary>
    ''' Browsable(False) keeps this property out of property grids and designer listings.
    ''' </summary>
    <Browsable(False)>
    Property CurrentUser As String

    <Description(DocDef_en.ACTIVATEDMODULES)>
    <Translation(NameOf(ActivatedModules), GetType(DocDef_en))>
    <EntitySettings(TableName:="ActivatedModule", Expandable:=False)>
    ReadOnly Property ActivatedModules As ActivatedModules

    ''' <summary>
    ''' Declared Default, so indexing an instance with a Boolean resolves here; a type allows only
    ''' one Default property, so the other two parameterised accessors are ordinary ones.
    ''' </summary>
    <Description(DocDef_en.ACTIVATEDMODULES)>
    <Translation(NameOf(ActivatedModules), GetType(DocDef_en))>
    <EntitySettings(TableName:="ActivatedModule", Expandable:=False)>
    Default ReadOnly Property ActivatedModulesNld(noLoadData As Boolean) As ActivatedModules

    <Description(DocDef_en.LCPROOFS)>
    <Translation(NameOf(LCProofs), GetType(DocDef_en))>
    <EntitySettings(TableName:="LCProof", Expandable:=False)>
    ReadOnly Property LCProofs As LCProofs

    <Description(DocDef_en.LCPROOFS)>
    <Translation(NameOf(LCProofs), GetType(DocDef_en))>
    <EntitySettings(TableName:="LCProof", Expandable:=False)>
    ReadOnly Property LCProofsNld(noLoadData As Boolean) As LCProofs

    <Description(DocDef_en.REGISTEREDLICENSES)>
    <Translation(NameOf(RegisteredLicenses), GetType(DocDef_en))>
    <EntitySettings(TableName:="RegisteredLicense", Expandable:=False)>
    ReadOnly Property RegisteredLicenses As RegisteredLicenses

    <Description(DocDef_en.REGISTEREDLICENSES)>
    <Translation(NameOf(RegisteredLicenses), GetType(DocDef_en))>
    <EntitySettings(TableName:="RegisteredLicense", Expandable:=False)>
    ReadOnly Property RegisteredLicensesNld(noLoadData As Boolean) As RegisteredLicenses
End Interface
