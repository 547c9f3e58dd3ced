' Draws a zoomable, pannable plan view of a road-transition draft and turns mouse actions into
' requests to add guide points or move a guide's extent. Owners push data in through SetDraft (raw
' tables plus a built plan) or SetPlan. Painting, hit-testing and click conversion each rebuild
' the same plan bounds and plot rectangle from that state, so drawn positions and clicks always
' agree. The control never edits guides itself: it raises GuidePointRequested or
' ExtentPointRequested with plan coordinates and expects the owner to push new data back. Adding a
' point, dragging a handle and panning are flags that CancelInteraction clears together, on Escape
' or on lost mouse capture.
Option Strict On
Option Explicit On
Imports System.Drawing.Drawing2D

Friend NotInheritable Class BridgeConeRoadTransitionPlanEditor
    Inherits Control

    ''' <summary>
    ''' Built plan. When present, it takes precedence over the raw source for drawing, and it
    ''' supplies the lines the extent handles sit on.
    ''' </summary>
    Private planValue As BridgeConeRoadTransitionPlanResult
    ''' <summary>
    ''' Raw draft lines. SetDraft stores new lists here, so later edits to the caller's lists do not
    ''' change what is drawn.
    ''' </summary>
    Private rawSourceValue As List(Of BridgeConeDesignPoint)
    Private rawTargetValue As List(Of BridgeConeDesignPoint)
    Private rawLeftGuideValue As List(Of BridgeConeDesignPoint)
    Private rawRightGuideValue As List(Of BridgeConeDesignPoint)
    Private buildSucceededValue As Boolean
    ''' <summary>
    ''' Multiplier on top of the fit-to-plot scale. OnMouseWheel clamps it to 0.2–8.
    ''' </summary>
    Private zoomValue As Double = 1.0R
    ''' <summary>
    ''' Pan offset in screen pixels. It is added after centring, so it does not scale with zoom.
    ''' </summary>
    Private panValue As PointF
    Private panning As Boolean
    ''' <summary>
    ''' Pointer position at the previous pan step. Each move adds only the delta since this point.
    ''' </summary>
    Private lastMouse As Point
    Private addPointMode As Boolean
    ''' <summary>
    ''' Side reported with the next GuidePointRequested.
    ''' </summary>
    Private selectedSide As BridgeConeRoadTransitionGuideSide
    Private extentDragging As Boolean
    Private extentSide As BridgeConeRoadTransitionGuideSide
    ''' <summary>
    ''' Plan-coordinate position of the handle being dragged. It is drawn as a dot and reported on
    ''' release, and is Nothing whenever no drag is active.
    ''' </summary>
    Private pendingExtentPoint As PointF?

    Public Sub New()
        ' ResizeRedraw matters because PlotArea and the fit scale depend on the current Width and
        ' Height.
        DoubleBuffered = True
        BackColor = Color.White
        Dock = DockStyle.Fill
        TabStop = True
        SetStyle(ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or ControlStyles.OptimizedDoubleBuffer, True)
    End Sub

    Public ReadOnly Property PlanResult As BridgeConeRoadTransitionPlanResult
        Get
            Return planValue
        End Get
    End Property

    Public ReadOnly Property LastBuildSucceeded As Boolean
        Get
            Return buildSucceededValue
        End Get
    End Property

    Public Event GuidePointRequested(ByVal side As BridgeConeRoadTransitionGuideSide, ByVal x As Double, ByVal y As Double)
    Public Event ExtentPointRequested(ByVal side As BridgeConeRoadTransitionGuideSide, ByVal x As Double, ByVal y As Double)

    ''' <summary>
    ''' Replaces only the plan and the status flag. Raw lists from the last SetDraft stay in place
    ''' and keep being drawn.
    ''' </summary>
    Friend Sub SetPlan(ByVal result As BridgeConeRoadTransitionPlanResult, ByVal buildSucceeded As Boolean)
        planValue = result
        buildSucceededValue = buildSucceeded
        Invalidate()
    End Sub

    ''' <summary>
    ''' Rebuilds the raw source polyline from the base geometry, copies the raw tables, then
    ''' installs the plan.
    ''' </summary>
    Friend Sub SetDraft(ByVal baseGeometry As BridgeConeDesignGeometryResult,
                        ByVal rawTarget As List(Of BridgeConeDesignPoint),
                        ByVal rawLeftGuide As List(Of BridgeConeDesignPoint),
                        ByVal rawRightGuide As List(Of BridgeConeDesignPoint),
                        ByVal result As BridgeConeRoadTransitionPlanResult,
                        ByVal fullPreview As BridgeConeDesignGeometryResult,
                        ByVal buildSucceeded As Boolean)
        rawSourceValue = CreateRawSource(baseGeometry)
        rawTargetValue = CopyPoints(rawTarget)
        rawLeftGuideValue = CopyPoints(rawLeftGuide)
        rawRightGuideValue = CopyPoints(rawRightGuide)
        ' Reports success only if a full preview also exists. A plan without a preview therefore
        ' shows the "plan available, no preview" status.
        SetPlan(result, buildSucceeded AndAlso fullPreview IsNot Nothing)
    End Sub

    ''' <summary>
    ''' Converts a plan point into a distance along the chosen side's guide. The guide is taken from
    ''' the raw table first, then the plan's full guide, then its active guide. Returns False for
    ''' non-finite input, no usable guide, or a result at or below 1e-12. Example: guide
    ''' (0,0),(10,0) with point (4,3) gives extent 4 and True. Point (-2,1) clamps onto the first
    ''' vertex, gives 0, and returns False.
    ''' </summary>
    Friend Function TryProjectExtent(ByVal side As BridgeConeRoadTransitionGuideSide,
                                     ByVal x As Double,
                                     ByVal y As Double,
                                     ByRef extent As Double) As Boolean
        extent = 0.0R
        If Not IsFinite(x) OrElse Not IsFinite(y) Then
            Return False
        End If

        Dim points As List(Of BridgeConeDesignPoint) = If(side = BridgeConeRoadTransitionGuideSide.Left, rawLeftGuideValue, rawRightGuideValue)
        If points Is Nothing OrElse points.Count < 2 Then
            If planValue Is Nothing Then
                Return False
            End If
            points = If(side = BridgeConeRoadTransitionGuideSide.Left,
                         planValue.FullLeftGuide,
                         planValue.FullRightGuide)
            If points Is Nothing OrElse points.Count < 2 Then
                points = If(side = BridgeConeRoadTransitionGuideSide.Left,
                             planValue.ActiveLeftGuide,
                             planValue.ActiveRightGuide)
            End If
        End If

        extent = ProjectStation(points, x, y)
        ' ProjectStation returns NaN for unusable guides, and IsFinite rejects that here.
        Return IsFinite(extent) AndAlso extent > 1.0E-12
    End Function

    ''' <summary>
    ''' Same raw-then-full fallback as TryProjectExtent, but without the active-guide step. The
    ''' result is a new list, so callers may modify it freely.
    ''' </summary>
    Friend Function GetFullGuide(ByVal side As BridgeConeRoadTransitionGuideSide) As List(Of BridgeConeDesignPoint)
        Dim points As List(Of BridgeConeDesignPoint) = If(side = BridgeConeRoadTransitionGuideSide.Left, rawLeftGuideValue, rawRightGuideValue)
        ' If there is no plan, a raw list with fewer than two points is still returned, as a copy.
        If points Is Nothing OrElse points.Count < 2 Then
            If planValue IsNot Nothing Then
                points = If(side = BridgeConeRoadTransitionGuideSide.Left,
                            planValue.FullLeftGuide,
                            planValue.FullRightGuide)
            End If
        End If

        Return If(points Is Nothing, Nothing, points.ToList())
    End Function

    Friend Sub SetBuildSucceeded(ByVal value As Boolean)
        buildSucceededValue = value
        Invalidate()
    End Sub

    ''' <summary>
    ''' Arms a one-shot click for the given side and abandons any handle drag. Focus is taken so
    ''' that Escape reaches ProcessCmdKey.
    ''' </summary>
    Friend Sub BeginAddGuidePoint(ByVal side As BridgeConeRoadTransitionGuideSide)
        selectedSide = side
        addPointMode = True
        extentDragging = False
        pendingExtentPoint = Nothing
        Cursor = Cursors.Cross
        Focus()
        Invalidate()
    End Sub

    ''' <summary>
    ''' Flags are cleared before capture is released. The OnMouseCaptureChanged that the release
    ''' triggers then finds nothing active and does not call back in. Repaints only if some mode was
    ''' active.
    ''' </summary>
    Friend Sub CancelInteraction()
        Dim wasInteractive As Boolean = addPointMode OrElse extentDragging OrElse panning
        addPointMode = False
        extentDragging = False
        panning = False
        pendingExtentPoint = Nothing
        If Capture Then
            Capture = False
        End If
        Cursor = Cursors.Default
        If wasInteractive Then
            Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Paints in layers: border, then either a placeholder message or the lines, handles, pending
    ''' drag dot and status text.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        e.Graphics.SmoothingMode = SmoothingMode.AntiAlias

        Using border As New Pen(BridgeModernDialogStyle.BorderColor)
            e.Graphics.DrawRectangle(border, 0, 0, Math.Max(0, Width - 1), Math.Max(0, Height - 1))
        End Using

        If Not HasDrawableDraft() Then
            TextRenderer.DrawText(e.Graphics,
                                  "Исправьте таблицы, чтобы увидеть план.",
                                  Font,
                                  ClientRectangle,
                                  BridgeModernDialogStyle.MutedTextColor,
                                  TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
            Return
        End If

        ' Bounds and plot are computed once and shared with every draw call, so all layers use one
        ' transform.
        Dim bounds As RectangleF = PlanBounds()
        Dim plot As RectangleF = PlotArea()
        Using rawPen As New Pen(Color.FromArgb(37, 99, 235), 2.0F)
            Using targetPen As New Pen(Color.FromArgb(5, 150, 105), 2.0F)
                Using rawGuidePen As New Pen(Color.FromArgb(148, 163, 184), 1.2F) With {.DashStyle = DashStyle.Dash}
                    Using activeGuidePen As New Pen(Color.FromArgb(217, 119, 6), 2.2F)
                        DrawLine(e.Graphics, DisplaySource(), bounds, plot, rawPen)
                        ' The displayed target uses the dashed guide pen. The plan's effective
                        ' target section is drawn solid on top of it.
                        DrawLine(e.Graphics, DisplayTarget(), bounds, plot, rawGuidePen)
                        DrawLine(e.Graphics, rawLeftGuideValue, bounds, plot, rawGuidePen)
                        DrawLine(e.Graphics, rawRightGuideValue, bounds, plot, rawGuidePen)
                        If planValue IsNot Nothing Then
                            DrawLine(e.Graphics, planValue.EffectiveTargetSection, bounds, plot, targetPen)
                            DrawLine(e.Graphics, planValue.ActiveLeftGuide, bounds, plot, activeGuidePen)
                            DrawLine(e.Graphics, planValue.ActiveRightGuide, bounds, plot, activeGuidePen)
                        End If
                        ' Handles are drawn after all lines so that they stay visible.
                        DrawExtentHandle(e.Graphics, ExtentHandlePoints(BridgeConeRoadTransitionGuideSide.Left), bounds, plot, BridgeConeRoadTransitionGuideSide.Left)
                        DrawExtentHandle(e.Graphics, ExtentHandlePoints(BridgeConeRoadTransitionGuideSide.Right), bounds, plot, BridgeConeRoadTransitionGuideSide.Right)
                    End Using
                End Using
            End Using
        End Using

        If pendingExtentPoint.HasValue Then
            Dim mapped As PointF = MapPoint(pendingExtentPoint.Value.X, pendingExtentPoint.Value.Y, bounds, plot)
            Using pendingBrush As New SolidBrush(Color.FromArgb(217, 119, 6))
                e.Graphics.FillEllipse(pendingBrush, mapped.X - 5.0F, mapped.Y - 5.0F, 10.0F, 10.0F)
            End Using
        End If

        ' Three states: build succeeded; no plan at all; plan present but no successful full
        ' build.
        Dim status As String = If(buildSucceededValue,
                                  "План и полный предпросмотр актуальны.",
                                  If(planValue Is Nothing, "Черновик плана требует исправления.", "План доступен; полный предпросмотр не построен."))
        TextRenderer.DrawText(e.Graphics,
                              status,
                              Font,
                              New Rectangle(8, 6, Math.Max(0, Width - 16), 24),
                              If(buildSucceededValue, Color.FromArgb(22, 101, 52), Color.FromArgb(180, 83, 9)),
                              TextFormatFlags.EndEllipsis Or TextFormatFlags.SingleLine)
    End Sub

    ''' <summary>
    ''' Middle or right button starts a pan anywhere in the control. Left-button actions count only
    ''' inside the plot area.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        Focus()
        If e.Button = MouseButtons.Middle OrElse e.Button = MouseButtons.Right Then
            panning = True
            lastMouse = e.Location
            Capture = True
            Cursor = Cursors.SizeAll
            Return
        End If

        If e.Button <> MouseButtons.Left OrElse Not HasDrawableDraft() Then
            Return
        End If

        Dim bounds As RectangleF = PlanBounds()
        Dim plot As RectangleF = PlotArea()
        If Not plot.Contains(e.Location) Then
            Return
        End If

        Dim planPoint As PointF = ScreenToPlan(e.Location, bounds, plot)
        ' Add mode takes priority over handle hits and ends after a single click.
        If addPointMode Then
            addPointMode = False
            Cursor = Cursors.Default
            RaiseEvent GuidePointRequested(selectedSide, planPoint.X, planPoint.Y)
            Invalidate()
            Return
        End If

        ' A drag starts only if the press lands within 12 pixels of a handle. The press position
        ' becomes the first pending point.
        Dim handle As BridgeConeRoadTransitionGuideSide? = HitExtentHandle(e.Location, bounds, plot)
        If handle.HasValue Then
            extentDragging = True
            extentSide = handle.Value
            pendingExtentPoint = planPoint
            Capture = True
            Cursor = Cursors.SizeAll
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If panning Then
            ' Example: pan (0,0), last (100,50), pointer now (110,45). Pan becomes (10,-5).
            panValue = New PointF(panValue.X + e.X - lastMouse.X, panValue.Y + e.Y - lastMouse.Y)
            lastMouse = e.Location
            Invalidate()
            Return
        End If

        If extentDragging Then
            ' Positions are not limited to the plot, so a drag can report points outside the
            ' visible area.
            pendingExtentPoint = ScreenToPlan(e.Location, PlanBounds(), PlotArea())
            Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Releasing any button ends a pan. Only a left release commits an extent drag.
    ''' </summary>
    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        If panning Then
            panning = False
            Capture = False
            Cursor = Cursors.Default
            Return
        End If

        If extentDragging AndAlso e.Button = MouseButtons.Left Then
            Dim side As BridgeConeRoadTransitionGuideSide = extentSide
            ' Falls back to the release position if no pending point was recorded.
            Dim point As PointF = If(pendingExtentPoint.HasValue,
                                     pendingExtentPoint.Value,
                                     ScreenToPlan(e.Location, PlanBounds(), PlotArea()))
            ' State is cleared before the event is raised, so handlers that call SetDraft or
            ' BeginAddGuidePoint see an idle control.
            extentDragging = False
            pendingExtentPoint = Nothing
            Capture = False
            Cursor = Cursors.Default
            RaiseEvent ExtentPointRequested(side, point.X, point.Y)
            Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Wheel zoom is ignored during a drag so the transform cannot change under the pending point.
    ''' </summary>
    Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        If extentDragging Then
            Return
        End If
        ' Each notch multiplies or divides by 1.12: 1.0 becomes 1.12, then 1.2544. Zoom keeps the
        ' bounds centre at the plot centre plus the pan offset.
        zoomValue *= If(e.Delta > 0, 1.12, 1.0 / 1.12)
        zoomValue = Math.Max(0.2, Math.Min(8.0, zoomValue))
        Invalidate()
    End Sub

    ''' <summary>
    ''' Losing capture to something else ends a pan or drag without raising ExtentPointRequested.
    ''' </summary>
    Protected Overrides Sub OnMouseCaptureChanged(ByVal e As EventArgs)
        MyBase.OnMouseCaptureChanged(e)
        If Not Capture AndAlso (extentDragging OrElse panning) Then
            CancelInteraction()
        End If
    End Sub

    Protected Overrides Function ProcessCmdKey(ByRef msg As Message, ByVal keyData As Keys) As Boolean
        ' Escape is consumed only while a mode is active. Otherwise it passes on to the base
        ' handling.
        If keyData = Keys.Escape AndAlso (addPointMode OrElse extentDragging OrElse panning) Then
            CancelInteraction()
            Return True
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    ''' <summary>
    ''' Draws a 10-pixel disc at the guide's last vertex, which is also the point HitExtentHandle
    ''' tests against.
    ''' </summary>
    Private Sub DrawExtentHandle(ByVal graphics As Graphics,
                                 ByVal points As List(Of BridgeConeDesignPoint),
                                 ByVal bounds As RectangleF,
                                 ByVal plot As RectangleF,
                                 ByVal side As BridgeConeRoadTransitionGuideSide)
        If points Is Nothing OrElse points.Count < 2 Then
            Return
        End If

        Dim point As PointF = MapPoint(points(points.Count - 1).X, points(points.Count - 1).Y, bounds, plot)
        Using brush As New SolidBrush(If(side = BridgeConeRoadTransitionGuideSide.Left,
                                         Color.FromArgb(220, 38, 38),
                                         Color.FromArgb(124, 58, 237)))
            graphics.FillEllipse(brush, point.X - 5.0F, point.Y - 5.0F, 10.0F, 10.0F)
        End Using
    End Sub

    ''' <summary>
    ''' Returns the first side whose handle lies within 12 screen pixels. When the two handles
    ''' overlap, Left wins.
    ''' </summary>
    Private Function HitExtentHandle(ByVal screenPoint As Point,
                                     ByVal bounds As RectangleF,
                                     ByVal plot As RectangleF) As BridgeConeRoadTransitionGuideSide?
        For Each side In {BridgeConeRoadTransitionGuideSide.Left, BridgeConeRoadTransitionGuideSide.Right}
            Dim points As List(Of BridgeConeDesignPoint) = If(side = BridgeConeRoadTransitionGuideSide.Left,
                                                 ExtentHandlePoints(BridgeConeRoadTransitionGuideSide.Left),
                                                 ExtentHandlePoints(BridgeConeRoadTransitionGuideSide.Right))
            If points Is Nothing OrElse points.Count < 2 Then
                Continue For
            End If

            Dim handlePoint As PointF = MapPoint(points(points.Count - 1).X, points(points.Count - 1).Y, bounds, plot)
            If Math.Sqrt(Math.Pow(screenPoint.X - handlePoint.X, 2) + Math.Pow(screenPoint.Y - handlePoint.Y, 2)) <= 12.0R Then
                Return side
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Lines with fewer than two mapped points are skipped, since DrawLines needs at least two.
    ''' </summary>
    Private Sub DrawLine(ByVal graphics As Graphics,
                         ByVal points As IEnumerable(Of BridgeConeDesignPoint),
                         ByVal bounds As RectangleF,
                         ByVal plot As RectangleF,
                         ByVal pen As Pen)
        If points Is Nothing Then
            Return
        End If
        Dim mapped As PointF() = points.Select(Function(pointValue) MapPoint(pointValue.X, pointValue.Y, bounds, plot)).ToArray()
        If mapped.Length <= 1 Then
            Return
        End If
        ' The clip keeps panned or zoomed lines off the status text and border. Restoring the
        ' saved state stops the clip from affecting later drawing.
        Dim previousClip As GraphicsState = graphics.Save()
        Try
            graphics.SetClip(plot, CombineMode.Intersect)
            graphics.DrawLines(pen, mapped)
        Finally
            graphics.Restore(previousClip)
        End Try
    End Sub

    ''' <summary>
    ''' Bounds cover the displayed source, the displayed target and the plan's lines, but not the
    ''' raw guides, so those can extend past the frame. Example: x 0..100, y 0..20 gives padding
    ''' max(0.5, 8) = 8 and the rectangle (-8,-8,116,36).
    ''' </summary>
    Private Function PlanBounds() As RectangleF
        Dim points As New List(Of BridgeConeDesignPoint)()
        Dim collections As New List(Of List(Of BridgeConeDesignPoint))() From {DisplaySource(), DisplayTarget()}
        If planValue IsNot Nothing Then
            collections.Add(planValue.EffectiveTargetSection)
            collections.Add(planValue.ActiveLeftGuide)
            collections.Add(planValue.ActiveRightGuide)
        End If
        For Each collection As List(Of BridgeConeDesignPoint) In collections
            If collection IsNot Nothing Then
                points.AddRange(collection)
            End If
        Next
        If points.Count = 0 Then
            ' With nothing to frame, the view is a 2×2 square around the origin.
            Return New RectangleF(-1.0F, -1.0F, 2.0F, 2.0F)
        End If

        Dim minX As Double = points.Min(Function(pointValue) pointValue.X)
        Dim maxX As Double = points.Max(Function(pointValue) pointValue.X)
        Dim minY As Double = points.Min(Function(pointValue) pointValue.Y)
        Dim maxY As Double = points.Max(Function(pointValue) pointValue.Y)
        ' The 0.001 floor keeps a single point or a straight line from producing zero size in the
        ' scale division.
        Dim width As Double = Math.Max(0.001, maxX - minX)
        Dim height As Double = Math.Max(0.001, maxY - minY)
        Dim padding As Double = Math.Max(0.5, Math.Max(width, height) * 0.08)
        Return New RectangleF(CSng(minX - padding), CSng(minY - padding), CSng(width + 2.0R * padding), CSng(height + 2.0R * padding))
    End Function

    Private Function PlotArea() As RectangleF
        ' Leaves 12-pixel side and bottom margins and a 34-pixel top band for the status line
        ' drawn at 6..30.
        Return New RectangleF(12.0F, 34.0F, Math.Max(1.0F, Width - 24.0F), Math.Max(1.0F, Height - 46.0F))
    End Function

    ''' <summary>
    ''' Uniform fit scale times zoom, centred in the plot and then panned. Y is flipped so plan Y
    ''' increases upward. Example: bounds (0,0,100,50), plot (12,34,200,200), zoom 1: scale =
    ''' min(2,4) = 2 and the origin is (12,84). Plan (0,50) maps to (12,84) and plan (100,0) maps to
    ''' (212,184).
    ''' </summary>
    Private Function MapPoint(ByVal x As Double,
                              ByVal y As Double,
                              ByVal bounds As RectangleF,
                              ByVal plot As RectangleF) As PointF
        Dim scale As Double = Math.Min(plot.Width / Math.Max(0.001, CDbl(bounds.Width)), plot.Height / Math.Max(0.001, CDbl(bounds.Height))) * zoomValue
        Dim scaledWidth As Double = bounds.Width * scale
        Dim scaledHeight As Double = bounds.Height * scale
        Dim originX As Double = plot.Left + (plot.Width - scaledWidth) * 0.5R + panValue.X
        Dim originY As Double = plot.Top + (plot.Height - scaledHeight) * 0.5R + panValue.Y
        Return New PointF(CSng(originX + (x - bounds.Left) * scale),
                          CSng(originY + (bounds.Bottom - y) * scale))
    End Function

    ''' <summary>
    ''' Exact inverse of MapPoint. Both must use the same scale and origin formulas, or clicks will
    ''' land away from what is drawn.
    ''' </summary>
    Private Function ScreenToPlan(ByVal pointValue As Point,
                                  ByVal bounds As RectangleF,
                                  ByVal plot As RectangleF) As PointF
        Dim scale As Double = Math.Min(plot.Width / Math.Max(0.001, CDbl(bounds.Width)), plot.Height / Math.Max(0.001, CDbl(bounds.Height))) * zoomValue
        Dim scaledWidth As Double = bounds.Width * scale
        Dim scaledHeight As Double = bounds.Height * scale
        Dim originX As Double = plot.Left + (plot.Width - scaledWidth) * 0.5R + panValue.X
        Dim originY As Double = plot.Top + (plot.Height - scaledHeight) * 0.5R + panValue.Y
        Return New PointF(CSng(bounds.Left + (pointValue.X - originX) / scale),
                          CSng(bounds.Bottom - (pointValue.Y - originY) / scale))
    End Function

    Private Shared Function CopyPoints(ByVal source As List(Of BridgeConeDesignPoint)) As List(Of BridgeConeDesignPoint)
        Return If(source Is Nothing, Nothing, source.ToList())
    End Function

    ''' <summary>
    ''' Raw guides alone are enough to draw, even though PlanBounds ignores them.
    ''' </summary>
    Private Function HasDrawableDraft() As Boolean
        Return (DisplaySource() IsNot Nothing AndAlso DisplaySource().Count > 0) _
            OrElse (DisplayTarget() IsNot Nothing AndAlso DisplayTarget().Count > 0) _
            OrElse (rawLeftGuideValue IsNot Nothing AndAlso rawLeftGuideValue.Count > 0) _
            OrElse (rawRightGuideValue IsNot Nothing AndAlso rawRightGuideValue.Count > 0)
    End Function

    Private Function DisplaySource() As List(Of BridgeConeDesignPoint)
        ' The plan's source section wins over the raw source whenever a plan exists.
        Return If(planValue Is Nothing, rawSourceValue, planValue.SourceSection)
    End Function

    Private Function DisplayTarget() As List(Of BridgeConeDesignPoint)
        Dim rawTarget As List(Of BridgeConeDesignPoint) = rawTargetValue
        ' Precedence here is the reverse of DisplaySource: the raw target wins, and the plan's
        ' target is used only when there is no raw one.
        Return If(rawTarget Is Nothing, If(planValue Is Nothing, Nothing, planValue.TargetSection), rawTarget)
    End Function

    ''' <summary>
    ''' Handles follow the plan's active guides when a plan exists, otherwise the raw guides.
    ''' </summary>
    Private Function ExtentHandlePoints(ByVal side As BridgeConeRoadTransitionGuideSide) As List(Of BridgeConeDesignPoint)
        If planValue IsNot Nothing Then
            Return If(side = BridgeConeRoadTransitionGuideSide.Left, planValue.ActiveLeftGuide, planValue.ActiveRightGuide)
        End If
        Return If(side = BridgeConeRoadTransitionGuideSide.Left, rawLeftGuideValue, rawRightGuideValue)
    End Function

    ''' <summary>
    ''' Builds one source polyline: the first grid row reversed, then the last point of each core
    ''' row, then the last grid row forward. Returns an empty list when the grids are missing or too
    ''' small.
    ''' </summary>
    Private Shared Function CreateRawSource(ByVal geometry As BridgeConeDesignGeometryResult) As List(Of BridgeConeDesignPoint)
        Dim source As New List(Of BridgeConeDesignPoint)()
        If geometry Is Nothing OrElse geometry.DesignGrid Is Nothing OrElse geometry.DesignGrid.Count < 2 _
            OrElse geometry.CoreDesignGrid Is Nothing OrElse geometry.CoreDesignGrid.Count = 0 Then
            Return source
        End If
        Dim leftPoints As List(Of BridgeConeDesignPoint) = geometry.DesignGrid(0)
        Dim rightPoints As List(Of BridgeConeDesignPoint) = geometry.DesignGrid(geometry.DesignGrid.Count - 1)
        If leftPoints Is Nothing OrElse rightPoints Is Nothing Then
            Return source
        End If
        For index As Integer = leftPoints.Count - 1 To 0 Step -1
            AddRawSourcePoint(source, leftPoints(index))
        Next
        Dim standardAxisX As Double = Double.NaN
        If geometry.Parameters IsNot Nothing AndAlso geometry.Parameters.StandardReference IsNot Nothing Then
            standardAxisX = geometry.Parameters.StandardReference.AxisX
        End If
        For Each leftSectionPoints As List(Of BridgeConeDesignPoint) In geometry.CoreDesignGrid
            If leftSectionPoints Is Nothing OrElse leftSectionPoints.Count = 0 Then
                Continue For
            End If
            Dim coreSectionLeftPoint As BridgeConeDesignPoint = leftSectionPoints(leftSectionPoints.Count - 1)
            ' Core points are moved onto the standard reference axis X when that value is finite.
            ' Y and Z are kept.
            AddRawSourcePoint(source, New BridgeConeDesignPoint(If(IsFinite(standardAxisX), standardAxisX, coreSectionLeftPoint.X), coreSectionLeftPoint.Y, coreSectionLeftPoint.Z))
        Next
        For Each pointValue As BridgeConeDesignPoint In rightPoints
            AddRawSourcePoint(source, pointValue)
        Next
        Return source
    End Function

    ''' <summary>
    ''' Skips a point only if it exactly equals the last point added. Equal points that are not
    ''' adjacent are kept.
    ''' </summary>
    Private Shared Sub AddRawSourcePoint(ByVal target As List(Of BridgeConeDesignPoint),
                                         ByVal pointValue As BridgeConeDesignPoint)
        If target.Count = 0 Then
            target.Add(pointValue)
            Return
        End If
        Dim previous As BridgeConeDesignPoint = target(target.Count - 1)
        If previous.X <> pointValue.X OrElse previous.Y <> pointValue.Y OrElse previous.Z <> pointValue.Z Then
            target.Add(pointValue)
        End If
    End Sub

    ''' <summary>
    ''' Returns the arc length along the polyline to the closest point on it. Squared distances
    ''' suffice for comparison. Zero-length segments are skipped and add nothing to the length. With
    ''' strict "&lt;", ties keep the earlier segment. Example: (0,0),(3,4),(3,10) and point (5,6):
    ''' the first segment clamps to (3,4) at squared distance 8; the second projects to (3,6) at
    ''' distance 4, giving extent 5+2 = 7.
    ''' </summary>
    Private Shared Function ProjectStation(ByVal points As List(Of BridgeConeDesignPoint),
                                           ByVal x As Double,
                                           ByVal y As Double) As Double
        If points Is Nothing OrElse points.Count < 2 Then
            Return Double.NaN
        End If

        Dim bestDistance As Double = Double.PositiveInfinity
        Dim bestExtent As Double = 0.0R
        Dim cumulative As Double = 0.0R
        For index As Integer = 1 To points.Count - 1
            Dim start As BridgeConeDesignPoint = points(index - 1)
            Dim finish As BridgeConeDesignPoint = points(index)
            ' A single non-finite vertex makes the whole result NaN.
            If Not IsFinite(start.X) OrElse Not IsFinite(start.Y) OrElse Not IsFinite(finish.X) OrElse Not IsFinite(finish.Y) Then
                Return Double.NaN
            End If

            Dim deltaX As Double = finish.X - start.X
            Dim deltaY As Double = finish.Y - start.Y
            Dim lengthSquared As Double = deltaX * deltaX + deltaY * deltaY
            If lengthSquared <= 0.0R Then
                Continue For
            End If
            Dim segmentLength As Double = Math.Sqrt(lengthSquared)
            ' The parameter t is clamped to the segment, so points beyond either end project onto
            ' that endpoint.
            Dim t As Double = Math.Max(0.0R, Math.Min(1.0R, ((x - start.X) * deltaX + (y - start.Y) * deltaY) / lengthSquared))
            Dim projectedX As Double = start.X + t * deltaX
            Dim projectedY As Double = start.Y + t * deltaY
            Dim distance As Double = Math.Pow(x - projectedX, 2.0R) + Math.Pow(y - projectedY, 2.0R)
            If distance < bestDistance Then
                bestDistance = distance
                bestExtent = cumulative + t * segmentLength
            End If
            cumulative += segmentLength
        Next
        Return bestExtent
    End Function

    ''' <summary>
    ''' Accepts any real value, rejecting only NaN and both infinities.
    ''' </summary>
    Private Shared Function IsFinite(ByVal value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function
End Class
