' Looks up translated label texts in fixed-layout record files and shows numbered messages.
' GetLabel picks a data directory and a language code from the registry according to the shared
' product number, and builds the file name from the shared suffix. It reads one 1024-byte record
' through GetPutStrings.GetString, splits it into 50-character parts and returns the requested
' part, or the default value. ProductNumber must be set before any lookup, and setting it can
' reset the suffix, so a custom suffix has to be assigned afterwards. GetMsg and GetMessageBox
' pack up to five parameters into MessageParameters and show a dialog or a standard message box.
Imports System.IO

Public NotInheritable Class GetLabelsMessages
    Private Sub New()
        SetDefaultValues()
    End Sub
    ''' <summary>
    ''' Shared by all callers. It selects which registry keys are read and which default suffix
    ''' applies. While it is zero, GetLabel throws.
    ''' </summary>
    Private Shared _productNumber As Integer
    Private Shared _fileNameSuffix As String
    Public Shared Property ProductNumber As Integer
        Get
            Return _productNumber
        End Get
        Set
            ' Defaults are reapplied only when the number changes, so assigning the same number
            ' again keeps a suffix that was set by hand.
            If Not _productNumber = Value Then
                _productNumber = Value
                SetDefaultValues()
            End If
        End Set
    End Property
    ''suffix for lbl_SUFFIX_L.txt files
    Public Shared Property FileNameSuffix As String
        Get
            Return _fileNameSuffix
        End Get
        Set
            _fileNameSuffix = Value
        End Set
    End Property
    ''' <summary>
    ''' Only 21, 25 and 35 get a default suffix; any other number leaves the current suffix as it
    ''' is.
    ''' </summary>
    Private Shared Sub SetDefaultValues()
        Select Case _productNumber
            Case 21
                _fileNameSuffix = "pfd"
            Case 25
                _fileNameSuffix = "lblprinter"
            Case 35
                _fileNameSuffix = "xli"
        End Select
    End Sub
    ''' <summary>
    ''' Gets a label from the translation file. Returns the defaultValue if label is not definde in file.
    ''' </summary>
    ''' <param name="recordNumber">Number of record in a label file.</param>
    ''' <param name="index">Index of text searched in this file.</param>
    ''' <param name="defaultValue">Defaulttext returns when text is not found.</param>
    ''' <returns>Text as string from translation file.</returns>
    Public Shared Function GetLabel(recordNumber As Integer, index As Integer, defaultValue As String) As String
        Return GetLabel(recordNumber, index, defaultValue, False)
    End Function
    ''' <summary>
    ''' The lookup ends one of three ways. A missing registry key or an empty text part gives
    ''' defaultValue. A missing file, missing record or unknown product gives
    ''' InvalidOperationException. Any other failure gives defaultValue, or an exception when
    ''' designMode is True.
    ''' </summary>
    Public Shared Function GetLabel(recordNumber As Integer, index As Integer, defaultValue As String, designMode As Boolean) As String

        Dim io_str As String
        Dim io_nmsg_dat, io_lng As String
        Dim pathName As String
        Dim arr() As String = Nothing
        Dim i As Integer

        ' io_lng starts as the default, so each early return hands back defaultValue.
        io_lng = defaultValue
        pathName = ""

        Try
            Select Case _productNumber
                Case 21
                    'Obolus
                    pathName = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\IXTELIX\Obolus\Projekt", "Datadir", "")
                    ' Registry.GetValue returns Nothing when the key itself is missing, and the
                    ' lookup then returns the default.
                    If pathName Is Nothing Then
                        'Registry not found
                        Return io_lng
                    End If

                    Dim language As String = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\IXTELIX\Obolus\Projekt", "Sprache", "D")

                    ' A missing or empty language value falls back to "D".
                    If language Is Nothing OrElse String.IsNullOrEmpty(language) Then
                        'Registry Key not present
                        language = "D"

                    End If
                    ' With suffix "pfd" and language "D" the file is lbl_pfd_D.txt; with a blank
                    ' suffix it is lbl_D.txt.
                    If String.IsNullOrWhiteSpace(_fileNameSuffix) Then
                        pathName = Path.Combine(pathName, "lbl_" + language + ".txt") 'old name when separate label file by language exists.
                    Else
                        pathName = Path.Combine(pathName, "lbl_" + _fileNameSuffix + "_" + language + ".txt")
                    End If

                Case 25
                    'Columna
                    pathName = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\IXTELIX\Anlage\Projekt", "Datadir", "")
                    If pathName Is Nothing Then
                        'Registry not found
                        Return io_lng
                    End If

                    Dim language As String = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\IXTELIX\Anlage\Projekt", "Sprache", "D")


                    If language Is Nothing OrElse String.IsNullOrEmpty(language) Then
                        'Registry Key not present
                        language = "D"
                    End If
                    If String.IsNullOrWhiteSpace(_fileNameSuffix) Then
                        pathName = Path.Combine(pathName, "lbl_" + language + ".txt") 'old name when separate label file by language exists.
                    Else
                        pathName = Path.Combine(pathName, "lbl_" + _fileNameSuffix + "_" + language + ".txt")
                    End If

                ' Reads the same registry keys as product 21; only the default suffix differs.
                Case 35
                    'ExcelInterface
                    pathName = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\IXTELIX\Obolus\Projekt", "Datadir", "")
                    If pathName Is Nothing Then
                        'Registry not found
                        Return io_lng
                    End If

                    Dim language As String = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\IXTELIX\Obolus\Projekt", "Sprache", "D")


                    If language Is Nothing OrElse String.IsNullOrEmpty(language) Then
                        'Registry Key not present
                        language = "D"

                    End If
                    If String.IsNullOrWhiteSpace(_fileNameSuffix) Then
                        pathName = Path.Combine(pathName, "lbl_" + language + ".txt") 'old name when separate label file by language exists.
                    Else
                        pathName = Path.Combine(pathName, "lbl_" + _fileNameSuffix + "_" + language + ".txt")
                    End If

                Case Else
                    ' Unknown or unset product numbers end here. Being an
                    ' InvalidOperationException, it passes the outer handler even when designMode
                    ' is False.
                    Throw New InvalidOperationException("Product number not found. Set correctly Product number." & vbNewLine & "21=Obolus, 25=Columna, 35=ExcelInterface" & vbNewLine & "Propertyname: ProductNumber")
            End Select

            'Find Label in the translation file
            io_str = ""
            ' If GetString cannot open or read the record, io_str stays as these 1024 blanks, and
            ' the next check turns that into an exception.
            gf_str_pad(io_str)
            ' Reads the record starting at byte 1024 * recordNumber, decoded with code page 1252.
            GetPutStrings.GetString(pathName, io_str, recordNumber)
            ' A missing file or record ends in this exception, which is rethrown whatever
            ' designMode is.
            If String.IsNullOrWhiteSpace(io_str.Trim) Then
                Throw New InvalidOperationException($"Label mit der Nummer ""{recordNumber}/{index}"" konnte in der Datei ""{pathName}"" nicht gefunden werden.")
            End If

            'split label text parts
            ReDim arr(-1)

            ' Characters 106 and 107 (1-based) hold the number of text parts, and each part is 50
            ' characters starting at 111. For a count of 03, parts are read from 111, 161 and 211.
            ' A non-numeric count raises FormatException, which goes to the general catch.
            For i = 1 To Integer.Parse(Mid$(io_str, 106, 2), System.Globalization.CultureInfo.InvariantCulture)
                io_nmsg_dat = Trim$(Mid$(io_str, 111 + (i - 1) * 50, 50))
                ' Capital umlauts are spelled out, so "Ärger" becomes "Aerger"; lowercase umlauts
                ' are kept.
                io_nmsg_dat = Replace(io_nmsg_dat, "Ü", "Ue")
                io_nmsg_dat = Replace(io_nmsg_dat, "Ä", "Ae")
                io_nmsg_dat = Replace(io_nmsg_dat, "Ö", "Oe")
                ' arr grows to i+1 slots and is filled from slot 1, so arr(0) stays Nothing and
                ' index 0 yields the default.
                ReDim Preserve arr(i)
                arr(i) = io_nmsg_dat
            Next

            'Look for Label
            If arr.Length > 0 Then

                ' An index above the part count raises IndexOutOfRangeException. The general catch
                ' then returns the default, or throws in design mode.
                If arr(index) IsNot Nothing AndAlso Not String.IsNullOrEmpty(arr(index)) Then
                    io_lng = arr(index)
                Else
                    Return io_lng
                End If


            End If

            Return io_lng

        Catch ex As InvalidOperationException
            Throw ex
        Catch ex As Exception
            ' Design mode turns remaining failures into an exception; at run time the caller gets
            ' defaultValue.
            If designMode Then
                Throw New InvalidOperationException("Label text not found!", ex)
            Else
                Return defaultValue
            End If

        End Try

    End Function

    Friend Shared Function GetLabel(productNr As Integer, recordNumber As Integer, index As Integer, defaultValue As String) As String
        ' A different product number resets the suffix to that product's default.
        ProductNumber = productNr
        Return GetLabel(recordNumber, index, defaultValue)
    End Function

    Friend Shared Function GetLabel(productNr As Integer, flNameSuffix As String, recordNumber As Integer, index As Integer, defaultValue As String) As String
        ProductNumber = productNr
        ' The suffix is set after the product number, because setting the number may overwrite it.
        FileNameSuffix = flNameSuffix
        Return GetLabel(recordNumber, index, defaultValue)
    End Function
    Friend Shared Sub gf_str_pad(ByRef ast_iostr As String)

        ' Pads with spaces to 1024 characters to match one record; longer strings are left
        ' unchanged.
        If Len(ast_iostr) < 1024 Then ast_iostr += Space(1024 - Len(ast_iostr))

    End Sub
    ''' <summary>
    ''' Show the message window
    ''' </summary>
    ''' <param name="rowNumber">Nummer der Textzeile.</param>
    ''' <param name="parameters">Parameters replacing $ in the text in a right sequence.</param>
    ''' <returns>Message dialogresult</returns>
    ''' <remarks>Text variables like $1, $2 ... is replaced by parameter-values and Quotes on the left side are removed.</remarks>
    Public Shared Function GetMsg([rowNumber] As Integer, ParamArray parameters() As String) As System.Windows.Forms.DialogResult
        Dim fm As Message = Nothing
        Dim mpa As New MessageParameters()
        Try
            fm = New Message()
            ' The form receives the current shared suffix before it is shown.
            fm.FileNameSuffix = FileNameSuffix
            With mpa
                .Number = [rowNumber]
                If parameters IsNot Nothing Then
                    ' Only the first five parameters are copied, into Wert1 to Wert5. Further ones
                    ' are ignored and missing ones stay unset.
                    If parameters.Length > 0 Then
                        .Wert1 = parameters(0)
                    End If
                    If parameters.Length > 1 Then
                        .Wert2 = parameters(1)
                    End If
                    If parameters.Length > 2 Then
                        .Wert3 = parameters(2)
                    End If
                    If parameters.Length > 3 Then
                        .Wert4 = parameters(3)
                    End If
                    If parameters.Length > 4 Then
                        .Wert5 = parameters(4)
                    End If
                End If
            End With

            ' The arrow cursor is shown while the modal dialog is open, and the wait cursor is set
            ' again after it closes.
            fm.Cursor = System.Windows.Forms.Cursors.Arrow
            fm.Parameters = mpa
            fm.ShowDialog()
            ' The result is read before the Finally block disposes the form.
            GetMsg = fm.DialogResult
            fm.Cursor = System.Windows.Forms.Cursors.WaitCursor
        Finally
            ' fm is still Nothing if the form constructor failed.
            If fm IsNot Nothing Then
                fm.Dispose()
            End If

        End Try
    End Function
    ''' <summary>
    ''' Zeigt die Meldungsbox mit ok, Fragezeichen, Info- und Fehlerhinweisen.
    ''' </summary>
    ''' <param name="rowNumber">Nummer der Textzeile.</param>
    ''' <param name="parameters">Parameters replacing $ in the text in a right sequence.</param>
    ''' <returns>Message dialogresult</returns>
    ''' <remarks>Text variables like $1, $2 ... is replaced by parameter-values and Quotes on the left side are removed.</remarks>
    Public Shared Function GetMessageBox([rowNumber] As Integer, ParamArray parameters() As String) As System.Windows.Forms.DialogResult
        ' Same parameter mapping as GetMsg: at most five values are taken.
        Dim mpa As New MessageParameters()
        With mpa
            .Number = [rowNumber]
            If parameters IsNot Nothing Then
                If parameters.Length > 0 Then
                    .Wert1 = parameters(0)
                End If
                If parameters.Length > 1 Then
                    .Wert2 = parameters(1)
                End If
                If parameters.Length > 2 Then
                    .Wert3 = parameters(2)
                End If
                If parameters.Length > 3 Then
                    .Wert4 = parameters(3)
                End If
                If parameters.Length > 4 Then
                    .Wert5 = parameters(4)
                End If
            End If
        End With


        Dim mb As New MessageBoxContent()
        ' Parameters must be assigned before MessageBoxProperties is read, since the text,
        ' caption, buttons and icon are taken from that object.
        mb.Parameters = mpa

        ' Returns the button the user clicked.
        Return Windows.Forms.MessageBox.Show(mb.MessageBoxProperties.text, mb.MessageBoxProperties.caption, mb.MessageBoxProperties.buttons, mb.MessageBoxProperties.icon)


    End Function

End Class
