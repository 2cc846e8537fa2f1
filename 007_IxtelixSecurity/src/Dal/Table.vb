' Two abstract generic base classes for encrypted data tables: the first is for independent row
' types, the second for row types tied to a parent of type TParent. Their constructors only
' forward arguments to the encryption base classes, filling omitted ones with Nothing and passing
' False for the trailing flags unless noLoadData is given. Both classes fix DataSet to the object
' returned by UserControlDs.GetInstance and read Connection from that same DataSet property. As a
' result, tables derived from either class use that dataset and its connection.
Namespace Dal
  Public MustInherit Class Table(Of T As {New, Ixtelix.Data.Encryption.DataRowObjectEncryption})
    Inherits Ixtelix.Data.Encryption.DataTableObjectEncryption(Of T)
#Region "Ctor"

    Protected Sub New()
      ' No database arguments, filter or sort are passed; the fourth argument is the noLoadData
      ' flag, as the next constructor shows, so loading is not suppressed here.
      MyBase.New(Nothing, Nothing, Nothing, False, False)
    End Sub

    Protected Sub New(noLoadData As Boolean)
      MyBase.New(Nothing, Nothing, Nothing, noLoadData, False)
    End Sub

    Protected Sub New(ByVal dbArgs() As Object, ByVal filterExpression As String, ByVal sort As String)
      MyBase.New(dbArgs, filterExpression, sort, False, False)
    End Sub

    Protected Sub New(filterExpression As String, sort As String)
      MyBase.New(Nothing, filterExpression, sort, False, False)
    End Sub

    Protected Sub New(ByVal getList As Func(Of IEnumerable(Of T)), ByVal sort As String, ByVal sourceList As Ixtelix.Data.DataTableObject(Of T))
      MyBase.New(getList, sort, sourceList)
    End Sub

    Protected Sub New(ByVal filteredList As IEnumerable(Of T), ByVal sort As String, ByVal sourceList As Ixtelix.Data.DataTableObject(Of T))
      MyBase.New(filteredList, sort, sourceList)
    End Sub

    ''' <summary>
    ''' Callers get a compile-time warning; the non-obsolete list overloads also take a sort and a
    ''' source list.
    ''' </summary>
    <Obsolete>
    Protected Sub New(list As IEnumerable(Of T))
      MyBase.New(list, Nothing)
    End Sub

    <Obsolete>
    Protected Sub New(list As IEnumerable(Of T), sort As String)
      MyBase.New(list, sort)
    End Sub
#End Region

    Protected Overrides ReadOnly Property Connection As Object
      Get
        ' Read through the DataSet property, so the connection always comes from whatever dataset
        ' DataSet returns.
        Return DataSet.Connection
      End Get
    End Property

    Protected Overrides ReadOnly Property DataSet As Ixtelix.Data.BaseDataSet
      Get
        Return UserControlDs.GetInstance
      End Get
    End Property

  End Class

  ''' <summary>
  ''' Same pattern as the class above, except that every constructor passes the parent first to the
  ''' base class.
  ''' </summary>
  Public MustInherit Class Table(Of T As {New, Ixtelix.Data.Encryption.DataRowObjectEncryption(Of TParent)}, TParent)
    Inherits Ixtelix.Data.Encryption.DataTableObjectEncryption(Of T, TParent)

#Region "Ctor"

    Protected Sub New(parent As TParent)
      MyBase.New(parent, Nothing, Nothing, Nothing, False, False)
    End Sub

    Protected Sub New(parent As TParent, noLoadData As Boolean)
      MyBase.New(parent, Nothing, Nothing, Nothing, noLoadData, False)
    End Sub

    Protected Sub New(ByVal parent As TParent, ByVal dbArgs() As Object, ByVal filterExpression As String, ByVal sort As String)
      MyBase.New(parent, dbArgs, filterExpression, sort, False, False)
    End Sub

    Protected Sub New(ByVal parent As TParent, ByVal filterExpression As String, ByVal sort As String)
      ' Unlike the other constructors, this one calls the parent-only base constructor and only
      ' then passes the filter and sort to Init, with an empty string as the seventh argument.
      MyBase.New(parent)
      Init(parent, Nothing, filterExpression, sort, False, False, "", False)
    End Sub

    Protected Sub New(ByVal parent As TParent, ByVal getList As Func(Of IEnumerable(Of T)), ByVal sort As String, ByVal sourceList As Ixtelix.Data.DataTableObject(Of T))
      MyBase.New(parent, getList, sort, sourceList)
    End Sub

    Protected Sub New(ByVal parent As TParent, ByVal filteredList As IEnumerable(Of T), ByVal sort As String, ByVal sourceList As Ixtelix.Data.DataTableObject(Of T))
      MyBase.New(parent, filteredList, sort, sourceList)
    End Sub

    <Obsolete>
    Protected Sub New(parent As TParent, list As IEnumerable(Of T))
      MyBase.New(parent, list, Nothing)
    End Sub

    <Obsolete>
    Protected Sub New(parent As TParent, list As IEnumerable(Of T), sort As String)
      MyBase.New(parent, list, sort)
    End Sub
#End Region

    Protected Overrides ReadOnly Property Connection As Object
      Get
        Return DataSet.Connection
      End Get
    End Property

    ''' <summary>
    ''' Mirrors the first class, so parent-bound and independent tables share the same dataset
    ''' source.
    ''' </summary>
    Protected Overrides ReadOnly Property DataSet As Ixtelix.Data.BaseDataSet
      Get
        Return UserControlDs.GetInstance
      End Get
    End Property

  End Class
End Namespace
