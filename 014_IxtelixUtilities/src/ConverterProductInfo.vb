Imports System.ComponentModel
Imports System.Security

''' <summary>
''' Converter that shows a <see cref="ProductInfo"/> by its title and expands its properties in the
''' property grid.
''' </summary>
Friend Class ConverterProductInfo
    Inherits ExpandableObjectConverter

    ''' <summary>
    ''' Only ProductInfo is added as a target type here. String and every other target are answered
    ''' by the ExpandableObjectConverter base, which is what lets the grid expand the value into its
    ''' sub-properties.
    ''' </summary>
    Overloads Overrides Function CanConvertTo(ByVal context As ITypeDescriptorContext, ByVal destinationType As Type) As Boolean
        If destinationType Is GetType(ProductInfo) Then
            Return True
        End If
        Return MyBase.CanConvertTo(context, destinationType)
    End Function

    Overloads Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As Type) As Object
        ' As text, a ProductInfo shows its Title, so the grid row displays the title rather than
        ' the base converter's ToString result.
        If destinationType Is GetType(String) AndAlso TypeOf value Is ProductInfo Then
            Return CType(value, ProductInfo).Title
        End If
        ' Converting to ProductInfo returns the very same instance, so edits through the result
        ' reach the original object.
        If destinationType Is GetType(ProductInfo) AndAlso TypeOf value Is ProductInfo Then
            Return value
        End If
        ' All other value/target pairs go to the base converter, which throws
        ' NotSupportedException for pairs it cannot handle.
        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function

End Class

''' <summary>
''' Property-grid editor that edits a ProductInfo in a drop-down ControlProductInfo.
''' </summary>
<SecuritySafeCritical()> _
Friend Class EditorProductInfo
    Inherits System.Drawing.Design.UITypeEditor

    <SecuritySafeCritical()> _
    Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As System.IServiceProvider, ByVal value As Object) As Object
        ' Without a ProductInfo or a service provider, nothing is edited and the base editor
        ' returns the value unchanged.
        If TypeOf value Is ProductInfo AndAlso provider IsNot Nothing Then
            Dim svc As System.Windows.Forms.Design.IWindowsFormsEditorService = DirectCast(provider.GetService(GetType(System.Windows.Forms.Design.IWindowsFormsEditorService)), System.Windows.Forms.Design.IWindowsFormsEditorService)

            ' The control edits the instance itself through its bindings.
            If svc IsNot Nothing Then
                Using ctl As ControlProductInfo = New ControlProductInfo()
                    ctl.ProductInfo = CType(value, ProductInfo)
                    ' DropDownControl blocks until the drop-down closes, so the Using block
                    ' disposes the control only after the user is done.
                    svc.DropDownControl(ctl)
                End Using
            End If

            ' The same reference comes back, because the instance was changed in place rather than
            ' replaced.
            Return value
        End If
        Return MyBase.EditValue(context, provider, value)
    End Function

    <SecuritySafeCritical()> _
    Overrides Function GetEditStyle(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
        ' DropDown makes the grid show an arrow button on the row, and clicking it calls
        ' EditValue.
        Return System.Drawing.Design.UITypeEditorEditStyle.DropDown
    End Function

End Class
