' Places pile-chain dimensions on a projection sheet. For each dimension it measures the label's
' painted outline, then steps outward through candidate lanes until the text, arrowheads and
' baseline hit no existing ink, and adds witness lines, baseline, arrow polygons and text. If no
' lane is clear it adds a warning instead. Collision tests intersect GDI+ regions built from
' widened strokes and glyph paths, and curves are tested by their painted stroke envelope. A
' separate pass cuts pile-dimension lines wherever they cross the bounds of painted text. Axis
' labels for two feature roles and strict numeric parameter readers complete the partial class.
Option Strict On
Option Explicit On

Imports System.Drawing
Imports System.Drawing.Drawing2D

Namespace DrawingCore
    Partial Public NotInheritable Class ProjectionSheetRenderer
        Implements IDisposable


        ' ------------------------------------------------------------------
        ' Dimension lane selection
        ' ------------------------------------------------------------------

        Private Sub AddAngledPileDimension(
    document As SheetDocument,
    ordinaryObstacles As PileDimensionObstacleCatalog,
    foundationPaths As IEnumerable(Of GraphicsPath),
    firstWitness As PaperPoint2,
    lastWitness As PaperPoint2,
    normalX As Double,
    normalY As Double,
    offset As Double,
    label As String,
    dimensionId As String)

            ' Normalising the normal makes every offset a distance in millimetres; a zero normal
            ' has no direction, so the dimension is dropped silently.
            Dim normalLength = Math.Sqrt(normalX * normalX + normalY * normalY)
            If normalLength <= 0.0R Then Return
            normalX /= normalLength
            normalY /= normalLength

            Dim ax = lastWitness.X - firstWitness.X
            Dim ay = lastWitness.Y - firstWitness.Y
            Dim axisLength = Math.Sqrt(ax * ax + ay * ay)
            ' Witness points closer than 0.000001 mm give no measurable axis, and dividing by that
            ' length would blow up the direction.
            If axisLength <= 0.000001R Then Return
            Dim directionX = ax / axisLength
            Dim directionY = ay / axisLength
            ' Atan2 gives the baseline angle in degrees in (-180, 180], measured from the first
            ' witness towards the last.
            Dim dimensionAngle = Math.Atan2(directionY, directionX) * 180.0R / Math.PI
            Dim textAngle = dimensionAngle
            ' Flips the text angle into (-90, 90] so labels never read upside down: a baseline at
            ' 135° gets text at 315° (the same as -45°), and one at -90° gets text at 90°.
            If textAngle > 90.0R OrElse textAngle <= -90.0R Then textAngle += 180.0R
            Dim textNormalOffset As Double
            Dim textAlong As Double
            ' The text is measured at the same angle it will be painted with, so textAlong is its
            ' true extent along the baseline and textNormalOffset lifts it clear of the baseline.
            MeasurePileDimensionText(
        document, label, textAngle, directionX, directionY,
        normalX, normalY, textNormalOffset, textAlong)
            ' Arrows go inside only when the axis fits the text plus two arrows and two gaps. With
            ' text 10 mm long, 2.5 mm arrows and 1 mm gaps, the axis needs at least 17 mm. This
            ' flag only flips the arrows; the text stays centred either way.
            Dim textInside = axisLength >=
        textAlong +
        document.Style.ArrowLengthMm * 2.0R +
        document.Style.TextGapMm * 2.0R
            Dim offsetValue As Double
            ' Pile dimensions are optional, so a failed lane search only records a warning naming
            ' the id and label, and nothing is drawn.
            If Not TrySelectPileDimensionLane(
        document, ordinaryObstacles, foundationPaths,
        firstWitness, lastWitness, normalX, normalY, offset, label,
        textAngle, dimensionAngle, textInside,
        textNormalOffset, offsetValue) Then
                AddWarning(document,
            "Размер свайной цепочки " & dimensionId &
            " («" & label & "») пропущен: не найдена свободная полоса.")
                Return
            End If
            ' Lane endpoints are rebuilt from the chosen offset exactly as in the search, so the
            ' drawn geometry is the geometry that was tested.
            Dim firstLane As New PaperPoint2(
                firstWitness.X + normalX * offsetValue,
                firstWitness.Y + normalY * offsetValue)
            Dim lastLane = New PaperPoint2(
                lastWitness.X + normalX * offsetValue,
                lastWitness.Y + normalY * offsetValue)

            ' Every piece carries the dimension id. Ids starting with "pile-chain:" are treated as
            ' pile ink, which excludes their lines from label collision tests and exposes them to
            ' TrimPileDimensionLinesAroundText.
            Dim pileId = dimensionId
            Dim strokeThickness = document.Style.ThinLineWidthMm
            ' Two witness lines run from each measured point out to the lane, then the baseline
            ' joins the lane ends.
            document.Lines.Add(New SheetLine(
        firstWitness, firstLane, strokeThickness, False, pileId))
            document.Lines.Add(New SheetLine(
        lastWitness, lastLane, strokeThickness, False, pileId))
            document.Lines.Add(New SheetLine(
        firstLane, lastLane, strokeThickness, False, pileId))

            ' The lane midpoint plus textNormalOffset equals the witness midpoint plus normal ×
            ' (offset + textNormalOffset), the same anchor the lane search tested.
            Dim textX = (firstLane.X + lastLane.X) * 0.5R +
                normalX * textNormalOffset
            Dim textY = (firstLane.Y + lastLane.Y) * 0.5R +
                normalY * textNormalOffset

            ' With the body pointing along the baseline, each arrowhead sits inside the span
            ' pointing out to its witness. Adding 180° puts the heads outside the span, pointing
            ' back in.
            AddPileDimensionArrow(
        document, firstLane,
        If(textInside, dimensionAngle, dimensionAngle + 180.0R), pileId)
            AddPileDimensionArrow(
        document, lastLane,
        If(textInside, dimensionAngle + 180.0R, dimensionAngle), pileId)

            ' Height, centre alignment and angle match the CreateTextPath call in the lane search,
            ' so the painted glyphs are the ones that were checked.
            paperRenderer.AddText(
        document, label, textX, textY,
        document.Style.DimensionTextHeightMm, "center", textAngle, pileId,
        False, Nothing, False)
        End Sub

        ' Chooses a collision-free lane for a weak pile dimension. Unlike the
        ' ordinary dimension lane search, pile dimensions are optional one by
        ' one, so every coordinate lane must either fit completely or be
        ' rejected without shortening, clipping, or fallback placement.
        Private Function TrySelectPileDimensionLane(
    document As SheetDocument,
    ordinaryObstacles As PileDimensionObstacleCatalog,
    foundationPaths As IEnumerable(Of GraphicsPath),
    firstWitness As PaperPoint2,
    lastWitness As PaperPoint2,
    normalX As Double,
    normalY As Double,
    baseOffset As Double,
    label As String,
    textAngle As Double,
    dimensionAngle As Double,
    arrowsFitInside As Boolean,
    textNormalOffset As Double,
    ByRef selectedOffset As Double) As Boolean

            ' Lanes are at least 5 mm apart, or one text height plus two gaps if that is larger.
            ' For example, with 2.5 mm text and 1 mm gaps, 4.5 mm is raised to 5 mm.
            Dim laneStep = Math.Max(
        5.0R, document.Style.DimensionTextHeightMm + document.Style.TextGapMm * 2.0R)
            ' Tries 64 lanes, from baseOffset out to baseOffset + 63 steps. The first clear lane
            ' wins, so the one nearest the witnesses is preferred.
            For attempt = 0 To 63
                Dim offset = baseOffset + attempt * laneStep
                Dim firstLane As New PaperPoint2(
            firstWitness.X + normalX * offset,
            firstWitness.Y + normalY * offset)
                Dim lastLane As New PaperPoint2(
            lastWitness.X + normalX * offset,
            lastWitness.Y + normalY * offset)
                Dim textX = (firstWitness.X + lastWitness.X) * 0.5R +
            normalX * (offset + textNormalOffset)
                Dim textY = (firstWitness.Y + lastWitness.Y) * 0.5R +
            normalY * (offset + textNormalOffset)
                ' The glyph path is built at its final position for this lane and disposed before
                ' the next attempt.
                Using glyphPath = paperRenderer.CreateTextPath(
                label, textX, textY, document.Style.DimensionTextHeightMm,
                "center", textAngle, document.Style.FontKey)
                    Dim clearanceBounds = glyphPath.GetBounds()
                    ' The text-gap margin is added only to the rectangle used against existing
                    ' text bounds; the glyph path itself is not inflated.
                    clearanceBounds.Inflate(
                CSng(document.Style.TextGapMm),
                CSng(document.Style.TextGapMm))
                    ' Arrow direction follows the same inside/outside rule used when the arrows
                    ' are finally added.
                    Dim firstArrow = PileDimensionArrowPoints(
                document, firstLane,
                If(arrowsFitInside, dimensionAngle, dimensionAngle + 180.0R))
                    Dim lastArrow = PileDimensionArrowPoints(
                document, lastLane,
                If(arrowsFitInside, dimensionAngle + 180.0R, dimensionAngle))
                    If Not PileDimensionPlacementCollides(
                    document, ordinaryObstacles, foundationPaths,
                    glyphPath, clearanceBounds,
                    {firstArrow, lastArrow},
                    firstLane, lastLane) Then
                        selectedOffset = offset
                        Return True
                    End If
                End Using
            Next
            ' On failure the offset is zeroed, and callers must rely on the return value.
            selectedOffset = 0.0R
            Return False
        End Function

        Private Shared Function PileDimensionPlacementCollides(
    document As SheetDocument,
    ordinaryObstacles As PileDimensionObstacleCatalog,
    foundationPaths As IEnumerable(Of GraphicsPath),
    glyphPath As GraphicsPath,
    clearanceBounds As RectangleF,
    arrows As IEnumerable(Of PaperPoint2()),
    baselineStart As PaperPoint2,
    baselineEnd As PaperPoint2) As Boolean

            ' The label is tested against existing text by inflated bounding rectangles, and
            ' against lines and polygons by outline. Pile-dimension lines are skipped because the
            ' trim pass later cuts them around text, but earlier pile arrows are polygons and
            ' still block the label.
            If document.TextPaths.Any(
                   Function(glyph) clearanceBounds.IntersectsWith(glyph.Path.GetBounds())) OrElse
               document.Lines.Any(
                   Function(line)
                       If IsPileDimensionInk(line.DimensionId) Then Return False
                       Using stroke = CreateLineStrokePath(line.A, line.B, line.Thickness)
                           Return PathsIntersect(stroke, glyphPath)
                       End Using
                   End Function) OrElse
               document.Polygons.Any(
                   Function(polygon) PolygonIntersectsPath(polygon.Points, glyphPath)) Then
                Return True
            End If
            ' The label must also avoid ordinary obstacle ink, sheet curves and foundation
            ' outlines.
            If ordinaryObstacles.InkPaths.Any(Function(obstacle) PathsIntersect(obstacle, glyphPath)) OrElse
               ordinaryObstacles.Curves.Any(Function(curve) CurveIntersectsPath(curve, glyphPath)) OrElse
               foundationPaths.Any(Function(path) PathsIntersect(path, glyphPath)) Then
                Return True
            End If
            ' Arrows are checked against all painted text plus the new label itself, so a short
            ' dimension cannot put its own arrowheads over its text.
            Dim paintedText = document.TextPaths.Select(Function(glyph) glyph.Path).Concat({glyphPath}).ToArray()
            For Each arrow In arrows
                If paintedText.Any(Function(text) PolygonIntersectsPath(arrow, text)) Then Return True
                ' The arrow triangle becomes a path so it can be intersected with obstacle regions
                ' and curve envelopes.
                Using arrowPath = CreatePolygonPath(arrow)
                    If ordinaryObstacles.InkPaths.Any(Function(obstacle) PathsIntersect(obstacle, arrowPath)) OrElse
                       ordinaryObstacles.Curves.Any(Function(curve) CurveIntersectsPath(curve, arrowPath)) OrElse
                       foundationPaths.Any(Function(path) PathsIntersect(path, arrowPath)) Then
                        Return True
                    End If
                End Using
            Next
            ' The baseline is tested as a thin-line stroke against obstacle geometry paths, curves
            ' and foundation outlines.
            Using baselinePath = CreateLineStrokePath(
                baselineStart, baselineEnd, document.Style.ThinLineWidthMm)
                Return ordinaryObstacles.GeometryPaths.Any(Function(obstacle) PathsIntersect(obstacle, baselinePath)) OrElse
                       ordinaryObstacles.Curves.Any(Function(curve) CurveIntersectsPath(curve, baselinePath)) OrElse
                       foundationPaths.Any(Function(path) PathsIntersect(path, baselinePath))
            End Using
        End Function

        Private Shared Function CreateLineStrokePath(
    first As PaperPoint2,
    last As PaperPoint2,
    thickness As Double) As GraphicsPath

            ' Widening turns the segment into a filled outline that regions can intersect. The pen
            ' width never falls below AutomaticTextPackingToleranceMm, so zero-thickness lines
            ' still have area. The caller owns and must dispose the returned path.
            Dim path As New GraphicsPath()
            Try
                path.AddLine(CSng(first.X), CSng(first.Y), CSng(last.X), CSng(last.Y))
                Using pen As New Pen(Color.Black,
                    CSng(Math.Max(AutomaticTextPackingToleranceMm, thickness)))
                    path.Widen(pen)
                End Using
                Return path
            Catch
                ' The half-built path is disposed before rethrowing so a failed widen does not
                ' leak the GDI+ object.
                path.Dispose()
                Throw
            End Try
        End Function

        Private Shared Function PathsIntersect(
    first As GraphicsPath,
    second As GraphicsPath) As Boolean

            ' A null or empty path has no area, so it never counts as a hit.
            If first Is Nothing OrElse second Is Nothing OrElse
           first.PointCount = 0 OrElse second.PointCount = 0 Then Return False
            ' The first path's region is intersected with the second. Any scan rectangle left
            ' (identity matrix) means the filled areas overlap.
            Using intersection As New Region(first)
                Using matrix As New Matrix()
                    intersection.Intersect(second)
                    Return intersection.GetRegionScans(matrix).Length > 0
                End Using
            End Using
        End Function

        ' Evaluates the same painted stroke envelope used by the vector writer,
        ' then confirms touched rectangles with bounded region scans.
        Private Shared Function CurveIntersectsPath(
    curveValue As SheetCurve,
    path As GraphicsPath) As Boolean

            ' A missing curve or empty path cannot collide.
            If curveValue Is Nothing OrElse path Is Nothing OrElse path.PointCount = 0 Then Return False
            Try
                ' A first test against the path's bounding box settles most cases. Clear means no
                ' hit, and Unresolved is treated as a hit. Any other result is refined below.
                Select Case SheetCurveOutputGeometry.PaintedStrokeIntersectsRectangle(
                curveValue, path.GetBounds())
                    Case SheetCurveClearanceResult.Clear : Return False
                    Case SheetCurveClearanceResult.Unresolved : Return True
                End Select
                Dim scans() As RectangleF
                Using region As New Region(path)
                    Using matrix As New Matrix()
                        scans = region.GetRegionScans(matrix)
                    End Using
                End Using
                ' A path that gave no scan rectangles cannot be refined, so the touched bounding
                ' box is taken as a hit.
                If scans.Length = 0 Then Return True
                ' Each scan rectangle is grown by the packing tolerance and tested against the
                ' curve's painted stroke. Any non-clear answer counts as contact.
                For Each region In scans
                    region.Inflate(CSng(AutomaticTextPackingToleranceMm),
                CSng(AutomaticTextPackingToleranceMm))
                    If SheetCurveOutputGeometry.PaintedStrokeIntersectsRectangle(curveValue, region) <>
                        SheetCurveClearanceResult.Clear Then Return True
                Next
                Return False
            Catch exception As ArgumentException
                Return True
            Catch exception As IO.InvalidDataException
                Return True
            Catch exception As Runtime.InteropServices.ExternalException
                Return True
            End Try
        End Function

        Private Shared Function PolygonIntersectsPath(
    points() As PaperPoint2,
    path As GraphicsPath) As Boolean

            ' Fewer than three points enclose no area, so such a polygon never intersects.
            If points Is Nothing OrElse points.Length < 3 OrElse
           path Is Nothing OrElse path.PointCount = 0 Then Return False
            Using polygonPath As New GraphicsPath()
                ' Points are narrowed to single precision because GDI+ paths work in floats.
                polygonPath.AddPolygon((From point In points Select New PointF(
            CSng(point.X), CSng(point.Y))).ToArray())
                Using intersection As New Region(path)
                    Using matrix As New Matrix()
                        intersection.Intersect(polygonPath)
                        Return intersection.GetRegionScans(matrix).Length > 0
                    End Using
                End Using
            End Using
        End Function

        ' The logical text height becomes a rendered glyph path, so every lane
        ' and obstacle is derived from the same painted outline used by output.
        Private Sub MeasurePileDimensionText(
            document As SheetDocument,
            label As String,
            textAngle As Double,
            directionX As Double,
            directionY As Double,
            normalX As Double,
            normalY As Double,
            ByRef textNormalOffset As Double,
            ByRef textAlong As Double)

            ' Building the outline at the origin makes every projection relative to the text
            ' anchor, so the results apply at any lane.
            Using painted = paperRenderer.CreateTextPath(
            label, 0.0R, 0.0R, document.Style.DimensionTextHeightMm,
            "center", textAngle, document.Style.FontKey)
                ' textAlong is the label's width along the baseline direction, used for the
                ' inside/outside arrow decision.
                textAlong = ProjectedPathExtent(painted, directionX, directionY)
                Dim projectedMinimum =
                    ProjectedPathMinimum(painted, normalX, normalY)
                ' Shifting the anchor by the gap minus the lowest normal projection puts the
                ' nearest glyph point exactly one text gap from the baseline. For example, a
                ' minimum of -1.5 mm with a 1 mm gap gives a 2.5 mm offset.
                textNormalOffset = document.Style.TextGapMm - projectedMinimum
            End Using
        End Sub

        Private Shared Function ProjectedPathExtent(
    path As GraphicsPath,
    directionX As Double,
    directionY As Double) As Double

            ' An empty path has zero extent.
            If path Is Nothing OrElse path.PointCount = 0 Then Return 0.0R
            Dim first = Double.PositiveInfinity
            Dim last = Double.NegativeInfinity
            ' PathPoints includes Bézier control points, so the span found here can be slightly
            ' wider than the painted outline, never narrower.
            For Each point In path.PathPoints
                Dim value = point.X * directionX + point.Y * directionY
                first = Math.Min(first, value)
                last = Math.Max(last, value)
            Next
            Return Math.Max(0.0R, last - first)
        End Function

        Private Shared Function ProjectedPathMinimum(
    path As GraphicsPath,
    directionX As Double,
    directionY As Double) As Double

            ' An empty path returns 0, which makes the text offset equal to the bare text gap.
            If path Is Nothing OrElse path.PointCount = 0 Then Return 0.0R
            Dim result = Double.PositiveInfinity
            For Each point In path.PathPoints
                result = Math.Min(
            result, point.X * directionX + point.Y * directionY)
            Next
            Return result
        End Function

        Private Shared Sub AddPileDimensionArrow(
    document As SheetDocument,
    tip As PaperPoint2,
    angleDegrees As Double,
    dimensionId As String)

            ' The arrowhead becomes a filled polygon tagged with the dimension id.
            document.Polygons.Add(New SheetPolygon(
        PileDimensionArrowPoints(document, tip, angleDegrees), dimensionId))
        End Sub

        Private Shared Function PileDimensionArrowPoints(
    document As SheetDocument,
    tip As PaperPoint2,
    angleDegrees As Double) As PaperPoint2()

            ' The triangle has its tip at the given point and its base centred one arrow length
            ' along the angle, with corners offset by ±half width along the perpendicular. At 0°
            ' with length 3 and half width 0.5, a tip at (0,0) gives base corners (3,0.5) and
            ' (3,-0.5).
            Dim radians = angleDegrees * Math.PI / 180.0R
            Dim xx = Math.Cos(radians)
            Dim yy = Math.Sin(radians)
            Dim px = -yy
            Dim py = xx
            Dim length = document.Style.ArrowLengthMm
            Dim halfWidth = document.Style.ArrowHalfWidthMm
            Return {
        tip,
        New PaperPoint2(
            tip.X + xx * length + px * halfWidth,
            tip.Y + yy * length + py * halfWidth),
        New PaperPoint2(
            tip.X + xx * length - px * halfWidth,
            tip.Y + yy * length - py * halfWidth)}
        End Function

        ' Omits only the parts of pile dimension lines crossing already-painted text.
        Private Shared Sub TrimPileDimensionLinesAroundText(
    document As SheetDocument)

            ' Whole text bounding boxes are cleared, not just glyph outlines, so a line passing
            ' between letters is cut too.
            Dim textBounds = (From glyph In document.TextPaths
                Select glyph.Path.GetBounds()).ToArray()
            ' Without painted text there is nothing to trim, and the line list is left untouched.
            If textBounds.Length = 0 Then Return
            Dim resultLines As New List(Of SheetLine)(document.Lines.Count)
            For Each line In document.Lines
                ' Non-pile lines pass through unchanged and keep their relative order.
                If Not IsPileDimensionInk(line.DimensionId) Then
                    resultLines.Add(line)
                    Continue For
                End If
                ' Each pile line is cut by every text rectangle in turn, with the surviving pieces
                ' fed to the next rectangle.
                Dim pieces As New List(Of PileLinePiece) From {
                    New PileLinePiece(line.A, line.B)}
                For Each bounds In textBounds
                    Dim trimmed As New List(Of PileLinePiece)()
                    For Each piece In pieces
                        SplitPileLineAroundRectangle(piece, bounds, trimmed)
                    Next
                    pieces = trimmed
                    ' Once a line is fully hidden, the remaining rectangles are not tested.
                    If pieces.Count = 0 Then Exit For
                Next
                For Each piece In pieces
                    ' Surviving pieces keep the original thickness, hidden flag, id and colour.
                    resultLines.Add(New SheetLine(
                piece.A, piece.B, line.Thickness,
                line.IsHidden, line.DimensionId, line.StrokeRgb))
                Next
            Next
            ' The line list is replaced wholesale, so pile lines end up as their trimmed pieces in
            ' the same order.
            document.Lines.Clear()
            document.Lines.AddRange(resultLines)
        End Sub

        Private Shared Sub SplitPileLineAroundRectangle(
    piece As PileLinePiece,
    bounds As RectangleF,
    result As ICollection(Of PileLinePiece))

            Dim enterValue As Double
            Dim exitValue As Double
            ' A segment that misses the rectangle is kept whole.
            If Not TryLineRectangleInterval(
            piece.A, piece.B, bounds, enterValue, exitValue) Then
                result.Add(piece)
                Return
            End If
            ' Only the parts before entry and after exit survive. With entry at 0.25 and exit at
            ' 0.6, the pieces [0, 0.25] and [0.6, 1] remain. Near-zero slivers at either end are
            ' dropped, and a segment fully inside leaves nothing.
            If enterValue > 0.000001R Then result.Add(New PileLinePiece(
            piece.A, Interpolate(piece.A, piece.B, enterValue)))
            If exitValue < 0.999999R Then result.Add(New PileLinePiece(
            Interpolate(piece.A, piece.B, exitValue), piece.B))
        End Sub

        Private Shared Function TryLineRectangleInterval(
    first As PaperPoint2,
    last As PaperPoint2,
    bounds As RectangleF,
    ByRef enterValue As Double,
    ByRef exitValue As Double) As Boolean

            ' This is Liang–Barsky clipping: the segment is A + t·(B − A), and [enter, exit]
            ' starts as the whole segment [0, 1].
            enterValue = 0.0R
            exitValue = 1.0R
            Dim dx = last.X - first.X
            Dim dy = last.Y - first.Y
            ' Each call narrows the interval against one side (left, right, top, bottom). The
            ' chain stops as soon as a side proves the segment misses.
            Return UpdateLineInterval(-dx, first.X - bounds.Left,
                enterValue, exitValue) AndAlso
               UpdateLineInterval(dx, bounds.Right - first.X,
                enterValue, exitValue) AndAlso
               UpdateLineInterval(-dy, first.Y - bounds.Top,
                enterValue, exitValue) AndAlso
               UpdateLineInterval(dy, bounds.Bottom - first.Y,
                enterValue, exitValue) AndAlso
               enterValue <= exitValue
        End Function

        Private Shared Function UpdateLineInterval(
    direction As Double,
    distanceValue As Double,
    ByRef enterValue As Double,
    ByRef exitValue As Double) As Boolean

            ' A segment parallel to this side is inside it only if its start is not beyond the
            ' edge.
            If Math.Abs(direction) <= 0.0000001R Then
                Return distanceValue >= -0.0000001R
            End If
            ' value is the t where the line meets this side. A negative direction means the line
            ' enters there, so the entry is raised. A positive direction means it leaves, so the
            ' exit is lowered. For x from 0 to 10 against a rectangle spanning x 2 to 5, the
            ' interval becomes [0.2, 0.5].
            Dim value = distanceValue / direction
            If direction < 0.0R Then
                If value > exitValue Then Return False
                enterValue = Math.Max(enterValue, value)
            Else
                If value < enterValue Then Return False
                exitValue = Math.Min(exitValue, value)
            End If
            Return True
        End Function

        Private Shared Function Interpolate(
    first As PaperPoint2,
    last As PaperPoint2,
    parameter As Double) As PaperPoint2

            ' Parameter 0 yields the first point and 1 the last.
            Return New PaperPoint2(
        first.X + (last.X - first.X) * parameter,
        first.Y + (last.Y - first.Y) * parameter)
        End Function

        Private Shared Function IsPileDimensionInk(dimensionId As String) As Boolean

            ' An ordinal prefix test; a null or empty id is never pile ink.
            Return Not String.IsNullOrEmpty(dimensionId) AndAlso
           dimensionId.StartsWith(
            "pile-chain:", StringComparison.Ordinal)
        End Function

        Private Sub AddPileAxisLabels(
            document As SheetDocument,
            features As IEnumerable(Of ProjectionPlanRenderFeature),
            origin As PaperPoint2,
            scale As Double)

            ' Only features whose source role is "axisPillarBeams" or "axisGrillage" get a label.
            For Each feature In features.Where(Function(item)
                                                   Return String.Equals(item.SourceRole,
                 "axisPillarBeams", StringComparison.Ordinal) OrElse
                 String.Equals(item.SourceRole,
                 "axisGrillage", StringComparison.Ordinal)
                                               End Function)
                Dim endpoints = AxisEndpoints(feature)
                ' Features whose geometry is not a single chain of straight lines get no label.
                If endpoints Is Nothing Then Continue For
                Dim first = ToPaper(
                endpoints(0).U, endpoints(0).V, origin, scale)
                Dim last = ToPaper(
                endpoints(1).U, endpoints(1).V, origin, scale)
                ' The label follows the axis from its first to its last endpoint and is flipped
                ' into (-90, 90] to stay readable, as with dimension text.
                Dim angle = Math.Atan2(last.Y - first.Y,
                last.X - first.X) * 180.0R / Math.PI
                If angle > 90.0R OrElse angle <= -90.0R Then angle += 180.0R
                ' One of two fixed captions is chosen by source role.
                Dim text =
                If(String.Equals(feature.SourceRole, "axisPillarBeams",
                 StringComparison.Ordinal),
                "Ось опирания балок", "Ось ростверка")
                ' The id combines role and native id and lacks the "pile-chain:" prefix, so these
                ' labels are never treated as pile-dimension ink.
                Dim labelId = "pile-axis-label:" & feature.SourceRole &
                ":" & feature.RawNativeId
                ' The label is centred on the axis midpoint and raised by one text gap along the
                ' paper Y axis, not along the axis normal.
                paperRenderer.AddText(
                document, text,
                (first.X + last.X) * 0.5R,
                (first.Y + last.Y) * 0.5R - document.Style.TextGapMm,
                document.Style.DimensionTextHeightMm,
                "center", angle, labelId, False, Nothing, False)
            Next
        End Sub

        Private Shared Function AxisEndpoints(
    feature As ProjectionPlanRenderFeature) As LocalViewPoint2()

            ' Endpoints exist only for exactly one non-empty path whose primitives are all local
            ' lines.
            If feature.Paths.Count = 1 AndAlso
               feature.Paths(0).Primitives.Count <> 0 AndAlso
               Not feature.Paths(0).Primitives.Any(
                   Function(item) Not TypeOf item Is ProjectionPlanLocalLine) Then
                Dim first =
                    DirectCast(feature.Paths(0).Primitives(0),
                               ProjectionPlanLocalLine)
                Dim last =
                    DirectCast(feature.Paths(0).Primitives(
                              feature.Paths(0).Primitives.Count - 1),
                              ProjectionPlanLocalLine)
                ' The axis runs from the start of the first line to the end of the last.
                Return {first.A, last.B}
            End If
            Return Nothing
        End Function

        ' Strict numeric helpers. Direct indexing and Option Strict Off would
        ' truncate foreign data and manufacture text from absent coordinates.
        Private Shared Function IntegerParameter(
    item As SourceElementSnapshot,
    name As String) As Integer

            Dim value As Integer
            ' Throws a message-less InvalidOperationException when the parameter is missing or not
            ' a whole Int32.
            If Not TryIntegerParameter(item, name, value) Then
                Throw New InvalidOperationException()
            End If
            Return value
        End Function

        Private Shared Function TryIntegerParameter(
    item As SourceElementSnapshot,
    name As String,
    ByRef value As Integer) As Boolean

            Dim numericValue As Double
            ' Rejects a null item, a missing name, NaN, infinity, fractional values and values
            ' outside Int32. For example, 3.0 gives 3, while 3.5 and 3e10 return False.
            If item Is Nothing OrElse
           Not item.TypedParameters.TryGetValue(
                name, numericValue) OrElse
           Double.IsNaN(numericValue) OrElse
           Double.IsInfinity(numericValue) OrElse
           numericValue <> Math.Truncate(numericValue) OrElse
           numericValue < Integer.MinValue OrElse
           numericValue > Integer.MaxValue Then
                Return False
            End If
            ' The value is already whole and in range here, so CInt does no rounding.
            value = CInt(numericValue)
            Return True
        End Function

        Private Shared Function OptionalMillimetres(
            item As SourceElementSnapshot,
            name As String) As Double?

            Dim value As Double
            ' A missing or non-finite value yields Nothing rather than zero.
            If Not item.TypedParameters.TryGetValue(
           name, value) OrElse
           Double.IsNaN(value) OrElse
           Double.IsInfinity(value) Then Return Nothing
            ' The stored value is scaled by 1000, so 0.35 becomes 350.
            Return value * 1000.0R
        End Function

    End Class
End Namespace
