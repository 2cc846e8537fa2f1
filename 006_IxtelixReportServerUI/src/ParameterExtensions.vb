' Builds WPF label-and-input pairs for report parameters and reads their values back for running
' the report. GetParamControls walks a Parameters collection and calls CreateParamControls for
' each entry, which chooses a control kind from the parameter's ParType and fills in items and a
' default from GetParamDefaultValue. The resulting ParamControls values are keyed by ParName.
' Later, GetValue reads each control and Validate checks it. For the combined checkbox controls,
' an unticked box makes GetValue return one of the module's sentinel constants instead of the
' control's value.
Imports System.Windows
Imports CrystalDecisions.Shared
Imports Ixtelix.Data
Imports Ixtelix.ReportServer.Api

Imports Ixtelix.Data.Core

Friend Module ParameterExtensions

    ''' <summary>
    ''' Sentinel values that ParamControls.GetDefaultValue returns for an unticked checkbox control,
    ''' chosen by the parameter's value kind (text, number/currency, or date).
    ''' </summary>
    Friend Const DefaultText As String = "ATNOVALUE"

    Friend Const DefaultNumber As Integer = Integer.MaxValue
    Friend Const DefaultDate As Date = #1/1/2222#
    ''' <summary>
    ''' Returns a dictionary keyed by ParName with one ParamControls per parameter that has a
    ''' ParameterType and yields an input control.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Friend Function GetParamControls(ByVal parameters As Parameters, ByVal paramControl As ReportParameterControl) As Dictionary(Of String, ParamControls)
        ' A null collection is an error, but an empty one returns an empty dictionary.
        If parameters Is Nothing Then Throw New ArgumentNullException(NameOf(parameters))
        Dim ret As New Dictionary(Of String, ParamControls)
        Try
            If parameters.Count = 0 Then Return ret
            ' ParName is the dictionary key, so if any name is blank the collection is refreshed
            ' first.
            If parameters.Where(Function(itm) String.IsNullOrWhiteSpace(itm.ParName)).Count > 0 Then
                parameters.Refresh()
            End If
            For Each param In parameters
                ' Parameters without a type get no control and are left out of the result.
                If param.ParameterType Is Nothing Then Continue For
                Dim pc As ParamControls = CreateParamControls(param, paramControl)
                ' CreateParamControls returns a default ParamControls with a Nothing InputControl
                ' for an unhandled ParType, so such parameters are skipped here.
                If pc.InputControl IsNot Nothing Then
                    ' Dictionary.Add throws if two parameters share a ParName.
                    ret.Add(param.ParName, pc)
                End If
            Next
        Catch ex As Exception
            ' Rethrows with the original stack trace; the Try adds no handling of its own.
            Throw
        End Try
        Return ret
    End Function


    ''' <summary>
    ''' Builds a styled Label and a matching input control for one parameter, picked by ParType.
    ''' Styles are resource references, so they resolve from the surrounding resources once the
    ''' control is placed in the visual tree.
    ''' </summary>
    Friend Function CreateParamControls(ByVal param As Parameter, ByVal paramControl As ReportParameterControl) As ParamControls
        If param Is Nothing Then Throw New ArgumentNullException(NameOf(param))
        ' Callers receive a default structure, with every field Nothing, when no ParType branch
        ' below matches.
        If param.ParameterType Is Nothing Then Return Nothing
        Dim ret As New ParamControls


        ' Table combos bind to the rows of a DataTable through columns named DisplayMember and
        ' ValueMember. Manual combos bind to ParameterDetails items through DisplayName and
        ' DetSelectionVal.
        If param.ParameterType.ParType = ParType.ManualComboBox OrElse
            param.ParameterType.ParType = ParType.TableComboBox Then
            Dim label As New Controls.Label
            label.Content = param.DisplayName
            label.SetResourceReference(FrameworkElement.StyleProperty, "AtRptLabelStyle")
            Dim inputControl As New Controls.ComboBox()
            inputControl.SetResourceReference(FrameworkElement.StyleProperty, "AtRptComboBoxStyle")
            inputControl.Name = param.ParName
            If param.ParameterType.ParType = ParType.TableComboBox Then
                inputControl.DisplayMemberPath = "DisplayMember"
                inputControl.SelectedValuePath = "ValueMember"
                Dim _dt As DataTable = param.GetItemsSource()

                If _dt IsNot Nothing Then
                    inputControl.ItemsSource = _dt.DefaultView
                    ' The first item is preselected so the combo starts with a value. The default
                    ' value set below then overrides this selection when one resolves.
                    If inputControl.Items.Count > 0 Then
                        inputControl.SelectedItem = inputControl.Items(0)
                    End If
                End If
            Else
                inputControl.DisplayMemberPath = "DisplayName"
                inputControl.SelectedValuePath = "DetSelectionVal"
                inputControl.ItemsSource = param.ParameterDetails
                If inputControl.Items.Count > 0 Then
                    inputControl.SelectedItem = inputControl.Items(0)
                End If
            End If

            ' The default is applied after ItemsSource so SelectedValue can be matched against the
            ' loaded items.
            Dim defValue = param.GetParamDefaultValue()
            If defValue IsNot Nothing Then
                inputControl.SelectedValue = defValue
            End If
            ret = New ParamControls(label, inputControl, GetType(Controls.ComboBox), param.ParCrType)
        ElseIf param.ParameterType.ParType = ParType.Textbox Then
            Dim label As New Controls.Label
            label.Content = param.DisplayName
            label.SetResourceReference(FrameworkElement.StyleProperty, "AtRptLabelStyle")
            Dim inputControl As New Controls.TextBox()
            inputControl.Name = param.ParName
            inputControl.SetResourceReference(FrameworkElement.StyleProperty, "AtRptTextboxStyle")
            Dim defValue = param.GetParamDefaultValue()
            If defValue IsNot Nothing Then
                inputControl.Text = defValue.ToString
            End If
            ret = New ParamControls(label, inputControl, GetType(Controls.TextBox), param.ParCrType)
        ElseIf param.ParameterType.ParType = ParType.Datepicker Then
            Dim label As New Controls.Label
            label.Content = param.DisplayName
            label.SetResourceReference(FrameworkElement.StyleProperty, "AtRptLabelStyle")
            Dim inputControl As New Controls.DatePicker()
            inputControl.Name = param.ParName
            inputControl.SetResourceReference(FrameworkElement.StyleProperty, "AtRptDatepickerStyle")
            Dim defValue = param.GetParamDefaultValue()
            If defValue IsNot Nothing Then
                ' The default from GetParamDefaultValue is already converted to the parameter's
                ' type, and CDate turns it into the picker's date.
                inputControl.SelectedDate = CDate(defValue)
            End If
            ret = New ParamControls(label, inputControl, GetType(Controls.DatePicker), param.ParCrType)
        ElseIf param.ParameterType.ParType = ParType.Checkbox Then
            Dim label As New Controls.Label
            label.Content = param.DisplayName
            label.SetResourceReference(FrameworkElement.StyleProperty, "AtRptLabelStyle")
            Dim inputControl As New Controls.CheckBox()
            inputControl.Name = param.ParName
            inputControl.SetResourceReference(FrameworkElement.StyleProperty, "AtRptCheckboxStyle")

            Dim defValue = param.GetParamDefaultValue()
            If defValue IsNot Nothing Then
                ' CBool turns the converted default into the checkbox state.
                inputControl.IsChecked = CBool(defValue)
            End If
            ret = New ParamControls(label, inputControl, GetType(Controls.CheckBox), param.ParCrType)
        ElseIf param.ParameterType.ParType = ParType.ChkManualComboBox OrElse
            param.ParameterType.ParType = ParType.ChkTableComboBox Then
            ' Checkbox combo variant. It fills items the same way as the plain combo branch, and
            ' also sets IsSelectionActive, which decides whether GetValue returns the selection or
            ' a sentinel.
            Dim label As New Controls.Label
            label.Content = param.DisplayName
            label.SetResourceReference(FrameworkElement.StyleProperty, "AtRptLabelStyle")
            Dim inputControl As New ComboBoxWithCheckBoxControl()
            inputControl.SetResourceReference(FrameworkElement.StyleProperty, "AtRptChkComboBoxStyle")
            inputControl.Name = param.ParName
            If param.ParameterType.ParType = ParType.ChkTableComboBox Then
                inputControl.DisplayMemberPath = "DisplayMember"
                inputControl.SelectedValuePath = "ValueMember"
                Dim _dt As DataTable = param.GetItemsSource()
                If _dt IsNot Nothing Then
                    inputControl.ItemsSource = _dt.DefaultView
                    If inputControl.Items.Count > 0 Then
                        inputControl.SelectedItem = inputControl.Items(0)
                    End If
                End If
            Else
                inputControl.DisplayMemberPath = "DisplayName"
                inputControl.SelectedValuePath = "DetSelectionVal"
                inputControl.ItemsSource = param.ParameterDetails
                If inputControl.Items.Count > 0 Then
                    inputControl.SelectedItem = inputControl.Items(0)
                End If
            End If
            ' The tick state is set before the default value is applied. A ParDefVal of "true"
            ' ticks the box without presetting a value.
            inputControl.IsSelectionActive = GetParamIsSelectionActive(param)
            Dim defValue = param.GetParamDefaultValue()
            If defValue IsNot Nothing Then
                inputControl.SelectedValue = defValue
            End If
            ret = New ParamControls(label, inputControl, GetType(ComboBoxWithCheckBoxControl), param.ParCrType)
        ElseIf param.ParameterType.ParType = ParType.ChkTextbox Then
            Dim label As New Controls.Label
            label.Content = param.DisplayName
            label.SetResourceReference(FrameworkElement.StyleProperty, "AtRptLabelStyle")
            Dim inputControl As New TextBoxWithCheckBoxControl()
            inputControl.Name = param.ParName
            inputControl.SetResourceReference(FrameworkElement.StyleProperty, "AtRptChkTextboxStyle")
            ' As with the combo, the tick reflects whether a default exists or ParDefVal is
            ' "true".
            inputControl.IsSelectionActive = GetParamIsSelectionActive(param)
            Dim defValue = param.GetParamDefaultValue()
            If defValue IsNot Nothing Then
                inputControl.Text = defValue.ToString
            End If
            ret = New ParamControls(label, inputControl, GetType(TextBoxWithCheckBoxControl), param.ParCrType)
        ElseIf param.ParameterType.ParType = ParType.ChkDatepicker Then
            Dim label As New Controls.Label
            label.Content = param.DisplayName
            label.SetResourceReference(FrameworkElement.StyleProperty, "AtRptLabelStyle")
            Dim inputControl As New DatePickerWithCheckBoxControl
            inputControl.Name = param.ParName
            inputControl.SetResourceReference(FrameworkElement.StyleProperty, "AtRptChkDatepickerStyle")
            inputControl.IsSelectionActive = GetParamIsSelectionActive(param)
            Dim defValue = param.GetParamDefaultValue()
            If defValue IsNot Nothing Then
                inputControl.SelectedDate = CDate(defValue)
            End If
            ret = New ParamControls(label, inputControl, GetType(DatePickerWithCheckBoxControl), param.ParCrType)
        End If
        ' ret is a ParamControls built by the matching branch, or the empty one from above if no
        ' branch matched.
        Return ret
    End Function



    ''' <summary>
    ''' Decides the initial tick for the checkbox variants, which are ParType values of 7 and
    ''' higher. It returns True when ParDefVal is the literal "true" (any case) or when a typed
    ''' default resolves. Lower ParTypes always get False.
    ''' </summary>
    Friend Function GetParamIsSelectionActive(ByVal param As Parameter) As Boolean
        If param Is Nothing Then Throw New ArgumentNullException(NameOf(param))

        If param.ParameterType IsNot Nothing AndAlso param.ParameterType.ParType >= 7 Then
            If String.Equals(param.ParDefVal, "true", StringComparison.InvariantCultureIgnoreCase) Then Return True
            ' This second test matters because GetParamDefaultValue returns Nothing for "true" on
            ' these types. Reaching it means ParDefVal holds something other than "true".
            If param.GetParamDefaultValue() IsNot Nothing Then Return True
        End If

        Return False

    End Function
    ''' <summary>
    ''' Resolves ParDefVal to a value of the parameter's type, or Nothing. A variable reference is
    ''' looked up in Manager.Variables, and plain text is used as it is. The result then goes
    ''' through TryParseToParamType for ParCrType.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Friend Function GetParamDefaultValue(ByVal param As Parameter) As Object
        If param Is Nothing Then Throw New ArgumentNullException(NameOf(param))
        If param.ParameterType IsNot Nothing Then
            ' For checkbox types, "true" means "ticked with no preset value", so it yields no
            ' default.
            If param.ParameterType.ParType >= 7 Then
                If String.Equals(param.ParDefVal, "true", StringComparison.InvariantCultureIgnoreCase) Then Return Nothing
            End If
        End If

        ' A blank or whitespace ParDefVal means no default.
        If Not String.IsNullOrWhiteSpace(param.ParDefVal) Then
            Dim tmpValue As Object = Nothing
            Dim valueOfDefaultValue As Object
            If param.ParDefVal.IsVariable Then
                If param.Manager.Variables.ContainsKey(param.ParDefVal) Then
                    valueOfDefaultValue = param.Manager.Variables(param.ParDefVal)
                Else
                    ' If the variable is not defined in the manager, there is no default and no
                    ' error is raised.
                    Return Nothing
                End If

            Else
                valueOfDefaultValue = param.ParDefVal
            End If
            ' A value that will not parse as the parameter's type gives Nothing. For example,
            ' "abc" for a number parameter leaves the control without a default.
            If param.ParCrType.TryParseToParamType(valueOfDefaultValue, tmpValue) Then
                Return tmpValue
            Else
                Return Nothing
            End If
        End If
        Return Nothing

    End Function

End Module


''' <summary>
''' Holds one parameter's label and input control together with the control's concrete Type and the
''' value kind. GetValue, Validate and GetMsg branch on that Type.
''' </summary>
Friend Structure ParamControls

    Private _labelControl As Controls.Label
    Private _inputControl As Controls.Control
    Private _type As Type
    ''' <summary>
    ''' Used only by GetDefaultValue to choose which sentinel an unticked checkbox control returns.
    ''' </summary>
    Private _parDataType As ParameterValueKind

    Public Sub New(ByVal label As Controls.Label, ByVal inputCtrl As Controls.Control, ByVal type As Type, parDataType As ParameterValueKind)
        _labelControl = label
        _inputControl = inputCtrl
        _type = type
        _parDataType = parDataType
    End Sub

    Public ReadOnly Property LabelControl As Controls.Label
        Get
            Return _labelControl
        End Get
    End Property

    Public ReadOnly Property InputControl As Controls.Control
        Get
            Return _inputControl
        End Get
    End Property

    Public ReadOnly Property Type As Type
        Get
            Return _type
        End Get
    End Property

    ''' <summary>
    ''' Compares the stored Type exactly, so the value read matches the control kind
    ''' CreateParamControls built. Any other Type returns Nothing.
    ''' </summary>
    Public Function GetValue() As Object
        If Type Is GetType(Controls.TextBox) Then
            Return DirectCast(InputControl, Controls.TextBox).Text
        ElseIf Type Is GetType(Controls.ComboBox) Then
            Return DirectCast(InputControl, Controls.ComboBox).SelectedValue
        ElseIf Type Is GetType(Controls.DatePicker) Then
            Return DirectCast(InputControl, Controls.DatePicker).SelectedDate
        ElseIf Type Is GetType(Controls.CheckBox) Then
            ' IsChecked is a nullable Boolean, so an indeterminate checkbox yields a boxed Nothing
            ' and fails Validate.
            Return DirectCast(InputControl, Controls.CheckBox).IsChecked
        ElseIf Type Is GetType(ComboBoxWithCheckBoxControl) Then
            Dim tmp As ComboBoxWithCheckBoxControl = DirectCast(InputControl, ComboBoxWithCheckBoxControl)
            ' When unticked, the control's own value is ignored and a sentinel for the value kind
            ' is returned. For a number parameter that is DefaultNumber (Integer.MaxValue).
            If tmp.IsSelectionActive Then
                Return tmp.SelectedValue
            Else
                Return GetDefaultValue()
            End If
        ElseIf Type Is GetType(TextBoxWithCheckBoxControl) Then
            Dim tmp As TextBoxWithCheckBoxControl = DirectCast(InputControl, TextBoxWithCheckBoxControl)
            If tmp.IsSelectionActive Then
                Return tmp.Text
            Else
                Return GetDefaultValue()
            End If
        ElseIf Type Is GetType(DatePickerWithCheckBoxControl) Then
            Dim tmp As DatePickerWithCheckBoxControl = DirectCast(InputControl, DatePickerWithCheckBoxControl)
            If tmp.IsSelectionActive Then
                Return tmp.SelectedDate
            Else
                Return GetDefaultValue()
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Shows a warning and moves focus to the control when its value is missing. It returns False
    ''' so the caller can stop.
    ''' </summary>
    Public Function Validate() As Boolean
        Dim val = GetValue()
        ' DBNull is checked as well as Nothing. An unticked checkbox control never fails here,
        ' because GetValue returns a sentinel for it.
        If val Is Nothing OrElse DBNull.Value.Equals(val) Then
            Dim Msg As String = GetMsg()
            InputControl.Focus()
            MessageBox.Show(Msg, RptSrvUIStrings.MsgTitleInputIsMissing, MessageBoxButton.OK, MessageBoxImage.Warning)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Picks the message text by control kind: enter a value, select an entry, or enter a date. The
    ''' label's content is filled into the message.
    ''' </summary>
    Private Function GetMsg() As String
        If Type Is GetType(Controls.TextBox) Then
            Return String.Format(RptSrvUIStrings.MsgTxtEnterValueForParam, LabelControl.Content)
        ElseIf Type Is GetType(Controls.ComboBox) Then
            Return String.Format(RptSrvUIStrings.MsgTxtSelectEntryForParam, LabelControl.Content)
        ElseIf Type Is GetType(Controls.DatePicker) Then
            Return String.Format(RptSrvUIStrings.MsgTxtEnterDateForParam, LabelControl.Content)
        ElseIf Type Is GetType(ComboBoxWithCheckBoxControl) Then
            Return String.Format(RptSrvUIStrings.MsgTxtSelectEntryForParam, LabelControl.Content)
        ElseIf Type Is GetType(TextBoxWithCheckBoxControl) Then
            Return String.Format(RptSrvUIStrings.MsgTxtEnterValueForParam, LabelControl.Content)
        ElseIf Type Is GetType(DatePickerWithCheckBoxControl) Then
            Return String.Format(RptSrvUIStrings.MsgTxtEnterDateForParam, LabelControl.Content)
        End If
        ' A plain CheckBox, or any other type, falls back to the "enter a value" message.
        Return String.Format(RptSrvUIStrings.MsgTxtEnterValueForParam, LabelControl.Content)
    End Function


    ''' <summary>
    ''' Maps the value kind to its sentinel. Boolean gives False, the date and time kinds give
    ''' DefaultDate, number and currency give DefaultNumber, and every other kind, such as a string,
    ''' gives DefaultText.
    ''' </summary>
    Private Function GetDefaultValue() As Object
        Select Case _parDataType
            Case ParameterValueKind.BooleanParameter
                Return False
            Case ParameterValueKind.DateParameter, ParameterValueKind.DateTimeParameter, ParameterValueKind.TimeParameter
                Return ParameterExtensions.DefaultDate
            Case ParameterValueKind.NumberParameter, ParameterValueKind.CurrencyParameter
                Return ParameterExtensions.DefaultNumber
            Case Else
                Return ParameterExtensions.DefaultText
        End Select
    End Function

End Structure
