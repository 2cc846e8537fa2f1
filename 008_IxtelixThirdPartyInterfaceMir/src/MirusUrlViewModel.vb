' Backs a dialog for editing a connection's URL, user name and password. The bound properties read
' and write a deep copy of the holder's RequestAPI, so edits reach the ConnectionHolder only when
' the save command swaps that copy in. The save, cancel and test commands share one CanExec flag,
' and both save and cancel end by raising CloseWindow so the view can close itself. Every property
' notification is followed by one for ParamlessUri, which keeps any binding to it up to date.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Windows
Imports Ixtelix.Windows.Tools
Imports Ixtelix.ThirdParty.PreInterface
Public Class MirusUrlViewModel : Implements INotifyPropertyChanged
    Dim _canExec As Boolean = True
    Dim _ConnHolder As ConnectionHolder
    Dim _newRequestApi As RequestAPI
    Dim _advanced As Boolean
    Private ReadOnly _saveCommand As MyICommand
    Private ReadOnly _cancelCommand As MyICommand
    Private ReadOnly _testCommand As MyICommand
    Public Event CloseWindow()

    Public Sub New(ByRef connHolder As ConnectionHolder)
        _ConnHolder = connHolder
        ' Edits go to this copy, so cancelling leaves connHolder.RequestAPI untouched.
        _newRequestApi = connHolder.RequestAPI.DeepCopy
        _saveCommand = New MyICommand(AddressOf SaveNewConnection, AddressOf CanExec)
        _cancelCommand = New MyICommand(Sub() RaiseEvent CloseWindow(), AddressOf CanExec)
        _testCommand = New MyICommand(AddressOf TestConnection, AddressOf CanExec)
        ' Raised once so that bindings read their initial values from the copy.
        OnPropertyChanged("ParamlessUri")
        OnPropertyChanged("Username")
        OnPropertyChanged("Password")
    End Sub

    Public ReadOnly Property AdvancedVisib As Visibility
        Get
            If _advanced Then
                Return Visibility.Visible
            Else
                Return Visibility.Collapsed
            End If
        End Get
    End Property

    Public Property AdvancedBool As Boolean
        Get
            Return _advanced
        End Get
        Set(value As Boolean)
            _advanced = value
            OnPropertyChanged("AdvancedBool")
            ' AdvancedVisib is derived from _advanced and has no setter, so it has to be notified
            ' here.
            OnPropertyChanged("AdvancedVisib")
        End Set
    End Property

    Public Property Url() As String
        Get
            Return _newRequestApi.Url
        End Get

        Set(ByVal value As String)
            ' Object.Equals handles Nothing on either side, and it suppresses notifications when
            ' the value has not changed.
            If Not Object.Equals(_newRequestApi.Url, value) Then
                _newRequestApi.Url = value
                OnPropertyChanged("Url")
            End If
        End Set
    End Property

    Public Property Username() As String
        Get
            Return _newRequestApi.Username
        End Get

        Set(ByVal value As String)
            If Not Object.Equals(_newRequestApi.Username, value) Then
                _newRequestApi.Username = value
                OnPropertyChanged("Username")
            End If
        End Set
    End Property

    Public Property Password() As String
        Get
            Return _newRequestApi.Password
        End Get

        Set(ByVal value As String)
            If Not Object.Equals(_newRequestApi.Password, value) Then
                _newRequestApi.Password = value
                OnPropertyChanged("Password")
            End If
        End Set
    End Property

    Public ReadOnly Property SaveCommand As MyICommand
        Get
            Return Me._saveCommand
        End Get
    End Property

    Public ReadOnly Property CancelCommand As MyICommand
        Get
            Return Me._cancelCommand
        End Get
    End Property

    Public ReadOnly Property TestCommand As MyICommand
        Get
            Return Me._testCommand
        End Get
    End Property

    Private Function CanExec() As Boolean
        Return _canExec
    End Function

    Private Sub SaveNewConnection()
        ' The holder takes the edited copy as a whole, replacing its previous RequestAPI.
        _ConnHolder.RequestAPI = _newRequestApi
        RaiseEvent CloseWindow()
    End Sub

    Public Sub TestConnection()
        ' CanExec returns False for all three commands until the test returns.
        _canExec = False
        If HasWpf Then UIHelper.SetWaitCursor()
        ' The test sends a mandant query with the arguments shown through the edited copy, so
        ' settings that have not been saved are the ones tested; ValidateResult decides whether
        ' the success message appears.
        _newRequestApi.PrepareRequest("mandant", "mandantnr", "0", Nothing, Nothing)
        Dim result = QuerryUtility.GetMirusList(Of Mandant)(_newRequestApi)
        If HasWpf Then UIHelper.RemoveWaitCursor()
        If HelperFuncs.ValidateResult(result, True, "Verbindungstest") Then
            ShowMessage("Verbindugstest war erfolgreich.", "Verbindungstest",
                            MessageBoxButton.OK, MessageBoxImage.Information)
        End If
        _canExec = True
    End Sub

#Region "OnPropertyChanged-Members: Pattern for handling changed Properties"
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) _
      Implements INotifyPropertyChanged.PropertyChanged
    ' This method is called by the Set accessor of each property.  
    ' The CallerMemberName attribute that is applied to the optional propertyName  
    ' parameter causes the property name of the caller to be substituted as an argument.  
    Private Sub OnPropertyChanged(<CallerMemberName> Optional ByVal propertyName As String = Nothing)
        ' For example, setting Url raises Url and then ParamlessUri. A ParamlessUri change raises
        ' itself, then for each of Scheme, Host, Port, PathBegin and PathEnd raises that name
        ' followed by ParamlessUri again, eleven events in all. The Case Else branch raises
        ' ParamlessUri directly, so this never recurses further.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        Select Case propertyName
            Case "ParamlessUri"
                OnPropertyChanged("Scheme")
                OnPropertyChanged("Host")
                OnPropertyChanged("Port")
                OnPropertyChanged("PathBegin")
                OnPropertyChanged("PathEnd")
            Case Else
                RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs("ParamlessUri"))
        End Select
    End Sub
#End Region

End Class
