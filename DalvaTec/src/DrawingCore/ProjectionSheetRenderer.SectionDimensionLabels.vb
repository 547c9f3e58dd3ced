' Lays out, measures and draws the horizontal dimension chains of a cross-section on a sheet.
' LayoutDisjointSectionLabels decides where each span's label goes and writes the result back onto
' the spans. DisjointSectionLabelEnvelope then reads those results to size the block the chain
' occupies. AddTaggedHorizontalDimension draws a single dimension and can collect its witness
' lines. SplitBeamRowWitnessLinesAroundDimensionGlyphs later cuts those witness lines where
' another dimension's text crosses them. TryGetOuterSectionComponents turns closed section
' contours into solid horizontal intervals, and the small helpers compare intervals and boxes.
Imports DalvaTec.Core
Imports Topomatic.Alg.Crs
Imports Topomatic.Alg.Dtm
Imports Topomatic.Alg.Permissions
Imports Topomatic.Alg.Road
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Layer
Imports Topomatic.Planchet
Imports Topomatic.Stg

Imports DalvaTec.DrawingCore.Dimensions
Imports DalvaTec.DrawingCore.Geometry
Imports DalvaTec.DrawingCore.Hatches
Imports DalvaTec.DrawingCore.ProjectionData
Imports DalvaTec.DrawingCore.Symbols
Imports DalvaTec.DrawingCore.TextLayout

