' Shows fence component meshes in an interactive 3D panel with a perspective camera. SetComponents
' drops invalid components, shifts every vertex by the midpoint of their combined extent, builds
' one renderable entity per component through the material factory, and grows the bounding box
' from the shifted vertices. A fit runs on the first non-empty model or when requested, and waits
' for OnHandleCreated if the window handle does not exist yet. Wheel input is summed in log space
' and a timer applies it in capped steps that scale view height and eye distance together. New
' components, resets, fits and mouse presses discard any queued zoom.
Imports Topomatic.Cad.Foundation
Imports Topomatic.Cad.View
Imports Topomatic.Dwg.Entities
Imports Topomatic.Visualization.Runtime

Public NotInheritable Class BridgeFencePreview3d
    Inherits Panel3d

    ''' <summary>
    ''' Owned here: DisposeEntities disposes and clears them whenever components are replaced and
    ''' when the panel is disposed.
    ''' </summary>
    Private ReadOnly _entities As New List(Of DwgModel3DElement)()
    ''' <summary>
    ''' Holds local (origin-shifted) coordinates and is meaningful only while _hasBounds is True.
    ''' </summary>
    Private _bounds As BoundingBox3D
    Private _hasBounds As Boolean
    ''' <summary>
    ''' Set when a fit is due. OnHandleCreated or the next handled SetComponents call clears it.
    ''' </summary>
    Private _fitPending As Boolean
    ''' <summary>
    ''' After the first fitted model, later SetComponents calls keep the user's view unless fitView
    ''' is True.
    ''' </summary>
    Private _hasFittedModel As Boolean
    Private ReadOnly _wheelTimer As Timer
    ''' <summary>
    ''' Natural log of the zoom factor still to apply. Summing logs lets several wheel ticks combine
    ''' by multiplication.
    ''' </summary>
    Private _pendingWheelLog As Double
    ''' <summary>
    ''' Clamps the queued zoom to at most 4x in or out, however fast the wheel spins.
    ''' </summary>
    Private Shared ReadOnly MaxWheelLog As Double = Math.Log(4.0)
    ''' <summary>
    ''' Caps one timer tick at a 3% change in view height.
    ''' </summary>
    Private Shared ReadOnly MaxWheelStepLog As Double = Math.Log(1.03)

    Public Sub New()
        Me.Dock = DockStyle.Fill
        Me.BackColor = Color.White
        Multisampling = True
        IsPerspective = True
        Mode = RenderMode.OpenGL
        ' Other members TryCast the camera to BimCamera and do nothing if it is another type.
        Camera = New BimCamera(Me)
        CType(Camera, BimCamera).RightFrontTop()
        _wheelTimer = New Timer With {
            .Interval = BridgePreviewNavigation.WheelCoalesceMilliseconds
        }
        AddHandler _wheelTimer.Tick, AddressOf ApplyPendingWheelZoom
    End Sub

    Public Sub SetComponents(components As IEnumerable(Of BridgeFenceComponentGeometry), Optional fitView As Boolean = False)
        ' Drops queued zoom so it is not applied on top of the new model's fit.
        CancelPendingWheelZoom()
        DisposeEntities()
        _hasBounds = False
        ' A Nothing sequence is treated as empty, which leaves no entities and falls back to the
        ' default bounds.
        Dim sourceComponents = If(components Is Nothing,
            Enumerable.Empty(Of BridgeFenceComponentGeometry)(),
            components)
        Dim validComponents As List(Of BridgeFenceComponentGeometry) =
            sourceComponents.Where(
                Function(component As BridgeFenceComponentGeometry) As Boolean
                    Return component IsNot Nothing AndAlso
                           component.Mesh IsNot Nothing AndAlso
                           component.Mesh.Vertices.Count > 0
                End Function).ToList()
        ' Example: x values spanning 1000..1010 give origin x 1005, so local x runs -5..5.
        Dim localOrigin As Vector3D = ComputeLocalOrigin(validComponents)
        For Each component In validComponents
            Dim localComponent = CreateLocalComponent(component, localOrigin)
            If localComponent Is Nothing OrElse
               localComponent.Mesh Is Nothing OrElse
               localComponent.Mesh.Vertices.Count = 0 Then
                Continue For
            End If

            ' Bounds come from the same shifted vertices that are rendered, so fitting matches
            ' what is drawn.
            _entities.Add(BridgeFenceMaterialFactory.CreateEntity(localComponent))
            For Each vertex In localComponent.Mesh.Vertices
                IncludePoint(vertex)
            Next
        Next
        If _hasBounds AndAlso (fitView OrElse Not _hasFittedModel) Then
            _hasFittedModel = True
            _fitPending = True
        End If
        ' Without a handle, only the pending flag is kept. OnHandleCreated performs the fit later.
        If IsHandleCreated Then
            UpdateBoundingSphere()
            If _fitPending Then
                _fitPending = False
                Fit()
                ' Return skips the extra Invalidate because Fit already invalidates.
                Return
            End If
            Invalidate()
        End If
    End Sub

    Public Sub ResetView()
        CancelPendingWheelZoom()
        Dim cameraValue = TryCast(Camera, BimCamera)
        If Not cameraValue Is Nothing Then
            cameraValue.RightFrontTop()
            Fit()
        End If
    End Sub

    Public Sub Fit()
        CancelPendingWheelZoom()
        ' Does nothing before the handle exists. Callers that need a later fit set _fitPending
        ' instead.
        If Not IsHandleCreated Then
            Return
        End If
        UpdateBoundingSphere()
        Dim cameraValue = TryCast(Camera, BimCamera)
        If Not cameraValue Is Nothing Then
            FitPreservingOrientation(cameraValue, GetBounds())
        End If
        Unlock()
        Invalidate()
    End Sub

    ''' <summary>
    ''' Depth testing and writing stay on so meshes occlude each other. PopMatrix sits in Finally so
    ''' one failing paint cannot leave its transform applied to the next entity.
    ''' </summary>
    Protected Overrides Sub Paint3d(context As DeviceContext)
        context.DepthTest = True
        context.DepthMask = True
        For Each entity In _entities
            If entity Is Nothing OrElse entity.Element Is Nothing OrElse entity.Cache Is Nothing Then
                Continue For
            End If

            context.PushMatrix()
            Try
                Dim entityMatrix As Matrix = entity.Matrix
                context.MultMatrix(entityMatrix)
                entity.Cache.Paint(context)
            Finally
                context.PopMatrix()
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Left empty: the preview draws no dynamic overlay.
    ''' </summary>
    Protected Overrides Sub DynamicPaint3d(context As DeviceContext, ray As Ray3D, frustum As BoundingFrustum)
    End Sub

    ''' <summary>
    ''' Left empty: no hover highlighting.
    ''' </summary>
    Protected Overrides Sub HighlightObject3d(context As DeviceContext, ray As Ray3D, frustum As BoundingFrustum)
    End Sub

    ''' <summary>
    ''' A unit cube around the origin gives fitting a non-zero extent when no model is loaded.
    ''' </summary>
    Public Overrides Function GetBounds() As BoundingBox3D
        If _hasBounds Then
            Return _bounds
        End If
        Return New BoundingBox3D(New Vector3D(-0.5, -0.5, -0.5), New Vector3D(0.5, 0.5, 0.5))
    End Function

    ''' <summary>
    ''' Cancelling first keeps the timer from zooming while a drag is in progress.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        CancelPendingWheelZoom()
        MyBase.OnMouseDown(e)
        RefreshNavigationFrame()
    End Sub

    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)
        If _fitPending Then
            _fitPending = False
            Fit()
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        ' Redraws only while a button is held, that is, during drag navigation.
        If e.Button <> Windows.Forms.MouseButtons.None Then
            RefreshNavigationFrame()
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        RefreshNavigationFrame()
    End Sub

    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        ' Ignores zero deltas. For example, three ticks whose factor is 1.1 each add 3·ln 1.1 ≈
        ' 0.286, within the ±ln 4 ≈ 1.386 clamp.
        If e.Delta = 0 Then
            Return
        End If
        _pendingWheelLog += Math.Log(BridgePreviewNavigation.WheelZoomFactor(e.Delta))
        _pendingWheelLog = Math.Max(-MaxWheelLog, Math.Min(MaxWheelLog, _pendingWheelLog))
        If Not _wheelTimer.Enabled Then
            _wheelTimer.Start()
        End If
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            ' The timer is stopped and unhooked before disposal so no Tick reaches a disposed
            ' control.
            _wheelTimer.Stop()
            RemoveHandler _wheelTimer.Tick, AddressOf ApplyPendingWheelZoom
            _wheelTimer.Dispose()
            DisposeEntities()
        End If
        MyBase.Dispose(disposing)
    End Sub

    Private Sub DisposeEntities()
        For Each entity In _entities
            If Not entity Is Nothing Then
                entity.Dispose()
            End If
        Next
        _entities.Clear()
    End Sub

    ''' <summary>
    ''' Grows an axis-aligned box one point at a time. The first point yields a zero-size box.
    ''' </summary>
    Private Sub IncludePoint(point As Vector3D)
        If Not _hasBounds Then
            _bounds = New BoundingBox3D(point, point)
            _hasBounds = True
            Return
        End If
        _bounds = New BoundingBox3D(
            New Vector3D(
                Math.Min(_bounds.Min.X, point.X),
                Math.Min(_bounds.Min.Y, point.Y),
                Math.Min(_bounds.Min.Z, point.Z)),
            New Vector3D(
                Math.Max(_bounds.Max.X, point.X),
                Math.Max(_bounds.Max.Y, point.Y),
                Math.Max(_bounds.Max.Z, point.Z)))
    End Sub

    ''' <summary>
    ''' Uses the per-axis midpoint of min and max, not the vertex mean. No vertices gives the zero
    ''' vector.
    ''' </summary>
    Private Shared Function ComputeLocalOrigin(components As IEnumerable(Of BridgeFenceComponentGeometry)) As Vector3D
        Dim vertices = components.SelectMany(
            Function(component As BridgeFenceComponentGeometry) As IEnumerable(Of Vector3D)
                Return component.Mesh.Vertices
            End Function).ToList()
        If vertices.Count = 0 Then
            Return New Vector3D()
        End If
        Return New Vector3D(
            (vertices.Min(Function(point As Vector3D) point.X) + vertices.Max(Function(point As Vector3D) point.X)) / 2.0,
            (vertices.Min(Function(point As Vector3D) point.Y) + vertices.Max(Function(point As Vector3D) point.Y)) / 2.0,
            (vertices.Min(Function(point As Vector3D) point.Z) + vertices.Max(Function(point As Vector3D) point.Z)) / 2.0)
    End Function

    ''' <summary>
    ''' Builds a shifted copy and leaves the source untouched. Triangle indices carry over as-is
    ''' because vertex order is kept. Plan boundaries move by the same origin, and texture
    ''' coordinates are copied into a new list.
    ''' </summary>
    Private Shared Function CreateLocalComponent(source As BridgeFenceComponentGeometry, origin As Vector3D) As BridgeFenceComponentGeometry
        Dim localMesh As New BridgeCustomBeamMesh()
        For Each vertex In source.Mesh.Vertices
            localMesh.Vertices.Add(vertex - origin)
        Next
        For Each triangle In source.Mesh.Triangles
            localMesh.Triangles.Add(New BridgeCustomBeamTriangle(
                triangle.A, triangle.B, triangle.C, triangle.Kind))
        Next
        Dim localBoundaries As List(Of List(Of Vector3D)) = Nothing
        If Not source.PlanBoundaries Is Nothing Then
            localBoundaries = source.PlanBoundaries.Select(
                Function(boundary As List(Of Vector3D)) As List(Of Vector3D)
                    Return boundary.Select(
                        Function(point As Vector3D) As Vector3D
                            Return point - origin
                        End Function).ToList()
                End Function).ToList()
        End If
        Dim localComponent As New BridgeFenceComponentGeometry(
            source.Element,
            source.Part,
            localMesh,
            localBoundaries)
        If Not source.TextureCoordinates Is Nothing Then
            localComponent.TextureCoordinates = source.TextureCoordinates.ToList()
        End If

        Return localComponent
    End Function

    ''' <summary>
    ''' Keeps the camera direction and moves only the eye along forward until every box corner lies
    ''' inside the frustum.
    ''' </summary>
    Private Sub FitPreservingOrientation(cameraValue As BimCamera, bounds As BoundingBox3D)
        Dim forward As Vector3D = cameraValue.Forward
        Dim up As Vector3D = cameraValue.Up
        Dim axis As Vector3D = cameraValue.Axis
        If Not TryNormalize(forward) OrElse
           Not TryNormalize(up) OrElse
           Not TryNormalize(axis) Then
            Return
        End If

        Dim viewAngle As Double = FieldOfView
        ' Values above π are taken as degrees, so 45 becomes about 0.785 rad. A non-finite or
        ' out-of-range angle falls back to 60°.
        If viewAngle > Math.PI Then
            viewAngle *= Math.PI / 180.0
        End If
        If Not IsFinite(viewAngle) OrElse viewAngle <= 0.001 OrElse viewAngle >= Math.PI - 0.001 Then
            viewAngle = Math.PI / 3.0
        End If
        Dim tangent As Double = Math.Tan(viewAngle / 2.0)
        Dim viewAspect As Double = AspectRatio
        If Not IsFinite(viewAspect) OrElse viewAspect <= 0.000001 Then
            ' Derives the aspect from the client size, treating each side as at least one pixel.
            viewAspect = Math.Max(1.0, CDbl(ClientSize.Width)) /
                Math.Max(1.0, CDbl(ClientSize.Height))
        End If
        If Not IsFinite(tangent) OrElse tangent <= 0.000001 Then
            Return
        End If

        Dim center As Vector3D = bounds.Center
        Dim localCenter As Vector3D = center * World
        Dim requiredDistance As Double = 0.0
        ' A corner at offset h is visible when h ≤ (d + depth)·tan·aspect, so d ≥ h/(aspect·tan) −
        ' depth. For example, with tan 30° ≈ 0.577, a vertical offset of 5 and depth 0 need d ≥
        ' 8.66.
        For Each corner In bounds.GetCorners()
            Dim localCorner As Vector3D = corner * World - localCenter
            Dim depth As Double = Vector3D.Dot(localCorner, forward)
            Dim horizontal As Double = Math.Abs(Vector3D.Dot(localCorner, axis))
            Dim vertical As Double = Math.Abs(Vector3D.Dot(localCorner, up))
            requiredDistance = Math.Max(
                requiredDistance,
                horizontal / (viewAspect * tangent) - depth)
            requiredDistance = Math.Max(requiredDistance, vertical / tangent - depth)
        Next

        ' Adds a 10% margin and keeps the distance positive.
        requiredDistance = Math.Max(0.000001, requiredDistance * 1.1)
        Dim eye As Vector3D = localCenter - forward * requiredDistance
        ' Translating by the eye difference moves the camera without changing its orientation.
        cameraValue.TranslateGlobal(eye - cameraValue.Eye)
        cameraValue.Pivot = center
        ' Sets the visible height at pivot distance to 2·d·tan, for example 2·9.53·0.577 ≈ 11.0,
        ' clamped to a finite positive range.
        ViewHeight = CSng(Math.Max(
            0.000001,
            Math.Min(1000000000000.0, 2.0 * requiredDistance * tangent)))
    End Sub

    ''' <summary>
    ''' Normalizes in place. A near-zero or non-finite length returns False, which aborts the fit.
    ''' </summary>
    Private Shared Function TryNormalize(ByRef value As Vector3D) As Boolean
        Dim length As Double = value.Length
        If Not IsFinite(length) OrElse length <= 0.000000001 Then
            Return False
        End If
        value = value / length
        Return True
    End Function

    ''' <summary>
    ''' Each tick applies a fraction of the remaining log, then stops once the remainder is below
    ''' 1e-6 or the control is being disposed.
    ''' </summary>
    Private Sub ApplyPendingWheelZoom(sender As Object, e As EventArgs)
        If IsDisposed OrElse Disposing OrElse Math.Abs(_pendingWheelLog) < 0.000001 Then
            _pendingWheelLog = 0.0
            _wheelTimer.Stop()
            Return
        End If

        ' Example: a 16 ms interval gives 1 − e^(−0.267) ≈ 0.234. A remainder of 0.286 gives
        ' 0.067, which is clamped to ln 1.03 ≈ 0.0296.
        Dim interpolation As Double = 1.0 - Math.Exp(-BridgePreviewNavigation.WheelCoalesceMilliseconds / 60.0)
        Dim logarithmicStep As Double = Math.Max(
            -MaxWheelStepLog,
            Math.Min(MaxWheelStepLog, _pendingWheelLog * interpolation))
        _pendingWheelLog -= logarithmicStep
        ApplyZoomFactor(Math.Exp(logarithmicStep))
    End Sub

    ''' <summary>
    ''' A factor above 1 zooms out. The eye-to-pivot distance scales by the same ratio as the view
    ''' height, so perspective and height stay consistent. For example, height 10 with factor 1.03
    ''' becomes 10.3, and the eye moves 3% farther from the pivot.
    ''' </summary>
    Private Sub ApplyZoomFactor(factor As Double)
        Dim cameraValue = TryCast(Camera, BimCamera)
        Dim height As Double = ViewHeight
        If cameraValue Is Nothing OrElse
           factor <= 0.0 OrElse Not IsFinite(factor) OrElse
           height <= 0.0 OrElse Not IsFinite(height) Then
            Return
        End If

        ' After clamping, the actual ratio can differ from factor, so distance uses
        ' targetHeight/height.
        Dim targetHeight As Double = Math.Max(0.000001, Math.Min(1000000000000.0, height * factor))
        Dim distanceScale As Double = targetHeight / height
        Dim pivot As Vector3D = cameraValue.Pivot * World
        Dim eye As Vector3D = pivot + (cameraValue.Eye - pivot) * distanceScale
        cameraValue.TranslateGlobal(eye - cameraValue.Eye)
        ViewHeight = CSng(targetHeight)
        RefreshNavigationFrame()
    End Sub

    Private Sub CancelPendingWheelZoom()
        ' Clears the remainder so a stopped timer leaves no stale zoom behind.
        _pendingWheelLog = 0.0
        If _wheelTimer.Enabled Then
            _wheelTimer.Stop()
        End If
    End Sub

    Private Sub RefreshNavigationFrame()
        ' Skips redraws when there is no live window handle.
        If IsHandleCreated AndAlso Not IsDisposed AndAlso Not Disposing Then
            Unlock()
            Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Rejects NaN and both infinities.
    ''' </summary>
    Private Shared Function IsFinite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function
End Class
