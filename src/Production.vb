' Defines two serializable entity classes that track their own changes: ProductCategory, which
' forms a parent/child tree of categories and holds Product items, and ProductDescription, which
' holds ProductModelProductDescription link rows. Scalar setters skip equal values and raise
' PropertyChanged; that path also moves the object's tracker state to Modified unless it is Added
' or Deleted. Navigation setters and CollectionChanged handlers (the Fixup methods) keep both ends
' of each relation and the foreign key value in step, so changing either side updates the other.
' While a data contract deserializer fills an object, IsDeserializing suppresses every fixup, and
' change tracking is switched on only once deserialization completes. A tracker change to Deleted
' clears the object's navigation properties; in ProductDescription, each linked row is also
' subscribed through HandleCascadeDelete.
Option Strict Off
Option Explicit On

Imports System.ComponentModel
Imports System.Runtime.Serialization

''' <summary>
''' The KnownType attributes let the data contract serializer accept ProductCategory and Product
''' instances inside the graph, and IsReference:=True writes shared instances once by reference,
''' which the cycle between a category, its parent and its children requires.
''' </summary>
<KnownType(GetType(ProductCategory))>
<DataContract(IsReference:=True)>
<KnownType(GetType(Product))>
Public Class ProductCategory
    Implements IObjectWithChangeTracker, INotifyPropertyChanged

    #Region "Primitive Properties"

    <DataMember()> _
    Public Property ProductCategoryID As Integer
        Get
            Return _productCategoryID
        End Get
        Set(value As Integer)
            If Not (Object.Equals(_productCategoryID, value)) Then
                ' Key changes are allowed only while tracking is off or the object is still Added;
                ' for example, with tracking on and state Modified, assigning a new ID throws and
                ' the field keeps its old value.
                If ChangeTracker.ChangeTrackingEnabled AndAlso ChangeTracker.State <> ObjectState.Added Then
                    Throw New InvalidOperationException("The property 'ProductCategoryID' is part of the object's key and cannot be changed. Changes to key properties can only be made when the object is not being tracked or is in the Added state.")
                End If
                _productCategoryID = value
                OnPropertyChanged("ProductCategoryID")
            End If
        End Set
    End Property
    Private _productCategoryID As Integer

    <DataMember()>
    Public Property ParentProductCategoryID As System.Nullable(Of Integer)
        Get
            Return _parentProductCategoryID
        End Get
        Set(value As System.Nullable(Of Integer))
            If Not (Object.Equals(_parentProductCategoryID, value)) Then
                ' The old foreign key value is handed to the tracker before the field is
                ' overwritten, so the tracker receives the value as it was before this change.
                ChangeTracker.RecordOriginalValue("ParentProductCategoryID", _parentProductCategoryID)
                ' A loaded reference that disagrees with the new key is dropped. Example: the
                ' parent has ProductCategoryID 5 and the key is set to 7, so the reference becomes
                ' Nothing. That runs FixupProductCategory2, which sets the key to Nothing through
                ' this same setter, and then the outer call resumes and stores 7. The check is
                ' skipped during deserialization so that member order cannot break the pair.
                If ProductCategory2 IsNot Nothing AndAlso Not (IsDeserializing) AndAlso Not (Object.Equals(ProductCategory2.ProductCategoryID, value)) Then
                    ProductCategory2 = Nothing
                End If
                ' This assignment runs after any nested reset triggered above, so the caller's
                ' value is the one that remains.
                _parentProductCategoryID = value
                OnPropertyChanged("ParentProductCategoryID")
            End If
        End Set
    End Property
    Private _parentProductCategoryID As System.Nullable(Of Integer)

    <DataMember()>
    Public Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            ' Equal values skip both the assignment and OnPropertyChanged, so reassigning the
            ' current value never marks the object Modified.
            If Not (Object.Equals(_name, value)) Then
                _name = value
                OnPropertyChanged("Name")
            End If
        End Set
    End Property
    Private _name As String

    <DataMember()>
    Public Property rowguid As System.Guid
        Get
            Return _rowguid
        End Get
        Set(value As System.Guid)
            If Not (Object.Equals(_rowguid, value)) Then
                _rowguid = value
                OnPropertyChanged("rowguid")
            End If
        End Set
    End Property
    Private _rowguid As System.Guid

    <DataMember()>
    Public Property ModifiedDate As Date
        Get
            Return _modifiedDate
        End Get
        Set(value As Date)
            If Not (Object.Equals(_modifiedDate, value)) Then
                _modifiedDate = value
                OnPropertyChanged("ModifiedDate")
            End If
        End Set
    End Property
    Private _modifiedDate As Date

    #End Region

    #Region "Navigation Properties"

    <DataMember()>
    Public Property Products As TrackableCollection(Of Product)
        Get
            ' The collection is created lazily with its fixup handler already attached, so items
            ' added through the getter always reach FixupProducts.
            If _products Is Nothing Then
                _products = New TrackableCollection(Of Product)()
                AddHandler _products.CollectionChanged, AddressOf FixupProducts
            End If
            Return _products
        End Get
        Set(value As TrackableCollection(Of Product))
            If Not ReferenceEquals(_products, value) Then
                ' Replacing the whole collection is refused once tracking is on, because a swap
                ' raises no CollectionChanged and the tracker would never see the added or removed
                ' items.
                If ChangeTracker.ChangeTrackingEnabled Then
                    Throw New InvalidOperationException("Cannot set the FixupChangeTrackingCollection when ChangeTracking is enabled")
                End If

                ' The handler moves from the old collection to the new one, so edits to a
                ' collection that has been replaced no longer change this category.
                If _products IsNot Nothing Then
                    RemoveHandler _products.CollectionChanged, AddressOf FixupProducts
                End If
                _products = value
                If _products IsNot Nothing Then
                    AddHandler _products.CollectionChanged, AddressOf FixupProducts
                End If
                ' Replacing a navigation collection raises PropertyChanged but, unlike the scalar
                ' setters, does not change the tracker state.
                OnNavigationPropertyChanged("Products")
            End If
        End Set
    End Property
    Private _products As TrackableCollection(Of Product)

    <DataMember()>
    Public Property ProductCategory1 As TrackableCollection(Of ProductCategory)
        Get
            ' The child collection follows the same lazy-create pattern, with
            ' FixupProductCategory1 attached before the collection is first returned.
            If _productCategory1 Is Nothing Then
                _productCategory1 = New TrackableCollection(Of ProductCategory)()
                AddHandler _productCategory1.CollectionChanged, AddressOf FixupProductCategory1
            End If
            Return _productCategory1
        End Get
        Set(value As TrackableCollection(Of ProductCategory))
            ' This setter uses the same rules as the Products setter: it is refused while tracking
            ' is on, and the fixup handler is rewired on a swap.
            If Not ReferenceEquals(_productCategory1, value) Then
                If ChangeTracker.ChangeTrackingEnabled Then
                    Throw New InvalidOperationException("Cannot set the FixupChangeTrackingCollection when ChangeTracking is enabled")
                End If

                If _productCategory1 IsNot Nothing Then
                    RemoveHandler _productCategory1.CollectionChanged, AddressOf FixupProductCategory1
                End If
                _productCategory1 = value
                If _productCategory1 IsNot Nothing Then
                    AddHandler _productCategory1.CollectionChanged, AddressOf FixupProductCategory1
                End If
                OnNavigationPropertyChanged("ProductCategory1")
            End If
        End Set
    End Property
    Private _productCategory1 As TrackableCollection(Of ProductCategory)

    <DataMember()>
    Public Property ProductCategory2 As ProductCategory
        Get
            Return _productCategory2
        End Get
        Set(value As ProductCategory)
            If Not Object.ReferenceEquals(_productCategory2, value) Then
                ' The field is assigned before the fixup runs, so FixupProductCategory2 sees the
                ' new parent in ProductCategory2 and the old one only through previousValue. When
                ' the old parent's removal handler checks this child, the child no longer points
                ' to it, and the chain stops there.
                Dim previousValue As ProductCategory = _productCategory2
                _productCategory2 = value
                FixupProductCategory2(previousValue)
                OnNavigationPropertyChanged("ProductCategory2")
            End If
        End Set
    End Property
    Private _productCategory2 As ProductCategory

    #End Region

    #Region "Change Tracking "

    <DataMember()> _
    Public Property ChangeTracker As ObjectChangeTracker Implements IObjectWithChangeTracker.ChangeTracker
        Get
            If _changeTracker Is Nothing Then
                ' The tracker is created lazily and subscribed at once, so a Deleted state change
                ' always reaches HandleObjectStateChanging.
                _changeTracker = New ObjectChangeTracker()
                AddHandler _changeTracker.ObjectStateChanging, AddressOf HandleObjectStateChanging
            End If
            Return _changeTracker
        End Get
        Set(value As ObjectChangeTracker)
            ' The subscription follows the tracker instance. A tracker assigned from outside, such
            ' as one restored by the serializer, therefore still triggers navigation clearing on
            ' delete.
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

    Private Sub HandleObjectStateChanging(sender As Object, e As ObjectStateChangingEventArgs)
        ' Only a move to Deleted clears relations; other state transitions leave the navigation
        ' properties untouched.
        If e.NewState = ObjectState.Deleted Then
            ClearNavigationProperties()
        End If
    End Sub

    #End Region

    #Region "Deserialization Method"

    ''' <summary>
    ''' Subclasses can read this flag, but only this class's serialization callbacks change it.
    ''' </summary>
    Protected Property IsDeserializing As Boolean
        Get
            Return _isDeserializing
        End Get
        Private Set(value As Boolean)
            _isDeserializing = value
        End Set
    End Property
    Private _isDeserializing As Boolean

    ''' <summary>
    ''' Sets change tracking and other events when the object is deserialized.
    ''' </summary>
    ''' <param name="context"></param>
    ''' <remarks></remarks>
    <OnDeserializing()> Public Sub OnDeserializingMethod(context As StreamingContext)
        ' Raised before any member is filled in. From this point the fixups and the key/reference
        ' consistency check do nothing, because members arrive in serializer order and the
        ' relations already come fully formed from the stream.
        IsDeserializing = True
    End Sub

    ''' <summary>
    ''' Sets change tracking and other events after deserialization.
    ''' </summary>
    ''' <param name="context"></param>
    ''' <remarks></remarks>
    <OnDeserialized()> Public Sub OnDeserializedMethod(context As StreamingContext)
        IsDeserializing = False
        ' Tracking starts only after the whole object is restored, so filling in members is never
        ' recorded as a change.
        ChangeTracker.ChangeTrackingEnabled = True
    End Sub

    Protected Overridable Sub ClearNavigationProperties()
        ' Clearing both collections and setting the parent to Nothing detaches this category from
        ' all related objects. The parent reset goes through FixupProductCategory2, which also
        ' sets ParentProductCategoryID to Nothing.
        Products.Clear()
        ProductCategory1.Clear()
        ProductCategory2 = Nothing
    End Sub

    ''' <summary>
    ''' Handles FixupProductCategory2 when the Entity Reference is set.
    ''' </summary>
    ''' <param name="previousValue"></param>
    ''' <remarks></remarks>
    Private Sub FixupProductCategory2(previousValue As ProductCategory, Optional skipKeys As Boolean = False)
        ' During deserialization both sides of a relation are restored from the stream, so a fixup
        ' here would edit collections that are still being filled.
        If IsDeserializing Then
            Return
        End If

        'If Previous Value Exists, remove current instance from its navigation collection
        If previousValue IsNot Nothing AndAlso previousValue.ProductCategory1.Contains(Me) Then
            ' Removing this category from the old parent's children raises that collection's
            ' handler, which finds that this child no longer points to the old parent and leaves
            ' the reference as it is.
            previousValue.ProductCategory1.Remove(Me)
        End If

        'If Entity Reference is not null, synchronize foreign key and add current instance to new ProductCategory1
        If ProductCategory2 IsNot Nothing Then
            'If Entity Reference does not contain the current instance, add it
            If Not ProductCategory2.ProductCategory1.Contains(Me) Then
                ' The Contains check prevents a duplicate entry. The Add triggers the parent's
                ' FixupProductCategory1, which sets ProductCategory2 back to the same parent;
                ' since the reference is unchanged, that setter does nothing.
                ProductCategory2.ProductCategory1.Add(Me)
            End If

            'Synchronize Foreign Key if not already synchronized
            Me.ParentProductCategoryID = ProductCategory2.ProductCategoryID


        Else
            ' With skipKeys True, the caller keeps ParentProductCategoryID when only the reference
            ' is cleared. The default False sets the key to Nothing, for example when
            ' ClearNavigationProperties runs.
            If Not (skipKeys) Then
                Me.ParentProductCategoryID = Nothing
            End If
        End If

        ' Example of the original-value bookkeeping: moving the parent from A to B records A as
        ' the original, and moving it back from B to A finds the stored A equal to the current
        ' value, so the entry is removed.
        If ChangeTracker.ChangeTrackingEnabled Then
            'If the original value was already recorded then it means the first change has already been made,
            'in which case we need to make sure if the value is changed back to the original one or a different one
            'the original change gets recorded appropriately.
            If ChangeTracker.OriginalValues.ContainsKey("ProductCategory2") AndAlso ChangeTracker.OriginalValues("ProductCategory2") Is ProductCategory2 Then
                ChangeTracker.OriginalValues.Remove("ProductCategory2")
            Else
                'If the original value had not already been recorded then this is the first change and 
                'the original value needs to be recorded.
                ChangeTracker.RecordOriginalValue("ProductCategory2", previousValue)
            End If

            ' A newly assigned parent is brought under tracking when this object is tracked, so
            ' later edits on the parent side are also recorded.
            If ProductCategory2 IsNot Nothing Then
                If Not ProductCategory2.ChangeTracker.ChangeTrackingEnabled Then
                    ProductCategory2.StartTracking()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles FixupProducts when the Navigation Collection is changed.
    ''' </summary>
    ''' <param name="sender">The Collection raising the event</param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub FixupProducts(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        If IsDeserializing Then
            Return
        End If

        ' Items added to Products are pointed back at this category, and when tracking is on, the
        ' addition is recorded under the name "Products".
        If e.NewItems IsNot Nothing Then
            For Each item As Product In e.NewItems
                item.ProductCategory = Me

                If ChangeTracker.ChangeTrackingEnabled Then
                    If Not item.ChangeTracker.ChangeTrackingEnabled Then
                        item.StartTracking()
                    End If
                    ' The addition is recorded only while tracking is enabled; additions made
                    ' before tracking starts leave no entry.
                    ChangeTracker.RecordAdditionToCollectionProperties("Products", item)
                End If
            Next
        End If

        If e.OldItems IsNot Nothing Then
            For Each item As Product In e.OldItems
                ' A removed product keeps its reference if it already points to another category,
                ' so moving a product from this collection to another one does not undo the move.
                If ReferenceEquals(item.ProductCategory, Me) Then
                    item.ProductCategory = Nothing
                End If

                If ChangeTracker.ChangeTrackingEnabled Then
                    ChangeTracker.RecordRemovalFromCollectionProperties("Products", item)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Handles FixupProductCategory1 when the Navigation Collection is changed.
    ''' </summary>
    ''' <param name="sender">The Collection raising the event</param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub FixupProductCategory1(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        If IsDeserializing Then
            Return
        End If

        If e.NewItems IsNot Nothing Then
            For Each item As ProductCategory In e.NewItems
                ' Assigning the child's parent runs the child's FixupProductCategory2. Its
                ' Contains check finds the child already in this collection, so the child is not
                ' added a second time.
                item.ProductCategory2 = Me

                If ChangeTracker.ChangeTrackingEnabled Then
                    If Not item.ChangeTracker.ChangeTrackingEnabled Then
                        item.StartTracking()
                    End If
                    ChangeTracker.RecordAdditionToCollectionProperties("ProductCategory1", item)
                End If
            Next
        End If

        If e.OldItems IsNot Nothing Then
            For Each item As ProductCategory In e.OldItems
                ' As with Products, a removed child's parent reference is cleared only when it
                ' still points to this category.
                If ReferenceEquals(item.ProductCategory2, Me) Then
                    item.ProductCategory2 = Nothing
                End If

                If ChangeTracker.ChangeTrackingEnabled Then
                    ChangeTracker.RecordRemovalFromCollectionProperties("ProductCategory1", item)
                End If
            Next
        End If
    End Sub

    #End Region

    #Region "INotifyPropertyChanged"

    ''' <summary>
    ''' Event that gets raised when a property changes
    ''' </summary>
    Private Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Overridable Sub OnPropertyChanged(propertyName As String)
        ' Any state other than Added or Deleted becomes Modified; for example, editing Name on a
        ' freshly loaded object marks it Modified. This happens whether or not tracking is
        ' enabled.
        If Not (ChangeTracker.State = ObjectState.Added OrElse ChangeTracker.State = ObjectState.Deleted) Then
            ChangeTracker.State = ObjectState.Modified
        End If

        ' The event is declared Private, so handlers can subscribe to it only through the
        ' INotifyPropertyChanged interface.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    'Raise Property Changed Event for Navigation property
    Protected Overridable Sub OnNavigationPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    #End Region

