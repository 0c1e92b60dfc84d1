Imports System.ComponentModel
Imports System.Runtime.Serialization

''' <summary>
''' Each ProductModelProductDescription in the collection follows this model's deletion, and items
''' removed from the collection while tracked are marked deleted.
''' </summary>
<KnownType(GetType(ProductModelProductDescription))>
<DataContract(IsReference:=True)>
Public Class ProductModel
    Implements IObjectWithChangeTracker, INotifyPropertyChanged

    #Region "Primitive Properties"

    ''' <summary>
    ''' ProductModelID is the key: with tracking on it can change only in the Added state. So a
    ''' tracked Unchanged model with ID 8 throws when set to 9, while an untracked or Added one
    ''' accepts it. Assigning the current value skips the check and never throws.
    ''' </summary>
    <DataMember()> _
    Public Property ProductModelID As Integer
        Get
            Return _productModelID
        End Get
        Set(value As Integer)
            If Not (Object.Equals(_productModelID, value)) Then
                If ChangeTracker.ChangeTrackingEnabled AndAlso ChangeTracker.State <> ObjectState.Added Then
                    Throw New InvalidOperationException("The property 'ProductModelID' is part of the object's key and cannot be changed. Changes to key properties can only be made when the object is not being tracked or is in the Added state.")
                End If
                _productModelID = value
                OnPropertyChanged("ProductModelID")
            End If
        End Set
    End Property
    Private _productModelID As Integer

    #End Region

    #Region "Navigation Properties"

    ''' <summary>
    ''' The first read creates the collection and hooks FixupProductModelProductDescriptions to it,
    ''' so the getter never returns Nothing and every later Add or Remove runs the fixup.
    ''' </summary>
    <DataMember()>
    Public Property ProductModelProductDescriptions As TrackableCollection(Of ProductModelProductDescription)
        Get
            If _productModelProductDescriptions Is Nothing Then
                _productModelProductDescriptions = New TrackableCollection(Of ProductModelProductDescription)()
                AddHandler _productModelProductDescriptions.CollectionChanged, AddressOf FixupProductModelProductDescriptions
            End If
            Return _productModelProductDescriptions
        End Get
        Set(value As TrackableCollection(Of ProductModelProductDescription))
            ' Assigning the same instance returns at once, even while tracked; any other value,
            ' Nothing included, is refused once tracking is on.
            If Not ReferenceEquals(_productModelProductDescriptions, value) Then
                If ChangeTracker.ChangeTrackingEnabled Then
                    Throw New InvalidOperationException("Cannot set the FixupChangeTrackingCollection when ChangeTracking is enabled")
                End If

                ' The old collection's event and each old item's cascade-delete handler on this
                ' model's tracker are unhooked before the swap, so discarded items stop following
                ' this model's deletion; the items of the new collection are hooked in their
                ' place.
                If _productModelProductDescriptions IsNot Nothing Then
                    RemoveHandler _productModelProductDescriptions.CollectionChanged, AddressOf FixupProductModelProductDescriptions
                    For Each item As ProductModelProductDescription In _productModelProductDescriptions
                        RemoveHandler ChangeTracker.ObjectStateChanging, AddressOf item.HandleCascadeDelete
                    Next
                End If
                _productModelProductDescriptions = value
                If _productModelProductDescriptions IsNot Nothing Then
                    AddHandler _productModelProductDescriptions.CollectionChanged, AddressOf FixupProductModelProductDescriptions
                    For Each item As ProductModelProductDescription In _productModelProductDescriptions
                        AddHandler ChangeTracker.ObjectStateChanging, AddressOf item.HandleCascadeDelete
                    Next
                End If
                OnNavigationPropertyChanged("ProductModelProductDescriptions")
            End If
        End Set
    End Property
    Private _productModelProductDescriptions As TrackableCollection(Of ProductModelProductDescription)

    #End Region

    #Region "Change Tracking "

    ''' <summary>
    ''' Created on first read with HandleObjectStateChanging hooked; the setter moves that hook from
    ''' the old tracker to the new one, so an assigned or deserialized tracker still triggers the
    ''' clearing on deletion.
    ''' </summary>
    <DataMember()> _
    Public Property ChangeTracker As ObjectChangeTracker Implements IObjectWithChangeTracker.ChangeTracker
        Get
            If _changeTracker Is Nothing Then
                _changeTracker = New ObjectChangeTracker()
                AddHandler _changeTracker.ObjectStateChanging, AddressOf HandleObjectStateChanging
            End If
            Return _changeTracker
        End Get
        Set(value As ObjectChangeTracker)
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
    ''' On the way to Deleted the links are dropped from the collection; the links' own move to
    ''' Deleted comes from their HandleCascadeDelete, hooked to the same event.
    ''' </summary>
    Private Sub HandleObjectStateChanging(sender As Object, e As ObjectStateChangingEventArgs)
        If e.NewState = ObjectState.Deleted Then
            ClearNavigationProperties()
        End If
    End Sub

    #End Region

    #Region "Deserialization Method"

    ''' <summary>
    ''' Set only by the two serialization callbacks; while True the collection fixup returns at
    ''' once, so items filled in from the stream are taken as they are.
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

    <OnDeserializing()> Public Sub OnDeserializingMethod(context As StreamingContext)
        IsDeserializing = True
    End Sub

    ''' <summary>
    ''' Tracking is switched on once the graph is read, so a model received this way records changes
    ''' without a StartTracking call.
    ''' </summary>
    <OnDeserialized()> Public Sub OnDeserializedMethod(context As StreamingContext)
        IsDeserializing = False
        ChangeTracker.ChangeTrackingEnabled = True
    End Sub

    Protected Overridable Sub ClearNavigationProperties()
        ProductModelProductDescriptions.Clear()
    End Sub

    Private Sub FixupProductModelProductDescriptions(sender As Object, e As System.Collections.Specialized.NotifyCollectionChangedEventArgs)
        If IsDeserializing Then
            Return
        End If

        ' The cascade handler is hooked for every added item, tracked or not, which lets an
        ' untracked model's deletion still reach its links.
        If e.NewItems IsNot Nothing Then
            For Each item As ProductModelProductDescription In e.NewItems
                ' With the values in AddingToACollectionSetsTheReference, adding a link to model 8
                ' points the link at this model and gives it ProductModelID 8.
                item.ProductModel = Me

                If ChangeTracker.ChangeTrackingEnabled Then
                    ' An untracked item joining a tracked model starts tracking, so its own later
                    ' edits are recorded too.
                    If Not item.ChangeTracker.ChangeTrackingEnabled Then
                        item.StartTracking()
                    End If
                    ChangeTracker.RecordAdditionToCollectionProperties("ProductModelProductDescriptions", item)
                End If
                AddHandler ChangeTracker.ObjectStateChanging, AddressOf item.HandleCascadeDelete
            Next
        End If

        If e.OldItems IsNot Nothing Then
            For Each item As ProductModelProductDescription In e.OldItems
                ' The back-reference is cleared only while it still points here, so an item that
                ' left because it was pointed at another model keeps that model.
                If ReferenceEquals(item.ProductModel, Me) Then
                    item.ProductModel = Nothing
                End If

                If ChangeTracker.ChangeTrackingEnabled Then
                    ChangeTracker.RecordRemovalFromCollectionProperties("ProductModelProductDescriptions", item)
                    ' An item still Added stays Added; one in any other state, such as Unchanged,
                    ' is marked deleted.
                    If item.ChangeTracker.State <> ObjectState.Added Then
                        item.MarkAsDeleted()
                    End If
                End If
                RemoveHandler ChangeTracker.ObjectStateChanging, AddressOf item.HandleCascadeDelete
            Next
        End If
    End Sub

    #End Region

    #Region "INotifyPropertyChanged"

    Private Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' A scalar change turns Unchanged or Modified into Modified and leaves Added and Deleted
    ''' alone, so editing a new model keeps it Added and editing a deleted one keeps it Deleted.
    ''' </summary>
    Protected Overridable Sub OnPropertyChanged(propertyName As String)
        If Not (ChangeTracker.State = ObjectState.Added OrElse ChangeTracker.State = ObjectState.Deleted) Then
            ChangeTracker.State = ObjectState.Modified
        End If

        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Navigation changes only notify and leave the state untouched.
    ''' </summary>
    Protected Overridable Sub OnNavigationPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    #End Region

End Class
