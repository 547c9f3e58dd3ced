' Lets the user edit a stair profile in the section view. It maps between model points (station
' along the stair axis, walking elevation) and client pixels, hit-tests handles and flight
' polylines, runs a handle drag from mouse-down through move to finish or cancel, and builds a
' context menu whose commands only raise events. The drag state is shared:
' TryBeginStairProfileInteraction sets the handle, the mouse-down model point and a frozen
' transform; MoveStairProfileInteraction reads them; FinishStairProfileInteraction and
' CancelSectionDrag clear them. The geometry is changed only by handlers of the raised events,
' which can push a preview polyline back through SetProfileDragGhost.
Partial Public NotInheritable Class BridgeConeDesignPreviewControl
    Inherits Control

    Friend Event SectionInsertNodeRequested As SectionInsertNodeRequestedEventHandler
    Friend Event SectionInsertLandingRequested As SectionInsertLandingRequestedEventHandler
    Friend Event SectionCreateEditableRequested As SectionCreateEditableRequestedEventHandler

    Friend Property StairProfileEditingEnabled As Boolean
        Get
            Return stairProfileEditingEnabledValue
        End Get
        Set(ByVal value As Boolean)
            ' Assigning the current value returns early, so no drag is cancelled and no repaint
            ' happens.
            If stairProfileEditingEnabledValue = value Then
                Return
            End If

            stairProfileEditingEnabledValue = value
            ' Disabling editing cancels an active drag of any handle kind, endpoints included.
            If Not value AndAlso sectionDragging Then
                CancelSectionDrag()
            End If
            Invalidate()
        End Set
    End Property

    Friend Property StairProfileInternalHandlesEnabled As Boolean
        Get
            Return stairProfileInternalHandlesEnabledValue
        End Get
        Set(ByVal value As Boolean)
            If stairProfileInternalHandlesEnabledValue = value Then
                Return
            End If

            stairProfileInternalHandlesEnabledValue = value
            ' Disabling internal handles also cancels any active drag, not only drags of internal
            ' handles.
            If Not value AndAlso sectionDragging Then
                CancelSectionDrag()
            End If
            Invalidate()
        End Set
    End Property

    Friend Property StairProfileEndpointDragEnabled As Boolean
        Get
            Return stairProfileEndpointDragEnabledValue
        End Get
        Set(ByVal value As Boolean)
            If stairProfileEndpointDragEnabledValue = value Then
                Return
            End If

            stairProfileEndpointDragEnabledValue = value
            ' Only an active drag of an upper or lower endpoint is cancelled here; drags of other
            ' handles keep going.
            If Not value AndAlso sectionDragging AndAlso sectionDragHandle IsNot Nothing AndAlso
               IsEndpointHandle(sectionDragHandle.Kind) Then
                CancelSectionDrag()
            End If
            Invalidate()
        End Set
    End Property

    Friend ReadOnly Property StairProfilePlotArea As RectangleF
        Get
            ' During a drag this is the frozen plot area; otherwise it is laid out from the
            ' current client size.
            Return CurrentStairProfilePlotArea()
        End Get
    End Property

    ''' <summary>
    ''' Returns False when there is no geometry, no section points or an empty plot area. CInt
    ''' rounds halves to even, so the pixel can differ by one from truncation.
    ''' </summary>
    Friend Function TryMapStairProfilePoint(ByVal station As Double, ByVal walkingElevation As Double,
                                            ByRef point As Point) As Boolean
        Dim bounds As RectangleF = Nothing
        Dim plotArea As RectangleF = Nothing
        If Not TryGetStairProfileTransform(bounds, plotArea) Then
            Return False
        End If

        Dim screenPoint As PointF = MapStairProfilePoint(station, walkingElevation, bounds, plotArea)
        point = New Point(CInt(screenPoint.X), CInt(screenPoint.Y))
        Return True
    End Function

    ''' <summary>
    ''' Inverse of TryMapStairProfilePoint; the result keeps its fractions. While a drag is active
    ''' it uses the frozen transform, so mouse moves stay consistent even if the geometry changes
    ''' under the drag.
    ''' </summary>
    Friend Function TryGetStairProfilePoint(ByVal point As Point, ByRef station As Double,
                                            ByRef walkingElevation As Double) As Boolean
        Dim bounds As RectangleF = Nothing
        Dim plotArea As RectangleF = Nothing
        If Not TryGetStairProfileTransform(bounds, plotArea) Then
            Return False
        End If

        UnmapStairProfilePoint(point, bounds, plotArea, station, walkingElevation)
        Return True
    End Function

    Friend Sub CancelSectionDrag()
        ' With no active drag, the ghost and base bitmap are still cleared, but no cancel event is
        ' raised.
        If Not sectionDragging OrElse sectionDragHandle Is Nothing Then
            ClearProfileDragVisuals()
            Return
        End If

        ' The handle is copied before the field is cleared, because the event needs its original
        ' station and elevation.
        Dim handle As StairProfileHandle = sectionDragHandle
        sectionDragging = False
        sectionDragHandle = Nothing
        sectionFrozenBounds = Nothing
        sectionFrozenPlotArea = Nothing
        ClearProfileDragVisuals()
        If Capture Then
            Capture = False
        End If

        ' The event fires after all drag state is reset, so handlers see an idle control and get
        ' the handle's pre-drag position.
        RaiseEvent SectionDragCancelled(handle.Kind, handle.Id, handle.Station, handle.Elevation)
        Invalidate()
    End Sub

    ''' <summary>
    ''' Rebuilds the menu from scratch on every call and returns False when nothing was shown. The
    ''' point is in client coordinates, as Show(Me, point) expects. A handle hit takes priority: a
    ''' landing-chain handle gives landing commands, and any other handle suppresses the menu rather
    ''' than falling through to the flight beneath it.
    ''' </summary>
    Private Function TryShowStairProfileContextMenu(ByVal screenPoint As Point) As Boolean
        EnsureStairProfileContextMenu()
        ' Items are cleared before the guard, so commands built for an earlier geometry can never
        ' stay clickable.
        ClearStairProfileContextMenuItems()
        If Not CanExecuteStairProfileContextCommand(stairGeometryValue) Then
            Return False
        End If

        ' The geometry snapshot is what the landing commands are checked against.
        Dim geometry As BridgeConeStairGeometryResult = stairGeometryValue
        If StairProfileInternalHandlesEnabled Then
            Dim handle As StairProfileHandle = HitStairProfileHandle(screenPoint)
            If handle IsNot Nothing Then
                ' A non-landing handle ends the search here; the flight under it is not offered.
                If handle.Kind <> BridgeConeStairProfileHandleKind.LandingChain Then
                    Return False
                End If

                AddStairProfileLandingContextCommands(geometry, handle.Id)
                Return ShowStairProfileContextMenu(screenPoint)
            End If
        End If

        Dim flightHit As StairProfileFlightHit = HitStairProfileFlight(screenPoint)
        If flightHit Is Nothing Then
            Return False
        End If

        ' Without internal handles, only conversion to an editable profile is offered; with them,
        ' node insertion is offered at the hit point.
        If Not StairProfileInternalHandlesEnabled Then
            AddStairProfileContextCommand("BridgeConeStairCreateEditableMenuItem",
                                          "Создать редактируемый профиль",
                                          "Создать явные узлы и участки из текущего расчётного профиля.",
                                          Sub() RaiseEvent SectionCreateEditableRequested())
        Else
            ' The lambda captures the hit, so the event carries the segment id, station and
            ' interpolated elevation from the moment of the right-click.
            AddStairProfileContextCommand("BridgeConeStairInsertNodeMenuItem",
                                          "Вставить узел",
                                          "Разделить выбранный марш в указанной точке.",
                                          Sub() RaiseEvent SectionInsertNodeRequested(flightHit.FlightId,
                                                                                       flightHit.Station,
                                                                                       flightHit.Elevation))
        End If

        Return ShowStairProfileContextMenu(screenPoint)
    End Function

    Private Sub AddStairProfileLandingContextCommands(ByVal expectedGeometry As BridgeConeStairGeometryResult,
                                                      ByVal nodeId As String)
        ' A missing compiled profile, nodes or segments list adds nothing, and the caller then
        ' shows no menu.
        Dim compiled As BridgeConeStairCompiledProfile = expectedGeometry.DesignedCompiledProfile
        If compiled Is Nothing OrElse compiled.Nodes Is Nothing OrElse compiled.Segments Is Nothing Then
            Return
        End If

        ' Only interior nodes are searched. With 4 nodes, indices 1 and 2 are tried, so a first or
        ' last node id leaves nodeIndex at -1.
        Dim nodeIndex As Integer = -1
        For i As Integer = 1 To compiled.Nodes.Count - 2
            If String.Equals(compiled.Nodes(i).Id, nodeId, StringComparison.Ordinal) Then
                nodeIndex = i
                Exit For
            End If
        Next
        If nodeIndex <= 0 OrElse nodeIndex >= compiled.Nodes.Count - 1 Then
            Return
        End If

        ' Segments(i - 1) is treated as the segment ending at node i and Segments(i) as the one
        ' starting there. The Count checks guard a Segments list shorter than the node list.
        Dim previousSegmentOk As Boolean =
            nodeIndex - 1 < compiled.Segments.Count AndAlso
            compiled.Segments(nodeIndex - 1).Kind = BridgeConeStairDesignedSegmentKind.Flight
        Dim nextSegmentOk As Boolean =
            nodeIndex < compiled.Segments.Count AndAlso
            compiled.Segments(nodeIndex).Kind = BridgeConeStairDesignedSegmentKind.Flight

        ' Each side is offered only when its neighbouring segment is a flight. If neither side is,
        ' no item is added and ShowStairProfileContextMenu returns False.
        If previousSegmentOk Then
            AddStairProfileContextCommand("BridgeConeStairInsertLandingBeforeMenuItem",
                                          "Вставить площадку перед узлом",
                                          "Укоротить предыдущий марш и вставить площадку.",
                                          Sub() RaiseEvent SectionInsertLandingRequested(nodeId, BridgeConeStairLandingInsertionSide.Before))
        End If
        If nextSegmentOk Then
            AddStairProfileContextCommand("BridgeConeStairInsertLandingAfterMenuItem",
                                          "Вставить площадку после узла",
                                          "Укоротить следующий марш и вставить площадку.",
                                          Sub() RaiseEvent SectionInsertLandingRequested(nodeId, BridgeConeStairLandingInsertionSide.After))
        End If
    End Sub

    ''' <summary>
    ''' Finds the flight walking polyline closest to the cursor in pixels, within 12 px. The hit's
    ''' station comes from the projected polyline. The elevation is interpolated between the
    ''' compiled segment's start and end nodes rather than read off the drawn polyline. Example:
    ''' nodes at stations 2.0 and 6.0 with walking elevations 1.0 and 3.0, and a hit at station 3.0:
    ''' nodeFraction is 0.25, so the elevation is 1.5.
    ''' </summary>
    Private Function HitStairProfileFlight(ByVal screenPoint As Point) As StairProfileFlightHit
        Dim stair As BridgeConeStairGeometryResult = stairGeometryValue
        If stair Is Nothing OrElse stair.DesignedCompiledProfile Is Nothing OrElse stair.Flights Is Nothing Then
            Return Nothing
        End If

        Dim directionX As Double
        Dim directionY As Double
        If Not TryNormalizeStairAxisDirection(stair, directionX, directionY) Then
            Return Nothing
        End If

        Dim bounds As RectangleF = Nothing
        Dim plotArea As RectangleF = Nothing
        If Not TryGetStairProfileTransform(bounds, plotArea) Then
            Return Nothing
        End If

        Dim bestHit As StairProfileFlightHit = Nothing
        ' The pixel tolerance. Each accepted hit shrinks it to its own distance, and an equal
        ' distance replaces the earlier hit, so the later segment wins ties.
        Dim bestDistance As Double = 12.0
        For Each flight As BridgeConeStairFlightGeometry In stair.Flights
            ' Flights without a source segment id or with fewer than two walking points cannot
            ' give a usable hit.
            If String.IsNullOrWhiteSpace(flight.SourceSegmentId) OrElse
               flight.WalkingProfile Is Nothing OrElse flight.WalkingProfile.Count < 2 Then
                Continue For
            End If
            Dim sourceSegmentId As String = flight.SourceSegmentId
            ' The first compiled segment whose id matches ordinally supplies the station range and
            ' end-node elevations.
            Dim sourceSegment As BridgeConeStairCompiledProfileSegment =
                System.Linq.Enumerable.FirstOrDefault(stair.DesignedCompiledProfile.Segments,
                                                      Function(segment) String.Equals(
                                                          segment.Id,
                                                          sourceSegmentId,
                                                          StringComparison.Ordinal))
            If sourceSegment Is Nothing Then
                Continue For
            End If

            Dim firstNode As BridgeConeStairCompiledProfileNode =
                stair.DesignedCompiledProfile.Nodes(sourceSegment.StartNodeIndex)
            Dim lastNode As BridgeConeStairCompiledProfileNode =
                stair.DesignedCompiledProfile.Nodes(sourceSegment.EndNodeIndex)
            Dim points As List(Of BridgeConeDesignPoint) =
                ProjectStairProfilePoints(flight.WalkingProfile, stair, directionX, directionY)
            For i As Integer = 1 To points.Count - 1
                Dim first As PointF = RoundedProfileScreenPoint(points(i - 1), bounds, plotArea)
                Dim last As PointF = RoundedProfileScreenPoint(points(i), bounds, plotArea)
                Dim fraction As Double = 0.0
                Dim distance As Double = 0.0
                If Not TryScreenSegmentFraction(screenPoint, first, last, fraction, distance) OrElse
                   distance > bestDistance Then
                    Continue For
                End If

                ' The screen fraction is applied in model units. This holds because
                ' MapStairProfilePoint uses one scale for both axes, apart from pixel rounding.
                Dim station As Double = points(i - 1).X + fraction * (points(i).X - points(i - 1).X)
                ' A hit at or beyond either end node's station is rejected, so an inserted node
                ' always falls strictly inside the segment.
                If station <= firstNode.Station OrElse station >= lastNode.Station Then
                    Continue For
                End If

                Dim nodeFraction As Double = (station - firstNode.Station) /
                                             (lastNode.Station - firstNode.Station)
                Dim elevation As Double = firstNode.WalkingElevation +
                                          nodeFraction * (lastNode.WalkingElevation - firstNode.WalkingElevation)
                bestHit = New StairProfileFlightHit(flight.SourceSegmentId, station, elevation)
                bestDistance = distance
            Next
        Next

        Return bestHit
    End Function

    Private Shared Function RoundedProfileScreenPoint(ByVal point As BridgeConeDesignPoint,
                                                      ByVal bounds As RectangleF,
                                                      ByVal plotArea As RectangleF) As PointF
        Dim rawPoint As PointF = MapStairProfilePoint(point.X, point.Y, bounds, plotArea)
        ' Rounds to whole pixels, so distances are measured on the same integer grid as the mouse
        ' point.
        Return New PointF(CSng(Math.Round(CDbl(rawPoint.X))), CSng(Math.Round(CDbl(rawPoint.Y))))
    End Function

    ''' <summary>
    ''' Projects the point onto the segment and clamps the fraction to [0, 1], so the distance is to
    ''' the nearest point of the segment, not of the infinite line. Example: first (0,0), last
    ''' (10,0), point (4,3) gives fraction 0.4 and distance 3; point (15,0) clamps to 1 and gives
    ''' distance 5.
    ''' </summary>
    Private Shared Function TryScreenSegmentFraction(ByVal point As Point,
                                                     ByVal first As PointF,
                                                     ByVal last As PointF,
                                                     ByRef fraction As Double,
                                                     ByRef distance As Double) As Boolean
        Dim dx As Double = CDbl(last.X - first.X)
        Dim dy As Double = CDbl(last.Y - first.Y)
        Dim lengthSquared As Double = dx * dx + dy * dy
        ' Segments whose ends round to the same pixel are rejected rather than divided by a zero
        ' length.
        If lengthSquared <= 0.000001 Then
            Return False
        End If

        fraction = Math.Max(0.0,
                            Math.Min(1.0,
                                     ((point.X - first.X) * dx +
                                      (point.Y - first.Y) * dy) / lengthSquared))
        Dim projectedX As Double = CDbl(first.X) + dx * fraction
        Dim projectedY As Double = CDbl(first.Y) + dy * fraction
        distance = Math.Sqrt(Math.Pow(CDbl(point.X) - projectedX, 2.0) +
                             Math.Pow(CDbl(point.Y) - projectedY, 2.0))
        Return True
    End Function

    Private Function CanExecuteStairProfileContextCommand(ByVal expectedGeometry As BridgeConeStairGeometryResult) As Boolean
        ' The geometry must be the current one by reference, editing must be on, view mode 1 must
        ' be active, no drag or pan of any kind may be running, and the control must not be
        ' disposed or disposing.
        Return expectedGeometry IsNot Nothing AndAlso
               ReferenceEquals(expectedGeometry, stairGeometryValue) AndAlso
               StairProfileEditingEnabled AndAlso
               viewModeValue = 1 AndAlso
               Not sectionDragging AndAlso
               Not planDragging AndAlso
               Not planPanning AndAlso
               Not dragging AndAlso
               Not IsDisposed AndAlso
               Not Disposing
    End Function

    Private Sub EnsureStairProfileContextMenu()
        ' One menu is created lazily and reused; only its items are rebuilt.
        If stairProfileContextMenu IsNot Nothing Then
            Return
        End If

        stairProfileContextMenu = New ContextMenuStrip() With {
            .ShowImageMargin = False,
            .ShowCheckMargin = False,
            .ShowItemToolTips = True
        }
    End Sub

    Private Sub AddStairProfileContextCommand(ByVal name As String, ByVal text As String,
                                              ByVal toolTip As String, ByVal action As Action)
        Dim item As New ToolStripMenuItem(text) With {
            .Name = name,
            .ToolTipText = toolTip
        }
        ' Each click runs the action captured when the item was built.
        AddHandler item.Click, Sub() action()
        stairProfileContextMenu.Items.Add(item)
    End Sub

    Private Function ShowStairProfileContextMenu(ByVal screenPoint As Point) As Boolean
        ' An empty menu is not shown, which lets callers report that nothing happened.
        If stairProfileContextMenu.Items.Count = 0 Then
            Return False
        End If

        stairProfileContextMenu.Show(Me, screenPoint)
        Return True
    End Function

    Private Sub ClearStairProfileContextMenuItems()
        ' Expects the menu to exist already, as EnsureStairProfileContextMenu guarantees. The
        ' items are copied to an array before clearing, because Clear removes them without
        ' disposing them.
        stairProfileContextMenu.Close()
        Dim items() As ToolStripItem = stairProfileContextMenu.Items.Cast(Of ToolStripItem)().ToArray()
        stairProfileContextMenu.Items.Clear()
        For Each item As ToolStripItem In items
            item.Dispose()
        Next
    End Sub

    Private Sub DisposeStairProfileContextMenu()
        ' Does nothing if the menu was never created or was already released.
        If stairProfileContextMenu Is Nothing Then
            Return
        End If

        ClearStairProfileContextMenuItems()
        stairProfileContextMenu.Dispose()
        stairProfileContextMenu = Nothing
    End Sub

    ''' <summary>
    ''' Returns True when the click was consumed. An endpoint handle always raises
    ''' SectionHandleClicked; with endpoint drag disabled the click stops there. Otherwise the
    ''' transform is frozen, the mouse-down model point is recorded, the mouse is captured and
    ''' SectionDragStarted is raised. Returns False if no transform is available, even after the
    ''' click event has fired for an endpoint.
    ''' </summary>
    Private Function TryBeginStairProfileInteraction(ByVal screenPoint As Point) As Boolean
        If Not StairProfileEditingEnabled OrElse viewModeValue <> 1 Then
            Return False
        End If

        Dim handle As StairProfileHandle = HitStairProfileHandle(screenPoint)
        If handle Is Nothing Then
            Return False
        End If

        If handle.Kind = BridgeConeStairProfileHandleKind.UpperEndpoint OrElse
           handle.Kind = BridgeConeStairProfileHandleKind.LowerEndpoint Then
            RaiseEvent SectionHandleClicked(handle.Kind, handle.Id, handle.Station, handle.Elevation)
            If Not StairProfileEndpointDragEnabled Then
                Return True
            End If
        End If

        Dim bounds As RectangleF = Nothing
        Dim plotArea As RectangleF = Nothing
        If Not TryGetStairProfileTransform(bounds, plotArea) Then
            Return False
        End If

        ' Leftover ghost and bitmap from an earlier drag are dropped before the new drag starts.
        ClearProfileDragVisuals()
        sectionFrozenBounds = bounds
        sectionFrozenPlotArea = plotArea
        ' The mouse-down point is unmapped with the just-frozen transform, the same one every
        ' later move uses.
        UnmapStairProfilePoint(screenPoint, bounds, plotArea, sectionMouseDownStation, sectionMouseDownElevation)
        sectionDragHandle = handle
        sectionDragging = True
        Capture = True
        RaiseEvent SectionDragStarted(handle.Kind, handle.Id, handle.Station, handle.Elevation)
        ' A SectionDragStarted handler may cancel the drag, so the base bitmap is captured only if
        ' the drag is still active.
        If sectionDragging Then
            CaptureSectionDragBase()
        End If

        Return True
    End Function

    ''' <summary>
    ''' Adds the model-space mouse delta since mouse-down to the handle's original position.
    ''' Endpoints keep their station, and fixed-elevation handles keep their elevation. Example:
    ''' handle at (5.0, 2.0), mouse-down at (5.1, 2.05), cursor now at (5.6, 2.35) gives (5.5, 2.3);
    ''' for an endpoint it gives (5.0, 2.3). Nothing is repainted here.
    ''' </summary>
    Private Sub MoveStairProfileInteraction(ByVal screenPoint As Point)
        If Not sectionDragging OrElse sectionDragHandle Is Nothing Then
            Return
        End If

        Dim station As Double
        Dim elevation As Double
        If Not TryGetStairProfilePoint(screenPoint, station, elevation) Then
            Return
        End If

        station = sectionDragHandle.Station + station - sectionMouseDownStation
        elevation = sectionDragHandle.Elevation + elevation - sectionMouseDownElevation
        If IsEndpointHandle(sectionDragHandle.Kind) Then
            station = sectionDragHandle.Station
        End If
        If sectionDragHandle.FixedElevation Then
            elevation = sectionDragHandle.Elevation
        End If
        RaiseEvent SectionDragMoved(sectionDragHandle.Kind, sectionDragHandle.Id, station, elevation)
    End Sub

    ''' <summary>
    ''' Uses the same delta rule as MoveStairProfileInteraction. If the release point cannot be
    ''' mapped, the handle's original position is reported. The final point is computed before
    ''' sectionDragging is cleared, because the frozen transform is used only while it is True.
    ''' </summary>
    Private Sub FinishStairProfileInteraction(ByVal screenPoint As Point)
        If Not sectionDragging OrElse sectionDragHandle Is Nothing Then
            Return
        End If

        Dim handle As StairProfileHandle = sectionDragHandle
        Dim newStation As Double = handle.Station
        Dim newElevation As Double = handle.Elevation
        Dim station As Double
        Dim elevation As Double
        If TryGetStairProfilePoint(screenPoint, station, elevation) Then
            newStation += station - sectionMouseDownStation
            newElevation += elevation - sectionMouseDownElevation
        End If
        If IsEndpointHandle(handle.Kind) Then
            newStation = handle.Station
        End If
        If handle.FixedElevation Then
            newElevation = handle.Elevation
        End If

        sectionDragging = False
        sectionDragHandle = Nothing
        ClearProfileDragVisuals()
        If Capture Then
            Capture = False
        End If

        ' The Finally resets the frozen transform and repaints even if a SectionDragFinished
        ' handler throws.
        Try
            RaiseEvent SectionDragFinished(handle.Kind, handle.Id, newStation, newElevation)
        Finally
            sectionFrozenBounds = Nothing
            sectionFrozenPlotArea = Nothing
            Invalidate()
        End Try
    End Sub

    ''' <summary>Задать временную полилинию пути.</summary>
    Friend Sub SetProfileDragGhost(ByVal compiled As BridgeConeStairCompiledProfile)
        ' Null or empty input leaves the current ghost as it is rather than clearing it. The ghost
        ' follows the node order as (station, walking elevation, 0).
        If compiled Is Nothing OrElse compiled.Nodes Is Nothing OrElse compiled.Nodes.Count = 0 Then
            Return
        End If
        profileDragGhost = New ProfileDragGhostState(compiled.Nodes.Select(Function(node) New BridgeConeDesignPoint(
            node.Station,
            node.WalkingElevation,
            0.0)).ToList())
        Invalidate()
    End Sub

    Private Shared Function IsEndpointHandle(ByVal kind As BridgeConeStairProfileHandleKind) As Boolean
        Return kind = BridgeConeStairProfileHandleKind.UpperEndpoint OrElse
               kind = BridgeConeStairProfileHandleKind.LowerEndpoint
    End Function

    Private Sub ClearProfileDragVisuals()
        ' The base bitmap is disposed here, so any code holding it must not use it after a drag
        ' ends or is cancelled.
        profileDragGhost = Nothing
        If sectionDragBaseBitmap IsNot Nothing Then
            sectionDragBaseBitmap.Dispose()
            sectionDragBaseBitmap = Nothing
        End If
        Invalidate()
    End Sub

    Private Function CurrentStairProfilePlotArea() As RectangleF
        If sectionDragging AndAlso sectionFrozenPlotArea.HasValue Then
            Return sectionFrozenPlotArea.Value
        End If

        ' A non-blank section warning pushes the plot down by 38 px. Example: a 600x400 client
        ' with no warning gives top 74, bottom max(114, 366) = 366 and rectangle (18, 74, 564,
        ' 292). Width and height never go below 40.
        Dim warningHeight As Single =
            If(String.IsNullOrWhiteSpace(stairAxisSectionWarningValue), 0.0F, 38.0F)
        Dim top As Single = 74.0F + warningHeight
        Dim bottom As Single = Math.Max(top + 40.0F, ClientSize.Height - 34.0F)
        Return New RectangleF(18.0F,
                              top,
                              Math.Max(40.0F, ClientSize.Width - 36.0F),
                              Math.Max(40.0F, bottom - top))
    End Function

    ''' <summary>
    ''' Model bounds enclose every section point, padded 4% horizontally and 7% vertically, at least
    ''' 0.05 per side. Example: a 10 by 3 extent gets 0.4 and 0.21 of padding.
    ''' </summary>
    Private Function TryGetStairProfileTransform(ByRef bounds As RectangleF, ByRef plotArea As RectangleF) As Boolean
        If stairGeometryValue Is Nothing Then
            Return False
        End If

        ' During a drag the transform captured at mouse-down is reused, so the view does not
        ' rescale while handlers reshape the geometry.
        If sectionDragging AndAlso sectionFrozenBounds.HasValue AndAlso sectionFrozenPlotArea.HasValue Then
            bounds = sectionFrozenBounds.Value
            plotArea = sectionFrozenPlotArea.Value
            Return True
        End If

        Dim slice As List(Of BridgeConeDesignPoint) = StairProfileSectionPoints(stairGeometryValue)
        If slice.Count = 0 Then
            Return False
        End If

        bounds = Bounds2D(slice, False)
        Dim horizontalPadding As Double = Math.Max(0.05, bounds.Width * 0.04)
        Dim verticalPadding As Double = Math.Max(0.05, bounds.Height * 0.07)
        bounds = RectangleF.FromLTRB(CSng(bounds.Left - horizontalPadding),
                                     CSng(bounds.Top - verticalPadding),
                                     CSng(bounds.Right + horizontalPadding),
                                     CSng(bounds.Bottom + verticalPadding))
        plotArea = CurrentStairProfilePlotArea()

        Return plotArea.Width > 0.0F AndAlso plotArea.Height > 0.0F
    End Function

    ''' <summary>
    ''' The combined list feeds the extents in TryGetStairProfileTransform. It is empty when the
    ''' axis direction is unusable, and that makes the transform fail.
    ''' </summary>
    Private Function StairProfileSectionPoints(ByVal stair As BridgeConeStairGeometryResult) As List(Of BridgeConeDesignPoint)
        Dim directionX As Double
        Dim directionY As Double
        If Not TryNormalizeStairAxisDirection(stair, directionX, directionY) Then
            Return New List(Of BridgeConeDesignPoint)()
        End If

        Dim result As New List(Of BridgeConeDesignPoint)()
        result.AddRange(ProjectStairProfilePoints(stair.WalkingProfile, stair, directionX, directionY))
        result.AddRange(ProjectStairProfilePoints(stair.BearingProfile, stair, directionX, directionY))
        For Each line As List(Of BridgeConeDesignPoint) In StairComponentSectionLines(stair, directionX, directionY)
            result.AddRange(line)
        Next
        For Each line As List(Of BridgeConeDesignPoint) In StairAxisSectionLines(True)
            result.AddRange(line)
        Next
        For Each line As List(Of BridgeConeDesignPoint) In StairAxisSectionLines(False)
            result.AddRange(line)
        Next
        Return result
    End Function

    Private Shared Function ProjectStairProfilePoints(ByVal points As IEnumerable(Of BridgeConeDesignPoint),
                                                      ByVal stair As BridgeConeStairGeometryResult,
                                                      ByVal directionX As Double,
                                                      ByVal directionY As Double) As List(Of BridgeConeDesignPoint)
        ' Station is the dot product of the plan offset from the anchor with the axis direction,
        ' and Z becomes the elevation. Example: anchor (10,20), direction (0.6,0.8) and point
        ' (13,24,5) give offset (3,4), station 1.8 + 3.2 = 5.0 and elevation 5.
        Return points.Select(Function(point)
                                 Dim relativeX As Double = point.X - stair.Anchor.X
                                 Dim relativeY As Double = point.Y - stair.Anchor.Y
                                 Dim station As Double = relativeX * directionX + relativeY * directionY
                                 Return New BridgeConeDesignPoint(station, point.Z, 0.0)
                             End Function).ToList()
    End Function

    ''' <summary>
    ''' One point of a generated stair profile as (station along the stair axis, elevation, 0),
    ''' like ProjectStairProfilePoints. The caller has checked that the axis direction is usable.
    ''' </summary>
    Private Shared Function GeneratedStairProfilePoint(ByVal point As BridgeConeDesignPoint,
                                                       ByVal stair As BridgeConeStairGeometryResult) As BridgeConeDesignPoint
        Dim directionX As Double
        Dim directionY As Double
        ' This throws InvalidOperationException where other callers of
        ' TryNormalizeStairAxisDirection return an empty result.
        If Not TryNormalizeStairAxisDirection(stair, directionX, directionY) Then
            Throw New InvalidOperationException("Направление оси лестницы не задано.")
        End If
        Return ProjectStairProfilePoints({point}, stair, directionX, directionY)(0)
    End Function

    Private Shared Function MapStairProfilePoint(ByVal station As Double,
                                                 ByVal elevation As Double,
                                                 ByVal bounds As RectangleF,
                                                 ByVal plotArea As RectangleF) As PointF
        ' One scale, the smaller of the two fits, keeps the aspect ratio. The drawing is centred
        ' in the plot area, and Y is flipped so higher elevations sit higher on screen. Example:
        ' bounds (0,0,10,5) in plot (18,74,564,292) gives scale 56.4, left 18 and top 79; point
        ' (5, 2.5) maps to (300, 220).
        Dim scale As Double = Math.Min(plotArea.Width / Math.Max(0.001, CDbl(bounds.Width)),
                                       plotArea.Height / Math.Max(0.001, CDbl(bounds.Height)))
        Dim drawWidth As Double = bounds.Width * scale
        Dim drawHeight As Double = bounds.Height * scale
        Dim left As Double = plotArea.Left + (plotArea.Width - drawWidth) * 0.5
        Dim top As Double = plotArea.Top + (plotArea.Height - drawHeight) * 0.5
        Return New PointF(CSng(left + (station - bounds.Left) * scale),
                          CSng(top + (bounds.Bottom - elevation) * scale))
    End Function

    Private Shared Sub UnmapStairProfilePoint(ByVal point As Point,
                                              ByVal bounds As RectangleF,
                                              ByVal plotArea As RectangleF,
                                              ByRef station As Double,
                                              ByRef elevation As Double)
        ' This must stay the exact inverse of MapStairProfilePoint. Example: with the same bounds
        ' and plot, pixel (300, 220) gives station 0 + 282/56.4 = 5 and elevation 5 - 141/56.4 =
        ' 2.5.
        Dim scale As Double = Math.Min(plotArea.Width / Math.Max(0.001, CDbl(bounds.Width)),
                                       plotArea.Height / Math.Max(0.001, CDbl(bounds.Height)))
        Dim drawWidth As Double = bounds.Width * scale
        Dim drawHeight As Double = bounds.Height * scale
        Dim left As Double = plotArea.Left + (plotArea.Width - drawWidth) * 0.5
        Dim top As Double = plotArea.Top + (plotArea.Height - drawHeight) * 0.5
        station = CDbl(bounds.Left) + (CDbl(point.X) - left) / scale
        elevation = CDbl(bounds.Bottom) - (CDbl(point.Y) - top) / scale
    End Sub

End Class
