' Fits a footprint triangle mesh onto a design surface mesh and trims deck and leveling meshes in
' plan, using NetTopologySuite overlay, polygonizing and constrained Delaunay triangulation on 2D
' polygons built from the triangles. The projection path checks that the surface covers the
' footprint, nodes both meshes' edges into one arrangement, retriangulates each footprint face and
' lifts its corners onto the surface, then checks area, coverage and topology before returning.
' Coverage checks first shift geometries to a local origin using CoverageLocalOrigin and
' TranslateCoverage. The clipping path keeps the source mesh when the beam-top support already
' covers it in plan or forms a constant-width strip in station-offset terms. Otherwise it cuts the
' source with a contour built from the support's lateral limits along the alignment. Detected
' problems are reported as InvalidOperationException, carrying the zone name where one is given.
Imports Topomatic.Alg
Imports Topomatic.Cad.Foundation
Imports NetTopologySuite.Geometries
Imports NetTopologySuite.Geometries.Utilities
Imports NetTopologySuite.Operation.Overlay
Imports NetTopologySuite.Operation.OverlayNG
Imports NetTopologySuite.Operation.Polygonize
Imports NetTopologySuite.Triangulate.Polygon

Partial Public NotInheritable Class BridgeDeckBuilder

    ''' <summary>
    ''' Returns an empty list when either input is null or empty. Otherwise the result covers the
    ''' footprint in plan and takes its heights from the surface, and the edges of both meshes that
    ''' lie within the footprint reappear as triangle edges.
    ''' </summary>
    Private Shared Function ProjectTrianglesToSurfacePreservingEdges(footprint As IEnumerable(Of BeamTopTriangle), surface As IEnumerable(Of BeamTopTriangle), zoneName As String) As List(Of BeamTopTriangle)
        Dim footprintTriangles = If(footprint, Enumerable.Empty(Of BeamTopTriangle)()).ToList()
        Dim surfaceTriangles = If(surface, Enumerable.Empty(Of BeamTopTriangle)()).ToList()
        Dim knownTriangles As List(Of BeamTopTriangle)
        If footprintTriangles.Count = 0 OrElse surfaceTriangles.Count = 0 Then
            knownTriangles = New List(Of BeamTopTriangle)()
        Else
            Dim factory As New NetTopologySuite.Geometries.GeometryFactory()
            Dim precision As New PrecisionModel(FixedPrecisionScale)
            Dim footprintPolygons = footprintTriangles.Select(Function(triangle) CreateTrianglePolygon(factory, triangle)).ToList()
            Dim surfacePolygons = surfaceTriangles.Select(Function(triangle) CreateTrianglePolygon(factory, triangle)).ToList()
            ' Each mesh is merged into one plan outline. The fixed precision model rounds
            ' coordinates first, so nearly coincident shared edges of neighbouring triangles merge
            ' instead of leaving slivers.
            Dim footprintGeometry = FixedPrecisionUnion(footprintPolygons.Cast(Of Geometry)(), precision)
            Dim surfaceGeometry = FixedPrecisionUnion(surfacePolygons.Cast(Of Geometry)(), precision)
            Dim uncoveredFootprint As Geometry
            Try
                ' Whatever part of the footprint is not under the surface remains here. An overlay
                ' failure is rethrown with the zone name.
                uncoveredFootprint = footprintGeometry.Difference(surfaceGeometry)
            Catch ex As Exception
                Throw New InvalidOperationException($"Не удалось совместить верх и низ зоны «{zoneName}».", ex)
            End Try

            ' The area tolerance is relative, at 1e-8 of the footprint area, with an absolute
            ' floor of 1e-11. For example, an area of 200 gives 2e-6, while an area of 0.0005
            ' falls back to 1e-11. Both unions are snapped to the 1e-6 grid, so on edges that do
            ' not follow the grid slivers up to one grid step wide along the footprint's boundary
            ' are tolerated too.
            Dim areaTolerance = Math.Max(Math.Max(0.00000000001, footprintGeometry.Area * 0.00000001), footprintGeometry.Length * GeometryTolerance)
            ' Only uncovered area beyond the tolerance aborts. The length term lets a strip of
            ' GeometryTolerance width along the whole outline pass: a perimeter of 60 allows 60 ×
            ' GeometryTolerance of uncovered area.
            If Not uncoveredFootprint.IsEmpty AndAlso uncoveredFootprint.Area > areaTolerance Then
                Throw New InvalidOperationException($"Проектная поверхность не покрывает зону «{zoneName}» полностью.")
            End If

            Dim boundaries = New List(Of Geometry)()
            boundaries.AddRange(footprintPolygons.Select(Function(polygon) polygon.Boundary))
            boundaries.AddRange(surfacePolygons.Select(Function(polygon) polygon.Boundary))

            ' Unioning the raw boundaries of both meshes nodes the linework, inserting a shared
            ' vertex wherever a footprint edge crosses a surface edge. The polygonizer can then
            ' build faces whose boundaries are pieces of original edges and whose interiors no
            ' edge crosses.
            Dim noded = FixedPrecisionUnion(boundaries, precision)
            Dim polygonizer As New NetTopologySuite.Operation.Polygonize.Polygonizer()
            polygonizer.Add(noded)
            ' The index and the vertex cache are passed to every CoveragePoint call in the loop
            ' below, for all faces alike.
            Dim surfaceIndex As New TriangleSTRtreeIndex(surfaceTriangles, factory)
            Dim preservedTriangles As New List(Of BeamTopTriangle)()
            Dim surfaceVertexCache As New Dictionary(Of MeshVertexKey, Vector3D)()
            ' Faces come from the arrangement of both meshes, so they also include parts of the
            ' surface lying outside the footprint.
            For Each polygon As NetTopologySuite.Geometries.Polygon In polygonizer.GetPolygons().Cast(Of NetTopologySuite.Geometries.Polygon)()
                ' This check runs before the skip test because a NaN area compares false against
                ' zero and would not be filtered there.
                If Not IsFinite(polygon.Area) Then
                    Throw New InvalidOperationException($"Общая разбивка верха и низа зоны «{zoneName}» содержит некорректную площадь.")
                End If

                ' Zero-area faces are skipped, as are faces whose interior point lies outside the
                ' footprint outline, such as surface-only regions. An interior point is tested
                ' because a face's boundary may touch the outline.
                If polygon.IsEmpty OrElse polygon.Area <= 0 OrElse Not footprintGeometry.Covers(polygon.InteriorPoint) Then
                    Continue For
                End If

                ' Constrained triangulation keeps the face's boundary segments as triangle edges,
                ' so no output triangle straddles a footprint or surface edge. A face with more
                ' than three vertices yields several triangles.
                Dim edgeSource = ConstrainedDelaunayTriangulator.Triangulate(polygon)
                For Each triangle As NetTopologySuite.Geometries.Polygon In GetPolygons(edgeSource)
                    If Not IsFinite(triangle.Area) Then
                        Throw New InvalidOperationException($"Общая разбивка верха и низа зоны «{zoneName}» содержит некорректную площадь.")
                    End If

                    If triangle.Area <= 0 Then
                        Continue For
                    End If

                    ' The exterior ring is closed, so it holds four coordinates. The first three
                    ' are the corners, and each is turned into a 3D point through the surface
                    ' index.
                    Dim coordinates = triangle.ExteriorRing.Coordinates
                    AddStripTriangle(
                        preservedTriangles,
                        CoveragePoint(coordinates(0), surfaceIndex, factory, surfaceVertexCache),
                        CoveragePoint(coordinates(1), surfaceIndex, factory, surfaceVertexCache),
                        CoveragePoint(coordinates(2), surfaceIndex, factory, surfaceVertexCache))
                    ' The count is checked after each addition, so an overly fine arrangement
                    ' stops as soon as it passes MaximumLevelingTriangles.
                    If preservedTriangles.Count > MaximumLevelingTriangles Then
                        Throw New InvalidOperationException($"Общая разбивка верха и низа зоны «{zoneName}» слишком сложна.")
                    End If
                Next
            Next

            preservedTriangles = SplitTriangleEdges(preservedTriangles, Nothing)
            ' Half the absolute SignedArea of each triangle's corners gives its plan area. The sum
            ' is compared with the area of the footprint outline.
            Dim projectedArea = preservedTriangles.Sum(Function(triangle) Math.Abs(SignedArea(triangle.A.Pos, triangle.B.Pos, triangle.C.Pos)) * 0.5)
            ' Only a mismatch beyond the tolerance triggers the full overlay check below. For
            ' example, a footprint area of 200 with a summed area of 200.5 points to overlaps or
            ' gaps, so coverage is validated.
            If Math.Abs(projectedArea - footprintGeometry.Area) > areaTolerance Then
                Try
                    Dim projectedGeometries = preservedTriangles.Select(Function(triangle) CType(CreateTrianglePolygon(factory, triangle), Geometry)).ToList()
                    Dim footprintBoundaries = footprintPolygons.Select(Function(polygon) polygon.Boundary).ToList()
                    ' The lowest X and Y of all envelopes become a local origin. Subtracting it
                    ' keeps overlay coordinates small, which limits floating-point loss when world
                    ' coordinates are large.
                    Dim coverageOrigin = CoverageLocalOrigin((New Geometry() {footprintGeometry}).
                        Concat(projectedGeometries).
                        Concat(footprintBoundaries))
                    Dim shiftedFootprint = TranslateCoverage(footprintGeometry, -coverageOrigin.X, -coverageOrigin.Y)
                    Dim projectedCoverage = OverlayNGRobust.Union(projectedGeometries.Select(Function(coverage) TranslateCoverage(coverage, -coverageOrigin.X, -coverageOrigin.Y)))
                    ' Footprint triangle boundaries, unioned on the fixed-precision grid, are the
                    ' source edges near which coverage differences are tolerated.
                    Dim projectedBoundary = FixedPrecisionUnion(footprintBoundaries.Select(Function(coverage) TranslateCoverage(coverage, -coverageOrigin.X, -coverageOrigin.Y)), precision)
                    ValidateProjectedCoverage(
                        shiftedFootprint,
                        projectedCoverage,
                        projectedArea,
                        projectedBoundary,
                        areaTolerance)
                Catch ex As Exception
                    ' Every failure inside the check, including the validator's own
                    ' InvalidOperationException, is wrapped with the zone name.
                    Throw New InvalidOperationException($"Общая разбивка верха и низа зоны «{zoneName}» изменила ее площадь.", ex)
                End Try
            End If

            ' Topology is checked on the final, already split list, so the returned mesh is
            ' exactly the one validated.
            ValidateTriangleTopology(preservedTriangles, "совмещение верха и низа выравнивающего слоя")
            knownTriangles = preservedTriangles
        End If
        Return knownTriangles
    End Function

    ''' <summary>
    ''' Accepts the projected coverage only if its triangles do not overlap beyond areaTolerance and
    ''' any difference from the expected coverage lies in a thin band around sourceEdges. In every
    ''' other case it throws.
    ''' </summary>
    Private Shared Sub ValidateProjectedCoverage(expectedCoverage As Geometry, projectedCoverage As Geometry, projectedArea As Double, sourceEdges As Geometry, areaTolerance As Double)
        If expectedCoverage Is Nothing OrElse projectedCoverage Is Nothing OrElse sourceEdges Is Nothing OrElse
           expectedCoverage.IsEmpty OrElse projectedCoverage.IsEmpty OrElse
           Not IsFinite(expectedCoverage.Area) OrElse Not IsFinite(projectedCoverage.Area) OrElse
           Not IsFinite(projectedArea) OrElse projectedArea < 0.0 OrElse Not IsFinite(areaTolerance) OrElse areaTolerance < 0.0 Then
            Throw New InvalidOperationException("Покрытие спроецированной сетки задано некорректно.")
        End If

        ' The summed triangle area counts overlapping parts twice, while the union counts them
        ' once. Two triangles of area 1 overlapping by 0.25 give 2 against 1.75, an excess of
        ' 0.25.
        If projectedArea - projectedCoverage.Area > areaTolerance Then
            Throw New InvalidOperationException("Спроецированная сетка содержит перекрывающиеся треугольники.")
        End If

        Try
            Dim coverageOrigin = CoverageLocalOrigin(New Geometry() {expectedCoverage, projectedCoverage, sourceEdges})
            Dim shiftedExpectedCoverage = TranslateCoverage(expectedCoverage, -coverageOrigin.X, -coverageOrigin.Y)
            Dim shiftedProjectedCoverage = TranslateCoverage(projectedCoverage, -coverageOrigin.X, -coverageOrigin.Y)
            Dim shiftedSourceEdges = TranslateCoverage(sourceEdges, -coverageOrigin.X, -coverageOrigin.Y)
            ' The symmetric difference collects both gaps, meaning area expected but not covered,
            ' and excess, meaning area covered but not expected.
            Dim unsupportedCoverage = OverlayNGRobust.Overlay(
                shiftedExpectedCoverage,
                shiftedProjectedCoverage,
                SpatialFunction.SymDifference)
            ' Differences pass only when they fall within sqrt(2) × GeometryTolerance of the
            ' source edges, that is, slivers along original edges. Anything elsewhere reaches the
            ' final throw.
            If unsupportedCoverage.IsEmpty OrElse
               shiftedSourceEdges.Buffer(Math.Sqrt(2.0) * GeometryTolerance).Covers(unsupportedCoverage) Then
                Return
            End If
        Catch ex As InvalidOperationException
            Throw
        Catch ex As Exception
            Throw New InvalidOperationException("Не удалось проверить покрытие спроецированной сетки.", ex)
        End Try

        Throw New InvalidOperationException("Спроецированная сетка изменила покрытие вне исходных рёбер.")
    End Sub

    ''' <summary>
    ''' Returns the smallest MinX and MinY over the envelopes of all non-null, non-empty geometries;
    ''' envelopes starting at (1000, 50) and (995, 60) give (995, 50). It throws when no geometry
    ''' remains or a minimum is not finite.
    ''' </summary>
    Private Shared Function CoverageLocalOrigin(geometries As IEnumerable(Of Geometry)) As Coordinate
        Dim nonEmptyGeometries = If(geometries, Enumerable.Empty(Of Geometry)()).
            Where(Function(geometry) geometry IsNot Nothing AndAlso Not geometry.IsEmpty).
            ToList()
        If nonEmptyGeometries.Count = 0 Then
            Throw New InvalidOperationException("Покрытие для локальной проверки отсутствует.")
        End If

        Dim originX = nonEmptyGeometries.Min(Function(geometry) geometry.EnvelopeInternal.MinX)
        Dim originY = nonEmptyGeometries.Min(Function(geometry) geometry.EnvelopeInternal.MinY)
        If Not IsFinite(originX) OrElse Not IsFinite(originY) Then
            Throw New InvalidOperationException("Покрытие для локальной проверки содержит некорректные координаты.")
        End If

        Return New Coordinate(originX, originY)
    End Function

    ''' <summary>
    ''' Callers pass the negated local origin, so the lower-left envelope corner of the shared set
    ''' moves to (0, 0).
    ''' </summary>
    Private Shared Function TranslateCoverage(geometry As Geometry, deltaX As Double, deltaY As Double) As Geometry
        If geometry Is Nothing OrElse Not IsFinite(deltaX) OrElse Not IsFinite(deltaY) Then
            Throw New InvalidOperationException("Покрытие для локальной проверки задано некорректно.")
        End If

        Return AffineTransformation.TranslationInstance(deltaX, deltaY).Transform(geometry)
    End Function

    ''' <summary>
    ''' Builds one row of world points per station from the slab section's offsets, shifted by
    ''' transverseOffset, and its top elevations, then triangulates the rows. Each station must be a
    ''' key of stationElevations, because the dictionary indexer throws otherwise.
    ''' </summary>
    Private Shared Function CreateSlabTopTriangles(alignment As Alignment, deck As BridgeDeckParameters, parameters As BridgeSuperstructureParameters, slab As BridgeMonolithicSlabParameters, stations As IEnumerable(Of Double), stationElevations As Dictionary(Of Double, Double), transverseOffset As Double) As List(Of BeamTopTriangle)
        Dim grid = New List(Of List(Of Vector3D))()
        For Each station In stations
            Dim section = BridgeSuperstructureGeometry.ResolveSlabSection(deck, parameters, slab, station, stationElevations(station))
            ' A station without a section contributes no row, so the grid may have fewer rows than
            ' there are stations.
            If section.Count = 0 Then
                Continue For
            End If

            grid.Add(section.Select(Function(point) ToWorldPoint(alignment, station, point.Offset + transverseOffset, point.TopElevation)).ToList())
        Next

        Return CreateGridTriangles(grid)
    End Function

    ''' <summary>
    ''' Clips by the deck contour and then by the own contour, each only when it has points, so the
    ''' second clip works on the first one's output. With neither contour, the source list itself is
    ''' returned, not a copy.
    ''' </summary>
    Private Shared Function ClipSuperstructureTriangles(source As List(Of BeamTopTriangle), deckContour As List(Of BridgeDeckPlanPoint), ownContour As List(Of BridgeDeckPlanPoint)) As List(Of BeamTopTriangle)
        Dim clipped = source
        If deckContour IsNot Nothing AndAlso deckContour.Count > 0 Then
            clipped = ClipDeckTriangles(clipped, deckContour)
        End If

        If ownContour IsNot Nothing AndAlso ownContour.Count > 0 Then
            clipped = ClipDeckTriangles(clipped, ownContour)
        End If

        Return clipped
    End Function

    Private Shared Function ClipToBeamLateralEnvelope(source As List(Of BeamTopTriangle), alignment As Alignment, startStation As Double, endStation As Double, sampleStations As IEnumerable(Of Double), support As List(Of BeamTopTriangle), zoneName As String) As List(Of BeamTopTriangle)
        If support Is Nothing OrElse support.Count = 0 Then
            Throw New InvalidOperationException($"Для зоны «{zoneName}» отсутствует фактический верх балок.")
        End If

        ' Long arithmetic keeps the product from overflowing Integer. For example, 50,000 source
        ' and 50,000 support triangles give 2.5 billion, which is above Integer's range.
        If CLng(source.Count) * CLng(support.Count) > MaximumLevelingCandidatePairs Then
            Throw New InvalidOperationException($"Сетка зоны «{zoneName}» слишком сложна для построения границ балок.")
        End If

        Dim envelope As List(Of BeamTopTriangle)
        ' Fast path: if the support's plan outline, slightly buffered, already covers every source
        ' triangle, no lateral clip is needed and a copy of the source is returned.
        If PlanCoverageContains(support, source) Then
            envelope = New List(Of BeamTopTriangle)(source)
        Else
            ' Support triangles are converted to station-offset space. Every vertex station
            ' becomes a knot where the lateral limits are sampled.
            Dim stationOffsetSupport = New List(Of StationOffsetTriangle)()
            Dim supportKnots = New SortedSet(Of Double)()
            For Each triangle In support
                Dim stationOffsetTriangle = New StationOffsetTriangle(
                    ToStationOffset(alignment, triangle.A),
                    ToStationOffset(alignment, triangle.B),
                    ToStationOffset(alignment, triangle.C))
                stationOffsetSupport.Add(stationOffsetTriangle)
                supportKnots.Add(stationOffsetTriangle.A.Station)
                supportKnots.Add(stationOffsetTriangle.B.Station)
                supportKnots.Add(stationOffsetTriangle.C.Station)
            Next

            Dim supportSections As New List(Of StationEnvelopeSection)()
            For Each currentStation As Double In supportKnots
                Dim minimumOffset As Double
                Dim maximumOffset As Double
                ' A section no wider than GeometryTolerance, such as one at a station touched only
                ' by a single vertex, is dropped.
                If TryGetStationEnvelopeSection(stationOffsetSupport, currentStation, minimumOffset, maximumOffset) AndAlso
                   maximumOffset - minimumOffset > GeometryTolerance Then
                    supportSections.Add(New StationEnvelopeSection(currentStation, minimumOffset, maximumOffset))
                End If
            Next

            If supportSections.Count = 0 Then
                Throw New InvalidOperationException($"Не удалось определить поперечные границы фактического верха балок для зоны «{zoneName}».")
            End If

            Dim supportMinimumOffset = supportSections(0).MinimumOffset
            Dim supportMaximumOffset = supportSections(0).MaximumOffset
            ' The source is kept unclipped when three things hold: every section has the same
            ' limits as the first, the support is one connected piece, and the source stays within
            ' those offsets.
            If supportSections.All(Function(section) Math.Abs(section.MinimumOffset - supportMinimumOffset) <= GeometryTolerance AndAlso
                                                      Math.Abs(section.MaximumOffset - supportMaximumOffset) <= GeometryTolerance) AndAlso
               HasSingleConnectedPlanFootprint(support) AndAlso
               SourceWithinStationOffsets(source, alignment, supportMinimumOffset, supportMaximumOffset) Then
                envelope = New List(Of BeamTopTriangle)(source)
            Else
                ' The contour knots are both range ends, every SampleStep in between, and any
                ' sample or support stations strictly inside the range. The SortedSet keeps them
                ' ascending and drops exact duplicates; with a range of 0 to 25 and a step of 10
                ' the regular knots are 0, 10, 20 and 25.
                Dim knots = New SortedSet(Of Double)() From {startStation, endStation}
                If (endStation - startStation) / SampleStep > MaximumSampleCount Then
                    Throw New InvalidOperationException("Диапазон пикетов слишком велик для построения границ балок.")
                End If

                Dim currentStation = startStation + SampleStep
                ' Stopping before endStation - GeometryTolerance avoids adding a knot almost on
                ' top of the end station.
                Do While currentStation < endStation - GeometryTolerance
                    knots.Add(currentStation)
                    currentStation += SampleStep
                Loop

                For Each sampleStation In sampleStations
                    If sampleStation > startStation + GeometryTolerance AndAlso sampleStation < endStation - GeometryTolerance Then
                        knots.Add(sampleStation)
                    End If
                Next

                For Each supportSection In supportSections
                    If supportSection.Station > startStation + GeometryTolerance AndAlso
                       supportSection.Station < endStation - GeometryTolerance Then
                        knots.Add(supportSection.Station)
                    End If
                Next

                Dim leftBoundary = New List(Of BridgeDeckPlanPoint)()
                Dim rightBoundary = New List(Of BridgeDeckPlanPoint)()
                For Each station As Double In knots
                    Dim minimumOffset As Double
                    Dim maximumOffset As Double
                    ' The limits at each knot are derived from the support sections, including
                    ' knots that fall between section stations.
                    InterpolateEnvelopeSection(supportSections, station, minimumOffset, maximumOffset)
                    Dim leftPosition As New Vector2D()
                    Dim rightPosition As New Vector2D()
                    ' The minimum offset gives the left boundary point and the maximum gives the
                    ' right. Both must map to plan positions on the alignment, or the build stops.
                    If Not alignment.Plan.CompoundLine.StaOffsetToPos(station, minimumOffset, leftPosition) OrElse
                       Not alignment.Plan.CompoundLine.StaOffsetToPos(station, maximumOffset, rightPosition) Then
                        Throw New InvalidOperationException($"Не удалось продолжить границы балок до пикета {station.ToString("0.###")}.")
                    End If

                    leftBoundary.Add(New BridgeDeckPlanPoint(leftPosition.X, leftPosition.Y))
                    rightBoundary.Add(New BridgeDeckPlanPoint(rightPosition.X, rightPosition.Y))
                Next

                ' Reversing the right side makes the contour walk the left boundary forward and
                ' the right boundary back, joining them into one ring.
                rightBoundary.Reverse()
                Dim contour = leftBoundary.Concat(rightBoundary).ToList()
                Try
                    envelope = ClipDeckTriangles(source, contour, True)
                Catch ex As Exception
                    Throw New InvalidOperationException($"Не удалось ограничить зону «{zoneName}» по внешним границам балок.", ex)
                End Try
            End If
        End If

        Return envelope
    End Function

    ''' <summary>
    ''' Unions the coverage triangles in plan and grows the result by ten times GeometryTolerance to
    ''' absorb rounding gaps between neighbours. It returns False at the first target triangle not
    ''' covered, and an empty target set gives True.
    ''' </summary>
    Private Shared Function PlanCoverageContains(coverageTriangles As IEnumerable(Of BeamTopTriangle), targetTriangles As IEnumerable(Of BeamTopTriangle)) As Boolean
        Dim factory As New NetTopologySuite.Geometries.GeometryFactory()
        Dim coverage = factory.BuildGeometry(coverageTriangles.Select(
            Function(triangle) CType(CreateTrianglePolygon(factory, triangle), Geometry)).ToList()).
            Union().
            Buffer(GeometryTolerance * 10.0)
        For Each target In targetTriangles
            If Not coverage.Covers(CreateTrianglePolygon(factory, target)) Then
                Return False
            End If
        Next

        Return True
    End Function
End Class
