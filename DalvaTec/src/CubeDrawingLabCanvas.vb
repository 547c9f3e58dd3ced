' Hosts an interactive view of a sheet document drawn by a CubeSheetRenderer. The user can zoom
' with the wheel, pick a dimension by clicking its text, and drag it to report an offset. Every
' mapping between device pixels and paper uses one transform: a 420 by 297 paper area fitted
' inside an 18-pixel margin, scaled by _zoomMultiplier, shifted by _panX/_panY, and with paper Y
' pointing up. Until SetDocument is called, painting and input do nothing. The canvas does not
' move a dimension itself; it reports the paper offset through DimensionDragged when the mouse is
' released.
Imports System.Drawing.Drawing2D
Imports DalvaTec.DrawingCore

Public NotInheritable Class CubeDrawingLabCanvas
    Inherits Control

    Private _renderer As CubeSheetRenderer
    Private _document As SheetDocument
    ''' <summary>
    ''' Dimension outlined by DrawSelection; it changes only when SetDocument runs or a left click
    ''' lands on a dimension glyph.
    ''' </summary>
    Private _selectedDimensionId As String
    ''' <summary>
    ''' Zoom relative to the fitted view; the wheel keeps it between 0.5 and 8.
    ''' </summary>
    Private _zoomMultiplier As Single = 1.0F
    ''' <summary>
    ''' Pan in device pixels, added after the paper is centred in the target rectangle.
    ''' </summary>
    Private _panX As Single
    Private _panY As Single
    Private _dragging As Boolean
    Private _dragDimensionId As String
    ''' <summary>
    ''' Paper point under the cursor at mouse down; every drag offset is measured from it.
    ''' </summary>
    Private _dragStartPaper As PaperPoint2
    ''' <summary>
    ''' Live paper offset used only to draw the ghost rectangle while dragging.
    ''' </summary>
    Private _dragDelta As New PaperPoint2(0, 0)

    Public Event DimensionSelected As EventHandler(Of CubeDimensionSelectedEventArgs)
    Public Event DimensionDragged As EventHandler(Of CubeDimensionDraggedEventArgs)

    ''' <summary>
    ''' Selectable and TabStop let the control take focus so it can receive Escape during a drag.
    ''' </summary>
    Public Sub New()
        DoubleBuffered = True
        BackColor = Color.FromArgb(96, 100, 105)
        Dock = DockStyle.Fill
        SetStyle(ControlStyles.ResizeRedraw, True)
        SetStyle(ControlStyles.Selectable, True)
        TabStop = True
    End Sub

    ''' <summary>
    ''' The canvas owns the document: the previous one is disposed when a different instance
    ''' arrives, and the current one is disposed with the control. Passing the same instance again
    ''' only updates the selection. The renderer is never disposed here.
    ''' </summary>
    Public Sub SetDocument(renderer As CubeSheetRenderer, document As SheetDocument, selectedDimensionId As String)
        If renderer Is Nothing Then
            Throw New ArgumentNullException(NameOf(renderer))
        End If
        If document Is Nothing Then
            Throw New ArgumentNullException(NameOf(document))
        End If
        If _document IsNot Nothing AndAlso _document IsNot document Then
            _document.Dispose()
        End If
        _renderer = renderer
        _document = document
        _selectedDimensionId = selectedDimensionId
        Invalidate()
    End Sub

    ''' <summary>
    ''' Restores the centred, fitted view.
    ''' </summary>
    Public Sub ZoomToFit()
        _zoomMultiplier = 1.0F
        _panX = 0
        _panY = 0
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        If _renderer Is Nothing OrElse _document Is Nothing Then
            Return
        End If

        Dim target As RectangleF = TargetRectangle()
        _renderer.Draw(e.Graphics, _document, target, True, _zoomMultiplier, _panX, _panY)
        DrawSelection(e.Graphics, target)
    End Sub

    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        MyBase.OnMouseEnter(e)
        Focus()
    End Sub

    ''' <summary>
    ''' Zooms around the cursor so the paper point under it stays put.
    ''' </summary>
    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        ' Wheel input is ignored mid-drag, so the transform stays fixed while the drag offset is
        ' measured.
        If _document Is Nothing OrElse e.Delta = 0 OrElse _dragging Then
            Return
        End If

        Dim target As RectangleF = TargetRectangle()
        ' Example: a 456x333 client gives target (18,18,420,297) and scale 1, so drawX = drawY =
        ' 18 with no pan. A cursor at (18,18) is paper (0,297). One notch up gives zoom 1.2, so
        ' nextDrawX = 18 + (420 - 504) / 2 = -24. Then panX = 18 + 24 - 0 = 42, which puts paper x
        ' 0 back at pixel 18.
        Dim scale As Single = Math.Min(target.Width / 420.0F, target.Height / 297.0F)
        Dim scaleWithZoom As Single = scale * _zoomMultiplier
        Dim drawX As Single = target.Left + (target.Width - 420.0F * scaleWithZoom) / 2.0F + _panX
        Dim drawY As Single = target.Top + (target.Height - 297.0F * scaleWithZoom) / 2.0F + _panY
        Dim paperXBefore As Single = (e.X - drawX) / scaleWithZoom
        Dim paperYBefore As Single = 297.0F - (e.Y - drawY) / scaleWithZoom
        ' 0.8333333 is about 1/1.2, so one notch in and one out cancel unless the clamp
        ' intervened.
        Dim factor As Single = If(e.Delta > 0, 1.2F, 0.8333333F)
        _zoomMultiplier = Math.Max(0.5F, Math.Min(8.0F, _zoomMultiplier * factor))
        Dim nextZoom As Single = scale * _zoomMultiplier
        Dim nextDrawX As Single = target.Left + (target.Width - 420.0F * nextZoom) / 2.0F
        Dim nextDrawY As Single = target.Top + (target.Height - 297.0F * nextZoom) / 2.0F
        ' Pan is solved so the remembered paper point maps back onto the cursor under the new
        ' zoom.
        _panX = e.X - nextDrawX - paperXBefore * nextZoom
        _panY = e.Y - nextDrawY - (297.0F - paperYBefore) * nextZoom
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        ' Only a left click on a dimension glyph starts a drag; a click on empty space leaves the
        ' selection unchanged.
        If e.Button <> MouseButtons.Left OrElse _document Is Nothing Then
            Return
        End If

        Dim id As String = HitDimension(e.Location)
        If String.IsNullOrEmpty(id) Then
            Return
        End If

        _selectedDimensionId = id
        _dragDimensionId = id
        _dragStartPaper = DeviceToPaper(e.Location)
        _dragDelta = New PaperPoint2(0, 0)
        _dragging = True
        ' Capture keeps move and up messages coming when the cursor leaves the control; losing it
        ' cancels the drag.
        Capture = True
        Cursor = Cursors.SizeAll
        RaiseEvent DimensionSelected(Me, New CubeDimensionSelectedEventArgs(id))
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        ' Moving only refreshes the ghost; nothing is raised until release.
        If Not _dragging Then
            Return
        End If

        Dim paper As PaperPoint2 = DeviceToPaper(e.Location)
        _dragDelta = New PaperPoint2(paper.X - _dragStartPaper.X, paper.Y - _dragStartPaper.Y)
        Invalidate()
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        If Not _dragging OrElse e.Button <> MouseButtons.Left Then
            Return
        End If

        Dim paper As PaperPoint2 = DeviceToPaper(e.Location)
        ' The final offset comes from the release point, not from the last move.
        Dim delta As New PaperPoint2(paper.X - _dragStartPaper.X, paper.Y - _dragStartPaper.Y)
        Dim id As String = _dragDimensionId
        ' Drag state is cleared before the event is raised, so a handler sees an idle canvas.
        _dragging = False
        _dragDimensionId = Nothing
        _dragDelta = New PaperPoint2(0, 0)
        Cursor = Cursors.Default
        Capture = False
        Invalidate()

        ' A click without movement selects the dimension but raises no drag event.
        If delta.X <> 0 OrElse delta.Y <> 0 Then
            RaiseEvent DimensionDragged(Me, New CubeDimensionDraggedEventArgs(id, delta))
        End If
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        ' Escape abandons the drag without raising DimensionDragged; the selection stays.
        If e.KeyCode = Keys.Escape AndAlso _dragging Then
            CancelDrag()
            e.Handled = True
            e.SuppressKeyPress = True
        End If
        MyBase.OnKeyDown(e)
    End Sub

    Protected Overrides Function IsInputKey(keyData As Keys) As Boolean
        ' Reporting Escape as an input key sends it to OnKeyDown instead of dialog key handling.
        If (keyData And Keys.KeyCode) = Keys.Escape Then
            Return True
        End If
        Return MyBase.IsInputKey(keyData)
    End Function

    Protected Overrides Sub OnMouseCaptureChanged(e As EventArgs)
        MyBase.OnMouseCaptureChanged(e)
        ' OnMouseUp clears _dragging before releasing capture, so only an unexpected capture loss
        ' lands here as a cancel.
        If _dragging AndAlso Not Capture Then
            CancelDrag()
        End If
    End Sub

    ''' <summary>
    ''' Draws a dashed blue box 3 pixels outside the selected glyph. While that same dimension is
    ''' dragged, it adds a dotted orange ghost shifted by the live offset.
    ''' </summary>
    Private Sub DrawSelection(graphics As Graphics, target As RectangleF)
        If String.IsNullOrEmpty(_selectedDimensionId) Then
            Return
        End If
        Dim glyph As SheetGlyphPath = DimensionGlyph(_selectedDimensionId)
        If glyph Is Nothing Then
            Return
        End If

        Dim scale As Single = Math.Min(target.Width / 420.0F, target.Height / 297.0F) * _zoomMultiplier
        Dim drawWidth As Single = 420.0F * scale
        Dim drawHeight As Single = 297.0F * scale
        Dim drawX As Single = target.Left + (target.Width - drawWidth) / 2.0F + _panX
        Dim drawY As Single = target.Top + (target.Height - drawHeight) / 2.0F + _panY

        Dim bounds As RectangleF = glyph.Bounds
        ' Paper Y points up, so the glyph's bottom becomes the larger device Y.
        Dim deviceBounds As RectangleF = RectangleF.FromLTRB(
            drawX + bounds.Left * scale - 3.0F,
            drawY + (297.0F - bounds.Bottom) * scale - 3.0F,
            drawX + bounds.Right * scale + 3.0F,
            drawY + (297.0F - bounds.Top) * scale + 3.0F)
        Using pen As New Pen(Color.DodgerBlue, 1.5F)
            pen.DashStyle = DashStyle.Dash
            graphics.DrawRectangle(pen, deviceBounds.X, deviceBounds.Y, deviceBounds.Width, deviceBounds.Height)
        End Using

        If Not _dragging OrElse _dragDimensionId <> _selectedDimensionId Then
            Return
        End If
        Dim ghost As RectangleF = deviceBounds
        ' Y is negated for the same reason. At scale 2, an offset of (10,5) moves the ghost 20
        ' pixels right and 10 up.
        ghost.Offset(CSng(_dragDelta.X) * scale, -CSng(_dragDelta.Y) * scale)
        Using pen As New Pen(Color.DarkOrange, 2.0F)
            pen.DashStyle = DashStyle.Dot
            graphics.DrawRectangle(pen, ghost.X, ghost.Y, ghost.Width, ghost.Height)
        End Using
    End Sub

    ''' <summary>
    ''' Returns the first glyph in TextPaths order whose 6-pixel-inflated device box contains the
    ''' point. Glyphs without a dimension id are never hit.
    ''' </summary>
    Private Function HitDimension(location As Point) As String
        For Each path As SheetGlyphPath In _document.TextPaths
            If String.IsNullOrEmpty(path.DimensionId) Then
                Continue For
            End If
            Dim rect As RectangleF = PaperBoundsToDevice(path.Bounds)
            rect.Inflate(6, 6)
            If rect.Contains(location) Then
                Return path.DimensionId
            End If
        Next
        Return Nothing
    End Function

    Private Function DimensionGlyph(dimensionId As String) As SheetGlyphPath
        If _document Is Nothing Then
            Return Nothing
        End If
        For Each path As SheetGlyphPath In _document.TextPaths
            ' The first glyph with this id is used, so its bounds stand for the whole dimension.
            If path.DimensionId = dimensionId Then
                Return path
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Inverse of DeviceToPaper; flips Y so the result has positive height.
    ''' </summary>
    Private Function PaperBoundsToDevice(bounds As RectangleF) As RectangleF
        Dim zoom As Single
        Dim drawX As Single
        Dim drawY As Single
        CurrentTransform(zoom, drawX, drawY)
        Return RectangleF.FromLTRB(
            drawX + bounds.Left * zoom,
            drawY + (297.0F - bounds.Bottom) * zoom,
            drawX + bounds.Right * zoom,
            drawY + (297.0F - bounds.Top) * zoom)
    End Function

    Private Function DeviceToPaper(location As Point) As PaperPoint2
        Dim zoom As Single
        Dim drawX As Single
        Dim drawY As Single
        CurrentTransform(zoom, drawX, drawY)
        Return New PaperPoint2((location.X - drawX) / zoom,
                               297.0R - (location.Y - drawY) / zoom)
    End Function

    ''' <summary>
    ''' Transform used by hit testing and mouse mapping. It matches the arithmetic in OnMouseWheel
    ''' and DrawSelection, so those must change together.
    ''' </summary>
    Private Sub CurrentTransform(ByRef zoom As Single, ByRef left As Single, ByRef top As Single)
        Dim target As RectangleF = TargetRectangle()
        zoom = Math.Min(target.Width / 420.0F, target.Height / 297.0F) * _zoomMultiplier
        left = target.Left + (target.Width - 420.0F * zoom) / 2.0F + _panX
        top = target.Top + (target.Height - 297.0F * zoom) / 2.0F + _panY
    End Sub

    Private Function TargetRectangle() As RectangleF
        ' 18-pixel margin on each side; at least 1 pixel keeps the scale positive on a tiny
        ' client.
        Return New RectangleF(18, 18, Math.Max(1.0F, ClientSize.Width - 36.0F), Math.Max(1.0F, ClientSize.Height - 36.0F))
    End Function

    Private Sub CancelDrag()
        _dragging = False
        _dragDimensionId = Nothing
        _dragDelta = New PaperPoint2(0, 0)
        Cursor = Cursors.Default
        ' Releasing capture here raises OnMouseCaptureChanged again; _dragging is already False,
        ' so it does not recurse.
        If Capture Then
            Capture = False
        End If
        Invalidate()
    End Sub

    Friend Function DimensionDeviceBoundsForTesting(dimensionId As String) As RectangleF
        Dim glyph As SheetGlyphPath = DimensionGlyph(dimensionId)
        If glyph Is Nothing Then
            ' Empty rectangle when no glyph carries the id.
            Return RectangleF.Empty
        End If
        Return PaperBoundsToDevice(glyph.Bounds)
    End Function

    Friend Sub SimulateMouseDownForTesting(location As Point)
        ' These helpers call the handlers directly with synthetic left-button arguments, bypassing
        ' window messages and capture.
        OnMouseDown(New MouseEventArgs(MouseButtons.Left, 1, location.X, location.Y, 0))
    End Sub

    Friend Sub SimulateMouseMoveForTesting(location As Point)
        OnMouseMove(New MouseEventArgs(MouseButtons.Left, 0, location.X, location.Y, 0))
    End Sub

    Friend Sub SimulateMouseUpForTesting(location As Point)
        OnMouseUp(New MouseEventArgs(MouseButtons.Left, 1, location.X, location.Y, 0))
    End Sub

    Friend Sub SimulateEscapeForTesting()
        OnKeyDown(New KeyEventArgs(Keys.Escape))
    End Sub

    Protected Overrides Sub Dispose(disposing As Boolean)
        ' Disposes the document the canvas took ownership of in SetDocument.
        If disposing AndAlso _document IsNot Nothing Then
            _document.Dispose()
            _document = Nothing
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
