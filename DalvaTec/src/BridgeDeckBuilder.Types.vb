' Holds the private helper types that BridgeDeckBuilder's geometric steps use: hashable keys, mesh
' and boundary records, and small value holders. SurfacePointKey compares exact Double bit
' patterns. Most other vertex keys pass their coordinates through QuantizeCoordinate, so values
' that quantize alike share a key. The two-vertex edge keys built from vertex keys treat an edge
' and its reverse as equal and hash symmetrically. BeamTopConnectorClipContext keeps state across
' calls: its constructor unions the given triangles into an occupied plan region in origin-shifted
' coordinates, and each Add keeps only the part of a seed outside that region before growing it.
' SurfaceStyleSnapshot copies a surface's display style so the style can be written back later.
Imports Topomatic.Cad.Foundation
Imports Topomatic.Cad.Foundation.Brep
Imports Topomatic.Dwg.Entities

Partial Public NotInheritable Class BridgeDeckBuilder

#Region "3D validation keys and meshes"

    Partial Private Structure SurfacePointKey
        Implements System.IEquatable(Of SurfacePointKey)

        ''' <summary>
        ''' Stores each coordinate's raw IEEE 754 bit pattern, so two points match only when their
        ''' Doubles are bit-identical. No tolerance applies, and 0.0 and -0.0 give different keys.
        ''' </summary>
        Public Sub New(point As Vector3D)
            x = BitConverter.DoubleToInt64Bits(point.X)
            y = BitConverter.DoubleToInt64Bits(point.Y)
            z = BitConverter.DoubleToInt64Bits(point.Z)
        End Sub

        Public Overloads Function Equals(other As SurfacePointKey) As Boolean _
            Implements System.IEquatable(Of SurfacePointKey).Equals

            Return x = other.x AndAlso y = other.y AndAlso z = other.z
        End Function

        ''' <summary>
        ''' A boxed value of another type, or Nothing, returns False; a boxed SurfacePointKey goes
        ''' to the typed overload.
        ''' </summary>
        Public Overloads Overrides Function Equals(value As Object) As Boolean
            Return TypeOf value Is SurfacePointKey AndAlso Equals(CType(value, SurfacePointKey))
        End Function

        ''' <summary>
        ''' XOR of the three bit-pattern hashes gives equal keys equal hashes, which Dictionary and
        ''' HashSet need. Keys whose coordinates are swapped can share a hash, and Equals still
        ''' tells them apart.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return x.GetHashCode() Xor y.GetHashCode() Xor z.GetHashCode()
        End Function

    End Structure

    Private Structure SurfaceTriangleKey
        Implements IEquatable(Of SurfaceTriangleKey)

        ''' <summary>
        ''' Keys the three points in the order OrderedExtensionVertices returns them. Equals
        ''' compares slot by slot, so two triangles match only if that order puts the same bit-exact
        ''' point in each slot for both.
        ''' </summary>
        Public Sub New(triangle As BeamTopTriangle)
            Dim points = OrderedExtensionVertices(triangle)
            first = New SurfacePointKey(points(0))
            second = New SurfacePointKey(points(1))
            third = New SurfacePointKey(points(2))
        End Sub

        Public Overloads Function Equals(other As SurfaceTriangleKey) As Boolean _
            Implements IEquatable(Of SurfaceTriangleKey).Equals

            Return first.Equals(other.first) AndAlso
                   second.Equals(other.second) AndAlso
                   third.Equals(other.third)
        End Function

        Public Overloads Overrides Function Equals(value As Object) As Boolean
            Return TypeOf value Is SurfaceTriangleKey AndAlso
                   Equals(CType(value, SurfaceTriangleKey))
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return first.GetHashCode() Xor second.GetHashCode() Xor third.GetHashCode()
        End Function

        Private ReadOnly first As SurfacePointKey
        Private ReadOnly second As SurfacePointKey
        Private ReadOnly third As SurfacePointKey
    End Structure

    Private Structure MeshVertexKey
        Implements IEquatable(Of MeshVertexKey)

        ''' <summary>
        ''' Only plan X and Y are quantized and no elevation is stored, so points at one plan
        ''' position but different heights share a key. Values that QuantizeCoordinate maps to the
        ''' same Long compare equal.
        ''' </summary>
        Public Sub New(x As Double, y As Double)
            Me.x = QuantizeCoordinate(x)
            Me.y = QuantizeCoordinate(y)
        End Sub

        Public Overloads Function Equals(other As MeshVertexKey) As Boolean _
            Implements IEquatable(Of MeshVertexKey).Equals

            Return x = other.x AndAlso y = other.y
        End Function

        Public Overloads Overrides Function Equals(value As Object) As Boolean
            Return TypeOf value Is MeshVertexKey AndAlso Equals(CType(value, MeshVertexKey))
        End Function

        ''' <summary>
        ''' Two quantized Longs combined by XOR; equal keys always hash alike.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return x.GetHashCode() Xor y.GetHashCode()
        End Function

        Private ReadOnly x As Long
        Private ReadOnly y As Long
    End Structure

