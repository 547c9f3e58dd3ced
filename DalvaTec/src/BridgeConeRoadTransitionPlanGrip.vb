' A CAD grip sits at the plan endpoint of a road-transition guide. When it is dragged, it packs
' the drop point into a request together with the bridge and cone ids, the side, the source
' fingerprint and the start point, and passes that request to
' BridgeConeRoadTransitionPlanHandleRequestBroker.Queue. While the drag is live, it draws the
' whole guide polyline and a small circle at the point on the guide nearest the cursor. The guide
' points and the start point are read from the locator once, at construction, and only read
' afterwards.
Imports System.Windows.Forms

Imports Topomatic.Cad.Foundation
Imports Topomatic.Cad.View
Imports Topomatic.Dwg

Friend NotInheritable Class BridgeConeRoadTransitionPlanGrip
    Inherits Grip

    Private ReadOnly _drawing As Drawing
    Private ReadOnly _bridgeId As String
    Private ReadOnly _coneId As String
    Private ReadOnly _side As BridgeConeRoadTransitionGuideSide
    Private ReadOnly _sourceFingerprint As String
    ''' <summary>
    ''' Kept so that every request carries both where the handle started and where it was dropped.
    ''' </summary>
    Private ReadOnly _originalEndpoint As Vector2D
    ''' <summary>
    ''' Guide polyline in world plan coordinates. It needs at least two points to be drawn or
    ''' projected onto.
    ''' </summary>
    Private ReadOnly _worldFullGuide() As Vector2D

    Friend Sub New(view As CadView, drawing As Drawing, bridgeId As String, coneId As String,
                   locator As BridgeConePlanRoadTransitionLocator, sourceFingerprint As String)

        MyBase.New(view)
        If drawing Is Nothing Then Throw New ArgumentNullException(NameOf(drawing))
        If locator Is Nothing Then Throw New ArgumentNullException(NameOf(locator))

        _drawing = drawing
        _bridgeId = bridgeId
        _coneId = coneId
        _side = locator.Side
        _sourceFingerprint = sourceFingerprint
        _originalEndpoint = locator.WorldEndpoint
        _worldFullGuide = locator.WorldFullGuide
        ' Plan grips live at Z = 0, so the 2D endpoint is lifted into a 3D location.
        Location = New Vector3D(_originalEndpoint.X, _originalEndpoint.Y, 0.0)
        GripType = GripType.Triangle
        GripAction = GripAction.Move
    End Sub

    Public Overrides Sub OnMove(vertex As Vector3D)
        MyBase.OnMove(vertex)
        Dim request As New BridgeConeRoadTransitionPlanHandleRequest(
            _drawing, _bridgeId, _coneId, _side, New Vector2D(vertex.X, vertex.Y),
            _sourceFingerprint, _originalEndpoint)
        ' When the broker does not accept the request, the view is unlocked and repainted here.
        ' That way the drag does not leave it locked or showing stale graphics.
        If Not BridgeConeRoadTransitionPlanHandleRequestBroker.Queue(CadView, request) Then
            CadView.Unlock()
            CadView.Invalidate()
        End If
    End Sub

    Public Overrides Sub OnDynamicRender(dc As DeviceContext, position As Vector3D)
        MyBase.OnDynamicRender(dc, position)
        ' Fewer than two points gives no segment. The guard also keeps ProjectToFullGuide from
        ' indexing an empty array.
        If dc Is Nothing OrElse _worldFullGuide.Length < 2 Then Return

        ' Each guide vertex is converted to screen coordinates so it can be drawn with the device
        ' context's 2D graphics.
        Dim screenFullGuide = _worldFullGuide.Select(Function(pointValue) dc.gProject(New Vector3D(pointValue.X, pointValue.Y, 0.0)).Pos).ToArray()
        Dim projectedWorld = ProjectToFullGuide(New Vector2D(position.X, position.Y))
        Dim projectedScreen = dc.gProject(New Vector3D(projectedWorld.X, projectedWorld.Y, 0.0)).Pos
        dc.Reset()
        Dim g = dc.Graphics
        ' The current pen colour and thickness are saved, then restored in Finally, so drawing
        ' that follows is not affected even if this drawing throws.
        Dim oldColor = g.Color
        Dim oldThickness = g.Thickness
        g.BeginGraphics()
        Try
            ' Left and Right guides get different fixed colours so the user can tell which side is
            ' being dragged.
            g.Color = If(_side = BridgeConeRoadTransitionGuideSide.Left,
                         System.Drawing.Color.FromArgb(14, 165, 233),
                         System.Drawing.Color.FromArgb(168, 85, 247))
            g.Thickness = 2.0!
            For index As Integer = 1 To screenFullGuide.Length - 1
                g.DrawLine(screenFullGuide(index - 1).PointF, screenFullGuide(index).PointF)
            Next
            ' An 8×8 rectangle offset by 4 pixels draws a circle centred on the cursor's
            ' projection onto the guide.
            g.DrawEllipse(New System.Drawing.RectangleF(CType(projectedScreen.X, Single) - 4.0!,
                                                        CType(projectedScreen.Y, Single) - 4.0!,
                                                        8.0!, 8.0!))
        Finally
            g.Color = oldColor
            g.Thickness = oldThickness
            g.EndGraphics()
        End Try
    End Sub

    ''' <summary>
    ''' Finds the nearest point on the polyline. For each segment, it clamps the projection
    ''' parameter to [0, 1] and keeps the closest result. Example: segment (0,0)-(10,0) and point
    ''' (4,3) give fraction 0.4, so (4,0) at distance² 9. Point (12,1) gives 1.2, clamped to 1, so
    ''' (10,0). If every segment has zero length, the first vertex is returned.
    ''' </summary>
    Private Function ProjectToFullGuide(pointValue As Vector2D) As Vector2D
        Dim bestPoint = _worldFullGuide(0)
        Dim bestDistanceSq = Double.PositiveInfinity
        For index As Integer = 1 To _worldFullGuide.Length - 1
            Dim first = _worldFullGuide(index - 1)
            Dim second = _worldFullGuide(index)
            Dim dx = second.X - first.X
            Dim dy = second.Y - first.Y
            Dim lengthSq = dx * dx + dy * dy
            If lengthSq <= 0.0 Then Continue For
            Dim fraction = Math.Max(0.0, Math.Min(1.0, ((pointValue.X - first.X) * dx +
                                                        (pointValue.Y - first.Y) * dy) / lengthSq))
            Dim projected As New Vector2D(first.X + fraction * dx, first.Y + fraction * dy)
            Dim distanceSq = Math.Pow(pointValue.X - projected.X, 2.0) +
                             Math.Pow(pointValue.Y - projected.Y, 2.0)
            ' The strict comparison means that on a tie the earlier segment wins.
            If distanceSq < bestDistanceSq Then
                bestDistanceSq = distanceSq
                bestPoint = projected
            End If
        Next
        Return bestPoint
    End Function
End Class
