' Backs a password prompt: the view binds Password and ErrorMessage, and passes its window into
' Accept or CancelCommand, which set Success and close it. Accept checks the entry with
' PasswordGenerator.CheckPassword. A wrong entry shows an error and increments TrialNumber, and
' the third failure closes the window with Success false. Success is read-only and is set only by
' Accept and Cancel. IsPasswordRequired is fixed at construction.
Imports System.ComponentModel
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports System.Windows.Input
Imports Ixtelix.Core
Imports Ixtelix.Windows.Controls.Core

Public Class PasswordRequestViewModel
    Implements INotifyPropertyChanged

    Public Sub New(Optional IsPasswordRequired As Boolean = False)
        Me._isPasswordRequired = IsPasswordRequired
    End Sub

    Private _password As String

    Public Property ErrorMessage As String
        Get
            Return _errorMessage
        End Get
        Set
            If Not Equals(_errorMessage, Value) Then
                _errorMessage = Value
                OnPropertyChanged()
            End If
        End Set
    End Property

    Public Property Password As String
        Get
            Return _password
        End Get
        Set(value As String)
            If Not Equals(_password, value) Then
                _password = value
                Me.OnPropertyChanged()
            End If
        End Set
    End Property

    Private _success As Boolean = False

    Public ReadOnly Property Success As Boolean
        Get
            Return _success
        End Get
    End Property
    Private _trialNumber As Integer = 0

    ''' <summary>
    ''' Versuchsanzahl
    ''' </summary>
    Public Property TrialNumber As Integer
        Get
            Return _trialNumber
        End Get
        Set(value As Integer)
            If Not Equals(_trialNumber, value) Then
                _trialNumber = value
                Me.OnPropertyChanged()
            End If
        End Set
    End Property


    Private _errorMessage As String

    Private _isPasswordRequired As Boolean

    Public ReadOnly Property IsPasswordRequired As Boolean
        Get
            Return _isPasswordRequired
        End Get
    End Property

    Private _CancelCommand As ICommand

    Public ReadOnly Property CancelCommand As ICommand
        Get
            If Me._CancelCommand Is Nothing Then
                ' Created on first access and then reused; it can always execute, and its
                ' parameter must be the window to close.
                Me._CancelCommand = New RelayCommand(Of System.Windows.Window)(Sub(win) Me.Cancel(win), Function() True)
            End If

            Return Me._CancelCommand
        End Get
    End Property

    Private Sub Cancel(win As System.Windows.Window)
        Me._success = False
        win.Close()
    End Sub

    ''' <summary>
    ''' Trace: wrong entries one and two leave the window open with the error shown; the third makes
    ''' TrialNumber 3 and closes it. TrialNumber is never reset, so failures carry over between
    ''' Accept calls on the same instance.
    ''' </summary>
    Public Sub Accept(win As System.Windows.Window)
        If (PasswordGenerator.CheckPassword(Password)) Then
            Me._success = True
            win.Close()
        Else
            ErrorMessage = "Invalid Password"
            TrialNumber = TrialNumber + 1
            If (TrialNumber >= 3) Then
                Me._success = False
                win.Close()
            End If
        End If
    End Sub


    Public Event PropertyChanged As PropertyChangedEventHandler _
                           Implements INotifyPropertyChanged.PropertyChanged
    Private Sub OnPropertyChanged(<CallerMemberName> Optional ByVal propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class
