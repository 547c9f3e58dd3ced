' Checks a finished sheet document against the active frame and title block, and adds each problem
' to document.Warnings as a deduplicated Russian message rather than throwing.
' ValidateDocumentCore runs its checks in a fixed order: content lines, polygons, analytic curves,
' view rectangles, text glyphs, glyph-to-glyph overlaps, and finally automatic plan captions
' against user annotations. These checks share one set of geometry helpers that build a painted
' line stroke, test polygons against rectangles and compare rectangles with a 0.02 tolerance. The
' class also provides a structural validity gate, a SHA-256 fingerprint of all primitives and
' warnings, an SVG path-count check, and ownership and disposal guards.
Imports System.Globalization
Imports System.IO

Namespace DrawingCore
Partial Public NotInheritable Class ProjectionSheetRenderer
    Implements IDisposable

    ''' <summary>
    ''' The index limits split each primitive list. Only lines in [contentLineStart, contentLineEnd)
    ''' are checked at all. Every polygon and glyph is checked against the frame, but only those
    ''' below contentPolygonEnd or contentGlyphEnd are checked against the title block. Only curves
    ''' below contentCurveEnd are checked.
    ''' </summary>
    Private Sub ValidateDocumentCore(
            document As SheetDocument,
            contentLineStart As Integer,
            contentLineEnd As Integer,
            contentPolygonEnd As Integer,
            contentGlyphEnd As Integer,
            contentCurveEnd As Integer,
            freeTextIds As ISet(Of String),
            normalTopLevelIds As ISet(Of String),
            viewBounds As IEnumerable(Of ViewValidationBounds))
        Dim innerBounds = activeFrameBounds
        ' The frame is shrunk by half the visible line width so that content must clear the
        ' painted half of the frame stroke. For example, a width of 0.5 gives 0.25, so a frame
        ' spanning 10 to 200 becomes 10.25 to 199.75.
        Dim lineInflation = CSng(document.Style.VisibleLineWidthMm * 0.5)
        innerBounds.Inflate(-lineInflation, -lineInflation)
        Dim titleBounds = activeTitleBounds
        ' The title block is grown by the same amount, so a stroke that only touches the painted
        ' outline of the title block still counts as crossing it.
        titleBounds.Inflate(lineInflation, lineInflation)
        ' After the first hit, the flag skips the stroke-polygon test for later lines, because
        ' AddWarning would drop the repeated message anyway.
        Dim lineTitleWarningAdded = False
        For index = contentLineStart To contentLineEnd - 1
            Dim line = document.Lines(index)
            ' Each endpoint is padded by half the line thickness on both axes, a square around the
            ' end, and ContainsPoint adds a 0.02 tolerance.
            If Not ContainsPoint(innerBounds, line.A, line.Thickness * 0.5) OrElse
                    Not ContainsPoint(innerBounds, line.B, line.Thickness * 0.5) Then
                AddWarning(document, "Геометрия или размерные линии выходят за рамку листа.")
            End If
            If Not lineTitleWarningAdded AndAlso LineStrokeIntersectsRectangle(line, titleBounds) Then
                lineTitleWarningAdded = True
                AddWarning(document, "Геометрия или размерные линии пересекают основную надпись.")
            End If
        Next index

        For index = 0 To document.Polygons.Count - 1
            Dim polygon = document.Polygons(index)
            ' Polygons are checked vertex by vertex against the shrunk frame, with no stroke
            ' padding and no tolerance. A vertex exactly on the edge still passes.
            If polygon.Points.Any(Function(point) Not PointInRectangle(point, innerBounds)) Then _
                AddWarning(document, "Стрелки размеров выходят за рамку листа.")
            ' Polygons at or after contentPolygonEnd are exempt from the title-block test.
            If index < contentPolygonEnd AndAlso PolygonIntersectsRectangle(polygon.Points, titleBounds) Then
                AddWarning(document, "Стрелки размеров пересекают основную надпись.")
            End If
        Next index

        For index = 0 To contentCurveEnd - 1
            Dim curve = document.Curves(index)
            ' Null curve entries are skipped, not reported here. DocumentIsStructurallyValid is
            ' the place that rejects them.
            If curve Is Nothing Then Continue For
            ' The result has three outcomes. Intersects and Unresolved each give their own
            ' warning, and any other result adds nothing. The 0.02 passed here is the same
            ' tolerance the rectangle helpers use.
            Select Case SheetCurveOutputGeometry.PaintedStrokeOutsideRectangle(curve, innerBounds, 0.02)
                Case SheetCurveClearanceResult.Intersects
                    AddWarning(document, "Аналитическая геометрия выходит за рамку листа.")
                Case SheetCurveClearanceResult.Unresolved
                    AddWarning(document, "Аналитическую геометрию не удалось достоверно проверить относительно рамки листа.")
            End Select
            Select Case SheetCurveOutputGeometry.PaintedStrokeIntersectsRectangle(curve, titleBounds)
                Case SheetCurveClearanceResult.Intersects
                    AddWarning(document, "Аналитическая геометрия пересекает основную надпись.")
                Case SheetCurveClearanceResult.Unresolved
                    AddWarning(document, "Аналитическую геометрию не удалось достоверно проверить относительно основной надписи.")
            End Select
        Next index

        For Each viewBound In viewBounds
            ' Views are tested against the frame with the 0.02 tolerance of Contains. The
            ' title-block test, however, uses activeTitleBounds without the stroke inflation that
            ' the line checks get.
            If Not Contains(innerBounds, viewBound.Bounds) Then AddWarning(document, $"Вид «{ProjectionName(viewBound.ViewKind)}» выходит за рамку листа.")
            If viewBound.Bounds.IntersectsWith(activeTitleBounds) Then AddWarning(document, $"Вид «{ProjectionName(viewBound.ViewKind)}» пересекает основную надпись.")
        Next viewBound
        ' Views are compared in unordered pairs, so 3 views give 3 tests.
        ' RectangleF.IntersectsWith uses strict comparisons, so views that only share an edge are
        ' not reported.
        Dim contentViewBounds = viewBounds.ToArray()
        For first = 0 To contentViewBounds.Length - 1
            For second As Integer = first + 1 To contentViewBounds.Length - 1
                If contentViewBounds(first).Bounds.IntersectsWith(contentViewBounds(second).Bounds) Then
                    AddWarning(document, $"Виды «{ProjectionName(contentViewBounds(first).ViewKind)}» и «{ProjectionName(contentViewBounds(second).ViewKind)}» перекрываются.")
                End If
            Next second
        Next first

        For index = 0 To document.TextPaths.Count - 1
            Dim glyph = document.TextPaths(index)
            ' A glyph with a paper background is measured by that background rectangle, so the
            ' backing must also fit.
            Dim bounds = If(glyph.HasPaperBackground, glyph.PaperBackgroundBounds, glyph.Bounds)
            If Not Contains(innerBounds, bounds) Then
                ' An out-of-frame glyph is excused only when it has a non-empty AllowedBounds that
                ' fully contains its extent.
                If glyph.AllowedBounds.IsEmpty OrElse Not Contains(glyph.AllowedBounds, bounds) Then
                    AddWarning(document, $"Текст «{glyph.Text}» выходит за рамку листа.")
                End If
            End If
            ' This check is separate from the frame check, so a glyph outside both its cell and
            ' the frame gets two warnings.
            If Not glyph.AllowedBounds.IsEmpty AndAlso Not Contains(glyph.AllowedBounds, bounds) Then
                AddWarning(document, $"Текст основной надписи «{glyph.Text}» не помещается в ячейку.")
            End If
            If index < contentGlyphEnd Then
                ' Only content glyphs without AllowedBounds are tested against the title block.
                ' The message says "text" for free-text ids or missing ids, and "dimension" for
                ' any other non-empty DimensionId.
                If glyph.AllowedBounds.IsEmpty AndAlso bounds.IntersectsWith(titleBounds) Then
                    If freeTextIds.Contains(glyph.DimensionId) Then
                        AddWarning(document, $"Текст «{glyph.Text}» пересекает основную надпись.")
                    ElseIf Not String.IsNullOrEmpty(glyph.DimensionId) Then
                        AddWarning(document, $"Размер «{glyph.Text}» пересекает основную надпись.")
                    Else
                        AddWarning(document, $"Текст «{glyph.Text}» пересекает основную надпись.")
                    End If
                End If
            End If
            ' Dimension or annotation glyphs that are not free text must stay off every view,
            ' except in views where the (view id, glyph id) pair is listed in normalTopLevelIds.
            ' Here the raw glyph Bounds is used, not the paper background.
            If Not String.IsNullOrEmpty(glyph.DimensionId) OrElse glyph.IsAnnotation Then
                If Not freeTextIds.Contains(glyph.DimensionId) Then
                    For Each viewBound In contentViewBounds
                        If normalTopLevelIds.Contains(TopLevelAnnotationKey(viewBound.ViewId, glyph.DimensionId)) Then Continue For
                        ' A bearing or grillage axis label is drawn on its axis, and a pile chain among the piles, inside the plan.
                        If viewBound.ViewKind = ProjectionKind.Top AndAlso (If(glyph.DimensionId, "").StartsWith("pile-axis-label:", StringComparison.Ordinal) OrElse
                                IsPileDimensionInk(glyph.DimensionId)) Then Continue For
                        If glyph.Bounds.IntersectsWith(viewBound.Bounds) Then
                            AddWarning(document, $"Текст «{glyph.Text}» перекрывает вид «{ProjectionName(viewBound.ViewKind)}».")
                            ' Only the first overlapping view is reported for each glyph.
                            Exit For
                        End If
                    Next viewBound
                End If
            End If
        Next index

        For first = 0 To document.TextPaths.Count - 1
            ' Only annotation or dimension glyphs take part in the pairwise overlap test, and raw
            ' Bounds are compared. Plain text that has neither an annotation flag nor a
            ' DimensionId is ignored.
            If Not IsCollisionCheckedGlyph(document.TextPaths(first)) Then Continue For
            For second As Integer = first + 1 To document.TextPaths.Count - 1
                If Not IsCollisionCheckedGlyph(document.TextPaths(second)) Then Continue For
                If document.TextPaths(first).Bounds.IntersectsWith(document.TextPaths(second).Bounds) Then _
                    AddWarning(document, $"Надписи «{document.TextPaths(first).Text}» и «{document.TextPaths(second).Text}» перекрываются.")
            Next second
        Next first

        ' Captions are padded by TextGapMm. They are then tested against the lines and polygons of
        ' user annotations anywhere in the document, the ink that caption placement always avoids
        ' (IsPlanCaptionInkObstacle); their own dimension lines sit one TextGapMm away.
        For index = 0 To contentGlyphEnd - 1
            Dim glyph = document.TextPaths(index)
            ' Only content glyphs whose DimensionId carries one of the automatic caption prefixes
            ' are checked here.
            If Not IsAutomaticPlanCaptionId(glyph.DimensionId) Then Continue For
            Dim captionBounds = glyph.Bounds
            ' Inflate pads every side by TextGapMm. For example, a gap of 1 turns a 20×5 box into
            ' 22×7, centred on the original box.
            captionBounds.Inflate(CSng(document.Style.TextGapMm), CSng(document.Style.TextGapMm))
            ' Every line and polygon in the document is scanned, not just the content range, but
            ' only those whose DimensionId passes IsUserAnnotationId.
            If document.Lines.Any(Function(line) IsUserAnnotationId(line.DimensionId) AndAlso LineStrokeIntersectsRectangle(line, captionBounds)) OrElse
                    document.Polygons.Any(Function(polygon) IsUserAnnotationId(polygon.DimensionId) AndAlso PolygonIntersectsRectangle(polygon.Points, captionBounds)) Then
                AddWarning(document, $"Автоматическая подпись «{glyph.Text}» пересекает пользовательскую аннотацию.")
            End If
        Next index
    End Sub

    ''' <summary>
    ''' The NUL separator keeps pairs distinct, so ("a","bc") and ("ab","c") give different keys. A
    ''' Nothing id is treated as empty.
    ''' </summary>
    Private Shared Function TopLevelAnnotationKey(viewId As String, annotationId As String) As String
        Return If(viewId, String.Empty) & Chr(0) & If(annotationId, String.Empty)
    End Function

    ''' <summary>
    ''' A line that is zero-length or has no positive thickness has no painted polygon, so it never
    ''' counts as intersecting.
    ''' </summary>
    Private Shared Function LineStrokeIntersectsRectangle(
            line As SheetLine,
            bounds As RectangleF) As Boolean
        Dim polygon = PaintedLinePolygon(line)
        Return polygon IsNot Nothing AndAlso PolygonIntersectsRectangle(polygon, bounds)
    End Function

    ''' <summary>
    ''' Builds the stroke as a rectangle along the segment, offset by half the thickness along the
    ''' unit normal, with no end caps. For example, A(0,0), B(10,0) with thickness 0.5 gives normal
    ''' (0,0.25) and corners (0,0.25), (10,0.25), (10,-0.25), (0,-0.25).
    ''' </summary>
    Private Shared Function PaintedLinePolygon(line As SheetLine) As PaperPoint2()
        Dim deltaX = line.B.X - line.A.X
        Dim deltaY = line.B.Y - line.A.Y
        Dim length = Math.Sqrt(deltaX * deltaX + deltaY * deltaY)
        If length <= 1.0E-9R OrElse line.Thickness <= 0.0R Then Return Nothing
        Dim normalHalf = line.Thickness * 0.5R
        Dim normalX = -deltaY * normalHalf / length
        Dim normalY = deltaX * normalHalf / length
        Return {
            New PaperPoint2(line.A.X + normalX, line.A.Y + normalY),
            New PaperPoint2(line.B.X + normalX, line.B.Y + normalY),
            New PaperPoint2(line.B.X - normalX, line.B.Y - normalY),
            New PaperPoint2(line.A.X - normalX, line.A.Y - normalY)}
    End Function

    ''' <summary>
    ''' The tests run from cheapest to most complete: reject bad input, reject on extents, accept if
    ''' any vertex lies in the rectangle, accept if any rectangle corner lies in the polygon, and
    ''' finally test every edge pair. Boundary contact counts as intersecting.
    ''' </summary>
    Private Shared Function PolygonIntersectsRectangle(
            points As PaperPoint2(),
            bounds As RectangleF) As Boolean
        If points Is Nothing OrElse points.Length < 3 OrElse bounds.IsEmpty Then Return False
        ' If the extents of the polygon lie entirely on one side of the rectangle, the shapes
        ' cannot meet.
        If points.Max(Function(point) point.X) < bounds.Left OrElse
                points.Min(Function(point) point.X) > bounds.Right OrElse
                points.Max(Function(point) point.Y) < bounds.Top OrElse
                points.Min(Function(point) point.Y) > bounds.Bottom Then Return False
        If points.Any(Function(point) PointInRectangle(point, bounds)) Then Return True
        Dim rectangle = {
            New PaperPoint2(bounds.Left, bounds.Top),
            New PaperPoint2(bounds.Right, bounds.Top),
            New PaperPoint2(bounds.Right, bounds.Bottom),
            New PaperPoint2(bounds.Left, bounds.Bottom)}
        ' This catches a rectangle lying wholly inside the polygon with no polygon vertex inside
        ' the rectangle.
        If rectangle.Any(Function(point) PointInPolygon(point, points)) Then Return True
        ' This catches shapes that cross without either holding a vertex of the other, such as a
        ' thin bar laid across a rectangle.
        For pointIndex = 0 To points.Length - 1
            Dim nextPointIndex = (pointIndex + 1) Mod points.Length
            For rectangleIndex = 0 To rectangle.Length - 1
                Dim nextRectangleIndex = (rectangleIndex + 1) Mod rectangle.Length
                If SegmentsIntersect(
                        points(pointIndex), points(nextPointIndex),
                        rectangle(rectangleIndex), rectangle(nextRectangleIndex)) Then Return True
            Next rectangleIndex
        Next pointIndex
        Return False
    End Function

    Private Shared Function PointInRectangle(
            point As PaperPoint2,
            bounds As RectangleF) As Boolean
        Return point.X >= bounds.Left AndAlso point.X <= bounds.Right AndAlso
            point.Y >= bounds.Top AndAlso point.Y <= bounds.Bottom
    End Function

    ''' <summary>
    ''' Even-odd ray casting toward +X: each edge that straddles the point's Y and lies to the right
    ''' flips the result. The short-circuit AndAlso prevents division by zero, since the division
    ''' only runs when the two Y values differ. Points exactly on an edge may fall either way.
    ''' </summary>
    Private Shared Function PointInPolygon(
            point As PaperPoint2,
            polygon As PaperPoint2()) As Boolean
        Dim inside = False
        Dim previous = polygon.Length - 1
        For current = 0 To polygon.Length - 1
            Dim currentPoint = polygon(current)
            Dim previousPoint = polygon(previous)
            If (currentPoint.Y > point.Y) <> (previousPoint.Y > point.Y) AndAlso
                    point.X < (previousPoint.X - currentPoint.X) * (point.Y - currentPoint.Y) / (previousPoint.Y - currentPoint.Y) + currentPoint.X Then
                inside = Not inside
            End If
            previous = current
        Next current
        Return inside
    End Function

    ''' <summary>
    ''' A proper crossing needs strictly opposite sides beyond 1e-9 for both segments. Otherwise the
    ''' segments still touch if some endpoint is collinear with the other segment within 1e-9 and
    ''' lies inside that segment's box.
    ''' </summary>
    Private Shared Function SegmentsIntersect(
            firstStart As PaperPoint2,
            firstEnd As PaperPoint2,
            secondStart As PaperPoint2,
            secondEnd As PaperPoint2) As Boolean
        Dim firstStartSide = CrossProduct(firstStart, firstEnd, secondStart)
        Dim firstEndSide = CrossProduct(firstStart, firstEnd, secondEnd)
        Dim secondStartSide = CrossProduct(secondStart, secondEnd, firstStart)
        Dim secondEndSide = CrossProduct(secondStart, secondEnd, firstEnd)
        If ((firstStartSide > 0.000000001R AndAlso firstEndSide < -0.000000001R) OrElse
                (firstStartSide < -0.000000001R AndAlso firstEndSide > 0.000000001R)) AndAlso
                ((secondStartSide > 0.000000001R AndAlso secondEndSide < -0.000000001R) OrElse
                 (secondStartSide < -0.000000001R AndAlso secondEndSide > 0.000000001R)) Then Return True
        Return (Math.Abs(firstStartSide) <= 0.000000001R AndAlso
                PointOnSegment(secondStart, firstStart, firstEnd, 0.000000001R)) OrElse
            (Math.Abs(firstEndSide) <= 0.000000001R AndAlso
             PointOnSegment(secondEnd, firstStart, firstEnd, 0.000000001R)) OrElse
            (Math.Abs(secondStartSide) <= 0.000000001R AndAlso
             PointOnSegment(firstStart, secondStart, secondEnd, 0.000000001R)) OrElse
            (Math.Abs(secondEndSide) <= 0.000000001R AndAlso
             PointOnSegment(firstEnd, secondStart, secondEnd, 0.000000001R))
    End Function

    Private Shared Function CrossProduct(
            a As PaperPoint2,
            b As PaperPoint2,
            point As PaperPoint2) As Double
        ' Returns twice the signed area of the triangle a, b, point. The sign tells which side of
        ' the line through a and b the point lies on, and zero means collinear.
        Return (b.X - a.X) * (point.Y - a.Y) - (b.Y - a.Y) * (point.X - a.X)
    End Function

    ''' <summary>
    ''' Only a bounding-box test, so it is meaningful only after collinearity has been established,
    ''' as SegmentsIntersect does.
    ''' </summary>
    Private Shared Function PointOnSegment(
            point As PaperPoint2,
            a As PaperPoint2,
            b As PaperPoint2,
            tolerance As Double) As Boolean
        Return point.X >= Math.Min(a.X, b.X) - tolerance AndAlso
            point.X <= Math.Max(a.X, b.X) + tolerance AndAlso
            point.Y >= Math.Min(a.Y, b.Y) - tolerance AndAlso
            point.Y <= Math.Max(a.Y, b.Y) + tolerance
    End Function

    Private Shared Function IsCollisionCheckedGlyph(
            glyph As SheetGlyphPath) As Boolean
        Return glyph.IsAnnotation OrElse Not String.IsNullOrEmpty(glyph.DimensionId)
    End Function

    ''' <summary>
    ''' Ordinal prefix matching on the four caption families. A null or empty id is never a caption.
    ''' </summary>
    Private Shared Function IsAutomaticPlanCaptionId(value As String) As Boolean
        Return Not String.IsNullOrEmpty(value) AndAlso
            (value.StartsWith("span:", StringComparison.Ordinal) OrElse
             value.StartsWith("axis-length:", StringComparison.Ordinal) OrElse
             value.StartsWith("support-axis:", StringComparison.Ordinal) OrElse
             value.StartsWith("support-level:", StringComparison.Ordinal))
    End Function

    ''' <summary>
    ''' Kinds without a Russian name fall back to the enum member name.
    ''' </summary>
    Private Shared Function ProjectionName(kind As ProjectionKind) As String
        Select Case kind
            Case ProjectionKind.Front : Return "Главный вид"
            Case ProjectionKind.Top : Return "Вид сверху"
            Case ProjectionKind.Left : Return "Вид слева"
            Case Else : Return kind.ToString()
        End Select
    End Function

    ''' <summary>
    ''' Any failure returns False instead of throwing. The catch-all also turns exceptions raised
    ''' while reading members, such as PathData, into False.
    ''' </summary>
    Friend Shared Function DocumentIsStructurallyValid(
            document As SheetDocument) As Boolean
        If document Is Nothing OrElse document.Style Is Nothing OrElse document.TitleFields Is Nothing Then Return False
        Try
            For Each line In document.Lines
                ' Line thickness must be finite and strictly positive, and every coordinate
                ' finite.
                If line Is Nothing OrElse
                        line.A Is Nothing OrElse
                        line.B Is Nothing OrElse
                        Not Finite(line.A.X) OrElse
                        Not Finite(line.A.Y) OrElse
                        Not Finite(line.B.X) OrElse
                        Not Finite(line.B.Y) OrElse
                        Not Finite(line.Thickness) OrElse
                        line.Thickness <= 0.0R Then Return False
            Next line
            For Each curve In document.Curves
                If curve Is Nothing OrElse Not curve.IsStructurallyValid() Then Return False
            Next curve
            For Each polygon In document.Polygons
                ' Polygons need at least three non-null points with finite coordinates, which
                ' matches the minimum PolygonIntersectsRectangle accepts.
                If polygon Is Nothing OrElse
                        polygon.Points Is Nothing OrElse
                        polygon.Points.Length < 3 OrElse
                        polygon.Points.Any(Function(point) point Is Nothing OrElse Not Finite(point.X) OrElse Not Finite(point.Y)) Then Return False
            Next polygon
            For Each glyph In document.TextPaths
                ' A glyph needs a non-null path and text, and the path needs at least one point.
                If glyph Is Nothing OrElse glyph.Path Is Nothing OrElse glyph.Text Is Nothing OrElse glyph.Path.PointCount = 0 Then Return False
                If glyph.Path.PathData.Points.Any(Function(point) Not Finite(point.X) OrElse Not Finite(point.Y)) Then Return False
                If Not glyph.PaperBackgroundIsValidForCurrentPath() Then Return False
            Next glyph
            Return True
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Serialises style, lines, curves, polygons, glyphs and warnings into one text block in list
    ''' order, then hashes it, so reordering primitives or adding a warning changes the result. The
    ''' document should already pass DocumentIsStructurallyValid, because members are read without
    ''' null checks.
    ''' </summary>
    Friend Shared Function PrimitiveFingerprint(
            document As SheetDocument) As String
        Dim builder As New System.Text.StringBuilder()
        builder.Append(document.Style.Name).Append("|").Append(document.Style.FontKey).AppendLine()
        For Each line In document.Lines
            builder.Append("l|").Append(Number(line.A.X)).Append("|").Append(Number(line.A.Y)).Append("|").Append(Number(line.B.X)).Append("|").Append(Number(line.B.Y)).Append("|").Append(Number(line.Thickness)).Append("|").Append(line.IsHidden)
            ' The optional colour is written as six uppercase hex digits. Its presence also
            ' changes the line's text compared with a line that has no colour.
            If line.StrokeRgb.HasValue Then builder.Append("|rgb|").Append(line.StrokeRgb.Value.ToString("X6", CultureInfo.InvariantCulture))
            builder.AppendLine()
        Next line
        ' The curve header is written only when curves exist, so documents without curves have no
        ' curve section.
        If document.Curves.Count > 0 Then
            builder.Append("curves|").Append(document.Curves.Count.ToString(CultureInfo.InvariantCulture)).AppendLine()
            For index = 0 To document.Curves.Count - 1
                document.Curves(index).AppendFingerprint(builder, index)
            Next index
        End If
        For Each polygon In document.Polygons
            builder.Append("p")
            For Each point In polygon.Points
                builder.Append("|").Append(Number(point.X)).Append("|").Append(Number(point.Y))
            Next point
            If Not String.IsNullOrEmpty(polygon.DimensionId) Then builder.Append("|").Append(polygon.DimensionId)
            builder.AppendLine()
        Next polygon
        For Each glyph In document.TextPaths
            builder.Append("t|").Append(glyph.Text).Append("|").Append(glyph.DimensionId).AppendLine()
            Dim data = glyph.Path.PathData
            For index = 0 To data.Points.Length - 1
                ' Each path point is written with its raw point-type byte, so the same outline
                ' drawn with different segment types fingerprints differently.
                builder.Append(data.Types(index)).Append("|").Append(Number(data.Points(index).X)).Append("|").Append(Number(data.Points(index).Y)).AppendLine()
            Next index
            If glyph.HasPaperBackground Then
                builder.Append("paper-background|").Append(Number(glyph.PaperBackgroundBounds.Left)).Append("|").Append(Number(glyph.PaperBackgroundBounds.Top)).Append("|").Append(Number(glyph.PaperBackgroundBounds.Right)).Append("|").Append(Number(glyph.PaperBackgroundBounds.Bottom)).AppendLine()
            End If
        Next glyph
        For Each warning In document.Warnings
            builder.Append("w|").Append(warning).AppendLine()
        Next warning
        Using sha = System.Security.Cryptography.SHA256.Create()
            Dim bytes = System.Text.Encoding.UTF8.GetBytes(builder.ToString())
            ' BitConverter yields dash-separated uppercase pairs. Stripping the dashes and
            ' lowercasing gives 64 lowercase hex characters.
            Return BitConverter.ToString(sha.ComputeHash(bytes)).Replace("-", String.Empty).ToLowerInvariant()
        End Using
    End Function

    Private Shared Sub ValidateSvg(
            path As String,
            document As SheetDocument)
        ' The file is loaded from disk and must have an svg root element, matched by local name
        ' regardless of namespace.
        Dim source = XDocument.Load(path, LoadOptions.None)
        If source.Root Is Nothing OrElse Not String.Equals(source.Root.Name.LocalName, "svg", StringComparison.Ordinal) Then
            Throw New InvalidDataException("Проверка SVG не пройдена.")
        End If
        Dim pathCount = source.Descendants().Count(Function(item) item.Name.LocalName = "path")
        ' Expects one path element per line, curve, polygon and glyph, plus one more for each
        ' paper background. For example, 10 lines, 2 curves, 3 polygons and 4 glyphs with 1
        ' background give 20.
        Dim vectorPrimitiveCount = document.Lines.Count +
                                   document.Curves.Count +
                                   document.Polygons.Count +
                                   document.TextPaths.Count +
                                   document.TextPaths.Where(Function(glyph) glyph.HasPaperBackground).Count()
        If pathCount <> vectorPrimitiveCount Then Throw New InvalidDataException("SVG содержит неполный набор векторных примитивов.")
    End Sub

    Private Shared Function ContainsPoint(
            bounds As RectangleF,
            point As PaperPoint2,
            inflation As Double) As Boolean
        ' The inflation is applied on each axis and the edge gets 0.02 of slack. For example, Left
        ' 10, X 10.2 and inflation 0.25 give 9.95, which is below 9.98, so the point fails.
        Return point.X - inflation >= bounds.Left - 0.02R AndAlso
            point.X + inflation <= bounds.Right + 0.02R AndAlso
            point.Y - inflation >= bounds.Top - 0.02R AndAlso
            point.Y + inflation <= bounds.Bottom + 0.02R
    End Function

    Private Shared Function Contains(outer As RectangleF, inner As RectangleF) As Boolean
        ' Rectangle containment with the same 0.02 slack on every edge.
        Return inner.Left >= outer.Left - 0.02F AndAlso inner.Right <= outer.Right + 0.02F AndAlso
            inner.Top >= outer.Top - 0.02F AndAlso inner.Bottom <= outer.Bottom + 0.02F
    End Function

    Private Shared Sub AddWarning(
            document As SheetDocument,
            message As String)
        ' Messages are deduplicated by exact text, so repeated hits of one check add a single
        ' entry. Messages that embed glyph text or view names stay distinct.
        If Not document.Warnings.Contains(message) Then document.Warnings.Add(message)
    End Sub

    Private Shared Function Millimetres(valueMetres As Double) As String
        ' Converts metres to whole millimetres with invariant formatting, for example 1.2 gives
        ' "1200". Math.Round uses banker's rounding on exact midpoints.
        Return Math.Round(valueMetres * 1000.0R).ToString("0", CultureInfo.InvariantCulture)
    End Function

    Private Shared Function ScaleLabel(value As Double) As String
        ' Keeps up to three decimals and drops trailing zeros: 1.0 gives "1", 0.5 gives "0.5" and
        ' 0.12345 gives "0.123".
        Return value.ToString("0.###", CultureInfo.InvariantCulture)
    End Function

    Private Shared Function Number(value As Double) As String
        ' Negative zero compares equal to zero, so this assignment replaces -0 with +0, keeping
        ' the fingerprint from printing "-0" for an equal value.
        If value = 0.0R Then value = 0.0R
        ' The "R" format writes a round-trippable string with invariant culture, so the same
        ' double always yields the same text.
        Return value.ToString("R", CultureInfo.InvariantCulture)
    End Function

    Private Shared Function Finite(value As Double) As Boolean
        ' Rejects NaN and both infinities.
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

    ''' <summary>
    ''' A result is accepted only if it is non-null, created by this same renderer instance and not
    ''' yet disposed, checked in that order.
    ''' </summary>
    Private Sub ValidateOwnedResult(result As ProjectionSheetBuildResult)
        If result Is Nothing Then Throw New ArgumentNullException(NameOf(result))
        If Not ReferenceEquals(result.OwnerForValidation, Me) Then _
            Throw New ArgumentException("Результат создан другим экземпляром renderer-а.", NameOf(result))
        If result.IsDisposed Then Throw New ObjectDisposedException(NameOf(ProjectionSheetBuildResult))
    End Sub

    Private Sub ThrowIfDisposed()
        If disposedValue Then Throw New ObjectDisposedException(NameOf(ProjectionSheetRenderer))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Repeat calls return at once. The flag is set before cleanup, so later ThrowIfDisposed
        ' calls fail even if a cleanup step throws.
        If disposedValue Then Return
        disposedValue = True
        projectionPresentation = Nothing
        projectionCache.Clear()
        paperRenderer.Dispose()
    End Sub
End Class
End Namespace
