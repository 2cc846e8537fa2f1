' Carries a provider and connection-string change to event handlers, holding the old and new
' provider with their connection strings. The constructor tests the new connection straight away,
' so IsValid and Exception describe the new settings from the moment the args exist. Cancel is the
' only member a handler can change after construction.
Imports Ixtelix.Data.Core

Public Class ConnectionStringEventArgs
    Inherits EventArgs

    Private ReadOnly _OldProvider As ProviderName
    Public ReadOnly Property OldProvider() As ProviderName
        Get
            Return _OldProvider
        End Get
    End Property

    Private ReadOnly _OldConnectionString As String
    Public ReadOnly Property OldConnectionString() As String
        Get
            Return _OldConnectionString
        End Get
    End Property

    Private ReadOnly _NewProvider As ProviderName
    Public ReadOnly Property NewProvider() As ProviderName
        Get
            Return _NewProvider
        End Get
    End Property

    Private ReadOnly _NewConnectionString As String
    Public ReadOnly Property NewConnectionString() As String
        Get
            Return _NewConnectionString
        End Get
    End Property

    Private ReadOnly _IsValid As Boolean
    Public ReadOnly Property IsValid() As Boolean
        Get
            Return _IsValid
        End Get
    End Property

    Private ReadOnly _exception As Exception
    Public ReadOnly Property Exception() As Exception
        Get
            Return _exception
        End Get
    End Property

    Public Sub New(oldProvider As ProviderName, oldConnectionString As String, newProvider As ProviderName, newConnectionString As String)
        _OldProvider = oldProvider
        _OldConnectionString = oldConnectionString
        _NewProvider = newProvider
        _NewConnectionString = newConnectionString
        ' The test runs while the args are built, so each construction performs it. The call is
        ' also given _exception, a readonly field that can only be assigned during construction.
        _IsValid = newProvider.TestConnection(newConnectionString, _exception)
    End Sub

    ''' <summary>
    ''' Starts as False, so the change stands unless a handler sets it to True.
    ''' </summary>
    Private _Cancel As Boolean = False
    Public Property Cancel() As Boolean
        Get
            Return _Cancel
        End Get
        Set
            _Cancel = Value
        End Set
    End Property

End Class
