''' <summary>
''' Shortcuts that reload a DataTableObject and return its rows as a typed array.
''' </summary>
Public Module Extensions

#Region "Shortcuts von DataTableObjects"

    ''' <summary>
    ''' Reload data and return filtered array.
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <param name="dataTableObject">This datatable</param>
    ''' <param name="filterExpression"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension>
    Public Function [Select](Of T As {New, DataRowObject})(dataTableObject As DataTableObject(Of T), filterExpression As String) As T()
        If dataTableObject Is Nothing Then Throw New ArgumentNullException(NameOf(dataTableObject))
        ' An empty sort string passes no sort order.
        Return [Select](Of T)(dataTableObject, filterExpression, "")
    End Function

    ''' <summary>
    ''' Reload data and return filtered and sorted array.
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <param name="dataTableObject">This datatable</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension>
    Public Function [Select](Of T As {New, DataRowObject})(dataTableObject As DataTableObject(Of T), filterExpression As String, sort As String) As T()
        If dataTableObject Is Nothing Then Throw New ArgumentNullException(NameOf(dataTableObject))
        ' LoadData runs with this filter and sort before ToArray, so the array reflects this
        ' call rather than an earlier load.
        dataTableObject.LoadData(filterExpression, sort)
        Return dataTableObject.ToArray()
    End Function

    ''' <summary>
    ''' Reload data and return filtered array.
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <typeparam name="TParent"></typeparam>
    ''' <param name="dataTableObject">This datatable</param>
    ''' <param name="filterExpression"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension>
    Public Function [Select](Of T As {New, DataRowObject(Of TParent)}, TParent)(dataTableObject As DataTableObject(Of T, TParent), filterExpression As String) As T()
        If dataTableObject Is Nothing Then Throw New ArgumentNullException(NameOf(dataTableObject))
        ' An empty sort string passes no sort order.
        Return [Select](Of T, TParent)(dataTableObject, filterExpression, "")
    End Function

    ''' <summary>
    ''' Reload data and return filtered and sorted array.
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <typeparam name="TParent"></typeparam>
    ''' <param name="dataTableObject">This datatable.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <System.Runtime.CompilerServices.Extension>
    Public Function [Select](Of T As {New, DataRowObject(Of TParent)}, TParent)(dataTableObject As DataTableObject(Of T, TParent), filterExpression As String, sort As String) As T()
        If dataTableObject Is Nothing Then Throw New ArgumentNullException(NameOf(dataTableObject))
        ' LoadData runs with this filter and sort before ToArray, so the array reflects this
        ' call rather than an earlier load.
        dataTableObject.LoadData(filterExpression, sort)
        Return dataTableObject.ToArray()
    End Function

#End Region

End Module
