''' <summary>
''' Turns a point lying on bridge-section geometry into an associative anchor, and later finds where
''' that anchor lies in changed geometry. CreateAnchor and CreateIntersectionAnchor locate the
''' segment the point lies on, within Tolerance. They record the point's position in two normalized
''' frames: one over segments sharing the key and role, and one over all segments with the key.
''' Resolve reverses this by filtering current segments by the stored key and role, rebuilding their
''' bounds and mapping the stored normalized point back. It sends intersection anchors to
''' ResolveIntersection and keys starting with "surface:" to ResolveSurface. Each lookup reports
''' Missing, Ambiguous or Error rather than guessing when no unique answer exists.
''' </summary>
Friend NotInheritable Class BridgeSectionAssociationGeometry

    ''' <summary>
    ''' Used as an absolute threshold in both drawing units and normalized 0..1 units. It governs
    ''' on-segment tests, tie detection, point merging and degenerate extents.
    ''' </summary>
    Private Const Tolerance As Double = 0.0000001

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns Nothing unless the point lies within Tolerance of some segment with the key. Among
    ''' equally near segments, OrderBy keeps input order, so the first one listed wins.
    ''' </summary>
    Friend Shared Function CreateAnchor(ByVal sourceKey As String,
                                        ByVal point As Double(),
                                        ByVal segments As IEnumerable(Of BridgeSectionSegment)) As BridgeSectionAssociativeAnchor

        Dim keySegments As List(Of BridgeSectionSegment)
        Dim containingSegment As BridgeSectionSegment

        If String.IsNullOrWhiteSpace(sourceKey) OrElse
                point Is Nothing OrElse
                point.Length <> 2 Then
            Return Nothing
        End If

        keySegments = SourceSegments(sourceKey, segments, Nothing)

        If keySegments.Count = 0 Then
            Return Nothing
        End If

        containingSegment = keySegments.
            OrderBy(Function(item) DistanceToSegment(point, item)).
            First()

        ' Example: for segment (0,0)-(10,0), the point (5, 0.001) is 0.001 away, far above 1e-7,
        ' so no anchor is made. The point must already sit on the geometry.
        If DistanceToSegment(point, containingSegment) > Tolerance Then
            Return Nothing
        End If

        Return CreateSegmentAnchor(point, containingSegment, keySegments)

    End Function

    ''' <summary>
    ''' The primary anchor is built on the first segment. A secondary anchor is attached only when
    ''' the second segment has a non-blank key different from the first. With the same key, the
    ''' result is an ordinary single-segment anchor, which Resolve projects onto role segments
    ''' instead of intersecting.
    ''' </summary>
    Friend Shared Function CreateIntersectionAnchor(ByVal point As Double(),
                                                    ByVal firstSegment As BridgeSectionSegment,
                                                    ByVal secondSegment As BridgeSectionSegment,
                                                    ByVal allSegments As IEnumerable(Of BridgeSectionSegment)) As BridgeSectionAssociativeAnchor

        Dim segments As List(Of BridgeSectionSegment)
        Dim anchor As BridgeSectionAssociativeAnchor
        Dim secondaryAnchor As BridgeSectionAssociativeAnchor

        If point Is Nothing OrElse
                point.Length <> 2 OrElse
                firstSegment Is Nothing OrElse
                secondSegment Is Nothing OrElse
                allSegments Is Nothing Then
            Return Nothing
        End If

        segments = allSegments.
            Where(Function(item) item IsNot Nothing).
            ToList()

        anchor = CreateSegmentAnchor(point,
                                     firstSegment,
                                     segments)

        If anchor Is Nothing Then
            Return Nothing
        End If

        If String.IsNullOrWhiteSpace(secondSegment.SourceKey) OrElse
                String.Equals(firstSegment.SourceKey,
                              secondSegment.SourceKey,
                              StringComparison.Ordinal) Then
            Return anchor
        End If

        secondaryAnchor = CreateSegmentAnchor(point,
                                              secondSegment,
                                              segments)

        ' The point must also lie on the second segment; otherwise no anchor is returned rather
        ' than half an intersection.
        If secondaryAnchor Is Nothing Then
            Return Nothing
        End If

        anchor.SecondaryAnchor = secondaryAnchor
        Return anchor

    End Function

    ''' <summary>
    ''' Both frames come from the bounds of the current segment lists, so the anchor can be
    ''' re-applied after the geometry is moved or scaled, as long as the key and role still match.
    ''' The point must lie within Tolerance of the selected segment.
    ''' </summary>
    Private Shared Function CreateSegmentAnchor(ByVal point As Double(),
                                                ByVal selected As BridgeSectionSegment,
                                                ByVal segments As IEnumerable(Of BridgeSectionSegment)) As BridgeSectionAssociativeAnchor

        Dim keySegments As List(Of BridgeSectionSegment)
        Dim roleSegments As List(Of BridgeSectionSegment)
        Dim segmentBounds As Double()
        Dim sourceBounds As Double()
        Dim parameter As Double
        Dim normalizedStart As Double()
        Dim normalizedEnd As Double()
        Dim normalizedPoint As Double()
        Dim sourceNormalizedStart As Double()
        Dim sourceNormalizedEnd As Double()
        Dim sourceNormalizedPoint As Double()

        If point Is Nothing OrElse
                point.Length <> 2 OrElse
                selected Is Nothing OrElse
                String.IsNullOrWhiteSpace(selected.SourceKey) Then
            Return Nothing
        End If

        keySegments = SourceSegments(selected.SourceKey, segments, Nothing)

        If keySegments.Count = 0 OrElse
                DistanceToSegment(point, selected) > Tolerance Then
            Return Nothing
        End If

        ' A blank role makes the role frame identical to the key frame.
        roleSegments = keySegments

        If Not String.IsNullOrWhiteSpace(selected.GeometryRole) Then
            roleSegments = SourceSegments(selected.SourceKey,
                                          keySegments,
                                          selected.GeometryRole)
        End If

        ' CalculateBounds relies on Enumerable.Min and Max, which throw on an empty sequence, so
        ' the role list must hold at least one segment.
        segmentBounds = CalculateBounds(roleSegments)

        sourceBounds = CalculateBounds(keySegments)

        ' The point is known to lie on the segment, so this parameter is within 0..1 up to
        ' Tolerance. The clamp at assignment trims any excess.
        parameter = CalculateSegmentParameter(point, selected)

        normalizedStart = Normalize(selected.StartX,
                                    selected.StartY,
                                    segmentBounds)

        normalizedEnd = Normalize(selected.EndX,
                                  selected.EndY,
                                  segmentBounds)

        sourceNormalizedStart = Normalize(selected.StartX,
                                          selected.StartY,
                                          sourceBounds)

        sourceNormalizedEnd = Normalize(selected.EndX,
                                        selected.EndY,
                                        sourceBounds)

        normalizedPoint = Normalize(point(0),
                                    point(1),
                                    segmentBounds)

        sourceNormalizedPoint = Normalize(point(0),
                                          point(1),
                                          sourceBounds)

        ' Example: the selected segment runs (10,0) to (0,0), with role bounds x 0..10 and zero
        ' height. For point (2,0) the parameter is ((2-10)(-10))/100 = 0.8. Normalized start (1,0)
        ' lies after end (0,0), so they swap and the parameter becomes 0.2, matching normalized
        ' point (0.2, 0).
        If LexicallyAfter(normalizedStart, normalizedEnd) Then
            Dim storedPoint As Double() = normalizedStart

            normalizedStart = normalizedEnd
            normalizedEnd = storedPoint
            parameter = 1.0 - parameter
        End If

        ' The overall frame is reordered on its own; the parameter follows only the role frame's
        ' order.
        If LexicallyAfter(sourceNormalizedStart, sourceNormalizedEnd) Then
            Dim storedPoint As Double() = sourceNormalizedStart

            sourceNormalizedStart = sourceNormalizedEnd
            sourceNormalizedEnd = storedPoint
        End If

        ' The key is trimmed while the role is kept as given. Later matching trims keys and
        ' ignores role case, so both still match.
        Return New BridgeSectionAssociativeAnchor With {
            .SourceKey = selected.SourceKey.Trim(),
            .GeometryRole = selected.GeometryRole,
            .SegmentParameter = Math.Max(0.0, Math.Min(1.0, parameter)),
            .NormalizedStartX = normalizedStart(0),
            .NormalizedStartY = normalizedStart(1),
            .NormalizedEndX = normalizedEnd(0),
            .NormalizedEndY = normalizedEnd(1),
            .OverallNormalizedStartX = sourceNormalizedStart(0),
            .OverallNormalizedStartY = sourceNormalizedStart(1),
            .OverallNormalizedEndX = sourceNormalizedEnd(0),
            .OverallNormalizedEndY = sourceNormalizedEnd(1),
            .NormalizedPointX = normalizedPoint(0),
            .NormalizedPointY = normalizedPoint(1),
            .OverallNormalizedPointX = sourceNormalizedPoint(0),
            .OverallNormalizedPointY = sourceNormalizedPoint(1),
            .OriginalPointX = point(0),
            .OriginalPointY = point(1)
        }

    End Function

    ''' <summary>
    ''' After the branch checks, the stored point is denormalized into the current bounds and
    ''' projected onto every role segment. Each projection's distance back to the stored point is
    ''' measured in normalized units. Projections tied at the minimum are kept, and coincident ones
    ''' are merged.
    ''' </summary>
    Friend Shared Function Resolve(ByVal anchor As BridgeSectionAssociativeAnchor,
                                   ByVal segments As IEnumerable(Of BridgeSectionSegment)) As BridgeSectionAnchorResolution

        Dim keySegments As List(Of BridgeSectionSegment)
        Dim roleSegments As List(Of BridgeSectionSegment)
        Dim usesSourceRoleFallback As Boolean
        Dim bounds As Double()
        Dim targetX As Double
        Dim targetY As Double
        Dim targetPoint As Double()
        Dim candidates As List(Of KeyValuePair(Of Double, Double()))
        Dim candidateDistance As Double
        Dim nearestPoints As List(Of Double())
        Dim clusters As List(Of Double())

        If anchor Is Nothing OrElse String.IsNullOrWhiteSpace(anchor.SourceKey) Then
            Return New BridgeSectionAnchorResolution(BridgeSectionAnchorResolutionStatus.Error,
                                                     Nothing)
        End If

        If anchor.SecondaryAnchor IsNot Nothing Then
            Return ResolveIntersection(anchor, segments)
        End If

        keySegments = SourceSegments(anchor.SourceKey, segments, Nothing)

        If keySegments.Count = 0 Then
            Return New BridgeSectionAnchorResolution(BridgeSectionAnchorResolutionStatus.Missing,
                                                     Nothing)
        End If

        roleSegments = SourceSegments(anchor.SourceKey,
                                      keySegments,
                                      anchor.GeometryRole)

        usesSourceRoleFallback = False

        ' Only the role MissingTopPlate may fall back to all segments of the key; the stored
        ' Overall coordinates then fit the key-wide bounds used below. Any other absent role is
        ' Missing.
        If roleSegments.Count = 0 Then
            If String.Equals(anchor.GeometryRole,
                             "MissingTopPlate",
                             StringComparison.OrdinalIgnoreCase) Then
                roleSegments = keySegments
                usesSourceRoleFallback = True
            Else
                Return New BridgeSectionAnchorResolution(BridgeSectionAnchorResolutionStatus.Missing,
                                                         Nothing)
            End If
        End If

        ' Surface anchors are placed by a vertical crossing at the raw x coordinate, not by
        ' normalized projection, and skip the distance limit below.
        If anchor.SourceKey.StartsWith("surface:", StringComparison.Ordinal) Then
            Return ResolveSurface(anchor, roleSegments)
        End If

        bounds = CalculateBounds(If(usesSourceRoleFallback,
                                    keySegments,
                                    roleSegments))

        targetX = If(usesSourceRoleFallback,
                     anchor.OverallNormalizedPointX,
                     anchor.NormalizedPointX)

        targetY = If(usesSourceRoleFallback,
                     anchor.OverallNormalizedPointY,
                     anchor.NormalizedPointY)

        ' Example: bounds x 0..20, y 0..10 and stored point (0.5, 0.5) give target (10, 5).
        targetPoint = Denormalize(targetX,
                                  targetY,
                                  bounds)

        candidates = New List(Of KeyValuePair(Of Double, Double()))()

        For Each segment As BridgeSectionSegment In roleSegments

            Dim closestPoint As Double() = Me_ClosestPoint(targetPoint, segment)

            ' Distance is taken in the normalized frame, so the 0.35 limit below does not depend
            ' on drawing scale.
            candidateDistance = Distance(Normalize(closestPoint(0),
                                                   closestPoint(1),
                                                   bounds),
                                         targetX,
                                         targetY)

            candidates.Add(New KeyValuePair(Of Double, Double())(candidateDistance,
                                                                 closestPoint))

        Next

        ' roleSegments is non-empty here, so Min never sees an empty list.
        Dim minimumDistance As Double = candidates.Min(Function(item) item.Key)

        nearestPoints = candidates.
            Where(Function(item)
                      Return Math.Abs(item.Key - minimumDistance) <= Tolerance
                  End Function).
            Select(Function(item) item.Value).
            ToList()

        clusters = New List(Of Double())()

        For Each point As Double() In nearestPoints

            ' Two segments meeting at a shared vertex yield the same nearest point; merging within
            ' Tolerance stops that from counting as ambiguity.
            If Not clusters.Any(Function(existing)
                                    Return Distance(existing,
                                                    point(0),
                                                    point(1)) <= Tolerance
                                End Function) Then
                clusters.Add(point)
            End If

        Next

        If clusters.Count <> 1 Then
            Return New BridgeSectionAnchorResolution(BridgeSectionAnchorResolutionStatus.Ambiguous,
                                                     Nothing)
        End If

        ' Continuing the example, the single segment (0,0)-(20,0) projects the target to (10,0),
        ' normalized (0.5, 0). The distance 0.5 exceeds 0.35, so the result is Ambiguous despite
        ' there being one candidate.
        If minimumDistance > 0.35 Then
            Return New BridgeSectionAnchorResolution(BridgeSectionAnchorResolutionStatus.Ambiguous,
                                                     Nothing)
        End If

        Return New BridgeSectionAnchorResolution(BridgeSectionAnchorResolutionStatus.Resolved,
            clusters(0))

    End Function

    ''' <summary>
    ''' Forwards to ClosestPoint with no other effect.
    ''' </summary>
    Private Shared Function Me_ClosestPoint(ByVal point As Double(),
                                            ByVal segment As BridgeSectionSegment) As Double()
        Return ClosestPoint(point, segment)
    End Function

    ''' <summary>
    ''' Matches each stored anchor to one current segment, then intersects the two segments. Missing
    ''' outweighs Error, which outweighs Ambiguous, and a failed intersection is Ambiguous. The
    ''' first match reads only the primary anchor's own fields.
    ''' </summary>
    Private Shared Function ResolveIntersection(ByVal anchor As BridgeSectionAssociativeAnchor,
                                                ByVal segments As IEnumerable(Of BridgeSectionSegment)) As BridgeSectionAnchorResolution

        Dim candidates As List(Of BridgeSectionSegment)
        Dim firstSegment As BridgeSectionSegment
        Dim secondSegment As BridgeSectionSegment
        Dim firstStatus As BridgeSectionAnchorResolutionStatus
        Dim secondStatus As BridgeSectionAnchorResolutionStatus
        Dim point As Double()

        If segments Is Nothing Then
            Return New BridgeSectionAnchorResolution(BridgeSectionAnchorResolutionStatus.Missing,
                                                     Nothing)
        End If

        candidates = segments.
            Where(Function(item) item IsNot Nothing).
            ToList()

        firstSegment = Nothing
        secondSegment = Nothing
        firstStatus = ResolveStoredSegment(anchor, candidates, firstSegment)
        secondStatus = ResolveStoredSegment(anchor.SecondaryAnchor,
                                            candidates,
                                            secondSegment)

        If firstStatus = BridgeSectionAnchorResolutionStatus.Missing OrElse
                secondStatus = BridgeSectionAnchorResolutionStatus.Missing Then
            Return New BridgeSectionAnchorResolution(BridgeSectionAnchorResolutionStatus.Missing,
                                                     Nothing)
        End If

        If firstStatus <> BridgeSectionAnchorResolutionStatus.Resolved OrElse
                secondStatus <> BridgeSectionAnchorResolutionStatus.Resolved Then

            Return New BridgeSectionAnchorResolution(
                If(firstStatus = BridgeSectionAnchorResolutionStatus.Error OrElse
                       secondStatus = BridgeSectionAnchorResolutionStatus.Error,
                   BridgeSectionAnchorResolutionStatus.Error,
                   BridgeSectionAnchorResolutionStatus.Ambiguous),
                Nothing)

        End If

        point = Nothing

        If Not BridgeSectionAnnotationGeometry.TryIntersectSegments(firstSegment,
                                                                    secondSegment,
                                                                    point) Then
            Return New BridgeSectionAnchorResolution(BridgeSectionAnchorResolutionStatus.Ambiguous,
                                                     Nothing)
        End If

        Return New BridgeSectionAnchorResolution(BridgeSectionAnchorResolutionStatus.Resolved,
                                                 point)

    End Function

    ''' <summary>
    ''' Scores each candidate by the distance between stored and candidate start points plus the
    ''' distance between end points. All points are normalized and lexically ordered, so drawing
    ''' direction does not matter.
    ''' </summary>
    Private Shared Function ResolveStoredSegment(ByVal anchor As BridgeSectionAssociativeAnchor,
                                                 ByVal segments As IEnumerable(Of BridgeSectionSegment),
                                                 ByRef resolvedSegment As BridgeSectionSegment) As BridgeSectionAnchorResolutionStatus

        Dim keySegments As List(Of BridgeSectionSegment)
        Dim roleSegments As List(Of BridgeSectionSegment)
        Dim usesSourceRoleFallback As Boolean
        Dim bounds As Double()
        Dim start As Double()
        Dim [end] As Double()
        Dim candidates As List(Of KeyValuePair(Of Double, BridgeSectionSegment))
        Dim candidateDistance As Double
        Dim nearestSegments As List(Of BridgeSectionSegment)
        Dim matches As List(Of BridgeSectionSegment)

        resolvedSegment = Nothing

        If anchor Is Nothing OrElse String.IsNullOrWhiteSpace(anchor.SourceKey) Then
            Return BridgeSectionAnchorResolutionStatus.Error
        End If

        keySegments = SourceSegments(anchor.SourceKey, segments, Nothing)

        If keySegments.Count = 0 Then
            Return BridgeSectionAnchorResolutionStatus.Missing
        End If

        roleSegments = SourceSegments(anchor.SourceKey,
                                      keySegments,
                                      anchor.GeometryRole)

        usesSourceRoleFallback = False

        If roleSegments.Count = 0 Then
            If String.Equals(anchor.GeometryRole,
                             "MissingTopPlate",
                             StringComparison.OrdinalIgnoreCase) Then
                roleSegments = keySegments
                usesSourceRoleFallback = True
            Else
                Return BridgeSectionAnchorResolutionStatus.Missing
            End If
        End If

        ' Non-finite coordinates would spoil bounds and distances, so they are dropped; if none
        ' remain, the status is Error.
        roleSegments = roleSegments.
            Where(Function(item) IsFiniteSegment(item)).
            ToList()

        If roleSegments.Count = 0 Then
            Return BridgeSectionAnchorResolutionStatus.Error
        End If

        bounds = CalculateBounds(If(usesSourceRoleFallback,
                                    keySegments,
                                    roleSegments))

        start = New Double() {
            If(usesSourceRoleFallback,
               anchor.OverallNormalizedStartX,
               anchor.NormalizedStartX),
            If(usesSourceRoleFallback,
               anchor.OverallNormalizedStartY,
               anchor.NormalizedStartY)
        }

        [end] = New Double() {
            If(usesSourceRoleFallback,
               anchor.OverallNormalizedEndX,
               anchor.NormalizedEndX),
            If(usesSourceRoleFallback,
               anchor.OverallNormalizedEndY,
               anchor.NormalizedEndY)
        }

        candidates = New List(Of KeyValuePair(Of Double, BridgeSectionSegment))()

        For Each segment As BridgeSectionSegment In roleSegments

            Dim segmentStart As Double() = Normalize(segment.StartX,
                                                    segment.StartY,
                                                    bounds)
            Dim segmentEnd As Double() = Normalize(segment.EndX,
                                                   segment.EndY,
                                                   bounds)

            If LexicallyAfter(segmentStart, segmentEnd) Then
                Dim storedPoint As Double() = segmentStart

                segmentStart = segmentEnd
                segmentEnd = storedPoint
            End If

            ' Example: stored start (0,0) and end (1,0). A candidate normalizing to (0,0)-(1,0)
            ' scores 0, and one at (0,1)-(1,1) scores 2.
            candidateDistance = Distance(start,
                                         segmentStart(0),
                                         segmentStart(1)) +
                                Distance([end],
                                         segmentEnd(0),
                                         segmentEnd(1))

            candidates.Add(New KeyValuePair(Of Double, BridgeSectionSegment)(candidateDistance, segment))

        Next

        Dim minimumDistance As Double = candidates.Min(Function(item) item.Key)

        nearestSegments = candidates.
            Where(Function(item)
                      Return Math.Abs(item.Key - minimumDistance) <= Tolerance
                  End Function).
            Select(Function(item) item.Value).
            ToList()

        matches = New List(Of BridgeSectionSegment)()

        For Each segment As BridgeSectionSegment In nearestSegments

            ' Tied candidates that are the same segment in either direction, such as a duplicate
            ' entry, count once.
            If Not matches.Any(Function(existing)
                                   Return SameSegment(existing,
                                                      segment)
                               End Function) Then
                matches.Add(segment)
            End If

        Next

        ' With a single role segment any score is accepted; with several, the best must be at most
        ' 0.7 in normalized units.
        If matches.Count <> 1 OrElse
           (roleSegments.Count > 1 AndAlso
            minimumDistance > 0.7) Then

            Return BridgeSectionAnchorResolutionStatus.Ambiguous
        End If

        resolvedSegment = matches(0)

        Return BridgeSectionAnchorResolutionStatus.Resolved

    End Function

    ''' <summary>
    ''' Casts a vertical line at OriginalPointX and collects its crossing with each candidate whose
    ''' x range, widened by Tolerance, contains it.
    ''' </summary>
    Private Shared Function ResolveSurface(ByVal anchor As BridgeSectionAssociativeAnchor,
                                           ByVal candidates As IEnumerable(Of BridgeSectionSegment)) As BridgeSectionAnchorResolution

        Dim points As List(Of Double())

        points = New List(Of Double())()

        For Each segment As BridgeSectionSegment In candidates

            Dim minimumX As Double = Math.Min(segment.StartX,
                                              segment.EndX) - Tolerance
            Dim maximumX As Double = Math.Max(segment.StartX,
                                              segment.EndX) + Tolerance
            Dim parameter As Double
            Dim intersectionY As Double

            If anchor.OriginalPointX < minimumX OrElse
                    anchor.OriginalPointX > maximumX Then
                Continue For
            End If

            ' Segments whose x span is at most Tolerance use their start Y. Otherwise the
            ' parameter is linear in x and clamped to 0..1.
            parameter = segment.EndX - segment.StartX

            parameter = If(Math.Abs(parameter) <= Tolerance,
                           0.0,
                           (anchor.OriginalPointX - segment.StartX) / parameter)

            parameter = Math.Max(0.0, Math.Min(1.0, parameter))

            ' Example: segment (0,0)-(10,5) at x = 4 gives parameter 0.4 and y = 2.
            intersectionY = segment.StartY +
                            parameter * (segment.EndY - segment.StartY)

            points.Add(New Double() {anchor.OriginalPointX, intersectionY})

        Next

        Dim clusters As List(Of Double())

        clusters = New List(Of Double())()

        For Each point As Double() In points

            If Not clusters.Any(Function(existing)
                                    Return Distance(existing,
                                                    point(0),
                                                    point(1)) <= Tolerance
                                End Function) Then
                clusters.Add(point)
            End If

        Next

        ' No crossing gives Missing, and several distinct crossings give Ambiguous. Crossings
        ' within Tolerance of each other, such as at a shared vertex, merged into one above.
        If clusters.Count = 0 Then
            Return New BridgeSectionAnchorResolution(
                BridgeSectionAnchorResolutionStatus.Missing,
                Nothing)
        End If

        If clusters.Count > 1 Then
            Return New BridgeSectionAnchorResolution(
                BridgeSectionAnchorResolutionStatus.Ambiguous,
                Nothing)
        End If

        Return New BridgeSectionAnchorResolution(
            BridgeSectionAnchorResolutionStatus.Resolved,
            clusters(0))

    End Function

    ''' <summary>
    ''' Key match is ordinal and case-sensitive on trimmed keys; role match ignores case. A blank
    ''' role disables the role filter, a null key is compared as empty, and a null sequence gives
    ''' an empty list.
    ''' </summary>
    Private Shared Function SourceSegments(ByVal sourceKey As String,
                                           ByVal segments As IEnumerable(Of BridgeSectionSegment),
                                           ByVal geometryRole As String) As List(Of BridgeSectionSegment)

        If segments Is Nothing Then
            Return New List(Of BridgeSectionSegment)()
        End If

        Return segments.
            Where(Function(item)
                      Return item IsNot Nothing AndAlso
                             String.Equals(If(item.SourceKey, String.Empty).Trim(),
                                           If(sourceKey, String.Empty).Trim(),
                                           StringComparison.Ordinal) AndAlso
                             (String.IsNullOrWhiteSpace(geometryRole) OrElse
                              String.Equals(If(item.GeometryRole, String.Empty),
                                            geometryRole,
                                            StringComparison.OrdinalIgnoreCase))
                  End Function).
            ToList()

    End Function

    ''' <summary>
    ''' Returns {minX, maxX, minY, maxY} over both endpoints of every segment. Enumerable.Min and
    ''' Max throw on an empty sequence, so callers must pass a non-empty list.
    ''' </summary>
    Private Shared Function CalculateBounds(ByVal segments As IEnumerable(Of BridgeSectionSegment)) As Double()

        Dim result As Double() = New Double(3) {}

        result(0) = segments.Min(Function(item) Math.Min(item.StartX, item.EndX))
        result(1) = segments.Max(Function(item) Math.Max(item.StartX, item.EndX))
        result(2) = segments.Min(Function(item) Math.Min(item.StartY, item.EndY))
        result(3) = segments.Max(Function(item) Math.Max(item.StartY, item.EndY))

        Return result

    End Function

    ''' <summary>
    ''' Maps into the 0..1 box of the bounds, and an axis with extent at most Tolerance maps to 0.
    ''' Example: bounds (0,20,0,10) and point (5,10) give (0.25, 1).
    ''' </summary>
    Private Shared Function Normalize(ByVal x As Double,
                                      ByVal y As Double,
                                      ByVal bounds As Double()) As Double()

        Dim width As Double = bounds(1) - bounds(0)
        Dim height As Double = bounds(3) - bounds(2)

        Return New Double() {
            If(width <= Tolerance, 0.0, (x - bounds(0)) / width),
            If(height <= Tolerance, 0.0, (y - bounds(2)) / height)
        }

    End Function

    ''' <summary>
    ''' Inverse of Normalize. A zero-extent axis always returns its minimum, so the stored value on
    ''' that axis has no effect.
    ''' </summary>
    Private Shared Function Denormalize(ByVal x As Double,
                                        ByVal y As Double,
                                        ByVal bounds As Double()) As Double()

        Return New Double() {
            bounds(0) + x * (bounds(1) - bounds(0)),
            bounds(2) + y * (bounds(3) - bounds(2))
        }

    End Function

    ''' <summary>
    ''' Returns the unclamped projection parameter on the segment's line: 0 at start, 1 at end, and
    ''' beyond 0..1 past an endpoint. A segment shorter than Tolerance returns 0. Example:
    ''' (0,0)-(10,0) and point (12,3) give 1.2.
    ''' </summary>
    Private Shared Function CalculateSegmentParameter(ByVal point As Double(),
                                                      ByVal segment As BridgeSectionSegment) As Double
        Dim deltaX As Double = segment.EndX - segment.StartX
        Dim deltaY As Double = segment.EndY - segment.StartY
        Dim denominator As Double = deltaX * deltaX +
                                    deltaY * deltaY

        If denominator <= Tolerance * Tolerance Then
            Return 0.0
        End If

        Return ((point(0) - segment.StartX) * deltaX +
                (point(1) - segment.StartY) * deltaY) / denominator

    End Function

    Private Shared Function DistanceToSegment(ByVal point As Double(),
                                              ByVal segment As BridgeSectionSegment) As Double

        Dim closest As Double() = ClosestPoint(point, segment)

        Return Distance(point,
                        closest(0),
                        closest(1))

    End Function

    ''' <summary>
    ''' Clamping snaps projections past an end to that endpoint. For (0,0)-(10,0) and point (12,3),
    ''' the parameter 1.2 becomes 1, so the closest point is (10,0), about 3.606 away.
    ''' </summary>
    Private Shared Function ClosestPoint(ByVal point As Double(),
                                         ByVal segment As BridgeSectionSegment) As Double()

        Dim parameter As Double

        parameter = CalculateSegmentParameter(point, segment)

        parameter = Math.Max(0.0, Math.Min(1.0, parameter))

        Return New Double() {
            segment.StartX + (segment.EndX - segment.StartX) * parameter,
            segment.StartY + (segment.EndY - segment.StartY) * parameter
        }

    End Function

    Private Shared Function Distance(ByVal point As Double(),
                                     ByVal x As Double,
                                     ByVal y As Double) As Double

        Return Math.Sqrt((point(0) - x) * (point(0) - x) +
                         (point(1) - y) * (point(1) - y))

    End Function

    ''' <summary>
    ''' A null segment counts as not finite.
    ''' </summary>
    Private Shared Function IsFiniteSegment(ByVal segment As BridgeSectionSegment) As Boolean
        Return segment IsNot Nothing AndAlso
               Not Double.IsNaN(segment.StartX) AndAlso
               Not Double.IsInfinity(segment.StartX) AndAlso
               Not Double.IsNaN(segment.StartY) AndAlso
               Not Double.IsInfinity(segment.StartY) AndAlso
               Not Double.IsNaN(segment.EndX) AndAlso
               Not Double.IsInfinity(segment.EndX) AndAlso
               Not Double.IsNaN(segment.EndY) AndAlso
               Not Double.IsInfinity(segment.EndY)
    End Function

    ''' <summary>
    ''' True when the endpoints coincide within Tolerance in the same or reversed order.
    ''' </summary>
    Private Shared Function SameSegment(ByVal first As BridgeSectionSegment,
                                        ByVal second As BridgeSectionSegment) As Boolean

        Return (Distance(New Double() {first.StartX, first.StartY},
                         second.StartX,
                         second.StartY) <= Tolerance AndAlso
                Distance(New Double() {first.EndX, first.EndY},
                         second.EndX,
                         second.EndY) <= Tolerance) OrElse
               (Distance(New Double() {first.StartX, first.StartY},
                         second.EndX,
                         second.EndY) <= Tolerance AndAlso
                Distance(New Double() {first.EndX, first.EndY},
                         second.StartX,
                         second.StartY) <= Tolerance)

    End Function

    ''' <summary>
    ''' Orders points by x, then y; x values count as equal within Tolerance, while y is compared
    ''' strictly. Example: (0.5, 0.2) is after (0.50000005, 0.1) because the x values tie and 0.2
    ''' &gt; 0.1.
    ''' </summary>
    Private Shared Function LexicallyAfter(ByVal first As Double(),
                                           ByVal second As Double()) As Boolean
        Return first(0) > second(0) + Tolerance OrElse
               (Math.Abs(first(0) - second(0)) <= Tolerance AndAlso
                first(1) > second(1))
    End Function

End Class
