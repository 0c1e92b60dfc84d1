''' <summary>
''' Checks two helpers. TrackableCollection drops items it already holds and clears by removing
''' items one at a time, while EqualityComparer.BinaryEquals compares byte arrays by their content.
''' </summary>
Public Class TrackableCollectionTests

    <Fact>
    Public Sub IgnoresDuplicatesAndClearsItemByItem()
        Dim items As New TrackableCollection(Of String)()
        items.Add("a")
        items.Add("a")
        ' Inserting a new item at index 0 still works; only the second "a" was dropped.
        items.Insert(0, "b")
        Assert.Equal({"b", "a"}, items.ToArray())

        Dim removed As New List(Of Object)()
        AddHandler items.CollectionChanged,
            Sub(sender, e)
                Assert.Equal(Specialized.NotifyCollectionChangedAction.Remove, e.Action)
                removed.AddRange(e.OldItems.Cast(Of Object)())
            End Sub
        ' Clear raises one Remove event for each item, in list order, so the handler sees every
        ' item that leaves.
        items.Clear()
        Assert.Empty(items)
        Assert.Equal({"b", "a"}, removed.ToArray())
    End Sub

    <Fact>
    Public Sub BinaryEqualsComparesByteArraysByContent()
        Assert.True(EqualityComparer.BinaryEquals(New Byte() {1, 2}, New Byte() {1, 2}))
        Assert.False(EqualityComparer.BinaryEquals(New Byte() {1, 2}, New Byte() {1, 3}))
        Assert.False(EqualityComparer.BinaryEquals(New Byte() {1, 2}, New Byte() {1}))
        Assert.False(EqualityComparer.BinaryEquals(New Byte() {1}, Nothing))
        ' Two equal strings are not byte arrays, so BinaryEquals returns false for them.
        Assert.False(EqualityComparer.BinaryEquals("a", New String("a"c, 1)))
    End Sub

End Class
