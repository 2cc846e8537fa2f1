' A DataGrid column that shows and edits RTF text through RichTextBoxWrapperControl, bound to its
' RtfTextProperty. Display cells get a disabled wrapper and a weak PreviewKeyDown handler on the
' cell. A key that may start editing, or F8, begins editing through the grid.
' GenerateEditingElement then builds an enabled wrapper and drops the key handler from that cell.
' PrepareCellForEdit captures the current RtfText, which the grid passes back to CancelCellEdit to
' restore it, while commit and cancel both cache the flow direction first.
Imports System.Windows
Imports System.Windows.Data
Imports System.Windows.Controls
Imports System.Windows.Input
Imports Ixtelix.Windows.Controls.Core.DataGridHelper

Public Class DataGridRichTextColumn
    Inherits DataGridBoundColumn

    ''' <summary>
    ''' Overriding the metadata defaults makes every column of this type start with the shared
    ''' styles below unless a style is set on the column.
    ''' </summary>
    Shared Sub New()
        ElementStyleProperty.OverrideMetadata(
            GetType(DataGridRichTextColumn), New FrameworkPropertyMetadata(DefaultElementStyle))
        EditingElementStyleProperty.OverrideMetadata(
            GetType(DataGridRichTextColumn), New FrameworkPropertyMetadata(DefaultEditingElementStyle))
    End Sub

    Private Shared _defaultEditingElementStyle As Style
    ''' <summary>
    ''' Built once on first read and sealed, so a single instance is shared by every column and
    ''' cannot be changed afterwards.
    ''' </summary>
    Public Shared ReadOnly Property DefaultEditingElementStyle As Style
        Get
            If _defaultEditingElementStyle Is Nothing Then

                Dim style = New Style(GetType(RichTextBoxWrapperControl))
                style.Setters.Add(New Setter(FrameworkElement.HorizontalAlignmentProperty, HorizontalAlignment.Stretch))
                style.Setters.Add(New Setter(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Top))
                style.Seal()
                _defaultEditingElementStyle = style
            End If

            Return _defaultEditingElementStyle
        End Get
    End Property

    Private Shared _defaultElementStyle As Style
    ''' <summary>
    ''' Same layout as the editing style, plus IsEnabled False, so display cells show the formatted
    ''' text but take no input.
    ''' </summary>
    Public Shared ReadOnly Property DefaultElementStyle As Style
        Get
            If _defaultElementStyle Is Nothing Then

                Dim style = New Style(GetType(RichTextBoxWrapperControl))
                style.Setters.Add(New Setter(FrameworkElement.HorizontalAlignmentProperty, HorizontalAlignment.Stretch))
                style.Setters.Add(New Setter(FrameworkElement.VerticalAlignmentProperty, VerticalAlignment.Top))
                style.Setters.Add(New Setter(FrameworkElement.IsEnabledProperty, False))
                style.Seal()
                _defaultElementStyle = style
            End If

            Return _defaultElementStyle
        End Get
    End Property

    ''' <summary>
    ''' uneditedValue is the value PrepareCellForEdit returned, so the wrapper gets back the RTF it
    ''' held before editing began.
    ''' </summary>
    Protected Overrides Sub CancelCellEdit(ByVal editingElement As FrameworkElement,
            ByVal uneditedValue As Object)
        CacheFlowDirection(editingElement, TryCast(editingElement?.Parent, DataGridCell))

        Dim textBox = TryCast(editingElement, RichTextBoxWrapperControl)
        If textBox IsNot Nothing Then
            textBox.RtfText = CStr(uneditedValue)
        End If

        MyBase.CancelCellEdit(editingElement, uneditedValue)
    End Sub

    Protected Overrides Function CommitCellEdit(ByVal editingElement As FrameworkElement) As Boolean
        CacheFlowDirection(editingElement, TryCast(editingElement?.Parent, DataGridCell))
        Return MyBase.CommitCellEdit(editingElement)
    End Function

    ''' <summary>
    ''' ApplyStyle(True, False) uses EditingElementStyle only, with no fallback to ElementStyle.
    ''' </summary>
    Protected Overrides Function GenerateEditingElement(ByVal cell As DataGridCell, ByVal dataItem As Object) As FrameworkElement
        Dim element = New RichTextBoxWrapperControl()
        ApplyStyle(True, False, element)
        ApplyBinding(element, RichTextBoxWrapperControl.RtfTextProperty)
        RestoreFlowDirection(element, cell)
        ' The key handler is removed while this cell edits, so keys typed in the editor do not
        ' trigger another edit start.
        RemoveCellHandler(cell) 'muss raus wg doppelt geöffnetem Dglg

        Return element
    End Function

    Protected Overrides Function GenerateElement(ByVal cell As DataGridCell, ByVal dataItem As Object) As FrameworkElement
        Dim element = New RichTextBoxWrapperControl()
        ApplyStyle(False, False, element)
        ApplyBinding(element, RichTextBoxWrapperControl.RtfTextProperty)
        RestoreFlowDirection(element, cell)
        ' Each display element re-adds the handler, so keyboard edit start works again after an
        ' edit ends.
        AddCellHandler(cell)
        Return element
    End Function

    Private Sub AddCellHandler(cell As DataGridCell)
        If cell IsNot Nothing Then
            ' A weak subscription, so the cell's event does not keep this column alive.
            WeakEventManager(Of UIElement, KeyEventArgs).AddHandler(cell, "PreviewKeyDown", New EventHandler(Of KeyEventArgs)(AddressOf Cell_PreviewKeyDown))
        End If
    End Sub

    Private Sub RemoveCellHandler(cell As DataGridCell)
        If cell IsNot Nothing Then
            WeakEventManager(Of UIElement, KeyEventArgs).RemoveHandler(cell, "PreviewKeyDown", New EventHandler(Of KeyEventArgs)(AddressOf Cell_PreviewKeyDown))
        End If
    End Sub

    ''' <summary>
    ''' Reacts only when the cell itself has focus, not an element inside it. F8 opens the RTF
    ''' editor only if editing actually began; other keys just begin editing.
    ''' </summary>
    Private Sub Cell_PreviewKeyDown(sender As Object, e As KeyEventArgs)
        If TypeOf e.OriginalSource Is DataGridCell Then
            If e.Key = Key.F8 Then
                If BeginCellEdit(TryCast(e.OriginalSource, DataGridCell)) Then
                    e.Handled = True
                    OpenRtfEditor(TryCast(sender, DataGridCell))
                End If
            ElseIf KeyCanActivateEditMode(e) Then

                BeginCellEdit(TryCast(e.OriginalSource, DataGridCell))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Refuses null, read-only or already-editing cells and a missing or read-only grid.
    ''' DataGrid.BeginEdit works on the grid's current cell, so the passed cell is used only for
    ''' these checks.
    ''' </summary>
    Private Function BeginCellEdit(cell As DataGridCell) As Boolean
        If cell Is Nothing Then Return False
        If cell.IsReadOnly Then Return False
        If cell.IsEditing Then Return False
        If DataGridOwner IsNot Nothing AndAlso Not DataGridOwner.IsReadOnly Then
            Return DataGridOwner.BeginEdit()
        End If

        Return False
    End Function

    ''' <summary>
    ''' Does nothing unless the cell content is a wrapper; the inner box gets focus before its
    ''' editor opens.
    ''' </summary>
    Protected Sub OpenRtfEditor(cell As DataGridCell)
        If cell IsNot Nothing Then
            Dim rtfWrp = TryCast(cell.Content, RichTextBoxWrapperControl)
            If rtfWrp IsNot Nothing Then
                rtfWrp.rtfBox.Focus()
                rtfWrp.rtfBox.OpenRtfEditor()
            End If
        End If

    End Sub

    ''' <summary>
    ''' The returned RTF is the value the grid later passes to CancelCellEdit. A non-wrapper element
    ''' returns Nothing.
    ''' </summary>
    Protected Overrides Function PrepareCellForEdit(ByVal editingElement As FrameworkElement,
            ByVal editingEventArgs As RoutedEventArgs) As Object
        Dim textBox = TryCast(editingElement, RichTextBoxWrapperControl)
        If textBox Is Nothing Then
            Return Nothing
        End If

        If textBox.rtfBox IsNot Nothing Then
            textBox.rtfBox.Focus()
        End If


        Dim rtfContent As Object = GetRichTextValue(textBox)
        uneditedValue = rtfContent
        Return rtfContent
    End Function

    Private uneditedValue As Object

    Private Function GetRichTextValue(richTextWrp As RichTextBoxWrapperControl) As Object
        'Gibt RTF zurück
        Return richTextWrp.RtfText
    End Function

    Private Sub ApplyStyle(isEditing As Boolean, defaultToElementStyle As Boolean, element As FrameworkElement)
        Dim style As Style = PickStyle(isEditing, defaultToElementStyle)
        If style IsNot Nothing Then
            element.Style = style
        End If
    End Sub

    Private Function PickStyle(isEditing As Boolean, defaultToElementStyle As Boolean) As Style
        ' Example: isEditing True, defaultToElementStyle True and no EditingElementStyle gives
        ' ElementStyle. Both callers here pass False, so no fallback happens.
        Dim style As Style = If(isEditing, EditingElementStyle, ElementStyle)
        If isEditing AndAlso defaultToElementStyle AndAlso style Is Nothing Then
            style = ElementStyle
        End If
        Return style
    End Function


    ''' <summary>
    ''' With no Binding set, any earlier binding on the property is cleared, so the element never
    ''' keeps a stale one.
    ''' </summary>
    Private Sub ApplyBinding(target As DependencyObject, [property] As DependencyProperty)
        Dim binding As BindingBase = Me.Binding
        If binding IsNot Nothing Then
            BindingOperations.SetBinding(target, [property], binding)
        Else
            BindingOperations.ClearBinding(target, [property])
        End If
    End Sub
End Class
