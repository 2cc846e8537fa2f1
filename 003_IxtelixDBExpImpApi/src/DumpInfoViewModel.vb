' Checks that an import file exists, reads a dump header from it and builds a tool version string,
' then serves as the data context of a modal DumpInfoWindow. The constructor is the only place the
' file path, header and version text are set. The three directory visibility properties are
' recomputed on every read from the header's flavour and its Has flags. The directory and message
' properties simply hold values for the window's bindings. A caller constructs the model, which
' throws if the file or header is unusable, and then calls ShowDialog.
Imports System.ComponentModel

Imports Ixtelix.Data.Core
Imports Ixtelix.Data.ExportImportCore

Public Class DumpInfoViewModel

    Implements INotifyPropertyChanged

    Public Sub New(ByVal importFile As String)
        MyBase.New()

        ' Both checks run before the wait cursor is set, so a blank path or a missing file throws
        ' with the cursor untouched.
        If String.IsNullOrWhiteSpace(importFile) Then
            Throw New ArgumentNullException(NameOf(importFile))
        End If
        If Not IO.File.Exists(importFile) Then
            Throw New IO.FileNotFoundException(String.Format(GlobalStrings.ErrFileNotFound, importFile), importFile)
        End If

        ' The wait cursor covers opening the archive and reading the header, and is removed when the
        ' constructor ends, also when it throws.
        UIHelper.SetWaitCursor
        Try

        _ImportFile = importFile

        _DumpHeader = New DumpHeader
        ' A False return becomes an InvalidOperationException, so any constructed instance holds a
        ' header that was read successfully.
        If Not Me.DumpHeader.ReadDumpHeaderFromZip(importFile) Then
            Throw New InvalidOperationException(GlobalStrings.ErrCanNotReadHeader)
        End If

        ' The version is taken from the file of the assembly that contains this class, not from
        ' the application that calls it.
        Dim ver = FileVersionInfo.GetVersionInfo(GetType(DumpInfoViewModel).Assembly.Location)
        ' Each pair of adjacent spaces becomes one in a single pass, so a run of three spaces ends
        ' up as two.
        _ToolsVersionInfo = $"DB Export/Import Toolversion {ver.ProductVersion}".Replace("  ", " ")

        Finally
            UIHelper.RemoveWaitCursor
        End Try
    End Sub

    '---------------------------------------------------------------------------------------
    Private _Message As String
    Public Property Message As String
        Get
            Return _Message
        End Get
        Set(value As String)
            _Message = value
        End Set
    End Property

    '---------------------------------------------------------------------------------------
    Private _BabDir As String
    Public Property BabDir As String
        Get
            Return _BabDir
        End Get
        Set(value As String)
            _BabDir = value
        End Set
    End Property

    '---------------------------------------------------------------------------------------
    Public ReadOnly Property BabDirIsVisible As Boolean
        Get
            ' Only the OraVision flavour can show this directory; for any other flavour HasBabDir
            ' is ignored and False is returned.
            If Me.DumpHeader.Flavour = DumpFlavour.OraVision Then
                Return Me.DumpHeader.HasBabDir
            End If

            Return False
        End Get
    End Property

    '---------------------------------------------------------------------------------------
    Private _RptDir As String
    Public Property RptDir As String
        Get
            Return _RptDir
        End Get
        Set(value As String)
            _RptDir = value
        End Set
    End Property

    '---------------------------------------------------------------------------------------
    Public ReadOnly Property RptDirIsVisible As Boolean
        Get
            ' Three flavours defer to HasRptDir: OraVisionSql with HasRptDir True gives True,
            ' while any flavour not listed gives False whatever the flag says.
            Select Case Me.DumpHeader.Flavour
                Case DumpFlavour.OraVision, DumpFlavour.OraVisionSql, DumpFlavour.Optiplan
                    Return Me.DumpHeader.HasRptDir
                Case Else
                    Return False
            End Select
        End Get
    End Property

    '---------------------------------------------------------------------------------------
    Private _ZipDir As String
    Public Property ZipDir As String
        Get
            Return _ZipDir
        End Get
        Set(value As String)
            _ZipDir = value
        End Set
    End Property

    '---------------------------------------------------------------------------------------
    Public ReadOnly Property ZipDirIsVisible As Boolean
        Get
            ' Unlike the two properties above, this has no flavour check, so visibility follows
            ' HasZipDir alone.
            Return Me.DumpHeader.HasZipDir
        End Get
    End Property

    '---------------------------------------------------------------------------------------
    Private _ToolsVersionInfo As String
    Public ReadOnly Property ToolsVersionInfo As String
        Get
            Return _ToolsVersionInfo
        End Get
    End Property

    '---------------------------------------------------------------------------------------
    Private _ImportFile As String
    Public ReadOnly Property ImportFile As String
        Get
            Return _ImportFile
        End Get
    End Property

    '---------------------------------------------------------------------------------------
    Private _DumpHeader As DumpHeader
    Public ReadOnly Property DumpHeader As DumpHeader
        Get
            Return _DumpHeader
        End Get
    End Property


    '---------------------------------------------------------------------------------------
    Public Function ShowDialog() As Boolean?
        ' Bindings in the window resolve against this instance, so values the window writes to
        ' bound properties land on this object.
        Dim dlg As New DumpInfoWindow With {
            .DataContext = Me
        }

        ' Modal call that blocks until the window closes and passes on its dialog result.
        Return dlg.ShowDialog()
    End Function

    '------------------------------------------------------------------------------
    Protected Overridable Sub OnPropertyChanged(ByVal propertyName As String)
        ' Raises PropertyChanged with the given name so that WPF bindings re-read that property.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

End Class
