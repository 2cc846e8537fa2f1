' Implements a control that switches between a view state and an edit state and keeps a set of
' assigned buttons and toolstrip buttons in step with it. Each button property wires the button's
' Click to a handler that calls an overridable On...Click method, which changes EditMode. The
' EditMode setter runs SwitchEnable, which relabels, enables or shows the buttons, enables or
' disables the child controls and moves the form's AcceptButton. ReadOnly ends any edit and
' disables the action buttons. The form's own Accept/Cancel buttons are captured on Load, replaced
' on Enter and restored on Leave.
Imports System.ComponentModel
Imports Ixtelix.Core

Public Class BaseAcceptRejectControl

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

#Region "Properties"

    Private _readOnly As Boolean = False

    <Browsable(True), SRCategory(GetType(ResMngr), "CategoryBehavior"), DefaultValue(False)> _
    Public Property [ReadOnly]() As Boolean
        Get
            Return _readOnly
        End Get
        Set(ByVal value As Boolean)
            ' Setting the current value returns early, so no event fires and the button states are
            ' not recomputed.
            If _readOnly = value Then
                Return
            End If
            _readOnly = value
            OnReadOnlyChanged()
        End Set
    End Property


    Private _editMode As Boolean = False

    <Browsable(True), SRCategory(GetType(ResMngr), "CategoryBehavior"), DefaultValue(False)> _
    Public Property EditMode() As Boolean
        Get
            Return _editMode
        End Get
        Set(ByVal value As Boolean)
            ' An unchanged value skips SwitchEnable and the EditModeChanged event.
            If _editMode = value Then
                Return
            End If
            _editMode = value
            OnEditModeChanged()
        End Set
    End Property

    ''' <summary>
    ''' Loaded from resources when the control is created; SwitchEnable writes this text onto the
    ''' apply/edit button whenever edit mode is off.
    ''' </summary>
    Private _buttonEditText As String = ResMngr.Get("ButtonEditText")

    <SRCategory(GetType(ResMngr), "CategoryPresentation"), Browsable(True), Localizable(True), SRDefaultValue(GetType(ResMngr), "ButtonEditText")> _
    Public Property ButtonEditText() As String
        Get
            Return _buttonEditText
        End Get
        Set(ByVal value As String)
            ' Values equal under the current culture count as unchanged. The new text reaches the
            ' button only on the next SwitchEnable call, not here.
            If String.Equals(_buttonEditText, value, StringComparison.CurrentCulture) Then
                Return
            End If
            _buttonEditText = value
            OnButtonEditTextChanged()
        End Set
    End Property

    Private _buttonApplyText As String = ResMngr.Get("ButtonApplyText")

    <SRCategory(GetType(ResMngr), "CategoryPresentation"), Browsable(True), Localizable(True), SRDefaultValue(GetType(ResMngr), "ButtonApplyText")> _
    Public Property ButtonApplyText() As String
        Get
            Return _buttonApplyText
        End Get
        Set(ByVal value As String)
            If String.Equals(_buttonApplyText, value, StringComparison.CurrentCulture) Then
                Return
            End If
            _buttonApplyText = value
            OnButtonApplyTextChanged()
        End Set
    End Property


    ''' <summary>
    ''' One button serves as both Edit and Apply: SwitchEnable swaps its label, and its Click
    ''' toggles EditMode.
    ''' </summary>
    Private _cmdApplyEdit As Button

    <Browsable(True), Category("Buttons")> _
    Public Property ApplyEditButton() As Button
        Get
            Return _cmdApplyEdit
        End Get
        Set(ByVal value As Button)
            ' The old button is detached before the swap so that it stops toggling this control; a
            ' new delegate to the same method compares equal, so RemoveHandler finds it.
            If _cmdApplyEdit IsNot Nothing Then
                RemoveHandler _cmdApplyEdit.Click, New EventHandler(AddressOf cmdApply_Click)
            End If

            _cmdApplyEdit = value

            If _cmdApplyEdit IsNot Nothing Then
                AddHandler _cmdApplyEdit.Click, New EventHandler(AddressOf cmdApply_Click)
            End If
        End Set
    End Property

    Private _cmdCancel As Button

    <Browsable(True), Category("Buttons")> _
    Public Property CancelButton() As Button
        Get
            Return _cmdCancel
        End Get
        Set(ByVal value As Button)
            If _cmdCancel IsNot Nothing Then
                RemoveHandler _cmdCancel.Click, New EventHandler(AddressOf cmdCancel_Click)
            End If

            _cmdCancel = value

            If _cmdCancel IsNot Nothing Then
                AddHandler _cmdCancel.Click, New EventHandler(AddressOf cmdCancel_Click)
            End If
        End Set
    End Property


    Private _cmdNew As Button

    <Browsable(True), Category("Buttons")> _
    Public Property NewButton() As Button
        Get
            Return _cmdNew
        End Get
        Set(ByVal value As Button)
            If _cmdNew IsNot Nothing Then
                RemoveHandler _cmdNew.Click, New EventHandler(AddressOf cmdNew_Click)
            End If

            _cmdNew = value

            If _cmdNew IsNot Nothing Then
                AddHandler _cmdNew.Click, New EventHandler(AddressOf cmdNew_Click)
            End If
        End Set
    End Property

    Private _cmdDelete As Button

    <Browsable(True), Category("Buttons")> _
    Public Property DeleteButton() As Button
        Get
            Return _cmdDelete
        End Get
        Set(ByVal value As Button)
            If _cmdDelete IsNot Nothing Then
                RemoveHandler _cmdDelete.Click, New EventHandler(AddressOf cmdDelete_Click)
            End If

            _cmdDelete = value

            If _cmdDelete IsNot Nothing Then
                AddHandler _cmdDelete.Click, New EventHandler(AddressOf cmdDelete_Click)
            End If
        End Set
    End Property

