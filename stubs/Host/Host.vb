' Stand-in for the browser page that hosts the Silverlight plug-in: starts the application, prints its page,
' then takes a user's action a line from standard input (select TEXT, path PATH, click CONTENT), printing the
' page after each, and exits at the end of input.
Imports System.Windows
Imports System.Windows.Controls
Imports Telerik.Windows.Controls

Module Host

    Sub Main()
        Dim app As New TreeViewTestVB.App()
        app.Start()
        PrintPage(app.RootVisual)
        Dim line = Console.ReadLine()
        Do While line IsNot Nothing
            Dim words = line.Split({" "c}, 2)
            Dim argument = If(words.Length > 1, words(1), "")
            Dim elements = Descendants(app.RootVisual).ToList()
            Select Case words(0)
                Case "select"
                    Dim tree = elements.OfType(Of RadTreeView)().First()
                    Dim clicked = (From row In VisibleItems(tree.Containers, 1) Where HeaderText(row.Container) = argument Select row.Container).FirstOrDefault()
                    ' A user would select the row by clicking it, which goes through mouse input
                    ' first; here the row's data is set as SelectedItem directly, so no mouse or
                    ' focus events come before the selection.
                    If clicked IsNot Nothing Then app.Deliver(Sub() tree.SelectedItem = clicked.DataContext)
                Case "path"
                    app.Deliver(Sub() elements.OfType(Of RadBreadcrumb)().First().Path = argument)
                Case "click"
                    Dim button = (From candidate In elements.OfType(Of Button)() Where CStr(candidate.Content) = argument).FirstOrDefault()
                    ' The button's OnClick is called directly, with no mouse press or release
                    ' before it as a user's click in the browser would have.
                    If button IsNot Nothing Then app.Deliver(AddressOf button.OnClick)
            End Select
            PrintPage(app.RootVisual)
            line = Console.ReadLine()
        Loop
        app.Shutdown()
    End Sub

    Private Sub PrintPage(ByVal page As FrameworkElement)
        Dim elements = Descendants(page).ToList()
        For Each breadcrumb In elements.OfType(Of RadBreadcrumb)()
            Console.WriteLine("breadcrumb: " & breadcrumb.Path)
        Next
        For Each tree In elements.OfType(Of RadTreeView)()
            For Each row In VisibleItems(tree.Containers, 1)
                Dim images = From image In Descendants(row.Container.Header).OfType(Of Image)()
                             Select "[" & IO.Path.GetFileName(image.Source.UriSource.OriginalString) & "]"
                Console.WriteLine(New String(" "c, 2 * row.Depth) & String.Join(" ", images) & " " & HeaderText(row.Container) &
                                  If(tree.SelectedItem Is row.Container.DataContext, " (selected)", ""))
            Next
        Next
        Console.WriteLine("buttons: " & String.Join(" ", From button In elements.OfType(Of Button)() Select "[" & CStr(button.Content) & "]"))
    End Sub

    Private Function HeaderText(ByVal container As RadTreeViewItem) As String
        Return Descendants(container.Header).OfType(Of TextBlock)().First().Text
    End Function

    ''' <summary>
    ''' The tree items a user sees: each container, and the children of the expanded ones, with their level.
    ''' </summary>
    Private Iterator Function VisibleItems(ByVal containers As IEnumerable(Of RadTreeViewItem), ByVal level As Integer) As IEnumerable(Of (Container As RadTreeViewItem, Depth As Integer))
        For Each container In containers
            Yield (container, level)
            If container.IsExpanded Then
                For Each child In VisibleItems(container.Containers, level + 1)
                    Yield child
                Next
            End If
        Next
    End Function

    Private Iterator Function Descendants(ByVal element As FrameworkElement) As IEnumerable(Of FrameworkElement)
        Yield element
        For Each child In element.LogicalChildren
            For Each descendant In Descendants(child)
                Yield descendant
            Next
        Next
    End Function

End Module
