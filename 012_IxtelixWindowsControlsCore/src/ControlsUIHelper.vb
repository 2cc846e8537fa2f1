' Decides whether work on the current record may go on. It validates the record, and if it has
' unsaved changes it asks the user whether to save them.
Imports System.Windows
Imports Ixtelix.Data
Imports Ixtelix.Windows.Tools
#Region "UIHelper"

Public Module ControlsUIHelper
    Public Function TrySave(data As MainViewModel, msgTitle As String, Optional withoutCancelButton As Boolean = False, Optional canNotSave As Boolean = False, Optional isWindowClosing As Boolean = False) As Boolean
        If data Is Nothing Then Throw New ArgumentNullException(NameOf(data))
        If String.IsNullOrWhiteSpace(msgTitle) Then Throw New ArgumentException("Es muss einen Titel angegeben werden", NameOf(msgTitle))
        Dim dro = TryCast(data.Current, DataRowObject)
        ' Without a current DataRowObject there is nothing to check, so the caller must not
        ' continue.
        If dro Is Nothing Then Return False
        If Not UIHelper.CheckData(dro, msgTitle, isWindowClosing, canNotSave) Then Return False
        If dro.HasChanges Then
            Select Case (UIHelper.TrySaveMessage(msgTitle, withoutCancelButton))
                Case MessageBoxResult.Yes
                    Return data.Save()
                ' Discards the edits; when no Cancel button was offered, No still blocks the
                ' caller.
                Case MessageBoxResult.No
                    data.Cancel()
                    If withoutCancelButton Then
                        Return False
                    Else
                        Return True
                    End If
                ' Cancel or any other dialog result stops the caller.
                Case Else
                    Return False
            End Select
        Else
            Return True
        End If
    End Function

End Module

#End Region
