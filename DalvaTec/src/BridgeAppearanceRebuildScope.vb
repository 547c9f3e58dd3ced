Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities

''' <summary>
''' Keeps the user's appearance overrides of a bridge across a rebuild: Begin takes the patches of
''' the bridge's tagged entities, Dispose lays them on the entities the rebuild made. An entity is
''' matched by its role and element id, else by its role and the nearest plan centre (within 0.5 m).
''' When the bridge moves, TranslatePlanGeometry shifts the captured centres with it.
''' </summary>
Public NotInheritable Class BridgeAppearanceRebuildScope
    Implements IDisposable

    ''' <summary>
    ''' Largest plan distance between a captured centre and a new entity's bounds centre that still
    ''' counts as the same element.
    ''' </summary>
    Private Const MatchTolerance As Double = 0.5

    ''' <summary>
    ''' One record per patched entity found at Begin. Used marks a record as consumed, so each
    ''' captured patch lands on at most one new entity.
    ''' </summary>
    Private NotInheritable Class Captured
        Public Name As StructureElement.typeObject
        Public IdElement As String
        Public Center As Vector2D
        Public Patch As BridgeAppearancePatch
        Public Used As Boolean
    End Class

    Private ReadOnly _drawing As Drawing
    Private ReadOnly _bridgeId As String
    Private ReadOnly _captured As New List(Of Captured)()
    Private _disposed As Boolean

    Private Sub New(drawing As Drawing, bridgeId As String)
        _drawing = drawing
        ' Stores the group name, not the raw id. TaggedEntities passes each entity's IdStructure
        ' through GetGroupName before comparing, so both sides are normalised the same way.
        _bridgeId = BridgeDrawingGroupManager.GetGroupName(bridgeId)
        ' Capture happens in the constructor, so Begin must run while the old entities are still
        ' in the drawing.
        For Each pair In TaggedEntities()
            Dim patch = BridgeAppearancePatch.Read(pair.Key)
            If patch Is Nothing OrElse patch.IsEmpty Then Continue For
            ' A missing element id becomes an empty string, so matching by id is skipped for it
            ' later.
            _captured.Add(New Captured With {.Name = pair.Value.Name, .IdElement = If(pair.Value.IdElement, String.Empty), .Center = CenterOf(pair.Key), .Patch = patch})
        Next
    End Sub

    Public Shared Function Begin(drawing As Drawing, bridgeId As String) As BridgeAppearanceRebuildScope
        Return New BridgeAppearanceRebuildScope(drawing, bridgeId)
    End Function

    ''' <summary>The scope of the bridge whose main axis is given.</summary>
    Public Shared Function Begin(axisEntity As DwgEntity) As BridgeAppearanceRebuildScope
        Dim data As StructureElement = Nothing
        ' If the axis carries no structure data, the id is empty and TaggedEntities yields
        ' nothing, so the scope captures and restores nothing.
        Dim bridgeId = If(BridgeTaggedEntityIndex.TryReadStructureData(axisEntity, data), data.IdStructure, String.Empty)
        Return New BridgeAppearanceRebuildScope(If(axisEntity Is Nothing, Nothing, axisEntity.Drawing), bridgeId)
    End Function

    ''' <summary>
    ''' Must be called before Dispose, so that centre matching compares against the moved geometry.
    ''' A centre (10, 5) with a delta of (2, −1) becomes (12, 4).
    ''' </summary>
    Public Sub TranslatePlanGeometry(delta As Vector2D)
        For Each item In _captured
            item.Center = item.Center + delta
        Next
    End Sub

    Public Sub TranslatePlanGeometry(delta As Vector3D)
        ' Only the plan part of the 3D shift is used.
        TranslatePlanGeometry(delta.Pos)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True
        ' With nothing captured, the drawing is not scanned.
        If _captured.Count = 0 Then Return
        For Each pair In TaggedEntities()
            ' An entity that already carries its own patch is left as it is.
            If BridgeAppearancePatch.Read(pair.Key) IsNot Nothing Then Continue For
            Dim match = FindMatch(pair.Key, pair.Value)
            If match Is Nothing Then Continue For
            ' Marked before applying, so a patch that fails to apply is still consumed and not
            ' tried on another entity.
            match.Used = True
            Try
                match.Patch.ApplyAndStore(pair.Key, _drawing)
            Catch
                ' A value the new entity cannot take leaves it with the builder's style.
            End Try
        Next
    End Sub

    Private Function FindMatch(entity As DwgEntity, data As StructureElement) As Captured
        ' Only unused captures with the same role are candidates.
        Dim candidates = _captured.Where(Function(item) Not item.Used AndAlso item.Name = data.Name).ToList()
        Dim idElement = If(data.IdElement, String.Empty)
        ' A matching element id wins over position. With no id, or no capture with that id, the
        ' match falls back to the nearest centre.
        If idElement.Length > 0 Then
            Dim byId = candidates.FirstOrDefault(Function(item) String.Equals(item.IdElement, idElement, StringComparison.Ordinal))
            If byId IsNot Nothing Then Return byId
        End If
        Dim center = CenterOf(entity)
        ' Captures at 0.3 and 0.45 from the new centre give the 0.3 one. A capture at 0.6 is
        ' rejected, and with no capture in range the result is Nothing.
        Return candidates.Where(Function(item) (item.Center - center).Length <= MatchTolerance).
            OrderBy(Function(item) (item.Center - center).Length).FirstOrDefault()
    End Function

    Private Iterator Function TaggedEntities() As IEnumerable(Of KeyValuePair(Of DwgEntity, StructureElement))
        If _drawing Is Nothing OrElse _bridgeId.Length = 0 Then Return
        ' The entity list is copied before yielding, so callers can change entities while they
        ' iterate.
        For Each entity In _drawing.ActiveSpace.Entities.OfType(Of DwgEntity)().ToList()
            Dim data As StructureElement = Nothing
            If Not BridgeTaggedEntityIndex.TryReadStructureData(entity, data) Then Continue For
            If Not String.Equals(BridgeDrawingGroupManager.GetGroupName(data.IdStructure), _bridgeId, StringComparison.Ordinal) Then Continue For
            Yield New KeyValuePair(Of DwgEntity, StructureElement)(entity, data)
        Next
    End Function

    Private Shared Function CenterOf(entity As DwgEntity) As Vector2D
        Dim bounds = entity.Bounds
        ' Bounds that are NaN or infinite give the origin as the centre.
        If bounds.IsNan OrElse bounds.IsInfinity Then Return New Vector2D(0, 0)
        Return bounds.Center
    End Function

End Class
