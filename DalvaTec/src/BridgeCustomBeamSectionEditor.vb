''' <summary>
''' A WinForms control that draws one cross-section station as an outer ring plus hole rings and
''' lets the user pan, zoom and drag single vertices, alongside a wheel-zoom helper and the event
''' data a finished drag carries. Points are in meters, with Y to the right and Z upward, and are
''' mapped to pixels through a scale and a pan offset measured from the client centre. A left press
''' on a handle begins a drag, and each mouse move is turned into snapped millimetres for the
''' preview. On release, PointCommitRequested reports the new position, but the control never alters
''' its own copy of the points. Ring index 0 is the outer boundary and index i from 1 up is hole
''' i-1; losing mouse capture cancels a drag without reporting it.
''' </summary>
Public NotInheritable Class BridgePreviewNavigation
    Private Sub New()
    End Sub

    Public Shared Function WheelZoomFactor(delta As Double) As Double
        If Double.IsNaN(delta) OrElse Double.IsInfinity(delta) Then
            Throw New ArgumentOutOfRangeException(NameOf(delta))
        End If
        ' Computes 1.12 raised to -delta/120, so a delta of 120 gives about 0.893 and -240 gives
        ' 1.2544; NaN or infinite input throws instead of returning a meaningless factor.
        Return Math.Exp((-delta / 120.0R) * Math.Log(1.12R))
    End Function

    Public Shared ReadOnly Property WheelCoalesceMilliseconds As Integer
        Get
            Return 16
        End Get
    End Property
End Class

''' <summary>
''' Carries the ring index (0 for the outer ring, hole position plus one otherwise), the vertex
''' index and the snapped Y and Z in meters.
''' </summary>
Public NotInheritable Class BridgeCustomBeamPointCommitEventArgs
    Inherits EventArgs

    Public ReadOnly Property RingIndex As Integer
    Public ReadOnly Property VertexIndex As Integer
    Public ReadOnly Property Y As Double
    Public ReadOnly Property Z As Double

    Public Sub New(ringIndex As Integer, vertexIndex As Integer, y As Double, z As Double)
        Me.RingIndex = ringIndex
        Me.VertexIndex = vertexIndex
        Me.Y = y
        Me.Z = z
    End Sub
End Class

