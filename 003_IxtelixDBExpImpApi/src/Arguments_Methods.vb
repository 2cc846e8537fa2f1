' Reads command-line switches into an Arguments object, then opens the export or import progress
' window for the chosen process type and reports whether its view model succeeded. Instantiate
' fills the Arguments that Start later reads. Start prints help, version and logo output before
' choosing a window. The module-level CloseLibrary flag is shared state: Start resets it to False
' and checks it again before showing any dialog. TableInfoRow and TableInfoRows hold an
' XML-serializable table selection that tracks edits through a HasChanges flag, which rises from
' each row to the collection.
Option Strict On
Option Explicit On

Imports Ixtelix.Data.Encryptor
Imports System.Windows
Imports System.ComponentModel
Imports System.Collections.ObjectModel
Imports System.Xml.Serialization
Imports Ixtelix.Core
Imports Ixtelix.Tasks
Imports Ixtelix.Tasks.ImportExportHelper
Imports Ixtelix.Tasks.LogUtils


Friend Module ArgumentsExtension

    Public Const IS_TRIAL As Boolean = False
    ''' <summary>
    ''' Start resets this to False. A True value at either later check stops the progress window
    ''' from opening.
    ''' </summary>
    Public Property CloseLibrary As Boolean

    Public Property ZipIsExtracted As Boolean

    Public Property SkipDialaog As Boolean

    Friend Function Start(args As Arguments) As Boolean
        Log.Info(Utils.Version())
        CloseLibrary = False
        ShowArgs.ShowHelp(args.Help, args.Silent)
        ShowArgs.ShowVersion(args.Version, args.Silent)
        ShowArgs.ShowLogo(args.Logo, args.Silent)

        Dim result As Boolean = False
        Try

            ' The flag is read after the help, version and logo calls. If it became True during
            ' them, no window opens and the result stays False.
            If CloseLibrary = False Then
                ' A ProcessType other than Export or Import matches no case, so Start returns
                ' False.
                Select Case args.ProcessType
                    Case ImpExpProcess.Export
                        Dim win As New NewExportProgressWindow()
                        Dim viewModel As New NewExportProgressViewModel(args)
                        win.DataContext = viewModel
                        ' If the flag turns True after the view model is built, the dialog is
                        ' skipped but IsSuccessfully is still read from that view model.
                        If CloseLibrary = False Then win.ShowDialog()

                        ' ShowDialog blocks until the window closes, so the success flag is read
                        ' only after the run has ended.
                        result = viewModel.IsSuccessfully

                    Case ImpExpProcess.Import
                        Dim win As New NewImportProgressWindow()
                        Dim viewModel As New NewImportProgressViewModel(args)
                        win.DataContext = viewModel
                        If CloseLibrary = False Then win.ShowDialog()
                        result = viewModel.IsSuccessfully

                End Select
            End If

        Catch ex As Exception
            ' Any exception while building or running a window gives False, after it is logged as
            ' fatal and its message is printed to the console.
            result = False
            Log.Fatal(ex)
            Console.WriteLine(String.Format("THE END: {0}", ex.Message))
            Return result
        End Try

        Return result

    End Function

    Public Const TRIAL As Date = #6/30/2021#

    Friend Sub InitParameters()
        Try
            Console.Title = "Example Corp"
            ' If the largest width is under 100, this width is out of range. That error, like one
            ' from setting the title, is swallowed, and the console keeps its current size.
            Console.WindowWidth = Console.LargestWindowWidth - 100

        Catch ex As Exception

        End Try
    End Sub

    Friend Sub Instantiate(args As Arguments, clArgs As List(Of String))

        ShowArgs.ShowArguments(clArgs)

        ' With one entry or none, help is switched on. This happens even when that single entry is
        ' a switch such as -e.
        If clArgs.Count <= 1 Then
            args.Help = True
        End If
        ' Everything sits in one Try, so a switch that fails to convert (for example a
        ' non-numeric -buyr) skips all switches after it; the error is shown and ends the run.
        Try

            'hier müssen alle wichtigen argumente stehen, die sofort übernommen werden sollen
            For Each arg As String In clArgs

                ' Embedded line breaks are removed first, so exact-length checks such as the one
                ' for -i still match an argument that carries a trailing CRLF.
                If arg.Contains(vbCrLf) Then
                    arg = arg.Replace(vbCrLf, "")
                End If
                ' Only arguments starting with "-" or "/" are read; any other entry is
                ' ignored. A key must follow the prefix character directly (IndexOf = 1), so a
                ' value holding another key (-babdir:C:\Help) keeps its own switch. The first
                ' matching branch wins, so branch order decides between keys that overlap.
                If arg.StartsWith("-", StringComparison.OrdinalIgnoreCase) _
                    OrElse arg.StartsWith("/", StringComparison.OrdinalIgnoreCase) Then

                    ' The Length = 2 check keeps longer switches out of this branch. For example,
                    ' -impexname:x has an i at index 1 but a length of 12, so it falls through to
                    ' its own key.
                    If arg.IndexOf("i", 1, StringComparison.OrdinalIgnoreCase) <> -1 AndAlso arg.Length = 2 Then
                        args.ProcessType = ImpExpProcess.Import
                    ElseIf arg.IndexOf("e", 1, StringComparison.OrdinalIgnoreCase) <> -1 AndAlso arg.Length = 2 Then
                        args.ProcessType = ImpExpProcess.Export

                    ElseIf arg.IndexOf("buyr:", 1, StringComparison.OrdinalIgnoreCase) = 1 Then
                        ' The offset skips the prefix character plus the key. For example, -buyr:7
                        ' gives Substring(6) = "7", which is 7. A value that does not convert
                        ' throws.
                        args.Buyr = CInt(arg.Substring("buyr:".Length + 1))
                    ElseIf arg.IndexOf("impexname:", 1, StringComparison.OrdinalIgnoreCase) = 1 Then
                        ' Double and single quotes are removed anywhere in the value, not only at
                        ' its ends. For example, -impexname:"My Set" becomes My Set.
                        args.ImpexName = arg.Substring("impexname:".Length + 1).Replace("""", "").Replace("'", "")
                    ElseIf arg.IndexOf("odbc:", 1, StringComparison.OrdinalIgnoreCase) = 1 Then
                        args.Odbc = arg.Substring("odbc:".Length + 1).Replace("""", "").Replace("'", "")
                    ElseIf arg.IndexOf("server:", 1, StringComparison.OrdinalIgnoreCase) = 1 Then
                        args.Server = arg.Substring("server:".Length + 1).Replace("""", "").Replace("'", "")
                    ElseIf arg.IndexOf("log:", 1, StringComparison.OrdinalIgnoreCase) = 1 Then
                        args.Log = arg.Substring("log:".Length + 1).Replace("""", "").Replace("'", "")
                    ElseIf arg.IndexOf("dbname:", 1, StringComparison.OrdinalIgnoreCase) = 1 Then
                        args.DbName = arg.Substring("dbname:".Length + 1).Replace("""", "").Replace("'", "")
                    ElseIf arg.IndexOf("login:", 1, StringComparison.OrdinalIgnoreCase) = 1 Then
                        args.Login = arg.Substring("login:".Length + 1).Replace("""", "").Replace("'", "")
                    ElseIf arg.IndexOf("pw:", 1, StringComparison.OrdinalIgnoreCase) = 1 Then
                        args.Pw = arg.Substring("pw:".Length + 1).Replace("""", "").Replace("'", "")
                    ElseIf arg.IndexOf("tblnames:", 1, StringComparison.OrdinalIgnoreCase) = 1 Then 'zum archivieren einzelner tabellen
                        Dim value As String = arg.Substring("tblnames:".Length + 1).Replace("""", "").Replace("'", "")
                        ' Quotes are stripped before parsing, so -tblnames:'A,B' reaches the
                        ' parser as A,B.
                        ParseTableNamesArgument(args, value)
                    ElseIf arg.IndexOf("dbtype:", 1, StringComparison.OrdinalIgnoreCase) = 1 Then
                        ' The text is converted straight to the enum type. A value that does not
                        ' convert throws and skips every later switch.
                        args.DbType = CType(arg.Substring("dbtype:".Length + 1), DataBaseType)
                    ElseIf arg.IndexOf("conn:", 1, StringComparison.OrdinalIgnoreCase) = 1 Then
                        args.Conn = CType(arg.Substring("conn:".Length + 1), ConnType)
                    ElseIf arg.IndexOf("flavor:", 1, StringComparison.OrdinalIgnoreCase) = 1 Then 'Inform, Expert Central
                        ' Both spellings, flavor and flavour, set the same property. The last one
                        ' on the command line wins.
                        args.Flavour = CType(arg.Substring("flavor:".Length + 1), FlavourType)
                    ElseIf arg.IndexOf("flavour:", 1, StringComparison.OrdinalIgnoreCase) = 1 Then 'Inform, Expert Central
                        args.Flavour = CType(arg.Substring("flavour:".Length + 1), FlavourType)
                    ElseIf arg.IndexOf("help", 1, StringComparison.OrdinalIgnoreCase) = 1 Then
                        args.Help = True
                    ElseIf arg.IndexOf("?", 1, StringComparison.OrdinalIgnoreCase) = 1 OrElse (arg.IndexOf("h", 1, StringComparison.OrdinalIgnoreCase) = 1 AndAlso arg.Length = 2) Then 'same as help (-?, -h)
                        args.Help = True
                    ElseIf arg.IndexOf("mndname:", 1, StringComparison.OrdinalIgnoreCase) = 1 Then
                        ' The mndname value must be numeric, because it is stored as an integer in
                        ' MndNbr.
                        args.MndNbr = CInt(arg.Substring("mndname:".Length + 1))
                    ElseIf arg.IndexOf("silent:", 1, StringComparison.OrdinalIgnoreCase) = 1 Then
                        Dim value As String = arg.Substring("silent:".Length + 1)
                        ' Only True or Yes, in any case, turn silent mode on. Any other value,
                        ' including an empty one, turns it off.
                        If value.Equals("True", StringComparison.OrdinalIgnoreCase) OrElse value.Equals("Yes", StringComparison.OrdinalIgnoreCase) Then
                            args.Silent = True
                        Else
                            args.Silent = False
                        End If
                    ElseIf arg.IndexOf("crypted:", 1, StringComparison.OrdinalIgnoreCase) = 1 Then
                        Dim value As String = arg.Substring("crypted:".Length + 1)
                        If value.Equals("True", StringComparison.OrdinalIgnoreCase) OrElse value.Equals("Yes", StringComparison.OrdinalIgnoreCase) Then
                            args.Crypted = True
                        Else
                            args.Crypted = False
                        End If

                    ElseIf arg.IndexOf("loadtype:", 1, StringComparison.OrdinalIgnoreCase) = 1 Then 'defines the preknown savings after export 
                        ' The value is lowercased, so -loadtype:A also works. An unknown letter
                        ' leaves LoadType unchanged.
                        Dim value As String = arg.Substring("loadtype:".Length + 1).ToLower()
                        Select Case value
                            Case "a" '-loadtype:a = ADD
                                args.LoadType = LoadType.Add
                            Case "o" '-loadtype:o = OVERWRITE
                                args.LoadType = LoadType.Overwrite
                            Case "u" '-loadtype:u = UPDATE
                                args.LoadType = LoadType.Update
                        End Select
                    ElseIf arg.IndexOf("babdir:", 1, StringComparison.OrdinalIgnoreCase) = 1 Then
                        args.BabDir = arg.Substring("babdir:".Length + 1).Replace("""", "").Replace("'", "")
                    ElseIf arg.IndexOf("zipdir:", 1, StringComparison.OrdinalIgnoreCase) = 1 Then
                        args.ZipDir = arg.Substring("zipdir:".Length + 1).Replace("""", "").Replace("'", "")
                    ElseIf arg.IndexOf("rptdir:", 1, StringComparison.OrdinalIgnoreCase) = 1 Then
                        args.RptDir = arg.Substring("rptdir:".Length + 1).Replace("""", "").Replace("'", "")
                    End If
                End If

            Next

        Catch ex As Exception
            Log.Error(ex)
            ' The message is the localized incorrect-argument text, a line break, and then the
            ' exception message.
            ShowError(String.Format("{1}{0}{2}", vbCrLf, GlobalStrings.IncorrectArgument, ex.Message), args.Silent)
        End Try

    End Sub

    ''' <summary>
    ''' Builds the table list from the -tblnames value. The value can be a file path (any value with
    ''' a backslash), a comma-separated list, or a single name. An empty value or * leaves the
    ''' collection empty. Failures are shown instead of thrown, and TblNamesList then keeps its
    ''' previous value.
    ''' </summary>
    Private Sub ParseTableNamesArgument(args As Arguments, tblNames As String)
        Try
            Dim tblNamesArray As TableInfoCollection = New TableInfoCollection()
            ' An empty value and * both skip parsing and store an empty collection.
            Select Case tblNames
                Case String.Empty
                Case "*"
                Case Else
                    'checken ob das NamesArray ein File ist welches zuerst geladen werden muss
                    If tblNames.Contains("\") Then 'ist ein eindeutiges zeichen eines dateipfades
                        If ExistFile(tblNames) Then
                            'konvertiere nach namesarray
                            tblNamesArray = FileToTableInfo(tblNames)
                        Else
                            'mit fehlermeldung abbrechen
                            ShowError(String.Format("{0} : {1}", GlobalStrings.FileDoesNotExist, tblNames), args.Silent)
                            ' The error is shown here and then thrown. The throw skips the
                            ' assignment below and lands in the Catch, which shows the message
                            ' again under -tblnames.
                            Throw New InvalidOperationException(String.Format("{0} : {1}", GlobalStrings.FileDoesNotExist, tblNames))
                        End If
                    Else
                        If tblNames.Contains(",") Then
                            ' For example, Orders,Items is split on commas into two entries,
                            ' Orders and Items.
                            tblNamesArray = ConvertListStringToTableInfo(ConvertStringToListString(tblNames, ","c))
                        Else
                            ' Text without a comma or backslash becomes a single entry named after
                            ' the whole value.
                            Dim tblInfo = New TableInfo()
                            tblInfo.TableName = tblNames
                            tblNamesArray.Add(tblInfo)
                        End If
                    End If
            End Select

            ' A new collection replaces the old one, so a repeated -tblnames switch keeps only its
            ' last value.
            args.TblNamesList = tblNamesArray

        Catch ex As Exception
            Log.Error(ex)
            ShowError(String.Format("-tblnames{0}{1}{2}", vbCrLf, vbCrLf, ex.Message), args.Silent)
        End Try
    End Sub

    ''' <summary>
    ''' In non-silent runs, this waits for a key before exit. ReadKey(True) keeps the pressed key
    ''' from being echoed.
    ''' </summary>
    Public Sub CloseConsole(silent As Boolean)
        If Not silent Then
            Console.WriteLine()
            Console.WriteLine(GlobalStrings.PressAnyKeyToExit)
            Console.ReadKey(True)
        End If
    End Sub
    ''' <summary>
    ''' Formats every argument on its own line for logging. The password prints as **** when it is
    ''' set and as nothing when it is empty, so its value never appears in the text.
    ''' </summary>
    Friend Function Print(args As Arguments) As String
        Return "Arguments { " & vbCrLf &
            "        ImportExport: " & args.ProcessType.ToString() & vbCrLf &
            "        Flavour: " & args.Flavour & vbCrLf &
            "        Silent: " & args.Silent & vbCrLf &
            "        DbName: " & args.DbName & vbCrLf &
            "        ImpexName: " & args.ImpexName & vbCrLf &
            "        Log: " & args.Log & vbCrLf &
            "        MndName: " & args.MndNbr & vbCrLf &
            "        Buyr: " & args.Buyr & vbCrLf &
            "        DbType: " & args.DbType & vbCrLf &
            "        Conn: " & args.Conn & vbCrLf &
            "        Login: " & args.Login & vbCrLf &
            "        Pw: " & If(String.IsNullOrEmpty(args.Pw), "", "****") & vbCrLf &
            "        Odbc: " & args.Odbc & vbCrLf &
            "        Server: " & args.Server & vbCrLf &
            "        Tblnames: " & ConvertListToString(ConvertTableInfoToListString(args.TblNamesList), ", ") & vbCrLf &
            "        Crypted: " & args.Crypted & vbCrLf &
            "        LoadType: " & args.LoadType.ToString() & vbCrLf &
            "        BabDir: " & args.BabDir & vbCrLf &
            "        ZipDir: " & args.ZipDir & vbCrLf &
            "        RptDir: " & args.RptDir & vbCrLf &
            vbTab & vbTab & vbTab & vbTab & " BabPath: Not Implemented Yet" & vbCrLf &
            "        TempDir: " & args.TempDir & vbCrLf &
            "}"
    End Function

End Module

''' <summary>
''' One table in a selection. Name and IsSelected serialize as XML attributes, and Where serializes
''' as an element. Any change to these three marks the row as changed.
''' </summary>
<XmlType>
Public Class TableInfoRow
    Implements INotifyPropertyChanged, INotifyHasChanges

    Private _isSelected As Boolean
    Private _name As String
    Private _where As String

    ''' <summary>
    ''' The parameterless constructor lets XmlSerializer create rows while reading.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Fields are set directly, so a new row raises no events and starts with HasChanges False.
    ''' </summary>
    Public Sub New(name As String, Optional where As String = "", Optional isSelected As Boolean = False)
        _name = name
        _where = where
        _isSelected = isSelected
    End Sub

#Region "INotifyHasChanges"
    ''' <summary>
    ''' Backed by _HasChanges, which only SetHasChanges and SetNoHasChanges change. A read-only
    ''' property is not written to XML.
    ''' </summary>
    Public ReadOnly Property HasChanges As Boolean Implements INotifyHasChanges.HasChanges
    <XmlAttribute>
    Public Property IsSelected As Boolean
        Get
            Return _isSelected
        End Get
        Set(value As Boolean)
            If Not Equals(_isSelected, value) Then
                _isSelected = value
                OnPropertyChanged("IsSelected")
            End If
        End Set
    End Property

    <XmlAttribute>
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            If Not Equals(_name, value) Then
                _name = value
                OnPropertyChanged("Name")
            End If
        End Set
    End Property

    ''' <summary>
    ''' With DefaultValue(""), XmlSerializer leaves out an empty Where element.
    ''' </summary>
    <XmlElement, DefaultValue("")>
    Public Property Where As String
        Get
            Return _where
        End Get
        Set(value As String)
            If Not Equals(_where, value) Then
                _where = value
                OnPropertyChanged("Where")
            End If
        End Set
    End Property

    ''' <summary>
    ''' HasChangesChanged fires only when the flag actually flips, so repeated edits raise it once.
    ''' </summary>
    Public Sub SetHasChanges() Implements INotifyHasChanges.SetHasChanges
        If Not _HasChanges Then
            _HasChanges = True
            OnHasChangesChanged(_HasChanges)
        End If
    End Sub

    Public Sub SetNoHasChanges() Implements INotifyHasChanges.SetNoHasChanges
        If _HasChanges Then
            _HasChanges = False
            OnHasChangesChanged(_HasChanges)
        End If
    End Sub

    Protected Overridable Sub OnPropertyChanged(propertyName As String)
        ' The first real property change marks the row, so HasChangesChanged is raised before
        ' PropertyChanged. The HasChanges name itself is never counted as an edit.
        If Not String.Equals(propertyName, "HasChanges") AndAlso Not _HasChanges Then SetHasChanges()
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Public Event HasChangesChanged(sender As Object, e As HasChangesEventArgs) Implements INotifyHasChanges.HasChangesChanged

    Private Sub OnHasChangesChanged(hasChanges As Boolean)
        RaiseEvent HasChangesChanged(Me, New HasChangesEventArgs(hasChanges))
    End Sub
#End Region

End Class

''' <summary>
''' A row collection whose HasChanges becomes True when a row is inserted or any row reports a
''' change.
''' </summary>
<XmlType>
Public Class TableInfoRows
    Inherits ObservableCollection(Of TableInfoRow)
    Implements INotifyHasChanges

    ''' <summary>
    ''' Add also routes through InsertItem, so filling the collection, including during
    ''' deserialization, leaves HasChanges True until SetNoHasChanges is called.
    ''' </summary>
    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As TableInfoRow)
        AddHandler item.HasChangesChanged, AddressOf Item_HasChangesChanged
        MyBase.InsertItem(index, item)
        SetHasChanges()
    End Sub

    Private Sub Item_HasChangesChanged(sender As Object, e As HasChangesEventArgs)
        ' Only a rise to True is passed up. A row being cleared never clears the collection.
        If e.HasChanges Then SetHasChanges()
    End Sub

#Region "INotifyHasChanges"
    Public ReadOnly Property HasChanges As Boolean Implements INotifyHasChanges.HasChanges

    Public Event HasChangesChanged(sender As Object, e As HasChangesEventArgs) Implements INotifyHasChanges.HasChangesChanged

    Private Sub OnHasChangesChanged(hasChanges As Boolean)
        RaiseEvent HasChangesChanged(Me, New HasChangesEventArgs(hasChanges))
    End Sub

    Public Sub SetHasChanges() Implements INotifyHasChanges.SetHasChanges
        If Not _HasChanges Then
            _HasChanges = True
            OnHasChangesChanged(_HasChanges)
        End If
    End Sub

    Public Sub SetNoHasChanges() Implements INotifyHasChanges.SetNoHasChanges
        If _HasChanges Then
            _HasChanges = False
            OnHasChangesChanged(_HasChanges)
        End If

        ' Rows are cleared after the collection. Their False notifications are ignored by
        ' Item_HasChangesChanged, so the collection stays clean.
        For Each item As TableInfoRow In Me
            item.SetNoHasChanges()
        Next
    End Sub

#End Region

End Class
