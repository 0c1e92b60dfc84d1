' Represents one link between a Customer and an Address, holding both integer keys and a few plain
' values, and it can be serialized as a data contract that keeps shared references. Every scalar
' setter ignores an equal value; otherwise it stores the new value, raises PropertyChanged and,
' through OnPropertyChanged, moves the tracker state to Modified. Key setters and navigation
' setters keep each other consistent. Setting a key drops a related object whose key no longer
' matches, and setting a related object runs a fixup that updates that object's CustomerAddresses
' collection and copies its key back. While deserializing, the fixups and the key-driven clearing
' are skipped. When the tracker's state changes to Deleted, both references are cleared.
Imports System.ComponentModel
Imports System.Data.Objects.DataClasses
Imports System.Runtime.Serialization


'''<summary>
''' No Metadata Documentation available.
'''</summary>
<DataContract(IsReference:=True),  _
 KnownType(GetType(Customer)),  _
 KnownType(GetType(Address))>  _
Public Class CustomerAddress
    Implements IObjectWithChangeTracker, INotifyPropertyChanged
    
    #Region "Primitive Properties"
    
    '''<summary>
    ''' No Metadata Documentation available.
    '''</summary>
    <DataMember()>  _
    Public Property CustomerID() As Integer
        Get
            Return _customerID
        End Get
        Set
            ' Object.Equals compares the boxed integers by value, so assigning the current key
            ' does nothing: no event and no state change.
            If (Not (Object.Equals(_customerID, value))) Then
                ' A key may change only while tracking is off or the object is Added; for example,
                ' a tracked Unchanged object with CustomerID 5 throws when set to 6.
                If (ChangeTracker.ChangeTrackingEnabled AndAlso ChangeTracker.State <> ObjectState.Added) Then
                    Throw New InvalidOperationException("The property 'CustomerID' is part of the object's key and cannot be changed. Changes to key properties can only be made when the object is not being tracked or is in the Added state.")
                End If
                ' Skipped while deserializing, so the related Customer received in the serialized
                ' graph is kept as it arrived.
                If Not (IsDeserializing) Then
                    ' A Customer whose key differs from the new value would contradict it, so the
                    ' reference is dropped. With Customer.CustomerID 5 and a new value of 7,
                    ' Customer becomes Nothing and FixupCustomer removes this object from that
                    ' customer's CustomerAddresses.
                    If (Not (Me.Customer Is Nothing)) AndAlso (Not (Object.Equals(Me.Customer.CustomerID, value))) Then
                        Me.Customer = Nothing
                    End If
                End If
                _customerID = value
                ' Goes through OnPropertyChanged, so a tracked Unchanged object becomes Modified.
                OnPropertyChanged("CustomerID")
            End If
        End Set
    End Property
    Private _customerID As Integer
    
    '''<summary>
    ''' No Metadata Documentation available.
    '''</summary>
    <DataMember()>  _
    Public Property AddressID() As Integer
        Get
            Return _addressID
        End Get
        Set
            ' Follows the same rules as CustomerID: equal values are ignored, tracked non-Added
            ' objects reject the change, and a mismatching Address is dropped unless
            ' deserializing.
            If (Not (Object.Equals(_addressID, value))) Then
                If (ChangeTracker.ChangeTrackingEnabled AndAlso ChangeTracker.State <> ObjectState.Added) Then
                    Throw New InvalidOperationException("The property 'AddressID' is part of the object's key and cannot be changed. Changes to key properties can only be made when the object is not being tracked or is in the Added state.")
                End If
                If Not (IsDeserializing) Then
                    If (Not (Me.Address Is Nothing)) AndAlso (Not (Object.Equals(Me.Address.AddressID, value))) Then
                        Me.Address = Nothing
                    End If
                End If
                _addressID = value
                OnPropertyChanged("AddressID")
            End If
        End Set
    End Property
    Private _addressID As Integer
    
    '''<summary>
    ''' No Metadata Documentation available.
    '''</summary>
    <DataMember()>  _
    Public Property AddressType() As String
        Get
            Return _addressType
        End Get
        Set
            ' Object.Equals treats two Nothing values as equal and Nothing and an empty string as
            ' different.
            If (Not (Object.Equals(_addressType, value))) Then
                _addressType = value
                OnPropertyChanged("AddressType")
            End If
        End Set
    End Property
    Private _addressType As String
    
    '''<summary>
    ''' No Metadata Documentation available.
    '''</summary>
    <DataMember()>  _
    Public Property rowguid() As Global.System.Guid
        Get
            Return _rowguid
        End Get
        Set
            If (Not (Object.Equals(_rowguid, value))) Then
                _rowguid = value
                OnPropertyChanged("rowguid")
            End If
        End Set
    End Property
    Private _rowguid As Global.System.Guid
    
    '''<summary>
    ''' No Metadata Documentation available.
    '''</summary>
    <DataMember()>  _
    Public Property ModifiedDate() As Global.System.DateTime
        Get
            Return _modifiedDate
        End Get
        Set
            If (Not (Object.Equals(_modifiedDate, value))) Then
                _modifiedDate = value
                OnPropertyChanged("ModifiedDate")
            End If
        End Set
    End Property
    Private _modifiedDate As Global.System.DateTime
    
    #End Region
    
    #Region "Navigation Properties"
    
    '''<summary>
    ''' No Metadata Documentation available.
    '''</summary>
    <DataMember()>  _
    Public Property Address() As Address
        Get
            Return _address
        End Get
        Set
            ' Compares references, not values, so assigning the same Address instance again is a
            ' no-op.
            If Not (_address Is value) Then
                ' A tracked object that is not Added may only point to an Address carrying the
                ' same AddressID. With AddressID 3, another instance with AddressID 3 is accepted
                ' and one with AddressID 4 throws. Nothing always passes, which lets
                ' ClearNavigationProperties detach a deleted object.
                If ((ChangeTracker.ChangeTrackingEnabled _
                            AndAlso ChangeTracker.State <> ObjectState.Added) _
                            AndAlso (Not (value) Is Nothing)) Then
                    If Not (Object.Equals(Me.AddressID, value.AddressID)) Then
                        Throw New InvalidOperationException("The principal end of an identifying relationship can only be changed when the dependent end is in the Added state.")
                    End If
                End If
                ' The previous Address is kept so FixupAddress can remove this object from its
                ' collection and record it as the original value.
                Dim previousValue As Address = Me._address
                Me._address = value
                FixupAddress(previousValue)
                ' Raises the event without touching the tracker state; a state change can still
                ' come from the key copy inside FixupAddress.
                OnNavigationPropertyChanged("Address")
            End If
        End Set
    End Property
    Private _address As Address
    
    '''<summary>
    ''' No Metadata Documentation available.
    '''</summary>
    <DataMember()>  _
    Public Property Customer() As Customer
        Get
            Return _customer
        End Get
        Set
            If Not (_customer Is value) Then
                If ((ChangeTracker.ChangeTrackingEnabled _
                            AndAlso ChangeTracker.State <> ObjectState.Added) _
                            AndAlso (Not (value) Is Nothing)) Then
                    If Not (Object.Equals(Me.CustomerID, value.CustomerID)) Then
                        Throw New InvalidOperationException("The principal end of an identifying relationship can only be changed when the dependent end is in the Added state.")
                    End If
                End If
                ' The previous Customer is passed to FixupCustomer, just as the Address setter
                ' does for Address.
                Dim previousValue As Customer = Me._customer
                Me._customer = value
                FixupCustomer(previousValue)
                OnNavigationPropertyChanged("Customer")
            End If
        End Set
    End Property
    Private _customer As Customer
    
    #End Region
    
    #Region "INotifyPropertyChanged Members"
    
    Protected Overridable Sub OnPropertyChanged(ByVal propertyName As String)
        ' Added and Deleted objects keep their state; any other state becomes Modified on a scalar
        ' change.
        If ChangeTracker.State <> ObjectState.Added AndAlso ChangeTracker.State <> ObjectState.Deleted Then
            ChangeTracker.State = ObjectState.Modified
        End If
        
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
    
    Protected Overridable Sub OnNavigationPropertyChanged(ByVal propertyName As String)
        ' Only notifies listeners and leaves the tracker state unchanged.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
    
    Private Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    
    #End Region
    
    #Region "Change Tracking"
    
    '''<summary>
    ''' The change tracker of this instance; it is created on first use.
    '''</summary>
    <DataMember()>  _
    Public Property ChangeTracker() As ObjectChangeTracker Implements IObjectWithChangeTracker.ChangeTracker
        Get
            ' The tracker is created lazily, so any read, including those inside the setters
            ' above, creates it and subscribes the deletion handler.
            If (_changeTracker Is Nothing) Then
                _changeTracker = New ObjectChangeTracker
                AddHandler _changeTracker.ObjectStateChanging, AddressOf HandleObjectStateChanging
            End If
            Return _changeTracker
        End Get
        Set
            ' Unsubscribing from the old tracker stops it from clearing this object's references.
            ' Assigning Nothing is allowed, and the next read creates a fresh tracker.
            If (Not (_changeTracker) Is Nothing) Then
                RemoveHandler _changeTracker.ObjectStateChanging, AddressOf HandleObjectStateChanging
            End If
            _changeTracker = value
            If (Not (_changeTracker) Is Nothing) Then
                AddHandler _changeTracker.ObjectStateChanging, AddressOf HandleObjectStateChanging
            End If
        End Set
    End Property
    Private _changeTracker As ObjectChangeTracker
    
    '''<summary>
    ''' Clears the navigation properties when this instance is being deleted.
    '''</summary>
    Private Sub HandleObjectStateChanging(ByVal sender As Object, ByVal e As ObjectStateChangingEventArgs)
        ' Reacts only to a change into Deleted; other state changes leave the references
        ' untouched.
        If e.NewState = ObjectState.Deleted Then
            ClearNavigationProperties()
        End If
    End Sub
    
    ''' <summary>
    ''' Not subscribed anywhere in this class; its signature matches the ObjectStateChanging
    ''' handler, and a Deleted state reported by the sender calls MarkAsDeleted on this instance.
    ''' </summary>
    Friend Sub HandleCascadeDelete(ByVal sender As Object, ByVal e As ObjectStateChangingEventArgs)
        If e.NewState = ObjectState.Deleted Then
            Me.MarkAsDeleted()
        End If
    End Sub
    
    '''<summary>
    ''' Indicates whether this instance of the object is in an ObjectGraph that is currently being deserialized
    '''</summary>
    Protected Property IsDeserializing() As Boolean
        Get
            Return _isDeserializing
        End Get
        Private Set
            _isDeserializing = value
        End Set
    End Property
    Private _isDeserializing As Boolean
    
    '''<summary>
    ''' Method called when an instance of this class is deserialized
    '''</summary>
    <OnDeserializing()>  _
    Public Sub OnDeserializingMethod(ByVal context As StreamingContext)
        ' Set before the serializer assigns members, so setters and fixups skip their cross-object
        ' work while the graph is rebuilt.
        IsDeserializing = True
    End Sub
    
    '''<summary>
    ''' Method called after an instance of this class is deserialized
    '''</summary>
    <OnDeserialized()>  _
    Public Sub OnDeserializedMethod(ByVal context As StreamingContext)
        IsDeserializing = False
        ' Reading ChangeTracker here creates it if the serialized data carried none, then tracking
        ' is switched on.
        ChangeTracker.ChangeTrackingEnabled = true
    End Sub
    
    '''<summary>
    ''' Clears out the references that this instance has to its related objects.
    '''</summary>
    Protected Overridable Sub ClearNavigationProperties()
        ' Goes through the setters, so each fixup removes this object from the related
        ' CustomerAddresses collection and, when tracking, records the old reference.
        Me.Address = Nothing
        Me.Customer = Nothing
    End Sub
    
    #End Region
    
    #Region "Association Fixup"
    
    Private Sub FixupAddress(ByVal previousValue As Address)
        ' During deserialization, collections and keys are left exactly as serialized.
        If IsDeserializing Then
        	Exit Sub
        End If
        
        ' Detaches this object from the old Address's collection, so it is not listed under two
        ' addresses.
        If (Not (previousValue) Is Nothing) AndAlso previousValue.CustomerAddresses.Contains(Me) Then
            previousValue.CustomerAddresses.Remove(Me)
        End If
        
        If (Not (Me.Address) Is Nothing) Then
            If (Not (Me.Address.CustomerAddresses.Contains(Me))) Then
                Me.Address.CustomerAddresses.Add(Me)
            End If
            ' Copies the key through the AddressID setter. For a tracked non-Added object the
            ' values already match, so no exception is thrown, and the matching Address is not
            ' cleared.
            AddressID = Me.Address.AddressID 
        End If
        
        If ChangeTracker.ChangeTrackingEnabled Then
            ' If the new Address is the recorded original, the entry is removed because the
            ' reference is back where it started. Otherwise previousValue is passed to
            ' RecordOriginalValue.
            If ChangeTracker.OriginalValues.ContainsKey("Address")  _
                        AndAlso (ChangeTracker.OriginalValues("Address") Is Me.Address) Then
                ChangeTracker.OriginalValues.Remove("Address")
            Else
                ChangeTracker.RecordOriginalValue("Address", previousValue)
            End If
            ' A newly attached Address that is not yet tracking has StartTracking called on it.
            If (Not (Me.Address) Is Nothing) AndAlso (Not (Me.Address.ChangeTracker.ChangeTrackingEnabled)) Then
                Me.Address.StartTracking()
            End If
        End If
    End Sub
    
    Private Sub FixupCustomer(ByVal previousValue As Customer)
        If IsDeserializing Then
        	Exit Sub
        End If
        
        ' Same steps as FixupAddress, applied to the Customer side.
        If (Not (previousValue) Is Nothing) AndAlso previousValue.CustomerAddresses.Contains(Me) Then
            previousValue.CustomerAddresses.Remove(Me)
        End If
        
        If (Not (Me.Customer) Is Nothing) Then
            If (Not (Me.Customer.CustomerAddresses.Contains(Me))) Then
                Me.Customer.CustomerAddresses.Add(Me)
            End If
            ' Copies the key through the CustomerID setter, which keeps the key and the reference
            ' in step.
            CustomerID = Me.Customer.CustomerID 
        End If
        
        If ChangeTracker.ChangeTrackingEnabled Then
            ' Reassigning the recorded original Customer removes its entry; any other change
            ' records previousValue.
            If ChangeTracker.OriginalValues.ContainsKey("Customer")  _
                        AndAlso (ChangeTracker.OriginalValues("Customer") Is Me.Customer) Then
                ChangeTracker.OriginalValues.Remove("Customer")
            Else
                ChangeTracker.RecordOriginalValue("Customer", previousValue)
            End If
            ' Starts tracking on the attached Customer if it is not already tracking.
            If (Not (Me.Customer) Is Nothing) AndAlso (Not (Me.Customer.ChangeTracker.ChangeTrackingEnabled)) Then
                Me.Customer.StartTracking()
            End If
        End If
    End Sub
    
    #End Region
    
End Class
