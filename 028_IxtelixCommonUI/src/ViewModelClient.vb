Imports System.ComponentModel
Imports Ixtelix.Windows.Tools
Imports Ixtelix.Windows.Controls.Core
Imports System.Windows
Imports System.Windows.Input

''' <summary>
''' Auswahl, Erstellen und Bearbeiten der Clients über den ICommonManager der Anwendung
''' (wie ViewModelBusinessYear für die Geschäftsjahre). DataContext of ControlClient.
''' </summary>
Public Class ViewModelClient
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' A null manager throws before anything is stored. RefreshClients runs before CurrentClient is
    ''' read, so the first selection comes from a freshly loaded list. Setting SelClient here raises
    ''' PropertyChanged while no view can be listening yet.
    ''' </summary>
    Sub New(manager As ICommonManager)
        If manager Is Nothing Then
            Throw New ArgumentNullException("manager")
        End If
        _Manager = manager
        manager.RefreshClients()
        SelClient = manager.CurrentClient
    End Sub

#Region " Properties "

    Private _selClient As IClient
    Private ReadOnly _Manager As ICommonManager

    ''' <summary>
    ''' Verwaltung der Clients
    ''' </summary>
    Public ReadOnly Property Manager As ICommonManager
        Get
            Return _Manager
        End Get
    End Property

    ''' <summary>
    ''' Ausgewählter Client
    ''' </summary>
    Public Property SelClient As IClient
        Get
            Return _selClient
        End Get
        Set(value As IClient)
            ' Assigning the same client again raises no event. Object.Equals goes by reference
            ' unless IClient overrides Equals.
            If Not Object.Equals(_selClient, value) Then
                _selClient = value
                OnPropertyChanged("SelClient")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Titel
    ''' </summary>
    Public ReadOnly Property Title As String
        Get
            ' With no selection the title is only the label. Otherwise it is label, ID and name,
            ' for example "<txtClient> 3: Main".
            If SelClient Is Nothing Then Return StringResources.txtClient
            Return String.Format("{0} {1}: {2}", StringResources.txtClient, SelClient.ClientId, SelClient.ClientName)
        End Get
    End Property

#End Region

#Region "   Command    "

    Private _SelectClient As ICommand
    Public ReadOnly Property SelectClientCommand As ICommand
        Get
            ' The command is built once and cached, so every binding shares one instance.
            ' CanExecute is always True, so the guards inside SelectClient, EditClient and
            ' CreateClient handle a missing selection or window.
            If _SelectClient Is Nothing Then
                ' The command parameter must be the Window. Any other object becomes Nothing
                ' through TryCast, and SelectClient then does nothing.
                _SelectClient = New RelayCommand(Of Object)(Sub(win As Object) SelectClient(TryCast(win, Window)), Function() True)
            End If
            Return _SelectClient
        End Get
    End Property
    ''' <summary>
    ''' Makes the selected client the current one and closes the window.
    ''' </summary>
    Friend Sub SelectClient(win As Window)
        ' With no selection or no window nothing happens and the window stays open.
        If SelClient Is Nothing OrElse win Is Nothing Then
            Exit Sub
        End If
        UIHelper.SetWaitCursor()
        Manager.SetClient(SelClient.ClientId)
        ' SelClient does not change here, so Title has to be announced explicitly for bound views
        ' to pick up the switch.
        OnPropertyChanged("Title")
        UIHelper.RemoveWaitCursor()
        ' The window closes only after SetClient has returned.
        win.Close()
    End Sub

    Private _EditClient As ICommand
    Public ReadOnly Property EditClientCommand As ICommand
        Get
            If _EditClient Is Nothing Then
                _EditClient = New RelayCommand(Of Object)(Sub(win As Object) EditClient(TryCast(win, Window)), Function() True)
            End If
            Return _EditClient
        End Get
    End Property
    Private Sub EditClient(ownerWin As Window)
        If SelClient Is Nothing OrElse ownerWin Is Nothing Then
            Exit Sub
        End If
        ' When the dialog is accepted, Save is called on the client before SaveClients is called
        ' on the manager. Otherwise Cancel is called on the client.
        If ShowEditWindow(SelClient, ownerWin) Then
            SelClient.Save()
            Manager.SaveClients()
        Else
            SelClient.Cancel()
        End If
        ' Refresh and Title run after both save and cancel. The edit may change the ID or name
        ' while SelClient keeps the same reference, and then the setter would raise nothing.
        Manager.RefreshClients()
        OnPropertyChanged("Title")
    End Sub

    Private _CreateClient As ICommand
    Public ReadOnly Property CreateClientCommand As ICommand
        Get
            If _CreateClient Is Nothing Then
                _CreateClient = New RelayCommand(Of Object)(Sub(win As Object) CreateClient(TryCast(win, Window)), Function() True)
            End If
            Return _CreateClient
        End Get
    End Property
    Private Sub CreateClient(ownerWin As Window)
        If ownerWin Is Nothing Then
            Exit Sub
        End If
        Dim newClient As IClient = Manager.AddNewClient()
        ' If AddNewClient gives Nothing, no dialog opens.
        If newClient Is Nothing Then Exit Sub
        If ShowEditWindow(newClient, ownerWin) Then
            newClient.Save()
            Manager.SaveClients()
            Manager.RefreshClients()
            ' The new client is selected only after the list has been reloaded. On cancel the
            ' previous selection stays.
            SelClient = newClient
        Else
            newClient.Cancel()
        End If
    End Sub

    ''' <summary>
    ''' Opens WindowCreateEditClient on the client; True when the user saved.
    ''' </summary>
    Private Function ShowEditWindow(client As IClient, ownerWin As Window) As Boolean
        ' The client is the window's DataContext, so the dialog edits that object directly. Save
        ' or Cancel in the callers then settles those edits.
        Dim win As New WindowCreateEditClient With {
            .DataContext = client,
            .Owner = ownerWin
        }
        ' ShowDialog returns a Nullable Boolean, so both Nothing and False count as not saved.
        Return win.ShowDialog().GetValueOrDefault()
    End Function

#End Region

    Protected Overridable Sub OnPropertyChanged(propertyName As String)
        ' The recursive call raises Title before the SelClient event itself is raised.
        If propertyName = "SelClient" Then OnPropertyChanged("Title")
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

End Class
