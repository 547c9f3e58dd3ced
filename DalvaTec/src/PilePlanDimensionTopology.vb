' Derives dimension chains for a rectangular pile grid. Create checks that the heads form a
' complete, uniquely keyed row-by-column grid and fits a unit running direction across columns and
' across rows with TryDirection. It then builds one chain along the first row and one along the
' last column through CreateChain. Each chain uses head positions as witness stations and gains a
' boundary station at each end when an accepted boundary polygon cuts the chain line beyond both
' end heads. Segment lengths in millimetres are replaced by offset differences when
' NominalGridIsValid confirms the offsets, then grouped by PileDimensionChainPolicy. A failed grid
' or direction check yields an empty array, and a chain with no groups is left out.
Option Strict On
Option Explicit On

Friend NotInheritable Class PilePlanDimensionTopology

    ''' <summary>
    ''' Position tolerance in metres. Offset checks scale it by 1000 to 2.0001 mm, and the grillage
    ''' axis check compares it against a sine.
    ''' </summary>
    Private Const GeometryToleranceMetres As Double = 0.0020001
    ''' <summary>
    ''' Near-zero threshold for lengths, cross products and polygon tests; Normalize treats any
    ''' vector at or below this length as having no direction.
    ''' </summary>
    Private Const IntersectionTolerance As Double = 0.0000001

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Positions are read as metres and the chain segments are produced in millimetres. Rows and
    ''' columns are 1-based positive indices that together must cover every cell of a rectangle
    ''' exactly once.
    ''' </summary>
    Friend Shared Function Create(ByVal input As PilePlanBlockInput) As PilePlanDimensionChain()
        If input Is Nothing OrElse input.Support <= 0 OrElse input.Block < 0 OrElse input.Heads.Count = 0 OrElse input.Heads.Any(Function(item) item Is Nothing OrElse item.Position Is Nothing OrElse item.Row <= 0 OrElse item.Column <= 0) Then
            Return Array.Empty(Of PilePlanDimensionChain)()
        End If

        ' Distinct sorted indices become the grid axes. For example, heads at rows {2,3} and
        ' columns {1,2,3} give a 2x3 grid, which needs exactly six heads.
        Dim rows = input.Heads.Select(Function(item) item.Row).Distinct().OrderBy(Function(value) value).ToArray()
        Dim columns = input.Heads.Select(Function(item) item.Column).Distinct().OrderBy(Function(value) value).ToArray()
        ' A count match alone would still allow a duplicate cell paired with a hole, so the lookup
        ' below rejects duplicates and the loop after it rejects holes.
        If Not Contiguous(rows) OrElse Not Contiguous(columns) OrElse input.Heads.Count <> rows.Length * columns.Length Then
            Return Array.Empty(Of PilePlanDimensionChain)()
        End If

        ' Maps "row:column" keys to heads so that every later step can address a grid cell
        ' directly.
        Dim lookup As New Dictionary(Of String, PilePlanHead)(StringComparer.Ordinal)
        For Each head In input.Heads
            Dim headKey = Key(head.Row, head.Column)
            If lookup.ContainsKey(headKey) Then
                Return Array.Empty(Of PilePlanDimensionChain)()
            End If

            lookup.Add(headKey, head)
        Next

        For Each rowValue In rows
            For Each columnValue In columns
                If Not lookup.ContainsKey(Key(rowValue, columnValue)) Then
                    Return Array.Empty(Of PilePlanDimensionChain)()
                End If
            Next
        Next

        ' A single head has no segment to dimension in either direction.
        If rows.Length = 1 AndAlso columns.Length = 1 Then
            Return Array.Empty(Of PilePlanDimensionChain)()
        End If

        Dim columnDirection As PilePlanPoint = Nothing
        Dim rowDirection As PilePlanPoint = Nothing
        ' Each direction is fitted only where that axis has at least two indices, so a one-row
        ' grid leaves rowDirection as Nothing and produces only the column chain.
        If columns.Length > 1 AndAlso Not TryDirection(lookup, rows, columns, True, columnDirection) Then
            Return Array.Empty(Of PilePlanDimensionChain)()
        End If

        If rows.Length > 1 AndAlso Not TryDirection(lookup, rows, columns, False, rowDirection) Then
            Return Array.Empty(Of PilePlanDimensionChain)()
        End If

        ' Both directions are unit vectors, so this cross product is the sine of the angle between
        ' them. Parallel row and column steps mean the grid does not span the plane.
        If columnDirection IsNot Nothing AndAlso rowDirection IsNot Nothing AndAlso Math.Abs(Cross(columnDirection, rowDirection)) <= IntersectionTolerance Then
            Return Array.Empty(Of PilePlanDimensionChain)()
        End If

        ' The supplied axis may point either way, because only the absolute sine is tested. A
        ' zero-length or non-finite axis makes Normalize return Nothing, and the input is then
        ' rejected.
        If input.GrillageAxisDirection IsNot Nothing AndAlso columnDirection IsNot Nothing Then
            Dim geometricAxis = Normalize(input.GrillageAxisDirection)
            If geometricAxis Is Nothing OrElse Math.Abs(Cross(geometricAxis, columnDirection)) > GeometryToleranceMetres Then
                Return Array.Empty(Of PilePlanDimensionChain)()
            End If
        End If

        ' Decided once for the whole grid, so either both chains use nominal offsets or neither
        ' does.
        Dim hasNominalGrid = NominalGridIsValid(input.Heads, lookup, rows, columns)
        ' The grillage boundary takes precedence. The nozzle boundary is used only when no
        ' grillage boundary is given.
        Dim boundary = If(input.GrillageBoundary, input.NozzleBoundary)
        Dim result As New List(Of PilePlanDimensionChain)()
        If columns.Length > 1 Then
            ' The column chain runs along the first row. The Value reads below rely on
            ' NominalGridIsValid having already confirmed that every offset is present and finite.
            Dim stations = columns.Select(Function(column) lookup(Key(rows(0), column)).Position).ToArray()
            Dim nominalStations As Double() = Nothing
            If hasNominalGrid Then
                nominalStations = columns.Select(Function(column) lookup(Key(rows(0), column)).OffsetXMillimetres.Value).ToArray()
            End If
            result.Add(CreateChain(PilePlanDimensionDirection.Columns, stations, columnDirection, OutwardNormal(stations, input.Heads.Select(Function(item) item.Position), columnDirection), nominalStations, boundary))
        End If

        If rows.Length > 1 Then
            ' The row chain runs along the last column and uses each head's Y offset for its
            ' nominal stations.
            Dim stations = rows.Select(Function(row) lookup(Key(row, columns(columns.Length - 1))).Position).ToArray()
            Dim nominalStations As Double() = Nothing
            If hasNominalGrid Then
                nominalStations = rows.Select(Function(row) lookup(Key(row, columns(columns.Length - 1))).OffsetYMillimetres.Value).ToArray()
            End If

            result.Add(CreateChain(PilePlanDimensionDirection.Rows, stations, rowDirection, OutwardNormal(stations, input.Heads.Select(Function(item) item.Position), rowDirection), nominalStations, boundary))
        End If
        ' CreateChain returns Nothing when grouping yields nothing, so one direction can drop out
        ' while the other is kept.
        Return result.Where(Function(item) item IsNot Nothing).ToArray()
    End Function

    ''' <summary>
    ''' Witness stations are assumed to be in running order along direction, with at least two of
    ''' them. The boundary line is cast through the first witness.
    ''' </summary>
    Private Shared Function CreateChain(ByVal directionKind As PilePlanDimensionDirection, ByVal witnessStations As PilePlanPoint(), ByVal direction As PilePlanPoint, ByVal normal As PilePlanPoint, ByVal nominalStationsMillimetres As Double(), ByVal boundary As PilePlanBoundary) As PilePlanDimensionChain
        Dim stations As New List(Of PilePlanPoint)(witnessStations)
        Dim firstContinuation As Boolean
        Dim lastContinuation As Boolean
        Dim acceptedVertices = AcceptedBoundaryVertices(boundary)
        ' Measured even when no boundary intersection is found. An empty vertex array makes
        ' Max-free fallbacks unnecessary, because the function returns 0 for it.
        Dim nominalOutwardExtent = MeasureFoundationOutwardExtent(acceptedVertices, witnessStations, normal)
        If acceptedVertices.Length > 0 Then
            Dim boundaryStations As PilePlanPoint() = Nothing
            ' Both continuations are set together, so the chain either gains two boundary stations
            ' or none.
            If TryBoundaryIntersections(acceptedVertices, witnessStations(0), direction, witnessStations, boundaryStations) Then
                stations.Insert(0, boundaryStations(0))
                stations.Add(boundaryStations(1))
                firstContinuation = True
                lastContinuation = True
            End If
        End If

        ' The array has one entry per gap between consecutive stations. Multiplying by 1000
        ' converts metre distances to millimetres.
        Dim witnessSegments(stations.Count - 2) As Double
        For index = 0 To witnessSegments.Length - 1
            witnessSegments(index) = Distance(stations(index), stations(index + 1)) * 1000R
        Next

        Dim segmentValues = CType(witnessSegments.Clone(), Double())
        If nominalStationsMillimetres IsNot Nothing Then
            ' With continuations, five stations give four segments, and the two nominal gaps
            ' overwrite indexes 1 and 2. The two end segments to the boundary keep their measured
            ' lengths. Without continuations, the nominal gaps fill indexes 0 and 1.
            Dim offset = If(firstContinuation, 1, 0)
            For index = 0 To nominalStationsMillimetres.Length - 2
                segmentValues(offset + index) = nominalStationsMillimetres(index + 1) - nominalStationsMillimetres(index)
            Next
        End If

        ' The policy receives both the possibly nominal values and the measured lengths, plus the
        ' continuation flags, and decides the grouping. An empty result means this chain is not
        ' drawn.
        Dim groups = PileDimensionChainPolicy.GroupSegments(segmentValues, witnessSegments, firstContinuation, lastContinuation)
        If groups.Length = 0 Then
            Return Nothing
        End If

        Return New PilePlanDimensionChain(directionKind, stations, groups, firstContinuation, lastContinuation, normal, acceptedVertices, nominalOutwardExtent)
    End Function


    ''' <summary>
    ''' Returns an empty array, never Nothing, for a missing, null-containing,
    ''' fewer-than-three-vertex, zero-area or self-intersecting boundary. Callers can therefore test
    ''' Length alone.
    ''' </summary>
    Friend Shared Function AcceptedBoundaryVertices(ByVal boundary As PilePlanBoundary) As PilePlanPoint()
        If boundary Is Nothing Then
            Return Array.Empty(Of PilePlanPoint)()
        End If

        Dim polygon = CanonicalPolygon(boundary.Vertices)
        ' Orientation is not checked, so clockwise and counter-clockwise polygons are both
        ' accepted.
        If polygon Is Nothing OrElse polygon.Count < 3 OrElse Math.Abs(SignedTwiceArea(polygon)) <= IntersectionTolerance OrElse Not SimplePolygon(polygon) Then
            Return Array.Empty(Of PilePlanPoint)()
        End If

        Return polygon.ToArray()
    End Function

    ''' <summary>
    ''' Finds how far the boundary reaches beyond the nearest witness along the outward normal.
    ''' </summary>
    Private Shared Function MeasureFoundationOutwardExtent(ByVal vertices As IEnumerable(Of PilePlanPoint), ByVal witnesses As IEnumerable(Of PilePlanPoint), ByVal normal As PilePlanPoint) As Double
        If vertices Is Nothing OrElse witnesses Is Nothing Then
            Return 0R
        End If

        Dim outward = Normalize(normal)
        If outward Is Nothing Then
            Return 0R
        End If

        Dim vertexValues = vertices.Select(Function(vertex) Dot(vertex, outward)).ToArray()
        Dim witnessValues = witnesses.Where(Function(witness) witness IsNot Nothing).Select(Function(witness) Dot(witness, outward)).ToArray()
        If vertexValues.Length = 0 OrElse witnessValues.Length = 0 Then
            Return 0R
        End If

        ' Example: with normal (0,1), witnesses at V=0 and a vertex maximum of V=0.6, the result
        ' is 0.6. A boundary lying entirely inward gives 0 rather than a negative value.
        Return Math.Max(0R, vertexValues.Max() - witnessValues.Min())
    End Function

    ''' <summary>
    ''' Checks that offsets agree with measured geometry. Within each row, the X offset difference
    ''' from the row's first head must equal the measured distance in millimetres, and within each
    ''' column the same holds for Y.
    ''' </summary>
    Private Shared Function NominalGridIsValid(ByVal heads As IEnumerable(Of PilePlanHead), ByVal lookup As IDictionary(Of String, PilePlanHead), ByVal rows As Integer(), ByVal columns As Integer()) As Boolean
        If heads.Any(Function(item) item.OffsetXMillimetres Is Nothing OrElse item.OffsetYMillimetres Is Nothing OrElse Not Finite(item.OffsetXMillimetres.Value) OrElse Not Finite(item.OffsetYMillimetres.Value)) Then
            Return False
        End If

        For Each rowValue In rows
            Dim first = lookup(Key(rowValue, columns(0)))
            For Each columnValue In columns
                Dim head = lookup(Key(rowValue, columnValue))
                ' Distance is never negative, so offsets must increase with the column index to
                ' pass. For example, heads 1.2 m apart with X offsets 0 and 1200 differ by 0 mm
                ' and pass, while offsets 1200 and 0 fail.
                If Math.Abs((Distance(first.Position, head.Position) * 1000R) - (head.OffsetXMillimetres.Value - first.OffsetXMillimetres.Value)) > GeometryToleranceMetres * 1000R Then
                    Return False
                End If
            Next
        Next

        For Each columnValue In columns
            Dim first = lookup(Key(rows(0), columnValue))
            For Each rowValue In rows
                Dim head = lookup(Key(rowValue, columnValue))
                ' Same test along each column against the first row, using Y offsets.
                If Math.Abs((Distance(first.Position, head.Position) * 1000R) - (head.OffsetYMillimetres.Value - first.OffsetYMillimetres.Value)) > GeometryToleranceMetres * 1000R Then
                    Return False
                End If
            Next
        Next

        Return True
    End Function

    ''' <summary>
    ''' Collects every adjacent step between consecutive columns in each row, or between consecutive
    ''' rows in each column. It fits a direction to those steps and then verifies that the grid is
    ''' straight and evenly stepped along it.
    ''' </summary>
    Private Shared Function TryDirection(ByVal lookup As IDictionary(Of String, PilePlanHead), ByVal rows As Integer(), ByVal columns As Integer(), ByVal alongColumns As Boolean, ByRef direction As PilePlanPoint) As Boolean
        direction = Nothing
        Dim vectors As New List(Of PilePlanPoint)()
        If alongColumns Then
            For Each rowValue In rows
                For index = 0 To columns.Length - 2
                    vectors.Add(Subtract(lookup(Key(rowValue, columns(index + 1))).Position, lookup(Key(rowValue, columns(index))).Position))
                Next
            Next
        Else
            For Each columnValue In columns
                For index = 0 To rows.Length - 2
                    vectors.Add(Subtract(lookup(Key(rows(index + 1), columnValue)).Position, lookup(Key(rows(index), columnValue)).Position))
                Next
            Next
        End If

        If vectors.Count = 0 Then
            Return False
        End If

        ' The first step serves as reference, so a zero-length first step fails the whole fit.
        Dim reference = Normalize(vectors(0))
        If reference Is Nothing Then
            Return False
        End If

        Dim sumU = 0R
        Dim sumV = 0R
        For Each vector In vectors
            Dim unit = Normalize(vector)
            ' Each step must lie within 90 degrees of the reference. This stops opposite steps
            ' from cancelling in the sum of unit vectors.
            If unit Is Nothing OrElse Dot(unit, reference) <= 0R Then
                Return False
            End If

            sumU += unit.U
            sumV += unit.V
        Next

        ' Summing unit vectors weights every step equally, regardless of its length, when
        ' averaging the direction.
        direction = Normalize(New PilePlanPoint(sumU, sumV))
        Dim resolvedDirection = direction
        ' With a unit direction, the cross product is a step's perpendicular distance from the
        ' line in metres. Each step must advance more than the tolerance and stray sideways by no
        ' more than the tolerance.
        If resolvedDirection Is Nothing OrElse Not vectors.All(Function(vector) Dot(vector, resolvedDirection) > GeometryToleranceMetres AndAlso Math.Abs(Cross(vector, resolvedDirection)) <= GeometryToleranceMetres) Then
            Return False
        End If

        ' Each gap's projected length in the first row, or first column, is the reference that the
        ' same gap in every other row or column must match within tolerance.
        If alongColumns Then
            For index = 0 To columns.Length - 2
                Dim station = Dot(Subtract(lookup(Key(rows(0), columns(index + 1))).Position, lookup(Key(rows(0), columns(index))).Position), direction)
                For rowIndex = 0 To rows.Length - 1
                    If Math.Abs(Dot(Subtract(lookup(Key(rows(rowIndex), columns(index + 1))).Position, lookup(Key(rows(rowIndex), columns(index))).Position), direction) - station) > GeometryToleranceMetres Then
                        Return False
                    End If
                Next
            Next
        Else
            For index = 0 To rows.Length - 2
                Dim station = Dot(Subtract(lookup(Key(rows(index + 1), columns(0))).Position, lookup(Key(rows(index), columns(0))).Position), direction)
                For columnIndex = 0 To columns.Length - 1
                    If Math.Abs(Dot(Subtract(lookup(Key(rows(index + 1), columns(columnIndex))).Position, lookup(Key(rows(index), columns(columnIndex))).Position), direction) - station) > GeometryToleranceMetres Then
                        Return False
                    End If
                Next
            Next
        End If

        Return True
    End Function

    ''' <summary>
    ''' The vector from the centroid of all heads to the centroid of the witnesses points toward the
    ''' chain's side of the grid. Only its part perpendicular to the direction is kept.
    ''' </summary>
    Private Shared Function OutwardNormal(ByVal witnesses As IEnumerable(Of PilePlanPoint), ByVal allHeads As IEnumerable(Of PilePlanPoint), ByVal direction As PilePlanPoint) As PilePlanPoint
        ' Average throws on an empty sequence, and Create only calls this with non-empty witnesses
        ' and heads.
        Dim outside = Subtract(Average(witnesses), Average(allHeads))
        Dim normal = Normalize(New PilePlanPoint(outside.U - direction.U * Dot(outside, direction), outside.V - direction.V * Dot(outside, direction)))
        If normal IsNot Nothing Then
            Return normal
        End If

        ' This fallback is used when the witnesses are centred on the grid, for example in a
        ' one-row grid. It takes the perpendicular and flips it so that V is negative, or so that
        ' U is negative when V is zero. For direction (1,0), (0,1) is flipped to (0,-1).
        normal = New PilePlanPoint(-direction.V, direction.U)
        If normal.V > 0R OrElse (normal.V = 0R AndAlso normal.U > 0R) Then
            normal = New PilePlanPoint(-normal.U, -normal.V)
        End If
        Return normal
    End Function

    ''' <summary>
    ''' Casts a line through origin along the unit direction and needs exactly two distinct
    ''' crossings with the polygon. The crossings must lie strictly before the first witness and
    ''' strictly after the last, measured as distances along the line.
    ''' </summary>
    Private Shared Function TryBoundaryIntersections(ByVal boundaryVertices As IEnumerable(Of PilePlanPoint), ByVal origin As PilePlanPoint, ByVal direction As PilePlanPoint, ByVal witnessStations As IEnumerable(Of PilePlanPoint), ByRef intersections As PilePlanPoint()) As Boolean
        intersections = Nothing
        Dim polygon = SimplifyPolygon(boundaryVertices)
        If polygon.Count < 3 Then
            Return False
        End If

        Dim values As New List(Of Double)()
        For index = 0 To polygon.Count - 1
            Dim first = polygon(index)
            Dim edge = Subtract(polygon((index + 1) Mod polygon.Count), first)
            ' Solving origin + t*direction = first + s*edge with 2D cross products gives t =
            ' cross(delta, edge)/denominator and s = cross(delta, direction)/denominator.
            Dim denominator = Cross(direction, edge)
            Dim delta = Subtract(first, origin)
            ' A parallel edge is skipped, unless it lies on the chain line itself. In that case
            ' the crossings are ambiguous and the whole attempt fails.
            If Math.Abs(denominator) <= IntersectionTolerance Then
                If Math.Abs(Cross(delta, direction)) <= IntersectionTolerance Then
                    Return False
                End If

                Continue For
            End If

            ' Because direction is a unit vector, t is the signed distance in metres from origin
            ' to the crossing.
            Dim alongRunningAxis = Cross(delta, edge) / denominator
            Dim alongCrossAxis = Cross(delta, direction) / denominator
            ' s must fall within the edge, allowing for tolerance. A crossing through a shared
            ' vertex is found on both adjoining edges, so near-equal t values are kept only once.
            If alongCrossAxis >= -IntersectionTolerance AndAlso alongCrossAxis <= 1R + IntersectionTolerance AndAlso Not values.Any(Function(value) Math.Abs(value - alongRunningAxis) <= IntersectionTolerance) Then
                values.Add(alongRunningAxis)
            End If
        Next

        ' A concave boundary that the line crosses four times is rejected here, as is a line that
        ' only touches the boundary.
        If values.Count <> 2 Then
            Return False
        End If

        values.Sort()
        Dim witnessValues = witnessStations.Select(Function(point) Dot(Subtract(point, origin), direction)).ToArray()
        ' Example: witnesses at t = 0, 1.5 and 3 inside a rectangle spanning t = -0.5 to 3.5 pass.
        ' A boundary edge at t = 2 would fail the check.
        If values(0) >= witnessValues.Min() - IntersectionTolerance OrElse values(1) <= witnessValues.Max() + IntersectionTolerance Then
            Return False
        End If

        intersections = New PilePlanPoint() {Add(origin, direction, values(0)), Add(origin, direction, values(1))}
        Return True
    End Function

    ''' <summary>
    ''' Returns Nothing when any point is null, which the caller treats as no boundary.
    ''' </summary>
    Private Shared Function CanonicalPolygon(ByVal source As IEnumerable(Of PilePlanPoint)) As List(Of PilePlanPoint)
        If source Is Nothing Then
            Return Nothing
        End If

        Dim result As New List(Of PilePlanPoint)()
        For Each point In source
            If point Is Nothing Then
                Return Nothing
            End If

            ' Consecutive points closer than the tolerance collapse into the first of them.
            If result.Count = 0 OrElse Distance(result(result.Count - 1), point) > IntersectionTolerance Then
                result.Add(point)
            End If
        Next

        ' An explicitly closed ring repeats its first point at the end, so the repeat is dropped
        ' to keep an open vertex list.
        If result.Count > 1 AndAlso Distance(result(0), result(result.Count - 1)) <= IntersectionTolerance Then
            result.RemoveAt(result.Count - 1)
        End If

        Return result
    End Function

    ''' <summary>
    ''' Repeatedly removes vertices where the incoming and outgoing edges continue in the same
    ''' direction, and restarts the scan after each removal because indices shift. Fold-back
    ''' vertices, where the dot product is not positive, are kept.
    ''' </summary>
    Private Shared Function SimplifyPolygon(ByVal source As IEnumerable(Of PilePlanPoint)) As List(Of PilePlanPoint)
        Dim result As New List(Of PilePlanPoint)(source)
        Dim changed = True
        While changed AndAlso result.Count >= 3
            changed = False
            For index = 0 To result.Count - 1
                Dim previous = result((index - 1 + result.Count) Mod result.Count)
                Dim current = result(index)
                Dim following = result((index + 1) Mod result.Count)
                Dim firstEdge = Subtract(current, previous)
                Dim secondEdge = Subtract(following, current)
                ' A near-zero cross product with a positive dot product means the vertex lies on a
                ' straight run and adds no corner.
                If Math.Abs(Cross(firstEdge, secondEdge)) <= IntersectionTolerance AndAlso Dot(firstEdge, secondEdge) > 0R Then
                    result.RemoveAt(index)
                    changed = True
                    Exit For
                End If
            Next
        End While

        Return result
    End Function

    ''' <summary>
    ''' Shoelace sum of cross products. A unit square gives 2, and the sign depends on the winding.
    ''' </summary>
    Private Shared Function SignedTwiceArea(ByVal points As IList(Of PilePlanPoint)) As Double
        Dim result = 0R
        For index = 0 To points.Count - 1
            result += Cross(points(index), points((index + 1) Mod points.Count))
        Next

        Return result
    End Function

    ''' <summary>
    ''' Tests every pair of edges. Adjacent edges fail only if they fold back onto each other, and
    ''' non-adjacent edges fail on any contact, including touching endpoints.
    ''' </summary>
    Private Shared Function SimplePolygon(ByVal points As IList(Of PilePlanPoint)) As Boolean
        For firstIndex = 0 To points.Count - 1
            Dim firstNext = (firstIndex + 1) Mod points.Count
            For secondIndex = firstIndex + 1 To points.Count - 1
                Dim secondNext = (secondIndex + 1) Mod points.Count
                ' The second condition catches the wrap-around pair, where the last edge ends at
                ' vertex 0.
                If firstNext = secondIndex OrElse secondNext = firstIndex Then
                    Dim firstVector = Subtract(points(firstNext), points(firstIndex))
                    Dim secondVector = Subtract(points(secondNext), points(secondIndex))
                    If Math.Abs(Cross(firstVector, secondVector)) <= IntersectionTolerance AndAlso Dot(firstVector, secondVector) <= 0R Then
                        Return False
                    End If

                    Continue For
                End If

                ' An inclusive test, so even a vertex resting on a non-adjacent edge rejects the
                ' polygon.
                If SegmentsIntersectInclusive(points(firstIndex), points(firstNext), points(secondIndex), points(secondNext)) Then
                    Return False
                End If
            Next
        Next

        Return True
    End Function

    ''' <summary>
    ''' Uses orientation signs. A collinear endpoint that lies within the other segment counts as an
    ''' intersection, and otherwise each segment must strictly straddle the other's line.
    ''' </summary>
    Private Shared Function SegmentsIntersectInclusive(ByVal firstStart As PilePlanPoint, ByVal firstEnd As PilePlanPoint, ByVal secondStart As PilePlanPoint, ByVal secondEnd As PilePlanPoint) As Boolean
        Dim abc = Cross(Subtract(firstEnd, firstStart), Subtract(secondStart, firstStart))
        Dim abd = Cross(Subtract(firstEnd, firstStart), Subtract(secondEnd, firstStart))
        Dim cda = Cross(Subtract(secondEnd, secondStart), Subtract(firstStart, secondStart))
        Dim cdb = Cross(Subtract(secondEnd, secondStart), Subtract(firstEnd, secondStart))

        If Math.Abs(abc) <= IntersectionTolerance AndAlso PointOnSegment(secondStart, firstStart, firstEnd) Then
            Return True
        End If

        If Math.Abs(abd) <= IntersectionTolerance AndAlso PointOnSegment(secondEnd, firstStart, firstEnd) Then
            Return True
        End If

        If Math.Abs(cda) <= IntersectionTolerance AndAlso PointOnSegment(firstStart, secondStart, secondEnd) Then
            Return True
        End If

        If Math.Abs(cdb) <= IntersectionTolerance AndAlso PointOnSegment(firstEnd, secondStart, secondEnd) Then
            Return True
        End If

        ' Values within tolerance of zero count as neither sign here, so near-collinear cases are
        ' decided only by the endpoint checks above.
        Return (abc > IntersectionTolerance AndAlso abd < -IntersectionTolerance OrElse abc < -IntersectionTolerance AndAlso abd > IntersectionTolerance) AndAlso (cda > IntersectionTolerance AndAlso cdb < -IntersectionTolerance OrElse cda < -IntersectionTolerance AndAlso cdb > IntersectionTolerance)
    End Function

    ''' <summary>
    ''' Checks only the tolerance-padded bounding box, and callers establish collinearity with a
    ''' cross product before calling it.
    ''' </summary>
    Private Shared Function PointOnSegment(ByVal point As PilePlanPoint, ByVal first As PilePlanPoint, ByVal last As PilePlanPoint) As Boolean
        Return point.U >= Math.Min(first.U, last.U) - IntersectionTolerance AndAlso point.U <= Math.Max(first.U, last.U) + IntersectionTolerance AndAlso point.V >= Math.Min(first.V, last.V) - IntersectionTolerance AndAlso point.V <= Math.Max(first.V, last.V) + IntersectionTolerance
    End Function

    ''' <summary>
    ''' The input is already sorted and distinct. An empty array fails, {1,2,3} passes, and {1,3}
    ''' fails because index 2 is missing.
    ''' </summary>
    Private Shared Function Contiguous(ByVal values As Integer()) As Boolean
        If values.Length = 0 Then
            Return False
        End If

        For index = 1 To values.Length - 1
            If values(index) <> values(index - 1) + 1 Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Invariant culture keeps the key text independent of the current culture, so keys built in
    ''' different places match.
    ''' </summary>
    Private Shared Function Key(ByVal row As Integer, ByVal column As Integer) As String
        Return row.ToString(Globalization.CultureInfo.InvariantCulture) & ":" & column.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The arithmetic mean of the points. The sequence is materialised once so that it is
    ''' enumerated a single time for both coordinates.
    ''' </summary>
    Private Shared Function Average(ByVal points As IEnumerable(Of PilePlanPoint)) As PilePlanPoint
        Dim values = points.ToArray()
        Return New PilePlanPoint(values.Average(Function(point) point.U), values.Average(Function(point) point.V))
    End Function

    Private Shared Function Add(ByVal origin As PilePlanPoint, ByVal direction As PilePlanPoint, ByVal distanceValue As Double) As PilePlanPoint
        Return New PilePlanPoint(origin.U + direction.U * distanceValue, origin.V + direction.V * distanceValue)
    End Function

    Private Shared Function Subtract(ByVal first As PilePlanPoint, ByVal second As PilePlanPoint) As PilePlanPoint
        Return New PilePlanPoint(first.U - second.U, first.V - second.V)
    End Function

    ''' <summary>
    ''' Returns Nothing for a null, non-finite or near-zero vector, and callers rely on that Nothing
    ''' to reject degenerate input.
    ''' </summary>
    Private Shared Function Normalize(ByVal value As PilePlanPoint) As PilePlanPoint
        If value Is Nothing Then
            Return Nothing
        End If

        Dim length = Math.Sqrt(value.U * value.U + value.V * value.V)
        If Not Finite(length) OrElse length <= IntersectionTolerance Then
            Return Nothing
        End If

        Return New PilePlanPoint(value.U / length, value.V / length)
    End Function

    Private Shared Function Distance(ByVal first As PilePlanPoint, ByVal second As PilePlanPoint) As Double
        Dim difference = Subtract(first, second)
        Return Math.Sqrt(difference.U * difference.U + difference.V * difference.V)
    End Function

    Private Shared Function Dot(ByVal first As PilePlanPoint, ByVal second As PilePlanPoint) As Double
        Return first.U * second.U + first.V * second.V
    End Function

    ''' <summary>
    ''' The z-component of the 2D cross product. Against a unit vector, its absolute value is the
    ''' perpendicular distance to that line, and between two unit vectors it is the sine of their
    ''' angle.
    ''' </summary>
    Private Shared Function Cross(ByVal first As PilePlanPoint, ByVal second As PilePlanPoint) As Double
        Return first.U * second.V - first.V * second.U
    End Function

    Private Shared Function Finite(ByVal value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

End Class
