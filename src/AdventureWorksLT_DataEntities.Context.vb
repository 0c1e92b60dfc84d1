' Defines the Entity Framework object context for the AdventureWorksLT_DataEntities container,
' along with serializable helper types used with it. Each constructor hands a connection and the
' container name to ObjectContext and then runs Initialize. Initialize turns off proxy creation
' and hooks materialization, so each queried entity that implements IObjectWithChangeTracker is
' marked unchanged and has its reference key values stored. Entity sets are created on first
' access and cached for the life of the context. The dictionary, list and event-args types carry
' original values, object lists and a target state.
Option Strict On

#If Not SILVERLIGHT Then
Imports System.Data.Objects
#End If
Imports System.Runtime.Serialization


Public Class AdventureWorksLT_DataEntities
    Inherits ObjectContext

    ''' <summary>
    ''' The "name=" form makes the Entity Framework look up a named connection string in the
    ''' application configuration rather than read this text as the connection string itself.
    ''' </summary>
    Public Const SettingsConnectionString As String = "name=AdventureWorksLT_DataEntities"

    ''' <summary>
    ''' Becomes the default container of every context instance, so the unqualified entity set names
    ''' given to CreateObjectSet below are resolved inside it.
    ''' </summary>
    Public Const ContainerName As String = "AdventureWorksLT_DataEntities"
    #Region "Constructors"

    '''<summary>
    '''Initialize a new AdventureWorksLT_DataEntities object.
    '''</summary>
    Public Sub New()
        ' The parameterless form takes its connection from the configuration entry named above.
        MyBase.New(SettingsConnectionString, ContainerName)
        Me.Initialize()
    End Sub

    '''<summary>
    '''Initialize a new AdventureWorksLT_DataEntities object.
    '''</summary>
    Public Sub New(ByVal connectionString As String)
        ' The string may be a full entity connection string or another "name=" reference.
        MyBase.New(connectionString, ContainerName)
        Me.Initialize()
    End Sub

    '''<summary>
    '''Initialize a new AdventureWorksLT_DataEntities object.
    '''</summary>
    Public Sub New(ByVal connection As System.Data.Entity.Core.EntityClient.EntityConnection)
        ' The context uses the caller's existing connection instead of building one.
        MyBase.New(connection, ContainerName)
        Me.Initialize()
    End Sub

    ''' <summary>
    ''' Every constructor calls this after the base is built, so each instance gets the same options
    ''' and exactly one materialization handler.
    ''' </summary>
    Private Sub Initialize()
        ' With proxies off, queries return instances of the declared entity classes rather than
        ' generated runtime subclasses.
        Me.ContextOptions.ProxyCreationEnabled = False
        AddHandler ObjectMaterialized, AddressOf HandleObjectMaterialized
    End Sub

    ''' <summary>
    ''' Runs for each entity the context creates from query results; entities that do not implement
    ''' IObjectWithChangeTracker are left untouched.
    ''' </summary>
    Private Sub HandleObjectMaterialized(sender As Object, _
                                         e As ObjectMaterializedEventArgs)
        Dim entity As IObjectWithChangeTracker = TryCast(e.Entity,  _
                                                         IObjectWithChangeTracker)
        If (entity IsNot Nothing) Then
            ' Saved so the tracker's enabled flag is restored to exactly its prior value even if
            ' MarkAsUnchanged throws; without the Finally, a failure could leave tracking in
            ' whatever state MarkAsUnchanged set.
            Dim originalValue As Boolean = entity.ChangeTracker.ChangeTrackingEnabled
            Try
                entity.MarkAsUnchanged()
            Finally
                entity.ChangeTracker.ChangeTrackingEnabled = originalValue
            End Try
            ' Reached only after MarkAsUnchanged succeeds, because an exception from it leaves the
            ' handler before this line.
            Me.StoreReferenceKeyValues(entity)
        End If
    End Sub

    #End Region

    #Region "ObjectSet Properties"

    ''' <summary>
    ''' Each set property creates its ObjectSet on first read and keeps it in the backing field, so
    ''' later reads on the same context return that instance; the string must equal the entity set
    ''' name in the container.
    ''' </summary>
    Public ReadOnly Property Addresses() As ObjectSet(Of Address)
        Get
            If (Me._addresses Is Nothing) Then
                Me._addresses = MyBase.CreateObjectSet(Of Address)("Addresses")
            End If
            Return Me._addresses
        End Get
    End Property
    Private _addresses As ObjectSet(Of Address)

    Public ReadOnly Property Customers() As ObjectSet(Of Customer)
        Get
            If (Me._customers Is Nothing) Then
                Me._customers = MyBase.CreateObjectSet(Of Customer)("Customers")
            End If
            Return Me._customers
        End Get
    End Property
    Private _customers As ObjectSet(Of Customer)

    Public ReadOnly Property CustomerAddresses() As ObjectSet(Of CustomerAddress)
        Get
            If (Me._customerAddresses Is Nothing) Then
                Me._customerAddresses = MyBase.CreateObjectSet(Of CustomerAddress)("CustomerAddresses")
            End If
            Return Me._customerAddresses
        End Get
    End Property
    Private _customerAddresses As ObjectSet(Of CustomerAddress)

    Public ReadOnly Property Products() As ObjectSet(Of Product)
        Get
            If (Me._products Is Nothing) Then
                Me._products = MyBase.CreateObjectSet(Of Product)("Products")
            End If
            Return Me._products
        End Get
    End Property
    Private _products As ObjectSet(Of Product)

    Public ReadOnly Property ProductCategories() As ObjectSet(Of ProductCategory)
        Get
            If (Me._productCategories Is Nothing) Then
                    Me._productCategories = MyBase.CreateObjectSet(Of ProductCategory)("ProductCategories")
            End If
            Return Me._productCategories
        End Get
    End Property
    Private _productCategories As ObjectSet(Of ProductCategory)

    Public ReadOnly Property ProductDescriptions() As ObjectSet(Of ProductDescription)
        Get
            If (Me._productDescriptions Is Nothing) Then
                    Me._productDescriptions = MyBase.CreateObjectSet(Of ProductDescription)("ProductDescriptions")
            End If
            Return Me._productDescriptions
        End Get
    End Property
    Private _productDescriptions As ObjectSet(Of ProductDescription)

    Public ReadOnly Property ProductModels() As ObjectSet(Of ProductModel)
        Get
            If (Me._productModels Is Nothing) Then
                    Me._productModels = MyBase.CreateObjectSet(Of ProductModel)("ProductModels")
            End If
            Return Me._productModels
        End Get
    End Property
    Private _productModels As ObjectSet(Of ProductModel)

    Public ReadOnly Property ProductModelProductDescriptions() As ObjectSet(Of ProductModelProductDescription)
        Get
            If (Me._productModelProductDescriptions Is Nothing) Then
                    Me._productModelProductDescriptions = MyBase.CreateObjectSet(Of ProductModelProductDescription)("ProductModelProductDescriptions")
            End If
            Return Me._productModelProductDescriptions
        End Get
    End Property
    Private _productModelProductDescriptions As ObjectSet(Of ProductModelProductDescription)

    Public ReadOnly Property SalesOrderDetails() As ObjectSet(Of SalesOrderDetail)
        Get
            If (Me._salesOrderDetails Is Nothing) Then
                    Me._salesOrderDetails = MyBase.CreateObjectSet(Of SalesOrderDetail)("SalesOrderDetails")
            End If
            Return Me._salesOrderDetails
        End Get
    End Property
    Private _salesOrderDetails As ObjectSet(Of SalesOrderDetail)

    Public ReadOnly Property SalesOrderHeaders() As ObjectSet(Of SalesOrderHeader)
        Get
            If (Me._salesOrderHeaders Is Nothing) Then
                    Me._salesOrderHeaders = MyBase.CreateObjectSet(Of SalesOrderHeader)("SalesOrderHeaders")
            End If
            Return Me._salesOrderHeaders
        End Get
    End Property
    Private _salesOrderHeaders As ObjectSet(Of SalesOrderHeader)

    #End Region

End Class

''' <summary>
''' These contract names fix the element names written when the dictionary is serialized, so both
''' sides of a data contract exchange must agree on them.
''' </summary>
<CollectionDataContract(Name:="OriginalValuesDictionary", _
                        ItemName:="OriginalValueForProperty", _
                        KeyName:="ReferencePropertyName", _
                        ValueName:="OriginalValue")> _
Public Class OriginalValuesDictionary
    Inherits Dictionary(Of String, Object)

End Class


''' <summary>
''' Each element is serialized under the name ObjectValue.
''' </summary>
<CollectionDataContract(ItemName:="ObjectValue")> _
Public Class ObjectList
    Inherits List(Of Object)

End Class


''' <summary>
''' Carries the ObjectState an object is moving to, for handlers of a state change.
''' </summary>
Public Class ObjectStateChangingEventArgs
    Inherits EventArgs

    Public Property NewState() As ObjectState
        Get
            Return Me._NewState
        End Get
        Set(ByVal value As ObjectState)
            Me._NewState = value
        End Set
    End Property
    Private _NewState As ObjectState

End Class
