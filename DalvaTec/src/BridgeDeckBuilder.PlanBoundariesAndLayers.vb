' Trims plan boundary polylines where another plan segment runs along them, and builds the stacked
' layer solids of a deck element. TryGetPlanBoundaryOverlap turns a collinear overlap of two
' segments into fractions of each segment. AddPlanBoundaryRemoval records such fractions per
' segment in source.Removals. CreateResolvedPlanBoundaryEntities later cuts those stretches out
' and stitches the kept pieces into open polylines. The layer methods walk element.Layers from the
' deck top downward, lowering each layer top by the thickness already used. Each layer becomes
' either a fixed-thickness solid or a leveling solid that reaches down to the beam top surface,
' and each layer adds both a plan entity and a layer entity to the result.
Imports System.Drawing
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg.Entities
Imports Topomatic.Sfc.Helpers
Imports Topomatic.Visualization.Runtime
Imports TopoToolsCommon

Partial Public NotInheritable Class BridgeDeckBuilder

    ''' <summary>
    ''' Works in plan only: Z is ignored throughout. The ByRef outputs are written only after the
    ''' degenerate and off-line checks pass, so on an early False the caller's values stay as they
    ''' were.
    ''' </summary>
    Private Shared Function TryGetPlanBoundaryOverlap(
                                                       ByVal firstStart As Vector3D,
                                                       ByVal firstEnd As Vector3D,
                                                       ByVal secondStart As Vector3D,
                                                       ByVal secondEnd As Vector3D,
                                                       ByRef firstFractionStart As Double,
                                                       ByRef firstFractionEnd As Double,
                                                       ByRef secondFractionStart As Double,
                                                       ByRef secondFractionEnd As Double) As Boolean
        Dim firstDx As Double = firstEnd.X - firstStart.X
        Dim firstDy As Double = firstEnd.Y - firstStart.Y
        Dim firstLengthSquared As Double = firstDx * firstDx + firstDy * firstDy
        Dim secondDx As Double = secondEnd.X - secondStart.X
        Dim secondDy As Double = secondEnd.Y - secondStart.Y
        Dim secondLengthSquared As Double = secondDx * secondDx + secondDy * secondDy
        ' A squared length of at most 1e-12 (length up to 1e-6) gives no usable direction, and it
        ' would lead to a division by zero in the steps below.
        If firstLengthSquared <= 0.000000000001 OrElse
           secondLengthSquared <= 0.000000000001 Then
            Return False
        End If

        Dim firstLength As Double = Math.Sqrt(firstLengthSquared)
        Dim secondFirstDx As Double = secondStart.X - firstStart.X
        Dim secondFirstDy As Double = secondStart.Y - firstStart.Y
        Dim secondLastDx As Double = secondEnd.X - firstStart.X
        Dim secondLastDy As Double = secondEnd.Y - firstStart.Y
        ' Cross product over firstLength is the perpendicular distance of each end of the second
        ' segment from the first segment's line. Both ends must be within GeometryTolerance; for
        ' example, first (0,0)-(10,0) and second (2,0.5)-(8,0.5) are 0.5 apart and are rejected
        ' unless the tolerance exceeds that.
        If Math.Abs(secondFirstDx * firstDy - secondFirstDy * firstDx) / firstLength > GeometryTolerance OrElse
           Math.Abs(secondLastDx * firstDy - secondLastDy * firstDx) / firstLength > GeometryTolerance Then
            Return False
        End If

        ' A dot product over firstLength projects each end of the second segment onto the first,
        ' giving a distance from firstStart. Example: first (0,0)-(10,0) and second (12,0)-(4,0)
        ' give 12 and 4.
        Dim firstParameterStart As Double = (secondFirstDx * firstDx + secondFirstDy * firstDy) / firstLength
        Dim firstParameterEnd As Double = (secondLastDx * firstDx + secondLastDy * firstDy) / firstLength
        ' Sorting the two projections and clamping them to [0, firstLength] intersects the two
        ' ranges. Continuing the example, the start is max(0,4)=4 and the end is min(10,12)=10, so
        ' the overlap is 6 long.
        Dim intervalStart As Double = Math.Max(0.0R, Math.Min(firstParameterStart, firstParameterEnd))
        Dim intervalEnd As Double = Math.Min(firstLength, Math.Max(firstParameterStart, firstParameterEnd))
        If intervalEnd - intervalStart <= GeometryTolerance Then
            Return False
        End If

        ' Turning distances into fractions of the first segment: 4/10=0.4 and 10/10=1.0.
        firstFractionStart = intervalStart / firstLength
        firstFractionEnd = intervalEnd / firstLength
        Dim overlapStartX As Double = firstStart.X + firstDx * firstFractionStart
        Dim overlapStartY As Double = firstStart.Y + firstDy * firstFractionStart
        Dim overlapEndX As Double = firstStart.X + firstDx * firstFractionEnd
        Dim overlapEndY As Double = firstStart.Y + firstDy * firstFractionEnd
        ' The overlap end points are projected back onto the second segment. Dividing by the
        ' squared length yields a 0..1 fraction directly. In the example, dx=-8, (4-12)*-8/64=1
        ' and (10-12)*-8/64=0.25.
        Dim secondParameterStart As Double = ((overlapStartX - secondStart.X) * secondDx + (overlapStartY - secondStart.Y) * secondDy) / secondLengthSquared
        Dim secondParameterEnd As Double = ((overlapEndX - secondStart.X) * secondDx + (overlapEndY - secondStart.Y) * secondDy) / secondLengthSquared
        ' Taking min and max keeps start ≤ end even when the segments run in opposite directions,
        ' as here, which gives 0.25..1.
        secondFractionStart = Math.Max(0.0R, Math.Min(1.0R, Math.Min(secondParameterStart, secondParameterEnd)))
        secondFractionEnd = Math.Max(0.0R, Math.Min(1.0R, Math.Max(secondParameterStart, secondParameterEnd)))
        ' The overlap is checked again in the second segment's own units, here (1-0.25)*8=6. This
        ' catches cases where clamping left too short a piece.
        Return (secondFractionEnd - secondFractionStart) * Math.Sqrt(secondLengthSquared) > GeometryTolerance
    End Function

    ''' <summary>
    ''' Normalises the pair so that start ≤ end and both lie in [0,1] before storing.
    ''' source.Removals must already hold a list at segmentIndex.
    ''' </summary>
    Private Shared Sub AddPlanBoundaryRemoval(
                                                ByVal source As PlanBoundarySource,
                                                ByVal segmentIndex As Integer,
                                                ByVal startFraction As Double,
                                                ByVal endFraction As Double)
        source.Removals(segmentIndex).Add(
            New PlanBoundaryInterval(
                Math.Max(0.0R, Math.Min(1.0R, Math.Min(startFraction, endFraction))),
                Math.Max(0.0R, Math.Min(1.0R, Math.Max(startFraction, endFraction)))))
    End Sub

    ''' <summary>
    ''' A boundary with no recorded removals on any segment is returned as its original staged item,
    ''' untouched.
    ''' </summary>
    Private Shared Function CreateResolvedPlanBoundaryEntities(ByVal source As PlanBoundarySource) As List(Of StagedEntity)
        If Not source.Removals.Any(Function(items) items.Count > 0) Then
            Return New List(Of StagedEntity) From {source.Item}
        End If

        ' A retained piece extends the current path only when its start coincides with that path's
        ' last point. Kept pieces of consecutive segments therefore join, while a gap left by a
        ' removal starts a new path.
        Dim resolvedPaths As New List(Of List(Of Vector3D))
        Dim currentPath As List(Of Vector3D) = Nothing
        For segmentIndex As Integer = 0 To source.SegmentCount - 1
            Dim first As New Vector3D()
            Dim second As New Vector3D()
            ' For the last vertex index, GetPlanBoundarySegment wraps to vertex 0, so the closing
            ' segment is visited when SegmentCount covers it.
            GetPlanBoundarySegment(source, segmentIndex, first, second)
            For Each interval As PlanBoundaryInterval In GetRetainedPlanBoundaryIntervals(source.Removals(segmentIndex), first, second)
                Dim startPoint As Vector3D = InterpolatePlanBoundaryPoint(first, second, interval.StartFraction)
                Dim endPoint As Vector3D = InterpolatePlanBoundaryPoint(first, second, interval.EndFraction)
                If currentPath Is Nothing OrElse
                   Not PlanBoundaryPointsEqual(currentPath(currentPath.Count - 1), startPoint) Then
                    currentPath = New List(Of Vector3D)()
                    resolvedPaths.Add(currentPath)
                    currentPath.Add(startPoint)
                End If

                ' This skips adding an end point equal to the path's last point, which avoids
                ' zero-length steps.
                If Not PlanBoundaryPointsEqual(currentPath(currentPath.Count - 1), endPoint) Then
                    currentPath.Add(endPoint)
                End If
            Next
        Next

        ' On a closed polyline, the first path can start at vertex 0 while the last path ends
        ' there. Both are then one run split by the seam. The last path is extended with the first
        ' path's points (minus its shared start) and replaces the first path. This needs at least
        ' two paths; a single path stays open.
        If source.Polyline.Closed AndAlso
           resolvedPaths.Count > 1 AndAlso
           PlanBoundaryPointsEqual(resolvedPaths(resolvedPaths.Count - 1)(resolvedPaths(resolvedPaths.Count - 1).Count - 1),
                                   resolvedPaths(0)(0)) Then
            Dim lastPath As List(Of Vector3D) = resolvedPaths(resolvedPaths.Count - 1)
            For pointIndex As Integer = 1 To resolvedPaths(0).Count - 1
                If Not PlanBoundaryPointsEqual(lastPath(lastPath.Count - 1), resolvedPaths(0)(pointIndex)) Then
                    lastPath.Add(resolvedPaths(0)(pointIndex))
                End If
            Next

            resolvedPaths(0) = lastPath
            resolvedPaths.RemoveAt(resolvedPaths.Count - 1)
        End If

        Dim entities As New List(Of StagedEntity)()
        For Each resolvedPath As List(Of Vector3D) In resolvedPaths
            ' Paths whose points all coincide in 3D would give empty polylines, so they are
            ' dropped.
            If Not PlanBoundaryPathHasLength(resolvedPath) Then
                Continue For
            End If

            ' Each piece is a clone of the source polyline, so its non-vertex properties carry
            ' over. The clone is then emptied and forced open, because every piece is an open run.
            ' The staged entity copies the item's type, id, description and plan kind.
            Dim polyline As DwgPolyline3D = CType(CType(source.Polyline, DwgEntity).Clone(), DwgPolyline3D)
            polyline.Clear()
            polyline.Closed = False
            For Each point As Vector3D In resolvedPath
                polyline.Add(point)
            Next

            entities.Add(
                New StagedEntity(
                    polyline,
                    source.Item.Type,
                    source.Item.IdElement,
                    source.Item.Description,
                    source.Item.PlanKind))
        Next

        Return entities
    End Function

    ''' <summary>
    ''' Returns the complement within [0,1] of the union of the removals. The whole segment is
    ''' returned when there are no removals, when the segment is no longer than GeometryTolerance,
    ''' or when every removal is empty or reversed.
    ''' </summary>
    Private Shared Function GetRetainedPlanBoundaryIntervals(
                                                             ByVal removals As List(Of PlanBoundaryInterval),
                                                             ByVal first As Vector3D,
                                                             ByVal second As Vector3D) As List(Of PlanBoundaryInterval)
        If removals.Count = 0 Then
            Return New List(Of PlanBoundaryInterval) From {New PlanBoundaryInterval(0.0R, 1.0R)}
        End If

        Dim segmentLength As Double = Math.Sqrt(PlanBoundaryLengthSquared(first, second))
        If segmentLength <= GeometryTolerance Then
            Return New List(Of PlanBoundaryInterval) From {New PlanBoundaryInterval(0.0R, 1.0R)}
        End If

        ' Converts the length tolerance into a fraction of this segment, so merging and gap checks
        ' are judged in model units. For example, a tolerance of 0.001 on a segment of length 10
        ' becomes 0.0001.
        Dim mergeTolerance As Double = GeometryTolerance / segmentLength
        Dim sortedRemovals As List(Of PlanBoundaryInterval) =
            removals.Where(Function(item) item.EndFraction > item.StartFraction).
            OrderBy(Function(item) item.StartFraction).
            ToList()
        If sortedRemovals.Count = 0 Then
            Return New List(Of PlanBoundaryInterval) From {New PlanBoundaryInterval(0.0R, 1.0R)}
        End If

        Dim mergedRemovals As New List(Of PlanBoundaryInterval)()
        ' This is a sweep over the removals sorted by start. A removal that begins beyond the last
        ' merged end plus the tolerance opens a new interval; otherwise it extends the last one.
        ' Example: [0.6,0.8], [0.1,0.3] and [0.25,0.5] sort and merge to [0.1,0.5] and [0.6,0.8].
        For Each removal As PlanBoundaryInterval In sortedRemovals
            If mergedRemovals.Count = 0 OrElse
               removal.StartFraction > mergedRemovals(mergedRemovals.Count - 1).EndFraction + mergeTolerance Then
                mergedRemovals.Add(New PlanBoundaryInterval(removal.StartFraction, removal.EndFraction))
            Else
                ' The merged list holds its own copies made above, so widening the end here leaves
                ' the caller's removal intervals unchanged.
                mergedRemovals(mergedRemovals.Count - 1).EndFraction =
                    Math.Max(mergedRemovals(mergedRemovals.Count - 1).EndFraction, removal.EndFraction)
            End If
        Next

        ' The gaps between merged removals are what is kept. For the merged example this gives
        ' [0,0.1], [0.5,0.6] and [0.8,1]. Gaps no wider than mergeTolerance are dropped as
        ' slivers.
        Dim retainedIntervals As New List(Of PlanBoundaryInterval)()
        Dim retainedStart As Double = 0.0R
        For Each removal As PlanBoundaryInterval In mergedRemovals
            If removal.StartFraction - retainedStart > mergeTolerance Then
                retainedIntervals.Add(New PlanBoundaryInterval(retainedStart, removal.StartFraction))
            End If

            ' Using Max keeps retainedStart from moving backwards.
            retainedStart = Math.Max(retainedStart, removal.EndFraction)
        Next

        If 1.0R - retainedStart > mergeTolerance Then
            retainedIntervals.Add(New PlanBoundaryInterval(retainedStart, 1.0R))
        End If

        Return retainedIntervals
    End Function

    ''' <summary>
    ''' Z is interpolated as well, so trimmed pieces keep the segment's elevation at the cut points.
    ''' </summary>
    Private Shared Function InterpolatePlanBoundaryPoint(
                                                         ByVal first As Vector3D,
                                                         ByVal second As Vector3D,
                                                         ByVal fraction As Double) As Vector3D
        Return New Vector3D(
            first.X + (second.X - first.X) * fraction,
            first.Y + (second.Y - first.Y) * fraction,
            first.Z + (second.Z - first.Z) * fraction)
    End Function

    ''' <summary>
    ''' Measures plan (XY) length only, matching the plan-view overlap test.
    ''' </summary>
    Private Shared Function PlanBoundaryLengthSquared(
                                                      ByVal first As Vector3D,
                                                      ByVal second As Vector3D) As Double
        Dim dx As Double = second.X - first.X
        Dim dy As Double = second.Y - first.Y
        Return dx * dx + dy * dy
    End Function

    ''' <summary>
    ''' Compares each coordinate, Z included, within GeometryTolerance. This is a box test, not a
    ''' distance test.
    ''' </summary>
    Private Shared Function PlanBoundaryPointsEqual(
                                                    ByVal first As Vector3D,
                                                    ByVal second As Vector3D) As Boolean
        Return Math.Abs(first.X - second.X) <= GeometryTolerance AndAlso
               Math.Abs(first.Y - second.Y) <= GeometryTolerance AndAlso
               Math.Abs(first.Z - second.Z) <= GeometryTolerance
    End Function

    ''' <summary>
    ''' Returns True as soon as any consecutive pair is more than 1e-6 apart in 3D. Nothing, empty
    ''' and single-point lists give False.
    ''' </summary>
    Private Shared Function PlanBoundaryPathHasLength(ByVal points As List(Of Vector3D)) As Boolean
        If points Is Nothing OrElse points.Count < 2 Then
            Return False
        End If

        For index As Integer = 0 To points.Count - 2
            Dim dx As Double = points(index + 1).X - points(index).X
            Dim dy As Double = points(index + 1).Y - points(index).Y
            Dim dz As Double = points(index + 1).Z - points(index).Z
            If dx * dx + dy * dy + dz * dz > 0.000000000001 Then
                Return True
            End If
        Next

        Return False
    End Function

    Private Shared Sub GetPlanBoundarySegment(
                                                ByVal source As PlanBoundarySource,
                                                ByVal segmentIndex As Integer,
                                                ByRef first As Vector3D,
                                                ByRef second As Vector3D)
        first = source.Polyline(segmentIndex)
        ' The index after the last vertex wraps to vertex 0, which closes the ring.
        second = If(segmentIndex + 1 < source.Polyline.Count,
                    source.Polyline(segmentIndex + 1),
                    source.Polyline(0))
    End Sub

    ''' <summary>
    ''' Takes the colour from the appearance profile for the element kind. When that kind has no
    ''' profile, a fixed RGB colour is used instead.
    ''' </summary>
    Private Shared Sub ApplyPlanDefaultColor(ByVal polyline As DwgPolyline3D, ByVal kind As BridgeDeckElementKind)
        Dim profile As PlanAppearanceProfile = GetPlanAppearanceProfile(kind)
        If profile Is Nothing Then
            polyline.Color = New CadColor(Color.FromArgb(176, 102, 98))
            Return
        End If

        polyline.Color = CadColor.FromCompressValue(profile.CadColorValue)
    End Sub

    Private Shared Sub CreateLayerEntities(
                                           ByVal result As DeckBuildData,
                                           ByVal element As BridgeDeckElement,
                                           ByVal innerPoints As List(Of Vector3D),
                                           ByVal outerPoints As List(Of Vector3D),
                                           ByVal beamSurface As List(Of BeamTopTriangle))
        ' The inner and outer point lists become the two columns of a grid, so the grid method
        ' covers both input forms.
        CreateLayerEntitiesFromGrid(result, element, CreateTwoColumnGrid(innerPoints, outerPoints), beamSurface)
    End Sub

    ''' <summary>
    ''' currentTopOffset accumulates the thickness of ordinary layers, and each layer's top is the
    ''' deck top lowered by that sum. For example, with layers 0.07 and 0.05 thick, the first spans
    ''' 0 to -0.07 and the second spans -0.07 to -0.12.
    ''' </summary>
    Private Shared Sub CreateLayerEntitiesFromGrid(
                                                   ByVal result As DeckBuildData,
                                                   ByVal element As BridgeDeckElement,
                                                   ByVal deckTopGrid As List(Of List(Of Vector3D)),
                                                   ByVal beamSurface As List(Of BeamTopTriangle))
        If element.Layers Is Nothing OrElse element.Layers.Count = 0 Then
            Return
        End If

        Dim currentTopOffset As Double = 0.0R
        For Each layer As BridgeDeckLayer In element.Layers
            Dim topGrid As List(Of List(Of Vector3D)) =
                deckTopGrid.Select(Function(row) row.Select(Function(point) New Vector3D(point.X, point.Y, point.Z - currentTopOffset)).ToList()).ToList()
            Dim entity As DwgModel3DElement
            ' A leveling layer fills down to the actual beam top rather than using a fixed
            ' thickness. It throws when no beam surface is given.
            If layer.IsLeveling Then
                If beamSurface Is Nothing OrElse beamSurface.Count = 0 Then
                    Throw New InvalidOperationException("Для построения выравнивающего слоя отсутствуют фактические контуры верха балок.")
                End If

                entity = CreateLevelingSolidFromGrid(
                    element.Name & " — " & layer.Name,
                    element,
                    topGrid,
                    beamSurface)
            Else
                Dim bottomGrid As List(Of List(Of Vector3D)) =
                    topGrid.Select(Function(row) row.Select(Function(point) New Vector3D(point.X, point.Y, point.Z - layer.Thickness)).ToList()).ToList()
                entity = CreateSolidEntity(
                    element.Name & " — " & layer.Name,
                    topGrid,
                    bottomGrid)
            End If

            ' The plan outline is built from the first and last columns of the unshifted deck
            ' grid. Every layer therefore gets the same plan footprint, whatever its depth.
            result.PlanEntities.Add(
                CreateLayerPlanEntity(
                    element,
                    layer,
                    deckTopGrid.Select(Function(row) row.First()).ToList(),
                    deckTopGrid.Select(Function(row) row.Last()).ToList()))
            ' The id element.Id:layer.Id keeps layer entities distinct across elements and across
            ' the layers of one element.
            result.LayerEntities.Add(
                New StagedEntity(
                    entity,
                    StructureElement.typeObject.bridgeDeckLayerModel,
                    element.Id & ":" & layer.Id,
                    element.Name & " — " & layer.Name,
                    Nothing))

            ' A leveling layer adds nothing to the offset, so the layer after it starts at the
            ' same top.
            If Not layer.IsLeveling Then
                currentTopOffset += layer.Thickness
            End If
        Next
    End Sub

    ''' <summary>
    ''' Uses the same stacking rules as the grid version, but works on a triangulated deck top. Each
    ''' layer's top is the deck triangles lowered by currentTopOffset.
    ''' </summary>
    Private Shared Sub CreateLayerEntitiesFromTriangles(
                                                        ByVal result As DeckBuildData,
                                                        ByVal element As BridgeDeckElement,
                                                        ByVal deckTop As List(Of BeamTopTriangle),
                                                        ByVal beamSurface As List(Of BeamTopTriangle))
        If element.Layers Is Nothing OrElse element.Layers.Count = 0 Then
            Return
        End If

        Dim currentTopOffset As Double = 0.0R
        For Each layer As BridgeDeckLayer In element.Layers
            Dim topTriangles As List(Of BeamTopTriangle) = OffsetTriangles(deckTop, -currentTopOffset)
            Dim entity As DwgModel3DElement
            If layer.IsLeveling Then
                If beamSurface Is Nothing OrElse beamSurface.Count = 0 Then
                    Throw New InvalidOperationException("Для построения выравнивающего слоя отсутствуют фактические контуры верха балок.")
                End If

                entity = CreateLevelingSolidFromTriangles(
                    element.Name & " — " & layer.Name,
                    element,
                    topTriangles,
                    beamSurface)
            Else
                entity = CreateSolidEntityFromTriangles(
                    element.Name & " — " & layer.Name,
                    topTriangles,
                    layer.Thickness)
            End If

            ' Plan entities are built from the unshifted deckTop, so each layer adds its own full
            ' set with the same footprint.
            result.PlanEntities.AddRange(
                CreatePlanEntitiesFromTriangles(
                    element,
                    deckTop,
                    element.Id & ":" & layer.Id,
                    element.Name & " — " & layer.Name))
            result.LayerEntities.Add(
                New StagedEntity(
                    entity,
                    StructureElement.typeObject.bridgeDeckLayerModel,
                    element.Id & ":" & layer.Id,
                    element.Name & " — " & layer.Name,
                    Nothing))

            If Not layer.IsLeveling Then
                currentTopOffset += layer.Thickness
            End If
        Next
    End Sub

    Private Shared Function OffsetTriangles(
                                            ByVal source As IEnumerable(Of BeamTopTriangle),
                                            ByVal deltaZ As Double) As List(Of BeamTopTriangle)
        ' Builds new triangles shifted by deltaZ and leaves the input triangles as they are.
        Return source.Select(Function(triangle) New BeamTopTriangle(
                                                    New Vector3D(triangle.A.X, triangle.A.Y, triangle.A.Z + deltaZ),
                                                    New Vector3D(triangle.B.X, triangle.B.Y, triangle.B.Z + deltaZ),
                                                    New Vector3D(triangle.C.X, triangle.C.Y, triangle.C.Z + deltaZ))).ToList()
    End Function

    ''' <summary>
    ''' Reuses the outline and plan kind from CreatePlanEntity, but re-tags them with the plan type
    ''' and the layer's composite id and name.
    ''' </summary>
    Private Shared Function CreateLayerPlanEntity(
                                                  ByVal element As BridgeDeckElement,
                                                  ByVal layer As BridgeDeckLayer,
                                                  ByVal innerPoints As List(Of Vector3D),
                                                  ByVal outerPoints As List(Of Vector3D)) As StagedEntity
        Dim source As StagedEntity = CreatePlanEntity(element, innerPoints, outerPoints)
        Return New StagedEntity(
            source.Entity,
            StructureElement.typeObject.bridgeDeckPlan,
            element.Id & ":" & layer.Id,
            element.Name & " — " & layer.Name,
            source.PlanKind)
    End Function

    ''' <summary>
    ''' Finds the bottom vertex under layerTop at the beam top elevation for the same plan position.
    ''' Small negative thicknesses down to -1e-6 are tolerated, and Math.Min keeps the bottom from
    ''' rising above the top. Example: a top at 10.20 over a beam top at 10.05 gives a bottom at
    ''' 10.05; a beam top at 10.2000005 gives 10.20.
    ''' </summary>
    Private Shared Function GetLevelingBottom(
                                              ByVal element As BridgeDeckElement,
                                              ByVal layerTop As Vector3D,
                                              ByVal beamSurface As List(Of BeamTopTriangle)) As Vector3D
        Dim beamTopZ As Double = Nothing
        If Not TryGetBeamTopElevation(layerTop.Pos, beamSurface, beamTopZ) Then
            Throw New InvalidOperationException("Не удалось определить фактический верх балок под элементом «" & element.Name & "».")
        End If

        Dim thickness As Double = layerTop.Z - beamTopZ
        ' A NaN or infinite thickness, or one below -1e-6, means the beam top lies above the layer
        ' top or no usable elevation was found, so the layer is rejected.
        If Not IsFinite(thickness) OrElse
           thickness < -0.000001 Then
            Throw New InvalidOperationException("Вычисленная толщина выравнивающего слоя элемента «" & element.Name & "» отрицательна.")
        End If

        Return New Vector3D(layerTop.Pos, Math.Min(layerTop.Z, beamTopZ))
    End Function

    Private Shared Function CreateLevelingSolidEntity(
                                                      ByVal name As String,
                                                      ByVal element As BridgeDeckElement,
                                                      ByVal topInner As List(Of Vector3D),
                                                      ByVal topOuter As List(Of Vector3D),
                                                      ByVal beamSurface As List(Of BeamTopTriangle)) As DwgModel3DElement
        ' Wraps the inner and outer boundaries as a two-column grid and defers to the grid
        ' overload.
        Return CreateLevelingSolidFromGrid(name, element, CreateTwoColumnGrid(topInner, topOuter), beamSurface)
    End Function

    Private Shared Function CreateLevelingSolidFromGrid(
                                                        ByVal name As String,
                                                        ByVal element As BridgeDeckElement,
                                                        ByVal topGrid As List(Of List(Of Vector3D)),
                                                        ByVal beamSurface As List(Of BeamTopTriangle)) As DwgModel3DElement
        ' The top grid is triangulated so that the leveling solid is always built from triangles,
        ' whatever the input form.
        Dim deckSurface As List(Of BeamTopTriangle) = CreateGridTriangles(topGrid)
        Return CreateLevelingSolidFromTriangles(name, element, deckSurface, beamSurface)
    End Function

    Private Shared Function CreateLevelingSolidFromTriangles(
                                                             ByVal name As String,
                                                             ByVal element As BridgeDeckElement,
                                                             ByVal deckSurface As List(Of BeamTopTriangle),
                                                             ByVal beamSurface As List(Of BeamTopTriangle)) As DwgModel3DElement
        ' Forwards to the five-argument overload with its final flag set to False.
        Return CreateLevelingSolidFromTriangles(name, element, deckSurface, beamSurface, False)
    End Function
End Class
