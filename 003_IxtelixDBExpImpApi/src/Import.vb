''' <summary>
''' Import Starter
''' </summary>
Public Class Import : Inherits Arguments

  Public Sub New()
    Me.ProcessType = ImpExpProcess.Import
  End Sub

  Public Function Start(Optional ByVal skipShowDialog As Boolean = False) As Boolean
    If Not GlobalValidations.Validate(Me, False, False) Then
      Return False
    End If

    ' Unless skipped, a dialog showing the directories and message decides whether the import
    ' proceeds.
    If Not skipShowDialog Then
      Dim boolDialog? As Boolean = New DumpInfoViewModel(Me.ImpexName) With {
                                  .BabDir = Me.BabDir,
                                  .RptDir = Me.RptDir,
                                  .ZipDir = Me.ZipDir,
                                  .Message = Me.Message
                                  }.ShowDialog()
      ' ShowDialog yields a nullable Boolean, and Not Nothing stays Nothing. Only an explicit
      ' False result cancels; True or Nothing continue.
      boolDialog = Not boolDialog
      If boolDialog = True Then
        Return False
      End If
    End If

    ' The choice is stored in shared state before the shared Start routine runs.
    ArgumentsExtension.SkipDialaog = skipShowDialog

    Return ArgumentsExtension.Start(Me)
  End Function

End Class
