''' <summary>
''' Checks that a principal's move to Deleted reaches its dependents, even when nothing was tracked
''' beforehand, and that deletion also empties the principal's collections and clears dependents'
''' references. It also checks that removing an item from a tracked collection marks it deleted
''' unless it is still Added. Finally, an item taken out of a collection must no longer follow its
''' former principal.
''' </summary>
Public Class CascadeDeleteTests

    <Fact>
    Public Sub DeletingAPrincipalDeletesItsDependents()
        Dim address As New Address()
        Dim customer As New Customer()
        Dim addressLink As New CustomerAddress() With {.Address = address}
        ' Two links, each attached to only one principal, so each cascade is seen on its own.
        Dim customerLink As New CustomerAddress() With {.Customer = customer}
        Dim order As New SalesOrderHeader() With {.Customer = customer}
        Dim line As New SalesOrderDetail() With {.SalesOrderHeader = order}
        Dim description As New ProductDescription()
        Dim model As New ProductModel()
        Dim descriptionLink As New ProductModelProductDescription() With {.ProductDescription = description}
        Dim modelLink As New ProductModelProductDescription() With {.ProductModel = model}

        address.MarkAsDeleted()
        customer.MarkAsDeleted()
        order.MarkAsDeleted()
        description.MarkAsDeleted()
        model.MarkAsDeleted()

        For Each dependent As IObjectWithChangeTracker In {addressLink, customerLink, line, descriptionLink, modelLink}
            Assert.Equal(ObjectState.Deleted, dependent.ChangeTracker.State)
        Next
        Assert.Null(addressLink.Address)
        Assert.Empty(customer.CustomerAddresses)
        Assert.Empty(customer.SalesOrderHeaders)
        Assert.Null(order.Customer)
        ' The clearing done on deletion is expected to be recorded as a removal of customerLink
        ' from CustomerAddresses.
        Assert.Equal({customerLink}, customer.ChangeTracker.ObjectsRemovedFromCollectionProperties("CustomerAddresses").ToArray())
    End Sub

    <Fact>
    Public Sub RemovingATrackedLinkDeletesItUnlessItWasAdded()
        Dim customer As New Customer() With {.CustomerID = 1}
        Dim stored As New CustomerAddress() With {.Customer = customer, .AddressID = 2}
        customer.MarkAsUnchanged()
        stored.MarkAsUnchanged()
        Dim added As New CustomerAddress() With {.AddressID = 3}
        customer.CustomerAddresses.Add(added)

        customer.CustomerAddresses.Remove(stored)
        ' Removing added, still in the Added state, leaves it Added and out of the removal record,
        ' while stored goes to Deleted.
        customer.CustomerAddresses.Remove(added)

        Assert.Equal(ObjectState.Deleted, stored.ChangeTracker.State)
        Assert.Equal(ObjectState.Added, added.ChangeTracker.State)
        Assert.Equal({stored}, customer.ChangeTracker.ObjectsRemovedFromCollectionProperties("CustomerAddresses").ToArray())

        Dim order As New SalesOrderHeader()
        Dim line As New SalesOrderDetail() With {.SalesOrderHeader = order}
        order.MarkAsUnchanged()
        line.MarkAsUnchanged()
        order.SalesOrderDetails.Remove(line)
        Assert.Equal(ObjectState.Deleted, line.ChangeTracker.State)
    End Sub

    <Fact>
    Public Sub RemovedLinkNoLongerFollowsItsFormerPrincipal()
        Dim description As New ProductDescription()
        Dim link As New ProductModelProductDescription() With {.ProductDescription = description}
        description.ProductModelProductDescriptions.Remove(link)

        description.MarkAsDeleted()

        ' The link stays in its initial Added state because the removal unhooked it from the
        ' description's tracker.
        Assert.Equal(ObjectState.Added, link.ChangeTracker.State)
    End Sub

End Class
