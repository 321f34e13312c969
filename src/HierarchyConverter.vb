' Turns the flat DataItemCollection into tree levels for binding. A collection yields a new list
' of its top-level items (ParentId 0). Each DataItem yields its Children, refilled from the Owner
' items whose ParentId equals its Id. Every top-level list handed out is remembered per source
' collection, and one CollectionChanged handler per collection appends newly added items to all of
' them. ConvertBack throws, so the binding works one way only.
Imports System
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Windows.Data
Imports System.Collections.Specialized
Imports System.Collections.ObjectModel

Public Class HierarchyConverter
    Implements IValueConverter

    Public Sub New()
    End Sub

    Private collectionToNewItemsMap As New Dictionary(Of Object, List(Of ObservableCollection(Of DataItem)))()

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.Convert
        Return InnerConvert(value)
    End Function

    Private Function InnerConvert(ByVal value As Object) As Object
        Dim item As DataItem = TryCast(value, DataItem)
        If Not item Is Nothing Then
            If Not item.Owner Is Nothing Then
                ' The same Children instance is refilled and returned, so a control already bound
                ' to it sees the new items through collection notifications.
                item.SetChildren(New ObservableCollection(Of DataItem)((From f In item.Owner Where f.ParentId = item.Id)))
            End If
            Return item.Children
        End If
        Dim itemCollection = TryCast(value, DataItemCollection)
        If Not itemCollection Is Nothing Then
            Dim newItems = New ObservableCollection(Of DataItem)((From i In itemCollection Where i.ParentId = 0))
            If itemCollection IsNot Nothing Then
                ' The handler is attached only on the first conversion of a given collection, so
                ' later conversions do not attach it again.
                If Not collectionToNewItemsMap.ContainsKey(itemCollection) Then
                    AddHandler itemCollection.CollectionChanged, AddressOf observableItems_CollectionChanged
                End If
                If Not collectionToNewItemsMap.ContainsKey(itemCollection) Then
                    collectionToNewItemsMap(itemCollection) = New List(Of ObservableCollection(Of DataItem))()
                End If
                collectionToNewItemsMap(itemCollection).Add(newItems)
            End If
            Return newItems
        End If
        Return Nothing
    End Function

    Private Sub observableItems_CollectionChanged(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
        For Each newItems As ObservableCollection(Of DataItem) In collectionToNewItemsMap(sender)
            ' Only Add actions are handled, and only the first of the new items is appended,
            ' whatever its ParentId.
            If Not newItems Is Nothing AndAlso e.Action = NotifyCollectionChangedAction.Add Then
                newItems.Add(CType(e.NewItems(0), DataItem))
            End If
        Next

    End Sub

    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As CultureInfo) As Object Implements IValueConverter.ConvertBack
        Throw New NotImplementedException
    End Function
End Class
