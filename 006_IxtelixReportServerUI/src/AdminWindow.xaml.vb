' Asks for a password and, when it matches the fixed Password value, switches the
' ReportServerManager taken from DataContext into admin mode. A shared flag remembers a successful
' entry across window instances. Because of that flag, the next opening of this window closes it
' at once and turns admin mode off again, so the window acts as a toggle.
Option Explicit On

Option Strict On

Imports System.ComponentModel
Imports Ixtelix.Windows.Tools

Public Class AdminWindow

    Private Const _PASSWORD = "gasuta"
    ''' <summary>
    ''' Shared by all instances, so it outlives this window; Loaded reads it to decide whether to
    ''' switch admin mode off.
    ''' </summary>
    Private Shared passwordEntered As Boolean

    Public Sub New()
        ThemeSelector.ApplyTheme(Me, Api.ReportServerManager.StyleTemplateNr)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
    End Sub

    Public ReadOnly Property Password As String
        Get
            Return _PASSWORD
        End Get
    End Property

    Private ReadOnly Property ReportServerManager As Api.ReportServerManager
        Get
            Return TryCast(Me.DataContext, Api.ReportServerManager)
        End Get
    End Property

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs)
        If txtPassword.Password = Password Then
            passwordEntered = True
            ReportServerManager.AdminMode = True
            Me.Close()
        Else
            passwordEntered = False
            MessageBox.Show(RptSrvUIStrings.MsgTxtInvalidPassword, RptSrvUIStrings.MsgTitleError, MessageBoxButton.OK, MessageBoxImage.Error)
            txtPassword.Focus()
            txtPassword.SelectAll()
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
        ReportServerManager.AdminMode = False
        Me.Close()
    End Sub

    Private Sub AdminWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        btnOk.IsDefault = True
        txtPassword.Focus()
        ' An earlier entry succeeded: the window closes itself, admin mode is switched off and the
        ' flag is cleared, so the following opening asks for the password again.
        If passwordEntered Then
            Me.Close()
            ReportServerManager.AdminMode = False
            passwordEntered = False
        End If
    End Sub

    Private Sub AdminWindow_Initialized(sender As Object, e As EventArgs) Handles Me.Initialized
        If WindowHelper.SpecialWindowIcon IsNot Nothing Then
            Me.Icon = WindowHelper.SpecialWindowIcon
        End If
        WinStateSaver.Current.GetWindowSizeAndPosition(Me)
    End Sub

    Private Sub AdminWindow_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        WinStateSaver.Current.SetWindowSizeAndPosition(Me)
        ' Also covers closing by the title bar, not only Cancel; the null check skips a
        ' DataContext that is not a ReportServerManager.
        If Not passwordEntered AndAlso ReportServerManager IsNot Nothing Then
            ReportServerManager.AdminMode = False
        End If
    End Sub
End Class
