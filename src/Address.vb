' Address entity that serializes as a data contract, tracks its own change state and keeps three
' navigation collections consistent with the other side of each association. Scalar setters skip
' equal values, raise PropertyChanged and move the tracker to Modified through OnPropertyChanged.
' Each collection carries a CollectionChanged fixup handler that sets or clears the child's
' back-reference and, while tracking is enabled, records additions and removals on this entity's
' ChangeTracker. Customer address children also subscribe HandleCascadeDelete to this tracker's
' ObjectStateChanging event, and a pending move to Deleted clears every collection. During
' deserialization the fixups are switched off, and OnDeserializedMethod then turns tracking on.
Imports System.ComponentModel
Imports System.Runtime.Serialization

''' <summary>
''' IsReference keeps object identity in the serialized graph, so the cycles between an address and
''' its orders or customer addresses are written once and restored as shared references; the
''' KnownType entries let the serializer resolve those related types.
''' </summary>
<DataContract(IsReference:=True)>
<KnownType(GetType(SalesOrderHeader))>
<KnownType(GetType(CustomerAddress))>
Public Class Address
    Implements IObjectWithChangeTracker, INotifyPropertyChanged

#Region "Primitive Properties"

    ''' <summary>
    ''' AddressID is the key, so a change is refused while tracking is on unless the entity is still
    ''' Added. Example: on a tracked Unchanged address, setting 5 to 6 throws, but setting 5 to 5
    ''' passes the equality test and does nothing.
    ''' </summary>
    <DataMember()> _
    Public Property AddressID() As Integer
        Get
            Return _addressID
        End Get
        Set(ByVal value As Integer)
            If Not Object.Equals(_addressID, value) Then
                If ChangeTracker.ChangeTrackingEnabled AndAlso ChangeTracker.State <> ObjectState.Added Then
                    Throw New InvalidOperationException("The property 'AddressID' is part of the object's key and cannot be changed. Changes to key properties can only be made when the object is not being tracked or is in the Added state.")
                End If
                _addressID = value
                ' Marks the entity Modified unless it is Added or Deleted, then notifies
                ' listeners.
                OnPropertyChanged("AddressID")
            End If
        End Set
    End Property
    Private _addressID As Integer
    <DataMember()> _
    Public Property AddressLine1() As String
        Get
            Return _addressLine1
        End Get
        Set(ByVal value As String)
            ' Object.Equals compares strings by value and is case-sensitive; Nothing and an empty
            ' string are unequal, so changing Nothing to "" counts as a change and marks the
            ' entity Modified.
            If Not Object.Equals(_addressLine1, value) Then
                _addressLine1 = value
                OnPropertyChanged("AddressLine1")
            End If
        End Set
    End Property
    Private _addressLine1 As String
    <DataMember()> _
    Public Property AddressLine2() As String
        Get
            Return _addressLine2
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(_addressLine2, value) Then
                _addressLine2 = value
                OnPropertyChanged("AddressLine2")
            End If
        End Set
    End Property
    Private _addressLine2 As String
    <DataMember()> _
    Public Property City() As String
        Get
            Return _city
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(_city, value) Then
                _city = value
                OnPropertyChanged("City")
            End If
        End Set
    End Property
    Private _city As String
    <DataMember()> _
    Public Property StateProvince() As String
        Get
            Return _stateProvince
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(_stateProvince, value) Then
                _stateProvince = value
                OnPropertyChanged("StateProvince")
            End If
        End Set
    End Property
    Private _stateProvince As String
    <DataMember()> _
    Public Property CountryRegion() As String
        Get
            Return _countryRegion
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(_countryRegion, value) Then
                _countryRegion = value
                OnPropertyChanged("CountryRegion")
            End If
        End Set
    End Property
    Private _countryRegion As String
    <DataMember()> _
    Public Property PostalCode() As String
        Get
            Return _postalCode
        End Get
        Set(ByVal value As String)
            If Not Object.Equals(_postalCode, value) Then
                _postalCode = value
                OnPropertyChanged("PostalCode")
            End If
        End Set
    End Property
    Private _postalCode As String
    <DataMember()> _
    Public Property rowguid() As System.Guid
        Get
            Return _rowguid
        End Get
        Set(ByVal value As System.Guid)
            If Not Object.Equals(_rowguid, value) Then
                _rowguid = value
                OnPropertyChanged("rowguid")
            End If
        End Set
    End Property
    Private _rowguid As System.Guid
    <DataMember()> _
    Public Property ModifiedDate() As Date
        Get
            Return _modifiedDate
        End Get
        Set(ByVal value As Date)
            ' Date values are compared by ticks only, so a new value that differs only in Kind is
            ' treated as unchanged and raises no event.
            If Not Object.Equals(_modifiedDate, value) Then
                _modifiedDate = value
                OnPropertyChanged("ModifiedDate")
            End If
        End Set
    End Property
    Private _modifiedDate As Date

