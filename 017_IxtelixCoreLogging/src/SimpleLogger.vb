Option Strict On
Option Explicit On

''' <summary>
''' A simple logger class, that implements a singleton access to logging.
''' </summary>
Public NotInheritable Class SimpleLogger
    Inherits SimpleLoggerBase

#Region "Private Constructors"

    ''' <summary>
    ''' Creates a new instance.
    ''' </summary>
    Private Sub New()
    End Sub

#End Region 'Private Constructors

#Region "Private Fields"

    Private Shared instance As SimpleLogger

#End Region 'Private Fields

#Region "Public Properties"

    ''' <summary>
    ''' Provides access to the singleton instance of the log class.
    ''' </summary>
    Public Shared ReadOnly Property Log As SimpleLogger
        Get
            ' The lock makes the null check and creation one step, so threads asking at the
            ' same time all receive the same instance.
            SyncLock syncObject
                If instance Is Nothing Then
                    instance = New SimpleLogger
                End If

                Return instance
            End SyncLock
        End Get
    End Property

#End Region 'Public Properties

#Region "Public Methods"

    ''' <summary>
    ''' Destroys the current instance.
    ''' </summary>
    Public Shared Sub DestroyInstance()
        ' Calling this twice, or before Log was first read, does nothing.
        SyncLock syncObject
            If (instance IsNot Nothing) Then
                instance.Dispose()
                ' Clearing the field makes the next Log access create a new logger instead of
                ' returning the disposed one.
                instance = Nothing
            End If
        End SyncLock
    End Sub

#End Region 'Public Methods

End Class
