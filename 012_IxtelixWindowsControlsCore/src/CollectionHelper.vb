' Finds the properties that describe the items of any collection. GetItemProperties asks an
' ITypedList first. Otherwise it uses the generic element type from GetItemType, and if that fails
' it inspects the first element, using ICustomTypeProvider where the element offers it. Both
' PropertyDescriptor and PropertyInfo results are wrapped as ItemPropertyInfo in a read-only list.
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Reflection
#Region "Helper"

Public Module CollectionHelper
    ''' <summary>
    ''' Name of the open generic IEnumerable(Of T) definition; every closed IEnumerable(Of X) shares
    ''' this name, so interfaces can be matched by name without comparing generic definitions.
    ''' </summary>
    Private ReadOnly IEnumerableT As String = GetType(IEnumerable(Of )).Name

    Public Function GetItemProperties(sourceCollection As IEnumerable) As ReadOnlyCollection(Of ItemPropertyInfo)
        If sourceCollection Is Nothing Then Return Nothing
        Dim collection As IEnumerable = Nothing
        Dim tl As ITypedList = TryCast(sourceCollection, ITypedList)
        If tl Is Nothing Then
            Dim t As Type = GetItemType(sourceCollection, False)
            If t Is Nothing Then
                Dim representativeItem = GetRepresentativeItem(sourceCollection)
                If representativeItem IsNot Nothing Then
                    Dim ctp As ICustomTypeProvider = TryCast(representativeItem, ICustomTypeProvider)
                    If ctp IsNot Nothing Then
                        collection = ctp.GetCustomType().GetProperties()
                    Else
                        collection = TypeDescriptor.GetProperties(representativeItem)
                    End If
                End If
            Else
                collection = TypeDescriptor.GetProperties(t)
            End If
        Else
            ' Passing Nothing asks the typed list for the properties of its own items rather than
            ' of a nested list.
            collection = tl.GetItemProperties(Nothing)
        End If
        ' Happens for an empty collection that has no usable element type, since there is no first
        ' item to inspect.
        If collection Is Nothing Then Return Nothing
        Dim properties = New List(Of ItemPropertyInfo)()
        ' Entries that are neither a PropertyDescriptor nor a PropertyInfo are skipped silently.
        For Each item In collection
            Dim pd = TryCast(item, PropertyDescriptor)
            If pd Is Nothing Then
                Dim pi = TryCast(item, PropertyInfo)
                If pi IsNot Nothing Then
                    properties.Add(New ItemPropertyInfo(pi.Name, pi.PropertyType, pi))
                End If
            Else
                properties.Add(New ItemPropertyInfo(pd.Name, pd.PropertyType, pd))
            End If
        Next
        Return New ReadOnlyCollection(Of ItemPropertyInfo)(properties)
    End Function

    ''' <summary>
    ''' With useRepresentativeItem False, Nothing signals the caller to fall back to inspecting an
    ''' element itself.
    ''' </summary>
    Friend Function GetItemType(sourceCollection As IEnumerable, useRepresentativeItem As Boolean) As Type
        Dim interfaces As Type() = sourceCollection.[GetType]().GetInterfaces()

        For i As Integer = 0 To interfaces.Length - 1
            Dim interfaceType As Type = interfaces(i)
            If interfaceType.Name = IEnumerableT Then
                Dim genericArguments As Type() = interfaceType.GetGenericArguments()
                If genericArguments.Length = 1 Then
                    Dim itemType As Type = genericArguments(0)

                    ' delay to the representative item case
                    If GetType(ICustomTypeProvider).IsAssignableFrom(itemType) Then
                        ' Leaving the loop skips any remaining interfaces, so a custom type
                        ' provider element always ends in the fallback below.
                        Exit For
                    End If

                    ' For example, a List(Of Object) yields Object here, which says nothing, so
                    ' the scan continues and then ends in the fallback.
                    If itemType IsNot GetType(Object) Then
                        Return itemType
                    End If
                End If
            End If
        Next
        Return If(useRepresentativeItem, GetReflectionType(GetRepresentativeItem(sourceCollection)), Nothing)
    End Function

    Friend Function GetReflectionType(item As Object) As Type
        If item Is Nothing Then
            Return Nothing
        End If
        Dim ctp As ICustomTypeProvider = TryCast(item, ICustomTypeProvider)
        Return If(TypeOf ctp Is ICustomTypeProvider, ctp.GetCustomType(), item.[GetType]())
    End Function


    Friend Function GetRepresentativeItem(sourceCollection As IEnumerable) As Object
        Return If(sourceCollection Is Nothing OrElse sourceCollection.Cast(Of Object).ElementAtOrDefault(0) Is Nothing, Nothing, sourceCollection.Cast(Of Object).ElementAtOrDefault(0))
    End Function

End Module

#End Region
