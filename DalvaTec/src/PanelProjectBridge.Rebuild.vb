''' <summary>
''' The palette's calls into BridgeRebuildService and BridgeDeletionPolicy. Kept apart:
''' the rebuild chain reaches every builder, and the tree works without it.
''' </summary>
Partial Public Class PanelProjectBridge

    ''' <summary>
    ''' The checks run in a fixed order, so a name that both IsBeamMonolithEntity and IsBeamEntity
    ''' accept is filed under the monolith category. When no branch matches, category is left as the
    ''' caller passed it (Nothing from CategoryOf), and the caller then falls back to its own rules.
    ''' </summary>
    Private Shared Sub ClassifyByPolicy(data As StructureElement, ByRef category As String)
        Dim name = data.Name
        If BridgeDeletionPolicy.IsBeamMonolithEntity(name) Then
            category = CategoryMonolith
        ElseIf BridgeDeletionPolicy.IsBeamEntity(name) Then
            category = CategoryBeams
        ElseIf BridgeDeletionPolicy.IsTransitionSlabEntity(name) Then
            category = CategoryTransition
        ElseIf BridgeDeletionPolicy.IsFenceEntity(name) Then
            category = CategoryFences
        ElseIf name = StructureElement.typeObject.axisPillar OrElse BridgeDeletionPolicy.IsSupportEntity(data) Then
            category = CategorySupports
        End If
    End Sub

    ''' <summary>
    ''' done is set only after the service returns, so an exception from RebuildAll leaves it False
    ''' and reaches the caller's Catch.
    ''' </summary>
    Private Shared Sub RebuildAll(root As MirobexBridgesModel, axis As StructureElement, alignment As Topomatic.Alg.Alignment, templateXml As String, ByRef done As Boolean)
        BridgeRebuildService.RebuildAll(root, axis, alignment, templateXml)
        done = True
    End Sub

    ''' <summary>
    ''' With no scope the whole bridge is removed by its IdStructure; with a scope only that
    ''' category's components are removed, found through the axis entity.
    ''' </summary>
    Private Shared Sub Remove(root As MirobexBridgesModel, axis As StructureElement, scope As BridgeDeletionScope?, ByRef done As Boolean)
        If scope.HasValue Then
            BridgeRebuildService.RemoveBridgeComponents(root, axis.DWGEntity, scope.Value)
        Else
            BridgeRebuildService.RemoveBridge(root, axis.IdStructure)
        End If
        done = True
    End Sub

End Class
