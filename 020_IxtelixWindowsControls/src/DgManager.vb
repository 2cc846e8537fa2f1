' Persists and restores WPF DataGrid column layouts (width, visibility, header and display order)
' in one XML file in the local user application data folder, either for each Windows user or for a
' shared global "Default" user. The shared Current instance loads the whole settings tree the
' first time Settings is read. Each grid's setting is keyed by its window type's namespace, the
' window type name and an internal grid name. GetDataGridSettings looks the setting up, captures
' the grid through SetDataGridSettings when nothing usable is stored, and then ApplySettings
' writes widths, visibility and order back to the columns. Save rewrites the whole file with the
' current schema version, and Load discards any file that has another version or fails to parse.
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Windows
Imports System.Windows.Controls
Imports System.Xml
Imports System.Xml.Serialization
Imports Ixtelix.Core
Imports Ixtelix.Windows.Tools

Public NotInheritable Class DgManager
    Inherits EditableObjectExtended

    ''' <summary>
    ''' Schema version that Save stamps into the file; Load treats any file whose version differs
    ''' from this value as outdated and deletes it.
    ''' </summary>
    Private Const CurVersion As Integer = 1

    Private Shared _instance As DgManager
    Private _adminMode As Boolean
    ''' <summary>
    ''' Full path of the settings file; Save overwrites it as a whole and Delete removes it.
    ''' </summary>
    Private ReadOnly fp As String = Path.Combine(HelperFunctions.LocalUserAppDataPath, "DGColumnSettings.xml")
    ''' <summary>
    ''' Cached user entry; SwitchUser replaces it directly.
    ''' </summary>
    Private _CurrentUser As DgUser
    Private _CurrentDgSetting As DgSetting
    Private _CurrentDG As EntityDataGridWithDgMngr
    Private _ViewDefault As Boolean
    Private Shared ReadOnly _lock As New Object

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Creates the shared instance on first access inside the lock, so concurrent first calls get
    ''' the same object; the public constructor still allows separate instances with their own
    ''' state.
    ''' </summary>
    Public Shared ReadOnly Property Current As DgManager
        Get
            SyncLock _lock
                If _instance Is Nothing Then _instance = New DgManager
            End SyncLock
            Return _instance
        End Get
    End Property


    Public ReadOnly Property Settings As DgMngrSetting
        Get
            ' Load always leaves a non-Nothing settings object, so the second read returns it;
            ' after Delete clears it, the next access reloads from disk.
            If GetRelObject(Of DgMngrSetting)("Settings") Is Nothing Then Load()
            Return GetRelObject(Of DgMngrSetting)("Settings")
        End Get
    End Property

    Public ReadOnly Property CurrentUser As DgUser
        Get
            ' First access looks up or adds the entry for the Windows user name; an added entry
            ' exists only in memory until Save.
            If _CurrentUser Is Nothing Then _CurrentUser = GetCurrentUser()
            Return _CurrentUser
        End Get
    End Property


    Friend Property CurrentDG As EntityDataGridWithDgMngr
        Get
            Return _CurrentDG
        End Get
        Set(ByVal value As EntityDataGridWithDgMngr)
            _CurrentDG = value
        End Set
    End Property

    Friend Property CurrentDgSetting As DgSetting
        Get
            Return _CurrentDgSetting
        End Get
        Set(ByVal value As DgSetting)
            If Equals(_CurrentDgSetting, value) Then Exit Property
            _CurrentDgSetting = value
        End Set
    End Property

    Public Property ViewDefault As Boolean
        Get
            Return _ViewDefault
        End Get
        Set(ByVal value As Boolean)
            _ViewDefault = value
        End Set
    End Property

    Public Property HiddenColsMoveDown As Boolean
        Get
            ' Stored on the current user entry, so the value follows SwitchUser; Save reads it to
            ' decide whether hidden columns are reordered.
            Return If(CurrentUser Is Nothing, False, CurrentUser.HiddenColsMoveDown)
        End Get
        Set(ByVal value As Boolean)
            ' Change notifications fire only when the value really changes, and nothing happens
            ' without a current user.
            If CurrentUser Is Nothing OrElse Equals(CurrentUser.HiddenColsMoveDown, value) Then Exit Property
            OnPropertyChanging("HiddenColsMoveDown")
            CurrentUser.HiddenColsMoveDown = value
            OnPropertyChanged("HiddenColsMoveDown")
        End Set
    End Property


    Public Property AdminMode As Boolean
        Get
            Return _adminMode
        End Get
        Set(ByVal value As Boolean)
            ' Notification is raised only on an actual change.
            If value = _adminMode Then Exit Property
            _adminMode = value
            OnPropertyChanged("AdminMode")
        End Set
    End Property

    Private Function GetCurrentUser() As DgUser
        ' When no entry matches Environment.UserName, a non-global entry is created and added, so
        ' the result is never Nothing.
        Return If(Settings.DgUsers.Find(Environment.UserName), CreateDgUser(Environment.UserName))
    End Function

    Private Function CreateDgUser(ByVal userName As String) As DgUser
        Dim DgUsr As New DgUser() With {.Name = userName, .IsGlobal = False}
        Settings.DgUsers.Add(DgUsr)
        Return DgUsr
    End Function

    Friend Function GetGlobalDgUser() As DgUser
        ' Falls back to creating and adding a global entry named "Default" when none exists.
        Return If(Settings.DgUsers.FindGlobal, CreateDefaultDgUser())
    End Function

    Private Function CreateDefaultDgUser() As DgUser
        Dim DgUsr As New DgUser() With {.Name = "Default", .IsGlobal = True}
        Settings.DgUsers.Add(DgUsr)
        Return DgUsr
    End Function

    ''' <summary>
    ''' Toggles between the Windows user's entry and the global entry, then points CurrentDgSetting
    ''' at the same grid key under the new user; CurrentDgSetting and CurrentDG must already be set.
    ''' </summary>
    Friend Sub SwitchUser()
        If CurrentUser.IsGlobal Then
            _CurrentUser = GetCurrentUser()
        Else
            _CurrentUser = GetGlobalDgUser()
        End If
        ' The previous key is kept because _CurrentDgSetting is replaced on the next line.
        Dim prevDgSetting As DgSetting = CurrentDgSetting
        _CurrentDgSetting = CurrentUser.DgSettings.Find(prevDgSetting.NameSpace, prevDgSetting.WindowName, prevDgSetting.Name)
        ' The new user has no setting for this grid yet, so the grid's current layout is captured
        ' under the new user (SetDataGridSettings already reads the switched CurrentUser) and
        ' looked up again.
        If CurrentDgSetting Is Nothing Then
            SetDataGridSettings(CurrentDG, CurrentDG.DgNameHasPriority, Nothing)
            _CurrentDgSetting = CurrentUser.DgSettings.Find(prevDgSetting.NameSpace, prevDgSetting.WindowName, prevDgSetting.Name)
        End If
    End Sub

    ''' <summary>
    ''' Lookup only: returns Nothing when the grid is Nothing, is not hosted in a Window, has a
    ''' blank internal name, or has no stored setting for its key.
    ''' </summary>
    Public Function LoadDataGridSetting(ByVal dg As DataGrid, ByVal dgNameHasPriority As Boolean, Optional ByVal oldItemsSource As System.Collections.IEnumerable = Nothing) As DgSetting
        If dg Is Nothing Then Return Nothing

        Dim parentWin As Window = Window.GetWindow(dg)
        If parentWin Is Nothing Then Return Nothing

        Dim datagridName As String = Tools.DgHelper.GetInternalName(dg, dgNameHasPriority, oldItemsSource)
        If String.IsNullOrWhiteSpace(datagridName) Then Return Nothing

        ' The key comes from the hosting window's type, so every instance of the same window class
        ' shares one setting per grid name.
        Dim [nameSpace] As String = parentWin.GetType.Namespace
        Dim windowName As String = parentWin.GetType.Name

        Dim DgSet As DgSetting = CurrentUser.DgSettings.Find([nameSpace], windowName, datagridName)

        If DgSet Is Nothing Then Return Nothing

        ' Checked flags are reset through ResetChecked before the setting is handed out;
        ' ApplySettings later acts only on columns whose Checked is False.
        DgSet.Columns.ResetChecked()
        Return DgSet
    End Function

    ''' <summary>
    ''' Same lookup as LoadDataGridSetting, but adds a new empty setting for the key when none
    ''' exists; nothing is saved here.
    ''' </summary>
    Public Function CreateDataGridSetting(ByVal dg As DataGrid, ByVal dgNameHasPriority As Boolean, Optional ByVal oldItemsSource As System.Collections.IEnumerable = Nothing) As DgSetting
        If dg Is Nothing Then Return Nothing

        Dim parentWin As Window = Window.GetWindow(dg)
        If parentWin Is Nothing Then Return Nothing

        Dim datagridName As String = Tools.DgHelper.GetInternalName(dg, dgNameHasPriority, oldItemsSource)
        If String.IsNullOrWhiteSpace(datagridName) Then Return Nothing

        Dim [nameSpace] As String = parentWin.GetType.Namespace
        Dim windowName As String = parentWin.GetType.Name

        Dim DgSet As DgSetting = CurrentUser.DgSettings.Find([nameSpace], windowName, datagridName)

        If DgSet Is Nothing Then
            DgSet = New DgSetting() With {.NameSpace = [nameSpace], .WindowName = windowName, .Name = datagridName}
            CurrentUser.DgSettings.Add(DgSet)
        End If

        Return DgSet
    End Function


    Public Sub GetDataGridSettings(ByVal dg As DataGrid, ByVal dgNameHasPriority As Boolean, Optional ByVal oldItemsSource As System.Collections.IEnumerable = Nothing)
        If dg Is Nothing Then Exit Sub

        Dim curDgSetting As DgSetting = LoadDataGridSetting(dg, dgNameHasPriority, oldItemsSource)

        ' A missing setting, or one without columns, is first built from the grid's current
        ' columns and saved.
        If curDgSetting Is Nothing OrElse curDgSetting.Columns.Count = 0 Then SetDataGridSettings(dg, dgNameHasPriority, oldItemsSource)

        ApplySettings(dg, curDgSetting)
    End Sub

    Public Sub ApplySettings(ByVal dg As DataGrid, ByVal dgSetting As DgSetting)
        If dg Is Nothing OrElse dg.Columns.Count = 0 OrElse dgSetting Is Nothing Then Exit Sub

        ' When CheckDisplayIndex returns True, the file is saved before anything is applied.
        If dgSetting.Columns.CheckDisplayIndex Then Save()

        ' Only column settings with Checked False are applied, and entries whose Index lies past
        ' the grid's last column are skipped.
        Dim checkedCols As List(Of DgColSetting) = dgSetting.Columns.Where(Function(itm) itm.Checked = False).ToList
        If checkedCols.Count > 0 Then
            For Each colSetting As DgColSetting In checkedCols
                If colSetting.Index < dg.Columns.Count Then
                    Dim col As DataGridColumn = dg.Columns.Item(colSetting.Index)
                    ApplyColSettings(col, colSetting)
                End If
            Next
        End If

        ' Display order is applied in a separate pass over all column settings, whatever their
        ' Checked value, after widths and visibility.
        ApplyDisplayIndex(dg, dgSetting)

    End Sub

    ''' <summary>
    ''' Captures the grid's current columns into its stored setting and saves. Example: a grid with
    ''' 3 columns and no stored setting gets a new DgSetting holding three column entries, Index 0
    ''' to 2, each with TabOrder True.
    ''' </summary>
    Public Sub SetDataGridSettings(ByVal dg As DataGrid, ByVal dgNameHasPriority As Boolean, Optional ByVal oldItemsSource As System.Collections.IEnumerable = Nothing)
        If dg Is Nothing Then Exit Sub

        Dim curDgSetting As DgSetting = LoadDataGridSetting(dg, dgNameHasPriority, oldItemsSource)
        If curDgSetting Is Nothing Then
            ' With no stored setting and no columns there is nothing to capture, so no empty
            ' setting is created.
            If dg.Columns.Count = 0 Then
                Exit Sub
            Else
                curDgSetting = CreateDataGridSetting(dg, dgNameHasPriority, oldItemsSource)
            End If
        End If

        ' CreateDataGridSetting can still return Nothing when there is no Window or the name is
        ' blank.
        If curDgSetting Is Nothing Then
            Exit Sub
        End If

        If dg.Columns.Count > 0 Then
            curDgSetting.Columns.ResetDisplayIndex()
            Dim maxCol As Integer = dg.Columns.Count - 1
            For colIndex As Integer = 0 To maxCol
                Dim col As DataGridColumn = dg.Columns.Item(colIndex)
                ' Columns are matched by index and binding path; a column without a binding is
                ' matched with a Nothing name.
                Dim colBind As System.Windows.Data.Binding = DgHelper.GetBinding(col)
                Dim name As String = Nothing
                If colBind IsNot Nothing Then name = colBind.Path.Path
                Dim colSetting As DgColSetting = curDgSetting.Columns.Find(colIndex, name)
                If colSetting Is Nothing Then
                    colSetting = New DgColSetting() With {.TabOrder = True}
                    curDgSetting.Columns.Add(colSetting)
                    curDgSetting.Columns.SetIndex(colSetting, colIndex)
                End If
                ReadColSettings(col, colSetting, colIndex, name)
                curDgSetting.Columns.SetDisplayIndex(colSetting, col.DisplayIndex)
            Next
            ' RemoveToManyCols is given the grid's column count so stored entries are trimmed
            ' against the current grid.
            curDgSetting.Columns.RemoveToManyCols(dg.Columns.Count)
        End If

        curDgSetting.Columns.CheckDisplayIndex()
        Save()
    End Sub

    ''' <summary>
    ''' Copies all four parts of the column width, its visibility and its header into the setting,
    ''' then commits with EndEdit.
    ''' </summary>
    Friend Sub ReadColSettings(ByVal col As DataGridColumn, ByVal colSetting As DgColSetting, ByVal index As Integer, ByVal name As String)
        With colSetting
            .Index = index
            ' A blank name keeps any name stored earlier.
            If Not String.IsNullOrWhiteSpace(name) Then .Name = name
            ' -1 marks an unset display index; only then is it taken from the column here.
            If .DisplayIndex = -1 Then .DisplayIndex = col.DisplayIndex
            .Value = col.Width.Value
            .UnitType = col.Width.UnitType
            .DesiredValue = col.Width.DesiredValue
            .DisplayValue = col.Width.DisplayValue
            ' Any state other than Visible, Hidden or Collapsed alike, is stored as hidden.
            If col.Visibility = Visibility.Visible Then
                .IsHidden = False
            Else
                .IsHidden = True
            End If
            If col.Header IsNot Nothing Then
                .Header = col.Header.ToString
            End If
            .EndEdit()
        End With
    End Sub

    ''' <summary>
    ''' Writes width and visibility from the setting to the column, but the header travels the other
    ''' way, from column to setting.
    ''' </summary>
    Friend Sub ApplyColSettings(ByVal col As DataGridColumn, ByVal colSetting As DgColSetting)
        If col Is Nothing Then Throw New ArgumentNullException("col")
        If colSetting Is Nothing Then Throw New ArgumentNullException("colSetting")

        With col
            'Read Values from ColSetting
            If colSetting.Value > 0 Then .Width = New DataGridLength(colSetting.Value, colSetting.UnitType, colSetting.DesiredValue, colSetting.DisplayValue)
            ' A hidden setting always becomes Collapsed, so the column takes no space even if it
            ' had been Hidden before.
            If colSetting.IsHidden Then
                .Visibility = Visibility.Collapsed
            Else
                .Visibility = Visibility.Visible
            End If
            'Write current Header of the column to the ColSetting.
            If .Header IsNot Nothing Then colSetting.Header = .Header.ToString
            colSetting.EndEdit()
            ' The cell style is replaced by the result of AssignStyle for the setting's TabOrder
            ' value.
            .CellStyle = StyleExtensions.AssignStyle(.CellStyle, colSetting.TabOrder)
        End With
    End Sub


    Private Shared Sub ApplyDisplayIndex(ByVal dg As DataGrid, ByVal dgSetting As DgSetting)
        If dg Is Nothing Then Throw New ArgumentNullException("dg")
        If dgSetting Is Nothing Then Throw New ArgumentNullException("dgSetting")

        If dg.Columns.Count = 0 OrElse dgSetting.Columns.Count = 0 Then Exit Sub
        For Each colSetting As DgColSetting In dgSetting.Columns
            If colSetting.Index < dg.Columns.Count Then
                Dim col As DataGridColumn = dg.Columns(colSetting.Index)
                ' WPF throws when DisplayIndex is set outside 0 to Count-1, so out-of-range stored
                ' values are skipped and the column keeps its position.
                If col Is Nothing OrElse colSetting.DisplayIndex >= dg.Columns.Count Then Continue For
                col.DisplayIndex = colSetting.DisplayIndex
            End If
        Next
    End Sub

    ''' <summary>
    ''' Refreshes stored headers from the grid and saves only when at least one header changed.
    ''' </summary>
    Private Sub UpdateHeader(ByVal dg As DataGrid, ByVal dgSetting As DgSetting)
        If dg Is Nothing OrElse dgSetting Is Nothing OrElse dg.Columns.Count = 0 OrElse dgSetting.Columns.Count = 0 Then Exit Sub

        Dim dirty As Boolean
        For Each colSetting As DgColSetting In dgSetting.Columns
            If colSetting.Index < dg.Columns.Count Then
                Dim col As DataGridColumn = dg.Columns(colSetting.Index)
                If col Is Nothing OrElse col.Header Is Nothing OrElse colSetting.Header = col.Header.ToString Then Continue For
                colSetting.Header = col.Header.ToString
                colSetting.EndEdit()
                dirty = True
            End If
        Next

        If dirty Then Save()
    End Sub

    ''' <summary>
    ''' Merges columnsOut into columnsIn by Index: matched entries are overwritten, missing ones are
    ''' created with this manager, then trimmed to columnsOut.Count. Example: columnsIn with 4
    ''' entries and columnsOut with 3 updates the three matches and trims with 3.
    ''' </summary>
    Public Sub UpdateDgColSettings(ByVal columnsIn As DgColSettings, ByVal columnsOut As DgColSettings)
        If columnsIn Is Nothing OrElse columnsOut Is Nothing Then Exit Sub

        For Each ColSetting As DgColSetting In columnsOut
            Dim setting As DgColSetting = columnsIn.Find(ColSetting.Index, Nothing)
            If setting Is Nothing Then
                setting = New DgColSetting() With {.Manager = Me}
                columnsIn.Add(setting)
            End If
            ColSetting.CopyPropertyValues(setting, New String() {"Checked"})
            setting.EndEdit()
        Next
        columnsIn.RemoveToManyCols(columnsOut.Count)
    End Sub


    ''' <summary>
    ''' Renumbers DisplayIndex so visible columns come first in their current order and hidden ones
    ''' follow, since False sorts before True. Example: A hidden at 0, B visible at 2, C visible at
    ''' 1 become C 0, B 1, A 2.
    ''' </summary>
    Private Sub MoveHiddenColsDown()
        If CurrentDgSetting Is Nothing Then Exit Sub

        Dim iList As List(Of DgColSetting) = CurrentDgSetting.Columns.OrderBy(Function(itm) itm.IsHidden).ThenBy(Function(itm) itm.DisplayIndex).ToList
        Dim cnt As Integer

        For Each colSetting As DgColSetting In iList
            colSetting.DisplayIndex = cnt
            cnt += 1
        Next

        CurrentDgSetting.EndEdit()
    End Sub

    ''' <summary>
    ''' Outcomes: no file gives empty settings; a parse failure or an outdated version deletes the
    ''' file and gives empty settings.
    ''' </summary>
    Public Sub Load()
        SetRelObject(Of DgMngrSetting)("Settings", Nothing)

        If File.Exists(fp) Then
            Try

                Using stream As New XmlTextReader(fp)
                    Dim serializer As New XmlSerializer(GetType(DgMngrSetting))
                    Dim pSettings As DgMngrSetting = CType(serializer.Deserialize(stream), DgMngrSetting)
                    ' Settings must be assigned before UpdateManager, which reads through the
                    ' Settings getter; while it is Nothing that getter would call Load again.
                    SetRelObject(Of DgMngrSetting)("Settings", pSettings)
                    UpdateManager()
                End Using

                ' Checked after the reader is disposed, so the file is no longer held open when
                ' Delete removes it.
                If IsOldVersion() Then
                    Delete()
                    SetRelObject(Of DgMngrSetting)("Settings", New DgMngrSetting())
                End If

            Catch ex As Exception
                Delete()
                SetRelObject(Of DgMngrSetting)("Settings", New DgMngrSetting())
            End Try

        Else
            SetRelObject(Of DgMngrSetting)("Settings", New DgMngrSetting())
        End If

        ' Settings is set on every path by this point.
        Settings.SetDefaultSort()
    End Sub

    ''' <summary>
    ''' Manager links are excluded from XML, so every node is wired back to this manager after
    ''' reading; a negative DisplayIndex falls back to the column's Index, and AcceptChanges marks
    ''' the loaded state as unchanged.
    ''' </summary>
    Private Sub UpdateManager()
        Settings.Manager = Me
        Settings.DgUsers.Manager = Me
        For Each dgUsr As DgUser In Settings.DgUsers
            dgUsr.Manager = Me
            dgUsr.DgSettings.Manager = Me
            For Each dgSetting As DgSetting In dgUsr.DgSettings
                dgSetting.Manager = Me
                dgSetting.Columns.Manager = Me
                For Each ColSetting As DgColSetting In dgSetting.Columns
                    ColSetting.Manager = Me
                    If ColSetting.DisplayIndex < 0 Then ColSetting.DisplayIndex = ColSetting.Index
                Next
            Next
        Next
        Settings.AcceptChanges()
    End Sub

    Public Sub Save()
        ' Reordering affects only CurrentDgSetting, not other stored grids.
        If HiddenColsMoveDown Then MoveHiddenColsDown()

        Using stream As XmlWriter = XmlWriter.Create(fp, GetXmlWriterSettings)
            ' Stamping the version lets the next Load accept the file.
            Settings.Version = CurVersion

            Dim serializer As New XmlSerializer(GetType(DgMngrSetting))
            Settings.AcceptChanges()
            Settings.SetDefaultSort()
            serializer.Serialize(stream, Settings)
        End Using
    End Sub

    ''' <summary>
    ''' Settings is cleared only when a file existed; the next Settings access then reloads and
    ''' finds no file.
    ''' </summary>
    Public Sub Delete()
        If File.Exists(fp) Then
            File.Delete(fp)
            SetRelObject(Of DgMngrSetting)("Settings", Nothing)
        End If
    End Sub

    Private Function IsOldVersion() As Boolean
        ' Any version other than CurVersion, higher or lower, counts as old; for example a stored
        ' 2 is old.
        Return If(Settings Is Nothing, False, If(Equals(CurVersion, Settings.Version), False, True))
    End Function


    ''' <summary>
    ''' Writes a single grid setting rather than the whole tree; Import reads this format back.
    ''' </summary>
    Public Sub Export(ByVal content As DgSetting, ByVal location As String)
        Using stream As XmlWriter = XmlWriter.Create(location, GetXmlWriterSettings)
            Dim serializer As New XmlSerializer(GetType(DgSetting))
            serializer.Serialize(stream, content)
        End Using
    End Sub

    ''' <summary>
    ''' Returns Nothing for a missing file or any read or parse failure; DTD processing is
    ''' prohibited and the resolver cleared so no external entities are resolved. The result is not
    ''' added to any user.
    ''' </summary>
    Public Function Import(ByVal location As String) As DgSetting
        If File.Exists(location) Then
            Try
                Using stream As New XmlTextReader(location)
                    stream.DtdProcessing = DtdProcessing.Prohibit
                    stream.XmlResolver = Nothing
                    Dim serializer As New XmlSerializer(GetType(DgSetting))
                    Return CType(serializer.Deserialize(stream), DgSetting)
                End Using
            Catch ex As Exception
                Return Nothing
            End Try
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Two-space indentation and UTF-8 with an XML declaration, shared by Save and Export.
    ''' </summary>
    Private Shared Function GetXmlWriterSettings() As XmlWriterSettings
        Return New XmlWriterSettings() With {.Indent = True, .IndentChars = "  ", .OmitXmlDeclaration = False, .NewLineHandling = NewLineHandling.None, .Encoding = Encoding.UTF8}
    End Function

    ''' <summary>
    ''' Accepts every state.
    ''' </summary>
    Protected Overrides Function Validating() As Boolean
        Return True
    End Function

End Class
