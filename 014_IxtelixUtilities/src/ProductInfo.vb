Imports System.ComponentModel
Imports Ixtelix.Core
Imports System.Xml.Serialization
Imports System.Drawing.Design

''' <summary>
''' Serializable and XmlType allow both binary and XmlSerializer persistence. The SR attributes pass
''' resource keys together with the ResMngr type so the texts are localized. The converter and
''' editor types control how the object appears and is edited in a PropertyGrid.
''' </summary>
<Serializable()>
<XmlType()>
<DefaultProperty("Title")>
<SRDisplayName(GetType(ResMngr), "ProductInfoDisplayName")>
<SRDescription(GetType(ResMngr), "ProductInfoDescription")>
<TypeConverter(GetType(ConverterProductInfo))>
<Editor(GetType(EditorProductInfo), GetType(UITypeEditor))>
Public Class ProductInfo
    Inherits EditableObject

    ''' <summary>
    ''' These fields always point at the Version instance last read from or written to the store.
    ''' Because they are WithEvents, assigning either field moves the Handles subscription to the
    ''' new instance and drops the old one.
    ''' </summary>
    Private WithEvents _productVersion As Version
    Private WithEvents _fileVersion As Version

    Public Sub New()
        MyBase.New()
        MyBase.SetData(Of Version)("ProductVersion", New Version(0, 0, 0, 0))
        MyBase.SetData(Of Version)("FileVersion", New Version(0, 0, 0, 0))
    End Sub

