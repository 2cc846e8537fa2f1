Imports Ixtelix.Data

''' <summary>
''' View model around the record being edited (Current), as ControlsUIHelper.TrySave uses it.
''' </summary>
Public Class MainViewModel
  Inherits ViewModelBase

  Private _current As Object

  Public Property Current As Object
    Get
      Return _current
    End Get
    Set(value As Object)
      If Not Object.Equals(_current, value) Then
        _current = value
        OnPropertyChanged(NameOf(Current))
      End If
    End Set
  End Property

  ''' <summary>
  ''' Saves the current record. False when there is none or the save fails.
  ''' </summary>
  Public Overridable Function Save() As Boolean
    Dim dro = TryCast(Current, IDataRowObject)
    If dro Is Nothing Then Return False
    Return dro.Save()
  End Function

  ''' <summary>
  ''' Discards the changes of the current record.
  ''' </summary>
  Public Overridable Sub Cancel()
    Dim dro = TryCast(Current, IDataRowObject)
    If dro IsNot Nothing Then dro.Cancel()
  End Sub

End Class
