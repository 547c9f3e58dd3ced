' Turns a bridge deck's beam-top triangle mesh into a consistent plan mesh, checks it, and
' converts it into staged drawing entities. SplitTriangleEdges splits each triangle edge at any
' mesh vertex that lies strictly inside it. IsStrictlyInsideEdge is the shared test for that, and
' ValidateTriangleTopology later applies the same test together with edge counts and boundary
' vertex degrees. CanonicalMeshPoint, CoveragePoint and CanonicalDeckPoint share a caller-owned
' dictionary keyed by MeshVertexKey, so each plan position resolves to one Vector3D and the first
' value stored wins. Boundary loops and clipped curb lines become 3D polylines wrapped in
' StagedEntity objects.
Imports Topomatic.Alg.Runtime
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities
Imports NetTopologySuite
Imports NetTopologySuite.Index.Strtree
Imports NetTopologySuite.Geometries
Imports NetTopologySuite.Triangulate

Partial Public NotInheritable Class BridgeDeckBuilder

    ''' <summary>
    ''' Re-triangulates the mesh so that no vertex sits in the middle of another triangle's edge,
    ''' the condition ValidateNoSplitEdges rejects. Vertices of every source triangle, plus any
    ''' extraVertices, are candidates for splitting. A triangle with no interior edge points is kept
    ''' as is. Otherwise it becomes a fan around its centroid: with one point P inside edge AB, the
    ''' boundary A,P,B,C gives four triangles.
    ''' </summary>
    Private Shared Function SplitTriangleEdges(
            source As List(Of BeamTopTriangle),
            Optional extraVertices As IEnumerable(Of Vector3D) = Nothing) As List(Of BeamTopTriangle)

        ' Deduplicates candidate vertices by plan key, keeping the first point seen for each
        ' position, so that the spatial index holds each position once.
        Dim canonical As New Dictionary(Of MeshVertexKey, Vector3D)()
        For Each triangle In source
            RegisterMeshVertex(canonical, triangle.A)
            RegisterMeshVertex(canonical, triangle.B)
            RegisterMeshVertex(canonical, triangle.C)
        Next
        If extraVertices IsNot Nothing Then
            For Each point In extraVertices
                RegisterMeshVertex(canonical, point)
            Next
        End If

        ' Point envelopes make the index a plan-position lookup. Build must run before the first
        ' Query.
        Dim index As New STRtree(Of Vector3D)()
        For Each point In canonical.Values
            index.Insert(New Envelope(point.X, point.X, point.Y, point.Y), point)
        Next
        index.Build()

        Dim splitted As New List(Of BeamTopTriangle)()
        ' Shared across all triangles, so a corner, an edge point or a centroid that is reached
        ' from several triangles resolves to one object with one elevation.
        Dim cornerCanonical As New Dictionary(Of MeshVertexKey, Vector3D)()
        For Each source_triangle In source

            ' Triangles whose quantized plan area is zero are dropped rather than split, because a
            ' fan around their centroid would only produce more zero-area pieces.
            If IsQuantizedPlanDegenerate(source_triangle) Then Continue For
            ' The boundary is walked A→B→C with each edge's interior points inserted in order
            ' along that edge, so it stays a simple polygon that lists the corners in their
            ' original order.
            Dim boundary As New List(Of Vector3D) From {source_triangle.A}
            AppendInteriorEdgePoints(boundary, source_triangle.A, source_triangle.B, index)
            boundary.Add(source_triangle.B)
            AppendInteriorEdgePoints(boundary, source_triangle.B, source_triangle.C, index)
            boundary.Add(source_triangle.C)
            AppendInteriorEdgePoints(boundary, source_triangle.C, source_triangle.A, index)

            If boundary.Count = 3 Then
                AddStripTriangle(
                    splitted,
                    CanonicalMeshPoint(source_triangle.A, cornerCanonical),
                    CanonicalMeshPoint(source_triangle.B, cornerCanonical),
                    CanonicalMeshPoint(source_triangle.C, cornerCanonical))
                Continue For
            End If


            ' The centroid of a triangle always lies inside it, so fanning from it over the convex
            ' boundary gives triangles that do not overlap. Its elevation comes from the source
            ' triangle's plane.
            Dim centroid As New Vector2D(
                (source_triangle.A.X + source_triangle.B.X + source_triangle.C.X) / 3.0,
                (source_triangle.A.Y + source_triangle.B.Y + source_triangle.C.Y) / 3.0)
            Dim centroidPoint As Vector3D = CanonicalMeshPoint(
                New Vector3D(centroid, InterpolateTriangleElevation(centroid, source_triangle)),
                cornerCanonical)

            ' The Mod closes the fan by pairing the last boundary point with A.
            For i As Integer = 0 To boundary.Count - 1
                AddStripTriangle(
                    splitted,
                    centroidPoint,
                    CanonicalMeshPoint(boundary(i), cornerCanonical),
                    CanonicalMeshPoint(boundary((i + 1) Mod boundary.Count), cornerCanonical))
            Next
        Next
        Return splitted
    End Function

    ''' <summary>
    ''' Uses the 2D cross product of the quantized corners, computed with BigInteger so that
    ''' products of large quantized values cannot overflow. Zero means the three corners are
    ''' collinear or coincide on the quantization grid.
    ''' </summary>
    Private Shared Function IsQuantizedPlanDegenerate(triangle As BeamTopTriangle) As Boolean
        Dim ax = New Numerics.BigInteger(QuantizeCoordinate(triangle.A.X))
        Dim ay = New Numerics.BigInteger(QuantizeCoordinate(triangle.A.Y))
        Dim bx = New Numerics.BigInteger(QuantizeCoordinate(triangle.B.X))
        Dim by = New Numerics.BigInteger(QuantizeCoordinate(triangle.B.Y))
        Dim cx = New Numerics.BigInteger(QuantizeCoordinate(triangle.C.X))
        Dim cy = New Numerics.BigInteger(QuantizeCoordinate(triangle.C.Y))
        Dim determinant = (bx - ax) * (cy - ay) - (by - ay) * (cx - ax)
        Return determinant.IsZero
    End Function

    ''' <summary>
    ''' HashSet.Add returns False for a key it already holds, so only the first triangle for each
    ''' SurfaceTriangleKey passes the filter and the input order is kept. ToList runs the lazy
    ''' filter exactly once.
    ''' </summary>
    Private Shared Function RemoveExactDuplicateTriangles(source As IEnumerable(Of BeamTopTriangle)) As List(Of BeamTopTriangle)
        Dim seen As New HashSet(Of SurfaceTriangleKey)()
        Return source.Where(Function(t) seen.Add(New SurfaceTriangleKey(t))).ToList()
    End Function

    ''' <summary>
    ''' Appends the vertices that lie strictly inside first→second, sorted by their distance from
    ''' first. Edges with a squared plan length of 1e-12 or less add nothing.
    ''' </summary>
    Private Shared Sub AppendInteriorEdgePoints(
            boundary As List(Of Vector3D),
            first As Vector3D,
            second As Vector3D,
            index As STRtree(Of Vector3D))
        Dim delta = second.Pos - first.Pos
        Dim distanceSquared = delta.LengthSquared
        If distanceSquared <= 0.000000000001 Then Return


        ' The bounding box is padded by GeometryTolerance so that points lying just off an
        ' axis-aligned edge are still returned by the query. The exact decision is left to
        ' IsStrictlyInsideEdge.
        Dim interior As List(Of Vector3D) = index.Query(New Envelope(Math.Min(first.X, second.X) - GeometryTolerance, Math.Max(first.X, second.X) + GeometryTolerance,
                                                                                Math.Min(first.Y, second.Y) - GeometryTolerance, Math.Max(first.Y, second.Y) + GeometryTolerance)).
                                                                      Where(Function(pp)
                                                                                Return IsStrictlyInsideEdge(pp, first, second)
                                                                            End Function).
                                                                      OrderBy(Function(pp) CType(pp.Pos - first.Pos, Vector2D).LengthSquared).ToList()


        boundary.AddRange(interior)
    End Sub

    ''' <summary>
    ''' Returns the object already stored for the point's plan key, or stores the point and returns
    ''' it. A later point with the same XY but a different Z therefore takes the first one's Z.
    ''' </summary>
    Private Shared Function CanonicalMeshPoint(
            point As Vector3D,
            canonical As Dictionary(Of MeshVertexKey, Vector3D)) As Vector3D

        Dim key As New MeshVertexKey(point.X, point.Y)
        Dim existing As Vector3D
        If canonical.TryGetValue(key, existing) Then Return existing
        canonical.Add(key, point)
        Return point
    End Function

    ''' <summary>
    ''' Rebuilds a 3D vertex for a plan coordinate of a clipped mesh, taking its elevation from the
    ''' source triangle that owns it. The result is cached by plan key, so later calls for the same
    ''' coordinate return the same vertex.
    ''' </summary>
    Private Shared Function CoveragePoint(
            coordinate As Coordinate,
            sourceIndex As TriangleSTRtreeIndex,
            factory As GeometryFactory,
            canonical As Dictionary(Of MeshVertexKey, Vector3D)) As Vector3D

        Dim key As New MeshVertexKey(coordinate.X, coordinate.Y)
        Dim existing As Vector3D
        If canonical.TryGetValue(key, existing) Then Return existing
        Dim flat = New Vector2D(coordinate.X, coordinate.Y)
        Dim envelope = New Envelope(coordinate)
        ' Only triangles within 1e-5 of the vertex are considered; a vertex snapped to the 1e-6 grid
        ' may lie just outside its triangle. If none of them is within 1e-5, the method throws.
        envelope.ExpandBy(GeometryTolerance * 10.0)
        Dim point = factory.CreatePoint(coordinate)
        Dim candidates = sourceIndex.Query(envelope)
        ' The first candidate that passes the Covers test is used. If none passes, the nearest
        ' candidate within the tolerance is used instead.
        Dim owner = candidates.
                    FirstOrDefault(Function(item) point.Covers(item.Polygon))
        If owner Is Nothing Then
            owner = candidates.
                    Where(Function(item) point.Distance(item.Polygon) <= GeometryTolerance * 10.0).
                    OrderBy(Function(item) point.Distance(item.Polygon)).
                    FirstOrDefault()
        End If
        If owner Is Nothing Then Throw New InvalidOperationException("Не удалось восстановить отметку вершины обрезанной сетки.")
        existing = New Vector3D(flat, _
            InterpolateTriangleElevation(flat, owner.Triangle))
        canonical.Add(key, existing)
        Return existing
    End Function

    ''' <summary>
    ''' Like CoveragePoint, but the caller supplies the owning triangle. Only the first call for a
    ''' plan key computes the elevation; later calls return that cached value even if they pass a
    ''' different source triangle.
    ''' </summary>
    Private Shared Function CanonicalDeckPoint(
            point As BridgeDeckPlanPoint,
            source As BeamTopTriangle,
            canonical As Dictionary(Of MeshVertexKey, Vector3D)) As Vector3D

        Dim key As New MeshVertexKey(point.X, point.Y)
        Dim existing As Vector3D
        If canonical.TryGetValue(key, existing) Then Return existing
        Dim flat = New Vector2D(point.X, point.Y)
        existing = New Vector3D(flat, InterpolateTriangleElevation(flat, source))
        canonical.Add(key, existing)
        Return existing
    End Function

    ''' <summary>
    ''' Checks three things in order: each edge key is used by one or two triangles, no vertex lies
    ''' strictly inside an edge, and each boundary vertex touches exactly two boundary edges. The
    ''' optional context is appended to the first message only.
    ''' </summary>
    Private Shared Sub ValidateTriangleTopology(triangles As IEnumerable(Of BeamTopTriangle), Optional context As String = Nothing)
        Dim list = triangles.ToList()
        If CountMeshEdges(list).Values.Any(Function(count) count < 1 OrElse count > 2) Then
            Dim suffix = If(String.IsNullOrWhiteSpace(context), String.Empty, " (" & context & ")")
            Throw New InvalidOperationException($"Обрезанная сетка полотна имеет неманифольдную границу{suffix}.")
        End If

        ValidateNoSplitEdges(list)
        Dim boundaryDegrees As New Dictionary(Of MeshVertexKey, Integer)()
        For Each edge In GetBoundaryEdges(list)
            IncrementBoundaryDegree(boundaryDegrees, New MeshVertexKey(edge.First.X, edge.First.Y))
            IncrementBoundaryDegree(boundaryDegrees, New MeshVertexKey(edge.Second.X, edge.Second.Y))
        Next

        ' A degree other than two means an open boundary chain, or a pinch vertex where two loops
        ' touch, which gives degree 4.
        If boundaryDegrees.Values.Any(Function(degree) degree <> 2) Then
            Throw New InvalidOperationException("Граница обрезанной сетки не образует замкнутые контуры.")
        End If
    End Sub

    ''' <summary>
    ''' Indexes each distinct vertex by plan position and throws if any of them lies strictly inside
    ''' any registered edge (a T-junction). SplitTriangleEdges is meant to leave none.
    ''' </summary>
    Private Shared Sub ValidateNoSplitEdges(triangles As IEnumerable(Of BeamTopTriangle))
        Dim vertices As New Dictionary(Of MeshVertexKey, Vector3D)()
        Dim edges As New Dictionary(Of MeshEdgeKey, MeshBoundaryEdge)()
        For Each triangle In triangles
            RegisterMeshVertex(vertices, triangle.A)
            RegisterMeshVertex(vertices, triangle.B)
            RegisterMeshVertex(vertices, triangle.C)
            RegisterMeshBoundaryEdge(edges, triangle.A, triangle.B)
            RegisterMeshBoundaryEdge(edges, triangle.B, triangle.C)
            RegisterMeshBoundaryEdge(edges, triangle.C, triangle.A)
        Next

        Dim index As New STRtree(Of Vector3D)()
        For Each point In vertices.Values
            index.Insert(New Envelope(point.X, point.X, point.Y, point.Y), point)
        Next
        index.Build()

        For Each edge In edges.Values
            Dim minX = Math.Min(edge.First.X, edge.Second.X) - GeometryTolerance
            Dim maxX = Math.Max(edge.First.X, edge.Second.X) + GeometryTolerance
            Dim minY = Math.Min(edge.First.Y, edge.Second.Y) - GeometryTolerance
            Dim maxY = Math.Max(edge.First.Y, edge.Second.Y) + GeometryTolerance
            For Each candidate In index.Query(New Envelope(minX, maxX, minY, maxY))
                If IsStrictlyInsideEdge(candidate, edge.First, edge.Second) Then Throw New InvalidOperationException("Обрезанная сетка полотна содержит несогласованное разбиение ребра.")
            Next
        Next
    End Sub

    ''' <summary>
    ''' Keeps the first point registered for each plan key. Later duplicates are ignored.
    ''' </summary>
    Private Shared Sub RegisterMeshVertex(vertices As Dictionary(Of MeshVertexKey, Vector3D), point As Vector3D)
        Dim key As New MeshVertexKey(point.X, point.Y)
        If Not vertices.ContainsKey(key) Then vertices.Add(key, point)
    End Sub

    ''' <summary>
    ''' Returns True only for a point that differs from both endpoints by key, lies within a
    ''' tolerance of the edge line and sits more than that tolerance from either end. The tolerance
    ''' is 16 times the largest CoordinateUlp of the six coordinates. Example: for edge (0,0)-(10,0)
    ''' and point (5,0), the cross product is 0 and the projection is 50, which lies inside (0,100),
    ''' so the result is True.
    ''' </summary>
    Private Shared Function IsStrictlyInsideEdge(point As Vector3D, first As Vector3D, second As Vector3D) As Boolean
        Dim key = New MeshVertexKey(point.X, point.Y)
        If key.Equals(New MeshVertexKey(first.X, first.Y)) OrElse key.Equals(New MeshVertexKey(second.X, second.Y)) Then Return False
        Dim delta = second.Pos - first.Pos
        Dim offset = point.Pos - first.Pos
        Dim lengthSquared = delta.X * delta.X + delta.Y * delta.Y
        If lengthSquared <= 0.000000000001 Then Return False

        Dim length = Math.Sqrt(lengthSquared)
        Dim linearTolerance = 16.0 * Math.Max(Math.Max(CoordinateUlp(point.X), CoordinateUlp(point.Y)), _
                                              Math.Max(Math.Max(CoordinateUlp(first.X), CoordinateUlp(first.Y)), _
                                                       Math.Max(CoordinateUlp(second.X), CoordinateUlp(second.Y))))
        ' The cross product equals the perpendicular distance times the edge length, so this
        ' compares that distance with linearTolerance.
        If Math.Abs(delta.X * offset.Y - delta.Y * offset.X) > linearTolerance * length Then Return False
        Dim projection = offset.X * delta.X + offset.Y * delta.Y
        ' The projection equals the distance along the edge times the edge length. The bounds keep
        ' the point at least linearTolerance away from both ends.
        Return projection > linearTolerance * length AndAlso projection < lengthSquared - linearTolerance * length
    End Function

    Private Shared Sub IncrementBoundaryDegree(degrees As Dictionary(Of MeshVertexKey, Integer), key As MeshVertexKey)
        Dim existing As Integer
        ' When the key is missing, TryGetValue leaves existing at 0, so the first hit stores 1.
        degrees.TryGetValue(key, existing)
        degrees(key) = existing + 1
    End Sub

    ''' <summary>
    ''' Counts the triangles that use each edge. ValidateTriangleTopology treats a count of 1 as a
    ''' boundary edge, 2 as an interior edge and more as non-manifold.
    ''' </summary>
    Private Shared Function CountMeshEdges(triangles As IEnumerable(Of BeamTopTriangle)) As Dictionary(Of MeshEdgeKey, Integer)
        Dim counts As New Dictionary(Of MeshEdgeKey, Integer)()
        For Each triangle In triangles
            IncrementMeshEdge(counts, triangle.A, triangle.B)
            IncrementMeshEdge(counts, triangle.B, triangle.C)
            IncrementMeshEdge(counts, triangle.C, triangle.A)
        Next
        Return counts
    End Function

    Private Shared Sub IncrementMeshEdge(
            edges As Dictionary(Of MeshEdgeKey, Integer),
            first As Vector3D,
            second As Vector3D)

        Dim key As New MeshEdgeKey(New MeshVertexKey(first.X, first.Y), New MeshVertexKey(second.X, second.Y))
        Dim existing As Integer
        edges.TryGetValue(key, existing)
        edges(key) = existing + 1
    End Sub

    ''' <summary>
    ''' Turns each boundary loop with at least three points into a closed, kind-coloured 3D polyline
    ''' staged as bridgeDeckPlan. Every loop carries the same idElement.
    ''' </summary>
    Private Shared Function CreatePlanEntitiesFromTriangles(
            element As BridgeDeckElement,
            triangles As List(Of BeamTopTriangle),
            idElement As String,
            description As String) As List(Of StagedEntity)

        Dim result As New List(Of StagedEntity)()
        For Each boundary In GetBoundaryLoops(triangles)
            If boundary.Count < 3 Then Continue For
            Dim polyline As New DwgPolyline3D()
            For Each point In boundary
                polyline.Add(point)
            Next
            polyline.Closed = True
            ApplyPlanDefaultColor(polyline, element.Kind)
            result.Add(New StagedEntity(
                polyline,
                StructureElement.typeObject.bridgeDeckPlan,
                idElement,
                description,
                element.Kind))
        Next
        Return result
    End Function

    Private Shared Function CreateTypedPlanEntitiesFromTriangles(
            triangles As List(Of BeamTopTriangle),
            [type] As StructureElement.typeObject,
            idElement As String,
            description As String) As List(Of StagedEntity)

        ' Filtering first means the numbering below counts only loops that become polylines.
        Dim boundaries = GetBoundaryLoops(triangles).
                         Where(Function(points) points.Count >= 3).
                         ToList()
        Dim result As New List(Of StagedEntity)()
        For index As Integer = 0 To boundaries.Count - 1
            Dim polyline As New DwgPolyline3D()
            For Each point In boundaries(index)
                polyline.Add(point)
            Next
            polyline.Closed = True
            ' Ids are numbered only for non-plan types with several loops. For example, three
            ' loops give idElement:1, idElement:2 and idElement:3.
            Dim suffix = If([type] = StructureElement.typeObject.bridgeDeckPlan OrElse boundaries.Count = 1,
                            idElement,
                            idElement & ":" & (index + 1).ToString())
            result.Add(New StagedEntity(
                polyline,
                [type],
                suffix,
                description,
                Nothing))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Clips the curb line in plan to the deck contour. Each part with at least two points becomes
    ''' an open polyline whose Z values are recovered from the original 3D line.
    ''' </summary>
    Private Shared Function CreateClippedCurbPlanEntities(
            element As BridgeDeckElement,
            points As List(Of Vector3D),
            contour As List(Of BridgeDeckPlanPoint)) As List(Of StagedEntity)

        Dim clipped = BridgeDeckContourGeometry.ClipLineString(
            points.Select(Function(point) New BridgeDeckPlanPoint(point.X, point.Y)).ToList(),
            contour)
        Dim result As New List(Of StagedEntity)()
        For Each part In clipped
            If part.Count < 2 Then Continue For
            Dim polyline As New DwgPolyline3D()
            For Each point In part
                polyline.Add(New Vector3D(point.X, point.Y, InterpolatePolylineElevation(point, points)))
            Next
            ApplyPlanDefaultColor(polyline, element.Kind)
            result.Add(New StagedEntity(
                polyline,
                StructureElement.typeObject.bridgeDeckPlan,
                element.Id,
                element.Name,
                element.Kind))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Finds the original segment nearest to the point in plan, using a projection clamped to the
    ''' segment, and interpolates Z along it. Example: for segment (0,0,10)-(10,0,20) and point
    ''' (4,3), t is 0.4 and z is 14. The source list must not be empty.
    ''' </summary>
    Private Shared Function InterpolatePolylineElevation(point As BridgeDeckPlanPoint, source As List(Of Vector3D)) As Double
        Dim flat = New Vector2D(point.X, point.Y)
        Dim bestDistance = Double.MaxValue
        ' The fallback for a single point or for only zero-length segments.
        Dim z = source(0).Z
        For index As Integer = 0 To source.Count - 2
            Dim first = source(index)
            Dim second = source(index + 1)
            Dim delta = second.Pos - first.Pos
            Dim lengthSquared = delta.X * delta.X + delta.Y * delta.Y
            If lengthSquared <= 0.000000000001 Then Continue For
            Dim offset = flat - first.Pos
            Dim t = Math.Max(0.0, Math.Min(1.0, (offset.X * delta.X + offset.Y * delta.Y) / lengthSquared))
            Dim projected = first.Pos + delta * t
            Dim distance = (flat - projected).Length
            ' The strict comparison keeps the earlier segment when two are equally near.
            If distance < bestDistance Then
                bestDistance = distance
                z = first.Z + (second.Z - first.Z) * t
            End If
        Next
        Return z
    End Function

End Class