#Region "Properties"
    ''' <summary>
    ''' XmlSerializer honours DefaultValue, so an empty Title is left out of the XML instead of
    ''' being written as an empty attribute; the other text properties below follow the same
    ''' pattern.
    ''' </summary>
    <XmlAttribute()>
    <Browsable(True)>
    <DefaultValue("")>
    <SRCategory(GetType(ResMngr), "CategoryProductInfo")>
    <SRDisplayName(GetType(ResMngr), "ProductInfoTitleDisplayName")>
    <SRDescription(GetType(ResMngr), "ProductInfoTitleDescription")> '<-- Für lokalisierung im PropertyGrid
    Public Property Title As String
        Get
            Return MyBase.GetData(Of String)("Title")
        End Get
        Set(value As String)
            MyBase.SetData(Of String)("Title", value)
        End Set
    End Property

    <XmlAttribute()>
    <Browsable(True)>
    <DefaultValue("")>
    <SRCategory(GetType(ResMngr), "CategoryProductInfo")>
    <SRDisplayName(GetType(ResMngr), "ProductInfoDescriptionDisplayName")>
    <SRDescription(GetType(ResMngr), "ProductInfoDescriptionDescription")> '<-- Für lokalisierung im PropertyGrid
    Public Property Description As String
        Get
            Return MyBase.GetData(Of String)("Description")
        End Get
        Set(value As String)
            MyBase.SetData(Of String)("Description", value)
        End Set
    End Property

    <XmlAttribute()>
    <Browsable(True)>
    <DefaultValue("")>
    <SRCategory(GetType(ResMngr), "CategoryProductInfo")>
    <SRDisplayName(GetType(ResMngr), "ProductInfoCompanyNameDisplayName")>
    <SRDescription(GetType(ResMngr), "ProductInfoCompanyNameDescription")> '<-- Für lokalisierung im PropertyGrid
    Public Property CompanyName As String
        Get
            Return MyBase.GetData(Of String)("CompanyName")
        End Get
        Set(value As String)
            MyBase.SetData(Of String)("CompanyName", value)
        End Set
    End Property

    <XmlAttribute()>
    <Browsable(True)>
    <DefaultValue("")>
    <SRCategory(GetType(ResMngr), "CategoryProductInfo")>
    <SRDisplayName(GetType(ResMngr), "ProductInfoCopyrightDisplayName")>
    <SRDescription(GetType(ResMngr), "ProductInfoCopyrightDescription")> '<-- Für lokalisierung im PropertyGrid
    Public Property Copyright As String
        Get
            Return MyBase.GetData(Of String)("Copyright")
        End Get
        Set(value As String)
            MyBase.SetData(Of String)("Copyright", value)
        End Set
    End Property

    <XmlAttribute()>
    <Browsable(True)>
    <DefaultValue("")>
    <SRCategory(GetType(ResMngr), "CategoryVersion")>
    <SRDisplayName(GetType(ResMngr), "ProductInfoProductVersionStringDisplayName")>
    <SRDescription(GetType(ResMngr), "ProductInfoProductVersionStringDescription")> '<-- Für lokalisierung im PropertyGrid
    Public Property ProductVersionString As String
        Get
            Return MyBase.GetData(Of String)("ProductVersionString")
        End Get
        Set(value As String)
            MyBase.SetData(Of String)("ProductVersionString", value)
        End Set
    End Property

    <XmlAttribute()>
    <Browsable(True)>
    <DefaultValue("")>
    <SRCategory(GetType(ResMngr), "CategoryVersion")>
    <SRDisplayName(GetType(ResMngr), "ProductInfoFileVersionStringDisplayName")>
    <SRDescription(GetType(ResMngr), "ProductInfoFileVersionStringDescription")> '<-- Für lokalisierung im PropertyGrid
    Public Property FileVersionString As String
        Get
            Return MyBase.GetData(Of String)("FileVersionString")
        End Get
        Set(value As String)
            MyBase.SetData(Of String)("FileVersionString", value)
        End Set
    End Property

    ''' <summary>
    ''' The Version is a class with its own attributes, so it is serialized as a child element
    ''' rather than as an attribute.
    ''' </summary>
    <XmlElement(GetType(Version))>
    <Browsable(True)>
    <DefaultValueVersion()>
    <SRCategory(GetType(ResMngr), "CategoryVersion")>
    <SRDisplayName(GetType(ResMngr), "ProductInfoProductVersionDisplayName")>
    <SRDescription(GetType(ResMngr), "ProductInfoProductVersionDescription")> '<-- Für lokalisierung im PropertyGrid
    Public Property ProductVersion As Version
        Get
            _productVersion = MyBase.GetData(Of Version)("ProductVersion")
            If _productVersion Is Nothing Then
                _productVersion = New Version(0, 0, 0, 0)
                MyBase.SetData(Of Version)("ProductVersion", _productVersion)
            End If
            Return _productVersion
        End Get
        Set(value As Version)
            ' Assigning the field first moves the PropertyChanged subscription to the new
            ' instance. If Nothing is assigned, the next read replaces it with 0.0.0.0.
            _productVersion = value
            MyBase.SetData(Of Version)("ProductVersion", _productVersion)
        End Set
    End Property

    <XmlElement(GetType(Version))>
    <Browsable(True)>
    <DefaultValueVersion()>
    <SRCategory(GetType(ResMngr), "CategoryVersion")>
    <SRDisplayName(GetType(ResMngr), "ProductInfoFileVersionDisplayName")>
    <SRDescription(GetType(ResMngr), "ProductInfoFileVersionDescription")> '<-- Für lokalisierung im PropertyGrid
    Public Property FileVersion As Version
        Get
            ' Same lazy default and resubscription as ProductVersion, applied to the file version.
            _fileVersion = MyBase.GetData(Of Version)("FileVersion")
            If _fileVersion Is Nothing Then
                _fileVersion = New Version(0, 0, 0, 0)
                MyBase.SetData(Of Version)("FileVersion", _fileVersion)
            End If
            Return _fileVersion
        End Get
        Set(value As Version)
            _fileVersion = value
            MyBase.SetData(Of Version)("FileVersion", _fileVersion)
        End Set
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Every rule is checked even after one has failed, so each invalid field gets its own column
    ''' error. The result is False if at least one rule failed. The error text comes from ResMngr in
    ''' the current UI culture.
    ''' </summary>
    Protected Overrides Function Validating() As Boolean
        Dim result As Boolean = True

        ' Whitespace-only text counts as missing; for example "   " sets the Title error.
        If Me.Title Is Nothing OrElse String.IsNullOrWhiteSpace(Me.Title) Then
            Me.SetColumnError(ResMngr.Get("ValidatingProductNameRequired"), "Title")
            result = False
        End If
        If Me.Description Is Nothing OrElse String.IsNullOrWhiteSpace(Me.Description) Then
            Me.SetColumnError(ResMngr.Get("ValidatingDescriptionRequired"), "Description")
            result = False
        End If
        If Me.CompanyName Is Nothing OrElse String.IsNullOrWhiteSpace(Me.CompanyName) Then
            Me.SetColumnError(ResMngr.Get("ValidatingCompanyNameRequired"), "CompanyName")
            result = False
        End If
        If Me.Copyright Is Nothing OrElse String.IsNullOrWhiteSpace(Me.Copyright) Then
            Me.SetColumnError(ResMngr.Get("ValidatingCopyrightRequired"), "Copyright")
            result = False
        End If
        If Me.ProductVersionString Is Nothing OrElse String.IsNullOrWhiteSpace(Me.ProductVersionString) Then
            Me.SetColumnError(ResMngr.Get("ValidatingProductVersionTextRequired"), "ProductVersionString")
            result = False
        End If
        If Me.FileVersionString Is Nothing OrElse String.IsNullOrWhiteSpace(Me.FileVersionString) Then
            Me.SetColumnError(ResMngr.Get("ValidatingFileVersionTextRequired"), "FileVersionString")
            result = False
        End If
        If Me.ProductVersion Is Nothing OrElse Me.ProductVersion = New Version(0, 0, 0, 0) Then
            Me.SetColumnError(ResMngr.Get("ValidatingProductVersionRequired"), "ProductVersion")
            result = False
        End If
        If Me.FileVersion Is Nothing OrElse Me.FileVersion = New Version(0, 0, 0, 0) Then
            Me.SetColumnError(ResMngr.Get("ValidatingFileVersionRequired"), "FileVersion")
            result = False
        End If

        Return result
    End Function
