' Keeps a source collection together with the default collection view that WPF shares for it,
' fetched once in the constructor.
Imports System.Collections
Imports System.ComponentModel
Imports System.Windows.Data

Public Class CollectionViewHelper

  Private ReadOnly source As IEnumerable
  Private currentCollectionView As ICollectionView

  Public Sub New(ByVal source As IEnumerable)
    Me.source = source
    Me.currentCollectionView = CollectionViewSource.GetDefaultView(source)
  End Sub

End Class
