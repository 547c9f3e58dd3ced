' Builds the leveling layer of a bridge deck element as a closed 3D model, with the deck surface
' on top and the actual beam tops as the bottom, and clips and re-meshes deck triangle surfaces
' against plan contours. There are two leveling strategies. One intersects every deck triangle
' with the beam triangles in plan. The other keeps the deck triangles and drops each deck vertex
' onto the beam surface, using an STR-tree. Both fill the same vertex, face and boundary-edge
' collections before CreateLevelingModel turns them into the solid. Clipping can optionally
' re-node the clipped mesh through fixed-precision unions and polygonization, then checks that the
' covered area has not changed.
Imports System.Globalization
Imports Topomatic.Cad.Foundation
Imports NetTopologySuite.Geometries
Imports NetTopologySuite.Operation.Polygonize
Imports NetTopologySuite.Operation.Overlay
Imports NetTopologySuite.Operation.OverlayNG
Imports NetTopologySuite.Triangulate.Polygon

Partial Public NotInheritable Class BridgeDeckBuilder

    ''' <summary>
    ''' Gives a layer whose top follows deckSurface and whose bottom follows beamSurface, or throws
    ''' InvalidOperationException on empty input, incomplete beam coverage, excessive complexity or
    ''' zero total thickness.
    ''' </summary>
    Private Shared Function CreateLevelingSolidFromTriangles(
            name As String,
            element As BridgeDeckElement,
            deckSurface As List(Of BeamTopTriangle),
            beamSurface As List(Of BeamTopTriangle),
            useUnionCoverage As Boolean) As Topomatic.Visualization.Runtime.DwgModel3DElement
        If deckSurface.Count = 0 Then
            Throw New InvalidOperationException("Элемент «" & element.Name & "» не имеет площади для выравнивающего слоя.")
        End If
        ' The union-coverage path skips the pairwise plan intersection and its pair limit
        ' entirely.
        If useUnionCoverage Then
            Return CreateSupportedLevelingSolid(name, element, deckSurface, beamSurface)
        End If
        ' The counts are multiplied as Long so that large meshes cannot overflow Integer before
        ' the comparison; this caps the work of the nested loop below.
        If CLng(deckSurface.Count) * CLng(beamSurface.Count) > MaximumLevelingCandidatePairs Then
            Throw New InvalidOperationException("Сетка выравнивающего слоя слишком сложна для надежного построения.")
        End If
        Dim factory As New GeometryFactory()
        Dim beamPolygons As List(Of Polygon) = beamSurface _
            .Select(Function(beamTriangle As BeamTopTriangle) CreateTrianglePolygon(factory, beamTriangle)) _
            .ToList()
        Dim vertices As New Dictionary(Of LevelingVertexKey, LevelingVertex)()
        Dim faces As New List(Of LevelingFace)()
        Dim boundaryEdges As New Dictionary(Of LevelingEdgeKey, LevelingBoundaryEdge)()
        Dim hasThickness As Boolean
        ' Every deck triangle must be fully covered by beam triangles; coveredArea sums the
        ' overlapping pieces to prove this.
        For Each deckTriangle As BeamTopTriangle In deckSurface
            Dim trianglePolygon As Polygon = CreateTrianglePolygon(factory, deckTriangle)
            Dim coveredArea As Double = 0

            For beamIndex As Integer = 0 To beamSurface.Count - 1
                Dim beamPolygon As Geometry = beamPolygons(beamIndex)
                ' The envelope test cheaply skips beam triangles that cannot overlap, before the
                ' costlier exact intersection runs.
                If trianglePolygon.IsEmpty OrElse Not trianglePolygon.EnvelopeInternal.Intersects(beamPolygon.EnvelopeInternal) Then
                    Continue For
                End If
                Dim intersection As Geometry
                Try
                    intersection = trianglePolygon.Intersection(beamPolygon)
                Catch ex As Exception
                    Throw New InvalidOperationException("Не удалось совместить поверхность полотна с фактическим верхом балок.", ex)
                End Try

                ' One intersection can yield several polygons; pieces with near-zero area are
                ' dropped as slivers that contribute no faces.
                For Each intersectionPolygon As Polygon In GetPolygons(intersection)
                    If intersectionPolygon.IsEmpty OrElse intersectionPolygon.Area <= 0.000000000001R Then
                        Continue For
                    End If
                    ' The fan triangulation below only works on a single outer ring, so any
                    ' polygon with holes is rejected.
                    If intersectionPolygon.NumInteriorRings <> 0 Then
                        Throw New InvalidOperationException("Пересечение поверхности балок содержит внутренний контур.")
                    End If

                    ' Overlapping beam triangles add their shared area twice, which pushes
                    ' coveredArea above the triangle area and fails the coverage check below.
                    coveredArea += intersectionPolygon.Area
                    Dim coordinates As Coordinate() = intersectionPolygon.ExteriorRing.Coordinates
                    ' The exterior ring is closed, so its last coordinate repeats the first;
                    ' fanning from coordinate 0 over indices 1 to Length-3 covers the polygon. For
                    ' a quadrilateral with 5 ring coordinates this gives the triangles (0,1,2) and
                    ' (0,2,3).
                    For coordinateIndex As Integer = 1 To coordinates.Length - 3
                        Dim first As LevelingVertex = GetLevelingVertex(coordinates(0), deckTriangle, beamSurface(beamIndex), vertices, element)
                        Dim second As LevelingVertex = GetLevelingVertex(coordinates(coordinateIndex), deckTriangle, beamSurface(beamIndex), vertices, element)
                        Dim third As LevelingVertex = GetLevelingVertex(coordinates(coordinateIndex + 1), deckTriangle, beamSurface(beamIndex), vertices, element)
                        ' Thickness is only considered for faces that AddLevelingFace actually
                        ' accepted; a single vertex thicker than GeometryTolerance is enough to
                        ' make the layer valid.
                        If AddLevelingFace(first, second, third, faces, boundaryEdges) Then
                            hasThickness = hasThickness _
                                OrElse first.Top.Z - first.Bottom.Z > GeometryTolerance _
                                OrElse second.Top.Z - second.Bottom.Z > GeometryTolerance _
                                OrElse third.Top.Z - third.Bottom.Z > GeometryTolerance
                        End If
                        If faces.Count > MaximumLevelingTriangles Then
                            Throw New InvalidOperationException("Сетка выравнивающего слоя превышает допустимую сложность.")
                        End If
                    Next
                Next
            Next

            ' The tolerance is relative, with an absolute floor: a deck triangle of area 2 allows
            ' a mismatch of 2e-5, while tiny triangles fall back to 1e-11.
            Dim coverageTolerance As Double = Math.Max(0.00000000001R, trianglePolygon.Area * 0.00001R)
            If Math.Abs(coveredArea - trianglePolygon.Area) > coverageTolerance Then
                Throw New InvalidOperationException("Фактический верх балок не покрывает элемент «" & element.Name & "» полностью.")
            End If
        Next
        ' A mesh whose top and bottom coincide everywhere would produce a degenerate solid, so it
        ' is refused.
        If faces.Count = 0 OrElse Not hasThickness Then
            Throw New InvalidOperationException("Вычисленная толщина выравнивающего слоя элемента «" & element.Name & "» равна нулю.")
        End If

        Return CreateLevelingModel(name, faces, boundaryEdges)
    End Function

    ''' <summary>
    ''' Keeps the deck triangulation unchanged and gives each deck vertex a bottom elevation taken
    ''' from the beam surface. Unlike the intersection path, it does not require the beam triangles
    ''' to partition the deck.
    ''' </summary>
    Private Shared Function CreateSupportedLevelingSolid(
            name As String,
            element As BridgeDeckElement,
            deckSurface As IEnumerable(Of BeamTopTriangle),
            beamSurface As IEnumerable(Of BeamTopTriangle)) As Topomatic.Visualization.Runtime.DwgModel3DElement
        Dim beamTriangles As List(Of BeamTopTriangle) = beamSurface.ToList()
        Dim factory As New GeometryFactory()
        ' The tree is built once over all beam triangles, and each deck vertex that does not land
        ' on a beam vertex is then answered by a query.
        Dim supportIndex As New TriangleSTRtreeIndex(beamTriangles, factory)
        ' The dictionary is seeded with exact beam vertex elevations, so a deck vertex at the same
        ' plan position takes that elevation directly, without interpolation.
        Dim supportVertices As New Dictionary(Of MeshVertexKey, Double)()
        For Each beamTriangle As BeamTopTriangle In beamTriangles
            RegisterSupportElevation(supportVertices, beamTriangle.A, element)
            RegisterSupportElevation(supportVertices, beamTriangle.B, element)
            RegisterSupportElevation(supportVertices, beamTriangle.C, element)
        Next

        Dim vertices As New Dictionary(Of LevelingVertexKey, LevelingVertex)()
        Dim faces As New List(Of LevelingFace)()
        Dim boundaryEdges As New Dictionary(Of LevelingEdgeKey, LevelingBoundaryEdge)()
        Dim hasThickness As Boolean
        ' Vertices are resolved per deck triangle but shared through the vertices dictionary, so
        ' adjacent faces reference the same LevelingVertex instances.
        For Each deckTriangle As BeamTopTriangle In deckSurface
            Dim first As LevelingVertex = GetSupportedLevelingVertex(
                deckTriangle.A, supportIndex, supportVertices, vertices, element)
            Dim second As LevelingVertex = GetSupportedLevelingVertex(
                deckTriangle.B, supportIndex, supportVertices, vertices, element)
            Dim third As LevelingVertex = GetSupportedLevelingVertex(
                deckTriangle.C, supportIndex, supportVertices, vertices, element)
            If AddLevelingFace(first, second, third, faces, boundaryEdges) Then
                hasThickness = hasThickness _
                    OrElse first.Top.Z - first.Bottom.Z > GeometryTolerance _
                    OrElse second.Top.Z - second.Bottom.Z > GeometryTolerance _
                    OrElse third.Top.Z - third.Bottom.Z > GeometryTolerance
            End If
            If faces.Count > MaximumLevelingTriangles Then
                Throw New InvalidOperationException("Сетка выравнивающего слоя превышает допустимую сложность.")
            End If
        Next
        If faces.Count = 0 OrElse Not hasThickness Then
            Throw New InvalidOperationException("Вычисленная толщина выравнивающего слоя элемента «" & element.Name & "» равна нулю.")
        End If
        Return CreateLevelingModel(name, faces, boundaryEdges)
    End Function

    ''' <summary>
    ''' Resolves the bottom under one deck vertex: first from the exact-position cache, then from
    ''' the indexed surface. It throws if neither finds support.
    ''' </summary>
    Private Shared Function GetSupportedLevelingVertex(
            top As Vector3D,
            supportIndex As TriangleSTRtreeIndex,
            supportVertices As Dictionary(Of MeshVertexKey, Double),
            vertices As Dictionary(Of LevelingVertexKey, LevelingVertex),
            element As BridgeDeckElement) As LevelingVertex
        Dim supportKey As New MeshVertexKey(top.X, top.Y)
        Dim supportElevation As Double
        ' The short-circuit AndAlso means the tree is only queried when the cache has no entry for
        ' this plan position.
        If Not supportVertices.TryGetValue(supportKey, supportElevation) AndAlso Not TryGetIndexedSurfaceElevation(top.Pos, supportIndex, supportElevation) Then
            Throw New InvalidOperationException("Не удалось определить фактический верх балок под элементом «" & element.Name & "».")
        End If
        ' Writing the result back caches tree lookups, so later triangles sharing this vertex skip
        ' the query.
        supportVertices(supportKey) = supportElevation
        Dim thickness As Double = top.Z - supportElevation
        ' Small negative thickness within GeometryTolerance is tolerated; NaN or infinite values
        ' and larger negatives are rejected.
        If Not IsFinite(thickness) OrElse thickness < -GeometryTolerance Then
            Throw New InvalidOperationException("Вычисленная толщина выравнивающего слоя элемента «" & element.Name & "» отрицательна.")
        End If

        ' Clamping keeps the bottom from rising above the top. For example, top 10.0 and support
        ' 10.0 plus half the tolerance give a bottom of 10.0 and zero thickness.
        Dim bottomElevation As Double = Math.Min(top.Z, supportElevation)
        ' The key includes both elevations, so two different elevation pairs at one plan position
        ' become distinct vertices rather than being merged.
        Dim vertexKey As New LevelingVertexKey(top.Pos, top.Z, bottomElevation)
        Dim existingVertex As LevelingVertex = Nothing
        If vertices.TryGetValue(vertexKey, existingVertex) Then
            Return existingVertex
        End If
        existingVertex = New LevelingVertex(vertexKey, top, New Vector3D(top.Pos, bottomElevation))
        vertices.Add(vertexKey, existingVertex)
        Return existingVertex
    End Function

    ''' <summary>
    ''' Adds a beam vertex elevation keyed by plan position. A repeated position must agree within
    ''' about 1e-5, otherwise the support surface is ambiguous and an exception is thrown.
    ''' </summary>
    Private Shared Sub RegisterSupportElevation(
            vertices As Dictionary(Of MeshVertexKey, Double),
            vertexPoint As Vector3D,
            element As BridgeDeckElement)
        Dim key As New MeshVertexKey(vertexPoint.X, vertexPoint.Y)
        Dim existingElevation As Double
        If vertices.TryGetValue(key, existingElevation) Then
            If Math.Abs(existingElevation - vertexPoint.Z) > 0.000009999999999999999R Then
                Throw New InvalidOperationException("Опорная поверхность элемента «" & element.Name & "» имеет разные отметки в общей вершине.")
            End If
            Return
        End If
        vertices.Add(key, vertexPoint.Z)
    End Sub

    ''' <summary>
    ''' Returns True with the interpolated elevation of a triangle containing the point, or of the
    ''' nearest triangle within GeometryTolerance; otherwise returns False.
    ''' </summary>
    Private Shared Function TryGetIndexedSurfaceElevation(
            position As Vector2D,
            surfaceIndex As TriangleSTRtreeIndex,
            ByRef elevation As Double) As Boolean
        ' The degenerate envelope at the point is grown by the tolerance, so triangles that just
        ' miss it still come back as candidates.
        Dim query As New Envelope(position.X, position.X, position.Y, position.Y)
        query.ExpandBy(GeometryTolerance)
        Dim bestDistance As Double = Double.MaxValue
        Dim bestElevation As Double = 0
        For Each candidate As IndexedTriangle In surfaceIndex.Query(query)
            Dim candidateElevation As Double
            Dim candidateDistance As Double
            If SurfaceElevationGeometry.TryGetElevationOnTriangle(
                    position, candidate.Triangle.A, candidate.Triangle.B, candidate.Triangle.C,
                    True, candidateElevation, candidateDistance) Then
                ' A non-positive distance means the point lies on the triangle, and that exact hit
                ' wins immediately over any near miss.
                If candidateDistance <= 0 Then
                    elevation = candidateElevation
                    Return True
                End If
                If candidateDistance < bestDistance Then
                    bestElevation = candidateElevation
                    bestDistance = candidateDistance
                End If
            End If
        Next

        ' Otherwise a near miss within GeometryTolerance (the footprint's vertices are snapped to
        ' that grid) is accepted; anything farther leaves elevation unset and returns False.
        If bestDistance <= GeometryTolerance Then
            elevation = bestElevation
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Turns two matching polylines into a strip, treating them as the two columns of a grid.
    ''' </summary>
    Private Shared Function CreateStripTriangles(
        inner As List(Of Vector3D),
        outer As List(Of Vector3D)) As List(Of BeamTopTriangle)
        Return CreateGridTriangles(CreateTwoColumnGrid(inner, outer))
    End Function

    ''' <summary>
    ''' Triangulates a grid stored as columns of equal-length point lists, splitting each cell along
    ''' the diagonal from (column,row) to (column+1,row+1).
    ''' </summary>
    Private Shared Function CreateGridTriangles(
        grid As List(Of List(Of Vector3D))) As List(Of BeamTopTriangle)
        Dim triangles As New List(Of BeamTopTriangle)()
        ' Malformed grids give an empty list rather than an exception: null, fewer than two
        ' columns or rows, or ragged columns.
        If grid Is Nothing OrElse grid.Count < 2 OrElse grid(0).Count < 2 _
            OrElse grid.Any(Function(column) column.Count <> grid(0).Count) Then
            Return triangles
        End If

        ' A grid of 3 columns by 4 rows has 2 by 3 cells, so it produces 12 AddStripTriangle
        ' calls.
        For column As Integer = 0 To grid.Count - 2
            For row As Integer = 0 To grid(0).Count - 2
                AddStripTriangle(
                    triangles, grid(column)(row), grid(column)(row + 1), grid(column + 1)(row + 1))
                AddStripTriangle(
                    triangles, grid(column + 1)(row + 1), grid(column + 1)(row), grid(column)(row))
            Next
        Next
        Return triangles
    End Function

    ''' <summary>
    ''' The shorter overloads default to no coverage normalization and no edge splitting.
    ''' </summary>
    Private Shared Function ClipDeckTriangles(
            source As List(Of BeamTopTriangle),
            contour As List(Of BridgeDeckPlanPoint)) As List(Of BeamTopTriangle)
        Return ClipDeckTriangles(source, contour, False)
    End Function

    Private Shared Function ClipDeckTriangles(
            source As List(Of BeamTopTriangle),
            contour As List(Of BridgeDeckPlanPoint),
            normalizeCoverage As Boolean) As List(Of BeamTopTriangle)
        Return ClipDeckTriangles(source, contour, normalizeCoverage, False)
    End Function

    ''' <summary>
    ''' Clips each source triangle in plan against the contour and lifts the clipped corners back to
    ''' 3D. It can also re-node the result, and it always validates the topology before returning.
    ''' </summary>
    Private Shared Function ClipDeckTriangles(
            source As List(Of BeamTopTriangle),
            contour As List(Of BridgeDeckPlanPoint),
            normalizeCoverage As Boolean,
            splitEdgesOnly As Boolean) As List(Of BeamTopTriangle)
        If source Is Nothing Then Throw New ArgumentNullException(NameOf(source))
        ' An absent or empty contour means no clipping: the caller receives a new list holding the
        ' same triangles.
        If contour Is Nothing OrElse contour.Count = 0 Then
            Return New List(Of BeamTopTriangle)(source)
        End If

        ' The contour is validated once, before any triangle is clipped against it.
        BridgeDeckContourGeometry.Validate(contour)
        Dim clippedTriangles As New List(Of BeamTopTriangle)()
        Dim points As New Dictionary(Of MeshVertexKey, Vector3D)()
        For Each sourceTriangle As BeamTopTriangle In source
            Dim clipped As List(Of BridgeDeckPlanTriangle) = BridgeDeckContourGeometry _
                .ClipTriangle(
                    New BridgeDeckPlanPoint(sourceTriangle.A.X, sourceTriangle.A.Y),
                    New BridgeDeckPlanPoint(sourceTriangle.B.X, sourceTriangle.B.Y),
                    New BridgeDeckPlanPoint(sourceTriangle.C.X, sourceTriangle.C.Y),
                    contour)
            For Each planTriangle As BridgeDeckPlanTriangle In clipped
                ' The shared points dictionary makes corners at the same plan position reuse one
                ' 3D point, which keeps neighbouring clipped triangles conforming.
                Dim first As Vector3D = CanonicalDeckPoint(planTriangle.A, sourceTriangle, points)
                Dim second As Vector3D = CanonicalDeckPoint(planTriangle.B, sourceTriangle, points)
                Dim third As Vector3D = CanonicalDeckPoint(planTriangle.C, sourceTriangle, points)
                AddStripTriangle(clippedTriangles, first, second, third)
                If clippedTriangles.Count > MaximumLevelingTriangles Then
                    Throw New InvalidOperationException("Обрезанная сетка полотна превышает допустимую сложность.")
                End If
            Next
        Next
        ' Normalization takes precedence over splitEdgesOnly; plain edge splitting is skipped for
        ' a single triangle, since there are no neighbours to conform to.
        If normalizeCoverage Then
            clippedTriangles = NormalizeSplitEdges(clippedTriangles)
        ElseIf splitEdgesOnly AndAlso clippedTriangles.Count > 1 Then
            clippedTriangles = SplitTriangleEdges(clippedTriangles, Nothing)
        End If
        ValidateTriangleTopology(clippedTriangles, Nothing)
        Return clippedTriangles
    End Function

    ''' <summary>
    ''' Rebuilds a triangle set as a conforming mesh with the same coverage. Lists with fewer than
    ''' two triangles are returned as the same instance.
    ''' </summary>
    Private Shared Function NormalizeSplitEdges(source As List(Of BeamTopTriangle)) As List(Of BeamTopTriangle)
        If source Is Nothing OrElse source.Count < 2 Then
            Return source
        End If
        Dim factory As New GeometryFactory()
        ' Snapping both unions to one fixed precision makes nearly coincident edges and vertices
        ' merge consistently.
        Dim unionPrecision As New PrecisionModel(FixedPrecisionScale)
        Dim allTriangles As List(Of Polygon) = source.Select(Function(sourceTriangle As BeamTopTriangle) CreateTrianglePolygon(factory, sourceTriangle)) _
            .ToList()
        Dim allBoundaries As List(Of Geometry) = allTriangles.Select(Function(trianglePolygon As Polygon) trianglePolygon.Boundary).ToList()
        ' The polygon union is the reference coverage that both face filtering and the final check
        ' compare against.
        Dim coverageWithSharedBoundaries As Geometry = FixedPrecisionUnion(allTriangles.Cast(Of Geometry)(), unionPrecision)
        ' Unioning only the boundaries nodes every edge crossing, so the polygonizer can form
        ' faces that no original edge passes through.
        Dim constrainedBoundaries As Geometry = FixedPrecisionUnion(allBoundaries, unionPrecision)
        Dim boundaryPolygonizer As New Polygonizer()
        boundaryPolygonizer.Add(constrainedBoundaries)
        Dim surfaceIndex As New TriangleSTRtreeIndex(source, factory)
        Dim clippedTriangles As New List(Of BeamTopTriangle)()
        Dim vertices As New Dictionary(Of MeshVertexKey, Vector3D)()
        ' The polygonizer also closes loops around uncovered regions. Faces whose interior point
        ' falls outside the coverage are therefore skipped as holes.
        For Each facePolygon As Polygon In boundaryPolygonizer.GetPolygons().Cast(Of Polygon)()
            If Double.IsNaN(facePolygon.Area) OrElse Double.IsInfinity(facePolygon.Area) OrElse facePolygon.Area <= 0 Then
                Continue For
            End If
            If Not coverageWithSharedBoundaries.Covers(facePolygon.InteriorPoint) Then
                Continue For
            End If
            ' Each face is triangulated inside its own boundary, so the new triangles follow the
            ' noded edges.
            Dim triangulation As Geometry = ConstrainedDelaunayTriangulator.Triangulate(facePolygon)
            For Each delaunayTriangle As Polygon In GetPolygons(triangulation)
                ' CoveragePoint takes each new plan coordinate back to 3D through the index of the
                ' source triangles, reusing points via the vertices dictionary. Only the first
                ' three ring coordinates are used, since the fourth closes the ring.
                Dim coordinates As Coordinate() = delaunayTriangle.ExteriorRing.Coordinates
                AddStripTriangle(
                    clippedTriangles,
                    CoveragePoint(coordinates(0), surfaceIndex, factory, vertices),
                    CoveragePoint(coordinates(1), surfaceIndex, factory, vertices),
                    CoveragePoint(coordinates(2), surfaceIndex, factory, vertices))
                If clippedTriangles.Count > MaximumLevelingTriangles Then
                    Throw New InvalidOperationException("Обрезанная сетка полотна превышает допустимую сложность.")
                End If
            Next
        Next
        ' The area is measured before and after SplitTriangleEdges, because edge splitting must
        ' only subdivide triangles and never add or lose area.
        Dim triangulatedArea As Double = clippedTriangles.Sum(
            Function(meshTriangle As BeamTopTriangle) Math.Abs(SignedArea(meshTriangle.A.Pos, meshTriangle.B.Pos, meshTriangle.C.Pos)) * 0.5R)
        clippedTriangles = SplitTriangleEdges(clippedTriangles, Nothing)
        Dim normalizedArea As Double = clippedTriangles.Sum(
            Function(meshTriangle As BeamTopTriangle) Math.Abs(SignedArea(meshTriangle.A.Pos, meshTriangle.B.Pos, meshTriangle.C.Pos)) * 0.5R)
        ' The tolerance is 1e-8 of the coverage area, with a floor of 1e-11; a coverage of 500
        ' allows a difference of 5e-6.
        Dim areaTolerance As Double = Math.Max(0.00000000001R, coverageWithSharedBoundaries.Area * 0.00000001R)
        If Math.Abs(normalizedArea - triangulatedArea) > areaTolerance Then
            Throw New InvalidOperationException(String.Format(CultureInfo.InvariantCulture,
                "Разбиение ребер обрезанной сетки изменило её площадь: normalizedArea={0:R}; triangulatedArea={1:R}; areaTolerance={2:R}.",
                normalizedArea, triangulatedArea, areaTolerance))
        End If
        ' Unioning the final triangles gives their actual plan footprint, which is then compared
        ' against the coverage taken before normalization.
        Dim normalizedCoverage As Geometry = OverlayNGRobust.Union(clippedTriangles.Select(Function(meshTriangle As BeamTopTriangle) CType(CreateTrianglePolygon(factory, meshTriangle), Geometry)))
        ValidateNormalizedCoverage(coverageWithSharedBoundaries, normalizedCoverage)
        Return clippedTriangles
    End Function

    ''' <summary>
    ''' Throws unless the two coverages match apart from thin slivers hugging the expected boundary.
    ''' </summary>
    Private Shared Sub ValidateNormalizedCoverage(
            expectedCoverage As Geometry,
            normalizedCoverage As Geometry)
        If expectedCoverage Is Nothing OrElse normalizedCoverage Is Nothing Then
            Throw New InvalidOperationException("Согласованное покрытие обрезанной сетки не задано.")
        End If
        Dim inequality As Geometry
        Try
            ' The symmetric difference holds exactly the regions covered by one geometry and not
            ' by the other.
            inequality = OverlayNGRobust.Overlay(expectedCoverage, normalizedCoverage, SpatialFunction.SymDifference)
        Catch ex As Exception
            Throw New InvalidOperationException("Не удалось проверить покрытие обрезанной сетки.", ex)
        End Try
        If Not inequality.IsEmpty Then
            Dim expectedBoundary As Geometry = expectedCoverage.Boundary.Buffer(GeometryTolerance)
            Dim inequalityTolerance As Double = expectedCoverage.Length * GeometryTolerance + 0.000000000001R
            ' A difference is accepted only if both tests pass. Its area must not exceed perimeter
            ' × GeometryTolerance + 1e-12; for a perimeter of 40 that is 40 × GeometryTolerance
            ' plus the floor. It must also lie inside the tolerance buffer around the expected
            ' boundary.
            If inequality.Area > inequalityTolerance OrElse Not expectedBoundary.Covers(inequality) Then
                Dim areaTolerance As Double = Math.Max(0.00000000001R, expectedCoverage.Area * 0.00000001R)
                Throw New InvalidOperationException(String.Format(CultureInfo.InvariantCulture,
                    "Согласование обрезанной сетки изменило её покрытие: normalizedArea={0:R}; coverageArea={1:R}; areaTolerance={2:R}.",
                    normalizedCoverage.Area, expectedCoverage.Area, areaTolerance))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs a fixed-precision unary union. When the loaded buffer and overlay assemblies have the
    ''' identities checked here, the union runs with a temporary assembly-resolve handler in place.
    ''' </summary>
    Private Shared Function FixedPrecisionUnion(
            geometries As IEnumerable(Of Geometry),
            fixedPrecision As PrecisionModel) As Geometry
        Dim arrayPoolAssembly As Reflection.Assembly = GetType(Buffers.ArrayPool(Of Byte)).Assembly
        Dim overlayAssembly As Reflection.Assembly = GetType(UnaryUnionNG).Assembly
        ' If either loaded identity differs, the union runs directly with no handler.
        If Not MatchesAssemblyIdentity(
            arrayPoolAssembly.GetName(), "System.Buffers", New Version(4, 0, 4, 0), "cc7b13ffcd2ddd51") _
            OrElse Not MatchesAssemblyIdentity(
            overlayAssembly.GetName(), "NetTopologySuite", New Version(2, 0, 0, 0), "f580a05016ebada1") Then
            Return UnaryUnionNG.Union(geometries, fixedPrecision)
        End If

        ' The handler captures the calling thread, so resolve requests raised on other threads
        ' during the union fall through to other resolvers.
        Dim managedThreadId As Integer = Threading.Thread.CurrentThread.ManagedThreadId
        Dim handler As ResolveEventHandler = Function(sender As Object, resolveArguments As ResolveEventArgs) As Reflection.Assembly
                                                 ' Returning Nothing lets the runtime continue with
                                                 ' its normal resolution for any request this handler
                                                 ' does not serve.
                                                 If Threading.Thread.CurrentThread.ManagedThreadId <> managedThreadId Then
                                                     Return Nothing
                                                 End If
                                                 Dim requestedName As New Reflection.AssemblyName(resolveArguments.Name)
                                                 If MatchesAssemblyIdentity(
                                                    requestedName, "System.Buffers", New Version(4, 0, 4, 0), "cc7b13ffcd2ddd51") Then
                                                     Return arrayPoolAssembly
                                                 End If
                                                 Return Nothing
                                             End Function
        ' The handler is registered only for the duration of the union call. RemoveHandler in
        ' Finally detaches it even when the union throws.
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, handler
        Try
            Return UnaryUnionNG.Union(geometries, fixedPrecision)
        Finally
            RemoveHandler AppDomain.CurrentDomain.AssemblyResolve, handler
        End Try
    End Function

    ''' <summary>
    ''' Compares an assembly name with an expected identity: the name is compared ordinally, the
    ''' version must match exactly, the culture must be neutral, and the public key token must match
    ''' as hex.
    ''' </summary>
    Private Shared Function MatchesAssemblyIdentity(
            value As Reflection.AssemblyName,
            expectedName As String,
            expectedVersion As Version,
            expectedPublicKeyToken As String) As Boolean
        ' A name with any culture other than neutral is rejected, even when the other parts match.
        If value Is Nothing OrElse Not String.Equals(value.Name, expectedName, StringComparison.Ordinal) OrElse Not Object.Equals(value.Version, expectedVersion) OrElse Not String.IsNullOrEmpty(value.CultureName) Then
            Return False
        End If
        ' Without a public key token the identity cannot match, so the method returns False
        ' instead of converting.
        Dim publicKeyToken As Byte() = value.GetPublicKeyToken()
        If publicKeyToken Is Nothing Then
            Return False
        End If
        ' BitConverter writes the bytes as dash-separated hex, so bytes AB and 01 give "AB-01",
        ' which becomes "AB01" before the case-insensitive comparison.
        Return String.Equals(BitConverter.ToString(publicKeyToken).Replace("-", String.Empty),
                             expectedPublicKeyToken, StringComparison.OrdinalIgnoreCase)
    End Function

End Class
