Imports System.ComponentModel

''' <summary>
''' Die Ansicht, die WPF an eine DataTableObject-Liste bindet (ICollectionViewFactory.CreateView).
''' Sortieren, Filtern und Hinzufügen laufen über das IBindingListView der Liste selbst.
''' </summary>
Public Class DataTableObjectView
    Inherits System.Windows.Data.BindingListCollectionView

    Public Sub New(ByVal list As IBindingList)
        MyBase.New(list)
    End Sub

End Class
