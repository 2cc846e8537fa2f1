Imports System.ComponentModel
Imports System.Reflection
''' <summary>
''' Hilfsmethoden für Teile die in PropertyDescriptor nicht vorhanden sind.
''' </summary>
Public Module TypeMetaDataHelperExtensions

  ''' <summary>
  ''' Gibt Wert zurück, ob im BrowsableAttribute der Eigenschaft auf true gesetzt ist.
  ''' </summary>
  ''' <param name="propertyDescriptor">Eigenschaft, welche auf das Attribut geprüft werden soll.</param>
  ''' <returns>Gibt wahr zurück, wenn die Eigenschaft als anzeigbar gekennzeichnet ist.</returns>
  ''' <exception cref="ArgumentNullException">propertyDescriptor ist nicht angegeben (null)</exception>
  Public Function IsBrowsable(propertyDescriptor As PropertyDescriptor) As Boolean
    If propertyDescriptor Is Nothing Then Throw New ArgumentNullException("propertyDescriptor")
    ' AttributeCollection returns BrowsableAttribute.Default when the property has none. That
    ' means unmarked properties count as browsable here.
    Dim attrib As BrowsableAttribute = TryCast(propertyDescriptor.Attributes(GetType(BrowsableAttribute)), BrowsableAttribute)
    If attrib Is Nothing Then
      Return False
    Else
      Return attrib.Browsable
    End If
  End Function

  ''' <summary>
  ''' Gibt Wert zurück, ob im BrowsableAttribute der Eigenschaft auf true gesetzt ist.
  ''' </summary>
  ''' <param name="propertyInfo">Eigenschaft, welche auf das Attribut geprüft werden soll.</param>
  ''' <returns>Gibt wahr zurück, wenn die Eigenschaft als anzeigbar gekennzeichnet ist.</returns>
  ''' <exception cref="ArgumentNullException">propertyInfo ist nicht angegeben (null)</exception>
  Public Function IsBrowsable(propertyInfo As PropertyInfo) As Boolean
    If propertyInfo Is Nothing Then Throw New ArgumentNullException("propertyInfo")
    ' Unlike the descriptor overload, a property without BrowsableAttribute counts as not
    ' browsable.
    Dim attrib As BrowsableAttribute = GetCustomAttribute(Of BrowsableAttribute)(propertyInfo)
    If attrib Is Nothing Then
      Return False
    Else
      Return attrib.Browsable
    End If
  End Function

  ''' <summary>
  ''' Gibt Wert zurück, ob im ReadOnlyAttribute der Eigenschaft auf true gesetzt ist.
  ''' </summary>
  ''' <param name="propertyDescriptor">Eigenschaft, welche auf das Attribut geprüft werden soll.</param>
  ''' <returns>Gibt wahr zurück, wenn die Eigenschaft als nur lesen gekennzeichnet ist.</returns>
  ''' <exception cref="ArgumentNullException">propertyDescriptor ist nicht angegeben (null)</exception>
  Public Function IsReadOnly(propertyDescriptor As PropertyDescriptor) As Boolean
    If propertyDescriptor Is Nothing Then Throw New ArgumentNullException("propertyDescriptor")
    ' A missing attribute is read as writable.
    Dim attrib As ReadOnlyAttribute = TryCast(propertyDescriptor.Attributes(GetType(ReadOnlyAttribute)), ReadOnlyAttribute)
    If attrib Is Nothing Then
      Return False
    Else
      Return attrib.IsReadOnly
    End If
  End Function

  ''' <summary>
  '''  Gibt den Standardwert der Eigenschaft zurück.
  ''' </summary>
  ''' <param name="propertyDescriptor">Eigenschaft, dessen Standardwert zurück gegeben werden soll.</param>
  ''' <returns>Rückgabe des Standardwerts als Object.</returns>
  ''' <exception cref="ArgumentNullException">propertyDescriptor ist nicht angegeben (null)</exception>
  Public Function GetDefaultValue(propertyDescriptor As PropertyDescriptor) As Object
    If propertyDescriptor Is Nothing Then Throw New ArgumentNullException("propertyDescriptor")
    ' Nothing is returned both when there is no attribute and when the default itself is
    ' Nothing. Callers cannot tell the two apart.
    Dim attrib As DefaultValueAttribute = TryCast(propertyDescriptor.Attributes(GetType(DefaultValueAttribute)), DefaultValueAttribute)
    If attrib Is Nothing Then
      Return Nothing
    Else
      Return attrib.Value
    End If
  End Function

  ''' <summary>
  '''  Gibt den angezeigten Namen der Eigenschaft aus den Ressourcen zurück (siehe: SRDisplayNameAttribute) 
  ''' </summary>
  ''' <param name="propertyDescriptor">Eigenschaft, dessen Anzeigename zurück gegeben werden soll.</param>
  ''' <returns>Rückgabe des Anzeigename als String.</returns>
  ''' <exception cref="ArgumentNullException">propertyDescriptor ist nicht angegeben (null)</exception>
  Public Function GetSRDisplayName(propertyDescriptor As PropertyDescriptor) As String
    If propertyDescriptor Is Nothing Then Throw New ArgumentNullException("propertyDescriptor")
    ' Only SRDisplayNameAttribute counts. A plain DisplayNameAttribute gives Nothing.
    Dim attrib As SRDisplayNameAttribute = TryCast(propertyDescriptor.Attributes(GetType(SRDisplayNameAttribute)), SRDisplayNameAttribute)
    If attrib Is Nothing Then
      Return Nothing
    Else
      Return attrib.DisplayName
    End If
  End Function

  ''' <summary>
  '''  Gibt die Beschreibungstext aus der Ressource zurück (siehe: SRDescriptionAttribute) 
  ''' </summary>
  ''' <param name="propertyDescriptor">Eigenschaft, dessen Beschreibung zurück gegeben werden soll.</param>
  ''' <returns>Rückgabe der Beschreibung als String.</returns>
  ''' <exception cref="ArgumentNullException">propertyDescriptor ist nicht angegeben (null)</exception>
  Public Function GetSRDescription(propertyDescriptor As PropertyDescriptor) As String
    If propertyDescriptor Is Nothing Then Throw New ArgumentNullException("propertyDescriptor")
    ' Only SRDescriptionAttribute counts. A plain DescriptionAttribute gives Nothing.
    Dim attrib As SRDescriptionAttribute = TryCast(propertyDescriptor.Attributes(GetType(SRDescriptionAttribute)), SRDescriptionAttribute)
    If attrib Is Nothing Then
      Return Nothing
    Else
      Return attrib.Description
    End If
  End Function

  ''' <summary>
  '''  Gibt alle nicht versteckten Eigenschaften als PropertyInfo zurück.
  ''' </summary>
  ''' <param name="type">Typ, dessen Eigenschaften zurückgegeben werden sollen.</param>
  ''' <returns>Rückgabe der Eigenschaften nach Gefiltert als PropertyInfo.</returns>
  ''' <exception cref="ArgumentNullException">type ist nicht angegeben (null)</exception>
  Public Function GetBrowsableProperties(type As Type) As PropertyInfo()
    If type Is Nothing Then Throw New ArgumentNullException("type")
    ' A type without public properties returns Nothing rather than an empty array. A type whose
    ' properties are all unmarked returns an empty array.
    If type.GetProperties.Count <= 0 Then
      Return Nothing
    Else
      Return type.GetProperties.Where(Function(itm) IsBrowsable(itm)).ToList.ToArray
    End If
  End Function

  Private Function GetCustomAttribute(Of T As Attribute)(propertyInfo As PropertyInfo) As T
    If propertyInfo Is Nothing Then Throw New ArgumentNullException("propertyInfo")
    ' Passing True also returns attributes inherited from base declarations of the property.
    Dim attribute() = propertyInfo.GetCustomAttributes(True)
    If attribute Is Nothing Then
      Return Nothing
    Else
      If attribute.Length <= 0 Then
        Return Nothing
      Else
        ' The type must match exactly, so subclasses of T are not found. When several match, the
        ' first one wins.
        Return TryCast(attribute.Where(Function(itm) itm.GetType() Is GetType(T)).FirstOrDefault(), T)
      End If
    End If
  End Function
End Module
