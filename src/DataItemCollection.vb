' Keeps each DataItem's Owner pointing at the collection that holds it. Inserted or replaced items
' are adopted, while removed or cleared items lose their Owner and have their Children emptied.
Imports System.Collections.ObjectModel

Public Class DataItemCollection
    Inherits ObservableCollection(Of DataItem)

    Protected Overrides Sub InsertItem(ByVal index As Integer, ByVal item As DataItem)
        AdoptItem(item)
        MyBase.InsertItem(index, item)
    End Sub

    Protected Overrides Sub RemoveItem(ByVal index As Integer)
        DiscardItem(Me(index))
        MyBase.RemoveItem(index)
    End Sub

    Protected Overrides Sub SetItem(ByVal index As Integer, ByVal item As DataItem)
        AdoptItem(item)
        MyBase.SetItem(index, item)
    End Sub

    ''' <summary>
    ''' Each item is discarded before the base clear, while the items can still be enumerated.
    ''' </summary>
    Protected Overrides Sub ClearItems()
        For Each item As DataItem In Me
            DiscardItem(item)
        Next
        MyBase.ClearItems()
    End Sub

    Private Sub AdoptItem(ByVal item As DataItem)
        item.SetOwner(Me)
    End Sub

    Private Sub DiscardItem(ByVal item As DataItem)
        item.SetOwner(Nothing)
        item.SetChildren(Nothing)
    End Sub

End Class
