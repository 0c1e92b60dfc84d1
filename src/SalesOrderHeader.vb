' Defines a serializable order-header entity that tracks its own changes and keeps both sides of
' its links consistent, along with tracking interfaces, state flags and a customer repository
' contract. Scalar setters ignore unchanged values, then call OnPropertyChanged, which moves an
' entity that is neither Added nor Deleted to Modified and raises PropertyChanged. Navigation
' setters swap the reference and pass the old value to a Fixup method. That method moves this
' header between the linked objects' collections, copies the linked key into the matching
' foreign-key property and records the original reference on the ChangeTracker. Foreign-key
' setters work the other way, dropping a linked object whose key no longer matches. While the
' serializer reads the graph, IsDeserializing stops the fixups, and OnDeserializedMethod then
' turns tracking on.
Option Strict Off
Option Explicit On
Option Infer Off

Imports System
Imports System.Collections.Generic
Imports System.Collections.Specialized
Imports System.ComponentModel
Imports System.Runtime.Serialization

''' <summary>
''' The graph is serialized with shared references, so its links may form cycles. The KnownType
''' entries let the linked address, customer and order-line types deserialize through the
''' navigation properties.
''' </summary>
<DataContract(IsReference:=True)>
<KnownType(GetType(Address))>
<KnownType(GetType(SalesOrderDetail))>
<KnownType(GetType(Customer))>
Public Class SalesOrderHeader
    Implements IObjectWithChangeTracker
    Implements INotifyPropertyChanged

#Region "Primitive Properties"

    ''' <summary>
    ''' Part of the key. Once tracking is on, it can change only while the entity is Added, so an
    ''' Unchanged or Modified entity throws instead of taking a new identity. With tracking off, any
    ''' value is accepted.
    ''' </summary>
    <DataMember()>
    Public Property SalesOrderID() As Integer
        Get
            Return _salesOrderID
        End Get
        Set(ByVal value As Integer)
            ' Object.Equals compares the boxed values. Assigning the same number again returns
            ' without raising PropertyChanged or marking the entity Modified.
            If Not Object.Equals(_salesOrderID, value) Then
                If ChangeTracker.ChangeTrackingEnabled Then
                    If ChangeTracker.State <> ObjectState.Added Then
                        Throw New InvalidOperationException("The property 'SalesOrderID' is part of the object's key and cannot be changed. Changes to key properties can only be made when the object is not being tracked or is in the Added state.")
                    End If
                End If
                _salesOrderID = value
                OnPropertyChanged("SalesOrderID")
            End If
        End Set
    End Property
    Private _salesOrderID As Integer

    <DataMember()>
    Public Property RevisionNumber() As Byte
        Get
            Return _revisionNumber
        End Get
        Set(ByVal value As Byte)
            If Not Object.Equals(_revisionNumber, value) Then
                _revisionNumber = value
                OnPropertyChanged("RevisionNumber")
            End If
        End Set
    End Property
    Private _revisionNumber As Byte

    <DataMember()>
    Public Property OrderDate() As Date
        Get
            Return _orderDate
        End Get
        Set(ByVal value As Date)
            If Not Object.Equals(_orderDate, value) Then
                _orderDate = value
                OnPropertyChanged("OrderDate")
            End If
        End Set
    End Property
    Private _orderDate As Date

    <DataMember()>
    Public Property DueDate() As Date
        Get
            Return _dueDate
        End Get
        Set(ByVal value As Date)
            If Not Object.Equals(_dueDate, value) Then
                _dueDate = value
                OnPropertyChanged("DueDate")
            End If
        End Set
    End Property
    Private _dueDate As Date

    ''' <summary>
    ''' Object.Equals on two boxed Nullable values treats two empty values as equal. A change from
    ''' Nothing to a date, or back, counts as a change.
    ''' </summary>
    <DataMember()>
    Public Property ShipDate() As Nullable(Of Date)
        Get
            Return _shipDate
        End Get
        Set(ByVal value As Nullable(Of Date))
            If Not Object.Equals(_shipDate, value) Then
                _shipDate = value
                OnPropertyChanged("ShipDate")
            End If
        End Set
    End Property
    Private _shipDate As Nullable(Of Date)

    <DataMember()>
    Public Property Status() As Byte
        Get
            Return _status
        End Get
        Set(ByVal value As Byte)
            If Not Object.Equals(_status, value) Then
                _status = value
                OnPropertyChanged("Status")
            End If
        End Set
    End Property
    Private _status As Byte

    <DataMember()>
    Public Property OnlineOrderFlag() As Boolean
        Get
            Return _onlineOrderFlag
        End Get
        Set(ByVal value As Boolean)
            If Not Object.Equals(_onlineOrderFlag, value) Then
                _onlineOrderFlag = value
                OnPropertyChanged("OnlineOrderFlag")
            End If
        End Set
    End Property
    Private _onlineOrderFlag As Boolean

    <DataMember()>
    Public Property SalesOrderNumber() As String
        Get
            Return _salesOrderNumber
        End Get
        Set(ByVal value As String)
            ' Strings compare by value, so an equal but separate string is ignored. Nothing and an
            ' empty string count as different values.
            If Not Object.Equals(_salesOrderNumber, value) Then
                _salesOrderNumber = value
                OnPropertyChanged("SalesOrderNumber")
            End If
        End Set
    End Property
    Private _salesOrderNumber As String

    <DataMember()>
    Public Property PurchaseOrderNumber() As String
        Get
            Return _purchaseOrderNumber
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(_purchaseOrderNumber, value) Then
                _purchaseOrderNumber = value
                OnPropertyChanged("PurchaseOrderNumber")
            End If
        End Set
    End Property
    Private _purchaseOrderNumber As String

    <DataMember()>
    Public Property AccountNumber() As String
        Get
            Return _accountNumber
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(_accountNumber, value) Then
                _accountNumber = value
                OnPropertyChanged("AccountNumber")
            End If
        End Set
    End Property
    Private _accountNumber As String

    ''' <summary>
    ''' Foreign key that pairs with the Customer navigation property.
    ''' </summary>
    <DataMember()>
    Public Property CustomerID() As Integer
        Get
            Return _customerID
        End Get
        Set(ByVal value As Integer)
            If Not Object.Equals(_customerID, value) Then
                ' The current value goes to the tracker before the field is overwritten, so the
                ' tracker receives the value being replaced.
                ChangeTracker.RecordOriginalValue("CustomerID", _customerID)
                ' A loaded Customer whose own key differs is dropped, and FixupCustomer then
                ' removes this header from that customer's SalesOrderHeaders. Example: with a
                ' Customer whose CustomerID is 5, setting 7 makes Customer Nothing, while setting
                ' 5 keeps it. This is skipped during deserialization.
                If Not IsDeserializing AndAlso Customer IsNot Nothing AndAlso Not Object.Equals(Customer.CustomerID, value) Then
                    Customer = Nothing
                End If
                _customerID = value
                OnPropertyChanged("CustomerID")
            End If
        End Set
    End Property
    Private _customerID As Integer

    <DataMember()>
    Public Property ShipToAddressID() As Nullable(Of Integer)
        Get
            Return _shipToAddressID
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not Object.Equals(_shipToAddressID, value) Then
                ChangeTracker.RecordOriginalValue("ShipToAddressID", _shipToAddressID)
                ' ShipToAddressID pairs with Address1, not Address. A mismatch clears Address1,
                ' and FixupAddress1 then also runs this setter with Nothing before the outer call
                ' stores the new value.
                If Not IsDeserializing AndAlso Address1 IsNot Nothing AndAlso Not Object.Equals(Address1.AddressID, value) Then
                    Address1 = Nothing
                End If
                _shipToAddressID = value
                OnPropertyChanged("ShipToAddressID")
            End If
        End Set
    End Property
    Private _shipToAddressID As Nullable(Of Integer)

    <DataMember()>
    Public Property BillToAddressID() As Nullable(Of Integer)
        Get
            Return _billToAddressID
        End Get
        Set(ByVal value As Nullable(Of Integer))
            If Not Object.Equals(_billToAddressID, value) Then
                ChangeTracker.RecordOriginalValue("BillToAddressID", _billToAddressID)
                ' BillToAddressID pairs with Address, the billing reference.
                If Not IsDeserializing AndAlso Address IsNot Nothing AndAlso Not Object.Equals(Address.AddressID, value) Then
                    Address = Nothing
                End If
                _billToAddressID = value
                OnPropertyChanged("BillToAddressID")
            End If
        End Set
    End Property
    Private _billToAddressID As Nullable(Of Integer)

    <DataMember()>
    Public Property ShipMethod() As String
        Get
            Return _shipMethod
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(_shipMethod, value) Then
                _shipMethod = value
                OnPropertyChanged("ShipMethod")
            End If
        End Set
    End Property
    Private _shipMethod As String

    <DataMember()>
    Public Property CreditCardApprovalCode() As String
        Get
            Return _creditCardApprovalCode
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(_creditCardApprovalCode, value) Then
                _creditCardApprovalCode = value
                OnPropertyChanged("CreditCardApprovalCode")
            End If
        End Set
    End Property
    Private _creditCardApprovalCode As String

    <DataMember()>
    Public Property SubTotal() As Decimal
        Get
            Return _subTotal
        End Get
        Set(ByVal value As Decimal)
            If Not Object.Equals(_subTotal, value) Then
                _subTotal = value
                OnPropertyChanged("SubTotal")
            End If
        End Set
    End Property
    Private _subTotal As Decimal

    <DataMember()>
    Public Property TaxAmt() As Decimal
        Get
            Return _taxAmt
        End Get
        Set(ByVal value As Decimal)
            If Not Object.Equals(_taxAmt, value) Then
                _taxAmt = value
                OnPropertyChanged("TaxAmt")
            End If
        End Set
    End Property
    Private _taxAmt As Decimal

    <DataMember()>
    Public Property Freight() As Decimal
        Get
            Return _freight
        End Get
        Set(ByVal value As Decimal)
            If Not Object.Equals(_freight, value) Then
                _freight = value
                OnPropertyChanged("Freight")
            End If
        End Set
    End Property
    Private _freight As Decimal

    <DataMember()>
    Public Property TotalDue() As Decimal
        Get
            Return _totalDue
        End Get
        Set(ByVal value As Decimal)
            If Not Object.Equals(_totalDue, value) Then
                _totalDue = value
                OnPropertyChanged("TotalDue")
            End If
        End Set
    End Property
    Private _totalDue As Decimal

    <DataMember()>
    Public Property Comment() As String
        Get
            Return _comment
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(_comment, value) Then
                _comment = value
                OnPropertyChanged("Comment")
            End If
        End Set
    End Property
    Private _comment As String

    <DataMember()>
    Public Property rowguid() As Guid
        Get
            Return _rowguid
        End Get
        Set(ByVal value As Guid)
            If Not Object.Equals(_rowguid, value) Then
                _rowguid = value
                OnPropertyChanged("rowguid")
            End If
        End Set
    End Property
    Private _rowguid As Guid

    <DataMember()>
    Public Property ModifiedDate() As Date
        Get
            Return _modifiedDate
        End Get
        Set(ByVal value As Date)
            If Not Object.Equals(_modifiedDate, value) Then
                _modifiedDate = value
                OnPropertyChanged("ModifiedDate")
            End If
        End Set
    End Property
    Private _modifiedDate As Date

#End Region

#Region "Navigation Properties"

    ''' <summary>
    ''' Billing address. Its reverse collection is Address.SalesOrderHeaders and its key is
    ''' BillToAddressID.
    ''' </summary>
    <DataMember()>
    Public Property Address() As Address
        Get
            Return _address
        End Get
        Set(ByVal value As Address)
            ' The comparison is by reference, so a distinct but equal Address instance still
            ' counts as a change. Reassigning the same instance returns at once, which ends any
            ' back-and-forth between the two sides.
            If Not ReferenceEquals(_address, value) Then
                Dim previousValue As Address = _address
                _address = value
                ' The field is written before the fixup, so the fixup reads the new reference
                ' through the property and gets the old one as its argument.
                FixupAddress(previousValue)
                ' This only raises the event. Any Modified state comes from the foreign-key setter
                ' that the fixup runs when the id differs.
                OnNavigationPropertyChanged("Address")
            End If
        End Set
    End Property
    Private _address As Address

    ''' <summary>
    ''' Shipping address. Its reverse collection is Address.SalesOrderHeaders1 and its key is
    ''' ShipToAddressID.
    ''' </summary>
    <DataMember()>
    Public Property Address1() As Address
        Get
            Return _address1
        End Get
        Set(ByVal value As Address)
            If Not ReferenceEquals(_address1, value) Then
                Dim previousValue As Address = _address1
                _address1 = value
                FixupAddress1(previousValue)
                OnNavigationPropertyChanged("Address1")
            End If
        End Set
    End Property
    Private _address1 As Address

    <DataMember()>
    Public Property Customer() As Customer
        Get
            Return _customer
        End Get
        Set(ByVal value As Customer)
            If Not ReferenceEquals(_customer, value) Then
                Dim previousValue As Customer = _customer
                _customer = value
                FixupCustomer(previousValue)
                OnNavigationPropertyChanged("Customer")
            End If
        End Set
    End Property
    Private _customer As Customer

    ''' <summary>
    ''' The getter creates the collection on first read and wires FixupSalesOrderDetails to it, so
    ''' code can add lines without ever assigning the property.
    ''' </summary>
    <DataMember()>
    Public Property SalesOrderDetails() As TrackableCollection(Of SalesOrderDetail)
        Get
            If _salesOrderDetails Is Nothing Then
                _salesOrderDetails = New TrackableCollection(Of SalesOrderDetail)()
                AddHandler _salesOrderDetails.CollectionChanged, AddressOf FixupSalesOrderDetails
            End If
            Return _salesOrderDetails
        End Get
        Set(ByVal value As TrackableCollection(Of SalesOrderDetail))
            If Not ReferenceEquals(_salesOrderDetails, value) Then
                ' Replacing the whole collection is allowed only with tracking off. The swap
                ' raises no collection events, so FixupSalesOrderDetails would record no additions
                ' or removals.
                If ChangeTracker.ChangeTrackingEnabled Then
                    Throw New InvalidOperationException("Cannot set the FixupChangeTrackingCollection when ChangeTracking is enabled")
                End If

                ' Handlers on the old collection and its lines are removed first, so the old lines
                ' stop reacting to this header's state changes.
                If _salesOrderDetails IsNot Nothing Then
                    RemoveHandler _salesOrderDetails.CollectionChanged, AddressOf FixupSalesOrderDetails
                    For Each item As SalesOrderDetail In _salesOrderDetails
                        RemoveHandler ChangeTracker.ObjectStateChanging, AddressOf item.HandleCascadeDelete
                    Next
                End If
                _salesOrderDetails = value
                If _salesOrderDetails IsNot Nothing Then
                    AddHandler _salesOrderDetails.CollectionChanged, AddressOf FixupSalesOrderDetails
                    ' Each line in the new collection subscribes its HandleCascadeDelete to this
                    ' header's tracker, matching what FixupSalesOrderDetails does for lines added
                    ' later.
                    For Each item As SalesOrderDetail In _salesOrderDetails
                        AddHandler ChangeTracker.ObjectStateChanging, AddressOf item.HandleCascadeDelete
                    Next
                End If
                OnNavigationPropertyChanged("SalesOrderDetails")
            End If
        End Set
    End Property
    Private _salesOrderDetails As TrackableCollection(Of SalesOrderDetail)

#End Region

#Region "ChangeTracking"

    ''' <summary>
    ''' Called by the scalar and key setters. Added and Deleted are left as they are, so a new
    ''' entity stays new and a deleted one stays deleted; any other state becomes Modified.
    ''' </summary>
    Protected Overridable Sub OnPropertyChanged(ByVal propertyName As String)
        If (ChangeTracker.State <> ObjectState.Added AndAlso ChangeTracker.State <> ObjectState.Deleted) Then
            ChangeTracker.State = ObjectState.Modified
        End If
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Reference changes raise PropertyChanged without touching State.
    ''' </summary>
    Protected Overridable Sub OnNavigationPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Declared Private because it implements the interface event; listeners subscribe through
    ''' INotifyPropertyChanged.
    ''' </summary>
    Private Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Serialized with the entity, so its state and recorded originals travel with it. The getter
    ''' creates a tracker on first use, so it never returns Nothing, even after the setter was given
    ''' Nothing.
    ''' </summary>
    <DataMember()>
    Public Property ChangeTracker As ObjectChangeTracker Implements IObjectWithChangeTracker.ChangeTracker
        Get
            If _changeTracker Is Nothing Then
                _changeTracker = New ObjectChangeTracker()
                AddHandler _changeTracker.ObjectStateChanging, AddressOf HandleObjectStateChanging
            End If
            Return _changeTracker
        End Get
        Set(ByVal value As ObjectChangeTracker)
            ' Unhooking the old tracker stops it from clearing this entity's links after it has
            ' been replaced. The new tracker is hooked the same way as in the getter.
            If _changeTracker IsNot Nothing Then
                RemoveHandler _changeTracker.ObjectStateChanging, AddressOf HandleObjectStateChanging
            End If
            _changeTracker = value
            If _changeTracker IsNot Nothing Then
                AddHandler _changeTracker.ObjectStateChanging, AddressOf HandleObjectStateChanging
            End If
        End Set
    End Property
    Private _changeTracker As ObjectChangeTracker

    ''' <summary>
    ''' When the tracker reports a change to Deleted, all links are cleared, which runs every fixup
    ''' and detaches this header from its addresses, customer and lines.
    ''' </summary>
    Private Sub HandleObjectStateChanging(ByVal sender As Object, ByVal e As ObjectStateChangingEventArgs)
        If (e.NewState = ObjectState.Deleted) Then
            ClearNavigationProperties()
        End If
    End Sub

    ''' <summary>
    ''' True only between the serializer's OnDeserializing and OnDeserialized callbacks. The fixups
    ''' and key setters read it so they stay passive while fields are being filled in.
    ''' </summary>
    Protected Property IsDeserializing() As Boolean
        Get
            Return _isDeserializing
        End Get
        Private Set(ByVal value As Boolean)
            _isDeserializing = value
        End Set
    End Property
    Private _isDeserializing As Boolean

    <OnDeserializing()>
    Public Sub OnDeserializingMethod(ByVal context As StreamingContext)
        IsDeserializing = True
    End Sub

    <OnDeserialized()>
    Public Sub OnDeserializedMethod(ByVal context As StreamingContext)
        ' Tracking is switched on only after the serializer has finished with this object.
        IsDeserializing = False
        ChangeTracker.ChangeTrackingEnabled = True
    End Sub

    ''' <summary>
    ''' Overridable so a derived entity can clear more links. Each reference goes through its setter
    ''' and fixup. The lines are cleared in place because the SalesOrderDetails setter refuses a
    ''' replacement while tracking is on.
    ''' </summary>
    Protected Overridable Sub ClearNavigationProperties()
        Address = Nothing
        Address1 = Nothing
        Customer = Nothing
        SalesOrderDetails.Clear()
    End Sub

