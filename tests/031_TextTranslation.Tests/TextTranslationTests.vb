Imports System.Windows.Forms
Imports Ixtelix.TextTranslation
Imports Xunit

''' <summary>
''' The constructor runs again for every test, so TranslationData.Prepare precedes each one.
''' </summary>
Public Class TextTranslationTests

    Public Sub New()
        TranslationData.Prepare()
    End Sub

    <Fact>
    Public Sub GetLabelReadsPartOfRecordInLanguageFile()
        ' GetLabel takes a record number, a part index and the text returned when no label is
        ' found.
        Assert.Equal("Lieferant", GetLabelsMessages.GetLabel(3, 2, "default"))
        ' Upper-case umlauts are written out.
        Assert.Equal("Uebersicht", GetLabelsMessages.GetLabel(3, 1, "default"))
        ' Index 0 and an index past the part count give the default, in design mode the latter throws.
        Assert.Equal("default", GetLabelsMessages.GetLabel(3, 0, "default"))
        Assert.Equal("default", GetLabelsMessages.GetLabel(3, 5, "default"))
        Assert.Throws(Of InvalidOperationException)(Function() GetLabelsMessages.GetLabel(3, 5, "default", True))
    End Sub

    <Fact>
    Public Sub GetLabelThrowsForMissingRecordAndUnknownProduct()
        ' A missing record throws, as does an unknown product.
        Assert.Throws(Of InvalidOperationException)(Function() GetLabelsMessages.GetLabel(40, 1, "default"))
        ' ProductNumber is shared state; the value set here stays in effect after this test.
        GetLabelsMessages.ProductNumber = 99
        Assert.Throws(Of InvalidOperationException)(Function() GetLabelsMessages.GetLabel(3, 1, "default"))
    End Sub

    <Fact>
    Public Sub LastPosCountsOnlyFullRecords()
        Dim file As String = IO.Path.Combine(TranslationData.DataDir, "lastpos.dat")
        ' A file with data but no second full record gives 0. An empty file gives -1, one below
        ' the first position.
        IO.File.WriteAllBytes(file, New Byte(1599) {})
        Assert.Equal(0, GetPutStrings.GetLastPos(file))
        IO.File.WriteAllBytes(file, New Byte() {})
        Assert.Equal(-1, GetPutStrings.GetLastPos(file))
    End Sub

    ''' <summary>
    ''' Runs action on the Message dialog once GetMsg shows it.
    ''' </summary>
    Private Shared Function ShowMessage(number As Integer, action As Action(Of Ixtelix.TextTranslation.Message), ParamArray values As String()) As DialogResult
        ' The Windows Forms timer ticks on the UI thread while GetMsg's modal dialog runs its
        ' message loop. Stopping the timer before the action runs it only once.
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   Dim dlg As Ixtelix.TextTranslation.Message = Application.OpenForms.OfType(Of Ixtelix.TextTranslation.Message)().FirstOrDefault()
                                   If dlg IsNot Nothing AndAlso dlg.Visible Then
                                       timer.Stop()
                                       action(dlg)
                                   End If
                               End Sub
        timer.Start()
        Try
            ' Disposing the timer in Finally ends polling even if GetMsg throws.
            Return GetLabelsMessages.GetMsg(number, values)
        Finally
            timer.Dispose()
        End Try
    End Function

    <Fact>
    Public Sub GetMsgShowsMessageWithButtonsAndReturnsButtonPressed()
        Dim msgText As String = Nothing, caption As String = Nothing, visibleButtons As String = Nothing
        Dim result = ShowMessage(2, Sub(dlg)
                                        msgText = dlg.Controls("tbx_Message").Text
                                        caption = dlg.Text
                                        ' The visible buttons are listed left to right.
                                        visibleButtons = String.Join(",", From b In dlg.Controls.OfType(Of Button)() Where b.Visible Order By b.Left Select b.Text)
                                        ' Clicking cb_2, the middle "Nein" button, makes GetMsg
                                        ' return No.
                                        CType(dlg.Controls("cb_2"), Button).PerformClick()
                                    End Sub, "kunden.csv")
        Assert.Equal(DialogResult.No, result)
        ' The argument "kunden.csv" is placed into the message text.
        Assert.Equal("Datei kunden.csv fehlt. Weiter?", msgText)
        Assert.Equal("Import", caption)
        Assert.Equal("Ja,Nein,Abbrechen", visibleButtons)
    End Sub

    <Fact>
    Public Sub MessageWithoutButtonsClosesItself()
        ' Message 3 has no buttons, so ShowDialog returns on its own and leaves RAReturn at "0".
        Dim params As New MessageParameters With {.Number = 3}
        Using dlg As New Ixtelix.TextTranslation.Message With {.FileNameSuffix = "pfd"}
            dlg.Parameters = params
            dlg.ShowDialog()
        End Using
        Assert.Equal("0", params.RAReturn)
    End Sub

    <Theory>
    <InlineData("pfd", 40, "Text Translation is not found")>
    <InlineData("fehlt", 2, "Text Translation File is not found")>
    Public Sub MessageReportsMissingMessageOrFile(suffix As String, number As Integer, expected As String)
        ' Assigning Parameters fills the text and buttons before any showing. A missing number in
        ' an existing file and a missing file each give their own text and a single OK button.
        Using dlg As New Ixtelix.TextTranslation.Message With {.FileNameSuffix = suffix}
            dlg.Parameters = New MessageParameters With {.Number = number}
            Assert.Equal(expected, dlg.Controls("tbx_Message").Text)
            Assert.Equal("OK", dlg.Controls("cb_1").Text)
        End Using
    End Sub

End Class
