Imports System
Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Linq
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Data

''' <summary>
''' Visual Basic extension methods have to live in a Module. Each lookup has three overloads, taking
''' a PropertyDescriptor, a PropertyInfo or a Type, and each throws ArgumentNullException when the
''' receiver is Nothing. When an attribute is missing the defaults differ by lookup: editable gives
''' True, required and searchable give False, order gives -1, and strings give Nothing.
''' </summary>
Public Module MetaDataHelperExtensions

#Region "extensions"

#Region "PropertyDescriptoe"


    ''' <summary>
    ''' Attempts to get the displayAttribute from the type 
    ''' which may be cached on the metadata property
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetDisplayAttribute(ByVal propertyDescriptor As PropertyDescriptor) As DisplayAttribute
        If (propertyDescriptor Is Nothing) Then
            Throw New ArgumentNullException("propertyDescriptor")
        End If

            ' The AttributeCollection type indexer also matches attributes derived from the
            ' requested type. The PropertyInfo overloads go through GetCustomAttribute below,
            ' which matches only the exact type, so the two overloads can disagree for a derived
            ' attribute.
            Return TryCast(propertyDescriptor.Attributes(GetType(DisplayAttribute)), DisplayAttribute)
    End Function

    ''' <summary>
    ''' Is the field editable via the DataGrid
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function IsEditable(ByVal propertyDescriptor As PropertyDescriptor) As Boolean
        If (propertyDescriptor Is Nothing) Then
            Throw New ArgumentNullException("propertyDescriptor")
        End If

            Dim EditableAttribute As EditableAttribute = TryCast(propertyDescriptor.Attributes(GetType(EditableAttribute)), EditableAttribute)

            ' No Editable attribute means the field can be edited. Only an explicit
            ' Editable(False) turns editing off.
            If EditableAttribute Is Nothing Then
                Return True
            Else
                Return EditableAttribute.AllowEdit
            End If

    End Function

    ''' <summary>
    ''' Is the field required by validation 
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function IsRequired(ByVal propertyDescriptor As PropertyDescriptor) As Boolean
        If (propertyDescriptor Is Nothing) Then
            Throw New ArgumentNullException("propertyDescriptor")
        End If

        ' Only the presence of Required counts here. Its AllowEmptyStrings and message settings
        ' are never read.
        If TryCast(propertyDescriptor.Attributes(GetType(RequiredAttribute)), RequiredAttribute) Is Nothing Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Gets the displayorder from the 
    ''' the display attribute
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetDisplayOrder(ByVal propertyDescriptor As PropertyDescriptor) As Integer
        If (propertyDescriptor Is Nothing) Then
            Throw New ArgumentNullException("propertyDescriptor")
        End If

            Dim displayAttribute = TryCast(propertyDescriptor.Attributes(GetType(DisplayAttribute)), DisplayAttribute)
            If displayAttribute Is Nothing Then
                Return -1
            End If

            ' DisplayAttribute.Order throws InvalidOperationException when Order was never set.
            ' GetOrder() is checked first so that case returns -1 without reaching the getter, and
            ' the Try is a second guard.
            Try
            ' A result of -1 means no order was given. An explicit Order of -1 returns the same
            ' value, so the two cases cannot be told apart.
            If displayAttribute.GetOrder().HasValue = True Then
                Return displayAttribute.Order
            End If
            Catch ex As Exception
                Return -1
            End Try

        Return -1
    End Function

    ''' <summary>
    ''' Gets the "AutoGenerateField" from the 
    ''' the display attribute
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetDisplayAutoGenerateField(ByVal propertyDescriptor As PropertyDescriptor) As Boolean
        If (propertyDescriptor Is Nothing) Then
            Throw New ArgumentNullException("propertyDescriptor")
        End If

            Dim displayAttribute = TryCast(propertyDescriptor.Attributes(GetType(DisplayAttribute)), DisplayAttribute)
            If displayAttribute Is Nothing Then
                Return False
            End If

            ' AutoGenerateField throws when it was never set on the attribute. The catch turns
            ' that into False, so an unset value reads the same as an explicit False.
            Try
            Return displayAttribute.AutoGenerateField
            Catch ex As Exception
                Return False
            End Try

    End Function

    ''' <summary>
    ''' Gets the "AutoGenerateFilter" from the 
    ''' the display attribute
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetDisplayAutoGenerateFilter(ByVal propertyDescriptor As PropertyDescriptor) As Boolean
        If (propertyDescriptor Is Nothing) Then
            Throw New ArgumentNullException("propertyDescriptor")
        End If
            Dim displayAttribute = TryCast(propertyDescriptor.Attributes(GetType(DisplayAttribute)), DisplayAttribute)
            If displayAttribute Is Nothing Then
                Return False
            End If

            ' AutoGenerateFilter throws when unset, the same as AutoGenerateField. An unset value
            ' therefore comes back as False.
            Try
                Return displayAttribute.AutoGenerateFilter
            Catch ex As Exception
                Return False
            End Try
    End Function

    ''' <summary>
    ''' Attempts to get the EntityMemberAttribute from the type 
    ''' which may be cached on the metadata property
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetEntityMemberMetadataAttribute(ByVal propertyDescriptor As PropertyDescriptor) As EntityMemberMetadataAttribute
        If (propertyDescriptor Is Nothing) Then
            Throw New ArgumentNullException("propertyDescriptor")
        End If

            Dim attrib = TryCast(propertyDescriptor.Attributes(GetType(EntityMemberMetadataAttribute)), EntityMemberMetadataAttribute)

            If attrib Is Nothing Then
                Return Nothing
            Else
                Return attrib
            End If
    End Function

    ''' <summary>
    ''' Gets if the field is searchable if not disbled (noSearch) via the 
    ''' entity memeter metadata attribute
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetIsSearchable(ByVal propertyDescriptor As PropertyDescriptor) As Boolean
        If (propertyDescriptor Is Nothing) Then
            Throw New ArgumentNullException("propertyDescriptor")
        End If

        Dim attrib As EntityMemberMetadataAttribute = GetEntityMemberMetadataAttribute(propertyDescriptor)
            ' Searchable is opt-in. Without an EntityMemberMetadata attribute the field is not
            ' searchable, and with one it is searchable unless NoSearch is set.
            If attrib IsNot Nothing Then
                Return Not attrib.NoSearch
            Else
                Return False
            End If
    End Function

    ''' <summary>
    ''' Gets if the field is a foreign key (no edit) if not disbled (noSearch) via the 
    ''' entity memeter metadata attribute
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetIsForeignKey(ByVal propertyDescriptor As PropertyDescriptor) As Boolean
        If (propertyDescriptor Is Nothing) Then
            Throw New ArgumentNullException("propertyDescriptor")
        End If

        Dim attrib As EntityMemberMetadataAttribute = GetEntityMemberMetadataAttribute(propertyDescriptor)
            If attrib IsNot Nothing Then
                Return attrib.IsForeignKey
            Else
                Return False
            End If
    End Function

    ''' <summary>
    ''' Gets the field name if there was a fieldName
    ''' specified (probably not required) via the 
    ''' entity memeter metadata attribute
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetFieldName(ByVal propertyDescriptor As PropertyDescriptor) As String
        If (propertyDescriptor Is Nothing) Then
            Throw New ArgumentNullException("propertyDescriptor")
        End If

        Dim attrib As EntityMemberMetadataAttribute = GetEntityMemberMetadataAttribute(propertyDescriptor)
            If attrib IsNot Nothing Then
                Return attrib.FieldName
            Else
                Return Nothing
            End If
    End Function

    ''' <summary>
    ''' Gets the formate for number/datetime fields
    ''' specified (probably not required) via the 
    ''' entity memeter metadata attribute
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetFormat(ByVal propertyDescriptor As PropertyDescriptor) As String
        If (propertyDescriptor Is Nothing) Then
            Throw New ArgumentNullException("propertyDescriptor")
        End If

        Dim attrib As EntityMemberMetadataAttribute = GetEntityMemberMetadataAttribute(propertyDescriptor)
            If attrib IsNot Nothing Then
                Return attrib.Format
            Else
                Return Nothing
            End If
    End Function

    ''' <summary>
    ''' Gets if the field is rich text (or normally a string) via the 
    ''' entity memeter metadata attribute
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetIsRtfText(ByVal propertyDescriptor As PropertyDescriptor) As Boolean
        If (propertyDescriptor Is Nothing) Then
            Throw New ArgumentNullException("propertyDescriptor")
        End If

        Dim attrib As EntityMemberMetadataAttribute = GetEntityMemberMetadataAttribute(propertyDescriptor)
            If attrib IsNot Nothing Then
                Return attrib.IsRtfText
            Else
                Return False
            End If
    End Function

    ''' <summary>
    ''' Attempts to get the EntityClassMetadataAttribute from the type 
    ''' which may be cached on the ClassMetadata property
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetEntityClassMetadataAttribute(ByVal propertyDescriptor As PropertyDescriptor) As EntityClassMetadataAttribute
        If (propertyDescriptor Is Nothing) Then
            Throw New ArgumentNullException("propertyDescriptor")
        End If
        Dim attrib = TryCast(propertyDescriptor.Attributes(GetType(EntityClassMetadataAttribute)), EntityClassMetadataAttribute)

            If attrib Is Nothing Then
                Return Nothing
            Else
                Return attrib
            End If
    End Function

    ''' <summary>
    ''' Attempts to get the db table name specified
    ''' on the EntityClassMetadataAttribute via the
    ''' Metadata propery
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetDBTableName(ByVal propertyDescriptor As PropertyDescriptor) As String
        If (propertyDescriptor Is Nothing) Then
            Throw New ArgumentNullException("propertyDescriptor")
        End If

        Dim attrib As EntityClassMetadataAttribute = GetEntityClassMetadataAttribute(propertyDescriptor)
            If attrib IsNot Nothing Then
                Return attrib.TableName
            Else
                Return Nothing
            End If
    End Function

    ''' <summary>
    ''' Attempts to get the datatable name specified
    ''' on the EntityClassMetadataAttribute via the
    ''' Metadata propery
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetDataTableName(ByVal propertyDescriptor As PropertyDescriptor) As String
        If (propertyDescriptor Is Nothing) Then
            Throw New ArgumentNullException("propertyDescriptor")
        End If

        Dim attrib As EntityClassMetadataAttribute = GetEntityClassMetadataAttribute(propertyDescriptor)
            If attrib IsNot Nothing Then
                Return attrib.DataTableName
            Else
                Return Nothing
            End If
    End Function

    ''' <summary>
    ''' Attempts to get the ConflictOption specified
    ''' on the EntityClassMetadataAttribute via the
    ''' Metadata propery
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetConflictOption(ByVal propertyDescriptor As PropertyDescriptor) As ConflictOption
        If (propertyDescriptor Is Nothing) Then
            Throw New ArgumentNullException("propertyDescriptor")
        End If

        ' With no attribute, Nothing becomes the enum's zero value. ConflictOption defines no
        ' member for 0, since CompareAllSearchableValues, CompareRowVersion and OverwriteChanges
        ' are 1, 2 and 3. A result of 0 therefore marks a missing attribute, not a real option.
        Dim attrib As EntityClassMetadataAttribute = GetEntityClassMetadataAttribute(propertyDescriptor)
            If attrib IsNot Nothing Then
                Return attrib.ConflictOption
            Else
                Return Nothing
            End If
    End Function

    ''' <summary>
    ''' Attempts to get whether filtering should
    ''' be done on the client or server.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetFilteringOnServer(ByVal propertyDescriptor As PropertyDescriptor) As Boolean
        If (propertyDescriptor Is Nothing) Then
            Throw New ArgumentNullException("propertyDescriptor")
        End If

        ' Filtering stays on the client unless the class attribute sets FilteringOnServer.
        Dim attrib As EntityClassMetadataAttribute = GetEntityClassMetadataAttribute(propertyDescriptor)
            If attrib IsNot Nothing Then
                Return attrib.FilteringOnServer
            Else
                Return False
            End If
    End Function

    ''' <summary>
    ''' Attempts to get the comma seperated string of the default sort
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetDefaultSort(ByVal propertyDescriptor As PropertyDescriptor) As String
        If (propertyDescriptor Is Nothing) Then
            Throw New ArgumentNullException("propertyDescriptor")
        End If

        Dim attrib As EntityClassMetadataAttribute = GetEntityClassMetadataAttribute(propertyDescriptor)
            If attrib IsNot Nothing Then
                Return attrib.DefaultSort
            Else
                Return Nothing
            End If
    End Function

