' Shows an observable collection of T as a list of combo items. The constructor stores the
' collection and the empty-entry settings, then builds the items. An add, remove, replace or reset
' of the collection clears the items and rebuilds them from scratch. The inherited noRaiseEvents
' flag is held True for the length of each rebuild.
Imports System.Collections.Specialized
Imports System.Collections.ObjectModel

Public Class CboItems(Of T)

   Inherits CboItems

   ''' <summary>
   ''' WithEvents attaches the CollectionChanged handler below to whatever collection is assigned
   ''' here; Nothing yields no items.
   ''' </summary>
   Private WithEvents _list As ObservableCollection(Of T)

   Public Sub New(list As ObservableCollection(Of T), emptyValue As Object, emptyText As String)

      _list = list

      ' These must be set before FillList, which reads them.
      Me.emptyValue = emptyValue
      Me.emptyText = emptyText
      FillList()

   End Sub
   Private Sub FillList()

      ' Saving the earlier value lets an outer suppression survive; the flag is restored, not
      ' forced to False.
      Dim oldVal As Boolean = noRaiseEvents
      noRaiseEvents = True

      Try
         If Not _list Is Nothing Then

            Dim o As IComboBoxSource
            Dim parent As CboItems = Nothing
            Me.Clear()

            ' The empty entry is placed first, and only when emptyText has at least one character;
            ' emptyValue may be Nothing.
            If Not emptyText Is Nothing AndAlso Not String.IsNullOrEmpty(emptyText) Then
               Me.Add(New CboItem(emptyValue, emptyText, parent))
            End If

            For i As Integer = 0 To _list.Count - 1

               ' Each element must convert to IComboBoxSource or this assignment throws; Finally
               ' still restores the flag.
               o = _list(i)
               Dim item As New CboItem(o.CboValueMember, o.CboDisplayMember, parent)
               Me.Add(item)
            Next

         End If
      Finally
         noRaiseEvents = oldVal
      End Try

   End Sub

   Private Sub _list_CollectionChanged(sender As Object, e As Specialized.NotifyCollectionChangedEventArgs) Handles _list.CollectionChanged
      ' Changes raised while a rebuild is running are ignored.
      If Not noRaiseEvents Then
         Select Case e.Action
            ' Move falls to Case Else and leaves the list as built.
            Case System.Collections.Specialized.NotifyCollectionChangedAction.Add,
               System.Collections.Specialized.NotifyCollectionChangedAction.Remove,
               System.Collections.Specialized.NotifyCollectionChangedAction.Replace,
                 System.Collections.Specialized.NotifyCollectionChangedAction.Reset
               FillList()
            Case Else

         End Select
      End If

   End Sub

End Class
