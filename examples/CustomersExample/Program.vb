''' <summary>
''' Calls each ICustomerRepository operation on an in-memory store that Effort builds from the
''' model and the named connection in App.config, and prints what comes back.
''' </summary>
Module Program

    Sub Main()
        ' CreateTransient gives a new in-memory database that starts empty, so the IDs printed
        ' come only from this run's inserts.
        Dim connection = Effort.EntityConnectionFactory.CreateTransient(AdventureWorksLT_DataEntities.SettingsConnectionString)
        ' Every repository call opens its own context over this one connection, so later reads see
        ' the earlier writes.
        Dim repository As ICustomerRepository = New CustomerRepository(connection)

        Dim ann As New Customer() With {.FirstName = "Ann", .LastName = "Lee", .CompanyName = "Contoso"}
        Dim bob As New Customer() With {.FirstName = "Bob", .LastName = "Berg"}
        Print("SaveCustomer(Ann)", repository.SaveCustomer(ann))
        Print("SaveCustomer(Bob)", repository.SaveCustomer(bob))
        List(repository)

        ' The ID used here is whatever SaveCustomer left in ann.CustomerID. UpdateCustomer takes
        ' it as a string and parses it back to an integer.
        Print("UpdateCustomer(" & ann.CustomerID & ")", repository.UpdateCustomer(ann.CustomerID.ToString(), "Anna", "Lee", "Contoso", "anna@example.com", "555-0100"))
        Dim stored As Customer = repository.GetCustomer(ann.CustomerID)
        Console.WriteLine("GetCustomer({0}): {1} {2}, {3}, {4}, {5}", stored.CustomerID, stored.FirstName, stored.LastName, stored.CompanyName, stored.EmailAddress, stored.Phone)

        Print("DeleteCustomer(""" & bob.CustomerID & """)", repository.DeleteCustomer(bob.CustomerID.ToString()))
        ' "abc" fails Integer.TryParse, so this prints a failure without touching the store.
        Print("DeleteCustomer(""abc"")", repository.DeleteCustomer("abc"))
        List(repository)
    End Sub

    Private Sub Print(ByVal operation As String, ByVal status As OperationStatus)
        ' Message is read only for a failure, because Succeeded leaves it Nothing.
        Console.WriteLine("{0}: {1}", operation, If(status.Success, "succeeded", "failed: " & status.Message))
    End Sub

    Private Sub List(ByVal repository As ICustomerRepository)
        Console.WriteLine("GetCustomers:")
        For Each customer As Customer In repository.GetCustomers()
            Console.WriteLine("  {0}: {1} {2}", customer.CustomerID, customer.FirstName, customer.LastName)
        Next
    End Sub

End Module
