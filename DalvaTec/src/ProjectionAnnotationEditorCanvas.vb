' Paints the projection sheet preview supplied by the host and turns mouse and keyboard input into
' edits. Middle-drag pans, the wheel zooms, and left clicks do one of several things: activate a
' view, accept placement or pick points, start an anchor-grip re-pick, or drag user annotations
' and typed dimensions. Paper coordinates are millimetres with Y rising from the page bottom;
' screen Y runs downward, and EnsureLayout must refresh layoutZoom, layoutLeft and layoutTop
' before any conversion. Drag and placement state is tied to one build result by reference, and
' handlers abort when the host's current result differs. The canvas owns its overlay ink and its
' cached base bitmap, and disposes each one when it is replaced.
Imports System

''' <summary>
''' Control that draws the sheet and manages every pointer gesture; the host decides which edits are
''' accepted and rebuilds the preview.
''' </summary>
Friend NotInheritable Class ProjectionAnnotationEditorCanvas
    Inherits Control

    ''' <summary>
    ''' Host that supplies the current preview result, the pick stage, hit testing and edit
    ''' acceptance; the canvas reads these values fresh on each event rather than caching them.
    ''' </summary>
    Private ReadOnly editor As IProjectionAnnotationCanvasHost
    ''' <summary>
    ''' Draws the full sheet, with or without an overlay, and builds the base bitmap cache;
    ''' annotationInkRenderer builds the per-drag and placement overlay geometry. Both are disposed
    ''' in Dispose.
    ''' </summary>
    Private ReadOnly renderer As New DalvaTec.DrawingCore.CubeSheetRenderer()
    Private ReadOnly annotationInkRenderer As New DalvaTec.DrawingCore.ProjectionSheetRenderer()
    ''' <summary>
    ''' viewportMenu is the control's default context menu; pickMenu is rebuilt each time a click
    ''' hits several pick candidates and is shown at the click point.
    ''' </summary>
    Private ReadOnly viewportMenu As New ContextMenuStrip()
    Private ReadOnly pickMenu As New ContextMenuStrip()
    ''' <summary>
    ''' Remembers, per view id, which of the eight icon slots was chosen last, so an icon stays put
    ''' while that slot is still free of views and other icons.
    ''' </summary>
    Private ReadOnly annotationViewEditPlacementIndexes As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
    ''' <summary>
    ''' Pixels per paper millimetre; zero means fit-to-window, which EnsureLayout replaces with
    ''' CalculateFitZoom on every layout pass.
    ''' </summary>
    Private paperZoomValue As Double
    ''' <summary>
    ''' Pixel shift added after the page is centred in the client area; it is reset whenever the
    ''' zoom is set explicitly or the viewport is reset.
    ''' </summary>
    Private panOffsetX As Single
    Private panOffsetY As Single
    ''' <summary>
    ''' Screen position of the page's top-left corner and the effective zoom, as last computed by
    ''' EnsureLayout; they are stale until EnsureLayout runs again for the current size and
    ''' document.
    ''' </summary>
    Private layoutLeft As Single
    Private layoutTop As Single
    Private layoutZoom As Single = 1.0F
    ''' <summary>
    ''' At most one of these two is set during a drag: dragAnnotationId holds the annotation id
    ''' without its "user:" prefix, and dragDimensionKey holds the full renderer id of a typed
    ''' dimension.
    ''' </summary>
    Private dragAnnotationId As String
    Private dragDimensionKey As String
    ''' <summary>
    ''' Screen pixel positions where the drag began and where the pointer last was; offsets are
    ''' always measured from dragStart, not from the previous move.
    ''' </summary>
    Private dragStart As Point
    Private dragCurrent As Point
    ''' <summary>
    ''' Zoom captured when the drag began, so pixel deltas keep converting to the same millimetres
    ''' even if layoutZoom changes mid-drag.
    ''' </summary>
    Private dragZoom As Double
    ''' <summary>
    ''' Latest plan returned by the host for the current drag; its AdjustedDelta drives the overlay,
    ''' and its optional Guide is drawn as a dashed alignment line.
    ''' </summary>
    Private dragOffsetPlan As ProjectionAnnotationCanvasOffsetPlan
    ''' <summary>
    ''' The result and document the drag belongs to, compared by reference against the host's
    ''' current result to detect a rebuild under the drag.
    ''' </summary>
    Private dragDocument As DalvaTec.DrawingCore.SheetDocument
    Private dragResult As DalvaTec.DrawingCore.ProjectionSheetBuildResult
    ''' <summary>
    ''' Overlay geometry owned by the canvas: dragInk for annotation drags and dragDimensionOverlay
    ''' for dimension drags. Each one is disposed when it is replaced or when the drag ends.
    ''' </summary>
    Private dragInk As DalvaTec.DrawingCore.SheetDocument
    Private dragDimensionOverlay As DalvaTec.DrawingCore.ProjectionDimensionDragOverlay
    ''' <summary>
    ''' Pre-rendered sheet without the suppressed renderer ids, shared by the placement preview and
    ''' by drags; DragBaseCacheIsCurrent disposes it as soon as any match key changes.
    ''' </summary>
    Private dragBaseCache As DalvaTec.DrawingCore.CubeSheetRenderer.DragBaseCache
    ''' <summary>
    ''' Preview ink for the pending placement point, valid only for placementResult and only while
    ''' the pick stage is a placement stage; OnPaint clears it otherwise.
    ''' </summary>
    Private placementInk As DalvaTec.DrawingCore.SheetDocument
    Private placementResult As DalvaTec.DrawingCore.ProjectionSheetBuildResult
    ''' <summary>
    ''' Renderer id given to placement ink; it is used both as the overlay id and as the only
    ''' suppressed id of the placement base cache.
    ''' </summary>
    Private Const PlacementPreviewRendererId As String = "__projection-placement-preview__"
    ''' <summary>
    ''' Pan gesture state: the mouse position where the middle button went down and the pan offsets
    ''' at that moment, restored if the pan is cancelled.
    ''' </summary>
    Private panning As Boolean
    Private panStart As Point
    Private panStartOffsetX As Single
    Private panStartOffsetY As Single
    ''' <summary>
    ''' Set while the canvas releases capture on its own, so OnMouseCaptureChanged does not mistake
    ''' that release for an external loss of capture and cancel again.
    ''' </summary>
    Private endingDrag As Boolean
    ''' <summary>
    ''' Hover feedback drawn by DrawProjectionPickOverlay: the first hit under the pointer in pick
    ''' stages, and the paper point under the pointer in the leader-text stage.
    ''' </summary>
    Private hoverPickCandidate As DalvaTec.DrawingCore.ProjectionPickCandidate
    Private hoverLeaderTextPoint As DalvaTec.DrawingCore.PaperPoint2
    ''' <summary>
    ''' anchorGripCaptureActive is true from the mouse-down on the grip until release;
    ''' endingAnchorGripCapture plays the endingDrag role for that capture; anchorGripMenuPending
    ''' keeps the gesture open while the candidate menu is shown.
    ''' </summary>
    Private anchorGripCaptureActive As Boolean
    Private endingAnchorGripCapture As Boolean
    Private anchorGripMenuPending As Boolean

    ''' <summary>
    ''' Lets the dialog be passed directly; it forwards to the interface constructor.
    ''' </summary>
    Friend Sub New(ByVal editor As ProjectionAnnotationEditorDialog)
        Me.New(CType(editor, IProjectionAnnotationCanvasHost))
    End Sub

    ''' <summary>
    ''' Configures the control as a double-buffered, focusable fill panel and wires the reset menu
    ''' and the pick-menu close handler.
    ''' </summary>
    Friend Sub New(ByVal editor As IProjectionAnnotationCanvasHost)
        If editor Is Nothing Then
            Throw New ArgumentNullException(NameOf(editor))
        End If

        Me.editor = editor
        Dock = DockStyle.Fill
        BackColor = BridgeModernDialogStyle.CanvasColor
        DoubleBuffered = True
        TabStop = True
        MinimumSize = New Size(360, 320)

        ' Single context-menu entry that returns to fit-to-window with no pan; ResetViewport
        ' ignores it while a gesture is active.
        Dim resetItem As New ToolStripMenuItem("Показать весь лист")
        AddHandler resetItem.Click,
            Sub(sender, e)
                ResetViewport()
            End Sub
        viewportMenu.Items.Add(resetItem)
        ' Dismissing the pick menu without choosing an item must end a pending anchor-grip
        ' gesture, otherwise the host would stay in its pick stage.
        AddHandler pickMenu.Closed, AddressOf ProjectionPickMenuClosed
        ContextMenuStrip = viewportMenu
    End Sub

    ''' <summary>
    ''' Explicit zoom in pixels per millimetre. The setter rejects NaN, infinity and negatives,
    ''' accepts zero as fit mode, clears pan so the page re-centres, and drops the base cache
    ''' because the page rectangle changes.
    ''' </summary>
    Friend Property PaperZoom As Double
        Get
            Return paperZoomValue
        End Get
        Set(ByVal value As Double)
            If Double.IsNaN(value) OrElse Double.IsInfinity(value) OrElse value < 0.0 Then
                Throw New ArgumentOutOfRangeException(NameOf(value))
            End If

            DisposeDragBaseCache()
            paperZoomValue = value
            panOffsetX = 0.0F
            panOffsetY = 0.0F
            Invalidate()
        End Set
    End Property

    ''' <summary>
    ''' Returns the effective zoom from layout rather than paperZoomValue, so a viewport captured in
    ''' fit mode restores as that fixed zoom. It returns Nothing when there is no preview document.
    ''' </summary>
    Friend Function CaptureViewport() As ProjectionCanvasViewport
        Dim document As DalvaTec.DrawingCore.SheetDocument = editor.CurrentPreviewDocument()
        If document Is Nothing Then
            Return Nothing
        End If

        EnsureLayout(document)
        Return New ProjectionCanvasViewport(layoutZoom, panOffsetX, panOffsetY)
    End Function

    ''' <summary>
    ''' Cancels any gesture first so no drag or pan keeps using offsets from the previous viewport,
    ''' then applies the stored zoom and pan as-is.
    ''' </summary>
    Friend Sub RestoreViewport(ByVal viewport As ProjectionCanvasViewport)
        If viewport Is Nothing Then
            Throw New ArgumentNullException(NameOf(viewport))
        End If

        CancelInteraction()
        paperZoomValue = viewport.PixelsPerMillimetre
        panOffsetX = viewport.PanX
        panOffsetY = viewport.PanY
        Invalidate()
    End Sub

    ''' <summary>
    ''' Ends every gesture in dependency order: the anchor grip first, which may cancel the host
    ''' pick, then the drag, then the pan, then any host pick that remains, and finally hover and
    ''' menu visuals.
    ''' </summary>
    Friend Sub CancelInteraction()
        CancelAnchorGripGesture()
        AbortAnnotationDrag()

        ' Capture is released under endingDrag so the capture-changed handler does not end the pan
        ' a second time; EndPan then puts the offsets back to where the pan started.
        If panning Then
            endingDrag = True
            Try
                If Capture Then
                    Capture = False
                End If
            Finally
                endingDrag = False
            End Try

            EndPan(restoreStart:=True)
        End If

        If editor.PickStage <> ProjectionElementPickStage.None Then
            editor.CancelProjectionPick()
        End If

        CancelProjectionPickVisuals()
    End Sub

    Friend Sub CancelActiveAnnotationDrag()
        AbortAnnotationDrag()
    End Sub

    ''' <summary>
    ''' Converts a pixel delta to a paper offset by dividing by the zoom; Y is not negated, so
    ''' positive Y still means downward on screen. Example: 30 px right and 20 px down at 4 px/mm
    ''' gives (7.5, 5.0).
    ''' </summary>
    Friend Shared Function ScreenDeltaToManualOffset(ByVal deltaX As Double, ByVal deltaY As Double, ByVal zoom As Double) As DalvaTec.DrawingCore.PaperPoint2
        If Double.IsNaN(deltaX) OrElse Double.IsInfinity(deltaX) _
            OrElse Double.IsNaN(deltaY) OrElse Double.IsInfinity(deltaY) Then
            Throw New ArgumentOutOfRangeException(NameOf(deltaX))
        End If

        If Double.IsNaN(zoom) OrElse Double.IsInfinity(zoom) OrElse zoom <= 0.0 Then
            Throw New ArgumentOutOfRangeException(NameOf(zoom))
        End If

        Return New DalvaTec.DrawingCore.PaperPoint2(deltaX / zoom, deltaY / zoom)
    End Function

    ''' <summary>
    ''' Screen rectangle of a user annotation, found by its "user:" renderer id; any other id, and a
    ''' missing preview, give RectangleF.Empty.
    ''' </summary>
    Friend Function GetAnnotationScreenBounds(ByVal rendererId As String) As RectangleF
        If String.IsNullOrEmpty(rendererId) OrElse Not rendererId.StartsWith("user:", StringComparison.Ordinal) Then
            Return RectangleF.Empty
        End If

        Dim document As DalvaTec.DrawingCore.SheetDocument = editor.CurrentPreviewDocument()
        If document Is Nothing Then
            Return RectangleF.Empty
        End If

        Return GetOwnerScreenBounds(rendererId, document)
    End Function

    ''' <summary>
    ''' Screen rectangle of a view's switch icon, or Empty when there is no document or the layout
    ''' places no icon for that view.
    ''' </summary>
    Friend Function GetAnnotationViewEditBounds(ByVal viewId As String) As RectangleF
        Dim document As DalvaTec.DrawingCore.SheetDocument = editor.CurrentPreviewDocument()
        Dim bounds As RectangleF
        If document Is Nothing OrElse Not TryGetAnnotationViewEditBounds(document, viewId, bounds) Then
            Return RectangleF.Empty
        End If

        Return bounds
    End Function

    ''' <summary>
    ''' Unions the screen bounds of every primitive tagged with rendererId. When any glyph matches,
    ''' only glyph bounds are returned; lines and polygons are used only for owners without text.
    ''' </summary>
    Private Function GetOwnerScreenBounds(ByVal rendererId As String, ByVal document As DalvaTec.DrawingCore.SheetDocument) As RectangleF

        If String.IsNullOrEmpty(rendererId) OrElse document Is Nothing Then
            Return RectangleF.Empty
        End If

        EnsureLayout(document)
        Dim union As RectangleF = RectangleF.Empty
        Dim hasUnion As Boolean

        ' Glyph bounds are in paper millimetres; ToScreenBounds flips them into screen space
        ' before they are unioned.
        For Each glyph As DalvaTec.DrawingCore.SheetGlyphPath In document.TextPaths
            If Not String.Equals(glyph.DimensionId, rendererId, StringComparison.Ordinal) Then
                Continue For
            End If

            Dim screen As RectangleF = ToScreenBounds(glyph.Bounds, document)
            If Not hasUnion Then
                union = screen
                hasUnion = True
            Else
                union = RectangleF.Union(union, screen)
            End If
        Next

        If hasUnion Then
            Return union
        End If

        ' Lines with a non-finite or negative thickness are skipped, because the padding below
        ' would be meaningless.
        For Each line As DalvaTec.DrawingCore.SheetLine In document.Lines
            If Not String.Equals(line.DimensionId, rendererId, StringComparison.Ordinal) _
                OrElse Not IsFinite(line.Thickness) OrElse line.Thickness < 0.0 Then
                Continue For
            End If

            Dim screenA As PointF = ToScreenPoint(line.A, document)
            Dim screenB As PointF = ToScreenPoint(line.B, document)
            If Not IsFinite(screenA) OrElse Not IsFinite(screenB) Then
                Continue For
            End If

            ' Half the stroke width in pixels pads the segment's box. Example: a 0.5 mm line at 4
            ' px/mm is padded by 1 px on each side.
            Dim halfThickness As Double = line.Thickness * layoutZoom * 0.5
            If Not IsFinite(halfThickness) OrElse halfThickness > Single.MaxValue Then
                Continue For
            End If

            Dim radius As Single = CSng(halfThickness)
            Dim lineBounds As RectangleF = RectangleF.FromLTRB(
                Math.Min(screenA.X, screenB.X) - radius,
                Math.Min(screenA.Y, screenB.Y) - radius,
                Math.Max(screenA.X, screenB.X) + radius,
                Math.Max(screenA.Y, screenB.Y) + radius)
            union = If(hasUnion, RectangleF.Union(union, lineBounds), lineBounds)
            hasUnion = True
        Next

        ' Polygons need at least one point, and every vertex must map to a finite screen point;
        ' otherwise ScreenPolygonPoints returns Nothing and the polygon is ignored.
        For Each polygon As DalvaTec.DrawingCore.SheetPolygon In document.Polygons
            If Not String.Equals(polygon.DimensionId, rendererId, StringComparison.Ordinal) _
                OrElse polygon.Points Is Nothing OrElse polygon.Points.Length = 0 Then
                Continue For
            End If

            Dim points() As PointF = ScreenPolygonPoints(polygon, document)
            If points Is Nothing Then
                Continue For
            End If

            Dim polygonBounds As RectangleF = PointBounds(points)
            union = If(hasUnion, RectangleF.Union(union, polygonBounds), polygonBounds)
            hasUnion = True
        Next

        Return If(hasUnion, union, RectangleF.Empty)
    End Function

    ''' <summary>
    ''' Feed synthetic left-button events straight into the mouse handlers, with a click count of 1
    ''' for down and up and 0 for move.
    ''' </summary>
    Friend Sub SimulateMouseDownForTesting(ByVal x As Integer, ByVal y As Integer)
        OnMouseDown(New MouseEventArgs(MouseButtons.Left, 1, x, y, 0))
    End Sub

    Friend Sub SimulateMouseMoveForTesting(ByVal x As Integer, ByVal y As Integer)
        OnMouseMove(New MouseEventArgs(MouseButtons.Left, 0, x, y, 0))
    End Sub

    Friend Sub SimulateMouseUpForTesting(ByVal x As Integer, ByVal y As Integer)
        OnMouseUp(New MouseEventArgs(MouseButtons.Left, 1, x, y, 0))
    End Sub

    ''' <summary>
    ''' Full reset of pick visuals: ends any drag, closes and empties the pick menu, releases the
    ''' grip capture, clears hover and placement ink, and restores the default cursor. It does not
    ''' cancel the host's pick stage.
    ''' </summary>
    Friend Sub CancelProjectionPickVisuals()
        AbortAnnotationDrag()
        anchorGripMenuPending = False
        pickMenu.Close()
        pickMenu.Items.Clear()
        ReleaseAnchorGripCapture()
        hoverPickCandidate = Nothing
        hoverLeaderTextPoint = Nothing
        ClearPlacementInk()
        Cursor = Cursors.Default
        Invalidate()
    End Sub

    ''' <summary>
    ''' Lighter reset that only drops the pick menu and the hover candidate; a grip capture, the
    ''' leader point and placement ink are kept.
    ''' </summary>
    Friend Sub ClearProjectionSnapFeedback()
        pickMenu.Close()
        pickMenu.Items.Clear()
        hoverPickCandidate = Nothing
        UpdatePickCursor()
        Invalidate()
    End Sub

    ''' <summary>
    ''' Paints the sheet in one of four modes (placement preview, dimension drag, annotation drag,
    ''' or plain), then draws the alignment guide, pick overlay, anchor grip and view icons on top.
    ''' Stale placement and drag state is discarded first, so nothing is drawn against a rebuilt
    ''' result.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        MyBase.OnPaint(e)
        e.Graphics.Clear(BackColor)

        Dim result As DalvaTec.DrawingCore.ProjectionSheetBuildResult = editor.CurrentPreviewResult()
        ' With no preview, any overlay would refer to a result that is gone, so placement ink and
        ' the drag are dropped before the message is drawn.
        If result Is Nothing Then
            ClearPlacementInk()
            AbortAnnotationDrag()
            Using textBrush As New SolidBrush(BridgeModernDialogStyle.MutedTextColor)
                e.Graphics.DrawString("Предварительный просмотр недоступен.", Font, textBrush, 16.0F, 16.0F)
            End Using
            Return
        End If

        Dim document As DalvaTec.DrawingCore.SheetDocument = result.Document
        If placementInk IsNot Nothing Then
            ' Placement ink is only valid while the host is in a placement stage and for the exact
            ' result it was built from.
            If Not IsPlacementStage(editor.PickStage) OrElse Not ReferenceEquals(result, placementResult) Then
                ClearPlacementInk()
            End If
        End If

        If HasActiveAnnotationDrag() Then
            ' A drag is abandoned if a pick stage started, if the result was rebuilt, or if its
            ' overlay is missing, so the draw branches below can rely on the overlay being
            ' present.
            If editor.PickStage <> ProjectionElementPickStage.None _
                OrElse Not ReferenceEquals(result, dragResult) _
                OrElse (Not String.IsNullOrEmpty(dragDimensionKey) AndAlso dragDimensionOverlay Is Nothing) _
                OrElse (Not String.IsNullOrEmpty(dragAnnotationId) AndAlso dragInk Is Nothing) Then
                AbortAnnotationDrag()
            End If
        End If

        EnsureLayout(document)
        ' The page rectangle in screen pixels, which is also the target passed to the cache match.
        ' Example: a 297 mm wide page at 2 px/mm is 594 px wide.
        Dim sheetBounds As New RectangleF(
            layoutLeft,
            layoutTop,
            CSng(document.RenderSpec.PageFormat.WidthMm) * layoutZoom,
            CSng(document.RenderSpec.PageFormat.HeightMm) * layoutZoom)

        ' Placement preview: the base cache is used when it matches; otherwise the sheet is drawn
        ' in full with the preview overlay.
        If placementInk IsNot Nothing Then
            Dim placementSuppressed As IEnumerable(Of String) = PlacementSuppressedRendererIds()
            If DragBaseCacheIsCurrent(document, sheetBounds, placementSuppressed) Then
                renderer.DrawWithAnnotationOverlay(
                    e.Graphics,
                    document,
                    sheetBounds,
                    True,
                    PlacementPreviewRendererId,
                    placementInk,
                    dragBaseCache)
            Else
                renderer.DrawWithAnnotationOverlay(
                    e.Graphics,
                    document,
                    sheetBounds,
                    True,
                    PlacementPreviewRendererId,
                    placementInk)
            End If
        ElseIf Not String.IsNullOrEmpty(dragDimensionKey) Then
            ' A failure drawing the dimension overlay ends the drag, reports the message, and
            ' still paints the plain sheet so the canvas never stays blank.
            Try
                Dim dragSuppressed As IEnumerable(Of String) = dragDimensionOverlay.SuppressedRendererIds
                If DragBaseCacheIsCurrent(document, sheetBounds, dragSuppressed) Then
                    renderer.DrawWithDimensionOverlay(e.Graphics, document, sheetBounds, True, dragDimensionOverlay, dragBaseCache)
                Else
                    renderer.DrawWithDimensionOverlay(e.Graphics, document, sheetBounds, True, dragDimensionOverlay)
                End If
            Catch ex As Exception
                AbortAnnotationDrag()
                Try
                    editor.ReportCanvasError(ex.Message)
                Catch
                End Try
                renderer.Draw(e.Graphics, document, sheetBounds, True, 1.0F, 0.0F, 0.0F)
            End Try
        ElseIf String.IsNullOrEmpty(dragAnnotationId) Then
            ' With no drag or placement the cache has no use, so it is released before the plain
            ' draw.
            DisposeDragBaseCache()
            renderer.Draw(e.Graphics, document, sheetBounds, True, 1.0F, 0.0F, 0.0F)
        Else
            ' Annotation drag: the dragged annotation is hidden from the base sheet under its
            ' "user:" id and drawn from dragInk at the current offset.
            Dim dragSuppressed As IEnumerable(Of String) = New String() {"user:" & dragAnnotationId}
            If DragBaseCacheIsCurrent(document, sheetBounds, dragSuppressed) Then
                renderer.DrawWithAnnotationOverlay(
                    e.Graphics,
                    document,
                    sheetBounds,
                    True,
                    "user:" & dragAnnotationId,
                    dragInk,
                    dragBaseCache)
            Else
                renderer.DrawWithAnnotationOverlay(
                    e.Graphics,
                    document,
                    sheetBounds,
                    True,
                    "user:" & dragAnnotationId,
                    dragInk)
            End If
        End If
        ' Later calls paint over earlier ones, so the view icons end up above the grip and pick
        ' markers.
        DrawAlignmentGuide(e.Graphics, document)
        DrawProjectionPickOverlay(e.Graphics, document)
        DrawAnnotationAnchorGrip(e.Graphics, result)
        DrawAnnotationViewEditIcons(e.Graphics, document)
    End Sub

    ''' <summary>
    ''' Resolves a press in priority order. A middle press starts a pan. A left press tries, in
    ''' turn, a view icon, a placement point, the anchor grip (only with no pick stage), other pick
    ''' stages, glyph owners and finally line or polygon ink. Each branch returns once it handles
    ''' the press.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        ' Panning is refused while any other gesture is open or there is nothing to show, so the
        ' two captures never overlap.
        If e.Button = MouseButtons.Middle _
            AndAlso Not HasActiveAnnotationDrag() _
            AndAlso Not panning AndAlso Not anchorGripCaptureActive AndAlso Not anchorGripMenuPending _
            AndAlso editor.CurrentPreviewDocument() IsNot Nothing Then
            panning = True
            panStart = e.Location
            panStartOffsetX = panOffsetX
            panStartOffsetY = panOffsetY
            Cursor = Cursors.Default
            Focus()
            Capture = True
            Invalidate()
            Return
        End If
        ' Only the left button continues from here; presses during a pan are ignored.
        If e.Button <> MouseButtons.Left OrElse panning Then
            Return
        End If

        Dim result As DalvaTec.DrawingCore.ProjectionSheetBuildResult = editor.CurrentPreviewResult()
        If result Is Nothing OrElse result.IsDisposed OrElse result.Document Is Nothing Then
            Return
        End If
        Dim publicationDocument As DalvaTec.DrawingCore.SheetDocument = result.Document

        ' View-switch icons sit above the sheet content, so they are hit-tested before any pick or
        ' drag logic.
        Dim viewEditId As String = HitTestAnnotationViewEdit(publicationDocument, e.Location)
        If viewEditId IsNot Nothing Then
            ClearPlacementInk()
            editor.TryActivateAnnotationView(viewEditId)
            hoverPickCandidate = Nothing
            hoverLeaderTextPoint = Nothing
            Cursor = Cursors.Hand
            Invalidate()
            Return
        End If

        ' A placement click hands the paper point to the host for the current stage; the preview
        ' ink is cleared first because the host will rebuild the preview.
        If IsPlacementStage(editor.PickStage) Then
            EnsureLayout(publicationDocument)
            Dim placementPoint As DalvaTec.DrawingCore.PaperPoint2 = ScreenToPaper(e.Location, publicationDocument)
            Dim stage As ProjectionElementPickStage = editor.PickStage
            ClearPlacementInk()
            If stage = ProjectionElementPickStage.DimensionPlacement Then
                editor.AcceptDimensionPlacementPoint(placementPoint)
            Else
                editor.AcceptLevelPlacementPoint(placementPoint)
            End If
            hoverPickCandidate = Nothing
            hoverLeaderTextPoint = Nothing
            UpdatePickCursor()
            Invalidate()
            Return
        End If

        ' The grip is only active outside pick stages; when the host refuses to start the grip
        ' gesture, the press is dropped instead of falling through to a drag.
        If editor.PickStage = ProjectionElementPickStage.None Then
            EnsureLayout(publicationDocument)
            Dim anchorGrip As ProjectionAnnotationAnchorGrip = Nothing
            If TryHitAnnotationAnchorGrip(result, e.Location, anchorGrip) Then
                If Not editor.TryBeginAnnotationAnchorGrip(anchorGrip, result) Then
                    Return
                End If
                anchorGripCaptureActive = True
                Focus()
                Capture = True
                Cursor = Cursors.Cross
                Invalidate()
                Return
            End If
        End If

        ' Pick stages consume the press and never start a drag.
        If editor.PickStage <> ProjectionElementPickStage.None Then
            EnsureLayout(publicationDocument)
            If editor.PickStage = ProjectionElementPickStage.LeaderText Then
                editor.AcceptLeaderTextPoint(ScreenToPaper(e.Location, publicationDocument))
                hoverLeaderTextPoint = Nothing
                hoverPickCandidate = Nothing
                UpdatePickCursor()
                Invalidate()
                Return
            ElseIf editor.PickStage = ProjectionElementPickStage.FreeTextPosition Then
                Dim paperPoint As DalvaTec.DrawingCore.PaperPoint2 = ScreenToPaper(e.Location, publicationDocument)
                ' Free-text points are sent with Y measured from the page top. Example: on a 297
                ' mm page a paper Y of 280 is sent as 17.
                editor.AcceptFreeTextPoint(New DalvaTec.DrawingCore.PaperPoint2(
                    paperPoint.X, publicationDocument.RenderSpec.PageFormat.HeightMm - paperPoint.Y))
                hoverLeaderTextPoint = Nothing
                hoverPickCandidate = Nothing
                UpdatePickCursor()
                Invalidate()
                Return
            End If

            Dim pickCandidates As IReadOnlyList(Of DalvaTec.DrawingCore.ProjectionPickCandidate)
            Try
                ' The 6 px hit tolerance is converted to millimetres at the current zoom; at 3
                ' px/mm it is 2 mm. If hit testing throws, the press is dropped and only the hover
                ' is cleared.
                pickCandidates = editor.HitTestProjection(
                    ScreenToPaper(e.Location, publicationDocument), 6.0 / layoutZoom)
            Catch
                hoverPickCandidate = Nothing
                UpdatePickCursor()
                Invalidate()
                Return
            End Try

            ' One hit is accepted immediately, several open a menu, and no hit changes nothing but
            ' the cursor.
            If pickCandidates.Count = 1 Then
                editor.AcceptProjectionPick(pickCandidates(0))
                hoverPickCandidate = Nothing
            ElseIf pickCandidates.Count > 1 Then
                ShowProjectionPickMenu(pickCandidates, e.Location, False)
            End If
            UpdatePickCursor()
            Invalidate()
            Return
        End If

        EnsureLayout(publicationDocument)
        ' Text paths are walked from last to first, so the last-listed owner wins where owners
        ' overlap. Bounds cover every primitive of the owner, not just the glyph that was hit.
        For Each glyph As DalvaTec.DrawingCore.SheetGlyphPath In Enumerable.Reverse(publicationDocument.TextPaths)
            Dim typedDimension As Boolean
            If TryResolveDragRoute(result, glyph.DimensionId, typedDimension) Then
                Dim screen As RectangleF = GetOwnerScreenBounds(glyph.DimensionId, publicationDocument)
                If screen.Contains(e.Location) Then
                    If typedDimension Then
                        BeginDimensionDrag(glyph.DimensionId, e.Location, result)
                    Else
                        BeginAnnotationDrag(glyph.DimensionId, e.Location, result)
                    End If
                    Return
                End If
            End If
        Next

        ' When no text owner contains the point, the nearest line or polygon ink within tolerance
        ' selects the owner.
        Dim inkRendererId As String = HitTestAnnotationInk(result, e.Location)
        If Not String.IsNullOrEmpty(inkRendererId) Then
            Dim typedDimension As Boolean
            If TryResolveDragRoute(result, inkRendererId, typedDimension) Then
                If typedDimension Then
                    BeginDimensionDrag(inkRendererId, e.Location, result)
                Else
                    BeginAnnotationDrag(inkRendererId, e.Location, result)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Starts a user-annotation drag. The host must agree first, then an overlay is built at zero
    ''' offset and the result is checked again, because either call may have rebuilt the preview.
    ''' Ownership of the ink moves to dragInk, and the local is set to Nothing so the Catch block
    ''' cannot dispose the stored overlay.
    ''' </summary>
    Private Sub BeginAnnotationDrag(ByVal rendererId As String, ByVal location As Point,
                                   ByVal expectedResult As DalvaTec.DrawingCore.ProjectionSheetBuildResult)
        Dim annotationId As String = rendererId.Substring("user:".Length)
        Dim ink As DalvaTec.DrawingCore.SheetDocument = Nothing
        Try
            If Not editor.TryBeginAnnotationDrag(annotationId, expectedResult) Then
                Return
            End If

            ink = annotationInkRenderer.CreateAnnotationDragInk(
                expectedResult, annotationId, New DalvaTec.DrawingCore.PaperPoint2(0.0, 0.0))
            If Not ReferenceEquals(editor.CurrentPreviewResult(), expectedResult) Then
                Throw New InvalidOperationException("Предварительный просмотр аннотации изменился до начала перемещения.")
            End If
            dragAnnotationId = annotationId
            dragStart = location
            dragCurrent = location
            dragZoom = layoutZoom
            dragOffsetPlan = Nothing
            dragResult = expectedResult
            dragDocument = expectedResult.Document
            dragInk = ink
            ink = Nothing
            PrepareDragBaseCache()
            Focus()
            Capture = True
            Invalidate()
        Catch ex As Exception
            DisposeAnnotationInk(ink)
            AbortAnnotationDrag()
            Try
                editor.ReportCanvasError(ex.Message)
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Starts a typed-dimension drag using the same steps as annotation drags. editSessionStarted
    ''' marks that the host opened a session that only EndDimensionDrag closes; it is cleared once
    ''' dragDimensionKey is set, because CancelDrag then closes the session, which prevents a second
    ''' close.
    ''' </summary>
    Private Sub BeginDimensionDrag(ByVal dimensionKey As String, ByVal location As Point,
        ByVal expectedResult As DalvaTec.DrawingCore.ProjectionSheetBuildResult)
        Dim overlay As DalvaTec.DrawingCore.ProjectionDimensionDragOverlay = Nothing
        Dim editSessionStarted As Boolean
        Try
            If Not editor.TryBeginDimensionDrag(dimensionKey, expectedResult) Then
                Return
            End If
            editSessionStarted = True
            overlay = annotationInkRenderer.CreateDimensionDragOverlay(
                expectedResult, dimensionKey, New DalvaTec.DrawingCore.PaperPoint2(0.0, 0.0))
            If Not ReferenceEquals(editor.CurrentPreviewResult(), expectedResult) Then
                Throw New InvalidOperationException(
                    "Предварительный просмотр аннотации изменился до начала перемещения.")
            End If

            dragDimensionKey = dimensionKey
            dragStart = location
            dragCurrent = location
            dragZoom = layoutZoom
            dragOffsetPlan = Nothing
            dragResult = expectedResult
            dragDocument = expectedResult.Document
            dragDimensionOverlay = overlay
            overlay = Nothing
            PrepareDragBaseCache()
            editSessionStarted = False
            Focus()
            Capture = True
            Invalidate()
        Catch ex As Exception
            DisposeDimensionOverlay(overlay)
            AbortAnnotationDrag()
            If editSessionStarted Then
                Try
                    editor.EndDimensionDrag(dimensionKey, expectedResult)
                Catch
                End Try
            End If
            Try
                editor.ReportCanvasError(ex.Message)
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' The two stages whose click supplies a placement point rather than selecting geometry.
    ''' </summary>
    Private Shared Function IsPlacementStage(ByVal stage As ProjectionElementPickStage) As Boolean
        Return stage = ProjectionElementPickStage.DimensionPlacement _
            OrElse stage = ProjectionElementPickStage.LevelPlacement
    End Function

    Private Shared Function PlacementSuppressedRendererIds() As IEnumerable(Of String)
        Return New String() {PlacementPreviewRendererId}
    End Function

    ''' <summary>
    ''' Builds the placement base cache for the current page rectangle unless a matching one exists;
    ''' results that are disposed or have no document are ignored.
    ''' </summary>
    Private Sub PreparePlacementBaseCache(ByVal result As DalvaTec.DrawingCore.ProjectionSheetBuildResult)
        If result Is Nothing OrElse result.IsDisposed OrElse result.Document Is Nothing Then
            Return
        End If

        Dim document As DalvaTec.DrawingCore.SheetDocument = result.Document
        EnsureLayout(document)
        Dim pageBounds As New RectangleF(
            layoutLeft,
            layoutTop,
            CSng(document.RenderSpec.PageFormat.WidthMm) * layoutZoom,
            CSng(document.RenderSpec.PageFormat.HeightMm) * layoutZoom)
        Dim suppressed As IEnumerable(Of String) = PlacementSuppressedRendererIds()
        If DragBaseCacheIsCurrent(document, pageBounds, suppressed) Then
            Return
        End If

        dragBaseCache = renderer.TryCreateDragBaseCache(
            document, pageBounds, True, ClientSize, BackColor, suppressed)
    End Sub

    ''' <summary>
    ''' Rebuilds the drag base cache from scratch for the drag document, hiding whatever the current
    ''' drag suppresses; without a drag there is nothing to build.
    ''' </summary>
    Private Sub PrepareDragBaseCache()
        DisposeDragBaseCache()
        If dragDocument Is Nothing Then
            Return
        End If

        Dim suppressed As IEnumerable(Of String) = CurrentDragSuppressedRendererIds()
        If suppressed Is Nothing Then
            Return
        End If

        EnsureLayout(dragDocument)
        Dim pageBounds As New RectangleF(
            layoutLeft,
            layoutTop,
            CSng(dragDocument.RenderSpec.PageFormat.WidthMm) * layoutZoom,
            CSng(dragDocument.RenderSpec.PageFormat.HeightMm) * layoutZoom)
        dragBaseCache = renderer.TryCreateDragBaseCache(
            dragDocument, pageBounds, True, ClientSize, BackColor, suppressed)
    End Sub

    ''' <summary>
    ''' Ids hidden from the base sheet during a drag: the overlay's own list for dimensions, the
    ''' "user:" id for annotations, or Nothing when no drag is set up.
    ''' </summary>
    Private Function CurrentDragSuppressedRendererIds() As IEnumerable(Of String)
        If Not String.IsNullOrEmpty(dragDimensionKey) AndAlso dragDimensionOverlay IsNot Nothing Then
            Return dragDimensionOverlay.SuppressedRendererIds
        End If

        If Not String.IsNullOrEmpty(dragAnnotationId) Then
            Return New String() {"user:" & dragAnnotationId}
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Checks the cache against every key (document, target rectangle, size, background and
    ''' suppressed ids). A mismatch disposes the cache as a side effect, so the caller draws
    ''' uncached and the next prepare call builds a fresh one.
    ''' </summary>
    Private Function DragBaseCacheIsCurrent(ByVal document As DalvaTec.DrawingCore.SheetDocument,
        ByVal target As RectangleF,
        ByVal suppressedRendererIds As IEnumerable(Of String)) As Boolean
        If dragBaseCache Is Nothing Then
            Return False
        End If
        If dragBaseCache.Matches(document, target, True, ClientSize, BackColor, suppressedRendererIds) Then
            Return True
        End If

        DisposeDragBaseCache()
        Return False
    End Function

    ''' <summary>
    ''' The field is cleared before Dispose runs, so a throwing Dispose cannot leave a disposed
    ''' cache referenced.
    ''' </summary>
    Private Sub DisposeDragBaseCache()
        Dim cache As DalvaTec.DrawingCore.CubeSheetRenderer.DragBaseCache = dragBaseCache
        dragBaseCache = Nothing
        If cache IsNot Nothing Then
            cache.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Updates hover and gesture feedback. A pan follows the middle button; a view icon under the
    ''' pointer takes priority; placement stages rebuild the preview ink; other pick stages refresh
    ''' hover; and an active left-button drag re-plans its offset and swaps in a new overlay.
    ''' </summary>
    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If panning Then
            If (e.Button And MouseButtons.Middle) <> MouseButtons.None Then
                ' The new offset is the pan offset at the start of the pan plus the total mouse
                ' travel. Example: start offset 10, pressed at x 200, now at x 260 gives 70.
                panOffsetX = panStartOffsetX + e.X - panStart.X
                panOffsetY = panStartOffsetY + e.Y - panStart.Y
                Invalidate()
            End If
            Return
        End If

        If Not HasActiveAnnotationDrag() Then
            Dim annotationViewDocument As DalvaTec.DrawingCore.SheetDocument = editor.CurrentPreviewDocument()
            ' Hovering an icon shows the hand cursor and hides pick feedback, which matches what a
            ' click there would do.
            If annotationViewDocument IsNot Nothing AndAlso HitTestAnnotationViewEdit(annotationViewDocument, e.Location) IsNot Nothing Then
                ClearPlacementInk()
                hoverPickCandidate = Nothing
                hoverLeaderTextPoint = Nothing
                Cursor = Cursors.Hand
                Invalidate()
                Return
            End If
        End If

        If IsPlacementStage(editor.PickStage) AndAlso Not HasActiveAnnotationDrag() Then
            Cursor = Cursors.Cross
            ' A missing or disposed result, or a pick the host no longer considers current, clears
            ' the preview instead of building one.
            Dim placementResult As DalvaTec.DrawingCore.ProjectionSheetBuildResult = editor.CurrentPreviewResult()
            If placementResult Is Nothing OrElse placementResult.IsDisposed _
                OrElse placementResult.Document Is Nothing OrElse Not editor.ProjectionPickIsCurrent() Then
                ClearPlacementInk()
                hoverPickCandidate = Nothing
                hoverLeaderTextPoint = Nothing
                UpdatePickCursor()
                Invalidate()
                Return
            End If
            Dim placementDocument As DalvaTec.DrawingCore.SheetDocument = placementResult.Document
            EnsureLayout(placementDocument)
            Dim placementPoint As DalvaTec.DrawingCore.PaperPoint2 = ScreenToPaper(e.Location, placementDocument)
            Dim currentStage As ProjectionElementPickStage = editor.PickStage
            Dim placementPreview As DalvaTec.DrawingCore.SheetDocument = Nothing
            Try
                If currentStage = ProjectionElementPickStage.DimensionPlacement Then
                    placementPreview = editor.CreateDimensionPlacementInk(
                        annotationInkRenderer, placementPoint)
                Else
                    placementPreview = editor.CreateLevelPlacementInk(annotationInkRenderer, placementPoint)
                End If
                ' Building the ink calls back into the host, which may rebuild the preview or
                ' change stage; in that case the freshly built ink is discarded rather than stored
                ' against a stale result.
                If Not ReferenceEquals(editor.CurrentPreviewResult(), placementResult) _
                    OrElse editor.PickStage <> currentStage Then
                    DisposeAnnotationInk(placementPreview)
                    placementPreview = Nothing
                    ClearPlacementInk()
                    UpdatePickCursor()
                    Invalidate()
                    Return
                End If

                ' The new ink is published before the old ink is disposed, so the fields never
                ' point at disposed geometry.
                PreparePlacementBaseCache(placementResult)
                Dim oldPlacementInk As DalvaTec.DrawingCore.SheetDocument = Me.placementInk
                Me.placementInk = placementPreview
                Me.placementResult = placementResult
                placementPreview = Nothing
                DisposeAnnotationInk(oldPlacementInk)
            Catch ex As Exception
                DisposeAnnotationInk(placementPreview)
                ClearPlacementInk()
                ' Errors raised after the pick stopped being current are expected during stage
                ' changes and only refresh the cursor; other errors are reported to the host.
                If Not editor.ProjectionPickIsCurrent() Then
                    UpdatePickCursor()
                Else
                    Try
                        editor.ReportCanvasError(ex.Message)
                    Catch
                    End Try
                End If
            End Try
            hoverPickCandidate = Nothing
            hoverLeaderTextPoint = Nothing
            UpdatePickCursor()
            Invalidate()
            Return
        End If

        ' Outside placement, any pick stage shows a crosshair and refreshes hover: nothing for
        ' free text, the raw paper point for leader text, and the first hit-test candidate for
        ' other stages.
        If editor.PickStage <> ProjectionElementPickStage.None AndAlso Not HasActiveAnnotationDrag() Then
            Cursor = Cursors.Cross
            Dim pickDocument As DalvaTec.DrawingCore.SheetDocument = editor.CurrentPreviewDocument()
            If pickDocument Is Nothing Then
                hoverPickCandidate = Nothing
                hoverLeaderTextPoint = Nothing
            Else
                EnsureLayout(pickDocument)
                If editor.PickStage = ProjectionElementPickStage.FreeTextPosition Then
                    hoverPickCandidate = Nothing
                    hoverLeaderTextPoint = Nothing
                    editor.ProjectionPickIsCurrent()
                ElseIf editor.PickStage = ProjectionElementPickStage.LeaderText Then
                    hoverPickCandidate = Nothing
                    hoverLeaderTextPoint = If(editor.ProjectionPickIsCurrent(),
                        ScreenToPaper(e.Location, pickDocument), Nothing)
                Else
                    hoverLeaderTextPoint = Nothing
                    Try
                        hoverPickCandidate = editor.HitTestProjection(
                            ScreenToPaper(e.Location, pickDocument), 6.0 / layoutZoom).FirstOrDefault()
                    Catch
                        hoverPickCandidate = Nothing
                    End Try
                End If
            End If
            UpdatePickCursor()
            Invalidate()
            Return
        ElseIf Cursor Is Cursors.Cross OrElse Cursor Is Cursors.Hand Then
            Cursor = Cursors.Default
        End If

        ' Moves in a drag only take effect while the left button is held; a pick stage or a
        ' rebuilt result ends the drag instead.
        If HasActiveAnnotationDrag() AndAlso (e.Button And MouseButtons.Left) <> MouseButtons.None Then
            If editor.PickStage <> ProjectionElementPickStage.None _
                OrElse Not ReferenceEquals(editor.CurrentPreviewResult(), dragResult) Then
                AbortAnnotationDrag()
                Return
            End If
            ' The offset is always taken from dragStart at the drag's own zoom, so rounding does
            ' not build up over many move events.
            Dim manualOffset As DalvaTec.DrawingCore.PaperPoint2 =
                ScreenDeltaToManualOffset(e.X - dragStart.X, e.Y - dragStart.Y, dragZoom)
            Dim newOverlay As DalvaTec.DrawingCore.SheetDocument = Nothing
            Dim newDimensionOverlay As DalvaTec.DrawingCore.ProjectionDimensionDragOverlay = Nothing
            Dim offsetPlan As ProjectionAnnotationCanvasOffsetPlan
            Try
                If Not String.IsNullOrEmpty(dragDimensionKey) Then
                    ' The host returns a snapped or aligned offset using a 6 px tolerance in
                    ' millimetres; holding Alt asks it to skip alignment.
                    offsetPlan = editor.PlanDimensionOffset(
                        dragDimensionKey,
                        manualOffset,
                        6.0 / dragZoom,
                        AlignmentBypassed())
                Else
                    offsetPlan = editor.PlanCanvasOffset(
                        dragAnnotationId,
                        manualOffset,
                        6.0 / dragZoom,
                        AlignmentBypassed())
                End If
                ' Planning can rebuild the preview, so the result is checked both before and after
                ' the new overlay is built.
                If Not ReferenceEquals(editor.CurrentPreviewResult(), dragResult) Then
                    AbortAnnotationDrag()
                    Return
                End If
                If Not String.IsNullOrEmpty(dragDimensionKey) Then
                    newDimensionOverlay = annotationInkRenderer.CreateDimensionDragOverlay(
                        dragResult, dragDimensionKey, offsetPlan.AdjustedDelta)
                Else
                    newOverlay = annotationInkRenderer.CreateAnnotationDragInk(
                        dragResult, dragAnnotationId, offsetPlan.AdjustedDelta)
                End If
                If Not ReferenceEquals(editor.CurrentPreviewResult(), dragResult) Then
                    DisposeAnnotationInk(newOverlay)
                    DisposeDimensionOverlay(newDimensionOverlay)
                    newOverlay = Nothing
                    newDimensionOverlay = Nothing
                    AbortAnnotationDrag()
                    Return
                End If
            Catch ex As Exception
                DisposeAnnotationInk(newOverlay)
                DisposeDimensionOverlay(newDimensionOverlay)
                AbortAnnotationDrag()
                Try
                    editor.ReportCanvasError(ex.Message)
                Catch
                End Try
                Return
            End Try

            ' Swap-then-dispose, so the fields never hold disposed geometry even if a dispose call
            ' throws.
            Dim oldOverlay As DalvaTec.DrawingCore.SheetDocument = dragInk
            Dim oldDimensionOverlay As DalvaTec.DrawingCore.ProjectionDimensionDragOverlay = dragDimensionOverlay
            dragInk = newOverlay
            dragDimensionOverlay = newDimensionOverlay
            dragOffsetPlan = offsetPlan
            dragCurrent = e.Location
            DisposeAnnotationInk(oldOverlay)
            DisposeDimensionOverlay(oldDimensionOverlay)
            Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Finishes gestures. A left release completes an anchor grip; a middle release commits the
    ''' pan; a left release of a drag re-plans the final offset from the release point and asks the
    ''' host to apply it.
    ''' </summary>
    Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        If e.Button = MouseButtons.Left AndAlso anchorGripCaptureActive Then
            CompleteAnnotationAnchorGrip(e.Location)
            Return
        End If
        If e.Button = MouseButtons.Middle AndAlso panning Then
            ' The final pan offset uses the release point, then capture is released under
            ' endingDrag so it is not treated as a cancel.
            panOffsetX = panStartOffsetX + e.X - panStart.X
            panOffsetY = panStartOffsetY + e.Y - panStart.Y
            endingDrag = True
            Try
                Capture = False
            Finally
                endingDrag = False
            End Try
            EndPan(restoreStart:=False)
            Return
        End If
        If e.Button = MouseButtons.Left AndAlso HasActiveAnnotationDrag() Then
            If editor.PickStage <> ProjectionElementPickStage.None Then
                AbortAnnotationDrag()
                Return
            End If
            dragCurrent = e.Location
            Dim annotationId As String = dragAnnotationId
            Dim dimensionKey As String = dragDimensionKey
            ' delta is the vertical pixel component, paired with deltaX; both are measured from
            ' dragStart.
            Dim deltaX As Integer = dragCurrent.X - dragStart.X
            Dim delta As Integer = dragCurrent.Y - dragStart.Y
            Dim zoom As Double = dragZoom
            Dim document As DalvaTec.DrawingCore.SheetDocument = dragDocument
            endingDrag = True
            Try
                Capture = False
            Finally
                endingDrag = False
            End Try

            ' A click without movement ends the drag without any edit; CancelDrag still closes a
            ' dimension session.
            If deltaX = 0 AndAlso delta = 0 Then
                CancelDrag()
                Return
            End If
            ' The edit is only applied against the same result and document the drag started on.
            If Not ReferenceEquals(editor.CurrentPreviewResult(), dragResult) _
                OrElse Not ReferenceEquals(dragResult.Document, document) Then
                CancelDrag()
                Return
            End If

            ' The offset is planned again from the release position instead of reusing the last
            ' move's plan, so the applied offset matches where the button was released.
            Dim offsetPlan As ProjectionAnnotationCanvasOffsetPlan
            Try
                If Not String.IsNullOrEmpty(dimensionKey) Then
                    offsetPlan = editor.PlanDimensionOffset(
                        dimensionKey,
                        ScreenDeltaToManualOffset(deltaX, delta, zoom),
                        6.0 / zoom,
                        AlignmentBypassed())
                Else
                    offsetPlan = editor.PlanCanvasOffset(
                        annotationId,
                        ScreenDeltaToManualOffset(deltaX, delta, zoom),
                        6.0 / zoom,
                        AlignmentBypassed())
                End If
            Catch ex As Exception
                AbortAnnotationDrag()
                Try
                    editor.ReportCanvasError(ex.Message)
                Catch
                End Try
                Return
            End Try

            If Not ReferenceEquals(editor.CurrentPreviewResult(), dragResult) Then
                AbortAnnotationDrag()
                Return
            End If
            Dim newOffset As DalvaTec.DrawingCore.PaperPoint2 = offsetPlan.AdjustedDelta
            ' Drag state and overlays are cleared before applying, so the preview rebuild the host
            ' may trigger finds no drag left. A zero adjusted offset, for example one snapped back
            ' to the origin, applies nothing.
            CancelDrag()
            If newOffset.X = 0.0 AndAlso newOffset.Y = 0.0 Then
                Return
            End If
            If Not String.IsNullOrEmpty(dimensionKey) Then
                editor.TryApplyDimensionOffset(dimensionKey, newOffset)
            Else
                editor.TryApplyCanvasOffset(annotationId, newOffset)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Wheel zoom is refused during any gesture, because changing the zoom would break the offsets
    ''' those gestures captured.
    ''' </summary>
    Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        If panning OrElse HasActiveAnnotationDrag() _
            OrElse anchorGripCaptureActive OrElse anchorGripMenuPending OrElse e.Delta = 0 Then
            Return
        End If
        Dim document As DalvaTec.DrawingCore.SheetDocument = editor.CurrentPreviewDocument()
        If document IsNot Nothing Then
            ZoomAbout(document, e.Location, e.Delta)
        End If
    End Sub

    ''' <summary>
    ''' ClientSize is part of the cache key and the fit zoom, so a resize makes the cached bitmap
    ''' useless.
    ''' </summary>
    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        DisposeDragBaseCache()
        MyBase.OnResize(e)
    End Sub

    ''' <summary>
    ''' Escape cancels the innermost active state: the grip gesture, then a drag, then a pan (which
    ''' also cancels a pick), then a bare pick stage. Home resets the viewport when no gesture is
    ''' active and is marked handled in both cases.
    ''' </summary>
    Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
        If e.KeyCode = Keys.Escape Then
            If anchorGripCaptureActive OrElse anchorGripMenuPending Then
                CancelAnchorGripGesture()
                e.Handled = True
            ElseIf HasActiveAnnotationDrag() Then
                AbortAnnotationDrag()
                e.Handled = True
            ElseIf panning Then
                ' EndPan runs before capture is released, so the capture-changed handler sees no
                ' pan and does nothing.
                EndPan(restoreStart:=True)
                Capture = False
                If editor.PickStage <> ProjectionElementPickStage.None Then
                    editor.CancelProjectionPick()
                    hoverPickCandidate = Nothing
                End If
                UpdatePickCursor()
                e.Handled = True
            ElseIf editor.PickStage <> ProjectionElementPickStage.None Then
                editor.CancelProjectionPick()
                hoverPickCandidate = Nothing
                hoverLeaderTextPoint = Nothing
                UpdatePickCursor()
                e.Handled = True
            End If
        ElseIf e.KeyCode = Keys.Home Then
            If Not panning AndAlso Not HasActiveAnnotationDrag() AndAlso Not anchorGripCaptureActive AndAlso
                Not anchorGripMenuPending Then
                ResetViewport()
            End If
            e.Handled = True
        End If
        MyBase.OnKeyDown(e)
    End Sub

    ''' <summary>
    ''' Leaving the control drops hover and placement previews, because they depend on a pointer
    ''' position that is no longer known.
    ''' </summary>
    Protected Overrides Sub OnMouseLeave(ByVal e As EventArgs)
        MyBase.OnMouseLeave(e)
        hoverPickCandidate = Nothing
        hoverLeaderTextPoint = Nothing
        ClearPlacementInk()
        Cursor = Cursors.Default
        Invalidate()
    End Sub

    Private Sub UpdatePickCursor()
        Cursor = If(editor.PickStage = ProjectionElementPickStage.None, Cursors.Default, Cursors.Cross)
    End Sub

    ''' <summary>
    ''' Loss of capture that the canvas did not cause, such as another window taking the mouse,
    ''' cancels every gesture that depended on capture. The pan goes back to its start point.
    ''' </summary>
    Protected Overrides Sub OnMouseCaptureChanged(ByVal e As EventArgs)
        MyBase.OnMouseCaptureChanged(e)
        If Not endingDrag AndAlso Not endingAnchorGripCapture AndAlso Not Capture Then
            If anchorGripCaptureActive Then
                CancelAnchorGripGesture()
            End If
            If HasActiveAnnotationDrag() Then
                CancelDrag()
            End If
            If panning Then
                EndPan(restoreStart:=True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Resolves an anchor-grip release by hit-testing the release point. No hit cancels the
    ''' gesture. One hit is accepted, and a refused pick that leaves the host in a stage is
    ''' cancelled. Several hits release capture and open the menu, keeping the gesture pending.
    ''' </summary>
    Private Sub CompleteAnnotationAnchorGrip(ByVal location As Point)
        Dim document As DalvaTec.DrawingCore.SheetDocument = editor.CurrentPreviewDocument()
        If document Is Nothing OrElse Not editor.ProjectionPickIsCurrent() Then
            CancelAnchorGripGesture()
            Return
        End If

        EnsureLayout(document)
        Dim candidates As IReadOnlyList(Of DalvaTec.DrawingCore.ProjectionPickCandidate)
        Try
            candidates = editor.HitTestProjection(
                ScreenToPaper(location, document), 6.0 / layoutZoom)
        Catch
            CancelAnchorGripGesture()
            Return
        End Try

        If candidates.Count = 0 Then
            CancelAnchorGripGesture()
            Return
        End If

        If candidates.Count = 1 Then
            If Not editor.AcceptProjectionPick(candidates(0)) _
                AndAlso editor.PickStage <> ProjectionElementPickStage.None Then
                editor.CancelProjectionPick()
            End If
            ReleaseAnchorGripCapture()
            hoverPickCandidate = Nothing
            UpdatePickCursor()
            Invalidate()
            Return
        End If

        ' Capture is released before the menu opens so the menu can receive input; the pending
        ' flag keeps Escape and the menu close handler able to cancel the gesture.
        ReleaseAnchorGripCapture()
        anchorGripMenuPending = True
        ShowProjectionPickMenu(candidates, location, True)
        UpdatePickCursor()
        Invalidate()
    End Sub

    ''' <summary>
    ''' Releases grip capture under endingAnchorGripCapture so the release is not seen as external;
    ''' it does nothing when no grip capture is active.
    ''' </summary>
    Private Sub ReleaseAnchorGripCapture()
        If Not anchorGripCaptureActive Then
            Return
        End If

        anchorGripCaptureActive = False
        endingAnchorGripCapture = True
        Try
            If Capture Then
                Capture = False
            End If
        Finally
            endingAnchorGripCapture = False
        End Try
    End Sub

    ''' <summary>
    ''' wasActive is read before any state is cleared, so the host pick is only cancelled when a
    ''' grip gesture really was open; a repaint is requested only in that case.
    ''' </summary>
    Private Sub CancelAnchorGripGesture()
        Dim wasActive As Boolean = anchorGripCaptureActive OrElse anchorGripMenuPending
        anchorGripMenuPending = False
        pickMenu.Close()
        pickMenu.Items.Clear()
        ReleaseAnchorGripCapture()
        If wasActive AndAlso editor.PickStage <> ProjectionElementPickStage.None Then
            editor.CancelProjectionPick()
        End If
        hoverPickCandidate = Nothing
        hoverLeaderTextPoint = Nothing
        UpdatePickCursor()
        If wasActive Then
            Invalidate()
        End If
    End Sub

    Private Sub ProjectionPickMenuClosed(ByVal sender As Object, ByVal e As ToolStripDropDownClosedEventArgs)
        ' A close caused by clicking an item is left to the item's own handler, which resolves the
        ' pick.
        If anchorGripMenuPending AndAlso e.CloseReason <> ToolStripDropDownCloseReason.ItemClicked Then
            CancelAnchorGripGesture()
        End If
    End Sub

    ''' <summary>
    ''' Takes a snapshot of the drag, clears every drag field, then closes any dimension session
    ''' with the owning result. Exceptions from the host are swallowed, and the overlays are
    ''' disposed in Finally either way.
    ''' </summary>
    Private Sub CancelDrag()
        DisposeDragBaseCache()
        Dim oldOverlay As DalvaTec.DrawingCore.SheetDocument = dragInk
        Dim oldDimensionOverlay As DalvaTec.DrawingCore.ProjectionDimensionDragOverlay = dragDimensionOverlay
        Dim dimensionKey As String = dragDimensionKey
        Dim owner As DalvaTec.DrawingCore.ProjectionSheetBuildResult = dragResult
        dragInk = Nothing
        dragDimensionOverlay = Nothing
        dragResult = Nothing
        dragAnnotationId = Nothing
        dragDimensionKey = Nothing
        dragStart = Point.Empty
        dragCurrent = Point.Empty
        dragZoom = 0.0
        dragOffsetPlan = Nothing
        dragDocument = Nothing
        Try
            If Not String.IsNullOrEmpty(dimensionKey) Then
                editor.EndDimensionDrag(dimensionKey, owner)
            End If
        Catch
        Finally
            DisposeAnnotationInk(oldOverlay)
            DisposeDimensionOverlay(oldDimensionOverlay)
        End Try
        Invalidate()
    End Sub

    ''' <summary>
    ''' Releases the placement preview and its base cache; it does nothing when there is no preview.
    ''' </summary>
    Private Sub ClearPlacementInk()
        If placementInk Is Nothing AndAlso placementResult Is Nothing Then
            Return
        End If

        Dim oldInk As DalvaTec.DrawingCore.SheetDocument = placementInk
        placementInk = Nothing
        placementResult = Nothing
        DisposeDragBaseCache()
        DisposeAnnotationInk(oldInk)
    End Sub

    ''' <summary>
    ''' Disposes overlay geometry and then empties its collections in Finally, so the lists are
    ''' cleared even when Dispose throws; that exception still reaches the caller.
    ''' </summary>
    Private Shared Sub DisposeAnnotationInk(ByVal value As DalvaTec.DrawingCore.SheetDocument)
        If value Is Nothing Then
            Return
        End If
        Try
            value.Dispose()
        Finally
            value.Lines.Clear()
            value.Curves.Clear()
            value.Polygons.Clear()
            value.TextPaths.Clear()
            value.Warnings.Clear()
            value.ClearViewLayouts()
        End Try
    End Sub

    ''' <summary>
    ''' The document is read before Dispose so its collections can still be cleared afterwards.
    ''' </summary>
    Private Shared Sub DisposeDimensionOverlay(
        ByVal value As DalvaTec.DrawingCore.ProjectionDimensionDragOverlay)
        If value Is Nothing Then
            Return
        End If

        Dim document As DalvaTec.DrawingCore.SheetDocument = value.Document
        Try
            value.Dispose()
        Finally
            document.Lines.Clear()
            document.Curves.Clear()
            document.Polygons.Clear()
            document.TextPaths.Clear()
            document.Warnings.Clear()
            document.ClearViewLayouts()
        End Try
    End Sub

    ''' <summary>
    ''' A drag is active when either identifier is set; the other drag fields may be stale.
    ''' </summary>
    Private Function HasActiveAnnotationDrag() As Boolean
        Return Not String.IsNullOrEmpty(dragAnnotationId) OrElse Not String.IsNullOrEmpty(dragDimensionKey)
    End Function

    ''' <summary>
    ''' Returns early only when every drag field is empty. Otherwise it releases capture under
    ''' endingDrag and then runs CancelDrag in Finally, so a capture error cannot leave drag state
    ''' behind.
    ''' </summary>
    Private Sub AbortAnnotationDrag()
        If String.IsNullOrEmpty(dragAnnotationId) AndAlso String.IsNullOrEmpty(dragDimensionKey) AndAlso
            dragOffsetPlan Is Nothing AndAlso dragDocument Is Nothing AndAlso
            dragResult Is Nothing AndAlso dragInk Is Nothing AndAlso dragDimensionOverlay Is Nothing Then
            Return
        End If

        endingDrag = True
        Try
            If Capture Then
                Capture = False
            End If
        Finally
            endingDrag = False
            CancelDrag()
        End Try
    End Sub

    Private Function DragScreenOffset() As PointF
        If dragOffsetPlan Is Nothing Then
            Return New PointF(CSng(dragCurrent.X - dragStart.X), CSng(dragCurrent.Y - dragStart.Y))
        End If

        Return New PointF(
            CSng(dragOffsetPlan.AdjustedDelta.X * dragZoom),
            CSng(dragOffsetPlan.AdjustedDelta.Y * dragZoom))
    End Function

    ''' <summary>
    ''' The guide is drawn only for the document being dragged, and points that fail to convert to
    ''' finite screen coordinates are skipped.
    ''' </summary>
    Private Sub DrawAlignmentGuide(ByVal graphics As Graphics, ByVal document As DalvaTec.DrawingCore.SheetDocument)
        If dragOffsetPlan Is Nothing OrElse dragOffsetPlan.Guide Is Nothing _
            OrElse Not ReferenceEquals(document, dragDocument) Then
            Return
        End If

        Dim startPoint As PointF = ToScreenPoint(dragOffsetPlan.Guide.StartPoint, document)
        Dim endPoint As PointF = ToScreenPoint(dragOffsetPlan.Guide.EndPoint, document)
        If Not IsFinite(startPoint) OrElse Not IsFinite(endPoint) Then
            Return
        End If

        Using pen As New Pen(Color.FromArgb(205, 44, 106, 160), 1.0F)
            pen.DashStyle = Drawing2D.DashStyle.Dash
            graphics.DrawLine(pen, startPoint, endPoint)
        End Using
    End Sub

    Private Shared Function AlignmentBypassed() As Boolean
        ' Alt held at plan time turns off alignment snapping in the host's offset planning.
        Return (Control.ModifierKeys And Keys.Alt) = Keys.Alt
    End Function

    ''' <summary>
    ''' Stops panning; restoreStart puts back the offsets from the start of the pan, which is used
    ''' for cancels, while a commit keeps the current offsets.
    ''' </summary>
    Private Sub EndPan(ByVal restoreStart As Boolean)
        If restoreStart Then
            panOffsetX = panStartOffsetX
            panOffsetY = panStartOffsetY
        End If
        panning = False
        panStart = Point.Empty
        panStartOffsetX = 0.0F
        panStartOffsetY = 0.0F
        Invalidate()
    End Sub

    ''' <summary>
    ''' Zero zoom means fit mode, so this returns to the fitted, centred page; it is refused during
    ''' any gesture.
    ''' </summary>
    Private Sub ResetViewport()
        If panning OrElse HasActiveAnnotationDrag() OrElse anchorGripCaptureActive OrElse anchorGripMenuPending Then
            Return
        End If
        DisposeDragBaseCache()
        paperZoomValue = 0.0
        panOffsetX = 0.0F
        panOffsetY = 0.0F
        Invalidate()
    End Sub

    ''' <summary>
    ''' Zooms on a log scale relative to the fit zoom, at 1.2× per 120 wheel units, clamped to
    ''' 0.25–32× fit, while keeping the paper point under the cursor fixed. Example: fit 2 px/mm,
    ''' current 2, delta +120 gives 2.4; with layoutLeft 100 and cursor x 400, the new left is 400 −
    ''' 300×1.2 = 40.
    ''' </summary>
    Private Sub ZoomAbout(ByVal document As DalvaTec.DrawingCore.SheetDocument,
                          ByVal cursor As Point,
                          ByVal wheelDelta As Integer)
        DisposeDragBaseCache()
        EnsureLayout(document)
        Dim fitZoom As Double = CalculateFitZoom(document)
        Dim currentZoom As Double = layoutZoom
        If fitZoom <= 0.0 OrElse currentZoom <= 0.0 Then
            Return
        End If

        Dim minimumLogZoom As Double = Math.Log(0.25)
        Dim maximumLogZoom As Double = Math.Log(32.0)
        Dim candidateLogZoom As Double =
            Math.Log(currentZoom / fitZoom) + (wheelDelta / 120.0) * Math.Log(1.2)
        Dim candidateScale As Double
        If candidateLogZoom <= minimumLogZoom Then
            candidateScale = 0.25
        ElseIf candidateLogZoom >= maximumLogZoom Then
            candidateScale = 32.0
        Else
            candidateScale = Math.Exp(candidateLogZoom)
        End If
        Dim candidateZoom As Double = fitZoom * candidateScale
        Dim scaleFactor As Double = candidateZoom / currentZoom
        Dim anchoredX As Double = cursor.X - (cursor.X - layoutLeft) * scaleFactor
        Dim anchoredY As Double = cursor.Y - (cursor.Y - layoutTop) * scaleFactor
        Dim pageWidth As Double = document.RenderSpec.PageFormat.WidthMm
        Dim pageHeight As Double = document.RenderSpec.PageFormat.HeightMm

        paperZoomValue = candidateZoom
        ' The pan is solved backwards from EnsureLayout's centring formula, so the next layout
        ' pass puts the page's left edge exactly at anchoredX.
        panOffsetX = CSng(anchoredX - (ClientSize.Width - pageWidth * candidateZoom) / 2.0)
        panOffsetY = CSng(anchoredY - (ClientSize.Height - pageHeight * candidateZoom) / 2.0)
        Invalidate()
    End Sub

    ''' <summary>
    ''' Derives the effective zoom and the page origin: the page is centred in the client area and
    ''' then shifted by the pan. Example: width 800, page 420 mm at 1.5 px/mm is 630 px, so left =
    ''' 85 + panOffsetX.
    ''' </summary>
    Private Sub EnsureLayout(ByVal document As DalvaTec.DrawingCore.SheetDocument)
        Dim pageWidth As Double = document.RenderSpec.PageFormat.WidthMm
        Dim pageHeight As Double = document.RenderSpec.PageFormat.HeightMm
        Dim zoom As Double = If(paperZoomValue > 0.0, paperZoomValue, CalculateFitZoom(document))

        layoutZoom = CSng(zoom)
        layoutLeft = CSng((ClientSize.Width - pageWidth * zoom) / 2.0) + panOffsetX
        layoutTop = CSng((ClientSize.Height - pageHeight * zoom) / 2.0) + panOffsetY
    End Sub

    ''' <summary>
    ''' Largest zoom that fits the page inside the client area minus a 12 px margin on each side.
    ''' Example: 800×600 client, 297×210 mm page gives min(776/297, 576/210) ≈ 2.61 px/mm.
    ''' </summary>
    Private Function CalculateFitZoom(ByVal document As DalvaTec.DrawingCore.SheetDocument) As Double
        Dim pageWidth As Double = document.RenderSpec.PageFormat.WidthMm
        Dim pageHeight As Double = document.RenderSpec.PageFormat.HeightMm
        Dim availableWidth As Double = Math.Max(1.0, ClientSize.Width - 24.0)
        Dim availableHeight As Double = Math.Max(1.0, ClientSize.Height - 24.0)
        Return Math.Min(availableWidth / pageWidth, availableHeight / pageHeight)
    End Function

    ''' <summary>
    ''' The paper rectangle's larger Y (its Bottom) maps to the screen top, because paper Y rises
    ''' while screen Y falls.
    ''' </summary>
    Private Function ToScreenBounds(ByVal bounds As RectangleF,
                                   ByVal document As DalvaTec.DrawingCore.SheetDocument) As RectangleF
        Dim pageHeight As Double = document.RenderSpec.PageFormat.HeightMm
        Return RectangleF.FromLTRB(
            layoutLeft + bounds.Left * layoutZoom,
            layoutTop + CSng(pageHeight - bounds.Bottom) * layoutZoom,
            layoutLeft + bounds.Right * layoutZoom,
            layoutTop + CSng(pageHeight - bounds.Top) * layoutZoom)
    End Function

    ''' <summary>
    ''' Maps a paper point to screen pixels; values that are non-finite or too large for Single come
    ''' back as a NaN point, which callers test with IsFinite.
    ''' </summary>
    Private Function ToScreenPoint(ByVal point As DalvaTec.DrawingCore.PaperPoint2,
                                  ByVal document As DalvaTec.DrawingCore.SheetDocument) As PointF
        Dim x As Double = layoutLeft + point.X * layoutZoom
        Dim y As Double = layoutTop + (document.RenderSpec.PageFormat.HeightMm - point.Y) * layoutZoom
        If Not IsFinite(x) OrElse Not IsFinite(y) _
            OrElse Math.Abs(x) > Single.MaxValue OrElse Math.Abs(y) > Single.MaxValue Then
            Return New PointF(Single.NaN, Single.NaN)
        End If

        Return New PointF(CSng(x), CSng(y))
    End Function

    ''' <summary>
    ''' Finds the draggable owner whose ink lies closest to the pointer. Lines count within 6 px of
    ''' their stroke edge; polygons count when the pointer is inside or within 6 px of an edge; ties
    ''' are broken by ConsiderInkHit.
    ''' </summary>
    Private Function HitTestAnnotationInk(ByVal result As DalvaTec.DrawingCore.ProjectionSheetBuildResult,
        ByVal location As Point) As String
        Dim document As DalvaTec.DrawingCore.SheetDocument = result.Document
        Dim bestId As String = Nothing
        Dim bestOutsideInk As Double = Double.MaxValue
        Dim bestGeometryDistance As Double = Double.MaxValue
        Dim bestIsPolygon As Boolean
        Dim bestIndex As Integer = -1

        For index As Integer = 0 To document.Lines.Count - 1
            Dim line As DalvaTec.DrawingCore.SheetLine = document.Lines(index)
            Dim typedDimension As Boolean
            If Not TryResolveDragRoute(result, line.DimensionId, typedDimension) _
                OrElse Not IsFinite(line.Thickness) OrElse line.Thickness < 0.0 Then
                Continue For
            End If
            Dim pointA As PointF = ToScreenPoint(line.A, document)
            Dim pointB As PointF = ToScreenPoint(line.B, document)
            If Not IsFinite(pointA) OrElse Not IsFinite(pointB) Then
                Continue For
            End If
            Dim geometryDistance As Double = PointSegmentDistance(location.X, location.Y, pointA.X, pointA.Y, pointB.X, pointB.Y)
            Dim inkRadius As Double = line.Thickness * layoutZoom * 0.5
            If Not IsFinite(geometryDistance) OrElse Not IsFinite(inkRadius) OrElse geometryDistance > 6.0 + inkRadius Then
                Continue For
            End If
            ' Distance past the stroke edge, zero on the stroke. Example: 4 px from the centreline
            ' of a 0.5 mm line at 4 px/mm (1 px radius) gives 3.
            ConsiderInkHit(line.DimensionId, Math.Max(0.0, geometryDistance - inkRadius), geometryDistance, False, index,
                           bestId, bestOutsideInk, bestGeometryDistance, bestIsPolygon, bestIndex)
        Next

        For index As Integer = 0 To document.Polygons.Count - 1
            Dim polygon As DalvaTec.DrawingCore.SheetPolygon = document.Polygons(index)
            Dim typedDimension As Boolean
            If Not TryResolveDragRoute(result, polygon.DimensionId, typedDimension) OrElse polygon.Points Is Nothing OrElse polygon.Points.Length = 0 Then
                Continue For
            End If
            Dim points() As PointF = ScreenPolygonPoints(polygon, document)
            If points Is Nothing Then
                Continue For
            End If
            ' Fewer than three points cannot enclose an area, so those polygons use only their
            ' edge distance.
            Dim outsideInk As Double = If(points.Length >= 3 AndAlso PointInPolygon(location.X, location.Y, points),
                0.0, PolygonEdgeDistance(location.X, location.Y, points))
            If Not IsFinite(outsideInk) OrElse outsideInk > 6.0 Then
                Continue For
            End If
            ConsiderInkHit(polygon.DimensionId, outsideInk, outsideInk, True, index,
                           bestId, bestOutsideInk, bestGeometryDistance, bestIsPolygon, bestIndex)
        Next

        Return bestId
    End Function

    ''' <summary>
    ''' Ranks hits: less distance outside the ink wins, then less distance to the geometry, then a
    ''' polygon beats a line. Between two of the same kind the higher index wins, and at an equal
    ''' index the ordinally smaller id wins. Since both loops count upward, the last-listed
    ''' primitive wins an exact tie.
    ''' </summary>
    Private Shared Sub ConsiderInkHit(ByVal rendererId As String,
        ByVal outsideInk As Double,
        ByVal geometryDistance As Double,
        ByVal isPolygon As Boolean,
        ByVal index As Integer,
        ByRef bestId As String,
        ByRef bestOutsideInk As Double,
        ByRef bestGeometryDistance As Double,
        ByRef bestIsPolygon As Boolean,
        ByRef bestIndex As Integer)
        Dim replaces As Boolean = bestId Is Nothing _
            OrElse outsideInk < bestOutsideInk
        If Not replaces AndAlso outsideInk = bestOutsideInk Then
            replaces = geometryDistance < bestGeometryDistance
            If Not replaces AndAlso geometryDistance = bestGeometryDistance Then
                replaces = If(isPolygon AndAlso Not bestIsPolygon, True,
                    If(isPolygon <> bestIsPolygon OrElse index <= bestIndex,
                        If(isPolygon = bestIsPolygon AndAlso index = bestIndex,
                            String.CompareOrdinal(rendererId, bestId) < 0, False),
                        True))
            End If
        End If
        If replaces Then
            bestId = rendererId
            bestOutsideInk = outsideInk
            bestGeometryDistance = geometryDistance
            bestIsPolygon = isPolygon
            bestIndex = index
        End If
    End Sub

    ''' <summary>
    ''' True only for ids carrying the "user:" prefix, the form user annotations have.
    ''' </summary>
    Private Shared Function IsUserRendererId(ByVal value As String) As Boolean
        Return Not String.IsNullOrEmpty(value) AndAlso value.StartsWith("user:", StringComparison.Ordinal)
    End Function

    ''' <summary>
    ''' The six fixed automatic dimension keys that may be dragged; other automatic dimensions stay
    ''' fixed.
    ''' </summary>
    Private Shared Function IsBasicAutomaticDimensionKey(ByVal value As String) As Boolean
        Select Case value
            Case "gabarit-plan-x", "gabarit-plan-y", "gabarit-part-x",
                 "gabarit-part-z", "gabarit-part-top-x", "gabarit-part-y"
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Decides whether an owner can be dragged, and how. A catalog entry must be available, and
    ''' either automatic with a listed key or a "user:" id; such entries drag as typed dimensions.
    ''' Ids outside the catalog drag as plain annotations only when they carry the "user:" prefix.
    ''' </summary>
    Private Shared Function TryResolveDragRoute(
        ByVal result As DalvaTec.DrawingCore.ProjectionSheetBuildResult,
        ByVal rendererId As String,
        ByRef typedDimension As Boolean) As Boolean
        typedDimension = False
        If result Is Nothing OrElse String.IsNullOrEmpty(rendererId) Then
            Return False
        End If

        Dim catalog As DalvaTec.DrawingCore.ProjectionDimensionDescriptorCatalog = result.DimensionCatalog
        Dim descriptor As DalvaTec.DrawingCore.ProjectionDimensionCatalogEntry = Nothing
        If catalog IsNot Nothing AndAlso catalog.TryGet(rendererId, descriptor) Then
            If Not descriptor.IsAvailable Then
                Return False
            End If
            If descriptor.IsAutomatic Then
                If Not IsBasicAutomaticDimensionKey(rendererId) Then
                    Return False
                End If
            ElseIf Not IsUserRendererId(rendererId) Then
                Return False
            End If
            typedDimension = True
            Return True
        End If

        Return IsUserRendererId(rendererId)
    End Function

    ''' <summary>
    ''' Converts every vertex to screen space, returning Nothing as soon as one vertex is not finite
    ''' so callers skip the whole polygon.
    ''' </summary>
    Private Function ScreenPolygonPoints(ByVal polygon As DalvaTec.DrawingCore.SheetPolygon,
                                       ByVal document As DalvaTec.DrawingCore.SheetDocument) As PointF()

        Dim points(polygon.Points.Length - 1) As PointF
        For index As Integer = 0 To polygon.Points.Length - 1
            points(index) = ToScreenPoint(polygon.Points(index), document)
            If Not IsFinite(points(index)) Then
                Return Nothing
            End If
        Next

        Return points
    End Function

    ''' <summary>
    ''' Bounding box of the points; the caller must pass at least one point.
    ''' </summary>
    Private Shared Function PointBounds(ByVal points() As PointF) As RectangleF
        Dim minimumX As Single = points(0).X
        Dim maximumX As Single = points(0).X
        Dim minimumY As Single = points(0).Y
        Dim maximumY As Single = points(0).Y
        For index As Integer = 1 To points.Length - 1
            minimumX = Math.Min(minimumX, points(index).X)
            maximumX = Math.Max(maximumX, points(index).X)
            minimumY = Math.Min(minimumY, points(index).Y)
            maximumY = Math.Max(maximumY, points(index).Y)
        Next

        Return RectangleF.FromLTRB(minimumX, minimumY, maximumX, maximumY)
    End Function

    ''' <summary>
    ''' One point gives a plain distance. Two points form a single segment, without a duplicate
    ''' closing edge. Three or more are treated as closed, including the edge from the last vertex
    ''' back to the first.
    ''' </summary>
    Private Shared Function PolygonEdgeDistance(ByVal x As Double, ByVal y As Double, ByVal points() As PointF) As Double
        If points.Length = 1 Then
            Return PointDistance(x, y, points(0).X, points(0).Y)
        End If

        Dim result As Double = Double.MaxValue
        For index As Integer = 0 To If(points.Length = 2, 1, points.Length) - 1
            Dim nextIndex As Integer = If(points.Length = 2, 1, (index + 1) Mod points.Length)
            result = Math.Min(result, PointSegmentDistance(x, y, points(index).X, points(index).Y, points(nextIndex).X, points(nextIndex).Y))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Even–odd ray cast toward +X. The half-open Y test counts a vertex on the ray once, and it
    ''' also keeps horizontal edges out of the division.
    ''' </summary>
    Private Shared Function PointInPolygon(ByVal x As Double, ByVal y As Double, ByVal points() As PointF) As Boolean
        Dim result As Boolean
        Dim previous As Integer = points.Length - 1
        For current As Integer = 0 To points.Length - 1
            Dim currentY As Double = points(current).Y
            Dim previousY As Double = points(previous).Y
            If (currentY > y) <> (previousY > y) Then
                Dim intersectionX As Double = points(current).X + (y - currentY) * (points(previous).X - points(current).X) / (previousY - currentY)
                If x < intersectionX Then
                    result = Not result
                End If
            End If
            previous = current
        Next
        Return result
    End Function

    ''' <summary>
    ''' Projects onto the segment and clamps to its ends. Example: (5,5) to segment (0,0)–(10,0)
    ''' gives t 0.5 and distance 5; (−3,4) clamps t to 0 and gives 5.
    ''' </summary>
    Private Shared Function PointSegmentDistance(ByVal x As Double, ByVal y As Double,
                                                 ByVal ax As Double, ByVal ay As Double,
                                                 ByVal bx As Double, ByVal by As Double) As Double
        Dim deltaX As Double = bx - ax
        Dim deltaY As Double = by - ay
        Dim lengthSquared As Double = deltaX * deltaX + deltaY * deltaY
        If lengthSquared <= 0.0 Then
            Return PointDistance(x, y, ax, ay)
        End If
        Dim unclampedParameter As Double = ((x - ax) * deltaX + (y - ay) * deltaY) / lengthSquared
        Dim parameter As Double = Math.Max(0.0, Math.Min(1.0, unclampedParameter))
        Return PointDistance(x, y, ax + parameter * deltaX, ay + parameter * deltaY)
    End Function

    Private Shared Function PointDistance(ByVal x As Double, ByVal y As Double, ByVal targetX As Double, ByVal targetY As Double) As Double
        Dim deltaX As Double = x - targetX
        Dim deltaY As Double = y - targetY
        Return Math.Sqrt(deltaX * deltaX + deltaY * deltaY)
    End Function

    Private Shared Function IsFinite(ByVal value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

    Private Shared Function IsFinite(ByVal point As PointF) As Boolean
        Return IsFinite(CDbl(point.X)) AndAlso IsFinite(CDbl(point.Y))
    End Function

    ''' <summary>
    ''' Inverse of ToScreenPoint; it refreshes layout itself and throws if the zoom is not positive.
    ''' Example: zoom 2, origin (100,50), page height 297, click (300,150) gives (100, 247) mm.
    ''' </summary>
    Private Function ScreenToPaper(ByVal point As Point,
                                  ByVal document As DalvaTec.DrawingCore.SheetDocument) As DalvaTec.DrawingCore.PaperPoint2
        EnsureLayout(document)
        If layoutZoom <= 0.0F Then
            Throw New InvalidOperationException("Масштаб просмотра не задан.")
        End If

        Return New DalvaTec.DrawingCore.PaperPoint2(
            (point.X - layoutLeft) / layoutZoom,
            document.RenderSpec.PageFormat.HeightMm - (point.Y - layoutTop) / layoutZoom)
    End Function

    ''' <summary>
    ''' Single-precision paper-to-screen mapping used for the grip, the pick markers and the guides.
    ''' </summary>
    Private Function ToScreen(ByVal point As DalvaTec.DrawingCore.PaperPoint2,
                             ByVal document As DalvaTec.DrawingCore.SheetDocument) As PointF
        Return New PointF(
            layoutLeft + CSng(point.X) * layoutZoom,
            layoutTop + CSng(document.RenderSpec.PageFormat.HeightMm - point.Y) * layoutZoom)
    End Function

    ''' <summary>
    ''' Every view id found in either bounds map, deduplicated and ordinally sorted. Icon placement
    ''' runs in this order, so earlier views claim slots first.
    ''' </summary>
    Private Function AnnotationViewIds(ByVal document As DalvaTec.DrawingCore.SheetDocument) As IEnumerable(Of String)
        Return document.ViewBoundsById.Keys _
            .Concat(document.ViewInteractionBoundsById.Keys) _
            .Distinct(StringComparer.Ordinal) _
            .OrderBy(Function(viewId) viewId, StringComparer.Ordinal)
    End Function

    ''' <summary>
    ''' Union of a view's drawn bounds and its interaction bounds, whichever exist; false when the
    ''' view has neither.
    ''' </summary>
    Private Function TryGetAnnotationViewPaperEnvelope(ByVal document As DalvaTec.DrawingCore.SheetDocument,
                                                       ByVal viewId As String,
                                                       ByRef bounds As RectangleF) As Boolean
        bounds = RectangleF.Empty
        Dim hasBounds As Boolean
        Dim source As RectangleF
        If document.ViewBoundsById.TryGetValue(viewId, source) Then
            bounds = source
            hasBounds = True
        End If
        If document.ViewInteractionBoundsById.TryGetValue(viewId, source) Then
            bounds = If(hasBounds, RectangleF.Union(bounds, source), source)
            hasBounds = True
        End If
        Return hasBounds
    End Function

    ''' <summary>
    ''' Places one 20 px switch icon per view the host allows to be activated. Each icon must be at
    ''' least 6 px from every view envelope and must not overlap icons placed earlier. The previous
    ''' slot is kept when still safe; otherwise the first safe slot fully inside the client area is
    ''' used, then any safe slot. Nothing is laid out while panning, dragging, or when switching is
    ''' hidden.
    ''' </summary>
    Private Function AnnotationViewEditLayout(ByVal document As DalvaTec.DrawingCore.SheetDocument) As Dictionary(Of String, RectangleF)
        Dim result As New Dictionary(Of String, RectangleF)(StringComparer.Ordinal)
        If document Is Nothing OrElse panning OrElse HasActiveAnnotationDrag() OrElse Not editor.AnnotationViewSwitchVisible Then
            Return result
        End If

        EnsureLayout(document)
        Dim viewEnvelopes As New Dictionary(Of String, RectangleF)(StringComparer.Ordinal)
        For Each rendererId As String In AnnotationViewIds(document)
            Dim paperEnvelope As RectangleF
            If Not TryGetAnnotationViewPaperEnvelope(document, rendererId, paperEnvelope) Then
                Continue For
            End If
            Dim screenEnvelope As RectangleF = ToScreenBounds(paperEnvelope, document)
            ' Envelopes with non-finite edges are left out, so they neither get an icon nor block
            ' other icons.
            If Not IsFinite(screenEnvelope.Left) OrElse Not IsFinite(screenEnvelope.Top) OrElse
                Not IsFinite(screenEnvelope.Right) OrElse Not IsFinite(screenEnvelope.Bottom) Then
                Continue For
            End If
            viewEnvelopes.Add(rendererId, screenEnvelope)
        Next

        Dim occupiedIcons As New List(Of RectangleF)()
        For Each rendererId As String In AnnotationViewIds(document)
            Dim envelope As RectangleF
            If Not editor.CanActivateAnnotationView(rendererId) OrElse Not viewEnvelopes.TryGetValue(rendererId, envelope) Then
                Continue For
            End If
            ' Eight candidate slots: right, left, above and below the view itself, then the same
            ' four sides just beyond the union of all envelopes and placed icons, which lies clear
            ' of everything placed so far.
            Dim centeredLeft As Single = envelope.Left + (envelope.Width - 20.0F) * 0.5F
            Dim neighborhood As RectangleF = envelope
            For Each other As RectangleF In viewEnvelopes.Values
                neighborhood = RectangleF.Union(neighborhood, other)
            Next
            For Each occupied As RectangleF In occupiedIcons
                neighborhood = RectangleF.Union(neighborhood, occupied)
            Next
            Dim candidates() As RectangleF = {
                New RectangleF(envelope.Right + 6.0F, envelope.Top, 20.0F, 20.0F),
                New RectangleF(envelope.Left - 6.0F - 20.0F, envelope.Top, 20.0F, 20.0F),
                New RectangleF(centeredLeft, envelope.Top - 6.0F - 20.0F, 20.0F, 20.0F),
                New RectangleF(centeredLeft, envelope.Bottom + 6.0F, 20.0F, 20.0F),
                New RectangleF(neighborhood.Right + 6.0F, envelope.Top, 20.0F, 20.0F),
                New RectangleF(neighborhood.Left - 6.0F - 20.0F, envelope.Top, 20.0F, 20.0F),
                New RectangleF(centeredLeft, neighborhood.Top - 6.0F - 20.0F, 20.0F, 20.0F),
                New RectangleF(centeredLeft, neighborhood.Bottom + 6.0F, 20.0F, 20.0F)
            }
            Dim selectedIndex As Integer = -1
            Dim previousIndex As Integer
            ' Reusing the previous slot stops icons from jumping between positions as the page
            ' pans or zooms.
            If annotationViewEditPlacementIndexes.TryGetValue(rendererId, previousIndex) _
                AndAlso previousIndex >= 0 AndAlso previousIndex < candidates.Length _
                AndAlso AnnotationViewEditPositionIsSafe(candidates(previousIndex), viewEnvelopes.Values, occupiedIcons, 6.0F) Then
                selectedIndex = previousIndex
            End If
            If selectedIndex < 0 Then
                Dim firstSafeIndex As Integer = -1
                For index As Integer = 0 To candidates.Length - 1
                    Dim candidate As RectangleF = candidates(index)
                    If AnnotationViewEditPositionIsSafe(candidate, viewEnvelopes.Values, occupiedIcons, 6.0F) Then
                        If firstSafeIndex < 0 Then
                            firstSafeIndex = index
                        End If
                        ' Ceiling rounds the slot outward, so only slots fully inside the client
                        ' rectangle count as visible.
                        If ClientRectangle.Contains(Rectangle.Ceiling(candidate)) Then
                            selectedIndex = index
                            Exit For
                        End If
                    End If
                Next
                If selectedIndex < 0 Then
                    selectedIndex = firstSafeIndex
                End If
            End If
            ' When no slot is safe, the view gets no icon and its remembered slot is forgotten.
            If selectedIndex < 0 Then
                annotationViewEditPlacementIndexes.Remove(rendererId)
                Continue For
            End If
            Dim bounds As RectangleF = candidates(selectedIndex)
            annotationViewEditPlacementIndexes(rendererId) = selectedIndex
            result.Add(rendererId, bounds)
            occupiedIcons.Add(bounds)
        Next
        Return result
    End Function

    ''' <summary>
    ''' A slot is safe when it keeps at least gap pixels from every envelope and does not intersect
    ''' any icon placed earlier.
    ''' </summary>
    Private Shared Function AnnotationViewEditPositionIsSafe(ByVal candidate As RectangleF,
                                                             ByVal viewEnvelopes As IEnumerable(Of RectangleF),
                                                             ByVal occupiedIcons As IEnumerable(Of RectangleF),
                                                             ByVal gap As Single) As Boolean
        For Each envelope As RectangleF In viewEnvelopes
            If RectangleDistance(candidate, envelope) < gap Then
                Return False
            End If
        Next
        For Each icon As RectangleF In occupiedIcons
            If candidate.IntersectsWith(icon) Then
                Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>
    ''' Gap between two rectangles, zero when they touch or overlap. Example: a right edge at 100
    ''' and a left edge at 106 on overlapping rows gives 6.
    ''' </summary>
    Private Shared Function RectangleDistance(ByVal first As RectangleF, ByVal second As RectangleF) As Single
        Dim horizontal As Single = Math.Max(0.0F, Math.Max(first.Left - second.Right, second.Left - first.Right))
        Dim vertical As Single = Math.Max(0.0F, Math.Max(first.Top - second.Bottom, second.Top - first.Bottom))
        Return CSng(Math.Sqrt(horizontal * horizontal + vertical * vertical))
    End Function

    ''' <summary>
    ''' Runs the whole layout and returns one view's slot; running the layout also updates the
    ''' remembered slot indexes.
    ''' </summary>
    Private Function TryGetAnnotationViewEditBounds(ByVal document As DalvaTec.DrawingCore.SheetDocument,
                                                   ByVal viewId As String,
                                                   ByRef bounds As RectangleF) As Boolean
        bounds = RectangleF.Empty
        Return Not document Is Nothing AndAlso
            Not String.IsNullOrEmpty(viewId) AndAlso
            AnnotationViewEditLayout(document).TryGetValue(viewId, bounds)
    End Function

    ''' <summary>
    ''' Tests icons in reverse layout order and returns the first whose rectangle contains the
    ''' point, or Nothing.
    ''' </summary>
    Private Function HitTestAnnotationViewEdit(ByVal document As DalvaTec.DrawingCore.SheetDocument,
                                              ByVal location As Point) As String
        Dim iconBounds As Dictionary(Of String, RectangleF) = AnnotationViewEditLayout(document)
        For Each rendererId As String In AnnotationViewIds(document).Reverse()
            Dim bounds As RectangleF
            If iconBounds.TryGetValue(rendererId, bounds) AndAlso bounds.Contains(location) Then
                Return rendererId
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Draws each placed icon with antialiasing, highlighting the host's selected view; the
    ''' previous smoothing mode is restored in Finally.
    ''' </summary>
    Private Sub DrawAnnotationViewEditIcons(ByVal graphics As Graphics,
                                           ByVal document As DalvaTec.DrawingCore.SheetDocument)
        If graphics Is Nothing OrElse document Is Nothing OrElse panning OrElse HasActiveAnnotationDrag() OrElse Not editor.AnnotationViewSwitchVisible Then
            Return
        End If

        Dim iconBounds As Dictionary(Of String, RectangleF) = AnnotationViewEditLayout(document)
        Dim previousSmoothing As Drawing2D.SmoothingMode = graphics.SmoothingMode
        Try
            graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
            For Each rendererId As String In AnnotationViewIds(document)
                Dim bounds As RectangleF
                If iconBounds.TryGetValue(rendererId, bounds) Then
                    DrawAnnotationViewEditIcon(
                        graphics, bounds,
                        String.Equals(editor.SelectedAnnotationViewId, rendererId, StringComparison.Ordinal))
                End If
            Next
        Finally
            graphics.SmoothingMode = previousSmoothing
        End Try
    End Sub

    ''' <summary>
    ''' Filled square with a border and two parallel diagonal strokes; the active icon uses a solid
    ''' blue fill, a thicker border and white strokes.
    ''' </summary>
    Private Shared Sub DrawAnnotationViewEditIcon(ByVal graphics As Graphics,
                                                  ByVal bounds As RectangleF,
                                                  ByVal active As Boolean)
        Dim fillColor As Color = If(active, Color.FromArgb(220, 42, 116, 190),
                                           Color.FromArgb(155, 250, 252, 254))
        Dim borderColor As Color = If(active, Color.FromArgb(245, 18, 82, 142),
                                             Color.FromArgb(190, 74, 88, 102))
        Dim strokeColor As Color = If(active, Color.White,
                                               Color.FromArgb(235, 45, 59, 72))

        Using brush As New SolidBrush(fillColor), border As New Pen(borderColor, If(active, 2.0F, 1.0F)),
            stroke As New Pen(strokeColor, 2.2F)
            stroke.StartCap = Drawing2D.LineCap.Round
            stroke.EndCap = Drawing2D.LineCap.Round
            graphics.FillRectangle(brush, bounds)
            graphics.DrawRectangle(border, bounds.X, bounds.Y, bounds.Width, bounds.Height)
            Dim from As New PointF(bounds.Left + 5.0F, bounds.Bottom - 5.0F)
            Dim target As New PointF(bounds.Right - 5.0F, bounds.Top + 5.0F)
            graphics.DrawLine(stroke, from, target)
            graphics.DrawLine(
                stroke,
                New PointF(from.X + 2.5F, from.Y + 1.0F),
                New PointF(target.X + 1.0F, target.Y + 2.5F))
        End Using
    End Sub

    ''' <summary>
    ''' Draws the grip as a 5 px diamond at its paper point, but only when no pick stage, drag or
    ''' pan is active.
    ''' </summary>
    Private Sub DrawAnnotationAnchorGrip(ByVal graphics As Graphics,
                                         ByVal result As DalvaTec.DrawingCore.ProjectionSheetBuildResult)
        If graphics Is Nothing OrElse result Is Nothing OrElse editor.PickStage <> ProjectionElementPickStage.None _
            OrElse HasActiveAnnotationDrag() OrElse panning Then
            Return
        End If
        Dim grip As ProjectionAnnotationAnchorGrip = Nothing
        If Not editor.TryGetAnnotationAnchorGrip(result, grip) Then
            Return
        End If

        Dim position As PointF = ToScreen(grip.PaperPoint, result.Document)
        Dim diamond() As PointF = {
            New PointF(position.X, position.Y - 5.0F),
            New PointF(position.X + 5.0F, position.Y),
            New PointF(position.X, position.Y + 5.0F),
            New PointF(position.X - 5.0F, position.Y)}
        Using fill As New SolidBrush(Color.FromArgb(235, 255, 255, 255)),
            outline As New Pen(Color.FromArgb(245, 28, 105, 178), 2.0F)
            graphics.FillPolygon(fill, diamond)
            graphics.DrawPolygon(outline, diamond)
        End Using
    End Sub

    ''' <summary>
    ''' Hit radius of 8 px around the grip; comparing against 64 (8²) avoids a square root.
    ''' </summary>
    Private Function TryHitAnnotationAnchorGrip(ByVal result As DalvaTec.DrawingCore.ProjectionSheetBuildResult,
                                                ByVal location As Point,
                                                ByRef grip As ProjectionAnnotationAnchorGrip) As Boolean
        grip = Nothing
        Dim candidate As ProjectionAnnotationAnchorGrip = Nothing
        If Not editor.TryGetAnnotationAnchorGrip(result, candidate) Then
            Return False
        End If

        Dim position As PointF = ToScreen(candidate.PaperPoint, result.Document)
        Dim deltaX As Double = position.X - location.X
        Dim deltaY As Double = position.Y - location.Y
        If deltaX * deltaX + deltaY * deltaY > 64.0 Then
            Return False
        End If

        grip = candidate
        Return True
    End Function

    ''' <summary>
    ''' Rebuilds the candidate menu. Candidates without an anchor witness get a prefix on their
    ''' caption. Each click handler captures its own candidate, ends a pending grip gesture, and
    ''' cancels the host pick when a grip pick is refused.
    ''' </summary>
    Private Sub ShowProjectionPickMenu(
        ByVal candidates As IEnumerable(Of DalvaTec.DrawingCore.ProjectionPickCandidate),
        ByVal location As Point,
        Optional ByVal anchorGesture As Boolean = False)
        pickMenu.Items.Clear()
        If anchorGesture Then
            anchorGripMenuPending = True
        End If
        For Each candidate As DalvaTec.DrawingCore.ProjectionPickCandidate In candidates
            Dim selectedCandidate As DalvaTec.DrawingCore.ProjectionPickCandidate = candidate
            Dim caption As String = editor.ProjectionPickCaption(candidate)
            If candidate.AnchorWitness Is Nothing Then
                caption = "Ближайшая · " & caption
            End If
            Dim item As New ToolStripMenuItem(caption) With {.ToolTipText = caption}
            AddHandler item.Click,
            Sub(sender, e)
                Dim menuAnchorGesture As Boolean = anchorGripMenuPending
                anchorGripMenuPending = False
                Dim accepted As Boolean = editor.AcceptProjectionPick(selectedCandidate)
                If menuAnchorGesture AndAlso Not accepted _
                    AndAlso editor.PickStage <> ProjectionElementPickStage.None Then
                    editor.CancelProjectionPick()
                End If
                hoverPickCandidate = Nothing
                UpdatePickCursor()
                Invalidate()
            End Sub
            pickMenu.Items.Add(item)
        Next
        pickMenu.Show(Me, location)
    End Sub

    ''' <summary>
    ''' Draws pick feedback and clears hover state when the pick is not current. Leader text shows
    ''' the anchor and a dashed line to the pointer; free text draws nothing. Other stages draw any
    ''' re-pick guide polyline, the first accepted candidate, the hover candidate with a dashed link
    ''' to the first, and a caption.
    ''' </summary>
    Private Sub DrawProjectionPickOverlay(ByVal graphics As Graphics,
                                         ByVal document As DalvaTec.DrawingCore.SheetDocument)
        If editor.PickStage = ProjectionElementPickStage.None OrElse Not editor.ProjectionPickIsCurrent() Then
            hoverPickCandidate = Nothing
            hoverLeaderTextPoint = Nothing
            UpdatePickCursor()
            Return
        End If

        If editor.PickStage = ProjectionElementPickStage.LeaderText Then
            Dim anchor As ProjectionLeaderPickAnchor = editor.LeaderPickAnchor
            If anchor IsNot Nothing Then
                Dim anchorPoint As PointF = ToScreen(anchor.PaperPoint, document)
                DrawCandidateMarker(graphics, anchor.Candidate, anchorPoint,
                                    Color.FromArgb(215, 35, 120, 205), 6.0F)
                If hoverLeaderTextPoint IsNot Nothing Then
                    Dim textPoint As PointF = ToScreen(hoverLeaderTextPoint, document)
                    Using dashPen As New Pen(Color.FromArgb(180, 35, 120, 205), 1.5F)
                        dashPen.DashStyle = Drawing2D.DashStyle.Dash
                        graphics.DrawLine(dashPen, anchorPoint, textPoint)
                    End Using
                    DrawPickMarker(graphics, textPoint, Color.FromArgb(225, 224, 116, 32), 5.0F)
                End If
            End If
            Return
        End If

        If editor.PickStage = ProjectionElementPickStage.FreeTextPosition Then
            hoverPickCandidate = Nothing
            hoverLeaderTextPoint = Nothing
            Return
        End If

        Dim firstCandidate As DalvaTec.DrawingCore.ProjectionPickCandidate =
            editor.FirstProjectionPickCandidate
        Dim secondCandidate As DalvaTec.DrawingCore.ProjectionPickCandidate =
            hoverPickCandidate
        Dim repickGuide As ProjectionAnnotationAnchorRepickGuide = Nothing
        If secondCandidate IsNot Nothing AndAlso
            editor.TryGetAnnotationAnchorRepickGuide(secondCandidate.PaperHitPoint, repickGuide) Then
            Using guidePen As New Pen(Color.FromArgb(180, 35, 120, 205), 1.5F)
                guidePen.DashStyle = Drawing2D.DashStyle.Dash
                ' The guide is drawn as consecutive segments, so fewer than two points draws
                ' nothing.
                For index As Integer = 1 To repickGuide.Points.Count - 1
                    graphics.DrawLine(
                        guidePen,
                        ToScreen(repickGuide.Points(index - 1), document),
                        ToScreen(repickGuide.Points(index), document))
                Next
            End Using
        End If

        If firstCandidate IsNot Nothing Then
            DrawCandidateMarker(graphics, firstCandidate,
                                ToScreen(firstCandidate.PaperHitPoint, document),
                                Color.FromArgb(215, 35, 120, 205), 6.0F)
        End If
        If secondCandidate IsNot Nothing Then
            Dim secondPoint As PointF = ToScreen(secondCandidate.PaperHitPoint, document)
            If firstCandidate IsNot Nothing Then
                Dim firstPoint As PointF = ToScreen(firstCandidate.PaperHitPoint, document)
                Using dashPen As New Pen(Color.FromArgb(180, 35, 120, 205), 1.5F)
                    dashPen.DashStyle = Drawing2D.DashStyle.Dash
                    graphics.DrawLine(dashPen, firstPoint, secondPoint)
                End Using
            End If
            DrawCandidateMarker(graphics, secondCandidate, secondPoint,
                                Color.FromArgb(225, 224, 116, 32), 5.0F)
            DrawCandidateCaption(graphics, secondCandidate, secondPoint)
        End If
    End Sub

    ''' <summary>
    ''' Candidates without an anchor witness get a plain circle; otherwise the glyph comes from the
    ''' snap-feedback kind, using a 55-alpha fill and a 2 px outline. Kinds without their own branch
    ''' draw an X, boxed for BoxedCross.
    ''' </summary>
    Private Shared Sub DrawCandidateMarker(ByVal graphics As Graphics,
                                           ByVal candidate As DalvaTec.DrawingCore.ProjectionPickCandidate,
                                           ByVal point As PointF,
                                           ByVal color As Color,
                                           ByVal radius As Single)
        If candidate Is Nothing OrElse candidate.AnchorWitness Is Nothing Then
            DrawPickMarker(graphics, point, color, radius)
            Return
        End If

        Dim feedback As ProjectionSnapFeedbackDescriptor = ProjectionSnapFeedback.Describe(candidate)
        Using fill As New SolidBrush(Color.FromArgb(55, color)), drawPen As New Pen(color, 2.0F)
            If feedback.GlyphKind = ProjectionSnapGlyphKind.CirclePlus Then
                Dim circle As New RectangleF(point.X - radius, point.Y - radius, radius * 2.0F, radius * 2.0F)
                graphics.FillEllipse(fill, circle)
                graphics.DrawEllipse(drawPen, circle)
                graphics.DrawLine(drawPen, point.X - radius, point.Y, point.X + radius, point.Y)
                graphics.DrawLine(drawPen, point.X, point.Y - radius, point.X, point.Y + radius)
            ElseIf feedback.GlyphKind = ProjectionSnapGlyphKind.Square Then
                Dim square As New RectangleF(point.X - radius, point.Y - radius, radius * 2.0F, radius * 2.0F)
                graphics.FillRectangle(fill, square)
                graphics.DrawRectangle(drawPen, square.X, square.Y, square.Width, square.Height)
            ElseIf feedback.GlyphKind = ProjectionSnapGlyphKind.Circle Then
                graphics.FillEllipse(fill, point.X - radius, point.Y - radius, radius * 2.0F, radius * 2.0F)
                graphics.DrawEllipse(drawPen, point.X - radius, point.Y - radius, radius * 2.0F, radius * 2.0F)
            ElseIf feedback.GlyphKind = ProjectionSnapGlyphKind.Triangle Then
                Dim triangle() As PointF = {
                    New PointF(point.X, point.Y - radius),
                    New PointF(point.X + radius, point.Y + radius),
                    New PointF(point.X - radius, point.Y + radius)}
                graphics.FillPolygon(fill, triangle)
                graphics.DrawPolygon(drawPen, triangle)
            ElseIf feedback.GlyphKind = ProjectionSnapGlyphKind.Hourglass Then
                graphics.DrawLine(drawPen, point.X - radius, point.Y - radius, point.X + radius, point.Y + radius)
                graphics.DrawLine(drawPen, point.X + radius, point.Y - radius, point.X - radius, point.Y + radius)
                graphics.DrawLine(drawPen, point.X - radius, point.Y - radius, point.X + radius, point.Y - radius)
                graphics.DrawLine(drawPen, point.X - radius, point.Y + radius, point.X + radius, point.Y + radius)
            Else
                graphics.DrawLine(drawPen, point.X - radius, point.Y - radius, point.X + radius, point.Y + radius)
                graphics.DrawLine(drawPen, point.X + radius, point.Y - radius, point.X - radius, point.Y + radius)
                If feedback.GlyphKind = ProjectionSnapGlyphKind.BoxedCross Then
                    graphics.DrawRectangle(drawPen, point.X - radius, point.Y - radius,
                                           radius * 2.0F, radius * 2.0F)
                End If
            End If
        End Using
    End Sub

    ''' <summary>
    ''' Short caption on a dark box placed 9 px right of and below the point, clamped so the box
    ''' stays inside the client area.
    ''' </summary>
    Private Sub DrawCandidateCaption(ByVal graphics As Graphics,
                                     ByVal candidate As DalvaTec.DrawingCore.ProjectionPickCandidate,
                                     ByVal point As PointF)
        Dim caption As String = ProjectionSnapFeedback.Describe(candidate).ShortCaption
        Dim textSize As SizeF = graphics.MeasureString(caption, Font)
        Dim left As Single = Math.Max(0.0F, Math.Min(ClientRectangle.Width - textSize.Width - 8.0F, point.X + 9.0F))
        Dim top As Single = Math.Max(0.0F, Math.Min(ClientRectangle.Height - textSize.Height - 5.0F, point.Y + 9.0F))
        Dim background As New RectangleF(left, top, textSize.Width + 8.0F, textSize.Height + 5.0F)
        Using brush As New SolidBrush(Color.FromArgb(225, 35, 40, 46)),
            textBrush As New SolidBrush(Color.White)
            graphics.FillRectangle(brush, background)
            graphics.DrawString(caption, Font, textBrush, left + 4.0F, top + 2.0F)
        End Using
    End Sub

    ''' <summary>
    ''' Circle marker with a translucent fill, used for points that carry no snap kind.
    ''' </summary>
    Private Shared Sub DrawPickMarker(ByVal graphics As Graphics,
                                      ByVal point As PointF,
                                      ByVal color As Color,
                                      ByVal radius As Single)
        Using fill As New SolidBrush(Color.FromArgb(55, color)),
            drawPen As New Pen(color, 2.0F)
            graphics.FillEllipse(fill, point.X - radius, point.Y - radius, radius * 2.0F, radius * 2.0F)
            graphics.DrawEllipse(drawPen, point.X - radius, point.Y - radius, radius * 2.0F, radius * 2.0F)
        End Using
    End Sub

    ''' <summary>
    ''' Placement ink and the drag are cleared before the cache and renderers are disposed, because
    ''' their cleanup also touches the cache. The context menu is detached before the menus
    ''' themselves are disposed.
    ''' </summary>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            ClearPlacementInk()
            AbortAnnotationDrag()
            DisposeDragBaseCache()
            ContextMenuStrip = Nothing
            pickMenu.Dispose()
            viewportMenu.Dispose()
            annotationInkRenderer.Dispose()
            renderer.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub
End Class
