' Draws and handles an interactive grip for a bridge support's skew: a round badge at the midpoint
' of the support axis and, when a pivot and tangent angle are known, an on-screen arc showing the
' angle between the tangent and the support. Clicking the badge or any of its eight invisible hit
' proxies opens a context menu that shows the skew and the intersection angle, and its action
' items hand requests to BridgeSupportRotationRequestBroker. BridgeSupportGapRequestBroker keeps
' at most one pending gap request in shared state under a lock and posts a single dispatch to the
' view's UI thread, which runs the "BridgeEditSupportGap" plugin command. Code can then fetch the
' request with Take or drop it with Clear. A small helper renders anti-aliased rounded rectangles
' through an offscreen bitmap for the angle label.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Globalization
Imports Topomatic.Cad.Foundation
Imports Topomatic.Cad.View
Imports Topomatic.Controls
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities

''' <summary>
''' Static drawing helper; the private constructor prevents instances.
''' </summary>
Friend NotInheritable Class BridgeGripOverlayGraphics
  Private Sub New()
  End Sub

  ''' <summary>
  ''' Renders into a transparent ARGB bitmap padded by half the border width plus one pixel so the
  ''' stroke is not clipped, then copies it onto the target. Example: borderThickness 1 gives
  ''' padding ceil(0.5)+1 = 2, so a 42x20 bounds becomes a 46x24 bitmap.
  ''' </summary>
  Friend Shared Sub DrawRoundedRectangle(graphics As Topomatic.Cad.Foundation.IGraphics, bounds As RectangleF, radius As Single, fillColor As Color, borderColor As Color, borderThickness As Single)
    Dim padding As Integer = CInt(Math.Ceiling(CDbl(borderThickness / 2.0F))) + 1
    Dim bitmapWidth As Integer = CInt(Math.Ceiling(CDbl(bounds.Width))) + padding * 2
    Dim bitmapHeight As Integer = CInt(Math.Ceiling(CDbl(bounds.Height))) + padding * 2

    Using bufferBitmap As New Bitmap(bitmapWidth, bitmapHeight, PixelFormat.Format32bppArgb)
      Using offscreenGraphics As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(bufferBitmap)
        Using path As New GraphicsPath()
          Using fillBrush As New SolidBrush(fillColor)
            Using borderPen As New Pen(borderColor, borderThickness)
              offscreenGraphics.SmoothingMode = SmoothingMode.AntiAlias

              Dim roundedBounds As RectangleF = New RectangleF(CSng(padding), CSng(padding), bounds.Width, bounds.Height)
              ' Clamps the corner radius to half the shorter side so opposite arcs never overlap.
              ' Example: radius 3 on 42x20 gives diameter 6; radius 15 on the same rectangle gives
              ' min(15, 10)*2 = 20.
              Dim diameter As Single = Math.Min(radius, Math.Min(roundedBounds.Width / 2.0F, roundedBounds.Height / 2.0F)) * 2.0F

              ' Arcs run clockwise from the top-left corner (GDI+ angles grow clockwise with y
              ' down); consecutive arcs in one figure are joined by straight edges, and
              ' CloseFigure adds the final left edge.
              path.AddArc(roundedBounds.Left, roundedBounds.Top, diameter, diameter, 180.0F, 90.0F)
              path.AddArc(roundedBounds.Right - diameter, roundedBounds.Top, diameter, diameter, 270.0F, 90.0F)
              path.AddArc(roundedBounds.Right - diameter, roundedBounds.Bottom - diameter, diameter, diameter, 0.0F, 90.0F)
              path.AddArc(roundedBounds.Left, roundedBounds.Bottom - diameter, diameter, diameter, 90.0F, 90.0F)
              path.CloseFigure()

              offscreenGraphics.FillPath(fillBrush, path)
              offscreenGraphics.DrawPath(borderPen, path)

              ' The caller's current color is saved, set to white for the image draw and restored
              ' in Finally, so the shared graphics state is unchanged even if drawing throws.
              Dim originalColor As Color = graphics.Color
              Try
                graphics.Color = Color.White
                ' The destination is shifted back by the padding so the bitmap's inner rectangle
                ' lands exactly on bounds; source and destination sizes match, so the image is not
                ' scaled.
                graphics.DrawImage(bufferBitmap, New RectangleF(bounds.X - padding, bounds.Y - padding, bitmapWidth, bitmapHeight), New RectangleF(0.0F, 0.0F, bitmapWidth, bitmapHeight))
              Finally
                graphics.Color = originalColor
              End Try
            End Using
          End Using
        End Using
      End Using
    End Using
  End Sub
