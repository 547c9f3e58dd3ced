' Plan-view geometry helpers for the bridge deck builder. They test whether a triangle mesh forms
' one connected footprint, clip or project a zone mesh onto the beam-top support, convert points
' to station and offset along an alignment and interpolate offset envelopes, and detect plan or
' volume overlap between deck layers and monolithic slabs. Most checks follow one pattern: build a
' polygon for each triangle, index the other mesh in a TriangleSTRtreeIndex, query candidates by
' envelope, charge their count through CountSpatialCandidates, then run an exact overlay. Geometry
' failures are rethrown as InvalidOperationException with the original exception kept as the inner
' exception. Clipping and projection both key shared vertices by plan position, then call
' NormalizeSplitEdges and ValidateTriangleTopology on the result.
Imports NetTopologySuite.Geometries
Imports NetTopologySuite.Operation.Overlay
Imports NetTopologySuite.Operation.OverlayNG
Imports Topomatic.Alg
Imports Topomatic.Cad.Foundation

Partial Public NotInheritable Class BridgeDeckBuilder


    ''' <summary>
    ''' Unions the plan polygons of all triangles and accepts only a single Polygon without holes.
    ''' For example, two triangles sharing an edge merge into one polygon and return True. Two
    ''' separated triangles produce a MultiPolygon, so TryCast yields Nothing and the result is
    ''' False. A ring of triangles around a gap produces an interior ring and is also rejected.
    ''' </summary>
    Private Shared Function HasSingleConnectedPlanFootprint(triangles As IEnumerable(Of BeamTopTriangle)) As Boolean

        Dim factory As New GeometryFactory()
        Dim footprint = TryCast(factory.BuildGeometry(triangles.Select(
            Function(triangle) CreateTrianglePolygon(factory, triangle)
        ).ToList()).Union(), Polygon)
        Return footprint IsNot Nothing AndAlso footprint.NumInteriorRings = 0
    End Function

    ''' <summary>
    ''' Cuts the source triangles in plan to the area covered by the support triangles. Each
    ''' surviving piece becomes a 3D vertex through CanonicalDeckPoint, using the source triangle
    ''' and a dictionary shared by every piece. zoneSurface is used only by the complexity guard and
    ''' the planar shortcut.
    ''' </summary>
    Private Shared Function ClipToSupportFootprint(source As List(Of BeamTopTriangle),
        support As List(Of BeamTopTriangle), zoneSurface As List(Of BeamTopTriangle),
        zoneName As String) As List(Of BeamTopTriangle)

        ' With no support there is nothing to clip against, so this throws instead of returning an
        ' empty mesh.
        If support Is Nothing OrElse support.Count = 0 Then

            Throw New InvalidOperationException("Для зоны «" & zoneName & "» отсутствует фактический верх балок.")
        End If
        ' CLng makes each product a Long. Without it, a multiplication such as 60000 × 60000 =
        ' 3.6e9 would overflow Int32 before the comparison runs.
        If source.Count * CLng(support.Count) > MaximumLevelingCandidatePairs OrElse zoneSurface.Count * CLng(support.Count) > MaximumLevelingCandidatePairs Then

            Throw New InvalidOperationException(
                "Сетка зоны «" & zoneName & "» слишком сложна для обрезки по балкам.")
        End If
        ' If the zone surface is a single plane and covers every support triangle, the support
        ' triangles are themselves the clipped footprint and only need new elevations. In that
        ' case the output takes its topology from the support mesh, not from the source mesh.
        If IsPlanarSurface(zoneSurface) AndAlso PlanCoverageContains(zoneSurface, support) Then

            Return ProjectTrianglesToSurface(support, zoneSurface, zoneName)
        End If
        Dim clipped As New List(Of BeamTopTriangle)()
        Dim factory As New GeometryFactory()
        ' The support index is built once, so each source triangle tests only the support
        ' triangles whose envelopes overlap its own.
        Dim supportIndex As New TriangleSTRtreeIndex(support, factory)
        Dim vertices As New Dictionary(Of MeshVertexKey, Vector3D)()
        ' Every candidate query in this call is charged against this budget, which starts at zero.
        ' CountSpatialCandidates receives the error message to use when the load is too large.
        Dim candidateBudget As Long = 0L
        For Each triangle In source

            Dim pattern = CreateTrianglePolygon(factory, triangle)
            Dim candidates = supportIndex.Query(pattern.EnvelopeInternal)
            CountSpatialCandidates(candidateBudget, candidates.Count,
                "Сетка зоны «" & zoneName & "» слишком сложна для обрезки по балкам.")
            For Each candidate In candidates

                Dim supportTriangle As BeamTopTriangle = candidate.Triangle
                ' Only X and Y of the support triangle are kept; the clip boundary is purely in
                ' plan.
                Dim supportPoints = New List(Of BridgeDeckPlanPoint) From {
                    New BridgeDeckPlanPoint(supportTriangle.A.X, supportTriangle.A.Y),
                    New BridgeDeckPlanPoint(supportTriangle.B.X, supportTriangle.B.Y),
                    New BridgeDeckPlanPoint(supportTriangle.C.X, supportTriangle.C.Y)
                }
                Dim parts As List(Of BridgeDeckPlanTriangle)
                Try

                    ' Returns the plan triangles of the source triangle that lie inside this
                    ' support triangle. Any failure is rethrown with the zone name attached.
                    parts = BridgeDeckContourGeometry.ClipTriangle(
                        New BridgeDeckPlanPoint(triangle.A.X, triangle.A.Y),
                        New BridgeDeckPlanPoint(triangle.B.X, triangle.B.Y),
                        New BridgeDeckPlanPoint(triangle.C.X, triangle.C.Y), supportPoints)
                Catch ex As Exception

                    Throw New InvalidOperationException(
                        "Не удалось ограничить зону «" & zoneName & "» по связной опорной поверхности балок.",
                        ex)
                End Try
                For Each part In parts

                    ' Points at the same plan position are resolved through the shared vertices
                    ' dictionary, so pieces from neighbouring support triangles can share
                    ' vertices.
                    AddStripTriangle(clipped, CanonicalDeckPoint(part.A, triangle, vertices),
                        CanonicalDeckPoint(part.B, triangle, vertices), CanonicalDeckPoint(part.C, triangle, vertices))
                    ' The limit is checked after every added piece, so an oversized result aborts
                    ' as soon as it crosses the limit.
                    If clipped.Count > MaximumLevelingTriangles Then

                        Throw New InvalidOperationException(
                            "Обрезанная сетка зоны «" & zoneName & "» превышает допустимую сложность.")
                    End If
                Next
            Next
        Next
        ' If no source triangle reaches the support, the empty list is returned unchanged, without
        ' normalization or validation.
        If clipped.Count > 0 Then

            clipped = NormalizeSplitEdges(clipped)
            ValidateTriangleTopology(clipped, Nothing)
        End If
        Return clipped
    End Function

    ''' <summary>
    ''' Returns False at the first vertex whose offset falls outside [minimumOffset −
    ''' GeometryTolerance, maximumOffset + GeometryTolerance]. Station is not checked. An empty
    ''' source returns True. ToStationOffset throws if any vertex cannot be converted.
    ''' </summary>
    Private Shared Function SourceWithinStationOffsets(source As IEnumerable(Of BeamTopTriangle),
        alignment As Alignment, minimumOffset As Double, maximumOffset As Double) As Boolean

        For Each triangle In source

            For Each point In {triangle.A, triangle.B, triangle.C}

                Dim section = ToStationOffset(alignment, point)
                If section.Offset < minimumOffset - GeometryTolerance OrElse
                    section.Offset > maximumOffset + GeometryTolerance Then

                    Return False
                End If
            Next
        Next
        Return True
    End Function

    ''' <summary>
    ''' Uses the first triangle with a non-degenerate plan area (absolute signed area above 1e-12)
    ''' as the reference plane. Every vertex, including those of degenerate triangles, must lie
    ''' within GeometryTolerance of that triangle's interpolated elevation at the vertex's plan
    ''' position. An empty mesh, or one made only of degenerate triangles, returns False.
    ''' </summary>
    Private Shared Function IsPlanarSurface(source As IEnumerable(Of BeamTopTriangle)) As Boolean

        Dim triangles = source.ToList()
        If triangles.Count = 0 Then

            Return False
        End If
        Dim first = triangles.FirstOrDefault(
            Function(triangle) Math.Abs(SignedArea(triangle.A.Pos, triangle.B.Pos, triangle.C.Pos)) > 1.0E-12)
        If first Is Nothing Then

            Return False
        End If
        For Each triangle In triangles

            For Each point In {triangle.A, triangle.B, triangle.C}

                If Math.Abs(
                    InterpolateTriangleElevation(point.Pos, first) - point.Z) > GeometryTolerance Then

                    Return False
                End If
            Next
        Next
        Return True
    End Function

    ''' <summary>
    ''' Keeps the plan coordinates of every footprint triangle and replaces each Z with the surface
    ''' elevation at that point.
    ''' </summary>
    Private Shared Function ProjectTrianglesToSurface(footprint As IEnumerable(Of BeamTopTriangle),
        surface As IEnumerable(Of BeamTopTriangle), zoneName As String) As List(Of BeamTopTriangle)

        Dim result As New List(Of BeamTopTriangle)()
        Dim vertices As New Dictionary(Of MeshVertexKey, Vector3D)()
        For Each triangle In footprint

            AddStripTriangle(result,
                ProjectPointToSurface(triangle.A, surface, vertices, zoneName),
                ProjectPointToSurface(triangle.B, surface, vertices, zoneName),
                ProjectPointToSurface(triangle.C, surface, vertices, zoneName))
        Next
        result = NormalizeSplitEdges(result)
        ValidateTriangleTopology(result, Nothing)
        Return result
    End Function

    Private Shared Function ProjectPointToSurface(point As Vector3D,
        surface As IEnumerable(Of BeamTopTriangle), vertices As Dictionary(Of MeshVertexKey, Vector3D),
        zoneName As String) As Vector3D

        ' The key uses only X and Y. Two footprint vertices at the same plan position but with
        ' different Z therefore map to the same projected vertex, computed once.
        Dim key As New MeshVertexKey(point.X, point.Y)
        Dim existing As Vector3D = Nothing
        If vertices.TryGetValue(key, existing) Then

            Return existing
        End If
        Dim elevation As Double
        ' A plan point that cannot be placed on the surface aborts the projection with the zone
        ' name, rather than leaving a vertex without an elevation.
        If Not TryGetBeamTopElevation(point.Pos, surface, elevation) Then

            Throw New InvalidOperationException(
                "Не удалось восстановить отметку зоны «" & zoneName & "» на опорной поверхности.")
        End If
        existing = New Vector3D(point.Pos, elevation)
        vertices.Add(key, existing)
        Return existing
    End Function

    Private Shared Function ToStationOffset(alignment As Alignment, point As Vector3D) As StationOffsetPoint

        Dim station As Double
        Dim offset As Double
        ' Fails both when the alignment conversion reports failure and when it returns a
        ' non-finite station or offset, so later interpolation never receives NaN or infinity.
        If Not alignment.Plan.CompoundLine.PosToStaOffset(point.Pos, station, offset) OrElse
            Not IsFinite(station) OrElse Not IsFinite(offset) Then

            Throw New InvalidOperationException(
                "Не удалось перевести границу балки в координаты пикет-смещение.")
        End If
        Return New StationOffsetPoint(station, offset)
    End Function

    ''' <summary>
    ''' Cuts the station-offset triangles with the line of constant station and returns the smallest
    ''' and largest offset where edges meet that line. Example: triangle (0,−2), (10,−2), (10,3) at
    ''' station 5. Edge AB gives −2, and edge BC is skipped because its stations are both 10. Edge
    ''' CA gives a parameter of 0.5 and an offset of 0.5, so minimum = −2 and maximum = 0.5. It
    ''' returns False when no edge reaches the station.
    ''' </summary>
    Private Shared Function TryGetStationEnvelopeSection(triangles As IEnumerable(Of StationOffsetTriangle),
        station As Double, ByRef minimum As Double, ByRef maximum As Double) As Boolean

        Dim offsets As New List(Of Double)()
        For Each triangle In triangles

            AddStationEdgeOffsets(offsets, station, triangle.A, triangle.B)
            AddStationEdgeOffsets(offsets, station, triangle.B, triangle.C)
            AddStationEdgeOffsets(offsets, station, triangle.C, triangle.A)
        Next
        If offsets.Count = 0 Then

            Return False
        End If
        minimum = offsets.Min()
        maximum = offsets.Max()
        Return IsFinite(minimum) AndAlso IsFinite(maximum)
    End Function

    ''' <summary>
    ''' An edge whose station range, widened by GeometryTolerance, misses the target contributes
    ''' nothing. An edge running along the station line adds both endpoint offsets if it lies at
    ''' that station. Any other edge is interpolated linearly. The parameter tolerance is divided by
    ''' the span so that the slack stays in station units, and the clamp to [0,1] returns an
    ''' endpoint offset for stations just outside the edge. Example: (100,1) to (110,3) at station
    ''' 104 gives a parameter of 0.4 and an offset of 1.8.
    ''' </summary>
    Private Shared Sub AddStationEdgeOffsets(offsets As List(Of Double), station As Double,
        first As StationOffsetPoint, second As StationOffsetPoint)

        If station < Math.Min(first.Station, second.Station) - GeometryTolerance OrElse
            station > Math.Max(first.Station, second.Station) + GeometryTolerance Then

            Return
        End If
        Dim stationSpan = second.Station - first.Station
        If Math.Abs(stationSpan) <= GeometryTolerance Then

            If Math.Abs(station - first.Station) <= GeometryTolerance Then

                offsets.Add(first.Offset)
                offsets.Add(second.Offset)
            End If
            Return
        End If
        Dim parameter = (station - first.Station) / stationSpan
        If parameter >= -GeometryTolerance / Math.Abs(stationSpan) AndAlso
            parameter <= 1.0 + GeometryTolerance / Math.Abs(stationSpan) Then

            offsets.Add(first.Offset + (second.Offset - first.Offset) *
                Math.Max(0.0, Math.Min(1.0, parameter)))
        End If
    End Sub

    ''' <summary>
    ''' Needs at least one section, sorted by ascending station. Stations beyond the last section
    ''' take the last values, and stations at or before the first take the first values. Otherwise
    ''' the values are interpolated linearly between neighbours. Example: sections at 0 (−3, 3) and
    ''' 10 (−5, 5), queried at station 4, give a parameter of 0.4, so minimum = −3.8 and maximum =
    ''' 3.8.
    ''' </summary>
    Private Shared Sub InterpolateEnvelopeSection(sections As List(Of StationEnvelopeSection),
        station As Double, ByRef minimum As Double, ByRef maximum As Double)

        Dim index = sections.FindIndex(Function(section) section.Station >= station)
        If index < 0 Then

            minimum = sections(sections.Count - 1).MinimumOffset
            maximum = sections(sections.Count - 1).MaximumOffset
            Return
        End If
        If index = 0 Then

            minimum = sections(0).MinimumOffset
            maximum = sections(0).MaximumOffset
            Return
        End If
        Dim first = sections(index - 1)
        Dim second = sections(index)
        ' Stations that match or are almost coincident use the second section directly, which
        ' avoids dividing by a near-zero span.
        If Math.Abs(second.Station - station) <= GeometryTolerance OrElse
            second.Station - first.Station <= GeometryTolerance Then

            minimum = second.MinimumOffset
            maximum = second.MaximumOffset
            Return
        End If
        Dim parameter = (station - first.Station) / (second.Station - first.Station)
        minimum = first.MinimumOffset + (second.MinimumOffset - first.MinimumOffset) * parameter
        maximum = first.MaximumOffset + (second.MaximumOffset - first.MaximumOffset) * parameter
    End Sub

    ''' <summary>
    ''' Returns True only when some plan intersection of the two meshes keeps a real area after
    ''' shrinking. Meshes whose overall envelopes do not touch are rejected before any per-triangle
    ''' work.
    ''' </summary>
    Private Shared Function HasPositivePlanOverlap(first As IEnumerable(Of BeamTopTriangle),
        second As IEnumerable(Of BeamTopTriangle)) As Boolean

        Dim factory As New GeometryFactory()
        Dim firstTriangles = first.ToList()
        Dim secondIndex As New TriangleSTRtreeIndex(second, factory)
        If Not GetOverallEnvelope(firstTriangles).Intersects(secondIndex.OverallEnvelope) Then

            Return False
        End If
        Dim candidateBudget As Long = 0L
        For Each triangle In firstTriangles

            Dim pattern = CreateTrianglePolygon(factory, triangle)
            Dim candidates = secondIndex.Query(pattern.EnvelopeInternal)
            CountSpatialCandidates(candidateBudget, candidates.Count,
                "Сетка элементов конструкции полотна слишком сложна для проверки взаимного перекрытия.")
            For Each candidate In candidates

                Try

                    Dim intersection As Geometry = OverlayNGRobust.Overlay(pattern, candidate.Polygon, SpatialFunction.Intersection)
                    For Each part In GetPolygons(intersection)

                        ' Shrinking each intersection piece by 1e-6 and then requiring an area
                        ' above 1e-11 discards contact along shared edges and slivers narrower
                        ' than about 2e-6. Only genuine overlapping area counts.
                        If GetPolygons(part.Buffer(-1.0E-06)).Any(
                            Function(value) value.Area > 1.0E-11) Then

                            Return True
                        End If
                    Next
                Catch ex As Exception

                    Throw New InvalidOperationException(
                        "Не удалось проверить взаимное положение элементов конструкции полотна.", ex)
                End Try
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' Checks the layer against every slab top. The slab's parameters are found with Single, which
    ''' throws if zero or several slabs share the Id. A leveling layer is tested against the beam
    ''' support mesh; any other layer is tested with its constant thickness. The first overlap found
    ''' throws a message that names the zone, the layer and the slab.
    ''' </summary>
    Private Shared Sub ValidateBeamTopLayerSlabClearance(zone As BridgeDeckZoneParameters,
        layer As BridgeDeckLayer, layerTop As List(Of BeamTopTriangle),
        beamSupport As List(Of BeamTopTriangle), parameters As BridgeSuperstructureParameters,
        slabTops As Dictionary(Of String, List(Of BeamTopTriangle)))

        For Each slabTop In slabTops

            Dim slabParameters = parameters.Slabs.Single(Function(slab) slab.Id = slabTop.Key)
            Dim hasOverlap As Boolean
            If layer.IsLeveling Then

                hasOverlap = HasLevelingLayerSlabVolumeOverlap(
                    layerTop, beamSupport, slabTop.Value, slabParameters.Thickness)
            Else

                hasOverlap = HasFixedLayerSlabVolumeOverlap(
                    layerTop, layer.Thickness, slabTop.Value, slabParameters.Thickness)
            End If
            If hasOverlap Then

                Throw New InvalidOperationException("Слой «" & zone.Name & " — " & layer.Name &
                    "» пересекает объём монолитной плиты «" & slabParameters.Name &
                    "». Ограничьте зону, выберите опору по плите или скорректируйте отметки конструкции.")
            End If
        Next
    End Sub

    ''' <summary>
    ''' For each plan intersection of a layer triangle and a slab triangle,
    ''' HasPositiveVerticalOverlap receives two functions. The first is the layer triangle's
    ''' elevation raised by the layer thickness; the second is the slab triangle's elevation lowered
    ''' by the slab thickness.
    ''' </summary>
    Private Shared Function HasFixedLayerSlabVolumeOverlap(layerTop As IEnumerable(Of BeamTopTriangle),
        layerThickness As Double, slabTop As IEnumerable(Of BeamTopTriangle),
        slabThickness As Double) As Boolean

        Dim factory As New GeometryFactory()
        Dim layerTriangles = layerTop.ToList()
        Dim slabIndex As New TriangleSTRtreeIndex(slabTop, factory)
        If Not GetOverallEnvelope(layerTriangles).Intersects(slabIndex.OverallEnvelope) Then

            Return False
        End If
        Dim candidateBudget As Long = 0L
        For Each triangle In layerTriangles

            Dim pattern = CreateTrianglePolygon(factory, triangle)
            Dim candidates = slabIndex.Query(pattern.EnvelopeInternal)
            CountSpatialCandidates(candidateBudget, candidates.Count,
                "Сетка слоя и монолитной плиты слишком сложна для проверки пересечения.")
            For Each candidate In candidates

                Dim intersection As Geometry
                Try

                    intersection = pattern.Intersection(candidate.Polygon)
                Catch ex As Exception

                    Throw New InvalidOperationException(
                        "Не удалось проверить пересечение слоя с монолитной плитой.", ex)
                End Try
                For Each area In GetPolygons(intersection)

                    If HasPositiveVerticalOverlap(area,
                        Function(point) InterpolateTriangleElevation(point, triangle) + layerThickness,
                        Function(point) InterpolateTriangleElevation(point, candidate.Triangle) - slabThickness) Then

                        Return True
                    End If
                Next
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' Only the plan extent of the leveling layer triangles is used, not their elevations. The
    ''' vertical test runs on pieces where the layer, a slab triangle and a support triangle all
    ''' overlap in plan. It compares the support elevation lowered by the slab thickness with the
    ''' slab triangle's own elevation.
    ''' </summary>
    Private Shared Function HasLevelingLayerSlabVolumeOverlap(layerTop As IEnumerable(Of BeamTopTriangle),
        beamSupport As IEnumerable(Of BeamTopTriangle), slabTop As IEnumerable(Of BeamTopTriangle),
        slabThickness As Double) As Boolean

        Dim factory As New GeometryFactory()
        Dim layerTriangles = layerTop.ToList()
        Dim slabIndex As New TriangleSTRtreeIndex(slabTop, factory)
        Dim supportIndex As New TriangleSTRtreeIndex(beamSupport, factory)
        Dim envelope = GetOverallEnvelope(layerTriangles)
        ' If the layer envelope misses either the slab mesh or the support mesh, no triple overlap
        ' is possible.
        If Not envelope.Intersects(slabIndex.OverallEnvelope) OrElse
            Not envelope.Intersects(supportIndex.OverallEnvelope) Then

            Return False
        End If
        Dim candidateBudget As Long = 0L
        For Each triangle In layerTriangles

            Dim layerPattern = CreateTrianglePolygon(factory, triangle)
            Dim slabCandidates = slabIndex.Query(layerPattern.EnvelopeInternal)
            CountSpatialCandidates(candidateBudget, slabCandidates.Count,
                "Сетка выравнивающего слоя и монолитной плиты слишком сложна для проверки пересечения.")
            For Each slabCandidate In slabCandidates

                Dim overlapArea As Geometry
                Try

                    overlapArea = layerPattern.Intersection(slabCandidate.Polygon)
                Catch ex As Exception

                    Throw New InvalidOperationException(
                        "Не удалось проверить пересечение выравнивающего слоя с монолитной плитой.", ex)
                End Try
                ' An empty layer–slab intersection skips the support query altogether.
                If overlapArea.IsEmpty Then

                    Continue For
                End If
                ' The support is queried with the envelope of the layer–slab overlap rather than
                ' the whole layer triangle, which narrows the candidates. These counts go to the
                ' same budget as the slab queries.
                Dim supportCandidates = supportIndex.Query(overlapArea.EnvelopeInternal)
                CountSpatialCandidates(candidateBudget, supportCandidates.Count,
                    "Сетка выравнивающего слоя и опорной поверхности слишком сложна для проверки пересечения.")
                For Each supportCandidate In supportCandidates

                    Dim soleArea As Geometry
                    Try

                        soleArea = overlapArea.Intersection(supportCandidate.Polygon)
                    Catch ex As Exception

                        Throw New InvalidOperationException(
                            "Не удалось проверить низ выравнивающего слоя относительно монолитной плиты.", ex)
                    End Try
                    For Each piece In GetPolygons(soleArea)

                        If HasPositiveVerticalOverlap(piece,
                            Function(point) InterpolateTriangleElevation(point,
                                supportCandidate.Triangle) - slabThickness,
                            Function(point) InterpolateTriangleElevation(point,
                                slabCandidate.Triangle)) Then

                            Return True
                        End If
                    Next
                Next
            Next
        Next
        Return False
    End Function

End Class
