' Collects WPF helpers for windows and user controls. Some walk the visual and logical trees to
' find parents, children or the element under a point; others find open windows or push bindings
' back to their sources. The rest run German-language message-box flows that check, save or delete
' IDataRowObject and IDataTableObject data. TrySave calls CheckData first, which reports errors
' from GetRelErrorMsgs through CheckDataMessage and rejects empty rows through CheckIsEmptyRow;
' only then does TrySaveMessage ask about unsaved changes. Two private fields carry the cursor
' state shared by SetWaitCursor and RemoveWaitCursor, and the connection-string helpers wrap
' DataConnectionDialog.
Imports System
Imports System.Collections.Generic
Imports System.Collections.ObjectModel
Imports System.Text
Imports System.IO
Imports System.Data
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Media
Imports System.Runtime.CompilerServices
Imports Ixtelix.Core
Imports Ixtelix.Data
Imports Microsoft.Data.ConnectionUI
Imports Ixtelix.Data.Core


Public Module UIHelper

#Region "Find Visual parent or child"

    ''' <summary>
    ''' Climbs the visual tree only, testing ancestors and not the start node itself. The UIElement
    ''' test is applied to every node it recurses through, so the search returns Nothing as soon as
    ''' it passes a parent that is not a UIElement, even if a matching T sits further up.
    ''' </summary>
    Public Function FindVisualParent(Of T As DependencyObject)(child As DependencyObject) As T
        If TypeOf child Is UIElement = False Then Return Nothing
        Dim parentObject As DependencyObject = VisualTreeHelper.GetParent(child)
        If parentObject Is Nothing Then Return Nothing
        Dim parent As T = TryCast(parentObject, T)
        If parent IsNot Nothing Then
            Return parent
        Else
            Return FindVisualParent(Of T)(parentObject)
        End If
    End Function

    ''' <summary>
    ''' Depth-first search that returns the first descendant of type T in pre-order. Each child is
    ''' tested before its own subtree, and the subtree is searched before the next sibling. The
    ''' parent itself is never tested, and Nothing comes back when no descendant matches or there
    ''' are no children.
    ''' </summary>
    Public Function GetVisualChild(Of T As Visual)(parent As Visual) As T
        Dim child As T = Nothing

        Dim numVisuals As Integer = VisualTreeHelper.GetChildrenCount(parent)

        For i As Integer = 0 To numVisuals - 1
            Dim vis As Visual = DirectCast(VisualTreeHelper.GetChild(parent, i), Visual)
            child = TryCast(vis, T)
            If child Is Nothing Then
                ' No match at this child, so its subtree is searched before moving to the next
                ' sibling; a hit there ends the loop just like a direct match.
                child = GetVisualChild(Of T)(vis)
            End If
            If child IsNot Nothing Then
                Exit For
            End If
        Next
        Return child
    End Function

#End Region
    ''' <summary>
    ''' Matches by the short type name (TypeName against Type.Name), so windows of different
    ''' namespaces with the same class name are treated as equal, and the first one in
    ''' Application.Current.Windows wins. Without a running WPF application it returns Nothing.
    ''' </summary>
    Public Function FindWindow(winType As Type) As Window
        If Application.Current Is Nothing = False Then
            For Each win In Application.Current.Windows
                If TypeName(win) = winType.Name Then Return win
            Next
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Treats the top-row keys D0 through Z as one range, since the digit keys are directly
    ''' followed by the letter keys in the Key enum. It also accepts numpad digits plus Backspace
    ''' and Space, so a text-editing keystroke counts as well. The operators are the
    ''' non-short-circuit And/Or, which is harmless here because every operand is a plain
    ''' comparison.
    ''' </summary>
    Public Function IsLetterOrDigit(key As Input.Key) As Boolean
        If (key >= Input.Key.D0 And key <= Input.Key.Z) _
            Or (key >= Input.Key.NumPad0 And key <= Input.Key.NumPad9) _
            Or (key = Input.Key.Back) _
            Or (key = Input.Key.Space) Then
            Return True
        End If
        Return False
    End Function

#Region "Window"
    ''' <summary>
    ''' Returns an empty string rather than Nothing when the control is not hosted in a window, so
    ''' callers can use the result directly.
    ''' </summary>
    Public Function GetWindowTitle(userControl As UserControl) As String
        Dim win = GetWindow(userControl)
        If win Is Nothing Then Return ""
        Return win.Title
    End Function

    Public Function GetWindowTitle(control As Control) As String
        Dim win = GetWindow(control)
        If win Is Nothing Then Return ""
        Return win.Title
    End Function

    Public Function GetWindow(userControl As UserControl) As Window
        If userControl Is Nothing Then Throw New ArgumentNullException("userControl")
        Return Window.GetWindow(userControl)
    End Function

    Public Function GetWindow(control As Control) As Window
        If control Is Nothing Then Throw New ArgumentNullException("control")
        Return Window.GetWindow(control)
    End Function
#End Region

#Region "Binding"

    ''' <summary>
    ''' Forces each listed dependency property that carries a binding to write its current target
    ''' value back to the source. The same property list is then applied to every descendant in the
    ''' visual tree, for example to commit pending text-box edits before a save. Properties with no
    ''' binding on a given element are skipped.
    ''' </summary>
    Public Sub UpdateBindingSources(obj As DependencyObject, ParamArray properties() As DependencyProperty)
        For Each prop As DependencyProperty In properties
            ' Pull this property if the element in question is bound to it
            Dim binding As BindingExpression = BindingOperations.GetBindingExpression(obj, prop)
            If Not binding Is Nothing Then binding.UpdateSource()
        Next

        ' Recursively apply this method for this element's child elements
        For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(obj) - 1
            UpdateBindingSources(VisualTreeHelper.GetChild(obj, i), properties)
        Next
    End Sub

#End Region

#Region "Find parent or child"

    ''' <summary>
    ''' Walks UP the visual or logical tree from a node to find the first parent
    ''' corresponding to the type T, which invokes GetParentObject at each iteration with the immediate parent node
    ''' </summary>
    Public Function TryFindParent(Of T As DependencyObject)(child As DependencyObject) As T
        ' The start node itself is never tested; only what GetParentObject yields is, one step at
        ' a time, until a T is found or the chain ends in Nothing.
        Dim parentObject As DependencyObject = GetParentObject(child)
        If parentObject Is Nothing Then Return Nothing
        'check if the parent matches the type we're looking for
        Dim parent As T = TryCast(parentObject, T)
        If parent IsNot Nothing Then
            Return parent
        Else
            Return TryFindParent(Of T)(parentObject)
        End If
    End Function

    ''' <summary>
    ''' Finds the parent of a node by first trying the VisualTreeHelper and, if the Visual Tree doesn't have the 
    ''' information, tries the LogicalTreeHelper
    ''' </summary>
    ''' <returns>null if there are no parents, otherwise the parent DependencyObject</returns>
    Public Function GetParentObject(child As DependencyObject) As DependencyObject
        ' For a FrameworkElement the logical Parent is preferred and the visual parent is used
        ' only when the logical one is Nothing. For ContentElements, which have no visual parent,
        ' the content parent is tried first and then the FrameworkContentElement logical parent.
        If child Is Nothing Then Return Nothing

        'handle content elements separately
        Dim contentElement As ContentElement = TryCast(child, ContentElement)
        If contentElement IsNot Nothing Then
            Dim parent As DependencyObject = ContentOperations.GetParent(contentElement)
            If parent IsNot Nothing Then Return parent

            Dim fce As FrameworkContentElement = TryCast(contentElement, FrameworkContentElement)
            ' A ContentElement that is not a FrameworkContentElement and has no content parent
            ' ends the walk here with Nothing, never reaching VisualTreeHelper.
            Return If(fce Is Nothing, Nothing, fce.Parent)
        End If

        'if it's not a ContentElement, rely on VisualTreeHelper
        Dim fch As FrameworkElement = TryCast(child, FrameworkElement)
        If fch IsNot Nothing Then
            Dim parent As DependencyObject = fch.Parent
            If parent IsNot Nothing Then Return parent
        End If

        Return VisualTreeHelper.GetParent(child)
    End Function

    ''' <summary>
    ''' The point is in the coordinates of reference, and InputHitTest returns the topmost
    ''' hit-testable element there. The hit element is returned directly if it is already a T;
    ''' otherwise the search climbs through TryFindParent. Nothing comes back when nothing is hit or
    ''' no ancestor matches.
    ''' </summary>
    Public Function TryFindFromPoint(Of T As DependencyObject)(reference As UIElement, point As Point) As T
        Dim element As DependencyObject = TryCast(reference.InputHitTest(point), DependencyObject)
        If element Is Nothing Then Return Nothing
        If TypeOf element Is T Then
            Return DirectCast(element, T)
        Else
            Return TryFindParent(Of T)(element)
        End If
    End Function

    ''' <summary>
    ''' Lazily yields every descendant of type T in depth-first pre-order, excluding depObj itself.
    ''' Matches nested below another match are yielded too, so a Grid inside a Grid produces both. A
    ''' Nothing root yields an empty sequence.
    ''' </summary>
    Public Iterator Function FindVisualChildren(Of T As DependencyObject)(depObj As DependencyObject) As IEnumerable(Of T)
        If depObj IsNot Nothing Then
            For i As Integer = 0 To VisualTreeHelper.GetChildrenCount(depObj) - 1
                Dim child As DependencyObject = VisualTreeHelper.GetChild(depObj, i)
                If child IsNot Nothing AndAlso TypeOf child Is T Then
                    Yield DirectCast(child, T)
                End If

                For Each childOfChild In FindVisualChildren(Of T)(child)
                    Yield childOfChild
                Next
            Next
        End If
    End Function

#End Region

#Region "Check/Save/Delete Data"
    ''' <summary>
    ''' Returns True when the caller may proceed. The result is False if the user cancels, if a save
    ''' fails, or if an empty row blocks the action. If validation errors exist and the user
    ''' confirms, it saves anyway or discards the changes. Without errors, an empty new row is still
    ''' rejected by CheckIsEmptyRow.
    ''' </summary>
    Public Function CheckData(data As IDataRowObject, msgTitle As String, Optional isWindowClosing As Boolean = False, Optional canNotSave As Boolean = False) As Boolean
        If data Is Nothing Then Throw New ArgumentNullException("data")
        If String.IsNullOrWhiteSpace(msgTitle) Then Throw New ArgumentException("Es muss einen Titel angegeben werden", "msgTitle")

        Dim errorMsgs As ErrorMsgDictionary = data.GetRelErrorMsgs()
        If errorMsgs Is Nothing = False AndAlso errorMsgs.Count > 0 Then
            ' Outside window closing the message only offers OK. The OK result matches neither Yes
            ' nor No, so the method returns False. Only when closing does the caller's canNotSave
            ' flag decide whether the Yes/No/Cancel choice is offered.
            If isWindowClosing = False Then canNotSave = True
            Dim res As MessageBoxResult = CheckDataMessage(msgTitle, errorMsgs.CreateErrorText(), canNotSave)
            If res = MessageBoxResult.Yes Then
                Return data.Save(False)
            ElseIf res = MessageBoxResult.No Then
                ' Choosing No while closing discards the pending changes and reports True, so the
                ' window may close without saving.
                data.Cancel()
                Return True
            Else
                Return False
            End If
        Else
            If CheckIsEmptyRow(data, msgTitle, isWindowClosing) = True Then Return False

            Return True
        End If
    End Function
    ''' <summary>
    ''' Same flow as the row overload, but the errors come from the whole table. The empty-row check
    ''' then runs over each non-null row in index order and stops at the first row that blocks.
    ''' </summary>
    Public Function CheckData(data As IDataTableObject, msgTitle As String, Optional isWindowClosing As Boolean = False, Optional canNotSave As Boolean = False) As Boolean
        If data Is Nothing Then Throw New ArgumentNullException("data")
        If String.IsNullOrWhiteSpace(msgTitle) Then Throw New ArgumentException("Es muss einen Titel angegeben werden", "msgTitle")

        Dim errorMsgs As ErrorMsgDictionary = data.GetRelErrorMsgs()
        If errorMsgs Is Nothing = False AndAlso errorMsgs.Count > 0 Then
            If isWindowClosing = False Then canNotSave = True
            Dim res As MessageBoxResult = CheckDataMessage(msgTitle, errorMsgs.CreateErrorText(), canNotSave)
            If res = MessageBoxResult.Yes Then
                Return data.Save(False)
            ElseIf res = MessageBoxResult.No Then
                data.Cancel()
                Return True
            Else
                Return False
            End If
        Else
            For index As Integer = 0 To data.Count - 1
                Dim row As IDataRowObject = data.Item(index)
                If row Is Nothing = False Then
                    If CheckIsEmptyRow(row, msgTitle, isWindowClosing) = True Then Return False
                End If
            Next
            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns True when the row blocks the caller. That happens for an empty row outside closing,
    ''' which only gets an OK notice. It also happens when closing and the user answers No.
    ''' Answering Yes while closing cancels the row and returns False, so the close can go on; a
    ''' non-empty row returns False with no message.
    ''' </summary>
    Private Function CheckIsEmptyRow(data As IDataRowObject, msgTitle As String, isWindowClosing As Boolean) As Boolean
        If data Is Nothing Then Throw New ArgumentNullException("data")
        If String.IsNullOrWhiteSpace(msgTitle) Then Throw New ArgumentException("Es muss einen Titel angegeben werden", "msgTitle")

        If data.IsEmptyRow Then
            Dim msg As String = "Ein leerer Datensatz kann nicht gespeichert werden."
            Dim btns As MessageBoxButton
            Dim defaultRes As MessageBoxResult
            If isWindowClosing Then
                msg &= vbNewLine & vbNewLine
                msg &= "Wollen Sie das hinzufügen rückgängig machen und das Fenster schliessen?"
                btns = MessageBoxButton.YesNo
                defaultRes = MessageBoxResult.No
            Else
                btns = MessageBoxButton.OK
                defaultRes = MessageBoxResult.OK
            End If
            Dim res = MessageBox.Show(msg,
                                      msgTitle,
                                      btns,
                                      MessageBoxImage.Exclamation,
                                      defaultRes)
            If isWindowClosing AndAlso res = MessageBoxResult.Yes Then
                data.Cancel()
                Return False
            Else
                Return True
            End If
        Else
            Return False
        End If


    End Function

    ''' <summary>
    ''' The error text is placed after two line breaks. With canNotSave only OK is shown; otherwise
    ''' Yes/No/Cancel defaults to Cancel, and a question is appended asking whether to save anyway.
    ''' </summary>
    Private Function CheckDataMessage(msgTitle As String, errorText As String, canNotSave As Boolean) As MessageBoxResult
        Dim msg As String = String.Format("Es gibt fehlende oder falsche Eingaben die noch korrigiert werden müssen bevor Sie speichern können:" &
                                          "{0}{0}{1}",
                                          vbNewLine, errorText)
        Dim btns As MessageBoxButton
        Dim defaultRes As MessageBoxResult
        If canNotSave Then
            btns = MessageBoxButton.OK
            defaultRes = MessageBoxResult.OK
        Else
            btns = MessageBoxButton.YesNoCancel
            defaultRes = MessageBoxResult.Cancel
            msg &= vbNewLine & vbNewLine & "Soll trotzdem gespeichert werden?"
        End If

        Return MessageBox.Show(msg,
                               msgTitle,
                               btns,
                               MessageBoxImage.Exclamation,
                               defaultRes)
    End Function

    ''' <summary>
    ''' Runs CheckData first and stops with False if it blocks. Unchanged data returns True without
    ''' any message. With changes, Yes saves and returns the save result, and Cancel returns False.
    ''' </summary>
    Public Function TrySave(data As IDataRowObject, msgTitle As String, Optional withoutCancelButton As Boolean = False, Optional canNotSave As Boolean = False, Optional isWindowClosing As Boolean = False) As Boolean
        If data Is Nothing Then Throw New ArgumentNullException("data")
        If String.IsNullOrWhiteSpace(msgTitle) Then Throw New ArgumentException("Es muss einen Titel angegeben werden", "msgTitle")

        If CheckData(data, msgTitle, isWindowClosing, canNotSave) = False Then Return False

        If data.HasChanges Then
            Dim msgRes As MessageBoxResult = TrySaveMessage(msgTitle, withoutCancelButton)
            If msgRes = MessageBoxResult.Yes Then
                Return data.Save(False)
            ElseIf msgRes = MessageBoxResult.No Then
                ' The changes are discarded in both cases. Without the Cancel button the method
                ' still returns False after No, and with it No returns True, so callers read the
                ' result differently depending on withoutCancelButton.
                data.Cancel()
                If withoutCancelButton Then
                    Return False
                Else
                    Return True
                End If
            Else
                Return False 'Cancel
            End If
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Table version of TrySave; the decision table is the same, with HasChanges, Save and Cancel
    ''' acting on the whole table.
    ''' </summary>
    Public Function TrySave(data As IDataTableObject, msgTitle As String, Optional withoutCancelButton As Boolean = False, Optional canNotSave As Boolean = False, Optional isWindowClosing As Boolean = False) As Boolean
        If data Is Nothing Then Throw New ArgumentNullException("data")
        If String.IsNullOrWhiteSpace(msgTitle) Then Throw New ArgumentException("Es muss einen Titel angegeben werden", "msgTitle")

        If CheckData(data, msgTitle, isWindowClosing, canNotSave) = False Then Return False

        If data.HasChanges Then
            Dim msgRes As MessageBoxResult = TrySaveMessage(msgTitle, withoutCancelButton)
            If msgRes = MessageBoxResult.Yes Then
                Return data.Save(False)
            ElseIf msgRes = MessageBoxResult.No Then
                data.Cancel()
                If withoutCancelButton Then
                    Return False
                Else
                    Return True
                End If
            Else
                Return False 'Cancel
            End If
        Else
            Return True
        End If

    End Function


    ''' <summary>
    ''' The default button is the non-destructive choice: No when only Yes/No is shown, Cancel
    ''' otherwise, so pressing Enter neither saves nor loses changes silently.
    ''' </summary>
    Public Function TrySaveMessage(msgTitle As String, withoutCancelButton As Boolean) As MessageBoxResult
        Dim msg As String = "Es gibt noch Änderungen die nicht gespeichert wurden." &
                            vbNewLine & vbNewLine &
                            "Möchten Sie die vorgenommenen Änderungen jetzt speichern?"
        Dim btns As MessageBoxButton
        Dim defaultRes As MessageBoxResult
        If withoutCancelButton Then
            btns = MessageBoxButton.YesNo
            defaultRes = MessageBoxResult.No
        Else
            btns = MessageBoxButton.YesNoCancel
            defaultRes = MessageBoxResult.Cancel
        End If
        Return MessageBox.Show(msg,
                               msgTitle,
                               btns,
                               MessageBoxImage.Question,
                               defaultRes)
    End Function

    ''' <summary>
    ''' Interactive delete that returns True only when the row and its dependent data were removed.
    ''' A missing or empty DbdfFilePath stops it with a notice before any dependency check runs. The
    ''' user must confirm, and the prompt lists cascading deletes when there are any; a blocked
    ''' delete explains which dependencies prevent it.
    ''' </summary>
    Public Function DeleteWithMsg(data As IDataRowObject, msgTitle As String) As Boolean
        If data Is Nothing Then Throw New ArgumentNullException("data")
        If String.IsNullOrWhiteSpace(msgTitle) Then Throw New ArgumentException("Es muss einen Titel angegeben werden", "msgTitle")

        If String.IsNullOrWhiteSpace(data.DataSet.DbdfFilePath) OrElse File.Exists(data.DataSet.DbdfFilePath) = False Then
            MessageBox.Show(String.Format(WinToolsStrings.MsgDbdfFileNotFound, data.DataSet.DbdfFilePath),
                            "Löschen nicht möglich!",
                            MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return False
        End If
        ' The busy cursor lasts until the dispatcher goes idle. Showing the confirmation box
        ' lets it go idle, so it is set again before the delete below.
        UIServices.SetBusyState()
        ' The dependency analysis decides both whether deletion is allowed and, through
        ' GetDependencyInfosPerAction, which dependent areas to list in the prompt.
        Dim depInfos As DependencyInfos = CanDeleteDependencyDataHelper.CanDeleteDependencyData(data)

        Dim msg As String
        If depInfos.CanDelete Then
            ' Dependencies with the Delete action are removed along with the entry, so they are
            ' shown to the user before confirming.
            Dim cascadeDeleteInfos As ReadOnlyCollection(Of DependencyInfo) = depInfos.GetDependencyInfosPerAction(core.DependencyUpdateAction.Delete)
            If cascadeDeleteInfos.Count > 0 Then
                msg = String.Format("Sind Sie sicher, dass Sie den Eintrag ""{0}"" inklusive der Daten aus den folgenden Bereichen löschen möchten?", data.ToString())
                msg &= vbNewLine & vbNewLine
                msg &= DependencyInfosToText(cascadeDeleteInfos)
            Else
                msg = String.Format("Sind Sie sicher, dass Sie den Eintrag ""{0}"" löschen möchten?", data.ToString())
            End If

            Dim msgRes As MessageBoxResult = MessageBox.Show(msg, msgTitle,
                                                             MessageBoxButton.YesNo, MessageBoxImage.Question)
            ' Any answer other than Yes, including closing the box, leaves the data untouched.
            If msgRes <> MessageBoxResult.Yes Then
                Return False
            End If

            UIServices.SetBusyState()
            If CanDeleteDependencyDataHelper.DeleteDependencyData(data, depInfos) Then
                Return True
            Else
                Return False
            End If
        Else
            ' Dependencies with the CanNotDelete or Keep action are listed as the reasons the
            ' entry cannot be removed.
            Dim deleteInfos As ReadOnlyCollection(Of DependencyInfo) = depInfos.GetDependencyInfosPerAction(core.DependencyUpdateAction.CanNotDelete)
            Dim setNullInfos As ReadOnlyCollection(Of DependencyInfo) = depInfos.GetDependencyInfosPerAction(core.DependencyUpdateAction.Keep)
            ' When neither list has entries, a generic refusal is shown instead of an empty list.
            If deleteInfos.Count + setNullInfos.Count > 0 Then
                msg = String.Format("Der Eintrag ""{0}"" kann nicht gelöscht werden, weil dieser noch in folgenden Bereichen verwendet wird:",
                                    data.ToString())
                msg &= vbNewLine & vbNewLine
                msg &= DependencyInfosToText(deleteInfos)
                msg &= vbNewLine
                msg &= DependencyInfosToText(setNullInfos)
            Else
                msg = String.Format("Der Eintrag ""{0}"" kann nicht gelöscht werden.",
                                    data.ToString())
            End If
            MessageBox.Show(msg,
                            msgTitle,
                            MessageBoxButton.OK, MessageBoxImage.Exclamation)

            Return False
        End If
    End Function

    ''' <summary>
    ''' Renders one line per dependency, indented by one tab per level above 1, as "- Caption
    ''' (RowCount Zeilen)". For example, Level 3 with Caption Positionen and RowCount 5 gives two
    ''' tabs followed by "- Positionen (5 Zeilen)". Nothing or an empty collection gives an empty
    ''' string, so the caller's separators may be followed by nothing.
    ''' </summary>
    Private Function DependencyInfosToText(depInfos As ReadOnlyCollection(Of DependencyInfo)) As String
        If depInfos Is Nothing Then Return ""
        If depInfos.Count = 0 Then Return ""
        Dim msg As New StringBuilder()
        For Each depInfo In depInfos
            If msg.Length > 0 Then msg.AppendLine()
            If depInfo.Level - 1 > 0 Then
                msg.Append(StrDup(depInfo.Level - 1, vbTab))
            End If
            msg.Append("- ")
            msg.Append(depInfo.Caption)
            msg.Append(" (")
            msg.Append(depInfo.RowCount)
            msg.Append(" Zeilen)")
        Next
        Return msg.ToString()
    End Function

    ''' <summary>
    ''' Silent counterpart to DeleteWithMsg: it asks no confirmation and simply returns False when
    ''' dependencies forbid deletion. The only message it can show is the missing-file notice.
    ''' </summary>
    Public Function TryDelete(data As IDataRowObject) As Boolean
        If data Is Nothing Then Throw New ArgumentNullException("data")

        If String.IsNullOrWhiteSpace(data.DataSet.DbdfFilePath) OrElse File.Exists(data.DataSet.DbdfFilePath) = False Then
            MessageBox.Show(String.Format(WinToolsStrings.MsgDbdfFileNotFound, data.DataSet.DbdfFilePath),
                            "Löschen nicht möglich!",
                            MessageBoxButton.OK, MessageBoxImage.Exclamation)
            Return False
        End If
        UIServices.SetBusyState()
        Dim depInfos As DependencyInfos = CanDeleteDependencyDataHelper.CanDeleteDependencyData(data)
        If depInfos.CanDelete Then
            UIServices.SetBusyState()
            If CanDeleteDependencyDataHelper.DeleteDependencyData(data, depInfos) Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
    End Function
#End Region

#Region "Global Wait Cursor"
    ''' <summary>
    ''' Cursor that was overriding the mouse before SetWaitCursor ran, restored by RemoveWaitCursor;
    ''' it may be Nothing, meaning no override.
    ''' </summary>
    Private origCursor As System.Windows.Input.Cursor
    ''' <summary>
    ''' Guards against nesting: a second SetWaitCursor does not overwrite origCursor with the wait
    ''' cursor, and RemoveWaitCursor does nothing unless a wait cursor is active.
    ''' </summary>
    Private waitCursorActive As Boolean

    ''' <summary>
    ''' The cursor change is passed as a lambda to RaiseEventHelper.SafeRaiseEvent rather than done
    ''' inline. Calls do not count: one RemoveWaitCursor undoes any number of SetWaitCursor calls.
    ''' </summary>
    Public Sub SetWaitCursor()
        RaiseEventHelper.SafeRaiseEvent(
                            Sub()
                                If waitCursorActive = False Then
                                    waitCursorActive = True
                                    origCursor = System.Windows.Input.Mouse.OverrideCursor
                                    System.Windows.Input.Mouse.OverrideCursor = Input.Cursors.Wait
                                End If
                            End Sub)
    End Sub
    Public Sub RemoveWaitCursor()
        RaiseEventHelper.SafeRaiseEvent(
                            Sub()
                                If waitCursorActive Then
                                    waitCursorActive = False
                                    System.Windows.Input.Mouse.OverrideCursor = origCursor
                                End If
                            End Sub)
    End Sub
#End Region

    ''' <summary>
    ''' Defaults the dialog to the SQL Server provider; the provider the user ends up choosing is
    ''' discarded, and only the connection string is returned.
    ''' </summary>
    Public Function TryGetDataConnectionStringFromUser(ByRef outConnectionString As String) As Boolean
        Dim prov As ProviderName = ProviderName.SQLClient
        Return TryGetDataConnectionStringFromUser(prov, outConnectionString)
    End Function
    ''' <summary>
    ''' Preselects a data source and provider from the provider argument and seeds the dialog with
    ''' the incoming connection string. On OK both ByRef values are updated from the user's choice.
    ''' Any provider other than ODBC or OLE DB maps back to SQLClient. On cancel the connection
    ''' string is set to Nothing and the provider is left as passed.
    ''' </summary>
    Public Function TryGetDataConnectionStringFromUser(ByRef provider As ProviderName,
                                                       ByRef outConnectionString As String) As Boolean
        Using dlg As New DataConnectionDialog()
            DataSource.AddStandardDataSources(dlg)

            Select Case provider
                Case ProviderName.ODBC
                    dlg.SelectedDataSource = DataSource.OdbcDataSource
                    dlg.SelectedDataProvider = DataProvider.OdbcDataProvider
                Case ProviderName.OLEDB
                    ' OLE DB is offered under the SQL data source here, paired with the OLE DB
                    ' provider.
                    dlg.SelectedDataSource = DataSource.SqlDataSource
                    dlg.SelectedDataProvider = DataProvider.OleDBDataProvider
                Case Else
                    dlg.SelectedDataSource = DataSource.SqlDataSource
                    dlg.SelectedDataProvider = DataProvider.SqlDataProvider
            End Select

            dlg.ConnectionString = outConnectionString

            If DataConnectionDialog.Show(dlg) = Forms.DialogResult.OK Then
                outConnectionString = dlg.ConnectionString
                If dlg.SelectedDataProvider Is DataProvider.OdbcDataProvider Then
                    provider = ProviderName.ODBC
                ElseIf dlg.SelectedDataProvider Is DataProvider.OleDBDataProvider Then
                    provider = ProviderName.OLEDB
                Else
                    provider = ProviderName.SQLClient
                End If
                Return True
            Else
                outConnectionString = Nothing
                Return False
            End If
        End Using
    End Function
    ''' <summary>
    ''' Looks up the data source and provider by name, ignoring case. A known source with an unknown
    ''' provider falls back to that source's DefaultProvider. An unknown source leaves the dialog at
    ''' its defaults and does not seed the connection string. On OK all three ByRef values are
    ''' replaced by the dialog's selection; on cancel only the connection string is cleared.
    ''' </summary>
    Public Function TryGetDataConnectionStringFromUser(ByRef outConnectionString As String,
                                                       ByRef selectedDataSourceName As String,
                                                       ByRef selectedProviderName As String) As Boolean
        ' Lambdas cannot read ByRef parameters, so the names are copied first.
        Dim dsName As String = selectedDataSourceName, pvName As String = selectedProviderName
        Using dlg As New DataConnectionDialog()
            DataSource.AddStandardDataSources(dlg)
            Dim ds As DataSource = dlg.DataSources.Where(Function(itm) String.Equals(itm.Name, dsName, StringComparison.CurrentCultureIgnoreCase)).FirstOrDefault()
            If ds IsNot Nothing Then
                dlg.SelectedDataSource = ds
                Dim pv As DataProvider = ds.Providers.Where(Function(itm) String.Equals(itm.Name, pvName, StringComparison.CurrentCultureIgnoreCase)).FirstOrDefault()
                If pv IsNot Nothing Then
                    dlg.SelectedDataProvider = pv
                Else
                    dlg.SelectedDataProvider = ds.DefaultProvider
                End If
                dlg.ConnectionString = outConnectionString
            End If

            If DataConnectionDialog.Show(dlg) = Forms.DialogResult.OK Then
                outConnectionString = dlg.ConnectionString
                selectedDataSourceName = dlg.SelectedDataSource.Name
                selectedProviderName = dlg.SelectedDataProvider.Name
                Return True
            Else
                outConnectionString = Nothing
                Return False
            End If
        End Using
    End Function


End Module