#End Region

#Region "Association Fixup"

    ''' <summary>
    ''' Keeps Address and BillToAddressID in step and moves this header between the addresses'
    ''' SalesOrderHeaders collections. Passing skipKeys True keeps BillToAddressID when the
    ''' reference is cleared; the setter in this class uses the default.
    ''' </summary>
    Private Sub FixupAddress(ByVal previousValue As Address, Optional ByVal skipKeys As Boolean = False)
        If IsDeserializing Then
            Return
        End If

        ' The Contains checks avoid removing a missing entry or adding a duplicate when the other
        ' side has already updated its collection.
        If previousValue IsNot Nothing AndAlso previousValue.SalesOrderHeaders.Contains(Me) Then
            previousValue.SalesOrderHeaders.Remove(Me)
        End If

        If Address IsNot Nothing Then
            If Not Address.SalesOrderHeaders.Contains(Me) Then
                Address.SalesOrderHeaders.Add(Me)
            End If

            ' This goes through the BillToAddressID setter, which marks the entity Modified when
            ' the id differs. That setter leaves Address alone because the ids now match.
            BillToAddressID = Address.AddressID
        Else
            If Not skipKeys Then
                BillToAddressID = Nothing
            End If
        End If

        If ChangeTracker.ChangeTrackingEnabled Then
            ' If the recorded original is the reference just assigned, the change has been
            ' reverted and the entry is dropped. Example: replacing A with B records A, and then
            ' setting A again finds A as the original and removes it.
            If ChangeTracker.OriginalValues.ContainsKey("Address") AndAlso ChangeTracker.OriginalValues("Address") Is Address Then
                ChangeTracker.OriginalValues.Remove("Address")
            Else
                ChangeTracker.RecordOriginalValue("Address", previousValue)
            End If
            ' A newly linked address is put under tracking, so its own edits are recorded as well.
            If Address IsNot Nothing AndAlso Not Address.ChangeTracker.ChangeTrackingEnabled Then
                Address.StartTracking()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Same steps as FixupAddress, applied to Address1, SalesOrderHeaders1 and ShipToAddressID.
    ''' </summary>
    Private Sub FixupAddress1(ByVal previousValue As Address, Optional ByVal skipKeys As Boolean = False)
        If IsDeserializing Then
            Return
        End If

        If previousValue IsNot Nothing AndAlso previousValue.SalesOrderHeaders1.Contains(Me) Then
            previousValue.SalesOrderHeaders1.Remove(Me)
        End If

        If Address1 IsNot Nothing Then
            If Not Address1.SalesOrderHeaders1.Contains(Me) Then
                Address1.SalesOrderHeaders1.Add(Me)
            End If

            ShipToAddressID = Address1.AddressID
        Else
            If Not skipKeys Then
                ShipToAddressID = Nothing
            End If
        End If

        If ChangeTracker.ChangeTrackingEnabled Then
            If ChangeTracker.OriginalValues.ContainsKey("Address1") AndAlso ChangeTracker.OriginalValues("Address1") Is Address1 Then
                ChangeTracker.OriginalValues.Remove("Address1")
            Else
                ChangeTracker.RecordOriginalValue("Address1", previousValue)
            End If
            If Address1 IsNot Nothing AndAlso Not Address1.ChangeTracker.ChangeTrackingEnabled Then
                Address1.StartTracking()
            End If
        End If
    End Sub

    ''' <summary>
    ''' There is no branch for a cleared Customer, so CustomerID keeps its last value when the
    ''' reference becomes Nothing.
    ''' </summary>
    Private Sub FixupCustomer(ByVal previousValue As Customer)
        If IsDeserializing Then
            Return
        End If

        If previousValue IsNot Nothing AndAlso previousValue.SalesOrderHeaders.Contains(Me) Then
            previousValue.SalesOrderHeaders.Remove(Me)
        End If

        If Customer IsNot Nothing Then
            If Not Customer.SalesOrderHeaders.Contains(Me) Then
                Customer.SalesOrderHeaders.Add(Me)
            End If

            CustomerID = Customer.CustomerID
        End If

        If ChangeTracker.ChangeTrackingEnabled Then
            If ChangeTracker.OriginalValues.ContainsKey("Customer") AndAlso ChangeTracker.OriginalValues("Customer") Is Customer Then
                ChangeTracker.OriginalValues.Remove("Customer")
            Else
                ChangeTracker.RecordOriginalValue("Customer", previousValue)
            End If
            If Customer IsNot Nothing AndAlso Not Customer.ChangeTracker.ChangeTrackingEnabled Then
                Customer.StartTracking()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles every change to the order-line collection and keeps each line's SalesOrderHeader and
    ''' the tracker in step with it.
    ''' </summary>
    Private Sub FixupSalesOrderDetails(ByVal sender As Object, ByVal e As NotifyCollectionChangedEventArgs)
        If IsDeserializing Then
            Return
        End If

        If e.NewItems IsNot Nothing Then
            For Each item As SalesOrderDetail In e.NewItems
                ' Pointing each new line at this header makes the line side agree with the
                ' collection.
                item.SalesOrderHeader = Me
                ' The addition is recorded only while this header is tracking. The line's own
                ' tracking is started first, so its later edits are recorded too.
                If ChangeTracker.ChangeTrackingEnabled Then
                    If Not item.ChangeTracker.ChangeTrackingEnabled Then
                        item.StartTracking()
                    End If
                    ChangeTracker.RecordAdditionToCollectionProperties("SalesOrderDetails", item)
                End If
                ' This is attached whether or not tracking is on, so a later state change on this
                ' header reaches each current line's HandleCascadeDelete.
                AddHandler ChangeTracker.ObjectStateChanging, AddressOf item.HandleCascadeDelete
            Next
        End If

        If e.OldItems IsNot Nothing Then
            For Each item As SalesOrderDetail In e.OldItems
                ' A line that has already moved to another header keeps that header. Only a line
                ' still pointing here is cleared.
                If ReferenceEquals(item.SalesOrderHeader, Me) Then
                    item.SalesOrderHeader = Nothing
                End If
                If ChangeTracker.ChangeTrackingEnabled Then
                    ChangeTracker.RecordRemovalFromCollectionProperties("SalesOrderDetails", item)
                    ' A removed line is marked deleted unless it is still in the Added state.
                    If item.ChangeTracker.State <> ObjectState.Added Then
                        item.MarkAsDeleted()
                    End If
                End If
                ' Detached so that a removed line no longer reacts to this header's state changes.
                RemoveHandler ChangeTracker.ObjectStateChanging, AddressOf item.HandleCascadeDelete
            Next
        End If
    End Sub