#End Region


#Region "PropertyInfo"
    ''' <summary>
    ''' Attempts to get the displayAttribute from the type 
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetDisplayAttribute(ByVal propertyInfo As PropertyInfo) As DisplayAttribute
        If (propertyInfo Is Nothing) Then
            Throw New ArgumentNullException("propertyInfo")
        End If

        ' All PropertyInfo overloads read attributes through GetCustomAttribute below. That helper
        ' matches only the exact attribute type and returns the first one found.
        Return GetCustomAttribute(Of DisplayAttribute)(propertyInfo)
    End Function

    ''' <summary>
    ''' Is the field editable via the DataGrid
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function IsEditable(ByVal propertyInfo As PropertyInfo) As Boolean
        If (propertyInfo Is Nothing) Then
            Throw New ArgumentNullException("propertyInfo")
        End If

        Dim EditableAttribute As EditableAttribute = GetCustomAttribute(Of EditableAttribute)(propertyInfo)

            ' This is the same default as the PropertyDescriptor overload: a missing Editable
            ' attribute means editable.
            If EditableAttribute Is Nothing Then
                Return True
            Else
                Return EditableAttribute.AllowEdit
            End If

    End Function

    ''' <summary>
    ''' Is the field required by validation 
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function IsRequired(ByVal propertyInfo As PropertyInfo) As Boolean
        If (propertyInfo Is Nothing) Then
            Throw New ArgumentNullException("propertyInfo")
        End If

        If GetCustomAttribute(Of RequiredAttribute)(propertyInfo) Is Nothing Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Gets the displayorder from the 
    ''' the display attribute
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetDisplayOrder(ByVal propertyInfo As PropertyInfo) As Integer
        If (propertyInfo Is Nothing) Then
            Throw New ArgumentNullException("propertyInfo")
        End If

        ' Unlike the PropertyDescriptor overload, GetOrder() is not checked here.
        Dim displayAttribute As DisplayAttribute = GetCustomAttribute(Of DisplayAttribute)(propertyInfo)
            If displayAttribute Is Nothing Then
                Return -1
            End If

            ' Order throws when it was never set. The catch maps that case, like a missing
            ' attribute, to -1.
            Try
            Return displayAttribute.Order
            Catch ex As Exception
                Return -1
            End Try

    End Function


    ''' <summary>
    ''' Gets the "AutoGenerateField" from the 
    ''' the display attribute
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetDisplayAutoGenerateField(ByVal propertyInfo As PropertyInfo) As Boolean
        If (propertyInfo Is Nothing) Then
            Throw New ArgumentNullException("propertyInfo")
        End If

        Dim displayAttribute As DisplayAttribute = GetCustomAttribute(Of DisplayAttribute)(propertyInfo)
            If displayAttribute Is Nothing Then
                Return False
            End If

            ' An AutoGenerateField that was never set throws, and the catch makes it False.
            Try
            Return displayAttribute.AutoGenerateField
            Catch ex As Exception
                Return False
            End Try

    End Function

    ''' <summary>
    ''' Gets the "AutoGenerateFilter" from the 
    ''' the display attribute
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetDisplayAutoGenerateFilter(ByVal propertyInfo As PropertyInfo) As Boolean
        If (propertyInfo Is Nothing) Then
            Throw New ArgumentNullException("propertyInfo")
        End If

        Dim displayAttribute As DisplayAttribute = GetCustomAttribute(Of DisplayAttribute)(propertyInfo)
            If displayAttribute Is Nothing Then
                Return False
            End If

            ' An AutoGenerateFilter that was never set throws, and the catch makes it False.
            Try
            Return displayAttribute.AutoGenerateFilter
            Catch ex As Exception
                Return False
            End Try
    End Function

    ''' <summary>
    ''' Attempts to get the EntityMemberAttribute from the type 
    ''' which may be cached on the metadata property
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetEntityMemberMetadataAttribute(ByVal propertyInfo As PropertyInfo) As EntityMemberMetadataAttribute
        If (propertyInfo Is Nothing) Then
            Throw New ArgumentNullException("propertyInfo")
        End If

        Return GetCustomAttribute(Of EntityMemberMetadataAttribute)(propertyInfo)

    End Function

    ''' <summary>
    ''' Gets if the field is searchable if not disbled (noSearch) via the 
    ''' entity memeter metadata attribute
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetIsSearchable(ByVal propertyInfo As PropertyInfo) As Boolean
        If (propertyInfo Is Nothing) Then
            Throw New ArgumentNullException("propertyInfo")
        End If

        Dim attrib As EntityMemberMetadataAttribute = GetEntityMemberMetadataAttribute(propertyInfo)
            If attrib IsNot Nothing Then
                Return Not attrib.NoSearch
            Else
                Return False
            End If
    End Function

    ''' <summary>
    ''' Gets if the field is a foreign key (no edit) if not disbled (noSearch) via the 
    ''' entity memeter metadata attribute
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetIsForeignKey(ByVal propertyInfo As PropertyInfo) As Boolean
        If (propertyInfo Is Nothing) Then
            Throw New ArgumentNullException("propertyInfo")
        End If

        Dim attrib As EntityMemberMetadataAttribute = GetEntityMemberMetadataAttribute(propertyInfo)
            If attrib IsNot Nothing Then
                Return attrib.IsForeignKey
            Else
                Return False
            End If
    End Function

    ''' <summary>
    ''' Gets the field name if there was a fieldName
    ''' specified (probably not required) via the 
    ''' entity memeter metadata attribute
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetFieldName(ByVal propertyInfo As PropertyInfo) As String
        If (propertyInfo Is Nothing) Then
            Throw New ArgumentNullException("propertyInfo")
        End If

        Dim attrib As EntityMemberMetadataAttribute = GetEntityMemberMetadataAttribute(propertyInfo)
            If attrib IsNot Nothing Then
                Return attrib.FieldName
            Else
                Return Nothing
            End If
    End Function

    ''' <summary>
    ''' Gets the formate for number/datetime fields
    ''' specified (probably not required) via the 
    ''' entity memeter metadata attribute
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetFormat(ByVal propertyInfo As PropertyInfo) As String
        If (propertyInfo Is Nothing) Then
            Throw New ArgumentNullException("propertyInfo")
        End If

        Dim attrib As EntityMemberMetadataAttribute = GetEntityMemberMetadataAttribute(propertyInfo)
            If attrib IsNot Nothing Then
                Return attrib.Format
            Else
                Return Nothing
            End If
    End Function

    ''' <summary>
    ''' Gets if the field is rich text (or normally a string) via the 
    ''' entity memeter metadata attribute
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetIsRtfText(ByVal propertyInfo As PropertyInfo) As Boolean
        If (propertyInfo Is Nothing) Then
            Throw New ArgumentNullException("propertyInfo")
        End If

        Dim attrib As EntityMemberMetadataAttribute = GetEntityMemberMetadataAttribute(propertyInfo)
            If attrib IsNot Nothing Then
                Return attrib.IsRtfText
            Else
                Return False
            End If
    End Function

    ''' <summary>
    ''' Attempts to get the EntityClassMetadataAttribute from the type 
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetEntityClassMetadataAttribute(ByVal propertyInfo As PropertyInfo) As EntityClassMetadataAttribute
        If (propertyInfo Is Nothing) Then
            Throw New ArgumentNullException("propertyInfo")
        End If

        ' This reads the class-level attribute off the property itself. It is found only when
        ' EntityClassMetadataAttribute was placed on this very property.
        Return GetCustomAttribute(Of EntityClassMetadataAttribute)(propertyInfo)

    End Function

    ''' <summary>
    ''' Attempts to get the db table name specified
    ''' on the EntityClassMetadataAttribute via the
    ''' Metadata propery
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetDBTableName(ByVal propertyInfo As PropertyInfo) As String
        If (propertyInfo Is Nothing) Then
            Throw New ArgumentNullException("propertyInfo")
        End If

        Dim attrib As EntityClassMetadataAttribute = GetEntityClassMetadataAttribute(propertyInfo)
            If attrib IsNot Nothing Then
                Return attrib.TableName
            Else
                Return Nothing
            End If
    End Function

    ''' <summary>
    ''' Attempts to get the datatable name specified
    ''' on the EntityClassMetadataAttribute via the
    ''' Metadata propery
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetDataTableName(ByVal propertyInfo As PropertyInfo) As String
        If (propertyInfo Is Nothing) Then
            Throw New ArgumentNullException("propertyInfo")
        End If

        Dim attrib As EntityClassMetadataAttribute = GetEntityClassMetadataAttribute(propertyInfo)
            If attrib IsNot Nothing Then
                Return attrib.DataTableName
            Else
                Return Nothing
            End If
    End Function

    ''' <summary>
    ''' Attempts to get the ConflictOption specified
    ''' on the EntityClassMetadataAttribute via the
    ''' Metadata propery
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetConflictOption(ByVal propertyInfo As PropertyInfo) As ConflictOption
        If (propertyInfo Is Nothing) Then
            Throw New ArgumentNullException("propertyInfo")
        End If

        ' A missing attribute gives ConflictOption 0, which is none of the defined members.
        Dim attrib As EntityClassMetadataAttribute = GetEntityClassMetadataAttribute(propertyInfo)
            If attrib IsNot Nothing Then
                Return attrib.ConflictOption
            Else
                Return Nothing
            End If
    End Function

    ''' <summary>
    ''' Attempts to get whether filtering should
    ''' be done on the client or server.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetFilteringOnServer(ByVal propertyInfo As PropertyInfo) As Boolean
        If (propertyInfo Is Nothing) Then
            Throw New ArgumentNullException("propertyInfo")
        End If

        Dim attrib As EntityClassMetadataAttribute = GetEntityClassMetadataAttribute(propertyInfo)
            If attrib IsNot Nothing Then
                Return attrib.FilteringOnServer
            Else
                Return False
            End If
    End Function

    ''' <summary>
    ''' Attempts to get the comma seperated string of the default sort
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetDefaultSort(ByVal propertyInfo As PropertyInfo) As String
        If (propertyInfo Is Nothing) Then
            Throw New ArgumentNullException("propertyInfo")
        End If

        Dim attrib As EntityClassMetadataAttribute = GetEntityClassMetadataAttribute(propertyInfo)
            If attrib IsNot Nothing Then
                Return attrib.DefaultSort
            Else
                Return Nothing
            End If
    End Function

