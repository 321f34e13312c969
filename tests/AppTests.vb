Imports System.Windows
Imports System.Windows.Controls
Imports Telerik.Windows.Controls
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the app as stubs/Host does, with a new MainPage.ds, and acts on its page as a user.
''' </summary>
Public Class AppTests
    ''' <summary>
    ''' A new App per test, since xUnit builds a fresh instance of this class for each test and the
    ''' constructor sets Application.Current. Tests run one at a time because Application.Current,
    ''' MainPage.ds and Console output are shared statics.
    ''' </summary>
    Private ReadOnly app As New App()
    Private ReadOnly page As MainPage
    Private ReadOnly tree As RadTreeView
    Private ReadOnly breadcrumb As RadBreadcrumb
    ''' <summary>
    ''' What Shown returns for the three starting items when none is in the warning state.
    ''' </summary>
    Private ReadOnly allOk As String() = {"group.png ok.png Group", "group.png ok.png SubGroup", "station.png ok.png Station"}

    Public Sub New()
        ' Replaced before Start, so the page that Start leaves as RootVisual reads a fresh
        ' collection and not one an earlier test changed.
        MainPage.ds = New DataItemCollection()
        app.Start()
        page = Assert.IsType(Of MainPage)(app.RootVisual)
        ' FindName returns Object; the assignments to the typed fields rely on implicit narrowing,
        ' which throws if the element has another type.
        tree = page.FindName("radTreeView")
        breadcrumb = page.FindName("explorerBreadcrumb")
    End Sub

    Private Function Item(ByVal name As String) As DataItem
        ' Last: when several items share a text, the latest one wins. No match throws
        ' InvalidOperationException.
        Return (From candidate In MainPage.ds Where candidate.Text = name).Last()
    End Function

    Private Sub Click(ByVal name As String)
        ' Going through Deliver makes a click act as a real one: an exception reaches
        ' UnhandledException, and queued dispatcher work runs before the next assertion.
        app.Deliver(AddressOf DirectCast(page.FindName(name), Button).OnClick)
    End Sub

    ''' <summary>
    ''' What the tree shows of each named item: its type image, state image and text.
    ''' </summary>
    Private Function Shown(ByVal ParamArray names() As String) As String()
        ' This needs the item's container to be generated already, so its ancestors must be
        ' expanded. Each header child must be an Image or a TextBlock, or the CType fails. For
        ' example, Group gives "group.png ok.png Group".
        Return (From name In names Let header As Panel = tree.ContainerFromItemRecursive(Item(name)).Header
                Select String.Join(" ", From element In header.Children
                                        Select If(TypeOf element Is Image, IO.Path.GetFileName(CType(element, Image).Source.UriSource.OriginalString), CType(element, TextBlock).Text))).ToArray()
    End Function

    <Fact>
    Public Sub StartShowsTheTreeExpandedWithTypeAndStateImages()
        ' Single at each level checks that start leaves a chain of exactly one item per level.
        ' Station's container exists only because SubGroup was expanded, since children are
        ' generated on first expand.
        Dim station = tree.Containers.Single().Containers.Single().Containers.Single()
        Assert.Same(Item("Station"), station.DataContext)
        Assert.True(station.ParentItem.IsExpanded AndAlso station.ParentItem.ParentItem.IsExpanded)
        Assert.Equal(allOk, Shown("Group", "SubGroup", "Station"))
        ' A regenerated container converts its item again.
        Dim converter As HierarchyConverter = page.Resources("HierarchyConverter")
        ' Converting Group once more must leave SubGroup as its only child, not add a second copy.
        converter.Convert(Item("Group"), Nothing, Nothing, Nothing)
        Assert.Equal({Item("SubGroup")}, Item("Group").Children)
    End Sub

    <Fact>
    Public Sub SelectingAnItemShowsItsFullPathInTheBreadcrumb()
        app.Deliver(Sub() tree.SelectedItem = Item("Station"))
        Assert.Equal("Group » SubGroup » Station", breadcrumb.Path)
        Assert.Same(Item("Station"), breadcrumb.CurrentItem)
    End Sub

    <Fact>
    Public Sub GoingToAPathBringsItsItemIntoViewAndSelectsIt()
        Dim subGroup = tree.ContainerFromItemRecursive(Item("SubGroup"))
        ' SubGroup is collapsed first, so the assertion shows that going to the path expands it
        ' again.
        subGroup.IsExpanded = False
        app.Deliver(Sub() breadcrumb.Path = "Group » SubGroup » Station")
        Assert.True(subGroup.IsExpanded)
        Assert.Same(Item("Station"), tree.SelectedItem)
        ' "Nowhere" does not resolve, so the breadcrumb keeps its old path and the selection
        ' stays.
        app.Deliver(Sub() breadcrumb.Path = "Group » Nowhere")
        Assert.Equal("Group » SubGroup » Station", breadcrumb.Path)
        Assert.Same(Item("Station"), tree.SelectedItem)
    End Sub

    <Fact>
    Public Sub AddShowsATestGroupAtTheTopLevel()
        Click("btAdd")
        ' The new group shows up as the last top-level container, through the tree's handling of
        ' an Add change to its source.
        Assert.Same(Item("TestGroup"), tree.Containers.Last().DataContext)
        Assert.Equal({"group.png ok.png TestGroup"}, Shown("TestGroup"))
        app.Deliver(Sub() breadcrumb.Path = "TestGroup")
        Assert.Same(Item("TestGroup"), tree.SelectedItem)
    End Sub

    <Fact>
    Public Sub ChangeStateTogglesTheSelectedItemAndItsAncestors()
        ' With nothing selected, Change leaves everything ok. The next two clicks, with Station
        ' selected, set it and both ancestors to warning, then back to ok.
        Click("btChange")
        Assert.Equal({"group.png ok.png Group"}, Shown("Group"))
        app.Deliver(Sub() tree.SelectedItem = Item("Station"))
        Click("btChange")
        Assert.Equal({"group.png warning.png Group", "group.png warning.png SubGroup", "station.png warning.png Station"}, Shown("Group", "SubGroup", "Station"))
        Click("btChange")
        Assert.Equal(allOk, Shown("Group", "SubGroup", "Station"))
    End Sub

    <Fact>
    Public Sub AnUnhandledExceptionIsMarkedHandledAndReportedToThePage()
        Dim raised As ApplicationUnhandledExceptionEventArgs = Nothing
        AddHandler app.UnhandledException, Sub(sender, e) raised = e
        Dim output As New IO.StringWriter()
        Console.SetOut(output)
        ' The message holds double quotes, and the script that HtmlWindow.Eval prints is expected
        ' to carry them as single quotes. Handled being true is what keeps Deliver from
        ' rethrowing. The later Add shows that the app still works afterwards.
        app.Deliver(Sub() Throw New InvalidOperationException("say ""no"""))
        Assert.True(raised.Handled)
        Assert.StartsWith("script: throw new Error(""Unhandled Error in Silverlight Application say 'no'", output.ToString())
        Click("btAdd")
        Assert.Equal({"group.png ok.png TestGroup"}, Shown("TestGroup"))
    End Sub

    <Fact>
    Public Sub WebContextCurrentIsTheOneCreatedFromAppXaml()
        ' WebContextBase's constructor records each new instance as Current, so this holds only if
        ' App's XAML creates exactly one context.
        Assert.Same(app.ApplicationLifetimeObjects.Single(), WebContext.Current)
    End Sub

End Class
