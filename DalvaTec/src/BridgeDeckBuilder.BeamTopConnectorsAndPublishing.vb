' Builds beam-top surface triangles by stitching the borders and sides of neighbouring contours,
' reads elevations back from those triangles, and publishes deck results into a surface and a
' drawing. Surface points are appended and triangle indices shifted by the prior point count, with
' each triangle tagged by a patch handle. The patch handle also lets later runs find and remove
' those triangles. Drawing entities get plan appearance (layer, colour, a dash-gap lane linetype)
' and a structure record carrying the bridge id, which FindGeneratedEntities later matches. Patch
' ownership is kept in a dictionary on the surface's drawing, whose keys are bridge ids and whose
' integer values are patch handles.
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities
Imports Topomatic.Sfc

Partial Public NotInheritable Class BridgeDeckBuilder

    ''' <summary>
    ''' Merge walk over two polylines ordered by normalized cumulative length: each step advances
    ''' whichever side has the smaller next fraction, and a tie advances the first side, so the
    ''' result gains (first.Count-1)+(second.Count-1) triangles. Example with first fractions 0,
    ''' 0.5, 1 and second 0, 1: the walk emits f0-f1-s0 (0.5&lt;=1), then f1-f2-s0 (1&lt;=1), and
    ''' then, with first exhausted, f2-s1-s0.
    ''' </summary>
    Private Shared Sub ConnectBeamTopBorders(result As List(Of BeamTopTriangle), first As IList(Of Vector3D), second As IList(Of Vector3D))
        ' An empty list must not reach GetNormalizedPlanLengths, which indexes its last element; a
        ' single-point list is allowed and only lets the other side advance.
        If first Is Nothing OrElse second Is Nothing OrElse first.Count = 0 OrElse second.Count = 0 Then Return

        Dim firstLengths As Double() = GetNormalizedPlanLengths(first)
        Dim secondLengths As Double() = GetNormalizedPlanLengths(second)
        Dim firstIndex As Integer = 0
        Dim secondIndex As Integer = 0

        ' Runs until both indices sit on their last point; the branch below switches to the other
        ' side once one side is used up.
        While firstIndex < first.Count - 1 OrElse secondIndex < second.Count - 1
            If secondIndex >= second.Count - 1 OrElse
                (firstIndex < first.Count - 1 AndAlso firstLengths(firstIndex + 1) <= secondLengths(secondIndex + 1)) Then
                AddStripTriangle(result, first(firstIndex), first(firstIndex + 1), second(secondIndex))
                firstIndex += 1
            Else
                AddStripTriangle(result, first(firstIndex), second(secondIndex + 1), second(secondIndex))
                secondIndex += 1
            End If
        End While
    End Sub

    ''' <summary>
    ''' Vertices whose offsets quantize to the same key collapse into one, keeping the one with the
    ''' highest Z. The survivors are sorted by their own unquantized offset and returned as points,
    ''' so duplicate offsets never produce zero-width strips.
    ''' </summary>
    Private Shared Function CreateCustomBeamTopBorder(values As IEnumerable(Of CustomBeamTopVertex)) As IList(Of Vector3D)
        Return values _
            .GroupBy(Function(value) QuantizeCoordinate(value.Offset)) _
            .Select(Function(group) group.OrderByDescending(Function(value) value.Point.Z).First()) _
            .OrderBy(Function(value) value.Offset) _
            .Select(Function(value) value.Point) _
            .ToList()
    End Function

    ''' <summary>
    ''' Needs at least four points. Both sides run from station 0 to 1: the first side from point 3
    ''' to point 2, the second from point 0 to point 1.
    ''' </summary>
    Private Shared Function CreateLegacyBeamTopSurfaceContour(contour As BeamTopContour) As BeamTopSurfaceContour
        Return New BeamTopSurfaceContour(
            contour.Span,
            contour.Row,
            {
                New BeamTopSidePoint(0.0, contour.Points(3)),
                New BeamTopSidePoint(1.0, contour.Points(2))
            },
            {
                New BeamTopSidePoint(0.0, contour.Points(0)),
                New BeamTopSidePoint(1.0, contour.Points(1))
            },
            {contour.Points(0), contour.Points(3)},
            {contour.Points(1), contour.Points(2)})
    End Function

    ''' <summary>
    ''' Tries all four pairings of one side from each contour and scores each by start-to-start plus
    ''' end-to-end distance. The strict comparison keeps the earliest pairing on ties. Every side
    ''' needs at least one point, because its first and last entries are read.
    ''' </summary>
    Private Shared Sub ConnectBeamTopRows(result As List(Of BeamTopTriangle), first As BeamTopSurfaceContour, second As BeamTopSurfaceContour, clipContext As BeamTopConnectorClipContext)
        Dim firstSides As IList(Of BeamTopSidePoint)() = {first.FirstSide, first.SecondSide}
        Dim secondSides As IList(Of BeamTopSidePoint)() = {second.FirstSide, second.SecondSide}
        Dim bestFirst As IList(Of BeamTopSidePoint) = Nothing
        Dim bestSecond As IList(Of BeamTopSidePoint) = Nothing
        Dim bestDistance As Double = Double.MaxValue

        For Each firstSide In firstSides
            For Each secondSide In secondSides
                Dim distance As Double = (firstSide(0).Point.Pos - secondSide(0).Point.Pos).Length +
                                         (firstSide(firstSide.Count - 1).Point.Pos - secondSide(secondSide.Count - 1).Point.Pos).Length
                If distance < bestDistance Then
                    bestDistance = distance
                    bestFirst = firstSide
                    bestSecond = secondSide
                End If
            Next
        Next

        ConnectBeamTopSides(result, bestFirst, bestSecond, clipContext)
    End Sub

    ''' <summary>
    ''' Takes the union of both sides' stations, sorted and thinned so that a value within
    ''' GeometryTolerance of the last kept one is dropped. Each interval is then sampled on both
    ''' sides and filled with two triangles. Example: stations 0, 1 and 0, 0.4, 1 merge to 0, 0.4,
    ''' 1, giving two intervals and four triangles.
    ''' </summary>
    Private Shared Sub ConnectBeamTopSides(result As List(Of BeamTopTriangle), first As IList(Of BeamTopSidePoint), second As IList(Of BeamTopSidePoint), clipContext As BeamTopConnectorClipContext)
        Dim stations As IEnumerable(Of Double) =
            first.Select(Function(value) value.Station).Concat(second.Select(Function(value) value.Station))
        Dim orderedStations As Double() = stations.OrderBy(Function(value) value) _
            .Aggregate(New List(Of Double)(),
                       Function(values, value)
                           If values.Count = 0 OrElse Math.Abs(values(values.Count - 1) - value) > GeometryTolerance Then values.Add(value)
                           Return values
                       End Function) _
            .ToArray()

        ' With fewer than two distinct stations the loop does not run and nothing is added.
        For index As Integer = 0 To orderedStations.Length - 2
            Dim a1 As Vector3D = InterpolateBeamTopSide(first, orderedStations(index))
            Dim a2 As Vector3D = InterpolateBeamTopSide(first, orderedStations(index + 1))
            Dim b1 As Vector3D = InterpolateBeamTopSide(second, orderedStations(index))
            Dim b2 As Vector3D = InterpolateBeamTopSide(second, orderedStations(index + 1))
            ' The two triangles share the diagonal a1-b2 and cover the quad a1-a2-b2-b1; both go
            ' through clipContext together with the result list rather than being appended
            ' directly.
            clipContext.Add(result, New BeamTopTriangle(a1, a2, b2))
            clipContext.Add(result, New BeamTopTriangle(b2, b1, a1))
        Next
    End Sub

    ''' <summary>
    ''' Expects stations in ascending order. Values outside the range clamp to the end points;
    ''' otherwise the first segment whose end station is not below the value is interpolated
    ''' linearly.
    ''' </summary>
    Private Shared Function InterpolateBeamTopSide(points As IList(Of BeamTopSidePoint), value As Double) As Vector3D
        If value <= points(0).Station Then Return points(0).Point
        If value >= points(points.Count - 1).Station Then Return points(points.Count - 1).Point

        For index As Integer = 0 To points.Count - 2
            If value > points(index + 1).Station Then Continue For

            Dim length As Double = points(index + 1).Station - points(index).Station
            ' A segment of near-zero station length would divide by almost nothing, so its start
            ' point is returned instead.
            If length <= GeometryTolerance Then Return points(index).Point
            ' Example: stations 0 and 0.5 with value 0.25 give factor 0.5, the segment midpoint.
            Dim factor As Double = (value - points(index).Station) / length
            Return points(index).Point + (points(index + 1).Point - points(index).Point) * factor
        Next

        ' Fallback for when no segment was selected by the loop.
        Return points(points.Count - 1).Point
    End Function

    ''' <summary>
    ''' Same merge walk as ConnectBeamTopBorders with the same vertex orders, but each triangle is
    ''' handed to clipContext instead of AddStripTriangle.
    ''' </summary>
    Private Shared Sub ConnectBeamTopBordersClipped(
        result As List(Of BeamTopTriangle),
        first As IList(Of Vector3D),
        second As IList(Of Vector3D),
        clipContext As BeamTopConnectorClipContext)
        If first Is Nothing OrElse second Is Nothing OrElse first.Count = 0 OrElse second.Count = 0 Then Return

        Dim firstLengths As Double() = GetNormalizedPlanLengths(first)
        Dim secondLengths As Double() = GetNormalizedPlanLengths(second)
        Dim firstIndex As Integer = 0
        Dim secondIndex As Integer = 0

        While firstIndex < first.Count - 1 OrElse secondIndex < second.Count - 1
            If secondIndex >= second.Count - 1 OrElse
                (firstIndex < first.Count - 1 AndAlso firstLengths(firstIndex + 1) <= secondLengths(secondIndex + 1)) Then
                clipContext.Add(result, New BeamTopTriangle(first(firstIndex), first(firstIndex + 1), second(secondIndex)))
                firstIndex += 1
            Else
                clipContext.Add(result, New BeamTopTriangle(first(firstIndex), second(secondIndex + 1), second(secondIndex)))
                secondIndex += 1
            End If
        End While
    End Sub

    ''' <summary>
    ''' Cumulative distances between consecutive Pos values, divided by the total so the last entry
    ''' is 1. Example: step lengths 3 and 1 give 0, 0.75, 1. An empty list fails on the last-element
    ''' read; a single point yields {0}.
    ''' </summary>
    Private Shared Function GetNormalizedPlanLengths(points As IList(Of Vector3D)) As Double()
        Dim result(0 To points.Count - 1) As Double
        For index As Integer = 1 To points.Count - 1
            result(index) = result(index - 1) + (points(index).Pos - points(index - 1).Pos).Length
        Next

        Dim length As Double = result(result.Length - 1)
        If length > GeometryTolerance Then
            For index As Integer = 1 To result.Length - 1
                result(index) /= length
            Next
        ElseIf result.Length > 1 Then
            For index As Integer = 1 To result.Length - 1
                result(index) = CDbl(index) / CDbl(result.Length - 1)
            Next
        End If

        Return result
    End Function

    ''' <summary>
    ''' Returns True with the first triangle reporting distance 0 or less. Otherwise it keeps the
    ''' candidate with the smallest distance and accepts it only if that distance is at most 1e-12.
    ''' On False, elevation is left unchanged; null triangles also give False.
    ''' </summary>
    Private Shared Function TryGetBeamTopElevation(position As Vector2D, triangles As IEnumerable(Of BeamTopTriangle), ByRef elevation As Double) As Boolean
        If triangles Is Nothing Then Return False

        Dim selectedElevation As Double = 0.0
        Dim selectedDistance As Double = Double.MaxValue
        For Each triangle In triangles
            Dim candidate As Double
            Dim distance As Double
            If SurfaceElevationGeometry.TryGetElevationOnTriangle(position, triangle.A, triangle.B, triangle.C, True, candidate, distance) Then
                If distance <= 0.0 Then
                    elevation = candidate
                    Return True
                End If
                If distance < selectedDistance Then
                    selectedElevation = candidate
                    selectedDistance = distance
                End If
            End If
        Next

        If selectedDistance <= 0.000000000001 Then
            elevation = selectedElevation
            Return True
        End If

        Return False
    End Function
    ''' <summary>
    ''' Returns the number of points the surface had before the append; every triangle index is
    ''' shifted by it. Example: a surface with 120 points turns triangle (0,1,2) into (120,121,122).
    ''' Each triangle is tagged with data.PatchHandle so RemoveOwnedTriangles can find it by patch.
    ''' </summary>
    Private Shared Function PublishSurface(surface As Surface, data As DeckBuildData) As Integer
        Dim patchOffset As Integer = surface.Points.Count
        For Each point As Vector3D In data.SurfacePoints
            surface.Points.Add(New SurfacePoint(point))
        Next

        For Each triangle As SurfaceTriangle In data.SurfaceTriangles
            surface.Triangles.Add(New SurfaceTriangle() With {
                                  .A = patchOffset + triangle.A,
                                  .B = patchOffset + triangle.B,
                                  .C = patchOffset + triangle.C,
                                  .Patch = data.PatchHandle,
                                  .Flags = triangle.Flags
                                  })
        Next

        Return patchOffset
    End Function

    ''' <summary>
    ''' Plan entities are handled before layer entities. Each one gets plan appearance, is added to
    ''' the active space and to addedEntities, and gets a structure record carrying bridgeId and its
    ''' element id.
    ''' </summary>
    Private Shared Sub PublishEntities(drawing As Drawing, bridgeId As String, data As DeckBuildData, addedEntities As List(Of DwgEntity))
        For Each item In data.PlanEntities.Concat(data.LayerEntities)
            ApplyPlanDefaultLinetype(drawing, item)
            drawing.ActiveSpace.Add(item.Entity)
            addedEntities.Add(item.Entity)

            Dim structureElement As New StructureElement("Мостовое полотно", StructureElement.classStructure.OtherObject,
                                                         item.Type, item.Description, String.Empty, bridgeId, item.IdElement,
                                                         String.Empty, String.Empty) With {.ClassBridgeObject = StructureElement.classBridge.BridgeDesk}
            structureElement.DWGEntity = item.Entity
            ' By the time the record is written the entity is already in the drawing and in
            ' addedEntities, so when this throws it stays in both.
            If Not FuncXRecords.setXRecords(item.Entity, StructureElement.tableXRecords.PROJECT_STRUCTURES, structureElement, "") Then
                Throw New InvalidOperationException("Не удалось сохранить принадлежность элемента мостового полотна.")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only items with a PlanKind are touched. Colour, layer, linetype, linetype scale and
    ''' lineweight are set on the entity itself, so they apply even when an existing layer with
    ''' other settings is reused.
    ''' </summary>
    Private Shared Sub ApplyPlanDefaultLinetype(drawing As Drawing, item As StagedEntity)
        If Not item.PlanKind.HasValue Then Return

        Dim profile As PlanAppearanceProfile = Nothing
        Dim layer As DwgLayer = Nothing
        Dim entityLinetype As DwgLinetype = Nothing
        If Not PreparePlanDefaultAppearance(drawing, item.PlanKind.Value, profile, layer, entityLinetype) Then Return

        item.Entity.Color = CadColor.FromCompressValue(profile.CadColorValue)
        item.Entity.Layer = layer
        item.Entity.Linetype = entityLinetype
        item.Entity.LinetypeScale = profile.LinetypeScale
        item.Entity.Lineweight = CType(profile.Lineweight, Lineweight)
    End Sub

    ''' <summary>
    ''' Runs the same preparation as ApplyPlanDefaultLinetype but returns names and values instead
    ''' of applying them, and may still create a layer or linetype in the drawing. Returns Nothing
    ''' for kinds without a profile.
    ''' </summary>
    Friend Shared Function CreatePlanDefaultPatch(drawing As Drawing, kind As BridgeDeckElementKind) As BridgeAppearancePatch
        Dim profile As PlanAppearanceProfile = Nothing
        Dim layer As DwgLayer = Nothing
        Dim entityLinetype As DwgLinetype = Nothing
        If Not PreparePlanDefaultAppearance(drawing, kind, profile, layer, entityLinetype) Then Return Nothing

        Return New BridgeAppearancePatch() With {
            .CadColorValue = profile.CadColorValue,
            .LayerName = layer.Name,
            .LinetypeName = entityLinetype.Name,
            .LinetypeScale = profile.LinetypeScale,
            .Lineweight = profile.Lineweight,
            .Width = 0.0
        }
    End Function

    ''' <summary>
    ''' Lane kinds use the lane dash linetype, found or created; every other kind uses Continuous.
    ''' An existing layer is reused by name as it is; only a new layer receives the profile colour,
    ''' linetype and lineweight.
    ''' </summary>
    Private Shared Function PreparePlanDefaultAppearance(
        drawing As Drawing,
        kind As BridgeDeckElementKind,
        ByRef profile As PlanAppearanceProfile,
        ByRef layer As DwgLayer,
        ByRef entityLinetype As DwgLinetype) As Boolean
        profile = GetPlanAppearanceProfile(kind)
        If profile Is Nothing Then Return False

        Dim linetype As DwgLinetype = drawing.Linetypes.Continuous
        If kind = BridgeDeckElementKind.Lane Then linetype = EnsureLaneLinetype(drawing)
        If drawing.Layers.Names.ContainsKey(profile.LayerName) Then
            layer = drawing.Layers(profile.LayerName)
        Else
            layer = drawing.Layers.Add(profile.LayerName, CadColor.FromCompressValue(profile.CadColorValue), linetype)
            layer.Lineweight = CType(profile.Lineweight, Lineweight)
        End If
        ' When the layer already carries the lane pattern, lane entities use ByLayer instead of
        ' repeating the linetype; otherwise they get it explicitly.
        If kind = BridgeDeckElementKind.Lane AndAlso HasLanePattern(layer.Linetype) Then
            entityLinetype = drawing.Linetypes.ByLayer
        Else
            entityLinetype = linetype
        End If
        Return True
    End Function

    ''' <summary>
    ''' Prefers "Raz1-5" when its pattern matches, then any linetype with a matching pattern, and
    ''' only then creates one. If "Raz1-5" is taken by a different pattern, fallback names are tried
    ''' with a suffix starting at 2: when the plain fallback name exists too,
    ''' "INFRA_BRIDGE_DECK_RAZ1-5_2" comes next.
    ''' </summary>
    Private Shared Function EnsureLaneLinetype(drawing As Drawing) As DwgLinetype
        If drawing.Linetypes.Names.ContainsKey("Raz1-5") Then
            Dim standard As DwgLinetype = drawing.Linetypes("Raz1-5")
            If HasLanePattern(standard) Then Return standard
        End If

        For Each existing As DwgLinetype In drawing.Linetypes
            If HasLanePattern(existing) Then Return existing
        Next

        Dim name As String = "Raz1-5"
        If drawing.Linetypes.Names.ContainsKey(name) Then
            name = "INFRA_BRIDGE_DECK_RAZ1-5"
            Dim suffix As Integer = 2
            While drawing.Linetypes.Names.ContainsKey(name)
                name = "INFRA_BRIDGE_DECK_RAZ1-5_" & suffix.ToString()
                suffix += 1
            End While
        End If

        Return drawing.Linetypes.Add(name, "Полоса движения мостового полотна", CreateLanePattern())
    End Function

    ''' <summary>
    ''' Matches by pattern content, compared through Equals with a freshly built lane pattern, not
    ''' by name; a null linetype or pattern counts as no match.
    ''' </summary>
    Private Shared Function HasLanePattern(linetype As DwgLinetype) As Boolean
        Return linetype IsNot Nothing AndAlso linetype.LinetypePattern IsNot Nothing AndAlso linetype.LinetypePattern.Equals(CreateLanePattern())
    End Function

    ''' <summary>
    ''' One dash of length 3 followed by a gap of 9, given as a negative length as in DWG linetype
    ''' definitions.
    ''' </summary>
    Private Shared Function CreateLanePattern() As LinetypePattern
        Dim linetypePattern As New LinetypePattern()
        linetypePattern.Add().DashDotLength = 3.0
        linetypePattern.Add().DashDotLength = -9.0
        Return linetypePattern
    End Function

    ''' <summary>
    ''' Kinds without a case return Nothing, which makes PreparePlanDefaultAppearance return False
    ''' and leaves the entity's appearance untouched.
    ''' </summary>
    Private Shared Function GetPlanAppearanceProfile(kind As BridgeDeckElementKind) As PlanAppearanceProfile
        Select Case kind
            Case BridgeDeckElementKind.Curb
                Return New PlanAppearanceProfile("А-П_Камень_бортовой_бетон", New CadColor(181).ToCompressValue(), 1.0, 50)
            Case BridgeDeckElementKind.Safety
                Return New PlanAppearanceProfile("А-П_Полоса_безопасности", New CadColor(7).ToCompressValue(), 2.0, 50)
            Case BridgeDeckElementKind.Lane
                Return New PlanAppearanceProfile("А-П_Полоса", New CadColor(7).ToCompressValue(), 1.0, 20)
            Case BridgeDeckElementKind.Median
                Return New PlanAppearanceProfile("А-П_Кромка", New CadColor(170).ToCompressValue(), 2.0, 20)
            Case BridgeDeckElementKind.Sidewalk
                Return New PlanAppearanceProfile("А-П_Тротуар", New CadColor(System.Drawing.Color.Orange).ToCompressValue(), 1.0, -1)
            Case Else
                Return Nothing
        End Select
    End Function

    ''' <summary>
    ''' The matches are collected into a list first, so the space's entity collection is not changed
    ''' while it is being enumerated.
    ''' </summary>
    Private Shared Sub RemoveGeneratedEntities(drawing As Drawing, bridgeId As String)
        For Each handle In FindGeneratedEntities(drawing, bridgeId)
            drawing.ActiveSpace.Entities.Remove(handle)
        Next
    End Sub

    ''' <summary>
    ''' An entity matches only if its structure record reads successfully, its IdStructure equals
    ''' bridgeId ordinally, and its Name is one of the four deck plan, layer or slab types.
    ''' </summary>
    Private Shared Function FindGeneratedEntities(drawing As Drawing, bridgeId As String) As List(Of DwgEntity)
        Dim result As New List(Of DwgEntity)()
        For Each entity As DwgEntity In drawing.ActiveSpace.Entities
            ' A fresh record per entity keeps values read from one entity from carrying into the
            ' next check.
            Dim structureElement As New StructureElement()
            If FuncXRecords.getXRecords(entity, structureElement, StructureElement.tableXRecords.PROJECT_STRUCTURES) AndAlso
                String.Equals(structureElement.IdStructure, bridgeId, StringComparison.Ordinal) AndAlso
                (structureElement.Name = StructureElement.typeObject.bridgeDeckPlan OrElse
                    structureElement.Name = StructureElement.typeObject.bridgeDeckLayerModel OrElse
                    structureElement.Name = StructureElement.typeObject.bridgeDeckSlabPlan OrElse
                    structureElement.Name = StructureElement.typeObject.bridgeDeckSlabModel) Then
                result.Add(entity)
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Handles of zero or less mean there is no patch, so nothing is removed. Iterating from the
    ''' end keeps RemoveAt from shifting indices that are still to be visited.
    ''' </summary>
    Private Shared Sub RemoveOwnedTriangles(surface As Surface, patchHandle As Integer)
        If patchHandle <= 0 Then Return
        For index As Integer = surface.Triangles.Count - 1 To 0 Step -1
            If surface.Triangles(index).Patch = patchHandle Then surface.Triangles.RemoveAt(index)
        Next
    End Sub

    ''' <summary>
    ''' The registered handle is reused only when it is positive, still present in the surface's
    ''' patches and confirmed by IsPatchOwnedBy for this bridge. Otherwise a new patch with code 400
    ''' is created and registered.
    ''' </summary>
    Private Shared Function EnsureSurfacePatch(surface As Surface, existingHandle As Integer, bridgeId As String) As Integer
        If surface Is Nothing OrElse surface.Situation Is Nothing Then Throw New InvalidOperationException("Чертеж поверхности мостового полотна недоступен.")

        Dim registeredHandle As Integer = GetRegisteredPatchHandle(surface.Situation, bridgeId)
        If registeredHandle > 0 AndAlso surface.Patchs.ContainsKey(registeredHandle) AndAlso
           IsPatchOwnedBy(surface.Situation, registeredHandle, bridgeId) Then
            Return registeredHandle
        End If

        Dim patch As SurfacePatch = surface.Patchs.Add()
        Try
            patch.Code = 400
            SetPatchRegistration(surface.Situation, bridgeId, patch.Handle)
            Return patch.Handle
        Catch
            surface.Patchs.Remove(patch.Handle)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Scans the patch map for keys whose integer value equals this patch's handle. A single match
    ''' returns that key; no match, a missing map or a patch without a surface drawing give an empty
    ''' string.
    ''' </summary>
    Private Shared Function GetPatchOwner(patch As SurfacePatch) As String
        If patch Is Nothing OrElse patch.Surface Is Nothing OrElse patch.Surface.Situation Is Nothing Then Return String.Empty

        Dim patchMap As DwgDictionary = GetPatchMap(patch.Surface.Situation, False)
        If patchMap Is Nothing Then Return String.Empty

        Dim owner As String = String.Empty
        For Each key As String In patchMap.Keys
            If patchMap.GetInteger(key, -1) = patch.Handle Then
                ' A second key mapping to the same handle makes the owner ambiguous, so an empty
                ' string is returned.
                If Not String.IsNullOrEmpty(owner) Then Return String.Empty
                owner = key
            End If
        Next
        Return owner
    End Function
End Class
