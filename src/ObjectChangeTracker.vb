Imports System.Runtime.CompilerServices
Imports System.Runtime.Serialization

''' <summary>
''' The state and the recorded changes of one self-tracking entity. A new object starts Added with
''' tracking off; the State changes whether or not tracking is on, while original values and
''' collection changes are recorded only while tracking is on.
''' </summary>
<DataContract()>
Public Class ObjectChangeTracker

    Public Event ObjectStateChanging As EventHandler(Of ObjectStateChangingEventArgs)

    ''' <summary>
    ''' A tracker read from a stream keeps the state it arrived with while its entity's other members
    ''' are read, until the entity turns tracking on.
    ''' </summary>
    Public Property State() As ObjectState
        Get
            Return _objectState
        End Get
        Set(ByVal value As ObjectState)
            If _objectState <> value AndAlso Not _isDeserializing Then
                RaiseEvent ObjectStateChanging(Me, New ObjectStateChangingEventArgs() With {.NewState = value})
                _objectState = value
            End If
        End Set
    End Property
    <DataMember(Name:="State")>
    Private _objectState As ObjectState = ObjectState.Added
    Private _isDeserializing As Boolean

    <OnDeserializing()>
    Private Sub OnDeserializingMethod(ByVal context As StreamingContext)
        _isDeserializing = True
    End Sub

    Public Property ChangeTrackingEnabled() As Boolean
        Get
            Return _changeTrackingEnabled
        End Get
        Set(ByVal value As Boolean)
            _changeTrackingEnabled = value
            _isDeserializing = False
        End Set
    End Property
    Private _changeTrackingEnabled As Boolean

    <DataMember()>
    Public Property OriginalValues() As OriginalValuesDictionary
        Get
            If _originalValues Is Nothing Then
                _originalValues = New OriginalValuesDictionary()
            End If
            Return _originalValues
        End Get
        Set(ByVal value As OriginalValuesDictionary)
            _originalValues = value
        End Set
    End Property
    Private _originalValues As OriginalValuesDictionary

    ''' <summary>
    ''' Objects added to each collection property while tracked, by property name.
    ''' </summary>
    <DataMember()>
    Public Property ObjectsAddedToCollectionProperties() As Dictionary(Of String, ObjectList)
        Get
            If _objectsAdded Is Nothing Then
                _objectsAdded = New Dictionary(Of String, ObjectList)()
            End If
            Return _objectsAdded
        End Get
        Set(ByVal value As Dictionary(Of String, ObjectList))
            _objectsAdded = value
        End Set
    End Property
    Private _objectsAdded As Dictionary(Of String, ObjectList)

    ''' <summary>
    ''' Objects removed from each collection property while tracked, by property name.
    ''' </summary>
    <DataMember()>
    Public Property ObjectsRemovedFromCollectionProperties() As Dictionary(Of String, ObjectList)
        Get
            If _objectsRemoved Is Nothing Then
                _objectsRemoved = New Dictionary(Of String, ObjectList)()
            End If
            Return _objectsRemoved
        End Get
        Set(ByVal value As Dictionary(Of String, ObjectList))
            _objectsRemoved = value
        End Set
    End Property
    Private _objectsRemoved As Dictionary(Of String, ObjectList)

    ''' <summary>
    ''' The keys of the entity's references as a context loaded them, by relationship name.
    ''' </summary>
    Public ReadOnly Property ReferenceKeyValues() As Dictionary(Of String, System.Data.Entity.Core.EntityKey)
        Get
            If _referenceKeyValues Is Nothing Then
                _referenceKeyValues = New Dictionary(Of String, System.Data.Entity.Core.EntityKey)()
            End If
            Return _referenceKeyValues
        End Get
    End Property
    Private _referenceKeyValues As Dictionary(Of String, System.Data.Entity.Core.EntityKey)

    ''' <summary>
    ''' Keeps the first value a property had once tracked; later changes keep that original.
    ''' </summary>
    Public Sub RecordOriginalValue(ByVal propertyName As String, ByVal value As Object)
        If ChangeTrackingEnabled AndAlso Not OriginalValues.ContainsKey(propertyName) Then
            OriginalValues(propertyName) = value
        End If
    End Sub

    ''' <summary>
    ''' Adding back an object that was recorded as removed cancels the removal.
    ''' </summary>
    Public Sub RecordAdditionToCollectionProperties(ByVal propertyName As String, ByVal value As Object)
        If Not RemoveRecord(ObjectsRemovedFromCollectionProperties, propertyName, value) Then
            AddRecord(ObjectsAddedToCollectionProperties, propertyName, value)
        End If
    End Sub

    ''' <summary>
    ''' Removing an object that was recorded as added cancels the addition.
    ''' </summary>
    Public Sub RecordRemovalFromCollectionProperties(ByVal propertyName As String, ByVal value As Object)
        If Not RemoveRecord(ObjectsAddedToCollectionProperties, propertyName, value) Then
            AddRecord(ObjectsRemovedFromCollectionProperties, propertyName, value)
        End If
    End Sub

    Private Shared Sub AddRecord(ByVal records As Dictionary(Of String, ObjectList), ByVal propertyName As String, ByVal value As Object)
        If Not records.ContainsKey(propertyName) Then
            records(propertyName) = New ObjectList()
        End If
        If Not records(propertyName).Contains(value) Then
            records(propertyName).Add(value)
        End If
    End Sub

    Private Shared Function RemoveRecord(ByVal records As Dictionary(Of String, ObjectList), ByVal propertyName As String, ByVal value As Object) As Boolean
        Return records.ContainsKey(propertyName) AndAlso records(propertyName).Remove(value)
    End Function

    ''' <summary>
    ''' Forgets every recorded change.
    ''' </summary>
    Friend Sub ClearRecords()
        OriginalValues.Clear()
        ObjectsAddedToCollectionProperties.Clear()
        ObjectsRemovedFromCollectionProperties.Clear()
    End Sub

End Class

Public Module ObjectWithChangeTrackerExtensions

    <Extension()>
    Public Sub StartTracking(ByVal trackingItem As IObjectWithChangeTracker)
        trackingItem.ChangeTracker.ChangeTrackingEnabled = True
    End Sub

    ''' <summary>
    ''' Tracking is turned on first, so the fixups that the Deleted transition runs record the
    ''' removals and cascade to the dependents.
    ''' </summary>
    <Extension()>
    Public Sub MarkAsDeleted(ByVal trackingItem As IObjectWithChangeTracker)
        trackingItem.ChangeTracker.ChangeTrackingEnabled = True
        trackingItem.ChangeTracker.State = ObjectState.Deleted
    End Sub

    ''' <summary>
    ''' Turns tracking on, sets Unchanged and forgets the recorded changes.
    ''' </summary>
    <Extension()>
    Public Sub MarkAsUnchanged(ByVal trackingItem As IObjectWithChangeTracker)
        trackingItem.ChangeTracker.ChangeTrackingEnabled = True
        trackingItem.ChangeTracker.State = ObjectState.Unchanged
        trackingItem.ChangeTracker.ClearRecords()
    End Sub

End Module
