Imports System.Text.RegularExpressions

''' <summary>
''' Content of a standard MessageBox for a message of the language file, filled in as the Message
''' dialog does it. Assigning Parameters builds MessageBoxProperties.
''' </summary>
Friend Class MessageBoxContent

    Private _parameters As MessageParameters
    Private _messageBoxProperties As MessageBoxData

    Public Property Parameters As MessageParameters
        Get
            Return _parameters
        End Get
        Set(value As MessageParameters)
            _parameters = value
            Build()
        End Set
    End Property

    Friend ReadOnly Property MessageBoxProperties As MessageBoxData
        Get
            Return _messageBoxProperties
        End Get
    End Property

    Private Sub Build()
        Dim file As New LanguageFile With {.FileNameSuffix = GetLabelsMessages.FileNameSuffix}
        Dim line As TextLine = Nothing
        ' The error texts are the ones the Message dialog shows.
        With _messageBoxProperties
            .caption = "Error"
            .buttons = MessageBoxButtons.OK
            .icon = MessageBoxIcon.Stop
        End With
        If file.FileError Then
            _messageBoxProperties.text = "Text Translation File is not found"
            Return
        End If
        Try
            line = file.List(_parameters.Number)
        Catch ex As ArgumentException
            _messageBoxProperties.text = "Text Translation is not found"
            Return
        End Try

        ' Placeholders "<n" plus one character, as in the Message dialog; n outside 1 to 5 inserts
        ' nothing.
        Dim values() As String = {_parameters.Wert1, _parameters.Wert2, _parameters.Wert3, _parameters.Wert4, _parameters.Wert5}
        _messageBoxProperties.text = Regex.Replace(If(line.MessageText, ""), "<(\d).",
                                                   Function(m) If(CInt(m.Groups(1).Value) >= 1 AndAlso CInt(m.Groups(1).Value) <= 5, values(CInt(m.Groups(1).Value) - 1), ""))
        _messageBoxProperties.caption = line.Caption

        ' The dialog's buttons 1 to 3 answer Yes, No and Cancel.
        Dim count As Integer = 0
        For Each text As String In {line.Button1Text, line.Button2Text, line.Button3Text, line.Button4Text, line.Button5Text}
            If text <> "" AndAlso text <> "none" Then
                count += 1
            End If
        Next
        _messageBoxProperties.buttons = If(count <= 1, MessageBoxButtons.OK, If(count = 2, MessageBoxButtons.YesNo, MessageBoxButtons.YesNoCancel))

        ' 1 info, 2 exclamation, 3 stop, 4 ampel (shown as the question mark).
        Select Case line.Icon
            Case 1
                _messageBoxProperties.icon = MessageBoxIcon.Information
            Case 2
                _messageBoxProperties.icon = MessageBoxIcon.Exclamation
            Case 3
                _messageBoxProperties.icon = MessageBoxIcon.Stop
            Case 4
                _messageBoxProperties.icon = MessageBoxIcon.Question
            Case Else
                _messageBoxProperties.icon = MessageBoxIcon.None
        End Select
    End Sub

End Class