Public NotInheritable Class BridgeCustomBeamSectionEditor
    Inherits Control

    Private Const HandleRadius As Single = 5.0F
    ''' <summary>
    ''' Private copy made by CloneStation; the drawn shape changes only when SetStation supplies new
    ''' data, not when a drag is committed.
    ''' </summary>
    Private _station As BridgeCustomBeamStation
    ''' <summary>
    ''' Pixels per meter; _pan is the pixel offset of the model origin from the client centre.
    ''' </summary>
    Private _scale As Single = 120.0F
    Private _pan As PointF
    Private _selectedRing As Integer
    Private _selectedVertex As Integer = -1
    Private _draggingPoint As Boolean
    ''' <summary>
    ''' Snapped preview position in meters, drawn in place of the stored vertex while _draggingPoint
    ''' is set.
    ''' </summary>
    Private _dragY As Double
    Private _dragZ As Double
    Private _panning As Boolean
    Private _lastMouse As Point

    Public Event PointCommitRequested As EventHandler(Of BridgeCustomBeamPointCommitEventArgs)
    Public Event SelectionChanged As EventHandler

    ''' <summary>
    ''' Grid step for dragged points; zero, negative, NaN or infinite values turn snapping off in
    ''' Snap.
    ''' </summary>
    Public Property SnapMillimeters As Double = 1.0R

    Public Sub New()
        DoubleBuffered = True
        BackColor = Color.White
        ForeColor = BridgeModernDialogStyle.TextColor
        TabStop = True
        SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw Or ControlStyles.UserPaint, True)
    End Sub

    Public Property SelectedRingIndex As Integer
        Get
            Return _selectedRing
        End Get
        Set(value As Integer)
            ' Clamps to existing rings when a station is loaded, otherwise only to zero; switching
            ' ring clears the vertex selection but raises no SelectionChanged.
            Dim previous As Integer = _selectedRing
            If _station Is Nothing Then
                _selectedRing = Math.Max(0, value)
            Else
                _selectedRing = Math.Max(0, Math.Min(value, RingCount(_station) - 1))
            End If
            If previous <> _selectedRing Then _selectedVertex = -1
            Invalidate()
        End Set
    End Property

    Public ReadOnly Property SelectedVertexIndex As Integer
        Get
            Return _selectedVertex
        End Get
    End Property

    Friend ReadOnly Property IsPointDragging As Boolean
        Get
            Return _draggingPoint
        End Get
    End Property

    Public Sub SetStation(station As BridgeCustomBeamStation, Optional fitView As Boolean = False)
        ' Clone requires non-null Outer and Holes on a non-null station, since both are
        ' enumerated.
        _station = CloneStation(station)
        _selectedRing = Math.Max(0, Math.Min(_selectedRing, Math.Max(0, RingCount(_station) - 1)))
        Dim ring = GetRing(_selectedRing)
        If ring Is Nothing OrElse _selectedVertex >= ring.Count Then _selectedVertex = -1
        ' Any drag in progress is dropped silently because its indices may not match the new data.
        CancelPointDrag()
        If fitView Then Fit() Else Invalidate()
    End Sub

    Public Sub SelectVertex(ringIndex As Integer, vertexIndex As Integer)
        Dim ring = GetRing(ringIndex)
        If ring Is Nothing OrElse vertexIndex < 0 OrElse vertexIndex >= ring.Count Then Return
        _selectedRing = ringIndex
        _selectedVertex = vertexIndex
        Invalidate()
    End Sub

    Public Sub Fit()
        If _station Is Nothing OrElse _station.Outer Is Nothing OrElse _station.Outer.Count = 0 Then
            _scale = 120.0F
            _pan = PointF.Empty
            Invalidate()
            Return
        End If
        Dim allPoints As New List(Of BridgeCustomBeamPoint)(_station.Outer)
        For Each hole In _station.Holes
            allPoints.AddRange(hole)
        Next
        Dim minY = allPoints.Min(Function(item) item.Y)
        Dim maxY = allPoints.Max(Function(item) item.Y)
        Dim minZ = allPoints.Min(Function(item) item.Z)
        Dim maxZ = allPoints.Max(Function(item) item.Z)
        ' Leaves a 26-pixel margin on each side and at least 40 pixels of room; each extent is at
        ' least 1 mm so a degenerate shape cannot divide by zero.
        Dim availableWidth = Math.Max(40.0R, ClientSize.Width - 52.0R)
        Dim availableHeight = Math.Max(40.0R, ClientSize.Height - 52.0R)
        Dim widthMeters = Math.Max(0.001, maxY - minY)
        Dim heightMeters = Math.Max(0.001, maxZ - minZ)
        _scale = CSng(Math.Max(4.0R, Math.Min(5000.0R, Math.Min(availableWidth / widthMeters, availableHeight / heightMeters))))
        ' Centres the bounding box: with a 452x252 client, Y from -1 to 1 and Z from 0 to 1, scale
        ' is min(400/2, 200/1) = 200, pan.X is 0 and pan.Y is +100, because screen Y grows
        ' downward.
        _pan = New PointF(CSng(-(minY + maxY) * 0.5R * _scale), CSng((minZ + maxZ) * 0.5R * _scale))
        Invalidate()
    End Sub

    Friend Function BeginPointDrag(ringIndex As Integer, vertexIndex As Integer) As Boolean
        Dim ring = GetRing(ringIndex)
        If ring Is Nothing OrElse vertexIndex < 0 OrElse vertexIndex >= ring.Count Then Return False
        _selectedRing = ringIndex
        _selectedVertex = vertexIndex
        ' Seeding from the stored coordinates means a press and release without movement commits
        ' the unchanged position.
        _dragY = ring(vertexIndex).Y
        _dragZ = ring(vertexIndex).Z
        _draggingPoint = True
        ' Capturing keeps mouse moves and the release arriving even when the pointer leaves the
        ' control.
        Capture = True
        Invalidate()
        RaiseEvent SelectionChanged(Me, EventArgs.Empty)
        Return True
    End Function

    Friend Sub UpdatePointDrag(yMillimeters As Double, zMillimeters As Double)
        If Not _draggingPoint Then Return
        ' Input is in millimetres; with a 1 mm step, 1234.6 becomes 1.2346 m, rounds to 1235 steps
        ' and yields 1.235 m.
        _dragY = Snap(yMillimeters / 1000.0R)
        _dragZ = Snap(zMillimeters / 1000.0R)
        Invalidate()
    End Sub

    Friend Function CommitPointDrag() As Boolean
        If Not _draggingPoint Then Return False
        ' The flag is cleared before capture is released so OnMouseCaptureChanged does not treat
        ' this release as a cancel.
        _draggingPoint = False
        Capture = False
        RaiseEvent PointCommitRequested(Me, New BridgeCustomBeamPointCommitEventArgs(_selectedRing, _selectedVertex, _dragY, _dragZ))
        Invalidate()
        Return True
    End Function

    Friend Function CancelPointDrag() As Boolean
        If Not _draggingPoint Then Return False
        _draggingPoint = False
        Capture = False
        Invalidate()
        Return True
    End Function

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        DrawAxes(e.Graphics)
        If _station Is Nothing Then Return
        DrawRing(e.Graphics, _station.Outer, 0, Color.FromArgb(31, 78, 121), Color.FromArgb(32, 37, 99, 235))
        For i = 0 To _station.Holes.Count - 1
            DrawRing(e.Graphics, _station.Holes(i), i + 1, Color.FromArgb(178, 68, 68), Color.FromArgb(32, 220, 38, 38))
        Next
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        Focus()
        ' Middle or right button always pans, taking precedence over any vertex under the pointer.
        If e.Button = MouseButtons.Middle OrElse e.Button = MouseButtons.Right Then
            _panning = True
            _lastMouse = e.Location
            Capture = True
            Cursor = Cursors.SizeAll
            Return
        End If
        If e.Button <> MouseButtons.Left Then Return
        Dim hit = HitTest(e.Location)
        If hit IsNot Nothing Then BeginPointDrag(hit.Item1, hit.Item2)
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If _panning Then
            _pan = New PointF(_pan.X + e.X - _lastMouse.X, _pan.Y + e.Y - _lastMouse.Y)
            _lastMouse = e.Location
            Invalidate()
            Return
        End If
        If Not _draggingPoint Then Return
        Dim model = ScreenToModel(e.Location)
        ' ScreenToModel returns meters, so they are scaled to millimetres to fit UpdatePointDrag.
        UpdatePointDrag(model.X * 1000.0R, model.Y * 1000.0R)
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        ' Releasing any button ends a pan; a left release without a drag makes CommitPointDrag
        ' return False with no event.
        If _panning Then
            _panning = False
            Capture = False
            Cursor = Cursors.Default
            Return
        End If
        If e.Button = MouseButtons.Left Then CommitPointDrag()
    End Sub

    Protected Overrides Sub OnMouseCaptureChanged(e As EventArgs)
        MyBase.OnMouseCaptureChanged(e)
        ' Only reacts to capture lost elsewhere, because Commit and Cancel clear their flags
        ' before releasing capture themselves.
        If Capture Then Return
        If _draggingPoint Then CancelPointDrag()
        If _panning Then
            _panning = False
            Cursor = Cursors.Default
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        ' Zooms about the cursor: the model point under it is found first, and after rescaling the
        ' pan shifts by however far that point moved on screen.
        Dim before = ScreenToModel(e.Location)
        ' Each wheel event steps by 1.15 whatever the delta size, within 4 to 10000 pixels per
        ' meter, wider than Fit's 5000 cap.
        Dim factor As Single = If(e.Delta > 0, 1.15F, 1.0F / 1.15F)
        _scale = Math.Max(4.0F, Math.Min(10000.0F, _scale * factor))
        Dim after = ModelToScreen(before.X, before.Y)
        _pan = New PointF(_pan.X + e.X - after.X, _pan.Y + e.Y - after.Y)
        Invalidate()
    End Sub

    Private Sub DrawAxes(graphics As Graphics)
        Dim origin = ModelToScreen(0.0R, 0.0R)
        Using pen As New Pen(Color.FromArgb(224, 230, 239), 1.0F)
            graphics.DrawLine(pen, 0.0F, origin.Y, CSng(ClientSize.Width), origin.Y)
            graphics.DrawLine(pen, origin.X, 0.0F, origin.X, CSng(ClientSize.Height))
        End Using
    End Sub

    Private Sub DrawRing(graphics As Graphics, ring As List(Of BridgeCustomBeamPoint), ringIndex As Integer, lineColor As Color, fillColor As Color)
        ' Rings with fewer than two points are skipped, so neither polygon nor handles are drawn.
        If ring Is Nothing OrElse ring.Count < 2 Then Return
        Dim points = ring.Select(Function(point, index) If(_draggingPoint AndAlso ringIndex = _selectedRing AndAlso index = _selectedVertex, ModelToScreen(_dragY, _dragZ), ModelToScreen(point.Y, point.Z))).ToArray()
        Using brush As New SolidBrush(fillColor), pen As New Pen(lineColor, If(ringIndex = _selectedRing, 2.0F, 1.4F))
            graphics.FillPolygon(brush, points)
            graphics.DrawPolygon(pen, points)
        End Using
        For pointIndex = 0 To points.Length - 1
            ' The selected vertex gets a 7-pixel accent handle and the selected ring a thicker
            ' outline.
            Dim selected = ringIndex = _selectedRing AndAlso pointIndex = _selectedVertex
            Dim radius = If(selected, 7.0F, HandleRadius)
            Dim rect As New RectangleF(points(pointIndex).X - radius, points(pointIndex).Y - radius, radius * 2, radius * 2)
            Using brush As New SolidBrush(If(selected, BridgeModernDialogStyle.AccentColor, Color.White)), pen As New Pen(lineColor, 1.2F)
                graphics.FillEllipse(brush, rect)
                graphics.DrawEllipse(pen, rect)
            End Using
        Next
    End Sub

    Private Function HitTest(location As Point) As Tuple(Of Integer, Integer)
        If _station Is Nothing Then Return Nothing
        ' Squared pixel distance, so the pick radius is 10 pixels.
        Dim bestDistance = 10.0R * 10.0R
        Dim best As Tuple(Of Integer, Integer) = Nothing
        For ringIndex = 0 To RingCount(_station) - 1
            Dim ring = GetRing(ringIndex)
            For vertexIndex = 0 To ring.Count - 1
                Dim screen = ModelToScreen(ring(vertexIndex).Y, ring(vertexIndex).Z)
                Dim dx = screen.X - location.X
                Dim dy = screen.Y - location.Y
                Dim distance As Double = dx * dx + dy * dy
                ' Using <= lets later rings win ties, matching holes being painted over the outer
                ' ring; stored positions are tested, not the drag preview.
                If distance <= bestDistance Then
                    bestDistance = distance
                    best = Tuple.Create(ringIndex, vertexIndex)
                End If
            Next
        Next
        Return best
    End Function

    Private Function GetRing(index As Integer) As List(Of BridgeCustomBeamPoint)
        If _station Is Nothing Then Return Nothing
        If index = 0 Then Return _station.Outer
        ' Out-of-range indices yield Nothing, which callers use to reject invalid selections.
        If index > 0 AndAlso index <= _station.Holes.Count Then Return _station.Holes(index - 1)
        Return Nothing
    End Function

    Private Function Snap(value As Double) As Double
        Dim [step] = SnapMillimeters / 1000.0R
        If [step] <= 0.0R OrElse Double.IsNaN([step]) OrElse Double.IsInfinity([step]) Then Return value
        Return Math.Round(value / [step], MidpointRounding.AwayFromZero) * [step]
    End Function

    Private Function ModelToScreen(y As Double, z As Double) As PointF
        ' Z is subtracted because screen Y grows downward: at scale 200, zero pan and a 400x300
        ' client, (0.5, 0.25) maps to (300, 100).
        Return New PointF(CSng(ClientSize.Width * 0.5R + _pan.X + y * _scale), CSng(ClientSize.Height * 0.5R + _pan.Y - z * _scale))
    End Function

    Private Function ScreenToModel(point As Point) As PointF
        ' Exact inverse of ModelToScreen, so a point converted there and back lands on the same
        ' model position apart from single-precision rounding.
        Return New PointF(CSng((point.X - ClientSize.Width * 0.5R - _pan.X) / _scale), CSng(-(point.Y - ClientSize.Height * 0.5R - _pan.Y) / _scale))
    End Function

    Private Shared Function RingCount(station As BridgeCustomBeamStation) As Integer
        If station Is Nothing Then Return 0
        ' A null station has no rings; otherwise the outer ring plus one per hole.
        Return 1 + If(station.Holes Is Nothing, 0, station.Holes.Count)
    End Function

    Private Shared Function CloneStation(source As BridgeCustomBeamStation) As BridgeCustomBeamStation
        If source Is Nothing Then Return Nothing
        ' New point objects keep the caller's lists and points from being shared with the control.
        Return New BridgeCustomBeamStation() With {
            .Position = source.Position,
            .Outer = source.Outer.Select(Function(point) New BridgeCustomBeamPoint(point.Y, point.Z)).ToList(),
            .Holes = source.Holes.Select(Function(hole) hole.Select(Function(point) New BridgeCustomBeamPoint(point.Y, point.Z)).ToList()).ToList()
        }
    End Function
End Class
