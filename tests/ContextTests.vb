''' <summary>
''' Exercises the entity context against an in-memory Effort store. Each test builds a transient
''' connection from the context's settings connection string, writes through one context and reads
''' back through a second context on the same connection, so the assertions see stored rows rather
''' than objects the first context already holds. Together the tests cover inserting a related graph
''' from a few roots, the tracking state and reference keys of loaded entities, and a foreign-key
''' failure that leaves nothing stored.
''' </summary>
Public Class ContextTests

    <Fact>
    Public Sub StoredGraphReadsBackFromEveryEntitySet()
        ' Both contexts below are given this one connection object, which is how the second
        ' context sees the rows the first one saved.
        Dim connection = Effort.EntityConnectionFactory.CreateTransient(AdventureWorksLT_DataEntities.SettingsConnectionString)
        Using context As New AdventureWorksLT_DataEntities(connection)
            Dim customer As New Customer() With {.FirstName = "Ann", .LastName = "Lee"}
            Dim address As New Address() With {.AddressLine1 = "1 Main St", .City = "Oslo", .StateProvince = "Oslo", .CountryRegion = "Norway", .PostalCode = "0150"}
            Dim link As New CustomerAddress() With {.Customer = customer, .Address = address, .AddressType = "Main Office"}
            Dim order As New SalesOrderHeader() With {.Customer = customer, .Address = address, .SalesOrderNumber = "SO1", .ShipMethod = "CARGO"}
            Dim line As New SalesOrderDetail() With {.SalesOrderHeader = order}
            Dim parent As New ProductCategory() With {.Name = "Bikes"}
            Dim child As New ProductCategory() With {.Name = "Road Bikes", .ProductCategory2 = parent}
            Dim product As New Product() With {.ProductCategory = child}
            Dim model As New ProductModel()
            Dim description As New ProductDescription() With {.Description = "Light"}
            Dim modelLink As New ProductModelProductDescription() With {.ProductModel = model, .ProductDescription = description, .Culture = "en"}
            ' Only three objects are added; every other object must reach the store through the
            ' navigation properties set above, for example the address through the link and the
            ' order, the detail line through its header, and the product through the child
            ' category.
            context.Customers.AddObject(customer)
            context.ProductCategories.AddObject(parent)
            context.ProductModels.AddObject(model)
            ' A single SaveChanges writes the whole graph, so parent rows must get their keys
            ' before the rows that refer to them.
            context.SaveChanges()
        End Using

        ' A fresh context holds no objects yet, so each query below reads from the store.
        Using context As New AdventureWorksLT_DataEntities(connection)
            Assert.Equal("Ann", context.Customers.Single().FirstName)
            Assert.Equal("Oslo", context.Addresses.Single().City)
            Assert.Equal("Main Office", context.CustomerAddresses.Single().AddressType)
            Assert.Equal("SO1", context.SalesOrderHeaders.Single().SalesOrderNumber)
            ' The detail line was given no field values, so only its row count is checked.
            Assert.Equal(1, context.SalesOrderDetails.Count())
            ' The child category was never added directly and is expected to be stored through its
            ' ProductCategory2 link to the added parent.
            Assert.Equal({"Bikes", "Road Bikes"}, context.ProductCategories.OrderBy(Function(c) c.Name).Select(Function(c) c.Name).ToArray())
            Assert.NotNull(context.Products.Single().ProductCategoryID)
            Assert.Equal(1, context.ProductModels.Count())
            Assert.Equal("Light", context.ProductDescriptions.Single().Description)
            ' Culture comes back as "en" padded with four spaces to six characters, so a
            ' comparison with plain "en" would fail.
            Assert.Equal("en    ", context.ProductModelProductDescriptions.Single().Culture)
        End Using
    End Sub

    <Fact>
    Public Sub LoadedEntitiesAreUnchangedUntrackedAndKeepTheirReferenceKeys()
        Dim connection = Effort.EntityConnectionFactory.CreateTransient(AdventureWorksLT_DataEntities.SettingsConnectionString)
        Using context As New AdventureWorksLT_DataEntities(connection)
            Dim link As New CustomerAddress() With {.AddressType = "Home",
                .Customer = New Customer() With {.FirstName = "Ann", .LastName = "Lee"},
                .Address = New Address() With {.AddressLine1 = "1 Main St", .City = "Oslo", .StateProvince = "Oslo", .CountryRegion = "Norway", .PostalCode = "0150"}}
            context.CustomerAddresses.AddObject(link)
            context.SaveChanges()
        End Using

        Using context As New AdventureWorksLT_DataEntities(connection)
            ' Include loads both ends of the link in the same query, so its Customer and Address
            ' properties are already filled.
            Dim link As CustomerAddress = context.CustomerAddresses.Include("Customer").Include("Address").Single()

            ' Entities created by a query are expected to be Unchanged and to have change tracking
            ' switched off; the loop checks the link and both of its ends.
            For Each entity As IObjectWithChangeTracker In {link, link.Customer, link.Address}
                Assert.Equal(ObjectState.Unchanged, entity.ChangeTracker.State)
                Assert.False(entity.ChangeTracker.ChangeTrackingEnabled)
            Next
            ' The very same link object must appear in each end's CustomerAddresses collection,
            ' not a copy of it.
            Assert.Same(link, link.Customer.CustomerAddresses.Single())
            Assert.Same(link, link.Address.CustomerAddresses.Single())
            ' ReferenceKeyValues is keyed by the association's full name, and each entry's single
            ' key value must match the link's foreign-key property.
            Dim keys = link.ChangeTracker.ReferenceKeyValues
            Assert.Equal(link.CustomerID, keys("AdventureWorksLTModel.FK_CustomerAddress_Customer_CustomerID").EntityKeyValues.Single().Value)
            Assert.Equal(link.AddressID, keys("AdventureWorksLTModel.FK_CustomerAddress_Address_AddressID").EntityKeyValues.Single().Value)
        End Using
    End Sub

    <Fact>
    Public Sub StoreRefusesAForeignKeyToAMissingRow()
        Dim connection = Effort.EntityConnectionFactory.CreateTransient(AdventureWorksLT_DataEntities.SettingsConnectionString)
        Using context As New AdventureWorksLT_DataEntities(connection)
            ' No customer with ID 999 exists and no Customer object is attached, so this insert
            ' breaks the foreign key.
            context.SalesOrderHeaders.AddObject(New SalesOrderHeader() With {.CustomerID = 999, .SalesOrderNumber = "SO2", .ShipMethod = "CARGO"})

            ' The store enforces the constraint, and SaveChanges reports it as an UpdateException.
            Assert.Throws(Of System.Data.Entity.Core.UpdateException)(Sub() context.SaveChanges())
        End Using
        ' A second context shows that the failed save left no header row behind.
        Using context As New AdventureWorksLT_DataEntities(connection)
            Assert.Empty(context.SalesOrderHeaders)
        End Using
    End Sub

End Class
