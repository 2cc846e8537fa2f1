' Shows a translated message dialog. Assigning Parameters looks up a text line by number in a
' language file and fills the caption and message text, replacing placeholders with the Wert
' values. It also lays out up to five buttons and picks an icon. A button click, or a 4-second
' timer when no button is shown, writes a result code into RAReturn of the same MessageParameters
' object and closes the window, so the caller reads its answer from the object it passed in.
' FileNameSuffix is shared by all instances and must be set before Parameters, because the
' Parameters setter loads the file at once.
Imports System.Globalization
Imports Ixtelix.Core
Public Class Message

    Private IconIndex As Integer
    Private RecNumber As Integer
    Private JJ As Integer
    Private MessageTextLength As Integer
    Private InsertSpots As Integer
    Private ll_pos As Integer
    Private InsertIndex As Integer
    Private ll_timer As Integer
    Private ButtonsAmmount As Integer
    Private VisibleButtonsWidthSumm As Integer
    Private TotalButtonsWidth As integer


    Private ra_wert1 As String
    Private ra_wert2 As String
    Private ra_wert3 As String
    Private ra_wert4 As String
    Private ra_wert5 As String
    Private NewString As String
    Private ProductFilePath As String
    Private Line As TextLine

    Private _parameters As MessageParameters

    Private Shared _fileNameSuffix As String

    Public Property Parameters() As MessageParameters
        Get
            Return _parameters
        End Get
        Set(ByVal value As MessageParameters)
            _parameters = value
            ' Loading runs on every assignment, so assigning again rebuilds the whole dialog from
            ' the new values.
            Message_Load(value)
        End Set
    End Property
    Public Property FileNameSuffix() As string
        Get
            Return _fileNameSuffix
        End Get
        Set(ByVal value As string)
            _fileNameSuffix = value
        End Set

    End Property


    Private Sub Message_Load(ByVal Parameters As MessageParameters)
        With Parameters
            RecNumber = .Number
            ra_wert1 = .Wert1
            ra_wert2 = .Wert2
            ra_wert3 = .Wert3
            ra_wert4 = .Wert4
            ra_wert5 = .Wert5
        End With


        ' Clearing the texts matters beyond hiding: CommandButtonsSet positions only buttons whose
        ' Text is non-empty and not "none", so a stale caption would still get a slot in the row.
        cb_1.Text = ""
        cb_2.Text = ""
        cb_3.Text = ""
        cb_4.Text = ""
        cb_5.Text = ""

        cb_1.Visible = False
        cb_2.Visible = False
        cb_3.Visible = False
        cb_4.Visible = False
        cb_5.Visible = False

        ' Folder read from the registry, falling back to an empty path when the value is absent;
        ' whether obosgstartlic.txt exists there decides which of two icon sets is used, here and
        ' in DefineProductIcons.
        ProductFilePath = CType(My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\IXTELIX\Obolus\Projekt", "Prgdir", ""), String)

        Dim LanguageFile As New LanguageFile With {.FileNameSuffix = FileNameSuffix}
        ' A missing translation file and an unknown record number both end in a single-OK error
        ' dialog with the stop icon. Both exit before the timer starts, so the error stays until
        ' OK is clicked, which reports "1".
        If LanguageFile.FileError Then
            Me.Text = "Error"
            tbx_Message.Text = "Text Translation File is not found"
            cb_1.Visible = True
            cb_1.Text = "OK"
            cb_1.Width = 100
            cb_1.Location = New Point(tbx_Message.Location.X + tbx_Message.Width - cb_1.Width, cb_1.Location.Y)

            If Not System.IO.File.Exists(ProductFilePath & "\obosgstartlic.txt") Then
                p_icon.Image = Icons.stop_ixtelix.ToBitmap()
            Else
                p_icon.Image = Icons.stop_sage.ToBitmap()
            End If

            Exit Sub

        End If
        Try
            ' An ArgumentException from the lookup is treated as the number having no entry.
            Line = LanguageFile.List(RecNumber)
        Catch ex As ArgumentException
            Me.Text = "Error"
            tbx_Message.Text = "Text Translation is not found"
            cb_1.Visible = True
            cb_1.Text = "OK"
            cb_1.Width = 100
            cb_1.Location = New Point(tbx_Message.Location.X + tbx_Message.Width - cb_1.Width, cb_1.Location.Y)

            If Not System.IO.File.Exists(ProductFilePath & "\obosgstartlic.txt") Then
                p_icon.Image = Icons.stop_ixtelix.ToBitmap()
            Else
                p_icon.Image = Icons.stop_sage.ToBitmap()
            End If

            Exit Sub

        End Try

        Me.Text = Line.Caption

        ll_pos = 19
        ll_timer = 0

        ' Counters filled by CommandButtonsSet, which also sets ll_timer to 1 as soon as any
        ' button is shown.
        ButtonsAmmount = 0
        VisibleButtonsWidthSumm = 0
        CommandButtonsSet()

        ll_pos = 1
        NewString = ""
        InsertSpots = 0

        ' Each "<" starts a three-character placeholder whose second character is a digit 1 to 5
        ' naming the Wert value to insert. Text up to it is copied, the three characters are
        ' skipped, and the remainder is appended at the last character. Example: "File <1>
        ' missing" with Wert1 "a.txt": at JJ 6, "File " is copied and ll_pos becomes 9; at JJ 16,
        ' " missing" is added, giving "File a.txt missing". Digits outside 1 to 5 insert nothing,
        ' and a non-digit after "<" makes Integer.Parse throw.
        If InStr(1, Line.MessageText, "<") > 0 Then
            MessageTextLength = Len(Line.MessageText)
            For JJ = 1 To MessageTextLength
                If Mid(Line.MessageText, JJ, 1) = "<" Then
                    InsertIndex = Integer.Parse(Mid(Line.MessageText, JJ + 1, 1), CultureInfo.InvariantCulture)
                    InsertSpots += 1
                    NewString &= Mid(Line.MessageText, ll_pos, JJ - ll_pos)
                    ll_pos = JJ + 3

                    If InsertIndex = 1 Then
                        NewString &= ra_wert1
                    End If
                    If InsertIndex = 2 Then
                        NewString &= ra_wert2
                    End If
                    If InsertIndex = 3 Then
                        NewString &= ra_wert3
                    End If
                    If InsertIndex = 4 Then
                        NewString &= ra_wert4
                    End If
                    If InsertIndex = 5 Then
                        NewString &= ra_wert5
                    End If
                End If
                If JJ = MessageTextLength Then
                    NewString &= Mid(Line.MessageText, ll_pos)
                End If
            Next JJ
        End If

        ' Without a placeholder NewString stays empty, so the raw text is shown instead.
        If InsertSpots = 0 Then
            tbx_Message.Text = Line.MessageText
        Else
            tbx_Message.Text = NewString
        End If

        IconIndex = Line.Icon
        DefineProductIcons(ProductFilePath)
        p_icon.Location = New Point(17, 19)
        ' Only a dialog without buttons closes by itself, after 4000 ms, reporting "0".
        If ll_timer = 0 Then
            Timer1.Interval = 4000
            Timer1.Start()
        End If
        Me.Cursor = Cursors.Default

    End Sub
    ''' <summary>
    ''' Buttons 1 to 3 also set DialogResult to Yes, No or Cancel; each button reports its own
    ''' number through RAReturn, which the caller reads from its MessageParameters object.
    ''' </summary>
    Private Sub cbYes_Click(sender As System.Object, e As System.EventArgs) Handles cb_1.Click
        Me.DialogResult = DialogResult.Yes
        _parameters.RAReturn = "1"

        Me.Close()
    End Sub

    Private Sub cbNo_Click(sender As System.Object, e As System.EventArgs) Handles cb_2.Click
        Me.DialogResult = DialogResult.No
        _parameters.RAReturn = "2"

        Me.Close()
    End Sub

    Private Sub cbCancel_Click(sender As Object, e As EventArgs) Handles cb_3.Click
        Me.DialogResult = DialogResult.Cancel
        _parameters.RAReturn = "3"
        Me.Close()
    End Sub
    ''' <summary>
    ''' Buttons 4 and 5 leave DialogResult unset, so a modal caller sees the same Cancel result as
    ''' for button 3; only RAReturn tells them apart.
    ''' </summary>
    Private Sub cb_4_Click(sender As System.Object, e As System.EventArgs) Handles cb_4.Click
        _parameters.RAReturn = "4"
        Me.Close()
    End Sub

    Private Sub cb_5_Click(sender As System.Object, e As System.EventArgs) Handles cb_5.Click
        _parameters.RAReturn = "5"
        Me.Close()
    End Sub
    ''' <summary>
    ''' Fires only when Message_Load started the timer, that is, when no button was shown.
    ''' </summary>
    Private Sub Timer1_Tick(sender As System.Object, e As System.EventArgs) Handles Timer1.Tick

        _parameters.RAReturn = "0"
        Me.Close()
    End Sub

    ''' <summary>
    ''' IconIndex 1 to 4 chooses the info, exclamation, stop or ampel image, each from one of two
    ''' sets switched by whether obosgstartlic.txt exists in FilePath. Any other index leaves the
    ''' current image unchanged.
    ''' </summary>
    Private Sub DefineProductIcons(ByVal FilePath As String)
        Select Case IconIndex
            Case 1
                If Not System.IO.File.Exists(FilePath & "\obosgstartlic.txt") Then
                    p_icon.Image = Icons.info_ixtelix.ToBitmap()
                Else
                    p_icon.Image = Icons.info_sage.ToBitmap()
                End If
            Case 2
                If Not System.IO.File.Exists(FilePath & "\obosgstartlic.txt") Then
                    p_icon.Image = Icons.excl_ixtelix.ToBitmap()
                Else
                    p_icon.Image = Icons.excl_sage.ToBitmap()
                End If

            Case 3
                If Not System.IO.File.Exists(FilePath & "\obosgstartlic.txt") Then
                    p_icon.Image = Icons.stop_ixtelix.ToBitmap()
                Else
                    p_icon.Image = Icons.stop_sage.ToBitmap()
                End If

            Case 4
                If Not System.IO.File.Exists(FilePath & "\obosgstartlic.txt") Then
                    p_icon.Image = Icons.ampel_ixtelix.ToBitmap()
                Else
                    p_icon.Image = Icons.ampel_sage.ToBitmap()
                End If
        End Select

    End Sub

    ''' <summary>
    ''' Shows each button whose text from the line is neither empty nor "none" and sizes it by the
    ''' width parsed from the line; a non-numeric width throws. The visible buttons are then
    ''' right-aligned under the message box with 5-pixel gaps.
    ''' </summary>
    Private Sub CommandButtonsSet()
        If Line.Button1Text <> "" And Line.Button1Text <> "none" Then
            cb_1.Text = Line.Button1Text
            cb_1.Visible = True
            cb_1.Width = Integer.Parse(Line.Button1Width, CultureInfo.InvariantCulture)
            ll_timer = 1
            ButtonsAmmount += 1
            VisibleButtonsWidthSumm += cb_1.Width
        End If
        If Line.Button2Text <> "" And Line.Button2Text <> "none" Then
            cb_2.Text = Line.Button2Text
            cb_2.Visible = True
            cb_2.Width = Integer.Parse(Line.Button2Width, CultureInfo.InvariantCulture)
            ll_timer = 1
            ButtonsAmmount += 1
            VisibleButtonsWidthSumm += cb_2.Width
        End If
        If Line.Button3Text <> "" And Line.Button3Text <> "none" Then
            cb_3.Text = Line.Button3Text
            cb_3.Visible = True
            cb_3.Width = Integer.Parse(Line.Button3Width, CultureInfo.InvariantCulture)
            ll_timer = 1
            ButtonsAmmount += 1
            VisibleButtonsWidthSumm += cb_3.Width
        End If

        If Line.Button4Text <> "" And Line.Button4Text <> "none" Then
            cb_4.Text = Line.Button4Text
            cb_4.Visible = True
            cb_4.Width = Integer.Parse(Line.Button4Width, CultureInfo.InvariantCulture)
            ll_timer = 1
            ButtonsAmmount += 1
            VisibleButtonsWidthSumm += cb_4.Width
        End If
        If Line.Button5Text <> "" And Line.Button5Text <> "none" Then
            cb_5.Text = Line.Button5Text
            cb_5.Visible = True
            cb_5.Width = Integer.Parse(Line.Button5Width, CultureInfo.InvariantCulture)
            ll_timer = 1
            ButtonsAmmount += 1
            VisibleButtonsWidthSumm += cb_5.Width
        End If

        If ButtonsAmmount >= 1 Then
            TotalButtonsWidth = VisibleButtonsWidthSumm + ((ButtonsAmmount - 1) * 5)
            ' If the row is wider than the message box, every button drops to width 70. Example:
            ' three 100-wide buttons need 3*100 + 2*5 = 310; with a 300-wide box they become 3*70
            ' + 2*5 = 220.
            If TotalButtonsWidth > tbx_Message.Width Then
                cb_1.Width = 70
                cb_2.Width = 70
                cb_3.Width = 70
                cb_4.Width = 70
                cb_5.Width = 70
                TotalButtonsWidth = (ButtonsAmmount * 70) + ((ButtonsAmmount - 1) * 5)

            End If
            ' Left edge of the row, chosen so its right end meets the box's right edge; each
            ' placed button then moves ll_pos past itself plus a 5-pixel gap.
            ll_pos = tbx_Message.Location.X + tbx_Message.Width - TotalButtonsWidth

            If cb_1.Text <> "" And cb_1.Text <> "none" Then
                cb_1.Location = New Point(ll_pos, cb_1.Location.Y)
                ll_pos = cb_1.Location.X + cb_1.Width + 5
            End If
            If cb_2.Text <> "" And cb_2.Text <> "none" Then
                cb_2.Location = New Point(ll_pos, cb_2.Location.Y)
                ll_pos = cb_2.Location.X + cb_2.Width + 5
            End If
            If cb_3.Text <> "" And cb_3.Text <> "none" Then
                cb_3.Location = New Point(ll_pos, cb_3.Location.Y)
                ll_pos = cb_3.Location.X + cb_3.Width + 5
            End If
            If cb_4.Text <> "" And cb_4.Text <> "none" Then
                cb_4.Location = New Point(ll_pos, cb_4.Location.Y)
                ll_pos = cb_4.Location.X + cb_4.Width + 5
            End If
            If cb_5.Text <> "" And cb_5.Text <> "none" Then
                cb_5.Location = New Point(ll_pos, cb_5.Location.Y)
                ll_pos = cb_5.Location.X + cb_5.Width + 5
            End If
        End If


    End Sub

End Class