#End Region

#Region "Event-Handler"
    ''' <summary>
    ''' Raised when a component of the current FileVersion instance changes, for example Major
    ''' edited in a nested PropertyGrid row. It reports the change as a change of this object's
    ''' FileVersion property.
    ''' </summary>
    Private Sub _fileVersion_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _fileVersion.PropertyChanged
        MyBase.OnPropertyChangedCore("FileVersion")
    End Sub

    Private Sub _productVersion_PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Handles _productVersion.PropertyChanged
        MyBase.OnPropertyChangedCore("ProductVersion")
    End Sub
#End Region

#Region "Interface"
    ''' <summary>
    ''' The nested Versions start their edit first, so their component values are captured together
    ''' with this object's own data. Reading the properties here also guarantees non-null instances.
    ''' </summary>
    Public Overrides Sub BeginEdit()
        Me.FileVersion.BeginEdit()
        Me.ProductVersion.BeginEdit()
        MyBase.BeginEdit()
    End Sub

    ''' <summary>
    ''' The nested components are rolled back before the base restores this object's stored values,
    ''' so a cancelled edit also undoes changes such as a modified Build number.
    ''' </summary>
    Public Overrides Sub CancelEdit()
        Me.FileVersion.CancelEdit()
        Me.ProductVersion.CancelEdit()
        MyBase.CancelEdit()
    End Sub

    ''' <summary>
    ''' Commits the nested Versions first and then this object, matching the order used by BeginEdit
    ''' and CancelEdit.
    ''' </summary>
    Public Overrides Sub EndEdit()
        Me.FileVersion.EndEdit()
        Me.ProductVersion.EndEdit()
        MyBase.EndEdit()
    End Sub
#End Region

End Class
