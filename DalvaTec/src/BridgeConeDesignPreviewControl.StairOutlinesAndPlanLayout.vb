' Builds and draws the two-dimensional plan and section previews for a stair and bridge cone, and
' keeps a cached three-dimensional projection frame. StairPlanOutline sweeps width events along
' the stair axis into merged spans, then turns them into a closed polygon through StairPlanPoint,
' falling back to LegacyStairPlanOutline's plain rectangle. Bounds2D, MapPoint and DrawScaleBar
' share the same margins and uniform fit scale, so lines and scale bar agree in pixels.
' MeasurePlanLayout and DrawPlanLayout both call PlanLegendItems and pair entries with colours by
' position. ThreeDimensionalFrame caches against a generation counter that
' InvalidateThreeDimensionalScene bumps, and DrawStableThreeDimensionalScene and TryProject3D read
' that frame.
Partial Public NotInheritable Class BridgeConeDesignPreviewControl
    Inherits Control

    Private Shared Function StairPlanOutline(stair As BridgeConeStairGeometryResult) As List(Of BridgeConeDesignPoint)
        ' The plan length is the largest EndDistance among all flights and landings, or 0.0 when
        ' both collections are empty.
        Dim length As Double = stair.Flights.Select(Function(item) item.EndDistance).Concat(stair.Landings.Select(Function(item) item.EndDistance)).DefaultIfEmpty(0.0).Max()
        ' The rectangle is built first so that every early return below can hand it back
        ' unchanged.
        Dim outline = LegacyStairPlanOutline(stair, length)
        ' Non-finite or non-positive inputs, or a length that does not reach past the setback (for
        ' example setback 1.0 and length 1.0), leave nothing to sweep, so the plain rectangle is
        ' used.
        If Double.IsNaN(stair.Width) OrElse Double.IsInfinity(stair.Width) OrElse
            Double.IsNaN(stair.StartSetback) OrElse Double.IsInfinity(stair.StartSetback) OrElse
            Double.IsNaN(length) OrElse Double.IsInfinity(length) OrElse
            stair.Width <= 0.0 OrElse length <= stair.StartSetback Then
            Return outline
        End If
        ' Events are keyed by station and kept in ascending order; each station may hold several
        ' add or remove events.
        Dim widthEvents As New SortedDictionary(Of Double, List(Of StairPlanWidthEvent))()
        ' The base stair width is active over the whole run from the setback to the end, so every
        ' swept interval has at least this width.
        AddStairPlanWidthEvent(widthEvents, stair.StartSetback, stair.Width, True)
        AddStairPlanWidthEvent(widthEvents, length, stair.Width, False)
        Dim hasLocalWidth As Boolean = False
        For Each landing In stair.Landings
            ' Only landings wider than the stair and with finite bounds can widen the outline; the
            ' rest are skipped.
            If Double.IsNaN(landing.Width) OrElse Double.IsInfinity(landing.Width) OrElse landing.Width <= stair.Width OrElse
                Double.IsNaN(landing.StartDistance) OrElse Double.IsInfinity(landing.StartDistance) OrElse
                Double.IsNaN(landing.EndDistance) OrElse Double.IsInfinity(landing.EndDistance) Then Continue For
            ' Each landing is clipped to the stair run, and a clip of zero or negative length is
            ' dropped.
            Dim startStation As Double = Math.Max(stair.StartSetback, landing.StartDistance)
            Dim endStation As Double = Math.Min(length, landing.EndDistance)
            If endStation <= startStation Then Continue For
            AddStairPlanWidthEvent(widthEvents, startStation, landing.Width, True)
            AddStairPlanWidthEvent(widthEvents, endStation, landing.Width, False)
            hasLocalWidth = True
        Next
        ' With no wider landing the outline is just the rectangle.
        If Not hasLocalWidth Then Return outline

        ' activeWidths counts how many open intervals share each width, so two overlapping
        ' landings of the same width keep it active until both end; orderedWidths gives the
        ' current maximum.
        Dim activeWidths As New Dictionary(Of Double, Integer)()
        Dim orderedWidths As New SortedSet(Of Double)()
        Dim spans As New List(Of StairPlanWidthSpan)()
        Dim previousStation As Double = 0.0
        Dim hasPreviousStation As Boolean = False
        For Each pair In widthEvents
            Dim station As Double = pair.Key
            ' The interval from the previous station to this one takes half the widest width
            ' active before this station's events apply. Example: stair width 2, setback 1, length
            ' 10, one landing of width 3 from 4 to 6 gives spans [1,4] 1.0, [4,6] 1.5, [6,10] 1.0.
            If hasPreviousStation AndAlso station > previousStation AndAlso orderedWidths.Count > 0 Then
                AppendStairPlanWidthSpan(spans, previousStation, station, orderedWidths.Max * 0.5)
            End If
            For Each stationEvent In pair.Value
                Dim count As Integer
                ' TryGetValue leaves count at 0 when the width is not yet active.
                activeWidths.TryGetValue(stationEvent.Width, count)
                If stationEvent.Add Then
                    If count = 0 Then orderedWidths.Add(stationEvent.Width)
                    activeWidths(stationEvent.Width) = count + 1
                ElseIf count <= 1 Then
                    activeWidths.Remove(stationEvent.Width)
                    orderedWidths.Remove(stationEvent.Width)
                Else
                    activeWidths(stationEvent.Width) = count - 1
                End If
            Next
            previousStation = station
            hasPreviousStation = True
        Next
        ' A single span at the base half-width draws the same shape as the rectangle, so the
        ' rectangle is returned.
        If spans.Count = 0 OrElse (spans.Count = 1 AndAlso spans(0).HalfWidth = stair.Width * 0.5) Then Return outline
        Dim varyingOutline As New List(Of BridgeConeDesignPoint)()
        ' Negative lateral values lie on the right of the travel direction; the walk goes out
        ' along that side, across the far end, back along the left side, and closes.
        varyingOutline.Add(StairPlanPoint(stair, spans(0).StartStation, -spans(0).HalfWidth))
        For index As Integer = 0 To spans.Count - 1
            Dim span = spans(index)
            varyingOutline.Add(StairPlanPoint(stair, span.EndStation, -span.HalfWidth))
            ' Where the half-width changes at a span boundary, a second point at the same station
            ' makes a square step. In the example the right side runs
            ' (1,-1),(4,-1),(4,-1.5),(6,-1.5),(6,-1),(10,-1).
            If index + 1 < spans.Count AndAlso spans(index + 1).HalfWidth <> span.HalfWidth Then
                varyingOutline.Add(StairPlanPoint(stair, span.EndStation, -spans(index + 1).HalfWidth))
            End If
        Next
        varyingOutline.Add(StairPlanPoint(stair, spans(spans.Count - 1).EndStation, spans(spans.Count - 1).HalfWidth))
        ' The return walk mirrors the outward one with positive laterals, adding the step point
        ' taken from the previous span, for example (6,1),(6,1.5),(4,1.5),(4,1),(1,1).
        For index As Integer = spans.Count - 1 To 0 Step -1
            Dim span = spans(index)
            varyingOutline.Add(StairPlanPoint(stair, span.StartStation, span.HalfWidth))
            If index > 0 AndAlso spans(index - 1).HalfWidth <> span.HalfWidth Then
                varyingOutline.Add(StairPlanPoint(stair, span.StartStation, spans(index - 1).HalfWidth))
            End If
        Next
        ' Repeating the first point closes the ring for polyline drawing.
        varyingOutline.Add(varyingOutline(0))
        Return varyingOutline
    End Function

    ''' <summary>
    ''' Returns a closed five-point rectangle from the setback station to the given length, full
    ''' stair width, at the anchor elevation, in the same right-side-first order as the varying
    ''' outline.
    ''' </summary>
    Private Shared Function LegacyStairPlanOutline(stair As BridgeConeStairGeometryResult, length As Double) As List(Of BridgeConeDesignPoint)
        ' The normal is the direction turned a quarter turn counterclockwise and scaled to half
        ' the width, matching the lateral axis used by StairPlanPoint.
        Dim normalX As Double = -stair.DirectionY * stair.Width * 0.5
        Dim normalY As Double = stair.DirectionX * stair.Width * 0.5
        Dim startX As Double = stair.Anchor.X + stair.DirectionX * stair.StartSetback
        Dim startY As Double = stair.Anchor.Y + stair.DirectionY * stair.StartSetback
        Dim endX As Double = stair.Anchor.X + stair.DirectionX * length
        Dim endY As Double = stair.Anchor.Y + stair.DirectionY * length

        Return New List(Of BridgeConeDesignPoint) From {
            New BridgeConeDesignPoint(startX - normalX, startY - normalY, stair.Anchor.Z),
            New BridgeConeDesignPoint(endX - normalX, endY - normalY, stair.Anchor.Z),
            New BridgeConeDesignPoint(endX + normalX, endY + normalY, stair.Anchor.Z),
            New BridgeConeDesignPoint(startX + normalX, startY + normalY, stair.Anchor.Z),
            New BridgeConeDesignPoint(startX - normalX, startY - normalY, stair.Anchor.Z)
        }
    End Function

    ''' <summary>
    ''' Groups events by exact Double station, so events at bitwise-equal stations are processed
    ''' together in insertion order.
    ''' </summary>
    Private Shared Sub AddStairPlanWidthEvent(events As SortedDictionary(Of Double, List(Of StairPlanWidthEvent)),
                                              station As Double,
                                              width As Double,
                                              add As Boolean)
        Dim stationEvents As List(Of StairPlanWidthEvent) = Nothing
        If Not events.TryGetValue(station, stationEvents) Then
            stationEvents = New List(Of StairPlanWidthEvent)()
            events.Add(station, stationEvents)
        End If

        stationEvents.Add(New StairPlanWidthEvent(width, add))
    End Sub

    ''' <summary>
    ''' Extends the last span in place when the new interval starts where it ended and has the same
    ''' half-width, so consecutive intervals with equal maximum width produce no extra vertices.
    ''' </summary>
    Private Shared Sub AppendStairPlanWidthSpan(spans As List(Of StairPlanWidthSpan),
                                                startStation As Double,
                                                endStation As Double,
                                                halfWidth As Double)
        If spans.Count > 0 AndAlso spans(spans.Count - 1).EndStation = startStation AndAlso
            spans(spans.Count - 1).HalfWidth = halfWidth Then
            spans(spans.Count - 1).EndStation = endStation
            Return
        End If

        spans.Add(New StairPlanWidthSpan(startStation, endStation, halfWidth))
    End Sub

    ''' <summary>
    ''' Places a point at a station along the stair direction and a lateral offset along the left
    ''' normal (-DirectionY, DirectionX), at the anchor's Z.
    ''' </summary>
    Private Shared Function StairPlanPoint(stair As BridgeConeStairGeometryResult,
                                           station As Double,
                                           lateral As Double) As BridgeConeDesignPoint
        Return New BridgeConeDesignPoint(
            stair.Anchor.X + stair.DirectionX * station - stair.DirectionY * lateral,
            stair.Anchor.Y + stair.DirectionY * station + stair.DirectionX * lateral,
            stair.Anchor.Z)
    End Function

    ''' <summary>
    ''' Resolves the face's vertex indices into points and appends the first one again to close the
    ''' ring; an empty face stays empty.
    ''' </summary>
    Private Shared Function ClosedSolidFace(solid As BridgeConeStairSolidGeometry, face() As Integer) As List(Of BridgeConeDesignPoint)
        Dim result As List(Of BridgeConeDesignPoint) =
            face.Select(Function(index) solid.Vertices(index)).ToList()

        If result.Count > 0 Then
            result.Add(result(0))
        End If
        Return result
    End Function

    ''' <summary>
    ''' Flattens every face of every component solid into a section profile: X becomes the distance
    ''' along the given direction from the anchor and Y becomes the elevation, with Z zero. Example:
    ''' anchor (0,0), direction (1,0), vertex (3,2,5) maps to (3,5,0).
    ''' </summary>
    Private Shared Function StairComponentSectionLines(stair As BridgeConeStairGeometryResult,
                                                       directionX As Double,
                                                       directionY As Double) As List(Of List(Of BridgeConeDesignPoint))
        Dim result As New List(Of List(Of BridgeConeDesignPoint))()

        For Each component As BridgeConeStairComponentGeometry In stair.Components
            For Each solid As BridgeConeStairSolidGeometry In component.Solids
                For Each face As Integer() In solid.Faces
                    Dim lines As New List(Of BridgeConeDesignPoint)()
                    For Each point As BridgeConeDesignPoint In ClosedSolidFace(solid, face)
                        Dim station As Double =
                            (point.X - stair.Anchor.X) * directionX +
                            (point.Y - stair.Anchor.Y) * directionY
                        lines.Add(New BridgeConeDesignPoint(station, point.Z, 0.0))
                    Next
                    result.Add(lines)
                Next
            Next
        Next
        Return result
    End Function

    ''' <summary>
    ''' The scale matches fitting the bounds into the plot area; the bar length is a fifth of the
    ''' bounds width, at least 0.1, rounded down to 1, 2 or 5 times a power of ten. Example: width
    ''' 37 gives target 7.4, tenPower 1, fraction 7.4 and a 5 m bar; width 12 gives 2.4 and a 2 m
    ''' bar.
    ''' </summary>
    Private Sub DrawPlanScaleBar(graphics As Graphics, bounds As RectangleF, plotArea As RectangleF)
        Dim scale As Double = Math.Min(plotArea.Width / Math.Max(0.001, bounds.Width), plotArea.Height / Math.Max(0.001, bounds.Height))
        Dim targetLength As Double = Math.Max(0.1, bounds.Width / 5.0)
        Dim tenPower As Double = Math.Pow(10.0, Math.Floor(Math.Log10(targetLength)))
        Dim fraction As Double = targetLength / tenPower
        Dim niceLength As Double = If(fraction < 2.0, 1.0, If(fraction < 5.0, 2.0, 5.0)) * tenPower
        Dim barLength As Single = CSng(niceLength * scale)
        Dim x As Single = plotArea.Left
        Dim y As Single = Height - 20.0F

        Using pen As New Pen(Color.FromArgb(71, 85, 105), 1.2F)
            graphics.DrawLine(pen, x, y, x + barLength, y)
            graphics.DrawLine(pen, x, y - 4.0F, x, y + 4.0F)
            graphics.DrawLine(pen, x + barLength, y - 4.0F, x + barLength, y + 4.0F)
        End Using
        ' The label sits just right of the bar with invariant formatting, at most two decimals,
        ' and the metre suffix.
        TextRenderer.DrawText(graphics, niceLength.ToString("0.##", Globalization.CultureInfo.InvariantCulture) & " м", Font, New Point(CInt(x + barLength + 6), CInt(y - 9)), BridgeModernDialogStyle.MutedTextColor)
    End Sub

    ''' <summary>
    ''' Maps the points to pixels and draws them as one polyline; fewer than two points draw
    ''' nothing.
    ''' </summary>
    Private Sub DrawLine(graphics As Graphics, points As IEnumerable(Of BridgeConeDesignPoint), bounds As RectangleF, pen As Pen, swapYZ As Boolean)
        Dim polyline As PointF() = points.Select(Function(point) MapPoint(point, bounds, swapYZ)).ToArray()
        If polyline.Length > 1 Then
            graphics.DrawLines(pen, polyline)
        End If
    End Sub

    ''' <summary>
    ''' Fits the bounds into the control with one uniform scale, leaving 25 px left, 55 px top and
    ''' 95 px vertical margin in all. Y is flipped from bounds.Bottom so larger design values appear
    ''' higher. swapYZ uses Z as the vertical axis for section views.
    ''' </summary>
    Private Function MapPoint(point As BridgeConeDesignPoint, bounds As RectangleF, swapYZ As Boolean) As PointF
        Dim x As Double = point.X
        Dim y As Double = If(swapYZ, point.Z, point.Y)
        Dim scale As Double = Math.Min((Me.Width - 50.0) / Math.Max(0.001, bounds.Width), (Me.Height - 95.0) / Math.Max(0.001, bounds.Height))
        Return New PointF(CSng(25.0 + (x - bounds.Left) * scale), CSng(55.0 + (bounds.Bottom - y) * scale))
    End Function

    ''' <summary>
    ''' Returns the axis-aligned box of the points in the plane chosen by swapYZ; Min and Max throw
    ''' on an empty sequence, so callers need at least one point.
    ''' </summary>
    Private Shared Function Bounds2D(points As IEnumerable(Of BridgeConeDesignPoint), swapYZ As Boolean) As RectangleF
        Dim sourcePoints = points.ToList()
        Dim left = sourcePoints.Min(Function(point) point.X)
        Dim right = sourcePoints.Max(Function(point) point.X)
        Dim top = sourcePoints.Min(Function(point) If(swapYZ, point.Z, point.Y))
        Dim bottom = sourcePoints.Max(Function(point) If(swapYZ, point.Z, point.Y))
        Return RectangleF.FromLTRB(CSng(left), CSng(top), CSng(right), CSng(bottom))
    End Function

    ''' <summary>
    ''' Draws a single-line caption in the top strip, cut with an ellipsis when it is wider than the
    ''' control less 28 px.
    ''' </summary>
    Private Sub DrawLegend(graphics As Graphics, value As String)
        TextRenderer.DrawText(graphics, value, Font,
            New Rectangle(14, 8, Width - 28, 24),
            BridgeModernDialogStyle.MutedTextColor,
            TextFormatFlags.EndEllipsis Or TextFormatFlags.VerticalCenter)
    End Sub

    Private Sub DrawMappedSegment(graphics As Graphics,
                                  first As BridgeConeDesignPoint,
                                  second As BridgeConeDesignPoint,
                                  bounds As RectangleF,
                                  pen As Pen)
        ' Uses the plan mapping (no Y/Z swap) for both ends.
        graphics.DrawLine(pen, MapPoint(first, bounds, False), MapPoint(second, bounds, False))
    End Sub

    Private Sub DrawColorLegend(graphics As Graphics, ParamArray items() As Tuple(Of String, Color))
        DrawColorLegendRow(graphics, 37, items)
    End Sub

    ''' <summary>
    ''' Lays items out left to right on one row: a 20 px colour stroke, the label 25 px from the
    ''' stroke start, then an 18 px gap. The row does not wrap.
    ''' </summary>
    Private Sub DrawColorLegendRow(graphics As Graphics, y As Integer, ParamArray items() As Tuple(Of String, Color))
        Dim x As Integer = 14
        For Each item In items
            Using pen As New Pen(item.Item2, 2.4F)
                graphics.DrawLine(pen, x, y, x + 20, y)
            End Using
            TextRenderer.DrawText(graphics, item.Item1, Font, New Point(x + 25, y - 9), BridgeModernDialogStyle.MutedTextColor)
            x += 25 + TextRenderer.MeasureText(item.Item1, Font).Width + 18
        Next
    End Sub

    ''' <summary>
    ''' Uses the same rounding as DrawPlanScaleBar, but its scale repeats the margins in MapPoint,
    ''' so the bar matches lines drawn through MapPoint.
    ''' </summary>
    Private Sub DrawScaleBar(graphics As Graphics, bounds As RectangleF)
        Dim scale As Double = Math.Min((Width - 50.0) / Math.Max(0.001, bounds.Width), (Height - 95.0) / Math.Max(0.001, bounds.Height))
        Dim targetLength As Double = Math.Max(0.1, bounds.Width / 5.0)
        Dim tenPower As Double = Math.Pow(10.0, Math.Floor(Math.Log10(targetLength)))
        Dim fraction As Double = targetLength / tenPower
        Dim niceLength As Double = If(fraction < 2.0, 1.0, If(fraction < 5.0, 2.0, 5.0)) * tenPower
        Dim barLength As Single = CSng(niceLength * scale)
        Dim x As Single = 18.0F
        Dim y As Single = Height - 20.0F

        Using pen As New Pen(Color.FromArgb(71, 85, 105), 1.2F)
            graphics.DrawLine(pen, x, y, x + barLength, y)
            graphics.DrawLine(pen, x, y - 4.0F, x, y + 4.0F)
            graphics.DrawLine(pen, x + barLength, y - 4.0F, x + barLength, y + 4.0F)
        End Using
        TextRenderer.DrawText(graphics, niceLength.ToString("0.##", Globalization.CultureInfo.InvariantCulture) & " м", Font, New Point(CInt(x + barLength + 6), CInt(y - 9)), BridgeModernDialogStyle.MutedTextColor)
    End Sub

    ''' <summary>
    ''' The layout is measured again on every read, so it follows the current size, font and title.
    ''' </summary>
    Friend ReadOnly Property PlanLayout As BridgeConePlanPreviewLayout
        Get
            Return MeasurePlanLayout()
        End Get
    End Property

    ''' <summary>
    ''' The title wraps within the control width less 28 px; legend entries flow beneath it and the
    ''' plan and section areas start below the legend. The section column is on the right: with
    ''' Width 600, sectionLeft is 406 and its width is 180, so the plan runs from 25 to 396.
    ''' </summary>
    Private Function MeasurePlanLayout() As BridgeConePlanPreviewLayout
        Dim titleWidth As Integer = Math.Max(1, CInt(Math.Floor(Width - 28.0)))
        Dim titleSize As Size = TextRenderer.MeasureText(PlanTitle, Font,
            New Size(titleWidth, Integer.MaxValue),
            TextFormatFlags.NoPrefix Or TextFormatFlags.WordBreak)
        Dim titleBounds As New RectangleF(14.0F, 8.0F, CSng(titleWidth), CSng(Math.Max(1, titleSize.Height)))

        Dim legendEntries As New List(Of BridgeConePlanPreviewLegendEntry)()
        Dim legendX As Single = 14.0F
        Dim legendY As Single = titleBounds.Bottom + 4.0F
        Dim legendRowHeight As Single = 0.0F
        Dim legendRight As Single = Math.Max(15.0F, Width - 14.0F)
        For Each item In PlanLegendItems()
            Dim labelSize As Size = TextRenderer.MeasureText(item.Item1, Font,
                Size.Empty,
                TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine)
            Dim itemWidth As Single = 25.0F + labelSize.Width + 12.0F
            Dim itemHeight As Single = Math.Max(18.0F, CSng(labelSize.Height))
            ' Wraps to a new row only when the row already holds an item, so an item wider than
            ' the whole row still gets placed on its own row.
            If legendX > 14.0F AndAlso legendX + itemWidth > legendRight Then
                legendX = 14.0F
                legendY += legendRowHeight + 4.0F
                legendRowHeight = 0.0F
            End If
            legendEntries.Add(New BridgeConePlanPreviewLegendEntry(item.Item1, New RectangleF(legendX, legendY, itemWidth, itemHeight)))
            legendX += itemWidth
            legendRowHeight = Math.Max(legendRowHeight, itemHeight)
        Next

        ' Without legend entries the areas start 8 px below the title.
        Dim sectionTop As Single = (If(legendEntries.Count = 0, titleBounds.Bottom, legendY + legendRowHeight)) + 8.0F
        ' The section column is never less than 150 px from the left edge and never narrower than
        ' 140 px. The plan area keeps 10 px clear of it and is at least 40 by 40 px.
        Dim sectionLeft As Single = Math.Max(150.0F, Width - 14.0F - 180.0F)
        Dim sectionBounds As New RectangleF(
            sectionLeft,
            sectionTop,
            Math.Max(140.0F, Width - 14.0F - sectionLeft),
            Math.Max(0.0F, Height - sectionTop - 20.0F))
        Dim planRight As Single = sectionBounds.Left - 10.0F
        Dim planBounds As New RectangleF(
            25.0F,
            sectionTop,
            Math.Max(40.0F, planRight - 25.0F),
            Math.Max(40.0F, Height - sectionTop - 40.0F))
        Return New BridgeConePlanPreviewLayout(titleBounds, legendEntries, sectionBounds, planBounds, sectionTop)
    End Function

    ''' <summary>
    ''' Chooses one of two ordered sets of labels and colours depending on HasFinishedPlanGeometry;
    ''' the finished set has one more entry. Layout and drawing both rely on this order.
    ''' </summary>
    Private Function PlanLegendItems() As IReadOnlyList(Of Tuple(Of String, Color))
        If HasFinishedPlanGeometry() Then
            Return New Tuple(Of String, Color)() {
                New Tuple(Of String, Color)("Примыкание", Color.FromArgb(37, 99, 235)),
                New Tuple(Of String, Color)("Начало откоса", Color.FromArgb(79, 70, 229)),
                New Tuple(Of String, Color)("Подошва", Color.FromArgb(5, 150, 105)),
                New Tuple(Of String, Color)("Бермы", Color.FromArgb(245, 158, 11)),
                New Tuple(Of String, Color)("Упор", Color.FromArgb(124, 58, 237)),
                New Tuple(Of String, Color)("Рисберма", Color.FromArgb(14, 116, 144))
            }
        Else
            Return New Tuple(Of String, Color)() {
                New Tuple(Of String, Color)("Бровка", Color.FromArgb(37, 99, 235)),
                New Tuple(Of String, Color)("Подошва", Color.FromArgb(5, 150, 105)),
                New Tuple(Of String, Color)("Бермы", Color.FromArgb(245, 158, 11)),
                New Tuple(Of String, Color)("Упор", Color.FromArgb(124, 58, 237)),
                New Tuple(Of String, Color)("Рисберма", Color.FromArgb(14, 116, 144))
            }
        End If
    End Function

    ''' <summary>
    ''' Draws the wrapped title, then each legend entry from the measured layout, taking its colour
    ''' from PlanLegendItems at the same index.
    ''' </summary>
    Private Sub DrawPlanLayout(graphics As Graphics, layout As BridgeConePlanPreviewLayout)
        TextRenderer.DrawText(graphics, PlanTitle, Font,
            Rectangle.Ceiling(layout.TitleBounds),
            BridgeModernDialogStyle.MutedTextColor,
            TextFormatFlags.NoPrefix Or TextFormatFlags.WordBreak)

        Dim legendItems As IReadOnlyList(Of Tuple(Of String, Color)) = PlanLegendItems()
        For index As Integer = 0 To layout.LegendEntries.Count - 1
            Dim entry As BridgeConePlanPreviewLegendEntry = layout.LegendEntries(index)
            Dim itemBounds As RectangleF = entry.Bounds
            ' The marker stroke is centred vertically in the entry box, and the label box starts
            ' 25 px right of it with at least 1 px width and height.
            Dim markerY As Single = itemBounds.Top + itemBounds.Height * 0.5F
            Using pen As New Pen(legendItems(index).Item2, 2.4F)
                graphics.DrawLine(pen, itemBounds.Left, markerY, itemBounds.Left + 20.0F, markerY)
            End Using
            TextRenderer.DrawText(graphics, entry.Text, Font,
                New Rectangle(CInt(Math.Ceiling(itemBounds.Left + 25.0F)),
                    CInt(Math.Floor(itemBounds.Top)),
                    Math.Max(1, CInt(Math.Ceiling(itemBounds.Width - 25.0F))),
                    Math.Max(1, CInt(Math.Ceiling(itemBounds.Height)))),
                BridgeModernDialogStyle.MutedTextColor,
                TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine Or TextFormatFlags.VerticalCenter)
        Next
    End Sub

    ''' <summary>
    ''' Стабильная кэшированная трансляция проекций в пиксели для тестов и
    ''' обеспечения интерактивности.
    ''' </summary>
    Friend ReadOnly Property ThreeDimensionalFrame As BridgeConePreview3DFrame
        Get
            ' The scene must be built before projecting; with no points there is no frame and
            ' callers get Nothing.
            EnsureThreeDimensionalScene()
            If threeDimensionalPoints Is Nothing OrElse threeDimensionalPoints.Count = 0 Then
                Return Nothing
            End If

            Dim viewport As RectangleF = ThreeDimensionalViewport()
            ' The cached frame is returned only when the scene generation, viewport, yaw, pitch
            ' and zoom all match the values stored when it was built.
            If hasThreeDimensionalFrameCache AndAlso
                threeDimensionalFrameGeneration = threeDimensionalGeneration AndAlso
                threeDimensionalFrameViewport.Equals(viewport) AndAlso
                threeDimensionalFrameYaw = yawValue AndAlso
                threeDimensionalFramePitch = pitchValue AndAlso
                threeDimensionalFrameZoom = zoomValue Then
                Return threeDimensionalFrameValue
            End If

            ' When only the view changed, WithView derives a new frame from the existing one;
            ' after invalidation the frame is rebuilt from the current points.
            If threeDimensionalFrameValue IsNot Nothing AndAlso
                threeDimensionalFrameGeneration = threeDimensionalGeneration Then
                threeDimensionalFrameValue = threeDimensionalFrameValue.WithView(viewport, yawValue, pitchValue, zoomValue)
            Else
                threeDimensionalFrameValue = BridgeConePreview3DFrame.Create(
                    threeDimensionalPoints, viewport, yawValue, pitchValue, zoomValue)
            End If
            ' The cache keys are stored after every rebuild so the next read with the same view
            ' hits the cache.
            threeDimensionalFrameGeneration = threeDimensionalGeneration
            threeDimensionalFrameViewport = viewport
            threeDimensionalFrameYaw = yawValue
            threeDimensionalFramePitch = pitchValue
            threeDimensionalFrameZoom = zoomValue
            hasThreeDimensionalFrameCache = True
            Return threeDimensionalFrameValue
        End Get
    End Property

    Friend Function TryProject3D(point As BridgeConeDesignPoint,
                                 ByRef screenPoint As PointF,
                                 ByRef depth As Double) As Boolean
        ' Without a frame, the outputs are set to an empty point and zero depth and the call
        ' reports False.
        Dim frame As BridgeConePreview3DFrame = ThreeDimensionalFrame
        If frame Is Nothing Then
            screenPoint = PointF.Empty
            depth = 0.0
            Return False
        End If
        Return frame.TryProject(point, screenPoint, depth)
    End Function

    ''' <summary>
    ''' Отбрасывает кэшированную трехмерную сцену и зависящий от нее кадр.
    ''' </summary>
    Private Sub InvalidateThreeDimensionalScene()
        ' Incrementing the generation makes any frame built before this call fail the generation
        ' check; the -1 markers are set alongside it.
        threeDimensionalGeneration += 1
        threeDimensionalSceneGeneration = -1
        threeDimensionalLines = Nothing
        threeDimensionalPoints = Nothing
        threeDimensionalFrameValue = Nothing
        threeDimensionalFrameGeneration = -1
        hasThreeDimensionalFrameCache = False
    End Sub

    ''' <summary>
    ''' Ends an orbit drag and releases mouse capture only if a drag was in progress.
    ''' </summary>
    Private Sub CancelThreeDimensionalOrbit()
        If dragging Then
            dragging = False
            If Capture Then
                Capture = False
            End If
        End If
    End Sub


    ''' <summary>
    ''' Returns False when there is no frame so the caller can draw something else. Each polyline is
    ''' drawn only when every point projects; one failing point drops the whole line rather than
    ''' clipping it.
    ''' </summary>
    Private Function DrawStableThreeDimensionalScene(graphics As Graphics) As Boolean
        Dim frame As BridgeConePreview3DFrame = ThreeDimensionalFrame
        If frame Is Nothing Then
            Return False
        End If

        For Each item In threeDimensionalLines
            Dim points As New List(Of PointF)(item.Points.Count)
            Dim inView As Boolean = True
            For Each point In item.Points
                Dim screenPoint As PointF
                Dim depth As Double
                If Not frame.TryProject(point, screenPoint, depth) Then
                    inView = False
                    Exit For
                End If
                points.Add(screenPoint)
            Next
            If inView AndAlso points.Count > 1 Then
                Using pen As New Pen(item.Color, item.Width)
                    graphics.DrawLines(pen, points.ToArray())
                End Using
            End If
        Next
        Return True
    End Function

End Class
