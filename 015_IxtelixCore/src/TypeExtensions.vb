Imports System.ComponentModel
Imports System.Text

Public Module TypeExtensions

    ''' <summary>
    ''' Gibt an, ob es sich um einen DateTime-Datentyp handelt.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension>
    Public Function IsDateType(type As Type) As Boolean
        ' Nothing is treated as "not a date" rather than throwing; the other type checks below
        ' follow the same rule.
        If type Is Nothing Then Return False
        Select Case System.Type.GetTypeCode(type)
            Case TypeCode.DateTime
                Return True
            ' Nullable(Of T) reports TypeCode.Object, so the underlying type is checked instead.
            ' Date? counts as a date type.
            Case TypeCode.Object
                If type.IsNullable Then
                    Return IsDateType(Nullable.GetUnderlyingType(type))
                Else
                    Return False
                End If
            Case Else
                Return False
        End Select
    End Function
    ''' <summary>
    ''' Gibt an, ob es sich um einen Numeric-Datentyp handelt.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension>
    Public Function IsNumericType(type As Type) As Boolean
        If type Is Nothing Then Return False
        Select Case System.Type.GetTypeCode(type)
            ' Char and Boolean are not counted as numeric.
            Case TypeCode.Byte, TypeCode.SByte, TypeCode.Int16, TypeCode.UInt16,
                 TypeCode.Int32, TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64,
                 TypeCode.Single, TypeCode.Double, TypeCode.Decimal
                Return True
            Case TypeCode.Object
                If type.IsNullable Then
                    Return IsNumericType(Nullable.GetUnderlyingType(type))
                Else
                    Return False
                End If
            Case Else
                Return False
        End Select
    End Function
    ''' <summary>
    ''' Gibt an, ob es sich um einen numeric with decimals-Datentyp handelt.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension>
    Public Function IsNumericWithDecimalsType(type As Type) As Boolean
        If type Is Nothing Then Return False
        Select Case System.Type.GetTypeCode(type)
            ' Only floating and decimal types count here; integer types return False.
            Case TypeCode.Decimal, TypeCode.Double, TypeCode.Single
                Return True
            Case TypeCode.Object
                If type.IsNullable Then
                    Return IsNumericWithDecimalsType(Nullable.GetUnderlyingType(type))
                Else
                    Return False
                End If
            Case Else
                Return False
        End Select
    End Function
    ''' <summary>
    ''' Gibt an, ob es sich um einen Boolean-Datentyp handelt.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension>
    Public Function IsBooleanType(type As Type) As Boolean
        If type Is Nothing Then Return False
        Return IsTypePerCode(type, TypeCode.Boolean)
    End Function
    ''' <summary>
    ''' Gibt an, ob es sich um einen Guid-Datentyp handelt.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Function IsGuid(type As Type) As Boolean
        If type Is Nothing Then Return False
        ' Select Case compares Type objects, so only Guid and Guid? match; Guid? recurses and ends
        ' in the Guid case.
        Select Case type
            Case GetType(Guid)
                Return True
            Case GetType(Guid?)
                Return IsGuid(Nullable.GetUnderlyingType(type))
            Case Else
                Return False
        End Select
    End Function
    ''' <summary>
    ''' Gibt an, ob es sich um den angegebenen Datentyp handelt.
    ''' </summary>
    Public Function IsTypePerCode(type As Type, typeCode As TypeCode) As Boolean
        If type Is Nothing Then Return False
        ' GetTypeCode returns Empty only for Nothing, so an Empty request could never name a real
        ' type; it is rejected up front.
        If typeCode = System.TypeCode.Empty Then Return False
        Select Case System.Type.GetTypeCode(type)
            ' The requested code is tested before the Nullable branch. Passing TypeCode.Object
            ' therefore matches every non-primitive type, including Nullable types themselves.
            Case typeCode
                Return True
            Case System.TypeCode.Object
                If type.IsNullable Then
                    Return IsTypePerCode(Nullable.GetUnderlyingType(type), typeCode)
                Else
                    Return False
                End If
            Case Else
                Return False
        End Select
    End Function
    ''' <summary>
    ''' Gibt an, ob es sich um einen NULLABLE-Datentyp handelt.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension>
    Public Function IsNullable(type As Type) As Boolean
        If type Is Nothing Then Return False
        ' Only a closed Nullable(Of T) qualifies; reference types return False even though they
        ' accept Nothing.
        Return type.IsGenericType AndAlso type.GetGenericTypeDefinition() = GetType(Nullable(Of ))
    End Function

    ''' <summary>
    ''' Prüft einen Wert gemäss KB-Artikel Q938990 (INFO: SQL-Server-Datumsbereich in .NET -Servertyp vollständig übereinstimmend).
    ''' Wird überspielt mit System.DBNull.Value.
    ''' </summary>
    Public Function CheckValue(type As Type, value As Object) As Object
        ' The type check comes first, so a missing type passes the value through unchanged, even
        ' when that value is Nothing.
        If type Is Nothing Then Return value
        If value Is Nothing Then Return DBNull.Value
        ' For date types, 1900-01-01 00:00 is turned into DBNull.Value, and so is Nothing. Other
        ' dates and non-date values are returned unchanged.
        If IsDateType(type) _
           AndAlso Not DBNull.Value.Equals(value) _
           AndAlso value.Equals(New DateTime(1900, 1, 1)) Then Return DBNull.Value
        Return value
    End Function

    ''' <summary>
    ''' Gibt den Wert einer Property anhand des Properties Selector zurück. Auch verketteten Propertys wird nachgesprungen.
    ''' </summary>
    ''' <param name="prps">PropertyDescriptorCollection des Objektes.</param>
    ''' <param name="path">Pfad der Eigenschaften. Bsp.: Address.Country.Country</param>
    ''' <param name="component">Quellobjekt.</param>
    <System.Runtime.CompilerServices.Extension>
    Public Function GetPropertyValueFromPath(prps As PropertyDescriptorCollection, path As String, component As Object) As Object
        If prps Is Nothing Then Throw New ArgumentNullException(NameOf(prps))
        If String.IsNullOrWhiteSpace(path) Then Throw New ArgumentNullException(NameOf(path))
        If component Is Nothing Then Return Nothing
        Dim typ As System.Type = Nothing
        Dim tmpPrps = prps
        ' typ starts as Nothing, so this always takes the component's runtime type.
        If Not Equals(typ, component.GetType()) Then typ = component.GetType()
        If path.IndexOf("."c) > -1 Then
            Dim pathParts As String() = path.Split("."c)
            Dim tmpCmp = component
            For Each pathProp As String In pathParts
                ' The first segment uses the caller's prps, because tmpCmp is still the component.
                ' Later segments reload descriptors from each intermediate value's runtime type,
                ' so derived types expose their own properties.
                If Not Equals(typ, tmpCmp.GetType()) Then
                    typ = tmpCmp.GetType()
                    tmpPrps = TypeDescriptor.GetProperties(typ)
                End If
                tmpCmp = tmpPrps.GetPropertyValue(pathProp, tmpCmp)
                ' A Nothing anywhere along the path ends the walk with Nothing. An unknown segment
                ' name throws instead. For "Address.Country.Country", an empty Address returns
                ' Nothing.
                If tmpCmp Is Nothing Then Return Nothing
            Next
            Return tmpCmp
        Else
            Return tmpPrps.GetPropertyValue(path, component)
        End If
    End Function


    ''' <summary>
    ''' Gibt der Wert einer Property anhand des Properties Selector zurück.
    ''' </summary>
    ''' <param name="prps">PropertyDescriptorCollection des Objektes.</param>
    ''' <param name="propertyName">Name der PropertyName.</param>
    ''' <param name="component">Quellobjekt.</param>
    <System.Runtime.CompilerServices.Extension>
    Public Function GetPropertyValue(prps As PropertyDescriptorCollection, propertyName As String, component As Object) As Object

        If prps Is Nothing Then Throw New ArgumentNullException(NameOf(prps))
        If String.IsNullOrWhiteSpace(propertyName) Then Throw New ArgumentNullException(NameOf(propertyName))
        If component Is Nothing Then Return Nothing

        ' The lookup ignores case, so "name" finds Name.
        Dim [property] = prps.Find(propertyName, True)
        If [property] Is Nothing Then
            ' A missing property throws rather than returning Nothing, which keeps it distinct
            ' from a property whose value is Nothing.
            Throw New InvalidOperationException(String.Format("Property ""{0}"" in ""{1}"" nicht gefunden.", propertyName, component))
        End If
        Return [property].GetValue(component)
    End Function

    ''' <summary>
    ''' Kopiert die Property-Werte von einem Objekt in ein anderes(ähnlich der Methode Copy(in VB6)).
    ''' </summary>
    ''' <param name="source">Quell Objekt </param>
    ''' <param name="target">Ziel Objekt</param>
    ''' <param name="excludePrpNames">Properties, die vom Kopieren ausgeschlossen werden sollen.</param>
    ''' <exception cref="System.ArgumentNullException">source or
    ''' target</exception>
    ''' <remarks>
    ''' - Properties müssen als public definiert sein(sonst kommt man über die Reflection nicht dran).
    ''' - Properties, die nur "readonly" sind, werden nicht kopiert.
    ''' </remarks>
    <System.Runtime.CompilerServices.Extension>
    Public Sub CopyPropertyValues(source As Object, target As Object, ParamArray excludePrpNames As String())
        If source Is Nothing Then Throw New ArgumentNullException(NameOf(source))
        If target Is Nothing Then Throw New ArgumentNullException(NameOf(target))
        Dim destPrps As PropertyDescriptorCollection = TypeDescriptor.GetProperties(target.GetType())
        ' Exclusions are applied to the target's descriptors, so an excluded name is never
        ' written, whatever the source holds.
        If Not excludePrpNames Is Nothing AndAlso excludePrpNames.Length > 0 Then
            destPrps = TypeExtensions.RemoveExcludePrps(destPrps, excludePrpNames)
        End If
        Dim sourcePrps As PropertyDescriptorCollection = TypeDescriptor.GetProperties(source.GetType())
        For Each destPrp As PropertyDescriptor In destPrps
            ' Source and target properties are paired by name, ignoring case. Target properties
            ' with no source counterpart keep their values.
            Dim sourcePrp As PropertyDescriptor = sourcePrps.Find(destPrp.Name, True)
            If Not sourcePrp Is Nothing AndAlso Not destPrp.IsReadOnly Then
                ' The value is converted to the target property's type at run time. If a
                ' conversion throws, the properties copied before it stay changed on the target.
                Dim value = CTypeDynamic(sourcePrp.GetValue(source), destPrp.PropertyType)
                destPrp.SetValue(target, value)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Removes matching PropertyDescriptors from a PropertyDescriptorCollection.
    ''' </summary>
    ''' <param name="prps">Source collection.</param>
    ''' <param name="excludePrpNames">List of property names to remove.</param>
    ''' <returns>New filtered collection.</returns>
    ''' <exception cref="System.ArgumentNullException">prps</exception>
    Private Function RemoveExcludePrps(prps As PropertyDescriptorCollection, excludePrpNames As String()) As PropertyDescriptorCollection
        If prps Is Nothing Then Throw New ArgumentNullException(NameOf(prps))
        If excludePrpNames Is Nothing Then Return prps
        If excludePrpNames.Length = 0 Then Return prps
        ' The array grows by one slot per kept descriptor. The result is a new read-only
        ' collection, and the input collection is left untouched.
        Dim resultList As PropertyDescriptor() = New PropertyDescriptor() {}
        For Each prp As PropertyDescriptor In prps
            If excludePrpNames.Where(Function(itm) itm = prp.Name).Count = 0 Then
                ReDim Preserve resultList(resultList.Length)
                resultList(resultList.Length - 1) = prp
            End If
        Next
        Return New PropertyDescriptorCollection(resultList, True)
    End Function


    ''' <summary>
    ''' Returns the concatenated ClassName with PropertyName(used as cache ID).
    ''' </summary>
    <System.Runtime.CompilerServices.Extension>
    Friend Function GetFullName(propertyDescriptor As PropertyDescriptor) As String
        If propertyDescriptor Is Nothing Then Throw New ArgumentNullException(NameOf(propertyDescriptor))
        ' Gives "Namespace.Class.Property", so equal property names on different classes get
        ' different keys.
        Return propertyDescriptor.ComponentType.FullName & "." & propertyDescriptor.Name
    End Function

    ''' <summary>
    ''' Remove (all) bracket in string.
    ''' </summary>
    ''' <param name="text">Text.</param>
    <System.Runtime.CompilerServices.Extension>
    Public Function RemoveBrackets(ByVal text As String) As String

        If String.IsNullOrWhiteSpace(text) Then Return text
        ' Only the first and last characters are checked, and the loop repeats. "((a))" becomes
        ' "a", "()" becomes "", and "(a)(b)" becomes "a)(b".
        Do While (text.StartsWith("(") And text.EndsWith(")"))
            text = text.Substring(1, text.Length - 2)
        Loop
        Return text
    End Function
    ''' <summary>
    ''' Remove (all) bracket in string.
    ''' </summary>
    ''' <param name="text">Text.</param>
    <System.Runtime.CompilerServices.Extension>
    Public Function RemoveBrackets(ByVal text As StringBuilder) As StringBuilder
        If text Is Nothing Then Return text
        Dim tmpText = text.ToString.RemoveBrackets()
        ' The builder is changed in place and the same instance is returned, so every holder of
        ' the reference sees the result.
        text.Clear()
        text.Append(tmpText)
        Return text
    End Function

    ''' <summary>
    ''' Remove (all) bracket in string.
    ''' </summary>
    ''' <param name="text">Text.</param>
    ''' <param name="startChar">Start character.</param>
    ''' <param name="endChar">End character.</param>
    <System.Runtime.CompilerServices.Extension>
    Public Function RemoveBrackets(ByVal text As String, ByVal startChar As Char, Optional ByVal endChar As Char = Nothing) As String

        If String.IsNullOrWhiteSpace(text) Then Return text
        ' A whitespace delimiter leaves the text unchanged.
        If String.IsNullOrWhiteSpace(CStr(startChar)) Then Return text
        ' An omitted endChar arrives as Chr(0) and falls back to startChar, so a symmetric
        ' delimiter such as a quote needs only one argument.
        If endChar = Nothing Then endChar = startChar
        Do While (text.Length > 1 AndAlso text.StartsWith(CStr(startChar)) And text.EndsWith(CStr(endChar)))
            text = text.Substring(1, text.Length - 2)
        Loop
        Return text
    End Function
    ''' <summary>
    ''' Remove (all) bracket in string.
    ''' </summary>
    ''' <param name="text">Text.</param>
    ''' <param name="startChar">Start character.</param>
    ''' <param name="endChar">End character.</param>
    <System.Runtime.CompilerServices.Extension>
    Public Function RemoveBrackets(ByVal text As StringBuilder, ByVal startChar As Char, Optional ByVal endChar As Char = Nothing) As StringBuilder
        If text Is Nothing Then Return text
        Dim tmpText = text.ToString.RemoveBrackets(startChar, endChar)
        text.Clear()
        text.Append(tmpText)
        Return text
    End Function

    ''' <summary>
    ''' Add brackets to string.
    ''' </summary>
    ''' <param name="text">Text.</param>
    <System.Runtime.CompilerServices.Extension>
    Public Function AddBrackets(ByVal text As String) As String
        ' Empty or whitespace text gets no brackets. Text that is already bracketed gets one more
        ' pair.
        If String.IsNullOrWhiteSpace(text) Then Return text
        Dim msg As New StringBuilder()
        msg.Append("(")
        msg.Append(text)
        msg.Append(")")
        Return msg.ToString
    End Function
    ''' <summary>
    ''' Add brackets to string.
    ''' </summary>
    ''' <param name="text">Text.</param>
    <System.Runtime.CompilerServices.Extension>
    Public Function AddBrackets(ByVal text As StringBuilder) As StringBuilder
        If text Is Nothing Then Return text
        Dim tmpText = text.ToString.AddBrackets()
        text.Clear()
        text.Append(tmpText)
        Return text
    End Function

    ''' <summary>
    ''' Add brackets to string.
    ''' </summary>
    ''' <param name="text">Text.</param>
    ''' <param name="startChar">Start character.</param>
    ''' <param name="endChar">End character.</param>
    <System.Runtime.CompilerServices.Extension>
    Public Function AddBrackets(ByVal text As String, ByVal startChar As Char, Optional ByVal endChar As Char = Nothing) As String
        If String.IsNullOrWhiteSpace(text) Then Return text
        If String.IsNullOrWhiteSpace(CStr(startChar)) Then Return text
        ' An omitted endChar becomes startChar, as in RemoveBrackets.
        If endChar = Nothing Then endChar = startChar
        Dim msg As New StringBuilder()
        msg.Append(startChar)
        msg.Append(text)
        msg.Append(endChar)
        Return msg.ToString
    End Function
    ''' <summary>
    ''' Add brackets to string.
    ''' </summary>
    ''' <param name="text">Text.</param>
    ''' <param name="startChar">Start character.</param>
    ''' <param name="endChar">End character.</param>
    <System.Runtime.CompilerServices.Extension>
    Public Function AddBrackets(ByVal text As StringBuilder, ByVal startChar As Char, Optional ByVal endChar As Char = Nothing) As StringBuilder
        If text Is Nothing Then Return text
        Dim tmpText = text.ToString.AddBrackets(startChar, endChar)
        text.Clear()
        text.Append(tmpText)
        Return text
    End Function


    <System.Runtime.CompilerServices.Extension>
    Public Function SwissCommercialRound(input As Decimal) As Decimal
        ' Scales to twentieths, rounds to a whole number with halves away from zero, then scales
        ' back. 12.37 gives 247.4, then 247, then 12.35; 12.375 gives 247.5, then 248, then 12.40;
        ' -12.375 gives -12.40.
        Return Math.Round(input * CDec(20), MidpointRounding.AwayFromZero) / CDec(20)
    End Function
    <System.Runtime.CompilerServices.Extension>
    Public Function SwissCommercialRound(input As Double) As Double
        Return Math.Round(input * CDbl(20), MidpointRounding.AwayFromZero) / CDbl(20)
    End Function
    <System.Runtime.CompilerServices.Extension>
    Public Function SwissCommercialRound(input As Single) As Single
        ' Math.Round has no Single overload, so the scaled value is rounded as Double and narrowed
        ' again at the end.
        Return CSng(Math.Round(input * CSng(20), MidpointRounding.AwayFromZero) / CDbl(20))
    End Function

    <System.Runtime.CompilerServices.Extension>
    Public Sub Sort(Of TSource, TKey)(source As ObjectModel.ObservableCollection(Of TSource), keySelector As Func(Of TSource, TKey))
        Sort(source, keySelector, CType(Nothing, IComparer(Of TKey)))
    End Sub
    <System.Runtime.CompilerServices.Extension>
    Public Sub Sort(Of TSource, TKey)(source As ObjectModel.ObservableCollection(Of TSource), keySelector As Func(Of TSource, TKey), comparer As IComparer(Of TKey))
        ' ToArray takes a snapshot before Clear. OrderBy is deferred, so enumerating it after
        ' clearing would yield nothing. The sort is stable, so equal keys keep their current
        ' order.
        Dim ordered As IEnumerable(Of TSource) = If(comparer Is Nothing,
                         source.OrderBy(keySelector).ToArray,
                         source.OrderBy(keySelector, comparer).ToArray)

        ' Clear raises one Reset notification, then each Add raises its own change notification.
        source.Clear()
        For Each item In ordered
            source.Add(item)
        Next
    End Sub
End Module
