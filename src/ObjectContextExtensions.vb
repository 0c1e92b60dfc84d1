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

End Module
