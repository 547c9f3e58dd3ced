' A plan grip drags the endpoint of a cone's standard side extension. On move, it builds a
' BridgeConeStandardSideExtensionPlanHandleRequest and hands it to the broker, which runs the move
' command later on the view's thread. During the drag, it draws the two-point guide segment and
' marks the cursor's clamped projection onto it, using
' BridgeConeStandardSideExtensionPlanProjection for the geometry. The guide and the original
' endpoint are taken from the locator at construction.
Imports System.Windows.Forms

Imports Topomatic.Cad.Foundation
Imports Topomatic.Cad.View
Imports Topomatic.Dwg

Friend NotInheritable Class BridgeConeStandardSideExtensionPlanGrip
    Inherits Grip

    Private ReadOnly _drawing As Drawing
    Private ReadOnly _bridgeId As String
    Private ReadOnly _coneId As String
    Private ReadOnly _side As BridgeConeStandardSideExtensionSide
    Private ReadOnly _sourceFingerprint As String
    Private ReadOnly _originalEndpoint As Vector2D
    ''' <summary>
    ''' Expected to hold exactly two points; rendering is skipped for any other count.
    ''' </summary>
    Private ReadOnly _worldFullGuide() As Vector2D

    Friend Sub New(view As CadView, drawing As Drawing, bridgeId As String, coneId As String,
                   locator As BridgeConePlanStandardSideExtensionLocator, sourceFingerprint As String)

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
        Location = New Vector3D(_originalEndpoint.X, _originalEndpoint.Y, 0.0)
        GripType = GripType.Triangle
        GripAction = GripAction.Move
    End Sub

    Public Overrides Sub OnMove(vertex As Vector3D)
        MyBase.OnMove(vertex)
        Dim request As New BridgeConeStandardSideExtensionPlanHandleRequest(
            _drawing, _bridgeId, _coneId, _side, New Vector2D(vertex.X, vertex.Y),
            _sourceFingerprint, _originalEndpoint)
        ' Queue returns False while a request for the same drawing is still pending. The view is
        ' then unlocked and repainted. If posting to the view fails, Queue throws, and that
        ' exception leaves OnMove.
        If Not BridgeConeStandardSideExtensionPlanHandleRequestBroker.Queue(CadView, request) Then
            CadView.Unlock()
            CadView.Invalidate()
        End If
    End Sub

    Public Overrides Sub OnDynamicRender(dc As DeviceContext, position As Vector3D)
        MyBase.OnDynamicRender(dc, position)
        ' Only a two-point guide is drawn, matching the only shape TryProject accepts.
        If dc Is Nothing OrElse _worldFullGuide.Length <> 2 Then Return
        Dim screenFullGuide = _worldFullGuide.Select(Function(pointValue) dc.gProject(New Vector3D(pointValue.X, pointValue.Y, 0.0)).Pos).ToArray()
        Dim projectedWorld = ProjectToFullGuide(New Vector2D(position.X, position.Y))
        Dim projectedScreen = dc.gProject(New Vector3D(projectedWorld.X, projectedWorld.Y, 0.0)).Pos
        dc.Reset()
        Dim g = dc.Graphics
        Dim oldColor = g.Color
        Dim oldThickness = g.Thickness
        g.BeginGraphics()
        Try
            g.Color = If(_side = BridgeConeStandardSideExtensionSide.Left,
                         System.Drawing.Color.FromArgb(14, 165, 233),
                         System.Drawing.Color.FromArgb(168, 85, 247))
            g.Thickness = 2.0!
            g.DrawLine(screenFullGuide(0).PointF, screenFullGuide(1).PointF)
            ' An 8-pixel circle centred on the projected cursor point.
            g.DrawEllipse(New System.Drawing.RectangleF(CType(projectedScreen.X, Single) - 4.0!,
                                                        CType(projectedScreen.Y, Single) - 4.0!, 8.0!, 8.0!))
        Finally
            g.Color = oldColor
            g.Thickness = oldThickness
            g.EndGraphics()
        End Try
    End Sub

    ''' <summary>
    ''' When TryProject fails, it leaves projected unassigned, so the first guide point set here is
    ''' returned as the fallback. This happens for a zero-length or non-finite segment, or a
    ''' non-finite fraction. The fraction is not used.
    ''' </summary>
    Private Function ProjectToFullGuide(pointValue As Vector2D) As Vector2D
        Dim projected = _worldFullGuide(0)
        Dim fraction As Double
        BridgeConeStandardSideExtensionPlanProjection.TryProject(pointValue, _worldFullGuide, projected, fraction)
        Return projected
    End Function
End Class
