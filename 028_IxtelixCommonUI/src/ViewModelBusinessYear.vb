' View model for a business-year dialog that lists, selects, edits, creates and deletes business
' years through an ICommonManager. The constructor refreshes the manager's year list and
' preselects the manager's current year. The commands take the dialog window as their parameter,
' do their work through the manager, and show a wait cursor while working. Each change to SelYear,
' and each select, edit or create, raises a change notice for Title, whose text is built from the
' selected year. Selecting a year also writes it to the registry and closes the window.
Option Explicit On
Option Strict On
Option Infer On

Imports System.ComponentModel
Imports Ixtelix.Windows.Tools
Imports Ixtelix.Windows.Controls.Core
Imports System.Windows
Imports System.Globalization
Imports System.Windows.Input
Imports Ixtelix.Windows.Tools.DateHelper


Public Class ViewModelBusinessYear
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' "d" is the short date pattern. Pairing it with the fixed de-CH culture keeps the Title and
    ''' the registry text the same, whatever the user's regional settings are.
    ''' </summary>
    Private ReadOnly DateFormat As String = "d"
    Private ReadOnly CultureInfo As IFormatProvider = System.Globalization.CultureInfo.GetCultureInfo("de-CH")

    ' Konstruktor
    Sub New(manager As ICommonManager)
        ' The check comes before any use, because the constructor calls the manager at once.
        If manager Is Nothing Then
            Throw New ArgumentNullException("manager")
        End If
        _Manager = manager
        manager.RefreshBusinessYears()
        ' The value is set through the property, not the field, so SelYear and Title change
        ' notices are raised from the start.
        SelYear = manager.CurrentBusinessYear
    End Sub

#Region " Properties "

    Private _selYear As IBusinessYear
    Private _Manager As ICommonManager

    ''' <summary>
    ''' Verwaltung der Geschäftsjahre
    ''' </summary>
    Public ReadOnly Property Manager As ICommonManager
        Get
            Return _Manager
        End Get
    End Property

    ''' <summary>
    ''' Ausgewähltes Geschäftsjahr
    ''' </summary>
    Public Property SelYear As IBusinessYear
        Get
            Return _selYear
        End Get
        Set(value As IBusinessYear)
            ' Object.Equals accepts Nothing on either side. Setting the same year again raises no
            ' notice.
            If Not Object.Equals(_selYear, value) Then
                _selYear = value
                OnPropertyChanged("SelYear")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Titel
    ''' </summary>
    Public ReadOnly Property Title As String
        Get
            ' With no selection the caption is only the resource text. Otherwise the year id and
            ' the year's date range are added to it.
            If SelYear Is Nothing Then
                Return StringResources.txtBusinessYear
            Else
                Return String.Format("{0} {1}: {2} - {3}", StringResources.txtBusinessYear, SelYear.YearId, SelYear.YearBeginning.ToString(DateFormat, CultureInfo), SelYear.YearEnding.ToString(DateFormat, CultureInfo))
            End If
        End Get
    End Property

#End Region


#Region "  Methods    "

    ''' <summary>
    ''' Initialisiert das Datum des neuen Geschäftsjahrs
    ''' </summary>
    ''' <param name="newYear">neues Geschäftsjahr</param>
    ''' <param name="prevYear">vorhergehende Geschäftsjahr</param>
    Private Sub InitDates(ByVal newYear As IBusinessYear, ByVal prevYear As IBusinessYear)
        ' A missing year is ignored, so callers need not check for Nothing first.
        If newYear Is Nothing Then
            Exit Sub
        End If
        'Einhalten von Businessregeln:
        'YearBeginning kleiner gleich YearEnding
        If prevYear Is Nothing Then
            ' With no earlier year to follow, the new year gets the current calendar year.
            newYear.YearBeginning = New DateTime(DateTime.Today.Year, 1, 1)
            newYear.YearEnding = New DateTime(DateTime.Today.Year, 12, 31)
        Else
            ' The new year starts the day after the previous one ends. Its end is the last day of
            ' the month before the month twelve months later. Example: if the previous year ends
            ' on the last day of June, the new year runs from the first of July to the last of
            ' June one year later. If the previous year ends on the 15th, the new year starts on
            ' the 16th and ends at the end of the month before, so it is a little under twelve
            ' months long.
            newYear.YearBeginning = prevYear.YearEnding.AddDays(1)
            Dim yearEnd As DateTime = newYear.YearBeginning.AddMonths(12)
            newYear.YearEnding = New DateTime(yearEnd.Year, yearEnd.Month, 1).AddDays(-1)
        End If
    End Sub

    ''' <summary>
    ''' Speichern des Geschäftsjahres in der Registry
    ''' </summary>
    ''' <param name="year">Geschäftsjahr</param>
    Private Sub SaveYearToRegistry(ByVal year As IBusinessYear)
        ' Stores the year id and a readable date range under the manager's registry key, using the
        ' same date format as Title. The year must not be Nothing.
        RegisrtyHelper.SaveToRegisrty(Manager.RegistryKey, "GeschJahrNum", year.YearId)
        RegisrtyHelper.SaveToRegisrty(Manager.RegistryKey, "GeschJahrBez", String.Format("{0} - {1}", year.YearBeginning.ToString(DateFormat, CultureInfo), year.YearEnding.ToString(DateFormat, CultureInfo)))
    End Sub

