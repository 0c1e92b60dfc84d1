Imports System.ComponentModel
Imports System.Runtime.Serialization

'''<summary>
''' A line of a sales order. SalesOrderID is both part of the key and the order's key, so the line
''' follows its order's deletion.
'''</summary>
<DataContract(IsReference:=True),  _
 KnownType(GetType(SalesOrderHeader))>  _
Public Class SalesOrderDetail
    Implements IObjectWithChangeTracker, INotifyPropertyChanged
    
    #Region "Primitive Properties"
    
    ''' <summary>
    ''' Same key rule as SalesOrderDetailID, plus the detaching below; an equal value returns before
    ''' any check.
    ''' </summary>
    <DataMember()>  _
    Public Property SalesOrderID() As Integer
        Get
            Return _salesOrderID
        End Get
        Set
            If (Not (Object.Equals(_salesOrderID, value))) Then
                If (ChangeTracker.ChangeTrackingEnabled AndAlso ChangeTracker.State <> ObjectState.Added) Then
                    Throw New InvalidOperationException("The property 'SalesOrderID' is part of the object's key and cannot be changed. Changes to key properties can only be made when the object is not being tracked or is in the Added state.")
                End If
                ' An order whose ID no longer matches the new key is detached; skipped while
                ' deserializing, as in CustomerAddress.
                If Not (IsDeserializing) Then
                    ' Example: a line on order 3 set to 4 drops the order, whose fixup also takes
                    ' the line out of that order's collection; set to 3, the line keeps its order.
                    ' The order is cleared before the field changes, and a fixup with no order
                    ' writes no SalesOrderID back.
                    If (Not (Me.SalesOrderHeader Is Nothing)) AndAlso (Not (Object.Equals(Me.SalesOrderHeader.SalesOrderID, value))) Then
                        Me.SalesOrderHeader = Nothing
                    End If
                End If
                _salesOrderID = value
                OnPropertyChanged("SalesOrderID")
            End If
        End Set
    End Property
    Private _salesOrderID As Integer
    
    ''' <summary>
    ''' Second part of the key: with tracking on it changes only while Added, so a tracked Unchanged
    ''' line with ID 10 throws when set to 11.
    ''' </summary>
    <DataMember()>  _
    Public Property SalesOrderDetailID() As Integer
        Get
            Return _salesOrderDetailID
        End Get
        Set
            If (Not (Object.Equals(_salesOrderDetailID, value))) Then
                If (ChangeTracker.ChangeTrackingEnabled AndAlso ChangeTracker.State <> ObjectState.Added) Then
                    Throw New InvalidOperationException("The property 'SalesOrderDetailID' is part of the object's key and cannot be changed. Changes to key properties can only be made when the object is not being tracked or is in the Added state.")
                End If
                _salesOrderDetailID = value
                OnPropertyChanged("SalesOrderDetailID")
            End If
        End Set
    End Property
    Private _salesOrderDetailID As Integer
    
    #End Region
    
    #Region "Navigation Properties"
    
    <DataMember()>  _
    Public Property SalesOrderHeader() As SalesOrderHeader
        Get
            Return _salesOrderHeader
        End Get
        Set
            ' A reference comparison, so assigning the order already held does nothing, which ends
            ' any round trip through the fixup's collection calls.
            If Not (_salesOrderHeader Is value) Then
                If ((ChangeTracker.ChangeTrackingEnabled _
                            AndAlso ChangeTracker.State <> ObjectState.Added) _
                            AndAlso (Not (value) Is Nothing)) Then
                    If Not (Object.Equals(Me.SalesOrderID, value.SalesOrderID)) Then
                        Throw New InvalidOperationException("The principal end of an identifying relationship can only be changed when the dependent end is in the Added state.")
                    End If
                End If
                ' The field changes before the fixup, so collection calls made there already see
                ' the new order; the previous one is handed over to be unlinked and recorded.
                Dim previousValue As SalesOrderHeader = Me._salesOrderHeader
                Me._salesOrderHeader = value
                FixupSalesOrderHeader(previousValue)
                OnNavigationPropertyChanged("SalesOrderHeader")
            End If
        End Set
    End Property
    Private _salesOrderHeader As SalesOrderHeader
    
    #End Region
    
    #Region "INotifyPropertyChanged Members"
    
    ''' <summary>
    ''' Unchanged or Modified lines become Modified; Added and Deleted lines keep their state.
    ''' </summary>
    Protected Overridable Sub OnPropertyChanged(ByVal propertyName As String)
        If ChangeTracker.State <> ObjectState.Added AndAlso ChangeTracker.State <> ObjectState.Deleted Then
            ChangeTracker.State = ObjectState.Modified
        End If
        
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
    
    Protected Overridable Sub OnNavigationPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub
    
    Private Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    
    #End Region
    
    #Region "Change Tracking"
    
    <DataMember()>  _
    Public Property ChangeTracker() As ObjectChangeTracker Implements IObjectWithChangeTracker.ChangeTracker
        Get
            If (_changeTracker Is Nothing) Then
                _changeTracker = New ObjectChangeTracker
                AddHandler _changeTracker.ObjectStateChanging, AddressOf HandleObjectStateChanging
            End If
            Return _changeTracker
        End Get
        Set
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
    
    ''' <summary>
    ''' Deletion clears the order through the property: Nothing passes the identifying check, and
    ''' the fixup removes the line from the order's collection.
    ''' </summary>
    Private Sub HandleObjectStateChanging(ByVal sender As Object, ByVal e As ObjectStateChangingEventArgs)
        If e.NewState = ObjectState.Deleted Then
            ClearNavigationProperties()
        End If
    End Sub
    
    ''' <summary>
    ''' Friend and shaped like an ObjectStateChanging handler, so a principal's tracker can call it
    ''' directly, as ProductModel does for its links.
    ''' </summary>
    Friend Sub HandleCascadeDelete(ByVal sender As Object, ByVal e As ObjectStateChangingEventArgs)
        ' When the order moves to Deleted, this line is marked deleted as well.
        If e.NewState = ObjectState.Deleted Then
            Me.MarkAsDeleted()
        End If
    End Sub
    
    ''' <summary>
    ''' Toggled only by the serialization callbacks; while True, FixupSalesOrderHeader returns at
    ''' once.
    ''' </summary>
    Protected Property IsDeserializing() As Boolean
        Get
            Return _isDeserializing
        End Get
        Private Set
            _isDeserializing = value
        End Set
    End Property
    Private _isDeserializing As Boolean
    
    <OnDeserializing()>  _
    Public Sub OnDeserializingMethod(ByVal context As StreamingContext)
        IsDeserializing = True
    End Sub
    
    ''' <summary>
    ''' Tracking is switched on once the line is read, so a line received this way records changes
    ''' from then on.
    ''' </summary>
    <OnDeserialized()>  _
    Public Sub OnDeserializedMethod(ByVal context As StreamingContext)
        IsDeserializing = False
        ChangeTracker.ChangeTrackingEnabled = true
    End Sub
    
    Protected Overridable Sub ClearNavigationProperties()
        Me.SalesOrderHeader = Nothing
    End Sub
    
    #End Region
    
    #Region "Association Fixup"
    
    Private Sub FixupSalesOrderHeader(ByVal previousValue As SalesOrderHeader)
        If IsDeserializing Then
        	Exit Sub
        End If
        
        ' Each collection call is guarded by Contains, so a fixup started by the collection's own
        ' Add or Remove neither adds nor removes the line a second time.
        If (Not (previousValue) Is Nothing) AndAlso previousValue.SalesOrderDetails.Contains(Me) Then
            previousValue.SalesOrderDetails.Remove(Me)
        End If
        
        If (Not (Me.SalesOrderHeader) Is Nothing) Then
            If (Not (Me.SalesOrderHeader.SalesOrderDetails.Contains(Me))) Then
                Me.SalesOrderHeader.SalesOrderDetails.Add(Me)
            End If
            ' Copies the order's key, so order 3 gives SalesOrderID 3; the setter then finds a
            ' matching header and keeps it.
            SalesOrderID = Me.SalesOrderHeader.SalesOrderID 
        End If
        
        If ChangeTracker.ChangeTrackingEnabled Then
            ' Going from A to B records A as the original; going back from B to A finds A stored
            ' and deletes the entry, so a reference returned to its original no longer counts as
            ' changed.
            If ChangeTracker.OriginalValues.ContainsKey("SalesOrderHeader")  _
                        AndAlso (ChangeTracker.OriginalValues("SalesOrderHeader") Is Me.SalesOrderHeader) Then
                ChangeTracker.OriginalValues.Remove("SalesOrderHeader")
            Else
                ChangeTracker.RecordOriginalValue("SalesOrderHeader", previousValue)
            End If
            ' A new order joining a tracked line starts tracking too.
            If (Not (Me.SalesOrderHeader) Is Nothing) AndAlso (Not (Me.SalesOrderHeader.ChangeTracker.ChangeTrackingEnabled)) Then
                Me.SalesOrderHeader.StartTracking()
            End If
        End If
    End Sub
    
    #End Region
    
End Class
