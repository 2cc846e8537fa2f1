' Loads report-server data through the dataset returned by ReportServerDataSet.GetInstance and
' exposes its entity collections, each created on first access and cached under a string key. It
' also builds the report tree under two fixed root groups, keeps temporary variables in step with
' parameter types, runs zip-based auto imports and provides a text search over the tree. A
' connection-string change drives the main flow: ReloadAllData clears tables and cached
' collections, then rebuilds variables, nodes and the window report lists, and StartAutoImport
' runs after it. The search is lazy: changing SearchText only sets a flag, and the next FindNext
' or FindPrev runs the search and then cycles through the hits.
Imports Ixtelix.Data
Imports Ixtelix.Data.Core
Imports Ixtelix.Data.Info
Imports Ixtelix.ReportServer.Dal
Imports Ixtelix.Windows.Tools
Imports System.Collections.ObjectModel
Imports System.ComponentModel
Imports System.Drawing
Imports System.IO
Imports System.Windows

''' <summary>
''' Lädt die Daten aus der Danbank und ermöglicht den Zugriff auf die Entitätsklassen.
''' </summary>
<DisplayName("ReportServerManager")>
<Description("Lädt die Daten aus der Danbank und ermöglicht den Zugriff auf die Entitätsklassen.")>
Public Class ReportServerManager
	Inherits BaseManager(Of ReportServerDataSet)
	Implements IReportServerManager

	' Folgende Einträge dürfen nicht umbenannt werden
	Private Const RootGrpUserNameD As String = "Benutzer Reports"
	''' <summary>
	''' Root group captions for the user-editable group, one per display language (D, E, F, I).
	''' CheckRootNodes writes them into NodeDescD/E/F/I when it creates the group.
	''' </summary>
	Private Const RootGrpUserNameE As String = "Custom Reports"
	Private Const RootGrpUserNameF As String = "Rapports des utilisateurs"
	Private Const RootGrpUserNameI As String = "Rapporti degli utenti"

	''' <summary>
	''' Root group captions for the read-only default group, in the same language order as the user
	''' group captions.
	''' </summary>
	Private Const RootGrpDefNameD As String = "Standard Reports"
	Private Const RootGrpDefNameE As String = "Default Reports"
	Private Const RootGrpDefNameF As String = "Rapports standards"
	Private Const RootGrpDefNameI As String = "Rapporti standard"

#Region "Public members"
	''' <summary>
	''' Cached connection metadata for the report data database. OnPropertyChanged sets it to
	''' Nothing when RepDataConnectionString changes, so the next read rebuilds it.
	''' </summary>
	Private _RepDataDBInfo As DatabaseInfo
	Private _AdminMode As Boolean
	Private _IsStandAlone As Boolean
	Private _DefaultReportsZipFilePath As String

	''' <summary>
	''' Built lazily from the current provider name and connection string. GetDBTables and
	''' GetDBColumns read their table and column names from this object.
	''' </summary>
	Friend ReadOnly Property RepDataDBInfo As DatabaseInfo
		Get
			If _RepDataDBInfo Is Nothing Then
				_RepDataDBInfo = New DatabaseInfo(RepDataProviderName, RepDataConnectionString, False, False)
			End If
			Return _RepDataDBInfo
		End Get
	End Property

	''' <summary>
	''' In admin mode, search results include reports marked IsHidden (see CheckReportNode).
	''' </summary>
	Public Property AdminMode As Boolean
		Get
			Return _AdminMode
		End Get
		Set(value As Boolean)
			If Not _AdminMode.Equals(value) Then
				OnPropertyChanging()
				_AdminMode = value
				OnPropertyChanged()
			End If
		End Set
	End Property

	Public Property IsStandAlone As Boolean
		Get
			Return _IsStandAlone
		End Get
		Set(value As Boolean)
			If _IsStandAlone <> value Then
				OnPropertyChanging()
				_IsStandAlone = value
				OnPropertyChanged()
			End If
		End Set
	End Property

	Public Property DefaultReportsZipFilePath As String
		Get
			Return _DefaultReportsZipFilePath
		End Get
		Set(value As String)
			If Not Object.Equals(_DefaultReportsZipFilePath, value) Then
				OnPropertyChanging()
				_DefaultReportsZipFilePath = value
				OnPropertyChanged()
			End If
		End Set
	End Property

	''' <summary>
	''' Key under which DS.SysDBInfo records imports of the default reports zip. ShouldImportFile
	''' and RegisterFileImport must use the same id, or every start would see the file as new.
	''' </summary>
	Friend ReadOnly Property DefaultReportsZipFileId As String = "DefaultRepZipFile"

	Private _ImplementedInApp As AppType
	Public Property ImplementedInApp As AppType
		Get
			Return _ImplementedInApp
		End Get
		Set(value As AppType)
			If Not Object.Equals(_ImplementedInApp, value) Then
				OnPropertyChanging()
				_ImplementedInApp = value
				OnPropertyChanged()
			End If
		End Set
	End Property

	''' <summary>
	''' Fixed keys for the two root groups. CheckRootNodes assigns them to newly created roots, so
	''' they stay the same in every database.
	''' </summary>
	Friend Shared ReadOnly RootGrpDefaultGuid As Guid = New Guid("00000000-0000-0000-0000-000000000001")
	Friend Shared ReadOnly RootGrpUserGuid As Guid = New Guid("00000000-0000-0000-0000-000000000002")

	''' <summary>
	''' Holds only the top-level tree nodes. Child nodes are reached through each ReportTree's own
	''' Nodes. isNodesLoaded guards a one-time rebuild, which ResetNodes clears.
	''' </summary>
	Private ReadOnly _nodes As New ObservableCollection(Of IReportTreeNode)()
	Private isNodesLoaded As Boolean = False
	Public ReadOnly Property Nodes As ObservableCollection(Of IReportTreeNode)
		Get
			' The flag is set before the rebuild. CheckRootNodes reads ReportTrees, so setting it
			' first keeps a nested read of Nodes from starting a second rebuild.
			If Not isNodesLoaded Then
				isNodesLoaded = True
				_nodes.Clear()
				CheckRootNodes()
				' Only ReportTree rows whose ParentNodeKey equals Guid.Empty become top-level
				' nodes, ordered by NodeSortNbr. CheckRootNodes gives the user group sort number 1
				' and the default group 2, so the user group is listed first.
				For Each rptTree As ReportTree In ReportTrees.Where(Function(itm) itm.ParentNodeKey = Guid.Empty).OrderBy(Function(itm) itm.NodeSortNbr)
					_nodes.Add(rptTree)
				Next
			End If
			Return _nodes
		End Get
	End Property

	''' <summary>
	''' NodeNbr 1 is the number CheckRootNodes gives the default root group; UserGroup below relies
	''' on NodeNbr 2 in the same way.
	''' </summary>
	Public ReadOnly Property DefaultGroup As ReportTree
		Get
			Return ReportTrees.FindByNodeNbr(1)
		End Get
	End Property

	Public ReadOnly Property UserGroup As ReportTree
		Get
			Return ReportTrees.FindByNodeNbr(2)
		End Get
	End Property

	Private _variables As Variables
	''' <summary>
	''' Reading this property ensures the dictionary exists: InitVariables(False) builds it only
	''' when it is still Nothing.
	''' </summary>
	Public ReadOnly Property Variables As Variables
		Get
			InitVariables(False)
			Return _variables
		End Get
	End Property

	''' <summary>
	''' Reports bound to a window and shown as buttons, ordered by WindowId and then BtnNr. Together
	''' with WindowReportsForCbo, each report with a non-blank WindowId lands in exactly one of the
	''' two lists, depending on DisplayBtn. The list stays cached until ResetRptCollections removes
	''' it.
	''' </summary>
	Public ReadOnly Property WindowReportsForBtn As Reports
		Get
			If GetCollection("WindowReportsForBtn") Is Nothing Then
				SetCollection("WindowReportsForBtn", New Reports(Me,
															   Reports.Where(Function(itm) Not String.IsNullOrWhiteSpace(itm.WindowId) AndAlso itm.DisplayBtn) _
																	.OrderBy(Function(itm) itm.WindowId) _
																	.ThenBy(Function(itm) itm.BtnNr),
															   "WindowId, BtnNr",
															   Reports)
									)
			End If
			Return GetCollection("WindowReportsForBtn")
		End Get
	End Property

	''' <summary>
	''' Window-bound reports with DisplayBtn off, for combo-box display. Same ordering and caching
	''' as WindowReportsForBtn.
	''' </summary>
	Public ReadOnly Property WindowReportsForCbo As Reports
		Get
			If GetCollection("WindowReportsForCbo") Is Nothing Then
				SetCollection("WindowReportsForCbo", New Reports(Me,
															   Reports.Where(Function(itm) Not String.IsNullOrWhiteSpace(itm.WindowId) AndAlso Not itm.DisplayBtn) _
																	.OrderBy(Function(itm) itm.WindowId) _
																	.ThenBy(Function(itm) itm.BtnNr),
															   "WindowId, BtnNr",
															   Reports)
									)
			End If
			Return GetCollection("WindowReportsForCbo")
		End Get
	End Property

	''' <summary>
	''' Selects which of the D/E/F/I description columns applies; defaults to 'D'.
	''' </summary>
	Private _displayLanguage As Char = "D"c
	<DefaultValue("D"c)>
	Public Property DisplayLanguage As Char
		Get
			Return _displayLanguage
		End Get
		Set(value As Char)
			If _displayLanguage <> value Then
				OnPropertyChanging()
				_displayLanguage = value
				OnPropertyChanged()
			End If
		End Set
	End Property

	Private _IsDisabledRptBtns As Boolean
	Public Property IsDisabledRptBtns As Boolean
		Get
			Return _IsDisabledRptBtns
		End Get
		Set(value As Boolean)
			If Not Object.Equals(_IsDisabledRptBtns, value) Then
				OnPropertyChanging()
				_IsDisabledRptBtns = value
				OnPropertyChanged()
			End If
		End Set
	End Property
	Private _MnuAdminModeIsVisible As Boolean = True
	Public Property MnuAdminModeIsVisible As Boolean
		Get
			Return _MnuAdminModeIsVisible
		End Get
		Set(value As Boolean)
			If Not Object.Equals(_MnuAdminModeIsVisible, value) Then
				OnPropertyChanging()
				_MnuAdminModeIsVisible = value
				OnPropertyChanged()
			End If
		End Set
	End Property
	Private _copyClicked As Boolean
	Public Property CopyClicked As Boolean
		Get
			Return _copyClicked
		End Get
		Set(value As Boolean)
			If _copyClicked <> value Then
				OnPropertyChanging()
				_copyClicked = value
				OnPropertyChanged()
			End If
		End Set
	End Property

	Private _openRptAppPath As String
	''' <summary>
	''' The program associated with the .rpt extension is looked up once. A blank result is not
	''' cached, so later reads try the lookup again.
	''' </summary>
	Public ReadOnly Property OpenRptAppPath As String
		Get
			If String.IsNullOrWhiteSpace(_openRptAppPath) Then
				_openRptAppPath = Ixtelix.Core.FileExtensions.GetAssociatedProgram(".rpt")
			End If
			Return _openRptAppPath
		End Get
	End Property

	''' <summary>
	''' The print button is hidden only when the host app is Columna or Obolus; every other AppType
	''' shows it.
	''' </summary>
	Public ReadOnly Property CrRptShowPrintButton As Boolean
		Get
			Select Case ImplementedInApp
				Case AppType.Columna, AppType.Obolus
					Return False
				Case Else
					Return True
			End Select
		End Get
	End Property

	''' <summary>
	''' Stores the printer settings
	''' </summary>
	Private _PrinterSettings As Printing.PrinterSettings

	''' <summary>
	''' Created with default printer settings on first read if none were assigned.
	''' </summary>
	Public Property PrinterSettings As Printing.PrinterSettings
		Get
			If _PrinterSettings Is Nothing Then
				_PrinterSettings = New Printing.PrinterSettings()
			End If
			Return _PrinterSettings
		End Get
		Set(value As Printing.PrinterSettings)
			If Not Object.Equals(_PrinterSettings, value) Then
				OnPropertyChanging()
				_PrinterSettings = value
				OnPropertyChanged()
			End If
		End Set
	End Property

	''' <summary>
	''' Shared switch stored on the dataset singleton, so it affects every manager. When set,
	''' ReportPath and StyleTemplateNr stay in memory and do not touch the registry.
	''' </summary>
	Public Shared Property DoNotStoreInRegistry As Boolean
		Get
			Return ReportServerDataSet.GetInstance.DoNotStoreInRegistry
		End Get
		Set(value As Boolean)
			ReportServerDataSet.GetInstance.DoNotStoreInRegistry = value
		End Set
	End Property

	Private _ReportPath As String
	''' <summary>
	''' While registry storage is active, every read reloads the value from the registry and
	''' overwrites the field, so the registry value wins over an earlier in-memory value.
	''' </summary>
	Public Property ReportPath As String
		Get
			If Not DoNotStoreInRegistry Then
				_ReportPath = RegistryFunctions.GetReportPathFromRegistry()
			End If
			Return _ReportPath
		End Get
		Set(value As String)
			If Not Object.Equals(_ReportPath, value) Then
				OnPropertyChanging()
				_ReportPath = value
				' The registry is written before OnPropertyChanged, which also creates the
				' directory through TryCreateDirectory.
				If Not DoNotStoreInRegistry Then
					RegistryFunctions.SetReportPathToRegistry(value)
				End If
				OnPropertyChanged()
			End If
		End Set
	End Property

	''' <summary>
	''' The provider name and connection string live on the dataset singleton rather than in this
	''' instance. A change to the connection string also drops the cached RepDataDBInfo (see
	''' OnPropertyChanged).
	''' </summary>
	Public Property RepDataProviderName As ProviderName
		Get
			Return ReportServerDataSet.GetInstance.RepDataProviderName
		End Get
		Set(value As ProviderName)
			If Not Object.Equals(RepDataProviderName, value) Then
				OnPropertyChanging()
				ReportServerDataSet.GetInstance.RepDataProviderName = value
				OnPropertyChanged()
			End If
		End Set
	End Property

	Public Property RepDataConnectionString As String
		Get
			Return ReportServerDataSet.GetInstance.RepDataConnectionString
		End Get
		Set(value As String)
			If Not Object.Equals(RepDataConnectionString, value) Then
				OnPropertyChanging()
				ReportServerDataSet.GetInstance.RepDataConnectionString = value
				OnPropertyChanged()
			End If
		End Set
	End Property

	''' <summary>
	''' Shared property with the same registry rules as ReportPath. Being shared, it raises no
	''' change notification.
	''' </summary>
	Public Shared Property StyleTemplateNr As TemplateName
		Get
			If Not DoNotStoreInRegistry Then
				_StyleTemplateNr = CType(RegistryFunctions.GetTemplateNrFromRegistry(), TemplateName)
			End If
			Return _StyleTemplateNr
		End Get
		Set(value As TemplateName)
			If Not Object.Equals(_StyleTemplateNr, value) Then
				_StyleTemplateNr = value
				If Not DoNotStoreInRegistry Then
					RegistryFunctions.SetTemplateNrToRegistry(value)
				End If
			End If
		End Set
	End Property
	Private Shared _StyleTemplateNr As TemplateName


#End Region

	''' <summary>
	''' Resets child trees recursively, empties the top-level list and clears the loaded flag, so
	''' the next read of Nodes rebuilds from ReportTrees. The change notification makes bound views
	''' read Nodes again, which triggers that rebuild.
	''' </summary>
	Public Sub ResetNodes()
		For Each node As IReportTreeNode In _nodes
			Dim treeNode As ReportTree = TryCast(node, ReportTree)
			If treeNode IsNot Nothing Then
				treeNode.ResetNodes()
			End If
		Next
		_nodes.Clear()
		isNodesLoaded = False
		OnPropertyChanged(NameOf(Nodes))
	End Sub

	''' <summary>
	''' Drops the cached window report lists so their next read re-filters the current Reports.
	''' </summary>
	Friend Sub ResetRptCollections()
		RemoveCollection("WindowReportsForBtn", True)
		RemoveCollection("WindowReportsForCbo", True)

	End Sub

	''' <summary>
	''' Order matters. Tables and collections are cleared first, so RefreshVariables reads the
	''' reloaded ParameterTypes and ResetNodes leads to a tree built from the reloaded ReportTrees.
	''' </summary>
	Friend Sub ReloadAllData()
		ClearAllDataTables(True)
		ResetCollections(True)
		RefreshVariables()
		ResetNodes()
		ResetRptCollections()
	End Sub

	''' <summary>
	''' Raises a change notification without replacing the settings object, so bindings re-read its
	''' current state.
	''' </summary>
	Friend Sub ResetPrinterSettings()
		OnPropertyChanged(NameOf(PrinterSettings))
	End Sub


	Friend Function GetDBTables() As ObservableCollection(Of String)
		Return New ObservableCollection(Of String)(RepDataDBInfo.Tables.OrderBy(Function(itm) itm))
	End Function

	''' <summary>
	''' The list always starts with an empty entry. For a blank table name, that entry is all it
	''' returns.
	''' </summary>
	Friend Function GetDBColumns(tableName As String) As ObservableCollection(Of String)
		Dim retVal As New ObservableCollection(Of String)
		retVal.Add("")
		If String.IsNullOrWhiteSpace(tableName) Then
			Return retVal
		End If
		For Each item As String In RepDataDBInfo.GetColumns(tableName).Select(Function(itm) itm.ColumnName)
			retVal.Add(item)
		Next item
		Return retVal
	End Function

	''' <summary>
	''' Depth-first search of the whole tree for a node with the same Key. Returns the instance held
	''' in the tree, which may differ from the one passed in.
	''' </summary>
	Public Function FindNodeInTree(node As IReportTreeNode) As Object
		If node Is Nothing Then
			Return Nothing
		End If
		Return FindNode(Nodes, node)
	End Function

	''' <summary>
	''' Each node's Key is compared before its children are searched, so a matching group is
	''' returned ahead of any matching descendant.
	''' </summary>
	Private Function FindNode(nodeList As ObservableCollection(Of IReportTreeNode), node As IReportTreeNode) As Object
		If nodeList Is Nothing Then
			Return Nothing
		ElseIf node Is Nothing Then
			Return Nothing
		End If
		Dim rptTreeNode As ReportTree
		For Each itm As IReportTreeNode In nodeList
			If Object.Equals(itm.Key, node.Key) Then
				Return itm
			End If
			If TypeOf itm Is ReportTree Then
				rptTreeNode = itm
				Dim foundNode As Object = FindNode(rptTreeNode.Nodes, node)
				If foundNode IsNot Nothing Then
					Return foundNode
				End If
			End If
		Next
		Return Nothing
	End Function

	''' <summary>
	''' Refreshes ReportTrees first so numbers saved elsewhere count. With no rows it returns 1;
	''' otherwise it returns the highest NodeNbr plus one, e.g. numbers 1, 2 and 5 give 6.
	''' </summary>
	Friend Function GetNextNodeNbr() As Integer
		ReportTrees.Refresh()
		If ReportTrees.Count = 0 Then
			Return 1
		Else
			Return (From itm As ReportTree In ReportTrees Select itm.NodeNbr).Max + 1
		End If
	End Function

	''' <summary>
	''' Makes sure both root groups exist. The user group (NodeNbr 2, editable) is created first and
	''' the default group (NodeNbr 1, read-only) second. Both are level 0 with no father and
	''' NodeRoot equal to their own number. For groups that already exist,
	''' ExportExtensions.FixRootGrpKeyGuid may adjust the key; a True result triggers a requery.
	''' </summary>
	Friend Sub CheckRootNodes()
		Dim RootGrpUser As ReportTree
		Dim RootGrpDef As ReportTree
		Dim AddedRootNode As Boolean = False
		RootGrpUser = ReportTrees.FindByNodeNbr(2)
		If RootGrpUser Is Nothing Then
			RootGrpUser = ReportTrees.AddNew
			RootGrpUser.Key = RootGrpUserGuid
			RootGrpUser.NodeSecurity = ReportTreeNodeSecurity.UserEditable
			RootGrpUser.NodeNbr = 2
			RootGrpUser.NodeFather = 0
			RootGrpUser.NodeLevel = 0
			RootGrpUser.NodeRoot = 2
			RootGrpUser.NodeType = 1
			RootGrpUser.NodeSortNbr = 1
			RootGrpUser.NodeDescD = RootGrpUserNameD
			RootGrpUser.NodeDescE = RootGrpUserNameE
			RootGrpUser.NodeDescF = RootGrpUserNameF
			RootGrpUser.NodeDescI = RootGrpUserNameI
			' EndEdit commits the new row to the collection. It is only persisted by the Save at
			' the end of the method.
			RootGrpUser.EndEdit()
			AddedRootNode = True
		ElseIf ExportExtensions.FixRootGrpKeyGuid(RootGrpUser) Then
			ReportTrees.Requery(True)
		End If

		RootGrpDef = ReportTrees.FindByNodeNbr(1)
		If RootGrpDef Is Nothing Then
			RootGrpDef = ReportTrees.AddNew
			RootGrpDef.Key = RootGrpDefaultGuid
			RootGrpDef.NodeSecurity = ReportTreeNodeSecurity.UserReadOnly
			RootGrpDef.NodeNbr = 1
			RootGrpDef.NodeFather = 0
			RootGrpDef.NodeLevel = 0
			RootGrpDef.NodeRoot = 1
			RootGrpDef.NodeType = 1
			RootGrpDef.NodeSortNbr = 2
			RootGrpDef.NodeDescD = RootGrpDefNameD
			RootGrpDef.NodeDescE = RootGrpDefNameE
			RootGrpDef.NodeDescF = RootGrpDefNameF
			RootGrpDef.NodeDescI = RootGrpDefNameI
			RootGrpDef.EndEdit()
			AddedRootNode = True
		Else
			If AddedRootNode Then
				ReportTrees.Save(False)
			End If
			If ExportExtensions.FixRootGrpKeyGuid(RootGrpDef) Then
				ReportTrees.Requery(True)
			End If
		End If

		' Newly created root groups are saved together here, once, after both checks.
		If AddedRootNode Then
			ReportTrees.Save(False)
		End If
	End Sub


	''' <summary>
	''' With reload True the existing dictionary is cleared and rebuilt. Without it, the dictionary
	''' is only built when still Nothing. Each VariableTemp parameter type adds its AppVarName with
	''' its DefaultValue.
	''' </summary>
	Public Sub InitVariables(reload As Boolean)
		If reload AndAlso _variables IsNot Nothing Then
			_variables.Clear()
			_variables = Nothing
		End If

		If _variables Is Nothing Then
			_variables = New Variables()
			Dim lst As List(Of ParameterType)
			If ParameterTypes.Count <> 0 Then
				lst = ParameterTypes.Where(Function(itm) itm.ParType = ParameterType.enumParType.VariableTemp).ToList()
				For Each parType As ParameterType In lst
					_variables.Add(parType.AppVarName, parType.DefaultValue)
				Next
			End If
		End If
	End Sub

	''' <summary>
	''' Unlike InitVariables(True), this keeps the values of variables that still exist. It adds
	''' newly defined VariableTemp entries with their defaults and removes keys that
	''' ParameterTypes.Find no longer resolves. With no parameter types at all, it empties the
	''' dictionary.
	''' </summary>
	Private Sub RefreshVariables()
		If _variables Is Nothing Then
			InitVariables(False)
		Else
			Dim lst As List(Of ParameterType)
			If ParameterTypes.Count > 0 Then
				lst = ParameterTypes.Where(Function(itm) itm.ParType = ParameterType.enumParType.VariableTemp).ToList()
				For Each parType As ParameterType In lst
					If _variables.ContainsKey(parType.AppVarName) = False Then
						_variables.Add(parType.AppVarName, parType.DefaultValue)
					End If
				Next

				' Runs backwards so removing an entry does not shift the indices still to be
				' visited.
				For idx As Integer = _variables.Count - 1 To 0 Step -1
					Dim key As String = _variables.Keys(idx)
					If ParameterTypes.Find(key) Is Nothing Then
						_variables.Remove(key)
					End If
				Next
			Else
				_variables.Clear()
			End If

		End If
	End Sub

	''' <summary>
	''' A blank path is ignored, and any error while creating the directory is swallowed, so setting
	''' ReportPath never fails because of it.
	''' </summary>
	Private Shared Sub TryCreateDirectory(path As String)
		If Not String.IsNullOrWhiteSpace(path) Then
			Try
				If IO.Directory.Exists(path) = False Then
					IO.Directory.CreateDirectory(path)
				End If
			Catch ex As Exception
				'ignore
			End Try
		End If
	End Sub

#Region "Auto DB Import"

	''' <summary>
	''' No change notification is raised for this flag. All three StartAutoImport overloads return
	''' False at once while it is off.
	''' </summary>
	Private _AutoImportEnabled As Boolean

	Public Property AutoImportEnabled As Boolean
		Get
			Return _AutoImportEnabled
		End Get
		Set(value As Boolean)
			_AutoImportEnabled = value
		End Set
	End Property

	''' <summary>
	''' Startet den Import der letzten Daten aus dem übergebenen Verzeichnis.
	''' </summary>
	''' <param name="searchDirectory">Verzeichnis in dem nach der Datei gesucht werden soll.</param>
	''' <param name="impFileNameStartsWith">String mit welchem der Dateiname beginnen muss.</param>
	''' <returns></returns>
	Public Function StartAutoImport(searchDirectory As String, impFileNameStartsWith As String, Optional dontDeleteFile As Boolean = False) As Boolean
		If Not AutoImportEnabled Then
			Return False
		End If
		If String.IsNullOrWhiteSpace(impFileNameStartsWith) Then
			Throw New ArgumentException(RptSrvApiStrings.ErrFileNameStartsWithNotSet, "impFileNameStartsWith")
		End If
		If String.IsNullOrWhiteSpace(searchDirectory) Then Throw New ArgumentException(RptSrvApiStrings.ErrSearchDirectoryNotSet, "searchDirectory")
		If Directory.Exists(searchDirectory) = False Then
			Throw New DirectoryNotFoundException(String.Format(RptSrvApiStrings.ErrDirectoryNotFound, searchDirectory))
		End If
		If String.IsNullOrWhiteSpace(ReportPath) Then Throw New InvalidOperationException(RptSrvApiStrings.ErrReportPathNotSet)
		If Directory.Exists(ReportPath) = False Then Throw New DirectoryNotFoundException(String.Format(RptSrvApiStrings.ErrDirectoryNotFound, ReportPath))

		Dim impFilePath As String = ""
		Dim dirI As New IO.DirectoryInfo(searchDirectory)
		For Each fileI As FileInfo In dirI.EnumerateFiles("*.zip")
			If fileI.Name.StartsWith(impFileNameStartsWith, StringComparison.CurrentCultureIgnoreCase) Then
				impFilePath = fileI.FullName
				Exit For
			End If
		Next
		If Not String.IsNullOrWhiteSpace(impFilePath) Then
			Return StartAutoImport(impFilePath, Not dontDeleteFile)
		End If
		Return StartAutoImport()
	End Function

	''' <summary>
	''' Imports the default reports zip in two cases: when SysDBInfo reports it as not yet imported
	''' or newer, or when no temporary variables exist. The file is never deleted on this path.
	''' Returns False if neither case applies.
	''' </summary>
	Private Function StartAutoImport() As Boolean
		If Not AutoImportEnabled Then
			Return False
		End If
		If DS.SysDBInfo.ShouldImportFile(DefaultReportsZipFileId, DefaultReportsZipFilePath) Then
			System.Diagnostics.Trace.WriteLine("StartAutoImport - Neuere Datei gefunden!")
			Return StartAutoImport(DefaultReportsZipFilePath)
		End If

		If Variables.Count = 0 Then
			System.Diagnostics.Trace.WriteLine("StartAutoImport - Keine Variablen gefunden!")
			Return StartAutoImport(DefaultReportsZipFilePath)
		End If
		Return False
	End Function

	''' <summary>
	''' Returns False for a blank or missing path. After a successful import it reloads all data,
	''' registers the file under DefaultReportsZipFileId (even for files from the search directory)
	''' and optionally deletes it.
	''' </summary>
	Private Function StartAutoImport(impFilePath As String, Optional deleteFile As Boolean = False) As Boolean
		If String.IsNullOrWhiteSpace(impFilePath) Then
			Return False
		End If
		If Not File.Exists(impFilePath) Then
			Return False
		End If

		If ExportExtensions.ImportData(Me, impFilePath, Nothing, ReportPath, True) Then
			ReloadAllData()

			DS.SysDBInfo.RegisterFileImport(DefaultReportsZipFileId, impFilePath)
			If deleteFile Then
				' Clearing the attributes first lets File.Delete remove a read-only file.
				File.SetAttributes(impFilePath, FileAttributes.Normal)
				File.Delete(impFilePath)
			End If
			Return True
		Else
			Return False
		End If
	End Function

	''' <summary>
	''' Shared cache. It is filled by the first GetDBMigOptions call, so the silent argument of
	''' later calls has no effect.
	''' </summary>
	Private Shared _dbMigOptions As DBMigrationOptions

	''' <summary>
	''' Bietet alle Informationen die für eine DB Migration relevant sind.
	''' </summary>
	''' <returns></returns>
	Public Shared Function GetDBMigOptions(Optional silent As Boolean = False) As DBMigrationOptions
		If _dbMigOptions Is Nothing Then
			_dbMigOptions = New DBMigrationOptions With {
				.DBShemaFilePath = Dal.Extensions.GetSchemaFilePath(),
				.LogDirPath = Dal.Extensions.LogDir,
				.RelNoCheck = False,
				.NoRelations = False,
				.Silent = silent
			}
		End If
		Return _dbMigOptions
	End Function

	''' <summary>
	''' Liefert die aktuelle Versionsnummer des Datenbankschemas.
	''' </summary>
	''' <returns></returns>
	Public Shared Function GetDBShemaVersion() As Integer
		' ShemaVersionNr is expected to be filled by the migration step. A missing options object
		' or a negative number means that step has not yet run.
		If _dbMigOptions Is Nothing OrElse _dbMigOptions.ShemaVersionNr < 0 Then
			Throw New InvalidOperationException("DB Schema Version wurde noch nicht abgerufen, rufen Sie vorher die CheckAndMigrateDB Methode auf.")
		End If
		Return _dbMigOptions.ShemaVersionNr
	End Function
	''' <summary>
	''' Liefert die Produkt Version Nummer
	''' </summary>
	''' <returns></returns>
	Public Shared Function GetProductVersion() As String
		' Double spaces in the product version are collapsed into one. On failure the error is
		' shown in a message box and Nothing is returned.
		Try
			Return FileVersionInfo.GetVersionInfo(GetType(ReportServerManager).Assembly.Location).ProductVersion.Replace("  ", " ")
		Catch ex As Exception
			MessageBox.Show(ex.Message & vbNewLine & "StackTrace:" & vbNewLine & ex.StackTrace, "GetProductVersion - Error", MessageBoxButton.OK, MessageBoxImage.Warning)
			Return Nothing
		End Try
	End Function


#End Region

	''' <summary>
	''' Data is reloaded and the auto import is tried only when the dataset has a connection. The
	''' base handler runs last, after the reload.
	''' </summary>
	Protected Overrides Sub OnConnectionStringChanged(e As ConnectionStringEventArgs)
		If DS.Connection IsNot Nothing Then
			ReloadAllData()
			StartAutoImport()
		End If
		MyBase.OnConnectionStringChanged(e)
	End Sub
	''' <summary>
	''' Central hook for side effects of property changes: a new connection string drops the cached
	''' DB info, a new ReportPath creates its directory, and a SearchText change either resets the
	''' search or arms it for the next FindNext or FindPrev.
	''' </summary>
	Protected Overrides Sub OnPropertyChanged(<Runtime.CompilerServices.CallerMemberName> Optional propertyName As String = Nothing)
		If propertyName = NameOf(RepDataConnectionString) Then
			_RepDataDBInfo = Nothing
		End If
		If propertyName = NameOf(ReportPath) Then
			TryCreateDirectory(ReportPath)
		End If
		Select Case propertyName
			Case NameOf(SearchText)
				If String.IsNullOrWhiteSpace(SearchText) Then
					ResetSearch()
				Else
					' Setting search to True makes the next FindNext or FindPrev rerun
					' SearchLocation before it moves through the results.
					_canSearch = True
					search = True
					OnPropertyChanged(NameOf(CanSearch))
				End If
		End Select
		MyBase.OnPropertyChanged(propertyName)
	End Sub


#Region "Search"

	''' <summary>
	''' Suchtext
	''' </summary>
	Private _SearchText As String

	''' <summary>
	''' Raises the change directly. The OnPropertyChanged override then resets or arms the search.
	''' </summary>
	Public Property SearchText As String
		Get
			Return _SearchText
		End Get
		Set(value As String)
			If Not String.Equals(_SearchText, value) Then
				_SearchText = value
				OnPropertyChanged(NameOf(SearchText))
				'wenn value Nothing, wird durch onPropertyChange ResetSearch ausgeführt
			End If
		End Set
	End Property

	''' <summary>
	''' wenn SearchText gesetzt ist, kann es gesucht werden
	''' </summary>
	Public ReadOnly Property CanSearch As Boolean
		Get
			Return _canSearch
		End Get
	End Property
	Private _canSearch As Boolean
	''' <summary>
	''' Alle Treffer
	''' </summary>
	Private ReadOnly Property SearchResult As List(Of IReportTreeNode)
		Get
			Return _SearchResult
		End Get
	End Property
	''' <summary>
	''' Matching Report nodes in tree order (depth-first, parents before children), filled by
	''' SearchLocation.
	''' </summary>
	Private _SearchResult As New List(Of IReportTreeNode)


	''' <summary>
	''' wenn Searchtext geändert wird, erst suchen
	''' </summary>
	Private search As Boolean

	''' <summary>
	''' Index von selectedNode
	''' </summary>
	Private searchSelIdx As Integer = -1


	Friend ReadOnly Property HasSearchResult As Boolean
		Get
			Return SearchResult.Count > 0
		End Get
	End Property

	''' <summary>
	''' Durchsucht alle Nodes
	''' </summary>
	''' <returns>True wenn Wert gefunden</returns>
	Private Function SearchLocation() As Boolean
		' Clears the previous hits and the cursor, then walks every top-level node. The search
		' flag is cleared on every path, so later Find calls reuse these results until SearchText
		' changes.
		UIServices.SetBusyState()
		SearchResult.Clear()
		searchSelIdx = -1
		If String.IsNullOrWhiteSpace(SearchText) Then
			search = False
			Return True
		End If
		Dim res As Boolean = False
		For Each c As IReportTreeNode In Nodes
			If searchNodes(c, SearchText) Then
				res = True
			End If
		Next
		search = False
		Return res

	End Function

	''' <summary>
	''' Durchsucht einzelne Nodes
	''' </summary>
	''' <param name="node">zu durchsuchender Node</param>
	''' <param name="searchString">Suchtext</param>
	''' <remarks></remarks>
	Private Function searchNodes(node As IReportTreeNode, searchString As String) As Boolean
		' Only Report nodes can be hits. ReportTree nodes are searched recursively, and retval is
		' True if any node below matched.
		Dim retval As Boolean = False
		Dim treeNode As ReportTree
		If TypeOf node Is Report AndAlso CheckReportNode(CType(node, Report)) Then
			SearchResult.Add(node)
			retval = True
		End If
		If TypeOf node Is ReportTree Then
			treeNode = TryCast(node, ReportTree)
			For Each c As IReportTreeNode In treeNode.Nodes
				If searchNodes(c, searchString) Then
					retval = True
				End If
			Next
		End If
		Return retval
	End Function


	''' <summary>
	''' A report matches when its DisplayName contains SearchText, ignoring case under the current
	''' culture. Hidden reports match only in AdminMode.
	''' </summary>
	Private Function CheckReportNode(node As Report) As Boolean
		If node Is Nothing Then
			Return False
		End If
		If node.DisplayName.IndexOf(SearchText, StringComparison.CurrentCultureIgnoreCase) < 0 Then
			Return False
		End If
		If AdminMode OrElse Not node.IsHidden Then
			Return True
		End If
		Return False
	End Function

	''' <summary>
	''' Nachfolgenden Node suchen
	''' </summary>
	''' <returns>gefundenes Objekt oder Nothing</returns>
	Friend Function FindNext() As IReportTreeNode
		If search Then
			SearchLocation()
		End If
		If HasSearchResult Then
			If searchSelIdx = SearchResult.Count - 1 Then
				searchSelIdx = -1
			End If
			searchSelIdx += 1
			Return SearchResult(searchSelIdx)
		Else
			'Not found
			Return Nothing
		End If
	End Function

	''' <summary>
	''' Vorherigen Node suchen
	''' </summary>
	''' <returns>gefundenes Objekt oder Nothing</returns>
	Friend Function FindPrev() As IReportTreeNode
		If search Then
			SearchLocation()
		End If
		If HasSearchResult Then
			If searchSelIdx = 0 OrElse searchSelIdx = -1 Then
				searchSelIdx = SearchResult.Count
			End If
			searchSelIdx -= 1
			Return SearchResult(searchSelIdx)
		Else
			'Not found
			Return Nothing
		End If
	End Function

	''' <summary>
	''' Returns the search to its idle state and notifies CanSearch bindings. The override calls it
	''' when SearchText becomes blank.
	''' </summary>
	Private Sub ResetSearch()
		_canSearch = False
		search = False
		searchSelIdx = -1
		SearchResult.Clear()
		OnPropertyChanged(NameOf(CanSearch))
	End Sub

	''' <summary>
	''' The next FindNext starts again at the first hit, and FindPrev at the last.
	''' </summary>
	Friend Sub ResetSearchSelIdx()
		searchSelIdx = -1
	End Sub
#End Region

	''' <summary>
	''' Clears the Debuging flag on every report and saves all of them in one call; nothing happens
	''' when there are no reports.
	''' </summary>
	Public Sub ResetDebugFlags()
		If Reports.Count > 0 Then
			For Each rptI As Report In Reports
				rptI.Debuging = False
			Next

			Reports.Save(False)
		End If
	End Sub

	''' <summary>
	''' Lets other code in the assembly raise RptButtonsChanged with this manager as sender.
	''' </summary>
	Protected Friend Sub OnRptButtonsChanged()
		RaiseEvent RptButtonsChanged(Me, EventArgs.Empty)
	End Sub

#Region "Initialization"

	''' <summary>
	''' Binds the base manager to the dataset returned by ReportServerDataSet.GetInstance, the same
	''' object the shared properties read and write.
	''' </summary>
	Public Sub New()
		MyBase.New(ReportServerDataSet.GetInstance)

	End Sub

	''' <summary>
	''' ID des aktuellen Mandanten.
	''' </summary>
	''' <returns></returns>
	Public Overloads Property CurrentUser As String Implements IReportServerManager.CurrentUser
		Get
			' Stored on the dataset rather than in the manager.
			Return DS.CurrentUser
		End Get
		Set(value As String)
			DS.CurrentUser = value
		End Set
	End Property

	''' <summary>
	''' ID des Programms, für welches die Berichte ausgegeben werden sollen.
	''' </summary>
	''' <returns></returns>
	Public Overloads Property AppId As Integer Implements IReportServerManager.AppId
		Get
			Return DS.AppId
		End Get
		Set(value As Integer)
			DS.AppId = value
		End Set
	End Property

#End Region

#Region "public Properties, methods"


	''' <summary>
	''' Reporteinstellungen
	''' </summary>
	''' <returns></returns>
	Friend ReadOnly Property CustReportSettings As CustReportSettings
		Get
			' Collection properties follow one pattern: on first read the collection is created
			' with this manager as owner and cached under its name, and later reads return the
			' cached instance.
			If GetCollection("CustReportSettings") Is Nothing Then
				SetCollection("CustReportSettings", New CustReportSettings(Me))
			End If
			Return GetCollection("CustReportSettings")
		End Get

	End Property

	''' <summary>
	''' Default property. Like every ...Nld property, it uses its own cache key, separate from the
	''' loading variant. Only the first call's noLoadData reaches the constructor; later calls
	''' return the cached instance whatever the argument.
	''' </summary>
	Default Friend ReadOnly Property CustReportSettingsNld(noLoadData As Boolean) As CustReportSettings
		Get
			If GetCollection("CustReportSettingsNld") Is Nothing Then
				SetCollection("CustReportSettingsNld", New CustReportSettings(Me, noLoadData))
			End If
			Return GetCollection("CustReportSettingsNld")
		End Get
	End Property

	''' <summary>
	''' Favoriten
	''' </summary>
	''' <returns></returns>
	Public ReadOnly Property Favorites As Favorites Implements IReportServerManager.Favorites
		Get
			If GetCollection("Favorites") Is Nothing Then
				SetCollection("Favorites", New Favorites(Me))
			End If
			Return GetCollection("Favorites")
		End Get

	End Property

	Public ReadOnly Property FavoritesNld(noLoadData As Boolean) As Favorites Implements IReportServerManager.FavoritesNld
		Get
			If GetCollection("FavoritesNld") Is Nothing Then
				SetCollection("FavoritesNld", New Favorites(Me, noLoadData))
			End If
			Return GetCollection("FavoritesNld")
		End Get
	End Property

	''' <summary>
	''' Parameterdetailselektionen
	''' </summary>
	''' <returns></returns>
	Public ReadOnly Property ParamDetSelections As ParamDetSelections Implements IReportServerManager.ParamDetSelections
		Get
			If GetCollection("ParamDetSelections") Is Nothing Then
				SetCollection("ParamDetSelections", New ParamDetSelections(Me))
			End If
			Return GetCollection("ParamDetSelections")
		End Get

	End Property

	Public ReadOnly Property ParamDetSelectionsNld(noLoadData As Boolean) As ParamDetSelections Implements IReportServerManager.ParamDetSelectionsNld
		Get
			If GetCollection("ParamDetSelectionsNld") Is Nothing Then
				SetCollection("ParamDetSelectionsNld", New ParamDetSelections(Me, noLoadData))
			End If
			Return GetCollection("ParamDetSelectionsNld")
		End Get
	End Property

	''' <summary>
	''' Parameterdetails
	''' </summary>
	''' <returns></returns>
	Public ReadOnly Property ParameterDetails As ParameterDetails Implements IReportServerManager.ParameterDetails
		Get
			If GetCollection("ParameterDetails") Is Nothing Then
				SetCollection("ParameterDetails", New ParameterDetails(Me))
			End If
			Return GetCollection("ParameterDetails")
		End Get

	End Property

	Public ReadOnly Property ParameterDetailsNld(noLoadData As Boolean) As ParameterDetails Implements IReportServerManager.ParameterDetailsNld
		Get
			If GetCollection("ParameterDetailsNld") Is Nothing Then
				SetCollection("ParameterDetailsNld", New ParameterDetails(Me, noLoadData))
			End If
			Return GetCollection("ParameterDetailsNld")
		End Get
	End Property

	''' <summary>
	''' Parameter
	''' </summary>
	''' <returns></returns>
	Public ReadOnly Property Parameters As Parameters Implements IReportServerManager.Parameters
		Get
			If GetCollection("Parameters") Is Nothing Then
				SetCollection("Parameters", New Parameters(Me))
			End If
			Return GetCollection("Parameters")
		End Get

	End Property

	Public ReadOnly Property ParametersNld(noLoadData As Boolean) As Parameters Implements IReportServerManager.ParametersNld
		Get
			If GetCollection("ParametersNld") Is Nothing Then
				SetCollection("ParametersNld", New Parameters(Me, noLoadData))
			End If
			Return GetCollection("ParametersNld")
		End Get
	End Property

	''' <summary>
	''' Parametertypen
	''' </summary>
	''' <returns></returns>
	Public ReadOnly Property ParameterTypes As ParameterTypes Implements IReportServerManager.ParameterTypes
		Get
			' Read by InitVariables and RefreshVariables to decide which temporary variables
			' exist.
			If GetCollection("ParameterTypes") Is Nothing Then
				SetCollection("ParameterTypes", New ParameterTypes(Me))
			End If
			Return GetCollection("ParameterTypes")
		End Get

	End Property

	Public ReadOnly Property ParameterTypesNld(noLoadData As Boolean) As ParameterTypes Implements IReportServerManager.ParameterTypesNld
		Get
			If GetCollection("ParameterTypesNld") Is Nothing Then
				SetCollection("ParameterTypesNld", New ParameterTypes(Me, noLoadData))
			End If
			Return GetCollection("ParameterTypesNld")
		End Get
	End Property

	''' <summary>
	''' Reports
	''' </summary>
	''' <returns></returns>
	Public ReadOnly Property Reports As Reports Implements IReportServerManager.Reports
		Get
			' Filtered by WindowReportsForBtn and WindowReportsForCbo. ResetDebugFlags updates and
			' saves it.
			If GetCollection("Reports") Is Nothing Then
				SetCollection("Reports", New Reports(Me))
			End If
			Return GetCollection("Reports")
		End Get

	End Property

	Public ReadOnly Property ReportsNld(noLoadData As Boolean) As Reports Implements IReportServerManager.ReportsNld
		Get
			If GetCollection("ReportsNld") Is Nothing Then
				SetCollection("ReportsNld", New Reports(Me, noLoadData))
			End If
			Return GetCollection("ReportsNld")
		End Get
	End Property

	''' <summary>
	''' Reportsortierungen
	''' </summary>
	''' <returns></returns>
	Public ReadOnly Property ReportSorts As ReportSorts Implements IReportServerManager.ReportSorts
		Get
			If GetCollection("ReportSorts") Is Nothing Then
				SetCollection("ReportSorts", New ReportSorts(Me))
			End If
			Return GetCollection("ReportSorts")
		End Get

	End Property

	Public ReadOnly Property ReportSortsNld(noLoadData As Boolean) As ReportSorts Implements IReportServerManager.ReportSortsNld
		Get
			If GetCollection("ReportSortsNld") Is Nothing Then
				SetCollection("ReportSortsNld", New ReportSorts(Me, noLoadData))
			End If
			Return GetCollection("ReportSortsNld")
		End Get
	End Property

	''' <summary>
	''' Repormbäume
	''' </summary>
	''' <returns></returns>
	Public ReadOnly Property ReportTrees As ReportTrees Implements IReportServerManager.ReportTrees
		Get
			' Source of the root groups and of the top-level Nodes list. GetNextNodeNbr refreshes
			' it before computing the next number.
			If GetCollection("ReportTrees") Is Nothing Then
				SetCollection("ReportTrees", New ReportTrees(Me))
			End If
			Return GetCollection("ReportTrees")
		End Get

	End Property

	Public ReadOnly Property ReportTreesNld(noLoadData As Boolean) As ReportTrees Implements IReportServerManager.ReportTreesNld
		Get
			If GetCollection("ReportTreesNld") Is Nothing Then
				SetCollection("ReportTreesNld", New ReportTrees(Me, noLoadData))
			End If
			Return GetCollection("ReportTreesNld")
		End Get
	End Property

	''' <summary>
	''' Tabellen
	''' </summary>
	''' <returns></returns>
	Public ReadOnly Property Tables As Tables Implements IReportServerManager.Tables
		Get
			If GetCollection("Tables") Is Nothing Then
				SetCollection("Tables", New Tables(Me))
			End If
			Return GetCollection("Tables")
		End Get

	End Property

	Public ReadOnly Property TablesNld(noLoadData As Boolean) As Tables Implements IReportServerManager.TablesNld
		Get
			If GetCollection("TablesNld") Is Nothing Then
				SetCollection("TablesNld", New Tables(Me, noLoadData))
			End If
			Return GetCollection("TablesNld")
		End Get
	End Property

	''' <summary>
	''' Textbausteine
	''' </summary>
	''' <returns></returns>
	Public ReadOnly Property TextVars As TextVars Implements IReportServerManager.TextVars
		Get
			If GetCollection("TextVars") Is Nothing Then
				SetCollection("TextVars", New TextVars(Me))
			End If
			Return GetCollection("TextVars")
		End Get

	End Property

	Public ReadOnly Property TextVarsNld(noLoadData As Boolean) As TextVars Implements IReportServerManager.TextVarsNld
		Get
			If GetCollection("TextVarsNld") Is Nothing Then
				SetCollection("TextVarsNld", New TextVars(Me, noLoadData))
			End If
			Return GetCollection("TextVarsNld")
		End Get
	End Property

	''' <summary>
	''' Ansichten
	''' </summary>
	''' <returns></returns>
	Public ReadOnly Property Views As Views Implements IReportServerManager.Views
		Get
			If GetCollection("Views") Is Nothing Then
				SetCollection("Views", New Views(Me))
			End If
			Return GetCollection("Views")
		End Get

	End Property

	Public ReadOnly Property ViewsNld(noLoadData As Boolean) As Views Implements IReportServerManager.ViewsNld
		Get
			If GetCollection("ViewsNld") Is Nothing Then
				SetCollection("ViewsNld", New Views(Me, noLoadData))
			End If
			Return GetCollection("ViewsNld")
		End Get
	End Property

#End Region

#Region "Events"
	''' <summary>
	''' Raised only through OnRptButtonsChanged.
	''' </summary>
	Public Event RptButtonsChanged As EventHandler
#End Region

End Class
