Imports System.CodeDom
Imports Ixtelix.Core
Imports Ixtelix.ReportServer.Api
Imports Ixtelix.DBExpImp.Api
Imports System.Windows.Threading
Imports System.Windows.Automation

Imports SAPBusinessObjects.WPF.Viewer
Imports CrystalDecisions.CrystalReports.Engine
Imports CrystalDecisions.Shared
Imports System.ComponentModel

#Region "Attribute Klasse für die ToolBar Buttons : Add, Copy, Delete, Edit, Export, Information, Run, View"

''' <summary>
''' Beschreibt einen ToolBar Button mit Aktiv-Status und Titel.
''' </summary>
<AttributeUsage(AttributeTargets.Class, AllowMultiple:=False, Inherited:=True)>
Public Class RptButtonsSupportAttribute
    Inherits System.Attribute

    ''' <summary>
    ''' Leaves IsActive False and both Title and ResourceType Nothing.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Erstellt ein Attribut mit Aktiv-Status und Titel.
    ''' </summary>
    ''' <param name="isActive">Aktiv TRUE/FALSE</param>
    ''' <param name="title">Titel der Buttons  as String</param>
    Public Sub New(isActive As Boolean, title As String)
        _isActive = isActive
        _title = title
    End Sub

    ''' <summary>
    ''' Erstellt ein Attribut mit Aktiv-Status und einem Titel aus einer Ressource.
    ''' </summary>
    ''' <param name="isActive">Aktiv TRUE/FALSE</param>
    ''' <param name="title">Ressourcen-Schlüssel des Titels der Buttons</param>
    ''' <param name="resourceType">Typ der Ressource</param>
    Public Sub New(isActive As Boolean, title As String, resourceType As Type)
        ' Both arguments are checked before the lookup, so a blank key fails here as
        ' ArgumentNullException rather than inside SRHelper.Get.
        If (resourceType Is Nothing) Then Throw New ArgumentNullException("resourceType")
        If (String.IsNullOrWhiteSpace(title)) Then Throw New ArgumentNullException("title")

        _isActive = isActive
        ' Title keeps the looked-up text, not the key; the key itself is not stored.
        _title = SRHelper.Get(resourceType, title)
        _ResourceType = resourceType
    End Sub

    ''' <summary>
    ''' The fields are read-only, so an attribute instance cannot change after construction.
    ''' </summary>
    Private ReadOnly _isActive As Boolean
    Public ReadOnly Property IsActive As Boolean
        Get
            Return _isActive
        End Get
    End Property

    Private ReadOnly _title As String
    Public ReadOnly Property Title As String
        Get
            Return _title
        End Get
    End Property

    ''' <summary>
    ''' Only the resource constructor sets this; the other constructors leave it Nothing.
    ''' </summary>
    Private ReadOnly _ResourceType As Type
    Public ReadOnly Property ResourceType As Type
        Get
            Return _ResourceType
        End Get
    End Property


End Class

#End Region
