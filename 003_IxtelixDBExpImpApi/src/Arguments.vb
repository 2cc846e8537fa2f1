' Holds the settings of one database import or export run and makes them bindable and persistable.
' Every property setter writes its field only when the value differs, then goes through
' OnPropertyChanged. That method marks the object dirty, handles the side effects of TblNamesFile
' and ImpexName, and raises PropertyChanged. Save and Load round-trip the settings through
' XmlSerializer, either to GeneratorBatchArgs.xml beside the executable or to a given path, and
' clear the dirty flag afterwards. ProcessType, IsImport and IsExport keep each other consistent,
' and the dump header is either read lazily from the import archive or built from the current
' settings by CreateDumpHeader.
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports System.Xml.Serialization
Imports Ixtelix.Core

''' <summary>
''' XmlRoot and XmlType are given without arguments, so the class keeps its default XML names and
''' the root element is Arguments.
''' </summary>
<Serializable()>
<XmlRoot()>
<XmlType()>
Public Class Arguments : Implements INotifyPropertyChanged, INotifyHasChanges


#Region "'c0Object_Fields' Fields Definitions"
    Private _isImport As Boolean
    Private _isExport As Boolean
    Private _help As Boolean
    Private _version As Boolean
    Private _logo As Boolean
    Private _flavour As FlavourType
    Private _silent As Boolean
    Private _dbname As String
    Private _impexname As String
    Private _log As String
    Private _mndNbr As Int32
    Private _buyr As Int32
    Private _login As String
    Private _pw As String
    Private _odbc As String
    Private _server As String
    Private _TblNamesList As TableInfoCollection
    Private _TblNamesFile As String
    Private _crypted As Boolean
    Private _loadType As LoadType
    Private _babdir As String
    Private _zipdir As String
    Private _rptdir As String
    Private _ziplist As List(Of String)
    Private _bablist As List(Of String)
    Private _rptlist As List(Of String)
    Private _Message As String
    ''' <summary>
    ''' Stays empty until TempDir is first read; OnPropertyChanged tests this field rather than the
    ''' property, so a name change never resolves a temp directory just to delete it.
    ''' </summary>
    Private _TempDir As String
    Private _DumpHeader As DumpHeader
    Private _processType As ImpExpProcess
    Private _conn As ConnType
    Private _dbType As DataBaseType
    ''' <summary>
    ''' Declared WithEvents so that its HasChangesChanged reaches _tableList_HasChangesChanged;
    ''' assigning a new list through TableList detaches the handler from the old list and attaches
    ''' it to the new one.
    ''' </summary>
    Private WithEvents _tableList As TableInfoRows
    Private _ZipName As String


#End Region

#Region "Properties"


    ''' <summary>
    ''' Created on first read, so callers and the serializer never get Nothing; each row is written
    ''' as a TableInfoRow element.
    ''' </summary>
    <XmlElement("TableInfoRow")>
    Public Property TableList As TableInfoRows
        Get
            If _tableList Is Nothing Then _tableList = New TableInfoRows

            Return _tableList
        End Get

        Set
            If Not Object.Equals(_tableList, Value) Then
                _tableList = Value
                OnPropertyChanged("TableList")
            End If
        End Set

    End Property

    <XmlAttribute()>
    Public Property Help() As Boolean
        Get
            Return _help
        End Get
        Set(ByVal Value As Boolean)
            If _help <> Value Then
                _help = Value
                OnPropertyChanged("Help")
            End If
        End Set
    End Property

    <XmlAttribute()>
    Public Property IsImport() As Boolean
        Get
            Return _isImport
        End Get
        Set
            If _isImport <> Value Then
                _isImport = Value
                ' Only setting the flag to True changes ProcessType; the ProcessType setter then
                ' sets IsExport to False, and its call back into IsImport is a no-op because
                ' _isImport already holds the new value. Clearing the flag leaves ProcessType as
                ' it was, so both flags can be False at once.
                If Value = True Then
                    ProcessType = ImpExpProcess.Import
                End If
                OnPropertyChanged("IsImport")
            End If
        End Set
    End Property

    <XmlAttribute()>
    Public Property IsExport() As Boolean
        Get
            Return _isExport
        End Get
        Set
            If _isExport <> Value Then
                _isExport = Value
                ' Mirror of IsImport: True switches ProcessType to Export, which in turn clears
                ' IsImport.
                If Value = True Then
                    ProcessType = ImpExpProcess.Export
                End If
                OnPropertyChanged("IsExport")
            End If
        End Set
    End Property


    <XmlAttribute()>
    Public Property Version() As Boolean
        Get
            Return _version
        End Get
        Set(ByVal Value As Boolean)
            If _version <> Value Then
                _version = Value
                OnPropertyChanged("Version")
            End If
        End Set
    End Property

    <XmlAttribute()>
    Public Property Logo() As Boolean
        Get
            Return _logo
        End Get
        Set(ByVal Value As Boolean)
            If _logo <> Value Then
                _logo = Value
                OnPropertyChanged("Logo")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Copied into new headers by CreateDumpHeader and compared against an import's header Flavour
    ''' by CheckDumpFile.
    ''' </summary>
    <XmlAttribute()>
    Public Property Flavour() As FlavourType
        Get
            Return _flavour
        End Get
        Set(ByVal Value As FlavourType)
            If _flavour <> Value Then
                _flavour = Value
                OnPropertyChanged("Flavour")
            End If
        End Set
    End Property

    <XmlAttribute()>
    Public Property Silent() As Boolean
        Get
            Return _silent
        End Get
        Set(ByVal Value As Boolean)
            If _silent <> Value Then
                _silent = Value
                OnPropertyChanged("Silent")
            End If
        End Set
    End Property


    <XmlAttribute()>
    Public Property DbName() As String
        Get
            Return _dbname
        End Get
        Set
            If Not Object.Equals(_dbname, Value) Then
                _dbname = Value
                OnPropertyChanged("DbName")
            End If
        End Set
    End Property


    ''' <summary>
    ''' Path of the archive read by the DumpHeader getter and ExtractZip; a change here triggers the
    ''' cleanup in OnPropertyChanged.
    ''' </summary>
    <XmlAttribute()>
    Public Property ImpexName() As String
        Get
            Return _impexname
        End Get
        Set
            If Not Object.Equals(_impexname, Value) Then
                _impexname = Value
                OnPropertyChanged("ImpexName")
            End If
        End Set
    End Property

    <XmlAttribute()>
    Public Property Log() As String
        Get
            Return _log
        End Get
        Set(ByVal Value As String)
            If Not Object.Equals(_log, Value) Then
                _log = Value
                OnPropertyChanged("Log")
            End If
        End Set
    End Property

    <XmlAttribute()>
    Public Property MndNbr() As Int32
        Get
            Return _mndNbr
        End Get
        Set(ByVal Value As Int32)
            If Not Object.Equals(_mndNbr, Value) Then
                _mndNbr = Value
                OnPropertyChanged("MndNbr")
            End If
        End Set
    End Property

    <XmlAttribute()>
    Public Property Buyr() As Int32
        Get
            Return _buyr
        End Get
        Set(ByVal Value As Int32)
            If _buyr <> Value Then
                _buyr = Value
                OnPropertyChanged("Buyr")
            End If
        End Set
    End Property

    <XmlAttribute()>
    Public Property DbType() As DataBaseType
        Get
            Return _dbType
        End Get
        Set(ByVal Value As DataBaseType)
            If _dbType <> Value Then
                _dbType = Value
                OnPropertyChanged("DbType")
            End If
        End Set
    End Property


    <XmlAttribute()>
    Public Property Conn() As ConnType
        Get
            Return _conn
        End Get
        Set(ByVal Value As ConnType)
            If _conn <> Value Then
                _conn = Value
                OnPropertyChanged("Conn")
            End If
        End Set
    End Property

    <XmlAttribute()>
    Public Property Login() As String
        Get
            Return _login
        End Get
        Set
            If Not Object.Equals(_login, Value) Then
                _login = Value
                OnPropertyChanged("Login")
            End If
        End Set
    End Property

    <XmlAttribute()>
    Public Property Pw() As String
        Get
            Return _pw
        End Get
        Set
            If Not Object.Equals(_pw, Value) Then
                _pw = Value
                OnPropertyChanged("Pw")
            End If
        End Set
    End Property

    <XmlAttribute()>
    Public Property Odbc() As String
        Get
            Return _odbc
        End Get
        Set
            If Not Object.Equals(_odbc, Value) Then
                _odbc = Value
                OnPropertyChanged("Odbc")
            End If
        End Set
    End Property

    <XmlAttribute()>
    Public Property Server() As String
        Get
            Return _server
        End Get
        Set
            If Not Object.Equals(_server, Value) Then
                _server = Value
                OnPropertyChanged("Server")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Not serialized: it is rebuilt from the file named by TblNamesFile whenever that property
    ''' changes, including when XmlSerializer assigns TblNamesFile during Load.
    ''' </summary>
    <XmlIgnore()>
    Public Property TblNamesList As TableInfoCollection
        Get

            If _TblNamesList Is Nothing Then _TblNamesList = New TableInfoCollection
            Return _TblNamesList


        End Get

        Set
            If Not Object.Equals(_TblNamesList, Value) Then
                _TblNamesList = Value
                OnPropertyChanged("TblNamesList")
            End If
        End Set

    End Property

    ''' <summary>
    ''' Serialized as a child element named TblNames rather than as an attribute.
    ''' </summary>
    <XmlElement(GetType(String), ElementName:="TblNames")>
    Public Property TblNamesFile As String
        Get
            Return _TblNamesFile
        End Get
        Set
            If Not Object.Equals(_TblNamesFile, Value) Then
                _TblNamesFile = Value
                OnPropertyChanged("TblNamesFile")
            End If
        End Set
    End Property

    <XmlAttribute()>
    Public Property Crypted() As Boolean
        Get
            Return _crypted
        End Get
        Set(ByVal Value As Boolean)
            If _crypted <> Value Then
                _crypted = Value
                OnPropertyChanged("Crypted")
            End If
        End Set
    End Property


    <XmlAttribute()>
    Public Property LoadType() As LoadType
        Get
            Return _loadType
        End Get
        Set
            If Not Object.Equals(_loadType, Value) Then
                _loadType = Value
                OnPropertyChanged("LoadType")
            End If
        End Set
    End Property

    <XmlAttribute()>
    Public Property BabDir() As String
        Get
            Return _babdir
        End Get
        Set
            If Not Object.Equals(_babdir, Value) Then
                _babdir = Value
                OnPropertyChanged("BabDir")
            End If
        End Set
    End Property

    <XmlAttribute()>
    Public Property ZipDir() As String
        Get
            Return _zipdir
        End Get
        Set
            If Not Object.Equals(_zipdir, Value) Then
                _zipdir = Value
                OnPropertyChanged("ZipDir")
            End If
        End Set
    End Property

    <XmlAttribute()>
    Public Property RptDir() As String
        Get
            Return _rptdir
        End Get
        Set
            If Not Object.Equals(_rptdir, Value) Then
                _rptdir = Value
                OnPropertyChanged("RptDir")
            End If
        End Set
    End Property

    <XmlAttribute()>
    Public Property ZipFileList As List(Of String)
        Get
            Return _ziplist
        End Get
        Set
            If Not Object.Equals(_ziplist, Value) Then
                _ziplist = Value
                OnPropertyChanged("ZipFileList")
            End If
        End Set
    End Property

    <XmlAttribute()>
    Public Property BabFileList As List(Of String)
        Get
            Return _bablist
        End Get
        Set
            If Not Object.Equals(_bablist, Value) Then
                _bablist = Value
                OnPropertyChanged("BabFileList")
            End If
        End Set
    End Property

    <XmlAttribute()>
    Public Property RptFileList As List(Of String)
        Get
            Return _rptlist
        End Get
        Set
            If Not Object.Equals(_rptlist, Value) Then
                _rptlist = Value
                OnPropertyChanged("RptFileList")
            End If
        End Set
    End Property

    <XmlIgnore()>
    Public Property Message As String
        Get
            Return _Message
        End Get
        Set
            If Not Object.Equals(_Message, Value) Then
                _Message = Value
                OnPropertyChanged("Message")
            End If
        End Set
    End Property


    <XmlIgnore()>
    Public Property DumpHeader As DumpHeader
        Get
            ' Reads the header lazily, only for an import whose archive exists and when nothing is
            ' cached yet. If ReadDumpHeaderFromZip returns False the field stays Nothing, so the
            ' next read tries again; an export never reads a file and returns whatever was
            ' assigned.
            If ProcessType = ImpExpProcess.Import AndAlso Not String.IsNullOrWhiteSpace(ImpexName) AndAlso File.Exists(ImpexName) AndAlso _DumpHeader Is Nothing Then
                Dim tmpDumpHeader As New DumpHeader
                If tmpDumpHeader.ReadDumpHeaderFromZip(ImpexName) Then
                    _DumpHeader = tmpDumpHeader
                End If
            End If

            Return _DumpHeader
        End Get
        Set
            If Not Object.Equals(_DumpHeader, Value) Then
                _DumpHeader = Value
                OnPropertyChanged("DumpHeader")
            End If
        End Set
    End Property

    <XmlIgnore()>
    Friend ReadOnly Property TempDir As String
        Get
            ' Resolved once through Utils.GetIxtelixTempDir and cached; a blank value causes
            ' another lookup on the next read.
            If String.IsNullOrWhiteSpace(_TempDir) Then _TempDir = Utils.GetIxtelixTempDir()
            Return _TempDir
        End Get
    End Property

    <XmlAttribute()>
    Public Property ProcessType() As ImpExpProcess
        Get
            Return _processType
        End Get
        Set(ByVal Value As ImpExpProcess)
            If _processType <> Value Then
                _processType = Value
                ' Any value other than Import counts as export. The IsImport and IsExport setters
                ' call back into this property, but _processType is already updated, so that
                ' recursion ends at the first equality check.
                If Value = ImpExpProcess.Import Then
                    Me.IsImport = True
                    Me.IsExport = False
                Else
                    Me.IsExport = True
                    Me.IsImport = False
                End If
                OnPropertyChanged("ProcessType")
            End If
        End Set
    End Property

    <XmlIgnore()>
    Public ReadOnly Property Provider As Ixtelix.Data.Core.ProviderName
        Get
            ' An ODBC connection (DSN) goes through the ODBC provider, as in SingletonPattern. Else
            ' every database type other than MSSqlServer maps to the Oracle client.
            If Conn = ConnType.ODBC Then Return Ixtelix.Data.Core.ProviderName.Odbc
            If DbType = DataBaseType.MSSqlServer Then
                Return Ixtelix.Data.Core.ProviderName.SqlClient
            End If

            Return Ixtelix.Data.Core.ProviderName.OracleClient
        End Get
    End Property

    <XmlIgnore()>
    Public ReadOnly Property ConnectionString As String
        Get
            ' Credentials are passed in both modes; only the target of the connection differs.
            Dim ConnStringHelper As New Ixtelix.Data.Core.DbConnectionStringHelper(Provider) With {
                .UserName = Login,
                .Password = Pw
            }

            ' With an ODBC connection the DSN held in Odbc is used and Server and DbName are left
            ' out of the string.
            If Conn = ConnType.ODBC Then
                ConnStringHelper.DSN = Odbc
            Else
                ConnStringHelper.DbServer = Server
                ConnStringHelper.Database = DbName
            End If
            Return ConnStringHelper.ConnectionString
        End Get
    End Property


