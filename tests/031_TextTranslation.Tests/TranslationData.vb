Imports System.IO
Imports Ixtelix.TextTranslation
Imports Microsoft.Win32

''' <summary>
''' Writes a small label file and message file (1024-byte records) into a temporary Datadir and
''' points the product's registry values (Obolus, language "E") at it.
''' </summary>
Public Module TranslationData

    Public ReadOnly Property DataDir As String = Path.Combine(Path.GetTempPath(), "ixtelix-translation")

    Public Sub Prepare()
        Directory.CreateDirectory(DataDir)
        Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\IXTELIX\Obolus\Projekt", "Datadir", DataDir)
        Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\IXTELIX\Obolus\Projekt", "Prgdir", DataDir)
        Registry.SetValue("HKEY_CURRENT_USER\Software\IXTELIX\Obolus\Projekt", "Sprache", "E")
        GetLabelsMessages.ProductNumber = 21
        GetLabelsMessages.FileNameSuffix = "pfd"

        ' Label record 3: two parts, at 111 and 161, after the part count at 106.
        Dim label As String = Space(105) & "02" & Space(3) & "Übersicht".PadRight(50) & "Lieferant".PadRight(50)
        Put(Path.Combine(DataDir, "lbl_pfd_E.txt"), label, 3)

        ' Message 2: info icon, text with placeholder <1>, caption and three buttons.
        Put(Path.Combine(DataDir, "msg_pfd_E.txt"), MessageRow("01", "Datei <1> fehlt. Weiter?", "Import", "Ja", "Nein", "Abbrechen"), 2)
        ' Message 3: no button, so the dialog closes itself.
        Put(Path.Combine(DataDir, "msg_pfd_E.txt"), MessageRow("03", "Fertig", "Import"), 3)
    End Sub

    Private Function MessageRow(icon As String, text As String, caption As String, ParamArray buttons As String()) As String
        Dim row As String = icon & Space(2 + 1 + 6 + 6 + 100) & text.PadRight(250) & caption.PadRight(100)
        For Each b As String In buttons
            row &= b.PadRight(30) & "90".PadRight(6)
        Next
        Return row
    End Function

    Private Sub Put(file As String, text As String, pos As Integer)
        GetPutStrings.PutString(file, text.PadRight(1024), pos)
    End Sub

End Module
