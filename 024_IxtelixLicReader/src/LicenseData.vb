Imports System.IO

''' <summary>
''' Content of a licence file. Only ReadLicenseData creates an instance, from a file it has read
''' and verified.
''' </summary>
Public Class LicenseData

    Private Sub New()
    End Sub

    Public ReadOnly Property APPCode As String
    Public ReadOnly Property CustKey As Guid
    Public ReadOnly Property LicenseRefNumber As Guid
    Public ReadOnly Property IsDemoVersion As Boolean
    Public ReadOnly Property DemoDays As Integer
    Public ReadOnly Property IsSubscription As Boolean
    Public ReadOnly Property ValidTo As Date?
    Public ReadOnly Property APPExtensionDays As Integer
    Public ReadOnly Property VersionFrom As Single
    Public ReadOnly Property VersionTo As Single
    Public ReadOnly Property IsTSLicense As Boolean
    ''' <summary>
    ''' Server names separated by ";".
    ''' </summary>
    Public ReadOnly Property TSServerNames As String
    Public ReadOnly Property LicDeletionLimit As Integer
    Public ReadOnly Property IsLicErasable As Boolean
    Public ReadOnly Property LicensedModules As New List(Of LicensedModule)

    ''' <summary>
    ''' Reads and verifies a licence file. The file format and the key that verifies it are not
    ''' part of this code, so no file can be verified here: a file that cannot be read throws an
    ''' IOException, every other file an InvalidDataException. ReadLicense then gives ErrorMode.
    ''' </summary>
    Public Shared Function ReadLicenseData(filePath As String) As LicenseData
        Try
            File.ReadAllBytes(filePath)
        Catch ex As Exception
            Throw New IOException(LicReaderStrings.MsgErrorReadingLicenseFile, ex)
        End Try
        Throw New InvalidDataException(LicReaderStrings.MsgErrorInvalidLicenseFile)
    End Function

End Class
