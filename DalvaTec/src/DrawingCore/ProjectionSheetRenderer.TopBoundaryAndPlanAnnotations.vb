' Clips projected support segments to an element's top boundary in the X–Z plane, tests whether
' given segments cover that boundary end to end, and draws plan-view axes and caption rows under
' the top view. LocalTopBoundary turns the world boundary into a frame-local vertex chain.
' FilterTopBoundarySegment and BoundaryCovered both measure each edge overlap with
' TryCollinearOverlap and join the results with MergeTopBoundaryIntervals, using a distance from
' TopBoundaryTolerance that grows with the boundary's size. AddPlanAnnotations warns about
' unavailable annotation groups, draws the bridge and support axes, and stacks length,
' support-number and elevation captions in rows, returning the largest caption bottom. Axis
' drawing splits arcs into chords and writes dash-dot strokes directly as sheet lines.
Imports System.Globalization

Namespace DrawingCore
Partial Public NotInheritable Class ProjectionSheetRenderer
    Implements IDisposable


    ''' <summary>
    ''' Each point is shifted by the frame origin and then dotted with the frame's X and Y axes, so
    ''' the result is in frame coordinates. For example, with origin (10,5), XAxis (0,1) and YAxis
    ''' (-1,0), world point (12,8) becomes (3,-2).
    ''' </summary>
    Private Shared Function LocalTopBoundary(worldBoundary As IEnumerable(Of ViewPoint2), frame As SourceFrame) As IReadOnlyList(Of ViewPoint2)
        Dim local As New List(Of ViewPoint2)()
        For Each point As ViewPoint2 In worldBoundary
            Dim dx As Double = point.U - frame.Origin.X
            Dim dy As Double = point.V - frame.Origin.Y
            local.Add(New ViewPoint2(dx * frame.XAxis.X + dy * frame.XAxis.Y,
                                     dx * frame.YAxis.X + dy * frame.YAxis.Y))
        Next
        ' The count is checked only after every point is converted. Fewer than four vertices
        ' throws, so callers always get at least three consecutive edges.
        If local.Count < 4 Then Throw New InvalidOperationException("граница содержит недостаточно вершин")
        Return local
    End Function

    ''' <summary>
    ''' Gives a distance tolerance of 1e-9 of the larger bounding-box extent, with a floor of 1e-6
    ''' and a cap of AutomaticTextPackingToleranceMm. An extent of 10000 gives 1e-5, and an extent
    ''' of 100 gives 1e-9·100 = 1e-7, which is raised to 1e-6. An empty boundary throws from Min.
    ''' </summary>
    Private Shared Function TopBoundaryTolerance(boundary As IEnumerable(Of ViewPoint2)) As Double
        Dim minU As Double = boundary.Min(Function(point) point.U)
        Dim maxU As Double = boundary.Max(Function(point) point.U)
        Dim minV As Double = boundary.Min(Function(point) point.V)
        Dim maxV As Double = boundary.Max(Function(point) point.V)
        Dim scale As Double = Math.Max(maxU - minU, maxV - minV)
        Return Math.Min(AutomaticTextPackingToleranceMm, Math.Max(0.000001, scale * 1.0E-09))
    End Function

    ''' <summary>
    ''' Returns the pieces of a 3D segment whose X–Z projection lies along any boundary edge. Each
    ''' piece keeps the segment's binding, hidden flag and a matching slice of its trace. An empty
    ''' list means no part of the segment lies on the boundary.
    ''' </summary>
    Private Shared Function FilterTopBoundarySegment(
        segmentValue As SupportHiddenLineSegment,
        boundary As IReadOnlyList(Of ViewPoint2),
        tolerance As Double
    ) As IReadOnlyList(Of SupportHiddenLineSegment)
        ' Y is dropped here; only the X–Z footprint is compared, but the output pieces are still
        ' interpolated in full 3D.
        Dim a As New ViewPoint2(segmentValue.A.X, segmentValue.A.Z)
        Dim b As New ViewPoint2(segmentValue.B.X, segmentValue.B.Z)
        Dim intervals As New List(Of TopBoundaryInterval)()
        ' Edges are consecutive vertex pairs. No edge is formed from the last vertex back to the
        ' first, so a closed outline must repeat its first vertex to include that edge.
        For index As Integer = 0 To boundary.Count - 2
            Dim intervalValue As TopBoundaryInterval = Nothing
            ' The segment is the baseline here, so each interval is a parameter range along the
            ' segment: 0 at A, 1 at B.
            If TryCollinearOverlap(a, b, boundary(index), boundary(index + 1), tolerance, intervalValue) Then
                intervals.Add(intervalValue)
            End If
        Next
        ' Zero tolerance joins only touching or overlapping ranges. [0,0.3] and [0.3,0.7] become
        ' [0,0.7], while [0,0.3] and [0.31,0.7] stay apart and give two output pieces.
        Dim mergedIntervals As List(Of TopBoundaryInterval) = MergeTopBoundaryIntervals(intervals, 0.0)
        Dim filtered As New List(Of SupportHiddenLineSegment)()
        For Each intervalValue As TopBoundaryInterval In mergedIntervals
            If intervalValue.EndValue <= intervalValue.StartValue Then Continue For
            Dim first As ModelPoint3 = InterpolateTopBoundarySegment(
                segmentValue.A, segmentValue.B, intervalValue.StartValue)
            Dim second As ModelPoint3 = InterpolateTopBoundarySegment(
                segmentValue.A, segmentValue.B, intervalValue.EndValue)
            ' Exact equality drops pieces that collapse to one 3D point, for example when A and B
            ' differ only in Y.
            If first.X = second.X AndAlso first.Y = second.Y AndAlso first.Z = second.Z Then Continue For
            Dim sourceTrace As SupportHiddenLineSourceTrace = segmentValue.SourceTrace
            If sourceTrace IsNot Nothing Then
                ' The trace is sliced with the same parameters as the geometry so the two stay
                ' aligned.
                sourceTrace = sourceTrace.Slice(intervalValue.StartValue, intervalValue.EndValue)
            End If
            filtered.Add(New SupportHiddenLineSegment(
                segmentValue.BindingId, first, second, segmentValue.IsHidden, sourceTrace))
        Next
        Return filtered
    End Function

    ''' <summary>
    ''' Returns True only when every boundary edge is covered from end to end by the union of the
    ''' candidates' X–Z overlaps. A boundary with fewer than two vertices has no edge to check and
    ''' gives True.
    ''' </summary>
    Private Shared Function BoundaryCovered(
        boundary As IReadOnlyList(Of ViewPoint2),
        segments As IEnumerable(Of SupportHiddenLineSegment),
        tolerance As Double
    ) As Boolean
        ' The sequence is materialized once because it is walked again for every boundary edge.
        Dim candidates As SupportHiddenLineSegment() = segments.ToArray()
        For boundaryIndex As Integer = 0 To boundary.Count - 2
            Dim baselineA As ViewPoint2 = boundary(boundaryIndex)
            Dim baselineB As ViewPoint2 = boundary(boundaryIndex + 1)
            Dim intervals As New List(Of TopBoundaryInterval)()
            For Each segmentValue As SupportHiddenLineSegment In candidates
                Dim intervalValue As TopBoundaryInterval = Nothing
                ' Here the boundary edge is the baseline, so the overlap parameters measure
                ' coverage along the edge.
                If TryCollinearOverlap(
                    baselineA,
                    baselineB,
                    New ViewPoint2(segmentValue.A.X, segmentValue.A.Z),
                    New ViewPoint2(segmentValue.B.X, segmentValue.B.Z),
                    tolerance,
                    intervalValue
                ) Then
                    intervals.Add(intervalValue)
                End If
            Next
            ' Converts the distance tolerance into edge-parameter units. A tolerance of 1e-6 on an
            ' edge 200 long allows gaps of 5e-9 in parameter.
            Dim epsilon As Double = SegmentParameterTolerance(baselineA, baselineB, tolerance)
            Dim mergedIntervals As List(Of TopBoundaryInterval) = MergeTopBoundaryIntervals(intervals, epsilon)
            ' A zero-length edge produces no overlaps, because TryCollinearOverlap rejects it, so
            ' it fails here. Coverage must also start within epsilon of the edge's first vertex.
            If mergedIntervals.Count = 0 OrElse mergedIntervals(0).StartValue > epsilon Then Return False
            Dim coveredUntil As Double = mergedIntervals(0).EndValue
            For index As Integer = 1 To mergedIntervals.Count - 1
                ' Merging already joined every range within epsilon of its predecessor, so any
                ' second merged range fails this test. In effect, one merged range must span the
                ' whole edge.
                If mergedIntervals(index).StartValue > coveredUntil + epsilon Then Return False
                coveredUntil = Math.Max(coveredUntil, mergedIntervals(index).EndValue)
            Next
            ' The end must reach within epsilon of parameter 1. For example, coverage ending at
            ' 0.98 fails unless epsilon is at least 0.02.
            If coveredUntil < 1.0 - epsilon Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' On success, sets intervalValue to the candidate's overlap with the baseline, in baseline
    ''' parameters clamped to [0,1]. It returns False when the two are not collinear within
    ''' tolerance or do not overlap.
    ''' </summary>
    Private Shared Function TryCollinearOverlap(
        baselineA As ViewPoint2,
        baselineB As ViewPoint2,
        candidateA As ViewPoint2,
        candidateB As ViewPoint2,
        tolerance As Double,
        ByRef intervalValue As TopBoundaryInterval
    ) As Boolean
        Dim baselineU As Double = baselineB.U - baselineA.U
        Dim baselineV As Double = baselineB.V - baselineA.V
        Dim candidateU As Double = candidateB.U - candidateA.U
        Dim candidateV As Double = candidateB.V - candidateA.V
        Dim baselineLengthSquared As Double = baselineU * baselineU + baselineV * baselineV
        Dim candidateLengthSquared As Double = candidateU * candidateU + candidateV * candidateV
        ' A zero-length segment has no direction and cannot be projected onto, so it never
        ' overlaps.
        If baselineLengthSquared <= 0.0 OrElse candidateLengthSquared <= 0.0 Then Return False

        Dim baselineLength As Double = Math.Sqrt(baselineLengthSquared)
        Dim candidateLength As Double = Math.Sqrt(candidateLengthSquared)
        ' When either segment is no longer than the tolerance, its direction is unreliable. The
        ' test instead requires both endpoints of the shorter one to lie within tolerance of the
        ' longer segment itself, not its extended line.
        If Math.Min(baselineLength, candidateLength) <= tolerance Then
            If baselineLength <= candidateLength Then
                If DistanceToSegment(baselineA, candidateA, candidateB, candidateLengthSquared) > tolerance OrElse
                   DistanceToSegment(baselineB, candidateA, candidateB, candidateLengthSquared) > tolerance Then
                    Return False
                End If
            ElseIf DistanceToSegment(candidateA, baselineA, baselineB, baselineLengthSquared) > tolerance OrElse
                   DistanceToSegment(candidateB, baselineA, baselineB, baselineLengthSquared) > tolerance Then
                Return False
            End If
        Else
            ' The cross product equals lb·lc·sinθ, so this allows sinθ up to tol·(lb+lc)/(lb·lc).
            ' With both lengths 10 and tol 0.001, that limit is 0.0002.
            If Math.Abs(baselineU * candidateV - baselineV * candidateU) > tolerance * (baselineLength + candidateLength) Then
                Return False
            End If
            ' The angle test alone accepts parallel but offset lines. Requiring every endpoint to
            ' lie near the other's infinite line rejects those in both directions.
            If DistanceToLine(candidateA, baselineA, baselineU, baselineV, baselineLength) > tolerance OrElse
               DistanceToLine(candidateB, baselineA, baselineU, baselineV, baselineLength) > tolerance OrElse
               DistanceToLine(baselineA, candidateA, candidateU, candidateV, candidateLength) > tolerance OrElse
               DistanceToLine(baselineB, candidateA, candidateU, candidateV, candidateLength) > tolerance Then
                Return False
            End If
        End If

        ' Projects the candidate endpoints onto the baseline. For a baseline from (0,0) to (10,0)
        ' and a candidate from (4,0) to (15,0), the parameters are 0.4 and 1.5.
        Dim candidateAParameter As Double =
            ((candidateA.U - baselineA.U) * baselineU + (candidateA.V - baselineA.V) * baselineV) / baselineLengthSquared
        Dim candidateBParameter As Double =
            ((candidateB.U - baselineA.U) * baselineU + (candidateB.V - baselineA.V) * baselineV) / baselineLengthSquared
        ' Clamping keeps the range on the baseline, so the example gives [0.4,1.0]. A candidate
        ' from (12,0) to (15,0) gives a start of 1.2 and an end of 1.0, and is rejected below, as
        ' is a single-point touch.
        Dim startValue As Double = Math.Max(0.0, Math.Min(candidateAParameter, candidateBParameter))
        Dim endValue As Double = Math.Min(1.0, Math.Max(candidateAParameter, candidateBParameter))
        If endValue <= startValue Then Return False
        intervalValue = New TopBoundaryInterval(startValue, endValue)
        Return True
    End Function

    ''' <summary>
    ''' Gives the perpendicular distance to the infinite line through linePoint with direction
    ''' (lineU,lineV), as the cross product divided by the length. lineLength must be positive; the
    ''' callers pass lengths already checked to be above zero.
    ''' </summary>
    Private Shared Function DistanceToLine(
        pointValue As ViewPoint2,
        linePoint As ViewPoint2,
        lineU As Double,
        lineV As Double,
        lineLength As Double
    ) As Double
        Return Math.Abs(lineU * (pointValue.V - linePoint.V) - lineV * (pointValue.U - linePoint.U)) / lineLength
    End Function

    ''' <summary>
    ''' Clamps the projection parameter so that points beyond either end are measured to the nearest
    ''' endpoint rather than to the extended line. segmentLengthSquared must be positive.
    ''' </summary>
    Private Shared Function DistanceToSegment(
        pointValue As ViewPoint2,
        segmentA As ViewPoint2,
        segmentB As ViewPoint2,
        segmentLengthSquared As Double
    ) As Double
        Dim parameter As Double =
            ((pointValue.U - segmentA.U) * (segmentB.U - segmentA.U) +
             (pointValue.V - segmentA.V) * (segmentB.V - segmentA.V)) / segmentLengthSquared
        parameter = Math.Max(0.0, Math.Min(1.0, parameter))
        Dim deltaU As Double = pointValue.U - (segmentA.U + (segmentB.U - segmentA.U) * parameter)
        Dim deltaV As Double = pointValue.V - (segmentA.V + (segmentB.V - segmentA.V) * parameter)
        Return Math.Sqrt(deltaU * deltaU + deltaV * deltaV)
    End Function

    Private Shared Function SegmentParameterTolerance(
        first As ViewPoint2,
        second As ViewPoint2,
        tolerance As Double
    ) As Double
        Dim u As Double = second.U - first.U
        Dim v As Double = second.V - first.V
        Dim baselineLength As Double = Math.Sqrt(u * u + v * v)
        ' A zero-length edge gets zero slack; BoundaryCovered still fails on such an edge because
        ' it has no overlaps.
        If baselineLength <= 0.0 Then Return 0.0
        ' The cap at 1 keeps a tolerance longer than the edge from allowing more than the whole
        ' edge as slack.
        Return Math.Min(1.0, tolerance / baselineLength)
    End Function

    ''' <summary>
    ''' Sorts the caller's list in place, by start and then by end, then sweeps once. Each range
    ''' whose start is within parameterTolerance of the running end extends that end. An empty input
    ''' returns a new empty list.
    ''' </summary>
    Private Shared Function MergeTopBoundaryIntervals(
        intervals As List(Of TopBoundaryInterval),
        parameterTolerance As Double
    ) As List(Of TopBoundaryInterval)
        If intervals.Count = 0 Then
            Return New List(Of TopBoundaryInterval)()
        End If
        intervals.Sort(Function(first, second)
                           Dim byStart As Integer = first.StartValue.CompareTo(second.StartValue)
                           If byStart <> 0 Then Return byStart
                           Return first.EndValue.CompareTo(second.EndValue)
                       End Function)
        Dim merged As New List(Of TopBoundaryInterval)()
        Dim current As TopBoundaryInterval = intervals(0)
        For index As Integer = 1 To intervals.Count - 1
            Dim [next] As TopBoundaryInterval = intervals(index)
            ' Using Max keeps a range that is fully contained in the current one from shortening
            ' it. For example, [0,0.8] followed by [0.2,0.5] stays [0,0.8].
            If [next].StartValue <= current.EndValue + parameterTolerance Then
                current = New TopBoundaryInterval(
                    current.StartValue,
                    Math.Max(current.EndValue, [next].EndValue))
            Else
                merged.Add(current)
                current = [next]
            End If
        Next
        merged.Add(current)
        Return merged
    End Function

    ''' <summary>
    ''' Plain linear interpolation in all three coordinates. Parameter 0 gives first and 1 gives
    ''' second, matching the ranges from TryCollinearOverlap.
    ''' </summary>
    Private Shared Function InterpolateTopBoundarySegment(
        first As ModelPoint3,
        second As ModelPoint3,
        parameter As Double
    ) As ModelPoint3
        Return New ModelPoint3(
            first.X + (second.X - first.X) * parameter,
            first.Y + (second.Y - first.Y) * parameter,
            first.Z + (second.Z - first.Z) * parameter)
    End Function

    ''' <summary>
    ''' Builds the Russian warning saying the top-boundary mask for the element was not applied and
    ''' its original projection was kept, followed by the reason and a final period.
    ''' </summary>
    Private Shared Function TopBoundaryFallbackNote(rawId As String, reason As String) As String
        Return "Маска верхней границы элемента «" & rawId &
               "» не применена; сохранена исходная проекция: " & reason & "."
    End Function

    ''' <summary>
    ''' Pairs the layout's top clearance area with the footer area; caption placement receives this
    ''' to know which paper regions bound it.
    ''' </summary>
    Private Function CreatePlanCaptionPlacementContext(
        document As SheetDocument,
        settings As ProjectionDrawingSettings,
        layout As ProjectionLayout,
        annotations As ProjectionAnnotationDocument,
        renderSpec As SheetRenderSpec
    ) As PlanCaptionPlacementContext
        Return New PlanCaptionPlacementContext(layout.TopClearancePaperBounds, FooterPaperBounds(settings, annotations, renderSpec))
    End Function

    ''' <summary>
    ''' Returns the paper Y of the lowest placed caption bottom, or the top view's bottom when
    ''' nothing is placed. captionPlacementFailed is passed by reference to every placement call and
    ''' is never reset here, so a value already True from the caller carries through.
    ''' </summary>
    Private Function AddPlanAnnotations(document As SheetDocument, capture As SourceCapture, settings As ProjectionDrawingSettings, layout As ProjectionLayout, qualityNotes As List(Of String), renderedAxisKeys As ISet(Of String), fallbackAxes As IReadOnlyList(Of ProjectionFallbackAxisGeometry), captionContext As PlanCaptionPlacementContext, constrainCaptionPlacement As Boolean, ByRef captionPlacementFailed As Boolean) As Double
        Dim options As ProjectionPlanAnnotationOptions = settings.PlanAnnotationOptions
        Dim annotations As BridgePlanAnnotationSnapshot = capture.BridgePlanAnnotations
        Dim styles As IReadOnlyDictionary(Of String, ProjectionPlanCategoryStyle) = CreatePlanStyleLookup(settings)
        ' Groups are checked in this fixed order, so warnings appear in the same order for every
        ' run.
        Dim enabledGroups As New List(Of BridgePlanAnnotationGroup)()
        If options.ShowBridgeAxis Then enabledGroups.Add(BridgePlanAnnotationGroup.BridgeAxis)
        If options.ShowSupportAxes Then enabledGroups.Add(BridgePlanAnnotationGroup.SupportAxes)
        If options.ShowSpanChain Then enabledGroups.Add(BridgePlanAnnotationGroup.SpanChain)
        If options.ShowAxisLength Then enabledGroups.Add(BridgePlanAnnotationGroup.AxisLength)
        If options.ShowSupportAxisElevations Then enabledGroups.Add(BridgePlanAnnotationGroup.SupportAxisElevations)

        ' With every group switched off, no warnings are raised and no space is reserved below the
        ' view.
        If enabledGroups.Count = 0 Then Return captionContext.TopViewBounds.Bottom
        For Each group As BridgePlanAnnotationGroup In enabledGroups
            If annotations Is Nothing OrElse Not annotations.IsAvailable(group) Then
                Dim issue As BridgePlanAnnotationIssue =
                    If(annotations Is Nothing, Nothing, annotations.UnavailableGroups.FirstOrDefault(Function(item) item.Group = group))
                ' The code comes from the snapshot's matching issue when there is one; otherwise
                ' the generic code and a message naming the group are used.
                Dim issueCode As String = If(issue Is Nothing, "annotation-metadata-unavailable", issue.Code)
                Dim issueMessage As String =
                    If(issue Is Nothing, "Исходная модель не содержит согласованных данных для группы «" & AnnotationGroupName(group) & "».", issue.Message)
                ' If axis lines for this group were already drawn natively, the warning says that
                ' only the label data is missing.
                If NativeAxisGeometryAvailable(group, renderedAxisKeys) Then
                    issueMessage = "2D-геометрия оси выведена; данные подписей и связанных обозначений недоступны. " & issueMessage
                End If
                Dim note As String = "Аннотация «" & AnnotationGroupName(group) & "» [" & issueCode & "]: " & issueMessage
                ' The quality-note list skips repeats, but AddWarning is still called on every
                ' pass.
                If Not qualityNotes.Contains(note) Then qualityNotes.Add(note)
                AddWarning(document, note)
            End If
        Next
        ' Without a snapshot, every enabled group has already been warned about above, so nothing
        ' more can be drawn.
        If annotations Is Nothing Then Return captionContext.TopViewBounds.Bottom

        Dim fallbackAxis As ProjectionFallbackAxisGeometry
        ' Each axis is drawn only when its option is on, its style category is visible and the
        ' group is available. Only the first fallback axis with role axisBridge is drawn.
        If options.ShowBridgeAxis AndAlso PlanCategoryVisible(settings, "axis/axisBridge") AndAlso
            annotations.IsAvailable(BridgePlanAnnotationGroup.BridgeAxis) Then
            fallbackAxis = fallbackAxes.FirstOrDefault(Function(axis) axis.Role = "axisBridge")
            If fallbackAxis IsNot Nothing Then
                AddBridgeAxis(document, settings, layout.TopOrigin, fallbackAxis, styles)
            End If
        End If

        If options.ShowSupportAxes AndAlso PlanCategoryVisible(settings, "axis/axisPillar") AndAlso
            annotations.IsAvailable(BridgePlanAnnotationGroup.SupportAxes) Then
            AddSupportAxes(document, settings, layout, fallbackAxes, styles)
        End If
        If options.ShowSpanChain AndAlso annotations.IsAvailable(BridgePlanAnnotationGroup.SpanChain) Then
            ' The span chain needs an unambiguous order of supports along the axis. Otherwise a
            ' fixed warning is added instead; this note is added without the repeat check.
            If HasUsablePlanStationOrder(capture, annotations.Supports) Then
                AddSpanChain(document, capture, settings, layout, annotations.Supports, constrainCaptionPlacement, captionPlacementFailed)
            Else
                Dim note As String = "Аннотация «Цепочка пролётов» [ambiguous-station-order]: порядок опор вдоль оси неоднозначен."
                qualityNotes.Add(note)
                AddWarning(document, note)
            End If
        End If
        ' Captions stack downward in rows starting two text gaps below the top view. Each enabled
        ' row moves captionY one text gap below the lowest bottom reached so far.
        Dim captionY As Double = captionContext.TopViewBounds.Bottom + document.Style.TextGapMm * 2.0
        Dim planDimensionBottom As Double = captionContext.TopViewBounds.Bottom
        ' Seeded with every text path already on the sheet, including span-chain text, so the new
        ' captions are placed against all of them.
        Dim occupiedBounds As New List(Of RectangleF)(document.TextPaths.Select(Function(item) item.Bounds))
        If options.ShowAxisLength AndAlso PlanCategoryVisible(settings, "axis/axisBridge") AndAlso
            annotations.IsAvailable(BridgePlanAnnotationGroup.AxisLength) Then
            ' The axis length is centred horizontally on the top view.
            Dim lengthText As String = "Длина по оси: " & MillimetresAway(annotations.Axis.ArcLengthMetres) & " мм"
            Dim lengthPath As SheetGlyphPath = AddNonOverlappingPlanText(
                document,
                lengthText,
                layout.TopPaperBounds.Left + layout.TopPaperBounds.Width * 0.5,
                captionY,
                settings.Style.NoteTextHeightMm,
                "axis-length:" & annotations.Axis.AxisRawElementId,
                occupiedBounds,
                settings,
                captionContext,
                constrainCaptionPlacement,
                captionPlacementFailed)
            ' planDimensionBottom only grows, so a caption placed higher never raises the returned
            ' bottom.
            planDimensionBottom = Math.Max(planDimensionBottom, lengthPath.Bounds.Bottom)
            captionY = planDimensionBottom + document.Style.TextGapMm
        End If
        ' Sorting by station gives both caption rows the same left-to-right support order.
        Dim supports As BridgePlanSupportAnchor() =
            annotations.Supports.OrderBy(Function(anchor) anchor.AxisStationMetres).ToArray()
        If options.ShowSupportAxes AndAlso PlanCategoryVisible(settings, "axis/axisPillar") AndAlso
            annotations.IsAvailable(BridgePlanAnnotationGroup.SupportAxes) Then
            ' Support numbers share one row; each sits at its support's axis intersection,
            ' projected into the top view's paper X.
            Dim axisNumbersBottom As Double = captionY
            Dim topScale As Double = EffectiveViewScale(settings, ProjectionKind.Top)
            For Each anchor As BridgePlanSupportAnchor In supports
                Dim local As ModelPoint3 = capture.Frame.ToLocal(anchor.Intersection)
                Dim topPaper As PaperPoint2 = ToPaper(local.X, local.Y, layout.TopOrigin, topScale)
                Dim numberPath As SheetGlyphPath = AddNonOverlappingPlanText(
                    document,
                    anchor.SupportNumber.ToString(CultureInfo.InvariantCulture),
                    topPaper.X,
                    captionY,
                    settings.Style.NoteTextHeightMm,
                    "support-axis:" & anchor.AxisRawElementId,
                    occupiedBounds,
                    settings,
                    captionContext,
                    constrainCaptionPlacement,
                    captionPlacementFailed)
                axisNumbersBottom = Math.Max(axisNumbersBottom, numberPath.Bounds.Bottom)
            Next
            planDimensionBottom = Math.Max(planDimensionBottom, axisNumbersBottom)
            ' Support numbers push the next row down only after the whole row is placed.
            captionY = planDimensionBottom + document.Style.TextGapMm
        End If
        If options.ShowSupportAxisElevations AndAlso PlanCategoryVisible(settings, "axis/axisPillar") AndAlso
            annotations.IsAvailable(BridgePlanAnnotationGroup.SupportAxisElevations) Then
            ' Starts from the view bottom rather than captionY. The elevation row is last, so
            ' captionY is not moved afterwards.
            Dim supportLevelsBottom As Double = captionContext.TopViewBounds.Bottom
            Dim topScale As Double = EffectiveViewScale(settings, ProjectionKind.Top)
            For Each anchor As BridgePlanSupportAnchor In supports
                Dim local As ModelPoint3 = capture.Frame.ToLocal(anchor.Intersection)
                Dim topPaper As PaperPoint2 = ToPaper(local.X, local.Y, layout.TopOrigin, topScale)
                Dim text As String = "Отм. оси опоры: " & SignedLevel(anchor.AxisElevationMetres)
                Dim textPath As SheetGlyphPath = AddNonOverlappingPlanText(
                    document,
                    text,
                    topPaper.X,
                    captionY,
                    settings.Style.SmallTextHeightMm,
                    "support-level:" & anchor.AxisRawElementId,
                    occupiedBounds,
                    settings,
                    captionContext,
                    constrainCaptionPlacement,
                    captionPlacementFailed)
                supportLevelsBottom = Math.Max(supportLevelsBottom, textPath.Bounds.Bottom)
            Next
            planDimensionBottom = Math.Max(planDimensionBottom, supportLevelsBottom)
        End If
        ' The sheet-level warning is raised only in constrained mode. The repeat check keeps it to
        ' one quality note when it is already present.
        If captionPlacementFailed AndAlso constrainCaptionPlacement Then
            Dim note As String = "Автоматические подписи плана пересекают пользовательские аннотации: на текущем формате не найдено свободное видимое положение."
            If Not qualityNotes.Contains(note) Then qualityNotes.Add(note)
            AddWarning(document, note)
        End If
        Return planDimensionBottom
    End Function

    ''' <summary>
    ''' True when a rendered key starts with the group's role followed by a NUL character. The
    ''' separator means the role must match as a whole token. Only the bridge-axis and support-axis
    ''' groups can match; an empty or Nothing set gives False.
    ''' </summary>
    Private Shared Function NativeAxisGeometryAvailable(
        group As BridgePlanAnnotationGroup, renderedAxisKeys As ISet(Of String)
    ) As Boolean
        If renderedAxisKeys Is Nothing OrElse renderedAxisKeys.Count = 0 Then Return False
        Dim nativeKeyPrefix As String
        Select Case group
            Case BridgePlanAnnotationGroup.BridgeAxis
                nativeKeyPrefix = "axisBridge" & ChrW(0)
            Case BridgePlanAnnotationGroup.SupportAxes
                nativeKeyPrefix = "axisPillar" & ChrW(0)
            Case Else
                Return False
        End Select

        Return renderedAxisKeys.Any(Function(key) key.StartsWith(nativeKeyPrefix, StringComparison.Ordinal))
    End Function

    ''' <summary>
    ''' Draws the bridge axis as a polyline on the top view's paper. Without any style override it
    ''' uses the built-in dash-dot pattern.
    ''' </summary>
    Private Sub AddBridgeAxis(document As SheetDocument, settings As ProjectionDrawingSettings, origin As PaperPoint2, axis As ProjectionFallbackAxisGeometry, styles As IReadOnlyDictionary(Of String, ProjectionPlanCategoryStyle))
        Dim points As List(Of PaperPoint2) = TessellateAxis(settings, origin, axis)
        Dim resolvedStyle As ResolvedPlanCategoryStyle = ResolvePlanCategoryStyle(styles, "axis/" & axis.Role)
        If Not resolvedStyle.HasAnyOverride Then
            AddDashDotPolyline(document, points)
            Return
        End If
        ' Each setting that is not overridden falls back to the thin line width or the DashDot
        ' pattern. The last argument is True when the pattern was not overridden.
        AddExplicitPlanPolyline(
            document,
            points,
            If(resolvedStyle.LineWidthMm, document.Style.ThinLineWidthMm),
            resolvedStyle.StrokeRgb,
            If(resolvedStyle.LinePattern, ProjectionPlanLinePattern.DashDot),
            Not resolvedStyle.LinePattern.HasValue)
    End Sub

    ''' <summary>
    ''' Converts the axis into paper points, starting at its first point and adding the end of each
    ''' chord. Straight segments add one point each, and arcs add enough chords to keep each chord
    ''' within 0.05 mm of the true curve on paper.
    ''' </summary>
    Private Function TessellateAxis(
        settings As ProjectionDrawingSettings,
        origin As PaperPoint2,
        axis As ProjectionFallbackAxisGeometry
    ) As List(Of PaperPoint2)
        Dim points As New List(Of PaperPoint2)()
        Dim scale As Double = EffectiveViewScale(settings, ProjectionKind.Top)
        points.Add(ToPaper(axis.First.U, axis.First.V, origin, scale))
        ' Model lengths are multiplied by 1000 and divided by the view scale to give paper
        ' millimetres, so chord error is judged on the drawing, not in the model.
        Dim modelToMillimetres As Double = 1000.0 / scale
        For Each segment As ProjectionFallbackAxisSegment In axis.Segments
            Dim steps As Integer = 1
            If segment.IsArc Then
                Dim radiusMillimetres As Double = segment.Radius * modelToMillimetres
                If radiusMillimetres > 0.05 Then
                    ' For chord sagitta s on radius r, the half-angle θ satisfies cos θ = 1 − s/r,
                    ' and each chord spans 2θ. At r = 100 mm this gives a step of about 0.0632
                    ' rad, so a quarter turn of 1.571 rad needs 25 chords.
                    Dim cosine As Double = Math.Max(-1.0, Math.Min(1.0, 1.0 - 0.05 / radiusMillimetres))
                    Dim angleStep As Double = 2.0 * Math.Acos(cosine)
                    If angleStep > 0.0 Then steps = Math.Max(1, CInt(Math.Ceiling(Math.Abs(segment.Sweep) / angleStep)))
                End If
            End If
            ' The point count is checked before appending, using Long, so huge arcs throw instead
            ' of growing the list without bound.
            If points.Count + CLng(steps) > 200000 Then
                Throw New InvalidOperationException("Визуализация оси моста требует слишком много сегментов.")
            End If
            For [step] As Integer = 1 To steps
                Dim u, v As Double
                ' A straight segment, or an arc too small to split, is drawn straight to its
                ' recorded last point. A split arc is instead sampled from its centre, radius and
                ' angle.
                If steps = 1 OrElse Not segment.IsArc Then
                    u = segment.First.U + (segment.Last.U - segment.First.U) * [step] / steps
                    v = segment.First.V + (segment.Last.V - segment.First.V) * [step] / steps
                Else
                    Dim angle As Double = segment.StartAngle + segment.Sweep * [step] / steps
                    u = segment.Center.U + segment.Radius * Math.Cos(angle)
                    v = segment.Center.V + segment.Radius * Math.Sin(angle)
                End If
                points.Add(ToPaper(u, v, origin, scale))
            Next
        Next
        Return points
    End Function

    ''' <summary>
    ''' Emits dash-dot strokes in paper millimetres as separate thin lines. Fewer than two points
    ''' draws nothing.
    ''' </summary>
    Private Shared Sub AddDashDotPolyline(document As SheetDocument, points As IReadOnlyList(Of PaperPoint2))
        If points Is Nothing OrElse points.Count < 2 Then Return
        ' The pattern is an 8 mm dash, a 2 mm gap, a 1 mm dot and a 2 mm gap. Even indices are
        ' drawn.
        Dim pattern As Double() = {8.0, 2.0, 1.0, 2.0}
        Dim patternIndex As Integer = 0
        Dim remaining As Double = pattern(0)
        Dim emitted As Integer = 0
        For index As Integer = 1 To points.Count - 1
            Dim a As PaperPoint2 = points(index - 1)
            Dim b As PaperPoint2 = points(index)
            Dim deltaX As Double = b.X - a.X
            Dim deltaY As Double = b.Y - a.Y
            Dim length As Double = Math.Sqrt(deltaX * deltaX + deltaY * deltaY)
            If length = 0.0 Then Continue For
            Dim traversed As Double = 0.0
            ' The pattern position carries across vertices, so a dash continues round a corner as
            ' two lines. For one 20 mm segment the marks cover 0–8, 10–11 and 13–20, and the
            ' leftover 1 mm of dash carries to the next segment.
            Do While traversed < length
                Dim dash As Double = Math.Min(remaining, length - traversed)
                If patternIndex Mod 2 = 0 AndAlso dash > 0.0 Then
                    ' Caps the total number of strokes at 200000 to bound the sheet's line count.
                    If emitted >= 200000 Then
                        Throw New InvalidOperationException("Осевая линия содержит слишком много штрихов.")
                    End If
                    document.Lines.Add(New SheetLine(
                        New PaperPoint2(a.X + deltaX * traversed / length, a.Y + deltaY * traversed / length),
                        New PaperPoint2(a.X + deltaX * (traversed + dash) / length, a.Y + deltaY * (traversed + dash) / length),
                        document.Style.ThinLineWidthMm,
                        False))
                    emitted += 1
                End If
                traversed += dash
                remaining -= dash
                ' The small threshold steps the pattern forward even when floating-point
                ' subtraction leaves a tiny positive remainder.
                If remaining <= 0.000000001 Then
                    patternIndex = (patternIndex + 1) Mod pattern.Length
                    remaining = pattern(patternIndex)
                End If
            Loop
        Next
        ' Adds a closing stroke of up to 0.5 mm that ends exactly at the last point, so the axis
        ' end is marked even when the pattern stops in a gap. A 12 mm line ends in a gap at 11–12
        ' and gets a stroke over 11.5–12. If the last segment has zero length, no stroke is added.
        Dim lastEnd As PaperPoint2 = points(points.Count - 1)
        Dim lastStart As PaperPoint2 = points(points.Count - 2)
        Dim finalDeltaX As Double = lastEnd.X - lastStart.X
        Dim finalDeltaY As Double = lastEnd.Y - lastStart.Y
        Dim finalLength As Double = Math.Sqrt(finalDeltaX * finalDeltaX + finalDeltaY * finalDeltaY)
        If finalLength > 0.0 Then
            Dim gap As Double = Math.Min(0.5, finalLength)
            document.Lines.Add(New SheetLine(
                New PaperPoint2(lastEnd.X - finalDeltaX * gap / finalLength, lastEnd.Y - finalDeltaY * gap / finalLength),
                lastEnd,
                document.Style.ThinLineWidthMm,
                False))
        End If
    End Sub

End Class
End Namespace
