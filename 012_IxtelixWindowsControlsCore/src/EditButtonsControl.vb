' Implements a WPF control with New, Cancel, Delete, Save and Close buttons that edit the current
' item of a bound collection view. DataContext sets either CollectionView or Current, and the two
' are kept in step in both directions through the view's CurrentChanged event and the Current
' property callback. Each time the view, the current item or that item's HasChanges state changes,
' the cached interface casts are refreshed and ManageButtonsActivity sets the IsEnabled flags. The
' click handlers use those casts to add, cancel, delete or save rows, then raise a cancelable
' routed event before the flags are recomputed. A Loaded handler also attaches to the host window
' so that Escape and Closing can close the window or try an automatic save.
Imports System.ComponentModel
Imports System.Windows
Imports Ixtelix.Data
Imports Ixtelix.Core
Imports Ixtelix.Windows.Tools
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input

''' <summary>
''' OnApplyTemplate looks up these part names with FindName. Any part may be missing from the
''' template: its field stays Nothing and its button simply gets no Click handler.
''' </summary>
<TemplatePart(Name:="PART_ImgBtnNew", Type:=GetType(ImageButton))>
<TemplatePart(Name:="PART_ImgBtnCancel", Type:=GetType(ImageButton))>
<TemplatePart(Name:="PART_ImgBtnDelete", Type:=GetType(ImageButton))>
<TemplatePart(Name:="PART_ImgBtnSave", Type:=GetType(ImageButton))>
<TemplatePart(Name:="PART_ImgBtnClose", Type:=GetType(ImageButton))>
<TemplatePart(Name:="PART_AllBtnsExceptClose", Type:=GetType(StackPanel))>
Public Class EditButtonsControl
    Inherits Control

    ''' <summary>
    ''' Concrete CollectionView form of the CollectionView property, set in OnCollectionViewChanged.
    ''' It is Nothing when the view is not a CollectionView. Only the delete handler uses it, to
    ''' read CurrentPosition and Count and to move the view by position.
    ''' </summary>
    Private tmpCV As CollectionView
    ''' <summary>
    ''' Written only by EnableDisableBtns and read only by ManageButtonsActivity. It decides whether
    ''' New is enabled when IsFunctionalityEnabled is True, so it must be computed before
    ''' ManageButtonsActivity runs for the same state.
    ''' </summary>
    Private canCreateNew As Boolean = False

#Region "EditButtonsControl Parts"

    ''' <summary>
    ''' The button fields below are filled from the template in OnApplyTemplate. The New, Cancel,
    ''' Delete, Save and Close fields are used only to attach weak Click handlers there.
    ''' </summary>
    Private _imgBtnNew As ImageButton
    Private _imgBtnCancel As ImageButton
    Private _imgBtnDelete As ImageButton
    Private _imgBtnSave As ImageButton
    Private _imgBtnClose As ImageButton
    Private _AllBtnsExceptClose As StackPanel


#End Region
#Region "Temporary Variables"

    ''' <summary>
    ''' Cached casts of CollectionView, its SourceCollection and Current. UpdateTmpVars rebuilds
    ''' them after each change of the view or the current item. Each one is Nothing when the object
    ''' does not implement the interface, and the click handlers test them in a fixed order of
    ''' precedence.
    ''' </summary>
    Private tmpECV As IEditableCollectionView
    ''' <summary>
    ''' Source collection behind the view, cast to the table interface. It is used to add or cancel
    ''' when the view itself is not editable.
    ''' </summary>
    Private tmpDTO As IDataTableObject
    ''' <summary>
    ''' Current cast to the row interface. Save and delete work only through this field, so an item
    ''' that does not implement IDataRowObject cannot be saved or deleted by the handlers.
    ''' </summary>
    Private tmpDRO As IDataRowObject

#End Region
#Region "Auxilliar variables"
    ''' <summary>
    ''' Keeps the row to delete while the view is moved to position -1, so the delete handler still
    ''' has that row after the move.
    ''' </summary>
    Private rowToDelete As IDataRowObject
#End Region

    ''' <summary>
    ''' Points DefaultStyleKey at this type, so the style keyed by EditButtonsControl in the theme
    ''' resources supplies the template that holds the PART_ buttons.
    ''' </summary>
    Shared Sub New()

        DefaultStyleKeyProperty.OverrideMetadata(GetType(EditButtonsControl), New FrameworkPropertyMetadata(GetType(EditButtonsControl)))

    End Sub

    Public Sub New()
        MyBase.New()
    End Sub

#Region "Dependency Properties"

