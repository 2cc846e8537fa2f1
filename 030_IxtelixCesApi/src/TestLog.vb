' Holds one entry of a test report for data binding: a status, a text and a message. Each property
' raises PropertyChanging before and PropertyChanged after a real change. StatusImage is computed
' from Status, so the Status setter also raises a change for it, which lets bound images refresh.
Imports System.ComponentModel

Public Class TestLog
    Implements INotifyPropertyChanged, INotifyPropertyChanging

    Public Event PropertyChanging As PropertyChangingEventHandler Implements INotifyPropertyChanging.PropertyChanging
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Private _status As StatusType
    Private _text As String
    Private _message As String

    Public Property Status As StatusType
        Set(value As StatusType)
            ' Equal values are ignored so that bindings see no notifications when nothing changed.
            If value <> _status Then
                OnPropertyChanging("Status")
                _status = value
                OnPropertyChanged("Status")

                ' Notify StatusImage has been Changed
                OnPropertyChanged("StatusImage")
            End If
        End Set
        Get
            Return Me._status
        End Get
    End Property

    Public ReadOnly Property StatusImage As Bitmap
        Get
            ' Unknown, and any value other than the two known outcomes, shows the neutral minus
            ' symbol.
            Select Case Me.Status
                Case StatusType.Successfully
                    Return My.Resources.Symbols.Checked_48
                Case StatusType.Failed
                    Return My.Resources.Symbols.Cancel_48
                Case Else
                    Return My.Resources.Symbols.Minus_Filled_50
            End Select
        End Get
    End Property

    Public Property Text As String
        Set(value As String)
            ' VB string comparison with <> treats Nothing and an empty string as equal, so
            ' changing one to the other raises no event.
            If _text <> value Then
                OnPropertyChanging("Text")
                _text = value
                OnPropertyChanged("Text")
            End If
        End Set
        Get
            Return Me._text
        End Get
    End Property

    Public Property Message As String
        Set(value As String)
            If _message <> value Then
                OnPropertyChanging("Message")
                _message = value
                OnPropertyChanged("Message")
            End If
        End Set
        Get
            Return Me._message
        End Get
    End Property

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        ' RaiseEvent does nothing when there are no subscribers, so no null check is needed.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Protected Sub OnPropertyChanging(ByVal propertyName As String)
        RaiseEvent PropertyChanging(Me, New PropertyChangingEventArgs(propertyName))
    End Sub

End Class
