Imports System.ComponentModel
Imports System.Runtime.Serialization

''' <summary>
''' A customer with its address links and its sales orders. Removing a tracked link deletes it,
''' and deleting the customer deletes its links.
''' </summary>
<DataContract(IsReference:=True)>
<KnownType(GetType(CustomerAddress))>
<KnownType(GetType(SalesOrderHeader))>
Public Class Customer
    Implements IObjectWithChangeTracker, INotifyPropertyChanged

#Region "Primitive Properties"

    ''' <summary>
    ''' This is the key. Any different value is stored and goes through OnPropertyChanged, unless
    ''' the object is tracked and no longer Added, in which case the setter throws first.
    ''' </summary>
    <DataMember()> _
    Public Property CustomerID() As Integer
        Get
            Return _customerID
        End Get
        Set(ByVal value As Integer)
            ' Object.Equals compares values, so assigning the same ID does nothing: it raises no
            ' exception, changes no state and sends no event.
            If Not Object.Equals(_customerID, value) Then
                ' Example: a customer that was read back and is tracked as Unchanged throws here,
                ' while a new customer that is still Added may change its ID freely.
                If ChangeTracker.ChangeTrackingEnabled AndAlso ChangeTracker.State <> ObjectState.Added Then
                    Throw New InvalidOperationException("The property 'CustomerID' is part of the object's key and cannot be changed. Changes to key properties can only be made when the object is not being tracked or is in the Added state.")
                End If
                _customerID = value
                OnPropertyChanged("CustomerID")
            End If
        End Set
    End Property
    Private _customerID As Integer
    <DataMember()> _
    Public Property FirstName() As String
        Get
            Return _firstName
        End Get
        Set(ByVal value As String)
            ' As with the other text fields, a changed value only moves the state to Modified
            ' through OnPropertyChanged. These setters record no original value in the tracker.
            If Not Object.Equals(_firstName, value) Then
                _firstName = value
                OnPropertyChanged("FirstName")
            End If
        End Set
    End Property
    Private _firstName As String
    <DataMember()> _
    Public Property LastName() As String
        Get
            Return _lastName
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(_lastName, value) Then
                _lastName = value
                OnPropertyChanged("LastName")
            End If
        End Set
    End Property
    Private _lastName As String
    <DataMember()> _
    Public Property CompanyName() As String
        Get
            Return _companyName
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(_companyName, value) Then
                _companyName = value
                OnPropertyChanged("CompanyName")
            End If
        End Set
    End Property
    Private _companyName As String
    <DataMember()> _
    Public Property EmailAddress() As String
        Get
            Return _emailAddress
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(_emailAddress, value) Then
                _emailAddress = value
                OnPropertyChanged("EmailAddress")
            End If
        End Set
    End Property
    Private _emailAddress As String
    <DataMember()> _
    Public Property Phone() As String
        Get
            Return _phone
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(_phone, value) Then
                _phone = value
                OnPropertyChanged("Phone")
            End If
        End Set
    End Property
    Private _phone As String

#End Region

