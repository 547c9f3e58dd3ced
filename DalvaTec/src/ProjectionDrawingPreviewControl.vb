' Shows a built projection sheet and lets the user zoom with the wheel, pan with the middle
' button, and select or drag individual views with the left button. SetResult stores the build
' result and either refits or keeps the viewport, and OnPaint hands drawing to the renderer before
' overlaying the drag ghost and the selection frame. A left press hit-tests views through
' PaperBoundsToScreen and raises the cancellable ViewDragStarting. Each move then rebuilds preview
' settings through ProjectionViewLinkPolicy, and release raises ViewDragCommitted with millimetre
' deltas. Zoom, pan, selection and gesture flags are shared state, and CancelGesture is the single
' place that unwinds an unfinished gesture.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports DalvaTec.DrawingCore

''' <summary>
''' Immutable viewport snapshot holding an absolute scale in pixels per millimetre, not a zoom
''' factor relative to the fit scale. The constructor rejects NaN, infinite and non-positive scales
''' and non-finite pan values, so RestoreViewport can divide by them safely.
''' </summary>
Friend NotInheritable Class ProjectionCanvasViewport
    Friend Sub New(ByVal pixelsPerMillimetreValue As Double, ByVal panXValue As Single, ByVal panYValue As Single)
        If Double.IsNaN(pixelsPerMillimetreValue) OrElse Double.IsInfinity(pixelsPerMillimetreValue) OrElse pixelsPerMillimetreValue <= 0.0 Then Throw New ArgumentOutOfRangeException("pixelsPerMillimetre")
        If Single.IsNaN(panXValue) OrElse Single.IsInfinity(panXValue) Then Throw New ArgumentOutOfRangeException("panX")
        If Single.IsNaN(panYValue) OrElse Single.IsInfinity(panYValue) Then Throw New ArgumentOutOfRangeException("panY")
        PixelsPerMillimetre = pixelsPerMillimetreValue
        PanX = panXValue
        PanY = panYValue
    End Sub
    Friend ReadOnly Property PixelsPerMillimetre As Double
    Friend ReadOnly Property PanX As Single
    Friend ReadOnly Property PanY As Single
End Class
''' <summary>
''' Describes a finished view drag, with the deltas being the screen pixel movement divided by
''' pixels per millimetre, signed along the screen axes.
''' </summary>
Friend NotInheritable Class ProjectionViewDragEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Derives the id from the kind through LegacyCanonicalViewId, so kinds other than Front, Top
    ''' and Left get a Nothing id.
    ''' </summary>
    Friend Sub New(ByVal viewValue As DrawingCore.ProjectionKind, ByVal deltaPaperXValue As Double, ByVal deltaPaperYValue As Double)
        ViewId = LegacyCanonicalViewId(viewValue)
        View = viewValue
        DeltaPaperX = deltaPaperXValue
        DeltaPaperY = deltaPaperYValue
    End Sub
    ''' <summary>
    ''' The id is checked against the kind by ProjectionViewIdentity.Validate, and the parameter
    ''' name is passed along for its exceptions.
    ''' </summary>
    Friend Sub New(ByVal viewIdValue As String, ByVal viewValue As DrawingCore.ProjectionKind, ByVal deltaPaperXValue As Double, ByVal deltaPaperYValue As Double)
        ViewId = DrawingCore.ProjectionViewIdentity.Validate(viewIdValue, viewValue, "viewIdValue")
        View = viewValue
        DeltaPaperX = deltaPaperXValue
        DeltaPaperY = deltaPaperYValue
    End Sub

    Friend ReadOnly Property ViewId As String
    Friend ReadOnly Property View As DrawingCore.ProjectionKind
    Friend ReadOnly Property DeltaPaperX As Double
    Friend ReadOnly Property DeltaPaperY As Double

    Private Shared Function LegacyCanonicalViewId(ByVal viewKind As DrawingCore.ProjectionKind) As String
        Select Case viewKind
            Case DrawingCore.ProjectionKind.Front
                Return "front"
            Case DrawingCore.ProjectionKind.Top
                Return "top"
            Case DrawingCore.ProjectionKind.Left
                Return "left"
            Case Else
                Return Nothing
        End Select
    End Function
End Class
''' <summary>
''' Raised before a drag begins; a handler that sets Cancel stops the drag and leaves the selection
''' untouched.
''' </summary>
Friend NotInheritable Class ProjectionViewDragStartingEventArgs
    Inherits CancelEventArgs

    ''' <summary>
    ''' Uses the same kind-to-id mapping as LegacyCanonicalViewId, with Nothing for any other kind.
    ''' </summary>
    Friend Sub New(ByVal viewValue As DrawingCore.ProjectionKind)
        Select Case viewValue
            Case DrawingCore.ProjectionKind.Front
                ViewId = "front"
            Case DrawingCore.ProjectionKind.Top
                ViewId = "top"
            Case DrawingCore.ProjectionKind.Left
                ViewId = "left"
            Case Else
                ViewId = Nothing
        End Select
        View = viewValue
    End Sub
    Friend Sub New(ByVal viewIdValue As String, ByVal viewValue As DrawingCore.ProjectionKind)
        ViewId = DrawingCore.ProjectionViewIdentity.Validate(viewIdValue, viewValue, "viewIdValue")
        View = viewValue
    End Sub

    Friend ReadOnly Property ViewId As String
    Friend ReadOnly Property View As DrawingCore.ProjectionKind