#End Region

#Region "Type"
    ''' <summary>
    ''' Attempts to get the displayAttribute from the type 
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetDisplayAttribute(ByVal type As Type) As DisplayAttribute
        If (type Is Nothing) Then
            Throw New ArgumentNullException("type")
        End If

        ' With inherit True, Type.GetCustomAttributes also returns attributes declared on base
        ' classes when the attribute type allows inheritance. It also matches derived attribute
        ' types. If several come back, FirstOrDefault takes the first.
        Dim displayAttribute = TryCast(type.GetCustomAttributes(GetType(DisplayAttribute), True).FirstOrDefault(), DisplayAttribute)

        Return If(displayAttribute Is Nothing, Nothing, displayAttribute)
    End Function

    ''' <summary>
    ''' Is the field editable via the DataGrid
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function IsEditable(ByVal type As Type) As Boolean
        If (type Is Nothing) Then
            Throw New ArgumentNullException("type")
        End If

        Dim EditableAttribute As EditableAttribute = TryCast(type.GetCustomAttributes(GetType(EditableAttribute), True).FirstOrDefault(), EditableAttribute)

        ' No Editable attribute on the class means editable. This differs from IsGridEditable,
        ' which defaults to False.
        If EditableAttribute Is Nothing Then
            Return True
        Else
            Return EditableAttribute.AllowEdit
        End If

    End Function

    ''' <summary>
    ''' Is the field required by validation 
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function IsRequired(ByVal type As Type) As Boolean
        If (type Is Nothing) Then
            Throw New ArgumentNullException("type")
        End If

        If TryCast(type.GetCustomAttributes(GetType(RequiredAttribute), True).FirstOrDefault(), RequiredAttribute) Is Nothing Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Gets the displayorder from the 
    ''' the display attribute
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetDisplayOrder(ByVal type As Type) As Integer
        If (type Is Nothing) Then
            Throw New ArgumentNullException("type")
        End If

        Dim displayAttribute = TryCast(type.GetCustomAttributes(GetType(DisplayAttribute), True).FirstOrDefault(), DisplayAttribute)
        If displayAttribute Is Nothing Then
            Return -1
        End If

        ' Order throws when never set, and the catch maps that to -1.
        Try
            Return displayAttribute.Order
        Catch ex As Exception
            Return -1
        End Try

    End Function


    ''' <summary>
    ''' Gets the "AutoGenerateField" from the 
    ''' the display attribute
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetDisplayAutoGenerateField(ByVal type As Type) As Boolean
        If (type Is Nothing) Then
            Throw New ArgumentNullException("type")
        End If

        Dim displayAttribute = TryCast(type.GetCustomAttributes(GetType(DisplayAttribute), True).FirstOrDefault(), DisplayAttribute)
        If displayAttribute Is Nothing Then
            Return False
        End If

        ' An AutoGenerateField that was never set throws, and the catch makes it False.
        Try
            Return displayAttribute.AutoGenerateField
        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Gets the "AutoGenerateFilter" from the 
    ''' the display attribute
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetDisplayAutoGenerateFilter(ByVal type As Type) As Boolean
        If (type Is Nothing) Then
            Throw New ArgumentNullException("type")
        End If

        Dim displayAttribute = TryCast(type.GetCustomAttributes(GetType(DisplayAttribute), True).FirstOrDefault(), DisplayAttribute)
        If displayAttribute Is Nothing Then
            Return False
        End If

        ' An AutoGenerateFilter that was never set throws, and the catch makes it False.
        Try
            Return displayAttribute.AutoGenerateFilter
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Attempts to get the EntityMemberAttribute from the type 
    ''' which may be cached on the metadata property
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetEntityMemberMetadataAttribute(ByVal type As Type) As EntityMemberMetadataAttribute
        If (type Is Nothing) Then
            Throw New ArgumentNullException("type")
        End If

        ' Member-level metadata is read off the type itself here. Only an attribute placed on the
        ' class is seen, never one on its properties.
        Dim attrib = TryCast(type.GetCustomAttributes(GetType(EntityMemberMetadataAttribute), True).FirstOrDefault(), EntityMemberMetadataAttribute)

        If attrib Is Nothing Then
            Return Nothing
        Else
            Return attrib
        End If
    End Function

    ''' <summary>
    ''' Gets if the field is searchable if not disbled (noSearch) via the 
    ''' entity memeter metadata attribute
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetIsSearchable(ByVal type As Type) As Boolean
        If (type Is Nothing) Then
            Throw New ArgumentNullException("type")
        End If

        Dim attrib As EntityMemberMetadataAttribute = GetEntityMemberMetadataAttribute(type)
        If attrib IsNot Nothing Then
            Return Not attrib.NoSearch
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Gets if the field is a foreign key (no edit) if not disbled (noSearch) via the 
    ''' entity memeter metadata attribute
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetIsForeignKey(ByVal type As Type) As Boolean
        If (type Is Nothing) Then
            Throw New ArgumentNullException("type")
        End If

        Dim attrib As EntityMemberMetadataAttribute = GetEntityMemberMetadataAttribute(type)
        If attrib IsNot Nothing Then
            Return attrib.IsForeignKey
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Gets the field name if there was a fieldName
    ''' specified (probably not required) via the 
    ''' entity memeter metadata attribute
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetFieldName(ByVal type As Type) As String
        If (type Is Nothing) Then
            Throw New ArgumentNullException("type")
        End If

        Dim attrib As EntityMemberMetadataAttribute = GetEntityMemberMetadataAttribute(type)
        If attrib IsNot Nothing Then
            Return attrib.FieldName
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Gets the formate for number/datetime fields
    ''' specified (probably not required) via the 
    ''' entity memeter metadata attribute
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetFormat(ByVal type As Type) As String
        If (type Is Nothing) Then
            Throw New ArgumentNullException("type")
        End If

        Dim attrib As EntityMemberMetadataAttribute = GetEntityMemberMetadataAttribute(type)
        If attrib IsNot Nothing Then
            Return attrib.Format
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Gets if the field is rich text (or normally a string) via the 
    ''' entity memeter metadata attribute
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetIsRtfText(ByVal type As Type) As Boolean
        If (type Is Nothing) Then
            Throw New ArgumentNullException("type")
        End If

        Dim attrib As EntityMemberMetadataAttribute = GetEntityMemberMetadataAttribute(type)
        If attrib IsNot Nothing Then
            Return attrib.IsRtfText
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Attempts to get the EntityClassMetadataAttribute from the type 
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetEntityClassMetadataAttribute(ByVal type As Type) As EntityClassMetadataAttribute
        If (type Is Nothing) Then
            Throw New ArgumentNullException("type")
        End If
        Dim attrib = TryCast(type.GetCustomAttributes(GetType(EntityClassMetadataAttribute), True).FirstOrDefault(), EntityClassMetadataAttribute)

        If attrib Is Nothing Then
            Return Nothing
        Else
            Return attrib
        End If
    End Function

    ''' <summary>
    ''' Attempts to get the db table name specified
    ''' on the EntityClassMetadataAttribute via the
    ''' Metadata propery
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetDBTableName(ByVal type As Type) As String
        If (type Is Nothing) Then
            Throw New ArgumentNullException("type")
        End If

        Dim attrib As EntityClassMetadataAttribute = GetEntityClassMetadataAttribute(type)
        If attrib IsNot Nothing Then
            Return attrib.TableName
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Attempts to get the datatable name specified
    ''' on the EntityClassMetadataAttribute via the
    ''' Metadata propery
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetDataTableName(ByVal type As Type) As String
        If (type Is Nothing) Then
            Throw New ArgumentNullException("type")
        End If

        Dim attrib As EntityClassMetadataAttribute = GetEntityClassMetadataAttribute(type)
        If attrib IsNot Nothing Then
            Return attrib.DataTableName
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Attempts to get the ConflictOption specified
    ''' on the EntityClassMetadataAttribute via the
    ''' Metadata propery
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetConflictOption(ByVal type As Type) As ConflictOption
        If (type Is Nothing) Then
            Throw New ArgumentNullException("type")
        End If

        ' A missing attribute gives ConflictOption 0, which is none of the defined members.
        Dim attrib As EntityClassMetadataAttribute = GetEntityClassMetadataAttribute(type)
        If attrib IsNot Nothing Then
            Return attrib.ConflictOption
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Attempts to get whether filtering should
    ''' be done on the client or server.
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetFilteringOnServer(ByVal type As Type) As Boolean
        If (type Is Nothing) Then
            Throw New ArgumentNullException("type")
        End If

        Dim attrib As EntityClassMetadataAttribute = GetEntityClassMetadataAttribute(type)
        If attrib IsNot Nothing Then
            Return attrib.FilteringOnServer
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Attempts to get the comma seperated string of the default sort
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetDefaultSort(ByVal type As Type) As String
        If (type Is Nothing) Then
            Throw New ArgumentNullException("type")
        End If

        Dim attrib As EntityClassMetadataAttribute = GetEntityClassMetadataAttribute(type)
        If attrib IsNot Nothing Then
            Return attrib.DefaultSort
        Else
            Return Nothing
        End If
    End Function

