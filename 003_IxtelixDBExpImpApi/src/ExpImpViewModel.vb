' Runs a database import behind a window and reports whether it succeeded. Start creates a new
' cancellation source, prepares the log file from the arguments and hands the inherited progress
' reporter, the log and the token to an ImportTask configured from the same arguments. It then
' awaits the task and returns its result. RequestCancelImport signals that same source. The args
' property must be set before Start, and the source is disposed when Start finishes.
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports System.Windows
Imports System.Windows.Input
Imports Ixtelix.Core
Imports Ixtelix.Windows.Controls.Core
Imports Ixtelix.Data.Info
Imports Ixtelix.Coding
Imports Ixtelix.Tasks
Imports Ixtelix.Core.Logging

Public Class ExpImpViewModel
    Inherits ViewModelBaseWithProgress(Of ExpImpProgressInfo)
    Public impTask As ImportTask

    ''' <summary>
    '''     Ergebnis des Datenbankabgleichs
    ''' </summary>
    Public result As Boolean
    Private _Log As SimpleLogger = SimpleLogger.Log
    Private _CancellationTokenSource As CancellationTokenSource
    Private _ImportCancellationToken As CancellationToken
    Private _args As Arguments
    Public ReadOnly Property Log As SimpleLogger
        Get
            Return _Log
        End Get
    End Property

    Public Property CancellationTokenSource As CancellationTokenSource
        Get
            Return _CancellationTokenSource
        End Get
        Set
            _CancellationTokenSource = Value
        End Set
    End Property

    Private Property ImportCancellationToken As CancellationToken
        Get
            Return _ImportCancellationToken
        End Get
        Set
            _ImportCancellationToken = Value
        End Set
    End Property

    Public Property args As Arguments
        Set
            _args = Value
        End Set
        Get
            Return _args
        End Get
    End Property

    Private Sub InitLog(args As Arguments)
        Dim logPath As String = GlobalValidations.CheckLogPath(args.Log, args.DbName)

        'Needed to set both at the same time!'
        _log.Path = Path.GetDirectoryName(logPath)
        _log.FileName = Path.GetFileName(logPath)
        'Old LogFile Löschen
        _log.DeleteLog()
    End Sub

    Protected Overrides Sub ResetProgressInfo()
        ' The progress info is built only once, with one-step main and sub ranges and the cancel
        ' button disabled; an existing instance keeps its values.
        If ProgressInfo Is Nothing Then
            ProgressInfo = New ExpImpProgressInfo With {
                .Minimum = 0,
                .Maximum = 1,
                .Value = 0,
                .IsIndeterminate = False,
    .CancelBtnIsDisabled = True,
    .SubMinimum = 0,
        .SubMaximum = 1,
        .SubValue = 0,
        .SubIsIndeterminate = False
            }
            End If

    End Sub
    Private _CancelImport As ICommand

    Public ReadOnly Property CancelImportCommand As ICommand
        Get
            If _CancelImport Is Nothing Then
                ' The command can execute only when a parameter is supplied; that parameter is
                ' cast to Window and closed.
                _CancelImport = New RelayCommand(Of Object)(
                    Sub(win) CancelImport(TryCast(win, Window)),
                    Function(win) win IsNot Nothing)
            End If

            Return _CancelImport
        End Get
    End Property

    Private Sub CancelImport(win As Window)
        win.Close()
    End Sub

    Public Function RequestCancelImport(win As Window) As Boolean
        ' Returns false when no import has been started, because the token still holds the default
        ' None value.
        If ImportCancellationToken = CancellationToken.None Then Return False
        If Not ImportCancellationToken.CanBeCanceled Then
            ' A token that cannot be cancelled produces an error message, shown according to the
            ' silent flag, instead of a cancel signal.
            Utils.ShowError(GlobalStrings.MsgImportCancelFail, args.Silent)
            Return False
        End If

        ' Cancels through the source whose token was passed to the running ImportTask.
        CancellationTokenSource.Cancel()
        _Log.Info("Cancelling import...")
        Return True
    End Function

    Public Async Function Start() As Task(Of Boolean)
        ' This check sits outside the Try, so a missing args value reaches the caller as an
        ' exception instead of a false result.
        If args Is Nothing Then Throw New ArgumentNullException(NameOf(args))
        Try

            ' A new source is needed for each run, because the Finally block disposes the previous
            ' one.
            CancellationTokenSource = New CancellationTokenSource()

            InitLog(args)
            ImportCancellationToken = CancellationTokenSource.Token

            impTask = New ImportTask(Progress, Log, ImportCancellationToken)
            With impTask
                .Provider = args.Provider
                .ConnectionString = args.ConnectionString
                .Flavour = args.Flavour
                .LoadType = args.LoadType
                .TempDir = args.TempDir
                .DumpFilePath = args.ImpexName
                .CompanyNbr = args.MndNbr
                .silent = args.Silent
            End With

            Me.result = Await impTask.StartImp()

            If Not Me.result Then
                ' A failed run informs the user only when cancellation was requested; any other
                ' failure just returns false.
                If ImportCancellationToken.IsCancellationRequested = True Then
                    Utils.ShowInformation("Datenimport abgebrochen", args.Silent)
                End If
            End If

        Catch ex As Exception
            ' Exceptions are logged as fatal and turned into a false result rather than rethrown.
            _log.Fatal(ex)
            Me.result = False
        Finally
            CancellationTokenSource.Dispose()
        End Try
        Return result

    End Function

End Class
