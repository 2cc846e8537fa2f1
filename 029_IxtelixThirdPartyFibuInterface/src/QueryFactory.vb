Imports Ixtelix.ThirdParty.PreInterface
Imports Ixtelix.ThirdParty.InterfaceMir

Public Class QueryFactory
    Private Shared queryInstance As IQuery
    Private Shared _iQueryDictonary As Dictionary(Of Int32, Type)

    ''' <summary>
    ''' Only shared members; no instances are created.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    '''     Get the Dictionary with all IQuery classes.
    ''' </summary>
    ''' <remarks>Filled on first access</remarks>
    Public Shared ReadOnly Property IQueryDictonary() As Dictionary(Of Int32, Type)
        Get
            If _iQueryDictonary Is Nothing Then
                CreateQueryDictionary()
            End If

            Return _iQueryDictonary
        End Get
    End Property

    ''' <summary>
    '''     Gets an instance the the choose IQuery interface class
    ''' </summary>
    ''' <remarks>
    '''     Checks if the instance is already filled and returns this or creates
    '''     one.
    ''' </remarks>
    Public Shared Function GetQueryInstance(fibu As FibuEnum) As IQuery
        ' Once an instance exists it is returned for any fibu value, even one differing from the
        ' first call.
        If Not queryInstance Is Nothing Then
            GetQueryInstance = queryInstance
        Else
            GetQueryInstance = CreateQueryInstance(fibu)
        End If
    End Function

    ''' <summary>
    '''     Creates an instance the the choose IQuery interface class
    ''' </summary>
    Public Shared Function CreateQueryInstance(fibu As FibuEnum) As IQuery
        ' Replaces the cached instance on every call. Only MirusWeb is registered, so any other
        ' value throws KeyNotFoundException.
        queryInstance = Activator.CreateInstance(IQueryDictonary(fibu))
        Return queryInstance
    End Function

    ''' <summary>
    '''     Fills the dictionary with the IQuery classes.
    ''' </summary>
    ''' <remarks>Called on first access of IQueryDictonary</remarks>
    Private Shared Sub CreateQueryDictionary()
        _iQueryDictonary = New Dictionary(Of Int32, Type)

        ' Keyed by the enum's integer value, here 7.
        _iQueryDictonary.Add(FibuEnum.MirusWeb, GetType(MirusQuery))
    End Sub

End Class
