' Splits a support surface's triangles into coplanar, convex sectors divided by crease
' constraints, then uses those sectors to give elevations to plan points that fall outside the
' surface. CreateExtensionFacetSectors floods across shared facet edges to form groups.
' PopulateExtensionFacetSectors rebuilds each group's boundary edges and crease half-planes. Any
' non-convex group is split into single triangles before the result is checked.
' ExtensionSurfacePoint first tries a support triangle at or near the point; otherwise
' FindExtensionSectorFacet picks the admitting sector with the nearest outer edge. Every result is
' stored in a shared dictionary keyed by plan position.
Option Strict On
Option Explicit On

Imports System.Runtime.CompilerServices
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dtm
Imports NetTopologySuite.Geometries
Imports NetTopologySuite.Index.Strtree

Partial Public NotInheritable Class BridgeDeckBuilder


    ''' <summary>
    ''' Grows groups breadth-first from seed triangles and adds a neighbour only if it is coplanar
    ''' with both the current triangle and the group's seed. That stops a chain of nearly flat
    ''' facets from drifting into one group across a gradual bend. Every triangle referenced by an
    ''' edge must be in triangles, or the neighbour lookups throw.
    ''' </summary>
    Private Shared Function CreateExtensionFacetSectors(
    triangles As IEnumerable(Of BeamTopTriangle),
    facetEdges As Dictionary(Of MeshEdgeKey, SupportFacetEdge),
    zoneName As String) As ExtensionFacetSectors

        ' Largest plan area comes first, with ties broken by sorted vertex coordinates, so seeding
        ' does not depend on the order of the input enumeration.
        Dim orderedTriangles = triangles.
        OrderBy(Function(triangle) triangle,
                Comparer(Of BeamTopTriangle).Create(AddressOf CompareExtensionTriangles)).
        ToList()
        ' A triangle's position in the ordered list becomes its group's SeedOrder and is later
        ' used to restore a stable group order after splitting.
        Dim seedOrders = New Dictionary(Of BeamTopTriangle, Integer)()
        Dim neighbors = New Dictionary(Of BeamTopTriangle, List(Of BeamTopTriangle))()

        For index = 0 To orderedTriangles.Count - 1
            seedOrders.Add(orderedTriangles(index), index)
            neighbors.Add(orderedTriangles(index), New List(Of BeamTopTriangle)())
        Next

        ' Only edges shared by exactly two triangles link neighbours; outer edges and edges with
        ' three or more triangles never join groups.
        For Each edge In facetEdges.Values
            If edge.Triangles.Count = 2 Then
                neighbors(edge.Triangles(0)).Add(edge.Triangles(1))
                neighbors(edge.Triangles(1)).Add(edge.Triangles(0))
            End If
        Next

        ' Sorting each neighbour list makes the flood order, and so group membership, independent
        ' of the dictionary's edge order.
        For Each facets In neighbors.Values
            facets.Sort(Comparer(Of BeamTopTriangle).Create(AddressOf CompareExtensionTriangles))
        Next

        Dim sectors = New ExtensionFacetSectors()
        Dim groupByTriangle = New Dictionary(Of BeamTopTriangle, ExtensionFacetGroup)()

        ' A triangle already absorbed by an earlier, larger seed is skipped, so each triangle
        ' belongs to exactly one group.
        For Each triangle In orderedTriangles
            If groupByTriangle.ContainsKey(triangle) Then
                Continue For
            End If

            Dim group = New ExtensionFacetGroup(triangle, seedOrders(triangle))
            sectors.Groups.Add(group)
            groupByTriangle.Add(triangle, group)

            Dim processed = New Queue(Of BeamTopTriangle)()
            processed.Enqueue(triangle)

            While processed.Count > 0
                Dim current = processed.Dequeue()

                For Each neighbor In neighbors(current)
                    If groupByTriangle.ContainsKey(neighbor) OrElse
                   Not FacetsAreCoplanar(current, neighbor) OrElse
                   Not FacetsAreCoplanar(triangle, neighbor) Then
                        Continue For
                    End If

                    groupByTriangle.Add(neighbor, group)
                    group.Triangles.Add(neighbor)
                    processed.Enqueue(neighbor)
                Next
            End While
        Next

        ' Boundary edges and crease constraints can only be built after every triangle has a
        ' group.
        PopulateExtensionFacetSectors(sectors, groupByTriangle, facetEdges)

        Dim nonConvexGroups = sectors.Groups.
        Where(Function(group) Not ExtensionFacetGroupIsConvex(group)).
        ToList()

        ' Each non-convex group is broken into one group per triangle, seeded in seed order. The
        ' group list is re-sorted and its edges and constraints are rebuilt, because the new
        ' groups create creases where there were none.
        If nonConvexGroups.Count > 0 Then
            For Each group In nonConvexGroups
                sectors.Groups.Remove(group)

                For Each triangle In group.Triangles.OrderBy(Function(item) seedOrders(item))
                    Dim splitGroup = New ExtensionFacetGroup(triangle, seedOrders(triangle))
                    groupByTriangle(triangle) = splitGroup
                    sectors.Groups.Add(splitGroup)
                Next
            Next

            sectors.Groups.Sort(Function(first, second) first.SeedOrder.CompareTo(second.SeedOrder))
            PopulateExtensionFacetSectors(sectors, groupByTriangle, facetEdges)
        End If

        ' After splitting, every group is tested again, and a group that still fails stops the
        ' build for this zone.
        If sectors.Groups.Any(Function(group) Not ExtensionFacetGroupIsConvex(group)) Then
            Throw New InvalidOperationException($"Сектор продолжения опорной поверхности зоны «{zoneName}» имеет невыпуклую границу излома.")
        End If

        Return sectors

    End Function

    Private Shared Sub PopulateExtensionFacetSectors(
    sectors As ExtensionFacetSectors,
    groups As Dictionary(Of BeamTopTriangle, ExtensionFacetGroup),
    facetEdges As Dictionary(Of MeshEdgeKey, SupportFacetEdge))

        ' HasCreases ends true only if some edge separates two different groups;
        ' FindExtensionSectorFacet uses it to choose its error message.
        sectors.HasCreases = False

        For Each group In sectors.Groups
            group.BoundaryEdges.Clear()
            group.Constraints.Clear()
        Next

        ' A one-triangle edge is an outer edge of its group. An edge inside a group adds nothing.
        ' An edge between two groups gives each side a constraint oriented toward its own
        ' triangle.
        For Each edge In facetEdges.Values
            If edge.Triangles.Count = 1 Then
                groups(edge.Triangles(0)).BoundaryEdges.Add(edge)
                Continue For
            ElseIf edge.Triangles.Count <> 2 Then
                Continue For
            End If

            Dim firstGroup = groups(edge.Triangles(0))
            Dim secondGroup = groups(edge.Triangles(1))

            If Object.ReferenceEquals(firstGroup, secondGroup) Then
                Continue For
            End If

            firstGroup.Constraints.Add(CreateExtensionFacetConstraint(edge, edge.Triangles(0)))
            secondGroup.Constraints.Add(CreateExtensionFacetConstraint(edge, edge.Triangles(1)))
            sectors.HasCreases = True
        Next

    End Sub

    ''' <summary>
    ''' A group passes when no vertex of its triangles lies more than the tolerance on the negative
    ''' side of any of its crease constraints. A group with no constraints always passes.
    ''' </summary>
    Private Shared Function ExtensionFacetGroupIsConvex(group As ExtensionFacetGroup) As Boolean

        For Each constraint In group.Constraints
            For Each triangle In group.Triangles
                For Each vertex In {triangle.A, triangle.B, triangle.C}
                    If constraint.SignedDistance(vertex.Pos) < -ExtensionSectorTolerance Then
                        Return False
                    End If
                Next
            Next
        Next

        Return True

    End Function

    ''' <summary>
    ''' Builds the plan line of a crease edge, plus a sign recording which side of that line the
    ''' owning triangle's third vertex is on.
    ''' </summary>
    Private Shared Function CreateExtensionFacetConstraint(
    edge As SupportFacetEdge,
    owner As BeamTopTriangle) As ExtensionFacetConstraint

        Dim firstKey = New MeshVertexKey(edge.First.X, edge.First.Y)
        Dim secondKey = New MeshVertexKey(edge.Second.X, edge.Second.Y)
        ' The apex is the vertex whose plan key matches neither edge end; First throws if there is
        ' none.
        Dim ownerApex = {owner.A, owner.B, owner.C}.First(Function(vertex) Not New MeshVertexKey(vertex.X, vertex.Y).Equals(firstKey) AndAlso
        Not New MeshVertexKey(vertex.X, vertex.Y).Equals(secondKey))
        Dim ownerSide = CrossProduct(edge.Second.Pos - edge.First.Pos, ownerApex.Pos - edge.First.Pos)

        ' Only an exactly zero cross product, an apex lying on the edge line, is rejected.
        If Math.Abs(ownerSide) <= 0.0 Then
            Throw New InvalidOperationException("Граница сектора продолжения опорной поверхности вырождена.")
        End If

        Return New ExtensionFacetConstraint(edge.First.Pos, edge.Second.Pos, If(ownerSide > 0.0, 1.0, -1.0))

    End Function

    ''' <summary>
    ''' Skips groups with no outer edges and groups whose constraints put the point beyond the
    ''' tolerance. Among the rest it takes the nearest outer edge and returns that edge's only
    ''' triangle.
    ''' </summary>
    Private Shared Function FindExtensionSectorFacet(
    position As Vector2D,
    sectors As ExtensionFacetSectors,
    zoneName As String) As BeamTopTriangle

        Dim nearestEdge As SupportFacetEdge = Nothing
        Dim nearestGroup As ExtensionFacetGroup = Nothing
        Dim nearestDistance As Double = Double.MaxValue

        For Each group In sectors.Groups
            If group.BoundaryEdges.Count = 0 OrElse
           group.Constraints.Any(Function(constraint) constraint.SignedDistance(position) < -ExtensionSectorTolerance) Then
                Continue For
            End If

            For Each edge In group.BoundaryEdges
                Dim distance = DistanceToExtensionEdge(position, edge)

                ' Distances within the tolerance count as equal, and CompareExtensionEdges decides
                ' between them. On the first candidate, MaxValue minus the tolerance is still
                ' MaxValue. An edge at MaxValue distance then wins only through the tie branch,
                ' because a missing current edge compares as -1.
                If distance < nearestDistance - ExtensionSectorTolerance OrElse
               (Math.Abs(distance - nearestDistance) <= ExtensionSectorTolerance AndAlso
                CompareExtensionEdges(edge, group, nearestEdge, nearestGroup) < 0) Then
                    nearestDistance = distance
                    nearestEdge = edge
                    nearestGroup = group
                End If
            Next
        Next

        If nearestEdge Is Nothing Then
            Throw New InvalidOperationException(
        If(sectors.HasCreases,
        $"Не удалось определить сектор излома для продолжения опорной поверхности зоны «{zoneName}».",
        $"Не удалось выбрать крайнюю грань опорной поверхности зоны «{zoneName}»."))
        End If

        Return nearestEdge.Triangles(0)

    End Function

    ''' <summary>
    ''' Projects the point onto the segment and clamps the parameter to [0, 1]. For edge (0,0)-(2,0)
    ''' and point (3,1), the ratio is 6/4 = 1.5, which clamps to 1, so the distance to (2,0) is
    ''' about 1.414.
    ''' </summary>
    Private Shared Function DistanceToExtensionEdge(
    position As Vector2D,
    edge As SupportFacetEdge) As Double

        Dim direction = edge.Second.Pos - edge.First.Pos
        Dim lengthSquared = direction.LengthSquared

        ' A zero-length edge returns MaxValue, so it is chosen only when no real edge is
        ' available.
        If lengthSquared <= 0.0 Then
            Return Double.MaxValue
        End If

        Dim ratio = DotProduct(position - edge.First.Pos, direction) / lengthSquared
        ratio = Math.Max(0.0, Math.Min(1.0, ratio))

        Return Math.Sqrt((position - (edge.First.Pos + direction * ratio)).LengthSquared)

    End Function

    ''' <summary>
    ''' Negating the absolute area sorts larger triangles first. Equal areas fall back to the
    ''' coordinates of each triangle's sorted vertices, so 0 means the same area and the same vertex
    ''' set.
    ''' </summary>
    Private Shared Function CompareExtensionTriangles(
    first As BeamTopTriangle,
    second As BeamTopTriangle) As Integer
        Dim areaComparison = (-Math.Abs(SignedArea(first.A.Pos, first.B.Pos, first.C.Pos))).CompareTo(
        -Math.Abs(SignedArea(second.A.Pos, second.B.Pos, second.C.Pos)))

        If areaComparison <> 0 Then
            Return areaComparison
        End If

        Dim firstVertices = OrderedExtensionVertices(first)
        Dim secondVertices = OrderedExtensionVertices(second)

        For index = 0 To 2
            Dim result = CompareExtensionPoints(firstVertices(index), secondVertices(index))

            If result <> 0 Then
                Return result
            End If
        Next

        Return 0
    End Function

    Private Shared Function OrderedExtensionVertices(
    triangle As BeamTopTriangle) As Vector3D()
        Dim vertices = New Vector3D() {triangle.A, triangle.B, triangle.C}

        Array.Sort(vertices,
               Comparer(Of Vector3D).Create(AddressOf CompareExtensionPoints))

        Return vertices
    End Function

    ''' <summary>
    ''' Compares exactly, first by X, then Y, then Z, with no tolerance.
    ''' </summary>
    Private Shared Function CompareExtensionPoints(
    first As Vector3D,
    second As Vector3D) As Integer
        Dim result = first.X.CompareTo(second.X)

        If result <> 0 Then
            Return result
        End If

        result = first.Y.CompareTo(second.Y)

        If result <> 0 Then
            Return result
        End If

        Return first.Z.CompareTo(second.Z)
    End Function

    ''' <summary>
    ''' Orders each edge's ends by plan position so that edge direction does not matter, compares
    ''' the ends pairwise, and finally prefers the group with the earlier seed.
    ''' </summary>
    Private Shared Function CompareExtensionEdges(
    firstEdge As SupportFacetEdge,
    firstGroup As ExtensionFacetGroup,
    secondEdge As SupportFacetEdge,
    secondGroup As ExtensionFacetGroup) As Integer

        If secondEdge Is Nothing Then
            Return -1
        End If

        Dim first = New Vector3D() {firstEdge.First, firstEdge.Second}
        Dim second = New Vector3D() {secondEdge.First, secondEdge.Second}

        If CompareExtensionPlanPoints(first(0), first(1)) > 0 Then
            Array.Reverse(first)
        End If

        If CompareExtensionPlanPoints(second(0), second(1)) > 0 Then
            Array.Reverse(second)
        End If

        For index = 0 To 1
            Dim result = CompareExtensionPlanPoints(first(index), second(index))

            If result <> 0 Then
                Return result
            End If
        Next

        Return firstGroup.SeedOrder.CompareTo(secondGroup.SeedOrder)

    End Function

    ''' <summary>
    ''' Ignores Z, so two edges with the same plan footprint compare equal here.
    ''' </summary>
    Private Shared Function CompareExtensionPlanPoints(
    first As Vector3D,
    second As Vector3D) As Integer

        Dim result = first.X.CompareTo(second.X)

        If result <> 0 Then
            Return result
        End If

        Return first.Y.CompareTo(second.Y)

    End Function

    ''' <summary>
    ''' A plan position already in canonical returns its stored point directly. Otherwise a triangle
    ''' that intersects the point is preferred, then the closest one within 1e-5. Only when neither
    ''' exists does the sector search decide the elevation.
    ''' </summary>
    Private Shared Function ExtensionSurfacePoint(
    coordinate As Coordinate,
    supportIndex As TriangleSTRtreeIndex,
    sectors As ExtensionFacetSectors,
    factory As GeometryFactory,
    canonical As Dictionary(Of MeshVertexKey, Vector3D),
    zoneName As String) As Vector3D

        Dim key = New MeshVertexKey(coordinate.X, coordinate.Y)
        Dim existingPoint As Vector3D

        If canonical.TryGetValue(key, existingPoint) Then
            Return existingPoint
        End If

        Const DistanceTolerance As Double = 0.00001
        Dim planePoint = New Vector2D(coordinate.X, coordinate.Y)
        Dim queryEnvelope = New Envelope(coordinate)
        queryEnvelope.ExpandBy(DistanceTolerance)
        Dim point = factory.CreatePoint(coordinate)
        Dim containingSupportTriangle = supportIndex.Query(queryEnvelope).
            FirstOrDefault(Function(candidate)
                               Dim supportPolygon = candidate.Polygon

                               Return supportPolygon.Intersects(point)
                           End Function)
        ' The second query and its distance ranking run only when no containing triangle was
        ' found.
        Dim nearestSupportTriangle = If(containingSupportTriangle, supportIndex.Query(queryEnvelope).
            Where(Function(candidate)
                      Dim candidatePolygon = candidate.Polygon

                      Return candidatePolygon.Distance(point) <= DistanceTolerance
                  End Function).
            OrderBy(Function(candidate)
                        Dim candidatePolygon = candidate.Polygon

                        Return candidatePolygon.Distance(point)
                    End Function).
            FirstOrDefault())

        If nearestSupportTriangle IsNot Nothing Then
            Return RegisterExtensionPoint(canonical,
                                          New Vector3D(planePoint,
                                                       InterpolateTriangleElevation(planePoint, nearestSupportTriangle.Triangle)),
                                          zoneName)
        End If

        Dim sectorTriangle = FindExtensionSectorFacet(planePoint, sectors, zoneName)

        Return RegisterExtensionPoint(
            canonical,
            New Vector3D(planePoint, InterpolateTriangleElevation(planePoint, sectorTriangle)),
            zoneName)

    End Function

    ''' <summary>
    ''' The first point stored for a plan position becomes the shared vertex. A later point whose Z
    ''' differs from it by more than 1e-5 throws, and one within that limit receives the stored
    ''' point.
    ''' </summary>
    Private Shared Function RegisterExtensionPoint(
    canonical As Dictionary(Of MeshVertexKey, Vector3D),
    point As Vector3D,
    zoneName As String) As Vector3D

        Dim key = New MeshVertexKey(point.X, point.Y)
        Dim existingPoint As Vector3D

        If canonical.TryGetValue(key, existingPoint) Then
            If Math.Abs(existingPoint.Z - point.Z) > 0.00001 Then
                Throw New InvalidOperationException($"Продолженные грани опорной поверхности зоны «{zoneName}» дают разные отметки в общей вершине.")
            End If

            Return existingPoint
        End If

        canonical.Add(key, point)

        Return point

    End Function


End Class