#Region "Navigation Properties"

    ''' <summary>
    ''' The getter never returns Nothing. The first read creates an empty collection and hooks
    ''' FixupCustomerAddresses, so later adds and removes run the fixup.
    ''' </summary>
    <DataMember()> _
    Public Property CustomerAddresses() As TrackableCollection(Of CustomerAddress)
        Get
            If _customerAddresses Is Nothing Then
                _customerAddresses = New TrackableCollection(Of CustomerAddress)()
                AddHandler _customerAddresses.CollectionChanged, AddressOf FixupCustomerAddresses
            End If

            Return _customerAddresses
        End Get
        Set(ByVal value As TrackableCollection(Of CustomerAddress))
            ' Replacing the collection is allowed only while tracking is off. The old collection's
            ' items stop hearing this customer's state changes, and the new collection's items
            ' start.
            If Not Object.ReferenceEquals(_customerAddresses, value) Then
                If ChangeTracker.ChangeTrackingEnabled Then
                    Throw New InvalidOperationException("Cannot set the FixupChangeTrackingCollection when ChangeTracking is enabled")
                End If
                ' The cascade handlers move with the collection, as in Address.
                If _customerAddresses IsNot Nothing Then
                    ' Handlers come off before the field changes, so changes to the old collection
                    ' no longer reach this customer.
                    RemoveHandler _customerAddresses.CollectionChanged, AddressOf FixupCustomerAddresses
                    For Each __itemToRemove As CustomerAddress In _customerAddresses
                        ' RemoveHandler with AddressOf on the same item matches the delegate that
                        ' was added for it, so only that item's subscription is dropped.
                        RemoveHandler ChangeTracker.ObjectStateChanging, AddressOf __itemToRemove.HandleCascadeDelete
                    Next __itemToRemove
                End If
                _customerAddresses = value
                If _customerAddresses IsNot Nothing Then
                    AddHandler _customerAddresses.CollectionChanged, AddressOf FixupCustomerAddresses
                    For Each __item As CustomerAddress In _customerAddresses
                        ' Each address's HandleCascadeDelete is called whenever this customer's
                        ' tracker is about to change state.
                        AddHandler ChangeTracker.ObjectStateChanging, AddressOf __item.HandleCascadeDelete
                    Next __item
                End If
                ' A navigation change raises PropertyChanged without marking the customer
                ' Modified.
                OnNavigationPropertyChanged("CustomerAddresses")
            End If
        End Set
    End Property
    Private _customerAddresses As TrackableCollection(Of CustomerAddress)
    ''' <summary>
    ''' This is built and hooked the same way as CustomerAddresses, except that orders get no
    ''' cascade handler, so a customer's state change is not passed on to them.
    ''' </summary>
    <DataMember()> _
    Public Property SalesOrderHeaders() As TrackableCollection(Of SalesOrderHeader)
        Get
            If _salesOrderHeaders Is Nothing Then
                _salesOrderHeaders = New TrackableCollection(Of SalesOrderHeader)()
                AddHandler _salesOrderHeaders.CollectionChanged, AddressOf FixupSalesOrderHeaders
            End If

            Return _salesOrderHeaders
        End Get
        Set(ByVal value As TrackableCollection(Of SalesOrderHeader))
            If Not Object.ReferenceEquals(_salesOrderHeaders, value) Then
                If ChangeTracker.ChangeTrackingEnabled Then
                    Throw New InvalidOperationException("Cannot set the FixupChangeTrackingCollection when ChangeTracking is enabled")
                End If
                If _salesOrderHeaders IsNot Nothing Then
                    RemoveHandler _salesOrderHeaders.CollectionChanged, AddressOf FixupSalesOrderHeaders
                End If
                _salesOrderHeaders = value
                If _salesOrderHeaders IsNot Nothing Then
                    AddHandler _salesOrderHeaders.CollectionChanged, AddressOf FixupSalesOrderHeaders
                End If
                OnNavigationPropertyChanged("SalesOrderHeaders")
            End If
        End Set
    End Property
    Private _salesOrderHeaders As TrackableCollection(Of SalesOrderHeader)

#End Region

