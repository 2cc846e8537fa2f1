Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports Ixtelix.Windows.Controls.Core

''' <summary>
''' View model for the error window. It holds the message, the title and a LicReaderManager, and its
''' setters raise OnPropertyChanged only when the new value differs. It also exposes a command that
''' closes the window passed as its parameter.
''' </summary>
Public Class ErrorMessageViewModel
    Inherits ViewModelBase

    Public Sub New(ByVal message As String, ByVal title As String, ByVal licReaderManager As LicReaderManager)
        Me.Message = message
        Me.Title = title
        Me.LicReaderManager = licReaderManager
    End Sub


    Private _message As String
    Public Property Message As String
        Get
            Return _message
        End Get
        Set(ByVal value As String)
            ' Object.Equals accepts Nothing on either side, so assigning Nothing twice raises no
            ' notification.
            If Not Object.Equals(_message, value) Then
                _message = value
                OnPropertyChanged("Message")
            End If
        End Set
    End Property


    Private _title As String
    Public Property Title As String
        Get
            Return _title
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(_title, value) Then
                _title = value
                OnPropertyChanged("Title")
            End If
        End Set
    End Property


    Private _licReaderManager As LicReaderManager
    Public Property LicReaderManager As LicReaderManager
        Get
            Return _licReaderManager
        End Get
        Set(ByVal value As LicReaderManager)
            If Not Object.Equals(_licReaderManager, value) Then
                _licReaderManager = value
                OnPropertyChanged("LicReaderManager")
            End If
        End Set
    End Property


    Private _CloseWin As ICommand
    Public ReadOnly Property CloseWinCommand As ICommand
        Get
            ' Created on first access and reused for every later read.
            If _CloseWin Is Nothing Then
                ' CanExecute is False while the parameter is Nothing, for example before the
                ' binding supplies the window.
                _CloseWin = New RelayCommand(Of Window)(Sub(win) CloseWin(win), Function(win) win IsNot Nothing)
            End If
            Return _CloseWin
        End Get
    End Property

    Private Sub CloseWin(ByVal win As Window)
        ' Repeats the CanExecute check because Execute can be called without checking CanExecute
        ' first.
        If win IsNot Nothing Then
            win.Close()
        End If
    End Sub

End Class