#End Region

End Class

Public Interface INotifyComplexPropertyChanging
    Event ComplexPropertyChanging As EventHandler
End Interface

''' <summary>
''' Implemented by SalesOrderHeader, so code can reach an entity's tracker through this interface
''' without knowing its concrete type.
''' </summary>
Public Interface IObjectWithChangeTracker
    Property ChangeTracker() As ObjectChangeTracker
End Interface

''' <summary>
''' Each state is a separate bit, so states can be combined with Or and tested with And. The code
''' above compares single states with = and &lt;&gt;.
''' </summary>
<Flags()>
Public Enum ObjectState
    Unchanged = &H1
    Added = &H2
    Modified = &H4
    Deleted = &H8
End Enum

''' <summary>
''' Contract for customer data access. DeleteCustomer is overloaded to take an Integer or a String
''' id, and the save, delete and update calls return an OperationStatus.
''' </summary>
Public Interface ICustomerRepository
    Function GetCustomer(ByVal custID As Integer) As Customer
    Function GetCustomers() As List(Of Customer)
    Function SaveCustomer(ByVal customer As Customer) As CustomersService.Model.Entities.OperationStatus
    Function DeleteCustomer(ByVal custID As Integer) As CustomersService.Model.Entities.OperationStatus
    Function DeleteCustomer(ByVal custID As String) As CustomersService.Model.Entities.OperationStatus
    Function UpdateCustomer(ByVal customerID As String, ByVal firstName As String, ByVal lastName As String, ByVal company As String, ByVal email As String, ByVal phone As String) As CustomersService.Model.Entities.OperationStatus
End Interface
