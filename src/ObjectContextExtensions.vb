Imports System.Runtime.CompilerServices

''' <summary>
''' The self-tracking entities' extensions of ObjectContext and ObjectSet.
''' </summary>
Public Module ObjectContextExtensions

    ''' <summary>
    ''' Keeps with the entity's tracker the key of each of its references as the context loaded it,
    ''' by relationship name. An entity the context does not track has nothing to keep.
    ''' </summary>
    <Extension()>
    Public Sub StoreReferenceKeyValues(ByVal context As ObjectContext, ByVal entity As IObjectWithChangeTracker)
        Dim entry As ObjectStateEntry = Nothing
        If Not context.ObjectStateManager.TryGetObjectStateEntry(entity, entry) Then
            Return
        End If
        For Each relatedEnd As IRelatedEnd In entry.RelationshipManager.GetAllRelatedEnds()
            Dim reference As EntityReference = TryCast(relatedEnd, EntityReference)
            If reference IsNot Nothing AndAlso reference.EntityKey IsNot Nothing Then
                entity.ChangeTracker.ReferenceKeyValues(reference.RelationshipName) = reference.EntityKey
            End If
        Next
    End Sub

    ''' <summary>
    ''' Applies to the context the state that each tracker records in the graph reached from the
    ''' entity, through its references, its collections and the objects removed from them: Added
    ''' objects are inserted, Modified ones updated, Deleted ones deleted, and Unchanged ones attached.
    ''' </summary>
    <Extension()>
    Public Sub ApplyChanges(Of TEntity As {Class, IObjectWithChangeTracker})(ByVal objectSet As ObjectSet(Of TEntity), ByVal entity As TEntity)
        Dim context As ObjectContext = objectSet.Context
        Dim states As New Dictionary(Of IObjectWithChangeTracker, ObjectState)()
        CollectGraph(entity, states)

        ' Adding an object adds the objects it reaches, so each one is put into an entity set once;
        ' then every object that is not new takes its recorded state.
        Dim container = context.MetadataWorkspace.GetEntityContainer(context.DefaultContainerName, System.Data.Entity.Core.Metadata.Edm.DataSpace.CSpace)
        For Each item As IObjectWithChangeTracker In states.Keys
            Dim entry As ObjectStateEntry = Nothing
            If Not context.ObjectStateManager.TryGetObjectStateEntry(item, entry) Then
                Dim typeName As String = item.GetType().Name
                context.AddObject(container.BaseEntitySets.First(Function(s) s.ElementType.Name = typeName).Name, item)
            End If
        Next
        For Each pair In states.Where(Function(p) p.Value <> ObjectState.Added)
            context.ObjectStateManager.ChangeObjectState(pair.Key, System.Data.Entity.EntityState.Unchanged)
        Next
        For Each pair In states
            If pair.Value = ObjectState.Modified Then
                context.ObjectStateManager.ChangeObjectState(pair.Key, System.Data.Entity.EntityState.Modified)
            ElseIf pair.Value = ObjectState.Deleted Then
                context.ObjectStateManager.ChangeObjectState(pair.Key, System.Data.Entity.EntityState.Deleted)
            End If
        Next
    End Sub

    Private Sub CollectGraph(ByVal item As IObjectWithChangeTracker, ByVal states As Dictionary(Of IObjectWithChangeTracker, ObjectState))
        If item Is Nothing OrElse states.ContainsKey(item) Then
            Return
        End If
        states.Add(item, item.ChangeTracker.State)
        Dim related As New List(Of Object)()
        For Each navigation In item.GetType().GetProperties().Where(Function(p) p.GetIndexParameters().Length = 0)
            Dim value As Object = navigation.GetValue(item, Nothing)
            If TypeOf value Is IObjectWithChangeTracker Then
                related.Add(value)
            ElseIf TypeOf value Is IEnumerable AndAlso Not TypeOf value Is String Then
                related.AddRange(DirectCast(value, IEnumerable).Cast(Of Object)())
            End If
        Next
        For Each removed As ObjectList In item.ChangeTracker.ObjectsRemovedFromCollectionProperties.Values
            related.AddRange(removed)
        Next
        For Each relatedItem As Object In related
            CollectGraph(TryCast(relatedItem, IObjectWithChangeTracker), states)
        Next
    End Sub

End Module