#End Region

#Region "   Command    "

    ''' <summary>
    ''' Select seleted Year
    ''' </summary>
    Private _SelectYear As ICommand
    Public ReadOnly Property SelectYearCommand As ICommand
        Get
            If _SelectYear Is Nothing Then
                ' TryCast turns any parameter that is not a Window into Nothing, and SelectYear
                ' then does nothing. CanExecute is always True.
                _SelectYear = New RelayCommand(Of Object)(Sub(win As Object)
                                                              SelectYear(TryCast(win, Window))
                                                          End Sub, Function() True)
            End If
            Return _SelectYear
        End Get
    End Property
    ''' <summary>
    ''' Select seleted Year
    ''' </summary>
    ''' <param name="win">parent window</param>
    Friend Sub SelectYear(win As Window)
        If SelYear Is Nothing OrElse win Is Nothing Then
            Exit Sub
        End If
        UIHelper.SetWaitCursor()

        ' Order: make the year current in the manager, save it to the registry, refresh Title, and
        ' only then close the window.
        Manager.SetBusinessYear(SelYear.YearId)

        SaveYearToRegistry(SelYear)

        OnPropertyChanged("Title")
        UIHelper.RemoveWaitCursor()

        win.Close()
    End Sub

    ''' <summary>
    ''' Edits seleted Year
    ''' </summary>
    Private _EditYear As ICommand
    Public ReadOnly Property EditYearCommand As ICommand
        Get
            If _EditYear Is Nothing Then
                _EditYear = New RelayCommand(Of Object)(Sub(win As Object)
                                                            EditYear(TryCast(win, Window))
                                                        End Sub, Function() True)
            End If
            Return _EditYear
        End Get
    End Property
    ''' <summary>
    ''' Edits seleted Year
    ''' </summary>
    Private Sub EditYear(ownerWin As Window)
        If SelYear Is Nothing OrElse ownerWin Is Nothing Then
            Exit Sub
        End If
        UIHelper.SetWaitCursor()
        Dim win As New WindowCreateEditYear With {
            .DataContext = SelYear,
            .Owner = ownerWin
        }
        UIHelper.RemoveWaitCursor()
        ' ShowDialog returns a nullable result. Only an explicit False takes the cancel branch. A
        ' Nothing result makes the comparison Nothing, which If treats as false, so it goes to the
        ' save branch.
        Dim result As Boolean? = win.ShowDialog()
        UIHelper.SetWaitCursor()
        If result = False Then 'Abbruch
            ' Cancel is called on the edited object, and the list is then reloaded from the
            ' manager.
            SelYear.Cancel()
            Manager.RefreshBusinessYears()
        Else ' Ok    
            SelYear.Save()
        End If

        Manager.RefreshBusinessYears()
        OnPropertyChanged("Title")
        UIHelper.RemoveWaitCursor()
    End Sub

    ''' <summary>
    ''' creates new year
    ''' </summary>
    Private _CreateYear As ICommand
    Public ReadOnly Property CreateYearCommand As ICommand
        Get
            If _CreateYear Is Nothing Then
                _CreateYear = New RelayCommand(Of Object)(Sub(win As Object)
                                                              CreateYear(TryCast(win, Window))
                                                          End Sub, Function() True)
            End If
            Return _CreateYear
        End Get
    End Property
    ''' <summary>
    ''' creates new year
    ''' </summary>
    Friend Sub CreateYear(ownerWin As Window)
        If ownerWin Is Nothing Then
            Exit Sub
        End If
        UIHelper.SetWaitCursor()

        ' The latest-ending year is found before the new year is added, so the blank new entry can
        ' never count as its own predecessor. An empty list gives Nothing, which leads to
        ' calendar-year defaults.
        Dim prevYear As IBusinessYear = Manager.BusinessYearsSrc.OrderByDescending(Function(itm As IBusinessYear) itm.YearEnding).FirstOrDefault
        Dim newYear As IBusinessYear = Manager.AddNewBusinessYear()

        ' If the manager gives no new year, the method stops, but first removes the wait cursor it
        ' set.
        If newYear Is Nothing Then
            UIHelper.RemoveWaitCursor()
            Exit Sub
        End If
        InitDates(newYear, prevYear)

        Dim win As New WindowCreateEditYear With {
            .DataContext = newYear,
            .Owner = ownerWin
        }
        UIHelper.RemoveWaitCursor()
        Dim result As Boolean? = win.ShowDialog()
        UIHelper.SetWaitCursor()
        If result = False Then 'Abbruch
            newYear.Cancel()
            ' If the user cancels while no business year exists, the message is shown and the
            ' dialog opens again by recursion. The user can only leave once at least one year
            ' exists.
            If Manager.BusinessYearsSrc Is Nothing OrElse Manager.BusinessYearsSrc.Count() = 0 Then
                MessageBox.Show(StringResources.msgBusinessYearRequired, StringResources.txtBusinessYear, MessageBoxButton.OK, MessageBoxImage.Error)
                CreateYear(ownerWin)
            End If
        Else ' Ok    
            ' Order: save the year, save the collection, reload it, make the new year current, and
            ' create its table. Last, SelYear is read back, so it ends as the manager's current
            ' year object and not the one created here.
            newYear.Save()
            Manager.SaveBusinessYears()
            Manager.RefreshBusinessYears()
            SelYear = newYear
            Manager.SetBusinessYear(SelYear.YearId)
            Manager.CreateNewBussinesYearTable()
            SelYear = Manager.CurrentBusinessYear
        End If
        UIHelper.RemoveWaitCursor()
    End Sub

    ''' <summary>
    ''' Deletes seleted Year
    ''' </summary>
    Private _DeleteYear As ICommand
    Public ReadOnly Property DeleteYearCommand As ICommand
        Get
            If _DeleteYear Is Nothing Then
                _DeleteYear = New RelayCommand(Sub()
                                                   DeleteYear()
                                               End Sub, Function() True)
            End If
            Return _DeleteYear
        End Get
    End Property
    ''' <summary>
    ''' Deletes seleted Year
    ''' </summary>
    Private Sub DeleteYear()
        ' Nothing is done when there is no selection or no year list.
        If SelYear Is Nothing OrElse Manager.BusinessYearsSrc Is Nothing Then
            Exit Sub
        End If
        UIHelper.SetWaitCursor()

        ' The last remaining year cannot be deleted, because at least one year must always exist.
        If Manager.BusinessYearsSrc.Count = 1 Then
            MessageBox.Show(StringResources.msgBusinessYearRequired, StringResources.txtBusinessYear, MessageBoxButton.OK, MessageBoxImage.Error)
            UIHelper.RemoveWaitCursor()
            Exit Sub
        End If
        ' The confirmation text formats SelYear itself, using its ToString result, into the
        ' msgDeleteObj resource.
        If MessageBox.Show(String.Format(StringResources.msgDeleteObj, SelYear), Me.Title, MessageBoxButton.YesNo, MessageBoxImage.Question) = MessageBoxResult.Yes Then

            Try
                ' The year's reference data is removed first. The year object is deleted and saved
                ' only when that step reports success.
                If Manager.DeleteRefData("_ges", SelYear.YearId) Then
                    ' The id is kept before deleting, because a new selection is chosen relative
                    ' to it.
                    Dim y As Integer = SelYear.YearId
                    If SelYear.Delete() Then
                        SelYear.Save()
                        Manager.SaveBusinessYears()
                        ' After a delete, the next lower id is selected. When the deleted id is 1
                        ' or less, the next higher id is used. Example: deleting 3 from 1, 2, 3, 4
                        ' selects 2; deleting 1 selects 2. If no such year exists, SelYear becomes
                        ' Nothing and the manager's current year is left as it was.
                        If y > 1 Then
                            Dim vSelYear As IBusinessYear = Manager.BusinessYearsSrc.Where(Function(itm As IBusinessYear) itm.YearId < y).OrderByDescending(Function(itm As IBusinessYear) itm.YearId).FirstOrDefault()
                            If Not vSelYear Is Nothing Then
                                Manager.SetBusinessYear(vSelYear.YearId)
                            End If
                            SelYear = vSelYear
                        Else
                            Dim vSelYear As IBusinessYear = Manager.BusinessYearsSrc.Where(Function(itm As IBusinessYear) itm.YearId > y).OrderBy(Function(itm As IBusinessYear) itm.YearId).FirstOrDefault()
                            If Not vSelYear Is Nothing Then
                                Manager.SetBusinessYear(vSelYear.YearId)
                            End If
                            SelYear = vSelYear
                        End If
                    End If
                End If
            Catch ex As Exception
                ' The exception is passed on unchanged. Finally still removes the wait cursor.
                Throw
            Finally
                UIHelper.RemoveWaitCursor()
            End Try
        End If
        ' This line covers the path where the user answers No and the Try block never runs.
        UIHelper.RemoveWaitCursor()
    End Sub

    ''' <summary>
    ''' Close current working window
    ''' </summary>
    Private _CloseWindow As ICommand
    Public ReadOnly Property CloseWindowCommand As ICommand
        Get
            If _CloseWindow Is Nothing Then
                _CloseWindow = New RelayCommand(Of Object)(Sub(win As Object)
                                                               ' DirectCast cannot fail when callers respect
                                                               ' CanExecute, because CanExecute below only allows
                                                               ' Window parameters.
                                                               DirectCast(win, Window).Close()
                                                           End Sub, Function(win As Object)
                                                                        Return TypeOf win Is Window
                                                                    End Function)
            End If
            Return _CloseWindow
        End Get
    End Property

#End Region

    Protected Overridable Sub OnPropertyChanged(propertyName As String)
        ' A SelYear change also raises Title, and Title is raised before the SelYear notice
        ' itself.
        Select Case propertyName
            Case "SelYear"
                OnPropertyChanged("Title")
        End Select
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

End Class
