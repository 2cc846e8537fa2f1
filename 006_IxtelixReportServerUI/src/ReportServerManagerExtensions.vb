' Lets a ReportServerManager open a report either as an object or by primary key. Both overloads
' call OpenParameterWindow, so opening a report means showing, or bringing to the front, its
' single parameter window.
Imports Ixtelix.ReportServer.Api

Public Module ReportServerManagerExtensions

        <System.Runtime.CompilerServices.Extension>
        Public Sub OpenReport(reportServerManager As ReportServerManager, report As Report)

            If reportServerManager Is Nothing Then Throw New ArgumentNullException("reportServerManager")

            ' A Nothing report is ignored without error.
            If report IsNot Nothing Then

                report.OpenParameterWindow()

            End If

        End Sub

        <System.Runtime.CompilerServices.Extension>
        Public Function OpenReport(reportServerManager As ReportServerManager, reportKey As Guid, preview As Boolean) As Boolean

            If reportServerManager Is Nothing Then Throw New ArgumentNullException("reportServerManager")

            ' Returns False only when no report matches reportKey. Otherwise it opens the
            ' parameter window and returns True.
            Dim report = reportServerManager.Reports.ItemByPk(reportKey)

            If report Is Nothing Then

                Return False

            Else

                report.OpenParameterWindow()
                Return True

            End If

        End Function

    End Module
