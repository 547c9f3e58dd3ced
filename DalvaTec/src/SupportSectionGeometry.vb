' Builds 2D section line sets for support elements by cutting them with planes of constant local
' Y. Build serves both a front view and a side view. The front view spreads the cut over a layout
' of station strips, and the side view uses a single station. Each element's geometry comes from
' either an analytic circle or triangles moved into frame-local coordinates, with X and Y rotated
' for the side view. The geometry is sliced once per distinct offset, and each resulting edge is
' clipped to its strip. The pieces are then merged per element into maximal collinear runs.
' Results are memoized in a shared, locked dictionary, and failures come back as an empty result
' carrying the message. BuildEndReferences reuses Transform, slicing and merging to collect
' rigel/nozzle/grillage cuts for each rack offset.
Imports System.Globalization

Friend NotInheritable Class SupportSectionGeometry

    ''' <summary>
    ''' Cap on output lines; Build checks it before each append, BuildEndReferences after each
    ''' append.
    ''' </summary>
    Private Const MaximumSegments As Integer = 200000
    ''' <summary>
    ''' Shared by all callers and threads, so every access goes through SyncLock; it is emptied
    ''' wholesale once it reaches 32 entries.
    ''' </summary>
    Private Shared ReadOnly cache As New Dictionary(Of String, SupportSectionResult)(StringComparer.Ordinal)

    ''' <summary>
    ''' maximumTrianglePlaneVisits bounds the sum, over every distinct element/offset slice, of the
    ''' element's triangle count (an analytic circle costs 1).
    ''' </summary>
    Friend Shared Function BuildFront(source As SupportFrontSourceSnapshot, frame As DrawingCore.SourceFrame, layout As SupportSectionLayout, Optional maximumTrianglePlaneVisits As Long = 2000000) As SupportSectionResult
        Return Build(source, frame, layout, Nothing, maximumTrianglePlaneVisits)
    End Function

    ''' <summary>
    ''' Uses one strip per element at stationM, spanning the element's X range plus 1 on each side,
    ''' so clipping never trims it.
    ''' </summary>
    Friend Shared Function BuildSide(source As SupportFrontSourceSnapshot, frame As DrawingCore.SourceFrame, stationM As Double) As SupportSectionResult
        Return Build(source, frame, Nothing, stationM, 2000000)
    End Function

    Private Shared Function Build(source As SupportFrontSourceSnapshot, frame As DrawingCore.SourceFrame, layout As SupportSectionLayout, sideStation As Double?, budget As Long) As SupportSectionResult
        Try
            If source Is Nothing OrElse Not source.IsReady Then Throw New ArgumentException(If(source Is Nothing, "Нет геометрии опоры.", source.FailureMessage))
            If frame Is Nothing OrElse (layout Is Nothing AndAlso Not sideStation.HasValue) Then Throw New ArgumentException("Не задано положение сечения.")
            If sideStation.HasValue AndAlso Not SupportRackLayoutCalculator.Finite(sideStation.Value) Then Throw New ArgumentException("Станция сечения должна быть конечной.")
            ' Exactly one of layout and sideStation is used; If evaluates only the chosen branch,
            ' so layout may be Nothing for a side cut. Every strip's bounds and offset enter the
            ' key as round-trip text, so any numeric change misses the cache.
            Dim cacheKey() As String = {source.Revision, "|", FrameKey(frame), "|", budget.ToString(CultureInfo.InvariantCulture), "|", If(sideStation.HasValue, "side:" & ExactText(sideStation.Value), String.Join(";", layout.Strips.Select(Function(s) ExactText(s.MinimumStationM) & "," & ExactText(s.MaximumStationM) & "," & ExactText(s.OffsetM))))}
            Dim key = String.Concat(cacheKey)
            ' The lock covers only lookup and store; two threads may compute the same key at once,
            ' and the later store wins. Cached results are returned as the same instance to every
            ' caller.
            SyncLock cache
                Dim cached As SupportSectionResult = Nothing
                If cache.TryGetValue(key, cached) Then Return cached
            End SyncLock
            Dim segments As New List(Of SupportSectionSegment)()
            Dim used As Long = 0
            For Each supportElement In source.Capture.Elements
                Dim metadata As SupportFrontElementMetadata = Nothing
                If Not source.Metadata.TryGetValue(supportElement.Reference.RawElementId, metadata) Then Continue For
                ' When the analytic circle parameters exist, triangles are not transformed at all
                ' and the circle drives the bounds and the cut.
                Dim circle = ReadAnalyticCircle(supportElement, frame, sideStation.HasValue)
                Dim triangles As List(Of Double()) = If(circle Is Nothing, Transform(supportElement, frame, sideStation.HasValue), New List(Of Double())())
                If circle Is Nothing AndAlso triangles.Count = 0 Then Continue For
                ' Each triangle array holds X at indices 0, 3, 6 and Y at 1, 4, 7; the circle's
                ' box is its center ± radius.
                Dim minimumX As Double = If(circle Is Nothing, triangles.Min(Function(t) Math.Min(t(0), Math.Min(t(3), t(6)))), circle.Center.X - circle.Radius)
                Dim maximumX As Double = If(circle Is Nothing, triangles.Max(Function(t) Math.Max(t(0), Math.Max(t(3), t(6)))), circle.Center.X + circle.Radius)
                Dim minimumY As Double = If(circle Is Nothing, triangles.Min(Function(t) Math.Min(t(1), Math.Min(t(4), t(7)))), circle.Center.Y - circle.Radius)
                Dim maximumY As Double = If(circle Is Nothing, triangles.Max(Function(t) Math.Max(t(1), Math.Max(t(4), t(7)))), circle.Center.Y + circle.Radius)
                ' For the front view, strips must be ordered by station: a binary search finds the
                ' first strip whose maximum reaches minimumX, and TakeWhile stops at the first
                ' strip starting past maximumX.
                Dim stripItems As IEnumerable(Of SupportSectionStrip) = If(sideStation.HasValue, {New SupportSectionStrip(minimumX - 1, maximumX + 1, sideStation.Value)}, layout.Strips.Skip(FirstOverlappingStrip(layout.Strips, minimumX)).TakeWhile(Function(s) s.MinimumStationM <= maximumX + 0.000001).ToArray())
                ' Strips sharing an offset reuse one slice, so the budget is charged once per
                ' distinct offset per element.
                Dim stripCache As New Dictionary(Of Double, List(Of BridgeSectionSegment))()
                Dim supportEdges As New List(Of BridgeSectionSegment)()
                For Each strip In stripItems
                    If strip.OffsetM < minimumY - 0.000001 OrElse strip.OffsetM > maximumY + 0.000001 Then Continue For
                    Dim edges As List(Of BridgeSectionSegment) = Nothing
                    If Not stripCache.TryGetValue(strip.OffsetM, edges) Then
                        Dim cost = If(circle Is Nothing, triangles.Count, 1)
                        ' Example: budget 2,000,000 and an element with 800,000 triangles cut at
                        ' three offsets. The third slice finds used = 1,600,000, and 800,000 >
                        ' 400,000, so it throws. The catch below turns this into a failed result
                        ' naming the element.
                        If budget < 0 OrElse cost > budget - used Then Throw New InvalidOperationException("Превышен предел обработки сечения элемента «" & metadata.BindingId & "».")
                        used += cost
                        edges = If(circle Is Nothing, ContourEdges(SupportDrawingGeometry.Slice(triangles, strip.OffsetM), metadata.BindingId), CircleEdges(circle, strip.OffsetM, metadata.BindingId))
                        stripCache.Add(strip.OffsetM, edges)
                    End If
                    For Each edge In edges
                        ' Edges are shifted into strip-local X so clipping works on ±halfWidth.
                        ' For a strip 10..14, center is 12 and halfWidth is 2, and an edge at X =
                        ' 14.0000005 becomes 2.0000005, snapped to 2.
                        Dim centerX = (strip.MinimumStationM + strip.MaximumStationM) / 2.0
                        Dim halfWidth = (strip.MaximumStationM - strip.MinimumStationM) / 2.0
                        Dim local = BridgeSectionGeometry.ClipToWidth(New BridgeSectionSegment(SnapBoundary(edge.StartX - centerX, halfWidth), edge.StartY, SnapBoundary(edge.EndX - centerX, halfWidth), edge.EndY, edge.SourceKey), halfWidth)
                        ' Nothing means the edge lies wholly outside the strip.
                        If local Is Nothing Then Continue For
                        local.StartX += centerX
                        local.EndX += centerX
                        ' Drops pieces whose Manhattan length is under 1e-7, which clipping can
                        ' leave at strip borders.
                        If Math.Abs(local.StartX - local.EndX) + Math.Abs(local.StartY - local.EndY) < 0.0000001 Then Continue For
                        ' The count includes this element's pending edges as well as segments
                        ' already emitted.
                        If supportEdges.Count + segments.Count >= MaximumSegments Then Throw New InvalidOperationException("Сечение содержит слишком много линий.")
                        supportEdges.Add(local)
                    Next
                Next
                ' Merging is per element, so collinear pieces from adjacent strips or triangles
                ' fuse, but lines of different elements stay apart and keep their own metadata.
                For Each edge In MergeEdges(supportEdges)
                    segments.Add(New SupportSectionSegment(edge.StartX, edge.StartY, edge.EndX, edge.EndY, metadata))
                Next
            Next
            ' An empty message marks success.
            Dim result As New SupportSectionResult(segments, "")
            SyncLock cache
                If cache.Count >= 32 Then cache.Clear()
                cache(key) = result
            End SyncLock
            Return result
        Catch ex As Exception
            Return New SupportSectionResult(Array.Empty(Of SupportSectionSegment)(), ex.Message)
        End Try
    End Function

    ''' <summary>
    ''' Describes a vertical round post: Center.Z is the bottom, and the top lies Height above it,
    ''' as CircleEdges uses them.
    ''' </summary>
    Friend NotInheritable Class AnalyticCircle
        Friend ReadOnly Center As DrawingCore.ModelPoint3
        Friend ReadOnly Radius As Double
        Friend ReadOnly Height As Double

        Friend Sub New(centerValue As DrawingCore.ModelPoint3, radiusValue As Double, heightValue As Double)
            Center = centerValue
            Radius = radiusValue
            Height = heightValue
        End Sub
    End Class

    ''' <summary>
    ''' Returns Nothing when the version parameter is absent so callers fall back to triangles. It
    ''' throws on an unknown version, on any missing or non-finite value, and on a radius or height
    ''' that is not positive.
    ''' </summary>
    Friend Shared Function ReadAnalyticCircle(element As DrawingCore.SourceElementSnapshot, frame As DrawingCore.SourceFrame, Optional side As Boolean = False) As AnalyticCircle
        Dim version As Double
        If Not element.TypedParameters.TryGetValue("support.section.circle.v1", version) Then Return Nothing
        If version <> 1 Then Throw New InvalidOperationException("Неизвестная версия аналитического сечения круглой стойки.")
        Dim values(4) As Double
        Dim names() As String = {"cx", "cy", "cz", "radius", "height"}
        For index = 0 To names.Length - 1
            If Not element.TypedParameters.TryGetValue("support.section.circle." & names(index), values(index)) OrElse Not SupportRackLayoutCalculator.Finite(values(index)) Then Throw New InvalidOperationException("Неполные параметры аналитического сечения круглой стойки: " & names(index))
        Next
        If values(3) <= 0 OrElse values(4) <= 0 Then Throw New InvalidOperationException("Радиус и высота круглой стойки должны быть положительными.")
        Dim local = frame.ToLocal(New DrawingCore.ModelPoint3(values(0), values(1), values(2)))
        ' The side mapping (x, y) → (−y, x) matches Transform, so circles and triangles agree in
        ' side views.
        Return New AnalyticCircle(If(side, New DrawingCore.ModelPoint3(-local.Y, local.X, local.Z), local), values(3), values(4))
    End Function

    ''' <summary>
    ''' Cutting a vertical cylinder at Y = offset gives a rectangle 2·dx wide and Height tall.
    ''' Example: radius 0.5 with center Y 0 at offset 0.3 gives dx = √(0.2·0.8) = 0.4.
    ''' </summary>
    Private Shared Function CircleEdges(circle As AnalyticCircle, offset As Double, id As String) As List(Of BridgeSectionSegment)
        Dim result As New List(Of BridgeSectionSegment)()
        Dim dy = Math.Abs(circle.Center.Y - offset)
        ' Точная касательная линия на границе обрезки не должна исчезать из-за
        ' накопленного ошибкой погрешности радиуса.
        If Math.Abs(dy - circle.Radius) <= 0.000000001 Then dy = circle.Radius
        ' The plane misses the cylinder, so there are no edges.
        If dy > circle.Radius Then Return result
        Dim dx = Math.Sqrt((circle.Radius - dy) * (circle.Radius + dy))
        Dim x1 = circle.Center.X - dx, x2 = circle.Center.X + dx, z1 = circle.Center.Z, z2 = circle.Center.Z + circle.Height
        result.Add(New BridgeSectionSegment(x1, z1, x1, z2, id))
        ' At exact tangency dx is 0 and only the single vertical line is produced.
        If dx > 0 Then
            result.Add(New BridgeSectionSegment(x1, z2, x2, z2, id))
            result.Add(New BridgeSectionSegment(x2, z2, x2, z1, id))
            result.Add(New BridgeSectionSegment(x2, z1, x1, z1, id))
        End If
        Return result
    End Function

    ''' <summary>
    ''' Endpoints within 1e-6 of a strip border land exactly on it, so clipping does not leave
    ''' slivers.
    ''' </summary>
    Private Shared Function SnapBoundary(value As Double, halfWidth As Double) As Double
        If Math.Abs(value - halfWidth) <= 0.000001 Then Return halfWidth
        If Math.Abs(value + halfWidth) <= 0.000001 Then Return -halfWidth
        Return value
    End Function

    ''' <summary>
    ''' Only rigel, nozzle and grillage elements take part. Racks sharing an offset share one
    ''' reference object. The triangle budget of 2,000,000 is cumulative over all racks, and
    ''' exceptions propagate to the caller.
    ''' </summary>
    Friend Shared Function BuildEndReferences(source As SupportFrontSourceSnapshot, frame As DrawingCore.SourceFrame, racks As IReadOnlyList(Of SupportSectionRackStation)) As IReadOnlyDictionary(Of Integer, SupportSectionEndReference)
        Dim supports As New List(Of Tuple(Of SupportFrontElementMetadata, List(Of Double())))()
        Dim used As Long = 0
        For Each supportElement In source.Capture.Elements
            Dim metadata As SupportFrontElementMetadata = Nothing
            If Not source.Metadata.TryGetValue(supportElement.Reference.RawElementId, metadata) Then Continue For
            If metadata.Role <> "rigel" AndAlso metadata.Role <> "nozzle" AndAlso metadata.Role <> "grillage" Then Continue For
            ' Each element is transformed once and reused for every rack.
            supports.Add(Tuple.Create(metadata, Transform(supportElement, frame)))
        Next
        Dim byStation As New Dictionary(Of Double, SupportSectionEndReference)()
        Dim byNumber As New Dictionary(Of Integer, SupportSectionEndReference)()
        For Each rack In racks
            Dim result As SupportSectionEndReference = Nothing
            If Not byStation.TryGetValue(rack.OffsetM, result) Then
                Dim rigel As New List(Of SupportSectionSegment)()
                Dim nozzle As New List(Of SupportSectionSegment)()
                For Each support In supports
                    If support.Item2.Count = 0 Then Continue For
                    Dim minimumY = support.Item2.Min(Function(t) Math.Min(t(1), Math.Min(t(4), t(7))))
                    Dim maximumY = support.Item2.Max(Function(t) Math.Max(t(1), Math.Max(t(4), t(7))))
                    If rack.OffsetM < minimumY - 0.000001 OrElse rack.OffsetM > maximumY + 0.000001 Then Continue For
                    ' The triangle count is charged for each rack whose offset falls within the
                    ' element's Y range.
                    If support.Item2.Count > 2000000 - used Then Throw New InvalidOperationException("Превышен предел обработки размерных сечений опоры.")
                    used += support.Item2.Count
                    ' Grillage cuts go to the nozzle list; rigel and nozzle cuts both go to the
                    ' rigel list.
                    Dim target = If(support.Item1.Role = "grillage", nozzle, rigel)
                    For Each edge In MergeEdges(ContourEdges(SupportDrawingGeometry.Slice(support.Item2, rack.OffsetM), support.Item1.BindingId))
                        target.Add(New SupportSectionSegment(edge.StartX, edge.StartY, edge.EndX, edge.EndY, support.Item1))
                        If rigel.Count + nozzle.Count > MaximumSegments Then Throw New InvalidOperationException("Слишком много линий размерного сечения опоры.")
                    Next
                Next
                result = New SupportSectionEndReference(rigel, nozzle)
                byStation.Add(rack.OffsetM, result)
            End If
            ' With duplicate rack numbers, the last rack wins.
            byNumber(rack.Number) = result
        Next
        Return byNumber
    End Function

    ''' <summary>
    ''' Lower-bound search for the first index whose MaximumStationM ≥ value − 1e-6. For maxima 2,
    ''' 4, 6 and value 3.5 it returns 1, and it returns Count when none qualifies.
    ''' </summary>
    Private Shared Function FirstOverlappingStrip(strips As IReadOnlyList(Of SupportSectionStrip), value As Double) As Integer
        Dim low = 0, high = strips.Count
        While low < high
            Dim middle = (low + high) \ 2
            If strips(middle).MaximumStationM < value - 0.000001 Then low = middle + 1 Else high = middle
        End While
        Return low
    End Function

    ''' <summary>
    ''' Flattens each triangle into nine doubles (x, y, z of A, B, C) in frame-local coordinates;
    ''' side maps local (x, y) to (−y, x).
    ''' </summary>
    Friend Shared Function Transform(element As DrawingCore.SourceElementSnapshot, frame As DrawingCore.SourceFrame, Optional side As Boolean = False) As List(Of Double())
        Dim result As New List(Of Double())(element.Triangles.Count)
        For Each triangle In element.Triangles
            Dim points = {frame.ToLocal(triangle.A), frame.ToLocal(triangle.B), frame.ToLocal(triangle.C)}
            Dim values(8) As Double
            For index = 0 To 2
                values(index * 3) = If(side, -points(index).Y, points(index).X) : values(index * 3 + 1) = If(side, points(index).X, points(index).Y) : values(index * 3 + 2) = points(index).Z
            Next
            result.Add(values)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Turns each contour into consecutive point-to-point edges, plus a closing edge for closed
    ''' contours with more than two points.
    ''' </summary>
    Private Shared Function ContourEdges(contours As IEnumerable(Of BridgeSectionContour), id As String) As List(Of BridgeSectionSegment)
        Dim result As New List(Of BridgeSectionSegment)()
        For Each contour In contours
            For index = 1 To contour.Points.Count - 1
                Dim first = contour.Points(index - 1), second = contour.Points(index)
                result.Add(New BridgeSectionSegment(first(0), first(1), second(0), second(1), id))
            Next
            If contour.Closed AndAlso contour.Points.Count > 2 Then
                Dim first = contour.Points.Last(), second = contour.Points.First()
                result.Add(New BridgeSectionSegment(first(0), first(1), second(0), second(1), id))
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Groups edges by their infinite line and fuses overlapping or touching pieces. The group key
    ''' is the unit direction, flipped so X is positive (or Y is non-negative when X ≈ 0), plus the
    ''' perpendicular offset, all rounded to 6 decimals. Example: (0,0)-(2,0) and (3,0)-(1,0) both
    ''' key as "1,0,0".
    ''' </summary>
    Private Shared Function MergeEdges(edges As List(Of BridgeSectionSegment)) As IEnumerable(Of BridgeSectionSegment)
        Dim groups As New Dictionary(Of String, List(Of BridgeSectionSegment))(StringComparer.Ordinal)
        For Each edge In edges
            Dim dx = edge.EndX - edge.StartX, dy = edge.EndY - edge.StartY, length = Math.Sqrt(dx * dx + dy * dy)
            If length < 0.0000001 Then Continue For
            dx /= length : dy /= length
            If dx < -0.0000001 OrElse (Math.Abs(dx) <= 0.0000001 AndAlso dy < 0) Then
                dx = -dx : dy = -dy
            End If
            Dim key = RoundedText(dx) & "," & RoundedText(dy) & "," & RoundedText(-dy * edge.StartX + dx * edge.StartY)
            If Not groups.ContainsKey(key) Then groups(key) = New List(Of BridgeSectionSegment)()
            groups(key).Add(edge)
        Next
        Dim result As New List(Of BridgeSectionSegment)()
        For Each group In groups.Values
            ' The first edge's direction fixes the projection axis for its group; edges running
            ' the other way are reversed below.
            Dim dx = group(0).EndX - group(0).StartX, dy = group(0).EndY - group(0).StartY, length = Math.Sqrt(dx * dx + dy * dy)
            dx /= length : dy /= length
            Dim coordinate As Func(Of Double, Double, Double) = Function(x, y) x * dx + y * dy
            Dim oriented As New List(Of BridgeSectionSegment)()
            For Each edge In group
                If coordinate(edge.StartX, edge.StartY) <= coordinate(edge.EndX, edge.EndY) Then
                    oriented.Add(edge)
                Else
                    oriented.Add(New BridgeSectionSegment(edge.EndX, edge.EndY, edge.StartX, edge.StartY, edge.SourceKey))
                End If
            Next
            Dim current As BridgeSectionSegment = Nothing
            ' Sweep over starts in order: [0,2] and [1,3] merge to [0,3], and a later [4,5] starts
            ' a new run. Each run keeps the first piece's source key.
            For Each edge In oriented.OrderBy(Function(e) coordinate(e.StartX, e.StartY))
                If current Is Nothing Then
                    current = New BridgeSectionSegment(edge.StartX, edge.StartY, edge.EndX, edge.EndY, edge.SourceKey)
                ElseIf coordinate(edge.StartX, edge.StartY) <= coordinate(current.EndX, current.EndY) + 0.000001 Then
                    If coordinate(edge.EndX, edge.EndY) > coordinate(current.EndX, current.EndY) Then
                        current.EndX = edge.EndX : current.EndY = edge.EndY
                    End If
                Else
                    result.Add(current)
                    current = New BridgeSectionSegment(edge.StartX, edge.StartY, edge.EndX, edge.EndY, edge.SourceKey)
                End If
            Next
            If current IsNot Nothing Then result.Add(current)
        Next
        Return result
    End Function

    ''' <summary>
    ''' The key covers the origin and the X and Y components of the X axis.
    ''' </summary>
    Friend Shared Function FrameKey(frame As DrawingCore.SourceFrame) As String
        Return String.Join(",", {frame.Origin.X, frame.Origin.Y, frame.Origin.Z, frame.XAxis.X, frame.XAxis.Y}.Select(Function(v) ExactText(v)))
    End Function

    ''' <summary>
    ''' Round-trip formatting keeps distinct doubles distinct in cache keys.
    ''' </summary>
    Private Shared Function ExactText(v As Double) As String
        Return v.ToString("R", CultureInfo.InvariantCulture)
    End Function

    Private Shared Function RoundedText(v As Double) As String
        ' Adding 0.0 turns a rounded −0 into 0, so opposite tiny residues yield the same grouping
        ' key.
        Return (Math.Round(v, 6) + 0.0).ToString("0.######", CultureInfo.InvariantCulture)
    End Function
End Class
