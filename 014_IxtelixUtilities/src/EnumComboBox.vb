' Fills a combo box with one entry per enum field, found by reflection, labelled through a format
' string, and uses the field's value as the item value. Setting EnumType or changing LabelFormat
' rebuilds the list through FillList, which rebinds the data source and selects the first entry.
' Fields marked Browsable(False) are left out.
Imports System.Reflection
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Drawing.Design
Imports Ixtelix.Core


Public Class EnumComboBox
    Inherits ComboBox

    Private _type As Type
    Private _lblFormat As String = "{0}"

    Private ReadOnly enumList As New List(Of CboItem)

    <Description("Type of enumeration to edit - cannot be set in design mode!")> _
    <Category("Daten")> <Browsable(False)>
    Public Property EnumType() As Type
        Get
            Return _type
        End Get
        Set(ByVal value As Type)
            _type = value
            FillList()
        End Set
    End Property

    <Category("Layout")> <Description("Format of checkbox or radiobutton label. Use {0} for name of field and {1} for its description (added by DescriptionAttribute) or {2} for its DisplayName (added by DisplayNameAttribute).")> <DefaultValue("{0}")> _
    Public Property LabelFormat() As String
        Get
            Return _lblFormat
        End Get
        Set(ByVal value As String)
            ' Rebuilds only on a real change. If EnumType is not set yet, FillList returns at once
            ' and the format is applied when the type is assigned.
            If _lblFormat <> value Then
                _lblFormat = value
                FillList()
            End If
        End Set
    End Property

    Private Sub FillList()
        If _type Is Nothing Then
            Return
        End If
        enumList.Clear()
        ' GetFields also returns the enum's instance value field, which has a special name and is
        ' skipped below. The remaining fields are static, so the argument given to GetValue is
        ' ignored.
        For Each field As FieldInfo In _type.GetFields()
            If field.IsSpecialName Then
                Continue For
            End If

            Dim attrs() As Object = field.GetCustomAttributes(GetType(BrowsableAttribute), False)
            If attrs.Length > 0 AndAlso DirectCast(attrs(0), BrowsableAttribute).Browsable = False Then
                Continue For
            End If

            Dim description As String = ""
            attrs = field.GetCustomAttributes(GetType(DescriptionAttribute), False)
            If attrs.Length > 0 Then
                description = DirectCast(attrs(0), DescriptionAttribute).Description
            End If
            Dim displayName As String = ""
            attrs = field.GetCustomAttributes(GetType(DisplayNameAttribute), False)
            If attrs.Length > 0 Then
                displayName = DirectCast(attrs(0), DisplayNameAttribute).DisplayName
            End If

            ' A missing attribute gives an empty string. For example, format "{0} ({1})" on field
            ' Red with Description "Bright" yields "Red (Bright)".
            Dim label As String = String.Format(_lblFormat, field.Name, description, displayName)

            enumList.Add(New CboItem(field.GetValue(0), label))
        Next field

        ' Clearing first makes the control rebind, even though the same list object is assigned
        ' again.
        DataSource = Nothing
        DataSource = enumList
        DisplayMember = "Name"
        ValueMember = "Value"
        CreateControl()

        If enumList.Count > 0 Then
            SelectedValue = enumList(0).Value
        End If
    End Sub

End Class
