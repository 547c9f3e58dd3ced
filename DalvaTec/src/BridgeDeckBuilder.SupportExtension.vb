' Extends a zone's beam-top support mesh over the parts of the zone surface that the clipped
' support does not cover, giving one triangle mesh meant to cover the zone contour.
' ExtendSupportToZoneSurface clips the support and finds the uncovered plan area. It builds
' linework from that area's boundary and from rays that continue creased interior support edges
' past boundary vertices out to the zone boundary. That linework is noded, polygonized,
' triangulated and lifted to 3D. The mesh is then deduplicated, split at known vertices and
' checked for size and area; the other routines supply edge adjacency, a coplanarity test and ray
' casting.
Imports Topomatic.Alg
Imports Topomatic.Cad.Foundation
Imports Topomatic.Sfc.Vectorization.LevelingSegmentation
Imports System.Collections.Concurrent
Imports NetTopologySuite.Operation.Polygonize
Imports NetTopologySuite.Operation.OverlayNG
Imports NetTopologySuite.Geometries
Imports NetTopologySuite.Geometries.Prepared

Partial Public NotInheritable Class BridgeDeckBuilder

    ''' <summary>
    ''' Returns the clipped support plus extension triangles, only the clipped support when nothing
    ''' measurable is left uncovered, or an empty list when the zone has no surface or no positive
    ''' plan overlap with the support. Every failure is raised as InvalidOperationException naming
    ''' the zone.
    ''' </summary>
    Private Shared Function ExtendSupportToZoneSurface _
        (alignment As Alignment, support As List(Of BeamTopTriangle),
         zoneSurface As List(Of BeamTopTriangle), zoneName As String) _
        As List(Of BeamTopTriangle)
        ' Missing support is an error, while a missing or non-overlapping zone surface only yields
        ' an empty result below.
        If support Is Nothing OrElse support.Count = 0 Then
            Throw New InvalidOperationException _
                ("Для зоны «" & zoneName & "» отсутствует фактический верх балок.")
        End If

        If zoneSurface Is Nothing OrElse zoneSurface.Count = 0 _
            OrElse Not HasPositivePlanOverlap(support, zoneSurface) Then
            Return New List(Of BeamTopTriangle)
        End If

        ' Sorting with CompareExtensionTriangles makes the order of clipping, edge registration
        ' and vertex registration follow that comparer rather than the caller's list order.
        Dim orderedSupport =
            support.
                OrderBy(Function(triangle) triangle,
                        Comparer(Of BeamTopTriangle).
                            Create(AddressOf CompareExtensionTriangles)).
                ToList()
        Dim clippedSupport =
            ClipSupportToZoneSurface(orderedSupport, zoneSurface, zoneName)
        ' Overlap was confirmed above, so an empty clip means the clipping lost the shared area,
        ' and this is reported as an error instead of returning nothing.
        If clippedSupport.Count = 0 Then
            Throw New InvalidOperationException _
                ("Зона «" & zoneName & "» не пересекает фактический верх балок.")
        End If

        Dim factory As New GeometryFactory()
        ' Both coverages are unioned on the same fixed-precision grid, so their shared vertices
        ' snap alike before the difference and do not leave slivers.
        Dim precisionModel As New PrecisionModel(FixedPrecisionScale)
        Dim zoneCoverage =
            FixedPrecisionUnion(
                zoneSurface.Select(AddressOf ToPolygon),
                precisionModel)
        Dim clippedCoverage =
            FixedPrecisionUnion(
            clippedSupport.Select(AddressOf ToPolygon),
            precisionModel)
        Dim uncoveredArea As Geometry
        Try
            uncoveredArea = zoneCoverage.Difference(clippedCoverage)
        Catch ex As Exception
            Throw New InvalidOperationException _
                ("Не удалось продолжить опорную поверхность зоны «" _
                 & zoneName & "».", ex)
        End Try
        ' An uncovered area of 1e-12 or less counts as empty, so rounding residue does not start
        ' an extension pass.
        If uncoveredArea.IsEmpty OrElse uncoveredArea.Area <= 0.000000000001 Then
            Return clippedSupport
        End If

        Dim facetEdges = GetSupportFacetEdges(clippedSupport)
        ' An edge used by exactly one clipped triangle lies on the mesh's outer boundary; its
        ' endpoints are where extension rays may start.
        Dim boundaryEdges As List(Of SupportFacetEdge) =
            facetEdges.
            Values.
            Where(Function(edge) edge.Triangles.Count = 1).
            ToList()
        Dim extensionSectors =
            CreateExtensionFacetSectors(clippedSupport, facetEdges, zoneName)
        ' Keys hold plan X and Y only, so a boundary vertex is matched whatever its elevation.
        Dim boundaryEndpointKeys As New HashSet(Of MeshVertexKey)()
        For Each boundaryEdge In boundaryEdges
            boundaryEndpointKeys.Add(New MeshVertexKey(
                boundaryEdge.First.X, boundaryEdge.First.Y))
            boundaryEndpointKeys.Add(New MeshVertexKey(
                boundaryEdge.Second.X, boundaryEdge.Second.Y))
        Next

        ' The uncovered area's own boundary always goes in, so the polygonizer can close faces
        ' even when no ray is added.
        Dim extensionLinework As New List(Of Geometry) _
            From {uncoveredArea.Boundary}
        For Each supportEdge In facetEdges.Values
            ' Only interior edges shared by two triangles can define a crease to continue;
            ' boundary and non-manifold edges are skipped.
            If supportEdge.Triangles.Count <> 2 Then
                Continue For
            End If

            Dim firstStation = ToStationOffset(alignment, supportEdge.First)
            Dim secondStation =
                ToStationOffset(alignment, supportEdge.Second)
            ' An edge whose two ends lie within FixedAssemblyExtensionTolerance of the same
            ' alignment offset, between coplanar facets, marks no change of slope, so it is not
            ' continued.
            If Math.Abs(firstStation.Offset - secondStation.Offset) _
                    <= FixedAssemblyExtensionTolerance _
                AndAlso FacetsAreCoplanar(supportEdge.Triangles(0),
                                          supportEdge.Triangles(1)) Then
                Continue For
            End If

            Dim firstKey As New MeshVertexKey(
                supportEdge.First.X, supportEdge.First.Y)
            ' The ray continues the edge beyond its boundary endpoint, pointing from the other end
            ' through this one; either end, or both, may qualify.
            If boundaryEndpointKeys.Contains(firstKey) Then
                AddExtensionConstraint(extensionLinework,
                                       supportEdge.First, supportEdge.Second,
                                       zoneCoverage, uncoveredArea, factory)
            End If

            Dim secondKey As New MeshVertexKey(
                supportEdge.Second.X, supportEdge.Second.Y)
            If boundaryEndpointKeys.Contains(secondKey) Then
                AddExtensionConstraint(extensionLinework,
                                       supportEdge.Second, supportEdge.First,
                                       zoneCoverage, uncoveredArea, factory)
            End If
        Next

        ' The union nodes the lines where they cross, which the Polygonizer needs in order to form
        ' closed faces.
        Dim constrainedLinework =
            FixedPrecisionUnion(extensionLinework, precisionModel)
        Dim polygonizer As New Polygonizer()
        polygonizer.Add(constrainedLinework)

        Dim extensionTriangles As New List(Of BeamTopTriangle)()
        ' Collects every clipped-support vertex by plan key; these points feed
        ' ExtensionSurfacePoint and are the split points for SplitTriangleEdges.
        Dim pointsByKey As New Dictionary(Of MeshVertexKey, Vector3D)()
        Dim supportIndex As New TriangleSTRtreeIndex(clippedSupport, factory)
        For Each triangle In clippedSupport
            RegisterExtensionPoint(pointsByKey, triangle.A, zoneName)
            RegisterExtensionPoint(pointsByKey, triangle.B, zoneName)
            RegisterExtensionPoint(pointsByKey, triangle.C, zoneName)
        Next

        ' The faces cover every region bounded by the linework, so faces of zero area and faces
        ' outside the uncovered area are dropped.
        For Each polygon As Polygon In polygonizer.GetPolygons()
            If polygon.IsEmpty OrElse polygon.Area <= 0.000000000001 Then
                Continue For
            End If

            ' InteriorPoint lies strictly inside the face, so one Covers test classifies the whole
            ' face.
            Dim representativePoint As Geometry = polygon.InteriorPoint
            If Not uncoveredArea.Covers(DirectCast(
                    representativePoint, Geometry)) Then
                Continue For
            End If

            Dim triangulation As Geometry =
                NetTopologySuite.Triangulate.Polygon.
                ConstrainedDelaunayTriangulator.Triangulate(polygon)
            For index As Integer = 0 To triangulation.NumGeometries - 1
                Dim triangulationPolygon =
                    TryCast(triangulation.GetGeometryN(index), Polygon)
                If triangulationPolygon Is Nothing _
                        OrElse triangulationPolygon.Area <= 0.000000000001 Then
                    Continue For
                End If

                ' The ring is closed, so its first three coordinates are the triangle's three
                ' distinct corners.
                Dim stripCoordinates As Coordinate() =
                    triangulationPolygon.ExteriorRing.Coordinates
                AddStripTriangle(
                    extensionTriangles,
                    ExtensionSurfacePoint(stripCoordinates(0), supportIndex,
                                          extensionSectors, factory,
                                          pointsByKey, zoneName),
                    ExtensionSurfacePoint(stripCoordinates(1), supportIndex,
                                          extensionSectors, factory,
                                          pointsByKey, zoneName),
                    ExtensionSurfacePoint(stripCoordinates(2), supportIndex,
                                          extensionSectors, factory,
                                          pointsByKey, zoneName))
            Next
        Next

        ' The limit is checked before splitting, which can only add triangles, and again after
        ' each split pass.
        Dim result As List(Of BeamTopTriangle) =
            clippedSupport.Concat(extensionTriangles).ToList()
        If result.Count > MaximumLevelingTriangles Then
            Throw New InvalidOperationException _
                ("Сетка продолженной опорной поверхности зоны «" _
                 & zoneName & "» слишком сложна.")
        End If

        ' Exact duplicates are removed first so splitting does not work on them; splitting then
        ' runs twice, each pass followed by the same limit check.
        result = SplitTriangleEdges(
            RemoveExactDuplicateTriangles(result), pointsByKey.Values)
        If result.Count > MaximumLevelingTriangles Then
            Throw New InvalidOperationException _
                ("Сетка продолженной опорной поверхности зоны «" _
                 & zoneName & "» слишком сложна.")
        End If
        result = SplitTriangleEdges(result, pointsByKey.Values)
        If result.Count > MaximumLevelingTriangles Then
            Throw New InvalidOperationException _
                ("Сетка продолженной опорной поверхности зоны «" _
                 & zoneName & "» слишком сложна.")
        End If

        ' SignedArea is halved here to give each triangle's plan area; the sum is compared with
        ' the zone coverage area.
        Dim resultTriangleArea As Double = result.Sum(
            Function(triangle) _
            Math.Abs(SignedArea(triangle.A.Pos, triangle.B.Pos, triangle.C.Pos)) _
            * 0.5)
        ' The tolerance is relative with a floor: a zone of 500 gives 500 × 1e-8 = 5e-6, while a
        ' zone of 1e-4 would give 1e-12, so the 1e-11 floor applies.
        Dim areaTolerance As Double = Math.Max(0.00000000001,
                                              zoneCoverage.Area * 0.00000001)
        ' The union checks below run only when the summed area is off; a matching sum is accepted
        ' without them.
        If Math.Abs(resultTriangleArea - zoneCoverage.Area) _
                > areaTolerance Then
            Try
                Dim resultPolygons = result.
                    Select(Function(triangle) ToPolygon(triangle)).
                    ToList()
                Dim resultUnion =
                    OverlayNGRobust.Union(
                    resultPolygons.Cast(Of Geometry)())
                ' Overlapping triangles are counted twice in the sum but once in the union, so a
                ' sum larger than the union by more than the tolerance means overlap.
                If resultTriangleArea - resultUnion.Area > areaTolerance Then
                    Throw New InvalidOperationException _
                        ("Продолженная опорная поверхность содержит " _
                         & "перекрывающиеся грани.")
                End If
                Dim resultUnionWithBoundaries =
                    FixedPrecisionUnion(
                        resultPolygons.Cast(Of Geometry)(), precisionModel)
                ValidateNormalizedCoverage(zoneCoverage, resultUnionWithBoundaries)
            Catch ex As Exception
                Throw New InvalidOperationException _
                    ("Продолженная опорная поверхность зоны «" _
                     & zoneName & "» не покрывает ее контур.", ex)
            End Try
        End If

        Return result
    End Function

    ''' <summary>
    ''' Maps each plan edge to the triangles that register it; the caller treats one triangle as
    ''' boundary and two as interior.
    ''' </summary>
    Private Shared Function GetSupportFacetEdges _
        (triangles As IEnumerable(Of BeamTopTriangle)) _
        As Dictionary(Of MeshEdgeKey, SupportFacetEdge)
        Dim result As New Dictionary(Of MeshEdgeKey, SupportFacetEdge)()
        For Each triangle In triangles
            RegisterSupportFacetEdge(result, triangle.A, triangle.B, triangle)
            RegisterSupportFacetEdge(result, triangle.B, triangle.C, triangle)
            RegisterSupportFacetEdge(result, triangle.C, triangle.A, triangle)
        Next
        Return result
    End Function

    Private Shared Sub RegisterSupportFacetEdge _
        (edges As Dictionary(Of MeshEdgeKey, SupportFacetEdge),
         first As Vector3D, second As Vector3D, triangle As BeamTopTriangle)
        ' The key uses plan coordinates only, so triangles meet on an edge when their X and Y
        ' match, even if their Z differs.
        Dim key As New MeshEdgeKey(New MeshVertexKey(first.X, first.Y),
                                   New MeshVertexKey(second.X, second.Y))
        Dim edge As SupportFacetEdge = Nothing
        If Not edges.TryGetValue(key, edge) Then
            ' The endpoints stored are those of the first triangle that registers the edge, in
            ' that triangle's winding order.
            edge = New SupportFacetEdge(first, second)
            edges.Add(key, edge)
        End If
        edge.Triangles.Add(triangle)
    End Sub

    Private Shared Function FacetsAreCoplanar _
        (first As BeamTopTriangle, second As BeamTopTriangle) As Boolean
        ' Each vertex of one facet is tested against the elevation the other facet gives at its
        ' plan position, in both directions, with a vertical tolerance of about 1e-5.
        For Each vertex In {first.A, first.B, first.C}
            If Math.Abs(vertex.Z - InterpolateTriangleElevation(vertex.Pos,
                                                               second)) _
                    > 9.999999999999999E-06 Then
                Return False
            End If
        Next

        For Each vertex In {second.A, second.B, second.C}
            If Math.Abs(vertex.Z - InterpolateTriangleElevation(vertex.Pos,
                                                               first)) _
                    > 9.999999999999999E-06 Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Adds the part of the ray from endpoint, pointing away from previous, that lies inside the
    ''' uncovered area up to the first zone-boundary hit; it adds nothing if the edge is degenerate,
    ''' the ray hits nothing, or the hit is at the endpoint.
    ''' </summary>
    Private Shared Sub AddExtensionConstraint _
        (linework As List(Of Geometry), endpoint As Vector3D,
         previous As Vector3D, zoneCoverage As Geometry,
         uncovered As Geometry, factory As GeometryFactory)
        ' For example, previous (0,0) and endpoint (2,0) give direction (2,0), so the ray runs
        ' along +X from (2,0).
        Dim direction As Vector2D = endpoint.Pos - previous.Pos
        If direction.LengthSquared <= 0.000000000001 Then
            Return
        End If

        Dim intersection As Vector2D
        If Not TryIntersectRayWithCoverageBoundary(
                endpoint.Pos, direction, zoneCoverage, intersection) Then
            Return
        End If

        If (intersection - endpoint.Pos).LengthSquared <= 0.000000000001 Then
            Return
        End If

        Dim rawLine As Geometry = factory.CreateLineString(
            New Coordinate() {
                New Coordinate(endpoint.X, endpoint.Y),
                New Coordinate(intersection.X, intersection.Y)
            })
        ' Clipping to the uncovered area drops any part of the ray that crosses support already
        ' present.
        Dim constrainedLine As Geometry = rawLine.Intersection(uncovered)
        If Not constrainedLine.IsEmpty AndAlso constrainedLine.Length _
                > GeometryTolerance Then
            linework.Add(constrainedLine)
        End If
    End Sub

    ''' <summary>
    ''' Finds the nearest hit over the exterior and interior rings of every polygon in the coverage;
    ''' bestParameter is measured in multiples of direction.
    ''' </summary>
    Private Shared Function TryIntersectRayWithCoverageBoundary _
        (origin As Vector2D, direction As Vector2D,
         coverage As Geometry, ByRef intersection As Vector2D) As Boolean
        Dim bestParameter As Double = Double.MaxValue
        For Each polygon In GetPolygons(coverage)
            FindRayRingIntersection(origin, direction,
                                    polygon.ExteriorRing.Coordinates,
                                    bestParameter, intersection)
            For ringIndex = 0 To polygon.NumInteriorRings - 1
                FindRayRingIntersection(
                    origin, direction,
                    polygon.GetInteriorRingN(ringIndex).Coordinates,
                    bestParameter, intersection)
            Next
        Next

        ' bestParameter leaves MaxValue only when some ring segment accepted a hit.
        Return bestParameter < Double.MaxValue
    End Function

    ''' <summary>
    ''' Solves origin + t·direction = first + s·edge for each ring segment, keeping the smallest t
    ''' that is ahead of origin and below the current best.
    ''' </summary>
    Private Shared Sub FindRayRingIntersection(
            origin As Vector2D, direction As Vector2D,
            coordinates As Coordinate(), ByRef bestParameter As Double,
            ByRef intersection As Vector2D)
        Dim directionLength As Double =
            Math.Sqrt(direction.LengthSquared)
        If directionLength <= GeometryTolerance Then
            Return
        End If

        For index As Integer = 0 To coordinates.Length - 2
            Dim first As New Vector2D(
                coordinates(index).X, coordinates(index).Y)
            Dim second As New Vector2D(
                coordinates(index + 1).X, coordinates(index + 1).Y)
            Dim edge As Vector2D = second - first
            Dim denominator As Double = CrossProduct(direction, edge)
            Dim originToFirst As Vector2D = first - origin
            ' Example: origin (0,0), direction (1,0), segment (3,-1) to (3,1) gives edge (0,2),
            ' denominator 2, t = 6/2 = 3 and s = 1/2 = 0.5, so the hit is (3,0). The threshold
            ' scales with the direction length because the cross product does.
            If Math.Abs(denominator) > GeometryTolerance * directionLength Then
                Dim rayParameter As Double = _
                    CrossProduct(originToFirst, edge) / denominator
                Dim edgeParameter As Double = _
                    CrossProduct(originToFirst, direction) / denominator
                ' t times the direction length is the distance along the ray, so a hit at the
                ' origin itself is rejected; s gets a margin of 1e-6 so hits at segment ends are
                ' kept.
                If rayParameter * directionLength > GeometryTolerance _
                        AndAlso rayParameter < bestParameter _
                        AndAlso edgeParameter >= -0.000001 _
                        AndAlso edgeParameter <= 1.000001 Then
                    bestParameter = rayParameter
                    intersection = origin + direction * rayParameter
                End If
            ElseIf Math.Abs(CrossProduct(originToFirst, direction)) _
                    <= GeometryTolerance * directionLength Then
                Dim directionSquared As Double = direction.LengthSquared
                For Each candidate In {first, second}
                    Dim rayParameter As Double =
                        DotProduct(candidate - origin, direction) _
                        / directionSquared
                    If rayParameter * directionLength > GeometryTolerance _
                            AndAlso rayParameter < bestParameter Then
                        bestParameter = rayParameter
                        intersection = origin + direction * rayParameter
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Plan cross product, positive when second turns counterclockwise from first and zero for
    ''' parallel vectors.
    ''' </summary>
    Private Shared Function CrossProduct(
            first As Vector2D, second As Vector2D) As Double
        Return first.X * second.Y - first.Y * second.X
    End Function

    Private Shared Function DotProduct(
            first As Vector2D, second As Vector2D) As Double
        Return first.X * second.X + first.Y * second.Y
    End Function

End Class