End Class

Friend NotInheritable Class ProjectionDrawingPreviewControl
    Inherits Control

    ''' <summary>
    ''' Selectable plus TabStop let the control take focus, so Escape reaches OnKeyDown. Double
    ''' buffering keeps the repaint on every mouse move from flickering.
    ''' </summary>
    Friend Sub New(ByVal rendererValue As DrawingCore.ProjectionSheetRenderer)
        If rendererValue Is Nothing Then Throw New ArgumentNullException("rendererValue")
        renderer = rendererValue
        DoubleBuffered = True
        Dock = DockStyle.Fill
        BackColor = BridgeModernDialogStyle.CanvasColor
        MinimumSize = New Size(520, 380)
        SetStyle(ControlStyles.Selectable, True)
        TabStop = True
    End Sub

    Friend ReadOnly Property Result As DrawingCore.ProjectionSheetBuildResult
        Get
            Return resultValue
        End Get
    End Property

    Friend ReadOnly Property SelectedView As DrawingCore.ProjectionKind?
        Get
            Return selectedViewValue
        End Get
    End Property
    Friend ReadOnly Property SelectedViewId As String
        Get
            Return selectedViewIdValue
        End Get
    End Property

    ''' <summary>
    ''' Holds a value only during a left-button view drag: it is seeded on press, replaced on each
    ''' move, and cleared on release or cancel.
    ''' </summary>
    Friend ReadOnly Property DragPreviewSettings As DrawingCore.ProjectionDrawingSettings
        Get
            Return dragPreviewSettingsValue
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing when there is no live result. Storing absolute pixels per millimetre lets
    ''' the view keep its real scale even if the client size changes before it is restored.
    ''' </summary>
    Friend Function CaptureViewport() As ProjectionCanvasViewport
        If resultValue Is Nothing OrElse resultValue.IsDisposed Then Return Nothing
        Return New ProjectionCanvasViewport(PixelsPerMillimetre(), panXValue, panYValue)
    End Function
    ''' <summary>
    ''' Throws rather than ignoring the call when there is no live result to scale against.
    ''' </summary>
    Friend Sub RestoreViewport(ByVal viewport As ProjectionCanvasViewport)
        If viewport Is Nothing Then Throw New ArgumentNullException("viewport")
        If resultValue Is Nothing OrElse resultValue.IsDisposed Then Throw New InvalidOperationException("Предварительный просмотр недоступен.")
        ' Any running gesture is ended first, because drag deltas are converted with the scale
        ' that is about to change.
        CancelGesture()
        Dim pageWidth As Double = resultValue.RenderSpec.PageFormat.WidthMm
        Dim pageHeight As Double = resultValue.RenderSpec.PageFormat.HeightMm
        ' Repeats the fit computation of PixelsPerMillimetre so the stored zoom reproduces the
        ' requested scale. For example, a 297×210 mm page in a 1000×700 client gives fit 3.162,
        ' and restoring 4 px/mm sets zoom to about 1.265, with no clamp to the wheel range.
        Dim fitScale As Double = Math.Min(Math.Max(1, ClientSize.Width - 36) / pageWidth, Math.Max(1, ClientSize.Height - 36) / pageHeight)
        If fitScale <= 0.0 Then Throw New InvalidOperationException("Масштаб просмотра не определён.")
        zoomValue = CSng(viewport.PixelsPerMillimetre / fitScale)
        panXValue = viewport.PanX
        panYValue = viewport.PanY
        Invalidate()
    End Sub
    Friend Sub CancelInteraction()
        CancelGesture()
    End Sub

    Friend Event ViewDragStarting As EventHandler(Of ProjectionViewDragStartingEventArgs)
    Friend Event ViewDragCommitted As EventHandler(Of ProjectionViewDragEventArgs)

    Friend Sub SetResult(ByVal value As DrawingCore.ProjectionSheetBuildResult)
        SetResult(value, False)
    End Sub

    ''' <summary>
    ''' The result is assigned before the selection check because IsInteractiveViewId tests the new
    ''' result. CancelGesture first puts back any pre-drag selection so that it is validated too.
    ''' </summary>
    Friend Sub SetResult(ByVal value As DrawingCore.ProjectionSheetBuildResult, ByVal preserveViewport As Boolean)
        resultValue = value
        CancelGesture()
        If selectedViewIdValue IsNot Nothing AndAlso Not IsInteractiveViewId(selectedViewIdValue) Then
            selectedViewIdValue = Nothing
            selectedViewValue = Nothing
        End If
        ' Keeping the viewport leaves zoom and pan as they are; otherwise the sheet is refitted
        ' and centred.
        If preserveViewport Then
            Invalidate()
        Else
            FitSheet()
        End If
    End Sub

    ''' <summary>
    ''' Zoom 1 with zero pan places the whole page centred at the fit scale, as PaperBoundsToScreen
    ''' computes it.
    ''' </summary>
    Friend Sub FitSheet()
        CancelGesture()
        zoomValue = 1.0F
        panXValue = 0.0F
        panYValue = 0.0F
        Invalidate()
    End Sub

    ''' <summary>
    ''' A resize changes the fit scale, so an in-progress drag would mix scales. renderer is Nothing
    ''' only while the base constructor runs, which skips the call before this constructor has
    ''' finished.
    ''' </summary>
    Protected Overrides Sub OnClientSizeChanged(ByVal e As EventArgs)
        If renderer IsNot Nothing Then CancelGesture()
        MyBase.OnClientSizeChanged(e)
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        e.Graphics.Clear(BackColor)
        If resultValue Is Nothing OrElse resultValue.IsDisposed Then
            Using mutedBrush As New SolidBrush(BridgeModernDialogStyle.MutedTextColor)
                e.Graphics.DrawString("Выберите мост и сформируйте лист.", Font, mutedBrush, New RectangleF(20.0F, 20.0F, CSng(Math.Max(1, ClientSize.Width - 40)), 40.0F))
            End Using
            Return
        End If
        ' The 18-pixel margin (36 in total) must match PaperBoundsToScreen and
        ' PixelsPerMillimetre, or hit tests and overlays would drift away from the drawn sheet.
        ' The overlays are drawn after the sheet so they sit on top.
        renderer.Draw(e.Graphics, resultValue, New RectangleF(18.0F, 18.0F, CSng(Math.Max(1, ClientSize.Width - 36)), CSng(Math.Max(1, ClientSize.Height - 36))), True, zoomValue, panXValue, panYValue)
        DrawViewDragGhost(e.Graphics)
        DrawSelectedView(e.Graphics)
    End Sub

    ''' <summary>
    ''' Wheel zoom is ignored during a view drag because it would change the pixel-to-millimetre
    ''' conversion partway through.
    ''' </summary>
    Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
        If viewDragging Then Return
        MyBase.OnMouseWheel(e)
        Dim previous As Single = zoomValue
        ' Each notch multiplies zoom by 1.15 or its reciprocal and clamps the result to 0.35–8,
        ' scaling about the sheet centre with the pan unchanged. For example, 7.5 × 1.15 = 8.625
        ' clamps to 8, and at 8 a further zoom-in changes nothing, so no repaint happens.
        zoomValue = Math.Max(0.35F, Math.Min(8.0F, zoomValue * (If(e.Delta > 0, 1.15F, 0.86956525F))))
        If previous <> zoomValue Then Invalidate()
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        ' Takes focus so Escape can cancel the gesture this press may start.
        Focus()
        If e.Button = MouseButtons.Left Then
            Dim hit As ViewHit = HitTestView(e.Location)
            If hit IsNot Nothing Then
                Dim startingArgs As New ProjectionViewDragStartingEventArgs(hit.ViewId, hit.View)
                RaiseEvent ViewDragStarting(Me, startingArgs)
                If startingArgs.Cancel Then Return
                ' The previous selection is saved so CancelGesture can restore it if the drag is
                ' abandoned.
                selectionBeforeDrag = selectedViewValue
                selectionIdBeforeDrag = selectedViewIdValue
                selectedViewValue = hit.View
                selectedViewIdValue = hit.ViewId
                viewDragging = True
                draggedView = hit.View
                draggedViewId = hit.ViewId
                viewDragAnchor = e.Location
                viewDragCurrent = e.Location
                ' The preview starts equal to the current settings, so DrawViewDragGhost draws
                ' nothing until the offsets differ.
                dragPreviewSettingsValue = resultValue.Settings
                ' Capture keeps mouse events coming outside the bounds; losing it cancels the
                ' gesture through OnMouseCaptureChanged.
                Capture = True
                Cursor = Cursors.SizeAll
                Invalidate()
            Else
                ' A left click on empty sheet space clears the selection.
                selectedViewValue = Nothing
                selectedViewIdValue = Nothing
                Invalidate()
            End If
        ElseIf e.Button = MouseButtons.Middle Then
            panning = True
            panAnchor = e.Location
            Capture = True
            Cursor = Cursors.SizeAll
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If viewDragging Then
            viewDragCurrent = e.Location
            Dim pixelScale As Double = PixelsPerMillimetre()
            ' The delta is measured from the press point, not from the previous move, and
            ' converted with the current scale. For example, 60 px right at 3 px/mm gives 20 mm.
            ' The link policy may also move other views, and the ghost outlines each view whose
            ' offset changed.
            dragPreviewSettingsValue = DrawingCore.ProjectionViewLinkPolicy.CreateDragPlanById(resultValue.Settings, draggedViewId, (viewDragCurrent.X - viewDragAnchor.X) / pixelScale, (viewDragCurrent.Y - viewDragAnchor.Y) / pixelScale)
            Invalidate()
        ElseIf panning Then
            ' Panning is incremental in pixels, so the anchor is reset after every move.
            panXValue += e.X - panAnchor.X
            panYValue += e.Y - panAnchor.Y
            panAnchor = e.Location
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        If viewDragging AndAlso e.Button = MouseButtons.Left Then
            viewDragCurrent = e.Location
            Dim pixelScale As Double = PixelsPerMillimetre()
            ' The final delta is recomputed from the release point so it does not depend on the
            ' last move event.
            Dim dragResult As New ProjectionViewDragEventArgs(draggedViewId, draggedView, (viewDragCurrent.X - viewDragAnchor.X) / pixelScale, (viewDragCurrent.Y - viewDragAnchor.Y) / pixelScale)
            viewDragging = False
            dragPreviewSettingsValue = Nothing
            selectionBeforeDrag = selectedViewValue
            ' The flags are cleared before capture is released, so the OnMouseCaptureChanged this
            ' triggers does not cancel the drag and roll back the new selection.
            Capture = False
            Cursor = Cursors.Default
            Invalidate()
            ' A release with effectively zero movement counts as a click: the view stays selected
            ' but nothing is committed.
            If Math.Abs(dragResult.DeltaPaperX) < 0.000000001 AndAlso Math.Abs(dragResult.DeltaPaperY) < 0.000000001 Then Return
            RaiseEvent ViewDragCommitted(Me, dragResult)
        ElseIf panning Then
            ' Only a left or middle release ends panning; other buttons leave it running.
            If e.Button = MouseButtons.Left OrElse e.Button = MouseButtons.Middle Then
                panning = False
                Capture = False
                Cursor = Cursors.Default
            End If
        End If
    End Sub

    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        MyBase.OnKeyDown(e)
        ' The key is marked handled only when it actually cancelled something.
        If e.KeyCode = Keys.Escape AndAlso (viewDragging OrElse panning) Then
            CancelGesture()
            e.Handled = True
        End If
    End Sub

    Protected Overrides Sub OnMouseCaptureChanged(ByVal e As EventArgs)
        MyBase.OnMouseCaptureChanged(e)
        ' Capture is already lost here, so CancelGesture must not release it again.
        If viewDragging OrElse panning Then CancelGesture(False)
    End Sub

    ''' <summary>
    ''' Only a view drag restores the earlier selection; panning never touches it. Flags are cleared
    ''' before Capture is set to False, so the capture-change callback sees no gesture and does not
    ''' call back in.
    ''' </summary>
    Private Sub CancelGesture(Optional ByVal releaseCapture As Boolean = True)
        Dim hadGesture As Boolean = viewDragging OrElse panning
        If viewDragging Then
            selectedViewValue = selectionBeforeDrag
            selectedViewIdValue = selectionIdBeforeDrag
        End If
        viewDragging = False
        panning = False
        dragPreviewSettingsValue = Nothing
        If releaseCapture AndAlso Capture Then Capture = False
        Cursor = Cursors.Default
        If hadGesture Then Invalidate()
    End Sub

    ''' <summary>
    ''' Candidates are tested in order: the selected view first, so it wins where views overlap,
    ''' then the other enabled views in reverse list order. The first bounds containing the point
    ''' decide the hit.
    ''' </summary>
    Private Function HitTestView(ByVal mouseLocation As Point) As ViewHit
        If resultValue Is Nothing OrElse resultValue.IsDisposed Then Return Nothing
        Dim orderedViews As New List(Of DrawingCore.ProjectionViewSettings)()
        If selectedViewIdValue IsNot Nothing Then
            Dim selected As DrawingCore.ProjectionViewSettings = resultValue.Settings.Views.FirstOrDefault(Function(item As DrawingCore.ProjectionViewSettings) item.Enabled AndAlso String.Equals(item.ViewId, selectedViewIdValue, StringComparison.Ordinal))
            If selected IsNot Nothing Then orderedViews.Add(selected)
        End If
        For Each view As DrawingCore.ProjectionViewSettings In Enumerable.Reverse(Of DrawingCore.ProjectionViewSettings)(resultValue.Settings.Views)
            If view.Enabled AndAlso Not orderedViews.Any(Function(item As DrawingCore.ProjectionViewSettings) String.Equals(item.ViewId, view.ViewId, StringComparison.Ordinal)) Then orderedViews.Add(view)
        Next
        For Each view As DrawingCore.ProjectionViewSettings In orderedViews
            Dim paperBounds As RectangleF = Nothing
            ' Interaction bounds are preferred, with plain view bounds as the fallback; views with
            ' neither are skipped. The same lookup is used for the ghost, the selection frame and
            ' IsInteractiveViewId.
            If Not resultValue.Document.ViewInteractionBoundsById.TryGetValue(view.ViewId, paperBounds) AndAlso
               Not resultValue.Document.ViewBoundsById.TryGetValue(view.ViewId, paperBounds) Then
                Continue For
            End If
            Dim screenBounds As RectangleF = PaperBoundsToScreen(paperBounds)
            ' Tiny views are widened to at least 12 px and then padded 3 px on every side. For
            ' example, a 4 px wide view is inflated by 4 per side to 12, then reaches 18.
            If screenBounds.Width < 12.0F Then screenBounds.Inflate((12.0F - screenBounds.Width) / 2.0F, 0.0F)
            If screenBounds.Height < 12.0F Then screenBounds.Inflate(0.0F, (12.0F - screenBounds.Height) / 2.0F)
            screenBounds.Inflate(3.0F, 3.0F)
            If screenBounds.Contains(CType(mouseLocation, PointF)) Then Return New ViewHit(view.ViewId, view.View)
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Draws a dashed outline of each moved view at its current screen bounds, shifted by the
    ''' offset difference converted to pixels without the Y flip used for bounds.
    ''' </summary>
    Private Sub DrawViewDragGhost(ByVal graphics As Graphics)
        If Not viewDragging OrElse resultValue Is Nothing OrElse resultValue.IsDisposed OrElse dragPreviewSettingsValue Is Nothing Then Return
        Using pen As New Pen(Color.FromArgb(220, 0, 120, 215), 2.0F) With {.DashStyle = Drawing2D.DashStyle.Dash}
            For Each view As DrawingCore.ProjectionViewSettings In dragPreviewSettingsValue.Views
                Dim baseView As DrawingCore.ProjectionViewSettings = resultValue.Settings.ViewSettings(view.ViewId)
                Dim dx As Double = view.PaperOffset.X - baseView.PaperOffset.X
                Dim dy As Double = view.PaperOffset.Y - baseView.PaperOffset.Y
                If Math.Abs(dx) < 0.000000001 AndAlso Math.Abs(dy) < 0.000000001 Then Continue For
                Dim paperBounds As RectangleF = Nothing
                If Not resultValue.Document.ViewInteractionBoundsById.TryGetValue(view.ViewId, paperBounds) AndAlso
                   Not resultValue.Document.ViewBoundsById.TryGetValue(view.ViewId, paperBounds) Then
                    Continue For
                End If
                Dim screenBounds As RectangleF = PaperBoundsToScreen(paperBounds)
                screenBounds.Offset(CSng(dx * PixelsPerMillimetre()), CSng(dy * PixelsPerMillimetre()))
                graphics.DrawRectangle(pen, screenBounds.X, screenBounds.Y, screenBounds.Width, screenBounds.Height)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' Draws a dotted frame 3 px outside the selected view's bounds, with an 8×8 square centred on
    ''' its bottom-right corner.
    ''' </summary>
    Private Sub DrawSelectedView(ByVal graphics As Graphics)
        If selectedViewIdValue Is Nothing OrElse resultValue Is Nothing OrElse resultValue.IsDisposed Then Return
        Dim paperBounds As RectangleF = Nothing
        If Not resultValue.Document.ViewInteractionBoundsById.TryGetValue(selectedViewIdValue, paperBounds) AndAlso
           Not resultValue.Document.ViewBoundsById.TryGetValue(selectedViewIdValue, paperBounds) Then
            Return
        End If
        Dim screenBounds As RectangleF = PaperBoundsToScreen(paperBounds)
        screenBounds.Inflate(3.0F, 3.0F)
        Using pen As New Pen(Color.FromArgb(190, 0, 120, 215), 1.0F),
            brush As New SolidBrush(Color.FromArgb(220, 0, 120, 215))
            pen.DashStyle = Drawing2D.DashStyle.Dot
            graphics.DrawRectangle(pen, screenBounds.X, screenBounds.Y, screenBounds.Width, screenBounds.Height)
            graphics.FillRectangle(brush, screenBounds.Right - 4.0F, screenBounds.Bottom - 4.0F, 8.0F, 8.0F)
        End Using
    End Sub

    ''' <summary>
    ''' True only when the live result has an enabled view with this id and bounds exist for it,
    ''' either interaction or plain.
    ''' </summary>
    Private Function IsInteractiveViewId(ByVal viewId As String) As Boolean
        If resultValue Is Nothing OrElse resultValue.IsDisposed OrElse resultValue.Settings.Views.FirstOrDefault(Function(item As DrawingCore.ProjectionViewSettings) item.Enabled AndAlso String.Equals(item.ViewId, viewId, StringComparison.Ordinal)) Is Nothing Then Return False
        Return resultValue.Document.ViewInteractionBoundsById.ContainsKey(viewId) OrElse resultValue.Document.ViewBoundsById.ContainsKey(viewId)
    End Function

    ''' <summary>
    ''' Maps paper millimetres to client pixels: the page is centred in the margined area, shifted
    ''' by the pan, and paper Y is measured upward from the page bottom. For example, a 297×210 page
    ''' in a 1000×700 client gives scale 3.162, sheet left 30.45 and top 18, so a rect with Y 20 and
    ''' height 30 spans screen Y 523.9 to 618.8.
    ''' </summary>
    Private Function PaperBoundsToScreen(ByVal paperBounds As RectangleF) As RectangleF
        Dim pixelScale As Single = CSng(PixelsPerMillimetre())
        Dim pageWidth As Single = CSng(resultValue.RenderSpec.PageFormat.WidthMm)
        Dim pageHeight As Single = CSng(resultValue.RenderSpec.PageFormat.HeightMm)
        Dim availableWidth As Single = CSng(Math.Max(1, ClientSize.Width - 36))
        Dim availableHeight As Single = CSng(Math.Max(1, ClientSize.Height - 36))
        Dim sheetLeft As Single = 18.0F + (availableWidth - pageWidth * pixelScale) / 2.0F + panXValue
        Dim sheetTop As Single = 18.0F + (availableHeight - pageHeight * pixelScale) / 2.0F + panYValue
        Return RectangleF.FromLTRB(sheetLeft + paperBounds.Left * pixelScale, sheetTop + (pageHeight - paperBounds.Bottom) * pixelScale, sheetLeft + paperBounds.Right * pixelScale, sheetTop + (pageHeight - paperBounds.Top) * pixelScale)
    End Function

    ''' <summary>
    ''' The fit scale is the largest that shows the whole page inside the 18-pixel margins, and zoom
    ''' multiplies it. The method returns 1 when there is no live result.
    ''' </summary>
    Private Function PixelsPerMillimetre() As Double
        If resultValue Is Nothing OrElse resultValue.IsDisposed Then Return 1.0
        Dim pageWidth As Double = resultValue.RenderSpec.PageFormat.WidthMm
        Dim pageHeight As Double = resultValue.RenderSpec.PageFormat.HeightMm
        Dim fitScale As Double = Math.Min(Math.Max(1, ClientSize.Width - 36) / pageWidth, Math.Max(1, ClientSize.Height - 36) / pageHeight)
        Return fitScale * zoomValue
    End Function

    Private ReadOnly renderer As DrawingCore.ProjectionSheetRenderer
    Private resultValue As DrawingCore.ProjectionSheetBuildResult
    ''' <summary>
    ''' Zoom is relative to the fit scale, so 1 means the whole page fits.
    ''' </summary>
    Private zoomValue As Single = 1.0F
    ''' <summary>
    ''' Pan is the pixel offset of the sheet from its centred position.
    ''' </summary>
    Private panXValue As Single
    Private panYValue As Single
    Private panning As Boolean
    Private panAnchor As Point
    Private viewDragging As Boolean
    Private draggedView As DrawingCore.ProjectionKind
    Private draggedViewId As String
    ''' <summary>
    ''' Press point that every drag delta is measured from.
    ''' </summary>
    Private viewDragAnchor As Point
    Private viewDragCurrent As Point
    ''' <summary>
    ''' Selected kind and id are always set and cleared together.
    ''' </summary>
    Private selectedViewValue As DrawingCore.ProjectionKind?
    Private selectedViewIdValue As String
    ''' <summary>
    ''' Pre-drag selection, restored by CancelGesture.
    ''' </summary>
    Private selectionBeforeDrag As DrawingCore.ProjectionKind?
    Private selectionIdBeforeDrag As String
    Private dragPreviewSettingsValue As DrawingCore.ProjectionDrawingSettings
    ''' <summary>
    ''' Hit-test result pairing the id used for bounds lookup with the kind used for events.
    ''' </summary>
    Private NotInheritable Class ViewHit
        Friend Sub New(ByVal viewIdValue As String, ByVal viewValue As DrawingCore.ProjectionKind)
            ViewId = viewIdValue
            View = viewValue
        End Sub
        Friend ReadOnly Property ViewId As String
        Friend ReadOnly Property View As DrawingCore.ProjectionKind
    End Class
End Class
