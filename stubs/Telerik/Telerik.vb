' Stand-in for Telerik's Silverlight tree view and breadcrumb, with only what MainPage and its XAML use.
Imports System.Collections.Specialized
Imports System.Windows
Imports System.Windows.Data

Namespace Global.Telerik.Windows

    Public Class RadRoutedEventArgs
        Inherits RoutedEventArgs
    End Class

End Namespace

Public Class SelectionChangedEventArgs
    Inherits RadRoutedEventArgs

    Public Sub New(ByVal removedItem As Object, ByVal addedItem As Object)
        RemovedItems = (From item In {removedItem} Where item IsNot Nothing).ToList()
        AddedItems = (From item In {addedItem} Where item IsNot Nothing).ToList()
    End Sub

    Public ReadOnly Property AddedItems As IList
    Public ReadOnly Property RemovedItems As IList
End Class

Public Class HierarchicalDataTemplate
    Inherits DataTemplate

    Public Property ItemsSource As Binding
End Class

Public NotInheritable Class TextSearch
    Public Shared Sub SetTextPath(ByVal element As RadTreeView, ByVal value As String)
        element.TextPath = value
    End Sub
End Class

Public Class RadTreeView
    Inherits FrameworkElement

    Private _itemsSource As IEnumerable
    Private _selectedItem As Object
    Friend TextPath As String

    Public Property ItemTemplate As HierarchicalDataTemplate
    Public Property IsLineEnabled As Boolean
    Public Property PathSeparator As String
    Public ReadOnly Property Containers As New List(Of RadTreeViewItem)
    Public Event SelectionChanged As EventHandler(Of SelectionChangedEventArgs)

    Public Property ItemsSource As IEnumerable
        Get
            Return _itemsSource
        End Get
        Set(ByVal value As IEnumerable)
            _itemsSource = value
            _Containers = Generate(value, Nothing)
        End Set
    End Property

    Public Property SelectedItem As Object
        Get
            Return _selectedItem
        End Get
        Set(ByVal value As Object)
            If value Is _selectedItem Then Return
            Dim removed = _selectedItem
            _selectedItem = value
            RaiseEvent SelectionChanged(Me, New SelectionChangedEventArgs(removed, value))
        End Set
    End Property

    Public Sub ExpandAll()
        For Each container In Generated(Containers)
            container.IsExpanded = True
        Next
    End Sub

    Public Function ContainerFromItemRecursive(ByVal item As Object) As RadTreeViewItem
        Return (From container In Generated(Containers) Where container.DataContext Is item).FirstOrDefault()
    End Function

    Public Sub BringPathIntoView(ByVal path As String)
        Dim level = Containers
        For Each segment As String In path.Split({PathSeparator}, StringSplitOptions.None)
            Dim container = (From candidate In level Where candidate.Text = segment).FirstOrDefault()
            If container Is Nothing Then Return
            container.IsExpanded = True
            level = container.Containers
        Next
    End Sub

    Private Shared Iterator Function Generated(ByVal containers As IEnumerable(Of RadTreeViewItem)) As IEnumerable(Of RadTreeViewItem)
        For Each container In containers
            Yield container
            For Each descendant In Generated(container.Containers)
                Yield descendant
            Next
        Next
    End Function

    ''' <summary>
    ''' A container for each item of source and for each item added to it later.
    ''' </summary>
    Friend Function Generate(ByVal source As IEnumerable, ByVal parent As RadTreeViewItem) As List(Of RadTreeViewItem)
        Dim result = (From item As Object In source Select CreateContainer(item, parent)).ToList()
        Dim notifier = TryCast(source, INotifyCollectionChanged)
        If notifier IsNot Nothing Then
            AddHandler notifier.CollectionChanged,
                Sub(sender, e)
                    ' Only additions are mirrored. Removals, moves, replacements and resets leave
                    ' the containers as they were, whereas Telerik's tree, like any ItemsControl,
                    ' follows every change.
                    If e.Action = NotifyCollectionChangedAction.Add Then
                        result.InsertRange(e.NewStartingIndex, From item As Object In e.NewItems Select CreateContainer(item, parent))
                    End If
                End Sub
        End If
        Return result
    End Function

    Private Function CreateContainer(ByVal item As Object, ByVal parent As RadTreeViewItem) As RadTreeViewItem
        ' There is no default for an unset ItemTemplate, where Telerik, like any ItemsControl,
        ' would show the item's ToString.
        Dim container As New RadTreeViewItem(Me, parent) With {.Header = ItemTemplate.LoadContent()}
        container.DataContext = item
        container.SetBinding("ItemsSource", ItemTemplate.ItemsSource)
        Return container
    End Function
End Class

''' <summary>
''' The container of one item: its DataContext is the item, Header the ItemTemplate's content for it.
''' Its children's containers are generated when it is first expanded.
''' </summary>
Public Class RadTreeViewItem
    Inherits FrameworkElement

    Private _containers As List(Of RadTreeViewItem)
    Private _isExpanded As Boolean

    Friend Sub New(ByVal parentTreeView As RadTreeView, ByVal parentItem As RadTreeViewItem)
        Me.ParentTreeView = parentTreeView
        Me.ParentItem = parentItem
    End Sub

    Public ReadOnly Property ParentTreeView As RadTreeView
    Public ReadOnly Property ParentItem As RadTreeViewItem
    Public Property Header As FrameworkElement
    Public Property ItemsSource As IEnumerable

    Public Property IsExpanded As Boolean
        Get
            Return _isExpanded
        End Get
        Set(ByVal value As Boolean)
            _isExpanded = value
            ' Children are generated once, from the ItemsSource of that moment. A later change of
            ' ItemsSource does not regenerate them, unlike Telerik's item, which follows its
            ' ItemsSource.
            If value AndAlso _containers Is Nothing Then _containers = ParentTreeView.Generate(ItemsSource, Me)
        End Set
    End Property

    Public ReadOnly Property Containers As List(Of RadTreeViewItem)
        Get
            Return If(_containers, New List(Of RadTreeViewItem))
        End Get
    End Property

    Friend ReadOnly Property Text As String
        Get
            Return CStr(CallByName(DataContext, ParentTreeView.TextPath, CallType.Get))
        End Get
    End Property

    Public ReadOnly Property FullPath As String
        Get
            Return If(ParentItem Is Nothing, "", ParentItem.FullPath & ParentTreeView.PathSeparator) & Text
        End Get
    End Property

    Public Overrides Function LogicalChildren() As IEnumerable(Of FrameworkElement)
        Return {Header}
    End Function
End Class

Public Class RadBreadcrumb
    Inherits FrameworkElement

    Private _path As String
    Private _currentItem As Object

    Public Property ItemsSource As IEnumerable
    Public Property HeaderMemberPath As String
    Public Property TextModePath As String
    Public Property HierarchicalMemberPath As String
    Public Property PathSeparator As String
    Public Event CurrentItemChanged As EventHandler(Of RadRoutedEventArgs)

    Public ReadOnly Property CurrentItem As Object
        Get
            Return _currentItem
        End Get
    End Property

    ''' <summary>
    ''' Resolved from ItemsSource down through HierarchicalMemberPath by TextModePath; one that does not
    ''' resolve changes nothing.
    ''' </summary>
    Public Property Path As String
        Get
            Return _path
        End Get
        Set(ByVal value As String)
            Dim item As Object = Nothing
            Dim level = ItemsSource
            For Each segment As String In value.Split({PathSeparator}, StringSplitOptions.None)
                item = (From candidate As Object In level Where CStr(CallByName(candidate, TextModePath, CallType.Get)) = segment).FirstOrDefault()
                If item Is Nothing Then Return
                level = CallByName(item, HierarchicalMemberPath, CallType.Get)
            Next
            _path = value
            If item Is _currentItem Then Return
            _currentItem = item
            RaiseEvent CurrentItemChanged(Me, New RadRoutedEventArgs())
        End Set
    End Property
End Class