#Region "ToolStrip buttons"

    ''' <summary>
    ''' Edit and Save both route to cmdApply_Click, so either one toggles EditMode. SwitchEnable
    ''' shows Edit only outside edit mode and Save only inside it, so just one is visible at a time.
    ''' </summary>
    Private _tsbEdit As ToolStripButton

    <Browsable(True), Category("Buttons")> _
    Public Property EditToolStripButton() As ToolStripButton
        Get
            Return _tsbEdit
        End Get
        Set(ByVal value As ToolStripButton)
            If _tsbEdit IsNot Nothing Then
                RemoveHandler _tsbEdit.Click, New EventHandler(AddressOf cmdApply_Click)
            End If

            _tsbEdit = value

            If _tsbEdit IsNot Nothing Then
                AddHandler _tsbEdit.Click, New EventHandler(AddressOf cmdApply_Click)
            End If
        End Set
    End Property

    Private _tsbSave As ToolStripButton

    <Browsable(True), Category("Buttons")> _
    Public Property SaveToolStripButton() As ToolStripButton
        Get
            Return _tsbSave
        End Get
        Set(ByVal value As ToolStripButton)
            If _tsbSave IsNot Nothing Then
                RemoveHandler _tsbSave.Click, New EventHandler(AddressOf cmdApply_Click)
            End If

            _tsbSave = value

            If _tsbSave IsNot Nothing Then
                AddHandler _tsbSave.Click, New EventHandler(AddressOf cmdApply_Click)
            End If
        End Set
    End Property

    Private _tsbCancel As ToolStripButton

    <Browsable(True), Category("Buttons")> _
    Public Property CancelToolStripButton() As ToolStripButton
        Get
            Return _tsbCancel
        End Get
        Set(ByVal value As ToolStripButton)
            If _tsbCancel IsNot Nothing Then
                RemoveHandler _tsbCancel.Click, New EventHandler(AddressOf cmdCancel_Click)
            End If

            _tsbCancel = value

            If _tsbCancel IsNot Nothing Then
                AddHandler _tsbCancel.Click, New EventHandler(AddressOf cmdCancel_Click)
            End If
        End Set
    End Property

    Private _tsbNew As ToolStripButton

    <Browsable(True), Category("Buttons")> _
    Public Property NewToolStripButton() As ToolStripButton
        Get
            Return _tsbNew
        End Get
        Set(ByVal value As ToolStripButton)
            If _tsbNew IsNot Nothing Then
                RemoveHandler _tsbNew.Click, New EventHandler(AddressOf cmdNew_Click)
            End If

            _tsbNew = value

            If _tsbNew IsNot Nothing Then
                AddHandler _tsbNew.Click, New EventHandler(AddressOf cmdNew_Click)
            End If
        End Set
    End Property

    Private _tsbDelete As ToolStripButton

    <Browsable(True), Category("Buttons")> _
    Public Property DeleteToolStripButton() As ToolStripButton
        Get
            Return _tsbDelete
        End Get
        Set(ByVal value As ToolStripButton)
            If _tsbDelete IsNot Nothing Then
                RemoveHandler _tsbDelete.Click, New EventHandler(AddressOf cmdDelete_Click)
            End If

            _tsbDelete = value

            If _tsbDelete IsNot Nothing Then
                AddHandler _tsbDelete.Click, New EventHandler(AddressOf cmdDelete_Click)
            End If
        End Set
    End Property

