' Works out a bridge cross-section from 3D triangle meshes and handles station labels of the form
' "ПК<picket>+<plus>", where a station value equals picket × 100 + plus. SliceTriangles cuts
' triangles with the plane of a BridgeSectionFrame and projects the cut into frame-local 2D
' segments. ClipToWidth and ComputeRequiredHalfWidth relate those segments to a symmetric window
' in x. BuildContours then joins the segments, grouped by source key, into polylines. It welds
' nearby endpoints with a grid and union-find, builds a node/edge graph and walks it into open
' chains and closed loops.
Imports System.Globalization
Imports System.Text.RegularExpressions

Friend NotInheritable Class BridgeSectionGeometry

    ''' <summary>
    ''' Absolute tolerance for the on-plane and coincident-point tests in slicing. PointKey rounds
    ''' to 8 decimals, which is the same scale.
    ''' </summary>
    Private Const GeometryTolerance As Double = 0.00000001

    ''' <summary>
    ''' Group 1 is the signed integer picket. Group 2 is the plus part: one or two integer digits,
    ''' with an optional fraction after a dot or a comma. For example, "ПК 12 + 34,5" gives groups
    ''' "12" and "34,5".
    ''' </summary>
    Private Shared ReadOnly StationPattern As New Regex("^\s*ПК\s*([+-]?\d+)\s*\+\s*(\d{1,2}(?:[\.,]\d+)?)\s*$", RegexOptions.IgnoreCase Or RegexOptions.CultureInvariant)

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Scaling by the larger component before squaring keeps dx² + dy² from overflowing or
    ''' underflowing for extreme inputs. For example, dx = 3 and dy = 4 give scale 4 and sqrt(0.75²
    ''' + 1²) = 1.25, so the result is 5.
    ''' </summary>
    Public Shared Function Distance2D(x1 As Double, y1 As Double, x2 As Double, y2 As Double) As Double
        Dim dx As Double = x2 - x1
        Dim dy As Double = y2 - y1
        Dim scale As Double = Math.Max(Math.Abs(dx), Math.Abs(dy))
        If scale = 0 Then Return 0
        dx /= scale
        dy /= scale
        Return scale * Math.Sqrt(dx * dx + dy * dy)
    End Function

    ''' <summary>
    ''' Reads either a "ПК" station or a plain number with a dot or comma decimal. On failure it
    ''' returns False and leaves station untouched. "ПК12+34,5" gives 12 × 100 + 34.5 = 1234.5.
    ''' "ПК-1+20" gives -80. "1234,5" gives 1234.5.
    ''' </summary>
    Public Shared Function TryParseStation(text As String, ByRef station As Double) As Boolean
        If String.IsNullOrWhiteSpace(text) Then Return False
        Dim trimmed As String = text.Trim()
        Dim match As Match = StationPattern.Match(trimmed)
        Dim value As Double
        If match.Success Then
            Dim picket As Long
            Dim plus As Double
            ' The plus part is checked again against [0, 100), so it never carries into the
            ' picket. The finiteness test covers overflow of very long digit strings.
            If Not Long.TryParse(match.Groups(1).Value, NumberStyles.Integer, CultureInfo.InvariantCulture, picket) OrElse
               Not Double.TryParse(match.Groups(2).Value.Replace(",", "."), NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, plus) OrElse
               Not IsFinite(plus) OrElse plus < 0 OrElse plus >= 100 Then
                Return False
            End If
            ' The picket is signed and plus is added unsigned, so negative stations count up from
            ' the lower picket: picket -1 with plus 20 lands at -80.
            value = picket * 100.0 + plus
        ElseIf trimmed.StartsWith("ПК", StringComparison.OrdinalIgnoreCase) OrElse
               Not Double.TryParse(trimmed.Replace(",", "."), NumberStyles.Float, CultureInfo.InvariantCulture, value) Then
            Return False
        End If
        If Not IsFinite(value) Then Return False
        station = value
        Return True
    End Function

    ''' <summary>
    ''' Produces a label that round-trips through TryParseStation, keeping every significant digit
    ''' of the plus part.
    ''' </summary>
    Public Shared Function FormatStation(station As Double) As String
        If Not IsFinite(station) Then
            Throw New ArgumentException("Пикет должен быть конечным числом.", "station")
        End If
        Dim exact As Decimal
        ' The round-trip "R" string is parsed into Decimal so the split into picket and plus uses
        ' exact decimal digits, not binary residue. 1234.5 becomes "ПК12+34,5".
        If Decimal.TryParse(station.ToString("R", CultureInfo.InvariantCulture), NumberStyles.Float, CultureInfo.InvariantCulture, exact) Then
            ' Floor rather than truncation keeps plus in [0, 100) for negative values. -80 gives
            ' picket -1 and plus 20, written "ПК-1+20".
            Dim picket As Decimal = Decimal.Floor(exact / 100D)
            Dim plus As Decimal = exact - picket * 100D
            Return "ПК" & picket.ToString("0", CultureInfo.InvariantCulture) & "+" & plus.ToString("0.############################", CultureInfo.InvariantCulture).Replace(".", ",")
        Else
            Dim wholePicket As Double = Math.Floor(station / 100)
            Dim remainder As Double = station - wholePicket * 100
            Return "ПК" & wholePicket.ToString("0", CultureInfo.InvariantCulture) & "+" & remainder.ToString("0.################", CultureInfo.InvariantCulture).Replace(".", ",")
        End If
    End Function

    ''' <summary>
    ''' Gives a label with exactly three decimals in the plus part, meant for display rather than
    ''' round-tripping.
    ''' </summary>
    Public Shared Function FormatStationDisplay(station As Double) As String
        If Not IsFinite(station) Then
            Throw New ArgumentException("Пикет должен быть конечным числом.", "station")
        End If
        ' Rounding happens before the split, so a value just under a picket boundary moves to the
        ' next picket instead of showing a plus of 100,000. 1299.9996 rounds to 1300 and prints
        ' "ПК13+0,000".
        Dim rounded As Double = Math.Round(station, 3, MidpointRounding.AwayFromZero)
        Dim picket As Double = Math.Floor(rounded / 100)
        Dim plus As Double = rounded - picket * 100
        Return "ПК" & picket.ToString("0", CultureInfo.InvariantCulture) & "+" & plus.ToString("0.000", CultureInfo.InvariantCulture).Replace(".", ",")
    End Function

    ''' <summary>
    ''' Cuts the segment to the band -halfWidth ≤ x ≤ halfWidth, interpolating y linearly. It
    ''' returns Nothing when nothing of the segment lies in the band. The result is always a new
    ''' segment carrying the same SourceKey.
    ''' </summary>
    Public Shared Function ClipToWidth(segment As BridgeSectionSegment, halfWidth As Double) As BridgeSectionSegment
        If Not IsFinite(halfWidth) OrElse halfWidth <= 0 Then
            Throw New ArgumentException("Полуширина сечения должна быть положительным конечным числом.", "halfWidth")
        End If
        If segment Is Nothing Then Return Nothing
        Dim x1 As Double = segment.StartX
        Dim y1 As Double = segment.StartY
        Dim x2 As Double = segment.EndX
        Dim y2 As Double = segment.EndY
        ' This rejects segments lying entirely on one side of the band. After it, at least part of
        ' the x range overlaps the band.
        If Math.Max(x1, x2) < -halfWidth OrElse Math.Min(x1, x2) > halfWidth Then Return Nothing
        Dim dx As Double = x2 - x1
        ' A vertical segment cannot be interpolated along x. It is kept whole when its single x is
        ' inside the band and dropped otherwise.
        If dx = 0 Then
            If x1 < -halfWidth OrElse x1 > halfWidth Then Return Nothing
            Return CopySegment(segment)
        End If
        Dim clippedStartX As Double = x1
        Dim clippedStartY As Double = y1
        Dim clippedEndX As Double = x2
        Dim clippedEndY As Double = y2
        ' Both ratios are measured from the original start point, so clipping the start does not
        ' shift where the end is clipped. For (-2,0)–(2,4) with halfWidth 1, dx is 4. The start
        ' ratio is 0.25, giving (-1,1). The end ratio is 0.75, giving (1,3).
        If clippedStartX < -halfWidth OrElse clippedStartX > halfWidth Then
            Dim limit As Double = If(clippedStartX < -halfWidth, -halfWidth, halfWidth)
            Dim ratio As Double = (limit - x1) / dx
            clippedStartX = limit
            clippedStartY = y1 + ratio * (y2 - y1)
        End If
        If clippedEndX < -halfWidth OrElse clippedEndX > halfWidth Then
            Dim limit As Double = If(clippedEndX < -halfWidth, -halfWidth, halfWidth)
            Dim ratio As Double = (limit - x1) / dx
            clippedEndX = limit
            clippedEndY = y1 + ratio * (y2 - y1)
        End If
        Return New BridgeSectionSegment(clippedStartX, clippedStartY, clippedEndX, clippedEndY, segment.SourceKey)
    End Function

    ''' <summary>
    ''' Segments are grouped by SourceKey (Nothing counts as an empty key) and joined per group.
    ''' Segments from different sources never end up in the same contour. Null segments are skipped.
    ''' </summary>
    Public Shared Function BuildContours(segments As IEnumerable(Of BridgeSectionSegment), tolerance As Double) As List(Of BridgeSectionContour)
        If Not IsFinite(tolerance) OrElse tolerance <= 0 Then
            Throw New ArgumentException("Допуск объединения должен быть положительным конечным числом.", "tolerance")
        End If
        Dim result As New List(Of BridgeSectionContour)()
        If segments Is Nothing Then Return result
        For Each sourceGroup As IGrouping(Of String, BridgeSectionSegment) In segments.Where(Function(segment) segment IsNot Nothing).GroupBy(Function(segment) If(segment.SourceKey, String.Empty), StringComparer.Ordinal)
            BuildSourceContours(sourceGroup, tolerance, result)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns the half-width needed to contain every finite endpoint x with the given margin
    ''' added, but never less than minimumHalfWidth. With minimum 5, margin 0.5 and an endpoint at x
    ''' = -7, the result is 7.5.
    ''' </summary>
    Public Shared Function ComputeRequiredHalfWidth(segments As IEnumerable(Of BridgeSectionSegment), minimumHalfWidth As Double, margin As Double) As Double
        If Not IsFinite(minimumHalfWidth) OrElse minimumHalfWidth <= 0 Then
            Throw New ArgumentException("Минимальная полуширина должна быть положительным конечным числом.", "minimumHalfWidth")
        End If
        If Not IsFinite(margin) OrElse margin < 0 Then
            Throw New ArgumentException("Запас полуширины должен быть неотрицательным конечным числом.", "margin")
        End If
        Dim required As Double = minimumHalfWidth
        If segments Is Nothing Then Return required
        For Each segment As BridgeSectionSegment In segments
            If segment IsNot Nothing Then
                If IsFinite(segment.StartX) Then
                    required = Math.Max(required, Math.Abs(segment.StartX) + margin)
                End If
                If IsFinite(segment.EndX) Then
                    required = Math.Max(required, Math.Abs(segment.EndX) + margin)
                End If
            End If
        Next
        Return required
    End Function

    ''' <summary>
    ''' Takes nine coordinates, x, y and z for each of three vertices. It returns True when the
    ''' vertices' signed distances straddle the frame plane and their projected x range overlaps the
    ''' widened window, both within tolerance. The two ranges are tested separately, so True does
    ''' not prove that the actual cut lies inside the window.
    ''' </summary>
    Public Shared Function TriangleMayIntersectWindow(coordinates As Double(), frame As BridgeSectionFrame, halfWidth As Double, tolerance As Double) As Boolean
        If frame Is Nothing OrElse Not ValidTriangle(coordinates) OrElse Not IsFinite(halfWidth) OrElse halfWidth <= 0 OrElse Not IsFinite(tolerance) OrElse tolerance < 0 Then
            Return False
        End If
        Dim minDistance As Double = Double.PositiveInfinity
        Dim maxDistance As Double = Double.NegativeInfinity
        Dim minX As Double = Double.PositiveInfinity
        Dim maxX As Double = Double.NegativeInfinity
        For vertex As Integer = 0 To 2
            Dim offset As Integer = vertex * 3
            Dim distance As Double = frame.SignedDistance(coordinates(offset), coordinates(offset + 1), coordinates(offset + 2))
            Dim projected As Double() = frame.ProjectPoint(coordinates(offset), coordinates(offset + 1), coordinates(offset + 2))
            minDistance = Math.Min(minDistance, distance)
            maxDistance = Math.Max(maxDistance, distance)
            minX = Math.Min(minX, projected(0))
            maxX = Math.Max(maxX, projected(0))
        Next
        ' The signed-distance range must reach zero from both sides, and the x interval must
        ' overlap [-halfWidth, halfWidth], each widened by tolerance.
        Return minDistance <= tolerance AndAlso maxDistance >= -tolerance AndAlso minX <= halfWidth + tolerance AndAlso maxX >= -halfWidth - tolerance
    End Function

    ''' <summary>
    ''' Each valid triangle is classified by the signed distances of its vertices. Triangles lying
    ''' wholly in the plane contribute their edges to a parity count. Other triangles contribute the
    ''' chord where they cross the plane. All segments are deduplicated by an order-independent
    ''' endpoint key before they are returned.
    ''' </summary>
    Public Shared Function SliceTriangles(triangles As IEnumerable(Of Double()), frame As BridgeSectionFrame, sourceKey As String) As List(Of BridgeSectionSegment)
        If frame Is Nothing Then
            Throw New ArgumentNullException("frame")
        End If
        Dim result As New List(Of BridgeSectionSegment)()
        If triangles Is Nothing Then Return result
        ' The keys here come from SegmentKey. An edge that both neighbouring triangles produce,
        ' such as a shared edge lying in the plane, is therefore stored once.
        Dim segments As New Dictionary(Of String, BridgeSectionSegment)(StringComparer.Ordinal)
        Dim coplanarCounts As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
        Dim coplanarSegments As New Dictionary(Of String, BridgeSectionSegment)(StringComparer.Ordinal)
        Dim coplanarTriangles As New HashSet(Of String)(StringComparer.Ordinal)
        For Each triangle As Double() In triangles
            If ValidTriangle(triangle) Then
                Dim points As Point3() = {New Point3(triangle(0), triangle(1), triangle(2)), New Point3(triangle(3), triangle(4), triangle(5)), New Point3(triangle(6), triangle(7), triangle(8))}
                Dim distances As Double() = {frame.SignedDistance(points(0).X, points(0).Y, points(0).Z), frame.SignedDistance(points(1).X, points(1).Y, points(1).Z), frame.SignedDistance(points(2).X, points(2).Y, points(2).Z)}
                Dim onPlane As Boolean() = {Math.Abs(distances(0)) <= GeometryTolerance, Math.Abs(distances(1)) <= GeometryTolerance, Math.Abs(distances(2)) <= GeometryTolerance}
                ' A coplanar triangle is counted once, by its projected vertex set, even if the
                ' input lists it twice. Each of its three edges then increments a per-edge
                ' counter.
                If onPlane.Count(Function(value) value) = 3 Then
                    If coplanarTriangles.Add(TriangleKey(points, frame)) Then
                        AddCoplanarEdge(points(0), points(1), frame, sourceKey, coplanarCounts, coplanarSegments)
                        AddCoplanarEdge(points(1), points(2), frame, sourceKey, coplanarCounts, coplanarSegments)
                        AddCoplanarEdge(points(2), points(0), frame, sourceKey, coplanarCounts, coplanarSegments)
                    End If
                Else
                    ' Vertices on the plane are taken directly, and edges that strictly cross the
                    ' plane add interpolated points. One touching vertex gives only one point and
                    ' produces nothing. Two vertices on the plane give that edge.
                    Dim intersections As New List(Of Point3)()
                    For index As Integer = 0 To 2
                        If onPlane(index) Then
                            AddUniquePoint(intersections, points(index))
                        End If
                    Next
                    AddEdgeIntersection(points(0), distances(0), points(1), distances(1), intersections)
                    AddEdgeIntersection(points(1), distances(1), points(2), distances(2), intersections)
                    AddEdgeIntersection(points(2), distances(2), points(0), distances(0), intersections)
                    If intersections.Count = 2 Then
                        AddSegment(segments, ProjectSegment(intersections(0), intersections(1), frame, sourceKey))
                    End If
                End If
            End If
        Next
        ' An edge shared by two coplanar triangles is counted twice and cancels out. Odd counts
        ' are left only on the outline of the coplanar region, so only that outline is emitted.
        For Each pair As KeyValuePair(Of String, Integer) In coplanarCounts
            If pair.Value Mod 2 = 1 Then
                AddSegment(segments, coplanarSegments(pair.Key))
            End If
        Next
        result.AddRange(segments.Values)
        Return result
    End Function

    ''' <summary>
    ''' Adds the crossing point only when neither end lies on the plane and the ends lie on opposite
    ''' sides. The ratio is d1 / (d1 - d2), so d1 = 2 and d2 = -6 give 0.25 along the edge from
    ''' first.
    ''' </summary>
    Private Shared Sub AddEdgeIntersection(first As Point3, firstDistance As Double, second As Point3, secondDistance As Double, intersections As List(Of Point3))
        If Not (Math.Abs(firstDistance) <= GeometryTolerance) AndAlso Not (Math.Abs(secondDistance) <= GeometryTolerance) AndAlso (firstDistance > 0) <> (secondDistance > 0) Then
            Dim ratio As Double = firstDistance / (firstDistance - secondDistance)
            AddUniquePoint(intersections, New Point3(first.X + ratio * (second.X - first.X), first.Y + ratio * (second.Y - first.Y), first.Z + ratio * (second.Z - first.Z)))
        End If
    End Sub

    ''' <summary>
    ''' Every segment passed in here shares one SourceKey. Each segment contributes two separate
    ''' endpoint records. Segments whose start and end are identical are skipped. Segments no longer
    ''' than tolerance still add their endpoints, which can bridge welds, but they add no edge.
    ''' </summary>
    Private Shared Sub BuildSourceContours(segments As IEnumerable(Of BridgeSectionSegment), tolerance As Double, result As IList(Of BridgeSectionContour))
        Dim sourceKey As String = String.Empty
        Dim endpoints As New List(Of ContourEndpoint)()
        Dim rawEdges As New List(Of RawContourEdge)()
        For Each segment As BridgeSectionSegment In segments
            sourceKey = If(segment.SourceKey, String.Empty)
            If IsFinite(segment.StartX) AndAlso IsFinite(segment.StartY) AndAlso IsFinite(segment.EndX) AndAlso IsFinite(segment.EndY) Then
                If segment.StartX <> segment.EndX OrElse segment.StartY <> segment.EndY Then
                    Dim length As Double = Distance2D(segment.StartX, segment.StartY, segment.EndX, segment.EndY)
                    Dim startIndex As Integer = endpoints.Count
                    endpoints.Add(New ContourEndpoint(segment.StartX, segment.StartY, startIndex))
                    Dim endIndex As Integer = endpoints.Count
                    endpoints.Add(New ContourEndpoint(segment.EndX, segment.EndY, endIndex))
                    If length > tolerance Then
                        rawEdges.Add(New RawContourEdge(startIndex, endIndex))
                    End If
                End If
            End If
        Next
        ' Without any edge there is nothing to walk, and welding would be wasted work.
        If rawEdges.Count = 0 Then Return

        WeldEndpoints(endpoints, tolerance)

        ' Only endpoints of kept edges feed the averaged node positions. Endpoints of too-short
        ' segments influence which points merge but not where the merged node lies.
        Dim usedEndpoints As New HashSet(Of Integer)()
        For Each rawEdge As RawContourEdge In rawEdges
            usedEndpoints.Add(rawEdge.First)
            usedEndpoints.Add(rawEdge.Second)
        Next

        Dim sums As New Dictionary(Of Integer, Double())()
        For index As Integer = 0 To endpoints.Count - 1
            If usedEndpoints.Contains(index) Then
                Dim root As Integer = FindRoot(endpoints, index)
                Dim sum As Double() = Nothing
                If Not sums.TryGetValue(root, sum) Then
                    sum = New Double(2) {}
                    sums.Add(root, sum)
                End If
                sum(0) += endpoints(index).X
                sum(1) += endpoints(index).Y
                sum(2) += 1
            End If
        Next

        ' Each welded group becomes one node placed at the mean of its used endpoints. For
        ' example, ends at (0,0) and (0.002,0) welded together sit at (0.001,0).
        Dim nodes As New Dictionary(Of Integer, ContourNode)()
        For Each pair As KeyValuePair(Of Integer, Double()) In sums
            nodes.Add(pair.Key, New ContourNode(pair.Value(0) / pair.Value(2), pair.Value(1) / pair.Value(2)))
        Next

        Dim edges As New List(Of ContourEdge)()
        Dim edgeKeys As New HashSet(Of String)(StringComparer.Ordinal)
        ' An edge whose two ends welded into the same group is dropped, because it would be a
        ' self-loop. Parallel edges between the same pair of groups are kept once, keyed by the
        ' ordered root pair.
        For Each rawEdge As RawContourEdge In rawEdges
            Dim firstRoot As Integer = FindRoot(endpoints, rawEdge.First)
            Dim secondRoot As Integer = FindRoot(endpoints, rawEdge.Second)
            If firstRoot <> secondRoot Then
                Dim key As String = Math.Min(firstRoot, secondRoot).ToString(CultureInfo.InvariantCulture) & "|" & Math.Max(firstRoot, secondRoot).ToString(CultureInfo.InvariantCulture)
                If edgeKeys.Add(key) Then
                    Dim firstNode As ContourNode = nodes(firstRoot)
                    Dim secondNode As ContourNode = nodes(secondRoot)
                    Dim newEdge As New ContourEdge(firstNode, secondNode)
                    edges.Add(newEdge)
                    firstNode.Edges.Add(newEdge)
                    secondNode.Edges.Add(newEdge)
                End If
            End If
        Next

        ' Walks start first at nodes whose degree is not two, which are free ends and junctions.
        ' This yields the open chains, and branches are split at junctions.
        For Each node As ContourNode In nodes.Values.Where(Function(item) Not (item.Edges.Count = 2))
            For Each edge As ContourEdge In node.Edges
                If Not edge.Used Then
                    Dim points As List(Of Double()) = WalkContour(node, edge)
                    Dim closed As Boolean = RemoveRepeatedClosingPoint(points, tolerance)
                    AddWalkedContour(result, points, closed, sourceKey)
                End If
            Next
        Next

        ' Any edge still unused after that belongs to a cycle made only of degree-two nodes. Such
        ' cycles are walked into closed loops.
        For Each edge As ContourEdge In edges
            If Not edge.Used Then
                Dim points As List(Of Double()) = WalkContour(edge.First, edge)
                Dim closed As Boolean = RemoveRepeatedClosingPoint(points, tolerance)
                AddWalkedContour(result, points, closed, sourceKey)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Merges endpoints that are within tolerance on both axes, using a grid whose cell size equals
    ''' tolerance. Points that close always lie in the same or an adjacent cell, so only the 3×3
    ''' neighbourhood is searched. Merging is transitive, so a chain of close points joins even when
    ''' its ends are farther apart than tolerance.
    ''' </summary>
    Private Shared Sub WeldEndpoints(endpoints As IList(Of ContourEndpoint), tolerance As Double)
        Dim buckets As New Dictionary(Of String, List(Of Integer))(StringComparer.Ordinal)
        For index As Integer = 0 To endpoints.Count - 1
            Dim endpoint As ContourEndpoint = endpoints(index)
            ' Adding 0.0 turns a negative zero into positive zero, so cells on either side of zero
            ' format to the same "0" key instead of "-0".
            Dim cellX As Double = Math.Floor(endpoint.X / tolerance) + 0.0
            Dim cellY As Double = Math.Floor(endpoint.Y / tolerance) + 0.0
            For offsetX As Integer = -1 To 1
                For offsetY As Integer = -1 To 1
                    Dim neighbours As List(Of Integer) = Nothing
                    If buckets.TryGetValue(BucketKey(cellX + offsetX, cellY + offsetY), neighbours) Then
                        For Each otherIndex As Integer In neighbours
                            Dim candidate As ContourEndpoint = endpoints(otherIndex)
                            If SamePoint(endpoint.X, endpoint.Y, candidate.X, candidate.Y, tolerance) Then
                                UnionRoots(endpoints, index, otherIndex)
                            End If
                        Next
                    End If
                Next
            Next
            ' The current point is added to its own cell only after the search. It is therefore
            ' never compared with itself, and each pair is tested once.
            Dim key As String = BucketKey(cellX, cellY)
            Dim bucket As List(Of Integer) = Nothing
            If Not buckets.TryGetValue(key, bucket) Then
                bucket = New List(Of Integer)()
                buckets.Add(key, bucket)
            End If
            bucket.Add(index)
        Next
    End Sub

    Private Shared Function BucketKey(x As Double, y As Double) As String
        Return x.ToString("R", CultureInfo.InvariantCulture) & "|" & y.ToString("R", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Follows parent links up to the representative. The second loop then points every node on the
    ''' path straight at the root, so later lookups are shorter.
    ''' </summary>
    Private Shared Function FindRoot(endpoints As IList(Of ContourEndpoint), index As Integer) As Integer
        Dim root As Integer = index
        Do While endpoints(root).Parent <> root
            root = endpoints(root).Parent
        Loop
        Do While endpoints(index).Parent <> index
            Dim nextIndex As Integer = endpoints(index).Parent
            endpoints(index).Parent = root
            index = nextIndex
        Loop
        Return root
    End Function

    ''' <summary>
    ''' Union by rank: the shallower tree is hung under the deeper one. Rank grows only when two
    ''' equal-rank roots are joined.
    ''' </summary>
    Private Shared Sub UnionRoots(endpoints As IList(Of ContourEndpoint), first As Integer, second As Integer)
        Dim firstRoot As Integer = FindRoot(endpoints, first)
        Dim secondRoot As Integer = FindRoot(endpoints, second)
        If firstRoot = secondRoot Then Return
        If endpoints(firstRoot).Rank < endpoints(secondRoot).Rank Then
            endpoints(firstRoot).Parent = secondRoot
            Return
        End If
        endpoints(secondRoot).Parent = firstRoot
        If endpoints(firstRoot).Rank = endpoints(secondRoot).Rank Then
            endpoints(firstRoot).Rank += 1
        End If
    End Sub

    ''' <summary>
    ''' A walk around a loop ends back at its start node. That duplicate is removed and True is
    ''' returned. Fewer than three points is never treated as closed.
    ''' </summary>
    Private Shared Function RemoveRepeatedClosingPoint(points As List(Of Double()), tolerance As Double) As Boolean
        If points.Count <= 2 OrElse Not SamePoint(points(0)(0), points(0)(1), points(points.Count - 1)(0), points(points.Count - 1)(1), tolerance) Then
            Return False
        End If
        points.RemoveAt(points.Count - 1)
        Return True
    End Function

    ''' <summary>
    ''' Marks each traversed edge as used and keeps going through degree-two nodes. It stops on
    ''' returning to start, on reaching a node of another degree, or when no unused edge is left. At
    ''' a degree-two node the entry edge is already marked, so the unused one is the way onward.
    ''' </summary>
    Private Shared Function WalkContour(start As ContourNode, firstEdge As ContourEdge) As List(Of Double())
        Dim points As New List(Of Double()) From {New Double() {start.X, start.Y}}
        Dim current As ContourNode = start
        Dim edge As ContourEdge = firstEdge
        Do
            edge.Used = True
            current = edge.Other(current)
            points.Add(New Double() {current.X, current.Y})
            If current Is start OrElse current.Edges.Count <> 2 Then Exit Do
            edge = current.Edges.FirstOrDefault(Function(candidate) Not candidate.Used)
        Loop While edge IsNot Nothing
        Return points
    End Function

    ''' <summary>
    ''' A walk with fewer than two points forms no line and is discarded.
    ''' </summary>
    Private Shared Sub AddWalkedContour(result As IList(Of BridgeSectionContour), points As List(Of Double()), closed As Boolean, sourceKey As String)
        If points IsNot Nothing AndAlso points.Count >= 2 Then
            result.Add(New BridgeSectionContour(points, closed, sourceKey))
        End If
    End Sub

    Private Shared Sub AddUniquePoint(points As List(Of Point3), point As Point3)
        If Not points.Any(Function(existing) SamePoint(existing, point)) Then
            points.Add(point)
        End If
    End Sub

    ''' <summary>
    ''' Records one occurrence of a projected coplanar edge. The stored segment keeps the direction
    ''' of its first occurrence. An edge that projects to a single point is ignored.
    ''' </summary>
    Private Shared Sub AddCoplanarEdge(first As Point3, second As Point3, frame As BridgeSectionFrame, sourceKey As String, counts As Dictionary(Of String, Integer), segments As Dictionary(Of String, BridgeSectionSegment))
        Dim segment As BridgeSectionSegment = ProjectSegment(first, second, frame, sourceKey)
        If segment Is Nothing Then Return
        Dim key As String = SegmentKey(segment)
        Dim count As Integer
        counts.TryGetValue(key, count)
        counts(key) = count + 1
        If Not segments.ContainsKey(key) Then
            segments.Add(key, segment)
        End If
    End Sub

    ''' <summary>
    ''' Maps both 3D points into frame-local 2D. It returns Nothing when they coincide within
    ''' GeometryTolerance, so degenerate segments never enter the results.
    ''' </summary>
    Private Shared Function ProjectSegment(first As Point3, second As Point3, frame As BridgeSectionFrame, sourceKey As String) As BridgeSectionSegment
        Dim projectedFirst As Double() = frame.ProjectPoint(first.X, first.Y, first.Z)
        Dim projectedSecond As Double() = frame.ProjectPoint(second.X, second.Y, second.Z)
        If SamePoint(projectedFirst(0), projectedFirst(1), projectedSecond(0), projectedSecond(1)) Then
            Return Nothing
        End If
        Return New BridgeSectionSegment(projectedFirst(0), projectedFirst(1), projectedSecond(0), projectedSecond(1), sourceKey)
    End Function

    Private Shared Sub AddSegment(segments As Dictionary(Of String, BridgeSectionSegment), segment As BridgeSectionSegment)
        If segment Is Nothing Then Return
        Dim key As String = SegmentKey(segment)
        If Not segments.ContainsKey(key) Then
            segments.Add(key, segment)
        End If
    End Sub

    ''' <summary>
    ''' The two endpoint keys are sorted, so A→B and B→A produce the same key and a segment is
    ''' deduplicated regardless of direction.
    ''' </summary>
    Private Shared Function SegmentKey(segment As BridgeSectionSegment) As String
        Dim startKey As String = PointKey(segment.StartX, segment.StartY)
        Dim endKey As String = PointKey(segment.EndX, segment.EndY)
        If String.CompareOrdinal(startKey, endKey) > 0 Then
            Dim swap As String = startKey
            startKey = endKey
            endKey = swap
        End If
        Return startKey & "|" & endKey
    End Function

    ''' <summary>
    ''' Coordinates are rounded to 8 decimals so that values differing only by float noise normally
    ''' map to the same key.
    ''' </summary>
    Private Shared Function PointKey(x As Double, y As Double) As String
        Return Math.Round(x, 8).ToString("R", CultureInfo.InvariantCulture) & "," & Math.Round(y, 8).ToString("R", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Sorting the three projected vertex keys makes the key independent of vertex order and
    ''' winding.
    ''' </summary>
    Private Shared Function TriangleKey(points As Point3(), frame As BridgeSectionFrame) As String
        Dim keys As New List(Of String)(3)
        For Each point As Point3 In points
            Dim projected As Double() = frame.ProjectPoint(point.X, point.Y, point.Z)
            keys.Add(PointKey(projected(0), projected(1)))
        Next
        keys.Sort(StringComparer.Ordinal)
        Return String.Join("|", keys)
    End Function

    Private Shared Function CopySegment(segment As BridgeSectionSegment) As BridgeSectionSegment
        Return New BridgeSectionSegment(segment.StartX, segment.StartY, segment.EndX, segment.EndY, segment.SourceKey)
    End Function

    ''' <summary>
    ''' Requires at least nine finite values. Anything after the ninth is ignored.
    ''' </summary>
    Private Shared Function ValidTriangle(coordinates As Double()) As Boolean
        If coordinates Is Nothing OrElse coordinates.Length < 9 Then Return False
        For index As Integer = 0 To 8
            If Not IsFinite(coordinates(index)) Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' These comparisons are per-axis box tests, not Euclidean distance: each coordinate difference
    ''' must be within the tolerance.
    ''' </summary>
    Private Shared Function SamePoint(first As Point3, second As Point3) As Boolean
        Return Math.Abs(first.X - second.X) <= GeometryTolerance AndAlso Math.Abs(first.Y - second.Y) <= GeometryTolerance AndAlso Math.Abs(first.Z - second.Z) <= GeometryTolerance
    End Function

    Private Shared Function SamePoint(firstX As Double, firstY As Double, secondX As Double, secondY As Double) As Boolean
        Return Math.Abs(firstX - secondX) <= GeometryTolerance AndAlso Math.Abs(firstY - secondY) <= GeometryTolerance
    End Function

    Private Shared Function SamePoint(firstX As Double, firstY As Double, secondX As Double, secondY As Double, tolerance As Double) As Boolean
        Return Math.Abs(firstX - secondX) <= tolerance AndAlso Math.Abs(firstY - secondY) <= tolerance
    End Function

    Private Shared Function IsFinite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

    ''' <summary>
    ''' A union-find record. Parent starts as the record's own index, so each endpoint begins as its
    ''' own group. Rank starts at zero.
    ''' </summary>
    Private NotInheritable Class ContourEndpoint
        Friend ReadOnly X As Double
        Friend ReadOnly Y As Double

        Friend Sub New(xValue As Double, yValue As Double, index As Integer)
            X = xValue
            Y = yValue
            Parent = index
        End Sub

        Friend Property Parent As Integer

        Friend Property Rank As Integer
    End Class

    Private Structure RawContourEdge
        Friend ReadOnly First As Integer
        Friend ReadOnly Second As Integer

        Friend Sub New(firstIndex As Integer, secondIndex As Integer)
            First = firstIndex
            Second = secondIndex
        End Sub
    End Structure

    Private Structure Point3
        Friend ReadOnly X As Double
        Friend ReadOnly Y As Double
        Friend ReadOnly Z As Double

        Friend Sub New(xValue As Double, yValue As Double, zValue As Double)
            X = xValue
            Y = yValue
            Z = zValue
        End Sub
    End Structure

    ''' <summary>
    ''' Edges holds every deduplicated edge that touches the node. Its count is the degree that
    ''' decides where walks start and stop.
    ''' </summary>
    Private NotInheritable Class ContourNode
        Friend ReadOnly X As Double
        Friend ReadOnly Y As Double
        Friend ReadOnly Edges As New List(Of ContourEdge)()

        Friend Sub New(xValue As Double, yValue As Double)
            X = xValue
            Y = yValue
        End Sub
    End Class

    Private NotInheritable Class ContourEdge
        Friend ReadOnly First As ContourNode
        Friend ReadOnly Second As ContourNode

        Friend Sub New(firstNode As ContourNode, secondNode As ContourNode)
            First = firstNode
            Second = secondNode
        End Sub

        ''' <summary>
        ''' Set by WalkContour so each edge ends up in exactly one emitted contour.
        ''' </summary>
        Friend Property Used As Boolean

        ''' <summary>
        ''' Returns the opposite end. Any node that is not First gets First back.
        ''' </summary>
        Friend Function Other(node As ContourNode) As ContourNode
            If node IsNot First Then
                Return First
            End If
            Return Second
        End Function
    End Class

End Class
