Imports Topomatic.Cad.Foundation
Imports Topomatic.Cad.View
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities

''' <summary>
''' Paints the cone plan entity (highlighted bold while selected or dragged) and gives the plan
''' grips of its stairs, road transition guides and side extensions.
''' </summary>
Public NotInheritable Class BridgeConePlanEntityController
    Inherits DwgEntityController

    Public Sub New()
    End Sub

    Public Overrides ReadOnly Property SupportPaint3d As Boolean
        Get
            Return False
        End Get
    End Property

    Protected Overrides Sub OnPaintEntity(ByVal entity As DwgEntity, ByVal e As PaintEntityEventArgs)
        Dim cone As BridgeConePlanEntity = TryCast(entity, BridgeConePlanEntity)
        If cone Is Nothing OrElse e Is Nothing Then Return
        Dim paintEntities As List(Of DwgEntity) = cone.CreateLayoutEntities(e.Highlight)
        Try
            PaintEntityEventArgs.PaintEntities(cone, paintEntities, Vector3D.Empty, Vector3D.One, 0.0, e)
        Finally
            For Each item As DwgEntity In paintEntities
                item.Dispose()
            Next
        End Try
    End Sub

    ''' <summary>
    ''' The grips of a cone plan in a view: upper, length and direction grips of each stair, the
    ''' end grip of each road transition guide and of each side extension. The bridge id comes from
    ''' the cone's structure record; an untagged cone has no grips.
    ''' </summary>
    Friend Shared Function CreateGrips(view As CadView, drawing As Drawing, cone As BridgeConePlanEntity) As List(Of IGrip)
        Dim result As New List(Of IGrip)()
        If view Is Nothing OrElse drawing Is Nothing OrElse cone Is Nothing Then Return result
        Dim data As StructureElement = Nothing
        If Not BridgeTaggedEntityIndex.TryReadStructureData(cone, data) Then Return result
        Dim bridgeId = BridgeDrawingGroupManager.GetGroupName(data.IdStructure)
        Dim coneId = cone.ConeId
        If bridgeId.Length = 0 OrElse String.IsNullOrWhiteSpace(coneId) Then Return result
        Dim fingerprint = cone.SourceFingerprint
        Dim crest = cone.WorldFinishedCrest
        For Each locator In cone.StairLocators
            For Each kind In {BridgeConeStairPlanHandleKind.Upper, BridgeConeStairPlanHandleKind.LowerExtent, BridgeConeStairPlanHandleKind.Direction}
                result.Add(New BridgeConeStairPlanGrip(view, drawing, bridgeId, coneId, locator, kind, fingerprint, crest))
            Next
        Next
        For Each locator In cone.RoadTransitionLocators
            result.Add(New BridgeConeRoadTransitionPlanGrip(view, drawing, bridgeId, coneId, locator, fingerprint))
        Next
        For Each locator In cone.StandardSideExtensionLocators
            result.Add(New BridgeConeStandardSideExtensionPlanGrip(view, drawing, bridgeId, coneId, locator, fingerprint))
        Next
        Return result
    End Function

End Class