#End Region

#End Region

#Region "[ReadOnly], EditMode"

    ''' <summary>
    ''' _editMode already holds the new value here, so SwitchEnable reconfigures the buttons before
    ''' EditModeChanged listeners run.
    ''' </summary>
    Protected Overridable Sub OnEditModeChanged()

        SwitchEnable()

        RaiseEvent EditModeChanged(Me, EventArgs.Empty)

    End Sub


    Protected Overridable Sub OnReadOnlyChanged()

        ' A ReadOnly change during an edit restores the form's original Accept/Cancel buttons and
        ' then ends edit mode. Setting EditMode False runs SwitchEnable, which sets AcceptButton
        ' to the New button again when one is assigned.
        If EditMode Then
            SetAcceptButton(_origAcceptButton)
            SetCancelButton(_origCancelButton)
            EditMode = False
        End If

        'enable/disable own buttons
        If _cmdApplyEdit IsNot Nothing Then
            ' These lines run after any SwitchEnable above and so have the final say. Edit mode is
            ' always off at this point, which is why both Cancel buttons are disabled. For
            ' example, ReadOnly=True disables Apply, New, Delete and the Edit/Save toolstrip
            ' buttons.
            _cmdApplyEdit.Enabled = Not _readOnly
        End If
        If _cmdCancel IsNot Nothing Then
            _cmdCancel.Enabled = False
        End If
        If _cmdNew IsNot Nothing Then
            _cmdNew.Enabled = Not _readOnly
        End If
        If _cmdDelete IsNot Nothing Then
            _cmdDelete.Enabled = Not _readOnly
        End If

        'enable/disable toolstrip buttons
        If _tsbEdit IsNot Nothing Then
            _tsbEdit.Enabled = Not _readOnly
        End If
        If _tsbSave IsNot Nothing Then
            _tsbSave.Enabled = Not _readOnly
        End If
        If _tsbCancel IsNot Nothing Then
            _tsbCancel.Enabled = False
        End If
        If _tsbNew IsNot Nothing Then
            _tsbNew.Enabled = Not _readOnly
        End If
        If _tsbDelete IsNot Nothing Then
            _tsbDelete.Enabled = Not _readOnly
        End If

        ' Raised last, once every button reflects the new ReadOnly value.
        RaiseEvent ReadOnlyChanged(Me, EventArgs.Empty)

    End Sub