Namespace DrawingCore
    Public NotInheritable Partial Class ProjectionSheetRenderer
        Implements IDisposable

        ''' <summary>
        ''' Writes FitsInside and GlyphBounds onto every span, and LaunchY and LeaderEndY onto spans
        ''' whose label does not fit. Returns True only when the labels that don't fit could not
        ''' stay over their own spans and were moved into a packed row. It returns False when every
        ''' label fits inside, or when the outside labels stay centred over their spans.
        ''' </summary>
        Private Shared Function LayoutDisjointSectionLabels(
            spans As IEnumerable(Of SectionPaperDimensionSpan),
            baselineY As Double,
            minimumX As Double,
            maximumX As Double,
            dense As Boolean,
            lanePitch As Double,
            thin As Double,
            textGap As Double,
            endMarkHalfHeight As Double,
            arrowLength As Double) As Boolean

            Dim externalSpans As New List(Of SectionPaperDimensionSpan)
            ' glyphGap is the free length needed at each side of an inside label. For example,
            ' with textGap 1, thin 0.5, endMarkHalfHeight 1.5, arrowLength 3 and dense False, it
            ' starts at 1.25. The clearance is 1.5, which is more than textGap, so glyphGap
            ' becomes 3 + 1 = 4.
            Dim glyphGap = textGap + thin * 0.5
            Dim leaderHalfClearance =
                endMarkHalfHeight +
                If(dense, thin * 0.5, 0.0)
            If textGap < leaderHalfClearance Then
                Dim fitGap =
                    If(dense, leaderHalfClearance, arrowLength) +
                    textGap
                glyphGap = Math.Max(glyphGap, fitGap)
            End If
            For Each span In spans
                ' A span fits when its length covers the text width plus glyphGap on both sides.
                ' With a probe width of 10 and glyphGap 4, a span from 0 to 20 fits, because 20 >=
                ' 18.
                span.FitsInside =
                    span.MaximumX - span.MinimumX >=
                    span.ProbeBounds.Width + glyphGap * 2.0
                If span.FitsInside Then
                    ' An inside label is centred on the span midpoint, with its top edge textGap
                    ' beyond the dimension line on the larger-Y side.
                    span.GlyphBounds = New RectangleF(
                        CSng(span.MidpointX - span.ProbeBounds.Width * 0.5),
                        CSng(baselineY + textGap),
                        span.ProbeBounds.Width,
                        span.ProbeBounds.Height)
                Else
                    externalSpans.Add(span)
                End If
            Next

            ' No outside labels means there are no leaders to place, so the caller gets False and
            ' every span keeps only its inside bounds.
            If externalSpans.Count = 0 Then Return False

            ' Outside labels sit on the other side of the line. Their leaders start beyond the end
            ' marks, run one lanePitch further out, and the text ends textGap before the leader's
            ' end.
            Dim externalLaunchY = baselineY - endMarkHalfHeight - textGap - thin * 0.5
            Dim externalLeaderEndY = externalLaunchY - lanePitch
            ' Math.Max keeps a positive gap between neighbouring outside labels even when the line
            ' thickness is zero.
            Dim externalGapX = textGap + Math.Max(0.01, thin)
            Dim totalGlyphWidth =
                externalSpans.Sum(Function(item) CDbl(item.ProbeBounds.Width)) +
                externalGapX * (externalSpans.Count - 1)
            ' The fallback row is centred between the chain's ends. For example, with ends at 0
            ' and 30 and two labels of width 8 separated by a gap of 1.5, the total is 17.5 and
            ' the row starts at X = 6.25.
            Dim currentX = (minimumX + maximumX - totalGlyphWidth) * 0.5
            Dim xClearance = textGap + thin * 0.5
            ' Vertical strips around the chain's two outer ends reserve room for the end witness
            ' lines, so no label is allowed to sit on them.
            Dim obstacleBounds = {
                RectangleF.FromLTRB(CSng(minimumX - xClearance), Single.MinValue,
                    CSng(minimumX + xClearance), Single.MaxValue),
                RectangleF.FromLTRB(CSng(maximumX - xClearance), Single.MinValue,
                    CSng(maximumX + xClearance), Single.MaxValue)}
            Dim compactBounds As New List(Of RectangleF)
            Dim compactFits = True
            ' The compact try keeps each outside label centred over its own span. It gives up as
            ' soon as a label comes closer than externalGapX to the previous one in the given
            ' order, or touches an end strip.
            For Each span In externalSpans
                Dim glyphCandidate = New RectangleF(
                    CSng(span.MidpointX - span.ProbeBounds.Width * 0.5),
                    CSng(externalLeaderEndY - textGap - span.ProbeBounds.Height),
                    span.ProbeBounds.Width,
                    span.ProbeBounds.Height)
                If compactBounds.Count > 0 AndAlso
                   glyphCandidate.Left - compactBounds.Last.Right < externalGapX Then
                    compactFits = False
                    Exit For
                End If
                If obstacleBounds.Any(Function(obstacle) glyphCandidate.IntersectsWith(obstacle)) Then
                    compactFits = False
                    Exit For
                End If
                compactBounds.Add(glyphCandidate)
            Next
            ' When the compact layout holds, compactBounds lines up one-to-one with externalSpans,
            ' so the same index is used for both lists.
            If compactFits Then
                For spanIndex = 0 To externalSpans.Count - 1
                    externalSpans(spanIndex).LaunchY = externalLaunchY
                    externalSpans(spanIndex).LeaderEndY = externalLeaderEndY
                    externalSpans(spanIndex).GlyphBounds = compactBounds(spanIndex)
                Next
                Return False
            End If
            ' Fallback: labels go left to right from the centred start. A label that overlaps a
            ' strip is pushed just past that strip's right edge. The left strip is checked first,
            ' so a pushed label is then tested against the right strip.
            For Each span In externalSpans
                Dim glyphX = currentX
                For Each obstacle In obstacleBounds
                    If glyphX >= obstacle.Right OrElse
                       glyphX + span.ProbeBounds.Width <= obstacle.Left Then
                        Continue For
                    End If
                    glyphX = obstacle.Right
                Next
                span.LaunchY = externalLaunchY
                span.LeaderEndY = externalLeaderEndY
                span.GlyphBounds = New RectangleF(
                    CSng(glyphX),
                    CSng(externalLeaderEndY - textGap - span.ProbeBounds.Height),
                    span.ProbeBounds.Width,
                    span.ProbeBounds.Height)
                ' The next label starts after this one's width plus the gap, so any shift caused
                ' by a strip carries over to every label after it.
                currentX = glyphX + span.ProbeBounds.Width + externalGapX
            Next
            Return True

        End Function

        ''' <summary>
        ''' Must run after LayoutDisjointSectionLabels, because it reads FitsInside, GlyphBounds,
        ''' LaunchY and LeaderEndY from the spans. The result is the union of a band around the
        ''' dimension line, every label box, and a box around each outside leader. The band always
        ''' comes first, so the union never starts from an empty list.
        ''' </summary>
        Private Shared Function DisjointSectionLabelEnvelope(
            spans As IEnumerable(Of SectionPaperDimensionSpan),
            baselineY As Double,
            minimumX As Double,
            maximumX As Double,
            dense As Boolean,
            thin As Double,
            textGap As Double,
            endMarkHalfHeight As Double) As RectangleF

            Dim parts As New List(Of RectangleF)
            Dim ownerNeckMargin = Math.Max(0.01, thin * 0.5)
            ' In dense mode the end marks spread past the chain's ends by their half height, so
            ' the band is widened by that much on both sides.
            Dim ownerInkOverflow = If(dense, endMarkHalfHeight, 0.0)
            parts.Add(RectangleF.FromLTRB(
                CSng(minimumX - ownerInkOverflow - ownerNeckMargin),
                CSng(baselineY - endMarkHalfHeight - ownerNeckMargin),
                CSng(maximumX + ownerInkOverflow + ownerNeckMargin),
                CSng(baselineY + endMarkHalfHeight + ownerNeckMargin)))
            For Each span In spans
                parts.Add(span.GlyphBounds)
                If Not span.FitsInside Then
                    ' The leader box runs across from the span midpoint to the label's centre. It
                    ' runs down from whichever leader end is nearer the top to the baseline, then
                    ' grows by half a line plus textGap so the leader's ink and clearance are
                    ' covered.
                    Dim leg = RectangleF.FromLTRB(
                        CSng(Math.Min(span.MidpointX, span.GlyphBounds.Left + span.GlyphBounds.Width * 0.5)),
                        CSng(Math.Min(span.LeaderEndY, span.LaunchY)),
                        CSng(Math.Max(span.MidpointX, span.GlyphBounds.Left + span.GlyphBounds.Width * 0.5)),
                        CSng(baselineY))
                    leg.Inflate(CSng(thin * 0.5 + textGap), CSng(thin * 0.5 + textGap))
                    parts.Add(leg)
                End If
            Next

            Dim envelope = parts(0)
            For partIndex = 1 To parts.Count - 1
                envelope = RectangleF.Union(envelope, parts(partIndex))
            Next
            Return envelope
        End Function

        ''' <summary>
        ''' Returns every span end once, sorted by X. Ends within 1e-9 of the last kept X are
        ''' merged, and the ordinally smallest DimensionId is kept. For example, spans A [0,10] and
        ''' B [10,20] give 0/A, 10/A and 20/B.
        ''' </summary>
        Private Shared Function CreateSectionDimensionBoundaries(
            spans As IEnumerable(Of SectionPaperDimensionSpan)) As SectionDimensionBoundary()

            Dim boundaries As New List(Of SectionDimensionBoundary)
            For Each span In spans
                boundaries.Add(New SectionDimensionBoundary(span.MinimumX, span.DimensionId))
                boundaries.Add(New SectionDimensionBoundary(span.MaximumX, span.DimensionId))
            Next

            Dim result As New List(Of SectionDimensionBoundary)
            For Each boundary In boundaries.OrderBy(Function(item) item.X).
                    ThenBy(Function(item) item.DimensionId, StringComparer.Ordinal)
                ' Each end is compared with the last boundary kept, not with its neighbour in the
                ' sorted list. A near-equal X either replaces that boundary or is dropped.
                If result.Count = 0 OrElse
                   Math.Abs(result(result.Count - 1).X - boundary.X) > 0.000000001 Then
                    result.Add(boundary)
                ElseIf StringComparer.Ordinal.Compare(boundary.DimensionId,
                                                      result(result.Count - 1).DimensionId) < 0 Then
                    result(result.Count - 1) = boundary
                End If
            Next
            Return result.ToArray()
        End Function

        ''' <summary>
        ''' Draws a label whose place was already chosen. Subtracting ProbeBounds.Left and Top turns
        ''' the wanted ink corner into an anchor point. For that to work, ProbeBounds must be the
        ''' label's box measured with its anchor at the origin, at this text height, with left
        ''' alignment.
        ''' </summary>
        Private Sub AddSectionDimensionTextAtBounds(document As SheetDocument,
                                                     span As SectionPaperDimensionSpan)
            paperRenderer.AddText(
                document,
                span.Label,
                span.GlyphBounds.Left - span.ProbeBounds.Left,
                span.GlyphBounds.Top - span.ProbeBounds.Top,
                document.Style.DimensionTextHeightMm,
                "left",
                0.0,
                span.DimensionId,
                False,
                Nothing,
                False)
        End Sub

        ''' <summary>
        ''' Returns the smallest Y among the primitives added after the given start indices. The
        ''' callers pass the collection counts taken before drawing a chain, so only that chain's
        ''' ink is measured.
        ''' </summary>
        Private Shared Function DimensionInkTop(document As SheetDocument,
                                                 lineStart As Integer,
                                                 polygonStart As Integer,
                                                 textStart As Integer) As Double
            Dim inkTop = Double.PositiveInfinity

            For index = lineStart To document.Lines.Count - 1
                Dim line = document.Lines(index)
                ' A line's ink reaches half its thickness beyond its end points. The 0.01 floor
                ' keeps even a zero-width line from measuring as touching its own coordinate.
                inkTop = Math.Min(
                    inkTop,
                    Math.Min(line.A.Y, line.B.Y) - Math.Max(0.01, line.Thickness * 0.5))
            Next

            For index = polygonStart To document.Polygons.Count - 1
                inkTop = Math.Min(
                    inkTop,
                    document.Polygons(index).Points.Min(Function(point) point.Y))
            Next

            For index = textStart To document.TextPaths.Count - 1
                inkTop = Math.Min(inkTop, document.TextPaths(index).Bounds.Top)
            Next

            ' The top is still infinite only when the chain added no line, polygon or text at all.
            ' That is treated as a fault, not as an empty result.
            If Double.IsInfinity(inkTop) Then
                Throw New InvalidOperationException(
                    "Цепочка размеров поперечного сечения не содержит примитивов.")
            End If

            Return inkTop
        End Function

        ''' <summary>
        ''' Draws both witness lines, the dimension line, two arrows and the label, all tagged with
        ''' dimensionId. When beamRowWitnessLines is supplied, it receives the two witness lines so
        ''' they can be split later.
        ''' </summary>
        Private Sub AddTaggedHorizontalDimension(document As SheetDocument,
                                                  minimumX As Double,
                                                  maximumX As Double,
                                                  witnessY As Double,
                                                  dimensionY As Double,
                                                  label As String,
                                                  dimensionId As String,
                                                  Optional beamRowWitnessLines As IList(Of SheetLine) = Nothing)
            Dim thin = document.Style.ThinLineWidthMm
            Dim leftWitness = New SheetLine(
                New PaperPoint2(minimumX, witnessY),
                New PaperPoint2(minimumX, dimensionY),
                thin, False, dimensionId)
            Dim rightWitness = New SheetLine(
                New PaperPoint2(maximumX, witnessY),
                New PaperPoint2(maximumX, dimensionY),
                thin, False, dimensionId)
            document.Lines.Add(leftWitness)
            document.Lines.Add(rightWitness)
            beamRowWitnessLines?.Add(leftWitness)
            beamRowWitnessLines?.Add(rightWitness)
            document.Lines.Add(New SheetLine(
                New PaperPoint2(minimumX, dimensionY), New PaperPoint2(maximumX, dimensionY),
                thin, False, dimensionId))

            Dim textWidth As Double
            ' The label is measured at the origin only to get its width. The path is disposed
            ' right away, and the same text is added to the sheet separately.
            Using textPath = paperRenderer.CreateTextPath(
                label, 0.0, 0.0, document.Style.DimensionTextHeightMm, "left",
                0.0, document.Style.FontKey)
                textWidth = textPath.GetBounds().Width
            End Using
            ' Inside placement needs the text plus an arrow and a gap at each end. For example, a
            ' span of 10 with a text width of 6, an arrow length of 2.5 and a gap of 1 needs 13,
            ' so that label goes outside.
            Dim insideWidth = textWidth +
                              document.Style.ArrowLengthMm * 2.0 +
                              document.Style.TextGapMm * 2.0
            If maximumX - minimumX >= insideWidth Then
                AddArrow(document, minimumX, dimensionY, 0.0, dimensionId)
                AddArrow(document, maximumX, dimensionY, 180.0, dimensionId)
                paperRenderer.AddText(
                    document, label, (minimumX + maximumX) * 0.5,
                    dimensionY + document.Style.TextGapMm,
                    document.Style.DimensionTextHeightMm, "center",
                    0.0, dimensionId, False, Nothing, False)
                Return
            End If

            ' Outside case: the arrows are drawn with the opposite angles from the inside case.
            ' The text starts one arrow length plus a gap past the right end.
            AddArrow(document, minimumX, dimensionY, 180.0, dimensionId)
            AddArrow(document, maximumX, dimensionY, 0.0, dimensionId)
            paperRenderer.AddText(
                document, label,
                maximumX + document.Style.ArrowLengthMm + document.Style.TextGapMm,
                dimensionY + document.Style.TextGapMm,
                document.Style.DimensionTextHeightMm, "left",
                0.0, dimensionId, False, Nothing, False)

            ' Relies on AddText having just appended this label's path as the last entry, so its
            ' right edge bounds the extension line below.
            Dim textBounds = document.TextPaths(document.TextPaths.Count - 1)
            ' Two extension lines are added: one runs an arrow length out from the left end, and
            ' the other runs from the right end under the label to its far edge.
            document.Lines.Add(New SheetLine(
                New PaperPoint2(minimumX - document.Style.ArrowLengthMm, dimensionY),
                New PaperPoint2(minimumX, dimensionY),
                thin,
                False,
                dimensionId))
            document.Lines.Add(New SheetLine(
                New PaperPoint2(maximumX, dimensionY),
                New PaperPoint2(textBounds.Bounds.Right, dimensionY),
                thin,
                False,
                dimensionId))
        End Sub

        ''' <summary>
        ''' Splits each collected vertical witness line into pieces that skip the text of other
        ''' dimensions. The pieces replace the original at the same index, which keeps the drawing
        ''' order. Lines no longer in the document, and lines that are not vertical, are left alone.
        ''' </summary>
        Private Shared Sub SplitBeamRowWitnessLinesAroundDimensionGlyphs(
            document As SheetDocument,
            beamRowWitnessLines As IEnumerable(Of SheetLine))

            If beamRowWitnessLines Is Nothing Then
                Return
            End If

            For Each witnessLine In beamRowWitnessLines
                Dim lineIndex = document.Lines.IndexOf(witnessLine)
                If lineIndex < 0 OrElse witnessLine.A.X <> witnessLine.B.X Then
                    Continue For
                End If

                Dim minimumY = Math.Min(witnessLine.A.Y, witnessLine.B.Y)
                Dim maximumY = Math.Max(witnessLine.A.Y, witnessLine.B.Y)
                Dim textClearance = CSng(document.Style.TextGapMm +
                                         witnessLine.Thickness * 0.5)
                Dim dimensionBlockers As New List(Of SectionCoordinateInterval)
                ' Text with no DimensionId, or with the line's own DimensionId, never blocks the
                ' line. The line is cut only where it passes strictly through another dimension's
                ' text box, grown by the gap plus half the line's thickness.
                For Each textPath In document.TextPaths
                    If String.IsNullOrEmpty(textPath.DimensionId) OrElse
                       String.Equals(textPath.DimensionId, witnessLine.DimensionId,
                                     StringComparison.Ordinal) Then
                        Continue For
                    End If

                    Dim glyphBounds = textPath.Bounds
                    glyphBounds.Inflate(textClearance, textClearance)
                    If witnessLine.A.X <= glyphBounds.Left OrElse
                       witnessLine.A.X >= glyphBounds.Right Then
                        Continue For
                    End If

                    Dim overlapMinimum = Math.Max(minimumY, glyphBounds.Top)
                    Dim overlapMaximum = Math.Min(maximumY, glyphBounds.Bottom)
                    If overlapMinimum < overlapMaximum Then
                        dimensionBlockers.Add(
                            New SectionCoordinateInterval(
                                overlapMinimum,
                                overlapMaximum))
                    End If
                Next

                If dimensionBlockers.Count = 0 Then
                    Continue For
                End If

                Dim mergedBlockers As New List(Of SectionCoordinateInterval)
                ' The blocked ranges are sorted and merged. Ranges that only touch are merged too,
                ' so no zero-length piece is left between them.
                For Each blocker In dimensionBlockers.OrderBy(Function(item) item.Minimum).
                        ThenBy(Function(item) item.Maximum)
                    If mergedBlockers.Count = 0 OrElse
                        blocker.Minimum > mergedBlockers(mergedBlockers.Count - 1).Maximum Then
                        mergedBlockers.Add(
                            New SectionCoordinateInterval(
                                blocker.Minimum,
                                blocker.Maximum))
                    Else
                        Dim previous = mergedBlockers(mergedBlockers.Count - 1)
                        mergedBlockers(mergedBlockers.Count - 1) =
                            New SectionCoordinateInterval(
                                previous.Minimum,
                                Math.Max(previous.Maximum, blocker.Maximum))
                    End If
                Next

                ' The free pieces are the parts of the line's range left between the merged
                ' blocks. For example, a line from Y 0 to 20 blocked from 8 to 12 leaves 0–8 and
                ' 12–20. A line that is fully blocked is removed with nothing put back.
                Dim freeIntervals As New List(Of SectionCoordinateInterval)
                Dim currentY = minimumY
                For Each blocker In mergedBlockers
                    If blocker.Minimum > currentY Then
                        freeIntervals.Add(
                            New SectionCoordinateInterval(currentY, blocker.Minimum))
                    End If
                    currentY = Math.Max(currentY, blocker.Maximum)
                Next
                If currentY < maximumY Then
                    freeIntervals.Add(
                        New SectionCoordinateInterval(currentY, maximumY))
                End If

                document.Lines.RemoveAt(lineIndex)
                Dim replacementIntervals As IEnumerable(Of SectionCoordinateInterval) =
                    freeIntervals
                ' When the line runs from a larger Y to a smaller one, the pieces are reversed and
                ' each is drawn from its maximum to its minimum. This keeps the original direction
                ' along the line.
                If witnessLine.A.Y > witnessLine.B.Y Then
                    replacementIntervals = freeIntervals.AsEnumerable().Reverse()
                End If

                Dim insertIndex = lineIndex
                For Each interval In replacementIntervals
                    Dim slotStartY = If(witnessLine.A.Y <= witnessLine.B.Y, interval.Minimum, interval.Maximum)
                    Dim slotEndY = If(witnessLine.A.Y <= witnessLine.B.Y, interval.Maximum, interval.Minimum)
                    If slotStartY <> slotEndY Then
                        document.Lines.Insert(
                            insertIndex,
                            New SheetLine(
                                New PaperPoint2(witnessLine.A.X, slotStartY),
                                New PaperPoint2(witnessLine.A.X, slotEndY),
                                witnessLine.Thickness,
                                witnessLine.IsHidden,
                                witnessLine.DimensionId))
                        insertIndex += 1
                    End If
                Next
            Next
        End Sub

        ''' <summary>
        ''' Returns False when the geometry can't be read as well-formed closed regions. The failing
        ''' cases are open contours, a missing or repeated RawElementId, a part with no contours, a
        ''' short or unclosed contour, a polygon that is invalid or has no area, or a contour with
        ''' no width. On success, it gives the U interval of each solid outer contour.
        ''' </summary>
        Private Shared Function TryGetOuterSectionComponents(
            geometry As ProjectionViewGeometry,
            ByRef components As List(Of SectionComponentInterval)) As Boolean

            components = New List(Of SectionComponentInterval)
            If geometry.HasOpenContours Then Return False

            Dim identities As New HashSet(Of String)(StringComparer.Ordinal)
            Dim factory As New NetTopologySuite.Geometries.GeometryFactory
            Try
                For Each part In geometry.SectionParts
                    If String.IsNullOrEmpty(part.RawElementId) OrElse
                       Not identities.Add(part.RawElementId) Then Return False

                    Dim candidates As New List(Of SectionContourCandidate)
                    If part.Contours.Count = 0 Then Return False
                    ' Every contour of a part is shifted by the part's first point. The polygon
                    ' tests therefore work on small coordinate values, while the U intervals keep
                    ' their original coordinates.
                    Dim origin = part.Contours(0).Points.FirstOrDefault
                    If origin Is Nothing Then Return False
                    For contourIndex = 0 To part.Contours.Count - 1
                        Dim contour = part.Contours(contourIndex)
                        If Not contour.Closed OrElse contour.Points.Count < 3 Then Return False
                        ' The array has one slot more than there are points, because the ring
                        ' closes by repeating its first coordinate as its last.
                        Dim ring = New NetTopologySuite.Geometries.Coordinate(contour.Points.Count) {}
                        For pointIndex = 0 To contour.Points.Count - 1
                            ring(pointIndex) = New NetTopologySuite.Geometries.Coordinate(
                                contour.Points(pointIndex).U - origin.U,
                                contour.Points(pointIndex).V - origin.V)
                        Next
                        ring(ring.Length - 1) = New NetTopologySuite.Geometries.Coordinate(ring(0))
                        Dim polygon = factory.CreatePolygon(factory.CreateLinearRing(ring))
                        If polygon.IsEmpty OrElse Not polygon.IsValid OrElse polygon.Area <= 0.0 Then Return False
                        Dim minimumU = contour.Points.Min(Function(point) point.U)
                        Dim maximumU = contour.Points.Max(Function(point) point.U)
                        If maximumU <= minimumU Then Return False
                        candidates.Add(New SectionContourCandidate(part.RawElementId, contourIndex,
                                                                    minimumU, maximumU, polygon))
                    Next

                    ' Contours of one part must be either nested or apart. Touching boundaries, or
                    ' a partial overlap, makes the whole call fail.
                    For firstIndex = 0 To candidates.Count - 1
                        For secondIndex = firstIndex + 1 To candidates.Count - 1
                            Dim first = candidates(firstIndex).Polygon
                            Dim second = candidates(secondIndex).Polygon
                            If first.Boundary.Intersects(second.Boundary) Then Return False
                            Dim firstContainsSecond = first.Contains(second)
                            Dim secondContainsFirst = second.Contains(first)
                            If Not firstContainsSecond AndAlso
                               Not secondContainsFirst AndAlso
                               Not first.Disjoint(second) Then
                                Return False
                            End If
                        Next
                    Next

                    For Each candidate In candidates
                        Dim contourDepth = candidate
                        ' The count includes the contour itself, since a polygon contains itself.
                        ' An outermost contour counts 1 and is kept, a hole inside it counts 2 and
                        ' is skipped, and an island inside that hole counts 3 and is kept.
                        Dim containingCount =
                            candidates.AsEnumerable().Count(Function(item) item.Polygon.Contains(contourDepth.Polygon))
                        If containingCount Mod 2 = 1 Then
                            components.Add(New SectionComponentInterval(
                                contourDepth.Minimum,
                                contourDepth.Maximum,
                                contourDepth.OwnerId,
                                contourDepth.ContourIndex))
                        End If
                    Next
                Next
            Catch ex As Exception
                ' Any exception from the geometry library is treated as unreadable geometry. The
                ' list is emptied and False is returned.
                components.Clear()
                Return False
            End Try

            Return True
        End Function

        ''' <summary>
        ''' Builds the key as owner id, a colon and the contour index. The index is written with the
        ''' invariant culture, so the key does not depend on the current locale.
        ''' </summary>
        Private Shared Function ComponentKey(component As SectionComponentInterval) As String
            Return component.OwnerId + ":" + component.ContourIndex.ToString(Globalization.CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' The test is strict, so intervals that only share an end point do not overlap. For
        ''' example, [0,5] and [5,8] give False.
        ''' </summary>
        Private Shared Function HorizontalIntervalsOverlap(firstMinimum As Double,
                                                            firstMaximum As Double,
                                                            secondMinimum As Double,
                                                            secondMaximum As Double) As Boolean
            Return firstMinimum < secondMaximum AndAlso firstMaximum > secondMinimum
        End Function

        ''' <summary>
        ''' True when a horizontal segment at height y passes strictly through the box after it is
        ''' grown by gap on every side.
        ''' </summary>
        Private Shared Function HorizontalIntervalCrossesBounds(minimumX As Double,
                                                                maximumX As Double,
                                                                y As Double,
                                                                bounds As RectangleF,
                                                                gap As Double) As Boolean
            Return minimumX < bounds.Right + gap AndAlso
                   maximumX > bounds.Left - gap AndAlso
                   y < bounds.Bottom + gap AndAlso
                   y > bounds.Top - gap
        End Function

    End Class
End Namespace