#End Region

#Region "Navigation Properties"

    <DataMember()> _
    Public Property CustomerAddresses() As TrackableCollection(Of CustomerAddress)
        Get
            ' Created on first read, so the getter never returns Nothing, and the fixup handler is
            ' attached before any item can be added.
            If _customerAddresses Is Nothing Then
                _customerAddresses = New TrackableCollection(Of CustomerAddress)()
                AddHandler _customerAddresses.CollectionChanged, AddressOf FixupCustomerAddresses
            End If

            Return _customerAddresses
        End Get
        Set(ByVal value As TrackableCollection(Of CustomerAddress))
            ' Replacing the whole collection is allowed only while tracking is disabled, because
            ' such a swap would bypass the per-item records the fixup handler writes.
            If Not Object.ReferenceEquals(_customerAddresses, value) Then
                If ChangeTracker.ChangeTrackingEnabled Then
                    Throw New InvalidOperationException("Cannot set the FixupChangeTrackingCollection when ChangeTracking is enabled")
                End If
                If _customerAddresses IsNot Nothing Then
                    RemoveHandler _customerAddresses.CollectionChanged, AddressOf FixupCustomerAddresses
                    ' Each old child's cascade handler is unhooked from this tracker, so deleting
                    ' this address no longer deletes children of the discarded collection; the
                    ' loop below hooks the new children instead.
                    For Each __itemToRemove As CustomerAddress In _customerAddresses
                        RemoveHandler ChangeTracker.ObjectStateChanging, AddressOf __itemToRemove.HandleCascadeDelete
                    Next __itemToRemove
                End If
                _customerAddresses = value
                If _customerAddresses IsNot Nothing Then
                    AddHandler _customerAddresses.CollectionChanged, AddressOf FixupCustomerAddresses
                    For Each __item As CustomerAddress In _customerAddresses
                        AddHandler ChangeTracker.ObjectStateChanging, AddressOf __item.HandleCascadeDelete
                    Next __item
                End If
                ' Navigation changes notify without touching the entity state, because membership
                ' changes are recorded item by item by the fixup handlers.
                OnNavigationPropertyChanged("CustomerAddresses")
            End If
        End Set
    End Property
    Private _customerAddresses As TrackableCollection(Of CustomerAddress)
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
                ' Unlike CustomerAddresses, order collections carry no cascade subscription, so
                ' only the CollectionChanged handler moves between collections.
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
    <DataMember()> _
    Public Property SalesOrderHeaders1() As TrackableCollection(Of SalesOrderHeader)
        Get
            If _salesOrderHeaders1 Is Nothing Then
                _salesOrderHeaders1 = New TrackableCollection(Of SalesOrderHeader)()
                AddHandler _salesOrderHeaders1.CollectionChanged, AddressOf FixupSalesOrderHeaders1
            End If

            Return _salesOrderHeaders1
        End Get
        Set(ByVal value As TrackableCollection(Of SalesOrderHeader))
            If Not Object.ReferenceEquals(_salesOrderHeaders1, value) Then
                If ChangeTracker.ChangeTrackingEnabled Then
                    Throw New InvalidOperationException("Cannot set the FixupChangeTrackingCollection when ChangeTracking is enabled")
                End If
                If _salesOrderHeaders1 IsNot Nothing Then
                    RemoveHandler _salesOrderHeaders1.CollectionChanged, AddressOf FixupSalesOrderHeaders1
                End If
                ' SalesOrderHeaders1 is a separate association end from SalesOrderHeaders, and its
                ' fixup works through the order's Address1 rather than Address.
                _salesOrderHeaders1 = value
                If _salesOrderHeaders1 IsNot Nothing Then
                    AddHandler _salesOrderHeaders1.CollectionChanged, AddressOf FixupSalesOrderHeaders1
                End If
                OnNavigationPropertyChanged("SalesOrderHeaders1")
            End If
        End Set
    End Property
    Private _salesOrderHeaders1 As TrackableCollection(Of SalesOrderHeader)

