Imports System.ComponentModel
Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports Ixtelix.Utilities
Imports Ixtelix.Utilities.PositionSaver
Imports Xunit

Public Class UtilitiesTests

    ''' <summary>
    ''' Searches child controls recursively and takes the first match by name. A missing name
    ''' throws, because the result array is empty.
    ''' </summary>
    Private Shared Function Find(Of T As Control)(parent As Control, name As String) As T
        Return CType(parent.Controls.Find(name, True)(0), T)
    End Function

    <Fact>
    Public Sub FormStateSaverRestoresBoundsAndColumnWidthOnNextRun()
        ' Deleting the saved state file makes the first run start with no stored position.
        File.Delete(Path.Combine(HelpFunc.LocalUserAppDataPath, "WindowPositions", "StateTestForm.xml"))
        ' Run 1 sets bounds and column width, which are saved when the form closes. Run 2 builds
        ' the same form and expects them restored.
        For run As Integer = 1 To 2
            ' With StartPosition Manual the form keeps the restored bounds instead of being placed
            ' by the system.
            Using f As New Form With {.Name = "StateTestForm", .StartPosition = FormStartPosition.Manual}
                Dim grid As New DataGridView With {.Name = "grid"}
                grid.Columns.Add("colA", "A")
                f.Controls.Add(grid)
                ' The saver is attached before Show, and run 2 expects the stored bounds to be in
                ' place once the form shows.
                Dim saver As New FormStateSaver With {.FormToSave = f}
                f.Show()
                If run = 1 Then
                    f.Bounds = New Rectangle(40, 50, 420, 310)
                    grid.Columns(0).Width = 170
                Else
                    Assert.Equal(New Rectangle(40, 50, 420, 310), f.Bounds)
                    Assert.Equal(170, grid.Columns(0).Width)
                End If
                f.Close()
            End Using
        Next
    End Sub

    <Fact>
    Public Sub BaseAcceptRejectControlSwitchesBetweenViewAndEdit()
        Using f As New Form
            Dim panel As New BaseAcceptRejectControl()
            Dim txt As New TextBox()
            Dim cmdEdit As New Button(), cmdCancel As New Button(), cmdNew As New Button()
            panel.Controls.Add(txt)
            f.Controls.AddRange({panel, cmdEdit, cmdCancel, cmdNew})
            panel.ApplyEditButton = cmdEdit
            panel.CancelButton = cmdCancel
            panel.NewButton = cmdNew
            f.Show()
            ' In view mode the edit button reads "Bearbeiten", and the panel's child text boxes
            ' are read-only.
            Assert.Equal("Bearbeiten", cmdEdit.Text)
            Assert.True(txt.ReadOnly)

            ' The first click enters edit mode: the button becomes "Übernehmen", Cancel is enabled
            ' and New is disabled.
            cmdEdit.PerformClick()
            Assert.True(panel.EditMode)
            Assert.Equal("Übernehmen", cmdEdit.Text)
            Assert.False(txt.ReadOnly)
            Assert.True(cmdCancel.Enabled)
            Assert.False(cmdNew.Enabled)

            ' A second click accepts the changes and returns to view mode.
            cmdEdit.PerformClick()
            Assert.False(panel.EditMode)
            Assert.True(txt.ReadOnly)

            ' New also enters edit mode, and Cancel leaves it.
            cmdNew.PerformClick()
            Assert.True(panel.EditMode)
            cmdCancel.PerformClick()
            Assert.False(panel.EditMode)

            ' A read-only panel disables both the edit and the new button.
            panel.ReadOnly = True
            Assert.False(cmdEdit.Enabled)
            Assert.False(cmdNew.Enabled)
        End Using
        ' A panel made read-only before its form shows keeps its buttons off.
        Using f As New Form
            Dim panel As New BaseAcceptRejectControl()
            Dim cmdNew As New Button()
            f.Controls.AddRange({panel, cmdNew})
            panel.NewButton = cmdNew
            panel.ReadOnly = True
            f.Show()
            Assert.False(cmdNew.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub VersionAndProductInfoControlsShowAndEditVersion()
        Using f As New Form
            Dim ctl As New ControlProductInfo()
            f.Controls.Add(ctl)
            f.Show()
            Dim info As New ProductInfo With {.Title = "Obolus", .ProductVersion = New Ixtelix.Utilities.Version(1, 2, 3, 4)}
            ctl.ProductInfo = info
            Dim vbx As ControlVersion = Find(Of ControlVersion)(ctl, "vbxProductVersion")
            Assert.Equal("Obolus", Find(Of TextBox)(ctl, "txtProductName").Text)
            ' The build box shows 3 from version 1.2.3.4.
            Assert.Equal("3", Find(Of TextBox)(vbx, "txtPrdBuild").Text)
            ' The boxes stand in the order Major, Minor, Build, Revision.
            Assert.Equal({"1", "2", "3", "4"}, vbx.Controls(0).Controls.Cast(Of Control).OrderBy(Function(c) c.Left).Select(Function(c) c.Text))

            Dim changed As Boolean = False
            AddHandler vbx.VersionChanged, Sub() changed = True
            ' Editing a box raises VersionChanged and writes the change back into the same
            ' ProductInfo, turning build 3 into 7.
            Find(Of TextBox)(vbx, "txtPrdBuild").Text = "7"
            Assert.True(changed)
            Assert.Equal("1.2.7.4", info.ProductVersion.ToString())

            ' The build button asks first, then raises both builds and writes the version texts.
            Dim timer As New Timer With {.Interval = 200}
            AddHandler timer.Tick, Sub()
                                       ' The confirmation box is the last open form that is not
                                       ' the test form.
                                       Dim box As Form = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(o) o IsNot f)
                                       If box IsNot Nothing AndAlso box.Visible Then
                                           timer.Stop()
                                           box.Controls.OfType(Of Button).First().PerformClick()
                                       End If
                                   End Sub
            timer.Start()
            Find(Of Button)(ctl, "cmdBuildNumberIncrease").PerformClick()
            timer.Dispose()
            ' Build 7 is raised to 8, and the string form pads minor and build to two digits:
            ' 1.2.8 prints as "1.02.08".
            Assert.Equal("1.02.08", info.ProductVersionString)
            Assert.Equal(1, info.FileVersion.Build)

            ' Empty fields are reported through IDataErrorInfo with the resource texts.
            Assert.Equal("Die Beschreibung muss angegeben werden.", CType(info, IDataErrorInfo)("Description"))
            Assert.Equal("", CType(info, IDataErrorInfo)("Title"))
        End Using
    End Sub

    <Fact>
    Public Sub VersionConvertsFromAndToText()
        Dim converter As TypeConverter = TypeDescriptor.GetConverter(GetType(Ixtelix.Utilities.Version))
        ' Three parts leave Revision at -1, and converting back gives the same three-part text.
        Dim v = CType(converter.ConvertFrom("2.5.1"), Ixtelix.Utilities.Version)
        Assert.Equal(-1, v.Revision)
        Assert.Equal("2.5.1", converter.ConvertToString(v))
        ' A part that is not a number is rejected with ArgumentException.
        Assert.Throws(Of ArgumentException)(Sub() converter.ConvertFrom("2.x"))
    End Sub

    <Fact>
    Public Sub StatusInfoShowsProgressText()
        Using s As New StatusInfo()
            s.Show()
            s.Maximum = 120
            ' The caption shows value over maximum as a percentage: 30 / 120 gives 25%.
            s.UpdateState(30, "Lese Daten")
            Assert.Equal("25% Abgeschlossen", s.Text)
            Assert.Equal("Lese Daten", s.InfoText)
            ' A value above the maximum raises Maximum to that value instead of failing.
            s.UpdateState(150, "")
            Assert.Equal(150, s.Maximum)
            s.Value = 0
            ' At value 0 the caption returns to its default text.
            Assert.Equal("Fortschrittsanzeige", s.Text)
        End Using
    End Sub

    Public Enum Farbe
        <Description("Rot")> Red
        ''' <summary>
        ''' The value marked Browsable(False) is left out of the combo box.
        ''' </summary>
        <Browsable(False)> Hidden
        <Description("Grün")> Green
    End Enum

    <Fact>
    Public Sub EnumComboBoxListsBrowsableEnumValues()
        Using f As New Form
            Dim cbo As New EnumComboBox()
            f.Controls.Add(cbo)
            ' In LabelFormat, {0} takes the enum name and {1} its Description, so Red shows as
            ' "Red - Rot".
            cbo.LabelFormat = "{0} - {1}"
            cbo.EnumType = GetType(Farbe)
            Assert.Equal(2, cbo.Items.Count)
            Assert.Equal("Red - Rot", cbo.GetItemText(cbo.Items(0)))
            ' Items are CboItem objects whose Value holds the enum value itself.
            Assert.Equal(Farbe.Green, cbo.Items.Cast(Of Object).Select(Function(i) DirectCast(i, Ixtelix.Core.CboItem).Value).Last())
        End Using
    End Sub

    <Fact>
    Public Sub ExtendedDataGridViewTabSkipsReadOnlyCellsAndWraps()
        Using f As New Form
            Dim grid As New ExtendedDataGridView With {.AllowUserToAddRows = False}
            grid.Columns.Add("a", "A")
            grid.Columns.Add("b", "B")
            grid.Columns.Add("c", "C")
            ' Column b is read-only, so Tab moves past it.
            grid.Columns(1).ReadOnly = True
            grid.Rows.Add(2)
            f.Controls.Add(grid)
            f.Show()
            grid.CurrentCell = grid.Rows(0).Cells(0)
            ' Tab from column a skips read-only b and lands on c, and True means the key was
            ' handled.
            Assert.True(grid.ProcessRightKey(Keys.Tab))
            Assert.Equal(2, grid.CurrentCell.ColumnIndex)
            ' Tab from the last column wraps to the first column of the next row.
            grid.ProcessRightKey(Keys.Tab)
            Assert.Equal(1, grid.CurrentCell.RowIndex)
            Assert.Equal(0, grid.CurrentCell.ColumnIndex)
            ' Shift+Tab from the start of row 1 wraps back to the last column of row 0.
            grid.ProcessLeftKey(Keys.Tab Or Keys.Shift)
            Assert.Equal(0, grid.CurrentCell.RowIndex)
            Assert.Equal(2, grid.CurrentCell.ColumnIndex)
        End Using
    End Sub

    <Fact>
    Public Sub DataGridViewAutoFilterFiltersOnHeaderValue()
        Dim table As New DataTable()
        table.Columns.Add("Name")
        table.Rows.Add("a")
        table.Rows.Add("b")
        Dim source As New BindingSource With {.DataSource = table}
        Using f As New Form
            Dim grid As New DataGridViewAutoFilter With {.DataSource = source}
            f.Controls.Add(grid)
            f.Show()
            Dim header = Assert.IsType(Of DataGridViewAutoFilterColumnHeaderCell)(grid.Columns(0).HeaderCell)
            ' Filtering on "b" leaves one row in the binding source, and Nothing removes the
            ' filter again.
            header.ApplyFilter(source, "b")
            Assert.Equal(1, source.Count)
            header.ApplyFilter(source, Nothing)
            Assert.Equal(2, source.Count)
        End Using
    End Sub

    ''' <summary>
    ''' A bare subclass lets the test place an ExtendedUserControl on the form.
    ''' </summary>
    Private Class ViewPanel
        Inherits ExtendedUserControl
    End Class

    <Fact>
    Public Sub ViewOnlyDisablesControlsExceptNotDisable()
        Using f As New Form
            Dim cmd As New Button(), keep As New ExtendedButton With {.NotDisable = True}, txt As New TextBox()
            Dim panel As New ViewPanel()
            panel.Controls.Add(txt)
            f.Controls.AddRange({cmd, keep, panel})
            ' ViewOnly disables controls down through containers but leaves an ExtendedButton with
            ' NotDisable set enabled, and marks the extended panel as ViewOnly.
            HelpFunc.ViewOnly(f.Controls)
            Assert.False(cmd.Enabled)
            Assert.True(keep.Enabled)
            Assert.False(txt.Enabled)
            Assert.True(panel.ViewOnly)
        End Using
    End Sub

    <Fact>
    Public Sub HelpFuncFileAndPathHelpers()
        Dim dir As String = Path.Combine(Path.GetTempPath(), "ixtelix-helpfunc")
        Directory.CreateDirectory(Path.Combine(dir, "sub"))
        Dim file As String = Path.Combine(dir, "sub", "ro.txt")
        IO.File.WriteAllText(file, "x")
        ' The read-only file shows that ForceDeleteFolder removes files an ordinary delete would
        ' refuse.
        IO.File.SetAttributes(file, FileAttributes.ReadOnly)
        HelpFunc.ForceDeleteFolder(dir)
        Assert.False(Directory.Exists(dir))

        ' The variables are set here so the expected output does not depend on the machine.
        Environment.SetEnvironmentVariable("ProgramFiles", "C:\Program Files")
        Environment.SetEnvironmentVariable("ProgramFiles(x86)", "C:\Program Files (x86)")
        ' "C:\Program Files (x86)" also starts with "C:\Program Files", so the (x86) variable must
        ' win for this path.
        Assert.Equal("%ProgramFiles(x86)%\App\a.exe", HelpFunc.FindEnvironmentVariable("C:\Program Files (x86)\App\a.exe"))
        Assert.Equal("%ProgramFiles%\App\a.exe", HelpFunc.FindEnvironmentVariable("C:\Program Files\App\a.exe"))
        ' A path under no known variable comes back unchanged.
        Assert.Equal("D:\App\a.exe", HelpFunc.FindEnvironmentVariable("D:\App\a.exe"))

        Dim longPath As String = "C:\Daten\Kunden\Archiv\2024\Rechnungen\Dezember\rechnung.pdf"
        Using font As New Font(FontFamily.GenericSansSerif, 8.25F)
            ' The width allows the short form plus 5 pixels, so only the middle folders are
            ' replaced by "...".
            Dim width As Integer = TextRenderer.MeasureText("C:\Daten\...\rechnung.pdf", font).Width + 5
            Dim shortPath As String = HelpFunc.PathShorten(longPath, width, font)
            Assert.StartsWith("C:\", shortPath)
            Assert.EndsWith("...\rechnung.pdf", shortPath)
            ' A width that fits the whole path leaves it unchanged.
            Assert.Equal(longPath, HelpFunc.PathShorten(longPath, 2000, font))
        End Using

        ' A relative input is expected to come back unchanged.
        Assert.Equal("sub\file.xml", HelpFunc.GetAbsolutePath("C:\App", "sub\file.xml"))

        ' With True the base C:\a\b counts as a folder, so the path climbs one level to C:\a and
        ' then enters c\d.txt.
        Assert.Equal("..\c\d.txt", HelpFunc.GetRelativePath("C:\a\b", True, "C:\a\c\d.txt", False))
        ' With False the base counts as a file in C:\a, so the result starts at that folder with
        ' ".\".
        Assert.Equal(".\c\d.txt", HelpFunc.GetRelativePath("C:\a\b", False, "C:\a\c\d.txt", False))
        ' A target on another drive cannot be made relative and comes back as given.
        Assert.Equal("D:\x.txt", HelpFunc.GetRelativePath("C:\a\b", True, "D:\x.txt", False))
    End Sub

End Class
