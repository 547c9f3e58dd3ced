' Turns plan polylines into dashed sheet lines, and reduces view-space polylines to simplified
' display paths in which runs of evenly turning edges are recognised as circular arcs.
' AddExplicitPlanPolyline carries the length already walked and a shared dash count from segment
' to segment, so the dash pattern runs on across vertices. CreateDisplaySectionPath drops vertices
' that lie on a straight run, using linked neighbour arrays and a work queue. If any check fails,
' it falls back to the raw path from CreateRawDisplaySectionPath. CreateDisplaySectionArcRuns
' works only on a simplified path, where edge i runs from node i to node i+1. It groups similar
' signed turns, and TryCreateDisplaySectionArcRun checks each group against a circle through three
' of its points.
Imports Topomatic.Dwg
Imports Topomatic.FoundationClasses

Namespace DrawingCore
Partial Public NotInheritable Class ProjectionSheetRenderer
    Implements IDisposable

    ''' <summary>
    ''' Even pattern entries are drawn dashes and odd entries are gaps. pathLength is the distance
    ''' already walked along the polyline, so the dashes continue its phase. Example: pattern {2,1}
    ''' with pathLength 7.5 gives phase 1.5, which is inside dash 0 with 0.5 left. A segment of
    ''' length 4 then draws 0–0.5, skips to 1.5, draws 1.5–3.5 and ends inside the gap.
    ''' </summary>
    Private Shared Sub AddExplicitPatternedPlanLine(document As SheetDocument, first As PaperPoint2,
                                                    last As PaperPoint2, thickness As Double,
                                                    strokeRgb As Integer?,
                                                    pattern As IReadOnlyList(Of Double),
                                                    pathLength As Double,
                                                    ByRef segmentCount As Integer)
        If first Is Nothing Then Throw New ArgumentNullException(NameOf(first))
        If last Is Nothing Then Throw New ArgumentNullException(NameOf(last))
        If pattern Is Nothing OrElse pattern.Count = 0 Then Throw New ArgumentException("Штриховой шаблон линии плана не задан.", NameOf(pattern))
        If Not Finite(first.X) OrElse Not Finite(first.Y) OrElse
           Not Finite(last.X) OrElse Not Finite(last.Y) OrElse
           Not Finite(pathLength) Then Throw New InvalidOperationException("Штриховая линия плана содержит нечисловую геометрию.")
        ' Every entry must be positive. A zero entry would stop the walks below from moving
        ' forward.
        Dim period = 0.0R
        For Each value In pattern
            If Not Finite(value) OrElse value <= 0.0R Then Throw New InvalidOperationException("Штриховой шаблон линии плана недопустим.")
            period += value
        Next
        If Not Finite(period) OrElse period <= 0.0R Then Throw New InvalidOperationException("Период штриховой линии плана недопустим.")
        Dim deltaX = last.X - first.X
        Dim deltaY = last.Y - first.Y
        Dim lineLength = Math.Sqrt(deltaX * deltaX + deltaY * deltaY)
        If Not Finite(lineLength) Then Throw New InvalidOperationException("Длина штриховой линии плана недопустима.")
        ' A zero-length segment adds nothing and leaves segmentCount as it is.
        If lineLength = 0 Then Return

        Dim patternIndex = 0
        Dim patternGuard = 0
        ' Mod keeps the sign of pathLength, so a negative remainder is moved into [0, period).
        Dim phase = pathLength Mod period
        If phase < 0.0R Then phase += period
        ' Subtracts whole entries until the phase falls inside one. The guard catches rounding
        ' that leaves the phase equal to the period, where no entry would ever absorb it.
        While phase >= pattern(patternIndex)
            phase -= pattern(patternIndex)
            patternIndex = (patternIndex + 1) Mod pattern.Count
            patternGuard += 1
            If patternGuard > pattern.Count Then Throw New InvalidOperationException("Фаза штриховой линии плана не разрешена.")
        End While
        ' remaining is how much of the current entry is still left at the start of this segment.
        Dim remaining = pattern(patternIndex) - phase
        Dim consumed = 0.0R
        ' Each pass takes the rest of the current entry or the rest of the segment, whichever is
        ' shorter. The checks below stop the loop if rounding prevents consumed from growing.
        While consumed < lineLength
            Dim dash = Math.Min(remaining, lineLength - consumed)
            If Not Finite(dash) OrElse dash <= 0.0R Then Throw New InvalidOperationException("Штриховая линия плана не продвигается по траектории.")
            Dim nextConsumed = consumed + dash
            If nextConsumed <= consumed Then Throw New InvalidOperationException("Штриховая линия плана не продвигается по траектории.")
            If nextConsumed > lineLength Then nextConsumed = lineLength
            If nextConsumed <= consumed Then Throw New InvalidOperationException("Штриховая линия плана не продвигается по траектории.")
            If patternIndex Mod 2 = 0 Then
                ' segmentCount is passed by reference and shared by every segment of one polyline,
                ' so this limit of 200000 applies to the whole path, not to one segment.
                If segmentCount >= 200000 Then Throw New InvalidOperationException("Линия плана содержит слишком много штрихов.")
                document.Lines.Add(New SheetLine(
                    New PaperPoint2(first.X + deltaX * consumed / lineLength,
                                    first.Y + deltaY * consumed / lineLength),
                    New PaperPoint2(first.X + deltaX * nextConsumed / lineLength,
                                    first.Y + deltaY * nextConsumed / lineLength),
                    thickness, False, Nothing, strokeRgb))
                segmentCount += 1
            End If
            consumed = nextConsumed
            remaining -= dash
            ' A tolerance of 1e-9 keeps rounding leftovers from creating near-empty dashes before
            ' moving to the next entry.
            If remaining <= 0.000000001 Then
                patternIndex = (patternIndex + 1) Mod pattern.Count
                remaining = pattern(patternIndex)
            End If
        End While
    End Sub

    ''' <summary>
    ''' Needs at least two points. consumedLength and segmentCount are passed to AddExplicitPlanLine
    ''' for every segment, so each segment starts at the length already walked.
    ''' </summary>
    Private Shared Sub AddExplicitPlanPolyline(document As SheetDocument,
                                               points As IReadOnlyList(Of PaperPoint2),
                                               thickness As Double,
                                               strokeRgb As Integer?,
                                               patternValue As ProjectionPlanLinePattern,
                                               preserveInheritedEndpoint As Boolean)
        If points Is Nothing OrElse points.Count < 2 Then Return
        Dim consumedLength = 0.0R
        Dim segmentCount = 0
        For index = 1 To points.Count - 1
            Dim previous = points(index - 1)
            Dim current = points(index)
            AddExplicitPlanLine(
                document, previous, current, thickness, strokeRgb, patternValue,
                consumedLength, segmentCount)
            Dim length = PaperDistance(previous, current)
            If Not Finite(length) Then Throw New InvalidOperationException("Длина линии плана недопустима.")
            consumedLength += length
            If Not Finite(consumedLength) Then Throw New InvalidOperationException("Длина траектории плана недопустима.")
        Next
        ' Adds a solid stub along the last segment, ending on the last point. Its length is 0.5,
        ' or the whole segment if that is shorter. Example: a final segment of length 2 gets a 0.5
        ' stub, and one of 0.3 is drawn solid in full.
        If preserveInheritedEndpoint Then
            Dim centerline = points(points.Count - 1)
            Dim backward = points(points.Count - 2)
            Dim deltaX = centerline.X - backward.X
            Dim deltaY = centerline.Y - backward.Y
            Dim centerlineLength = Math.Sqrt(deltaX * deltaX + deltaY * deltaY)
            If Not Finite(centerlineLength) Then Throw New InvalidOperationException("Длина линии плана недопустима.")
            If centerlineLength > 0.0R Then
                Dim centerClearance = Math.Min(0.5R, centerlineLength)
                Dim centerEnd = New PaperPoint2(
                    centerline.X - deltaX * centerClearance / centerlineLength,
                    centerline.Y - deltaY * centerClearance / centerlineLength)
                document.Lines.Add(New SheetLine(centerEnd, centerline, thickness, False, Nothing, strokeRgb))
            End If
        End If
    End Sub

    Private Shared Function PaperDistance(first As PaperPoint2, last As PaperPoint2) As Double
        Dim deltaX = last.X - first.X
        Dim deltaY = last.Y - first.Y
        Return Math.Sqrt(deltaX * deltaX + deltaY * deltaY)
    End Function

    ''' <summary>
    ''' Builds the raw path first, because every failed check below returns it. A closed path needs
    ''' at least three points and an open path at least two.
    ''' </summary>
    Private Function CreateDisplaySectionPath(source As IReadOnlyList(Of ViewPoint2),
                                              closed As Boolean) As DisplaySectionPath
        Dim raw = CreateRawDisplaySectionPath(source, closed)
        If source Is Nothing OrElse source.Count < If(closed, 3, 2) Then Return raw
        Try
            Dim sourceCount = source.Count
            Dim removed(sourceCount - 1) As Boolean
            Dim previous(sourceCount - 1) As Integer
            Dim following(sourceCount - 1) As Integer
            Dim queued(sourceCount - 1) As Boolean
            ' removed(i) stays True while vertex i is still in the path and becomes False when it
            ' is dropped. previous and following form a doubly linked list. It wraps around for a
            ' closed path and uses -1 at the ends of an open one.
            For index = 0 To sourceCount - 1
                removed(index) = True
                previous(index) = If(index > 0, index - 1, If(closed, sourceCount - 1, -1))
                following(index) = If(index < sourceCount - 1, index + 1, If(closed, 0, -1))
            Next
            ' The endpoints of an open path are never queued, so they always survive.
            Dim queue As New Queue(Of Integer)()
            For index = 0 To sourceCount - 1
                If closed OrElse (index > 0 AndAlso index < sourceCount - 1) Then
                    queue.Enqueue(index)
                    queued(index) = True
                End If
            Next
            Dim remainingCount = sourceCount
            While queue.Count > 0
                Dim index = queue.Dequeue()
                queued(index) = False
                If Not removed(index) Then Continue While
                ' previous and following always point to vertices that are still in the path, so
                ' this test uses the current simplified neighbours, not the original ones.
                If Not closed AndAlso (previous(index) < 0 OrElse following(index) < 0) Then Continue While
                ' Stops dropping vertices once three (closed) or two (open) remain.
                If remainingCount <= If(closed, 3, 2) Then Continue While
                Dim previousIndex = previous(index)
                Dim followingIndex = following(index)
                If previousIndex < 0 OrElse followingIndex < 0 OrElse
                   Not CanRemoveDisplaySectionPoint(source(previousIndex), source(index), source(followingIndex)) Then
                    Continue While
                End If
                ' Drops the vertex, links its neighbours to each other and queues them again,
                ' because their own test now uses a longer chord.
                removed(index) = False
                remainingCount -= 1
                following(previousIndex) = followingIndex
                previous(followingIndex) = previousIndex
                For Each neighbor In {previousIndex, followingIndex}
                    If neighbor < 0 OrElse Not removed(neighbor) OrElse queued(neighbor) Then Continue For
                    If closed OrElse (previous(neighbor) >= 0 AndAlso following(neighbor) >= 0) Then
                        queue.Enqueue(neighbor)
                        queued(neighbor) = True
                    End If
                Next
            End While
            ' Node i keeps its raw index, and edge i runs from node i to the next surviving node.
            Dim surviving = Enumerable.Range(0, sourceCount).Where(Function(value) removed(value)).ToList()
            If surviving.Count < If(closed, 3, 2) Then Return raw
            Dim nodes = surviving.Select(Function(index) New DisplaySectionNode(source(index), index)).ToList()
            Dim edges As New List(Of DisplaySectionEdge)()
            ' coverage counts how many simplified edges include each raw edge: sourceCount raw
            ' edges when closed, sourceCount − 1 when open.
            Dim coverage(If(closed, sourceCount, sourceCount - 1) - 1) As Integer
            For nodeIndex = 0 To If(closed, nodes.Count, nodes.Count - 1) - 1
                Dim first = nodes(nodeIndex)
                Dim last = nodes(CInt((CLng(nodeIndex) + 1) Mod nodes.Count))
                Dim rawIndices As New List(Of Integer)()
                Dim cursor = first.RawVertexIndex
                Dim edgeGuard = 0
                ' Walks the raw edges from first up to last. An open path must never need to wrap
                ' around, and the guard stops a walk that does not end.
                While cursor <> last.RawVertexIndex
                    If Not closed AndAlso cursor >= sourceCount - 1 Then Return raw
                    rawIndices.Add(cursor)
                    coverage(cursor) += 1
                    cursor = (cursor + 1) Mod sourceCount
                    edgeGuard += 1
                    If edgeGuard > sourceCount Then Return raw
                End While
                If rawIndices.Count = 0 Then Return raw
                Dim maximumDeviation = MaximumRawDeviation(
                    source, first.RawVertexIndex, last.RawVertexIndex, closed)
                ' Every dropped vertex must lie within 1e-7 of the new edge, or the whole
                ' simplification is thrown away.
                If Not Finite(maximumDeviation) OrElse maximumDeviation > 0.0000001R Then Return raw
                edges.Add(New DisplaySectionEdge(first, last, rawIndices, maximumDeviation))
            Next
            ' Each raw edge with a non-zero length must belong to exactly one simplified edge.
            ' Zero-length raw edges are skipped.
            For sourceEdge = 0 To coverage.Length - 1
                Dim nextIndex = (CLng(sourceEdge) + 1) Mod sourceCount
                If ViewDistance(source(sourceEdge), source(CInt(nextIndex))) > 0.0R AndAlso
                   coverage(sourceEdge) <> 1 Then
                    Return raw
                End If
            Next
            Return New DisplaySectionPath(nodes, edges, closed, False)
        Catch
            Return raw
        End Try
    End Function

    ''' <summary>
    ''' One node per source vertex, and one edge per pair of neighbouring points that are not
    ''' identical, wrapping around for a closed path. Each edge covers a single raw index and has
    ''' zero deviation.
    ''' </summary>
    Private Shared Function CreateRawDisplaySectionPath(source As IReadOnlyList(Of ViewPoint2),
                                                        closed As Boolean) As DisplaySectionPath
        Dim nodes As New List(Of DisplaySectionNode)()
        Dim edges As New List(Of DisplaySectionEdge)()
        If source Is Nothing Then Return New DisplaySectionPath(nodes, edges, closed, False)
        For index = 0 To source.Count - 1
            nodes.Add(New DisplaySectionNode(source(index), index))
        Next
        For edgeIndex = 0 To If(closed, source.Count, Math.Max(0, source.Count - 1)) - 1
            Dim nextIndex = CInt((CLng(edgeIndex) + 1) Mod source.Count)
            If ViewDistance(source(edgeIndex), source(nextIndex)) <> 0.0R Then
                edges.Add(New DisplaySectionEdge(nodes(edgeIndex), nodes(nextIndex),
                                                 New Integer() {edgeIndex}, 0.0R))
            End If
        Next
        Return New DisplaySectionPath(nodes, edges, closed, True)
    End Function

    ''' <summary>
    ''' Decides whether middle can be dropped between first and last. Example: (0,0),(1,0),(2,0)
    ''' gives a projection of 0.5 and a distance of 0, so middle is dropped. (0,0),(1,0),(0.5,0)
    ''' doubles back and is kept.
    ''' </summary>
    Private Shared Function CanRemoveDisplaySectionPoint(first As ViewPoint2,
                                                         middle As ViewPoint2,
                                                         last As ViewPoint2) As Boolean
        Dim firstVectorU = middle.U - first.U
        Dim firstVectorV = middle.V - first.V
        Dim lastVectorU = last.U - middle.U
        Dim lastVectorV = last.V - middle.V
        Dim firstLength = Math.Sqrt(firstVectorU * firstVectorU + firstVectorV * firstVectorV)
        Dim lastLength = Math.Sqrt(lastVectorU * lastVectorU + lastVectorV * lastVectorV)
        If Not Finite(firstLength) OrElse Not Finite(lastLength) Then Return False
        ' A neighbour closer than FallbackAxisBulgeThreshold counts as a duplicate and is always
        ' dropped, before the direction test runs.
        If firstLength <= FallbackAxisBulgeThreshold OrElse
           lastLength <= FallbackAxisBulgeThreshold Then Return True
        ' A non-positive dot product means the path turns back at middle, so the vertex is kept.
        If firstVectorU * lastVectorU + firstVectorV * lastVectorV <= 0.0R Then Return False
        Dim chordU = last.U - first.U
        Dim chordV = last.V - first.V
        Dim chordLengthSquared = chordU * chordU + chordV * chordV
        If chordLengthSquared <= 0.000000000000000000000001R Then Return False
        Dim projection = ((middle.U - first.U) * chordU +
                          (middle.V - first.V) * chordV) / chordLengthSquared
        ' The projection must fall strictly inside the chord, so the vertex is not past either
        ' end.
        If projection <= 0.0R OrElse projection >= 1.0R Then Return False
        Dim crossDistance = Math.Abs(
            (middle.U - first.U) * chordV - (middle.V - first.V) * chordU) /
            Math.Sqrt(chordLengthSquared)
        Return Finite(crossDistance) AndAlso crossDistance <= 0.0000001R
    End Function

    ''' <summary>
    ''' Finds the largest distance from the vertices strictly between firstIndex and lastIndex,
    ''' walking forward, to the segment between those two. It returns +∞ if an open path would wrap
    ''' around or the walk runs too long, which makes the caller fall back to the raw path.
    ''' </summary>
    Private Shared Function MaximumRawDeviation(source As IReadOnlyList(Of ViewPoint2),
                                                firstIndex As Integer,
                                                lastIndex As Integer,
                                                closed As Boolean) As Double
        Dim maximum = 0.0R
        Dim cursor = CInt((CLng(firstIndex) + 1) Mod source.Count)
        Dim guard = 0
        Do Until cursor = lastIndex
            maximum = Math.Max(maximum,
                               PointToViewSegmentDistance(
                                   source(cursor), source(firstIndex), source(lastIndex)))
            cursor = CInt((CLng(cursor) + 1) Mod source.Count)
            guard += 1
            If Not closed AndAlso cursor = 0 Then Return Double.PositiveInfinity
            If guard > source.Count Then Return Double.PositiveInfinity
        Loop
        Return maximum
    End Function

    ''' <summary>
    ''' Distance to the closed segment. The parameter is clamped to [0,1], and a zero-length segment
    ''' gives the distance to first.
    ''' </summary>
    Private Shared Function PointToViewSegmentDistance(point As ViewPoint2,
                                                       first As ViewPoint2,
                                                       last As ViewPoint2) As Double
        Dim deltaU = last.U - first.U
        Dim deltaV = last.V - first.V
        Dim denominator = deltaU * deltaU + deltaV * deltaV
        If denominator = 0.0R Then Return ViewDistance(point, first)
        Dim parameter = ((point.U - first.U) * deltaU +
                         (point.V - first.V) * deltaV) / denominator
        parameter = Math.Max(0.0R, Math.Min(1.0R, parameter))
        Dim supportU = first.U + parameter * deltaU
        Dim supportV = first.V + parameter * deltaV
        Dim deviationU = point.U - supportU
        Dim deviationV = point.V - supportV
        Return Math.Sqrt(deviationU * deviationU + deviationV * deviationV)
    End Function

    Private Shared Function ViewDistance(first As ViewPoint2, last As ViewPoint2) As Double
        Dim deltaU = last.U - first.U
        Dim deltaV = last.V - first.V
        Return Math.Sqrt(deltaU * deltaU + deltaV * deltaV)
    End Function

    ''' <summary>
    ''' Finds runs of nodes whose turns have the same sign and nearly the same size, and turns them
    ''' into arc runs. Edges used by an accepted run are not reused. The raw fallback, and any path
    ''' with fewer than 5 nodes or 4 edges, gives an empty list.
    ''' </summary>
    Private Function CreateDisplaySectionArcRuns(path As DisplaySectionPath) As IReadOnlyList(Of DisplaySectionArcRun)
        Dim runs As New List(Of DisplaySectionArcRun)()
        If path Is Nothing OrElse path.IsRawFallback OrElse path.Nodes.Count < 5 OrElse path.Edges.Count < 4 Then Return runs
        Dim turns(path.Nodes.Count - 1) As Double
        For index = 0 To path.Nodes.Count - 1
            ' An open path has no turn at its two endpoints.
            If Not path.Closed AndAlso (index = 0 OrElse index = path.Nodes.Count - 1) Then
                turns(index) = 0.0R
                Continue For
            End If
            turns(index) = SignedDisplayTurn(
                path.Nodes((index + path.Nodes.Count - 1) Mod path.Nodes.Count).Point,
                path.Nodes(index).Point,
                path.Nodes((index + 1) Mod path.Nodes.Count).Point)
        Next
        Dim transitions As New List(Of Integer)()
        ' For a closed path, the walk starts just after the first place where neighbouring turns
        ' differ, so no run is split where the path wraps. If every turn matches its neighbour, as
        ' in a regular polygon, no arc run is returned.
        If path.Closed Then
            Dim breakIndex = -1
            For index = 0 To turns.Length - 1
                If Not CompatibleDisplayTurns(
                    turns(index), turns((index + 1) Mod turns.Length)) Then
                    breakIndex = index
                    Exit For
                End If
            Next
            If breakIndex < 0 Then Return runs
            For offset = 1 To turns.Length
                transitions.Add((breakIndex + offset) Mod turns.Length)
            Next
        Else
            ' For an open path, only interior nodes are visited.
            For transitionIndex = 1 To turns.Length - 2
                transitions.Add(transitionIndex)
            Next
        End If
        Dim consumed(path.Edges.Count - 1) As Boolean
        Dim transitionCursor = 0
        While transitionCursor < transitions.Count
            Dim runStart = transitionCursor
            Dim direction = Math.Sign(turns(transitions(transitionCursor)))
            ' Near-zero turns cannot start a run and are skipped one at a time.
            If direction = 0 OrElse
               Math.Abs(turns(transitions(transitionCursor))) < SectionCoordinateClearance Then
                transitionCursor += 1
                Continue While
            End If
            Dim minimumMagnitude = Math.Abs(turns(transitions(transitionCursor)))
            Dim maximumMagnitude = minimumMagnitude
            transitionCursor += 1
            Do While transitionCursor < transitions.Count
                Dim nextTurn = turns(transitions(transitionCursor))
                If Math.Sign(nextTurn) <> direction Then Exit Do
                Dim nextMinimum = Math.Min(minimumMagnitude, Math.Abs(nextTurn))
                Dim nextMaximum = Math.Max(maximumMagnitude, Math.Abs(nextTurn))
                ' A run grows while every turn has the same sign and all sizes stay within 5% of
                ' the largest one.
                If nextMaximum = 0.0R OrElse nextMaximum - nextMinimum > nextMaximum * 0.05R Then Exit Do
                minimumMagnitude = nextMinimum
                maximumMagnitude = nextMaximum
                transitionCursor += 1
            Loop
            Dim runTransitionCount = transitionCursor - runStart
            ' At least three turning nodes are needed, which gives at least four edges. After a
            ' rejected run the search carries on after its last node, not at its second one.
            If runTransitionCount < 3 Then Continue While
            ' The run starts at the edge that enters its first turning node, which is why edge i
            ' must run from node i to node i+1.
            Dim startEdge = (transitions(runStart) + path.Edges.Count - 1) Mod path.Edges.Count
            Dim edgeCount = runTransitionCount + 1
            Dim run As DisplaySectionArcRun = Nothing
            If Not TryCreateDisplaySectionArcRun(path, turns, startEdge, edgeCount, run) Then Continue While
            Dim overlaps = False
            For offset = 0 To run.EdgeCount - 1
                If consumed((run.StartEdgeIndex + offset) Mod path.Edges.Count) Then
                    overlaps = True
                    Exit For
                End If
            Next
            ' A run that shares any edge with a run already accepted is dropped.
            If overlaps Then Continue While
            runs.Add(run)
            For offset = 0 To run.EdgeCount - 1
                consumed((run.StartEdgeIndex + offset) Mod path.Edges.Count) = True
            Next
        End While
        Return runs
    End Function

    ''' <summary>
    ''' Two turns match when they have the same non-zero sign, the larger is at least
    ''' SectionCoordinateClearance, and their sizes differ by no more than 5% of the larger.
    ''' Example: 0.100 and 0.096 match, but 0.100 and 0.090 do not.
    ''' </summary>
    Private Shared Function CompatibleDisplayTurns(first As Double, last As Double) As Boolean
        If Math.Sign(first) = 0 OrElse Math.Sign(first) <> Math.Sign(last) Then Return False
        Dim scale = Math.Max(Math.Abs(first), Math.Abs(last))
        If scale < SectionCoordinateClearance Then Return False
        Return Math.Abs(Math.Abs(first) - Math.Abs(last)) <= scale * 0.05R
    End Function

    ''' <summary>
    ''' Signed angle from the incoming direction to the outgoing one, in (−π, π], found with
    ''' atan2(cross, dot). It returns 0 when either side has zero length or a length that is not
    ''' finite.
    ''' </summary>
    Private Shared Function SignedDisplayTurn(first As ViewPoint2,
                                              middle As ViewPoint2,
                                              last As ViewPoint2) As Double
        Dim firstVectorU = middle.U - first.U
        Dim firstVectorV = middle.V - first.V
        Dim lastVectorU = last.U - middle.U
        Dim lastVectorV = last.V - middle.V
        Dim firstLength = Math.Sqrt(firstVectorU * firstVectorU + firstVectorV * firstVectorV)
        Dim lastLength = Math.Sqrt(lastVectorU * lastVectorU + lastVectorV * lastVectorV)
        If firstLength = 0.0R OrElse lastLength = 0.0R OrElse
           Not Finite(firstLength) OrElse Not Finite(lastLength) Then Return 0.0R
        Return Math.Atan2(
            firstVectorU * lastVectorV - firstVectorV * lastVectorU,
            firstVectorU * lastVectorU + firstVectorV * lastVectorV)
    End Function

    ''' <summary>
    ''' Checks edgeCount edges from startEdge, that is edgeCount + 1 points, against a circle
    ''' through the first, middle and last point. Example: with radius 10 and 0.01 rad steps, the
    ''' sag is 10·(1−cos 0.005) ≈ 1.25e-4, which exceeds the 1e-4 limit. With radius 5 it is about
    ''' 6.25e-5, which passes if the other errors are small.
    ''' </summary>
    Private Function TryCreateDisplaySectionArcRun(path As DisplaySectionPath,
                                                   turns() As Double,
                                                   startEdge As Integer,
                                                   edgeCount As Integer,
                                                   ByRef result As DisplaySectionArcRun) As Boolean
        result = Nothing
        ' A closed run must leave at least one edge outside it. An open run may use up to
        ' Edges.Count edges, although the endpoint check below rules out the ends.
        If edgeCount < 4 OrElse edgeCount >= path.Edges.Count - If(path.Closed, 0, -1) Then Return False
        If path.Closed AndAlso edgeCount >= path.Edges.Count Then Return False
        Dim points As New List(Of ViewPoint2)()
        points.Add(path.Edges(startEdge).FirstNode.Point)
        For offset = 0 To edgeCount - 1
            points.Add(path.Edges((startEdge + offset) Mod path.Edges.Count).LastNode.Point)
        Next
        If points.Count < 5 Then Return False
        Dim center As ViewPoint2 = Nothing
        Dim radius = 0.0R
        If Not TryFitDisplayCircle(points(0), points(points.Count \ 2),
                                   points(points.Count - 1), center, radius) Then Return False
        Dim angles As New List(Of Double)()
        Dim maximumRadialError = 0.0R
        For Each point In points
            Dim pointRadius = ViewDistance(point, center)
            maximumRadialError = Math.Max(maximumRadialError, Math.Abs(pointRadius - radius))
            angles.Add(Math.Atan2(point.V - center.V, point.U - center.U))
        Next
        ' Every point must lie within 1e-5 of the fitted radius.
        If maximumRadialError > 0.00001R Then Return False
        Dim increments As New List(Of Double)()
        Dim accumulated = 0.0R
        Dim direction = 0
        For index = 1 To angles.Count - 1
            Dim increment = NormalizeSignedAngle(angles(index) - angles(index - 1))
            ' Each angular step between points must lie between about 0.1 and 30 degrees and turn
            ' the same way, and the total sweep must stay below π.
            If Math.Abs(increment) < 0.0017453292519943296R OrElse
               Math.Abs(increment) > 0.5235987755982988R Then Return False
            If direction = 0 Then direction = Math.Sign(increment)
            If Math.Sign(increment) <> direction Then Return False
            increments.Add(increment)
            accumulated += increment
        Next
        If direction = 0 OrElse Math.Abs(accumulated) >= Math.PI Then Return False
        Dim minimumTurn = increments.Min(Function(value) Math.Abs(value))
        Dim maximumTurn = increments.Max(Function(value) Math.Abs(value))
        If maximumTurn - minimumTurn > maximumTurn * 0.05R Then Return False
        ' Edge i starts at node i, so the start node has the same index as startEdge.
        Dim startNode = startEdge
        Dim endNode = CInt((CLng(startEdge) + edgeCount) Mod path.Nodes.Count)
        If Not path.Closed Then
            If startNode = 0 OrElse endNode = path.Nodes.Count - 1 Then Return False
        End If
        Dim firstTurn = Math.Abs(turns(startNode))
        Dim lastTurn = Math.Abs(turns(endNode))
        Dim meanTurn = increments.Average(Function(value) Math.Abs(value))
        ' The turns at the entry and exit nodes must be 35–65% of the mean step, about half a
        ' step. This is what a tangent join into the arc produces.
        If firstTurn < meanTurn * 0.35R OrElse firstTurn > meanTurn * 0.65R OrElse
           lastTurn < meanTurn * 0.35R OrElse lastTurn > meanTurn * 0.65R Then Return False
        Dim entryPrevious = path.Nodes((startNode + path.Nodes.Count - 1) Mod path.Nodes.Count).Point
        Dim exitFollowing = path.Nodes((endNode + 1) Mod path.Nodes.Count).Point
        ' The edges leading into and out of the run must lie within 0.5 degrees of the circle's
        ' tangent at its first and last points.
        Dim entryTangent = CircleTangent(angles(0), direction)
        Dim exitTangent = CircleTangent(angles(angles.Count - 1), direction)
        If Not DirectionsWithin(points(0).U - entryPrevious.U, points(0).V - entryPrevious.V,
                                entryTangent.X, entryTangent.Y, 0.5R) OrElse
           Not DirectionsWithin(exitFollowing.U - points(points.Count - 1).U,
                                exitFollowing.V - points(points.Count - 1).V,
                                exitTangent.X, exitTangent.Y, 0.5R) Then
            Return False
        End If
        Dim maximumFlattening = 0.0R
        For offset = 0 To edgeCount - 1
            maximumFlattening = Math.Max(
                maximumFlattening,
                path.Edges((startEdge + offset) Mod path.Edges.Count).MaximumRemovedDeviationMetres)
        Next
        ' Adds three errors: the deviation of the dropped vertices, the radial error, and the sag
        ' of the widest step, radius·(1 − cos(step/2)).
        Dim midpointFlattening = radius * (1.0R - Math.Cos(maximumTurn * 0.5R))
        If maximumFlattening + maximumRadialError + midpointFlattening > 0.000100000001R Then Return False
        result = New DisplaySectionArcRun(startEdge, edgeCount, center, radius, angles(0), accumulated,
                                          maximumRadialError, midpointFlattening)
        Return True
    End Function

    ''' <summary>
    ''' Circumcentre of three points. The offsets are divided by the largest pairwise distance for
    ''' numerical stability and scaled back at the end. Example: (0,0),(1,1),(2,0) gives scale 2,
    ''' denominator −1, local centre (0.5,0), so the centre is (1,0) with radius 1.
    ''' </summary>
    Private Shared Function TryFitDisplayCircle(first As ViewPoint2,
                                                middle As ViewPoint2,
                                                last As ViewPoint2,
                                                ByRef center As ViewPoint2,
                                                ByRef radius As Double) As Boolean
        center = Nothing
        radius = 0.0R
        Dim scale = Math.Max(ViewDistance(first, middle), Math.Max(ViewDistance(first, last), ViewDistance(middle, last)))
        If Not Finite(scale) OrElse scale <= FallbackAxisBulgeThreshold Then Return False
        Dim ax = (middle.U - first.U) / scale
        Dim ay = (middle.V - first.V) / scale
        Dim bx = (last.U - first.U) / scale
        Dim by = (last.V - first.V) / scale
        Dim denominator = 2.0R * (ax * by - ay * bx)
        ' A near-zero denominator means the three points are almost collinear, so no circle is
        ' returned.
        If Not Finite(denominator) OrElse Math.Abs(denominator) <= FallbackAxisBulgeThreshold Then Return False
        Dim firstLength = ax * ax + ay * ay
        Dim secondLength = bx * bx + by * by
        Dim localCenterX = (firstLength * by - secondLength * ay) / denominator
        Dim localCenterY = (ax * secondLength - bx * firstLength) / denominator
        Dim centerU = first.U + localCenterX * scale
        Dim centerV = first.V + localCenterY * scale
        radius = Math.Sqrt(localCenterX * localCenterX + localCenterY * localCenterY) * scale
        If Not Finite(centerU) OrElse Not Finite(centerV) OrElse
           Not Finite(radius) OrElse radius <= 0.0R Then Return False
        center = New ViewPoint2(centerU, centerV)
        Return True
    End Function

    ''' <summary>
    ''' Moves an angle into (−π, π] by adding or subtracting 2π.
    ''' </summary>
    Private Shared Function NormalizeSignedAngle(value As Double) As Double
        Do While value <= -Math.PI : value += Math.PI * 2.0R : Loop
        Do While value > Math.PI : value -= Math.PI * 2.0R : Loop
        Return value
    End Function

    ''' <summary>
    ''' Unit tangent at the given angle. Direction +1 points counterclockwise and −1 clockwise.
    ''' </summary>
    Private Shared Function CircleTangent(angle As Double, direction As Integer) As PaperPoint2
        Return New PaperPoint2(-Math.Sin(angle) * direction, Math.Cos(angle) * direction)
    End Function

    ''' <summary>
    ''' True when the angle between the two vectors is at most maximumDegrees. It is false if either
    ''' vector has zero length or a length that is not finite.
    ''' </summary>
    Private Shared Function DirectionsWithin(firstX As Double, firstY As Double,
                                             lastX As Double, lastY As Double,
                                             maximumDegrees As Double) As Boolean
        Dim firstLength = Math.Sqrt(firstX * firstX + firstY * firstY)
        Dim lastLength = Math.Sqrt(lastX * lastX + lastY * lastY)
        If firstLength = 0.0R OrElse lastLength = 0.0R OrElse
           Not Finite(firstLength) OrElse Not Finite(lastLength) Then Return False
        Dim cosine = (firstX * lastX + firstY * lastY) / (firstLength * lastLength)
        ' Clamped because rounding can push the cosine just outside [−1, 1].
        cosine = Math.Max(-1.0R, Math.Min(1.0R, cosine))
        Return cosine >= Math.Cos(maximumDegrees * Math.PI / 180.0R)
    End Function
End Class
End Namespace