#End Region

#Region "Structural BRep preparation"

    Private Structure SolidVertexKey
        Implements IEquatable(Of SolidVertexKey)

        ''' <summary>
        ''' Unlike SurfacePointKey, coordinates go through QuantizeCoordinate, so positions that
        ''' quantize to the same three Longs count as one solid vertex.
        ''' </summary>
        Public Sub New(position As Vector3D)
            Me.x = QuantizeCoordinate(position.X)
            Me.y = QuantizeCoordinate(position.Y)
            Me.z = QuantizeCoordinate(position.Z)
        End Sub

        Public Overloads Function Equals(other As SolidVertexKey) As Boolean _
            Implements IEquatable(Of SolidVertexKey).Equals

            Return x = other.x AndAlso y = other.y AndAlso z = other.z
        End Function

        Public Overloads Overrides Function Equals(value As Object) As Boolean
            Return TypeOf value Is SolidVertexKey AndAlso Equals(CType(value, SolidVertexKey))
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return x.GetHashCode() Xor y.GetHashCode() Xor z.GetHashCode()
        End Function

        Private ReadOnly x As Long
        Private ReadOnly y As Long
        Private ReadOnly z As Long
    End Structure

    ''' <summary>
    ''' Ties a BRep vertex to the integer Id that IndexedSolidEdgeKey uses, and keeps the position
    ''' it was built from.
    ''' </summary>
    Private NotInheritable Class IndexedSolidVertex
        Public Sub New(id As Integer, vertex As Vertex, position As Vector3D)
            Me.Id = id
            Me.Vertex = vertex
            Me.Position = position
        End Sub

        Public ReadOnly Id As Integer
        Public ReadOnly Vertex As Vertex
        Public ReadOnly Position As Vector3D
    End Class

    Private Structure IndexedSolidEdgeKey
        Implements IEquatable(Of IndexedSolidEdgeKey)

        ''' <summary>
        ''' Stores the smaller id first, so an edge keys the same whichever end is given first:
        ''' New(5, 2) and New(2, 5) both hold first = 2 and second = 5. Equal ids fill both fields
        ''' with the same value.
        ''' </summary>
        Public Sub New(first As Integer, second As Integer)
            If first < second Then
                Me.first = first
                Me.second = second
            Else
                Me.first = second
                Me.second = first
            End If
        End Sub

        Public Overloads Function Equals(other As IndexedSolidEdgeKey) As Boolean _
            Implements IEquatable(Of IndexedSolidEdgeKey).Equals

            Return first = other.first AndAlso second = other.second
        End Function

        Public Overloads Overrides Function Equals(value As Object) As Boolean
            Return TypeOf value Is IndexedSolidEdgeKey AndAlso Equals(CType(value, IndexedSolidEdgeKey))
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' Fields are already ordered, so a plain XOR is enough for both directions to hash
            ' alike.
            Return first.GetHashCode() Xor second.GetHashCode()
        End Function

        Private ReadOnly first As Integer
        Private ReadOnly second As Integer
    End Structure

#End Region

#Region "Extension facet sector detection"

    Private Structure MeshEdgeKey
        Implements IEquatable(Of MeshEdgeKey)

        ''' <summary>
        ''' Endpoints are kept in the order given; direction is ignored only by Equals.
        ''' </summary>
        Public Sub New(first As MeshVertexKey, second As MeshVertexKey)
            Me.first = first
            Me.second = second
        End Sub

        Public Overloads Function Equals(other As MeshEdgeKey) As Boolean _
            Implements IEquatable(Of MeshEdgeKey).Equals

            ' An edge walked from A to B equals the same edge walked from B to A, so one key
            ' covers both directions.
            Return (first.Equals(other.first) AndAlso second.Equals(other.second)) _
                OrElse (first.Equals(other.second) AndAlso second.Equals(other.first))
        End Function

        Public Overloads Overrides Function Equals(value As Object) As Boolean
            Return TypeOf value Is MeshEdgeKey AndAlso Equals(CType(value, MeshEdgeKey))
        End Function

        ''' <summary>
        ''' XOR is symmetric, so the reversed edge gets the same hash. A hash that depended on order
        ''' would break the direction-free Equals in hashed collections.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return first.GetHashCode() Xor second.GetHashCode()
        End Function

        Private ReadOnly first As MeshVertexKey
        Private ReadOnly second As MeshVertexKey
    End Structure

    ''' <summary>
    ''' A segment with its two endpoints and the triangles attached to it; Triangles starts empty
    ''' and is filled by callers.
    ''' </summary>
    Private NotInheritable Class SupportFacetEdge
        Public Sub New(first As Vector3D, second As Vector3D)
            Me.First = first
            Me.Second = second
        End Sub

        Public ReadOnly First As Vector3D
        Public ReadOnly Second As Vector3D
        Public ReadOnly Triangles As New List(Of BeamTopTriangle)
    End Class

    ''' <summary>
    ''' Groups starts empty and HasCreases starts as False; both are set from outside.
    ''' </summary>
    Private NotInheritable Class ExtensionFacetSectors
        Public ReadOnly Groups As New List(Of ExtensionFacetGroup)

        Public Property HasCreases As Boolean
    End Class

    Private NotInheritable Class ExtensionFacetGroup
        ''' <summary>
        ''' The seed triangle becomes the first element of Triangles, and SeedOrder keeps the number
        ''' passed in. BoundaryEdges and Constraints start empty.
        ''' </summary>
        Public Sub New(seed As BeamTopTriangle, seedOrder As Integer)
            Me.SeedOrder = seedOrder
            Triangles.Add(seed)
        End Sub

        Public ReadOnly SeedOrder As Integer
        Public ReadOnly Triangles As New List(Of BeamTopTriangle)
        Public ReadOnly BoundaryEdges As New List(Of SupportFacetEdge)
        Public ReadOnly Constraints As New List(Of ExtensionFacetConstraint)
    End Class

    Private NotInheritable Class ExtensionFacetConstraint
        ''' <summary>
        ''' Stores the start point and the direction from first to second, and computes the length
        ''' once, so SignedDistance takes no square root per call.
        ''' </summary>
        Public Sub New(first As Vector2D, second As Vector2D, side As Double)
            Me.First = first
            Dim direction = second - first
            length = Math.Sqrt(direction.LengthSquared)
            Me.Direction = direction
            Me.Side = side
        End Sub

        ''' <summary>
        ''' Divides CrossProduct of the direction and the point's offset from First by the segment
        ''' length, then multiplies by Side. The sign of Side picks which side of the line counts as
        ''' positive, and its magnitude scales the result. If first and second coincide, length is
        ''' zero and the Double division yields infinity or NaN rather than throwing.
        ''' </summary>
        Public Function SignedDistance(point As Vector2D) As Double
            Return Side * CrossProduct(Direction, point - First) / length
        End Function

        Private ReadOnly First As Vector2D
        Private ReadOnly Direction As Vector2D
        Private ReadOnly Side As Double
        Private ReadOnly length As Double
    End Class

    Private NotInheritable Class MeshBoundaryEdge
        ''' <summary>
        ''' Count starts at 1, counting the sighting that created the record.
        ''' </summary>
        Public Sub New(first As Vector3D, second As Vector3D)
            Me.First = first
            Me.Second = second
            Count = 1
        End Sub

        Public ReadOnly First As Vector3D
        Public ReadOnly Second As Vector3D
        Public Property Count As Integer
    End Class

#End Region

#Region "Longitudinal section leveling"

    Private Structure LevelingVertexKey
        Implements IEquatable(Of LevelingVertexKey)

        ''' <summary>
        ''' Plan position and both elevations are quantized. Two vertices share a key only when X,
        ''' Y, top and bottom all quantize to the same Longs, so one plan point with a different top
        ''' or bottom gives a distinct key.
        ''' </summary>
        Public Sub New(position As Vector2D, topElevation As Double, bottomElevation As Double)
            x = QuantizeCoordinate(position.X)
            y = QuantizeCoordinate(position.Y)
            top = QuantizeCoordinate(topElevation)
            bottom = QuantizeCoordinate(bottomElevation)
        End Sub

        Public Overloads Function Equals(other As LevelingVertexKey) As Boolean _
            Implements IEquatable(Of LevelingVertexKey).Equals

            Return x = other.x AndAlso y = other.y AndAlso top = other.top AndAlso bottom = other.bottom
        End Function

        Public Overloads Overrides Function Equals(value As Object) As Boolean
            Return TypeOf value Is LevelingVertexKey AndAlso Equals(CType(value, LevelingVertexKey))
        End Function

        ''' <summary>
        ''' XOR of the four quantized components; equal keys always hash alike.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return x.GetHashCode() Xor y.GetHashCode() Xor top.GetHashCode() Xor bottom.GetHashCode()
        End Function

        Private ReadOnly x As Long
        Private ReadOnly y As Long
        Private ReadOnly top As Long
        Private ReadOnly bottom As Long
    End Structure

    Private Structure LevelingEdgeKey
        Implements IEquatable(Of LevelingEdgeKey)

        Public Sub New(first As LevelingVertexKey, second As LevelingVertexKey)
            Me.first = first
            Me.second = second
        End Sub

        Public Overloads Function Equals(other As LevelingEdgeKey) As Boolean _
            Implements IEquatable(Of LevelingEdgeKey).Equals

            ' As with MeshEdgeKey, either direction matches. The XOR hash below is symmetric,
            ' which keeps hashing consistent with this Equals.
            Return (first.Equals(other.first) AndAlso second.Equals(other.second)) _
                OrElse (first.Equals(other.second) AndAlso second.Equals(other.first))
        End Function

        Public Overloads Overrides Function Equals(value As Object) As Boolean
            Return TypeOf value Is LevelingEdgeKey AndAlso Equals(CType(value, LevelingEdgeKey))
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return first.GetHashCode() Xor second.GetHashCode()
        End Function

        Private ReadOnly first As LevelingVertexKey
        Private ReadOnly second As LevelingVertexKey
    End Structure

    Private NotInheritable Class LevelingVertex
        ''' <summary>
        ''' Key, Top and Bottom are passed separately, and nothing here checks that Key was built
        ''' from Top and Bottom.
        ''' </summary>
        Public Sub New(key As LevelingVertexKey, top As Vector3D, bottom As Vector3D)
            Me.Key = key
            Me.Top = top
            Me.Bottom = bottom
        End Sub

        Public ReadOnly Key As LevelingVertexKey
        Public ReadOnly Top As Vector3D
        Public ReadOnly Bottom As Vector3D
    End Class

    Private NotInheritable Class LevelingFace
        Public Sub New(first As LevelingVertex, second As LevelingVertex, third As LevelingVertex)
            Me.First = first
            Me.Second = second
            Me.Third = third
            ' Center is the mean of all six points, three top and three bottom. With tops at Z 10
            ' and bottoms at Z 4, Center.Z is (3·10 + 3·4) / 6 = 7.
            Center = New Vector3D(
                (first.Top.X + second.Top.X + third.Top.X +
                 first.Bottom.X + second.Bottom.X + third.Bottom.X) / 6.0,
                (first.Top.Y + second.Top.Y + third.Top.Y +
                 first.Bottom.Y + second.Bottom.Y + third.Bottom.Y) / 6.0,
                (first.Top.Z + second.Top.Z + third.Top.Z +
                 first.Bottom.Z + second.Bottom.Z + third.Bottom.Z) / 6.0)
        End Sub

        Public ReadOnly First As LevelingVertex
        Public ReadOnly Second As LevelingVertex
        Public ReadOnly Third As LevelingVertex
        Public ReadOnly Center As Vector3D
    End Class

    Private NotInheritable Class LevelingBoundaryEdge
        ''' <summary>
        ''' Count starts at 1 for the face that first produced the edge; center is stored as given
        ''' and not recomputed from the vertices.
        ''' </summary>
        Public Sub New(first As LevelingVertex, second As LevelingVertex, center As Vector3D)
            Me.First = first
            Me.Second = second
            Me.Center = center
            Count = 1
        End Sub

        Public ReadOnly First As LevelingVertex
        Public ReadOnly Second As LevelingVertex
        Public ReadOnly Center As Vector3D
        Public Property Count As Integer
    End Class

