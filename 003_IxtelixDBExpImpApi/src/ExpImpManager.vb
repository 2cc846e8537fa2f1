''' <summary>
''' Runs an export or import by opening a modal progress window bound to a new view model that gets
''' these Arguments. The title becomes the import caption only for imports. A successful result is
''' reported, with the Silent flag passed on. Nothing as Arguments throws instead.
''' </summary>
Public Class ExpImpManager

    Public Property Arguments As Arguments

    Public Sub New()
        _Arguments = New Arguments
    End Sub

    Public Function Start() As Boolean
        If Arguments Is Nothing Then
            Throw New InvalidOperationException("No import arguments supplied")

        Else
            Dim vm As New ExpImpViewModel()
            Dim win As New ExpImpProgressInfoWindow() With {.DataContext = vm}

            If Me.Arguments.ProcessType.Equals(ImpExpProcess.Import) Then
                win.Title = GlobalStrings.Import
            End If

            vm.args = _Arguments
            win.ShowDialog()
            If vm.result Then
                ShowInformation(Api.GlobalStrings.ImportedSuccessfully, Me.Arguments.Silent)
            End If
            Return vm.result
        End If
    End Function

End Class
