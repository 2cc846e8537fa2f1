Imports System.IO
Imports System.Windows.Forms
Imports Ixtelix.TextTranslation
Imports Ixtelix.TextTranslation.Component
Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' Each test gets a new instance from xUnit, so the constructor rewrites the label file and both
''' registry values before every test.
''' </summary>
Public Class TxtLabelProviderTests

    Public Sub New()
        ' Label record 1 of lbl_pfd_F.txt (Obolus, language "F"): three parts.
        Dim dir As String = Path.Combine(Path.GetTempPath(), "ixtelix-component")
        Directory.CreateDirectory(dir)
        ' The data directory goes under the machine-wide hive and the language under the user
        ' hive.
        Registry.SetValue("HKEY_LOCAL_MACHINE\SOFTWARE\IXTELIX\Obolus\Projekt", "Datadir", dir)
        Registry.SetValue("HKEY_CURRENT_USER\Software\IXTELIX\Obolus\Projekt", "Sprache", "F")
        ' The record is laid out as 105 spaces, the two-character count "03", 3 spaces, then three
        ' fields of 50 characters each. Part 1 starts at offset 105 + 2 + 3 = 110, part 2 at 160
        ' and part 3 at 210, so the text covers 260 characters.
        Dim record As String = Space(105) & "03" & Space(3) & "Client".PadRight(50) & "Enregistrer".PadRight(50) & "Montant".PadRight(50)
        ' The record is padded to 1024 characters and stored as record number 1, the record the
        ' keys below name.
        GetPutStrings.PutString(Path.Combine(dir, "lbl_pfd_F.txt"), record.PadRight(1024), 1)
    End Sub

    <Fact>
    Public Sub ProviderPutsTranslatedLabelsOnControls()
        Using f As New Form
            Dim lbl As New Label With {.Text = "Kunde"}
            Dim cmd As New Button With {.Text = "Speichern"}
            Dim grid As New DataGridView()
            Dim col As New DataGridViewTextBoxColumn With {.HeaderText = "Betrag"}
            grid.Columns.Add(col)
            f.Controls.AddRange({lbl, cmd, grid})

            ' As the designer code sets it up.
            Dim provider As New TxtLabelProvider()
            ' BeginInit holds the keys back until EndInit. That is why the label still shows its
            ' designer text just before EndInit and the translated text only after it.
            provider.BeginInit()
            provider.ProductNumber = 21
            provider.FileNameSuffix = "pfd"
            ' Keys (1, 1) to (1, 3) pick the three 50-character fields in order, as the assertions
            ' after EndInit show.
            provider.SetTxtLabel1(lbl, New TxtLabelKey(1, 1))
            provider.SetTxtLabel1(cmd, New TxtLabelKey(1, 2))
            ' SetTxtLabel3 targets a grid column's HeaderText rather than a control's Text.
            provider.SetTxtLabel3(col, New TxtLabelKey(1, 3))
            Assert.Equal("Kunde", lbl.Text)
            provider.EndInit()

            Assert.Equal("Client", lbl.Text)
            Assert.Equal("Enregistrer", cmd.Text)
            Assert.Equal("Montant", col.HeaderText)

            ' Setting the key again keeps the original text as the default.
            provider.SetTxtLabel1(lbl, New TxtLabelKey(1, 1))
            ' Although the label now shows the translated "Client", binding it again keeps the
            ' text from before translation as its default.
            Assert.Equal("Kunde", provider.GetTxtLabelDefault1(lbl))

            ' A new text is kept as the default and replaced again; an empty key restores it.
            lbl.Text = "Kundin"
            ' The provider reacts to the Text change: it records the new text as the default and
            ' puts the translation back.
            Assert.Equal("Client", lbl.Text)
            Assert.Equal("Kundin", provider.GetTxtLabelDefault1(lbl))
            ' An empty key unbinds the label and writes its current default back into Text.
            provider.SetTxtLabel1(lbl, TxtLabelKey.Empty)
            Assert.Equal("Kundin", lbl.Text)
        End Using
    End Sub

    <Fact>
    Public Sub KeyConvertsFromAndToText()
        ' The converter parses "record,part" text. It formats a key with a comma and a space, and
        ' refuses a single number with ArgumentException.
        Dim converter = System.ComponentModel.TypeDescriptor.GetConverter(GetType(TxtLabelKey))
        Dim key = CType(converter.ConvertFrom(Nothing, Globalization.CultureInfo.InvariantCulture, "5,3"), TxtLabelKey)
        Assert.Equal(New TxtLabelKey(5, 3), key)
        Assert.Equal("5, 3", converter.ConvertToString(Nothing, Globalization.CultureInfo.InvariantCulture, key))
        Assert.Throws(Of ArgumentException)(Sub() converter.ConvertFrom(Nothing, Globalization.CultureInfo.InvariantCulture, "5"))
    End Sub

End Class
