' Places horizontal dimension chains above a section view, converting model U coordinates to paper
' X with the view's effective scale and stacking rows at fixed lane steps away from
' paperBounds.Top. AddSectionComponentDimensionLanes gives each span its own line, choosing the
' first lane where its label misses existing text and other spans in that lane. The disjoint-left
' path works in three stages. TryCreateDisjointLeftSectionSpans turns non-overlapping outer
' components into width and gap spans, the wrapper prefixes their ids with
' currentSectionDimensionView, and the main overload draws one shared chain line with an overall
' dimension beyond it.
Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace DrawingCore
Partial Public NotInheritable Class ProjectionSheetRenderer
    Implements IDisposable

    ''' <summary>
    ''' Greedy lane packing: spans are placed in the order given, so an earlier span claims the
    ''' lowest free lane. Each text path this method adds is appended to the local obstacle list, so
    ''' later labels also avoid it.
    ''' </summary>
    Private Sub AddSectionComponentDimensionLanes(
        document As SheetDocument,
        settings As ProjectionDrawingSettings,
        geometry As ProjectionViewGeometry,
        origin As PaperPoint2,
        paperBounds As RectangleF,
        closedBounds As ViewGeometryBounds,
        spans As IEnumerable(Of SectionDimensionSpan),
        tagged As Boolean,
        failureMessage As String,
        Optional beamRowWitnessLines As IList(Of SheetLine) = Nothing)

        Dim scale = EffectiveViewScale(settings, geometry.Settings)
        ' The lane step must clear both the label and an arrowhead. With text 2.5, gap 0.5 and
        ' arrow half-width 1, text needs 2.5 + 1.0 = 3.5 and the arrow 2.0 + 0.5 = 2.5, so the
        ' step is 3.5.
        Dim laneGap = Math.Max(
            settings.Style.DimensionTextHeightMm + settings.Style.TextGapMm * 2.0,
            settings.Style.ArrowHalfWidthMm * 2.0 + settings.Style.TextGapMm)
        ' Lanes start one step past the standard offset and move further from the view. With Top
        ' 100, offset 8 and step 3.5, lane 0 is at 88.5 and lane 2 at 81.5.
        Dim firstLaneY = paperBounds.Top - settings.Style.HorizontalDimensionOffsetMm - laneGap
        Dim textPaths As List(Of RectangleF) = document.TextPaths.Select(Function(item) item.Bounds).ToList()
        ' Fixed array of 256 lanes, each list created only when a span first lands in that lane.
        Dim occupiedLanes = New List(Of SectionCoordinateInterval)(255) {}

        For Each span In spans
            ' ToPaper can reverse direction, so both ends are mapped and then ordered into
            ' minimumX and maximumX.
            Dim left = ToPaper(span.Minimum, closedBounds.MinimumV, origin, scale)
            Dim right = ToPaper(span.Maximum, closedBounds.MinimumV, origin, scale)
            Dim minimumX = Math.Min(left.X, right.X)
            Dim maximumX = Math.Max(left.X, right.X)
            Dim selectedLane = -1
            For lane = 0 To 255
                Dim textY = firstLaneY - lane * laneGap
                Dim glyphBounds = HorizontalDimensionTextBounds(document, minimumX, maximumX, textY, span.Label)
                Dim overlapsText = textPaths.Any(Function(bounds) BoundsOverlapWithGap(glyphBounds, bounds, document.Style.TextGapMm))
                Dim intersectsDimension = False
                If occupiedLanes(lane) IsNot Nothing Then
                    ' Strict comparisons let spans that only touch share a lane: an existing
                    ' [10,20] and a new [20,30] do not intersect.
                    intersectsDimension = occupiedLanes(lane).Any(Function(existing) minimumX < existing.Maximum AndAlso maximumX > existing.Minimum)
                End If

                If Not overlapsText AndAlso Not intersectsDimension Then
                    selectedLane = lane
                    Exit For
                End If
            Next

            ' No lane among the 256 was free, so the caller's message is raised rather than
            ' drawing overlapping text.
            If selectedLane < 0 Then
                Throw New InvalidOperationException(failureMessage)
            End If

            If tagged Then
                AddTaggedHorizontalDimension(
                    document,
                    minimumX,
                    maximumX,
                    paperBounds.Top,
                    firstLaneY - selectedLane * laneGap,
                    span.Label,
                    span.DimensionId,
                    beamRowWitnessLines)
            Else
                AddHorizontalDimension(
                    document,
                    minimumX,
                    maximumX,
                    paperBounds.Top,
                    firstLaneY - selectedLane * laneGap,
                    span.Label,
                    span.DimensionId)
            End If
            ' Takes the document's last text path as the label just added, so later spans in this
            ' call avoid it.
            textPaths.Add(document.TextPaths(document.TextPaths.Count - 1).Bounds)

            If occupiedLanes(selectedLane) Is Nothing Then
                occupiedLanes(selectedLane) = New List(Of SectionCoordinateInterval)()
            End If
            occupiedLanes(selectedLane).Add(New SectionCoordinateInterval(minimumX, maximumX))
        Next
    End Sub

    Private Function TryAddDisjointLeftSectionComponentDimensions(
        document As SheetDocument,
        settings As ProjectionDrawingSettings,
        geometry As ProjectionViewGeometry,
        origin As PaperPoint2,
        paperBounds As RectangleF,
        closedBounds As ViewGeometryBounds) As Boolean

        Dim labelSpans As List(Of SectionDimensionSpan) = Nothing
        Dim coverageSpans As List(Of SectionDimensionSpan) = Nothing
        If Not TryCreateDisjointLeftSectionSpans(
            geometry,
            labelSpans,
            coverageSpans) Then

            Return False
        End If

        Return TryAddDisjointSectionDimensionSpans(
            document,
            settings,
            geometry,
            origin,
            paperBounds,
            closedBounds,
            labelSpans,
            coverageSpans,
            "section-left-y")
    End Function

    ''' <summary>
    ''' Succeeds only when there are at least two outer components and none overlaps the running
    ''' maximum of those before it, so touching is allowed but overlap is not. Coverage spans tile
    ''' the full extent with widths and gaps. Label spans are the same spans minus gaps whose label
    ''' reads "0".
    ''' </summary>
    Private Shared Function TryCreateDisjointLeftSectionSpans(
        geometry As ProjectionViewGeometry,
        ByRef labelSpans As List(Of SectionDimensionSpan),
        ByRef coverageSpans As List(Of SectionDimensionSpan)) As Boolean

        Dim intervals As List(Of SectionComponentInterval) = Nothing
        If Not TryGetOuterSectionComponents(geometry, intervals) OrElse intervals.Count < 2 Then
            Return False
        End If

        ' Owner id and contour index only break ties, keeping the order and the generated ids
        ' repeatable for equal extents.
        Dim ordered = intervals.OrderBy(Function(item) item.Minimum) _
            .ThenBy(Function(item) item.Maximum) _
            .ThenBy(Function(item) item.OwnerId, StringComparer.Ordinal) _
            .ThenBy(Function(item) item.ContourIndex) _
            .ToArray()
        Dim firstMaximum = ordered(0).Maximum
        For index = 1 To ordered.Length - 1
            If ordered(index).Minimum < firstMaximum Then
                Return False
            End If

            firstMaximum = Math.Max(firstMaximum, ordered(index).Maximum)
        Next

        labelSpans = New List(Of SectionDimensionSpan)()
        coverageSpans = New List(Of SectionDimensionSpan)()
        For index = 0 To ordered.Length - 1
            Dim current = ordered(index)
            ' A gap exists only when there is real space. Components [0,100] and [150,300] yield
            ' width 100, gap 50 and width 150. Components [0,100] and [100,300] yield no gap.
            If index > 0 AndAlso current.Minimum > ordered(index - 1).Maximum Then
                Dim gapLabel = Millimetres(current.Minimum - ordered(index - 1).Maximum)
                Dim gapSpan = New SectionDimensionSpan(
                    ordered(index - 1).Maximum,
                    current.Minimum,
                    gapLabel,
                    "section-left-component-gap:" & ComponentKey(ordered(index - 1)) & ":" & ComponentKey(current))
                coverageSpans.Add(gapSpan)
                ' The zero-label gap stays in coverage, so the chain line stays continuous, but it
                ' gets no text or arrows.
                If Not String.Equals(gapLabel, "0", StringComparison.Ordinal) Then
                    labelSpans.Add(gapSpan)
                End If
            End If

            Dim span = New SectionDimensionSpan(
                current.Minimum,
                current.Maximum,
                Millimetres(current.Maximum - current.Minimum),
                "section-left-component-width:" & ComponentKey(current))
            coverageSpans.Add(span)
            labelSpans.Add(span)
        Next

        Return True
    End Function

    ''' <summary>
    ''' Adapter that qualifies every span id and the overall id with currentSectionDimensionView. It
    ''' then computes the effective scale and discards the packed-fan result.
    ''' </summary>
    Private Function TryAddDisjointSectionDimensionSpans(
        document As SheetDocument,
        settings As ProjectionDrawingSettings,
        geometry As ProjectionViewGeometry,
        origin As PaperPoint2,
        paperBounds As RectangleF,
        closedBounds As ViewGeometryBounds,
        labelSpans As IEnumerable(Of SectionDimensionSpan),
        coverageSpans As IEnumerable(Of SectionDimensionSpan),
        overallDimensionId As String) As Boolean

        Dim unusedPackedFan As Boolean = Nothing
        Return TryAddDisjointSectionDimensionSpans(
            document,
            geometry,
            origin,
            paperBounds,
            closedBounds,
            labelSpans.Select(Function(span) New SectionDimensionSpan(span.Minimum, span.Maximum, span.Label, SectionDimensionId(currentSectionDimensionView, span.DimensionId))).ToArray(),
            coverageSpans.Select(Function(span) New SectionDimensionSpan(span.Minimum, span.Maximum, span.Label, SectionDimensionId(currentSectionDimensionView, span.DimensionId))).ToArray(),
            SectionDimensionId(currentSectionDimensionView, overallDimensionId),
            EffectiveViewScale(settings, geometry.Settings),
            unusedPackedFan)
    End Function

    ''' <summary>
    ''' Draws the spans as one chain at a single Y rather than in separate lanes. Labels are laid
    ''' out along it, and the chain moves outward until that layout clears existing text. An overall
    ''' dimension then goes one lane step beyond the highest ink this call added. It always returns
    ''' True once reached.
    ''' </summary>
    Private Function TryAddDisjointSectionDimensionSpans(
        document As SheetDocument,
        geometry As ProjectionViewGeometry,
        origin As PaperPoint2,
        paperBounds As RectangleF,
        closedBounds As ViewGeometryBounds,
        labelSpans As IEnumerable(Of SectionDimensionSpan),
        coverageSpans As IEnumerable(Of SectionDimensionSpan),
        overallDimensionId As String,
        scaleDenominator As Double,
        ByRef usesPackedFan As Boolean) As Boolean

        ' Coverage is sorted by position, so First().MinimumX and Last().MaximumX give the whole
        ' chain's extent. Labels are sorted by midpoint for the layout pass.
        Dim coverage = coverageSpans.
            Select(Function(span) CreatePaperDimensionSpan(document, span, closedBounds.MinimumV, origin, scaleDenominator, False)).
            OrderBy(Function(span) span.MinimumX).
            ThenBy(Function(span) span.MaximumX).
            ThenBy(Function(span) span.DimensionId, StringComparer.Ordinal).
            ToArray()
        Dim labels = labelSpans.
            Select(Function(span) CreatePaperDimensionSpan(document, span, closedBounds.MinimumV, origin, scaleDenominator, False)).
            OrderBy(Function(span) span.MidpointX).
            ThenBy(Function(span) span.DimensionId, StringComparer.Ordinal).
            ToArray()
        Dim lineWidth = document.Style.ThinLineWidthMm
        Dim textGap = document.Style.TextGapMm
        Dim laneGap = Math.Max(
            document.Style.DimensionTextHeightMm + textGap * 2.0,
            document.Style.ArrowHalfWidthMm * 2.0 + textGap)
        ' If any coverage span cannot hold its own arrows, every boundary switches to 45-degree
        ' ticks. Arrow is then the half-width projected onto each axis.
        Dim requiresOffsetArrow = coverage.Any(Function(span) Not span.FitsInside)
        Dim arrow = document.Style.ArrowHalfWidthMm / Math.Sqrt(2.0)
        Dim arrowClearance = If(requiresOffsetArrow, arrow, document.Style.ArrowHalfWidthMm)
        Dim firstLaneY = paperBounds.Top - document.Style.HorizontalDimensionOffsetMm - laneGap
        ' Snapshot of text taken before this method draws anything, so the label layout is tested
        ' only against prior text.
        Dim textPaths = document.TextPaths.Select(Function(item) item.Bounds).ToArray()
        usesPackedFan = LayoutDisjointSectionLabels(
            labels,
            firstLaneY,
            coverage.First().MinimumX,
            coverage.Last().MaximumX,
            requiresOffsetArrow,
            laneGap,
            lineWidth,
            textGap,
            arrowClearance,
            document.Style.ArrowLengthMm)
        Dim fanEnvelope = DisjointSectionLabelEnvelope(
            labels,
            firstLaneY,
            coverage.First().MinimumX,
            coverage.Last().MaximumX,
            requiresOffsetArrow,
            lineWidth,
            textGap,
            arrowClearance)
        ' Shift the whole label lane away from any existing text it overlaps.
        For Each occupied In textPaths.OrderByDescending(Function(item) item.Bottom)
            ' Text is visited from the largest Bottom down, so each shift is checked against text
            ' further out. Example: envelope Bottom 50, text Top 48, gap 1 gives a lift of 3, and
            ' firstLaneY drops by 3.
            If Not BoundsOverlapWithGap(fanEnvelope, occupied, textGap) Then
                Continue For
            End If

            Dim lift = fanEnvelope.Bottom - (occupied.Top - textGap)
            If lift <= 0.0 Then
                Continue For
            End If

            firstLaneY -= lift
            ' Layout and envelope are recomputed after each shift because the label placement
            ' depends on firstLaneY.
            usesPackedFan = LayoutDisjointSectionLabels(
                labels,
                firstLaneY,
                coverage.First().MinimumX,
                coverage.Last().MaximumX,
                requiresOffsetArrow,
                laneGap,
                lineWidth,
                textGap,
                arrowClearance,
                document.Style.ArrowLengthMm)
            fanEnvelope = DisjointSectionLabelEnvelope(
                labels,
                firstLaneY,
                coverage.First().MinimumX,
                coverage.Last().MaximumX,
                requiresOffsetArrow,
                lineWidth,
                textGap,
                arrowClearance)
        Next

        Dim boundaries = CreateSectionDimensionBoundaries(coverage)
        ' Collection counts taken before any drawing, marking where this method's lines, polygons
        ' and text begin for DimensionInkTop.
        Dim beforeLines = document.Lines.Count
        Dim beforePolygons = document.Polygons.Count
        Dim beforeText = document.TextPaths.Count

        For Each span In coverage
            document.Lines.Add(New SheetLine(
                New PaperPoint2(span.MinimumX, firstLaneY),
                New PaperPoint2(span.MaximumX, firstLaneY),
                lineWidth,
                False,
                span.DimensionId))
        Next

        ' Only interior boundaries get witness lines here, running from the view edge to
        ' arrowClearance past the chain line.
        For index = 1 To boundaries.Length - 2
            Dim boundary = boundaries(index)
            document.Lines.Add(New SheetLine(
                New PaperPoint2(boundary.X, paperBounds.Top),
                New PaperPoint2(boundary.X, firstLaneY - arrowClearance),
                lineWidth,
                False,
                boundary.DimensionId))
        Next

        If requiresOffsetArrow Then
            For Each boundary In boundaries
                ' Each tick runs from (x - arrow, y - arrow) to (x + arrow, y + arrow), a
                ' 45-degree stroke centred on the boundary.
                document.Lines.Add(New SheetLine(
                    New PaperPoint2(boundary.X - arrow, firstLaneY - arrow),
                    New PaperPoint2(boundary.X + arrow, firstLaneY + arrow),
                    lineWidth,
                    False,
                    boundary.DimensionId))
            Next
        Else
            ' Normal arrows go only on labelled spans, so zero-label gaps have none.
            For Each span In labels
                AddArrow(document, span.MinimumX, firstLaneY, 0.0, span.DimensionId)
                AddArrow(document, span.MaximumX, firstLaneY, 180.0, span.DimensionId)
            Next
        End If

        For Each span In labels
            AddSectionDimensionTextAtBounds(document, span)
            ' A label that does not fit inside its span gets a two-part leader. It rises at the
            ' span midpoint to LaunchY, then runs to the glyph's horizontal centre at LeaderEndY.
            If Not span.FitsInside Then
                document.Lines.Add(New SheetLine(
                    New PaperPoint2(span.MidpointX, firstLaneY),
                    New PaperPoint2(span.MidpointX, span.LaunchY),
                    lineWidth,
                    False,
                    span.DimensionId))
                document.Lines.Add(New SheetLine(
                    New PaperPoint2(span.MidpointX, span.LaunchY),
                    New PaperPoint2(span.GlyphBounds.Left + span.GlyphBounds.Width * 0.5, span.LeaderEndY),
                    lineWidth,
                    False,
                    span.DimensionId))
            End If
        Next

        Dim maximumInkTop = DimensionInkTop(
            document,
            beforeLines,
            beforePolygons,
            beforeText)
        ' The overall dimension sits one lane step past the highest ink added above, so it clears
        ' the chain, ticks and leaders. Its text is the closed bounds' U extent, drawn between the
        ' first and last boundary.
        Dim overallY = maximumInkTop - laneGap
        AddTaggedHorizontalDimension(
            document,
            boundaries.First().X,
            boundaries.Last().X,
            paperBounds.Top,
            overallY,
            Millimetres(closedBounds.MaximumU - closedBounds.MinimumU),
            overallDimensionId,
            Nothing)

        Return True
    End Function

    ''' <summary>
    ''' Maps a model span to ordered paper X at the given V. When measureText is set, it measures
    ''' the label as a path at the origin and releases the path afterwards. Otherwise the text
    ''' bounds stay RectangleF.Empty, as they do for both calls in this class.
    ''' </summary>
    Private Function CreatePaperDimensionSpan(
        document As SheetDocument,
        span As SectionDimensionSpan,
        witnessV As Double,
        origin As PaperPoint2,
        scaleDenominator As Double,
        measureText As Boolean) As SectionPaperDimensionSpan

        Dim left = ToPaper(span.Minimum, witnessV, origin, scaleDenominator)
        Dim right = ToPaper(span.Maximum, witnessV, origin, scaleDenominator)
        Dim textBounds = RectangleF.Empty
        If measureText Then
            Using path = paperRenderer.CreateTextPath(
                span.Label,
                0.0,
                0.0,
                document.Style.DimensionTextHeightMm,
                "left",
                0.0,
                document.Style.FontKey)

                textBounds = path.GetBounds()
            End Using
        End If

        Return New SectionPaperDimensionSpan(
            Math.Min(left.X, right.X),
            Math.Max(left.X, right.X),
            span.Label,
            span.DimensionId,
            textBounds)
    End Function
End Class
End Namespace
