Imports System.ComponentModel.DataAnnotations

Partial Public Class ParameterDetail

  ''' <summary>
  ''' The language that _displayName was built for. A different manager language clears the cached
  ''' text.
  ''' </summary>
  Private lastLanguage As Char

  Private Sub InitDisplayName()

    If Manager IsNot Nothing AndAlso lastLanguage <> Manager.DisplayLanguage Then
      lastLanguage = Manager.DisplayLanguage
      _displayName = Nothing
    End If

    ' An empty cached text is looked up again on every read, so a blank language field never
    ' sticks in the cache.
    If Not String.IsNullOrWhiteSpace(_displayName) Then Exit Sub

    If Manager Is Nothing Then
      _displayName = DetSelectionDesc
      Exit Sub
    End If

    Select Case Manager.DisplayLanguage
      Case "E"c
        _displayName = Dispfield3
      Case "F"c
        _displayName = Dispfield1
      Case "I"c
        _displayName = Dispfield2
      Case Else
        _displayName = DetSelectionDesc
    End Select

  End Sub

  ''' <summary>
  '''   Display text in the display language of the manager.
  '''   Falls back to DetSelectionDesc when no manager is set or the text is empty (outside admin mode).
  ''' </summary>
  ''' <value>the value of the appropriate db-field</value>
  Public Property DisplayName() As String
    Get
      InitDisplayName()
      ' Outside admin mode an empty language text falls back to DetSelectionDesc. In admin mode
      ' the empty value is returned as it is.
      If String.IsNullOrWhiteSpace(_displayName) AndAlso Not Me.IsAdminMode() Then Return DetSelectionDesc
      Return _displayName
    End Get

    Set
      ' Compared with the cache, not with the field. A read before a set keeps the cache
      ' current.
      If Object.Equals(_displayName, Value) Then Exit Property

      MyBase.OnPropertyChanging(NameOf(DisplayName))

      If Manager Is Nothing Then
        DetSelectionDesc = Value
        ' Without a manager only DetSelectionDesc is written, whatever the language.
        GoTo SetCache ' skip change of other fields, not required for client 
      End If
      Select Case Manager.DisplayLanguage
        Case "E"c
          Dispfield3 = Value
        Case "F"c
          Dispfield1 = Value
        Case "I"c
          Dispfield2 = Value
        Case Else
          DetSelectionDesc = Value
      End Select

' The cache is set directly, so the next read skips the field lookup.
SetCache: _displayName = Value
      MyBase.OnPropertyChanged(NameOf(DisplayName))
    End Set
  End Property

  Public ReadOnly Property ParamInfo As String
    Get
      If Param IsNot Nothing Then Return Param.ToString()
      Return ""
    End Get
  End Property

  Public Overrides Function ToString() As String
    Return DetSelectionDesc
  End Function

End Class
