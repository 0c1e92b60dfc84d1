Imports System.ComponentModel
Imports System.Runtime.Serialization

''' <summary>
''' A product of a category. ProductCategory and ProductCategoryID are kept in step from either
''' side, and the category's Products collection follows.
''' </summary>
<DataContract(IsReference:=True)>
<KnownType(GetType(ProductCategory))>
Public Class Product
    Implements IObjectWithChangeTracker, INotifyPropertyChanged

    #Region "Primitive Properties"

    ''' <summary>
    ''' The key rules are the same as in Customer: a tracked product that is no longer Added throws
    ''' on a new ID.
    ''' </summary>
    <DataMember()> _
    Public Property ProductID As Integer
        Get
            Return _productID
        End Get
        Set(value As Integer)
            If Not (Object.Equals(_productID, value)) Then
                If ChangeTracker.ChangeTrackingEnabled AndAlso ChangeTracker.State <> ObjectState.Added Then
                    Throw New InvalidOperationException("The property 'ProductID' is part of the object's key and cannot be changed. Changes to key properties can only be made when the object is not being tracked or is in the Added state.")
                End If
                _productID = value
                OnPropertyChanged("ProductID")
            End If
        End Set
    End Property
    Private _productID As Integer

    <DataMember()>
    Public Property ProductCategoryID As System.Nullable(Of Integer)
        Get
            Return _productCategoryID
        End Get
        Set(value As System.Nullable(Of Integer))
            If Not (Object.Equals(_productCategoryID, value)) Then
                ' Records the old key only if tracking is on and no original has been kept yet.
                ChangeTracker.RecordOriginalValue("ProductCategoryID", _productCategoryID)
                ' A key that no longer matches the referenced category drops the reference.
                If ProductCategory IsNot Nothing AndAlso Not (IsDeserializing) AndAlso Not (Object.Equals(ProductCategory.ProductCategoryID, value)) Then
                    ' Example: with a category of ID 5 attached, setting 6 clears the reference.
                    ' Its fixup removes the product from that category and sets the key to Nothing
                    ' through this setter, and then the outer call stores 6, so the product ends
                    ' with key 6 and no category.
                    ProductCategory = Nothing
                End If
                _productCategoryID = value
                OnPropertyChanged("ProductCategoryID")
            End If
        End Set
    End Property
    Private _productCategoryID As System.Nullable(Of Integer)

    #End Region

    #Region "Navigation Properties"

    ''' <summary>
    ''' Reference equality decides whether this is a change, so assigning the same category again
    ''' does nothing.
    ''' </summary>
    <DataMember()>
    Public Property ProductCategory As ProductCategory
        Get
            Return _productCategory
        End Get
        Set(value As ProductCategory)
            If Not Object.ReferenceEquals(_productCategory, value) Then
                Dim previousValue As ProductCategory = _productCategory
                _productCategory = value
                ' The field already holds the new category when the fixup runs.
                ' FixupProductCategory reads ProductCategory for the new side and gets the old one
                ' as its argument.
                FixupProductCategory(previousValue)
                OnNavigationPropertyChanged("ProductCategory")
            End If
        End Set
    End Property
    Private _productCategory As ProductCategory

    #End Region

    #Region "Change Tracking "

    ''' <summary>
    ''' Uses the same lazy creation and handler moving as Customer.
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

    Private Sub HandleObjectStateChanging(sender As Object, e As ObjectStateChangingEventArgs)
        If e.NewState = ObjectState.Deleted Then
            ' Clearing a set reference also nulls the key. Because this runs before the tracker
            ' stores Deleted, that key change first moves an Unchanged product to Modified, and
            ' the outer transition then sets Deleted.
            ClearNavigationProperties()
        End If
    End Sub

    #End Region

    #Region "Deserialization Method"

    ''' <summary>
    ''' Set only by the two serialization callbacks. While it is true, FixupProductCategory returns
    ''' at once and the key setter keeps a reference whose key does not match.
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

    <OnDeserialized()> Public Sub OnDeserializedMethod(context As StreamingContext)
        IsDeserializing = False
        ' Turns tracking on, which also lets the tracker apply state changes again.
        ChangeTracker.ChangeTrackingEnabled = True
    End Sub

    Protected Overridable Sub ClearNavigationProperties()
        ProductCategory = Nothing
    End Sub

    ''' <summary>
    ''' Keeps both ends and the key in line after the reference changes. The product leaves the old
    ''' category's Products, joins the new one's and takes its key, and under tracking the original
    ''' reference is recorded or cancelled. With skipKeys True, a cleared reference keeps its key;
    ''' the calls here leave it False.
    ''' </summary>
    Private Sub FixupProductCategory(previousValue As ProductCategory, Optional skipKeys As Boolean = False)
        If IsDeserializing Then
            Return
        End If

        ' Contains checks keep the removal here and the addition below from running twice for the
        ' same product.
        If previousValue IsNot Nothing AndAlso previousValue.Products.Contains(Me) Then
            previousValue.Products.Remove(Me)
        End If

        If ProductCategory IsNot Nothing Then
            If Not ProductCategory.Products.Contains(Me) Then
                ProductCategory.Products.Add(Me)
            End If
            ' Example: attaching a category of ID 3 sets ProductCategoryID to 3. The key setter
            ' then finds the key matching and keeps the reference.
            Me.ProductCategoryID = ProductCategory.ProductCategoryID
        Else
            If Not (skipKeys) Then
                Me.ProductCategoryID = Nothing
            End If
        End If

        If ChangeTracker.ChangeTrackingEnabled Then
            ' Setting the reference back to the recorded original cancels the change.
            If ChangeTracker.OriginalValues.ContainsKey("ProductCategory") AndAlso ChangeTracker.OriginalValues("ProductCategory") Is ProductCategory Then
                ChangeTracker.OriginalValues.Remove("ProductCategory")
            Else
                ChangeTracker.RecordOriginalValue("ProductCategory", previousValue)
            End If

            ' A category attached to a tracked product is tracked as well.
            If ProductCategory IsNot Nothing AndAlso Not ProductCategory.ChangeTracker.ChangeTrackingEnabled Then
                ProductCategory.StartTracking()
            End If
        End If
    End Sub

    #End Region

    #Region "INotifyPropertyChanged"

    Private Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The state rule is the same as in Customer: only Unchanged or Modified products become
    ''' Modified.
    ''' </summary>
    Protected Overridable Sub OnPropertyChanged(propertyName As String)
        If Not (ChangeTracker.State = ObjectState.Added OrElse ChangeTracker.State = ObjectState.Deleted) Then
            ChangeTracker.State = ObjectState.Modified
        End If

        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Reference changes notify listeners but leave the state alone. The key change that the fixup
    ''' makes is what marks the product Modified.
    ''' </summary>
    Protected Overridable Sub OnNavigationPropertyChanged(propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    #End Region

End Class
