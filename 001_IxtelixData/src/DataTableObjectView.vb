

''' <summary>
''' Die Ansicht, die WPF an eine DataTableObject-Liste bindet (ICollectionViewFactory.CreateView).
''' Sortieren, Filtern und Hinzufügen der Ansicht arbeiten auf der Liste.
''' </summary>
Public Class DataTableObjectView
    Inherits System.Windows.Data.ListCollectionView

    Public Sub New(ByVal list As IList)
        MyBase.New(list)
    End Sub

End Class
