' Builds the sample tree and keeps the tree view and the breadcrumb in step. The shared ds holds
' four linked items (RootItem 0, Group 10 under it, SubGroup 11, Station 12) and becomes the
' DataContext. Selecting a node shows its full path in the breadcrumb, and choosing a breadcrumb
' item scrolls the tree to that path and selects it. The buttons add a group under the root and
' toggle the selected item between Ok and Error.
Imports System.Windows.Controls
Imports Telerik.Windows.Controls

Partial Public Class MainPage
    Inherits UserControl


    Public Shared ds As New DataItemCollection()

    Public Sub New()
        InitializeComponent()
        ds.Add(New DataItem() With {.Id = 0, .ParentId = -1, .Text = "RootItem", .ItemType = itemTypeEnum.Group})
        ds.Add(New DataItem() With {.Id = 10, .ParentId = 0, .Text = "Group", .ItemType = itemTypeEnum.Group})
        ds.Add(New DataItem() With {.Id = 11, .ParentId = 10, .Text = "SubGroup", .ItemType = itemTypeEnum.Group})
        ds.Add(New DataItem() With {.Id = 12, .ParentId = 11, .Text = "Station", .ItemType = itemTypeEnum.Station})
        DataContext = ds
        radTreeView.ExpandAll()
        radTreeView.IsLineEnabled = True
        ' Both controls use the same separator, so a FullPath taken from the tree can be passed to
        ' the breadcrumb and back.
        explorerBreadcrumb.PathSeparator = " » "
        radTreeView.PathSeparator = " » "
    End Sub

    Public Sub radTreeView_SelectionChanged(ByVal sender As Object, ByVal e As Telerik.Windows.Controls.SelectionChangedEventArgs)
        If e.AddedItems.Count > 0 AndAlso radTreeView.ContainerFromItemRecursive(e.AddedItems(0)) IsNot Nothing Then
            explorerBreadcrumb.Path = radTreeView.ContainerFromItemRecursive(e.AddedItems(0)).FullPath
        End If
    End Sub

    Private Sub explorerBreadcrumb_CurrentItemChanged(ByVal sender As Object, ByVal e As Telerik.Windows.RadRoutedEventArgs)
        radTreeView.BringPathIntoView(explorerBreadcrumb.Path)
        radTreeView.SelectedItem = explorerBreadcrumb.CurrentItem
    End Sub

    Private Sub btAdd_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        ds.Add(New DataItem() With {.Id = 13, .ParentId = 0, .Text = "TestGroup", .ItemType = itemTypeEnum.Group})

    End Sub

    Private Sub btChange_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btChange.Click
        If radTreeView.SelectedItem IsNot Nothing Then
            Dim item As DataItem = TryCast(radTreeView.SelectedItem, DataItem)
            ' Switching to Error also marks every ancestor, while switching back to Ok succeeds
            ' only if the item's children are all Ok.
            If item.state = stateEnum.Ok Then item.state = stateEnum.Error Else item.state = stateEnum.Ok
        End If
    End Sub

End Class