#Region "Style Properties"

    ''' <summary>
    ''' No code in this class reads any of the style properties. Their values reach the buttons only
    ''' through bindings in the control template.
    ''' </summary>
    <Description("The style for the new button."), Category("Common")>
    Public Property ImgBtnNewStyle As Style
        Get
            Return GetValue(ImgBtnNewStyleProperty)
        End Get
        Set(value As Style)
            SetValue(ImgBtnNewStyleProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' Like most properties here, it is registered with BindsTwoWayByDefault, so a binding that
    ''' does not state a Mode also writes changes back to its source.
    ''' </summary>
    Public Shared ReadOnly ImgBtnNewStyleProperty As DependencyProperty =
        DependencyProperty.Register("ImgBtnNewStyle",
        GetType(Style),
        GetType(EditButtonsControl),
        New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

    <Description("The style for the cancel button."), Category("Common")>
    Public Property ImgBtnCancelStyle As Style
        Get
            Return GetValue(ImgBtnCancelStyleProperty)
        End Get
        Set(value As Style)
            SetValue(ImgBtnCancelStyleProperty, value)
        End Set
    End Property
    Public Shared ReadOnly ImgBtnCancelStyleProperty As DependencyProperty =
        DependencyProperty.Register("ImgBtnCancelStyle",
        GetType(Style),
        GetType(EditButtonsControl),
        New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

    <Description("The style for the delete button."), Category("Common")>
    Public Property ImgBtnDeleteStyle As Style
        Get
            Return GetValue(ImgBtnDeleteStyleProperty)
        End Get
        Set(value As Style)
            SetValue(ImgBtnDeleteStyleProperty, value)
        End Set
    End Property
    Public Shared ReadOnly ImgBtnDeleteStyleProperty As DependencyProperty =
        DependencyProperty.Register("ImgBtnDeleteStyle",
        GetType(Style),
        GetType(EditButtonsControl),
        New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

    <Description("The style for the save button."), Category("Common")>
    Public Property ImgBtnSaveStyle As Style
        Get
            Return GetValue(ImgBtnSaveStyleProperty)
        End Get
        Set(value As Style)
            SetValue(ImgBtnSaveStyleProperty, value)
        End Set
    End Property
    Public Shared ReadOnly ImgBtnSaveStyleProperty As DependencyProperty =
        DependencyProperty.Register("ImgBtnSaveStyle",
        GetType(Style),
        GetType(EditButtonsControl),
        New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

    <Description("The style for the close button."), Category("Common")>
    Public Property ImgBtnCloseStyle As Style
        Get
            Return GetValue(ImgBtnCloseStyleProperty)
        End Get
        Set(value As Style)
            SetValue(ImgBtnCloseStyleProperty, value)
        End Set
    End Property
    Public Shared ReadOnly ImgBtnCloseStyleProperty As DependencyProperty =
        DependencyProperty.Register("ImgBtnCloseStyle",
        GetType(Style),
        GetType(EditButtonsControl),
        New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

    <Description("The style for all the edit buttons."), Category("Common")>
    Public Property ImgBtnEditBtnStyle As Style
        Get
            Return GetValue(ImgBtnEditBtnStyleProperty)
        End Get
        Set(value As Style)
            SetValue(ImgBtnEditBtnStyleProperty, value)
        End Set
    End Property
    Public Shared ReadOnly ImgBtnEditBtnStyleProperty As DependencyProperty =
        DependencyProperty.Register("ImgBtnEditBtnStyle",
        GetType(Style),
        GetType(EditButtonsControl),
        New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

#End Region
#Region "new button"

    ''' <summary>
    ''' Visibility is never changed by this class, so it keeps whatever the caller or binding sets.
    ''' </summary>
    <Description("The visibility of the new button."), Category("Common")>
    Public Property NewButtonVisibility As Visibility
        Get
            Return GetValue(NewButtonVisibilityProperty)
        End Get
        Set(value As Visibility)
            SetValue(NewButtonVisibilityProperty, value)
        End Set
    End Property
    Public Shared ReadOnly NewButtonVisibilityProperty As DependencyProperty =
        DependencyProperty.Register("NewButtonVisibility",
        GetType(Visibility),
        GetType(EditButtonsControl),
        New FrameworkPropertyMetadata(Visibility.Visible, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

    ''' <summary>
    ''' ManageButtonsActivity overwrites this flag on every state change. A value set from outside
    ''' lasts only until the next change of current item, HasChanges state or button click.
    ''' </summary>
    <Description("The new button is enabled on the value is true."), Category("Common")>
    Public Property NewButtonIsEnabled As Boolean
        Get
            Return CBool(GetValue(NewButtonIsEnabledProperty))
        End Get
        Set(value As Boolean)
            SetValue(NewButtonIsEnabledProperty, value)
        End Set
    End Property
    Public Shared ReadOnly NewButtonIsEnabledProperty As DependencyProperty =
        DependencyProperty.Register("NewButtonIsEnabled",
        GetType(Boolean),
        GetType(EditButtonsControl),
        New FrameworkPropertyMetadata(True, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

    ''' <summary>
    ''' Default caption for the New button. A binding or a style setter can replace it.
    ''' </summary>
    <Description("The text displayed on the new button."), Category("Common")>
    Public Property NewButtonText As String
        Get
            Return CType(GetValue(NewButtonTextProperty), String)
        End Get
        Set(value As String)
            SetValue(NewButtonTextProperty, value)
        End Set
    End Property
    Public Shared ReadOnly NewButtonTextProperty As DependencyProperty =
        DependencyProperty.Register("NewButtonText",
        GetType(String),
        GetType(EditButtonsControl),
        New FrameworkPropertyMetadata("Neu", FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

    ''' <summary>
    ''' Read only inside ManageButtonsActivity. When False, New stays disabled in every state.
    ''' Changing it just raises UserCanAddChanged, and the button flags are not recomputed until the
    ''' next call to ManageButtonsActivity.
    ''' </summary>
    <Description("Determine if the NewButton IsEnable property can be changed."), Category("Common")>
    Public Property UserCanAdd As Boolean
        Get
            Return CBool(GetValue(UserCanAddProperty))
        End Get
        Set(value As Boolean)
            SetValue(UserCanAddProperty, value)
        End Set
    End Property
    ''' <summary>
    ''' The callback only runs when the value really changes, because the static OnUserCanAddChanged
    ''' returns early on equal old and new values.
    ''' </summary>
    Public Shared ReadOnly UserCanAddProperty As DependencyProperty =
        DependencyProperty.Register("UserCanAdd",
        GetType(Boolean),
        GetType(EditButtonsControl),
        New FrameworkPropertyMetadata(True, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, New PropertyChangedCallback(AddressOf OnUserCanAddChanged)))

#End Region
#Region "cancel button"

    <Description("The visibility of the cancel button."), Category("Common")>
    Public Property CancelButtonVisibility As Visibility
        Get
            Return GetValue(CancelButtonVisibilityProperty)
        End Get
        Set(value As Visibility)
            SetValue(CancelButtonVisibilityProperty, value)
        End Set
    End Property
    Public Shared ReadOnly CancelButtonVisibilityProperty As DependencyProperty =
        DependencyProperty.Register("CancelButtonVisibility",
        GetType(Visibility),
        GetType(EditButtonsControl),
        New FrameworkPropertyMetadata(Visibility.Visible, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

    ''' <summary>
    ''' Starts disabled. It becomes True only in the NewItem and DataChanged states, while there is
    ''' something to cancel.
    ''' </summary>
    <Description("The cancel button is enabled on the value is true."), Category("Common")>
    Public Property CancelButtonIsEnabled As Boolean
        Get
            Return CBool(GetValue(CancelButtonIsEnabledProperty))
        End Get
        Set(value As Boolean)
            SetValue(CancelButtonIsEnabledProperty, value)
        End Set
    End Property
    Public Shared ReadOnly CancelButtonIsEnabledProperty As DependencyProperty =
        DependencyProperty.Register("CancelButtonIsEnabled",
        GetType(Boolean),
        GetType(EditButtonsControl),
        New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

    ''' <summary>
    ''' Default caption for the Cancel button.
    ''' </summary>
    <Description("The text displayed on the cancel button."), Category("Common")>
    Public Property CancelButtonText As String
        Get
            Return CType(GetValue(CancelButtonTextProperty), String)
        End Get
        Set(value As String)
            SetValue(CancelButtonTextProperty, value)
        End Set
    End Property
    Public Shared ReadOnly CancelButtonTextProperty As DependencyProperty =
        DependencyProperty.Register("CancelButtonText",
        GetType(String),
        GetType(EditButtonsControl),
        New FrameworkPropertyMetadata("Abbrechen", FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

#End Region
#Region "delete button"

    <Description("The visibility of the delete button."), Category("Common")>
    Public Property DeleteButtonVisibility As Visibility
        Get
            Return GetValue(DeleteButtonVisibilityProperty)
        End Get
        Set(value As Visibility)
            SetValue(DeleteButtonVisibilityProperty, value)
        End Set
    End Property
    Public Shared ReadOnly DeleteButtonVisibilityProperty As DependencyProperty =
        DependencyProperty.Register("DeleteButtonVisibility",
        GetType(Visibility),
        GetType(EditButtonsControl),
        New FrameworkPropertyMetadata(Visibility.Visible, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

    ''' <summary>
    ''' Two methods write this flag: the Select in ManageButtonsActivity, through CanDelete, and
    ''' then EnableDisableDelBtn. EnableDisableDelBtn runs last, so its result is the one that
    ''' stays.
    ''' </summary>
    <Description("The delete button is enabled on the value is true."), Category("Common")>
    Public Property DeleteButtonIsEnabled As Boolean
        Get
            Return CBool(GetValue(DeleteButtonIsEnabledProperty))
        End Get
        Set(value As Boolean)
            SetValue(DeleteButtonIsEnabledProperty, value)
        End Set
    End Property
    Public Shared ReadOnly DeleteButtonIsEnabledProperty As DependencyProperty =
        DependencyProperty.Register("DeleteButtonIsEnabled",
        GetType(Boolean),
        GetType(EditButtonsControl),
        New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

    ''' <summary>
    ''' Default caption for the Delete button.
    ''' </summary>
    <Description("The text displayed on the delete button."), Category("Common")>
    Public Property DeleteButtonText As String
        Get
            Return CType(GetValue(DeleteButtonTextProperty), String)
        End Get
        Set(value As String)
            SetValue(DeleteButtonTextProperty, value)
        End Set
    End Property
    Public Shared ReadOnly DeleteButtonTextProperty As DependencyProperty =
        DependencyProperty.Register("DeleteButtonText",
        GetType(String),
        GetType(EditButtonsControl),
        New FrameworkPropertyMetadata("Löschen", FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

    ''' <summary>
    ''' Both EnableDisableDelBtn and the idle branch of ManageButtonsActivity check this flag. When
    ''' it is False, Delete is forced off whatever the data state is.
    ''' </summary>
    <Description("Determine if the DeleteButton IsEnable property can be changed."), Category("Common")>
    Public Property UserCanDelete As Boolean
        Get
            Return CBool(GetValue(UserCanDeleteProperty))
        End Get
        Set(value As Boolean)
            SetValue(UserCanDeleteProperty, value)
        End Set
    End Property
    Public Shared ReadOnly UserCanDeleteProperty As DependencyProperty =
        DependencyProperty.Register("UserCanDelete",
        GetType(Boolean),
        GetType(EditButtonsControl),
        New FrameworkPropertyMetadata(True, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, New PropertyChangedCallback(AddressOf OnUserCanDeleteChanged)))

#End Region
#Region "save button"

    ''' <summary>
    ''' Visibility is never changed by this class.
    ''' </summary>
    <Description("The visibility of the save button."), Category("Common")>
    Public Property SaveButtonVisibility As Visibility
        Get
            Return GetValue(SaveButtonVisibilityProperty)
        End Get
        Set(value As Visibility)
            SetValue(SaveButtonVisibilityProperty, value)
        End Set
    End Property
    Public Shared ReadOnly SaveButtonVisibilityProperty As DependencyProperty =
        DependencyProperty.Register("SaveButtonVisibility",
        GetType(Visibility),
        GetType(EditButtonsControl),
        New FrameworkPropertyMetadata(Visibility.Visible, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

    ''' <summary>
    ''' True only in the NewItem and DataChanged states. Every idle state, and IsViewOnly, turns it
    ''' off.
    ''' </summary>
    <Description("The save button is enabled on the value is true."), Category("Common")>
    Public Property SaveButtonIsEnabled As Boolean
        Get
            Return CBool(GetValue(SaveButtonIsEnabledProperty))
        End Get
        Set(value As Boolean)
            SetValue(SaveButtonIsEnabledProperty, value)
        End Set
    End Property
    Public Shared ReadOnly SaveButtonIsEnabledProperty As DependencyProperty =
        DependencyProperty.Register("SaveButtonIsEnabled",
        GetType(Boolean),
        GetType(EditButtonsControl),
        New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

    ''' <summary>
    ''' Default caption for the Save button.
    ''' </summary>
    <Description("The text displayed on the save button."), Category("Common")>
    Public Property SaveButtonText As String
        Get
            Return CType(GetValue(SaveButtonTextProperty), String)
        End Get
        Set(value As String)
            SetValue(SaveButtonTextProperty, value)
        End Set
    End Property
    Public Shared ReadOnly SaveButtonTextProperty As DependencyProperty =
        DependencyProperty.Register("SaveButtonText",
        GetType(String),
        GetType(EditButtonsControl),
        New FrameworkPropertyMetadata("Speichern", FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

#End Region
#Region "close button"

    ''' <summary>
    ''' The Close button sits outside the enabling logic. No method here changes its visibility or
    ''' IsEnabled value.
    ''' </summary>
    <Description("The visibility of the close button."), Category("Common")>
    Public Property CloseButtonVisibility As Visibility
        Get
            Return CType(GetValue(CloseButtonVisibilityProperty), Visibility)
        End Get
        Set(value As Visibility)
            SetValue(CloseButtonVisibilityProperty, value)
        End Set
    End Property
    Public Shared ReadOnly CloseButtonVisibilityProperty As DependencyProperty =
            DependencyProperty.Register("CloseButtonVisibility",
            GetType(Visibility),
            GetType(EditButtonsControl),
            New FrameworkPropertyMetadata(Visibility.Visible, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

    ''' <summary>
    ''' Never written by ManageButtonsActivity or by IsViewOnly, so Close stays usable in view-only
    ''' mode.
    ''' </summary>
    <Description("The close button is enabled on the value is true."), Category("Common")>
    Public Property CloseButtonIsEnabled As Boolean
        Get
            Return CBool(GetValue(CloseButtonIsEnabledProperty))
        End Get
        Set(value As Boolean)
            SetValue(CloseButtonIsEnabledProperty, value)
        End Set
    End Property
    Public Shared ReadOnly CloseButtonIsEnabledProperty As DependencyProperty =
        DependencyProperty.Register("CloseButtonIsEnabled",
        GetType(Boolean),
        GetType(EditButtonsControl),
        New FrameworkPropertyMetadata(True, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

    ''' <summary>
    ''' Default caption for the Close button.
    ''' </summary>
    <Description("The text displayed on the close button."), Category("Common")>
    Public Property CloseButtonText As String
        Get
            Return CType(GetValue(CloseButtonTextProperty), String)
        End Get
        Set(value As String)
            SetValue(CloseButtonTextProperty, value)
        End Set
    End Property
    Public Shared ReadOnly CloseButtonTextProperty As DependencyProperty =
        DependencyProperty.Register("CloseButtonText",
        GetType(String),
        GetType(EditButtonsControl),
        New FrameworkPropertyMetadata("Schliessen", FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

#End Region

    ''' <summary>
    ''' Every change goes through OnCollectionViewChanged, which moves the CurrentChanged
    ''' subscription, syncs Current and refreshes the caches. Hidden serialization keeps the
    ''' designer from writing the view into markup.
    ''' </summary>
    <Description("Collection View of the elements on navigation."), Category("Data")>
    <Bindable(True)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property CollectionView As ICollectionView
        Get
            Return CType(GetValue(CollectionViewProperty), ICollectionView)
        End Get
        Set(ByVal Value As ICollectionView)
            SetValue(CollectionViewProperty, Value)
        End Set
    End Property
    ''' <summary>
    ''' A null default means there is no view until one is set directly or comes from DataContext in
    ''' EditButtonsControl_DataContextChanged.
    ''' </summary>
    Public Shared ReadOnly CollectionViewProperty As DependencyProperty =
        DependencyProperty.Register("CollectionView",
        GetType(ICollectionView),
        GetType(EditButtonsControl),
        New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, New PropertyChangedCallback(AddressOf OnCollectionViewChanged)))

    ''' <summary>
    ''' When False, which is the default, the click handlers skip every data operation and only
    ''' raise their routed events, and Close does not close the window. New is then enabled just
    ''' from UserCanAdd, and canCreateNew is ignored.
    ''' </summary>
    <Description("The functionality of the control is active on the value is true."), Category("Common")>
    Public Property IsFunctionalityEnabled As Boolean
        Get
            Return CBool(GetValue(IsFunctionalityEnabledProperty))
        End Get
        Set(ByVal Value As Boolean)
            SetValue(IsFunctionalityEnabledProperty, Value)
        End Set
    End Property
    ''' <summary>
    ''' Changing it only raises IsFunctionalityEnabledChanged. The button flags stay as they are
    ''' until the next state change.
    ''' </summary>
    Public Shared ReadOnly IsFunctionalityEnabledProperty As DependencyProperty =
        DependencyProperty.Register("IsFunctionalityEnabled",
        GetType(Boolean),
        GetType(EditButtonsControl),
        New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, New PropertyChangedCallback(AddressOf OnIsFunctionalityEnabledChanged)))

    ''' <summary>
    ''' Read by Window_Closing. When True and the current row has unsaved changes, closing the
    ''' window first tries a save.
    ''' </summary>
    <Description("Checks whether the data needs to be saved before the window is closed if the value is true."), Category("Common")>
    Public Property AllowAutoTrySave As Boolean
        Get
            Return CBool(GetValue(AllowAutoTrySaveProperty))
        End Get
        Set(ByVal Value As Boolean)
            SetValue(AllowAutoTrySaveProperty, Value)
        End Set
    End Property
    Public Shared ReadOnly AllowAutoTrySaveProperty As DependencyProperty =
        DependencyProperty.Register("AllowAutoTrySave",
        GetType(Boolean),
        GetType(EditButtonsControl),
        New FrameworkPropertyMetadata(True, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, New PropertyChangedCallback(AddressOf OnAllowAutoTrySaveChanged)))

    ''' <summary>
    ''' Passed straight to UIHelper.TrySave when the window closes. Its effect on a failed
    ''' validation depends on that helper.
    ''' </summary>
    <Description("Data cannot be saved if validation is failed on the value is true."), Category("Common")>
    Public Property ValidationIsFaildCanNotSave As Boolean
        Get
            Return CBool(GetValue(ValidationIsFaildCanNotSaveProperty))
        End Get
        Set(ByVal Value As Boolean)
            SetValue(ValidationIsFaildCanNotSaveProperty, Value)
        End Set
    End Property
    Public Shared ReadOnly ValidationIsFaildCanNotSaveProperty As DependencyProperty =
        DependencyProperty.Register("ValidationIsFaildCanNotSave",
        GetType(Boolean),
        GetType(EditButtonsControl),
        New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, New PropertyChangedCallback(AddressOf OnValidationIsFaildCanNotSaveChanged)))

    ''' <summary>
    ''' Kept in step with the view in both directions. A view change sets Current through
    ''' CollectionView_CurrentChanged, and setting Current moves the view through OnCurrentChanged.
    ''' DataContext can also set it directly.
    ''' </summary>
    <Description("The current element in CollectionView."), Category("Common")>
    <Bindable(True)>
    Public Property Current As Object
        Get
            Return GetValue(CurrentProperty)
        End Get
        Set(ByVal Value As Object)
            SetValue(CurrentProperty, Value)
        End Set
    End Property
    ''' <summary>
    ''' Callbacks fire only when the new value differs from the old one, which stops the two-way
    ''' sync between Current and the view from looping.
    ''' </summary>
    Public Shared ReadOnly CurrentProperty As DependencyProperty =
        DependencyProperty.Register("Current",
        GetType(Object),
        GetType(EditButtonsControl),
        New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault, New PropertyChangedCallback(AddressOf OnCurrentChanged)))

    ''' <summary>
    ''' Unlike the other properties, it is registered with Options None, so bindings default to
    ''' one-way. A change re-runs EnableDisableBtns, and ManageButtonsActivity then forces New,
    ''' Cancel, Delete and Save off.
    ''' </summary>
    <Description("Changes are not allowed on value is true."), Category("Common")>
    Public Property IsViewOnly As Boolean
        Get
            Return CBool(GetValue(IsViewOnlyProperty))
        End Get
        Set(ByVal Value As Boolean)
            SetValue(IsViewOnlyProperty, Value)
        End Set
    End Property
    Public Shared ReadOnly IsViewOnlyProperty As DependencyProperty =
        DependencyProperty.Register("IsViewOnly",
        GetType(Boolean),
        GetType(EditButtonsControl),
        New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.None, New PropertyChangedCallback(AddressOf OnIsViewOnlyChanged)))

    ''' <summary>
    ''' No method in this class reads AllowEditing. Any effect it has comes from the control
    ''' template.
    ''' </summary>
    <Description("Disable all buttons except Close button when value is False."), Category("Common")>
    Public Property AllowEditing As Boolean
        Get
            Return CBool(GetValue(AllowEditingProperty))
        End Get
        Set(ByVal Value As Boolean)
            SetValue(AllowEditingProperty, Value)
        End Set
    End Property
    Public Shared ReadOnly AllowEditingProperty As DependencyProperty =
        DependencyProperty.Register("AllowEditing",
        GetType(Boolean),
        GetType(EditButtonsControl),
        New FrameworkPropertyMetadata(True, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

#End Region 
#Region "Routed Events"

    ''' <summary>
    ''' Bubbling events use CancelRoutedEventHandler. The handler raises this one after the new row
    ''' has been added, and setting Cancel skips only the switch to the NewItem button state, not
    ''' the add.
    ''' </summary>
    Public Shared ReadOnly NewButtonClickEvent As RoutedEvent =
        EventManager.RegisterRoutedEvent("NewButtonClick",
        RoutingStrategy.Bubble, GetType(CancelRoutedEventHandler),
        GetType(EditButtonsControl))
    ''' <summary>
    ''' Raises the event on this control, so handlers attached here or on any ancestor see it and
    ''' can set Cancel.
    ''' </summary>
    Protected Sub OnNewButtonClick(ByVal eventArgs As CancelRoutedEventArgs)
        MyBase.RaiseEvent(eventArgs)
    End Sub
    Public Custom Event NewButtonClick As CancelRoutedEventHandler
        AddHandler(ByVal value As CancelRoutedEventHandler)
            MyBase.AddHandler(NewButtonClickEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As CancelRoutedEventHandler)
            MyBase.RemoveHandler(NewButtonClickEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As CancelRoutedEventArgs)
            MyBase.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Raised after any cancel calls on the view, table or row. Setting Cancel leaves the buttons
    ''' in their previous state instead of the Cancel state.
    ''' </summary>
    Public Shared ReadOnly CancelButtonClickEvent As RoutedEvent =
        EventManager.RegisterRoutedEvent("CancelButtonClick",
        RoutingStrategy.Bubble, GetType(CancelRoutedEventHandler),
        GetType(EditButtonsControl))
    Protected Sub OnCancelButtonClick(ByVal eventArgs As CancelRoutedEventArgs)
        MyBase.RaiseEvent(eventArgs)
    End Sub
    Public Custom Event CancelButtonClick As CancelRoutedEventHandler
        AddHandler(ByVal value As CancelRoutedEventHandler)
            MyBase.AddHandler(CancelButtonClickEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As CancelRoutedEventHandler)
            MyBase.RemoveHandler(CancelButtonClickEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As CancelRoutedEventArgs)
            MyBase.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Raised after the delete attempt, whether or not it succeeded. Setting Cancel skips the
    ''' switch to the Delete button state.
    ''' </summary>
    Public Shared ReadOnly DeleteButtonClickEvent As RoutedEvent =
        EventManager.RegisterRoutedEvent("DeleteButtonClick",
        RoutingStrategy.Bubble, GetType(CancelRoutedEventHandler),
        GetType(EditButtonsControl))
    Protected Sub OnDeleteButtonClick(ByVal eventArgs As CancelRoutedEventArgs)
        MyBase.RaiseEvent(eventArgs)
    End Sub
    Public Custom Event DeleteButtonClick As CancelRoutedEventHandler
        AddHandler(ByVal value As CancelRoutedEventHandler)
            MyBase.AddHandler(DeleteButtonClickEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As CancelRoutedEventHandler)
            MyBase.RemoveHandler(DeleteButtonClickEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As CancelRoutedEventArgs)
            MyBase.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Raised only after a successful save, or right away when IsFunctionalityEnabled is False.
    ''' Setting Cancel skips the switch to the Save button state.
    ''' </summary>
    Public Shared ReadOnly SaveButtonClickEvent As RoutedEvent =
        EventManager.RegisterRoutedEvent("SaveButtonClick",
        RoutingStrategy.Bubble, GetType(CancelRoutedEventHandler),
        GetType(EditButtonsControl))
    Protected Sub OnSaveButtonClick(ByVal eventArgs As CancelRoutedEventArgs)
        MyBase.RaiseEvent(eventArgs)
    End Sub
    Public Custom Event SaveButtonClick As CancelRoutedEventHandler
        AddHandler(ByVal value As CancelRoutedEventHandler)
            MyBase.AddHandler(SaveButtonClickEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As CancelRoutedEventHandler)
            MyBase.RemoveHandler(SaveButtonClickEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As CancelRoutedEventArgs)
            MyBase.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Raised before the window is closed. Setting Cancel keeps the window open.
    ''' </summary>
    Public Shared ReadOnly CloseButtonClickEvent As RoutedEvent =
        EventManager.RegisterRoutedEvent("CloseButtonClick",
        RoutingStrategy.Bubble, GetType(CancelRoutedEventHandler),
        GetType(EditButtonsControl))
    Protected Sub OnCloseButtonClick(ByVal eventArgs As CancelRoutedEventArgs)
        MyBase.RaiseEvent(eventArgs)
    End Sub
    Public Custom Event CloseButtonClick As CancelRoutedEventHandler
        AddHandler(ByVal value As CancelRoutedEventHandler)
            MyBase.AddHandler(CloseButtonClickEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As CancelRoutedEventHandler)
            MyBase.RemoveHandler(CloseButtonClickEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As CancelRoutedEventArgs)
            MyBase.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Plain bubbling notification, raised at the end of OnCollectionViewChanged once Current, the
    ''' caches and the buttons have been updated.
    ''' </summary>
    Public Shared ReadOnly CollectionViewChangedEvent As RoutedEvent =
        EventManager.RegisterRoutedEvent("CollectionViewChanged",
        RoutingStrategy.Bubble, GetType(RoutedEventHandler),
        GetType(EditButtonsControl))
    ''' <summary>
    ''' Order matters here. The old subscription is removed and the new one added first, then
    ''' Current and the view are brought to the same item, and only then are the caches and buttons
    ''' refreshed. CurrentChangedEventManager subscribes weakly, so the view does not keep this
    ''' control alive.
    ''' </summary>
    Protected Sub OnCollectionViewChanged(ByVal oldValue As ICollectionView, ByVal newValue As ICollectionView)
        If oldValue IsNot Nothing Then
            CurrentChangedEventManager.RemoveHandler(oldValue, AddressOf CollectionView_CurrentChanged)
        End If

        If newValue IsNot Nothing Then
            CurrentChangedEventManager.AddHandler(newValue, AddressOf CollectionView_CurrentChanged)
            ' An existing Current that the new view contains wins and the new view is moved
            ' to it. Otherwise Current takes the view's current item, which runs
            ' OnCurrentChanged.
            If Current IsNot Nothing AndAlso newValue.Contains(Current) Then
                UIServices.SetBusyState()
                ' The property callback runs after the value has been stored, so the
                ' CollectionView property already returns newValue here.
                CollectionView.MoveCurrentTo(Current)
            Else
                ' Assigning Current runs OnCurrentChanged only when the view's current item
                ' differs from Current. That method moves the view again, which has no effect
                ' because the view is already on that item.
                Current = newValue.CurrentItem
            End If
            ' Nothing for views that are only ICollectionView. In that case delete skips every
            ' position-based step.
            tmpCV = TryCast(newValue, CollectionView)
        Else
            tmpCV = Nothing
        End If

        ' Must run before EnableDisableBtns, which reads tmpECV and tmpDRO. Otherwise the button
        ' state would be worked out from the old view's casts.
        UpdateTmpVars()
        EnableDisableBtns(TryCast(Current, INotifyHasChanges))

        Dim routedEventArgs As RoutedEventArgs = New RoutedEventArgs(CollectionViewChangedEvent)
        MyBase.RaiseEvent(routedEventArgs)
    End Sub
    Public Custom Event CollectionViewChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            MyBase.AddHandler(CollectionViewChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            MyBase.RemoveHandler(CollectionViewChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            MyBase.RaiseEvent(e)
        End RaiseEvent
    End Event

    Public Shared ReadOnly IsFunctionalityEnabledChangedEvent As RoutedEvent =
        EventManager.RegisterRoutedEvent("IsFunctionalityEnabledChanged",
        RoutingStrategy.Bubble, GetType(RoutedEventHandler),
        GetType(EditButtonsControl))
    ''' <summary>
    ''' Only raises the notification. It does not recompute the buttons, even though
    ''' ManageButtonsActivity depends on IsFunctionalityEnabled.
    ''' </summary>
    Protected Sub OnIsFunctionalityEnabledChanged()
        Dim routedEventArg = New RoutedEventArgs(IsFunctionalityEnabledChangedEvent)
        MyBase.RaiseEvent(routedEventArg)
    End Sub
    Public Custom Event IsFunctionalityEnabledChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            MyBase.AddHandler(IsFunctionalityEnabledChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            MyBase.RemoveHandler(IsFunctionalityEnabledChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            MyBase.RaiseEvent(e)
        End RaiseEvent
    End Event

    Public Shared ReadOnly AllowAutoTrySaveChangedEvent As RoutedEvent =
        EventManager.RegisterRoutedEvent("AllowAutoTrySaveChanged",
        RoutingStrategy.Bubble, GetType(RoutedEventHandler),
        GetType(EditButtonsControl))
    ''' <summary>
    ''' Only raises AllowAutoTrySaveChanged. Window_Closing reads the property again each time it
    ''' runs, so there is nothing to refresh here.
    ''' </summary>
    Protected Sub OnAllowAutoTrySaveChanged()
        Dim routedEventArg = New RoutedEventArgs(AllowAutoTrySaveChangedEvent)
        MyBase.RaiseEvent(routedEventArg)
    End Sub
    Public Custom Event AllowAutoTrySaveChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            MyBase.AddHandler(AllowAutoTrySaveChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            MyBase.RemoveHandler(AllowAutoTrySaveChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            MyBase.RaiseEvent(e)
        End RaiseEvent
    End Event

    Public Shared ReadOnly ValidationIsFaildCanNotSaveChangedEvent As RoutedEvent =
        EventManager.RegisterRoutedEvent("ValidationIsFaildCanNotSaveChanged",
        RoutingStrategy.Bubble, GetType(RoutedEventHandler),
        GetType(EditButtonsControl))
    ''' <summary>
    ''' Only raises the notification. The value is read again on each window close.
    ''' </summary>
    Protected Sub OnValidationIsFaildCanNotSaveChanged()
        Dim routedEventArg = New RoutedEventArgs(ValidationIsFaildCanNotSaveChangedEvent)
        MyBase.RaiseEvent(routedEventArg)
    End Sub
    Public Custom Event ValidationIsFaildCanNotSaveChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            MyBase.AddHandler(ValidationIsFaildCanNotSaveChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            MyBase.RemoveHandler(ValidationIsFaildCanNotSaveChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            MyBase.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Raised at the end of OnCurrentChanged, after the view has been moved and the buttons
    ''' refreshed.
    ''' </summary>
    Public Shared ReadOnly CurrentChangedEvent As RoutedEvent =
        EventManager.RegisterRoutedEvent("CurrentChanged",
        RoutingStrategy.Bubble, GetType(RoutedEventHandler),
        GetType(EditButtonsControl))
    ''' <summary>
    ''' oldValue and newValue are the INotifyHasChanges casts of the items, so an item without that
    ''' interface gets no HasChanges subscription. The view is moved to Current so that the two
    ''' agree, then the caches and buttons are rebuilt from the new item.
    ''' </summary>
    Protected Sub OnCurrentChanged(ByVal oldValue As INotifyHasChanges, ByVal newValue As INotifyHasChanges)
        If oldValue IsNot Nothing Then
            HasChangesEventManager.RemoveHandler(oldValue, AddressOf HasChanges_Changed)
        End If
        If newValue IsNot Nothing Then
            HasChangesEventManager.AddHandler(newValue, AddressOf HasChanges_Changed)
        End If
        ' If Current is not in the view, the view's current item becomes Nothing.
        ' CollectionView_CurrentChanged ignores a null item, so Current is not reset.
        If CollectionView IsNot Nothing Then
            UIServices.SetBusyState()
            CollectionView.MoveCurrentTo(Current)
        End If

        ' Refresh tmpDRO first, because EnableDisableBtns checks tmpDRO.IsNew for the new item.
        UpdateTmpVars()
        EnableDisableBtns(TryCast(Current, INotifyHasChanges))

        Dim routedEventArg = New RoutedEventArgs(CurrentChangedEvent)
        MyBase.RaiseEvent(routedEventArg)
    End Sub
    Public Custom Event CurrentChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            MyBase.AddHandler(CurrentChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            MyBase.RemoveHandler(CurrentChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            MyBase.RaiseEvent(e)
        End RaiseEvent
    End Event

    Public Shared ReadOnly IsViewOnlyChangedEvent As RoutedEvent =
        EventManager.RegisterRoutedEvent("IsViewOnlyChanged",
        RoutingStrategy.Bubble, GetType(RoutedEventHandler),
        GetType(EditButtonsControl))
    ''' <summary>
    ''' Recomputes the buttons before raising the event. The view-only branch in
    ''' ManageButtonsActivity then forces the four edit buttons off, or lifts that when the flag is
    ''' cleared.
    ''' </summary>
    Protected Sub OnIsViewOnlyChanged()
        EnableDisableBtns(TryCast(Current, INotifyHasChanges))
        Dim routedEventArg = New RoutedEventArgs(IsViewOnlyChangedEvent)
        MyBase.RaiseEvent(routedEventArg)
    End Sub
    Public Custom Event IsViewOnlyChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            MyBase.AddHandler(IsViewOnlyChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            MyBase.RemoveHandler(IsViewOnlyChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            MyBase.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' First step of the save click, raised before any commit or validation. Setting Cancel aborts
    ''' the whole save and leaves the buttons unchanged.
    ''' </summary>
    Public Shared ReadOnly OnBeforeSaveEvent As RoutedEvent =
        EventManager.RegisterRoutedEvent("OnBeforeSave",
        RoutingStrategy.Bubble, GetType(CancelRoutedEventHandler),
        GetType(EditButtonsControl))
    Protected Sub OnBeforeSave(ByVal eventArgs As CancelRoutedEventArgs)
        MyBase.RaiseEvent(eventArgs)
    End Sub
    Public Custom Event BeforeSave As CancelRoutedEventHandler
        AddHandler(ByVal value As CancelRoutedEventHandler)
            MyBase.AddHandler(OnBeforeSaveEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As CancelRoutedEventHandler)
            MyBase.RemoveHandler(OnBeforeSaveEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As CancelRoutedEventArgs)
            MyBase.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Notification only. It is raised by the UserCanAdd callback and is not followed by any change
    ''' to the buttons.
    ''' </summary>
    Public Shared ReadOnly UserCanAddChangedEvent As RoutedEvent =
        EventManager.RegisterRoutedEvent("UserCanAddChanged",
        RoutingStrategy.Bubble, GetType(RoutedEventHandler),
        GetType(EditButtonsControl))
    Protected Sub OnUserCanAddChanged()
        Dim routedEventArgs As RoutedEventArgs = New RoutedEventArgs(UserCanAddChangedEvent)
        MyBase.RaiseEvent(routedEventArgs)
    End Sub
    Public Custom Event UserCanAddChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            MyBase.AddHandler(UserCanAddChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            MyBase.RemoveHandler(UserCanAddChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            MyBase.RaiseEvent(e)
        End RaiseEvent
    End Event

    ''' <summary>
    ''' Notification only. The Delete flag is refreshed at the next ManageButtonsActivity or
    ''' EnableDisableDelBtn call.
    ''' </summary>
    Public Shared ReadOnly UserCanDeleteChangedEvent As RoutedEvent =
        EventManager.RegisterRoutedEvent("UserCanDeleteChanged",
        RoutingStrategy.Bubble, GetType(RoutedEventHandler),
        GetType(EditButtonsControl))
    Protected Sub OnUserCanDeleteChanged()
        Dim routedEventArgs As RoutedEventArgs = New RoutedEventArgs(UserCanDeleteChangedEvent)
        MyBase.RaiseEvent(routedEventArgs)
    End Sub
    Public Custom Event UserCanDeleteChanged As RoutedEventHandler
        AddHandler(ByVal value As RoutedEventHandler)
            MyBase.AddHandler(UserCanDeleteChangedEvent, value)
        End AddHandler
        RemoveHandler(ByVal value As RoutedEventHandler)
            MyBase.RemoveHandler(UserCanDeleteChangedEvent, value)
        End RemoveHandler
        RaiseEvent(ByVal sender As Object, ByVal e As RoutedEventArgs)
            MyBase.RaiseEvent(e)
        End RaiseEvent
    End Event

#End Region

#Region "Overrides"

    ''' <summary>
    ''' The template may be applied after CollectionView or Current were already set. The lookups
    ''' are therefore followed by a full recompute, so the buttons reflect the present state rather
    ''' than the default IsEnabled values.
    ''' </summary>
    Public Overrides Sub OnApplyTemplate()
        MyBase.OnApplyTemplate()
        If Template IsNot Nothing Then
            _imgBtnNew = TryCast(Template.FindName("PART_ImgBtnNew", Me), ImageButton)
            ' The weak Click subscription keeps the template button from holding this control
            ' alive through its handler list.
            If _imgBtnNew IsNot Nothing Then WeakEventManager(Of ImageButton, RoutedEventArgs).AddHandler(_imgBtnNew, "Click", AddressOf ImgBtnNew_Click)
            _imgBtnCancel = TryCast(Template.FindName("PART_ImgBtnCancel", Me), ImageButton)
            If _imgBtnCancel IsNot Nothing Then WeakEventManager(Of ImageButton, RoutedEventArgs).AddHandler(_imgBtnCancel, "Click", AddressOf ImgBtnCancel_Click)
            _imgBtnDelete = TryCast(Template.FindName("PART_ImgBtnDelete", Me), ImageButton)
            If _imgBtnDelete IsNot Nothing Then WeakEventManager(Of ImageButton, RoutedEventArgs).AddHandler(_imgBtnDelete, "Click", AddressOf ImgBtnDelete_Click)
            _imgBtnSave = TryCast(Template.FindName("PART_ImgBtnSave", Me), ImageButton)
            If _imgBtnSave IsNot Nothing Then WeakEventManager(Of ImageButton, RoutedEventArgs).AddHandler(_imgBtnSave, "Click", AddressOf ImgBtnSave_Click)
            _imgBtnClose = TryCast(Template.FindName("PART_ImgBtnClose", Me), ImageButton)
            If _imgBtnClose IsNot Nothing Then WeakEventManager(Of ImageButton, RoutedEventArgs).AddHandler(_imgBtnClose, "Click", AddressOf ImgBtnClose_Click)
            _AllBtnsExceptClose = TryCast(Template.FindName("PART_AllBtnsExceptClose", Me), StackPanel)

            ' Sets the button state from Current before any interaction. EnableDisableDelBtn then
            ' gives Delete its final value.
            EnableDisableBtns(TryCast(Current, INotifyHasChanges))
            EnableDisableDelBtn()
        End If
    End Sub

#End Region

#Region "Functions"

    ''' <summary> Handles the buttons activation. Control must add to the Binding Group in all Binding Groups. </summary>
    Public Sub ManageButtonsActivity(ByVal dataAction As DataAction)

        ' View-only overrides every data action: the four edit buttons go off and the method
        ' returns early, so EnableDisableDelBtn is not reached from here.
        If IsViewOnly = True Then
            NewButtonIsEnabled = False
            CancelButtonIsEnabled = False
            DeleteButtonIsEnabled = False
            SaveButtonIsEnabled = False
            Exit Sub
        End If

        ' The DataAction value chooses one of three button layouts: editing, idle with a
        ' selection, or idle with nothing selected.
        Select Case dataAction
            ' Editing state: only Cancel and Save make sense while a row is new or has unsaved
            ' changes, so New and Delete are turned off.
            Case DataAction.NewItem, DataAction.DataChanged
                NewButtonIsEnabled = False
                CancelButtonIsEnabled = True
                DeleteButtonIsEnabled = False
                SaveButtonIsEnabled = True

            ' Idle with a selection. For example, with IsFunctionalityEnabled True and UserCanAdd
            ' True, a row whose MyCollection is Nothing gave canCreateNew False, so New is off.
            ' With IsFunctionalityEnabled False, the same row would have New on.
            Case DataAction.Cancel, DataAction.Delete, DataAction.Save, DataAction.SomethingSelected
                If IsFunctionalityEnabled = True Then
                    If UserCanAdd Then
                        NewButtonIsEnabled = canCreateNew
                    Else
                        NewButtonIsEnabled = False
                    End If
                Else
                    If UserCanAdd Then
                        NewButtonIsEnabled = True
                    Else
                        NewButtonIsEnabled = False
                    End If
                End If

                CancelButtonIsEnabled = False
                ' CanDelete confirms that there is a collection to delete from. UserCanDelete
                ' False turns Delete off before CanDelete is even called.
                If UserCanDelete Then
                    DeleteButtonIsEnabled = CanDelete()
                Else
                    DeleteButtonIsEnabled = False
                End If
                SaveButtonIsEnabled = False

            ' Idle with nothing selected: New follows the same rules as above, here with the
            ' canCreateNew value that EnableDisableBtns derived from the view or table. Nothing
            ' can be canceled, deleted or saved.
            Case DataAction.NothingSelected
                If IsFunctionalityEnabled = True Then
                    If UserCanAdd Then
                        NewButtonIsEnabled = canCreateNew
                    Else
                        NewButtonIsEnabled = False
                    End If
                Else
                    If UserCanAdd Then
                        NewButtonIsEnabled = True
                    Else
                        NewButtonIsEnabled = False
                    End If
                End If

                CancelButtonIsEnabled = False
                DeleteButtonIsEnabled = False
                SaveButtonIsEnabled = False

            ' Reached only for a DataAction value not listed above. It shows the numeric enum
            ' value in a message box and leaves the flags unchanged.
            Case Else
                MessageBox.Show("Invalid case for manageButtonActivity: " & CInt(dataAction), "DEBUG")
        End Select

        ' Runs after every branch except view-only, and its result replaces whatever the Select
        ' set for Delete.
        EnableDisableDelBtn()
    End Sub

    ''' <summary>
    ''' Clears all three caches before recasting, so an object that lacks an interface never leaves
    ''' behind a cast from the previous view or item.
    ''' </summary>
    Private Sub UpdateTmpVars()
        tmpECV = Nothing
        tmpDTO = Nothing
        tmpDRO = Nothing

        If CollectionView IsNot Nothing Then
            tmpECV = TryCast(CollectionView, IEditableCollectionView)
            ' The cast is taken from SourceCollection, the underlying collection, not from the
            ' view wrapper around it.
            tmpDTO = TryCast(CollectionView.SourceCollection, IDataTableObject)
        End If
        If Current IsNot Nothing Then
            tmpDRO = TryCast(Current, IDataRowObject)
        End If
    End Sub

    ''' <summary>
    ''' Chooses the DataAction for ManageButtonsActivity. With an item selected, checks run in
    ''' order: the view is adding or editing, the item has changes, the row is new. The first match
    ''' gives DataChanged, and if none match the action is SomethingSelected. With nothing selected,
    ''' canCreateNew comes from the view or the table.
    ''' </summary>
    Private Sub EnableDisableBtns(ByVal currentItem As INotifyHasChanges)
        If currentItem IsNot Nothing Then
            Dim dataRow As IDataRowObject = TryCast(currentItem, IDataRowObject)
            ' A row that knows its owning collection can add a sibling through
            ' MyCollection.AddNew, which is the last option the New click handler tries.
            If dataRow IsNot Nothing AndAlso dataRow.MyCollection IsNot Nothing Then
                'we need this workaround to know that a collection control is added to the collection
                canCreateNew = True
            Else
                canCreateNew = False
            End If

            ' A pending AddNew or EditItem transaction in the view counts as a change even before
            ' the row reports HasChanges.
            If tmpECV IsNot Nothing AndAlso (tmpECV.IsAddingNew OrElse tmpECV.IsEditingItem) Then
                ManageButtonsActivity(DataAction.DataChanged)
                Exit Sub
            End If

            If currentItem.HasChanges Then
                ManageButtonsActivity(DataAction.DataChanged)
                Exit Sub
            End If

            ' tmpDRO is Current cast to the row interface, so this catches a row flagged as new
            ' that has no field edits yet.
            If tmpDRO IsNot Nothing AndAlso tmpDRO.IsNew Then
                ManageButtonsActivity(DataAction.DataChanged)
                Exit Sub
            End If

            ManageButtonsActivity(DataAction.SomethingSelected)
        Else
            ' Nothing is selected. For an editable view, adding depends only on its CanAddNew. The
            ' table object is checked only when the view is not editable, so a view with CanAddNew
            ' False blocks New even when a table exists.
            canCreateNew = False
            If tmpECV IsNot Nothing Then
                If tmpECV.CanAddNew Then
                    canCreateNew = True
                End If
            ElseIf tmpDTO IsNot Nothing Then
                canCreateNew = True
            End If
            ManageButtonsActivity(DataAction.NothingSelected)
        End If
    End Sub

    ''' <summary>
    ''' Final say on Delete. It needs a view, a current item, no unsaved changes on that item, and
    ''' at least one element in the source collection, and it is off in view-only mode or when
    ''' UserCanDelete is False.
    ''' </summary>
    Private Sub EnableDisableDelBtn()
        If IsViewOnly = True OrElse UserCanDelete = False Then
            DeleteButtonIsEnabled = False
            Exit Sub
        End If

        If CollectionView IsNot Nothing Then
            'is the collection without elements
            If Current Is Nothing Then
                DeleteButtonIsEnabled = False
                Exit Sub
            End If

            DeleteButtonIsEnabled = True

            ' A row with unsaved changes cannot be deleted. Cancel or Save has to clear its
            ' changes first.
            Dim dro As INotifyHasChanges = TryCast(Current, INotifyHasChanges)
            If dro IsNot Nothing AndAlso dro.HasChanges Then
                DeleteButtonIsEnabled = False
                Exit Sub
            End If

            ' Cast(Of Object).Count enumerates the whole source collection on each call, so the
            ' cost grows with the number of rows.
            If CollectionView.SourceCollection.Cast(Of Object).Count <= 0 Then
                DeleteButtonIsEnabled = False
                Exit Sub
            End If

        Else
            DeleteButtonIsEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' Returns True for a row attached to a collection even when no view is set. Otherwise it needs
    ''' a view whose source collection has at least one element.
    ''' </summary>
    Private Function CanDelete() As Boolean
        Dim dataRow As IDataRowObject = TryCast(Current, IDataRowObject)
        If dataRow IsNot Nothing AndAlso dataRow.MyCollection IsNot Nothing Then
            'we need this workaround to know that a collection control is added to the collection
            Return True
        End If
        If CollectionView Is Nothing Then
            Return False
        Else
            If CollectionView.SourceCollection.Cast(Of Object).Count <= 0 Then
                Return False
            End If
            Return True
        End If
    End Function

    ''' <summary>
    ''' Chooses how DataContext is used. A view is taken as it is, any other enumerable is wrapped
    ''' in its default view, and any other object is treated as a single row.
    ''' </summary>
    Private Sub EditButtonsControl_DataContextChanged(ByVal sender As Object, ByVal e As DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged

        ' A DataContext reset to an equal value changes nothing, which avoids rebinding the view
        ' and moving Current.
        If Object.Equals(e.OldValue, e.NewValue) = True Then
            Exit Sub
        End If

        ' The ICollectionView test must come first, because a view is also IEnumerable and would
        ' otherwise be wrapped in a second default view.
        If TypeOf e.NewValue Is ICollectionView Then
            CollectionView = CType(e.NewValue, ICollectionView)
        ElseIf TypeOf e.NewValue Is IEnumerable Then
            ' GetDefaultView returns the shared default view of that collection. Other controls
            ' bound to the same collection therefore share its current item with this control.
            CollectionView = System.Windows.Data.CollectionViewSource.GetDefaultView(e.NewValue)
        Else  'Something else
            ' CompareObj compares types, not instances. Moving DataContext from one row to
            ' another of the same or a related type keeps CollectionView and makes the new
            ' row Current. Going from a row to Nothing, or between unrelated types, clears the
            ' view and makes the new value Current.
            If CompareObj(e.OldValue, e.NewValue) = False Then 'only if it is not the same type of data row
                CollectionView = Nothing
            End If
            Current = e.NewValue    'danger (?): this sets a new current element
        End If

    End Sub

    ''' <summary>
    ''' Two objects match when either runtime type is assignable from the other. For example, a base
    ''' row type and a subclass match, two unrelated row types do not, two Nothing values match, and
    ''' Nothing against an object does not.
    ''' </summary>
    Private Shared Function CompareObj(ByVal obj1 As Object, ByVal obj2 As Object) As Boolean
        If obj1 Is Nothing AndAlso obj2 Is Nothing Then
            Return True
        End If
        If obj1 Is Nothing OrElse obj2 Is Nothing Then
            Return False
        End If
        If obj1.GetType().IsAssignableFrom(obj2.GetType()) = False AndAlso obj2.GetType().IsAssignableFrom(obj1.GetType()) = False Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Follows the current row's HasChanges notifications. True switches to the editing layout.
    ''' False reuses the Save action, which is the idle layout with a selection.
    ''' </summary>
    Private Sub HasChanges_Changed(ByVal sender As Object, ByVal e As HasChangesEventArgs)
        If e.HasChanges = True Then
            ManageButtonsActivity(DataAction.DataChanged)
        Else
            ManageButtonsActivity(DataAction.Save)
        End If
    End Sub

    ''' <summary>
    ''' Loaded can fire more than once, for example when the control is moved in the tree. Removing
    ''' the handlers before adding them keeps the window from getting duplicate Closing and KeyDown
    ''' subscriptions.
    ''' </summary>
    Private Sub EditButtonsControl_Loaded(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles Me.Loaded

        If UIHelper.GetWindow(Me) IsNot Nothing Then
            WeakEventManager(Of Window, System.ComponentModel.CancelEventArgs).RemoveHandler(UIHelper.GetWindow(Me), "Closing", AddressOf Window_Closing)
            WeakEventManager(Of Window, KeyEventArgs).RemoveHandler(UIHelper.GetWindow(Me), "KeyDown", AddressOf Window_KeyDown)
            WeakEventManager(Of Window, System.ComponentModel.CancelEventArgs).AddHandler(UIHelper.GetWindow(Me), "Closing", AddressOf Window_Closing)
            WeakEventManager(Of Window, KeyEventArgs).AddHandler(UIHelper.GetWindow(Me), "KeyDown", AddressOf Window_KeyDown)
        End If
    End Sub

    ''' <summary>
    ''' Escape closes the window only when Current implements INotifyHasChanges and has no pending
    ''' changes. With no current item, an item without the interface, or an unsaved item, the key is
    ''' left unhandled and the window stays open.
    ''' </summary>
    Private Sub Window_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs)
        Select Case e.Key
            Case Key.Escape
                ' If an inner control already handled Escape, for example to end a cell edit, the
                ' window is not closed.
                If e.Handled = True Then Exit Select
                Dim wdw As Window = UIHelper.GetWindow(Me)
                If wdw IsNot Nothing Then
                    If Current IsNot Nothing Then
                        Dim inc As INotifyHasChanges = TryCast(Current, INotifyHasChanges)
                        If inc IsNot Nothing Then
                            If inc.HasChanges = False Then
                                e.Handled = True
                                wdw.Close()
                            End If
                        End If
                    End If
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Skipped when another handler has already canceled the close. Otherwise, a current row with
    ''' unsaved changes must save through UIHelper.TrySave, and a False result from that call
    ''' cancels the close.
    ''' </summary>
    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs)
        'Checks whether the data needs to be saved before the window is closed
        If (Not e.Cancel) Then
            If Me.AllowAutoTrySave Then
                If Me.Current IsNot Nothing Then
                    Dim dro As IDataRowObject = TryCast(Me.Current, Ixtelix.Data.IDataRowObject)
                    If dro IsNot Nothing AndAlso dro.HasChanges Then
                        e.Cancel = Not UIHelper.TrySave(dro, UIHelper.GetWindowTitle(Me), False, ValidationIsFaildCanNotSave, True)
                    End If
                End If
            End If
        End If
    End Sub

#End Region
#Region "OnProperty Changed events"

    ''' <summary>
    ''' Pulls a new current item from the view into Current, but ignores a null CurrentItem. The
    ''' delete handler relies on that when it moves the view to position -1. The equality test stops
    ''' the assignment from re-entering through OnCurrentChanged.
    ''' </summary>
    Private Sub CollectionView_CurrentChanged(ByVal sender As Object, ByVal e As EventArgs)
        If CollectionView.CurrentItem IsNot Nothing Then
            If Not Object.Equals(CollectionView.CurrentItem, Current) Then
                Current = CollectionView.CurrentItem
            End If
        End If

        ' Delete depends on the selected element and the source count, so it is refreshed even
        ' when Current was not reassigned.
        EnableDisableDelBtn()
    End Sub

    ''' <summary>
    ''' Each static callback returns early when the old and new values are equal, then passes the
    ''' change to the instance method of the same name on the owning control.
    ''' </summary>
    Private Shared Sub OnCollectionViewChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        If Object.Equals(e.OldValue, e.NewValue) = True Then
            Exit Sub
        End If

        Dim button As EditButtonsControl = CType(source, EditButtonsControl)

        Dim oldValue As ICollectionView = CType(e.OldValue, ICollectionView)
        Dim newValue As ICollectionView = CType(e.NewValue, ICollectionView)
        button.OnCollectionViewChanged(oldValue, newValue)
    End Sub

    Private Shared Sub OnIsFunctionalityEnabledChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        If Object.Equals(e.OldValue, e.NewValue) = True Then
            Exit Sub
        End If

        Dim button As EditButtonsControl = CType(source, EditButtonsControl)

        button.OnIsFunctionalityEnabledChanged()
    End Sub

    Private Shared Sub OnAllowAutoTrySaveChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        If Object.Equals(e.OldValue, e.NewValue) = True Then
            Exit Sub
        End If

        Dim button As EditButtonsControl = CType(source, EditButtonsControl)

        button.OnAllowAutoTrySaveChanged()
    End Sub

    Private Shared Sub OnValidationIsFaildCanNotSaveChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        If Object.Equals(e.OldValue, e.NewValue) = True Then
            Exit Sub
        End If

        Dim button As EditButtonsControl = CType(source, EditButtonsControl)

        button.OnValidationIsFaildCanNotSaveChanged()
    End Sub

    ''' <summary>
    ''' Non-implementing items become Nothing here. OnCurrentChanged then only skips the HasChanges
    ''' subscription and reads the Current property for everything else.
    ''' </summary>
    Private Shared Sub OnCurrentChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        If Object.Equals(e.OldValue, e.NewValue) = True Then
            Exit Sub
        End If

        Dim button As EditButtonsControl = CType(source, EditButtonsControl)

        Dim oldValue As INotifyHasChanges = TryCast(e.OldValue, INotifyHasChanges)
        Dim newValue As INotifyHasChanges = TryCast(e.NewValue, INotifyHasChanges)
        button.OnCurrentChanged(oldValue, newValue)
    End Sub

    Private Shared Sub OnIsViewOnlyChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        If Object.Equals(e.OldValue, e.NewValue) = True Then
            Exit Sub
        End If

        Dim button As EditButtonsControl = CType(source, EditButtonsControl)

        button.OnIsViewOnlyChanged()
    End Sub

    Private Shared Sub OnUserCanAddChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        If Object.Equals(e.OldValue, e.NewValue) = True Then
            Exit Sub
        End If

        Dim button As EditButtonsControl = CType(source, EditButtonsControl)

        button.OnUserCanAddChanged()
    End Sub

    Private Shared Sub OnUserCanDeleteChanged(ByVal source As DependencyObject, ByVal e As DependencyPropertyChangedEventArgs)
        If Object.Equals(e.OldValue, e.NewValue) = True Then
            Exit Sub
        End If

        Dim button As EditButtonsControl = CType(source, EditButtonsControl)

        button.OnUserCanDeleteChanged()
    End Sub

#End Region
#Region "Button Click events"

    ''' <summary>
    ''' The control is disabled for the duration of the handler, and Finally enables it again,
    ''' including after an Exit Sub or an exception. The new row comes from the editable view first,
    ''' then the table, then the current row's MyCollection.
    ''' </summary>
    Private Sub ImgBtnNew_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        UIServices.SetBusyState()
        IsEnabled = False
        Try
            If IsFunctionalityEnabled = True Then
                If tmpECV IsNot Nothing Then
                    ' Assigning Current runs OnCurrentChanged, which moves the view to the new row
                    ' and recomputes the buttons before NewButtonClick is raised.
                    Current = tmpECV.AddNew
                ElseIf tmpDTO IsNot Nothing Then
                    Current = tmpDTO.AddNew
                ElseIf tmpDRO IsNot Nothing AndAlso tmpDRO.MyCollection IsNot Nothing Then
                    Current = tmpDRO.MyCollection.AddNew
                End If
            End If

            Dim cancelEventArgs As CancelRoutedEventArgs = New CancelRoutedEventArgs(NewButtonClickEvent, Me)
            OnNewButtonClick(cancelEventArgs)
            If cancelEventArgs.Cancel Then
                Exit Sub
            End If

            ' Runs after the event, so it overrides whatever OnCurrentChanged chose and keeps the
            ' editing layout for the new row.
            ManageButtonsActivity(DataAction.NewItem)
        Finally
            IsEnabled = True
        End Try
    End Sub

    ''' <summary>
    ''' With an editable view, the pending AddNew or EditItem is canceled first and then the table
    ''' object's Cancel is also called. Without one, the table is preferred over the single row.
    ''' </summary>
    Private Sub ImgBtnCancel_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        UIServices.SetBusyState()
        IsEnabled = False
        Try
            If IsFunctionalityEnabled = True Then
                If tmpECV IsNot Nothing Then
                    'tmpECV is IEditableCollectionView
                    If tmpECV.IsAddingNew Then
                        tmpECV.CancelNew()
                    End If
                    If tmpECV.IsEditingItem Then
                        tmpECV.CancelEdit()
                    End If

                    'if tmpDTO is IDataTableObject
                    If tmpDTO IsNot Nothing Then tmpDTO.Cancel()
                ElseIf tmpDTO IsNot Nothing Then
                    tmpDTO.Cancel()
                ElseIf tmpDRO IsNot Nothing Then
                    tmpDRO.Cancel()
                End If
            End If

            Dim cancelEventArgs As CancelRoutedEventArgs = New CancelRoutedEventArgs(CancelButtonClickEvent, Me)
            OnCancelButtonClick(cancelEventArgs)
            If cancelEventArgs.Cancel Then
                Exit Sub
            End If

            ' Switches to the idle layout with a selection, even if the cancel left nothing
            ' selected. A later current-item change refines the state again.
            ManageButtonsActivity(DataAction.Cancel)
        Finally
            IsEnabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the current row through UIHelper.DeleteWithMsg, then places the view next to where
    ''' the row was. With no current item, it leaves immediately, before raising DeleteButtonClick,
    ''' and Finally still enables the control again.
    ''' </summary>
    Private Sub ImgBtnDelete_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        UIServices.SetBusyState()
        IsEnabled = False
        Try
            If IsFunctionalityEnabled = True Then
                If Current Is Nothing Then Exit Sub

                ' Stays -1 when there is no concrete view or no row. The position logic below then
                ' only runs if tmpCV exists.
                Dim Row As Integer = -1
                If tmpCV IsNot Nothing AndAlso tmpDRO IsNot Nothing Then

                    'setting the current to NULL because entries should be deleted.
                    rowToDelete = tmpDRO
                    Row = tmpCV.CurrentPosition
                    ' Moving the view to position -1 before deleting takes it off the row
                    ' being removed. CollectionView_CurrentChanged ignores a null CurrentItem,
                    ' so Current and the row kept in rowToDelete still point at the row to
                    ' delete.
                    tmpCV.MoveCurrentToPosition(-1)
                    ' Reassigning from rowToDelete makes the delete below act on the row that was
                    ' captured before the view moved.
                    tmpDRO = rowToDelete
                End If

                If tmpDRO IsNot Nothing Then
                    'delete this element
                    If UIHelper.DeleteWithMsg(tmpDRO, UIHelper.GetWindowTitle(Me)) Then
                        'if success, then set the current element
                        If tmpCV IsNot Nothing Then
                            ' Position after a successful delete. For example, with 5 rows and Row
                            ' 3, Count becomes 4, and since 3 >= 3 the view moves to position 3,
                            ' the new last row. With Row 1, it moves to position 0. With Row 0, it
                            ' stays at 0.
                            If Row >= tmpCV.Count - 1 Then
                                tmpCV.MoveCurrentToPosition(tmpCV.Count - 1)
                            Else
                                If Row > 0 Then
                                    tmpCV.MoveCurrentToPosition(Row - 1)
                                Else
                                    tmpCV.MoveCurrentToPosition(Row)
                                End If
                            End If
                        End If
                    Else
                        ' If the delete fails or is declined, the view goes back to the row's old
                        ' position, which makes that row current again.
                        If tmpCV IsNot Nothing Then
                            tmpCV.MoveCurrentToPosition(Row)
                        End If
                    End If
                End If
            End If

            Dim cancelEventArgs As CancelRoutedEventArgs = New CancelRoutedEventArgs(DeleteButtonClickEvent, Me)
            OnDeleteButtonClick(cancelEventArgs)
            If cancelEventArgs.Cancel Then
                Exit Sub
            End If

            ' The Delete layout is the idle layout, with Delete then re-evaluated against the new
            ' current item by EnableDisableDelBtn.
            ManageButtonsActivity(DataAction.Delete)
        Finally
            IsEnabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Order: BeforeSave may cancel, view transactions are committed, the row is validated with
    ''' CheckData and saved, SaveButtonClick may cancel, and the buttons move to the idle layout.
    ''' Any failed step exits early without raising SaveButtonClick.
    ''' </summary>
    Private Sub ImgBtnSave_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        UIServices.SetBusyState()
        IsEnabled = False
        Try
            Dim cancelEventArgs As CancelRoutedEventArgs = New CancelRoutedEventArgs(OnBeforeSaveEvent, Me)
            OnBeforeSave(cancelEventArgs)
            If cancelEventArgs.Cancel Then
                Exit Sub
            End If

            If IsFunctionalityEnabled = True Then
                'commit any changes in binded controls
                If tmpECV IsNot Nothing Then
                    If tmpECV.IsAddingNew Then
                        tmpECV.CommitNew()
                    End If
                    If tmpECV.IsEditingItem Then
                        tmpECV.CommitEdit()
                    End If
                End If

                'check whether any element exists in the CollectionView
                'If it doesn't, the data cannot be stored
                If Current Is Nothing Then
                    Exit Sub
                End If

                ' Stays False when Current is not a data row, so such items never reach
                ' SaveButtonClick while functionality is enabled.
                Dim Saved As Boolean = False
                If tmpDRO IsNot Nothing Then
                    'check the validation
                    If UIHelper.CheckData(tmpDRO, UIHelper.GetWindowTitle(Me), False, False) Then
                        'save this element
                        Saved = tmpDRO.Save(False)
                    End If
                End If

                'if success
                If Saved = False Then
                    Exit Sub
                End If
            End If

            ' The same variable is reused with a new instance, so a Cancel set during BeforeSave
            ' cannot carry over into this event.
            cancelEventArgs = New CancelRoutedEventArgs(SaveButtonClickEvent, Me)
            OnSaveButtonClick(cancelEventArgs)
            If cancelEventArgs.Cancel Then
                Exit Sub
            End If

            ManageButtonsActivity(DataAction.Save)
        Finally
            IsEnabled = True
        End Try
    End Sub

    ''' <summary>
    ''' Unlike the other click handlers, this one leaves IsEnabled alone. A handler may cancel
    ''' through CloseButtonClick, and the window is then closed only when IsFunctionalityEnabled is
    ''' True. Window.Close raises Closing, which runs the auto-save check in Window_Closing.
    ''' </summary>
    Private Sub ImgBtnClose_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        UIServices.SetBusyState()
        'Close command for window
        Dim cancelEventArgs As CancelRoutedEventArgs = New CancelRoutedEventArgs(CloseButtonClickEvent, Me)
        OnCloseButtonClick(cancelEventArgs)
        If cancelEventArgs.Cancel Then
            Exit Sub
        End If

        If IsFunctionalityEnabled AndAlso UIHelper.GetWindow(Me) IsNot Nothing Then
            UIHelper.GetWindow(Me).Close()
        End If

    End Sub

#End Region

End Class