End Class

''' <summary>
''' Data for one queued gap request; Generation records which Queue call created it.
''' </summary>
Friend NotInheritable Class BridgeSupportGapRequest
  Friend Property Drawing As Topomatic.Dwg.Drawing
  Friend Property BridgeId As String
  Friend Property SupportNumber As Integer
  Friend Property Side As BridgeSupportGapSide
  Friend Property Generation As Long
End Class

''' <summary>
''' All shared fields are guarded by RequestLock. Pending holds only the latest request,
''' DispatchQueued keeps at most one BeginInvoke outstanding, and Generation only increases.
''' </summary>
Friend NotInheritable Class BridgeSupportGapRequestBroker
  Private Shared ReadOnly RequestLock As New Object()
  Private Shared Pending As BridgeSupportGapRequest
  Private Shared DispatchQueued As Boolean
  Private Shared Generation As Long

  Private Sub New()
  End Sub

  ''' <summary>
  ''' Invalid input (null view or drawing, blank id, support number zero or less) is ignored
  ''' silently. The bridge id is stored as returned by BridgeDrawingGroupManager.GetGroupName.
  ''' </summary>
  Friend Shared Sub Queue(view As Topomatic.Cad.View.CadView,
                          drawing As Topomatic.Dwg.Drawing,
                          bridgeId As String,
                          supportNumber As Integer,
                          side As BridgeSupportGapSide)
    If view Is Nothing OrElse drawing Is Nothing OrElse String.IsNullOrWhiteSpace(bridgeId) OrElse supportNumber <= 0 Then Return

    Dim queuedGeneration As Long = 0

    SyncLock RequestLock
      Generation += 1
      Pending = New BridgeSupportGapRequest() With {
        .Drawing = drawing,
        .BridgeId = BridgeDrawingGroupManager.GetGroupName(bridgeId),
        .SupportNumber = supportNumber,
        .Side = side,
        .Generation = Generation
      }

      ' When a dispatch is already posted, replacing Pending is enough because that dispatch reads
      ' whatever is latest. Example: Queue A (generation 1) posts Dispatch(1); Queue B (generation
      ' 2) replaces Pending and returns; Dispatch(1) then sees 2 >= 1 and runs with B.
      If DispatchQueued Then Return

      DispatchQueued = True
      queuedGeneration = Generation
    End SyncLock

    ' BeginInvoke is called after the lock is released, so posting to the UI thread never happens
    ' while holding RequestLock.
    Try
      view.BeginInvoke(New System.Windows.Forms.MethodInvoker(Sub() Dispatch(queuedGeneration)))
    Catch
      SyncLock RequestLock
        If Pending IsNot Nothing AndAlso Pending.Generation = queuedGeneration Then Pending = Nothing
        DispatchQueued = False
      End SyncLock
      Throw
    End Try
  End Sub

  ''' <summary>
  ''' Runs on the view's UI thread. DispatchQueued is cleared before the command runs, so a Queue
  ''' call made during the command posts a new dispatch.
  ''' </summary>
  Private Shared Sub Dispatch(dispatchGeneration As Long)
    Dim request As BridgeSupportGapRequest = Nothing

    SyncLock RequestLock
      ' Nothing is run when the request was already taken or cleared, or when it is older than the
      ' generation this dispatch was posted for.
      If Pending Is Nothing OrElse Pending.Generation < dispatchGeneration Then
        DispatchQueued = False
        Return
      End If

      request = Pending
      DispatchQueued = False
    End SyncLock

    Try
      ' Pending is still set while the command executes, so code running inside it can retrieve
      ' the request through Take.
      Topomatic.ApplicationPlatform.ApplicationHost.Current.Plugins.Execute("BridgeEditSupportGap")
    Finally
      ' Only the same instance is cleared, so a request queued while the command ran survives for
      ' its own dispatch.
      SyncLock RequestLock
        If ReferenceEquals(Pending, request) Then Pending = Nothing
      End SyncLock
    End Try
  End Sub

  ''' <summary>
  ''' Removes and returns the pending request under the lock if its drawing is, by reference, one of
  ''' the given drawings. Otherwise the request is discarded and Nothing is returned. Null drawings
  ''' returns Nothing without touching Pending.
  ''' </summary>
  Friend Shared Function Take(drawings As IEnumerable(Of Topomatic.Dwg.Drawing)) As BridgeSupportGapRequest
    If drawings Is Nothing Then Return Nothing

    SyncLock RequestLock
      If Pending Is Nothing Then Return Nothing
      If Not drawings.Any(Function(item) ReferenceEquals(item, Pending.Drawing)) Then
        Pending = Nothing
        Return Nothing
      End If

      Dim request As BridgeSupportGapRequest = Pending
      Pending = Nothing
      Return request
    End SyncLock
  End Function

  ''' <summary>
  ''' Clears only when the given instance is still pending, so a newer request is not lost.
  ''' </summary>
  Friend Shared Sub Clear(request As BridgeSupportGapRequest)
    If request Is Nothing Then Return

    SyncLock RequestLock
      If ReferenceEquals(Pending, request) Then Pending = Nothing
    End SyncLock
  End Sub
End Class

''' <summary>
''' _currentSkew is in degrees and _intersectionAngle is 90 plus the skew, e.g. skew -15 gives 75.
''' _tangentAngle is in radians (it is added to radians when sampling the arc) and is measured at
''' _supportPivot in drawing coordinates.
''' </summary>
Friend NotInheritable Class BridgeSupportRotationGrip
  Inherits Grip

  ''' <summary>
  ''' Radii and sizes below are screen pixels.
  ''' </summary>
  Private Const BadgeRadius As Single = 12.0F
  Private Const AngleArcSegmentCount As Integer = 24
  Private Const AngleLabelRadius As Single = 52.0F
  Private Const AngleRayStartRadius As Single = 14.0F
  Private Const AngleRayEndRadius As Single = 38.0F
  Private ReadOnly _drawing As Topomatic.Dwg.Drawing
  Private ReadOnly _bridgeId As String
  Private ReadOnly _supportNumber As Integer
  Private ReadOnly _currentSkew As Double
  Private ReadOnly _intersectionAngle As Double
  Private ReadOnly _supportPivot As Vector3D
  Private ReadOnly _tangentAngle As Double

  ''' <summary>
  ''' Passes a NaN tangent angle, so HasAngleOverlay is false and only the badge is drawn.
  ''' </summary>
  Friend Sub New(view As CadView, drawing As Topomatic.Dwg.Drawing, bridgeId As String, supportNumber As Integer, axis As DwgLine, currentSkew As Double)
    Me.New(view, drawing, bridgeId, supportNumber, axis, currentSkew, New Vector3D(), Double.NaN)
  End Sub

  Friend Sub New(view As CadView, drawing As Topomatic.Dwg.Drawing, bridgeId As String, supportNumber As Integer, axis As DwgLine, currentSkew As Double, supportPivot As Vector3D, tangentAngle As Double)
    MyBase.New(view)
    _drawing = drawing
    _bridgeId = bridgeId
    _supportNumber = supportNumber
    _currentSkew = currentSkew
    ' A non-finite skew yields NaN, which disables the overlay and shows placeholder text in the
    ' menu.
    _intersectionAngle = If(IsFinite(currentSkew), 90.0R + currentSkew, Double.NaN)
    _supportPivot = supportPivot
    _tangentAngle = tangentAngle
    ' The grip sits at the 3D midpoint of the support axis.
    Location = New Vector3D((axis.StartPoint.X + axis.EndPoint.X) / 2.0R,
                            (axis.StartPoint.Y + axis.EndPoint.Y) / 2.0R,
                            (axis.StartPoint.Z + axis.EndPoint.Z) / 2.0R)
    GripType = GripType.Sizing
  End Sub

  ''' <summary>
  ''' The overlay is painted first so the badge is drawn on top. Each part is drawn only when its
  ''' anchor point is inside the device context.
  ''' </summary>
  Public Overrides Sub OnPaint(e As PaintGripEventArgs)
    If e Is Nothing OrElse e.DeviceContext Is Nothing Then Return
    Dim dc As Topomatic.Cad.Foundation.DeviceContext = e.DeviceContext

    If HasAngleOverlay() AndAlso dc.gContains(_supportPivot) Then PaintAngleOverlay(dc, dc.Graphics, _supportPivot, _tangentAngle, _intersectionAngle, Location, e.State)

    If Not dc.gContains(Location) Then Return
    Dim projected As Vector2D = dc.gProject(Location).Pos
    PaintBadge(dc, dc.Graphics, projected, e.State)
  End Sub

  ''' <summary>
  ''' Samples 25 unit-distance points in drawing space, sweeping from the tangent direction by the
  ''' intersection angle. Each point is projected and its screen direction from the pivot
  ''' normalised, so the arc keeps a fixed 38 px radius at any zoom while following the view's
  ''' rotation. A degenerate projected direction aborts drawing.
  ''' </summary>
  Friend Shared Sub PaintAngleOverlay(dc As Topomatic.Cad.Foundation.DeviceContext,
                                      graphics As Topomatic.Cad.Foundation.IGraphics,
                                      pivot As Vector3D,
                                      tangentAngle As Double,
                                      intersectionAngle As Double,
                                      badgeLocation As Vector3D,
                                      state As GripState)
    If dc Is Nothing OrElse graphics Is Nothing Then Throw New ArgumentNullException()
    ' An angle outside 0..180 or a non-finite input draws nothing.
    If Not IsFinite(tangentAngle) OrElse Not IsFinite(intersectionAngle) OrElse intersectionAngle < 0.0R OrElse intersectionAngle > 180.0R Then Return

    Dim projectedPivot As Vector2D = dc.gProject(pivot).Pos
    Dim projectedBadge As Vector2D = dc.gProject(badgeLocation).Pos
    Dim intersectionAngleRadians As Double = intersectionAngle * Math.PI / 180.0R
    Dim rayPoints As New List(Of Vector2D)()
    Dim correctedTangentDirection As Vector2D
    For [step] As Integer = 0 To AngleArcSegmentCount
      ' Example: tangent 0 and intersection 90 give step 12 at 45°, the bisector.
      Dim angle As Double = tangentAngle + intersectionAngleRadians * [step] / AngleArcSegmentCount
      Dim sample As New Vector3D(pivot.X + Math.Cos(angle), pivot.Y + Math.Sin(angle), pivot.Z)
      Dim projectedSample As Vector2D = dc.gProject(sample).Pos
      Dim deltaX As Double = projectedSample.X - projectedPivot.X
      Dim deltaY As Double = projectedSample.Y - projectedPivot.Y
      Dim length As Double = Math.Sqrt(deltaX * deltaX + deltaY * deltaY)
      If Not IsFinite(length) OrElse length <= 0.000000001R Then Return
      deltaX /= length
      deltaY /= length
      rayPoints.Add(New Vector2D(projectedPivot.X + deltaX * AngleRayEndRadius, projectedPivot.Y + deltaY * AngleRayEndRadius))
      ' Step 12 is the middle of 0..24, so this keeps the bisector's screen direction for placing
      ' the label.
      If [step] = 12 Then correctedTangentDirection = New Vector2D(deltaX, deltaY)
    Next

    If rayPoints.Count <> 25 Then Return
    ' The first and last samples divided by the radius give unit directions of the two sides: the
    ' tangent and the support line.
    Dim lineATangent As New Vector2D((rayPoints.First().X - projectedPivot.X) / AngleRayEndRadius,
                                     (rayPoints.First().Y - projectedPivot.Y) / AngleRayEndRadius)
    Dim lineBTangent As New Vector2D((rayPoints.Last().X - projectedPivot.X) / AngleRayEndRadius,
                                     (rayPoints.Last().Y - projectedPivot.Y) / AngleRayEndRadius)
    Dim label As String = intersectionAngle.ToString("0.###", CultureInfo.CurrentCulture) & "°"
    ' The width is estimated at 7 px per character plus 10, with a minimum of 42. Example: "75°"
    ' gives 31, so 42 is used; "123.457°" gives 66.
    Dim labelWidth As Single = CSng(Math.Max(42.0R, label.Length * 7.0R + 10.0R))
    Dim labelRectangle As RectangleF = CreateAngleLabelRectangle(New Vector2D(projectedPivot.X + correctedTangentDirection.X * AngleLabelRadius,
                                                                              projectedPivot.Y + correctedTangentDirection.Y * AngleLabelRadius),
                                                                 labelWidth,
                                                                 20.0F,
                                                                 dc.ViewPortWidth,
                                                                 dc.ViewPortHeight)
    ' The badge's 24 px circle plus a 3 px margin on each side gives 30x30.
    Dim badgeRectangle As New RectangleF(CSng(projectedBadge.X) - BadgeRadius - 3.0F,
                                         CSng(projectedBadge.Y) - BadgeRadius - 3.0F,
                                         30.0F,
                                         30.0F)
    ' If the label would cover the badge, it is moved to the opposite side of the pivot along the
    ' bisector.
    If labelRectangle.IntersectsWith(badgeRectangle) Then
      labelRectangle = CreateAngleLabelRectangle(New Vector2D(projectedPivot.X - correctedTangentDirection.X * AngleLabelRadius,
                                                              projectedPivot.Y - correctedTangentDirection.Y * AngleLabelRadius),
                                                 labelWidth,
                                                 20.0F,
                                                 dc.ViewPortWidth,
                                                 dc.ViewPortHeight)
    End If

    dc.Reset()
    ' Color and thickness are restored in Finally so later painting sees the caller's settings.
    Dim originalColor As Color = graphics.Color
    Dim originalThickness As Single = graphics.Thickness
    Dim labelFont As New Font("Segoe UI", 11.0F, FontStyle.Bold, GraphicsUnit.Pixel)
    graphics.BeginGraphics()
    Try
      ' Any state other than Normal uses the brighter colors and thicker lines.
      Dim highlighted As Boolean = (state <> GripState.Normal)
      graphics.Color = If(highlighted, Color.FromArgb(134, 239, 172), Color.FromArgb(74, 222, 128))
      graphics.Thickness = If(highlighted, 2.2F, 1.6F)
      ' The two sides are drawn from 14 to 38 px, leaving a gap around the pivot dot.
      graphics.DrawLine(CSng(projectedPivot.X + lineATangent.X * AngleRayStartRadius), CSng(projectedPivot.Y + lineATangent.Y * AngleRayStartRadius), CSng(projectedPivot.X + lineATangent.X * AngleRayEndRadius), CSng(projectedPivot.Y + lineATangent.Y * AngleRayEndRadius))
      graphics.DrawLine(CSng(projectedPivot.X + lineBTangent.X * AngleRayStartRadius), CSng(projectedPivot.Y + lineBTangent.Y * AngleRayStartRadius), CSng(projectedPivot.X + lineBTangent.X * AngleRayEndRadius), CSng(projectedPivot.Y + lineBTangent.Y * AngleRayEndRadius))

      graphics.Thickness = If(highlighted, 2.8F, 2.2F)
      ' The arc is a 24-segment polyline at the outer ray radius.
      For rayIndex As Integer = 1 To rayPoints.Count - 1
        graphics.DrawLine(rayPoints(rayIndex - 1).PointF, rayPoints(rayIndex).PointF)
      Next

      graphics.FillEllipse(CSng(projectedPivot.X) - 2.5F, CSng(projectedPivot.Y) - 2.5F, 5.0F, 5.0F)
      BridgeGripOverlayGraphics.DrawRoundedRectangle(graphics,
                                                     labelRectangle,
                                                     3.0F,
                                                     Color.FromArgb(102, 15, 23, 42),
                                                     If(highlighted, Color.FromArgb(187, 247, 208), Color.FromArgb(134, 239, 172)),
                                                     1.0F)
      graphics.Color = Color.White
      graphics.DrawString(label, labelFont, labelRectangle.X + 5.0F, labelRectangle.Y + 3.0F)
    Finally
      labelFont.Dispose()
      graphics.Color = originalColor
      graphics.Thickness = originalThickness
      graphics.EndGraphics()
    End Try
  End Sub

  ''' <summary>
  ''' Centers the rectangle on the point, then keeps it 4 px inside the viewport on each axis only
  ''' where the viewport is wider (or taller) than the rectangle plus 8. Example: viewport width
  ''' 800, label width 42, center x 10 gives left -11, clamped to 4.
  ''' </summary>
  Private Shared Function CreateAngleLabelRectangle(center As Vector2D,
                                                    width As Single,
                                                    height As Single,
                                                    viewportWidth As Single,
                                                    viewportHeight As Single) As RectangleF
    Dim left As Single = CSng(center.X) - width / 2.0F
    Dim top As Single = CSng(center.Y) - height / 2.0F
    If viewportWidth > width + 8.0F Then
      left = Math.Max(4.0F, Math.Min(left, viewportWidth - width - 4.0F))
    End If
    If viewportHeight > height + 8.0F Then
      top = Math.Max(4.0F, Math.Min(top, viewportHeight - height - 4.0F))
    End If
    Return New RectangleF(left, top, width, height)
  End Function

  ''' <summary>
  ''' Same test as the early return in PaintAngleOverlay, so OnPaint skips that call when it would
  ''' draw nothing.
  ''' </summary>
  Private Function HasAngleOverlay() As Boolean
    Return IsFinite(_tangentAngle) AndAlso
           IsFinite(_intersectionAngle) AndAlso
           _intersectionAngle >= 0.0R AndAlso
           _intersectionAngle <= 180.0R
  End Function

  Private Shared Function IsFinite(value As Double) As Boolean
    Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
  End Function

  ''' <summary>
  ''' Draws a 24 px semi-transparent blue disc with an outline. On it sits a white arc of radius 7
  ''' built from 20 segments, a filled triangle near the arc's end as an arrowhead, and a small
  ''' center dot.
  ''' </summary>
  Friend Shared Sub PaintBadge(dc As Topomatic.Cad.Foundation.DeviceContext, graphics As Topomatic.Cad.Foundation.IGraphics, position As Vector2D, state As GripState)
    If dc Is Nothing OrElse graphics Is Nothing Then Throw New ArgumentNullException()
    dc.Reset()
    Dim originalColor As Color = graphics.Color
    Dim originalThickness As Single = graphics.Thickness
    graphics.BeginGraphics()
    Try
      Dim highlighted As Boolean = (state <> GripState.Normal)
      graphics.Color = If(highlighted, Color.FromArgb(102, 14, 165, 233), Color.FromArgb(102, 37, 99, 235))
      graphics.FillEllipse(New RectangleF(CSng(position.X) - BadgeRadius, CSng(position.Y) - BadgeRadius, 24.0F, 24.0F))
      graphics.Color = If(highlighted, Color.FromArgb(224, 242, 254), Color.FromArgb(147, 197, 253))
      graphics.Thickness = If(highlighted, 1.8F, 1.0F)
      graphics.DrawEllipse(New RectangleF(CSng(position.X) - BadgeRadius, CSng(position.Y) - BadgeRadius, 24.0F, 24.0F))

      graphics.Color = Color.White
      graphics.Thickness = 2.2F
      Dim startAngle As Double = 48.0R * Math.PI / 180.0R
      ' The arc runs from 48° to 343°, leaving a 65° gap.
      Dim sweepAngle As Double = 295.0R * Math.PI / 180.0R
      Dim previous As New Vector2D(position.X + 7.0R * Math.Cos(startAngle), position.Y + 7.0R * Math.Sin(startAngle))
      For i As Integer = 1 To 20
        Dim angle As Double = startAngle + sweepAngle * i / 20.0R
        Dim current As New Vector2D(position.X + 7.0R * Math.Cos(angle), position.Y + 7.0R * Math.Sin(angle))
        graphics.DrawLine(previous.PointF, current.PointF)
        previous = current
      Next

      graphics.FillTriangle(CSng(position.X + 2.8R), CSng(position.Y - 3.3R), CSng(position.X + 7.0R), CSng(position.Y - 0.6R), CSng(position.X + 8.5R), CSng(position.Y - 5.4R))
      graphics.Color = Color.FromArgb(191, 219, 254)
      graphics.FillEllipse(New RectangleF(CSng(position.X) - 1.5F, CSng(position.Y) - 1.5F, 3.0F, 3.0F))
    Finally
      graphics.Color = originalColor
      graphics.Thickness = originalThickness
      graphics.EndGraphics()
    End Try
  End Sub

  ''' <summary>
  ''' The first two items only display values and do nothing when chosen; non-finite values are
  ''' replaced by fixed text. The last two queue rotation requests.
  ''' </summary>
  Public Overrides Sub OnCreateMenu(e As CreateMenuEventArgs)
    If e Is Nothing Then Return
    Dim skewText As String = If(Double.IsNaN(_currentSkew) OrElse Double.IsInfinity(_currentSkew), "не определён", _currentSkew.ToString("0.###", CultureInfo.CurrentCulture) & "°")
    Dim angleText As String = If(Double.IsNaN(_intersectionAngle) OrElse Double.IsInfinity(_intersectionAngle), "не определён", _intersectionAngle.ToString("0.###", CultureInfo.CurrentCulture) & "°")
    e.Root.Add("Косина опоры: " & skewText, AddressOf IgnoreMenuAction, Nothing, False, False)
    e.Root.Add("Угол пересечения: " & angleText, AddressOf IgnoreMenuAction, Nothing, False, False)
    e.Root.Add("Задать требуемый угол…", AddressOf ShowDialogMenuAction)
    e.Root.Add("Ввести мышью…", AddressOf PickByMouseMenuAction)
  End Sub

  ''' <summary>
  ''' Builds the same menu as OnCreateMenu and shows it 15 px right of and 20 px below the grip's
  ''' screen position. Returning True marks the click as handled.
  ''' </summary>
  Public Overrides Function OnClick(e As EventArgs) As Boolean
    Dim menuEvent As New CreateMenuEventArgs(New MenuAction())
    OnCreateMenu(menuEvent)
    Dim screenPoint As Point = CadView.ProjectPoint(Location).Pos.Point
    CadView.DisplayContextMenu(menuEvent.Root, New Point(screenPoint.X + 15, screenPoint.Y + 20), True)
    Return True
  End Function

  ''' <summary>
  ''' Lets hit proxies repaint the badge and overlay in the highlighted state.
  ''' </summary>
  Friend Sub PaintHighlighted(e As PaintGripEventArgs)
    OnPaint(New PaintGripEventArgs(e.DeviceContext, GripState.Highlighted, e.ScreenRotation))
  End Sub

  Friend Sub CreateMenu(e As CreateMenuEventArgs)
    OnCreateMenu(e)
  End Sub

  ''' <summary>
  ''' Captures this grip's drawing, bridge and support for the rotation broker.
  ''' </summary>
  Private Sub ShowDialogMenuAction(sender As Object, e As MenuActionEventArgs)
    BridgeSupportRotationRequestBroker.Queue(CadView, _drawing, _bridgeId, _supportNumber, BridgeSupportRotationRequestAction.ShowDialog)
  End Sub

  Private Sub PickByMouseMenuAction(sender As Object, e As MenuActionEventArgs)
    BridgeSupportRotationRequestBroker.Queue(CadView, _drawing, _bridgeId, _supportNumber, BridgeSupportRotationRequestAction.PickByMouse)
  End Sub

  Private Sub IgnoreMenuAction(sender As Object, e As MenuActionEventArgs)
  End Sub

  ''' <summary>
  ''' Returns eight proxies on a 7 px ring around the badge (corners and edge midpoints, no center),
  ''' so clicks near the badge's edge also reach this grip.
  ''' </summary>
  Friend Iterator Function CreateHitProxies() As IEnumerable(Of IGrip)
    Dim offsets = New Point() {
      New Point(-7, -7), New Point(0, -7), New Point(7, -7),
      New Point(-7, 0), New Point(7, 0),
      New Point(-7, 7), New Point(0, 7), New Point(7, 7)
    }
    For Each offset In offsets
      Yield New BridgeSupportRotationHitProxy(Me, CadView, offset)
    Next
  End Function
