Namespace Global.Ixtelix.Data.Attributes

    ''' <summary>
    ''' Marks an entity class or the interface that holds the entity collections.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Class Or AttributeTargets.Interface, AllowMultiple:=False, Inherited:=True)>
    Public Class EntityAttribute : Inherits Attribute
        Public Property Name As String
    End Class

    ''' <summary>
    ''' Names the table behind an entity collection property.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False, Inherited:=True)>
    Public Class EntitySettingsAttribute : Inherits Attribute
        Public Property TableName As String
        Public Property Expandable As Boolean
    End Class

    ''' <summary>
    ''' Names the key of a property's display text in a class of translations.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property, AllowMultiple:=False, Inherited:=True)>
    Public Class TranslationAttribute : Inherits Attribute

        Public Sub New(key As String, resourceType As Type)
            Me.Key = key
            Me.ResourceType = resourceType
        End Sub

        Public ReadOnly Property Key As String
        Public ReadOnly Property ResourceType As Type
    End Class

End Namespace
