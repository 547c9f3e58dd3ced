' Handles the plan view's mouse hit-testing, drag start-up, drag overlays and the mapping between
' plan coordinates and screen pixels for the stair preview. A press goes through
' TryBeginPlanStairDrag. If it hits a handle or the stair body, it records the drag kind and
' freezes the bounds and plot area in shared fields. It then snapshots the rendered control into a
' base bitmap so that DrawPlanDragGhost can paint a dashed ghost over it while the drag runs.
' MapPlanPoint and ScreenToLocalPlan are exact inverses built on the same scale and offset. The
' bounds they use come from every polyline gathered by PlanGeometryLines.
Imports System.Drawing.Drawing2D
Imports System.IO

Partial Public NotInheritable Class BridgeConeDesignPreviewControl
    Inherits Control

    ''' <summary>
    ''' Returns True only when a drag was started. In designed mode the kinds are 3 (anchor), 4 (end
    ''' point) and 5 (direction handle). In plan-editing mode they are 2 (upper end) and 1 (stair
    ''' body). Designed handles are tested first, so they win over the body test.
    ''' </summary>
    Private Function TryBeginPlanStairDrag(screenPoint As Point) As Boolean
        ' Without a stair or with zero built length there is nothing to grab, so the press falls
        ' through to other handlers.
        If stairGeometryValue Is Nothing OrElse stairGeometryValue.BuiltLength <= 0.0 Then Return False
        Dim lines = PlanGeometryLines()
        Dim bounds = PlanBounds(lines)
        Dim plotArea = PlanPlotArea(PlanInfoArea())
        If DesignedStairEditingEnabled AndAlso stairGeometryValue.WalkingProfile.Count > 0 AndAlso stairGeometryValue.DesignedResolvedProfile IsNot Nothing Then
            Dim profile = stairGeometryValue.DesignedResolvedProfile
            Dim anchor = MapPlanPoint(profile.Anchor, bounds, plotArea)
            Dim ending = MapPlanPoint(profile.EndPoint, bounds, plotArea)
            Dim directionHandle = DesignedDirectionHandleScreenPoint(profile.Anchor, profile.EndPoint, bounds, plotArea)
            ' Threshold shrinks to the best distance found so far, so the nearest handle within 12
            ' px wins. The anchor wins ties (<=), while the end point and the direction handle
            ' must be strictly closer. Example: anchor 10 px, end 7 px, direction 7 px gives kind
            ' 4.
            Dim threshold = 12.0
            Dim kind = 0
            ' Passing the same point twice makes DistanceToSegment return the plain point
            ' distance, because a zero-length segment clamps its fraction to 0.
            Dim anchorDistance = DistanceToSegment(screenPoint, anchor, anchor)
            If anchorDistance <= threshold Then
                kind = 3
                threshold = anchorDistance
            End If
            Dim endingDistance = DistanceToSegment(screenPoint, ending, ending)
            If endingDistance < threshold Then
                kind = 4
                threshold = endingDistance
            End If
            If DistanceToSegment(screenPoint, directionHandle, directionHandle) < threshold Then kind = 5
            If kind <> 0 Then
                ' Drops any old ghost and snapshot first, so the snapshot taken below does not
                ' contain a stale ghost.
                ClearPlanDragVisuals()
                ' Bounds and plot area are frozen for the whole drag, so ghost drawing and
                ' ScreenToLocalPlan keep using the layout from the moment the drag began.
                planDragging = True : planDragKind = kind : planDragBounds = bounds : planDragPlotArea = plotArea
                Capture = True
                ' The press point is reported in plan coordinates. The snapshot is taken only if
                ' planDragging is still set after the event handlers have run.
                RaiseEvent PlanDragStarted(kind, ScreenToLocalPlan(screenPoint, bounds, plotArea))
                If planDragging Then CapturePlanDragBase()
                Return True
            End If
        End If
        If Not PlanStairEditingEnabled Then Return False
        ' Lower and upper ends lie on the stair axis at StartSetback and StartSetback+BuiltLength
        ' from the anchor. Example: anchor (0,0), direction (1,0), setback 2, length 5 gives low
        ' (2,0) and high (7,0).
        Dim lowerSetback = stairGeometryValue.StartSetback
        Dim upperSetback = lowerSetback + stairGeometryValue.BuiltLength
        Dim low = New BridgeConeDesignPoint(stairGeometryValue.Anchor.X + stairGeometryValue.DirectionX * lowerSetback, stairGeometryValue.Anchor.Y + stairGeometryValue.DirectionY * lowerSetback, 0.0)
        Dim high = New BridgeConeDesignPoint(stairGeometryValue.Anchor.X + stairGeometryValue.DirectionX * upperSetback, stairGeometryValue.Anchor.Y + stairGeometryValue.DirectionY * upperSetback, 0.0)
        Dim lowPoint = MapPlanPoint(low, bounds, plotArea)
        Dim highPoint = MapPlanPoint(high, bounds, plotArea)
        Dim componentThreshold = 12.0
        Dim componentKind = 0
        ' The upper end is checked before the body so a press near it picks kind 2, not the body.
        If DistanceToSegment(screenPoint, highPoint, highPoint) <= componentThreshold Then
            componentKind = 2
        Else
            ' Offsets the lower point by half the width along the left normal (-DirectionY,
            ' DirectionX). Its on-screen distance to lowPoint is the half-width in pixels, so body
            ' hits scale with zoom but never fall below 8 px.
            Dim side = New BridgeConeDesignPoint(low.X - stairGeometryValue.DirectionY * stairGeometryValue.Width * 0.5,
                                                 low.Y + stairGeometryValue.DirectionX * stairGeometryValue.Width * 0.5,
                                                 0.0)
            Dim sidePoint = MapPlanPoint(side, bounds, plotArea)
            Dim halfWidthPixels = Math.Sqrt((sidePoint.X - lowPoint.X) ^ 2 + (sidePoint.Y - lowPoint.Y) ^ 2)
            If DistanceToSegment(screenPoint, lowPoint, highPoint) <= Math.Max(8.0, halfWidthPixels) Then
                componentKind = 1
            End If
        End If
        If componentKind = 0 Then Return False
        ClearPlanDragVisuals()
        planDragging = True : planDragKind = componentKind : planDragBounds = bounds : planDragPlotArea = plotArea
        Capture = True
        RaiseEvent PlanDragStarted(componentKind, ScreenToLocalPlan(screenPoint, bounds, plotArea))
        If planDragging Then CapturePlanDragBase()
        Return True
    End Function

    ''' <summary>
    ''' Renders the current control into a new bitmap that ghost drawing paints over. It is skipped
    ''' at zero size, because a Bitmap cannot have a zero dimension. On failure the new bitmap is
    ''' disposed and the field stays Nothing.
    ''' </summary>
    Private Sub CapturePlanDragBase()
        If ClientSize.Width <= 0 OrElse ClientSize.Height <= 0 Then Return
        If planDragBaseBitmap IsNot Nothing Then planDragBaseBitmap.Dispose() : planDragBaseBitmap = Nothing
        Dim bitmap = New Bitmap(ClientSize.Width, ClientSize.Height)
        Try
            DrawToBitmap(bitmap, New Rectangle(Point.Empty, ClientSize))
            planDragBaseBitmap = bitmap
        Catch
            bitmap.Dispose() : Throw
        End Try
    End Sub

    ''' <summary>
    ''' Same snapshot procedure as the plan drag, stored in the separate section field so both
    ''' gestures can hold their own base image.
    ''' </summary>
    Private Sub CaptureSectionDragBase()
        If ClientSize.Width <= 0 OrElse ClientSize.Height <= 0 Then Return
        If sectionDragBaseBitmap IsNot Nothing Then sectionDragBaseBitmap.Dispose() : sectionDragBaseBitmap = Nothing
        Dim bitmap = New Bitmap(ClientSize.Width, ClientSize.Height)
        Try
            DrawToBitmap(bitmap, New Rectangle(Point.Empty, ClientSize))
            sectionDragBaseBitmap = bitmap
        Catch
            bitmap.Dispose() : Throw
        End Try
    End Sub

    ''' <summary>
    ''' Removes the ghost and the plan snapshot and requests a repaint so the live drawing shows
    ''' again.
    ''' </summary>
    Private Sub ClearPlanDragVisuals()
        planDragGhost = Nothing
        If planDragBaseBitmap IsNot Nothing Then planDragBaseBitmap.Dispose() : planDragBaseBitmap = Nothing
        Invalidate()
    End Sub

    ''' <summary>
    ''' Frees both snapshots without invalidating; callers decide whether a repaint is needed.
    ''' </summary>
    Private Sub ClearGestureBaseBitmaps()
        If planDragBaseBitmap IsNot Nothing Then planDragBaseBitmap.Dispose() : planDragBaseBitmap = Nothing
        If sectionDragBaseBitmap IsNot Nothing Then sectionDragBaseBitmap.Dispose() : sectionDragBaseBitmap = Nothing
    End Sub

    Private Sub DrawPreviewBorder(graphics As Graphics)
        Using border = New Pen(BridgeModernDialogStyle.BorderColor)
            ' Width-1 and Height-1 keep the right and bottom edges inside the client area, and
            ' Math.Max stops negative sizes on a collapsed control.
            graphics.DrawRectangle(border, 0, 0, Math.Max(0, Width - 1), Math.Max(0, Height - 1))
        End Using
    End Sub

    Protected Overrides Sub OnSizeChanged(e As EventArgs)
        ' A snapshot taken at the old size no longer matches, so it is freed, except during an
        ' active drag, which keeps using its own.
        If Not planDragging AndAlso Not sectionDragging Then ClearGestureBaseBitmaps()
        MyBase.OnSizeChanged(e)
    End Sub

    ''' <summary>
    ''' Draws the dashed outline, axis or direction line and a 12 px marker over the frozen snapshot
    ''' layout. It does nothing unless a ghost exists and a drag is active.
    ''' </summary>
    Private Sub DrawPlanDragGhost(graphics As Graphics)
        If planDragGhost Is Nothing OrElse Not planDragging Then Return
        Dim bounds = planDragBounds, plotArea = planDragPlotArea
        ' Marker kind 2 with both direction points puts the marker on the computed direction
        ' handle instead of at Marker, and draws a line from DirectionUpper to it instead of the
        ' axis.
        Dim useDirectionHandle = planDragGhost.MarkerKind = 2 AndAlso planDragGhost.DirectionUpper.HasValue AndAlso planDragGhost.DirectionLower.HasValue
        Dim handlePoint = If(useDirectionHandle, DesignedDirectionHandleScreenPoint(planDragGhost.DirectionUpper.Value, planDragGhost.DirectionLower.Value, bounds, plotArea), Nothing)
        Using pen = New Pen(planDragGhost.Color, 2.0F) With {.DashStyle = DashStyle.Dash}
            If planDragGhost.Outline IsNot Nothing AndAlso planDragGhost.Outline.Count > 1 Then
                DrawPlanLine(graphics, planDragGhost.Outline, bounds, plotArea, pen)
            End If
            If useDirectionHandle Then
                graphics.DrawLine(pen, MapPlanPoint(planDragGhost.DirectionUpper.Value, bounds, plotArea), handlePoint)
            ElseIf planDragGhost.AxisStart.HasValue AndAlso planDragGhost.AxisEnd.HasValue Then
                DrawPlanMappedSegment(graphics, planDragGhost.AxisStart.Value, planDragGhost.AxisEnd.Value, bounds, plotArea, pen)
            End If
        End Using
        If planDragGhost.Marker.HasValue Then
            Dim marker = If(useDirectionHandle, handlePoint, MapPlanPoint(planDragGhost.Marker.Value, bounds, plotArea))
            Using brush = New SolidBrush(planDragGhost.Color), borderPen = New Pen(Color.White, 1.5F)
                ' Kind 1 is a square and any other kind a circle; kind 2 also gets an arrow
                ' showing AngleRadians.
                If planDragGhost.MarkerKind = 1 Then
                    graphics.FillRectangle(brush, marker.X - 6.0F, marker.Y - 6.0F, 12.0F, 12.0F)
                    graphics.DrawRectangle(borderPen, marker.X - 6.0F, marker.Y - 6.0F, 12.0F, 12.0F)
                Else
                    graphics.FillEllipse(brush, marker.X - 6.0F, marker.Y - 6.0F, 12.0F, 12.0F)
                    graphics.DrawEllipse(borderPen, marker.X - 6.0F, marker.Y - 6.0F, 12.0F, 12.0F)
                    If planDragGhost.MarkerKind = 2 Then DrawDirectionMarker(graphics, marker, planDragGhost.AngleRadians, Color.White)
                End If
            End Using
        End If
    End Sub

    Private Sub DrawDesignedStairHandle(graphics As Graphics, point As BridgeConeDesignPoint, bounds As RectangleF, plotArea As RectangleF, fillColor As Color, markerKind As Integer, Optional angleRadians As Double = 0.0)
        Dim mapped = MapPlanPoint(point, bounds, plotArea)
        DrawDesignedStairHandleAtScreen(graphics, mapped, fillColor, markerKind, angleRadians)
    End Sub

    ''' <summary>
    ''' Same marker scheme as the ghost but 10 px, so static handles stay visibly smaller than the
    ''' dragged ghost.
    ''' </summary>
    Private Sub DrawDesignedStairHandleAtScreen(graphics As Graphics, mapped As PointF, fillColor As Color, markerKind As Integer, Optional angleRadians As Double = 0.0)
        Using brush = New SolidBrush(fillColor), pen = New Pen(Color.White, 1.5F)
            If markerKind = 1 Then
                graphics.FillRectangle(brush, mapped.X - 5.0F, mapped.Y - 5.0F, 10.0F, 10.0F)
                graphics.DrawRectangle(pen, mapped.X - 5.0F, mapped.Y - 5.0F, 10.0F, 10.0F)
            Else
                graphics.FillEllipse(brush, mapped.X - 5.0F, mapped.Y - 5.0F, 10.0F, 10.0F)
                graphics.DrawEllipse(pen, mapped.X - 5.0F, mapped.Y - 5.0F, 10.0F, 10.0F)
                If markerKind = 2 Then DrawDirectionMarker(graphics, mapped, angleRadians, Color.White)
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Returns the mapped geometric handle when it sits at least
    ''' DesignedDirectionMinimumScreenSeparation pixels from the mapped lower point. Otherwise it
    ''' places the handle at exactly that distance along the direction angle, so the handle stays
    ''' grabbable at low zoom.
    ''' </summary>
    Private Function DesignedDirectionHandleScreenPoint(upper As BridgeConeDesignPoint, lower As BridgeConeDesignPoint, bounds As RectangleF, plotArea As RectangleF) As PointF
        Dim anchor = MapPlanPoint(lower, bounds, plotArea)
        Dim mathematicalHandle = BridgeConeStairHandleGeometry.DirectionHandlePoint(upper, lower)
        Dim projectedHandle = MapPlanPoint(mathematicalHandle, bounds, plotArea)
        Dim projectedDeltaX As Double = projectedHandle.X - anchor.X
        Dim projectedDeltaY As Double = projectedHandle.Y - anchor.Y
        If Math.Sqrt(projectedDeltaX * projectedDeltaX + projectedDeltaY * projectedDeltaY) >= DesignedDirectionMinimumScreenSeparation Then Return projectedHandle
        Dim radians = BridgeConeStairHandleGeometry.DirectionRadians(upper, lower)
        Dim screenDeltaX = Math.Cos(radians)
        ' Screen Y grows downward while plan Y grows upward, so the sine is negated, matching the
        ' flip in MapPlanPoint.
        Dim screenDeltaY = -Math.Sin(radians)
        Dim screenDeltaLength = Math.Sqrt(screenDeltaX * screenDeltaX + screenDeltaY * screenDeltaY)
        ' cos/sin give length 1 for finite angles; a NaN or infinite angle yields NaN here and is
        ' rejected rather than producing a NaN point.
        If Double.IsNaN(screenDeltaLength) OrElse Double.IsInfinity(screenDeltaLength) OrElse screenDeltaLength <= 0.000001 Then _
            Throw New InvalidDataException("Направление лестницы не отображается в плане.")
        Return New PointF(CSng(anchor.X + screenDeltaX / screenDeltaLength * DesignedDirectionMinimumScreenSeparation), CSng(anchor.Y + screenDeltaY / screenDeltaLength * DesignedDirectionMinimumScreenSeparation))
    End Function

    ''' <summary>
    ''' Draws a small arrow through center, running from 3 px behind to 4 px ahead along the angle.
    ''' Two barbs go 2.5 px back and 2 px to either side, using the normal (-yUnit, xUnit).
    ''' </summary>
    Private Shared Sub DrawDirectionMarker(graphics As Graphics, center As PointF, angleRadians As Double, markerColor As Color)
        Dim xUnit = CSng(Math.Cos(angleRadians))
        Dim yUnit = CSng(-Math.Sin(angleRadians))
        Dim normalX = -yUnit, normalY = xUnit
        Using pen = New Pen(markerColor, 1.4F) With {.StartCap = LineCap.Round, .EndCap = LineCap.Round}
            Dim arrow = New PointF(center.X + xUnit * 4.0F, center.Y + yUnit * 4.0F)
            graphics.DrawLine(pen, center.X - xUnit * 3.0F, center.Y - yUnit * 3.0F, arrow.X, arrow.Y)
            graphics.DrawLine(pen, arrow.X, arrow.Y, arrow.X - xUnit * 2.5F + normalX * 2.0F, arrow.Y - yUnit * 2.5F + normalY * 2.0F)
            graphics.DrawLine(pen, arrow.X, arrow.Y, arrow.X - xUnit * 2.5F - normalX * 2.0F, arrow.Y - yUnit * 2.5F - normalY * 2.0F)
        End Using
    End Sub

    Private Sub DrawPlanLine(graphics As Graphics, points As IEnumerable(Of BridgeConeDesignPoint), bounds As RectangleF, plotArea As RectangleF, pen As Pen)
        Dim pointList = points.Select(Function(point) MapPlanPoint(point, bounds, plotArea)).ToArray()
        ' DrawLines needs at least two points, so single-point or empty lines are skipped.
        If pointList.Length > 1 Then graphics.DrawLines(pen, pointList)
    End Sub

    Private Sub DrawPlanMappedSegment(graphics As Graphics, first As BridgeConeDesignPoint, second As BridgeConeDesignPoint, bounds As RectangleF, plotArea As RectangleF, pen As Pen)
        graphics.DrawLine(pen, MapPlanPoint(first, bounds, plotArea), MapPlanPoint(second, bounds, plotArea))
    End Sub

    ''' <summary>
    ''' Fits bounds into plotArea with one uniform scale (the smaller axis ratio) times zoom,
    ''' centers the result and adds the pan. Y is flipped so larger plan Y is higher on screen.
    ''' Example: bounds 100x50, plot 400x400, zoom 1 gives scale 4, drawn height 200, top offset
    ''' 100, so (bounds.Left, bounds.Bottom) maps to (plot.Left, plot.Top+100).
    ''' </summary>
    Private Function MapPlanPoint(point As BridgeConeDesignPoint, bounds As RectangleF, plotArea As RectangleF) As PointF
        ' The 0.001 floor keeps a zero-width or zero-height bounds from dividing by zero.
        Dim scale = Math.Min(plotArea.Width / Math.Max(0.001, CDbl(bounds.Width)), plotArea.Height / Math.Max(0.001, CDbl(bounds.Height))) * zoomValue
        Dim left = plotArea.Left + (plotArea.Width - bounds.Width * scale) * 0.5 + planPan.X
        Dim top = plotArea.Top + (plotArea.Height - bounds.Height * scale) * 0.5 + planPan.Y
        Return New PointF(CSng(left + (point.X - bounds.Left) * scale), CSng(top + (bounds.Bottom - point.Y) * scale))
    End Function

    ''' <summary>
    ''' Inverts MapPlanPoint using the same scale and offsets; the returned point always has Z 0.
    ''' </summary>
    Private Function ScreenToLocalPlan(point As Point, bounds As RectangleF, plotArea As RectangleF) As BridgeConeDesignPoint
        Dim scale = Math.Min(plotArea.Width / Math.Max(0.001, CDbl(bounds.Width)), plotArea.Height / Math.Max(0.001, CDbl(bounds.Height))) * zoomValue
        Dim left = plotArea.Left + (plotArea.Width - bounds.Width * scale) * 0.5 + planPan.X
        Dim top = plotArea.Top + (plotArea.Height - bounds.Height * scale) * 0.5 + planPan.Y
        Return New BridgeConeDesignPoint(bounds.Left + (point.X - left) / scale, bounds.Bottom - (point.Y - top) / scale, 0.0)
    End Function

    ''' <summary>
    ''' Projects the point onto the segment with the fraction clamped to [0,1], so distances beyond
    ''' an end are measured to that end. A degenerate segment measures to first.
    ''' </summary>
    Private Shared Function DistanceToSegment(point As Point, first As PointF, last As PointF) As Double
        Dim directionX As Double = last.X - first.X, directionY As Double = last.Y - first.Y
        Dim denominator = directionX * directionX + directionY * directionY
        Dim fraction = If(denominator <= 0.000001, 0.0, Math.Max(0.0, Math.Min(1.0, ((point.X - first.X) * directionX + (point.Y - first.Y) * directionY) / denominator)))
        Dim x = first.X + directionX * fraction, y = first.Y + directionY * fraction
        Return Math.Sqrt((point.X - x) ^ 2 + (point.Y - y) ^ 2)
    End Function

    ''' <summary>
    ''' Collects every polyline the plan draws so that PlanBounds fits all of them. Anything left
    ''' out here could be drawn outside the fitted area.
    ''' </summary>
    Private Function PlanGeometryLines() As List(Of IEnumerable(Of BridgeConeDesignPoint))
        Dim lines As List(Of IEnumerable(Of BridgeConeDesignPoint)) = PlanCrestLines()
        lines.Add(geometryValue.Daylight)
        lines.AddRange(geometryValue.TierBreaklines)
        lines.AddRange(geometryValue.BermBreaklines)
        If geometryValue.RoadTransition IsNot Nothing Then
            lines.Add(geometryValue.RoadTransition.ActiveLeftGuide)
            lines.Add(geometryValue.RoadTransition.ActiveRightGuide)
            lines.Add(geometryValue.RoadTransition.EffectiveTargetSection)
            lines.Add(geometryValue.RoadTransition.OuterBoundary)
        End If
        If cachedPlanLayout IsNot Nothing Then
            lines.AddRange(cachedPlanLayout.ProtectionLongitudinalJointLines)
            lines.AddRange(cachedPlanLayout.ProtectionTransverseJointLines)
        End If
        ' Support-subtraction triangles replace the facet and grid outlines entirely when present.
        If HasSupportSubtractionResults() Then
            For Each triangle In geometryValue.SupportSubtractedParts.SelectMany(Function(part) part.FaceTriangles)
                lines.Add(ClosedTriangle(triangle))
            Next
        Else
            ' Each side (True and False) prefers terrain-conforming facets and falls back to toe
            ' grids only when that side has none.
            Dim topFacets = AllFacets(True), bottomFacets = AllFacets(False)
            If topFacets.Count > 0 Then
                AddPlanFacetLines(lines, topFacets)
            Else
                For Each grid In ToeTopGrids(True) : AddPlanGridLines(lines, grid) : Next
                For Each grid In ToeBottomGrids(True) : AddPlanGridLines(lines, grid) : Next
            End If
            If bottomFacets.Count > 0 Then
                AddPlanFacetLines(lines, bottomFacets)
            Else
                For Each grid In ToeTopGrids(False) : AddPlanGridLines(lines, grid) : Next
                For Each grid In ToeBottomGrids(False) : AddPlanGridLines(lines, grid) : Next
            End If
        End If
        For Each stair In PreviewStairs()
            lines.Add(StairPlanOutline(stair))
            For Each component In stair.Components
                For Each solid In component.Solids
                    For Each face In solid.Faces
                        lines.Add(ClosedSolidFace(solid, face))
                    Next
                Next
            Next
            ' Only the stair being edited in designed mode adds its anchor-to-direction-handle
            ' segment, so the bounds include the handle.
            If DesignedStairEditingEnabled AndAlso stair Is stairGeometryValue AndAlso stair.DesignedResolvedProfile IsNot Nothing Then
                Dim designedStair = stair.DesignedResolvedProfile
                lines.Add({designedStair.Anchor, BridgeConeStairHandleGeometry.DirectionHandlePoint(designedStair.Anchor, designedStair.EndPoint)})
            End If
        Next
        Return lines
    End Function

    Private Function PlanCrestLines() As List(Of IEnumerable(Of BridgeConeDesignPoint))
        Dim lines As New List(Of IEnumerable(Of BridgeConeDesignPoint))()
        ' The finished crest replaces the raw crest. The shelf's outer fragments are preferred
        ' over the single outer line, and neither is added when empty.
        If HasFinishedPlanGeometry() Then
            lines.Add(geometryValue.FinishedCrest)
            If geometryValue.FinishedShelfOuterFragments IsNot Nothing AndAlso geometryValue.FinishedShelfOuterFragments.Count > 0 Then
                lines.AddRange(geometryValue.FinishedShelfOuterFragments)
            ElseIf geometryValue.FinishedShelfOuter IsNot Nothing AndAlso geometryValue.FinishedShelfOuter.Count > 0 Then
                lines.Add(geometryValue.FinishedShelfOuter)
            End If
        Else
            lines.Add(geometryValue.Crest)
        End If
        Return lines
    End Function

    Private Function HasFinishedPlanGeometry() As Boolean
        Return geometryValue IsNot Nothing AndAlso geometryValue.FinishedCrest IsNot Nothing AndAlso geometryValue.FinishedCrest.Count > 0
    End Function

    Private Function PreviewStairs() As IEnumerable(Of BridgeConeStairGeometryResult)
        ' A single stair being edited overrides the model's stair list; with no model at all the
        ' sequence is empty.
        If stairGeometryValue IsNot Nothing Then Return {stairGeometryValue}
        Return If(geometryValue Is Nothing, Enumerable.Empty(Of BridgeConeStairGeometryResult)(), geometryValue.StairGeometries)
    End Function

    Private Function HasSupportSubtractionResults() As Boolean
        Return geometryValue IsNot Nothing AndAlso geometryValue.SupportSubtractedParts.Count > 0
    End Function

    ''' <summary>
    ''' Flattens the face triangles of all subtracted parts of one kind into one list.
    ''' </summary>
    Private Function SubtractedFaces(kind As BridgeConeSubtractedPartKind) As List(Of List(Of BridgeConeDesignPoint))
        Return geometryValue.SupportSubtractedParts.Where(Function(part) part.Kind = kind).SelectMany(Function(part) part.FaceTriangles).ToList()
    End Function

    Private Sub DrawPlanTriangles(graphics As Graphics, faces As IEnumerable(Of List(Of BridgeConeDesignPoint)), bounds As RectangleF, plotArea As RectangleF, pen As Pen)
        For Each face In faces : DrawPlanLine(graphics, ClosedTriangle(face), bounds, plotArea, pen) : Next
    End Sub

    ''' <summary>
    ''' Closes each triangle, projects it through Project and adds it as a 1.2 px line in the given
    ''' color.
    ''' </summary>
    Private Sub AddProjectedTriangles(target As List(Of ProjectedLine), faces As IEnumerable(Of List(Of BridgeConeDesignPoint)), lineColor As Color)
        For Each face In faces
            target.Add(New ProjectedLine(ClosedTriangle(face).Select(Function(point) Project(point)).ToList(), lineColor, 1.2F))
        Next
    End Sub

    ''' <summary>
    ''' Each cell contributes two closed triangles, its top and its bottom.
    ''' </summary>
    Private Shared Sub AddPlanFacetLines(lines As List(Of IEnumerable(Of BridgeConeDesignPoint)), cells As IEnumerable(Of BridgeConeTerrainConformingCell))
        For Each cell In cells
            lines.Add(ClosedTriangle(cell.TopTriangle))
            lines.Add(ClosedTriangle(cell.BottomTriangle))
        Next
    End Sub

    ''' <summary>
    ''' Appends the first point again so the drawn polyline returns to its start; the input needs at
    ''' least one point, since an empty sequence makes the index lookup throw.
    ''' </summary>
    Private Shared Function ClosedTriangle(points As IEnumerable(Of BridgeConeDesignPoint)) As List(Of BridgeConeDesignPoint)
        Dim triangle = points.ToList()
        triangle.Add(triangle(0))
        Return triangle
    End Function
End Class
