''' <summary>
''' Outcome of an operation: NResult carries a response code and a message, and NResult(Of TResult)
''' adds a value. The one-argument constructor marks success with an empty message.
''' </summary>
Public Class NResult(Of TResult)
    Inherits NResult


    Private _result As TResult

    Public Sub New(ByVal resultCode As NResponseCode, ByVal message As String, ByVal result As TResult)
        MyBase.New(resultCode, message)
        _result = result
    End Sub

    Public Sub New(ByVal result As TResult)
        MyBase.New(NResponseCode.Success, "")
        _result = result
    End Sub


    ''' <summary>
    ''' Copies Code and Message from a result of another type and attaches resultValue, which
    ''' defaults to Nothing. This lets an outcome pass up through a method with a different result
    ''' type; a Nothing response throws.
    ''' </summary>
    Public Shared Function Pipe(Of TOther)(response As NResult(Of TOther), Optional resultValue As TResult = Nothing) As NResult(Of TResult)
        Return New NResult(Of TResult)(response.Code, response.Message, resultValue)
    End Function

    Public ReadOnly Property Value As TResult
        Get
            Return _result
        End Get
    End Property

End Class

Public Class NResult
    Private _resultCode As NResponseCode
    Private _message As String

    Public Sub New(ByVal resultCode As NResponseCode, ByVal message As String)
        _resultCode = resultCode
        _message = message
    End Sub

    Public ReadOnly Property Code As NResponseCode
        Get
            Return _resultCode
        End Get
    End Property

    Public ReadOnly Property Message As String
        Get
            Return _message
        End Get
    End Property

End Class
