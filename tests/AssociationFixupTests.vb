''' <summary>
''' Checks, on untracked objects built with initializers, that each relationship stays in step from
''' both ends. Setting a reference must put the dependent into the principal's collection and copy
''' the principal's key, and adding to a collection must set the reference and key. Moving,
''' re-keying or clearing a reference must update both sides. The last test tracks a dependent and
''' expects it to accept only a principal whose key matches.
''' </summary>
Public Class AssociationFixupTests

    <Fact>
    Public Sub SettingAReferenceFillsTheCollectionAndTheForeignKey()
        Dim customer As New Customer() With {.CustomerID = 5}
        Dim billTo As New Address() With {.AddressID = 6}
        Dim order As New SalesOrderHeader() With {.Customer = customer, .Address = billTo}
        Dim line As New SalesOrderDetail() With {.SalesOrderHeader = order}
        Dim link As New CustomerAddress() With {.Customer = customer, .Address = billTo}
        Dim parent As New ProductCategory() With {.ProductCategoryID = 9}
        ' The numbered members pair up here: setting ProductCategory2 fills the parent's
        ' ProductCategory1 and copies 9 into ParentProductCategoryID.
        Dim child As New ProductCategory() With {.ProductCategory2 = parent}
        Dim product As New Product() With {.ProductCategory = parent}

        Assert.Equal({order}, customer.SalesOrderHeaders.ToArray())
        Assert.Equal(5, order.CustomerID)
        Assert.Equal({order}, billTo.SalesOrderHeaders.ToArray())
        Assert.Equal(6, order.BillToAddressID)
        Assert.Equal({line}, order.SalesOrderDetails.ToArray())
        Assert.Equal({link}, customer.CustomerAddresses.ToArray())
        Assert.Equal({link}, billTo.CustomerAddresses.ToArray())
        ' The link takes one key from each principal: 5 from the customer and 6 from the address.
        Assert.Equal(New Integer() {5, 6}, {link.CustomerID, link.AddressID})
        Assert.Equal({child}, parent.ProductCategory1.ToArray())
        Assert.Equal(9, child.ParentProductCategoryID)
        Assert.Equal({product}, parent.Products.ToArray())
        Assert.Equal(9, product.ProductCategoryID)
    End Sub

    <Fact>
    Public Sub AddingToACollectionSetsTheReference()
        Dim shipTo As New Address() With {.AddressID = 2}
        Dim order As New SalesOrderHeader() With {.SalesOrderID = 3}
        ' SalesOrderHeaders1 pairs with Address1 and ShipToAddressID, while the unnumbered pair
        ' above uses Address and BillToAddressID.
        shipTo.SalesOrderHeaders1.Add(order)
        Dim customer As New Customer()
        customer.SalesOrderHeaders.Add(order)
        Dim parent As New ProductCategory() With {.ProductCategoryID = 4}
        Dim child As New ProductCategory()
        parent.ProductCategory1.Add(child)
        Dim description As New ProductDescription() With {.ProductDescriptionID = 7}
        Dim model As New ProductModel() With {.ProductModelID = 8}
        Dim link As New ProductModelProductDescription()
        description.ProductModelProductDescriptions.Add(link)
        ' The same link joins two collections; each fixup sets its own reference and key, giving 7
        ' and 8.
        model.ProductModelProductDescriptions.Add(link)

        Assert.Same(shipTo, order.Address1)
        Assert.Equal(2, order.ShipToAddressID)
        Assert.Same(customer, order.Customer)
        Assert.Same(parent, child.ProductCategory2)
        Assert.Equal(4, child.ParentProductCategoryID)
        Assert.Same(description, link.ProductDescription)
        Assert.Same(model, link.ProductModel)
        Assert.Equal(New Integer() {7, 8}, {link.ProductDescriptionID, link.ProductModelID})
    End Sub

    <Fact>
    Public Sub MovingOrClearingAReferenceUpdatesBothSides()
        Dim first As New ProductCategory() With {.ProductCategoryID = 1}
        Dim second As New ProductCategory() With {.ProductCategoryID = 2}
        Dim product As New Product() With {.ProductCategory = first}

        product.ProductCategory = second
        Assert.Empty(first.Products)
        Assert.Equal({product}, second.Products.ToArray())

        ' A foreign key that no longer matches the referenced category is expected to detach it,
        ' as SalesOrderDetail does for its order.
        product.ProductCategoryID = 3
        Assert.Null(product.ProductCategory)
        Assert.Empty(second.Products)

        Dim order As New SalesOrderHeader() With {.Address = New Address() With {.AddressID = 4}}
        order.Address = Nothing
        Assert.Null(order.BillToAddressID)
    End Sub

    <Fact>
    Public Sub TrackedDependentRefusesAnotherPrincipal()
        Dim link As New CustomerAddress() With {.CustomerID = 1, .AddressID = 2}
        ' MarkAsUnchanged is expected to leave the link tracked and not Added, so the identifying
        ' rule applies: customer 3 is refused, while customer 1 matches CustomerID and is
        ' accepted.
        link.MarkAsUnchanged()

        Assert.Throws(Of InvalidOperationException)(Sub() link.Customer = New Customer() With {.CustomerID = 3})
        link.Customer = New Customer() With {.CustomerID = 1}
        Assert.Equal(1, link.CustomerID)
    End Sub

End Class