#End Region

#Region "ChangeTracking"

    ''' <summary>
    ''' States Added and Deleted are kept as they are, and any other state becomes Modified.
    ''' Example: an Added address whose City is edited stays Added, and a Deleted one stays Deleted.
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
    ''' The event is private and is reached only through INotifyPropertyChanged.
    ''' </summary>
    Private Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Created on first read, so ChangeTracker is never Nothing when read. It is a data member, so
    ''' the tracking state travels with the serialized entity.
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
            ' The handler is moved from the old tracker to the new one, so only the current
            ' tracker can trigger the navigation clearing on delete.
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
    ''' Runs before the state becomes Deleted. Clearing the collections goes through each
    ''' collection's CollectionChanged handler, so back-references and recorded removals are handled
    ''' there rather than here.
    ''' </summary>
    Private Sub HandleObjectStateChanging(ByVal sender As Object, ByVal e As ObjectStateChangingEventArgs)
        If e.NewState = ObjectState.Deleted Then
            ClearNavigationProperties()
        End If
    End Sub

    '''<summary>
    '''Property to indicate whether Change Tracking fixup is being applied. The default is false.
    '''</summary>
    Protected Property IsDeserializing() As Boolean
        Get
            Return _isDeserializing
        End Get
        Private Set(ByVal value As Boolean)
            _isDeserializing = value
        End Set
    End Property
    Private _isDeserializing As Boolean

    ''' <summary>
    ''' While this flag is set, every fixup handler returns at once, so the serializer can fill the
    ''' collections without rewriting back-references or recording changes.
    ''' </summary>
    <OnDeserializing()> _
    Public Sub OnDeserializingMethod(ByVal context As StreamingContext)
        IsDeserializing = True
    End Sub

    <OnDeserialized()> _
    Public Sub OnDeserializedMethod(ByVal context As StreamingContext)
        ' The flag is cleared before tracking is enabled, so every address restored from a stream
        ' comes back tracked, whatever its state was before serialization.
        IsDeserializing = False
        ChangeTracker.ChangeTrackingEnabled = True
    End Sub

    ''' <summary>
    ''' Overridable, so a derived entity can clear further navigation properties; each Clear passes
    ''' through that collection's fixup handler.
    ''' </summary>
    Protected Overridable Sub ClearNavigationProperties()
        CustomerAddresses.Clear()
        SalesOrderHeaders.Clear()
        SalesOrderHeaders1.Clear()
    End Sub

#End Region

#Region "Association Fixup"

    Private Sub FixupCustomerAddresses(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        ' The early return also skips the HandleCascadeDelete subscription, so children added
        ' during deserialization are not hooked by this handler.
        If IsDeserializing Then
            Return
        End If

        If e.NewItems IsNot Nothing Then
            For Each newCustomerAddress As CustomerAddress In e.NewItems
                ' New children always get the back-reference. Tracking and recording happen only
                ' when this address is tracked, and an untracked child is started first so its own
                ' changes are captured too.
                newCustomerAddress.Address = Me
                If ChangeTracker.ChangeTrackingEnabled Then
                    If Not newCustomerAddress.ChangeTracker.ChangeTrackingEnabled Then
                        newCustomerAddress.StartTracking()
                    End If
                    ChangeTracker.RecordAdditionToCollectionProperties("CustomerAddresses", newCustomerAddress)
                End If
                ' The subscription is made whether or not tracking is enabled, so each child
                ' present in the collection can respond when this address's state changes.
                AddHandler ChangeTracker.ObjectStateChanging, AddressOf newCustomerAddress.HandleCascadeDelete
            Next
        End If

        If e.OldItems IsNot Nothing Then
            For Each oldCustomerAddress As CustomerAddress In e.OldItems
                ' The back-reference is cleared only if it still points here, so a child already
                ' moved to another address keeps its new parent.
                If ReferenceEquals(oldCustomerAddress.Address, Me) Then
                    oldCustomerAddress.Address = Nothing
                End If
                If ChangeTracker.ChangeTrackingEnabled Then
                    ChangeTracker.RecordRemovalFromCollectionProperties("CustomerAddresses", oldCustomerAddress)
                    ' A removed child that was already persisted is marked deleted, while an Added
                    ' child is only dropped from the collection. Example: removing an Unchanged
                    ' customer address deletes it, but removing one created since tracking began
                    ' leaves it Added and unlinked.
                    If oldCustomerAddress.ChangeTracker.State <> ObjectState.Added Then
                        oldCustomerAddress.MarkAsDeleted()
                    End If
                End If
                ' Unhooked whether or not tracking is on, matching the unconditional subscription
                ' above.
                RemoveHandler ChangeTracker.ObjectStateChanging, AddressOf oldCustomerAddress.HandleCascadeDelete
            Next
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as the customer address fixup but without cascade hooks or MarkAsDeleted: a
    ''' removed order only loses its back-reference, and the removal is recorded only while tracking
    ''' is on.
    ''' </summary>
    Private Sub FixupSalesOrderHeaders(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        If IsDeserializing Then
            Return
        End If

        If e.NewItems IsNot Nothing Then
            For Each newSalesOrderHeader As SalesOrderHeader In e.NewItems
                newSalesOrderHeader.Address = Me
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
                If ReferenceEquals(oldSalesOrderHeader.Address, Me) Then
                    oldSalesOrderHeader.Address = Nothing
                End If
                If ChangeTracker.ChangeTrackingEnabled Then
                    ChangeTracker.RecordRemovalFromCollectionProperties("SalesOrderHeaders", oldSalesOrderHeader)
                End If
            Next
        End If
    End Sub

    Private Sub FixupSalesOrderHeaders1(ByVal sender As Object, ByVal e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        If IsDeserializing Then
            Return
        End If

        If e.NewItems IsNot Nothing Then
            For Each newSalesOrderHeader As SalesOrderHeader In e.NewItems
                ' Sets the order's Address1, so the same order can sit in SalesOrderHeaders
                ' through Address and in this collection through Address1 at the same time.
                newSalesOrderHeader.Address1 = Me
                If ChangeTracker.ChangeTrackingEnabled Then
                    If Not newSalesOrderHeader.ChangeTracker.ChangeTrackingEnabled Then
                        newSalesOrderHeader.StartTracking()
                    End If
                    ChangeTracker.RecordAdditionToCollectionProperties("SalesOrderHeaders1", newSalesOrderHeader)
                End If
            Next
        End If

        If e.OldItems IsNot Nothing Then
            For Each oldSalesOrderHeader As SalesOrderHeader In e.OldItems
                ' The same identity check as in the other fixups keeps an order that was
                ' reassigned to another address from losing its new Address1.
                If ReferenceEquals(oldSalesOrderHeader.Address1, Me) Then
                    oldSalesOrderHeader.Address1 = Nothing
                End If
                If ChangeTracker.ChangeTrackingEnabled Then
                    ChangeTracker.RecordRemovalFromCollectionProperties("SalesOrderHeaders1", oldSalesOrderHeader)
                End If
            Next
        End If
    End Sub

#End Region

End Class