End Class

''' <summary>
''' An invisible grip that draws nothing itself and forwards click, highlight and menu to its owner.
''' </summary>
Friend NotInheritable Class BridgeSupportRotationHitProxy
  Implements IGrip

  Private ReadOnly _owner As BridgeSupportRotationGrip
  Private ReadOnly _view As CadView
  Private ReadOnly _offset As Point

  Friend Sub New(owner As BridgeSupportRotationGrip, view As CadView, offset As Point)
    _owner = owner
    _view = view
    _offset = offset
  End Sub

  ''' <summary>
  ''' Projects the owner's location to the screen, shifts it by the pixel offset and projects it
  ''' back. The offset therefore stays 7 px at any zoom; the view given at construction is used.
  ''' </summary>
  Public Function GetLocation(view As CadView) As Vector3D Implements IGrip.GetLocation
    Dim projected As Vector3D = _view.ProjectPoint(_owner.Location)
    projected.X += _offset.X
    projected.Y += _offset.Y
    Return _view.UnProjectPoint(projected)
  End Function

  Public Sub OnPaint(e As PaintGripEventArgs) Implements IGrip.OnPaint
  End Sub

  Public Function OnClick(e As EventArgs) As Boolean Implements IGrip.OnClick
    Return _owner.OnClick(e)
  End Function

  ''' <summary>
  ''' Highlighting a proxy paints the owner's badge highlighted.
  ''' </summary>
  Public Sub OnHighlight(e As PaintGripEventArgs) Implements IGrip.OnHighlight
    _owner.PaintHighlighted(e)
  End Sub

  Public Sub OnCreateMenu(e As CreateMenuEventArgs) Implements IGrip.OnCreateMenu
    _owner.CreateMenu(e)
  End Sub
End Class