#End Region

#Region "displayNameAttribute extensions"

    ''' <summary>
    ''' When an enitty has a "Name" property this attribute is much like the display attribute except it has
    ''' one less property.
    ''' </summary>
    ''' <param name="propertyDescriptor"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Extension()>
    Public Function GetDisplayNameAttribute(ByVal propertyDescriptor As PropertyDescriptor) As DisplayNameAttribute
        If propertyDescriptor Is Nothing Then
            Throw New ArgumentNullException("propertyDescriptor")
        End If

        ' The AttributeCollection type indexer returns a type's static Default instance when the
        ' attribute is absent, and DisplayNameAttribute defines one. A property with no
        ' DisplayName attribute can therefore come back as that default, with an empty
        ' DisplayName, instead of Nothing.
        Dim displayNamefAttrib = TryCast(propertyDescriptor.Attributes(GetType(DisplayNameAttribute)), DisplayNameAttribute)

        If displayNamefAttrib Is Nothing Then
            Return Nothing
        Else
            Return displayNamefAttrib
        End If
    End Function

    ''' <summary>
    ''' When an enitty has a "Name" property this attribute is much like the display attribute except it has
    ''' one less property.
    ''' </summary>
    ''' <param name="propertyInfo"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Extension()>
    Public Function GetDisplayNameAttribute(ByVal propertyInfo As PropertyInfo) As DisplayNameAttribute
        If propertyInfo Is Nothing Then
            Throw New ArgumentNullException("propertyInfo")
        End If

        ' Exact type match only, through GetCustomAttribute below.
        Dim displayNamefAttrib = GetCustomAttribute(Of DisplayNameAttribute)(propertyInfo)

        If displayNamefAttrib Is Nothing Then
            Return Nothing
        Else
            Return displayNamefAttrib
        End If
    End Function

    ''' <summary>
    ''' When an enitty has a "Name" property this attribute is much like the display attribute except it has
    ''' one less property.
    ''' </summary>
    ''' <param name="type"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <Extension()>
    Public Function GetDisplayNameAttribute(ByVal type As Type) As DisplayNameAttribute
        If type Is Nothing Then
            Throw New ArgumentNullException("type")
        End If

        ' Derived DisplayNameAttribute types and base-class attributes are included, because of
        ' inherit True. The first one found is used.
        Dim displayNamefAttrib = TryCast(type.GetCustomAttributes(GetType(DisplayNameAttribute), True).FirstOrDefault(), DisplayNameAttribute)

        If displayNamefAttrib Is Nothing Then
            Return Nothing
        Else
            Return displayNamefAttrib
        End If
    End Function

#End Region


    ''' <summary>
    ''' Attempts to get the display name from the diaplay, displayname attributes
    ''' If there is none then empty string as to not cause and error in the UI 
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetDisplayName(ByVal type As Type) As String
        If type Is Nothing Then
            Throw New ArgumentNullException("type")
        End If

        ' Display.Name wins over DisplayName. Name returns the text as stored and GetName() is not
        ' called, so no ResourceType lookup is applied.
        Dim displayAttribute = GetDisplayAttribute(type)
        If displayAttribute IsNot Nothing AndAlso String.IsNullOrWhiteSpace(displayAttribute.Name) = False Then
            Return displayAttribute.Name
        End If

        ' A blank Display.Name falls through to DisplayName. With neither attribute the result is
        ' an empty string, so UI code can bind without a null check.
        Dim displayNamefAttrib = GetDisplayNameAttribute(type)
        If displayNamefAttrib IsNot Nothing Then
            Return displayNamefAttrib.DisplayName
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Returns is editable or if there are no values or if GridEditable says no (awhich overrides all)
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function IsGridEditable(ByVal type As Type) As Boolean
        If (type Is Nothing) Then
            Throw New ArgumentNullException("type")
        End If

        ' Grid editing is opt-in, unlike IsEditable. No attributes at all, or no GridEditable
        ' attribute, both give False.
        Dim attribArr() As Object = type.GetCustomAttributes(True)

        If attribArr Is Nothing Then
            Return False
        End If

        If attribArr.Length <= 0 Then
            Return False
        End If

        Dim gridEditableAttrib As GridEditableAttribute = Nothing

        ' This is an exact type match, so a class derived from GridEditableAttribute is not found.
        ' Inherited attributes from base classes are included because inherit is True.
        gridEditableAttrib = TryCast(attribArr.Where(Function(itm) itm.GetType() Is GetType(GridEditableAttribute)).FirstOrDefault(), GridEditableAttribute)

        If gridEditableAttrib Is Nothing Then
            Return False
        End If

        Return gridEditableAttrib.AllowGridEditable
    End Function


    ''' <summary>
    ''' Lists the properties that should be displayed by the grid
    ''' </summary>
    <Runtime.CompilerServices.Extension()>
    Public Function GetPropertiesForGrid(ByVal type As Type) As PropertyInfo()
        If (type Is Nothing) Then
            Throw New ArgumentNullException("type")
        End If

        ' A type with no public properties returns Nothing, not an empty array. Callers must check
        ' for Nothing before iterating.
        If type.GetProperties().Count <= 0 Then
            Return Nothing
        End If

        ' Keeps only properties whose Display attribute has AutoGenerateField set to true, and
        ' orders them by GetDisplayOrder. An unset order counts as -1 and sorts first. For
        ' example, orders 2, unset and 0 come out as unset, 0, 2. OrderBy is stable, so equal
        ' orders keep the sequence GetProperties returned.
        Return type.GetProperties().Where(Function(itm) GetCustomAttribute(Of DisplayAttribute)(itm) IsNot Nothing AndAlso
                                      GetDisplayAutoGenerateField(itm)).OrderBy(Function(itm) GetDisplayOrder(itm)).ToList().ToArray()

    End Function

    ''' <summary>
    ''' Attempts to get the attribute from the type 
    ''' </summary>
    Private Function GetCustomAttribute(Of T As Attribute)(ByVal propertyInfo As PropertyInfo) As T
        If (propertyInfo Is Nothing) Then
            Throw New ArgumentNullException("propertyInfo")
        End If

        ' For properties, GetCustomAttributes ignores the inherit argument. Attributes on an
        ' overridden base property are therefore not returned here.
        Dim attribArr() As Object = propertyInfo.GetCustomAttributes(True)

        If attribArr Is Nothing Then
            Return Nothing
        End If

        If attribArr.Length <= 0 Then
            Return Nothing
        End If

        ' GetType() Is GetType(T) matches the exact type only, so subclasses of T are skipped.
        ' When several attributes of T are present, only the first in the returned array is used.
        Return TryCast(attribArr.Where(Function(itm) itm.GetType() Is GetType(T)).FirstOrDefault(), T)
    End Function

#End Region

End Module
