' Persists WPF window geometry and DataGrid column widths to an XML file in the user's local
' application data folder, and restores them later. A single shared instance, reached through
' Current, holds one WindowsSettings object. That object is loaded lazily from the file on first
' use of Settings and written back by Save. Windows are keyed by the namespace and type name of
' their class, and grids add an internal name from DgHelper. Callers restore with
' GetWindowSizeAndPosition or GetDataGridSettings and record with SetWindowSizeAndPosition or
' SetDataGridSettings; when the record methods store something, they rewrite the whole file
' through Save.
Imports Ixtelix.Core
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Controls
Imports System.Xml
Imports System.Xml.Serialization

Public NotInheritable Class WinStateSaver : Implements IDisposable

    ''' <summary>
    ''' Written into every saved file by Save. Load discards any file whose stored version differs
    ''' from this value; for example, a file saved with version 1 is deleted and replaced by empty
    ''' settings.
    ''' </summary>
    Private Const CurVersion As Integer = 2

    Private Shared _instance As WinStateSaver
    Private Shared ReadOnly _lock As New Object

    Private ReadOnly filePath As String
    ''' <summary>
    ''' Nothing until the first Load, and set back to Nothing by Delete when a file was removed;
    ''' Settings and Save reload it in that case.
    ''' </summary>
    Private _windowsSettings As WindowsSettings

    Private Sub New()  '/*declared as private to prevent additional instances*/
        filePath = Path.Combine(HelperFunctions.LocalUserAppDataPath, "WindowsSettings.xml")
    End Sub

    'Get Instance in thread-safe manner
    Public Shared ReadOnly Property Current As WinStateSaver
        Get
            ' The lock ensures that concurrent first calls create only one instance; later calls
            ' still take the lock before returning it.
            SyncLock _lock
                If _instance Is Nothing Then
                    _instance = New WinStateSaver()
                End If
            End SyncLock
            Return _instance
        End Get
    End Property

    Public ReadOnly Property Settings As WindowsSettings
        Get
            ' The first access reads the file, or creates empty settings if the file is missing,
            ' unreadable or from another version.
            If _windowsSettings Is Nothing Then
                Load()
            End If
            Return _windowsSettings
        End Get
    End Property

    Public Sub GetWindowSizeAndPosition(ByVal window As Window)
        If window Is Nothing Then Exit Sub
        Dim [nameSpace] As String = window.GetType() _
                                        .Namespace
        Dim winName As String = window.GetType() _
                                      .Name
        ' The lookup key is the window class's namespace and type name, so all instances of one
        ' window class share one stored position.
        Dim winPos As WindowPosition = Settings.WindowPositions.Find([nameSpace], winName)
        If winPos IsNot Nothing Then
            window.Top = winPos.Top
            window.Left = winPos.Left
            window.Width = winPos.Width
            window.Height = winPos.Height
            ' A stored Minimized state opens as Normal; the saving side never stores Minimized
            ' itself.
            If winPos.State = WindowState.Minimized Then
                window.WindowState = WindowState.Normal
            Else
                window.WindowState = winPos.State
            End If
            ' The on-screen check waits for ContentRendered so that ActualWidth and ActualHeight
            ' are available for auto-sized sides.
            AddHandler window.ContentRendered, AddressOf Win_ContentRendered
        Else
            ' With no stored entry, the window's current geometry becomes the first entry and is
            ' saved at once.
            SetWindowSizeAndPosition(window)
        End If
    End Sub

    Private Sub Win_ContentRendered(ByVal sender As Object, ByVal e As EventArgs)
        Dim win As Window = TryCast(sender, Window)
        If Not win Is Nothing Then
            ' The check is skipped only when both width and height are NaN (auto-sized). A side
            ' that is auto-sized alone is checked with its rendered size.
            If Not (Double.IsNaN(win.Width) AndAlso Double.IsNaN(win.Height)) Then
                ' Example: Width NaN, Height 600 and ActualWidth 800 give a check with 800 by 600;
                ' both sizes are converted to Short before the call.
                win.IsWindowOnAnyScreen(CShort(If(Double.IsNaN(win.Width), win.ActualWidth, win.Width)), CShort(If(Double.IsNaN(win.Height), win.ActualHeight, win.Height)), True)
            End If
            ' The handler is removed after the first render, so the check runs once per restore.
            RemoveHandler win.ContentRendered, AddressOf Win_ContentRendered
        End If
    End Sub

    Public Sub SetWindowSizeAndPosition(ByVal window As Window)
        If window Is Nothing Then Exit Sub
        Dim [nameSpace] As String = window.GetType() _
                                        .Namespace
        Dim winName As String = window.GetType() _
                                      .Name
        Dim winPos As WindowPosition = Settings.WindowPositions.Find([nameSpace], winName)
        ' A missing entry is created and added before its fields are filled, so the first call for
        ' a window class always leaves an entry.
        If winPos Is Nothing Then
            winPos = New WindowPosition
            winPos.NameSpace = [nameSpace]
            winPos.WindowName = winName
            Settings.WindowPositions.Add(winPos)
        End If
        With winPos
            ' In Normal state all four values are copied. When maximized only Top and Left are
            ' copied, so the stored Width and Height keep the last normal size. When minimized no
            ' geometry is copied.
            If window.WindowState = WindowState.Normal Then
                .Top = window.Top
                .Left = window.Left
                .Width = window.Width
                .Height = window.Height
            ElseIf window.WindowState = WindowState.Maximized Then
                .Top = window.Top
                .Left = window.Left
            End If
            ' State is left unchanged while minimized, so the entry keeps the last Normal or
            ' Maximized state.
            If window.WindowState <> WindowState.Minimized Then
                .State = window.WindowState
            End If
        End With
        ' Every call rewrites the whole settings file.
        Save()
    End Sub

    ''' <summary>
    ''' Returns an existing stored entry or Nothing, and never adds one. Nothing is also returned
    ''' when the grid is not yet inside a window or DgHelper yields a blank name.
    ''' </summary>
    Public Function LoadDataGridSetting(dg As DataGrid, dgNameHasPriority As Boolean, Optional oldItemsSource As IEnumerable = Nothing) As DataGridSetting
        If dg Is Nothing Then Return Nothing
        Dim win As Window = System.Windows.Window.GetWindow(dg)
        If win Is Nothing Then Return Nothing   'Suppress error if WindowsStateSaver is initialized from the designer
        Dim dgInternalName As String = DgHelper.GetInternalName(dg, dgNameHasPriority, oldItemsSource)
        If String.IsNullOrWhiteSpace(dgInternalName) Then Return Nothing
        Dim [nameSpace] As String = win.GetType() _
                              .Namespace
        Dim winName As String = win.GetType() _
                                   .Name
        Dim dgSetting As DataGridSetting = Me.Settings _
                                            .DataGridSettings _
                                            .Find([nameSpace], winName, dgInternalName)
        If dgSetting IsNot Nothing Then
            ' ResetChecked is applied to the found entry's columns before it is returned, so every
            ' caller of this lookup receives them in that reset state.
            dgSetting.Columns.ResetChecked()
            Return dgSetting
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Same lookup as LoadDataGridSetting, but a missing entry is created with the window key and
    ''' grid name and added to the settings; nothing is written to the file here.
    ''' </summary>
    Public Function CreateDataGridSetting(dg As DataGrid, dgNameHasPriority As Boolean, Optional oldItemsSource As IEnumerable = Nothing) As DataGridSetting
        If dg Is Nothing Then Return Nothing
        Dim win As Window = System.Windows.Window.GetWindow(dg)
        If win Is Nothing Then Return Nothing   'Suppress error if WindowsStateSaver is initialized from the designer
        Dim dgInternalName As String = DgHelper.GetInternalName(dg, dgNameHasPriority, oldItemsSource)
        If String.IsNullOrWhiteSpace(dgInternalName) Then Return Nothing
        Dim [nameSpace] As String = win.GetType() _
                              .Namespace
        Dim winName As String = win.GetType() _
                                   .Name
        Dim dgSetting As DataGridSetting = Me.Settings _
                                              .DataGridSettings _
                                              .Find([nameSpace], winName, dgInternalName)
        If dgSetting Is Nothing Then
            dgSetting = New DataGridSetting With {.NameSpace = [nameSpace],
                                                  .WindowName = winName,
                                                  .Name = dgInternalName}
            Me.Settings _
                .DataGridSettings _
                .Add(dgSetting)
        End If
        Return dgSetting
    End Function

    Public Sub GetDataGridSettings(dg As DataGrid, dgNameHasPriority As Boolean, Optional oldItemsSource As IEnumerable = Nothing)
        If dg Is Nothing Then Exit Sub
        Dim dgSetting As DataGridSetting = LoadDataGridSetting(dg, dgNameHasPriority, oldItemsSource)
        If (dgSetting Is Nothing) OrElse (dgSetting.Columns.Count = 0) Then '/*not stored, save current col settings*/
            SetDataGridSettings(dg, dgNameHasPriority, oldItemsSource)  '/*save the current collection settings*/
        End If
        ' dgSetting still holds the result from before the SetDataGridSettings call; when that was
        ' Nothing, ApplySettings returns without touching the grid.
        ApplySettings(dg, dgSetting)
    End Sub

    ''' <summary>
    ''' Applies stored column widths to the grid's columns, matched by each setting's stored Index.
    ''' Returns early for a grid without columns or a missing entry.
    ''' </summary>
    Public Sub ApplySettings(dg As DataGrid, dgSetting As DataGridSetting)
        If dg Is Nothing Then Exit Sub
        If dg.Columns.Count = 0 Then Exit Sub
        If dgSetting Is Nothing Then Exit Sub
        ' When CheckDisplayIndex returns True, the corrected settings are written at once.
        If dgSetting.Columns.CheckDisplayIndex Then
            Save()
        End If '/*Checks that no column don´t has the same display index. Can happens that two columns have same DisplayIndex, if a new column (with DisplayIndex= -1) is added after the settings have been saved*/
        ' The filter keeps only entries whose Checked flag is False; entries with Checked True are
        ' not applied.
        Dim listOfhiddenCols As List(Of DataGridColumnSetting) = dgSetting _
                                                                    .Columns _
                                                                    .Where(Function(itm) (Not itm.Checked)) _
                                                                    .ToList  '/*handle only visible columns so that the indexes keeps ok*/
        If listOfhiddenCols.Count > 0 Then
            For Each colSetting As DataGridColumnSetting In listOfhiddenCols
                ' Entries whose Index lies beyond the grid are skipped; for example, a stored
                ' Index 5 on a grid with 4 columns.
                If colSetting.Index < dg.Columns.Count Then
                    Dim col As DataGridColumn = dg.Columns(colSetting.Index)
                    ApplyColSettings(col, colSetting)
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Captures the grid's current columns into its stored entry and saves. With no stored entry
    ''' and no columns, nothing is recorded and nothing is saved.
    ''' </summary>
    Public Sub SetDataGridSettings(dg As DataGrid, dgNameHasPriority As Boolean, Optional oldItemsSource As IEnumerable = Nothing)
        If dg Is Nothing Then Exit Sub
        Dim dgSetting As DataGridSetting = LoadDataGridSetting(dg, dgNameHasPriority, oldItemsSource)
        If dgSetting Is Nothing Then
            If dg.Columns.Count = 0 Then Exit Sub
            dgSetting = CreateDataGridSetting(dg, dgNameHasPriority, oldItemsSource)
        End If
        If dgSetting IsNot Nothing Then
            If dg.Columns.Count > 0 Then '/*save settings for existing columns*/
                dgSetting.Columns.ResetDisplayIndex()
                For i As Integer = 0 To dg.Columns.Count - 1
                    Dim col As DataGridColumn = dg.Columns(i)
                    ' Column settings are matched by position i in the Columns collection, not by
                    ' name.
                    Dim colSetting As DataGridColumnSetting = dgSetting.Columns.Find(i, Nothing)
                    If colSetting Is Nothing Then   'en neue Spalte
                        colSetting = New DataGridColumnSetting
                        dgSetting.Columns.Add(colSetting)
                        dgSetting.Columns.SetIndex(colSetting, i)
                    End If
                    ' Nothing is passed as the name, so an existing Name on the setting stays
                    ' unchanged.
                    ReadColSettings(col, colSetting, i, Nothing)
                    ' The column's current DisplayIndex is stored through the collection after
                    ' ReadColSettings has run.
                    dgSetting.Columns.SetDisplayIndex(colSetting, col.DisplayIndex)
                Next
                dgSetting.Columns.RemoveToManyCols(dg.Columns.Count)    '/*delete the unneccesary columns*/
            End If  '/*If there are no columns (ItemSource=null) then keep the current settings*/
            dgSetting.Columns.CheckDisplayIndex()   '/*to be shure that no column don´t has the same display index. Can happens that two columns have same DisplayIndex, if a new column (with DisplayIndex= -1) is added after the settings have been saved*/
            Save()
        End If
    End Sub

    ''' <summary>
    ''' Copies one column's position and the parts of its width into the setting, then calls EndEdit
    ''' on it.
    ''' </summary>
    Friend Sub ReadColSettings(col As DataGridColumn, colSetting As DataGridColumnSetting, index As Integer, name As String)
        With colSetting
            .Index = index
            If Not String.IsNullOrWhiteSpace(name) Then
                .Name = name
            End If
            ' DisplayIndex is taken from the column only while the setting holds -1; otherwise the
            ' stored value is kept.
            If .DisplayIndex = -1 Then
                .DisplayIndex = col.DisplayIndex
            End If
            .Value = col.Width.Value
            .UnitType = col.Width.UnitType
            .DesiredValue = col.Width.DesiredValue
            .DisplayValue = col.Width.DisplayValue
            ' IsHidden becomes True for both Hidden and Collapsed.
            .IsHidden = (col.Visibility <> Visibility.Visible)
            .EndEdit()
        End With
    End Sub

    ''' <summary>
    ''' Only the width is applied back. A stored Value of 0 or less, for example a column recorded
    ''' with Value 0, leaves the column's current width.
    ''' </summary>
    Friend Sub ApplyColSettings(col As DataGridColumn, colSetting As DataGridColumnSetting)
        If col Is Nothing Then Throw New ArgumentNullException(NameOf(col))
        If colSetting Is Nothing Then Throw New ArgumentNullException(NameOf(colSetting))
        With col
            If colSetting.Value > 0.0 Then
                .Width = New DataGridLength(colSetting.Value,
                                            colSetting.UnitType,
                                            colSetting.DesiredValue,
                                            colSetting.DisplayValue) '/*ActualValue is read only*/
            End If
        End With
    End Sub

    ''' <summary>
    ''' Replaces _windowsSettings from the file. Every failure path ends with empty settings rather
    ''' than an exception.
    ''' </summary>
    Public Sub Load()
        'Falls Datei nicht vorhanden ist
        If Not File.Exists(filePath) Then
            _windowsSettings = New WindowsSettings
            Exit Sub
        End If

        'Datei lesen und deserialisieren
        Try
            Using xmlTextReader As New XmlTextReader(filePath)
                ' Setting XmlResolver to Nothing stops the reader from resolving external
                ' resources, such as DTDs referenced by the file.
                xmlTextReader.XmlResolver = Nothing
                Dim xmlSerializer As New XmlSerializer(GetType(WindowsSettings))
                _windowsSettings = CType(xmlSerializer.Deserialize(xmlTextReader), WindowsSettings)
            End Using

            ' A file without a ShemaVersion element deserializes with Version 0 and is therefore
            ' treated as old.
            If IsOldVersion() Then
                Delete()
                'Keine Fehlermeldung, da die anfänglichen Benutzereinstellungen gespeichert werden
                _windowsSettings = New WindowsSettings
            End If

        Catch ex As Exception
            ' Any read or deserialization error deletes the file, so the next Save starts a fresh
            ' one.
            Delete()
            _windowsSettings = New WindowsSettings
        End Try
    End Sub

    Public Sub Save()
        '/*We don´t check here if there are some unassigned col Index values (so -1)
        '/*the settings are only saved after the set has been configured*/
        ' Settings not loaded yet, or cleared by Delete, are loaded before the file is truncated.
        If _windowsSettings Is Nothing Then Load()
        ' XmlWriter.Create overwrites any existing file at filePath.
        Using xmlWriter As XmlWriter = XmlWriter.Create(filePath, GetXmlWriterSettings())
            _windowsSettings.Version = CurVersion
            Dim xmlSerializer As New XmlSerializer(GetType(WindowsSettings))
            ' Pending changes in the grid settings are accepted before writing, and both
            ' collections are then sorted, so entries appear in the file in a stable order.
            _windowsSettings.DataGridSettings.AcceptChanges()
            _windowsSettings.SetDefaultSort()
            xmlSerializer.Serialize(xmlWriter, _windowsSettings)
        End Using
    End Sub

    ''' <summary>
    ''' The in-memory settings are cleared only when a file existed; otherwise the loaded settings
    ''' stay.
    ''' </summary>
    Public Sub Delete()
        If File.Exists(filePath) Then
            File.Delete(filePath)
            _windowsSettings = Nothing
        End If
    End Sub

    Private Function IsOldVersion() As Boolean
        ' Returns False when nothing is loaded.
        If _windowsSettings Is Nothing Then Return False
        Return Not _windowsSettings.Version.Equals(CurVersion)
    End Function

    ''' <summary>
    ''' Two-space indentation and UTF-8, with the XML declaration written.
    ''' </summary>
    Private Shared Function GetXmlWriterSettings() As XmlWriterSettings
        Return New XmlWriterSettings With {
            .Indent = True,
            .IndentChars = "  ",
            .OmitXmlDeclaration = False,
            .NewLineHandling = NewLineHandling.None,
            .Encoding = System.Text.Encoding.UTF8
        }
    End Function

#Region "IDisposable Support"

    Private disposedValue As Boolean

    ''' <summary>
    ''' Disposing saves once and later calls do nothing; disposedValue is also set when disposing is
    ''' False, and in that case nothing is saved.
    ''' </summary>
    Protected Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Save()
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub
#End Region
End Class
