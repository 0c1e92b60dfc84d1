Imports System.IO
Imports System.Runtime.Serialization

Public Class SerializationTests

    ''' <summary>
    ''' Writes the graph to memory with a DataContractSerializer built for the static type T and
    ''' reads it back, so the result is a separate copy made only from what the data contract
    ''' carries.
    ''' </summary>
    Friend Shared Function RoundTrip(Of T)(ByVal graph As T) As T
        Dim serializer As New DataContractSerializer(GetType(T))
        Using stream As New MemoryStream()
            serializer.WriteObject(stream, graph)
            ' WriteObject leaves the stream at its end, so ReadObject would find nothing to read
            ' without this rewind.
            stream.Position = 0
            Return DirectCast(serializer.ReadObject(stream), T)
        End Using
    End Function

    <Fact>
    Public Sub TrackedGraphSurvivesWithStateOriginalsAndCollectionRecords()
        Dim customer As New Customer() With {.CustomerID = 1, .FirstName = "Ann"}
        Dim kept As New CustomerAddress() With {.Customer = customer, .AddressID = 2}
        Dim removed As New CustomerAddress() With {.Customer = customer, .AddressID = 3}
        Dim order As New SalesOrderHeader() With {.SalesOrderID = 4, .Customer = customer}
        ' Each entity gets an Unchanged baseline, so the edits below are recorded as changes
        ' against it.
        For Each entity As IObjectWithChangeTracker In {customer, kept, removed, order}
            entity.MarkAsUnchanged()
        Next
        customer.FirstName = "Anna"
        customer.CustomerAddresses.Remove(removed)
        ' Changing the order's CustomerID from 1 to 9 separates the order from the customer. The
        ' test expects the customer's tracker to list the order among its SalesOrderHeaders
        ' removals, with the original CustomerID 1 and the original Customer reference.
        order.CustomerID = 9

        Dim copy As Customer = RoundTrip(customer)

        Assert.Equal("Anna", copy.FirstName)
        Assert.Equal(ObjectState.Modified, copy.ChangeTracker.State)
        Assert.True(copy.ChangeTracker.ChangeTrackingEnabled)
        ' The removed link now exists only inside the customer's tracker record, and it must come
        ' back marked Deleted.
        Dim copyOfRemoved = DirectCast(copy.ChangeTracker.ObjectsRemovedFromCollectionProperties("CustomerAddresses").Single(), CustomerAddress)
        Assert.Equal(3, copyOfRemoved.AddressID)
        Assert.Equal(ObjectState.Deleted, copyOfRemoved.ChangeTracker.State)
        Dim copyOfKept As CustomerAddress = copy.CustomerAddresses.Single()
        Assert.Same(copy, copyOfKept.Customer)
        Assert.True(copyOfKept.ChangeTracker.ChangeTrackingEnabled)
        Dim copyOfOrder As SalesOrderHeader = DirectCast(copyOfKept.Customer.ChangeTracker.ObjectsRemovedFromCollectionProperties("SalesOrderHeaders").Single(), SalesOrderHeader)
        Assert.Equal(1, copyOfOrder.ChangeTracker.OriginalValues("CustomerID"))
        Assert.Same(copy, copyOfOrder.ChangeTracker.OriginalValues("Customer"))
        ' Setting the key on the tracked copy is expected to throw InvalidOperationException.
        Assert.Throws(Of InvalidOperationException)(Sub() copy.CustomerID = 5)
    End Sub

    <Fact>
    Public Sub CategoryWithParentAndChildSurvives()
        Dim parent As New ProductCategory() With {.ProductCategoryID = 1}
        Dim category As New ProductCategory() With {.ProductCategoryID = 2, .ProductCategory2 = parent}
        category.ProductCategory1.Add(New ProductCategory() With {.ProductCategoryID = 3})

        Dim copy As ProductCategory = RoundTrip(category)

        ' Both directions of the self-reference must lead back to the same copied objects, which
        ' requires the serializer to keep shared references instead of duplicating them.
        Assert.Same(copy, copy.ProductCategory2.ProductCategory1.Single())
        Assert.Same(copy, copy.ProductCategory1.Single().ProductCategory2)
        ' ParentProductCategoryID was never set on the child, yet it must read 2, taken from its
        ' link to category.
        Assert.Equal(2, copy.ProductCategory1.Single().ParentProductCategoryID)
    End Sub

    <Fact>
    Public Sub UnchangedEntityArrivesUnchanged()
        Dim address As New Address() With {.AddressID = 1, .City = "Oslo"}
        address.MarkAsUnchanged()

        Dim copy As Address = RoundTrip(address)

        Assert.Equal("Oslo", copy.City)
        Assert.Equal(ObjectState.Unchanged, copy.ChangeTracker.State)
        ' Tracking is active on the copy, so a single edit moves it from Unchanged to Modified.
        copy.City = "Bergen"
        Assert.Equal(ObjectState.Modified, copy.ChangeTracker.State)
    End Sub

End Class