#End Region

#Region "Extension"
    ''' <summary>
    ''' Hiermit kann die Einstellungn auf Default zurückgesetzt werden
    ''' </summary>
    Public Sub ResetArgumentsToDefault()
        ' Each assignment below goes through a setter and may mark the object dirty;
        ' SetNoHasChanges at the end clears that, so a freshly reset object counts as unchanged.
        ' ImpexName, Log, Help, Version, Logo and the three file lists are not touched here.
        ProcessType = ImpExpProcess.Import
        LoadType = LoadType.Add
        Flavour = FlavourType.Obolus
        Silent = False
        Crypted = False
        Conn = ConnType.ODBC
        DbType = DataBaseType.MSSqlServer
        Server = ""
        DbName = ""
        Login = ""
        Pw = ""
        TblNamesFile = ""
        ZipDir = ""
        BabDir = ""
        RptDir = ""
        MndNbr = 0
        Buyr = 0
        ' The new list takes over the HasChangesChanged subscription via WithEvents, and the
        ' following SetNoHasChanges also clears that list's own flag.
        TableList = New TableInfoRows
        SetNoHasChanges()
    End Sub

    ''' <summary>
    ''' Hier wird der DumpHeader erstellt
    ''' </summary>
    ''' <returns></returns>
    Public Function CreateDumpHeader() As DumpHeader
        Dim tmpDumpHeader As New DumpHeader

        ' OptionCode depends on the flavour and on which of MndNbr and Buyr are nonzero. For
        ' Obolus, MndNbr 0 gives 0, MndNbr 5 with Buyr 0 gives 1, and MndNbr 5 with Buyr 3 gives
        ' 2. For Seek and Seek_Obolus only MndNbr counts, so MndNbr 5 with Buyr 3 gives 1. Every
        ' other flavour gives 0.
        Select Case Flavour
            Case FlavourType.Obolus
                If MndNbr = 0 Then
                    tmpDumpHeader.OptionCode = 0
                ElseIf Buyr = 0 Then
                    tmpDumpHeader.OptionCode = 1
                Else
                    tmpDumpHeader.OptionCode = 2
                End If

            Case FlavourType.Seek, FlavourType.Seek_Obolus
                If MndNbr = 0 Then

                    tmpDumpHeader.OptionCode = 0
                Else
                    tmpDumpHeader.OptionCode = 1
                End If

            Case Else
                tmpDumpHeader.OptionCode = 0
        End Select

        tmpDumpHeader.CompanyNr = MndNbr
        tmpDumpHeader.BusinessYearNr = Buyr

        tmpDumpHeader.Flavour = Flavour

        tmpDumpHeader.DBName = DbName
        tmpDumpHeader.SqlServer = Server
        tmpDumpHeader.DBAppName = Utils.GetTypeDB(DbType)
        Return tmpDumpHeader

    End Function

    ''' <summary>
    ''' Prüft die Kompabilität vom Dumpfile wenn es ein Importfile ist
    ''' </summary>
    ''' <returns></returns>
    Public Function CheckDumpFile() As Boolean
        ' An export needs no existing dump, so it always passes. For an import, reading DumpHeader
        ' may trigger the lazy read of ImpexName; a missing or unreadable archive yields False, as
        ' does a dump whose Flavour differs from the current one.
        Dim result As Boolean
        If ProcessType = ImpExpProcess.Export Then
            result = True
        ElseIf DumpHeader Is Nothing Then
            result = False
        ElseIf DumpHeader.Flavour = Flavour Then
            result = True
        Else
            result = False
        End If
        Return result
    End Function

    ''' <summary>
    ''' Entpack das Zip File
    ''' </summary>
    Private Sub ExtractZip()
        ' ArgumentsExtension.ZipIsExtracted is a shared flag, so extraction runs once until
        ' OnPropertyChanged resets it on an ImpexName change. The temp directory is wiped first so
        ' files from an earlier archive do not remain; with a blank ImpexName it is still wiped
        ' but the flag stays False.
        If Not ArgumentsExtension.ZipIsExtracted Then
            UtilsFile.DeleteDirectoryForce(TempDir, True)


            If Not (String.IsNullOrWhiteSpace(ImpexName)) Then
                If Not File.Exists(ImpexName) Then

                    ' A named but missing archive raises an exception instead of being skipped,
                    ' and the extraction flag stays unset.
                    Throw New FileNotFoundException("Die Datei konnte nicht gefunden werden.", ImpexName)
                End If
                FileImport.OpenFileZip(ImpexName, TempDir)
                ArgumentsExtension.ZipIsExtracted = True
            End If

        End If
    End Sub
