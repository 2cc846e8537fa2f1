Imports System.ComponentModel
Imports System.Windows.Controls

''' <summary>
''' Hilfsfunktionen für DataGrids
''' </summary>
Public Module DgHelper

    ''' <summary>
    ''' The name a grid's layout is stored under within its window (WinStateSaver, 020's DgManager).
    ''' With dgNameHasPriority and an x:Name, that name. Otherwise the item type of the source
    ''' (oldItemsSource when the layout of the outgoing source is being saved), so one grid keeps a
    ''' layout per kind of list; a grid without a source falls back to its x:Name. Returns "" when
    ''' there is no name at all.
    ''' </summary>
    Public Function GetInternalName(dg As DataGrid, dgNameHasPriority As Boolean, Optional oldItemsSource As IEnumerable = Nothing) As String
        If dg Is Nothing Then Return ""
        If dgNameHasPriority AndAlso Not String.IsNullOrWhiteSpace(dg.Name) Then Return dg.Name

        Dim source As IEnumerable = If(oldItemsSource, dg.ItemsSource)
        Dim cv As ICollectionView = TryCast(source, ICollectionView)
        If cv IsNot Nothing AndAlso cv.SourceCollection IsNot Nothing Then source = cv.SourceCollection
        If source Is Nothing Then Return If(dg.Name, "")

        Dim dv As DataView = TryCast(source, DataView)
        If dv IsNot Nothing AndAlso dv.Table IsNot Nothing Then Return dv.Table.TableName

        Dim enumType As Type = source.GetType().GetInterfaces().FirstOrDefault(Function(itf) itf.IsGenericType AndAlso itf.GetGenericTypeDefinition() Is GetType(IEnumerable(Of )))
        If enumType IsNot Nothing AndAlso enumType.GetGenericArguments()(0) IsNot GetType(Object) Then
            Return enumType.GetGenericArguments()(0).Name
        End If
        Return source.GetType().Name
    End Function

End Module
