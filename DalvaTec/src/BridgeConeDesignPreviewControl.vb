' Draws a bridge-cone design in one of three views chosen by ViewMode (plan, section and 3D) and
' turns mouse input into plan, section and orbit gestures. Setting Geometry or StairGeometry
' clears the gesture bitmaps, invalidates the 3D scene, refreshes the stair-axis section cache and
' repaints. Geometry also rebuilds the cached plan layout and resets pan and reference bounds.
' Mouse-down is routed by view and button to section-profile interaction, plan panning, plan stair
' dragging, plan clicks or 3D orbiting. The plan helpers map between screen and local plan points
' through PlanBounds and the plot area, and the placement helpers widen the plan reference bounds
' for a while, then restore or drop them when placement ends.
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
''' <summary>
''' Preview control with three pure outlines: plan, representative section and 3D representation.
''' </summary>
Partial Public NotInheritable Class BridgeConeDesignPreviewControl
    Inherits Control
    Private Const DesignedDirectionMinimumScreenSeparation As Single = 28.0F

    ''' <summary>
    ''' Stays Nothing until the Geometry setter receives a non-null value.
    ''' </summary>
    Private geometryValue As BridgeConeDesignGeometryResult
    ''' <summary>
    ''' Built only when the geometry has a non-empty finished surface grid or design grid; otherwise
    ''' it stays Nothing even though the geometry is stored.
    ''' </summary>
    Private cachedPlanLayout As BridgeConePlanGeometryResult
    Private stairGeometryValue As BridgeConeStairGeometryResult
    ''' <summary>
    ''' 0 is plan, 1 is section and 2 is 3D; the ViewMode setter keeps it in 0..2.
    ''' </summary>
    Private viewModeValue As Integer
    Private sectionRoleValue As BridgeConeDesignSectionRole = BridgeConeDesignSectionRole.Front
    ''' <summary>
    ''' Default orbit angles; ResetView writes the same literals back, so a change here needs the
    ''' matching change there.
    ''' </summary>
    Private yawValue As Double = -0.65
    Private pitchValue As Double = 0.42
    Private zoomValue As Double = 1.0
    ''' <summary>
    ''' True only during a left-button orbit started in 3D view.
    ''' </summary>
    Private dragging As Boolean
    ''' <summary>
    ''' Set by a middle or right press in plan view, with mouse capture.
    ''' </summary>
    Private planPanning As Boolean
    Private planDragging As Boolean
    Private planDragKind As Integer
    Private planPan As PointF
    ''' <summary>
    ''' Optional override of the plan extent. Nothing means fit to geometry. The StairGeometry
    ''' setter grows it to include the stair outline, and the placement helpers widen it.
    ''' </summary>
    Private planReferenceBounds As RectangleF?
    ''' <summary>
    ''' Saved by the first IncludePlanPlacementNeighborhood call so EndPlanPlacementNeighborhood can
    ''' restore it; the flag below stops later calls from overwriting the saved value.
    ''' </summary>
    Private planPlacementPreviousBounds As RectangleF?
    Private planPlacementBoundsActive As Boolean
    Private planDragBounds As RectangleF
    Private planDragPlotArea As RectangleF
    ''' <summary>
    ''' Press location used as the reference point for pan and orbit deltas.
    ''' </summary>
    Private lastMouse As Point
    Private planDragGhost As PlanDragGhostState
    ''' <summary>
    ''' Released by ClearGestureBaseBitmaps on dispose and on every geometry or stair geometry
    ''' change.
    ''' </summary>
    Private planDragBaseBitmap As Bitmap
    Private sectionDragBaseBitmap As Bitmap

    ''' <summary>
    ''' Enables direct plan editing of the stair geometry itself.
    ''' </summary>
    Public Property PlanStairEditingEnabled As Boolean
    Friend Property DesignedStairEditingEnabled As Boolean

    ''' <summary>
    ''' Double buffering plus ResizeRedraw repaints the whole drawing on resize without flicker, and
    ''' the control fills its parent.
    ''' </summary>
    Public Sub New()
        DoubleBuffered = True
        BackColor = Color.White
        Dock = DockStyle.Fill
        SetStyle(ControlStyles.ResizeRedraw, True)
    End Sub

    ''' <summary>
    ''' Bitmaps and the context menu are released only on explicit disposal, not from the finalizer
    ''' path.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            ClearGestureBaseBitmaps()
            DisposeStairProfileContextMenu()
        End If
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Gets or sets calculated geometry.
    ''' </summary>
    Public Property Geometry As BridgeConeDesignGeometryResult
        Get
            Return geometryValue
        End Get
        Set(value As BridgeConeDesignGeometryResult)
            ' The old state is cleared before anything that can throw, so a failure in
            ' BridgeConePlanGeometry.Build leaves the control with no geometry rather than a stale
            ' geometry whose plan layout does not match.
            ClearGestureBaseBitmaps()
            BeginStairAxisSectionGeometryGeneration()
            InvalidateThreeDimensionalScene()
            geometryValue = Nothing
            cachedPlanLayout = Nothing
            planReferenceBounds = Nothing
            planPlacementPreviousBounds = Nothing
            planPlacementBoundsActive = False
            planPan = PointF.Empty
            Try
                If value IsNot Nothing Then
                    ' Example: a value whose two grids are both empty or null is still stored, but
                    ' cachedPlanLayout stays Nothing.
                    If (value.FinishedSurfaceGrid IsNot Nothing AndAlso value.FinishedSurfaceGrid.Count > 0) OrElse
                       (value.DesignGrid IsNot Nothing AndAlso value.DesignGrid.Count > 0) Then
                        cachedPlanLayout = BridgeConePlanGeometry.Build(value)
                    End If
                    geometryValue = value
                End If
                ' Also runs for a null value, so the section cache follows the cleared geometry.
                RefreshStairAxisSectionCache()
            Finally
                ' In Finally so the control repaints even when the build or the cache refresh
                ' throws.
                Invalidate()
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets geometry of the stairs.
    ''' </summary>
    Public Property StairGeometry As BridgeConeStairGeometryResult
        Get
            Return stairGeometryValue
        End Get
        Set(value As BridgeConeStairGeometryResult)
            ' Unlike Geometry, this keeps the plan pan and grows the existing reference bounds
            ' only, so the view does not jump.
            ClearGestureBaseBitmaps()
            InvalidateThreeDimensionalScene()
            stairGeometryValue = value
            ' The union is taken only when a reference extent already exists. Example: current X
            ' span 0..10 and stair span 8..14 give 0..14.
            If planReferenceBounds.HasValue AndAlso value IsNot Nothing Then
                Dim stairPlanPoints As List(Of BridgeConeDesignPoint) = StairPlanOutline(value)
                If stairPlanPoints.Count > 0 Then
                    Dim current As RectangleF = planReferenceBounds.Value
                    Dim stairBounds As RectangleF = Bounds2D(stairPlanPoints, False)
                    planReferenceBounds = RectangleF.FromLTRB(Math.Min(current.Left, stairBounds.Left),
                                                              Math.Min(current.Top, stairBounds.Top),
                                                              Math.Max(current.Right, stairBounds.Right),
                                                              Math.Max(current.Bottom, stairBounds.Bottom))
                End If
            End If
            RefreshStairAxisSectionCache()
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Raised when the plan view is clicked outside an active drag interaction.
    ''' </summary>
    Public Event PlanClick As PlanClickEventHandler

    ''' <summary>
    ''' Raised when an openable stair can be dragged in plan view.
    ''' </summary>
    Public Event PlanDragStarted As PlanDragStartedEventHandler

    ''' <summary>
    ''' Raised while a plan stair drag is active.
    ''' </summary>
    Public Event PlanDragMoved As PlanDragMovedEventHandler

    ''' <summary>
    ''' Raised when a plan stair drag ends with mouse release.
    ''' </summary>
    Public Event PlanDragFinished As PlanDragFinishedEventHandler

    ''' <summary>
    ''' Raised when a plan stair drag is cancelled.
    ''' </summary>
    Public Event PlanDragCancelled As PlanDragCancelledEventHandler

    Private Const PlanTitle As String = "План · размеры в метрах"

    Private threeDimensionalGeneration As Long
    ''' <summary>
    ''' Starting at -1 means these cannot equal the generation counters' initial 0.
    ''' </summary>
    Private threeDimensionalSceneGeneration As Long = -1
    Private threeDimensionalLines As IReadOnlyList(Of Preview3DLine)
    Private threeDimensionalPoints As IReadOnlyList(Of BridgeConeDesignPoint)
    Private threeDimensionalFrameValue As BridgeConePreview3DFrame
    Private threeDimensionalFrameGeneration As Long = -1
    Private threeDimensionalFrameViewport As RectangleF
    Private threeDimensionalFrameYaw As Double
    Private threeDimensionalFramePitch As Double
    Private threeDimensionalFrameZoom As Double
    Private hasThreeDimensionalFrameCache As Boolean
    Private stairAxisSectionResultValue As BridgeConeStairAxisSectionResult
    Private stairAxisSectionWarningValue As String = String.Empty
    Private stairAxisSectionBuildCountValue As Integer
    Private stairAxisSectionGeometryGeneration As Long
    Private stairAxisSectionCachedGeneration As Long = -1
    Private stairAxisSectionCachedKey As StairAxisSectionKey
    Private stairAxisSectionHasCache As Boolean
    Private sectionDragging As Boolean
    Private sectionDragHandle As StairProfileHandle
    Private sectionMouseDownStation As Double
    Private sectionMouseDownElevation As Double
    Private sectionFrozenBounds As RectangleF?
    Private sectionFrozenPlotArea As RectangleF?
    Private stairProfileEditingEnabledValue As Boolean
    ''' <summary>
    ''' Internal handles are on by default, while profile editing and endpoint dragging start off.
    ''' </summary>
    Private stairProfileInternalHandlesEnabledValue As Boolean = True
    Private stairProfileEndpointDragEnabledValue As Boolean
    Private profileDragGhost As ProfileDragGhostState
    Private stairProfileContextMenu As ContextMenuStrip

    ''' <summary>
    ''' Gets or sets the view mode: 0 - plan, 1 - section, 2 - 3D.
    ''' </summary>
    Public Property ViewMode As Integer
        Get
            Return viewModeValue
        End Get
        Set(value As Integer)
            ' Clamps rather than rejects: 5 becomes 2 and -1 becomes 0.
            Dim normalizedMode As Integer = Math.Max(0, Math.Min(2, value))
            ' Active gestures are cancelled only on a real mode change, so setting the same mode
            ' during a drag leaves the drag running.
            If normalizedMode <> viewModeValue AndAlso sectionDragging Then
                CancelSectionDrag()
            End If
            If normalizedMode <> viewModeValue AndAlso planDragging Then
                CancelPlanInteraction(True)
            End If
            If normalizedMode <> viewModeValue AndAlso dragging Then
                CancelThreeDimensionalOrbit()
            End If
            viewModeValue = normalizedMode
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets the role of the representative section.
    ''' </summary>
    Public Property SectionRole As BridgeConeDesignSectionRole
        Get
            Return sectionRoleValue
        End Get
        Set(value As BridgeConeDesignSectionRole)
            ' IsDefined rejects numeric values cast to the enum that match no member.
            If Not [Enum].IsDefined(GetType(BridgeConeDesignSectionRole), value) Then
                Throw New ArgumentOutOfRangeException(NameOf(value))
            End If
            sectionRoleValue = value
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Restores the default camera, zoom and plan position.
    ''' </summary>
    Public Sub ResetView()
        ' The orbit is cancelled before the angles are reset. Clearing the pan, reference bounds
        ' and placement state makes the plan refit to the geometry; plan and section drags are
        ' left alone.
        CancelThreeDimensionalOrbit()
        yawValue = -0.65
        pitchValue = 0.42
        zoomValue = 1.0
        planPan = PointF.Empty
        planReferenceBounds = Nothing
        planPlacementPreviousBounds = Nothing
        planPlacementBoundsActive = False
        Invalidate()
    End Sub

    Public Sub CancelPlanDrag()
        CancelPlanInteraction(False)
    End Sub

    Friend Sub SetFreePlanDragGhost(anchorX As Double, anchorY As Double, azimuthDegrees As Double, runLength As Double, width As Double)
        ' The azimuth is measured from +X toward +Y, and the side offset is the direction rotated
        ' 90 degrees times half the width.
        Dim azimuthRadians As Double = azimuthDegrees * Math.PI / 180.0
        Dim directionX As Double = Math.Cos(azimuthRadians)
        Dim directionY As Double = Math.Sin(azimuthRadians)
        ' A negative width is clamped to 0, which collapses the outline to the centre line.
        Dim halfWidth As Double = Math.Max(0.0, width) * 0.5
        Dim startPoint As New BridgeConeDesignPoint(anchorX, anchorY, 0.0)
        Dim endPoint As New BridgeConeDesignPoint(anchorX + directionX * runLength, anchorY + directionY * runLength, 0.0)
        Dim offsetX As Double = -directionY * halfWidth
        Dim offsetY As Double = directionX * halfWidth
        ' Closed rectangle whose first point is repeated. Example: anchor (0,0), azimuth 0, run 4,
        ' width 2 gives (0,1),(4,1),(4,-1),(0,-1),(0,1).
        Dim outline As New List(Of BridgeConeDesignPoint) From {
            New BridgeConeDesignPoint(startPoint.X + offsetX, startPoint.Y + offsetY, 0.0),
            New BridgeConeDesignPoint(endPoint.X + offsetX, endPoint.Y + offsetY, 0.0),
            New BridgeConeDesignPoint(endPoint.X - offsetX, endPoint.Y - offsetY, 0.0),
            New BridgeConeDesignPoint(startPoint.X - offsetX, startPoint.Y - offsetY, 0.0),
            New BridgeConeDesignPoint(startPoint.X + offsetX, startPoint.Y + offsetY, 0.0)
        }
        planDragGhost = New PlanDragGhostState(outline, startPoint, endPoint, endPoint, Color.FromArgb(220, 38, 38), 0, Nothing, 0.0, Nothing, Nothing)
        Invalidate()
    End Sub

    Friend Sub SetDesignedUpperDragGhost(point As BridgeConeDesignPoint)
        ' Only the moving point is set, with no outline or anchor.
        planDragGhost = New PlanDragGhostState(Nothing, Nothing, Nothing, point, Color.FromArgb(37, 99, 235), 0, "Перемещение верха лестницы", 0.0, Nothing, Nothing)
        Invalidate()
    End Sub

    Friend Sub SetDesignedLowerDragGhost(anchor As BridgeConeDesignPoint, point As BridgeConeDesignPoint)
        ' Gives exactly the same ghost as the extent variant.
        SetDesignedLowerExtentDragGhost(anchor, point)
    End Sub

    Friend Sub SetDesignedLowerExtentDragGhost(anchor As BridgeConeDesignPoint, point As BridgeConeDesignPoint)
        planDragGhost = New PlanDragGhostState(Nothing, anchor, point, point, Color.FromArgb(249, 115, 22), 1, "Изменение длины лестницы", 0.0, Nothing, Nothing)
        Invalidate()
    End Sub

    Friend Sub SetDesignedDirectionDragGhost(anchor As BridgeConeDesignPoint, point As BridgeConeDesignPoint, angleRadians As Double)
        planDragGhost = New PlanDragGhostState(Nothing, anchor, point, point, Color.FromArgb(34, 197, 94), 2, "Изменение направления лестницы", angleRadians, Nothing, Nothing)
        Invalidate()
    End Sub

    Friend Sub SetDesignedDirectionDragGhost(anchor As BridgeConeDesignPoint, lower As BridgeConeDesignPoint, point As BridgeConeDesignPoint, angleRadians As Double)
        ' Same as the three-argument overload but also passes the anchor and lower points as the
        ' last two ghost arguments.
        planDragGhost = New PlanDragGhostState(Nothing, anchor, point, point, Color.FromArgb(34, 197, 94), 2, "Изменение направления лестницы", angleRadians, anchor, lower)
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        ' The order matters. In section view a right press always goes to the context menu, and a
        ' left press that starts a profile interaction stops here. Any other section-view press
        ' falls through and matches nothing below.
        If e.Button = MouseButtons.Right AndAlso viewModeValue = 1 Then
            TryShowStairProfileContextMenu(e.Location)
            Return
        End If
        If e.Button = MouseButtons.Left AndAlso viewModeValue = 1 AndAlso TryBeginStairProfileInteraction(e.Location) Then
            Return
        End If
        ' While a plan stair drag is active, every button except left is ignored, so panning
        ' cannot start mid-drag.
        If planDragging AndAlso e.Button <> MouseButtons.Left Then
            Return
        End If
        If viewModeValue = 0 AndAlso (e.Button = MouseButtons.Middle OrElse e.Button = MouseButtons.Right) Then
            planPanning = True
            lastMouse = e.Location
            Capture = True
            Return
        End If
        If e.Button = MouseButtons.Left AndAlso viewModeValue = 0 Then
            ' PlanClick is raised only when the press did not start a stair drag.
            If TryBeginPlanStairDrag(e.Location) Then
                Return
            End If
            RaiseEvent PlanClick(e.Location)
        ElseIf e.Button = MouseButtons.Left AndAlso viewModeValue = 2 Then
            ' Capture keeps move and up events arriving while the cursor leaves the control during
            ' an orbit.
            dragging = True
            lastMouse = e.Location
            Capture = True
        End If
    End Sub

    ''' <summary>
    ''' Projects a screen point near the crest of the given side to an offset along the crest.
    ''' </summary>
    Public Function TryProjectPlanPoint(screenPoint As Point, side As BridgeConeDesignSectionRole, ByRef offset As Double) As Boolean
        ' The offset is left unchanged whenever this returns False.
        If geometryValue Is Nothing OrElse geometryValue.EffectiveCrestBoundary Is Nothing Then
            Return False
        End If
        Dim lines As List(Of IEnumerable(Of BridgeConeDesignPoint)) = PlanGeometryLines()
        Dim bounds As RectangleF = PlanBounds(lines)
        Dim plotArea As RectangleF = PlanPlotArea(PlanInfoArea())
        Dim crestPath As List(Of BridgeConeDesignPoint) = BridgeConeCrestPathGeometry.CrestPath(geometryValue, side)
        Dim distance As Double = Double.PositiveInfinity
        ' Finds the smallest screen distance to the crest polyline segments. A crest path with
        ' fewer than two points leaves the distance infinite, which returns False.
        For index As Integer = 1 To crestPath.Count - 1
            distance = Math.Min(distance, DistanceToSegment(screenPoint, MapPlanPoint(crestPath(index - 1), bounds, plotArea), MapPlanPoint(crestPath(index), bounds, plotArea)))
        Next
        ' The point must lie within 8 pixels of the crest, measured on screen and not in plan
        ' units, so the tolerance stays the same at any plan scale.
        If distance > 8.0 Then
            Return False
        End If
        Dim localPoint As BridgeConeDesignPoint = ScreenToLocalPlan(screenPoint, bounds, plotArea)
        ' Projects the unmapped local point, not the nearest screen point on the crest.
        offset = BridgeConeStairPlacement.ProjectToCrest(geometryValue, side, localPoint)
        Return True
    End Function

    ''' <summary>
    ''' Converts a screen point inside the plan plot area to local plan coordinates.
    ''' </summary>
    Public Function TryGetPlanPoint(screenPoint As Point, ByRef localPoint As BridgeConeDesignPoint) As Boolean
        If geometryValue Is Nothing Then
            Return False
        End If
        Dim lines As List(Of IEnumerable(Of BridgeConeDesignPoint)) = PlanGeometryLines()
        ' No plan points at all means there is no extent to invert, so the call fails.
        If lines.SelectMany(Function(line) line).ToList().Count = 0 Then
            Return False
        End If
        Dim bounds As RectangleF = PlanBounds(lines)
        Dim plotArea As RectangleF = PlanPlotArea(PlanInfoArea())
        ' The match is strict: a point on the plot margin fails here, unlike
        ' TryGetPlanPlacementPoint.
        If Not plotArea.Contains(screenPoint) Then
            Return False
        End If
        localPoint = ScreenToLocalPlan(screenPoint, bounds, plotArea)
        Return True
    End Function

    Friend Function TryGetPlanPlacementPoint(screenPoint As Point, ByRef localPoint As BridgeConeDesignPoint) As Boolean
        If geometryValue Is Nothing Then
            Return False
        End If
        Dim lines As List(Of IEnumerable(Of BridgeConeDesignPoint)) = PlanGeometryLines()
        If Not lines.SelectMany(Function(line) line).Any() Then
            Return False
        End If
        Dim bounds As RectangleF = PlanBounds(lines)
        Dim plotArea As RectangleF = PlanPlotArea(PlanInfoArea())
        Dim hitArea As RectangleF = plotArea
        ' A one-pixel margin around the plot area is accepted so presses on its edge still count.
        hitArea.Inflate(1.0F, 1.0F)
        If Not hitArea.Contains(screenPoint) Then
            Return False
        End If
        ' Clamps into the plot area before mapping. Example: plot left 40 and a press at x 39 maps
        ' as x 40.
        Dim clampedPoint As New Point(CInt(Math.Max(plotArea.Left, Math.Min(plotArea.Right, CSng(screenPoint.X)))),
                                      CInt(Math.Max(plotArea.Top, Math.Min(plotArea.Bottom, CSng(screenPoint.Y)))))
        localPoint = ScreenToLocalPlan(clampedPoint, bounds, plotArea)
        Return True
    End Function

    Friend Sub IncludePlanPlacementNeighborhood(point As BridgeConeDesignPoint, radius As Double)
        ' NaN, infinite, zero or negative radii are ignored and leave the bounds untouched.
        If geometryValue Is Nothing OrElse Double.IsNaN(radius) OrElse Double.IsInfinity(radius) OrElse radius <= 0.0 Then
            Return
        End If
        Dim bounds As RectangleF = PlanBounds(PlanGeometryLines())
        ' Only the first call of a placement session saves the prior bounds; repeated calls keep
        ' that saved value.
        If Not planPlacementBoundsActive Then
            planPlacementPreviousBounds = planReferenceBounds
            planPlacementBoundsActive = True
        End If
        ' Union of the current plan bounds and the square of half-side radius around the point.
        ' Example: bounds X 0..10, point X 12, radius 3 gives X 0..15.
        planReferenceBounds = RectangleF.FromLTRB(CSng(Math.Min(bounds.Left, point.X - radius)),
                                                  CSng(Math.Min(bounds.Top, point.Y - radius)),
                                                  CSng(Math.Max(bounds.Right, point.X + radius)),
                                                  CSng(Math.Max(bounds.Bottom, point.Y + radius)))
        Invalidate()
    End Sub

    Friend Sub EndPlanPlacementNeighborhood(acceptGeometry As Boolean)
        ' Calling this without an active session does nothing, so it can be called more than once.
        If Not planPlacementBoundsActive Then
            Return
        End If
        ' Accepting drops the override so the plan refits to the new geometry; cancelling restores
        ' the bounds saved before placement.
        If acceptGeometry Then
            planReferenceBounds = Nothing
        Else
            planReferenceBounds = planPlacementPreviousBounds
        End If
        planPlacementPreviousBounds = Nothing
        planPlacementBoundsActive = False
        Invalidate()
    End Sub

End Class
