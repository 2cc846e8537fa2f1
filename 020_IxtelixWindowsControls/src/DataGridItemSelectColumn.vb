' Defines a DataGrid column whose cells show an ItemSelectControl: a view-only instance while the
' cell is displayed and an editable one while the cell is in edit mode. Up to three bindings
' (selected item, selected value, search text) and column-level settings such as ItemsSource,
' Prompt and the member paths are copied onto every generated control. The first non-null binding,
' in that order, is the effective binding. It drives read-only coercion, the default
' SortMemberPath and the clipboard binding. Changing a column property raises a notification by
' property name, and RefreshCellContent uses that name to rebind or resync the live control in
' each cell, or to rebuild it after a style change. Key handlers on display cells and editing
' controls start, commit or cancel edits. PrepareCellForEdit captures the value on entry so that
' CancelCellEdit can put it back.
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Ixtelix.Windows.Controls.Core
Imports Ixtelix.Windows.Controls.Core.DataGridHelper

Public Class DataGridItemSelectColumn

    Inherits DataGridColumn

#Region "ItemSelectControl"

    ''' <summary>
    ''' Set only by GenerateEditingElement, so it refers to the most recently generated editing
    ''' control and stays Nothing until a cell of this column has entered edit mode.
    ''' </summary>
    Private _itemSelectControl As ItemSelectControl

    ''' <summary> first visualtree child: ItemSelectControl </summary>
    Public ReadOnly Property ItemSelectControl As ItemSelectControl
        Get
            Return _itemSelectControl
        End Get
    End Property

#End Region '/ItemSelectControl

#Region "ClipboardContentBinding"

    ''' <summary>
    ''' Gets or sets the binding that the DataGridColumn uses to generate 
    ''' content for the clipboard. 
    ''' </summary>
    Public Overrides Property ClipboardContentBinding As BindingBase
        Get
            ' Falls back to the effective binding when no clipboard binding was set, so copying a
            ' cell copies whatever the selected-item, selected-value or text binding supplies, in
            ' that order of precedence.
            Return If(MyBase.ClipboardContentBinding, EffectiveBinding)
        End Get
        Set(value As BindingBase)
            MyBase.ClipboardContentBinding = value
        End Set
    End Property

#End Region '/ClipboardContentBinding

#Region "SortMemberPath"

    ''' <summary>
    ''' Coercion callback registered for SortMemberPath in the shared constructor; it runs when the
    ''' property is set and whenever a binding setter calls CoerceValue.
    ''' </summary>
    Private Shared Function OnCoerceSortMemberPath(d As DependencyObject, baseValue As Object) As Object

        Dim column = CType(d, DataGridItemSelectColumn)
        Dim sortmember As String = CStr(baseValue)

        ' if SortMemberPath is *not* explicitly set, then default to the effective binding's path (if any)
        If String.IsNullOrEmpty(sortmember) Then
            ' TryCast yields Nothing for a BindingBase that is not a plain Binding, such as a
            ' MultiBinding; when no path comes back the empty value is kept. Example: with
            ' SortMemberPath unset and SelectedValueBinding a Binding on CustomerId, the column
            ' sorts by the path DataGridHelper.GetPathFromBinding returns for it.
            Dim path = DataGridHelper.GetPathFromBinding(TryCast(column.EffectiveBinding, Binding))

            If Not String.IsNullOrEmpty(path) Then
                sortmember = path
            End If
        End If

        Return sortmember
    End Function '/OnCoerceSortMemberPath

#End Region '/SortMemberPath

#Region "Style"

    ''' <summary>
    ''' Reuses the DataGrid bound-column style property through AddOwner, with the sealed display
    ''' default as this column's default value, so ElementStyle is non-null unless it is set to
    ''' Nothing explicitly.
    ''' </summary>
    Public Shared ReadOnly ElementStyleProperty As DependencyProperty = DataGridBoundColumn.ElementStyleProperty.AddOwner(
              GetType(DataGridItemSelectColumn), New FrameworkPropertyMetadata(DefaultElementStyle))

    ''' <summary>
    ''' Same arrangement for the editing style, defaulting to the sealed editing style.
    ''' </summary>
    Public Shared ReadOnly EditingElementStyleProperty As DependencyProperty = DataGridBoundColumn.EditingElementStyleProperty.AddOwner(
              GetType(DataGridItemSelectColumn), New FrameworkPropertyMetadata(DefaultEditingElementStyle))

    ''' <summary>
    ''' Caches for the two lazily built default styles; each is built on its first read and then
    ''' shared by every column instance.
    ''' </summary>
    Private Shared _defaultEditingElementStyle As Style
    Private Shared _defaultElementStyle As Style

    Public Shared ReadOnly Property DefaultEditingElementStyle As Style
        Get
            If _defaultEditingElementStyle Is Nothing Then
                ' Editing default: editable (IsViewOnly False), top-aligned, no border or padding,
                ' and the control itself is neither focusable nor a tab stop.
                Dim temp = New Style(GetType(ItemSelectControl))
                temp.Setters.Add(New Setter(ItemSelectControl.IsViewOnlyProperty, False))
                temp.Setters.Add(New Setter(Control.VerticalAlignmentProperty, VerticalAlignment.Top))
                temp.Setters.Add(New Setter(Control.BorderThicknessProperty, New Thickness(0)))
                temp.Setters.Add(New Setter(Control.PaddingProperty, New Thickness(0)))
                temp.Setters.Add(New Setter(UIElement.FocusableProperty, False))
                temp.Setters.Add(New Setter(Control.IsTabStopProperty, False))
                ' Sealing makes the style immutable, which is what allows one instance to be
                ' assigned to the controls of every cell and column.
                temp.Seal()
                _defaultEditingElementStyle = temp
            End If

            Return _defaultEditingElementStyle
        End Get
    End Property

    Public Shared ReadOnly Property DefaultElementStyle As Style
        Get
            If _defaultElementStyle Is Nothing Then
                ' Differs from the editing default only in IsViewOnly True and Stretch alignment,
                ' so a displayed cell fills its row height while an editing control sits at the
                ' top.
                Dim temp = New Style(GetType(ItemSelectControl))
                temp.Setters.Add(New Setter(ItemSelectControl.IsViewOnlyProperty, True))
                temp.Setters.Add(New Setter(Control.VerticalAlignmentProperty, VerticalAlignment.Stretch))
                temp.Setters.Add(New Setter(Control.BorderThicknessProperty, New Thickness(0)))
                temp.Setters.Add(New Setter(Control.PaddingProperty, New Thickness(0)))
                temp.Setters.Add(New Setter(UIElement.FocusableProperty, False))
                temp.Setters.Add(New Setter(Control.IsTabStopProperty, False))
                temp.Seal()
                _defaultElementStyle = temp
            End If

            Return _defaultElementStyle
        End Get
    End Property

    ''' <summary>
    ''' Shared change callback for the owned properties. AddOwner keeps the name registered on
    ''' ItemSelectControl, so e.Property.Name is for example "Prompt", and that name is what
    ''' RefreshCellContent matches in its Select Case.
    ''' </summary>
    Private Shared Sub NotifyPropertyChangeForRefreshContent(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        DirectCast(d, DataGridItemSelectColumn).NotifyPropertyChanged(e.Property.Name)
    End Sub

#End Region '/Style

#Region "BindingProperties"

#Region "DisplayMemberPath"
    ''' <summary>
    ''' Shares ItemSelectControl's property identity. The default is an empty string, and any change
    ''' is forwarded through NotifyPropertyChangeForRefreshContent to cells that already exist.
    ''' </summary>
    Public Shared ReadOnly DisplayMemberPathProperty As DependencyProperty = ItemSelectControl.DisplayMemberPathProperty.AddOwner(
              GetType(DataGridItemSelectColumn), New FrameworkPropertyMetadata(String.Empty, AddressOf NotifyPropertyChangeForRefreshContent))

    Public Property DisplayMemberPath As String
        Get
            Return CStr(GetValue(DataGridItemSelectColumn.DisplayMemberPathProperty))
        End Get
        Set(value As String)
            SetValue(DataGridItemSelectColumn.DisplayMemberPathProperty, value)
        End Set
    End Property
#End Region

#Region "EditingElementStyle"

    ''' <summary>
    ''' Exposes the style through the owned EditingElementStyleProperty; PickStyle reads it for
    ''' cells entering edit mode.
    ''' </summary>
    Public Shadows Property EditingElementStyle As Style
        Get
            Return CType(GetValue(DataGridItemSelectColumn.EditingElementStyleProperty), Style)
        End Get
        Set(value As Style)
            SetValue(DataGridItemSelectColumn.EditingElementStyleProperty, value)
        End Set
    End Property

#End Region

#Region "EffectiveBinding"

#Region "ItemsSource"

    ''' <summary>
    ''' Default is Nothing; see RefreshCellContent for how a change reaches existing cells,
    ''' including the case of clearing it.
    ''' </summary>
    Public Shared ReadOnly ItemsSourceProperty As DependencyProperty = ItemSelectControl.ItemsSourceProperty.AddOwner(
        GetType(DataGridItemSelectColumn), New FrameworkPropertyMetadata(Nothing, AddressOf NotifyPropertyChangeForRefreshContent))

    Public Property ItemsSource As IEnumerable
        Get
            Return CType(GetValue(DataGridItemSelectColumn.ItemsSourceProperty), IEnumerable)
        End Get
        Set(value As IEnumerable)
            SetValue(DataGridItemSelectColumn.ItemsSourceProperty, value)
        End Set
    End Property

#End Region '/ItemsSource

    ''' <summary>
    ''' Precedence is selected item, then selected value, then text. Example: with
    ''' SelectedValueBinding and TextBinding both set, the value binding decides read-only coercion,
    ''' the default sort path and the clipboard content; with none set the result is Nothing.
    ''' </summary>
    Private ReadOnly Property EffectiveBinding As BindingBase
        Get
            If SelectedItemBinding IsNot Nothing Then
                Return SelectedItemBinding
            End If

            If SelectedValueBinding IsNot Nothing Then
                Return SelectedValueBinding
            End If

            Return TextBinding
        End Get
    End Property

#Region "ElementStyle"

    Public Shadows Property ElementStyle As Style
        Get
            Return CType(GetValue(DataGridItemSelectColumn.ElementStyleProperty), Style)
        End Get
        Set(value As Style)
            SetValue(DataGridItemSelectColumn.ElementStyleProperty, value)
        End Set
    End Property

#End Region '/ElementStyle

#Region "SelectedItemBinding"

    Private _selectedItemBinding As BindingBase

    Public Overridable Property SelectedItemBinding As BindingBase
        Get
            Return _selectedItemBinding
        End Get
        Set(value As BindingBase)

            ' Object.Equals skips all work when the same binding, or Nothing twice, is assigned
            ' again.
            If Not [Object].Equals(_selectedItemBinding, value) Then

                Dim previous As BindingBase = _selectedItemBinding
                _selectedItemBinding = value
                ' IsReadOnly and SortMemberPath both derive from EffectiveBinding, which this
                ' assignment may change, so both are re-coerced before existing cells are told to
                ' rebind.
                CoerceValue(DataGridColumn.IsReadOnlyProperty)
                CoerceValue(DataGridColumn.SortMemberPathProperty)

                ' Leads to the "SelectedItemBinding" notification that RefreshCellContent turns
                ' into a rebinding of each live control.
                OnSelectedItemBindingChanged(previous, _selectedItemBinding)
            End If
        End Set
    End Property

#End Region '/SelectedItemBinding

#Region "SelectedValueBinding"

    Private _selectedValueBinding As BindingBase

    Public Overridable Property SelectedValueBinding As BindingBase
        Get
            Return _selectedValueBinding
        End Get
        Set(value As BindingBase)

            ' Same steps as the SelectedItemBinding setter: compare, store, re-coerce both derived
            ' properties, then notify.
            If Not [Object].Equals(_selectedValueBinding, value) Then

                Dim previous As BindingBase = _selectedValueBinding
                _selectedValueBinding = value
                CoerceValue(DataGridColumn.IsReadOnlyProperty)
                CoerceValue(DataGridColumn.SortMemberPathProperty)

                OnSelectedValueBindingChanged(previous, _selectedValueBinding)
            End If
        End Set
    End Property

#End Region '/SelectedValueBinding

#Region "SelectedValuePath"

    Public Shared ReadOnly SelectedValuePathProperty As DependencyProperty = ItemSelectControl.SelectedValuePathProperty.AddOwner(
              GetType(DataGridItemSelectColumn), New FrameworkPropertyMetadata(String.Empty, AddressOf NotifyPropertyChangeForRefreshContent))

    Public Property SelectedValuePath As String
        Get
            Return CStr(GetValue(DataGridItemSelectColumn.SelectedValuePathProperty))
        End Get
        Set(value As String)
            SetValue(DataGridItemSelectColumn.SelectedValuePathProperty, value)
        End Set
    End Property

#End Region '/SelectedValuePath

#Region "TextBinding"

    Private _textBinding As BindingBase

    Public Overridable Property TextBinding As BindingBase
        Get
            Return _textBinding
        End Get
        Set(value As BindingBase)

            ' The text binding targets the control's SearchText and is the lowest-precedence
            ' source for EffectiveBinding.
            If Not [Object].Equals(_textBinding, value) Then

                Dim previous As BindingBase = _textBinding
                _textBinding = value
                CoerceValue(DataGridColumn.IsReadOnlyProperty)
                CoerceValue(DataGridColumn.SortMemberPathProperty)

                OnTextBindingChanged(previous, _textBinding)
            End If
        End Set
    End Property

#End Region '/TextBinding

#End Region '/EffectiveBinding

#End Region '/BindingProperties

#Region "AllowManualEntries"

    ''' <summary>
    ''' Defaults to False and reaches existing cells through the shared change callback.
    ''' </summary>
    Public Shared ReadOnly AllowManualEntriesProperty As DependencyProperty = ItemSelectControl.AllowManualEntriesProperty.AddOwner(
              GetType(DataGridItemSelectColumn), New FrameworkPropertyMetadata(False, AddressOf NotifyPropertyChangeForRefreshContent))

    Public Property AllowManualEntries As Boolean
        Get
            Return CBool(GetValue(DataGridItemSelectColumn.AllowManualEntriesProperty))
        End Get
        Set(value As Boolean)
            SetValue(DataGridItemSelectColumn.AllowManualEntriesProperty, value)
        End Set
    End Property

#End Region '/AllowManualEntries

#Region "DisplayToString"

    ''' <summary>
    ''' Defaults to False and reaches existing cells through the shared change callback.
    ''' </summary>
    Public Shared ReadOnly DisplayToStringProperty As DependencyProperty = ItemSelectControl.DisplayToStringProperty.AddOwner(
              GetType(DataGridItemSelectColumn), New FrameworkPropertyMetadata(False, AddressOf NotifyPropertyChangeForRefreshContent))

    Public Property DisplayToString As Boolean
        Get
            Return CBool(GetValue(DataGridItemSelectColumn.DisplayToStringProperty))
        End Get
        Set(value As Boolean)
            SetValue(DataGridItemSelectColumn.DisplayToStringProperty, value)
        End Set
    End Property

#End Region '/DisplayToString

#Region "Prompt"

    Public Shared ReadOnly PromptProperty As DependencyProperty = ItemSelectControl.PromptProperty.AddOwner(
              GetType(DataGridItemSelectColumn), New FrameworkPropertyMetadata(String.Empty, AddressOf NotifyPropertyChangeForRefreshContent))

    Public Property Prompt As String
        Get
            Return CStr(GetValue(DataGridItemSelectColumn.PromptProperty))
        End Get
        Set(value As String)
            SetValue(DataGridItemSelectColumn.PromptProperty, value)
        End Set
    End Property

#End Region '/Prompt

#Region " ctor "
    ''' <summary>
    ''' Overrides SortMemberPath metadata only for this column type, keeping a Nothing default but
    ''' adding OnCoerceSortMemberPath, so an unset sort path falls back to the effective binding's
    ''' path.
    ''' </summary>
    Shared Sub New()
        SortMemberPathProperty.OverrideMetadata(GetType(DataGridItemSelectColumn),
        New FrameworkPropertyMetadata(Nothing, New CoerceValueCallback(AddressOf OnCoerceSortMemberPath)))
    End Sub

#End Region '/ctor

#Region "GenerateElement(s)"

    ''' <summary>
    ''' Clearing rather than ignoring a Nothing binding matters when RefreshCellContent reapplies
    ''' bindings to an existing control: a binding removed from the column is then removed from the
    ''' control too.
    ''' </summary>
    Private Shared Sub ApplyBinding(binding As BindingBase, target As DependencyObject, [property] As DependencyProperty)
        If binding Is Nothing Then
            BindingOperations.ClearBinding(target, [property])
        Else
            BindingOperations.SetBinding(target, [property], binding)
        End If
    End Sub

    ''' <summary>
    ''' All three bindings are applied, not only the effective one, so a column can feed the
    ''' selected item and the search text at the same time; the remaining column values are carried
    ''' over by DataGridHelper.SyncColumnProperty.
    ''' </summary>
    Private Sub ApplyColumnProperties(itemSelect As ItemSelectControl)
        ApplyBinding(SelectedItemBinding, itemSelect, ItemSelectControl.SelectedItemProperty)
        ApplyBinding(SelectedValueBinding, itemSelect, ItemSelectControl.SelectedValueProperty)
        ApplyBinding(TextBinding, itemSelect, ItemSelectControl.SearchTextProperty)
        SyncColumnProperty(Me, itemSelect, ItemSelectControl.AllowManualEntriesProperty, AllowManualEntriesProperty)
        SyncColumnProperty(Me, itemSelect, ItemSelectControl.PromptProperty, PromptProperty)
        SyncColumnProperty(Me, itemSelect, ItemSelectControl.SelectedValuePathProperty, SelectedValuePathProperty)
        SyncColumnProperty(Me, itemSelect, ItemSelectControl.DisplayMemberPathProperty, DisplayMemberPathProperty)
        SyncColumnProperty(Me, itemSelect, ItemSelectControl.ItemsSourceProperty, ItemsSourceProperty)
        SyncColumnProperty(Me, itemSelect, ItemSelectControl.DisplayToStringProperty, DisplayToStringProperty)
    End Sub

    ''' <summary>
    ''' Leaves the control's own style in place when PickStyle returns Nothing; since both style
    ''' properties default to the shared styles, that needs a style property set to Nothing.
    ''' </summary>
    Private Sub ApplyStyle(isEditing As Boolean, defaultToElementStyle As Boolean, element As FrameworkElement)
        Dim pickedStyle As Style = PickStyle(isEditing, defaultToElementStyle)

        If pickedStyle IsNot Nothing Then
            element.Style = pickedStyle
        End If
    End Sub

    ''' <summary>
    ''' Overload for content elements that carry a Style without being FrameworkElements; the
    ''' selection logic is the same.
    ''' </summary>
    Friend Sub ApplyStyle(isEditing As Boolean, defaultToElementStyle As Boolean, element As FrameworkContentElement)
        Dim pickedStyle As Style = PickStyle(isEditing, defaultToElementStyle)

        If pickedStyle IsNot Nothing Then
            element.Style = pickedStyle
        End If
    End Sub

    ''' <summary>
    ''' The DataGrid passes in the value returned earlier by PrepareCellForEdit, and that value is
    ''' written back onto the control before the base cancel runs.
    ''' </summary>
    Protected Overrides Sub CancelCellEdit(editingElement As FrameworkElement, uneditedValue As Object)
        Dim tb = TryCast(editingElement, ItemSelectControl)
        If tb IsNot Nothing Then
            ' we cache this in case we need to raise an exception
            ' *after* ReleaseEditing or CancelEditing will have already cleared
            ' the Parent.
            CacheFlowDirection(tb, TryCast(tb.Parent, DataGridCell))
        End If

        Dim comboBoxBase = TryCast(editingElement, ItemSelectControl)
        If comboBoxBase IsNot Nothing Then
            SetItemSelectSelectionValue(comboBoxBase, uneditedValue)
        End If

        MyBase.CancelCellEdit(editingElement, uneditedValue)
    End Sub

    ''' <summary>
    ''' Only caches the flow direction; all commit handling is left to the base column.
    ''' </summary>
    Protected Overrides Function CommitCellEdit(editingElement As FrameworkElement) As Boolean
        Dim tb = TryCast(editingElement, ItemSelectControl)
        If tb IsNot Nothing Then
            ' we cache this in case we need to raise an exception
            ' *after* ReleaseEditing or CancelEditing will have already cleared
            ' the Parent.
            CacheFlowDirection(tb, TryCast(tb.Parent, DataGridCell))
        End If

        Return MyBase.CommitCellEdit(editingElement)
    End Function

    ''' <summary>
    ''' Create a ItemSelect element to display the cell for editing.
    ''' </summary>
    Protected Overrides Function GenerateEditingElement(cell As DataGridCell, dataItem As Object) As FrameworkElement
        Dim itemSelect As New ItemSelectControl()

        ' The style goes first. The bindings applied next are local values, so they override style
        ' setters for the same properties.
        Me.ApplyStyle(True, False, itemSelect)
        ApplyColumnProperties(itemSelect)
        RestoreFlowDirection(itemSelect, cell)
        ' While the cell edits, the display-mode key handler is taken off the cell and the same
        ' handler is attached to the editing control instead, so keys are still seen, but through
        ' the control.
        RemoveCellHandler(cell)

        ' Weak event subscriptions keep the handler delegates on the control from holding this
        ' column alive.
        WeakEventManager(Of UIElement, KeyEventArgs).AddHandler(itemSelect, "PreviewKeyDown", AddressOf Cell_PreviewKeyDown)
        WeakEventManager(Of UIElement, KeyEventArgs).AddHandler(itemSelect, "KeyDown", AddressOf ItemSelect_KeyDown)

        _itemSelectControl = itemSelect
        Return itemSelect
    End Function

    ''' <summary>
    ''' Create a ItemSelect element to display the cell.
    ''' </summary>
    Protected Overrides Function GenerateElement(cell As DataGridCell, dataItem As Object) As FrameworkElement
        Dim itemSelect As New ItemSelectControl()
        Me.ApplyStyle(False, False, itemSelect)
        ApplyColumnProperties(itemSelect)
        RestoreFlowDirection(itemSelect, cell)
        ' Attaches the key handler to the cell so that keys pressed on a displayed, focused cell
        ' can start an edit.
        AddCellHandler(cell)

        Return itemSelect
    End Function

#Region "handler"

    Private Sub AddCellHandler(cell As DataGridCell)
        If cell IsNot Nothing Then
            WeakEventManager(Of UIElement, KeyEventArgs).AddHandler(cell, "PreviewKeyDown", AddressOf Cell_PreviewKeyDown)
        End If
    End Sub

    Private Sub RemoveCellHandler(cell As DataGridCell)
        If cell IsNot Nothing Then
            WeakEventManager(Of UIElement, KeyEventArgs).RemoveHandler(cell, "PreviewKeyDown", AddressOf Cell_PreviewKeyDown)
        End If
    End Sub

    ''' <summary>
    ''' Shared by display cells and editing controls; which branch runs depends on where the key
    ''' originated.
    ''' </summary>
    Private Sub Cell_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        ' open the browser when F5 key is pressed

        If TypeOf e.OriginalSource Is TextBox AndAlso TypeOf e.Source Is ItemSelectControl Then
            ' Escape inside the search text box is consumed and cancels only the current cell's
            ' edit, so the row edit stays open.
            If e.Key = Key.Escape Then
                e.Handled = True

                If DataGridOwner IsNot Nothing Then
                    DataGridOwner.CancelEdit(DataGridEditingUnit.Cell)
                End If
            ElseIf e.Key = Key.Enter AndAlso DataGridOwner IsNot Nothing Then
                DataGridOwner.CommitEdit(DataGridEditingUnit.Cell, True)
            End If
        End If

        ' Only keys aimed at the cell itself, not at a child inside it, start an edit here.
        If TypeOf e.OriginalSource Is DataGridCell Then
            If e.Key = Key.F5 Then
                ' OpenBrowser runs only after a successful BeginEdit; it looks for an
                ' ItemSelectControl in the cell's content and does nothing if none is there.
                If BeginCellEdit(TryCast(e.OriginalSource, DataGridCell)) Then
                    e.Handled = True
                    OpenBrowser(TryCast(e.OriginalSource, DataGridCell))
                End If
            ElseIf KeyCanActivateEditMode(e) Then
                BeginCellEdit(TryCast(e.OriginalSource, DataGridCell))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Bubbling counterpart on the editing control: it marks Escape from the search box handled, so
    ''' ancestors, the DataGrid included, receive it as handled.
    ''' </summary>
    Private Sub ItemSelect_KeyDown(sender As Object, e As KeyEventArgs)
        If TypeOf e.OriginalSource Is TextBox AndAlso TypeOf e.Source Is ItemSelectControl Then
            If e.Key = Key.Escape Then
                e.Handled = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns False for a Nothing cell, a read-only or already-editing cell, or a missing or
    ''' read-only grid; otherwise it returns the grid's BeginEdit result. The parameterless
    ''' BeginEdit acts on the grid's current cell, and the passed cell only feeds the checks.
    ''' </summary>
    Private Function BeginCellEdit(cell As DataGridCell) As Boolean
        If cell IsNot Nothing Then
            If cell.IsReadOnly Then Return False
            If cell.IsEditing Then Return False
            If DataGridOwner IsNot Nothing AndAlso Not DataGridOwner.IsReadOnly Then Return DataGridOwner.BeginEdit()
        End If
        Return False
    End Function

    ''' <summary>
    ''' Focuses the search box before opening so that keyboard input goes there.
    ''' </summary>
    Protected Sub OpenBrowser(cell As DataGridCell)
        If cell IsNot Nothing Then
            Dim contentCell = TryCast(cell.Content, ItemSelectControl)
            If contentCell IsNot Nothing Then
                contentCell.tbxSearch.Focus()
                contentCell.OpenBrowser("")
            End If
        End If
    End Sub

#End Region '/handler

#End Region '/GenerateElement(s)

#Region "Cell Editing"

    ''' <summary>
    ''' Reads the value in the same precedence as EffectiveBinding. Example: with only TextBinding
    ''' set, this returns SearchText, so cancelling an edit restores text rather than a selected
    ''' item.
    ''' </summary>
    Private Function GetItemSelectSelectionValue(itemSelect As ItemSelectControl) As Object
        If SelectedItemBinding IsNot Nothing Then
            Return itemSelect.SelectedItem
        End If
        If SelectedValueBinding IsNot Nothing Then
            Return itemSelect.SelectedValue
        End If
        Return itemSelect.SearchText
    End Function

    ''' <summary>
    ''' The value is written to the item when an item binding is set, otherwise to the value
    ''' when a value binding is set. Search text is written only
    ''' when it is null, empty or whitespace, so text already in the box is kept.
    ''' </summary>
    Private Sub SetItemSelectSelectionValue(itemSelect As ItemSelectControl, value As Object)
        If SelectedItemBinding IsNot Nothing Then itemSelect.SelectedItem = value

        If SelectedValueBinding IsNot Nothing AndAlso SelectedItemBinding Is Nothing Then itemSelect.SelectedValue = value

        If String.IsNullOrWhiteSpace(itemSelect.SearchText) Then itemSelect.SetSearchText(value)
    End Sub

    ''' <summary>
    ''' Recognises the keys that open a drop-down: F4 without Alt, or Alt with Up or Down. Anything
    ''' other than a KeyDown whose key is actually down returns False.
    ''' </summary>
    Private Shared Function IsItemSelectOpeningInputEvent(e As RoutedEventArgs) As Boolean
        Dim keyArgs = TryCast(e, KeyEventArgs)
        If keyArgs Is Nothing OrElse Not [Object].Equals(keyArgs.RoutedEvent, Keyboard.KeyDownEvent) OrElse (keyArgs.KeyStates And KeyStates.Down) <> KeyStates.Down Then Return False

        Dim altDown As Boolean = (keyArgs.KeyboardDevice.Modifiers And ModifierKeys.Alt) = ModifierKeys.Alt
        Dim pressedKey As Key = keyArgs.Key

        ' With Alt held, WPF reports Key.System and puts the real key in SystemKey, so this
        ' substitution is needed before Alt+Up and Alt+Down can be seen.
        If pressedKey = Key.System Then
            pressedKey = keyArgs.SystemKey
        End If

        ' Example: Alt+Down arrives as Key.System with SystemKey Down and altDown True, giving
        ' True; Alt+F4 gives False.
        Return (pressedKey = Key.F4 AndAlso Not altDown) OrElse
            ((pressedKey = Key.Up OrElse pressedKey = Key.Down) AndAlso altDown)

    End Function

#End Region '/Cell Editing

#Region "OnCoerce"

    ''' <summary>
    ''' When DataGridHelper.IsOneWay reports the effective binding as one-way, the column is forced
    ''' read-only whatever IsReadOnly holds, because edits could not flow back; otherwise the base
    ''' rules apply.
    ''' </summary>
    Protected Overrides Function OnCoerceIsReadOnly(baseValue As Boolean) As Boolean
        If IsOneWay(EffectiveBinding) Then
            Return True
        End If

        Return MyBase.OnCoerceIsReadOnly(baseValue)
    End Function

#End Region

#Region "OnChanged"
    ''' <summary>
    ''' Overridable hooks run after the field is stored and coercion is done; an override that skips
    ''' MyBase stops the notification, so existing cells keep the old binding.
    ''' </summary>
    Protected Overridable Sub OnSelectedItemBindingChanged(oldBinding As BindingBase, newBinding As BindingBase)
        NotifyPropertyChanged("SelectedItemBinding")
    End Sub

    Protected Overridable Sub OnSelectedValueBindingChanged(oldBinding As BindingBase, newBinding As BindingBase)
        NotifyPropertyChanged("SelectedValueBinding")
    End Sub

    Protected Overridable Sub OnTextBindingChanged(oldBinding As BindingBase, newBinding As BindingBase)
        NotifyPropertyChanged("TextBinding")
    End Sub

#End Region '/OnChanged

    ''' <summary>
    ''' Example: isEditing True with defaultToElementStyle True and EditingElementStyle Nothing
    ''' yields ElementStyle; the calls in this class pass False, so editing cells use
    ''' EditingElementStyle alone.
    ''' </summary>
    Private Function PickStyle(isEditing As Boolean, defaultToElementStyle As Boolean) As Style
        Dim pickedStyle As Style = If(isEditing, EditingElementStyle, ElementStyle)

        If isEditing And defaultToElementStyle AndAlso pickedStyle Is Nothing Then
            pickedStyle = ElementStyle
        End If

        Return pickedStyle
    End Function

    ''' <summary>
    ''' Returns Nothing when the editing element is not an ItemSelectControl. The returned value is
    ''' what the DataGrid keeps and later hands to CancelCellEdit; it is also stored in
    ''' uneditedValue.
    ''' </summary>
    Protected Overrides Function PrepareCellForEdit(editingElement As FrameworkElement, editingEventArgs As RoutedEventArgs) As Object
        Dim itemSelect = TryCast(editingElement, ItemSelectControl)
        If itemSelect Is Nothing Then Return Nothing

        ' Focus goes to the search text box so the user can type as soon as edit mode starts.
        If itemSelect.tbxSearch IsNot Nothing Then
            itemSelect.tbxSearch.Focus()
        End If

        Dim value = GetItemSelectSelectionValue(itemSelect)
        uneditedValue = value
        Return value
    End Function

    ''' <summary>
    ''' element is a DataGridCell for cell-level notifications; anything else is left to the base
    ''' column.
    ''' </summary>
    Protected Overrides Sub RefreshCellContent(element As FrameworkElement, propertyName As String)
        Dim cell = TryCast(element, DataGridCell)

        If cell Is Nothing Then
            MyBase.RefreshCellContent(element, propertyName)
            Return
        End If

        Dim isEditing = cell.IsEditing
        ' A style change rebuilds the content only when it matches the cell's current mode. For
        ' example, ElementStyle changing while the cell edits falls through to the Select Case and
        ' reaches the base column.
        If (String.Compare(propertyName, "ElementStyle", StringComparison.Ordinal) = 0 AndAlso Not isEditing) OrElse (String.Compare(propertyName, "EditingElementStyle", StringComparison.Ordinal) = 0 And isEditing) Then
            ' Passing Nothing as the data item is fine because neither generator reads it.
            cell.Content = BuildVisualTree(isEditing, Nothing, cell)
            Return
        End If

        ' Names other than the current-mode style update the existing control in place instead of
        ' rebuilding it.
        Dim contentCell = TryCast(cell.Content, ItemSelectControl)
        Select Case propertyName
            Case "SelectedItemBinding" : ApplyBinding(SelectedItemBinding, contentCell, ItemSelectControl.SelectedItemProperty)
            Case "SelectedValueBinding" : ApplyBinding(SelectedValueBinding, contentCell, ItemSelectControl.SelectedValueProperty)
            Case "TextBinding" : ApplyBinding(TextBinding, contentCell, ItemSelectControl.SearchTextProperty)
            Case "AllowManualEntries" : SyncColumnProperty(Me, contentCell, ItemSelectControl.AllowManualEntriesProperty, AllowManualEntriesProperty)
            Case "DisplayToString" : SyncColumnProperty(Me, contentCell, ItemSelectControl.DisplayToStringProperty, DisplayToStringProperty)
            Case "Prompt" : SyncColumnProperty(Me, contentCell, ItemSelectControl.PromptProperty, PromptProperty)
            Case "SelectedValuePath" : SyncColumnProperty(Me, contentCell, ItemSelectControl.SelectedValuePathProperty, SelectedValuePathProperty)
            Case "DisplayMemberPath" : SyncColumnProperty(Me, contentCell, ItemSelectControl.DisplayMemberPathProperty, DisplayMemberPathProperty)
            Case "ItemsSource"
                ' A change to Nothing is not synced, so existing cells keep their previous items
                ' until their content is regenerated.
                If ItemsSource IsNot Nothing Then
                    SyncColumnProperty(Me, contentCell, ItemSelectControl.ItemsSourceProperty, ItemsSourceProperty)
                End If
            ' Unmatched names, including a style change for the other mode, go to the base column.
            Case Else : MyBase.RefreshCellContent(element, propertyName)
        End Select

    End Sub

    ''' <summary>
    ''' Used by RefreshCellContent to rebuild a cell's content for the mode the cell is currently
    ''' in.
    ''' </summary>
    Friend Function BuildVisualTree(isEditing As Boolean, dataItem As Object, cell As DataGridCell) As FrameworkElement
        Return If(isEditing,
                 GenerateEditingElement(cell, dataItem),
                 GenerateElement(cell, dataItem))
    End Function

    ''' <summary>
    ''' Holds the value captured by PrepareCellForEdit when the current edit began.
    ''' </summary>
    Private uneditedValue As Object

End Class
