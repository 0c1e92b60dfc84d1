''' <summary>
''' Tests the customer repository against an Effort transient store. xUnit creates a new class
''' instance for each test, so each test gets its own repository over an empty in-memory store.
''' Customers are seeded through SaveCustomer and checked through GetCustomer and GetCustomers.
''' Tests that update or delete first pass the stored customer through the serializer, then change
''' it and save it back, so SaveCustomer must act on the tracked state that travels with the graph.
''' The text-ID overloads of DeleteCustomer and UpdateCustomer are checked for both their success
''' and their failure results.
''' </summary>
Public Class CustomerRepositoryTests

    Private ReadOnly _repository As New CustomerRepository(Effort.EntityConnectionFactory.CreateTransient(AdventureWorksLT_DataEntities.SettingsConnectionString))

    ''' <summary>
    ''' Saves one customer, optionally with one Home address link, asserts that the save succeeded,
    ''' and returns the same object so callers can read its newly assigned CustomerID.
    ''' </summary>
    Private Function Store(ByVal firstName As String, Optional ByVal addressLine As String = Nothing) As Customer
        Dim customer As New Customer() With {.FirstName = firstName, .LastName = "Lee"}
        If addressLine IsNot Nothing Then
            customer.CustomerAddresses.Add(New CustomerAddress() With {.AddressType = "Home",
                .Address = New Address() With {.AddressLine1 = addressLine, .City = "Oslo", .StateProvince = "Oslo", .CountryRegion = "Norway", .PostalCode = "0150"}})
        End If
        Assert.True(_repository.SaveCustomer(customer).Success)
        Return customer
    End Function

    ' What a service's caller sends back: the stored customer, read through the serializer.
    Private Function Fetch(ByVal custID As Integer) As Customer
        ' The copy's tracker stays enabled after the round trip, so later edits to it are recorded
        ' as changes.
        Return SerializationTests.RoundTrip(_repository.GetCustomer(custID))
    End Function

    <Fact>
    Public Sub GetCustomersAndGetCustomerReadTheStore()
        Dim ann As Customer = Store("Ann")
        Store("Bob")

        ' The names are sorted before comparing, because the test does not rely on the order that
        ' GetCustomers returns.
        Assert.Equal({"Ann", "Bob"}, _repository.GetCustomers().Select(Function(c) c.FirstName).OrderBy(Function(n) n).ToArray())
        Assert.Equal("Ann", _repository.GetCustomer(ann.CustomerID).FirstName)
        ' An ID with no stored customer gives Nothing rather than an exception.
        Assert.Null(_repository.GetCustomer(ann.CustomerID + 100))
    End Sub

    <Fact>
    Public Sub SaveCustomerInsertsANewCustomerWithItsLinks()
        Dim customer As Customer = Store("Ann", "1 Main St")

        Dim stored As Customer = _repository.GetCustomer(customer.CustomerID)
        ' The generated key must be written back onto the object that was passed to SaveCustomer.
        Assert.NotEqual(0, customer.CustomerID)
        Assert.Equal(customer.CustomerID, stored.CustomerAddresses.Single().CustomerID)
        Assert.NotEqual(0, stored.CustomerAddresses.Single().AddressID)
    End Sub

    <Fact>
    Public Sub SaveCustomerUpdatesAModifiedCustomer()
        ' Fetching first makes the phone edit arrive as a tracked modification, as a caller's edit
        ' would.
        Dim customer As Customer = Fetch(Store("Ann", "1 Main St").CustomerID)
        customer.Phone = "555-0100"

        Assert.True(_repository.SaveCustomer(customer).Success)

        Dim stored As Customer = _repository.GetCustomer(customer.CustomerID)
        Assert.Equal("555-0100", stored.Phone)
        ' The address link that was not touched must survive the update.
        Assert.Single(stored.CustomerAddresses)
    End Sub

    <Fact>
    Public Sub SaveCustomerDeletesRemovedLinks()
        Dim customer As Customer = Fetch(Store("Ann", "1 Main St").CustomerID)
        ' The tracker records this removal, and SaveCustomer is expected to delete the link row.
        customer.CustomerAddresses.Remove(customer.CustomerAddresses.Single())

        Assert.True(_repository.SaveCustomer(customer).Success)

        Assert.Empty(_repository.GetCustomer(customer.CustomerID).CustomerAddresses)
    End Sub

    <Fact>
    Public Sub SaveCustomerDeletesADeletedCustomerWithItsLinks()
        Dim customer As Customer = Fetch(Store("Ann", "1 Main St").CustomerID)
        ' Store gave this customer an address link, so the delete succeeds only if that link is
        ' removed along with the customer.
        customer.MarkAsDeleted()

        Assert.True(_repository.SaveCustomer(customer).Success)

        Assert.Null(_repository.GetCustomer(customer.CustomerID))
    End Sub

    <Fact>
    Public Sub DeleteCustomerDeletesOrSaysWhyNot()
        Dim ann As Customer = Store("Ann")
        Dim linked As Customer = Store("Bob", "1 Main St")

        Assert.True(_repository.DeleteCustomer(ann.CustomerID).Success)
        Assert.Null(_repository.GetCustomer(ann.CustomerID))

        ' Deleting the same ID a second time fails with a message that contains "No customer".
        Dim unknown = _repository.DeleteCustomer(ann.CustomerID)
        Assert.False(unknown.Success)
        Assert.Contains("No customer", unknown.Message)

        ' Bob still has an address link, so the store refuses the delete, the message contains
        ' "refused", and the customer remains.
        Dim refused = _repository.DeleteCustomer(linked.CustomerID)
        Assert.False(refused.Success)
        Assert.Contains("refused", refused.Message)
        Assert.NotNull(_repository.GetCustomer(linked.CustomerID))
    End Sub

    <Fact>
    Public Sub DeleteCustomerTakesTheIDAsText()
        Dim ann As Customer = Store("Ann")

        ' Text that is not a number gives a failed result rather than an exception.
        Assert.False(_repository.DeleteCustomer("abc").Success)
        Assert.True(_repository.DeleteCustomer(ann.CustomerID.ToString()).Success)
        Assert.Empty(_repository.GetCustomers())
    End Sub

    <Fact>
    Public Sub UpdateCustomerSetsTheFieldsOrSaysWhyNot()
        Dim ann As Customer = Store("Ann")

        Assert.True(_repository.UpdateCustomer(ann.CustomerID.ToString(), "Anna", "Berg", "Contoso", "anna@example.com", "555-0100").Success)
        Dim stored As Customer = _repository.GetCustomer(ann.CustomerID)
        Assert.Equal({"Anna", "Berg", "Contoso", "anna@example.com", "555-0100"}, {stored.FirstName, stored.LastName, stored.CompanyName, stored.EmailAddress, stored.Phone})

        ' A non-numeric ID and a numeric ID with no stored customer both give a failed result.
        Assert.False(_repository.UpdateCustomer("x1", "A", "B", Nothing, Nothing, Nothing).Success)
        Assert.False(_repository.UpdateCustomer((ann.CustomerID + 100).ToString(), "A", "B", Nothing, Nothing, Nothing).Success)
    End Sub

End Class
