' Lets a designer bind a combo box to a list of combo items built from any data source. DataSource
' and DataMember are stored in the inner CboBindingSource, whose change events are re-raised as
' this component's own. GetList builds a fresh CboItems from that binding source and the
' empty-entry settings, places it in CboItemsBindingSource, and returns that binding source's
' List. BeginInit and EndInit are forwarded to CboBindingSource.
Imports System
Imports System.Collections
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Diagnostics.CodeAnalysis
<DefaultProperty("DataSource"),
   DefaultEvent("DataSourceChanged"),
   ComplexBindingProperties("DataSource", "DataMember"),
   SRDescription(GetType(ResMngr), "DescriptionCboItemsSource")>
Public Class CboItemsSource

   Inherits Component
   Implements IListSource
   Implements ISupportInitialize

   ''' <summary>
   ''' Owns both binding sources, so disposing it disposes them.
   ''' </summary>
   Private components As ComponentModel.IContainer

   'Serve a passare a CboItems i valori Display/Value/EmptyEntry

   Private WithEvents CboItemsBindingSource As BindingSource
   ''' <summary>
   ''' Holds the caller's data source and member; it is the input each GetList call reads.
   ''' </summary>
   Private WithEvents CboBindingSource As BindingSource

   ''' <summary>
   ''' Replaced on every GetList call.
   ''' </summary>
   Private _cboList As CboItems

   <DebuggerNonUserCode>
   Public Sub New()

      InitializeComponent()

   End Sub

   <DebuggerNonUserCode>
   Public Sub New(container As ComponentModel.IContainer)
      ' MyClass.New runs this class's parameterless constructor, so the binding sources exist
      ' before the component joins the container.
      MyClass.New()
      If container IsNot Nothing Then
         container.Add(Me)
      End If
   End Sub

   <DebuggerNonUserCode>
   Protected Overrides Sub Dispose(disposing As Boolean)
      Try
         ' Only an explicit Dispose frees the binding sources; a finalizer call skips them.
         If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
         End If
      Finally
         MyBase.Dispose(disposing)
      End Try
   End Sub

   <DebuggerStepThrough>
   Private Sub InitializeComponent()
      components = New ComponentModel.Container()
      Me.CboBindingSource = New System.Windows.Forms.BindingSource(Me.components)
      Me.CboItemsBindingSource = New System.Windows.Forms.BindingSource(Me.components)
      CType(Me.CboBindingSource, System.ComponentModel.ISupportInitialize).BeginInit()
      CType(Me.CboItemsBindingSource, System.ComponentModel.ISupportInitialize).BeginInit()
      '
      'CboItemsBindingSource
      '
      Me.CboItemsBindingSource.DataSource = GetType(CboItems)
      '
      'CboBindingSource
      '
      CType(Me.CboBindingSource, System.ComponentModel.ISupportInitialize).EndInit()
      CType(Me.CboItemsBindingSource, System.ComponentModel.ISupportInitialize).EndInit()

   End Sub


   Public ReadOnly Property ContainsListCollection() As Boolean Implements IListSource.ContainsListCollection
      Get
         ' False tells binders that GetList returns the item list itself, not a list of lists.
         Return False
      End Get
   End Property


   <AttributeProvider(GetType(IListSource)),
    RefreshProperties(RefreshProperties.Repaint),
    SRCategory(GetType(ResMngr), "CatData"),
    SRDescription(GetType(ResMngr), "CboItemsSourceDataSourceDescr")>
   Public Property DataSource() As Object
      Get
         Return CboBindingSource.DataSource
      End Get
      Set(value As Object)
         ' The change surfaces as DataSourceChanged through the CboBindingSource handler below.
         CboBindingSource.DataSource = value

      End Set
   End Property

   <DefaultValue(""), Editor("System.Windows.Forms.Design.DataMemberListEditor, System.Design, " &
       "Version=4.0.0.0, Culture=neutral, PublicKeyToken=b03f5f7f11d50a3a", GetType(System.Drawing.Design.UITypeEditor)),
   RefreshProperties(RefreshProperties.Repaint),
   SRCategory(GetType(ResMngr), "CatData"),
   SRDescription(GetType(ResMngr), "CboItemsSourceDataMemberDescr")>
   Public Property DataMember() As String
      Get
         Return CboBindingSource.DataMember
      End Get
      Set(value As String)
         CboBindingSource.DataMember = value
      End Set
   End Property

   Private _emptyEntryValue As String
   <SRCategory(GetType(ResMngr), "CatData"),
    SRDescription(GetType(ResMngr), "CboItemsSourceEmptyEntryValueDescr")>
   Public Property EmptyEntryValue As String
      Get
         Return _emptyEntryValue
      End Get
      Set(value As String)
         ' Ordinal comparison raises the event only on a real change; Nothing to "" counts as a
         ' change, because String.Equals(Nothing, "") is False.
         If Not String.Equals(_emptyEntryValue, value, StringComparison.Ordinal) Then
            _emptyEntryValue = value
            OnEmptyEntryValueChanged()
         End If
      End Set
   End Property

   Private _emptyEntryName As String
   <SRCategory(GetType(ResMngr), "CatData"),
    Localizable(True),
    SRDescription(GetType(ResMngr), "CboItemsSourceEmptyEntryNameDescr")>
   Public Property EmptyEntryName As String
      Get
         Return _emptyEntryName
      End Get
      Set(value As String)
         ' Same rule as EmptyEntryValue: only a real ordinal change raises EmptyEntryNameChanged.
         If Not String.Equals(_emptyEntryName, value, StringComparison.Ordinal) Then
            _emptyEntryName = value
            OnEmptyEntryNameChanged()
         End If
      End Set
   End Property

   Public Function GetList() As IList Implements System.ComponentModel.IListSource.GetList

      ' In design mode the list comes from the parameterless constructor and CboBindingSource is
      ' not read.
      If Not DesignMode Then
         ' A blank or whitespace-only value becomes Nothing; for example "  " gives Nothing while
         ' "0" stays "0".
         _cboList = New CboItems(CboBindingSource, IIf(String.IsNullOrWhiteSpace(EmptyEntryValue), Nothing, EmptyEntryValue), EmptyEntryName)
      Else
         _cboList = New CboItems()
      End If

      ' The new list replaces the previous one in CboItemsBindingSource, and binders receive that
      ' binding source's view of it.
      CboItemsBindingSource.DataSource = _cboList
      Return CboItemsBindingSource.List

   End Function

   Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
      ' Lets CboBindingSource defer its own initialization while the designer assigns DataSource
      ' and DataMember.
      CType(Me.CboBindingSource, System.ComponentModel.ISupportInitialize).BeginInit()
   End Sub

   Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
      CType(Me.CboBindingSource, System.ComponentModel.ISupportInitialize).EndInit()
   End Sub

   Public Event DataSourceChanged As EventHandler

   Protected Overridable Sub OnDataSourceChanged()
      RaiseEvent DataSourceChanged(Me, EventArgs.Empty)
   End Sub

   Public Event DataMemberChanged As EventHandler

   Protected Overridable Sub OnDataMemberChanged()
      RaiseEvent DataMemberChanged(Me, EventArgs.Empty)
   End Sub

   Public Event EmptyEntryValueChanged As EventHandler

   Protected Overridable Sub OnEmptyEntryValueChanged()
      RaiseEvent EmptyEntryValueChanged(Me, EventArgs.Empty)
   End Sub

   Public Event EmptyEntryNameChanged As EventHandler


   Protected Overridable Sub OnEmptyEntryNameChanged()
      RaiseEvent EmptyEntryNameChanged(Me, EventArgs.Empty)
   End Sub

   <SuppressMessage("Microsoft.Usage", "CA2214:DoNotCallOverridableMethodsInConstructors")>
   Private Sub CboBindingSource_DataSourceChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CboBindingSource.DataSourceChanged
      ' Re-raised through an overridable method, so derived classes can intercept it and sender
      ' becomes this component.
      OnDataSourceChanged()
   End Sub

   <SuppressMessage("Microsoft.Usage", "CA2214:DoNotCallOverridableMethodsInConstructors")>
   Private Sub CboBindingSource_DataMemberChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles CboBindingSource.DataMemberChanged
      ' Same forwarding as DataSourceChanged, for DataMember.
      OnDataMemberChanged()
   End Sub


End Class
