' Displays a beam mesh as a 3D preview: shaded triangles with crease and boundary edges, or a
' wireframe showing every edge. SetMesh runs BuildRenderCache, which finds unique edges through a
' dictionary and packs triangles and edges into batches whose vertices are offsets from a
' per-batch origin; Paint3d then draws those batches. A fit requested before the window handle
' exists is held in _fitPending and applied in OnHandleCreated, and new meshes stop fitting
' automatically once one fit has been applied. Wheel input is summed as a logarithm and applied
' gradually by a timer, and any other navigation or fit cancels what is still pending.
Imports System.Windows.Forms
Imports Topomatic.Cad.Foundation
Imports Topomatic.Cad.View

Public NotInheritable Class BridgeCustomBeamPreview3d
    Inherits Topomatic.Cad.View.Panel3d
    Implements IBridgeCustomBeamPreview

    Private _mesh As BridgeCustomBeamMesh
    ''' <summary>
    ''' Vertex index pairs with the smaller index first; _visibleEdges holds only boundary and
    ''' crease edges, _allEdges every unique edge.
    ''' </summary>
    Private ReadOnly _visibleEdges As New List(Of Tuple(Of Integer, Integer))()
    Private ReadOnly _allEdges As New List(Of Tuple(Of Integer, Integer))()
    ''' <summary>
    ''' Rebuilt by BuildRenderCache on every SetMesh and read by Paint3d on each paint.
    ''' </summary>
    Private ReadOnly _triangleBatches As New List(Of PrimitiveBatch)()
    Private ReadOnly _visibleEdgeBatches As New List(Of PrimitiveBatch)()
    Private ReadOnly _allEdgeBatches As New List(Of PrimitiveBatch)()
    Private _wireframe As Boolean
    ''' <summary>
    ''' Set when a fit cannot run yet, and cleared only by ApplyPendingFit after its guards pass.
    ''' </summary>
    Private _fitPending As Boolean
    ''' <summary>
    ''' Once true, later SetMesh calls keep the current camera instead of refitting.
    ''' </summary>
    Private _hasFittedModel As Boolean
    Private ReadOnly _wheelTimer As Timer
    ''' <summary>
    ''' Natural log of the wheel zoom not yet applied, kept within ±ln 4, so the total pending zoom
    ''' stays between 0.25x and 4x.
    ''' </summary>
    Private _pendingWheelLog As Double
    ''' <summary>
    ''' Maximum primitives per batch before the builder starts a new one.
    ''' </summary>
    Private Const BatchPrimitiveLimit As Integer = 8192
    ''' <summary>
    ''' Maximum offset on any axis between a point and its batch origin when a new primitive is
    ''' checked, keeping the single-precision vertex offsets small.
    ''' </summary>
    Private Const BatchCoordinateLimit As Double = 1000.0
    Private Shared ReadOnly MaxWheelLog As Double = Math.Log(4.0)
    ''' <summary>
    ''' Caps one timer tick at a 3% change in view height.
    ''' </summary>
    Private Shared ReadOnly MaxWheelStepLog As Double = Math.Log(1.03)

    Public Sub New()
        Dock = DockStyle.Fill
        BackColor = Color.White
        Multisampling = True
        IsPerspective = True
        Mode = RenderMode.Combined
        Camera = New BimCamera(Me)
        DirectCast(Camera, BimCamera).RightFrontTop()
        ' Each tick drains part of _pendingWheelLog through ApplyPendingWheelZoom.
        _wheelTimer = New Timer() With {.Interval = BridgePreviewNavigation.WheelCoalesceMilliseconds}
        AddHandler _wheelTimer.Tick, AddressOf ApplyPendingWheelZoom
    End Sub

    Private ReadOnly Property IBridgeCustomBeamPreview_View As Control Implements IBridgeCustomBeamPreview.View
        Get
            Return Me
        End Get
    End Property

    Public Property Wireframe As Boolean Implements IBridgeCustomBeamPreview.Wireframe
        Get
            Return _wireframe
        End Get
        Set(value As Boolean)
            If _wireframe <> value Then
                _wireframe = value
                ' Paint3d also reads _wireframe to choose which edge batches to draw.
                Mode = If(value, RenderMode.Wireframe, RenderMode.Combined)
                RefreshNavigationFrame()
            End If
        End Set
    End Property

    Public Sub SetMesh(mesh As BridgeCustomBeamMesh) Implements IBridgeCustomBeamPreview.SetMesh
        ' Dropped so wheel steps left from the previous model are not applied to the new one.
        CancelPendingWheelZoom()
        _mesh = mesh
        BuildRenderCache()
        ' A null or empty mesh never requests a fit.
        If mesh IsNot Nothing AndAlso mesh.Vertices.Count > 0 AndAlso Not _hasFittedModel Then
            _fitPending = True
        End If

        ' Without a handle the camera is left alone; OnHandleCreated applies any pending fit
        ' later.
        If IsHandleCreated Then
            UpdateBoundingSphere()
            If _fitPending Then
                ApplyPendingFit()
            Else
                RefreshNavigationFrame()
            End If
        End If
    End Sub

    Public Sub Fit() Implements IBridgeCustomBeamPreview.Fit
        CancelPendingWheelZoom()
        If Not IsHandleCreated Then
            ' Remembers the request for OnHandleCreated; with no vertices the flag is cleared
            ' instead.
            _fitPending = _mesh IsNot Nothing AndAlso _mesh.Vertices.Count > 0
            Return
        End If

        ApplyPendingFit()
    End Sub

    Public Sub ResetView() Implements IBridgeCustomBeamPreview.ResetView
        CancelPendingWheelZoom()
        ' Orientation is reset first so Fit works out the distance along the new view direction.
        Dim currentCamera = TryCast(Me.Camera, BimCamera)
        If currentCamera IsNot Nothing Then
            currentCamera.RightFrontTop()
        End If

        Fit()
    End Sub

    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)
        If _fitPending Then
            ApplyPendingFit()
        End If
    End Sub

    Private Sub ApplyPendingFit()
        If Not IsHandleCreated OrElse _mesh Is Nothing OrElse _mesh.Vertices.Count = 0 Then
            Return
        End If

        UpdateBoundingSphere()
        Dim currentCamera = TryCast(Me.Camera, BimCamera)
        If currentCamera IsNot Nothing Then
            FitPreservingOrientation(currentCamera, GetBounds())
        End If

        ' The flags are cleared even if the camera is not a BimCamera and nothing moved.
        _fitPending = False
        _hasFittedModel = True
        RefreshNavigationFrame()
    End Sub

    ''' <summary>
    ''' Keeps the camera's forward, up and side directions, backs the eye away from the box centre
    ''' until each corner fits in the view, then sets the pivot and view height.
    ''' </summary>
    Private Sub FitPreservingOrientation(previewCamera As BimCamera, bounds As BoundingBox3D)
        Dim forward = previewCamera.Forward
        Dim up = previewCamera.Up
        Dim sideAxis = previewCamera.Axis
        If Not TryNormalize(forward) OrElse Not TryNormalize(up) OrElse Not TryNormalize(sideAxis) Then
            Return
        End If

        ' A value above π is taken as degrees, so 60 becomes about 1.047 radians; anything still
        ' outside (0.001, π − 0.001) falls back to π/3.
        Dim viewAngle As Double = MyBase.FieldOfView
        If viewAngle > Math.PI Then
            viewAngle *= Math.PI / 180.0
        End If
        If Not IsFinite(viewAngle) OrElse viewAngle <= 0.001 OrElse viewAngle >= Math.PI - 0.001 Then
            viewAngle = Math.PI / 3.0
        End If

        Dim tangent = Math.Tan(viewAngle / 2.0)
        Dim aspect As Double = MyBase.AspectRatio
        If Not IsFinite(aspect) OrElse aspect <= 0.000001 Then
            ' Falls back to the client size with each side at least 1 pixel, so 800×600 gives
            ' 1.333.
            aspect = Math.Max(1.0, CDbl(ClientSize.Width)) / Math.Max(1.0, CDbl(ClientSize.Height))
        End If
        If Not IsFinite(tangent) OrElse tangent <= 0.000001 Then
            Return
        End If

        Dim localCenter = bounds.Center
        Dim globalCenter = localCenter * World
        Dim distance = 0.0
        ' A corner at depth t along forward is visible from distance d when its extent is at most
        ' (d + t)·tan, so d ≥ extent/tan − t; the horizontal test divides by aspect·tan, and the
        ' third test keeps each corner in front of the eye. Example: vertical extent 10, t = 0,
        ' tan 30° = 0.577 gives d ≥ 17.3.
        For Each corner In bounds.GetCorners()
            Dim delta = corner * World - globalCenter
            Dim forwardDepth = Vector3D.Dot(delta, forward)
            Dim horizontalExtent = Math.Abs(Vector3D.Dot(delta, sideAxis))
            Dim verticalExtent = Math.Abs(Vector3D.Dot(delta, up))
            distance = Math.Max(distance, horizontalExtent / (aspect * tangent) - forwardDepth)
            distance = Math.Max(distance, verticalExtent / tangent - forwardDepth)
            distance = Math.Max(distance, -forwardDepth + 0.000001)
        Next

        If Not IsFinite(distance) Then
            Return
        End If
        ' Adds a 10% margin, so 17.3 becomes about 19.05.
        distance = Math.Max(0.000001, distance * 1.1)

        Dim eye = globalCenter - forward * distance
        previewCamera.TranslateGlobal(eye - previewCamera.Eye)
        ' The pivot is stored in local coordinates, and ApplyZoomFactor converts it back through
        ' World.
        previewCamera.Pivot = localCenter
        ' Visible height at the pivot's depth, 2·d·tan; for d = 19.05 and tan = 0.577 that is
        ' about 22, clamped like zoom heights.
        Dim height = 2.0 * distance * tangent
        If IsFinite(height) Then
            MyBase.ViewHeight = CSng(Math.Max(0.000001, Math.Min(1.0E+12, height)))
        End If
    End Sub

    ''' <summary>
    ''' Returns False and leaves the vector unchanged when its length is non-finite or at most 1e-9.
    ''' </summary>
    Private Shared Function TryNormalize(ByRef value As Vector3D) As Boolean
        Dim length = value.Length
        If Not IsFinite(length) OrElse length <= 0.000000001 Then
            Return False
        End If

        value /= length
        Return True
    End Function

    Private Shared Function IsFinite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

    ''' <summary>
    ''' Triangles are drawn first with depth writes, then edges on top in a darker colour; wireframe
    ''' draws triangle outlines plus all edges at thickness 1, otherwise only visible edges at 1.4.
    ''' </summary>
    Protected Overrides Sub Paint3d(context As DeviceContext)
        If _mesh Is Nothing Then
            Return
        End If

        context.BrushStyle = Topomatic.Cad.Foundation.BrushStyle.Solid
        context.DepthTest = True
        context.DepthMask = True
        context.Color = Color.FromArgb(79, 143, 174)
        context.WireFrame = _wireframe
        DrawBatches(context, _triangleBatches, PrimitiveType.TriangleList)
        context.WireFrame = False
        context.Color = Color.FromArgb(39, 74, 91)
        context.Thickness = If(_wireframe, 1.0F, 1.4F)
        DrawBatches(context, If(_wireframe, _allEdgeBatches, _visibleEdgeBatches), PrimitiveType.LineList)
    End Sub

    ''' <summary>
    ''' Nothing is drawn dynamically or highlighted in this preview.
    ''' </summary>
    Protected Overrides Sub DynamicPaint3d(context As DeviceContext, ray As Ray3D, frustum As BoundingFrustum)
    End Sub

    Protected Overrides Sub HighlightObject3d(context As DeviceContext, ray As Ray3D, frustum As BoundingFrustum)
    End Sub

    ''' <summary>
    ''' Axis-aligned box over vertex X, Y and Elevation; a null or empty mesh gives a unit cube at
    ''' the origin, so callers always get a non-degenerate box.
    ''' </summary>
    Public Overrides Function GetBounds() As BoundingBox3D
        If _mesh Is Nothing OrElse _mesh.Vertices.Count = 0 Then
            Return New BoundingBox3D(New Vector3D(-0.5, -0.5, -0.5), New Vector3D(0.5, 0.5, 0.5))
        End If

        Dim first = _mesh.Vertices(0)
        Dim minX = first.Pos.X
        Dim maxX = first.Pos.X
        Dim minY = first.Pos.Y
        Dim maxY = first.Pos.Y
        Dim minZ = first.Elevation
        Dim maxZ = first.Elevation
        For index = 1 To _mesh.Vertices.Count - 1
            Dim vertex = _mesh.Vertices(index)
            minX = Math.Min(minX, vertex.Pos.X)
            maxX = Math.Max(maxX, vertex.Pos.X)
            minY = Math.Min(minY, vertex.Pos.Y)
            maxY = Math.Max(maxY, vertex.Pos.Y)
            minZ = Math.Min(minZ, vertex.Elevation)
            maxZ = Math.Max(maxZ, vertex.Elevation)
        Next

        Return New BoundingBox3D(New Vector3D(minX, minY, minZ), New Vector3D(maxX, maxY, maxZ))
    End Function

    Private Sub IDisposable_Dispose() Implements IDisposable.Dispose
        MyBase.Dispose()
    End Sub

    ''' <summary>
    ''' Cancels pending wheel zoom so it does not compete with the drag that the base class starts.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        CancelPendingWheelZoom()
        MyBase.OnMouseDown(e)
        RefreshNavigationFrame()
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        ' Redraws only while a button is held, that is, during a drag.
        If e.Button <> MouseButtons.None Then
            RefreshNavigationFrame()
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        RefreshNavigationFrame()
    End Sub

    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        ' A zero delta adds nothing and does not start the timer.
        If e.Delta = 0 Then
            Return
        End If

        ' Summing logs multiplies factors: two notches of 1.1 give ln 1.21, a total zoom of 1.21.
        _pendingWheelLog += Math.Log(BridgePreviewNavigation.WheelZoomFactor(e.Delta))
        _pendingWheelLog = Math.Max(-MaxWheelLog, Math.Min(MaxWheelLog, _pendingWheelLog))
        ' The tick handler stops the timer once the pending zoom is drained.
        If Not _wheelTimer.Enabled Then
            _wheelTimer.Start()
        End If
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' Stopped and unhooked before disposal so no tick runs on a disposed control.
        If disposing AndAlso _wheelTimer IsNot Nothing Then
            _wheelTimer.Stop()
            RemoveHandler _wheelTimer.Tick, AddressOf ApplyPendingWheelZoom
            _wheelTimer.Dispose()
        End If

        MyBase.Dispose(disposing)
    End Sub

    Private Sub ApplyPendingWheelZoom(sender As Object, e As EventArgs)
        ' Stops the timer and clears the remainder once it drops below 1e-6 or the control is
        ' going away.
        If IsDisposed OrElse Disposing OrElse Math.Abs(_pendingWheelLog) < 0.000001 Then
            _pendingWheelLog = 0.0
            _wheelTimer.Stop()
            Return
        End If

        ' Each tick applies a fraction 1 − e^(−interval/60) of the remainder, an exponential
        ' ease-out; with a 16 ms interval that is about 0.234, so a pending ln 1.21 ≈ 0.191 gives
        ' 0.045, which the clamp cuts to ln 1.03 ≈ 0.0296, leaving 0.161.
        Dim coalesceFraction = 1.0 - Math.Exp(-BridgePreviewNavigation.WheelCoalesceMilliseconds / 60.0)
        Dim zoomStep = _pendingWheelLog * coalesceFraction
        zoomStep = Math.Max(-MaxWheelStepLog, Math.Min(MaxWheelStepLog, zoomStep))
        _pendingWheelLog -= zoomStep
        ApplyZoomFactor(Math.Exp(zoomStep))
    End Sub

    ''' <summary>
    ''' Scales the view height and moves the eye toward or away from the pivot by the same ratio, so
    ''' the model's apparent size changes consistently.
    ''' </summary>
    Private Sub ApplyZoomFactor(factor As Double)
        Dim currentCamera = TryCast(Me.Camera, BimCamera)
        Dim currentHeight As Double = MyBase.ViewHeight
        If currentCamera Is Nothing OrElse factor <= 0.0 OrElse
           Double.IsNaN(factor) OrElse Double.IsInfinity(factor) OrElse
           currentHeight <= 0.0 OrElse
           Double.IsNaN(currentHeight) OrElse Double.IsInfinity(currentHeight) Then
            Return
        End If

        Dim newHeight = Math.Max(0.000001, Math.Min(1.0E+12, currentHeight * factor))
        ' Recomputed after clamping, so at the height limits the eye moves only as far as the
        ' height actually changed.
        Dim applied = newHeight / currentHeight
        If applied <= 0.0 OrElse Double.IsNaN(applied) OrElse Double.IsInfinity(applied) Then
            Return
        End If

        Dim globalPivot = currentCamera.Pivot * World
        Dim eye = globalPivot + (currentCamera.Eye - globalPivot) * applied
        currentCamera.TranslateGlobal(eye - currentCamera.Eye)
        MyBase.ViewHeight = CSng(newHeight)
        RefreshNavigationFrame()
    End Sub

    Private Sub CancelPendingWheelZoom()
        _pendingWheelLog = 0.0
        If _wheelTimer.Enabled Then
            _wheelTimer.Stop()
        End If
    End Sub

    ''' <summary>
    ''' Skipped without a handle or during disposal; otherwise unlocks the base view and requests a
    ''' repaint.
    ''' </summary>
    Private Sub RefreshNavigationFrame()
        If Not IsHandleCreated OrElse IsDisposed OrElse Disposing Then
            Return
        End If

        Unlock()
        Invalidate()
    End Sub

    ''' <summary>
    ''' All caches are cleared first, so a null mesh leaves nothing to draw.
    ''' </summary>
    Private Sub BuildRenderCache()
        _visibleEdges.Clear()
        _allEdges.Clear()
        _triangleBatches.Clear()
        _visibleEdgeBatches.Clear()
        _allEdgeBatches.Clear()

        If _mesh Is Nothing Then
            Return
        End If

        ' The key "min:max" is the same for both directions of an edge, so two triangles sharing
        ' it merge into one entry.
        Dim faces As New Dictionary(Of String, EdgeFaces)(StringComparer.Ordinal)
        For Each triangle In _mesh.Triangles
            Dim normal = CalculateNormal(triangle)
            AddFace(faces, triangle.A, triangle.B, normal)
            AddFace(faces, triangle.B, triangle.C, normal)
            AddFace(faces, triangle.C, triangle.A, normal)
        Next

        For Each edge In faces.Values
            _allEdges.Add(Tuple.Create(edge.A, edge.B))
            ' An edge shows if only one triangle uses it or the normals differ by more than about
            ' 1.8° (|dot| < 0.9995); because of the absolute value, opposite normals count as
            ' coplanar.
            If edge.HasOnlyOneFace OrElse Math.Abs(Vector3D.Dot(edge.FirstNormal, edge.SecondNormal)) < 0.9995 Then
                _visibleEdges.Add(Tuple.Create(edge.A, edge.B))
            End If
        Next

        BuildTriangleBatches()
        BuildEdgeBatches(_visibleEdges, _visibleEdgeBatches)
        BuildEdgeBatches(_allEdges, _allEdgeBatches)
    End Sub

    Private Sub BuildTriangleBatches()
        Dim builder As New PrimitiveBatchBuilder(BatchPrimitiveLimit, BatchCoordinateLimit)
        For Each triangle In _mesh.Triangles
            ' Each triangle adds three unshared vertices, and index i points to vertex i within
            ' its batch.
            builder.Add({_mesh.Vertices(triangle.A), _mesh.Vertices(triangle.B), _mesh.Vertices(triangle.C)}, _triangleBatches)
        Next

        builder.Flush(_triangleBatches)
    End Sub

    Private Sub BuildEdgeBatches(edges As IEnumerable(Of Tuple(Of Integer, Integer)), target As List(Of PrimitiveBatch))
        Dim builder As New PrimitiveBatchBuilder(BatchPrimitiveLimit, BatchCoordinateLimit)
        For Each edge In edges
            builder.Add({_mesh.Vertices(edge.Item1), _mesh.Vertices(edge.Item2)}, target)
        Next

        builder.Flush(target)
    End Sub

    ''' <summary>
    ''' Batch vertices are offsets, so the context pivot is set to each batch origin; the Finally
    ''' restores the caller's pivot even when drawing stops early on Terminated.
    ''' </summary>
    Private Shared Sub DrawBatches(context As DeviceContext, batches As IEnumerable(Of PrimitiveBatch), primitiveKind As PrimitiveType)
        Dim savedPivot = context.Pivot
        Try
            For Each batch In batches
                If context.Terminated Then
                    Return
                End If

                context.Pivot = batch.Origin
                context.DrawUserIndexedPrimitives(primitiveKind, batch.Vertices, 0, batch.Vertices.Length, batch.Indices, 0, batch.PrimitiveCount)
            Next
        Finally
            context.Pivot = savedPivot
        End Try
    End Sub

    Private Sub AddFace(target As Dictionary(Of String, EdgeFaces), a As Integer, b As Integer, normal As Vector3D)
        Dim minimum = Math.Min(a, b)
        Dim maximum = Math.Max(a, b)
        Dim key = minimum.ToString(System.Globalization.CultureInfo.InvariantCulture) & ":" & maximum.ToString(System.Globalization.CultureInfo.InvariantCulture)
        Dim face As EdgeFaces = Nothing
        If Not target.TryGetValue(key, face) Then
            target.Add(key, New EdgeFaces(minimum, maximum, normal))
            Return
        End If

        ' With three or more triangles on one edge, the last one processed overwrites
        ' SecondNormal.
        face.SecondNormal = normal
        face.HasOnlyOneFace = False
    End Sub

    ''' <summary>
    ''' Unit cross product of AB and AC; a degenerate triangle gives a zero vector, whose dot
    ''' product of 0 makes its edges visible.
    ''' </summary>
    Private Function CalculateNormal(triangle As BridgeCustomBeamTriangle) As Vector3D
        Dim first = _mesh.Vertices(triangle.B) - _mesh.Vertices(triangle.A)
        Dim second = _mesh.Vertices(triangle.C) - _mesh.Vertices(triangle.A)
        Dim value = Vector3D.Cross(first, second)
        If value.Length > 0.0 Then
            value /= value.Length
        End If

        Return value
    End Function

    ''' <summary>
    ''' A is always the smaller vertex index and B the larger.
    ''' </summary>
    Private NotInheritable Class EdgeFaces
        Public ReadOnly A As Integer
        Public ReadOnly B As Integer
        Public ReadOnly FirstNormal As Vector3D
        Public SecondNormal As Vector3D
        Public HasOnlyOneFace As Boolean = True

        Public Sub New(startIndex As Integer, endIndex As Integer, normal As Vector3D)
            Me.A = startIndex
            Me.B = endIndex
            Me.FirstNormal = normal
        End Sub
    End Class

    ''' <summary>
    ''' Vertices are single-precision offsets from Origin; Indices run 0, 1, 2… in insertion order.
    ''' </summary>
    Private NotInheritable Class PrimitiveBatch
        Public ReadOnly Origin As Vector3D
        Public ReadOnly Vertices() As Vector3F
        Public ReadOnly Indices() As Integer
        Public ReadOnly PrimitiveCount As Integer

        Public Sub New(batchOrigin As Vector3D, batchVertices() As Vector3F, batchIndices() As Integer, count As Integer)
            Me.Origin = batchOrigin
            Me.Vertices = batchVertices
            Me.Indices = batchIndices
            Me.PrimitiveCount = count
        End Sub
    End Class

    ''' <summary>
    ''' Collects primitives into the current batch and flushes when the primitive limit is reached
    ''' or an incoming point lies too far from the origin, which is the first point added after a
    ''' flush.
    ''' </summary>
    Private NotInheritable Class PrimitiveBatchBuilder
        Private ReadOnly _limit As Integer
        Private ReadOnly _coordinateLimit As Double
        Private ReadOnly _vertices As New List(Of Vector3F)()
        Private ReadOnly _indices As New List(Of Integer)()
        Private _origin As Vector3D
        Private _hasOrigin As Boolean
        Private _primitiveCount As Integer

        Public Sub New(limit As Integer, coordinateLimit As Double)
            _limit = limit
            _coordinateLimit = coordinateLimit
        End Sub

        Public Sub Add(points() As Vector3D, target As List(Of PrimitiveBatch))
            If points Is Nothing OrElse points.Length = 0 Then
                Return
            End If

            ' The check runs before adding, and a primitive is never split, so the first primitive
            ' of a new batch is kept whole even if its points span more than the limit.
            If _primitiveCount >= _limit OrElse (_hasOrigin AndAlso RequiresNewOrigin(points)) Then
                Flush(target)
            End If

            If Not _hasOrigin Then
                _origin = points(0)
                _hasOrigin = True
            End If

            For Each point In points
                _indices.Add(_vertices.Count)
                ' Stored relative to the origin: a point at x = 500100.25 with origin 500000
                ' stores 100.25.
                _vertices.Add(New Vector3F(point - _origin))
            Next

            _primitiveCount += 1
        End Sub

        Public Sub Flush(target As List(Of PrimitiveBatch))
            If _primitiveCount = 0 Then
                Return
            End If

            ' Does nothing when empty; afterwards the origin is released, so the next Add sets a
            ' new one.
            target.Add(New PrimitiveBatch(_origin, _vertices.ToArray(), _indices.ToArray(), _primitiveCount))
            _vertices.Clear()
            _indices.Clear()
            _primitiveCount = 0
            _hasOrigin = False
        End Sub

        ''' <summary>
        ''' Compares X, Y and Elevation separately against the per-axis limit.
        ''' </summary>
        Private Function RequiresNewOrigin(points As IEnumerable(Of Vector3D)) As Boolean
            For Each point In points
                Dim relative = point - _origin
                If Math.Abs(relative.Pos.X) > _coordinateLimit OrElse
                   Math.Abs(relative.Pos.Y) > _coordinateLimit OrElse
                   Math.Abs(relative.Elevation) > _coordinateLimit Then
                    Return True
                End If
            Next

            Return False
        End Function
    End Class
End Class
