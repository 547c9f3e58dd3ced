' Builds an immutable snapshot of one source element from its triangles, uniquely keyed finite
' parameters, topology description, an optional top-boundary contour and an optional beam axis,
' together with hashes derived from them. The full constructor copies and checks every input
' before assigning anything. Complete-BRep topology is checked against the mesh through a grid of
' tolerance-sized cells that merges nearby vertices and counts shared mesh edges. The boundary is
' put into one canonical order so that equal contours produce equal hashes. SourceRevision is
' built by chaining StableContractHash calls over geometry, parameters, topology, boundary and
' beam-axis revision.
Imports System.Collections.ObjectModel
Imports Topomatic.Crs

Namespace DrawingCore
Public NotInheritable Class SourceElementSnapshot
    ''' <summary>
    ''' Serves both as the edge length of a vertex grid cell and as the largest Euclidean distance
    ''' at which two points count as the same topology vertex.
    ''' </summary>
    Private Const TopologyEndpointTolerance As Double = 0.0000001
    ''' <summary>
    ''' Limit on distinct boundary vertices after the repeated closing point is dropped; raw input
    ''' may hold one more point.
    ''' </summary>
    Private Const MaximumTopBoundaryVertices As Integer = 10000

    ''' <summary>
    ''' Integer grid cell of a point, measured in tolerance steps from the mesh's minimum corner.
    ''' </summary>
    Private Structure TopologyVertexCellKey
        Implements IEquatable(Of TopologyVertexCellKey)

        Friend ReadOnly X As Long
        Friend ReadOnly Y As Long
        Friend ReadOnly Z As Long

        Friend Sub New(x As Long, y As Long, z As Long)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public Overloads Function Equals(other As TopologyVertexCellKey) As Boolean _
            Implements IEquatable(Of TopologyVertexCellKey).Equals
            Return X = other.X AndAlso Y = other.Y AndAlso Z = other.Z
        End Function

        Public Overrides Function Equals(value As Object) As Boolean
            Return TypeOf value Is TopologyVertexCellKey AndAlso Equals(DirectCast(value, TopologyVertexCellKey))
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' Each step widens to Long and reduces modulo Int32.MaxValue, so the products never
            ' overflow the checked Integer arithmetic of Visual Basic and the final CInt stays in
            ' range.
            Return CInt((CInt(((X.GetHashCode() * 397L) + Y.GetHashCode()) Mod 2147483647L) * 397L + Z.GetHashCode()) Mod 2147483647L)
        End Function
    End Structure

    ''' <summary>
    ''' Pairs a first-seen mesh point with the dense index that every vertex merged into it shares.
    ''' </summary>
    Private NotInheritable Class TopologyVertexReference
        Friend ReadOnly Point As ModelPoint3
        Friend ReadOnly Index As Integer

        Friend Sub New(point As ModelPoint3, index As Integer)
            Me.Point = point
            Me.Index = index
        End Sub
    End Class

    ''' <summary>
    ''' Unordered edge between two merged vertex indices; the constructor sorts them, so (5, 2) and
    ''' (2, 5) give the same key.
    ''' </summary>
    Private Structure TopologyMeshEdgeKey
        Implements IEquatable(Of TopologyMeshEdgeKey)

        Friend ReadOnly First As Integer
        Friend ReadOnly Second As Integer

        Friend Sub New(first As Integer, second As Integer)
            If first <= second Then
                Me.First = first
                Me.Second = second
            Else
                Me.First = second
                Me.Second = first
            End If
        End Sub

        Public Overloads Function Equals(other As TopologyMeshEdgeKey) As Boolean _
            Implements IEquatable(Of TopologyMeshEdgeKey).Equals
            Return First = other.First AndAlso Second = other.Second
        End Function

        Public Overrides Function Equals(value As Object) As Boolean
            Return TypeOf value Is TopologyMeshEdgeKey AndAlso Equals(DirectCast(value, TopologyMeshEdgeKey))
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' Indices come from a counter that starts at zero, so First * 397 + Second is
            ' non-negative and the modulo keeps it within Integer.
            Return CInt(((First * 397L + Second) Mod 2147483647L))
        End Function
    End Structure

    Private ReadOnly trianglesValue As ReadOnlyCollection(Of ModelTriangle)
    Private ReadOnly parametersValue As ReadOnlyDictionary(Of String, Double)
    ''' <summary>
    ''' Stays Nothing when no boundary was supplied, so TopBoundaryMask returns Nothing rather than
    ''' an empty list.
    ''' </summary>
    Private ReadOnly topBoundaryMaskValue As ReadOnlyCollection(Of ViewPoint2)

    Public Sub New(reference As SourceElementReference, triangles As IEnumerable(Of ModelTriangle), typedParameters As IDictionary(Of String, Double))
        ' Unknown topology with no edges is never checked against the mesh, and SourceRevision is
        ' then hashed without any topology data.
        Me.New(reference, triangles, typedParameters, New ModelTopologySnapshot(ModelTopologyKind.Unknown, Array.Empty(Of ModelTopologyEdge)(), Nothing), Nothing, Nothing)
    End Sub

    Public Sub New(reference As SourceElementReference, triangles As IEnumerable(Of ModelTriangle), typedParameters As IDictionary(Of String, Double), topology As ModelTopologySnapshot)
        Me.New(reference, triangles, typedParameters, topology, Nothing, Nothing)
    End Sub

    Public Sub New(reference As SourceElementReference,
                   triangles As IEnumerable(Of ModelTriangle),
                   typedParameters As IDictionary(Of String, Double),
                   topology As ModelTopologySnapshot,
                   topBoundaryMask As IEnumerable(Of ViewPoint2))
        Me.New(reference, triangles, typedParameters, topology, topBoundaryMask, Nothing)
    End Sub

    Public Sub New(reference As SourceElementReference,
                   triangles As IEnumerable(Of ModelTriangle),
                   typedParameters As IDictionary(Of String, Double),
                   topology As ModelTopologySnapshot,
                   topBoundaryMask As IEnumerable(Of ViewPoint2),
                   beamAxis As SourceBeamAxisSnapshot)
        ' Boundary mask and beam axis are optional; the other four inputs are required.
        If reference Is Nothing Then Throw New ArgumentNullException("reference")
        If triangles Is Nothing Then Throw New ArgumentNullException("triangles")
        If typedParameters Is Nothing Then Throw New ArgumentNullException("typedParameters")
        If topology Is Nothing Then Throw New ArgumentNullException("topology")
        ' The triangles are enumerated once into a private list, so the snapshot does not follow
        ' later changes to the caller's collection.
        Dim safeTriangles As New List(Of ModelTriangle)()
        For Each triangle In triangles
            If triangle Is Nothing Then Throw New ArgumentException("Коллекция содержит пустой треугольник.", "triangles")
            safeTriangles.Add(triangle)
        Next
        ' Ordinal comparison keeps keys that differ only in case apart; the duplicate check uses
        ' the key returned by RequiredText, not the raw key.
        Dim safeParameters As New Dictionary(Of String, Double)(StringComparer.Ordinal)
        For Each item In typedParameters
            Dim safeKey = ContractValidation.RequiredText(item.Key, "typedParameters")
            ContractValidation.Finite(item.Value, "typedParameters")
            If safeParameters.ContainsKey(safeKey) Then
                Throw New ArgumentException("Ключ параметра должен быть уникальным.", "typedParameters")
            End If
            safeParameters.Add(safeKey, item.Value)
        Next
        ' Only CompleteBrep topology must match the mesh; other kinds are stored without checking.
        If topology.Kind = ModelTopologyKind.CompleteBrep Then ValidateTopology(safeTriangles, topology)
        ' Canonicalized before any field is set, so an invalid contour throws before the object is
        ' partly filled.
        Dim safeBoundary = CanonicalTopBoundary(topBoundaryMask)
        _Reference = reference
        trianglesValue = New ReadOnlyCollection(Of ModelTriangle)(safeTriangles)
        parametersValue = New ReadOnlyDictionary(Of String, Double)(safeParameters)
        If safeBoundary IsNot Nothing Then topBoundaryMaskValue = New ReadOnlyCollection(Of ViewPoint2)(safeBoundary)
        _Topology = topology
        _BeamAxis = beamAxis
        ' Each later step hashes the previous revision, so the order geometry, parameters and
        ' topology, then boundary, then beam axis decides the final value.
        _GeometryHash = StableContractHash.Geometry(safeTriangles)
        If topology.Kind = ModelTopologyKind.Unknown Then
            _SourceRevision = StableContractHash.ElementContent(GeometryHash, safeParameters)
        Else
            _SourceRevision = StableContractHash.ElementContentWithTopology(GeometryHash, safeParameters, topology)
        End If
        If safeBoundary IsNot Nothing Then _SourceRevision = StableContractHash.ElementContentWithTopBoundary(SourceRevision, safeBoundary)
        If beamAxis IsNot Nothing Then _SourceRevision = StableContractHash.ElementContentWithBeamAxis(SourceRevision, beamAxis.Revision)
    End Sub

    Public ReadOnly Property Reference As SourceElementReference
    Public ReadOnly Property Triangles As IReadOnlyList(Of ModelTriangle)
        Get
            Return trianglesValue
        End Get
    End Property

    Public ReadOnly Property TypedParameters As IReadOnlyDictionary(Of String, Double)
        Get
            Return parametersValue
        End Get
    End Property

    Public ReadOnly Property Topology As ModelTopologySnapshot

    Public ReadOnly Property BeamAxis As SourceBeamAxisSnapshot

    Public ReadOnly Property TopBoundaryMask As IReadOnlyList(Of ViewPoint2)
        Get
            Return topBoundaryMaskValue
        End Get
    End Property

    Public ReadOnly Property GeometryHash As String
    Public ReadOnly Property SourceRevision As String

    ''' <summary>
    ''' Returns Nothing for no input. Otherwise it returns a closed, positive-area ring that starts
    ''' at its smallest point and ends with a copy of that point.
    ''' </summary>
    Private Shared Function CanonicalTopBoundary(source As IEnumerable(Of ViewPoint2)) As List(Of ViewPoint2)
        If source Is Nothing Then Return Nothing
        Dim points As New List(Of ViewPoint2)()
        Dim inputCount = 0
        For Each item In source
            inputCount += 1
            ' Counts raw points before duplicates are collapsed and allows one more than the limit
            ' for the closing point.
            If inputCount > MaximumTopBoundaryVertices + 1 Then
                Throw New ArgumentException("Контур верхней границы содержит слишком много входных вершин.", "source")
            End If
            If item Is Nothing Then Throw New ArgumentException("Контур верхней границы содержит пустую вершину.", "source")
            ContractValidation.Finite(item.U, "source")
            ContractValidation.Finite(item.V, "source")
            ' Coordinates are checked for finiteness, then stored with negative zero replaced by
            ' positive zero.
            Dim normalized = New ViewPoint2(NormalizeCoordinate(item.U), NormalizeCoordinate(item.V))
            ' Only consecutive exact duplicates are collapsed; for example
            ' (0,0),(1,0),(1,0),(1,1),(0,0) keeps four points.
            If points.Count = 0 OrElse Not SamePoint(points(points.Count - 1), normalized) Then points.Add(normalized)
        Next

        ' The first and last points must match exactly. The triangle (0,0),(1,0),(0,1),(0,0)
        ' passes with four points and has three left after the closing point is removed.
        If points.Count < 4 OrElse Not SamePoint(points(0), points(points.Count - 1)) Then
            Throw New ArgumentException("Контур верхней границы должен быть замкнут и содержать не менее трёх вершин.", "source")
        End If
        points.RemoveAt(points.Count - 1)
        If points.Count < 3 OrElse points.Count > MaximumTopBoundaryVertices Then
            Throw New ArgumentException("Контур верхней границы должен содержать от трёх до 10000 вершин.", "source")
        End If

        ' Coordinates are shifted so the first vertex sits at the origin, which keeps
        ' NetTopologySuite's validity and area tests on small values. The ring is closed with
        ' (0,0), which is that vertex after the shift.
        Dim anchor = points(0)
        ' In Visual Basic the bound is the upper index, so the array holds points.Count + 1
        ' coordinates, the last one being the closing point.
        Dim shell(points.Count) As NetTopologySuite.Geometries.Coordinate
        For index = 0 To points.Count - 1
            shell(index) = New NetTopologySuite.Geometries.Coordinate(points(index).U - anchor.U, points(index).V - anchor.V)
        Next
        shell(points.Count) = New NetTopologySuite.Geometries.Coordinate(0.0, 0.0)
        Dim polygon As NetTopologySuite.Geometries.Polygon
        ' NetTopologySuite throws for a ring that is too short or not closed. That error is
        ' rethrown as an ArgumentException about the contour, with the original as the inner
        ' exception.
        Try
            Dim geometryFactory = New NetTopologySuite.Geometries.GeometryFactory()
            polygon = geometryFactory.CreatePolygon(geometryFactory.CreateLinearRing(shell))
        Catch ex As Exception
            Throw New ArgumentException("Контур верхней границы геометрически некорректен.", "source", ex)
        End Try
        ' IsValid rejects self-intersecting rings, and the area test rejects collinear contours
        ' that are valid but have no interior.
        If polygon.IsEmpty OrElse Not polygon.IsValid OrElse polygon.Area <= 0.0 Then
            Throw New ArgumentException("Контур верхней границы самопересекается или имеет нулевую площадь.", "source")
        End If
        ' With U to the right and V upward, a positive shoelace area means counterclockwise order,
        ' so every contour ends up in that orientation.
        If SignedArea(points, anchor) < 0.0 Then points.Reverse()

        ' Finds the lexicographically smallest vertex (U first, then V) as the start point. The
        ' strict comparison keeps the first one found on a tie.
        Dim minimumIndex = 0
        For index = 1 To points.Count - 1
            If CompareTopBoundaryPoints(points(index), points(minimumIndex)) < 0 Then minimumIndex = index
        Next
        ' Copies the ring starting at the minimum vertex and appends a copy of the start, so the
        ' result has one more entry than the distinct vertices.
        Dim rotated As New List(Of ViewPoint2)(points.Count + 1)
        For index = 0 To points.Count - 1
            Dim sourcePoint = points((minimumIndex + index) Mod points.Count)
            rotated.Add(New ViewPoint2(sourcePoint.U, sourcePoint.V))
        Next
        rotated.Add(New ViewPoint2(rotated(0).U, rotated(0).V))
        Return rotated
    End Function

    ''' <summary>
    ''' Shoelace formula on coordinates shifted by the anchor. For (0,0),(1,0),(1,1),(0,1) the terms
    ''' add to 2, giving an area of 1.
    ''' </summary>
    Private Shared Function SignedArea(points As IList(Of ViewPoint2), anchor As ViewPoint2) As Double
        Dim result As Double = 0.0
        For index = 0 To points.Count - 1
            Dim nextIndex = (index + 1) Mod points.Count
            Dim firstX = points(index).U - anchor.U
            Dim firstY = points(index).V - anchor.V
            Dim secondX = points(nextIndex).U - anchor.U
            Dim secondY = points(nextIndex).V - anchor.V
            result += firstX * secondY - secondX * firstY
        Next
        Return result * 0.5
    End Function

    ''' <summary>
    ''' Exact comparison with no tolerance; boundary points that are nearly equal stay distinct.
    ''' </summary>
    Private Shared Function SamePoint(first As ViewPoint2, second As ViewPoint2) As Boolean
        Return first.U = second.U AndAlso first.V = second.V
    End Function

    ''' <summary>
    ''' Orders by U, then by V, giving a total order to choose the start vertex.
    ''' </summary>
    Private Shared Function CompareTopBoundaryPoints(first As ViewPoint2, second As ViewPoint2) As Integer
        Dim compareU = first.U.CompareTo(second.U)
        If compareU <> 0 Then Return compareU
        Return first.V.CompareTo(second.V)
    End Function

    ''' <summary>
    ''' Negative zero equals 0.0 under =, so it is replaced by positive zero and the stored contour
    ''' never depends on the sign of zero.
    ''' </summary>
    Private Shared Function NormalizeCoordinate(value As Double) As Double
        If value = 0.0 Then Return 0.0
        Return value
    End Function

    ''' <summary>
    ''' Throws ArgumentException if a BRep edge endpoint matches no mesh vertex within tolerance. It
    ''' also throws if an interior edge does not join two merged mesh vertices along a mesh edge
    ''' used by at least two triangles.
    ''' </summary>
    Private Shared Sub ValidateTopology(triangles As IEnumerable(Of ModelTriangle), topology As ModelTopologySnapshot)
        Dim vertices = New List(Of ModelPoint3)()
        For Each triangle In triangles
            vertices.Add(triangle.A)
            vertices.Add(triangle.B)
            vertices.Add(triangle.C)
        Next
        ' With no edges of either kind there is nothing to match, so even an empty mesh is
        ' accepted.
        If topology.Edges.Count = 0 AndAlso topology.InteriorEdges.Count = 0 Then
            Return
        End If
        If vertices.Count = 0 Then Throw New ArgumentException("Ребра BRep не соответствуют пустой треугольной сетке.", "topology")

        ' Mesh vertices sit at or above this minimum corner, so their cell coordinates are
        ' non-negative. Edge endpoints below it simply get negative cells.
        Dim originX = vertices.Min(Function(point) point.X)
        Dim originY = vertices.Min(Function(point) point.Y)
        Dim originZ = vertices.Min(Function(point) point.Z)
        Dim endpointCells = New Dictionary(Of TopologyVertexCellKey, List(Of TopologyVertexReference))()
        ' Merged indices per triangle corner and edge counts are built only when there are
        ' interior edges to check.
        Dim buildInteriorConnectivity = topology.InteriorEdges.Count <> 0
        Dim meshVertexIndices = If(buildInteriorConnectivity,
                                   New List(Of Integer)(vertices.Count),
                                   Nothing)
        Dim nextVertexIndex As Integer
        ' Vertices within tolerance of an earlier one receive its index, so meshVertexIndices
        ' holds three merged indices per triangle in triangle order.
        For Each vertex In vertices
            Dim vertexIndex = AddTopologyVertex(vertex,
                                                originX,
                                                originY,
                                                originZ,
                                                endpointCells,
                                                nextVertexIndex)
            If buildInteriorConnectivity Then meshVertexIndices.Add(vertexIndex)
        Next

        Dim meshAdjacency As Dictionary(Of TopologyMeshEdgeKey, Integer) = Nothing
        If buildInteriorConnectivity Then
            meshAdjacency = New Dictionary(Of TopologyMeshEdgeKey, Integer)()
            ' Counts each triangle's three sides under unordered keys; a side shared by two
            ' triangles reaches 2, and a side used by only one stays at 1.
            For triangleOffset = 0 To meshVertexIndices.Count - 3 Step 3
                AddTopologyAdjacency(meshAdjacency,
                                     meshVertexIndices(triangleOffset),
                                     meshVertexIndices(triangleOffset + 1))
                AddTopologyAdjacency(meshAdjacency,
                                     meshVertexIndices(triangleOffset + 1),
                                     meshVertexIndices(triangleOffset + 2))
                AddTopologyAdjacency(meshAdjacency,
                                     meshVertexIndices(triangleOffset + 2),
                                     meshVertexIndices(triangleOffset))
            Next
        End If

        ' Ordinary BRep edges need only both endpoints to exist among the mesh vertices.
        For Each edge In topology.Edges
            If FindTopologyVertex(edge.A, originX, originY, originZ, endpointCells) < 0 OrElse
               FindTopologyVertex(edge.B, originX, originY, originZ, endpointCells) < 0 Then
                Throw New ArgumentException("Ребро BRep не соответствует вершинам треугольной сетки.", "topology")
            End If
        Next
        ' meshAdjacency is set here because this loop runs only when InteriorEdges is not empty.
        For Each edge In topology.InteriorEdges
            Dim firstIndex = FindTopologyVertex(edge.A, originX, originY, originZ, endpointCells)
            Dim secondIndex = FindTopologyVertex(edge.B, originX, originY, originZ, endpointCells)
            Dim arity As Integer
            ' An interior edge must join two distinct mesh corners along a side shared by at least
            ' two triangles. An endpoint with no match or a side with a count of 1 fails.
            If firstIndex < 0 OrElse
               secondIndex < 0 OrElse
               Not meshAdjacency.TryGetValue(New TopologyMeshEdgeKey(firstIndex, secondIndex), arity) OrElse
               arity < 2 Then
                Throw New ArgumentException("Внутреннее ребро грани не соответствует смежным треугольникам сетки.", "topology")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Looks for a match first, so the first point stored keeps its index and near-duplicates reuse
    ''' it. The ByRef counter hands out dense indices 0, 1, 2 and so on.
    ''' </summary>
    Private Shared Function AddTopologyVertex(point As ModelPoint3,
                                             originX As Double,
                                             originY As Double,
                                             originZ As Double,
                                             cells As IDictionary(Of TopologyVertexCellKey, List(Of TopologyVertexReference)),
                                             ByRef nextVertexIndex As Integer) As Integer
        Dim existingIndex = FindTopologyVertex(point, originX, originY, originZ, cells)
        If existingIndex >= 0 Then Return existingIndex

        Dim key = New TopologyVertexCellKey(TopologyCell(point.X, originX),
                                            TopologyCell(point.Y, originY),
                                            TopologyCell(point.Z, originZ))
        Dim bucket As List(Of TopologyVertexReference) = Nothing
        If Not cells.TryGetValue(key, bucket) Then
            bucket = New List(Of TopologyVertexReference)()
            cells.Add(key, bucket)
        End If
        Dim vertexIndex = nextVertexIndex
        nextVertexIndex += 1
        bucket.Add(New TopologyVertexReference(point, vertexIndex))
        Return vertexIndex
    End Function

    ''' <summary>
    ''' Because the cell size equals the tolerance, a point within tolerance lies at most one cell
    ''' away on each axis, so the 27 surrounding cells cover every candidate. Returns the first
    ''' match found in scan order, or -1 if there is none.
    ''' </summary>
    Private Shared Function FindTopologyVertex(point As ModelPoint3,
                                              originX As Double,
                                              originY As Double,
                                              originZ As Double,
                                              cells As IDictionary(Of TopologyVertexCellKey, List(Of TopologyVertexReference))) As Integer
        Dim baseKey = New TopologyVertexCellKey(TopologyCell(point.X, originX),
                                                TopologyCell(point.Y, originY),
                                                TopologyCell(point.Z, originZ))
        ' Comparing squared distances avoids a square root for each candidate.
        Dim squaredTolerance = TopologyEndpointTolerance * TopologyEndpointTolerance
        For deltaX = -1L To 1L
            For deltaY = -1L To 1L
                For deltaZ = -1L To 1L
                    Dim bucket As List(Of TopologyVertexReference) = Nothing
                    If Not cells.TryGetValue(New TopologyVertexCellKey(baseKey.X + deltaX,
                                                                      baseKey.Y + deltaY,
                                                                      baseKey.Z + deltaZ),
                                             bucket) Then
                        Continue For
                    End If
                    For Each reference As TopologyVertexReference In bucket
                        Dim dx = point.X - reference.Point.X
                        Dim dy = point.Y - reference.Point.Y
                        Dim dz = point.Z - reference.Point.Z
                        If dx * dx + dy * dy + dz * dz <= squaredTolerance Then Return reference.Index
                    Next
                Next
            Next
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Increments the count for the unordered side; on a miss TryGetValue leaves current at 0, so
    ''' the first use stores 1.
    ''' </summary>
    Private Shared Sub AddTopologyAdjacency(adjacency As IDictionary(Of TopologyMeshEdgeKey, Integer),
                                            first As Integer,
                                            second As Integer)
        Dim key = New TopologyMeshEdgeKey(first, second)
        Dim current As Integer
        adjacency.TryGetValue(key, current)
        adjacency(key) = current + 1
    End Sub

    ''' <summary>
    ''' Floor rounds toward negative infinity, so offsets just below the origin go to cell -1
    ''' instead of joining cell 0; an offset of 2.5e-7 gives cell 2.
    ''' </summary>
    Private Shared Function TopologyCell(value As Double, origin As Double) As Long
        Return CLng(Math.Floor((value - origin) / TopologyEndpointTolerance))
    End Function
End Class
End Namespace
