Imports System.IO
Imports Ixtelix.LicReader
Imports Xunit

Public Class LicReaderManagerTests

    ''' <summary>
    ''' A missing file, a file that is no licence and a file that names another product give
    ''' ErrorMode and no licence; the no-message flag keeps the error windows closed.
    ''' </summary>
    <Fact>
    Public Sub ReadLicenseRefusesFilesItCannotVerify()
        Dim dir = Path.Combine(Path.GetTempPath(), "t024_" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(dir)
        Try
            Dim noLicence = Path.Combine(dir, "text.lic")
            File.WriteAllText(noLicence, "no licence")
            Dim otherProduct = Path.Combine(dir, "other.lic")
            File.WriteAllText(otherProduct, "APPCode=ZZZ")
            For Each filePath In {Path.Combine(dir, "missing.lic"), noLicence, otherProduct}
                Dim reader As New LicReaderManager()
                Assert.Equal(ExecutionMode.ErrorMode, reader.ReadLicense(filePath, "ABC", 1.0F, True))
                Assert.Null(reader.License)
            Next
        Finally
            Directory.Delete(dir, True)
        End Try
    End Sub

End Class