#End Region


#Region "Save Load Implementation"
    Private ReadOnly Property XmlFilePath As String
        Get
            ' Default settings file: a fixed name in the directory returned by
            ' UtilsFile.GetExePath.
            Return $"{UtilsFile.GetExePath()}\GeneratorBatchArgs.xml"
        End Get
    End Property

    Private _HasChanges As Boolean

    Public ReadOnly Property HasChanges As Boolean Implements INotifyHasChanges.HasChanges
        Get
            Return _HasChanges
        End Get
    End Property

    ''' <summary>
    ''' If the file is absent, the current state is written first, so the following read returns the
    ''' current values instead of failing on a missing file.
    ''' </summary>
    Private Sub CheckXmlFile()
        If Not File.Exists(XmlFilePath) Then
            Save()
        End If
    End Sub
    Private Sub CheckXmlFile(ByVal path As String)
        If Not File.Exists(path) Then
            Save(path)
        End If
    End Sub

    Public Sub Save()
        ' False opens the file for overwrite, so each save replaces the previous content;
        ' afterwards the object counts as unchanged.
        Using writer = New StreamWriter(XmlFilePath, False)
            Dim x As XmlSerializer = New XmlSerializer(GetType(Arguments))
            x.Serialize(writer, Me)
        End Using
        SetNoHasChanges()
    End Sub


    Public Sub Save(ByVal path As String)
        Using writer = New StreamWriter(path, False)
            Dim x As XmlSerializer = New XmlSerializer(GetType(Arguments))
            x.Serialize(writer, Me)
        End Using
        SetNoHasChanges()
    End Sub

    Public Sub Load()
        Me.CheckXmlFile()
        Dim x As XmlSerializer = New XmlSerializer(GetType(Arguments))
        Dim arguments As Arguments = Nothing
        Using fs = File.OpenRead(Me.XmlFilePath)
            arguments = CType(x.Deserialize(fs), Arguments)
        End Using
        ' Deserialization yields a separate Arguments object; CopyPropertyValues is called with Me
        ' so its values end up on this instance, which keeps existing references and
        ' PropertyChanged subscribers. SetNoHasChanges then clears any dirty flag those writes
        ' raised.
        arguments.CopyPropertyValues(Me)
        SetNoHasChanges()
    End Sub

    Public Sub Load(ByVal path As String)
        ' Same as Load, but a missing file at path is first created from the current state.
        Me.CheckXmlFile(path)
        Dim x As XmlSerializer = New XmlSerializer(GetType(Arguments))
        Dim arguments As Arguments = Nothing
        Using fs = File.OpenRead(path)
            arguments = CType(x.Deserialize(fs), Arguments)
        End Using
        arguments.CopyPropertyValues(Me)
        SetNoHasChanges()
    End Sub

