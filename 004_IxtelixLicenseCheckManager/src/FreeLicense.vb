' Wraps a licensed module as a selectable, bindable item that tracks how many of its user seats
' are used and how many remain. AvailableQuantity is derived as the module's UserQuantity minus
' UsedQuantity, floored at zero. IsSelectedEnabled is true only while some seats remain. Each
' setter raises PropertyChanged only on a real change. A change to UsedQuantity also raises
' notifications for both derived properties, so bound views refresh them.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Public Class FreeLicense
    Implements INotifyPropertyChanged

    Public Sub New(product As LicReader.LicensedModule)
        Me._licensedModule = product
    End Sub

    Private _licensedModule As LicReader.LicensedModule
    Private _isSelected As Boolean

    Public Property IsSelected As Boolean
        Get
            Return _isSelected
        End Get
        Set(value As Boolean)
            If Not Equals(value, _isSelected) Then
                _isSelected = value
                Me.OnPropertyChanged()
            End If
        End Set
    End Property

    Public ReadOnly Property IsSelectedEnabled As Boolean
        Get
            Return Me.AvailableQuantity > 0
        End Get
    End Property

    Public Property LicensedModule As LicReader.LicensedModule
        Get
            Return _licensedModule
        End Get
        Set(value As LicReader.LicensedModule)
            If Not Equals(value, _licensedModule) Then
                _licensedModule = value
                Me.OnPropertyChanged()
            End If
        End Set
    End Property

    Private _usedQuantity As Integer

    Public Property UsedQuantity As Integer
        Get
            Return _usedQuantity
        End Get
        Set(value As Integer)
            If Not Equals(_usedQuantity, value) Then
                _usedQuantity = value
                Me.OnPropertyChanged()
            End If
        End Set
    End Property

    Public ReadOnly Property AvailableQuantity As Integer
        Get
            ' A missing module counts as 0 seats; for example, 5 seats with 7 used gives -2, which
            ' is returned as 0.
            Dim quantity As Integer = If(Me.LicensedModule?.UserQuantity, 0) - Me.UsedQuantity
            If quantity <= 0 Then
                Return 0
            Else
                Return quantity
            End If
        End Get
    End Property

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private Sub OnPropertyChanged(<CallerMemberName> Optional propertyName As String = Nothing)
        Select Case propertyName
            ' The dependent names are raised before UsedQuantity itself, and each nested call
            ' falls through the Select and raises only its own event.
            Case NameOf(UsedQuantity)
                Me.OnPropertyChanged(NameOf(AvailableQuantity))
                Me.OnPropertyChanged(NameOf(IsSelectedEnabled))
        End Select

        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
End Class