#Region "ChangeTracking"

    ''' <summary>
    ''' Added and Deleted stay as they are; Unchanged and Modified become Modified. The tracker
    ''' raises ObjectStateChanging only when the state really differs, so repeated edits to a
    ''' Modified customer raise it once.
    ''' </summary>
    Protected Overridable Sub OnPropertyChanged(ByVal propertyName As [String])
        If (Me.ChangeTracker.State <> ObjectState.Added AndAlso Me.ChangeTracker.State <> ObjectState.Deleted) Then
            Me.ChangeTracker.State = ObjectState.Modified
        End If
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Protected Overridable Sub OnNavigationPropertyChanged(ByVal propertyName As [String])
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' The event is private, so listeners reach it only through INotifyPropertyChanged.
    ''' </summary>
    Private Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' The tracker is created on first read with HandleObjectStateChanging hooked. When a tracker
    ''' is set from outside, as when the object is read from a stream, the handler moves to the new
    ''' tracker.
    ''' </summary>
    <DataMember()> _
    Public Property ChangeTracker() As ObjectChangeTracker Implements IObjectWithChangeTracker.ChangeTracker
        Get
            If _changeTracker Is Nothing Then
                _changeTracker = New ObjectChangeTracker()
                AddHandler _changeTracker.ObjectStateChanging, AddressOf HandleObjectStateChanging
            End If
            Return _changeTracker
        End Get
        Set(ByVal value As ObjectChangeTracker)
            If Not _changeTracker Is Nothing Then
                RemoveHandler _changeTracker.ObjectStateChanging, AddressOf HandleObjectStateChanging
            End If
            _changeTracker = value
            If Not _changeTracker Is Nothing Then
                AddHandler _changeTracker.ObjectStateChanging, AddressOf HandleObjectStateChanging
            End If
        End Set
    End Property
    Private _changeTracker As ObjectChangeTracker

    ''' <summary>
    ''' The tracker raises this event before it stores the new state. While the navigation
    ''' properties are being cleared, the customer still reports its old state.
    ''' </summary>
    Private Sub HandleObjectStateChanging(ByVal sender As Object, ByVal e As ObjectStateChangingEventArgs)
        If e.NewState = ObjectState.Deleted Then
            ClearNavigationProperties()
        End If
    End Sub

    ''' <summary>
    ''' This is True between OnDeserializingMethod and OnDeserializedMethod. Both fixups return at
    ''' once while it is set, so collections filled from a stream are not re-linked or recorded as
    ''' changes.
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

    <OnDeserializing()> _
    Public Sub OnDeserializingMethod(ByVal context As StreamingContext)
        IsDeserializing = True
    End Sub

    <OnDeserialized()> _
    Public Sub OnDeserializedMethod(ByVal context As StreamingContext)
        IsDeserializing = False
        ' Turning tracking on also clears the tracker's own deserializing flag, so State changes
        ' take effect again from here on.
        ChangeTracker.ChangeTrackingEnabled = True
    End Sub

    ''' <summary>
    ''' Reading the properties creates empty collections if needed, so this never meets Nothing. Any
    ''' removals that Clear reports go through the fixup handlers.
    ''' </summary>
    Protected Overridable Sub ClearNavigationProperties()
        CustomerAddresses.Clear()
        SalesOrderHeaders.Clear()
    End Sub

#End Region

#Region "Association Fixup"

    ''' <summary>
    ''' Keeps each address in step with this customer. Added items point back here and, under
    ''' tracking, are tracked and recorded. Removed items are unlinked, recorded and, if already
    ''' stored, marked deleted. The cascade subscription follows membership in either case.
    ''' </summary>
    Private Sub FixupCustomerAddresses(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        If IsDeserializing Then
            Return
        End If

        If e.NewItems IsNot Nothing Then
            For Each newCustomerAddress As CustomerAddress In e.NewItems
                newCustomerAddress.Customer = Me
                If ChangeTracker.ChangeTrackingEnabled Then
                    If Not newCustomerAddress.ChangeTracker.ChangeTrackingEnabled Then
                        ' An untracked address added to a tracked customer starts tracking too, so
                        ' its own later edits are recorded.
                        newCustomerAddress.StartTracking()
                    End If
                    ' If this address was recorded as removed earlier, the addition cancels that
                    ' record instead of adding a new one.
                    ChangeTracker.RecordAdditionToCollectionProperties("CustomerAddresses", newCustomerAddress)
                End If
                ' The handler is subscribed whether or not tracking is on, so the cascade also
                ' reaches addresses that were linked before tracking started.
                AddHandler ChangeTracker.ObjectStateChanging, AddressOf newCustomerAddress.HandleCascadeDelete
            Next
        End If

        If e.OldItems IsNot Nothing Then
            For Each oldCustomerAddress As CustomerAddress In e.OldItems
                ' Only a back-reference that still names this customer is cleared. An address
                ' already moved to another customer keeps its new owner.
                If ReferenceEquals(oldCustomerAddress.Customer, Me) Then
                    oldCustomerAddress.Customer = Nothing
                End If
                If ChangeTracker.ChangeTrackingEnabled Then
                    ' Example: removing an address that was recorded as added just drops that
                    ' record, and the address stays Added. Removing a stored, Unchanged address
                    ' records the removal and marks it Deleted below.
                    ChangeTracker.RecordRemovalFromCollectionProperties("CustomerAddresses", oldCustomerAddress)
                    ' Removing a stored link deletes it; a link still Added is just dropped.
                    If oldCustomerAddress.ChangeTracker.State <> ObjectState.Added Then
                        ' MarkAsDeleted turns the address's tracking on before setting Deleted.
                        oldCustomerAddress.MarkAsDeleted()
                    End If
                End If
                ' Once out of the collection, the address no longer hears this customer's state
                ' changes.
                RemoveHandler ChangeTracker.ObjectStateChanging, AddressOf oldCustomerAddress.HandleCascadeDelete
            Next
        End If
    End Sub

    ''' <summary>
    ''' Links and records orders the same way as addresses, with two differences: a removed order is
    ''' only unlinked and recorded, never marked deleted, and no cascade handler is attached.
    ''' </summary>
    Private Sub FixupSalesOrderHeaders(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        If IsDeserializing Then
            Return
        End If

        If e.NewItems IsNot Nothing Then
            For Each newSalesOrderHeader As SalesOrderHeader In e.NewItems
                newSalesOrderHeader.Customer = Me
                If ChangeTracker.ChangeTrackingEnabled Then
                    If Not newSalesOrderHeader.ChangeTracker.ChangeTrackingEnabled Then
                        newSalesOrderHeader.StartTracking()
                    End If
                    ChangeTracker.RecordAdditionToCollectionProperties("SalesOrderHeaders", newSalesOrderHeader)
                End If
            Next
        End If

        If e.OldItems IsNot Nothing Then
            For Each oldSalesOrderHeader As SalesOrderHeader In e.OldItems
                If ReferenceEquals(oldSalesOrderHeader.Customer, Me) Then
                    oldSalesOrderHeader.Customer = Nothing
                End If
                If ChangeTracker.ChangeTrackingEnabled Then
                    ChangeTracker.RecordRemovalFromCollectionProperties("SalesOrderHeaders", oldSalesOrderHeader)
                End If
            Next
        End If
    End Sub

#End Region

End Class