#End Region

#Region "Implementation of Interfaces"

#Region "INotifyPropertyChanged"
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Overridable Sub OnPropertyChanged(ByVal propertyName As String)
        ' Every notification except HasChanges itself marks the object dirty. The exclusion
        ' matters for SetNoHasChanges, which clears the flag and then raises HasChanges; without
        ' it that notification would set the flag straight back.
        If Not String.Equals(propertyName, "HasChanges") Then
            If Me._HasChanges = False Then
                SetHasChanges()
            End If
        End If

        Select Case propertyName
            Case "TblNamesFile"
                ' Reloads the table list from the newly named file; the assignment re-enters this
                ' method with TblNamesList.
                Me.TblNamesList = UtilsFile.FileToTableInfo(Me.TblNamesFile)
            Case "ImpexName"
                ' A new archive invalidates what was derived from the old one: the extraction flag
                ' is cleared, the temp directory is deleted only if it was already resolved, and
                ' the cached header is dropped so the DumpHeader getter reads the new archive on
                ' demand.
                ArgumentsExtension.ZipIsExtracted = False
                If Not String.IsNullOrWhiteSpace(_TempDir) Then
                    UtilsFile.DeleteDirectoryForce(TempDir, True)
                End If
                Me.DumpHeader = Nothing
        End Select
        ' Raised after the side effects above, so listeners already see the reloaded TblNamesList
        ' or the cleared DumpHeader.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

