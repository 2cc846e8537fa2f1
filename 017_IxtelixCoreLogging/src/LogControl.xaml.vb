' Hosts a log view whose entries come either from a log file path or directly from a collection of
' ILogEntry objects, plus a print button named cmdPrint. Setting LogFilePath, directly, through a
' binding or by assigning a String as DataContext, runs OnLogFilePathChanged. That method loads
' the file into ItemsSource when the file exists, enables or disables the print button, and raises
' the bubbling LogFilePathChanged routed event. The PrintBtn dependency properties are pushed onto
' cmdPrint by their change callbacks, and Loaded applies a default button style from resources if
' none was set. Printing hands the file to Notepad with the printer chosen in a Windows Forms
' print dialog.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls

Public Class LogControl

    ''' <summary>
    ''' Has no change callback. The code-behind writes it from a DataContext collection or from a
    ''' loaded log file.
    ''' </summary>
    Public Shared ReadOnly ItemsSourceProperty As DependencyProperty =
                           DependencyProperty.Register("ItemsSource", 
                                                       GetType(IEnumerable(Of ILogEntry)), 
                                                       GetType(LogControl),
                                                       New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.None))

    ''' <summary>
    ''' Defaults to Nothing and binds two-way by default, so a plain binding in markup also writes
    ''' changes back to its source.
    ''' </summary>
    Public Shared ReadOnly InfoTextProperty As DependencyProperty =
                        DependencyProperty.Register("InfoText",
                                                     GetType(String),
                                                     GetType(LogControl),
                                                     New FrameworkPropertyMetadata(Nothing, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

    Public Shared ReadOnly ShowDetailsProperty As DependencyProperty =
                        DependencyProperty.Register("ShowDetails",
                                                     GetType(Boolean),
                                                     GetType(LogControl),
                                                     New FrameworkPropertyMetadata(False, FrameworkPropertyMetadataOptions.BindsTwoWayByDefault))

    ''' <summary>
    ''' The callback and the guard inside it only react to a real change, so assigning the same path
    ''' again neither reloads the file nor raises LogFilePathChanged.
    ''' </summary>
    Public Shared ReadOnly LogFilePathProperty As DependencyProperty =
                           DependencyProperty.Register("LogFilePath",
                                                       GetType(String),
                                                       GetType(LogControl),
                                                       New FrameworkPropertyMetadata(Nothing,
                                                                                     FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                                                                                     New PropertyChangedCallback(AddressOf OnLogFilePathChanged)))

    ''' <summary>
    ''' Defaults to Nothing. Loaded fills it from the DefaultPrintButtonStyle resource, and the
    ''' callback forwards each change to cmdPrint.
    ''' </summary>
    Public Shared ReadOnly PrintBtnStyleProperty As DependencyProperty =
                           DependencyProperty.Register("PrintBtnStyle",
                                                       GetType(Style),
                                                       GetType(LogControl),
                                                       New FrameworkPropertyMetadata(Nothing,
                                                                                     FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                                                                                     New PropertyChangedCallback(AddressOf OnPrintBtnStyleChanged)))

    ''' <summary>
    ''' Defaults to True, and its callback copies changes to cmdPrint.IsEnabled.
    ''' OnLogFilePathChanged writes the button directly without updating this property, so the
    ''' property and the button's real state can differ.
    ''' </summary>
    Public Shared ReadOnly PrintBtnIsEnabledProperty As DependencyProperty =
                           DependencyProperty.Register("PrintBtnIsEnabled",
                                                       GetType(Boolean),
                                                       GetType(LogControl),
                                                       New FrameworkPropertyMetadata(True,
                                                                                     FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                                                                                     New PropertyChangedCallback(AddressOf OnPrintBtnIsEnabledChanged)))

    ''' <summary>
    ''' Defaults to Visible; only its callback applies the value to cmdPrint.Visibility.
    ''' </summary>
    Public Shared ReadOnly PrintBtnVisibilityProperty As DependencyProperty =
                           DependencyProperty.Register("PrintBtnVisibility",
                                                       GetType(Visibility),
                                                       GetType(LogControl),
                                                       New FrameworkPropertyMetadata(Visibility.Visible,
                                                                                    FrameworkPropertyMetadataOptions.BindsTwoWayByDefault,
                                                                                    New PropertyChangedCallback(AddressOf OnPrintBtnVisibilityChanged)))

    ''' <summary>
    ''' The event bubbles from this control up through its ancestors, so a parent element can handle
    ''' it without holding a reference to the control.
    ''' </summary>
    Public Shared ReadOnly LogFilePathChangedEvent As RoutedEvent = EventManager.RegisterRoutedEvent("LogFilePathChanged",
                                                                                                     RoutingStrategy.Bubble,
                                                                                                     GetType(RoutedEventHandler),
                                                                                                     GetType(LogControl))


#Region "Properties"

    ''' <summary>
    ''' Liste mit Log-Einträgen, es sind nur Einträge erlaubt die die Schnittstelle ILogEntry implementieren.
    ''' </summary>
    <Description("Liste mit Log-Einträgen, es sind nur Einträge erlaubt die die Schnittstelle ILogEntry implementieren.")>
    <Category("Common")>
    Public Property ItemsSource As IEnumerable(Of ILogEntry)
        Get
            Return CType(GetValue(ItemsSourceProperty), IEnumerable(Of ILogEntry))
        End Get
        Set(value As IEnumerable(Of ILogEntry))
            SetValue(ItemsSourceProperty, value)
        End Set

    End Property

    ''' <summary>
    ''' Info Text der oben Angezeigt werden soll.
    ''' </summary>
    <Description("Info Text der oben Angezeigt werden soll.")>
    <Category("Common")>
    Public Property InfoText As String
        Get
            Return CStr(GetValue(InfoTextProperty))
        End Get
        Set(value As String)
            SetValue(InfoTextProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Gibt an ob die Infozeile mit Datum, Loglevel und Nummer angezeigt werden sollen.
    ''' </summary>
    <Description("Gibt an ob die Infozeile mit Datum, Loglevel und Nummer angezeigt werden sollen.")>
    <Category("Common")>
    Public Property ShowDetails As Boolean
        Get
            Return CBool(GetValue(ShowDetailsProperty))
        End Get
        Set(value As Boolean)
            SetValue(ShowDetailsProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Pfad zu der Logdatei dessen Daten angezeigt werden.
    ''' </summary>
    <Description("Pfad zu der Logdatei dessen Daten angezeigt werden.")>
    <Category("Common")>
    Public Property LogFilePath As String
        Get
            Return CStr(GetValue(LogFilePathProperty))
        End Get
        Set(value As String)
            SetValue(LogFilePathProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Ruft den von diesem Element beim Rendern verwendeten Stil ab oder legt ihn fest.
    ''' </summary>
    <Description("Ruft den von diesem Element beim Rendern verwendeten Stil ab oder legt ihn fest.")>
    <Category("Common")>
    Public Property PrintBtnStyle As Style
        Get
            Return CType(GetValue(PrintBtnStyleProperty), Style)
        End Get
        Set(ByVal value As Style)
            SetValue(PrintBtnStyleProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Gibt an ob der Button aktiv ist oder nicht.
    ''' </summary>
    <Description("Gibt an ob der Button aktiv ist oder nicht.")>
    <Category("Common")>
    Public Property PrintBtnIsEnabled As Boolean
        Get
            Return CBool(GetValue(PrintBtnIsEnabledProperty))
        End Get
        Set(ByVal value As Boolean)
            SetValue(PrintBtnIsEnabledProperty, value)
        End Set
    End Property

    ''' <summary>
    ''' Ruft die Sichtbarkeit der Benutzeroberfläche des Print Buttons ab oder legt Sie fest
    ''' </summary>
    <Description("Ruft die Sichtbarkeit der Benutzeroberfläche des Print Buttons ab oder legt Sie fest.")>
    <Category("Common")>
    Public Property PrintBtnVisibility As Visibility
        Get
            Return CType(GetValue(PrintBtnVisibilityProperty), Visibility)
        End Get
        Set(ByVal value As Visibility)
            SetValue(PrintBtnVisibilityProperty, value)
        End Set
    End Property


    ''' <summary>
    ''' Copies the new style onto cmdPrint. When the new value is Nothing, it falls back to the
    ''' DefaultPrintButtonStyle resource, searched from this control upward. A missing key makes
    ''' FindResource throw ResourceReferenceKeyNotFoundException, which is swallowed so the button
    ''' simply keeps no explicit style. The fallback is applied to the button only, and the
    ''' PrintBtnStyle property itself stays Nothing.
    ''' </summary>
    Private Shared Sub OnPrintBtnStyleChanged(source As DependencyObject,
                                              e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            Dim c As LogControl = DirectCast(source, LogControl)
            c.cmdPrint.Style = CType(e.NewValue, Style)

            If c.cmdPrint.Style Is Nothing Then
                Try
                    Dim defaultStyle As Style = TryCast(c.FindResource("DefaultPrintButtonStyle"), Style)
                    If defaultStyle IsNot Nothing Then
                        c.cmdPrint.Style = defaultStyle
                    End If
                Catch ex As ResourceReferenceKeyNotFoundException
                    'hätten wir keinen Stil als Default angegeben also keinen gefunden währe eine Ausnahme ok
                End Try
            End If
        End If
    End Sub

    Private Shared Sub OnPrintBtnIsEnabledChanged(source As DependencyObject,
                                                 e As DependencyPropertyChangedEventArgs)
        ' Same guard as the other callbacks: nothing is written to the button unless the value
        ' really changed.
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            Dim c As LogControl = DirectCast(source, LogControl)
            c.cmdPrint.IsEnabled = CBool(e.NewValue)
        End If
    End Sub

    Private Shared Sub OnPrintBtnVisibilityChanged(source As DependencyObject,
                                                e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            Dim c As LogControl = DirectCast(source, LogControl)
            c.cmdPrint.Visibility = CType(e.NewValue, Visibility)
        End If
    End Sub

#End Region

    '------------------------------------------------------------------------------------------------------------------------
    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

    End Sub

    ''' <summary>
    ''' Runs each time the control is loaded, when resources of its ancestors are reachable.
    ''' TryFindResource returns Nothing instead of throwing. Assigning through the property lets
    ''' OnPrintBtnStyleChanged apply the style to cmdPrint; if the lookup yields Nothing, the value
    ''' doesn't change and no callback runs.
    ''' </summary>
    Private Sub LogControl_Loaded(sender As Object, e As System.Windows.RoutedEventArgs) Handles Me.Loaded

        'für den fall das kein Style an die Property Gesetzt wird.
        If PrintBtnStyle Is Nothing Then
            'Standard Style
            PrintBtnStyle = CType(TryFindResource("DefaultPrintButtonStyle"), Style)
        End If

    End Sub

    ''' <summary>
    ''' The shared callback casts the sender and forwards to the overridable instance method of the
    ''' same name, so derived controls can change what happens on a new path.
    ''' </summary>
    Private Shared Sub OnLogFilePathChanged(source As DependencyObject, e As DependencyPropertyChangedEventArgs)
        If Not Object.Equals(e.OldValue, e.NewValue) Then
            Dim c As LogControl = CType(source, LogControl)
            c.OnLogFilePathChanged()
        End If
    End Sub

    ''' <summary>
    ''' DataContext must be Nothing, a String, or an IEnumerable(Of ILogEntry). A String is treated
    ''' as a log file path, and any other type is ignored.
    ''' </summary>
    Private Sub LogControl_DataContextChanged(sender As System.Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.DataContextChanged

        ' Only a real change is handled, so reassigning the same object or path does no work.
        If Not Object.Equals(e.NewValue, e.OldValue) Then

            ' Clearing the DataContext empties the list but leaves LogFilePath and the print
            ' button's state as they were.
            If e.NewValue Is Nothing Then

                ItemsSource = Nothing
                Return
            ElseIf TypeOf e.NewValue Is String Then
                ' Goes through the LogFilePath property so its callback loads the file, sets the
                ' print button and raises LogFilePathChanged. ItemsSource is replaced only if that
                ' file exists.
                LogFilePath = e.NewValue.ToString()

            Else
                ' IEnumerable(Of T) is covariant, so a List(Of LogEntry) also passes this TryCast.
                ' Any other type yields Nothing and leaves ItemsSource unchanged.
                Dim entries As IEnumerable(Of Ixtelix.Core.Logging.ILogEntry) = TryCast(e.NewValue, IEnumerable(Of Ixtelix.Core.Logging.ILogEntry))
                If entries IsNot Nothing Then
                    ItemsSource = entries
                End If
            End If

        End If

    End Sub

    ''' <summary>
    ''' Returns Nothing for a blank or nonexistent path. Otherwise the entries come from
    ''' LogFileReader.LogEntries for that file. A Nothing result assigned to ItemsSource empties the
    ''' view.
    ''' </summary>
    Private Shared Function LoadLogFileContent(logFilePath As String) As IEnumerable(Of Ixtelix.Core.Logging.ILogEntry)
        If String.IsNullOrWhiteSpace(logFilePath) Then
            Return Nothing
        Else
            If Not File.Exists(logFilePath) Then
                Return Nothing
            Else
                Dim reader As New Ixtelix.Core.Logging.LogFileReader(logFilePath)
                Return reader.LogEntries
            End If
        End If
    End Function


    ''' <summary>
    ''' Does nothing when LogFilePath is blank, and shows an error box if the file is gone.
    ''' Otherwise a Windows Forms print dialog opens with the printer last used, kept in user
    ''' settings, preselected. Cancelling the dialog leaves the settings unchanged and prints
    ''' nothing.
    ''' </summary>
    Private Sub cmdPrint_Click(sender As Object, e As System.Windows.RoutedEventArgs)

        If Not String.IsNullOrWhiteSpace(LogFilePath) Then
            'mit dem Default Programm der .txt Datein das gesuchte Drucken
            If Not System.IO.File.Exists(LogFilePath) Then
                MessageBox.Show("LogSummery File Not Found", "Drucken", MessageBoxButton.OK, MessageBoxImage.Error)
                Exit Sub
            End If

            Dim objPrintDialog As New System.Windows.Forms.PrintDialog()
            ' UseEXDialog selects the newer Windows print dialog instead of the older one.
            objPrintDialog.UseEXDialog = True
            objPrintDialog.PrinterSettings.PrinterName = My.UiSettings.Default.LastPrinterName
            Dim result As System.Windows.Forms.DialogResult = objPrintDialog.ShowDialog()

            If result = System.Windows.Forms.DialogResult.OK Then
                ' The chosen printer is saved before printing starts, so it is preselected next
                ' time even if printing fails.
                My.UiSettings.Default.LastPrinterName = objPrintDialog.PrinterSettings.PrinterName
                My.UiSettings.Default.Save()
                ' With path C:\Logs\app.log and printer P1, the arguments become /PT
                ' "C:\Logs\app.log" "P1", and Notepad's /PT switch prints that file to that
                ' printer. The quotes keep paths and printer names that contain spaces together as
                ' single arguments.
                Const winPrintArgsTemplate As String = "/PT ""{0}"" ""{1}"""
                Dim winPrintArgs As String = String.Format(winPrintArgsTemplate,
                                                           LogFilePath,
                                                           My.UiSettings.Default.LastPrinterName)
                ' Start doesn't wait for Notepad. Disposing the Process object only releases this
                ' handle, and the Notepad process keeps running until it finishes printing.
                Using proc As New Process()
                    proc.StartInfo = New ProcessStartInfo()
                    ' Shell execution lets NOTEPAD be found without a full path, and the hidden
                    ' window style asks for no visible window while it prints.
                    proc.StartInfo.UseShellExecute = True
                    proc.StartInfo.WindowStyle = ProcessWindowStyle.Hidden
                    proc.StartInfo.FileName = "NOTEPAD"
                    proc.StartInfo.Arguments = winPrintArgs
                    proc.Start()
                End Using
                Return
            End If
        End If

    End Sub

#Region "RoutedEvent"

    ''' <summary>
    ''' A blank or missing path disables cmdPrint and leaves ItemsSource with its previous entries.
    ''' An existing file is reloaded into ItemsSource and enables the button. The routed event is
    ''' raised in every case after these updates, so handlers see the new state.
    ''' </summary>
    Protected Overridable Sub OnLogFilePathChanged()

        'einstellen des Buttons
        If String.IsNullOrWhiteSpace(LogFilePath) Then
            cmdPrint.IsEnabled = False
        Else
            If File.Exists(LogFilePath) Then
                ItemsSource = LoadLogFileContent(LogFilePath)
                cmdPrint.IsEnabled = True
            Else
                cmdPrint.IsEnabled = False
            End If
        End If

        ' The base RaiseEvent uses the routed event stored in these args to find handlers.
        Dim newEventArgs As New RoutedEventArgs(LogFilePathChangedEvent)
        MyBase.RaiseEvent(newEventArgs)
    End Sub

    ' Provide CLR accessors for the event 
    Public Custom Event LogFilePathChanged As RoutedEventHandler
        AddHandler(value As RoutedEventHandler)
            ' Wrapping AddHandler and RemoveHandler lets Visual Basic code attach handlers to
            ' LogFilePathChanged with AddHandler or Handles, while the handlers live in the
            ' routed-event system.
            MyBase.AddHandler(LogFilePathChangedEvent, value)
        End AddHandler
        RemoveHandler(value As RoutedEventHandler)
            MyBase.RemoveHandler(LogFilePathChangedEvent, value)
        End RemoveHandler
        'für meine Test Anwendung
        RaiseEvent(sender As Object, e As RoutedEventArgs)
            ' The sender argument is ignored. The args must already carry LogFilePathChangedEvent,
            ' because the base RaiseEvent routes by that value.
            MyBase.RaiseEvent(e)
        End RaiseEvent
    End Event

#End Region

End Class
