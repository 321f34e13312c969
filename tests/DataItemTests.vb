Imports Xunit

Public Class DataItemTests

    <Theory>
    <InlineData(itemTypeEnum.Group, "group.png")>
    <InlineData(itemTypeEnum.Station, "station.png")>
    <InlineData(itemTypeEnum.ControlCircuit, "controlcircuit.png")>
    <InlineData(itemTypeEnum.HeatingCircuit, "heatingcircuit.png")>
    Public Sub EachItemTypeGivesItsTypeImage(ByVal type As itemTypeEnum, ByVal image As String)
        ' Compares the OriginalString of the image's UriSource, so the test checks the exact
        ' "Images/…" text the Uri was built from rather than a resolved path.
        Assert.Equal("Images/" & image, New DataItem() With {.ItemType = type}.TypeImg.UriSource.OriginalString)
    End Sub

    <Fact>
    Public Sub ErrorPassesUpAndOkOnlyOnceAllChildrenAreOk()
        Dim group As New DataItem() With {.Id = 10}
        Dim station As New DataItem() With {.Id = 12, .ParentId = 10}
        Dim circuit As New DataItem() With {.Id = 13, .ParentId = 10}
        Dim items As New DataItemCollection() From {group, station, circuit}
        group.Children.Add(station)
        group.Children.Add(circuit)
        ' A child's Error is expected to show on its parent at once.
        station.state = stateEnum.Error
        Assert.Equal(stateEnum.Error, group.state)
        ' Setting the parent Ok directly must not stick while a child is still in Error.
        group.state = stateEnum.Ok
        Assert.Equal(stateEnum.Error, group.state)
        circuit.state = stateEnum.Error
        ' With circuit still in Error, the station recovering alone leaves the group in Error.
        station.state = stateEnum.Ok
        Assert.Equal({stateEnum.Ok, stateEnum.Error}, {station.state, group.state})
        circuit.state = stateEnum.Ok
        ' The group reports Ok only after both children are Ok, and its Img must then be the very
        ' okImage instance.
        Assert.Equal(stateEnum.Ok, group.state)
        Assert.Same(group.okImage, group.Img)
    End Sub

    <Fact>
    Public Sub RemovedAndClearedItemsLoseTheirOwner()
        Dim first As New DataItem()
        Dim second As New DataItem()
        Dim items As New DataItemCollection() From {first, second}
        ' Adding to the collection sets each item's Owner, and both Remove and Clear must reset it
        ' to Nothing.
        Assert.Same(items, first.Owner)
        items.Remove(first)
        Assert.Null(first.Owner)
        items.Clear()
        Assert.Null(second.Owner)
    End Sub

End Class