#Region "INotifyHasChanges"

    Public Sub SetHasChanges() Implements INotifyHasChanges.SetHasChanges
        ' Acts only on a real transition, raising both PropertyChanged for HasChanges and
        ' HasChangesChanged.
        If Not _HasChanges Then
            _HasChanges = True
            OnPropertyChanged("HasChanges")
            OnHasChangesChanged(_HasChanges)
        End If
    End Sub
    Public Sub SetNoHasChanges() Implements INotifyHasChanges.SetNoHasChanges
        If _HasChanges Then
            _HasChanges = False
            OnPropertyChanged("HasChanges")
            OnHasChangesChanged(_HasChanges)
        End If

        ' Runs even when this object was already clean; the field is read directly so a list that
        ' was never read is not created just to be cleared.
        If _tableList IsNot Nothing Then
            _tableList.SetNoHasChanges()
        End If
    End Sub

    Protected Overridable Sub OnHasChangesChanged(ByVal hasChanges As Boolean)
        RaiseEvent HasChangesChanged(Me, New HasChangesEventArgs(hasChanges))
    End Sub

    Public Event HasChangesChanged As HasChangesEventHandler Implements INotifyHasChanges.HasChangesChanged

    Private Sub _tableList_HasChangesChanged(sender As Object, e As HasChangesEventArgs) Handles _tableList.HasChangesChanged
        ' Only a change to dirty propagates; a list turning clean leaves this object's flag as it
        ' is.
        If e.HasChanges Then
            SetHasChanges()
        End If
    End Sub
#End Region

#End Region

#End Region

End Class