#End Region

#Region "ButtonEditText, ButtonApplyText"

    Protected Overridable Sub OnButtonEditTextChanged()

        RaiseEvent ButtonEditTextChanged(Me, EventArgs.Empty)

    End Sub

    Protected Overridable Sub OnButtonApplyTextChanged()

        RaiseEvent ButtonApplyTextChanged(Me, EventArgs.Empty)

    End Sub

#End Region

#Region "Buttons Commands"
    ''' <summary>
    ''' A click outside edit mode starts editing, and a click inside it ends editing; both paths go
    ''' through the EditMode setter and SwitchEnable.
    ''' </summary>
    Protected Overridable Sub OnApplyClick()

        EditMode = Not EditMode

    End Sub

    Protected Overridable Sub OnCancelClick()

        EditMode = False

    End Sub

    Protected Overridable Sub OnNewClick()

        ' New always enters edit mode, even if it already is on; the setter then does nothing.
        EditMode = True

    End Sub

    Protected Overridable Sub OnDeleteClick()

        ' The base behaviour only leaves edit mode; nothing is removed here.
        EditMode = False

    End Sub

#End Region

#Region "OnEnter, OnLeave, Validation"

    ''' <summary>
    ''' While focus is inside this control, Enter on the form triggers the apply/edit button and
    ''' Escape triggers Cancel, because they become the form's AcceptButton and CancelButton.
    ''' </summary>
    Protected Overrides Sub OnEnter(ByVal e As EventArgs)

        If _cmdApplyEdit IsNot Nothing Then
            SetAcceptButton(_cmdApplyEdit)
        End If

        If _cmdCancel IsNot Nothing Then
            SetCancelButton(_cmdCancel)
        End If

        MyBase.OnEnter(e)
    End Sub

    Protected Overrides Sub OnLeave(ByVal e As EventArgs)

        ' Puts back the buttons captured in Load. If Load found no form, both are Nothing and the
        ' form is left without Accept/Cancel buttons.
        SetAcceptButton(_origAcceptButton)
        SetCancelButton(_origCancelButton)

        MyBase.OnLeave(e)
    End Sub

    ''' <summary>
    ''' NotOverridable. The base call, and with it any Validating handler, runs only when the
    ''' control is editable and in edit mode; otherwise e.Cancel is left untouched.
    ''' </summary>
    Protected NotOverridable Overrides Sub OnValidating(ByVal e As System.ComponentModel.CancelEventArgs)

        If Not Me.ReadOnly AndAlso EditMode Then
            MyBase.OnValidating(e)
        End If

    End Sub

    Protected NotOverridable Overrides Sub OnValidated(ByVal e As System.EventArgs)

        ' Uses the same condition as OnValidating, so Validated fires only in the cases where
        ' validation actually ran.
        If Not Me.ReadOnly AndAlso EditMode Then
            MyBase.OnValidated(e)
        End If
    End Sub

#End Region

