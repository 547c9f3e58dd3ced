''' <summary>Pure 2D section annotation geometry.</summary>
Friend NotInheritable Class BridgeSectionAnnotationGeometry
    ''' <summary>
    ''' Private constructor: the class only exposes shared members and is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    '/ <summary>Finds the best local snap candidate over an in-memory spatial segment window.</summary>
    '/ <param name="point">Source XY point.</param>
    '/ <param name="segments">Spatial segment candidates.</param>
    '/ <param name="tolerance">Maximum XY snap distance.</param>
    '/ <returns>Deterministic endpoint/intersection/nearest result.</returns>
    Public Shared Function FindSnap(point As Double(), segments As IEnumerable(Of BridgeSectionSegment), tolerance As Double) As BridgeSectionSnapResult
        ' Passes the All mask, so the endpoint, then intersection, then nearest priority of
        ' FindSnapWithModes applies with no mode switched off.
        Return FindSnapWithModes(point, segments, tolerance, BridgeSectionSnapModes.All)
    End Function

    '/ <summary>Finds a deterministic pure-geometry snap within explicit snap modes.</summary>
    '/ <param name="point">Source XY point.</param>
    '/ <param name="segments">Spatial segment candidates.</param>
    '/ <param name="tolerance">Maximum XY snap distance; zero allows only exact coordinates.</param>
    '/ <param name="modes">Enabled snap modes.</param>
    '/ <returns>Endpoint, intersection or nearest result; Kind=None when modes are disabled or no candidate is within tolerance.</returns>
    Public Shared Function FindSnapWithModes(point As Double(),
                                             segments As IEnumerable(Of BridgeSectionSegment),
                                             tolerance As Double,
                                             modes As BridgeSectionSnapModes) As BridgeSectionSnapResult
        ' Null points, arrays that do not have exactly two elements, and non-finite coordinates
        ' are rejected with ArgumentException before any segment is read.
        ValidatePoint(point, NameOf(point))
        ' NaN must be rejected explicitly: with a NaN tolerance every later "distance > tolerance"
        ' and "distance > best" comparison is false, so every candidate would be accepted.
        If Double.IsNaN(tolerance) OrElse Double.IsInfinity(tolerance) OrElse tolerance < 0.0# Then
            Throw New ArgumentException("Допуск привязки должен быть конечным неотрицательным числом.",
                                        NameOf(tolerance))
        End If
        ' A null sequence counts as empty. Null, non-finite and zero-length segments are dropped
        ' once here. The list is materialized so that all three passes see the same candidates
        ' without enumerating the source again.
        Dim candidates As List(Of BridgeSectionSegment) =
            If(segments, Enumerable.Empty(Of BridgeSectionSegment)()).
            Where(Function(item) item IsNot Nothing AndAlso IsFiniteSegment(item) AndAlso Not IsDegenerate(item)).
            ToList()

        ' The endpoint pass runs first and returns on any hit, so an endpoint within tolerance
        ' beats a closer intersection or nearest point.
        If (modes And BridgeSectionSnapModes.Endpoint) <> BridgeSectionSnapModes.None Then
            Dim endpointPoint As Double() = Nothing
            ' The best distance starts at the tolerance, so the first accepted endpoint must lie
            ' within it. ConsiderCandidate replaces the best on ties, so among equally close
            ' endpoints (for example, a vertex shared by two segments) the last one visited is
            ' reported.
            Dim endpointDistance As Double = tolerance
            Dim endpointSegment As BridgeSectionSegment = Nothing
            For Each segment As BridgeSectionSegment In candidates
                ConsiderCandidate(point, segment.StartX, segment.StartY, segment, tolerance,
                                  endpointDistance, endpointPoint, endpointSegment)
                ConsiderCandidate(point, segment.EndX, segment.EndY, segment, tolerance,
                                  endpointDistance, endpointPoint, endpointSegment)
            Next
            If endpointPoint IsNot Nothing Then
                Dim firstEndpointSegment As BridgeSectionSegment = Nothing
                Dim secondEndpointSegment As BridgeSectionSegment = Nothing
                ' When intersection mode is on and two segments from different sources cross
                ' within 1e-7 of this endpoint, that pair is reported. Otherwise only the owning
                ' segment is reported, and the second stays Nothing because FindIntersectionPairAt
                ' resets its outputs before searching.
                If (modes And BridgeSectionSnapModes.Intersection) = BridgeSectionSnapModes.None OrElse
                   Not FindIntersectionPairAt(endpointPoint, candidates,
                                              firstEndpointSegment, secondEndpointSegment) Then
                    firstEndpointSegment = endpointSegment
                End If
                ' Kind remains Endpoint even when an intersecting pair is attached.
                Return New BridgeSectionSnapResult(
                    BridgeSectionSnapKind.Endpoint, endpointPoint,
                    firstEndpointSegment, secondEndpointSegment)
            End If
        End If

        If (modes And BridgeSectionSnapModes.Intersection) <> BridgeSectionSnapModes.None Then
            ' An intersection within tolerance of the point lies on both segments, so each
            ' segment's bounding box grown by the tolerance must contain the point; this prunes
            ' pairs cheaply. Sorting makes the pair scan independent of input order.
            Dim orderedCandidates As List(Of BridgeSectionSegment) =
                OrderedSegments(
                    candidates.Where(Function(segment) BoundsContain(segment, point, tolerance)))
            Dim intersectionPoint As Double() = Nothing
            Dim intersectionDistance As Double = tolerance
            Dim firstSegment As BridgeSectionSegment = Nothing
            Dim secondSegment As BridgeSectionSegment = Nothing
            ' The pair scan visits each unordered pair once (first index below second), so its
            ' cost is quadratic in the filtered candidate count.
            For firstIndex As Integer = 0 To orderedCandidates.Count - 2
                For secondIndex As Integer = firstIndex + 1 To orderedCandidates.Count - 1
                    If Not CanCreateIntersectionPair(
                        orderedCandidates(firstIndex), orderedCandidates(secondIndex)) Then Continue For
                    Dim intersection As Double() = Nothing
                    If Not TryIntersectSegments(orderedCandidates(firstIndex),
                                                orderedCandidates(secondIndex),
                                                intersection) Then Continue For
                    Dim distance As Double =
                        BridgeSectionGeometry.Distance2D(point(0), point(1),
                                                         intersection(0), intersection(1))
                    ' Strict improvement is required, so among equally close intersections the
                    ' first pair in sorted order is kept. The endpoint and nearest passes do the
                    ' opposite and give ties to the later candidate.
                    If distance > tolerance OrElse
                       (intersectionPoint IsNot Nothing AndAlso distance >= intersectionDistance) Then Continue For
                    intersectionPoint = intersection
                    intersectionDistance = distance
                    firstSegment = orderedCandidates(firstIndex)
                    secondSegment = orderedCandidates(secondIndex)
                Next
            Next
            If intersectionPoint IsNot Nothing Then
                Return New BridgeSectionSnapResult(
                    BridgeSectionSnapKind.Intersection, intersectionPoint,
                    firstSegment, secondSegment)
            End If
        End If

        If (modes And BridgeSectionSnapModes.Nearest) <> BridgeSectionSnapModes.None Then
            Dim nearestPoint As Double() = Nothing
            Dim nearestDistance As Double = tolerance
            Dim nearestSegment As BridgeSectionSegment = Nothing
            For Each segment As BridgeSectionSegment In candidates
                ' The projection is clamped to the segment, so a point lying beyond an end
                ' projects onto that endpoint.
                Dim projected As Double() = ClosestPoint(point, segment)
                ConsiderCandidate(point, projected(0), projected(1), segment, tolerance,
                                  nearestDistance, nearestPoint, nearestSegment)
            Next
            If nearestPoint IsNot Nothing Then
                Return New BridgeSectionSnapResult(
                    BridgeSectionSnapKind.Nearest, nearestPoint, nearestSegment, Nothing)
            End If
        End If

        ' No enabled mode matched, so the unchanged input point is returned with no segments.
        Return New BridgeSectionSnapResult(BridgeSectionSnapKind.None, point, Nothing, Nothing)
    End Function

    '/ <summary>Resolves a planar linear dimension line.</summary>
    '/ <param name="first">First dimension definition point.</param>
    '/ <param name="second">Second dimension definition point.</param>
    '/ <param name="placement">Dimension line placement point.</param>
    '/ <returns>Orthogonal LINEAR dimension geometry.</returns>
    Public Shared Function ResolveLinearDimension(first As Double(),
                                                  second As Double(),
                                                  placement As Double()) As BridgeSectionLinearDimension
        ValidatePoint(first, NameOf(first))
        ValidatePoint(second, NameOf(second))
        ValidatePoint(placement, NameOf(placement))

        ' Absolute extents make the measurement independent of which point comes first. The
        ' definition point always takes its fixed coordinate from second.
        Dim deltaX As Double = System.Math.Abs(second(0) - first(0))
        Dim deltaY As Double = System.Math.Abs(second(1) - first(1))
        If deltaX = 0.0# AndAlso deltaY = 0.0# Then
            Throw New ArgumentException("Точки размера должны различаться.")
        End If
        ' A horizontal pair can only get a horizontal dimension, whatever the placement. The line
        ' runs at placement's Y through second's X.
        If deltaY = 0.0# Then
            Return New BridgeSectionLinearDimension(0.0#, deltaX,
                                                    New Double() {second(0), placement(1)})
        End If
        If deltaX = 0.0# Then
            Return New BridgeSectionLinearDimension(System.Math.PI / 2.0#, deltaY,
                                                    New Double() {placement(0), second(1)})
        End If

        Dim centerX As Double = (first(0) + second(0)) / 2.0#
        Dim centerY As Double = (first(1) + second(1)) / 2.0#
        ' For a diagonal pair, a placement farther from the midpoint vertically than horizontally
        ' (ties included) gives a horizontal dimension. For example, first (0,0), second (4,3) and
        ' placement (2,10) give center (2,1.5) and offsets 8.5 vs 0, so rotation is 0, measurement
        ' 4 and definition point (4,10).
        If System.Math.Abs(placement(1) - centerY) >= System.Math.Abs(placement(0) - centerX) Then
            Return New BridgeSectionLinearDimension(0.0#, deltaX,
                                                    New Double() {second(0), placement(1)})
        End If
        ' Otherwise the dimension is vertical: rotation is pi/2, the measurement is the Y extent,
        ' and the line passes through placement's X at second's Y.
        Return New BridgeSectionLinearDimension(System.Math.PI / 2.0#, deltaY,
                                                New Double() {placement(0), second(1)})
    End Function

    ''' <summary>
    ''' Best-so-far updater shared by the endpoint and nearest passes. It rejects anything beyond
    ''' tolerance or strictly farther than the current best, so an equal distance overwrites the
    ''' previous choice together with its segment.
    ''' </summary>
    Private Shared Sub ConsiderCandidate(point As Double(),
                                         x As Double,
                                         y As Double,
                                         segment As BridgeSectionSegment,
                                         tolerance As Double,
                                         ByRef bestDistance As Double,
                                         ByRef bestPoint As Double(),
                                         ByRef bestSegment As BridgeSectionSegment)
        Dim distance As Double = BridgeSectionGeometry.Distance2D(point(0), point(1), x, y)
        If distance > tolerance OrElse distance > bestDistance Then Return
        bestDistance = distance
        bestPoint = New Double() {x, y}
        bestSegment = segment
    End Sub

    ''' <summary>
    ''' Returns the crossing point of two finite, non-degenerate segments, including touches at
    ''' their ends. It returns False with a Nothing output for invalid, parallel or collinear input.
    ''' Both intersection searches rely on it.
    ''' </summary>
    Friend Shared Function TryIntersectSegments(first As BridgeSectionSegment,
                                                second As BridgeSectionSegment,
                                                ByRef intersection As Double()) As Boolean
        intersection = Nothing
        If first Is Nothing OrElse second Is Nothing OrElse
           Not IsFiniteSegment(first) OrElse Not IsFiniteSegment(second) OrElse
           IsDegenerate(first) OrElse IsDegenerate(second) Then Return False

        Dim firstX As Double = first.EndX - first.StartX
        Dim firstY As Double = first.EndY - first.StartY
        Dim secondX As Double = second.EndX - second.StartX
        Dim secondY As Double = second.EndY - second.StartY
        ' 2D cross product of the two direction vectors; it is zero when the segments are
        ' parallel.
        Dim denominator As Double = Cross(firstX, firstY, secondX, secondY)
        Dim magnitude As Double =
            System.Math.Sqrt((firstX * firstX + firstY * firstY) *
                             (secondX * secondX + secondY * secondY))
        ' The parallel test scales with both lengths: |r×s| ≤ 1e-12·|r|·|s| means the sine of the
        ' angle between them is at most 1e-12, so the threshold does not depend on drawing units.
        ' Overlapping collinear segments also stop here and yield no intersection.
        If System.Math.Abs(denominator) <= magnitude * 0.000000000001 Then Return False

        Dim deltaX As Double = second.StartX - first.StartX
        Dim deltaY As Double = second.StartY - first.StartY
        ' These are the parameters where first.Start + t·r equals second.Start + u·s. For example,
        ' (0,0)-(2,0) with (1,-1)-(1,1) gives r×s = 4, delta (1,-1), t = 2/4 = 0.5 and u = 2/4 =
        ' 0.5, so the point is (1,0).
        Dim firstRatio As Double = Cross(deltaX, deltaY, secondX, secondY) / denominator
        Dim secondRatio As Double = Cross(deltaX, deltaY, firstX, firstY) / denominator
        ' Parameters outside [0,1] by up to 1e-12 still count, so segments that meet exactly at an
        ' end are not lost to rounding. They are then clamped back onto the segments.
        If Not IsFinite(firstRatio) OrElse Not IsFinite(secondRatio) OrElse
           firstRatio < -0.000000000001 OrElse firstRatio > 1.000000000001 OrElse
           secondRatio < -0.000000000001 OrElse secondRatio > 1.000000000001 Then Return False
        firstRatio = System.Math.Max(0.0#, System.Math.Min(1.0#, firstRatio))
        secondRatio = System.Math.Max(0.0#, System.Math.Min(1.0#, secondRatio))

        Dim firstIntersectionX As Double = first.StartX + firstRatio * firstX
        Dim firstIntersectionY As Double = first.StartY + firstRatio * firstY
        Dim secondIntersectionX As Double = second.StartX + secondRatio * secondX
        Dim secondIntersectionY As Double = second.StartY + secondRatio * secondY
        ' The two evaluations differ only by rounding. Averaging them gives one point that does
        ' not depend on which segment is passed first.
        Dim pointX As Double = (firstIntersectionX + secondIntersectionX) * 0.5
        Dim pointY As Double = (firstIntersectionY + secondIntersectionY) * 0.5
        If Not IsFinite(pointX) OrElse Not IsFinite(pointY) Then Return False
        intersection = {
            pointX,
            pointY
        }
        Return True
    End Function

    ''' <summary>
    ''' Finds the first pair of segments, in sorted order and from distinct sources, whose
    ''' intersection lies within 1e-7 of the given point. Both outputs are reset first, so they are
    ''' Nothing whenever it returns False.
    ''' </summary>
    Private Shared Function FindIntersectionPairAt(point As Double(),
                                                   segments As IEnumerable(Of BridgeSectionSegment),
                                                   ByRef firstSegment As BridgeSectionSegment,
                                                   ByRef secondSegment As BridgeSectionSegment) _
                                                  As Boolean
        firstSegment = Nothing
        secondSegment = Nothing
        Dim candidates As List(Of BridgeSectionSegment) =
            OrderedSegments(segments.Where(Function(segment) BoundsContain(segment, point, 0.0000001)))
        For firstIndex As Integer = 0 To candidates.Count - 2
            For secondIndex As Integer = firstIndex + 1 To candidates.Count - 1
                If Not CanCreateIntersectionPair(candidates(firstIndex), candidates(secondIndex)) Then Continue For
                Dim intersection As Double() = Nothing
                If TryIntersectSegments(candidates(firstIndex), candidates(secondIndex), intersection) AndAlso
                   BridgeSectionGeometry.Distance2D(point(0), point(1), intersection(0), intersection(1)) <= 0.0000001 Then
                    firstSegment = candidates(firstIndex)
                    secondSegment = candidates(secondIndex)
                    Return True
                End If
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' A segment is never paired with itself. A blank key on either side allows the pair, while two
    ''' equal non-blank keys (compared case-sensitively) mark one source and exclude the pair.
    ''' </summary>
    Private Shared Function CanCreateIntersectionPair(first As BridgeSectionSegment,
                                                      second As BridgeSectionSegment) As Boolean
        If first Is Nothing OrElse second Is Nothing OrElse ReferenceEquals(first, second) Then Return False
        If String.IsNullOrWhiteSpace(first.SourceKey) OrElse String.IsNullOrWhiteSpace(second.SourceKey) Then Return True
        Return Not String.Equals(first.SourceKey, second.SourceKey, StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' Gives the total order used for deterministic pair scans: source key, then role (null treated
    ''' as empty, ordinal), then bounding box min X, min Y, max X, max Y, which ignores segment
    ''' direction. OrderBy is stable, so segments tied on every key keep their input order.
    ''' </summary>
    Private Shared Function OrderedSegments(segments As IEnumerable(Of BridgeSectionSegment)) As List(Of BridgeSectionSegment)
        Return segments.OrderBy(Function(item) If(item.SourceKey, String.Empty), StringComparer.Ordinal).
            ThenBy(Function(item) If(item.GeometryRole, String.Empty), StringComparer.Ordinal).
            ThenBy(Function(item) System.Math.Min(item.StartX, item.EndX)).
            ThenBy(Function(item) System.Math.Min(item.StartY, item.EndY)).
            ThenBy(Function(item) System.Math.Max(item.StartX, item.EndX)).
            ThenBy(Function(item) System.Math.Max(item.StartY, item.EndY)).
            ToList()
    End Function

    ''' <summary>
    ''' Inclusive axis-aligned box test, with the box grown by the tolerance on every side.
    ''' </summary>
    Private Shared Function BoundsContain(segment As BridgeSectionSegment, point As Double(), tolerance As Double) As Boolean
        Return point(0) >= System.Math.Min(segment.StartX, segment.EndX) - tolerance AndAlso
               point(0) <= System.Math.Max(segment.StartX, segment.EndX) + tolerance AndAlso
               point(1) >= System.Math.Min(segment.StartY, segment.EndY) - tolerance AndAlso
               point(1) <= System.Math.Max(segment.StartY, segment.EndY) + tolerance
    End Function

    Private Shared Function Cross(firstX As Double, firstY As Double,
                                  secondX As Double, secondY As Double) As Double
        Return firstX * secondY - firstY * secondX
    End Function

    ''' <summary>
    ''' Projects the point onto the segment's line and clamps the ratio to [0,1]; a zero-length
    ''' segment returns its start. For example, segment (0,0)-(10,0) and point (12,3) give ratio
    ''' 1.2, clamped to 1, so the result is (10,0).
    ''' </summary>
    Private Shared Function ClosestPoint(point As Double(), segment As BridgeSectionSegment) As Double()
        Dim vectorX As Double = segment.EndX - segment.StartX
        Dim vectorY As Double = segment.EndY - segment.StartY
        Dim denominator As Double = vectorX * vectorX + vectorY * vectorY
        Dim ratio As Double = 0.0#
        If denominator > 0.0# Then
            ratio = ((point(0) - segment.StartX) * vectorX + (point(1) - segment.StartY) * vectorY) / denominator
            ratio = System.Math.Max(0.0#, System.Math.Min(1.0#, ratio))
        End If
        Return {
            segment.StartX + ratio * vectorX,
            segment.StartY + ratio * vectorY
        }
    End Function

    Private Shared Function IsFiniteSegment(segment As BridgeSectionSegment) As Boolean
        Return IsFinite(segment.StartX) AndAlso IsFinite(segment.StartY) AndAlso
               IsFinite(segment.EndX) AndAlso IsFinite(segment.EndY)
    End Function

    Private Shared Function IsDegenerate(segment As BridgeSectionSegment) As Boolean
        ' Only exact equality counts, so nearly coincident endpoints still form a usable segment.
        Return segment.StartX = segment.EndX AndAlso segment.StartY = segment.EndY
    End Function

    '/ <summary>Validates a two-component XY point.</summary>
    '/ <param name="point">Point to validate.</param>
    '/ <param name="parameterName">Parameter name used in thrown errors.</param>
    Private Shared Sub ValidatePoint(point As Double(), parameterName As String)
        ' The length must be exactly two, so XYZ arrays are rejected rather than read as XY.
        If point Is Nothing OrElse point.Length <> 2 OrElse Not IsFinite(point(0)) OrElse Not IsFinite(point(1)) Then
            Throw New ArgumentException("Точка должна содержать две конечные координаты.", parameterName)
        End If
    End Sub

    '/ <summary>Checks that a floating-point value is neither NaN nor infinite.</summary>
    '/ <param name="value">Value to check.</param>
    '/ <returns>True for finite values.</returns>
    Private Shared Function IsFinite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function
End Class