#End Region

#Region "Extension surface smoothing"

    ''' <summary>
    ''' Record of one contour by span and row; Points holds the array reference passed in, not a
    ''' copy.
    ''' </summary>
    Private NotInheritable Class BeamTopContour
        Public Sub New(
        span As Integer,
        row As Integer,
        points As Vector3D())

            Me.Span = span
            Me.Row = row
            Me.Points = points
        End Sub

        Public ReadOnly Span As Integer
        Public ReadOnly Row As Integer
        Public ReadOnly Points As Vector3D()
    End Class

    Private NotInheritable Class BeamTopSurfaceContour
        ''' <summary>
        ''' The four side and border lists are kept as the references passed in, so changes made
        ''' through those references show up here.
        ''' </summary>
        Public Sub New(
        span As Integer,
        row As Integer,
        firstSide As IList(Of BeamTopSidePoint),
        secondSide As IList(Of BeamTopSidePoint),
        startBorder As IList(Of Vector3D),
        endBorder As IList(Of Vector3D))

            Me.Span = span
            Me.Row = row
            Me.FirstSide = firstSide
            Me.SecondSide = secondSide
            Me.StartBorder = startBorder
            Me.EndBorder = endBorder
        End Sub

        Public ReadOnly Span As Integer
        Public ReadOnly Row As Integer
        Public ReadOnly FirstSide As IList(Of BeamTopSidePoint)
        Public ReadOnly SecondSide As IList(Of BeamTopSidePoint)
        Public ReadOnly StartBorder As IList(Of Vector3D)
        Public ReadOnly EndBorder As IList(Of Vector3D)
    End Class

    ''' <summary>
    ''' A point paired with its station value, both stored as given.
    ''' </summary>
    Private NotInheritable Class BeamTopSidePoint
        Public Sub New(station As Double, point As Vector3D)
            Me.Station = station
            Me.Point = point
        End Sub

        Public ReadOnly Station As Double
        Public ReadOnly Point As Vector3D
    End Class

    ''' <summary>
    ''' A point with its station and offset, stored as given with no check that they agree with the
    ''' point.
    ''' </summary>
    Private NotInheritable Class CustomBeamTopVertex
        Public Sub New(station As Double, offset As Double, point As Vector3D)
            Me.Station = station
            Me.Offset = offset
            Me.Point = point
        End Sub

        Public ReadOnly Station As Double
        Public ReadOnly Offset As Double
        Public ReadOnly Point As Vector3D
    End Class

    ''' <summary>
    ''' Corners are kept in the given order. Orientation matters to callers that use SignedArea,
    ''' such as BeamTopConnectorClipContext.Add, which takes its absolute value.
    ''' </summary>
    Private NotInheritable Class BeamTopTriangle
        Public Sub New(a As Vector3D, b As Vector3D, c As Vector3D)
            Me.A = a
            Me.B = b
            Me.C = c
        End Sub

        Public ReadOnly A As Vector3D
        Public ReadOnly B As Vector3D
        Public ReadOnly C As Vector3D
    End Class

    ''' <summary>
    ''' Clips seed triangles in plan against the area already covered, so the triangles it adds
    ''' never overlap the source surface or each other.
    ''' </summary>
    Private NotInheritable Class BeamTopConnectorClipContext

        ''' <summary>
        ''' Materializes source once and throws InvalidOperationException when it is empty, since
        ''' Min needs at least one value. The smallest X and Y become a local origin: every polygon
        ''' passed to NetTopologySuite is shifted by it, so the region starts at zero, and Add
        ''' shifts results back. occupied starts as the union of all source triangles.
        ''' </summary>
        Public Sub New(source As IEnumerable(Of BeamTopTriangle))
            Dim triangles = source.ToList()
            If triangles.Count = 0 Then
                Throw New InvalidOperationException("Поверхность балок пуста.")
            End If

            originX = triangles.
                SelectMany(Function(value) {value.A.X, value.B.X, value.C.X}).
                Min()
            originY = triangles.
                SelectMany(Function(value) {value.A.Y, value.B.Y, value.C.Y}).
                Min()
            occupied = NetTopologySuite.Operation.Union.UnaryUnionOp.Union(triangles.Select(
                Function(value) CreatePolygon(value)).ToList())
        End Sub

        ''' <summary>
        ''' Calls depend on order: an earlier seed claims the area it shares with a later one, and
        ''' the later seed keeps only what is left.
        ''' </summary>
        Public Sub Add(result As List(Of BeamTopTriangle), seed As BeamTopTriangle)
            ' Seeds whose absolute SignedArea is at most GeometryTolerance are dropped before any
            ' overlay, so degenerate slivers neither add triangles nor grow occupied.
            If Math.Abs(SignedArea(seed.A.Pos, seed.B.Pos, seed.C.Pos)) <= GeometryTolerance Then
                Return
            End If

            ' free is the part of the seed not yet covered. A seed lying wholly inside occupied
            ' leaves it empty, and the call returns with occupied unchanged.
            Dim free = NetTopologySuite.Operation.OverlayNG.OverlayNGRobust.Overlay(CreatePolygon(seed), occupied, NetTopologySuite.Operation.Overlay.SpatialFunction.Difference)
            If free.IsEmpty Then
                Return
            End If

            ' The difference can hold several polygons, some with holes. Each is triangulated with
            ' constrained Delaunay, so its boundary edges remain triangle edges.
            For Each polygon In GetPolygons(free)
                Dim triangles = NetTopologySuite.Triangulate.Polygon.ConstrainedDelaunayTriangulator.Triangulate(polygon)
                For Each face In GetPolygons(triangles)
                    Dim coordinates = face.ExteriorRing.Coordinates
                    ' A triangle's exterior ring repeats its first coordinate, so a proper face
                    ' has four entries; shorter rings are skipped.
                    If coordinates.Length < 4 Then
                        Continue For
                    End If

                    Dim vertices As New List(Of Vector3D)
                    ' Only the first three ring coordinates are used. Each is shifted back by the
                    ' origin and given the elevation InterpolateTriangleElevation returns for that
                    ' plan point against the seed, so new vertices take their height from the
                    ' seed, not from neighbouring triangles.
                    For index = 0 To 2
                        Dim point As New Vector2D(coordinates(index).X + originX, coordinates(index).Y + originY)
                        vertices.Add(New Vector3D(point, InterpolateTriangleElevation(point, seed)))
                    Next
                    ' Passes the three lifted vertices, in ring order, to AddStripTriangle along
                    ' with result.
                    AddStripTriangle(result, vertices(0), vertices(1), vertices(2))
                Next
            Next
            ' The kept area joins the occupied region, so no later seed can overlap what this
            ' call just added. Only its polygons are kept: the union may leave lines where an
            ' edge collapses, and the next overlay takes no mixed-dimension input.
            occupied = factory.BuildGeometry(GetPolygons(NetTopologySuite.Operation.OverlayNG.OverlayNGRobust.Overlay(occupied, CreatePolygon(seed), NetTopologySuite.Operation.Overlay.SpatialFunction.Union)))
        End Sub

        ''' <summary>
        ''' Builds the closed ring A, B, C, A in origin-shifted plan coordinates. Z is dropped, so
        ''' every overlay in this class works in plan only.
        ''' </summary>
        Private Function CreatePolygon(triangle As BeamTopTriangle) As NetTopologySuite.Geometries.Polygon
            Return factory.CreatePolygon(factory.CreateLinearRing(New NetTopologySuite.Geometries.Coordinate() {
                New NetTopologySuite.Geometries.Coordinate(
                triangle.A.X - originX,
                triangle.A.Y - originY),
                New NetTopologySuite.Geometries.Coordinate(
                triangle.B.X - originX,
                triangle.B.Y - originY),
                New NetTopologySuite.Geometries.Coordinate(
                triangle.C.X - originX,
                triangle.C.Y - originY),
                New NetTopologySuite.Geometries.Coordinate(
                triangle.A.X - originX,
                triangle.A.Y - originY)}))
        End Function

        Private ReadOnly factory As New NetTopologySuite.Geometries.GeometryFactory()
        Private ReadOnly originX As Double
        Private ReadOnly originY As Double
        ''' <summary>
        ''' The only field reassigned after construction; Add replaces it each time a seed passes
        ''' the area check and free is not empty.
        ''' </summary>
        Private occupied As NetTopologySuite.Geometries.Geometry

    End Class

#End Region

#Region "Plan boundary local reconstruction"

    ''' <summary>
    ''' Record of a station with its axis line and pivot point, stored as given.
    ''' </summary>
    Private NotInheritable Class SupportAxisStation
        Public Sub New(station As Double, axis As DwgLine, pivot As Vector3D)
            Me.Station = station
            Me.Axis = axis
            Me.Pivot = pivot
        End Sub

        Public ReadOnly Station As Double
        Public ReadOnly Axis As DwgLine
        Public ReadOnly Pivot As Vector3D
    End Class

    Private NotInheritable Class StationOffsetPoint
        Public Sub New(station As Double, offset As Double)
            Me.Station = station
            Me.Offset = offset
        End Sub

        Public ReadOnly Station As Double
        Public ReadOnly Offset As Double
    End Class

    ''' <summary>
    ''' Three station-offset corners kept in the given order.
    ''' </summary>
    Private NotInheritable Class StationOffsetTriangle
        Public Sub New(
        a As StationOffsetPoint,
        b As StationOffsetPoint,
        c As StationOffsetPoint)

            Me.A = a
            Me.B = b
            Me.C = c
        End Sub

        Public ReadOnly A As StationOffsetPoint
        Public ReadOnly B As StationOffsetPoint
        Public ReadOnly C As StationOffsetPoint
    End Class

    ''' <summary>
    ''' Offset range at one station; nothing here checks that MinimumOffset does not exceed
    ''' MaximumOffset.
    ''' </summary>
    Private NotInheritable Class StationEnvelopeSection
        Public Sub New(
        station As Double,
        minimumOffset As Double,
        maximumOffset As Double)

            Me.Station = station
            Me.MinimumOffset = minimumOffset
            Me.MaximumOffset = maximumOffset
        End Sub

        Public ReadOnly Station As Double
        Public ReadOnly MinimumOffset As Double
        Public ReadOnly MaximumOffset As Double
    End Class

    ''' <summary>
    ''' Copies the triangle, horizontal and point display settings at construction time; the values
    ''' stay fixed afterwards.
    ''' </summary>
    Private NotInheritable Class SurfaceStyleSnapshot
        Public Sub New(surface As Topomatic.Sfc.Surface)
            TrianglesVisible = surface.Style.TrianglesStyle.TrianglesVisible
            TrianglesEnable = surface.Style.TrianglesStyle.TrianglesEnable
            RibsVisible = surface.Style.TrianglesStyle.RibsVisible
            RibsEnable = surface.Style.TrianglesStyle.RibsEnable
            Transparency = surface.Style.TrianglesStyle.Transparency
            HorizontalsVisible = surface.Style.HorizontalsStyle.Visible
            HorizontalsEnable = surface.Style.HorizontalsStyle.Enable
            ThickVisible = surface.Style.HorizontalsStyle.ThickVisible
            ThinVisible = surface.Style.HorizontalsStyle.ThinVisible
            StepValue = surface.Style.HorizontalsStyle.Step
            ThickDivider = surface.Style.HorizontalsStyle.ThickDivider
            PointsVisible = surface.Style.PointsStyle.Visible
            ElevationVisible = surface.Style.PointsStyle.ElevationVisible
        End Sub

        ''' <summary>
        ''' Writes triangle settings, then point settings, then horizontal settings to the surface
        ''' given, which need not be the one captured. Every captured value is reassigned, including
        ''' values that were never changed.
        ''' </summary>
        Public Sub Restore(surface As Topomatic.Sfc.Surface)
            Dim triangleStyle = surface.Style.TrianglesStyle
            triangleStyle.TrianglesVisible = TrianglesVisible
            triangleStyle.TrianglesEnable = TrianglesEnable
            triangleStyle.RibsVisible = RibsVisible
            triangleStyle.RibsEnable = RibsEnable
            triangleStyle.Transparency = Transparency

            surface.Style.PointsStyle.Visible = PointsVisible
            surface.Style.PointsStyle.ElevationVisible = ElevationVisible

            Dim horizontalStyle = surface.Style.HorizontalsStyle
            horizontalStyle.Visible = HorizontalsVisible
            horizontalStyle.Enable = HorizontalsEnable
            horizontalStyle.ThickVisible = ThickVisible
            horizontalStyle.ThinVisible = ThinVisible
            horizontalStyle.Step = StepValue
            horizontalStyle.ThickDivider = ThickDivider
        End Sub

        Private ReadOnly TrianglesVisible As Boolean
        Private ReadOnly TrianglesEnable As Boolean
        Private ReadOnly RibsVisible As Boolean
        Private ReadOnly RibsEnable As Boolean
        Private ReadOnly Transparency As Integer
        Private ReadOnly HorizontalsVisible As Boolean
        Private ReadOnly HorizontalsEnable As Boolean
        Private ReadOnly ThickVisible As Boolean
        Private ReadOnly ThinVisible As Boolean
        Private ReadOnly StepValue As Double
        Private ReadOnly ThickDivider As Integer
        Private ReadOnly PointsVisible As Boolean
        Private ReadOnly ElevationVisible As Boolean
    End Class

    Private NotInheritable Class PlanBoundaryLogicalElement
        ''' <summary>
        ''' SourceOrder starts at Integer.MaxValue, so until it is assigned it ranks after any real
        ''' order in an ascending comparison or a Min. Sources starts empty.
        ''' </summary>
        Public Sub New(element As BridgeDeckElement, parameterOrder As Integer)
            Me.Element = element
            Me.ParameterOrder = parameterOrder
        End Sub

        Public ReadOnly Element As BridgeDeckElement
        Public ReadOnly ParameterOrder As Integer
        Public Property SourceOrder As Integer = Integer.MaxValue
        Public ReadOnly Sources As New List(Of PlanBoundarySource)
    End Class


    Private NotInheritable Class PlanBoundarySource
        Public Sub New(item As StagedEntity, polyline As DwgPolyline3D, logical As PlanBoundaryLogicalElement, sourceOrder As Integer)
            Me.Item = item
            Me.Polyline = polyline
            Me.Logical = logical
            Me.SourceOrder = sourceOrder
            ' SegmentCount counts consecutive vertex pairs, plus the closing segment when Closed
            ' is set. Four vertices open give 3, and closed give 4. Math.Max keeps an empty open
            ' polyline at 0 rather than -1.
            Me.SegmentCount = Math.Max(0, polyline.Count - 1 + If(polyline.Closed, 1, 0))
            ' Adds one removal list per segment, indexed like the segments, so Removals(i)
            ' collects the intervals for segment i.
            For index = 0 To Me.SegmentCount - 1
                Me.Removals.Add(New List(Of PlanBoundaryInterval))
            Next
        End Sub

        Public ReadOnly Item As StagedEntity
        Public ReadOnly Polyline As DwgPolyline3D
        Public ReadOnly Logical As PlanBoundaryLogicalElement
        Public ReadOnly SourceOrder As Integer
        Public ReadOnly SegmentCount As Integer
        Public ReadOnly Removals As New List(Of List(Of PlanBoundaryInterval))
    End Class

    Private NotInheritable Class PlanBoundarySegment
        ''' <summary>
        ''' Links one straight piece back to its source and its segment index, with the piece's
        ''' endpoints.
        ''' </summary>
        Public Sub New(source As PlanBoundarySource, segmentIndex As Integer, first As Vector3D, second As Vector3D)
            Me.Source = source
            Me.SegmentIndex = segmentIndex
            Me.First = first
            Me.Second = second
        End Sub

        Public ReadOnly Source As PlanBoundarySource
        Public ReadOnly SegmentIndex As Integer
        Public ReadOnly First As Vector3D
        Public ReadOnly Second As Vector3D
    End Class

    Partial Private NotInheritable Class PlanBoundaryInterval
        ''' <summary>
        ''' Fractions are stored as given, with no ordering or 0-to-1 range check here.
        ''' </summary>
        Public Sub New(startFraction As Double, endFraction As Double)
            Me.StartFraction = startFraction
            Me.EndFraction = endFraction
        End Sub
    End Class

#End Region

End Class
