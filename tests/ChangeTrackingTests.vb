''' <summary>
''' Checks the state rules the entities share: scalar edits on a tracked entity give Modified, and
''' key changes are refused unless the entity is untracked or Added. Foreign-key and reference
''' originals are recorded only while tracked and only once. It also checks that collection
''' additions and removals are recorded and cancel out, how MarkAsDeleted and MarkAsUnchanged set
''' state, and that a tracked entity's collection cannot be replaced.
''' </summary>
Public Class ChangeTrackingTests

    <Fact>
    Public Sub TrackedEditMarksModifiedAndKeyChangeIsRefused()
        Dim customer As New Customer() With {.CustomerID = 7}
        customer.ChangeTracker.State = ObjectState.Unchanged
        ' The state is set to Unchanged before tracking starts, so the Added default does not
        ' relax the key rule.
        customer.StartTracking()

        customer.FirstName = "Ann"

        Assert.Equal(ObjectState.Modified, customer.ChangeTracker.State)
        Assert.Throws(Of InvalidOperationException)(Sub() customer.CustomerID = 8)
        Assert.Equal(7, customer.CustomerID)
    End Sub

    <Fact>
    Public Sub AddedEntityKeepsItsStateAndMayChangeItsKey()
        Dim address As New Address()
        ' A new entity starts Added, so under tracking it may still change its key, and its edit
        ' keeps it Added.
        address.StartTracking()

        address.AddressID = 3
        address.City = "Oslo"

        Assert.Equal(ObjectState.Added, address.ChangeTracker.State)
        Assert.Equal(3, address.AddressID)
    End Sub

    <Fact>
    Public Sub ForeignKeyOriginalIsRecordedOnceAndOnlyWhileTracked()
        Dim order As New SalesOrderHeader() With {.CustomerID = 1}
        Assert.Empty(order.ChangeTracker.OriginalValues)

        order.MarkAsUnchanged()
        order.CustomerID = 2
        ' Only the value before the first tracked edit, 1, is kept as the original.
        order.CustomerID = 3

        Assert.Equal(1, order.ChangeTracker.OriginalValues("CustomerID"))
        Assert.Equal(ObjectState.Modified, order.ChangeTracker.State)
    End Sub

    <Fact>
    Public Sub ChangedReferenceRecordsItsOriginalUntilSetBack()
        Dim first As New Customer() With {.CustomerID = 1}
        Dim second As New Customer() With {.CustomerID = 2}
        Dim order As New SalesOrderHeader() With {.Customer = first}
        order.MarkAsUnchanged()

        order.Customer = second
        Assert.Same(first, order.ChangeTracker.OriginalValues("Customer"))
        Assert.True(second.ChangeTracker.ChangeTrackingEnabled)

        order.Customer = first
        Assert.False(order.ChangeTracker.OriginalValues.ContainsKey("Customer"))
    End Sub

    <Fact>
    Public Sub CollectionAdditionsAndRemovalsAreRecordedAndCancelEachOther()
        Dim customer As New Customer()
        customer.MarkAsUnchanged()
        Dim link As New CustomerAddress()
        Dim order As New SalesOrderHeader()

        customer.CustomerAddresses.Add(link)
        customer.SalesOrderHeaders.Add(order)
        ' Adding and then removing the order cancels out, leaving neither an addition nor a
        ' removal entry.
        customer.SalesOrderHeaders.Remove(order)

        Assert.Equal({link}, customer.ChangeTracker.ObjectsAddedToCollectionProperties("CustomerAddresses").ToArray())
        Assert.Empty(customer.ChangeTracker.ObjectsAddedToCollectionProperties("SalesOrderHeaders"))
        Assert.False(customer.ChangeTracker.ObjectsRemovedFromCollectionProperties.ContainsKey("SalesOrderHeaders"))
        Assert.True(link.ChangeTracker.ChangeTrackingEnabled)
    End Sub

    <Fact>
    Public Sub MarkAsDeletedAndMarkAsUnchanged()
        Dim category As New ProductCategory() With {.ParentProductCategoryID = 4}
        category.MarkAsUnchanged()
        category.ParentProductCategoryID = 5

        category.MarkAsDeleted()
        ' An edit after deletion leaves the state Deleted.
        category.Name = "Bikes"
        Assert.Equal(ObjectState.Deleted, category.ChangeTracker.State)

        category.MarkAsUnchanged()
        Assert.Equal(ObjectState.Unchanged, category.ChangeTracker.State)
        ' MarkAsUnchanged drops the original recorded for ParentProductCategoryID and keeps
        ' tracking on.
        Assert.Empty(category.ChangeTracker.OriginalValues)
        Assert.True(category.ChangeTracker.ChangeTrackingEnabled)
    End Sub

    <Fact>
    Public Sub CollectionCannotBeReplacedWhileTracked()
        Dim order As New SalesOrderHeader()
        order.StartTracking()
        Assert.Throws(Of InvalidOperationException)(Sub() order.SalesOrderDetails = New TrackableCollection(Of SalesOrderDetail)())
    End Sub

End Class