End Class

''' <summary>
''' ProductDescription follows the same tracking, serialization and fixup pattern as
''' ProductCategory. In addition, it ties each linked ProductModelProductDescription row to its own
''' tracker for cascade deletion.
''' </summary>
<KnownType(GetType(ProductModelProductDescription))>
<DataContract(IsReference:=True)>
Public Class ProductDescription
    Implements IObjectWithChangeTracker, INotifyPropertyChanged

    #Region "Primitive Properties"

    <DataMember()> _
    Public Property ProductDescriptionID As Integer
        Get
            Return _productDescriptionID
        End Get
        Set(value As Integer)
            If Not (Object.Equals(_productDescriptionID, value)) Then
                ' As with the category ID, the key can change only while tracking is off or the
                ' object is Added.
                If ChangeTracker.ChangeTrackingEnabled AndAlso ChangeTracker.State <> ObjectState.Added Then
                    Throw New InvalidOperationException("The property 'ProductDescriptionID' is part of the object's key and cannot be changed. Changes to key properties can only be made when the object is not being tracked or is in the Added state.")
                End If
                _productDescriptionID = value
                OnPropertyChanged("ProductDescriptionID")
            End If
        End Set
    End Property
    Private _productDescriptionID As Integer

    <DataMember()>
    Public Property Description As String
        Get
            Return _description
        End Get
        Set(value As String)
            ' An unchanged Description leaves the tracker state as it is, because
            ' OnPropertyChanged is reached only on a real change.
            If Not (Object.Equals(_description, value)) Then
                _description = value
                OnPropertyChanged("Description")
            End If
        End Set
    End Property
    Private _description As String

    <DataMember()>
    Public Property rowguid As System.Guid
        Get
            Return _rowguid
        End Get
        Set(value As System.Guid)
            If Not (Object.Equals(_rowguid, value)) Then
                _rowguid = value
                OnPropertyChanged("rowguid")
            End If
        End Set
    End Property
    Private _rowguid As System.Guid

    <DataMember()>
    Public Property ModifiedDate As Date
        Get
            Return _modifiedDate
        End Get
        Set(value As Date)
            If Not (Object.Equals(_modifiedDate, value)) Then
                _modifiedDate = value
                OnPropertyChanged("ModifiedDate")
            End If
        End Set
    End Property
    Private _modifiedDate As Date

    #End Region

    #Region "Navigation Properties"

    <DataMember()>
    Public Property ProductModelProductDescriptions As TrackableCollection(Of ProductModelProductDescription)
        Get
            ' The lazily created collection always has FixupProductModelProductDescriptions
            ' attached before the collection is first returned.
            If _productModelProductDescriptions Is Nothing Then
                _productModelProductDescriptions = New TrackableCollection(Of ProductModelProductDescription)()
                AddHandler _productModelProductDescriptions.CollectionChanged, AddressOf FixupProductModelProductDescriptions
            End If
            Return _productModelProductDescriptions
        End Get
        Set(value As TrackableCollection(Of ProductModelProductDescription))
            If Not ReferenceEquals(_productModelProductDescriptions, value) Then
                ' Swapping the collection is refused while tracking is on, because the tracker is
                ' told about link additions and removals only through CollectionChanged.
                If ChangeTracker.ChangeTrackingEnabled Then
                    Throw New InvalidOperationException("Cannot set the FixupChangeTrackingCollection when ChangeTracking is enabled")
                End If

                If _productModelProductDescriptions IsNot Nothing Then
                    RemoveHandler _productModelProductDescriptions.CollectionChanged, AddressOf FixupProductModelProductDescriptions
                    ' Each item in the outgoing collection is unsubscribed from this description's
                    ' state changes, so a later delete of this description no longer reaches those
                    ' rows.
                    For Each item As ProductModelProductDescription In _productModelProductDescriptions
                        RemoveHandler ChangeTracker.ObjectStateChanging, AddressOf item.HandleCascadeDelete
                    Next
                End If
                _productModelProductDescriptions = value
                If _productModelProductDescriptions IsNot Nothing Then
                    AddHandler _productModelProductDescriptions.CollectionChanged, AddressOf FixupProductModelProductDescriptions
                    ' Items already in the incoming collection are subscribed here, because
                    ' putting them there raised no CollectionChanged that would have subscribed
                    ' them.
                    For Each item As ProductModelProductDescription In _productModelProductDescriptions
                        AddHandler ChangeTracker.ObjectStateChanging, AddressOf item.HandleCascadeDelete
                    Next
                End If
                ' The swap raises PropertyChanged but leaves the tracker state unchanged.
                OnNavigationPropertyChanged("ProductModelProductDescriptions")
            End If
        End Set
    End Property
    Private _productModelProductDescriptions As TrackableCollection(Of ProductModelProductDescription)

    #End Region

    #Region "Change Tracking "

    <DataMember()> _
    Public Property ChangeTracker As ObjectChangeTracker Implements IObjectWithChangeTracker.ChangeTracker
        Get
            If _changeTracker Is Nothing Then
                _changeTracker = New ObjectChangeTracker()
                ' The lazily created tracker is wired to HandleObjectStateChanging. The same
                ' tracker also carries each link row's HandleCascadeDelete, which is attached in
                ' the fixup and in the collection setter.
                AddHandler _changeTracker.ObjectStateChanging, AddressOf HandleObjectStateChanging
            End If
            Return _changeTracker
        End Get
        Set(value As ObjectChangeTracker)
            ' When the tracker is replaced, only this class's own handler is moved; the link rows'
            ' HandleCascadeDelete subscriptions stay attached to the tracker they were added to.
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

    Private Sub HandleObjectStateChanging(sender As Object, e As ObjectStateChangingEventArgs)
        ' Moving to Deleted clears the link collection. Each row then goes through
        ' FixupProductModelProductDescriptions, within the limits of what the collection reports
        ' as removed.
        If e.NewState = ObjectState.Deleted Then
            ClearNavigationProperties()
        End If
    End Sub

    #End Region

    #Region "Deserialization Method"

    Protected Property IsDeserializing As Boolean
        Get
            Return _isDeserializing
        End Get
        Private Set(value As Boolean)
            _isDeserializing = value
        End Set
    End Property
    Private _isDeserializing As Boolean

    ''' <summary>
    ''' Sets change tracking and other events when the object is deserialized.
    ''' </summary>
    ''' <param name="context"></param>
    ''' <remarks></remarks>
    <OnDeserializing()> Public Sub OnDeserializingMethod(context As StreamingContext)
        ' While this flag is set, the fixups are skipped, so restored link rows are neither
        ' re-pointed nor subscribed for cascade deletion.
        IsDeserializing = True
    End Sub

    ''' <summary>
    ''' Sets change tracking and other events after deserialization.
    ''' </summary>
    ''' <param name="context"></param>
    ''' <remarks></remarks>
    <OnDeserialized()> Public Sub OnDeserializedMethod(context As StreamingContext)
        IsDeserializing = False
        ' Tracking begins only after the whole object has been restored.
        ChangeTracker.ChangeTrackingEnabled = True
    End Sub

    Protected Overridable Sub ClearNavigationProperties()
        ' Clearing the collection is the only relation cleanup this class needs, because it holds
        ' no single-valued reference.
        ProductModelProductDescriptions.Clear()
    End Sub

    ''' <summary>
    ''' Handles FixupProductModelProductDescriptions when the Navigation Collection is changed.
    ''' </summary>
    ''' <param name="sender">The Collection raising the event</param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub FixupProductModelProductDescriptions(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        ' This guard matches the category class: relations restored from the stream are left
        ' exactly as they arrived.
        If IsDeserializing Then
            Return
        End If

        If e.NewItems IsNot Nothing Then
            For Each item As ProductModelProductDescription In e.NewItems
                ' Each new link row is pointed back at this description and, when tracking is on,
                ' the addition is recorded under "ProductModelProductDescriptions".
                item.ProductDescription = Me

                If ChangeTracker.ChangeTrackingEnabled Then
                    If Not item.ChangeTracker.ChangeTrackingEnabled Then
                        item.StartTracking()
                    End If
                    ChangeTracker.RecordAdditionToCollectionProperties("ProductModelProductDescriptions", item)
                End If
                ' This subscription is made whether or not tracking is on, so every row added
                ' through the collection follows this description's state changes.
                AddHandler ChangeTracker.ObjectStateChanging, AddressOf item.HandleCascadeDelete
            Next
        End If

        If e.OldItems IsNot Nothing Then
            For Each item As ProductModelProductDescription In e.OldItems
                If ReferenceEquals(item.ProductDescription, Me) Then
                    item.ProductDescription = Nothing
                End If

                If ChangeTracker.ChangeTrackingEnabled Then
                    ChangeTracker.RecordRemovalFromCollectionProperties("ProductModelProductDescriptions", item)
                    ' When tracking is on, a removed row that already existed is marked deleted
                    ' rather than just detached. A row still in the Added state is only unlinked,
                    ' since it was never stored.
                    If item.ChangeTracker.State <> ObjectState.Added Then
                        item.MarkAsDeleted()
                    End If
                End If
                ' The row stops listening to this description's state changes once it leaves the
                ' collection, so a later delete here no longer reaches it.
                RemoveHandler ChangeTracker.ObjectStateChanging, AddressOf item.HandleCascadeDelete
            Next
        End If
    End Sub

    #End Region

    #Region "INotifyPropertyChanged"

    ''' <summary>
    ''' Event that gets raised when a property changes
    ''' </summary>
    Private Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Protected Overridable Sub OnPropertyChanged(propertyName As String)
        ' As in ProductCategory, any change to a scalar property moves the state to Modified,
        ' except from Added or Deleted.
        If Not (ChangeTracker.State = ObjectState.Added OrElse ChangeTracker.State = ObjectState.Deleted) Then
            ChangeTracker.State = ObjectState.Modified
        End If

        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    'Raise Property Changed Event for Navigation property
    Protected Overridable Sub OnNavigationPropertyChanged(propertyName As String)
        ' Navigation changes only notify listeners; the tracker state is left as it is.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    #End Region

End Class
