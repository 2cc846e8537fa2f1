' Lets the Windows Forms designer show a Version value as text, build one from typed text, and
' edit it in a modal dialog. ConverterVersion turns a Version into its ToString text and turns a
' string back into a new Version. EditorVersion gets the editor service from the provider, opens a
' DialogVersion filled with the current value, and keeps the dialog's value only when the dialog
' returns OK.
Imports System.ComponentModel
Imports System.Security

''' <summary>
'''     Converter, um <see cref="Version"/> konvertieren zu können.
''' </summary>
Friend Class ConverterVersion
    Inherits ExpandableObjectConverter
    Overloads Overrides Function CanConvertTo(ByVal context As ITypeDescriptorContext, ByVal destinationType As Type) As Boolean
        If destinationType Is GetType(Version) Then
            Return True
        End If
        Return MyBase.CanConvertTo(context, destinationType)
    End Function

    Overloads Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As Type) As Object
        ' A Version becomes its ToString text; every other combination falls through to the base
        ' converter.
        If destinationType Is GetType(String) AndAlso TypeOf value Is Version Then
            Return CType(value, Version).ToString()
        End If
        ' Converting a Version to Version returns the same object unchanged.
        If destinationType Is GetType(Version) AndAlso TypeOf value Is Version Then
            Return value
        End If
        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function

    Overloads Overrides Function CanConvertFrom(ByVal context As ITypeDescriptorContext, ByVal sourceType As Type) As Boolean
        If sourceType Is GetType(String) Then
            Return True
        End If
        Return MyBase.CanConvertFrom(context, sourceType)
    End Function

    Overloads Overrides Function ConvertFrom(ByVal context As ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
        If TypeOf value Is String Then
            ' Empty or whitespace-only text, such as "  ", gives a default-constructed Version
            ' instead of an error.
            If value Is Nothing OrElse String.IsNullOrWhiteSpace(CStr(value)) Then
                Return New Version()
            Else
                Try
                    Dim strValue As String = CStr(value)

                    Dim ver As New Version(strValue)

                    ' EndEdit is called on the newly built instance before it is handed back.
                    ver.EndEdit()

                    Return ver
                Catch ex As Exception
                    ' Any failure while building is rethrown as an ArgumentException for "value",
                    ' with the original message added after a line break.
                    Throw New ArgumentException(""""c & CStr(value) & """ kann nicht in den Typ ""Version"" konvertiert werden." & vbCrLf & "Error:" & vbCrLf & ex.Message, "value")
                End Try
            End If
        End If

        ' Input that is not a string goes to the base converter.
        Return MyBase.ConvertFrom(context, culture, value)
    End Function

End Class

<SecuritySafeCritical()> _
Friend Class EditorVersion
    Inherits System.Drawing.Design.UITypeEditor

    <SecuritySafeCritical()> _
    Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As System.IServiceProvider, ByVal value As Object) As Object
        ' Only a Version with a provider is edited here; anything else goes to the base editor.
        If TypeOf value Is Version AndAlso provider IsNot Nothing Then
            Dim svc As System.Windows.Forms.Design.IWindowsFormsEditorService = DirectCast(provider.GetService(GetType(System.Windows.Forms.Design.IWindowsFormsEditorService)), System.Windows.Forms.Design.IWindowsFormsEditorService)

            ' Without an editor service, the incoming value is returned unchanged.
            If svc IsNot Nothing Then
                Using dlg As DialogVersion = New DialogVersion()
                    dlg.Version = CType(value, Version)

                    ' Any result other than OK keeps the original value, and the Using block
                    ' disposes the dialog either way.
                    If svc.ShowDialog(dlg) = System.Windows.Forms.DialogResult.OK Then
                        value = dlg.Version
                    End If
                End Using
            End If

            Return value
        End If
        Return MyBase.EditValue(context, provider, value)
    End Function

    <SecuritySafeCritical()> _
    Overrides Function GetEditStyle(ByVal context As System.ComponentModel.ITypeDescriptorContext) As System.Drawing.Design.UITypeEditorEditStyle
        ' Modal style makes the property grid show an ellipsis button that calls EditValue.
        Return System.Drawing.Design.UITypeEditorEditStyle.Modal
    End Function

End Class
