' Lays out bridge plan annotations on a drawing sheet: pier axes drawn as lines clipped to the top
' view, a chained span dimension with a heading, and automatic placement of captions and plan
' text. Placement first measures the caption's final glyph path at a base position. It then tries
' a sorted set of integer lane offsets, each a multiple of a pitch, derived from where the shifted
' caption would touch the frame, the title block, occupied text, extra obstacles or drawn line and
' polygon ink. The first visible lane with no collisions wins; otherwise the visible lane with the
' fewest collisions is kept and the caller's failure flag is set. Callers keep a running list of
' occupied caption rectangles so later captions avoid earlier ones.
Imports System.Drawing

Namespace DrawingCore
Partial Public NotInheritable Class ProjectionSheetRenderer
    Implements IDisposable

#Region "Projection views and dimensions"

    ''' <summary>
    ''' Adds pier axes as straight lines through their anchors, clipped to the plan view bounds.
    ''' </summary>
    Private Sub AddSupportAxes(
            document As SheetDocument,
            settings As ProjectionDrawingSettings,
            layout As ProjectionLayout,
            fallbackAxes As IEnumerable(Of ProjectionFallbackAxisGeometry),
            styles As IReadOnlyDictionary(Of String, ProjectionPlanCategoryStyle))
        ' The plan view bounds are widened by 2 mm on every side, so axes run slightly past the
        ' view before they are clipped.
        Dim frameWithMargin = RectangleF.FromLTRB(
            layout.TopPaperBounds.Left - 2.0F, layout.TopPaperBounds.Top - 2.0F,
            layout.TopPaperBounds.Right + 2.0F, layout.TopPaperBounds.Bottom + 2.0F)
        Dim scale = EffectiveViewScale(settings, ProjectionKind.Top)
        Dim nextDimensionId = 0
        ' Only fallback axes whose role is exactly "axisPillar" are drawn; all other roles are
        ' ignored here.
        For Each pier In fallbackAxes.Where(Function(item) item.Role = "axisPillar")
            Dim anchor = ToPaper(pier.Anchor.U, pier.Anchor.V, layout.TopOrigin, scale)
            Dim startPoint = ToPaper(pier.First.U, pier.First.V, layout.TopOrigin, scale)
            Dim endPoint = ToPaper(
                pier.Segments(pier.Segments.Count - 1).Last.U,
                pier.Segments(pier.Segments.Count - 1).Last.V,
                layout.TopOrigin, scale)
            ' The direction comes from the pier's first point to the last point of its last
            ' segment, but the line is passed through the anchor, so the anchor fixes the position
            ' and the segments fix only the slope. A pier whose first and last points coincide
            ' gives a zero direction and is skipped.
            Dim line = InfiniteLineAcrossBounds(anchor, endPoint.X - startPoint.X, endPoint.Y - startPoint.Y, frameWithMargin)
            If line Is Nothing Then
                Continue For
            End If
            ' The style key is built from the role, so every pier drawn here looks up
            ' "axis/axisPillar".
            Dim style = ResolvePlanCategoryStyle(
                styles, $"axis/{pier.Role}")
            ' Without overrides the axis becomes a plain thin line; with overrides, any width or
            ' pattern left unset falls back to the thin width and a solid pattern.
            If Not style.HasAnyOverride Then
                document.Lines.Add(New SheetLine(line(0), line(1), document.Style.ThinLineWidthMm, False))
            Else
                Dim lineWidthMm = If(style.LineWidthMm, document.Style.ThinLineWidthMm)
                Dim linePattern = If(style.LinePattern, ProjectionPlanLinePattern.Solid)
                AddExplicitPlanLine(
                    document, line(0), line(1), lineWidthMm, style.StrokeRgb, linePattern, 0.0R, nextDimensionId)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the paper-space segment that belongs to the infinite straight line through
    ''' <paramref name="center"/> while remaining inside <paramref name="bounds"/>.
    ''' </summary>
    Private Shared Function InfiniteLineAcrossBounds(
            center As PaperPoint2,
            dx As Double,
            dy As Double,
            bounds As RectangleF) As PaperPoint2()
        ' The direction is normalised so that each candidate delta is a distance along the line in
        ' millimetres and the two results can be ordered by it.
        Dim length = Math.Sqrt(dx * dx + dy * dy)
        If length = 0.0R Then
            Return Nothing
        End If
        dx /= length
        dy /= length
        Dim candidates = New List(Of Double)()
        ' Near-vertical directions skip the left and right sides, because dividing by a tiny dx
        ' would give huge deltas; the top and bottom sides cover that case.
        If Math.Abs(dx) > 0.000000001R Then
            For Each x In {CDbl(bounds.Left), CDbl(bounds.Right)}
                Dim delta = (x - center.X) / dx
                Dim y = center.Y + delta * dy
                ' A side crossing counts only when it lands on the rectangle's edge, widened by
                ' the packing tolerance to absorb rounding at corners.
                If y >= bounds.Top - AutomaticTextPackingToleranceMm AndAlso y <= bounds.Bottom + AutomaticTextPackingToleranceMm Then
                    candidates.Add(delta)
                End If
            Next
        End If
        If Math.Abs(dy) > 0.000000001R Then
            For Each y In {CDbl(bounds.Top), CDbl(bounds.Bottom)}
                Dim delta = (y - center.Y) / dy
                Dim x = center.X + delta * dx
                If x >= bounds.Left - AutomaticTextPackingToleranceMm AndAlso x <= bounds.Right + AutomaticTextPackingToleranceMm Then
                    candidates.Add(delta)
                End If
            Next
        End If
        ' Fewer than two crossings means the line misses the rectangle or only grazes it, so no
        ' segment exists. A corner hit can add the same delta twice, which min and max still
        ' handle.
        If candidates.Count < 2 Then
            Return Nothing
        End If
        ' Example: bounds 0..100 by 0..50, center (20,10), direction (3,4) normalises to
        ' (0.6,0.8); the left and right crossings fall at y = -16.7 and 116.7 and are rejected,
        ' while top and bottom give deltas -12.5 and 50, so the segment runs from (12.5,0) to
        ' (50,50).
        Dim min = candidates.Min()
        Dim max = candidates.Max()
        Return {
            New PaperPoint2(center.X + min * dx, center.Y + min * dy),
            New PaperPoint2(center.X + max * dx, center.Y + max * dy)
        }
    End Function

    ''' <summary>
    ''' Draws a dimension chain of the spans between supports ordered along the bridge axis.
    ''' </summary>
    Private Sub AddSpanChain(
            document As SheetDocument,
            capture As SourceCapture,
            settings As ProjectionDrawingSettings,
            layout As ProjectionLayout,
            supports As IEnumerable(Of BridgePlanSupportAnchor),
            constrainCaptionPlacement As Boolean,
            ByRef captionPlacementFailed As Boolean)
        ' Spans are measured between neighbours in station order, not in drawing order, so the
        ' chain follows the bridge axis whatever order the supports arrive in.
        Dim ordered = supports.OrderBy(Function(item) item.AxisStationMetres).ToArray()
        ' The base caption level sits above the top view by two horizontal dimension offsets, a
        ' text height and a gap; lanes found later only move captions further up from here.
        Dim baselineY = layout.TopPaperBounds.Top - settings.Style.HorizontalDimensionOffsetMm * 2.0R - settings.Style.DimensionTextHeightMm - settings.Style.TextGapMm
        ' The lane pitch must clear either a text line with gaps on both sides or an arrowhead's
        ' full width plus a gap, whichever is larger.
        Dim captionStep = Math.Max(settings.Style.DimensionTextHeightMm + settings.Style.TextGapMm * 2.0R, settings.Style.ArrowHalfWidthMm * 2.0R + settings.Style.TextGapMm)
        ' Text already on the sheet is seeded as occupied, so span captions avoid captions placed
        ' before this chain.
        Dim occupiedCaptions = New List(Of RectangleF)(document.TextPaths.Select(Function(item) item.Bounds))
        Dim addedCaptions = New List(Of RectangleF)()
        Dim scale = EffectiveViewScale(settings, ProjectionKind.Top)
        For index = 1 To ordered.Length - 1
            ' Support intersections are converted into the capture's local frame before paper
            ' conversion; only the paper X extent is used, and the dimension is drawn
            ' horizontally.
            Dim previous = capture.Frame.ToLocal(ordered(index - 1).Intersection)
            Dim current = capture.Frame.ToLocal(ordered(index).Intersection)
            Dim previousPoint = ToPaper(previous.X, previous.Y, layout.TopOrigin, scale)
            Dim currentPoint = ToPaper(current.X, current.Y, layout.TopOrigin, scale)
            Dim minimumX = Math.Min(previousPoint.X, currentPoint.X)
            Dim maximumX = Math.Max(previousPoint.X, currentPoint.X)
            ' The label is the absolute station difference between neighbours, not the paper
            ' distance, so it stays true to the axis even when the plan is skewed.
            Dim label = MillimetresAway(Math.Abs(ordered(index).AxisStationMetres - ordered(index - 1).AxisStationMetres))
            Dim captionY = SelectHorizontalPlanCaptionY(
                document, minimumX, maximumX, baselineY, captionStep, label,
                occupiedCaptions, constrainCaptionPlacement, captionPlacementFailed)
            ' The "span:" prefix of the dimension id is the same prefix that
            ' IsPlanCaptionInkObstacle uses to treat this ink as an obstacle when later searches
            ' include dimension ink.
            AddHorizontalDimension(
                document, minimumX, maximumX, layout.TopPaperBounds.Top, captionY, label,
                $"span:{ordered(index - 1).AxisRawElementId}:{ordered(index).AxisRawElementId}")
            ' The most recently added text path is taken as the caption just placed, and its real
            ' bounds are recorded so the next span and the heading avoid it.
            Dim addedBounds = document.TextPaths(document.TextPaths.Count - 1).Bounds
            occupiedCaptions.Add(addedBounds)
            addedCaptions.Add(addedBounds)
        Next
        ' The heading is placed one small text height and a gap above the topmost span caption,
        ' centred on the top view, and is then moved further up if that spot collides.
        Dim headingY = addedCaptions.Min(Function(item) item.Top) - settings.Style.SmallTextHeightMm - settings.Style.TextGapMm
        AddPlanTextAbove(
            document, "Пролёты по оси моста, мм", layout.TopPaperBounds.Left + layout.TopPaperBounds.Width * 0.5R,
            headingY, settings.Style.SmallTextHeightMm, occupiedCaptions, constrainCaptionPlacement,
            captionPlacementFailed)
    End Sub

    ''' <summary>
    ''' Computes the exact path bounds of the caption that <see cref="AddHorizontalDimension"/> places
    ''' for <paramref name="label"/>, so collision checks operate on the final ink area rather than on
    ''' an estimate from character count.
    ''' </summary>
    Private Function HorizontalDimensionTextBounds(
            document As SheetDocument,
            minimumX As Double,
            maximumX As Double,
            dimensionY As Double,
            label As String) As RectangleF
        ' The label is first measured at the origin only to learn its width, so the
        ' inside-or-outside decision uses the real glyph extent.
        Dim textWidth As Double
        Using textPath = paperRenderer.CreateTextPath(
                label, 0.0R, 0.0R, document.Style.DimensionTextHeightMm, "left", 0.0R, document.Style.FontKey)
            textWidth = textPath.GetBounds().Width
        End Using
        ' Text fits between the extension lines only if the span holds the text plus an arrow and
        ' a gap on each side.
        Dim outsideTextWidth = textWidth + document.Style.ArrowLengthMm * 2.0R + document.Style.TextGapMm * 2.0R
        Dim textCenterX As Double
        Dim textAlign As String
        ' Example: text 8 mm wide with 2.5 mm arrows and 1 mm gaps needs 15 mm; a 20 mm span
        ' centres the text, while a 12 mm span puts it left-aligned at maximumX + 3.5.
        If maximumX - minimumX >= outsideTextWidth Then
            textCenterX = (minimumX + maximumX) * 0.5R
            textAlign = "center"
        Else
            textCenterX = maximumX + document.Style.ArrowLengthMm + document.Style.TextGapMm
            textAlign = "left"
        End If
        ' The caption sits one text gap from the dimension line, so the returned rectangle is the
        ' ink that will actually be drawn at this level.
        Using textPath = paperRenderer.CreateTextPath(
                label, textCenterX, dimensionY + document.Style.TextGapMm,
                document.Style.DimensionTextHeightMm, textAlign, 0.0R, document.Style.FontKey)
            Return textPath.GetBounds()
        End Using
    End Function

    ''' <summary>
    ''' Finds an automatic caption lane above the current dimension level without overlapping an
    ''' already captured caption.
    ''' </summary>
    Private Function SelectHorizontalPlanCaptionY(
            document As SheetDocument,
            minimumX As Double,
            maximumX As Double,
            baseY As Double,
            lanePitch As Double,
            label As String,
            occupied As IList(Of RectangleF),
            constrainCaptionPlacement As Boolean,
            ByRef captionPlacementFailed As Boolean) As Double
        ' bestLane holds a collision count, not a lane number; Integer.MaxValue makes the first
        ' visible candidate win.
        Dim bestY = baseY
        Dim bestLane = Integer.MaxValue
        Dim hasVisibleCandidate = False
        Dim baseBounds = HorizontalDimensionTextBounds(document, minimumX, maximumX, baseY, label)
        ' The base level is tried first and kept at once if it is clean; if it is visible but
        ' collides, it becomes the fallback to beat.
        If PlanCaptionIsVisible(document, baseBounds, constrainCaptionPlacement) Then
            Dim collisions = AutomaticPlanCaptionCollisionCount(document, baseBounds, occupied)
            If collisions = 0 Then
                Return baseY
            End If
            hasVisibleCandidate = True
            bestLane = collisions
        End If
        ' Direction -1 means lanes move the caption up the sheet, towards smaller Y.
        For Each lane In PlanCaptionLaneCandidates(document, baseBounds, occupied, lanePitch, -1.0R, constrainCaptionPlacement)
            ' Lane 0 is the base level, which was already tested above.
            If lane = 0 Then
                Continue For
            End If
            Dim candidateY = baseY - lane * lanePitch
            Dim candidateBounds = HorizontalDimensionTextBounds(document, minimumX, maximumX, candidateY, label)
            If Not PlanCaptionIsVisible(document, candidateBounds, constrainCaptionPlacement) Then
                Continue For
            End If
            Dim candidateCollisions = AutomaticPlanCaptionCollisionCount(document, candidateBounds, occupied)
            If candidateCollisions = 0 Then
                Return candidateY
            End If
            ' Ties keep the earlier, nearer lane, because the sorted set yields lanes in
            ' increasing order and only a strictly lower count replaces the best.
            If Not hasVisibleCandidate OrElse candidateCollisions < bestLane Then
                hasVisibleCandidate = True
                bestLane = candidateCollisions
                bestY = candidateY
            End If
        Next
        ' This point is reached only when no lane was clean; the flag is raised even if no visible
        ' lane existed, and then the caption stays at baseY.
        captionPlacementFailed = True
        Return bestY
    End Function

    ''' <summary>
    ''' Finds the nearest automatic plan-text baseline from <paramref name="baseY"/> in
    ''' <paramref name="direction"/> without overlapping visible geometry, dimension captions, or graphic
    ''' plan annotations.  Width is derived exactly from the final glyph path, never from character count.
    ''' </summary>
    Private Function SelectAutomaticPlanTextY(
            document As SheetDocument,
            textValue As String,
            x As Double,
            baseY As Double,
            capHeight As Double,
            direction As Double,
            occupied As IList(Of RectangleF),
            constrainCaptionPlacement As Boolean,
            ByRef captionPlacementFailed As Boolean) As Double
        ' A plain search: no dimension ink, no extra obstacles, no bottom limit and no heading
        ' reservation; only the clean flag is passed back, through the ByRef argument.
        Dim result = SearchAutomaticPlanTextY(
            document, textValue, x, baseY, capHeight, direction, occupied, constrainCaptionPlacement,
            includePlanDimensionInk:=False, additionalTextObstacles:=Nothing, maximumCandidateBottom:=Nothing,
            settings:=Nothing, reservePlanHeading:=False, headingViewBounds:=Nothing)
        If Not result.Clean Then
            captionPlacementFailed = True
        End If
        Return result.Y
    End Function

    Private Function SearchAutomaticPlanTextY(
            document As SheetDocument,
            textValue As String,
            x As Double,
            baseY As Double,
            capHeight As Double,
            direction As Double,
            occupied As IList(Of RectangleF),
            constrainCaptionPlacement As Boolean,
            includePlanDimensionInk As Boolean,
            additionalTextObstacles As IEnumerable(Of RectangleF),
            maximumCandidateBottom As Double?,
            settings As ProjectionDrawingSettings,
            reservePlanHeading As Boolean,
            headingViewBounds As RectangleF?) As PlanCaptionSearchResult
        ' Lanes are one text height plus a gap apart; the 0.1 mm floor keeps the pitch positive
        ' for zero or negative heights.
        Dim lanePitch = Math.Max(capHeight + document.Style.TextGapMm, 0.1R)
        Dim bestY = baseY
        Dim bestCollisions = Integer.MaxValue
        Dim hasVisibleCandidate = False
        Dim baseBounds As RectangleF
        ' Text is always centred on x, so moving between lanes changes only Y and the horizontal
        ' extent stays fixed.
        Using textPath = paperRenderer.CreateTextPath(textValue, x, baseY, capHeight, "center", 0.0R, document.Style.FontKey)
            baseBounds = textPath.GetBounds()
        End Using
        If AutomaticPlanTextCandidateIsVisible(
                document, baseBounds, constrainCaptionPlacement, maximumCandidateBottom,
                settings, reservePlanHeading, headingViewBounds) Then
            Dim collisions = AutomaticPlanCaptionCollisionCount(
                document, baseBounds, occupied, includePlanDimensionInk, additionalTextObstacles)
            If collisions = 0 Then
                ' The arguments give the chosen Y, a clean flag, the visible-candidate flag and
                ' the collision count, the same order as the final return.
                Return New PlanCaptionSearchResult(baseY, True, True, 0)
            End If
            hasVisibleCandidate = True
            bestCollisions = collisions
        End If

        For Each lane In PlanCaptionLaneCandidates(
                document, baseBounds, occupied, lanePitch, direction, constrainCaptionPlacement,
                includePlanDimensionInk, additionalTextObstacles)
            If lane = 0 Then
                Continue For
            End If
            ' Unlike SelectHorizontalPlanCaptionY, the sign comes from direction, so this search
            ' can move text either up or down.
            Dim candidateY = baseY + direction * lane * lanePitch
            Using textPath = paperRenderer.CreateTextPath(
                    textValue, x, candidateY, capHeight, "center", 0.0R, document.Style.FontKey)
                Dim candidateBounds = textPath.GetBounds()
                If Not AutomaticPlanTextCandidateIsVisible(
                        document, candidateBounds, constrainCaptionPlacement, maximumCandidateBottom,
                        settings, reservePlanHeading, headingViewBounds) Then
                    Continue For
                End If
                Dim candidateCollisions = AutomaticPlanCaptionCollisionCount(
                    document, candidateBounds, occupied, includePlanDimensionInk, additionalTextObstacles)
                If candidateCollisions = 0 Then
                    Return New PlanCaptionSearchResult(candidateY, True, True, 0)
                End If
                If Not hasVisibleCandidate OrElse candidateCollisions < bestCollisions Then
                    hasVisibleCandidate = True
                    bestCollisions = candidateCollisions
                    bestY = candidateY
                End If
            End Using
        Next
        ' A search with no clean lane still returns the best visible Y, or baseY when none was
        ' visible, and reports the lowest collision count found.
        Return New PlanCaptionSearchResult(bestY, False, hasVisibleCandidate, bestCollisions)
    End Function

    Private Function AutomaticPlanTextCandidateIsVisible(
            document As SheetDocument,
            bounds As RectangleF,
            constrainCaptionPlacement As Boolean,
            maximumCandidateBottom As Double?,
            settings As ProjectionDrawingSettings,
            reservePlanHeading As Boolean,
            headingViewBounds As RectangleF?) As Boolean
        ' The checks run in order: inside the frame and clear of the title block, then above the
        ' optional bottom limit, then room for the plan heading if one must be reserved.
        If Not PlanCaptionIsVisible(document, bounds, constrainCaptionPlacement) Then
            Return False
        End If
        If maximumCandidateBottom.HasValue AndAlso bounds.Bottom > maximumCandidateBottom.Value Then
            Return False
        End If
        Return Not reservePlanHeading OrElse PlanHeadingFits(
            document, settings, bounds, constrainCaptionPlacement, headingViewBounds)
    End Function

    ''' <summary>
    ''' Enumerates candidate caption lanes within the frame, derived from the frame, the title block,
    ''' occupied text and drawn ink.
    ''' </summary>
    Private Function PlanCaptionLaneCandidates(
            document As SheetDocument,
            baseBounds As RectangleF,
            occupied As IEnumerable(Of RectangleF),
            pitch As Double,
            direction As Double,
            constrainCaptionPlacement As Boolean,
            Optional includePlanDimensionInk As Boolean = False,
            Optional additionalTextObstacles As IEnumerable(Of RectangleF) = Nothing) As IEnumerable(Of Integer)
        ' The lane pitch is clamped as in the search, so a zero pitch can never reach the division
        ' below.
        Dim lanePitch = Math.Max(pitch, 0.1R)
        Dim maximumShift = MaximumSupportedSheetSideMm
        Dim frame = activeFrameBounds
        Dim title = activeTitleBounds
        ' The frame is shrunk and the title block grown by half the visible line width, so
        ' captions keep clear of the ink of those lines, not just of their centrelines.
        Dim inset = CSng(document.Style.VisibleLineWidthMm * 0.5R)
        frame.Inflate(-inset, -inset)
        title.Inflate(inset, inset)

        ' When placement is constrained, lanes stop at the frame edge in the search direction.
        ' Example: caption top 40, frame top 10, moving up gives 30 mm; with a 7 mm pitch the
        ' highest lane is floor(30/7) = 4.
        If constrainCaptionPlacement Then
            Dim distanceToAllowedBottom = If(direction < 0.0R,
                baseBounds.Top - frame.Top,
                frame.Bottom - baseBounds.Bottom)
            maximumShift = Math.Min(maximumShift, Math.Max(0.0R, distanceToAllowedBottom))
        End If

        ' Lane events identify candidate multiples whose displaced rectangle passes through an
        ' obstacle boundary, instead of scanning every lane up to the paper limit.
        Dim maximumLaneCandidate As Integer = CInt(Math.Floor(maximumShift / lanePitch))
        ' A sorted set removes duplicates and yields lanes nearest first; 0 and the farthest lane
        ' are always included, so at least one candidate besides the base exists whenever the
        ' limit allows it.
        Dim candidates = New SortedSet(Of Integer) From {0, maximumLaneCandidate}
        ' Frame events give the lanes where the caption's top or bottom meets the frame edge, the
        ' last lanes still inside.
        AddPlanCaptionLaneEvent(candidates, frame.Top - baseBounds.Top, lanePitch, direction, maximumLaneCandidate)
        AddPlanCaptionLaneEvent(candidates, frame.Bottom - baseBounds.Bottom, lanePitch, direction, maximumLaneCandidate)
        ' Obstacles that do not share any horizontal extent with the caption can never collide
        ' however far it moves, so they add no lanes.
        If HorizontalBoundsOverlap(baseBounds, title) Then
            AddPlanCaptionRectangleLaneEvents(candidates, baseBounds, title, lanePitch, direction, maximumLaneCandidate)
        End If
        Dim gap = CSng(document.Style.TextGapMm)
        For Each item In occupied
            Dim obstacle = item
            ' Occupied text is inflated by the text gap, so lanes are proposed where the caption
            ' comes within a gap of that text.
            obstacle.Inflate(gap, gap)
            If HorizontalBoundsOverlap(baseBounds, obstacle) Then
                AddPlanCaptionRectangleLaneEvents(candidates, baseBounds, obstacle, lanePitch, direction, maximumLaneCandidate)
            End If
        Next
        If additionalTextObstacles IsNot Nothing Then
            For Each item In additionalTextObstacles
                Dim obstacle = item
                obstacle.Inflate(gap, gap)
                If HorizontalBoundsOverlap(baseBounds, obstacle) Then
                    AddPlanCaptionRectangleLaneEvents(candidates, baseBounds, obstacle, lanePitch, direction, maximumLaneCandidate)
                End If
            Next
        End If
        ' The caption, not the ink, is inflated for line and polygon obstacles, matching how
        ' AutomaticPlanCaptionCollisionCount tests ink.
        Dim clearanceBounds = baseBounds
        clearanceBounds.Inflate(gap, gap)
        For Each line In document.Lines
            ' Only ink that passes the obstacle filter proposes lanes: user annotations always,
            ' dimension ink only when includePlanDimensionInk is set.
            If IsPlanCaptionInkObstacle(line.DimensionId, includePlanDimensionInk) Then
                Dim paintedPolygon = PaintedLinePolygon(line)
                ' A line that yields no painted polygon proposes no lanes.
                If paintedPolygon IsNot Nothing Then
                    AddPlanCaptionPolygonLaneEvents(candidates, clearanceBounds, paintedPolygon, lanePitch, direction, maximumLaneCandidate)
                End If
            End If
        Next
        For Each polygon In document.Polygons
            If IsPlanCaptionInkObstacle(polygon.DimensionId, includePlanDimensionInk) Then
                AddPlanCaptionPolygonLaneEvents(candidates, clearanceBounds, polygon.Points, lanePitch, direction, maximumLaneCandidate)
            End If
        Next
        Return candidates
    End Function

    Private Shared Sub AddPlanCaptionRectangleLaneEvents(
            lanes As ISet(Of Integer),
            baseBounds As RectangleF,
            obstacle As RectangleF,
            pitch As Double,
            direction As Double,
            maximumLane As Integer)
        ' The two shifts are the moves at which the caption's bottom reaches the obstacle's top
        ' and its top reaches the obstacle's bottom; lanes between them would overlap.
        AddPlanCaptionLaneEvent(lanes, obstacle.Top - baseBounds.Bottom, pitch, direction, maximumLane)
        AddPlanCaptionLaneEvent(lanes, obstacle.Bottom - baseBounds.Top, pitch, direction, maximumLane)
    End Sub

    Private Shared Sub AddPlanCaptionPolygonLaneEvents(
            lanes As ISet(Of Integer),
            baseClearanceBounds As RectangleF,
            points() As PaperPoint2,
            pitch As Double,
            direction As Double,
            maximumLane As Integer)
        ' Fewer than three points is not a polygon and adds no events.
        If points Is Nothing OrElse points.Length < 3 Then
            Return
        End If
        ' Candidate shifts come from the polygon vertices within the horizontal extent of the caption
        ' and from the points where the polygon edges cross its left and right sides.
        Dim shifts = New List(Of Double)()
        Dim minX As Double = baseClearanceBounds.Left
        Dim maxX As Double = baseClearanceBounds.Right
        For Each point In points
            If point.X >= minX AndAlso point.X <= maxX Then
                shifts.Add(point.Y)
            End If
        Next
        ' Edge crossings with the caption's left and right sides catch polygons whose slanted
        ' edges pass through the caption's strip with no vertex inside it.
        For index = 0 To points.Length - 1
            Dim first = points(index)
            Dim second = points((index + 1) Mod points.Length)
            Dim deltaX = second.X - first.X
            ' Vertical edges are skipped; their endpoints are vertices and were already handled
            ' above when they lie in the strip.
            If deltaX = 0.0R Then
                Continue For
            End If
            For Each x In {minX, maxX}
                If x < Math.Min(first.X, second.X) OrElse x > Math.Max(first.X, second.X) Then
                    Continue For
                End If
                Dim t = (x - first.X) / deltaX
                Dim y = first.Y + (second.Y - first.Y) * t
                If Finite(y) Then
                    shifts.Add(y)
                End If
            Next
        Next
        ' Each Y in the polygon's extent within the strip proposes the lanes where the caption's
        ' bottom or top would reach it.
        For Each shift In shifts
            AddPlanCaptionLaneEvent(lanes, shift - baseClearanceBounds.Bottom, pitch, direction, maximumLane)
            AddPlanCaptionLaneEvent(lanes, shift - baseClearanceBounds.Top, pitch, direction, maximumLane)
        Next
    End Sub

    Private Shared Sub AddPlanCaptionLaneEvent(
            lanes As ISet(Of Integer), shift As Double, pitch As Double, direction As Double,
            maximumLane As Integer)
        ' Dividing by direction times pitch makes the lane count positive only for shifts in the
        ' search direction, and the finiteness check drops a zero divisor.
        Dim laneEstimate = shift / (direction * pitch)
        If Not Finite(laneEstimate) Then
            Return
        End If
        ' Lanes one step either side of the floor and ceiling are added so the set holds the last
        ' free lane before contact and the first free lane after it. Example: shift -7, pitch 3,
        ' direction -1 gives 2.33, adding lanes 1 to 4.
        Dim lower = Math.Floor(laneEstimate)
        Dim upper = Math.Ceiling(laneEstimate)
        For Each laneValue In {lower - 1.0R, lower, lower + 1.0R, upper - 1.0R, upper, upper + 1.0R}
            ' Negative lanes point against the search direction and lanes past the maximum leave
            ' the allowed area, so both are dropped.
            If laneValue < 0.0R OrElse laneValue > maximumLane Then
                Continue For
            End If
            lanes.Add(CInt(laneValue))
        Next
    End Sub

    Private Shared Function HorizontalBoundsOverlap(first As RectangleF, second As RectangleF) As Boolean
        ' Strict comparisons mean rectangles that only touch at a vertical edge do not count as
        ' overlapping.
        Return first.Left < second.Right AndAlso first.Right > second.Left
    End Function

    Private Function PlanCaptionIsVisible(
            document As SheetDocument, bounds As RectangleF, constrainCaptionPlacement As Boolean) As Boolean
        ' Unconstrained placement treats every position as visible, so only collisions decide the
        ' lane.
        If Not constrainCaptionPlacement Then
            Return True
        End If
        Dim frame = activeFrameBounds
        Dim title = activeTitleBounds
        Dim inset = CSng(document.Style.VisibleLineWidthMm * 0.5R)
        frame.Inflate(-inset, -inset)
        title.Inflate(inset, inset)
        ' The caption must lie wholly inside the shrunk frame and must not meet the grown title
        ' block.
        Return bounds.Left >= frame.Left AndAlso bounds.Right <= frame.Right AndAlso
               bounds.Top >= frame.Top AndAlso bounds.Bottom <= frame.Bottom AndAlso
               Not bounds.IntersectsWith(title)
    End Function

    Private Shared Function AutomaticPlanCaptionCollisionCount(
            document As SheetDocument,
            bounds As RectangleF,
            occupied As IEnumerable(Of RectangleF),
            Optional includePlanDimensionInk As Boolean = False,
            Optional additionalTextObstacles As IEnumerable(Of RectangleF) = Nothing) As Integer
        ' Each overlapping rectangle counts once, so the count measures how many items a caption
        ' hits, not by how much.
        Dim collisionCount = occupied.Count(Function(rectangle) AutomaticTextBoundsOverlapWithGap(bounds, rectangle, 0.0R))
        If additionalTextObstacles IsNot Nothing Then
            collisionCount += additionalTextObstacles.Count(
                Function(rectangle) AutomaticTextBoundsOverlapWithGap(bounds, rectangle, 0.0R))
        End If
        Dim clearanceBounds = bounds
        Dim gap = CSng(document.Style.TextGapMm)
        ' Ink obstacles are tested against the caption inflated by the text gap, so lines closer
        ' than a gap count as hits while text needs a real overlap.
        clearanceBounds.Inflate(gap, gap)
        collisionCount += document.Lines.Where(
            Function(line) IsPlanCaptionInkObstacle(line.DimensionId, includePlanDimensionInk) AndAlso
                BoundsOverlapWithGap(clearanceBounds, SheetPathBounds(line), 0R)
            ).Count()
        collisionCount += document.Polygons.Where(
            Function(polygon) IsPlanCaptionInkObstacle(polygon.DimensionId, includePlanDimensionInk) AndAlso
                BoundsOverlapWithGap(clearanceBounds, SheetPathBounds(polygon), 0R)
            ).Count()
        Return collisionCount
    End Function

    Private Shared Function AutomaticTextBoundsOverlapWithGap(
            first As RectangleF, second As RectangleF, gap As Double) As Boolean
        ' The tolerance is well below a paper point and removes coordinate-conversion noise.
        Return BoundsOverlapWithGap(first, second, Math.Max(0.0R, gap - AutomaticTextPackingToleranceMm))
    End Function

    Private Shared Function IsPlanCaptionInkObstacle(dimensionId As String, includePlanDimensionInk As Boolean) As Boolean
        ' User annotations always block captions; span, clearance-plan, pile-chain and
        ' pile-axis-label dimension ink block them only when includePlanDimensionInk is set, and
        ' ids with other or empty prefixes never do.
        Return IsUserAnnotationId(dimensionId) OrElse
               includePlanDimensionInk AndAlso Not String.IsNullOrEmpty(dimensionId) AndAlso (
                   dimensionId.StartsWith("span:", StringComparison.Ordinal) OrElse
                   dimensionId.StartsWith("gabarit-plan-", StringComparison.Ordinal) OrElse
                   dimensionId.StartsWith("pile-chain:", StringComparison.Ordinal) OrElse
                   dimensionId.StartsWith("pile-axis-label:", StringComparison.Ordinal))
    End Function

    Private Shared Function IsUserAnnotationId(value As String) As Boolean
        Return value IsNot Nothing AndAlso value.StartsWith("user:", StringComparison.Ordinal)
    End Function

    Private Sub AddPlanTextAbove(
            document As SheetDocument,
            textValue As String,
            x As Double,
            baseY As Double,
            capHeight As Double,
            occupied As List(Of RectangleF),
            constrainCaptionPlacement As Boolean,
            ByRef captionPlacementFailed As Boolean)
        ' The search moves upward, direction -1, and any failure to find a clean lane is passed
        ' back through captionPlacementFailed.
        Dim textY = SelectAutomaticPlanTextY(
            document, textValue, x, baseY, capHeight, -1.0R, occupied, constrainCaptionPlacement, captionPlacementFailed)
        ' This path is stored in the sheet document and stays in use after this method, so it is
        ' not disposed here, unlike the measuring paths.
        Dim textPath = paperRenderer.CreateTextPath(textValue, x, textY, capHeight, "center", 0.0R, document.Style.FontKey)
        document.TextPaths.Add(New SheetGlyphPath(textValue, textPath, Nothing, True, RectangleF.Empty))
    End Sub

    Private Shared Function BoundsOverlapWithGap(
            first As RectangleF, second As RectangleF, gap As Double) As Boolean
        ' The second rectangle is grown by gap on all sides; strict comparisons mean touching at
        ' exactly that distance does not count as overlap.
        Return first.Left < second.Right + gap AndAlso first.Right > second.Left - gap AndAlso
               first.Top < second.Bottom + gap AndAlso first.Bottom > second.Top - gap
    End Function

    ''' <summary>Paper bounds of a line, widened by half its thickness.</summary>
    Private Shared Function SheetPathBounds(line As SheetLine) As RectangleF
        ' The padded box of the endpoints contains the whole stroke, including on diagonal lines,
        ' so collision tests err towards reporting a hit.
        Dim radius = CSng(line.Thickness * 0.5R)
        Return RectangleF.FromLTRB(
            CSng(Math.Min(line.A.X, line.B.X)) - radius,
            CSng(Math.Min(line.A.Y, line.B.Y)) - radius,
            CSng(Math.Max(line.A.X, line.B.X)) + radius,
            CSng(Math.Max(line.A.Y, line.B.Y)) + radius)
    End Function

    ''' <summary>
    ''' The box is the extreme X and Y of all the polygon's points.
    ''' </summary>
    Private Shared Function SheetPathBounds(polygon As SheetPolygon) As RectangleF
        Return RectangleF.FromLTRB(
            CSng(polygon.Points.Min(Function(point) point.X)),
            CSng(polygon.Points.Min(Function(point) point.Y)),
            CSng(polygon.Points.Max(Function(point) point.X)),
            CSng(polygon.Points.Max(Function(point) point.Y)))
    End Function


    ''' <summary>
    ''' A station chain is meaningful only when all ordered anchors introduce a displacement along the
    ''' bridge axis.  Consecutive anchors must differ both in station and in local position, and the
    ''' stations must not change direction along the chain.
    ''' </summary>
    Private Shared Function HasUsablePlanStationOrder(
            capture As SourceCapture,
            supports As IEnumerable(Of BridgePlanSupportAnchor)) As Boolean
        ' Sorting by station first means a chain fails whenever the stations do not also advance
        ' the supports in local X.
        Dim ordered = supports.OrderBy(Function(item) item.AxisStationMetres).ToArray()
        ' At least two supports are needed to form a span.
        If ordered.Length < 2 Then
            Return False
        End If
        Dim consistentSign = 0
        For index = 1 To ordered.Length - 1
            Dim previousX = capture.Frame.ToLocal(ordered(index - 1).Intersection).X
            ' Two neighbours with the same local X would give a zero-width horizontal dimension,
            ' so the order is rejected.
            If Math.Abs(capture.Frame.ToLocal(ordered(index).Intersection).X - previousX) <= 0.000000001R Then
                Return False
            End If
            Dim stationDelta = ordered(index).AxisStationMetres - ordered(index - 1).AxisStationMetres
            ' Equal stations would give a zero span label, so the order is rejected as well.
            If Math.Abs(stationDelta) <= 0.000000001R Then
                Return False
            End If
            ' The sign of the first station step is stored and every later step must share it.
            If consistentSign = 0 Then
                consistentSign = Math.Sign(stationDelta)
            ElseIf consistentSign <> Math.Sign(stationDelta) Then
                Return False
            End If
        Next
        Return True
    End Function

#End Region

End Class
End Namespace
