Imports System.ComponentModel
Imports System.Resources

''' <summary>
''' StringResources für den entsprechenden Wert.
''' </summary>
<AttributeUsage(AttributeTargets.All)>
Public NotInheritable Class SRDescriptionAttribute : Inherits DescriptionAttribute

#Disable Warning IDE1006 ' Benennungsstile
  Public Sub New(type As Type, description As String)
    ' The text is looked up when the attribute instance is created, using the UI culture current
    ' at that moment. A missing resource throws only if the type or key is empty.
    MyBase.New(SRHelper.[Get](type, description))
  End Sub
#Enable Warning IDE1006 ' Benennungsstile
End Class

''' <summary>
''' StringResources für den entsprechenden Wert.
''' </summary>
<AttributeUsage(AttributeTargets.All)>
Public NotInheritable Class SRDisplayNameAttribute : Inherits DisplayNameAttribute
#Disable Warning IDE1006 ' Benennungsstile
  Public Sub New(type As Type, displayName As String)
    MyBase.New(SRHelper.[Get](type, displayName))
  End Sub
#Enable Warning IDE1006 ' Benennungsstile
End Class

''' <summary>
''' StringResources für den entsprechenden Wert.
''' </summary>
<AttributeUsage(AttributeTargets.All)>
Public NotInheritable Class SRCategoryAttribute : Inherits CategoryAttribute
  Private m_type As Type
#Disable Warning IDE1006 ' Benennungsstile
  Public Sub New(type As Type, category As String)
    ' The key is stored. CategoryAttribute later asks GetLocalizedString for the display text.
    MyBase.New(category)
    m_type = type
  End Sub
#Enable Warning IDE1006 ' Benennungsstile
  Protected Overrides Function GetLocalizedString(value As String) As String
    ' If this returns Nothing, CategoryAttribute keeps the key itself as the category name.
    Return SRHelper.[Get](m_type, value)
  End Function
End Class

''' <summary>
''' StringResources für den entsprechenden Wert.
''' </summary>
<AttributeUsage(AttributeTargets.All)>
Public NotInheritable Class SRDefaultValueAttribute : Inherits DefaultValueAttribute

#Disable Warning IDE1006 ' Benennungsstile
  Public Sub New(type As Type, value As String)
    ' The default is always the resource String or Nothing. By Equals it can only match a String
    ' property.
    MyBase.New(SRHelper.[Get](type, value))
  End Sub
#Enable Warning IDE1006 ' Benennungsstile
End Class
