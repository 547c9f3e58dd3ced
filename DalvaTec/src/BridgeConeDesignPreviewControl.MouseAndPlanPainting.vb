' Draws the bridge cone preview and turns mouse input into view changes and editing events. The
' mouse handlers share a set of state flags: section drag, plan drag, plan pan and 3D orbit. Each
' handler checks these flags in a fixed priority order, so only one interaction acts on a given
' event. Plan drags are reported to listeners through PlanDragMoved, PlanDragFinished and
' PlanDragCancelled, in local plan coordinates. OnPaint picks the plan, section or 3D renderer
' from viewModeValue. During a drag it reuses a cached base bitmap and paints only the drag ghost
' over it. DrawPlan then layers the plan geometry, stair outlines, editing handles, labels and
' overlays.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Partial Public NotInheritable Class BridgeConeDesignPreviewControl
    Inherits Control

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        ' Section dragging is checked first and returns early, so a stair profile drag is never
        ' mixed with panning, plan dragging or orbiting.
        If sectionDragging Then
            MoveStairProfileInteraction(e.Location)
            Return
        End If
        If planPanning Then
            ' Panning adds the screen-pixel change since the last event to the pan offset.
            ' lastMouse must be updated every time, or the next move would apply the same delta
            ' again.
            planPan = New PointF(planPan.X + e.X - lastMouse.X, planPan.Y + e.Y - lastMouse.Y)
            lastMouse = e.Location
            Invalidate()
        ElseIf planDragging Then
            ' The drop point is mapped through planDragBounds and planDragPlotArea, which are
            ' frozen for the whole drag. Listeners therefore get coordinates on the same mapping
            ' that DrawPlan uses while dragging.
            RaiseEvent PlanDragMoved(planDragKind, ScreenToLocalPlan(e.Location, planDragBounds, planDragPlotArea))
        ElseIf dragging Then
            ' Orbiting turns 0.012 per pixel, so a 100-pixel horizontal move adds 1.2 to the yaw.
            ' Yaw is left unbounded.
            yawValue += (e.X - lastMouse.X) * 0.012
            ' Pitch is clamped to ±1.35 so the view cannot tip over the vertical. For example,
            ' pitch 1.3 plus a 10-pixel downward move gives 1.42, which is clamped to 1.35.
            pitchValue = Math.Max(-1.35, Math.Min(1.35, pitchValue + (e.Y - lastMouse.Y) * 0.012))
            lastMouse = e.Location
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        ' Only a left-button release ends a section or plan drag. A release of any other button
        ' falls through to the later branches.
        If sectionDragging AndAlso e.Button = MouseButtons.Left Then
            FinishStairProfileInteraction(e.Location)
            Return
        End If
        If planDragging AndAlso e.Button = MouseButtons.Left Then
            ' The kind and drop point are read before the state is reset, because resetting clears
            ' planDragKind. The mapping also still needs the frozen drag bounds.
            Dim kind = planDragKind
            Dim dropPoint = ScreenToLocalPlan(e.Location, planDragBounds, planDragPlotArea)
            ' planDragging is cleared before Capture is released. Releasing capture fires
            ' OnMouseCaptureChanged, and with the flag already false that handler does not treat
            ' the drop as a cancellation.
            planDragging = False
            planDragKind = 0
            ClearPlanDragVisuals()
            Capture = False
            RaiseEvent PlanDragFinished(kind, dropPoint)
        ElseIf dragging Then
            If e.Button = MouseButtons.Left Then
                CancelThreeDimensionalOrbit()
            End If
        Else
            ' Any other release, including one that ends panning, stops panning and releases
            ' capture whatever the button.
            planPanning = False
            Capture = False
        End If
    End Sub

    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        ' Zoom is frozen during plan and section drags, because those drags rely on a fixed screen
        ' mapping.
        If planDragging OrElse sectionDragging Then
            Return
        End If
        ' 0.8928571428571428 is 1/1.12, so one notch in and one notch out return to the same zoom
        ' unless a clamp intervened.
        zoomValue *= If(e.Delta > 0, 1.12, 0.8928571428571428)
        ' Zoom is kept within 0.2–8.0. For example, 7.5 × 1.12 = 8.4, which is stored as 8.0.
        zoomValue = Math.Max(0.2, Math.Min(8.0, zoomValue))
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseCaptureChanged(e As EventArgs)
        MyBase.OnMouseCaptureChanged(e)
        ' Losing capture while an interaction is active, through any cause other than the
        ' handlers' own release, cancels that interaction. Only the first active state in this
        ' order is handled.
        If sectionDragging AndAlso Not Capture Then
            CancelSectionDrag()
        ElseIf planDragging AndAlso Not Capture Then
            ' The argument True makes CancelPlanInteraction raise PlanDragCancelled, so listeners
            ' can undo any preview changes made during the drag.
            CancelPlanInteraction(True)
        ElseIf dragging AndAlso Not Capture Then
            dragging = False
        ElseIf planPanning AndAlso Not Capture Then
            planPanning = False
        End If
    End Sub

    ''' <summary>
    ''' Resets all plan interaction state and drops the drag visuals. It raises PlanDragCancelled
    ''' only when a drag was actually running and the caller asked for notification.
    ''' </summary>
    Private Sub CancelPlanInteraction(notifyCancellation As Boolean)
        ' The flag is saved before it is cleared, so that the notification decision at the end
        ' still knows whether a drag was running.
        Dim planWasDragging = planDragging
        planDragging = False
        planDragKind = 0
        planPanning = False
        ClearPlanDragVisuals()
        ' By the time capture is released here, the flags are already cleared. The capture-change
        ' handler that this triggers then finds no plan drag to cancel a second time.
        If Capture Then
            Capture = False
        End If
        If planWasDragging AndAlso notifyCancellation Then
            RaiseEvent PlanDragCancelled()
        End If
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias
        e.Graphics.Clear(Color.White)
        DrawPreviewBorder(e.Graphics)
        ' A stair counts as designed when its walking profile has at least two points or it has
        ' any components. The current stair and every stair in geometryValue are tested
        ' separately.
        Dim hasDesignedStairs = stairGeometryValue IsNot Nothing AndAlso (stairGeometryValue.WalkingProfile.Count > 1 OrElse stairGeometryValue.Components.Count > 0)
        Dim hasAnyDesignedStairs = geometryValue IsNot Nothing AndAlso geometryValue.StairGeometries.Any(Function(stair) stair.WalkingProfile.Count > 1 OrElse stair.Components.Count > 0)
        ' The placeholder text is shown when there is no geometry at all. It is also shown when
        ' there is no design grid and no stair that counts as designed.
        If geometryValue Is Nothing OrElse (geometryValue.DesignGrid.Count = 0 AndAlso Not hasDesignedStairs AndAlso Not hasAnyDesignedStairs) Then
            TextRenderer.DrawText(e.Graphics, "Предварительный просмотр не сформирован.", Font, ClientRectangle, BridgeModernDialogStyle.MutedTextColor, TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
        ElseIf viewModeValue = 0 Then
            ' During a plan drag the cached base bitmap is blitted and only the ghost is drawn
            ' over it, so mouse moves avoid a full plan redraw. Without a bitmap, DrawPlan runs in
            ' full; it also ends with the ghost.
            If planDragging AndAlso planDragBaseBitmap IsNot Nothing Then
                e.Graphics.DrawImageUnscaled(planDragBaseBitmap, 0, 0)
                DrawPlanDragGhost(e.Graphics)
            Else
                DrawPlan(e.Graphics)
            End If
        ElseIf viewModeValue = 1 Then
            If sectionDragging AndAlso sectionDragBaseBitmap IsNot Nothing Then
                e.Graphics.DrawImageUnscaled(sectionDragBaseBitmap, 0, 0)
                DrawProfileDragGhost(e.Graphics)
            Else
                DrawSection(e.Graphics)
            End If
        Else
            ' Any view mode other than 0 (plan) or 1 (section) is drawn as the 3D view.
            DrawThreeDimensional(e.Graphics)
        End If
    End Sub

    Private Sub DrawPlan(graphics As Graphics)
        Dim lines = PlanGeometryLines()
        Dim previewLayout = PlanLayout
        Dim infoBounds = previewLayout.InfoBounds
        ' While dragging, the frozen bounds and plot area are used instead of ones recomputed from
        ' the lines. Otherwise the mapping could shift under the cursor as the dragged geometry
        ' changes.
        Dim plotBounds = If(planDragging, planDragBounds, PlanBounds(lines))
        Dim plotArea = If(planDragging, planDragPlotArea, previewLayout.PlotBounds)
        ' All pens are created once per paint and disposed when the nested Using blocks end. Only
        ' the stair pens are created inside the loop, once per stair.
        Using assumedCrestPen As New Pen(Color.FromArgb(37, 99, 235), 2.2F)
            Using daylightPen As New Pen(Color.FromArgb(79, 70, 229), 2.2F)
                Using bottomPen As New Pen(Color.FromArgb(5, 150, 105), 2.2F)
                    Using tierPen As New Pen(Color.FromArgb(245, 158, 11), 1.5F) With {.DashStyle = DashStyle.Dash}
                        Using coreFacePen As New Pen(Color.FromArgb(124, 58, 237), 1.7F)
                            Using coreLinePen As New Pen(Color.FromArgb(124, 58, 237), 1.1F) With {.DashStyle = DashStyle.Dash}
                                Using toeFacePen As New Pen(Color.FromArgb(14, 116, 144), 1.7F)
                                    Using toeLinePen As New Pen(Color.FromArgb(14, 116, 144), 1.1F) With {.DashStyle = DashStyle.Dash}
                                        Using jointPen As New Pen(Color.FromArgb(100, 116, 139), 1.0F)
                                            Using roadTransitionPen As New Pen(Color.FromArgb(146, 101, 57), 1.5F)
                                                Using stationPen As New Pen(Color.FromArgb(100, 116, 139), 1.0F) With {.DashStyle = DashStyle.Dash}
                                                    Using axisPen As New Pen(Color.FromArgb(71, 85, 105), 1.7F)
                                                        Dim crestLines = PlanCrestLines()
                                                        ' Without finished plan geometry, only the first
                                                        ' crest line is drawn, and it is drawn first so that
                                                        ' everything else lies on top of it.
                                                        If Not HasFinishedPlanGeometry() Then
                                                            DrawPlanLine(graphics, crestLines(0), plotBounds, plotArea, assumedCrestPen)
                                                        End If
                                                        ' The daylight line is stroked with bottomPen, the
                                                        ' green pen.
                                                        DrawPlanLine(graphics, geometryValue.Daylight, plotBounds, plotArea, bottomPen)
                                                        For Each line In geometryValue.TierBreaklines
                                                            DrawPlanLine(graphics, line, plotBounds, plotArea, tierPen)
                                                        Next
                                                        For Each line In geometryValue.BermBreaklines
                                                            DrawPlanLine(graphics, line, plotBounds, plotArea, tierPen)
                                                        Next
                                                        If geometryValue.RoadTransition IsNot Nothing Then
                                                            DrawPlanLine(graphics, geometryValue.RoadTransition.ActiveLeftGuide, plotBounds, plotArea, roadTransitionPen)
                                                            DrawPlanLine(graphics, geometryValue.RoadTransition.ActiveRightGuide, plotBounds, plotArea, roadTransitionPen)
                                                            DrawPlanLine(graphics, geometryValue.RoadTransition.EffectiveTargetSection, plotBounds, plotArea, roadTransitionPen)
                                                            DrawPlanLine(graphics, geometryValue.RoadTransition.OuterBoundary, plotBounds, plotArea, roadTransitionPen)
                                                        End If
                                                        ' Joint lines come from cachedPlanLayout and are
                                                        ' skipped while it is Nothing.
                                                        If cachedPlanLayout IsNot Nothing Then
                                                            For Each line In cachedPlanLayout.ProtectionLongitudinalJointLines
                                                                DrawPlanLine(graphics, line, plotBounds, plotArea, jointPen)
                                                            Next
                                                            For Each line In cachedPlanLayout.ProtectionTransverseJointLines
                                                                DrawPlanLine(graphics, line, plotBounds, plotArea, jointPen)
                                                            Next
                                                        End If
                                                        ' With finished geometry, every crest line is drawn
                                                        ' late, over the fill and joint lines. The first
                                                        ' uses the assumed-crest pen and the rest use the
                                                        ' daylight pen.
                                                        If HasFinishedPlanGeometry() Then
                                                            For index = 0 To crestLines.Count - 1
                                                                DrawPlanLine(graphics, crestLines(index), plotBounds, plotArea, If(index = 0, assumedCrestPen, daylightPen))
                                                            Next
                                                        End If
                                                        ' When support subtraction results exist, their
                                                        ' triangles replace the facet and grid drawing of
                                                        ' the core and toe. The earthwork core is drawn with
                                                        ' roadTransitionPen, the concrete toe with
                                                        ' coreFacePen and the riprap with toeFacePen.
                                                        If HasSupportSubtractionResults() Then
                                                            DrawPlanTriangles(graphics, SubtractedFaces(BridgeConeSubtractedPartKind.EarthworkCore), plotBounds, plotArea, roadTransitionPen)
                                                            DrawPlanTriangles(graphics, SubtractedFaces(BridgeConeSubtractedPartKind.ConcreteToe), plotBounds, plotArea, coreFacePen)
                                                            DrawPlanTriangles(graphics, SubtractedFaces(BridgeConeSubtractedPartKind.Riprap), plotBounds, plotArea, toeFacePen)
                                                        Else
                                                            Dim coreFaces = AllFacets(True)
                                                            Dim toeFaces = AllFacets(False)
                                                            ' If a part has no facets, its top grids (solid pen)
                                                            ' and bottom grids (dashed pen) are drawn as a
                                                            ' fallback outline.
                                                            If coreFaces.Count > 0 Then
                                                                DrawPlanFacets(graphics, coreFaces, plotBounds, plotArea, coreFacePen, coreLinePen)
                                                            Else
                                                                For Each topGrid In ToeTopGrids(True)
                                                                    DrawPlanGrid(graphics, topGrid, plotBounds, plotArea, coreFacePen)
                                                                Next
                                                                For Each bottomGrid In ToeBottomGrids(True)
                                                                    DrawPlanGrid(graphics, bottomGrid, plotBounds, plotArea, coreLinePen)
                                                                Next
                                                            End If
                                                            If toeFaces.Count > 0 Then
                                                                DrawPlanFacets(graphics, toeFaces, plotBounds, plotArea, toeFacePen, toeLinePen)
                                                            Else
                                                                For Each topGrid In ToeTopGrids(False)
                                                                    DrawPlanGrid(graphics, topGrid, plotBounds, plotArea, toeFacePen)
                                                                Next
                                                                For Each bottomGrid In ToeBottomGrids(False)
                                                                    DrawPlanGrid(graphics, bottomGrid, plotBounds, plotArea, toeLinePen)
                                                                Next
                                                            End If
                                                        End If
                                                        ' The dashed horizontal line at plan Y = 0 spans the
                                                        ' full width of the plot bounds.
                                                        DrawPlanMappedSegment(graphics, New BridgeConeDesignPoint(plotBounds.Left, 0R, 0R), New BridgeConeDesignPoint(plotBounds.Right, 0R, 0R), plotBounds, plotArea, stationPen)
                                                        ' The vertical axis sits at the standard reference
                                                        ' AxisX only when both the standard calculation and
                                                        ' the reference exist. Otherwise it is drawn at X =
                                                        ' 0.
                                                        Dim axisX = If(geometryValue.StandardCalculation IsNot Nothing AndAlso geometryValue.Parameters.StandardReference IsNot Nothing, geometryValue.Parameters.StandardReference.AxisX, 0R)
                                                        DrawPlanMappedSegment(graphics, New BridgeConeDesignPoint(axisX, plotBounds.Top, 0R), New BridgeConeDesignPoint(axisX, plotBounds.Bottom, 0R), plotBounds, plotArea, axisPen)
                                                        For Each designedStair In PreviewStairs()
                                                            Dim stairOutline = StairPlanOutline(designedStair)
                                                            Using stairPen As New Pen(Color.FromArgb(220, 38, 38), 2.4F)
                                                                DrawPlanLine(graphics, stairOutline, plotBounds, plotArea, stairPen)
                                                                For Each stairComponent In designedStair.Components
                                                                    For Each solid In stairComponent.Solids
                                                                        For Each face In solid.Faces
                                                                            DrawPlanLine(graphics, ClosedSolidFace(solid, face), plotBounds, plotArea, stairPen)
                                                                        Next
                                                                    Next
                                                                Next
                                                                ' The setback end lies StartSetback along the stair
                                                                ' direction from the anchor, keeping the anchor's Z.
                                                                Dim stairSetbackEnd = New BridgeConeDesignPoint(designedStair.Anchor.X + designedStair.DirectionX * designedStair.StartSetback, designedStair.Anchor.Y + designedStair.DirectionY * designedStair.StartSetback, designedStair.Anchor.Z)
                                                                ' The dashed setback segment is drawn only when the
                                                                ' setback is above 1e-8. This skips zero and
                                                                ' rounding-level values.
                                                                If designedStair.StartSetback > 0.00000001R Then
                                                                    DrawPlanMappedSegment(graphics, designedStair.Anchor, stairSetbackEnd, plotBounds, plotArea, stationPen)
                                                                End If
                                                                ' The direction marker is at least 1 unit long. For
                                                                ' example, anchor (10, 5), direction (1, 0), setback
                                                                ' 2 and width 0.6 give a setback end of (12, 5) and
                                                                ' a stair end of (13, 5).
                                                                Dim stairEnd = New BridgeConeDesignPoint(stairSetbackEnd.X + designedStair.DirectionX * Math.Max(1.0R, designedStair.Width), stairSetbackEnd.Y + designedStair.DirectionY * Math.Max(1.0R, designedStair.Width), stairSetbackEnd.Z)
                                                                DrawPlanMappedSegment(graphics, stairSetbackEnd, stairEnd, plotBounds, plotArea, stairPen)
                                                                ' Editing handles are drawn only for the stair being
                                                                ' edited, compared by reference to
                                                                ' stairGeometryValue. That stair also needs walking
                                                                ' profile points and a resolved profile.
                                                                If DesignedStairEditingEnabled AndAlso designedStair Is stairGeometryValue AndAlso designedStair.WalkingProfile.Count > 0 AndAlso designedStair.DesignedResolvedProfile IsNot Nothing Then
                                                                    Dim profile = designedStair.DesignedResolvedProfile
                                                                    ' While a handle of a given drag kind is being
                                                                    ' dragged, that handle is not drawn here, because
                                                                    ' the drag ghost shows it instead. Kind 5 is the
                                                                    ' direction handle, kind 3 the anchor and kind 4 the
                                                                    ' end point.
                                                                    If Not planDragging OrElse planDragKind <> 5 Then
                                                                        ' The direction handle is placed in screen space
                                                                        ' from the profile's anchor and end point. The
                                                                        ' dashed green line joins it to the mapped anchor.
                                                                        Dim endHandlePosition = DesignedDirectionHandleScreenPoint(profile.Anchor, profile.EndPoint, plotBounds, plotArea)
                                                                        Dim anchorPosition = MapPlanPoint(profile.Anchor, plotBounds, plotArea)
                                                                        Using stairAxisPen As New Pen(Color.FromArgb(34, 197, 94), 1.5F) With {.DashStyle = DashStyle.Dash}
                                                                            graphics.DrawLine(stairAxisPen, anchorPosition, endHandlePosition)
                                                                        End Using
                                                                        DrawDesignedStairHandleAtScreen(graphics, endHandlePosition, Color.FromArgb(34, 197, 94), 2, BridgeConeStairHandleGeometry.DirectionRadians(profile.Anchor, profile.EndPoint))
                                                                    End If
                                                                    If Not planDragging OrElse planDragKind <> 3 Then
                                                                        DrawDesignedStairHandle(graphics, designedStair.Anchor, plotBounds, plotArea, Color.FromArgb(37, 99, 235), 0, 0R)
                                                                    End If
                                                                    If Not planDragging OrElse planDragKind <> 4 Then
                                                                        DrawDesignedStairHandle(graphics, profile.EndPoint, plotBounds, plotArea, Color.FromArgb(249, 115, 22), 1, 0R)
                                                                    End If
                                                                End If
                                                            End Using
                                                        Next
                                                    End Using
                                                End Using
                                            End Using
                                        End Using
                                    End Using
                                End Using
                            End Using
                        End Using
                    End Using
                End Using
            End Using
        End Using
        ' The axis label is placed at the bottom end of the axis line drawn above, which is X = 0
        ' when there is no standard reference.
        Dim hasAxis = geometryValue.StandardCalculation IsNot Nothing AndAlso geometryValue.Parameters.StandardReference IsNot Nothing
        Dim axisPlanX = If(hasAxis, geometryValue.Parameters.StandardReference.AxisX, 0R)
        Dim axisLabelPosition = MapPlanPoint(New BridgeConeDesignPoint(axisPlanX, plotBounds.Bottom, 0R), plotBounds, plotArea)
        ' With no axis, the label "устой" is drawn 4 px right of and 2 px below that point, in a
        ' fixed 70×20 box without clamping.
        If Not hasAxis Then
            TextRenderer.DrawText(graphics, "устой", Font, New Rectangle(CInt(axisLabelPosition.X) + 4, CInt(axisLabelPosition.Y) + 2, 70, 20), Color.FromArgb(71, 85, 105))
        Else
            ' The plot area edges are rounded inward so the label box stays inside whole pixels of
            ' the plot area. A degenerate area skips the label.
            Dim axisLabelLeft = CInt(Math.Ceiling(plotArea.Left))
            Dim axisLabelTop = CInt(Math.Ceiling(plotArea.Top))
            Dim axisLabelRight = CInt(Math.Floor(plotArea.Right))
            Dim axisLabelBottom = CInt(Math.Floor(plotArea.Bottom))
            If axisLabelRight > axisLabelLeft AndAlso axisLabelBottom > axisLabelTop Then
                Dim axisLabelWidth = Math.Min(140, axisLabelRight - axisLabelLeft)
                Dim axisLabelHeight = Math.Min(20, axisLabelBottom - axisLabelTop)
                Dim axisLabelX = CInt(axisLabelPosition.X) + 4
                ' If the label would overflow the right edge, it flips to the left of the axis.
                ' For example, with a plot area from 10 to 300, a 140-wide label and an axis at x
                ' = 290, the first guess of 294 overflows, so the label moves to 290 − 4 − 140 =
                ' 146.
                If axisLabelX + axisLabelWidth > axisLabelRight Then
                    axisLabelX = CInt(axisLabelPosition.X) - 4 - axisLabelWidth
                End If
                ' A final clamp keeps the label inside the plot area even after flipping. Y is
                ' clamped the same way, so the label stays visible when the axis end point is at
                ' or past the bottom.
                axisLabelX = Math.Max(axisLabelLeft, Math.Min(axisLabelX, axisLabelRight - axisLabelWidth))
                Dim axisLabelY = Math.Max(axisLabelTop, Math.Min(CInt(axisLabelPosition.Y) + 2, axisLabelBottom - axisLabelHeight))
                TextRenderer.DrawText(graphics, "ось типового конуса", Font, New Rectangle(axisLabelX, axisLabelY, axisLabelWidth, axisLabelHeight), Color.FromArgb(71, 85, 105), TextFormatFlags.EndEllipsis Or TextFormatFlags.NoPrefix Or TextFormatFlags.SingleLine)
            End If
        End If
        ' These overlays are painted after the geometry so they stay on top. The drag ghost is
        ' painted last of all.
        DrawCrestElevationMarkers(graphics, plotBounds, plotArea)
        DrawPlanInfo(graphics, infoBounds)
        DrawPlanLayout(graphics, previewLayout)
        DrawPlanScaleBar(graphics, plotBounds, plotArea)
        DrawPlanDragGhost(graphics)
    End Sub

End Class
