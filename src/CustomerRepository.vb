Imports CustomersService.Model.Entities

''' <summary>
''' ICustomerRepository over AdventureWorksLT_DataEntities. Each call uses a context of its own on
''' the connection that the caller gives, which points the repository at a store.
''' </summary>
Public Class CustomerRepository
    Implements ICustomerRepository

    ''' <summary>
    ''' The connection is owned by the caller, and the repository only holds it. Each context below
    ''' runs over it, so every call reaches the same store.
    ''' </summary>
    Private ReadOnly _connection As EntityConnection

    Public Sub New(ByVal connection As EntityConnection)
        _connection = connection
    End Sub

    ''' <summary>
    ''' ToList runs the query before the context is disposed. The customers come back without their
    ''' addresses or orders loaded.
    ''' </summary>
    Public Function GetCustomers() As List(Of Customer) Implements ICustomerRepository.GetCustomers
        Using context As New AdventureWorksLT_DataEntities(_connection)
            Return context.Customers.ToList()
        End Using
    End Function

    ''' <summary>
    ''' The customer comes with its address links, so a caller can remove them and save it back.
    ''' </summary>
    Public Function GetCustomer(ByVal custID As Integer) As Customer Implements ICustomerRepository.GetCustomer
        Using context As New AdventureWorksLT_DataEntities(_connection)
            ' Include loads the addresses in the same query. SingleOrDefault returns Nothing when
            ' no customer has the ID.
            Return context.Customers.Include("CustomerAddresses").SingleOrDefault(Function(c) c.CustomerID = custID)
        End Using
    End Function

    ''' <summary>
    ''' ApplyChanges turns the tracker states in the customer's graph into context states, and
    ''' answering Nothing lets Write save them. Example: a new customer whose tracker is still Added
    ''' gets inserted.
    ''' </summary>
    Public Function SaveCustomer(ByVal customer As Customer) As OperationStatus Implements ICustomerRepository.SaveCustomer
        Return Write(Function(context)
                         context.Customers.ApplyChanges(customer)
                         Return Nothing
                     End Function)
    End Function

    ''' <summary>
    ''' The customer is loaded and deleted in one context. An unknown ID answers with a failure, so
    ''' Write skips SaveChanges.
    ''' </summary>
    Public Function DeleteCustomer(ByVal custID As Integer) As OperationStatus Implements ICustomerRepository.DeleteCustomer
        Return Write(Function(context)
                         Dim customer As Customer = context.Customers.SingleOrDefault(Function(c) c.CustomerID = custID)
                         If customer Is Nothing Then
                             Return UnknownCustomer(custID)
                         End If
                         context.Customers.DeleteObject(customer)
                         Return Nothing
                     End Function)
    End Function

    ''' <summary>
    ''' Example: "12" goes on as 12, while "abc" fails the parse and returns before any context
    ''' opens. A parsed ID that matches no customer still fails, through UnknownCustomer.
    ''' </summary>
    Public Function DeleteCustomer(ByVal custID As String) As OperationStatus Implements ICustomerRepository.DeleteCustomer
        Dim id As Integer
        If Not Integer.TryParse(custID, id) Then
            Return NotAnID(custID)
        End If
        Return DeleteCustomer(id)
    End Function

    ''' <summary>
    ''' Every field is overwritten, even with Nothing, on the customer that this context loaded.
    ''' SaveChanges in Write then writes the new values.
    ''' </summary>
    Public Function UpdateCustomer(ByVal customerID As String, ByVal firstName As String, ByVal lastName As String, ByVal company As String, ByVal email As String, ByVal phone As String) As OperationStatus Implements ICustomerRepository.UpdateCustomer
        Dim id As Integer
        If Not Integer.TryParse(customerID, id) Then
            Return NotAnID(customerID)
        End If
        Return Write(Function(context)
                         Dim customer As Customer = context.Customers.SingleOrDefault(Function(c) c.CustomerID = id)
                         If customer Is Nothing Then
                             Return UnknownCustomer(id)
                         End If
                         customer.FirstName = firstName
                         customer.LastName = lastName
                         customer.CompanyName = company
                         customer.EmailAddress = email
                         customer.Phone = phone
                         Return Nothing
                     End Function)
    End Function

    ''' <summary>
    ''' Runs the change in a new context and saves it, unless it answers with a failure itself. A
    ''' change that the store refuses, or any other error, comes back as a failure with its reason.
    ''' </summary>
    Private Function Write(ByVal change As Func(Of AdventureWorksLT_DataEntities, OperationStatus)) As OperationStatus
        ' The context is disposed on every path out of the Using, whether that is an early
        ' failure, a save or an exception.
        Try
            Using context As New AdventureWorksLT_DataEntities(_connection)
                ' The change answers Nothing to go on to the save, or a status that is returned as
                ' it is.
                Dim failure As OperationStatus = change(context)
                If failure IsNot Nothing Then
                    Return failure
                End If
                context.SaveChanges()
                Return OperationStatus.Succeeded()
            End Using
        Catch ex As System.Data.Entity.Core.UpdateException
            Return OperationStatus.Failed("The store refused the change, as other rows still point at it or it points at a row that is not there: " & ex.GetBaseException().Message)
        Catch ex As Exception
            ' Anything else thrown by the change or by saving, such as a failed query, becomes a
            ' plain failure.
            Return OperationStatus.Failed(ex.GetBaseException().Message)
        End Try
    End Function

    Private Shared Function UnknownCustomer(ByVal custID As Integer) As OperationStatus
        ' Example: UnknownCustomer(7) gives "No customer has the ID 7."
        Return OperationStatus.Failed("No customer has the ID " & custID & ".")
    End Function

    Private Shared Function NotAnID(ByVal custID As String) As OperationStatus
        Return OperationStatus.Failed("'" & custID & "' is not a customer ID.")
    End Function

End Class