#Region "Control state switcher, Change default Accept/Cancel buttons"

    ''' <summary>
    ''' Derives every button state from _editMode and _readOnly. For example, with editMode=True and
    ''' readOnly=False, Apply shows ButtonApplyText and becomes the AcceptButton, Cancel is enabled,
    ''' New and Delete are disabled, Save is visible and Edit is hidden. The Enabled state of the
    ''' apply button and the Edit/Save toolstrip buttons is set only in OnReadOnlyChanged.
    ''' </summary>
    Private Sub SwitchEnable()

        If _editMode Then
            'Enable editing
            If _cmdApplyEdit IsNot Nothing Then
                _cmdApplyEdit.Text = ButtonApplyText

                SetAcceptButton(_cmdApplyEdit)
            End If
        Else
            'Disable editing
            If _cmdApplyEdit IsNot Nothing Then
                _cmdApplyEdit.Text = ButtonEditText
            End If

            ' Outside edit mode the New button, if assigned, becomes the form's default button;
            ' otherwise AcceptButton keeps its current value.
            If _cmdNew IsNot Nothing Then
                SetAcceptButton(_cmdNew)
            End If
        End If

        If _cmdCancel IsNot Nothing Then
            _cmdCancel.Enabled = _editMode
        End If

        If _cmdNew IsNot Nothing Then
            ' New and Delete need both conditions, so read-only keeps them disabled even after
            ' editing ends.
            _cmdNew.Enabled = Not _editMode AndAlso Not _readOnly
        End If
        If _cmdDelete IsNot Nothing Then
            _cmdDelete.Enabled = Not _editMode AndAlso Not _readOnly
        End If
        If _tsbEdit IsNot Nothing Then
            _tsbEdit.Visible = Not _editMode
        End If
        If _tsbSave IsNot Nothing Then
            _tsbSave.Visible = _editMode
        End If
        If _tsbCancel IsNot Nothing Then
            _tsbCancel.Enabled = _editMode
        End If
        If _tsbNew IsNot Nothing Then
            _tsbNew.Enabled = Not _editMode AndAlso Not _readOnly
        End If
        If _tsbDelete IsNot Nothing Then
            _tsbDelete.Enabled = Not _editMode AndAlso Not _readOnly
        End If

        ' Hands this control's child controls and the current mode to
        ' HelpFunc.EnableDisableControl, so the editable fields follow the same state as the
        ' buttons.
        HelpFunc.EnableDisableControl(Me.Controls, _editMode)
    End Sub


    ''' <summary>
    ''' These hold the form's AcceptButton and CancelButton as they were at Load. They are restored
    ''' on Leave and when a ReadOnly change ends an edit, and they stay Nothing if no form was found
    ''' at Load.
    ''' </summary>
    Private _origAcceptButton As IButtonControl
    Private _origCancelButton As IButtonControl

    Private Sub SetAcceptButton(ByVal button As IButtonControl)
        ' FindForm gives Nothing while the control is not on a form, and the call then has no
        ' effect.
        Dim form As Form = Me.FindForm()

        If form IsNot Nothing Then
            form.AcceptButton = button
        End If
    End Sub

    Private Sub SetCancelButton(ByVal button As IButtonControl)

        Dim form As Form = Me.FindForm()

        If form IsNot Nothing Then
            form.CancelButton = button
        End If

    End Sub

#End Region

#Region "Button Click handlers"

    Private Sub cmdApply_Click(ByVal sender As Object, ByVal e As EventArgs)
        OnApplyClick()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As EventArgs)
        OnCancelClick()
    End Sub

    Private Sub cmdNew_Click(ByVal sender As Object, ByVal e As EventArgs)
        OnNewClick()
    End Sub

    Private Sub cmdDelete_Click(ByVal sender As Object, ByVal e As EventArgs)
        OnDeleteClick()
    End Sub

    ''' <summary>
    ''' The originals must be captured before SwitchEnable runs, because SwitchEnable may make the
    ''' New button the AcceptButton. If focus is not inside the control, the original default is put
    ''' back until OnEnter runs.
    ''' </summary>
    Private Sub BaseAcceptRejectControl_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        Dim form As Form = Me.FindForm()
        If form IsNot Nothing Then
            _origAcceptButton = form.AcceptButton
            _origCancelButton = form.CancelButton
        End If
        SwitchEnable()
        If Not Me.ContainsFocus Then
            SetAcceptButton(_origAcceptButton)
        End If
    End Sub
#End Region

#Region "Events"

    ''' <summary>
    ''' Raised from OnEditModeChanged after the buttons have been updated.
    ''' </summary>
    Public Event EditModeChanged As EventHandler

    Public Event ReadOnlyChanged As EventHandler

    Public Event ButtonEditTextChanged As EventHandler

    Public Event ButtonApplyTextChanged As EventHandler

#End Region

End Class
