' Hosts an interactive cross-section view inside a document window frame, adds its toolbar, header
' and status labels, and lets the user place dimensions and elevation leaders that snap to the
' section's polyline geometry. Mouse, keyboard and dynamic-draw handlers drive a
' BridgeSectionAnnotationSession through its modes and stages, while TrySnap and FindAnchorAt turn
' picked points into associative anchors kept in _bindings. Changes in the source drawing restart
' a short timer. When it fires, RefreshSection rebuilds the section, moves bound annotations onto
' the new geometry and commits or rolls back as one transaction. The constructor wires the view,
' drawings, timer and message filter, and Dispose unhooks them and frees the layer and build
' result.
Imports Topomatic.ApplicationPlatform
Imports Topomatic.Cad.Foundation
Imports Topomatic.Cad.View
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities
Imports System.Globalization
Imports System.Windows.Forms

''' <summary>
''' Owns the drawing layer, the refresh timer and gate, the tooltip and the current build result,
''' and releases all of them in Dispose; _result is swapped for a new build only inside
''' CommitRefresh.
''' </summary>
Friend NotInheritable Class BridgeSectionFrameController
    Implements IDisposable

    ''' <summary>
    ''' Application-wide message filter that lets Escape cancel annotation input even when keyboard
    ''' focus sits on a toolbar button or label inside the frame rather than on the CAD view.
    ''' </summary>
    Private NotInheritable Class EscapeMessageFilter
        Implements IMessageFilter

        ''' <summary>
        ''' Root control whose own window or any descendant window counts as a source of the key
        ''' message.
        ''' </summary>
        Private ReadOnly _root As Control
        ''' <summary>
        ''' Callback run when a matching key message is intercepted; the controller passes
        ''' HandleEscape.
        ''' </summary>
        Private ReadOnly _cancel As Action

        Friend Sub New(root As Control, cancel As Action)
            _root = root
            _cancel = cancel
        End Sub

        Public Function PreFilterMessage(ByRef message As Message) As Boolean _
            Implements IMessageFilter.PreFilterMessage

            ' Any message whose id or key code differs from the two constants tested here passes
            ' through untouched by returning False.
            If message.Msg <> &H100 OrElse message.WParam.ToInt32() <> 27 Then Return False

            ' Control.FromHandle gives Nothing for windows that are not WinForms controls, so
            ' those pass through; Contains searches children at any depth, so nested toolbar
            ' controls also match.
            Dim source = Control.FromHandle(message.HWnd)
            If source Is Nothing OrElse Not ReferenceEquals(source, _root) AndAlso
               Not _root.Contains(source) Then
                Return False
            End If

            ' Returning True consumes the message, so the focused control never sees the key after
            ' the cancel callback has run.
            _cancel()
            Return True
        End Function
    End Class

    Private ReadOnly _frame As IDocumentWindowFrame
    Private ReadOnly _view As CadView
    Private ReadOnly _layer As BridgeSectionDrawingLayer
    Private ReadOnly _header As Label
    Private ReadOnly _status As Label
    Private ReadOnly _toolTip As New ToolTip()
    ''' <summary>
    ''' Kept as a field so the exact delegate added to DynamicDraw in the constructor is the one
    ''' removed in Dispose.
    ''' </summary>
    Private ReadOnly _dynamicDrawHandler As DrawCursorEvent
    ''' <summary>
    ''' State machine for the active annotation: its Mode, current Stage and the first, second and
    ''' placement points accepted so far.
    ''' </summary>
    Private ReadOnly _session As New BridgeSectionAnnotationSession()
    ''' <summary>
    ''' Elevation leaders created here; used to restyle them and to tell tracked leaders apart in
    ''' the entity-modified handler.
    ''' </summary>
    Private ReadOnly _leaders As New HashSet(Of DwgLeader)()
    ''' <summary>
    ''' Dimensions created here, both aligned and rotated, tracked for restyling and rebinding.
    ''' </summary>
    Private ReadOnly _dimensions As New HashSet(Of DwgDimensionRotated)()
    ''' <summary>
    ''' Maps each annotation to the anchors it was picked on, so a refresh can move it onto rebuilt
    ''' geometry; annotations with no anchors have no entry.
    ''' </summary>
    Private ReadOnly _bindings As New Dictionary(Of DwgEntity, BridgeSectionAnnotationBinding)()
    ''' <summary>
    ''' Records pending source changes and batched source updates, and decides whether a timer tick
    ''' may start a refresh.
    ''' </summary>
    Private ReadOnly _refreshGate As New BridgeSectionRefreshGate()
    ''' <summary>
    ''' Debounce timer of 120 ms; every source change restarts it, so a burst of edits leads to a
    ''' single refresh after the last one.
    ''' </summary>
    Private ReadOnly _refreshTimer As New Timer() With {.Interval = 120}
    Private ReadOnly _endpointSnapToggle As CheckBox
    Private ReadOnly _nearestSnapToggle As CheckBox
    Private ReadOnly _intersectionSnapToggle As CheckBox
    ''' <summary>
    ''' Current section build; replaced only in the commit step of CommitRefresh and disposed by
    ''' Dispose.
    ''' </summary>
    Private _result As BridgeSectionBuildResult
    ''' <summary>
    ''' Drawing the section was cut from; its events are subscribed only when it differs from the
    ''' section's own drawing.
    ''' </summary>
    Private _sourceDrawing As Topomatic.Dwg.Drawing
    ''' <summary>
    ''' Point drawn as the cursor marker: the snapped location when a snap was found, otherwise the
    ''' raw cursor point in model coordinates.
    ''' </summary>
    Private _snapPoint As Vector2D?
    ''' <summary>
    ''' Last raw cursor point in model space, kept so toggling snap modes can re-snap without a
    ''' mouse move.
    ''' </summary>
    Private _hoverPoint As Vector2D?
    ''' <summary>
    ''' Anchor for the current snap, or Nothing when the snap is ambiguous or absent; copied into
    ''' the accepted anchors on click.
    ''' </summary>
    Private _snapAnchor As BridgeSectionAssociativeAnchor
    ''' <summary>
    ''' Anchor of the first accepted point, used by both measurements and elevations.
    ''' </summary>
    Private _firstAcceptedAnchor As BridgeSectionAssociativeAnchor
    ''' <summary>
    ''' Anchor of the second measured point; elevations never set it.
    ''' </summary>
    Private _secondAcceptedAnchor As BridgeSectionAssociativeAnchor
    Private _snapKind As BridgeSectionSnapKind
    ''' <summary>
    ''' Model-space length of 8 screen pixels at the last mouse move, used for snapping and to size
    ''' the snap marker.
    ''' </summary>
    Private _snapTolerance As Double
    ''' <summary>
    ''' Annotation text height in model units, derived from the style's paper height and scale.
    ''' </summary>
    Private _annotationHeight As Double
    Private _annotationStyle As New BridgeSectionAnnotationStyle()
    Private _dimensionKind As BridgeSectionDimensionKind = BridgeSectionDimensionKind.Parallel
    Private _savedCursor As CursorView
    Private _cursorChanged As Boolean
    Private _messageFilter As EscapeMessageFilter
    ''' <summary>
    ''' Dimension used only for the live preview; it is not left in the drawing and is disposed by
    ''' DisposePreview.
    ''' </summary>
    Private _previewDimension As DwgDimensionRotated
    ''' <summary>
    ''' Rotation of the current linear preview, so EnsureLinearPreview can reuse the preview while
    ''' the rotation stays the same.
    ''' </summary>
    Private _previewRotation As Double?
    Private _previewLeader As DwgLeader
    ''' <summary>
    ''' Guards the leader-modified path so edits made by UpdateLeaderGeometry do not re-enter the
    ''' handler.
    ''' </summary>
    Private _updatingLeader As Boolean
    ''' <summary>
    ''' Set while a refresh moves or restores annotations, so those programmatic edits do not rebind
    ''' them.
    ''' </summary>
    Private _updatingAnnotations As Boolean
    ''' <summary>
    ''' Set while this class removes annotations itself, so the before-remove handler leaves the
    ''' tracking sets and bindings alone.
    ''' </summary>
    Private _removingAnnotation As Boolean
    Private _disposed As Boolean

    ''' <summary>
    ''' Order matters: the layer is added before the chrome, handlers are attached after the chrome
    ''' exists, and the view is fitted and unlocked last. If any step throws, Dispose unwinds what
    ''' was set up and the exception is rethrown.
    ''' </summary>
    Friend Sub New(frame As IDocumentWindowFrame, result As BridgeSectionBuildResult)
        _frame = frame
        _result = result
        ' The frame must also implement ICadViewForm; otherwise this cast throws and the Catch
        ' block disposes the partial setup.
        _view = CType(frame, ICadViewForm).CadView
        _dynamicDrawHandler = AddressOf OnDynamicDraw

        Try
            ' The layer shows the build result's geometry entities and draws from the section
            ' drawing.
            _layer = New BridgeSectionDrawingLayer("Сечение", result.GeometryEntities) With {.Drawing = result.Drawing}
            _view.AddLayer(_layer)
            _view.MultiSelect = False
            _view.BackColor = Color.FromArgb(243, 246, 250)

            ' Chrome controls come from the factory; only the snap toggles, header and status
            ' label are kept in fields because later code reads them.
            Dim chrome = BridgeSectionUiFactory.CreateFrameChrome()
            _endpointSnapToggle = chrome.EndpointSnapToggle
            _nearestSnapToggle = chrome.NearestSnapToggle
            _intersectionSnapToggle = chrome.IntersectionSnapToggle
            _toolTip.SetToolTip(chrome.LinearButton, "Линейный горизонтальный или вертикальный размер")
            _toolTip.SetToolTip(chrome.ParallelButton, "Размер параллельно выбранным точкам")
            _toolTip.SetToolTip(chrome.ElevationButton, "Отметка высоты")
            _toolTip.SetToolTip(chrome.StyleButton, "Параметры оформления аннотаций")
            _toolTip.SetToolTip(chrome.ExportButton, "Экспорт сечения в DWG")
            AddHandler chrome.LinearButton.Click, AddressOf StartLinearMeasure
            AddHandler chrome.ParallelButton.Click, AddressOf StartParallelMeasure
            AddHandler chrome.ElevationButton.Click, AddressOf StartElevation
            AddHandler _endpointSnapToggle.CheckedChanged, AddressOf OnSnapModeChanged
            AddHandler _nearestSnapToggle.CheckedChanged, AddressOf OnSnapModeChanged
            AddHandler _intersectionSnapToggle.CheckedChanged, AddressOf OnSnapModeChanged
            AddHandler chrome.StyleButton.Click, AddressOf EditAnnotationStyle
            AddHandler chrome.ExportButton.Click, AddressOf ExportDwg
            _header = chrome.HeaderLabel
            _status = chrome.StatusLabel

            ' The labels and toolbar are added to the frame before ArrangeViewport brings the
            ' view's container to the front and re-runs layout.
            frame.Control.Controls.Add(_status)
            frame.Control.Controls.Add(_header)
            frame.Control.Controls.Add(chrome.Toolbar)
            ArrangeViewport(frame.Control, _view)

            AddHandler _view.MouseMove, AddressOf OnMouseMove
            AddHandler _view.MouseDown, AddressOf OnMouseDown
            AddHandler _view.KeyDown, AddressOf OnKeyDown
            AddHandler _view.DynamicDraw, _dynamicDrawHandler
            AddHandler _view.SelectedChanged, AddressOf OnSelectedChanged
            ' Edits to and deletions of annotations in the section drawing keep _bindings,
            ' _dimensions and _leaders in step with what the user changes directly.
            AddHandler _result.Drawing.ModifyEntity, AddressOf OnDrawingEntityModified
            AddHandler _result.Drawing.BeforeRemoveEntity, AddressOf OnSectionEntityRemoving
            AddHandler _refreshTimer.Tick, AddressOf OnRefreshTimer
            ' Source drawing events are hooked after _sourceDrawing is set, because
            ' AttachSourceDrawing reads that field.
            _sourceDrawing = _result.Definition.Context.Drawing
            AttachSourceDrawing()
            ' The filter is registered last and removed in Dispose; until then it intercepts the
            ' key for every window of the application.
            _messageFilter = New EscapeMessageFilter(_frame.Control, AddressOf HandleEscape)
            Application.AddMessageFilter(_messageFilter)

            UpdateBuildStatus()
            ' Fits the view limits to the section before unlocking and repainting.
            _view.SolveLimits(True)
            _view.Unlock()
            _view.Invalidate()
        Catch
            ' Dispose checks the fields that may still be Nothing, so it can run on a partly built
            ' controller.
            Dispose()
            Throw
        End Try
    End Sub

    Friend ReadOnly Property Caption As String
        Get
            Return _result.Definition.Caption
        End Get
    End Property

    ''' <summary>
    ''' Renumbers the definition. The header is rewritten only when no annotation is running,
    ''' because during input the header shows the step prompt.
    ''' </summary>
    Friend Sub Renumber(number As Integer)
        _result.Definition.Renumber(number)
        If _session.Mode = BridgeSectionAnnotationMode.None Then SetDefinitionHeader()
    End Sub

    ''' <summary>
    ''' Walks up from the viewport to the ancestor whose parent is frameControl. For view → panel →
    ''' frame, the panel is brought to the front and the frame is laid out again. If the viewport is
    ''' not inside frameControl, nothing changes.
    ''' </summary>
    Friend Shared Sub ArrangeViewport(frameControl As Control, viewport As Control)
        If frameControl Is Nothing OrElse viewport Is Nothing Then Return
        Dim topLevel As Control = viewport
        While topLevel.Parent IsNot Nothing AndAlso Not Object.ReferenceEquals(topLevel.Parent, frameControl)
            topLevel = topLevel.Parent
        End While
        If Object.ReferenceEquals(topLevel.Parent, frameControl) Then
            topLevel.BringToFront()
            frameControl.PerformLayout()
        End If
    End Sub

    Private Shared Function CreateToolbarButton(text As String) As Button
        Return BridgeSectionUiFactory.CreateToolbarButton(text)
    End Function

    Private Shared Function CreateSnapToggle(text As String) As CheckBox
        Return BridgeSectionUiFactory.CreateSnapToggle(text)
    End Function

    ''' <summary>
    ''' Builds the flag set from the three toggles; with endpoint and intersection checked the
    ''' result is Endpoint Or Intersection, and with none checked it is None.
    ''' </summary>
    Private ReadOnly Property SnapModes As BridgeSectionSnapModes
        Get
            Dim modes = BridgeSectionSnapModes.None
            If _endpointSnapToggle.Checked Then modes = modes Or BridgeSectionSnapModes.Endpoint
            If _nearestSnapToggle.Checked Then modes = modes Or BridgeSectionSnapModes.Nearest
            If _intersectionSnapToggle.Checked Then modes = modes Or BridgeSectionSnapModes.Intersection
            Return modes
        End Get
    End Property

    ''' <summary>
    ''' Re-runs the snap at the last hover point so a toggle change shows at once. The floor of 1e-6
    ''' keeps the tolerance positive before any mouse move has set it.
    ''' </summary>
    Private Sub OnSnapModeChanged(sender As Object, e As EventArgs)
        If _session.Mode = BridgeSectionAnnotationMode.None OrElse _hoverPoint Is Nothing Then Return
        Dim snapped As Vector2D
        If TrySnap(_hoverPoint.Value, Math.Max(_snapTolerance, 0.000001), snapped) Then
            _snapPoint = snapped
        Else
            _snapPoint = _hoverPoint.Value
            _snapAnchor = Nothing
            _snapKind = BridgeSectionSnapKind.None
        End If
        UpdateAnnotationStatus()
        _view.Invalidate()
    End Sub

    ''' <summary>
    ''' Restores the idle header and shows the segment count, plus every build warning on a second
    ''' line.
    ''' </summary>
    Private Sub UpdateBuildStatus()
        SetDefinitionHeader()
        Dim message = "Контуров: " & _result.SegmentCount.ToString()
        If _result.Warnings.Count > 0 Then message &= Environment.NewLine & String.Join(" ", _result.Warnings)
        SetStatus(message)
    End Sub

    ''' <summary>
    ''' The first selected entity that maps to a known source wins. With no mapped selection the
    ''' build status is shown again. SourceSelected is optional and only invoked when set.
    ''' </summary>
    Private Sub OnSelectedChanged(sender As Object, e As EventArgs)
        Dim source As BridgeSectionSource = Nothing
        For Each selected In _layer.SelectionSet
            Dim entity = _layer.ResolveEntity(selected)
            If _result.EntitySources.TryGetValue(entity, source) Then Exit For
        Next

        If source Is Nothing Then
            UpdateBuildStatus()
            Return
        End If

        SetStatus(source.Caption)
        _result.Definition.Context.SourceSelected?.Invoke(source)
    End Sub

    Private Sub StartParallelMeasure(sender As Object, e As EventArgs)
        ' The kind is set before BeginAnnotation because that method leaves it alone, while the
        ' preview, AddMeasurement and the prompts all read it.
        _dimensionKind = BridgeSectionDimensionKind.Parallel
        StartMeasure(sender, e)
    End Sub

    Private Sub StartLinearMeasure(sender As Object, e As EventArgs)
        _dimensionKind = BridgeSectionDimensionKind.Linear
        StartMeasure(sender, e)
    End Sub

    Private Sub StartMeasure(sender As Object, e As EventArgs)
        BeginAnnotation(BridgeSectionAnnotationMode.Measure)
    End Sub

    Private Sub StartElevation(sender As Object, e As EventArgs)
        BeginAnnotation(BridgeSectionAnnotationMode.Elevation)
    End Sub

    ''' <summary>
    ''' Cancels any running annotation first, without a status update because UpdateAnnotationStatus
    ''' overwrites it. That cancel also restores the cursor, so the cursor saved here is the user's
    ''' own cursor and not a leftover cross.
    ''' </summary>
    Private Sub BeginAnnotation(mode As BridgeSectionAnnotationMode)
        CancelAnnotation(False)
        If mode = BridgeSectionAnnotationMode.Measure Then
            _session.StartMeasure()
        Else
            _session.StartElevation()
        End If

        _snapPoint = Nothing
        _snapAnchor = Nothing
        _firstAcceptedAnchor = Nothing
        _secondAcceptedAnchor = Nothing
        _snapKind = BridgeSectionSnapKind.None
        ' Validate runs before the height is derived, so an invalid style throws here before any
        ' input starts.
        _annotationStyle.Validate()
        ' Converts the style's paper text height into model units at its scale denominator;
        ' StyleDimension and StyleLeader read this value.
        _annotationHeight = BridgeSectionAnnotationStyle.PaperToModel(_annotationStyle.TextHeightMm, _annotationStyle.ScaleDenominator)
        _savedCursor = _view.CursorType
        _view.CursorType = CursorView.Cross
        _cursorChanged = True
        UpdateAnnotationStatus()
        _view.Focus()
    End Sub

    ''' <summary>
    ''' Converts the cursor to model space. The snap tolerance is the model distance spanned by 8
    ''' pixels to the right; if 8 px span 0.4 m the tolerance is 0.4. It then snaps or falls back to
    ''' the raw point.
    ''' </summary>
    Private Sub OnMouseMove(sender As Object, e As MouseEventArgs)
        If _session.Mode = BridgeSectionAnnotationMode.None Then Return

        Dim cursorPoint = _view.UnProjectPoint(e.Location)
        _hoverPoint = cursorPoint
        Dim nextPoint = _view.UnProjectPoint(New Point(e.X + 8, e.Y))
        ' The floor of 1e-6 keeps the tolerance positive when both pixels map to the same model
        ' point.
        _snapTolerance = Math.Max(BridgeSectionGeometry.Distance2D(cursorPoint.X, cursorPoint.Y, nextPoint.X, nextPoint.Y), 0.000001)
        Dim snapped As Vector2D
        If TrySnap(cursorPoint, _snapTolerance, snapped) Then
            _snapPoint = snapped
        Else
            _snapPoint = cursorPoint
            _snapAnchor = Nothing
            _snapKind = BridgeSectionSnapKind.None
        End If

        UpdateAnnotationStatus()
        _view.Invalidate()
    End Sub

    ''' <summary>
    ''' Computes its own tolerance instead of reusing _snapTolerance, so a click works even without
    ''' a preceding mouse move. Mode, stage and the current anchor are read before AcceptPoint
    ''' because AcceptPoint advances the stage.
    ''' </summary>
    Private Sub OnMouseDown(sender As Object, e As MouseEventArgs)
        If _session.Mode = BridgeSectionAnnotationMode.None OrElse e.Button <> MouseButtons.Left Then Return

        Dim cursorPoint = _view.UnProjectPoint(e.Location)
        Dim nextPoint = _view.UnProjectPoint(New Point(e.X + 8, e.Y))
        Dim tolerance = Math.Max(BridgeSectionGeometry.Distance2D(cursorPoint.X, cursorPoint.Y, nextPoint.X, nextPoint.Y), 0.000001)
        Dim snapped As Vector2D
        If Not TrySnap(cursorPoint, tolerance, snapped) Then
            snapped = cursorPoint
            _snapAnchor = Nothing
            _snapKind = BridgeSectionSnapKind.None
        End If

        Dim mode = _session.Mode
        Dim stage = _session.Stage
        Dim anchor = _snapAnchor
        ' AcceptPoint returns True only when the last point needed is taken; for an intermediate
        ' point it returns False but moves to the next stage.
        Dim accepted = _session.AcceptPoint(snapped.X, snapped.Y)
        ' An unchanged stage together with False means the session rejected the point. Example: in
        ' Measure stage 2 a second point equal to the first stays at stage 2 and gets the specific
        ' message.
        If _session.Stage = stage AndAlso Not accepted Then
            SetStatus(If(mode = BridgeSectionAnnotationMode.Measure AndAlso stage = 2,
                         "Вторая точка должна отличаться от первой. Esc — отмена.",
                         "Точка не принята. Esc — отмена."))
            Return
        End If
        ' Only the first point, and the second point of a measurement, are anchored. The placement
        ' point and the elevation label position stay free.
        If stage = 1 Then
            _firstAcceptedAnchor = anchor
        ElseIf mode = BridgeSectionAnnotationMode.Measure AndAlso stage = 2 Then
            _secondAcceptedAnchor = anchor
        End If

        ' On completion the annotation is created from the session's stored points and the input
        ' ends; otherwise the preview is rebuilt for the new stage.
        If accepted Then
            If mode = BridgeSectionAnnotationMode.Measure Then
                AddMeasurement(
                    ToVector(_session.FirstPoint),
                    ToVector(_session.SecondPoint),
                    ToVector(_session.PlacementPoint))
                FinishAnnotation("Размер добавлен.")
            Else
                AddElevation(
                    ToVector(_session.FirstPoint),
                    ToVector(_session.SecondPoint))
                FinishAnnotation("Отметка высоты добавлена.")
            End If
        Else
            RecreatePreview()
            UpdateAnnotationStatus()
        End If
    End Sub

    ''' <summary>
    ''' Escape reaching the view directly is handled here too; SuppressKeyPress stops the matching
    ''' character message from following.
    ''' </summary>
    Private Sub OnKeyDown(sender As Object, e As KeyEventArgs)
        If e.KeyCode <> Keys.Escape Then Return
        HandleEscape()
        e.Handled = True
        e.SuppressKeyPress = True
    End Sub

    ''' <summary>
    ''' Paints the snap marker, a rubber-band line while picking the second measure point, and the
    ''' live preview. The marker is drawn twice, a wide dark outline at 0.9 of the tolerance and a
    ''' thin yellow shape at 0.45. With tolerance 0.4 these are 0.36 and 0.18. A cross marks an
    ''' intersection, a square an endpoint and a diamond a nearest point.
    ''' </summary>
    Private Sub OnDynamicDraw(pen As CadPen, vertex As Vector2D)
        If _session.Mode = BridgeSectionAnnotationMode.None OrElse Not _snapPoint.HasValue Then Return

        Dim snapped = _snapPoint.Value
        Dim snapRadius = Math.Max(_snapTolerance * 0.45, 0.000001)
        Dim snapCaptureRadius = Math.Max(_snapTolerance * 0.9, snapRadius)
        Dim originalColor = pen.Color
        Dim originalWidth = pen.Width
        ' The Finally block restores the pen's colour and width and closes the draw pass even if a
        ' line fails to draw.
        pen.BeginDraw()
        Try
            If _snapKind <> BridgeSectionSnapKind.None Then
                If _snapKind = BridgeSectionSnapKind.Intersection Then
                    pen.Color = Color.FromArgb(15, 23, 42)
                    pen.Width = 5.0F
                    DrawSnapCross(pen, snapped, snapCaptureRadius)
                    pen.Color = Color.FromArgb(250, 204, 21)
                    pen.Width = 2.0F
                    DrawSnapCross(pen, snapped, snapRadius)
                ElseIf _snapKind = BridgeSectionSnapKind.Endpoint Then
                    pen.Color = Color.FromArgb(15, 23, 42)
                    pen.Width = 5.0F
                    DrawSnapSquare(pen, snapped, snapCaptureRadius)
                    pen.Color = Color.FromArgb(250, 204, 21)
                    pen.Width = 2.0F
                    DrawSnapSquare(pen, snapped, snapRadius)
                ElseIf _snapKind = BridgeSectionSnapKind.Nearest Then
                    pen.Color = Color.FromArgb(15, 23, 42)
                    pen.Width = 5.0F
                    DrawSnapDiamond(pen, snapped, snapCaptureRadius)
                    pen.Color = Color.FromArgb(250, 204, 21)
                    pen.Width = 2.0F
                    DrawSnapDiamond(pen, snapped, snapRadius)
                End If
                pen.Color = originalColor
                pen.Width = originalWidth
            End If

            If _session.Mode = BridgeSectionAnnotationMode.Measure AndAlso _session.Stage = 2 Then
                Dim first = ToVector(_session.FirstPoint)
                BridgeSectionCadPreview.DrawLine(pen, first, snapped)
            End If
        Finally
            pen.Color = originalColor
            pen.Width = originalWidth
            pen.EndDraw()
        End Try

        ' For a linear dimension the preview may be replaced as the cursor moves, because the
        ' rotation can switch. An aligned preview is only moved by setting its definition point to
        ' the cursor.
        Dim linearPreview = _session.Mode = BridgeSectionAnnotationMode.Measure AndAlso
            _session.Stage = 3 AndAlso _dimensionKind = BridgeSectionDimensionKind.Linear
        If linearPreview Then EnsureLinearPreview(snapped)
        If _previewDimension IsNot Nothing Then
            If Not linearPreview Then _previewDimension.DefinitionPoint = snapped
            CenterDimensionText(_previewDimension)
            PaintPreview(pen, _previewDimension)
        ElseIf _previewLeader IsNot Nothing Then
            _previewLeader.Position = snapped
            UpdateLeaderGeometry(_previewLeader)
            PaintPreview(pen, _previewLeader)
        End If
    End Sub

    ''' <summary>
    ''' Square centred on the point with half-side size, drawn as four edges.
    ''' </summary>
    Private Shared Sub DrawSnapSquare(pen As CadPen, center As Vector2D, size As Double)
        Dim topLeft = New Vector2D(center.X - size, center.Y + size)
        Dim topRight = New Vector2D(center.X + size, center.Y + size)
        Dim bottomRight = New Vector2D(center.X + size, center.Y - size)
        Dim bottomLeft = New Vector2D(center.X - size, center.Y - size)
        BridgeSectionCadPreview.DrawLine(pen, topLeft, topRight)
        BridgeSectionCadPreview.DrawLine(pen, topRight, bottomRight)
        BridgeSectionCadPreview.DrawLine(pen, bottomRight, bottomLeft)
        BridgeSectionCadPreview.DrawLine(pen, bottomLeft, topLeft)
    End Sub

    ''' <summary>
    ''' Two diagonals of a square with half-side size, forming an X.
    ''' </summary>
    Private Shared Sub DrawSnapCross(pen As CadPen, center As Vector2D, size As Double)
        BridgeSectionCadPreview.DrawLine(pen, New Vector2D(center.X - size, center.Y - size), New Vector2D(center.X + size, center.Y + size))
        BridgeSectionCadPreview.DrawLine(pen, New Vector2D(center.X - size, center.Y + size), New Vector2D(center.X + size, center.Y - size))
    End Sub

    ''' <summary>
    ''' Rhombus with its corners size away from the centre along each axis.
    ''' </summary>
    Private Shared Sub DrawSnapDiamond(pen As CadPen, center As Vector2D, size As Double)
        Dim top = New Vector2D(center.X, center.Y + size)
        Dim right = New Vector2D(center.X + size, center.Y)
        Dim bottom = New Vector2D(center.X, center.Y - size)
        Dim left = New Vector2D(center.X - size, center.Y)
        BridgeSectionCadPreview.DrawLine(pen, top, right)
        BridgeSectionCadPreview.DrawLine(pen, right, bottom)
        BridgeSectionCadPreview.DrawLine(pen, bottom, left)
        BridgeSectionCadPreview.DrawLine(pen, left, top)
    End Sub

    ''' <summary>
    ''' Always sets _snapKind and clears then maybe sets _snapAnchor. An intersection of two
    ''' segments gives an intersection anchor. Otherwise an anchor is made only when exactly one
    ''' source's segments snap to the same point within 5% of the tolerance. An ambiguous match
    ''' still snaps but carries no anchor.
    ''' </summary>
    Private Function TrySnap(point As Vector2D, tolerance As Double, ByRef snapped As Vector2D) As Boolean
        Dim coordinates = New Double() {point.X, point.Y}
        Dim segments = BuildAssociationSegments(_result)
        Dim snap = BridgeSectionAnnotationGeometry.FindSnapWithModes(coordinates, segments, tolerance, SnapModes)
        _snapKind = snap.Kind
        Dim resolvedPoint = snap.Point
        ' snapped is written even when no snap was found; callers then overwrite it with the raw
        ' cursor point.
        snapped = New Vector2D(resolvedPoint(0), resolvedPoint(1))
        _snapAnchor = Nothing
        If snap.Kind = BridgeSectionSnapKind.None Then Return False
        If snap.FirstSegment IsNot Nothing AndAlso snap.SecondSegment IsNot Nothing Then
            _snapAnchor = BridgeSectionAssociationGeometry.CreateIntersectionAnchor(
                resolvedPoint, snap.FirstSegment, snap.SecondSegment, segments)
            Return True
        End If

        ' With tolerance 0.4 the group tolerance is 0.02, so a source only matches when its own
        ' snap lands almost exactly on the combined snap point.
        Dim groupTolerance = Math.Max(tolerance * 0.05, 0.000001)
        ' Segments with a blank source key are ignored, and keys are compared ordinally, so keys
        ' differing only in case count as different sources.
        Dim matchingSources = segments _
            .Where(Function(item) Not String.IsNullOrWhiteSpace(item.SourceKey)) _
            .GroupBy(Function(item) item.SourceKey, StringComparer.Ordinal) _
            .Where(Function(group)
                       Dim sourceSnap = BridgeSectionAnnotationGeometry.FindSnap(resolvedPoint, group, Math.Max(tolerance, 0.000001))
                       Return sourceSnap.Kind <> BridgeSectionSnapKind.None AndAlso
                              BridgeSectionGeometry.Distance2D(sourceSnap.Point(0), sourceSnap.Point(1), resolvedPoint(0), resolvedPoint(1)) <= groupTolerance
                   End Function) _
            .Select(Function(group) group.Key) _
            .Distinct(StringComparer.Ordinal) _
            .ToList()
        ' Two or more matching sources, as at a shared vertex, leave the anchor Nothing, because
        ' the point cannot be tied to one source.
        If matchingSources.Count = 1 Then
            _snapAnchor = BridgeSectionAssociationGeometry.CreateAnchor(
                matchingSources(0), resolvedPoint, segments.Where(Function(item) StringComparer.Ordinal.Equals(item.SourceKey, matchingSources(0))))
        End If
        Return True
    End Function

    ''' <summary>
    ''' Splits every polyline of the result into straight segments tagged with its source key and
    ''' geometry role. An open polyline with 4 vertices gives 3 segments; a closed one gives 4, the
    ''' last wrapping from vertex 3 back to 0. Polylines with fewer than 2 vertices and non-polyline
    ''' entities add nothing, and a null result gives an empty list.
    ''' </summary>
    Private Shared Function BuildAssociationSegments(result As BridgeSectionBuildResult) As List(Of BridgeSectionSegment)
        Dim segments As New List(Of BridgeSectionSegment)()
        If result Is Nothing Then Return segments
        For Each polyline In result.GeometryEntities.OfType(Of DwgPolyline)()
            If polyline.Count < 2 Then Continue For
            Dim source As BridgeSectionSource = Nothing
            result.EntitySources.TryGetValue(polyline, source)
            ' Polylines with no mapped source get a Nothing key, so they can still be snapped to
            ' but never anchor an annotation.
            Dim key = If(source Is Nothing, Nothing, source.Key)
            Dim sourceRole = If(source Is Nothing, Nothing, source.GeometryRole)
            For index = 0 To (If(polyline.Closed, polyline.Count, polyline.Count - 1)) - 1
                Dim first = polyline(index).Vertex
                Dim second = polyline((index + 1) Mod polyline.Count).Vertex
                segments.Add(New BridgeSectionSegment(first.X, first.Y, second.X, second.Y, key) With {.GeometryRole = sourceRole})
            Next
        Next
        Return segments
    End Function

    ''' <summary>
    ''' Follows the SecondaryAnchor chain, so an intersection anchor counts as failed if either of
    ''' its sources failed to rebuild.
    ''' </summary>
    Private Shared Function AnchorUsesFailedSource(
        anchor As BridgeSectionAssociativeAnchor,
        failedSourceKeys As HashSet(Of String)) As Boolean

        If anchor Is Nothing Then Return False
        If failedSourceKeys.Contains(anchor.SourceKey) Then Return True
        Return AnchorUsesFailedSource(anchor.SecondaryAnchor, failedSourceKeys)
    End Function

    ''' <summary>
    ''' A linear dimension takes its rotation and definition point from ResolveLinearDimension,
    ''' while an aligned one uses the placement point directly. Both are added to the section
    ''' drawing, styled, text-centred and tracked. A binding is stored only when at least one end
    ''' was anchored.
    ''' </summary>
    Private Sub AddMeasurement(first As Vector2D, second As Vector2D, placement As Vector2D)
        Dim dimension As DwgDimensionRotated
        If _dimensionKind = BridgeSectionDimensionKind.Linear Then
            Dim dimensionData = BridgeSectionAnnotationGeometry.ResolveLinearDimension(
                {first.X, first.Y}, {second.X, second.Y}, {placement.X, placement.Y})
            Dim definition = dimensionData.DefinitionPoint
            dimension = _result.Drawing.ActiveSpace.AddDimRotated(
                first, second, New Vector2D(definition(0), definition(1)), dimensionData.RotationRadians)
        Else
            dimension = _result.Drawing.ActiveSpace.AddDimAligned(first, second, placement)
        End If
        StyleDimension(dimension)
        CenterDimensionText(dimension)
        _dimensions.Add(dimension)
        If _firstAcceptedAnchor IsNot Nothing OrElse _secondAcceptedAnchor IsNot Nothing Then
            _bindings(dimension) = New BridgeSectionAnnotationBinding() With
                {.First = _firstAcceptedAnchor, .Second = _secondAcceptedAnchor}
        End If
    End Sub

    ''' <summary>
    ''' Adds the leader to the section drawing and binds it through the first anchor only, since the
    ''' label position is never anchored.
    ''' </summary>
    Private Sub AddElevation(anchor As Vector2D, label As Vector2D)
        Dim leader = CreateLeader(anchor, label)
        _result.Drawing.ActiveSpace.Add(leader)
        _leaders.Add(leader)
        If _firstAcceptedAnchor IsNot Nothing Then
            _bindings(leader) = New BridgeSectionAnnotationBinding() With {.First = _firstAcceptedAnchor}
        End If
    End Sub

    ''' <summary>
    ''' Leader whose single vertex is the measured point and whose label sits at the given position;
    ''' the text shows the point's Y as the elevation.
    ''' </summary>
    Private Function CreateLeader(anchor As Vector2D, label As Vector2D) As DwgLeader
        Dim leader = New DwgLeader() With {
            .Position = label,
            .Content = ElevationText(anchor.Y),
            .ArrowheadType = CType(2, AcDimArrowheadType),
            .Oblique = 0,
            .Color = AccentColor()
        }
        leader.Add(anchor)
        StyleLeader(leader)
        Return leader
    End Function

    ''' <summary>
    ''' Runs after AcceptPoint has completed the session, so the session is not cancelled here.
    ''' Clears the snap state, restores the idle header and restarts the refresh timer, because
    ''' source refreshes are deferred while annotation input is active.
    ''' </summary>
    Private Sub FinishAnnotation(message As String)
        EndAnnotationInput()
        _snapPoint = Nothing
        _snapAnchor = Nothing
        _firstAcceptedAnchor = Nothing
        _secondAcceptedAnchor = Nothing
        _snapKind = BridgeSectionSnapKind.None
        SetDefinitionHeader()
        SetStatus(message)
        _view.Unlock()
        _view.Invalidate()
        ScheduleSourceRefreshIfPending()
    End Sub

    Private Sub CancelAnnotation()
        CancelAnnotation(True)
    End Sub

    ''' <summary>
    ''' Aborts the session if one is active and clears all input state. updateStatus is False when
    ''' another message will replace the status right away. The view is repainted only if it still
    ''' exists, since this also runs during teardown.
    ''' </summary>
    Private Sub CancelAnnotation(updateStatus As Boolean)
        If _session.Mode <> BridgeSectionAnnotationMode.None Then _session.Cancel()
        EndAnnotationInput()
        _snapPoint = Nothing
        _snapAnchor = Nothing
        _firstAcceptedAnchor = Nothing
        _secondAcceptedAnchor = Nothing
        _snapKind = BridgeSectionSnapKind.None
        If updateStatus Then UpdateBuildStatus()
        If Not _view.IsDisposed Then _view.Invalidate()
        ScheduleSourceRefreshIfPending()
    End Sub

    ''' <summary>
    ''' Drops the preview entities and restores the cursor saved by BeginAnnotation, only if this
    ''' class had changed it.
    ''' </summary>
    Private Sub EndAnnotationInput()
        DisposePreview()

        If _cursorChanged AndAlso Not _view.IsDisposed Then _view.CursorType = _savedCursor
        _cursorChanged = False
    End Sub

    ''' <summary>
    ''' Escape works in three levels: cancel a running annotation, otherwise cancel a value the view
    ''' is prompting for, otherwise clear the selection and show the build status.
    ''' </summary>
    Private Sub HandleEscape()
        If _disposed OrElse _view Is Nothing OrElse _view.IsDisposed Then Return
        If _session.Mode <> BridgeSectionAnnotationMode.None Then
            CancelAnnotation()
        ElseIf _view.IsGettingValue Then
            _view.Cancel()
            _view.Unlock()
            _view.Invalidate()
        Else
            _view.SelectionSet.Clear()
            UpdateBuildStatus()
            _view.Unlock()
            _view.Invalidate()
        End If
    End Sub

    ''' <summary>
    ''' Skipped when the source is the section drawing itself, so the controller does not react to
    ''' its own edits. DetachSourceDrawing uses the same test and must run before _sourceDrawing is
    ''' reassigned.
    ''' </summary>
    Private Sub AttachSourceDrawing()
        If _sourceDrawing Is Nothing OrElse ReferenceEquals(_sourceDrawing, _result.Drawing) Then Return
        AddHandler _sourceDrawing.AfterAddEntity, AddressOf OnSourceDrawingChanged
        AddHandler _sourceDrawing.ModifyEntity, AddressOf OnSourceDrawingChanged
        AddHandler _sourceDrawing.BeforeRemoveEntity, AddressOf OnSourceDrawingChanged
        AddHandler _sourceDrawing.BeforeUpdate, AddressOf OnSourceDrawingBeforeUpdate
        AddHandler _sourceDrawing.AfterUpdate, AddressOf OnSourceDrawingAfterUpdate
    End Sub

    Private Sub DetachSourceDrawing()
        If _sourceDrawing Is Nothing OrElse ReferenceEquals(_sourceDrawing, _result.Drawing) Then Return
        RemoveHandler _sourceDrawing.AfterAddEntity, AddressOf OnSourceDrawingChanged
        RemoveHandler _sourceDrawing.ModifyEntity, AddressOf OnSourceDrawingChanged
        RemoveHandler _sourceDrawing.BeforeRemoveEntity, AddressOf OnSourceDrawingChanged
        RemoveHandler _sourceDrawing.BeforeUpdate, AddressOf OnSourceDrawingBeforeUpdate
        RemoveHandler _sourceDrawing.AfterUpdate, AddressOf OnSourceDrawingAfterUpdate
    End Sub

    ''' <summary>
    ''' Any added, modified or removed source entity marks the gate as changed and restarts the
    ''' debounce timer.
    ''' </summary>
    Private Sub OnSourceDrawingChanged(sender As Object, e As EventArgs)
        If _disposed Then Return
        _refreshGate.NotifyChanged()
        ScheduleSourceRefresh()
    End Sub

    ''' <summary>
    ''' Marks the start of a batched source update on the gate; the matching end is recorded in
    ''' OnSourceDrawingAfterUpdate.
    ''' </summary>
    Private Sub OnSourceDrawingBeforeUpdate(sender As Object, e As EventArgs)
        If Not _disposed Then _refreshGate.BeginSourceUpdate()
    End Sub

    ''' <summary>
    ''' The change is recorded before the batch is closed, and the timer is restarted afterwards.
    ''' </summary>
    Private Sub OnSourceDrawingAfterUpdate(sender As Object, e As EventArgs)
        If _disposed Then Return
        _refreshGate.NotifyChanged()
        _refreshGate.EndSourceUpdate()
        ScheduleSourceRefresh()
    End Sub

    ''' <summary>
    ''' Stop then Start restarts the full interval, so changes 50 ms apart keep pushing the tick
    ''' back until 120 ms pass with no change.
    ''' </summary>
    Private Sub ScheduleSourceRefresh()
        If _disposed Then Return
        _refreshTimer.Stop()
        _refreshTimer.Start()
    End Sub

    ''' <summary>
    ''' Restarts the debounce timer unless the controller has been disposed.
    ''' </summary>
    Private Sub ScheduleSourceRefreshIfPending()
        If Not _disposed Then ScheduleSourceRefresh()
    End Sub

    ''' <summary>
    ''' The timer is stopped first, so each tick acts once. While annotating or while the view is
    ''' prompting for a value the refresh is postponed by restarting the timer. Otherwise the gate
    ''' decides whether a refresh may start.
    ''' </summary>
    Private Sub OnRefreshTimer(sender As Object, e As EventArgs)
        _refreshTimer.Stop()
        If _disposed Then Return
        If _session.Mode <> BridgeSectionAnnotationMode.None OrElse _view.IsGettingValue Then
            ScheduleSourceRefresh()
            Return
        End If
        If Not _refreshGate.TryBeginRefresh() Then Return

        RefreshSection()
    End Sub

    ''' <summary>
    ''' Builds a candidate section from a refreshed context, then works out for every bound
    ''' annotation whether to move, delete or keep it. Any failure before the commit throws, which
    ''' disposes the candidate and keeps the old section. Once CommitRefresh succeeds the candidate
    ''' belongs to _result, so the local is cleared.
    ''' </summary>
    Private Sub RefreshSection()
        Dim candidate As BridgeSectionBuildResult = Nothing
        Dim committed = False
        Try
            Dim oldDefinition = _result.Definition
            Dim context = BridgeSectionContextResolver.CreateRefreshed(oldDefinition.Context)
            Dim warning As String = Nothing
            Dim definition = CreateRefreshedDefinition(oldDefinition, context, warning)
            candidate = BridgeSectionBuilder.Build(definition, _result.Drawing)
            If Not String.IsNullOrWhiteSpace(warning) Then candidate.Warnings.Add(warning)
            ' Identity errors abort the whole refresh before any annotation is touched.
            If candidate.IdentityErrors.Count > 0 Then
                Throw New InvalidOperationException(String.Join(" ", candidate.IdentityErrors))
            End If
            Dim candidateSegments = BuildAssociationSegments(candidate)
            Dim resolvedPoints As New Dictionary(Of DwgEntity, List(Of Vector2D?))()
            Dim annotationsToDelete As New List(Of DwgEntity)()
            For Each pair In _bindings.ToList()
                Dim entity = pair.Key
                Dim binding = pair.Value
                Dim anchors = {binding.First, binding.Second}
                ' An anchor that uses a source which failed to rebuild cannot be re-placed, so the
                ' whole refresh is abandoned rather than moving some annotations.
                If anchors.Where(Function(item) item IsNot Nothing).Any(Function(item) AnchorUsesFailedSource(item, candidate.FailedSourceKeys)) Then
                    Throw New InvalidOperationException("Источник привязанной аннотации не удалось перестроить. Старое сечение сохранено.")
                End If
                Dim statuses As New List(Of BridgeSectionAnchorResolutionStatus)()
                Dim points As New List(Of Vector2D?)()
                For Each anchor In anchors
                    ' A missing anchor still adds a Nothing point, so index 0 always belongs to
                    ' the first anchor and index 1 to the second.
                    If anchor Is Nothing Then
                        points.Add(Nothing)
                        Continue For
                    End If
                    Dim resolution = BridgeSectionAssociationGeometry.Resolve(anchor, candidateSegments)
                    statuses.Add(resolution.Status)
                    If resolution.Status = BridgeSectionAnchorResolutionStatus.Resolved Then
                        points.Add(New Vector2D(resolution.Point(0), resolution.Point(1)))
                    Else
                        points.Add(Nothing)
                    End If
                Next
                ' The policy gets whether no anchor was resolved at all, plus each anchor's
                ' status. Rollback aborts the refresh, Delete queues the annotation for removal
                ' and Update records the new points. Any other action leaves the annotation as it
                ' is.
                Dim refreshAction = BridgeSectionAnnotationRefreshPolicy.Decide(statuses.Count = 0, statuses.ToArray())
                If refreshAction = BridgeSectionAnnotationRefreshAction.Rollback Then
                    Throw New InvalidOperationException("Привязку аннотации нельзя однозначно восстановить. Старое сечение сохранено.")
                ElseIf refreshAction = BridgeSectionAnnotationRefreshAction.Delete Then
                    annotationsToDelete.Add(entity)
                ElseIf refreshAction = BridgeSectionAnnotationRefreshAction.Update Then
                    resolvedPoints(entity) = points
                End If
            Next

            CommitRefresh(candidate, resolvedPoints, annotationsToDelete)
            ' Ownership has passed to _result, so the failure handler must not dispose it.
            candidate = Nothing
            committed = True
            _refreshGate.CompleteRefresh(True)
            UpdateBuildStatus()
            _frame.Caption = _result.Definition.Caption
            _view.Invalidate()
            ' Restarts the timer to pick up source changes that arrived while this refresh ran.
            ScheduleSourceRefreshIfPending()
        Catch ex As Exception
            Dim failure = ex
            Dim operationFailure = failure
            ' Only an uncommitted failure disposes the candidate and reports an unsuccessful
            ' refresh to the gate. The exception returned by the coordinator supplies the message
            ' shown.
            If Not committed Then
                operationFailure = BridgeSectionRefreshFailureCoordinator.FinalizeFailure(
                    failure,
                    Sub()
                        If candidate IsNot Nothing Then candidate.Dispose()
                    End Sub,
                    Sub() _refreshGate.CompleteRefresh(False))
            End If
            ' Setting the status is guarded so a failure here does not escape the timer tick.
            Try
                SetStatus("Сечение не обновлено: " & operationFailure.Message)
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the old station, origin, tangent and angle unless the alignment and bridge are
    ''' available. If the definition was tied to a preset axis, the preset is looked up again by
    ''' support number, span number and bearing flag. When it is missing a warning is set and the
    ''' last cutting plane is kept unchanged.
    ''' </summary>
    Private Shared Function CreateRefreshedDefinition(oldDefinition As BridgeSectionDefinition, context As BridgeSectionContext, ByRef warning As String) As BridgeSectionDefinition
        Dim station = oldDefinition.Station
        Dim origin = oldDefinition.Origin
        Dim tangent = oldDefinition.Tangent
        Dim angle = oldDefinition.AngleDegrees

        Dim preset As BridgeSectionPreset = Nothing
        If Not String.IsNullOrWhiteSpace(oldDefinition.PresetCaption) Then
            preset = context.Presets.FirstOrDefault(Function(item)
                                                        Return item IsNot Nothing AndAlso item.Axis IsNot Nothing AndAlso
                                                               item.SupportNumber = oldDefinition.PresetSupportNumber AndAlso
                                                               item.SpanNumber = oldDefinition.PresetSpanNumber AndAlso
                                                               item.IsBearingAxis = oldDefinition.PresetIsBearingAxis
                                                    End Function)
            If preset Is Nothing Then warning = "Исходная ось привязки сечения удалена; сохранена последняя плоскость сечения."
        End If

        If context.Alignment IsNot Nothing AndAlso context.Bridge IsNot Nothing Then
            If String.IsNullOrWhiteSpace(oldDefinition.PresetCaption) OrElse preset IsNot Nothing Then
                If preset IsNot Nothing Then
                    ' The station becomes the alignment crossing nearest the axis midpoint, or the
                    ' midpoint itself when the axis does not cross the alignment.
                    Dim polyline = New Polyline3D()
                    context.Alignment.Plan.CompoundLine.ToPolyLine(polyline)
                    Dim presetCenter = New Vector2D((preset.Axis.StartPoint.X + preset.Axis.EndPoint.X) / 2, (preset.Axis.StartPoint.Y + preset.Axis.EndPoint.Y) / 2)
                    Dim centerPosition = presetCenter
                    Dim intersections = polyline.GetIntersections(preset.Axis.StartPoint.Pos, preset.Axis.EndPoint.Pos)
                    If intersections IsNot Nothing AndAlso intersections.Any() Then
                        centerPosition = intersections _
                            .OrderBy(Function(point) BridgeSectionGeometry.Distance2D(point.X, point.Y, presetCenter.X, presetCenter.Y)) _
                            .First()
                    End If

                    Dim refreshedDistance As Double
                    If Not context.Alignment.Plan.CompoundLine.PosToStaOffset(centerPosition, station, refreshedDistance) Then
                        Throw New InvalidOperationException("Не удалось определить пикет обновлённой оси сечения.")
                    End If
                End If
                ' The origin is placed on the alignment at the station, offset sideways by the
                ' bridge's transverse offset, and the tangent comes from the alignment direction
                ' there.
                If Not context.Alignment.Plan.CompoundLine.StaOffsetToPos(station, context.Bridge.TransverseOffset, origin) Then
                    Throw New InvalidOperationException("Не удалось восстановить положение сечения на трассе.")
                End If
                Dim refreshedFrom As Vector2D
                Dim refreshedTo As Vector2D
                If Not context.Alignment.Plan.CompoundLine.GetTangentPosition(station, refreshedFrom, refreshedTo) Then
                    Throw New InvalidOperationException("Не удалось восстановить направление трассы для сечения.")
                End If
                tangent = New Vector2D(refreshedTo.X - refreshedFrom.X, refreshedTo.Y - refreshedFrom.Y)
                ' The angle is measured from the alignment's left normal, the tangent turned 90°,
                ' to the preset axis. The axis is flipped when needed so the dot product is
                ' non-negative, keeping the angle within ±90°. Example: tangent (1,0) gives normal
                ' (0,1); axis (1,1)/√2 gives dot 0.707 and cross −0.707, so the angle is −45°.
                If preset IsNot Nothing Then
                    Dim lineDeltaX = preset.Axis.EndPoint.X - preset.Axis.StartPoint.X
                    Dim lineDeltaY = preset.Axis.EndPoint.Y - preset.Axis.StartPoint.Y
                    Dim presetLength = BridgeSectionGeometry.Distance2D(0R, 0R, lineDeltaX, lineDeltaY)
                    Dim tangentLength = BridgeSectionGeometry.Distance2D(0R, 0R, tangent.X, tangent.Y)
                    ' A zero-length axis or tangent would divide by zero below, so it aborts the
                    ' refresh.
                    If presetLength <= 0 OrElse tangentLength <= 0 Then
                        Throw New InvalidOperationException("Обновлённая ось сечения имеет нулевую длину.")
                    End If

                    Dim directionX = lineDeltaX / presetLength
                    Dim directionY = lineDeltaY / presetLength
                    Dim tangentX = -tangent.Y / tangentLength
                    Dim tangentY = tangent.X / tangentLength
                    Dim projection = tangentX * directionX + tangentY * directionY
                    If projection < 0 Then
                        directionX = -directionX
                        directionY = -directionY
                        projection = -projection
                    End If
                    angle = Math.Atan2(tangentX * directionY - tangentY * directionX, projection) * 180.0 / Math.PI
                    ' Projects the origin onto the preset axis line. The axis from (0,0) to (10,0)
                    ' with origin (3,4) gives parameter 0.3 and origin (3,0). lengthSquared is
                    ' positive because presetLength was checked above.
                    Dim presetOrigin = preset.Axis.StartPoint.Pos
                    Dim presetDeltaX = preset.Axis.EndPoint.X - preset.Axis.StartPoint.X
                    Dim presetDeltaY = preset.Axis.EndPoint.Y - preset.Axis.StartPoint.Y
                    Dim lengthSquared = presetDeltaX * presetDeltaX + presetDeltaY * presetDeltaY
                    Dim parameter = ((origin.X - presetOrigin.X) * presetDeltaX +
                                     (origin.Y - presetOrigin.Y) * presetDeltaY) / lengthSquared
                    origin = New Vector2D(
                        presetOrigin.X + parameter * presetDeltaX,
                        presetOrigin.Y + parameter * presetDeltaY)
                End If
            End If
        End If
        ' Half-width, preset caption and number carry over from the old definition, and
        ' CopyIdentityFrom carries its identity too.
        Dim definition = New BridgeSectionDefinition(context, station, origin, tangent, angle,
                                                     oldDefinition.HalfWidth, oldDefinition.PresetCaption,
                                                     oldDefinition.Number)
        definition.CopyIdentityFrom(oldDefinition)
        Return definition
    End Function

    ''' <summary>
    ''' Replaces the section as one transaction. The five delegates begin the drawing update, apply
    ''' the change, end the update, restore the old state after a failure, and finally hand over
    ''' ownership. Annotation snapshots are taken before anything moves so the restore step can put
    ''' them back.
    ''' </summary>
    Private Sub CommitRefresh(
        ByRef candidate As BridgeSectionBuildResult,
        resolvedPoints As Dictionary(Of DwgEntity, List(Of Vector2D?)),
        annotationsToDelete As IEnumerable(Of DwgEntity))

        Dim oldResult = _result
        Dim sectionDrawing = oldResult.Drawing
        Dim newResult = candidate
        Dim oldEntities = oldResult.GeometryEntities.ToList()
        Dim newEntities = newResult.GeometryEntities.ToList()
        Dim deleteAnnotations = annotationsToDelete.Distinct().ToList()
        Dim snapshots As New Dictionary(Of DwgEntity, BridgeSectionAnnotationSnapshot)()
        For Each pair In resolvedPoints
            snapshots(pair.Key) = CaptureAnnotation(pair.Key)
        Next
        BridgeSectionRefreshTransaction.Execute(
            Sub() sectionDrawing.BeginUpdate(),
            Sub()
                ' Suppresses rebinding while annotations are moved on purpose; otherwise the
                ' modified handler would re-derive anchors from geometry that is about to be
                ' replaced.
                _updatingAnnotations = True
                Try
                    For Each pair In resolvedPoints
                        UpdateAnnotationGeometry(pair.Key, pair.Value)
                    Next
                Finally
                    _updatingAnnotations = False
                End Try
                ' The selection is cleared because it may hold old section entities that are about
                ' to be removed.
                _view.SelectionSet.Clear()
                For Each entity In oldEntities
                    If sectionDrawing.ActiveSpace.Entities.Contains(entity) Then sectionDrawing.ActiveSpace.Entities.Remove(entity)
                Next
                ' Keeps OnSectionEntityRemoving from dropping bindings of deleted annotations,
                ' since the restore step may need to re-add them.
                _removingAnnotation = True
                Try
                    For Each entity In deleteAnnotations
                        If sectionDrawing.ActiveSpace.Entities.Contains(entity) Then sectionDrawing.ActiveSpace.Entities.Remove(entity)
                    Next
                Finally
                    _removingAnnotation = False
                End Try
                ' The layer's protected set switches to the new geometry.
                _layer.ReplaceProtectedEntities(newEntities)
            End Sub,
            Sub() sectionDrawing.EndUpdate(),
            Sub()
                ' Restore keeps going after individual failures, collecting every error, and
                ' reports them together as one AggregateException.
                Dim restoreErrors As New List(Of Exception)()
                _updatingAnnotations = True
                Try
                    For Each pair In snapshots
                        Try
                            RestoreAnnotation(pair.Key, pair.Value)
                        Catch ex As Exception
                            restoreErrors.Add(ex)
                        End Try
                    Next
                Finally
                    _updatingAnnotations = False
                End Try
                For Each entity In newEntities
                    Try
                        If sectionDrawing.ActiveSpace.Entities.Contains(entity) Then sectionDrawing.ActiveSpace.Entities.Remove(entity)
                    Catch ex As Exception
                        restoreErrors.Add(ex)
                    End Try
                Next
                ' Old geometry and any annotations deleted in the apply step are re-added only
                ' when absent, so a partial apply is undone without duplicates.
                For Each entity In oldEntities.Concat(deleteAnnotations)
                    Try
                        If Not sectionDrawing.ActiveSpace.Entities.Contains(entity) Then sectionDrawing.ActiveSpace.Add(entity)
                    Catch ex As Exception
                        restoreErrors.Add(ex)
                    End Try
                Next
                Try
                    _layer.ReplaceProtectedEntities(oldEntities)
                Catch ex As Exception
                    restoreErrors.Add(ex)
                End Try
                If restoreErrors.Count > 0 Then Throw New AggregateException("Не удалось восстановить часть объектов прежнего сечения.", restoreErrors)
            End Sub,
            Sub()
                ' Ownership of the section drawing moves to the new result before the old result
                ' is released, and source drawing events are moved if the refreshed context points
                ' to another drawing.
                newResult.TakeDrawingOwnership()
                oldResult.ReleaseDrawingOwnership()
                _result = newResult
                Dim sourceDrawing = newResult.Definition.Context.Drawing
                If Not ReferenceEquals(_sourceDrawing, sourceDrawing) Then
                    DetachSourceDrawing()
                    _sourceDrawing = sourceDrawing
                    AttachSourceDrawing()
                End If
                ' Deleted annotations leave every tracking collection and are disposed. Disposal
                ' errors become warnings, so a commit that has already happened is not undone.
                For Each entity In deleteAnnotations
                    _bindings.Remove(entity)
                    Dim dimension = TryCast(entity, DwgDimensionRotated)
                    If dimension IsNot Nothing Then _dimensions.Remove(dimension)
                    Dim elevation = TryCast(entity, DwgLeader)
                    If elevation IsNot Nothing Then _leaders.Remove(elevation)
                    Try
                        entity.Dispose()
                    Catch ex As Exception
                        _result.Warnings.Add("Не удалось освободить удалённую аннотацию: " & ex.Message)
                    End Try
                Next
                Try
                    oldResult.Dispose()
                Catch ex As Exception
                    _result.Warnings.Add("Не удалось освободить прежнюю геометрию сечения: " & ex.Message)
                End Try
            End Sub)
        ' Clearing the ByRef argument stops the caller from holding a result that now belongs to
        ' _result.
        candidate = Nothing
    End Sub

    ''' <summary>
    ''' Captures what UpdateAnnotationGeometry may change: the four points of a dimension, or a
    ''' leader's position, text and vertices. Other entity types give an empty snapshot.
    ''' </summary>
    Private Shared Function CaptureAnnotation(entity As DwgEntity) As BridgeSectionAnnotationSnapshot
        Dim snapshot = New BridgeSectionAnnotationSnapshot()
        Dim dimension = TryCast(entity, DwgDimensionRotated)
        If dimension IsNot Nothing Then
            snapshot.First = dimension.BasePoint1
            snapshot.Second = dimension.BasePoint2
            snapshot.Definition = dimension.DefinitionPoint
            snapshot.TextDefinition = dimension.TextDefinitionPoint
            Return snapshot
        End If
        Dim leader = TryCast(entity, DwgLeader)
        If leader IsNot Nothing Then
            snapshot.Position = leader.Position
            snapshot.Content = leader.Content
            For index = 0 To leader.Count - 1
                snapshot.LeaderPoints.Add(leader(index))
            Next
        End If
        Return snapshot
    End Function

    ''' <summary>
    ''' Writes the captured values back. Only the vertex indices present in both the leader and the
    ''' snapshot are restored.
    ''' </summary>
    Private Shared Sub RestoreAnnotation(entity As DwgEntity, snapshot As BridgeSectionAnnotationSnapshot)
        Dim dimension = TryCast(entity, DwgDimensionRotated)
        If dimension IsNot Nothing Then
            dimension.BasePoint1 = snapshot.First
            dimension.BasePoint2 = snapshot.Second
            dimension.DefinitionPoint = snapshot.Definition
            dimension.TextDefinitionPoint = snapshot.TextDefinition
            Return
        End If
        Dim leader = TryCast(entity, DwgLeader)
        If leader Is Nothing Then Return
        Dim restoredPointCount = Math.Min(leader.Count, snapshot.LeaderPoints.Count)
        For index = 0 To restoredPointCount - 1
            leader(index) = snapshot.LeaderPoints(index)
        Next
        leader.Position = snapshot.Position
        leader.Content = snapshot.Content
    End Sub

    ''' <summary>
    ''' A missing point keeps the old base point. The definition and text points move by the shift
    ''' of the base points' midpoint. Example: old (0,0),(10,0) to new (2,1),(12,1) gives a shift of
    ''' (2,1). Aligned dimensions instead remap the definition point, and a user-placed text point,
    ''' relative to the moved base line.
    ''' </summary>
    Private Sub UpdateAnnotationGeometry(entity As DwgEntity, points As List(Of Vector2D?))
        Dim dimension = TryCast(entity, DwgDimensionRotated)
        If dimension IsNot Nothing Then
            Dim oldP1 = dimension.BasePoint1
            Dim oldP2 = dimension.BasePoint2
            Dim oldDefinition = dimension.DefinitionPoint
            Dim oldText = dimension.TextDefinitionPoint
            Dim userText = dimension.UserDefindTextPosition
            Dim firstPoint = If(points.Count > 0 AndAlso points(0).HasValue, points(0).Value, oldP1)
            Dim secondPoint = If(points.Count > 1 AndAlso points(1).HasValue, points(1).Value, oldP2)
            Dim translation = New Vector2D((firstPoint.X + secondPoint.X - (oldP1.X + oldP2.X)) * 0.5,
                                           (firstPoint.Y + secondPoint.Y - (oldP1.Y + oldP2.Y)) * 0.5)
            Dim definition = New Vector2D(oldDefinition.X + translation.X, oldDefinition.Y + translation.Y)
            Dim textDefinition = New Vector2D(oldText.X + translation.X, oldText.Y + translation.Y)
            If TypeOf dimension Is DwgDimensionAligned Then
                Dim movedDefinition = BridgeSectionAnnotationRefreshGeometry.RemapAlignedPoint(
                    New Double() {oldP1.X, oldP1.Y}, New Double() {oldP2.X, oldP2.Y},
                    New Double() {firstPoint.X, firstPoint.Y}, New Double() {secondPoint.X, secondPoint.Y},
                    New Double() {oldDefinition.X, oldDefinition.Y})
                definition = New Vector2D(movedDefinition(0), movedDefinition(1))
                If userText Then
                    Dim movedText = BridgeSectionAnnotationRefreshGeometry.RemapAlignedPoint(
                        New Double() {oldP1.X, oldP1.Y}, New Double() {oldP2.X, oldP2.Y},
                        New Double() {firstPoint.X, firstPoint.Y}, New Double() {secondPoint.X, secondPoint.Y},
                        New Double() {oldText.X, oldText.Y})
                    textDefinition = New Vector2D(movedText(0), movedText(1))
                End If
            End If
            dimension.BasePoint1 = firstPoint
            dimension.BasePoint2 = secondPoint
            dimension.DefinitionPoint = definition
            ' The text point is written only when the user had placed it; otherwise the dimension
            ' keeps positioning its own text.
            If userText Then dimension.TextDefinitionPoint = textDefinition
            Return
        End If
        ' A leader moves rigidly by the shift of its first vertex, so every vertex and the label
        ' keep their relative layout; its text is then regenerated from the new height.
        Dim leader = TryCast(entity, DwgLeader)
        If leader Is Nothing OrElse leader.Count = 0 OrElse points.Count = 0 Then Return
        If Not points(0).HasValue Then Return

        Dim newPoint = points(0).Value
        Dim movedBy = New Vector2D(newPoint.X - leader(0).X, newPoint.Y - leader(0).Y)
        For index = 0 To leader.Count - 1
            leader(index) = New Vector2D(leader(index).X + movedBy.X, leader(index).Y + movedBy.Y)
        Next
        leader.Position = New Vector2D(leader.Position.X + movedBy.X, leader.Position.Y + movedBy.Y)
        leader.Content = ElevationText(newPoint.Y)
        UpdateLeaderGeometry(leader)
    End Sub

    ''' <summary>
    ''' Forgets the annotation in every collection, takes it out of the section drawing if present
    ''' and disposes it. The flag stops OnSectionEntityRemoving from repeating the cleanup.
    ''' </summary>
    Private Sub RemoveAnnotation(entity As DwgEntity)
        If entity Is Nothing Then Return
        _removingAnnotation = True
        Try
            _bindings.Remove(entity)
            Dim dimension = TryCast(entity, DwgDimensionRotated)
            If dimension IsNot Nothing Then _dimensions.Remove(dimension)
            Dim leader = TryCast(entity, DwgLeader)
            If leader IsNot Nothing Then _leaders.Remove(leader)
            If _result.Drawing.ActiveSpace.Entities.Contains(entity) Then _result.Drawing.ActiveSpace.Entities.Remove(entity)
            entity.Dispose()
        Finally
            _removingAnnotation = False
        End Try
    End Sub

    ''' <summary>
    ''' When the user deletes an annotation from the section drawing it is dropped from tracking, so
    ''' later refreshes do not try to move it.
    ''' </summary>
    Private Sub OnSectionEntityRemoving(sender As Object, e As EventArgs)
        If _removingAnnotation Then Return
        Dim entity = TryCast(sender, DwgEntity)
        If entity Is Nothing Then Return
        _bindings.Remove(entity)
        Dim dimension = TryCast(entity, DwgDimensionRotated)
        If dimension IsNot Nothing Then _dimensions.Remove(dimension)
        Dim leader = TryCast(entity, DwgLeader)
        If leader IsNot Nothing Then _leaders.Remove(leader)
    End Sub

    ''' <summary>
    ''' Ends any annotation input and restores the header before saving. An empty path means the
    ''' dialog was cancelled. Failures, including a missing export provider, are shown in a message
    ''' box rather than rethrown.
    ''' </summary>
    Private Sub ExportDwg(sender As Object, e As EventArgs)
        CancelAnnotation(False)
        SetDefinitionHeader()
        Try
            Dim path = FuncFiles.FuncSaveFilePathName("Экспорт сечения",
                                                      "AutoCAD files (*.dwg)|*.dwg|All files (*.*)|*.*")
            If String.IsNullOrWhiteSpace(path) Then Return

            Dim provider = Topomatic.Acax.Export.DrawingExportProvider.GetProvider("DWG")
            If provider Is Nothing Then Throw New InvalidOperationException("Провайдер экспорта DWG недоступен.")

            provider.SaveToFile(path, _result.Drawing)
            SetStatus("Сечение экспортировано: " & path)
        Catch ex As Exception
            MessageBox.Show("Не удалось экспортировать сечение." & Environment.NewLine & ex.Message,
                            "Экспорт DWG", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' The flag is set first, so the drawing, timer and filter handlers that may still fire during
    ''' teardown return early. The Finally block frees the tooltip, timer, gate, layer and result
    ''' even if unhooking view or drawing events throws. A second call does nothing.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True
        EndAnnotationInput()
        _refreshTimer.Stop()
        DetachSourceDrawing()
        If _messageFilter IsNot Nothing Then
            Application.RemoveMessageFilter(_messageFilter)
            _messageFilter = Nothing
        End If

        Try
            If _view IsNot Nothing Then
                RemoveHandler _view.MouseMove, AddressOf OnMouseMove
                RemoveHandler _view.MouseDown, AddressOf OnMouseDown
                RemoveHandler _view.KeyDown, AddressOf OnKeyDown
                RemoveHandler _view.DynamicDraw, _dynamicDrawHandler
                RemoveHandler _view.SelectedChanged, AddressOf OnSelectedChanged
                RemoveHandler _result.Drawing.ModifyEntity, AddressOf OnDrawingEntityModified
                RemoveHandler _result.Drawing.BeforeRemoveEntity, AddressOf OnSectionEntityRemoving

                If _layer IsNot Nothing Then _view.RemoveLayer(_layer)
            End If
        Finally
            _toolTip.Dispose()
            RemoveHandler _refreshTimer.Tick, AddressOf OnRefreshTimer
            _refreshTimer.Dispose()
            _refreshGate.Dispose()
            If _layer IsNot Nothing Then _layer.Dispose()
            If _result IsNot Nothing Then _result.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' At measure stage 3 an aligned preview starts with its definition point on the second point,
    ''' and a linear one is built by EnsureLinearPreview. At elevation stage 2 the leader preview
    ''' starts with its label on the anchor. Prepare gives the preview access to the drawing so it
    ''' can be painted without being added to it.
    ''' </summary>
    Private Sub RecreatePreview()
        DisposePreview()

        If _session.Mode = BridgeSectionAnnotationMode.Measure AndAlso _session.Stage = 3 Then
            Dim first = ToVector(_session.FirstPoint)
            Dim second = ToVector(_session.SecondPoint)
            If _dimensionKind = BridgeSectionDimensionKind.Linear Then
                EnsureLinearPreview(second)
                Return
            End If
            _previewDimension = New DwgDimensionAligned() With {
                .BasePoint1 = first,
                .BasePoint2 = second,
                .DefinitionPoint = second
            }
            StyleDimension(_previewDimension)
            CenterDimensionText(_previewDimension)
            _previewDimension.Prepare(_result.Drawing)
        ElseIf _session.Mode = BridgeSectionAnnotationMode.Elevation AndAlso _session.Stage = 2 Then
            Dim anchor = ToVector(_session.FirstPoint)
            _previewLeader = CreateLeader(anchor, anchor)
            _previewLeader.Prepare(_result.Drawing)
        End If
    End Sub

    Private Sub DisposePreview()
        If _previewDimension IsNot Nothing Then _previewDimension.Dispose()
        If _previewLeader IsNot Nothing Then _previewLeader.Dispose()
        _previewDimension = Nothing
        _previewRotation = Nothing
        _previewLeader = Nothing
    End Sub

    ''' <summary>
    ''' Reuses the preview while the resolved rotation stays within 1e-9 rad and only moves its
    ''' definition point. When the rotation changes, for example from horizontal to vertical as the
    ''' cursor moves round the points, a new rotated dimension is created through the drawing's
    ''' factory and then removed from it at once, so it stays preview-only.
    ''' </summary>
    Private Sub EnsureLinearPreview(placement As Vector2D)
        Dim first = ToVector(_session.FirstPoint)
        Dim second = ToVector(_session.SecondPoint)
        Dim dimensionData = BridgeSectionAnnotationGeometry.ResolveLinearDimension(
            {first.X, first.Y}, {second.X, second.Y}, {placement.X, placement.Y})
        Dim definitionPoint = dimensionData.DefinitionPoint
        Dim definition = New Vector2D(definitionPoint(0), definitionPoint(1))
        If _previewDimension IsNot Nothing AndAlso _previewRotation.HasValue AndAlso
           Math.Abs(_previewRotation.Value - dimensionData.RotationRadians) <= 0.000000001 Then
            _previewDimension.DefinitionPoint = definition
            Return
        End If

        If _previewDimension IsNot Nothing Then _previewDimension.Dispose()
        _previewDimension = _result.Drawing.ActiveSpace.AddDimRotated(first, second, definition, dimensionData.RotationRadians)
        _result.Drawing.ActiveSpace.Entities.Remove(_previewDimension)
        _previewRotation = dimensionData.RotationRadians
        StyleDimension(_previewDimension)
        CenterDimensionText(_previewDimension)
    End Sub

    ''' <summary>
    ''' Paints the entity through the pen with the view's current annotation scale and screen
    ''' rotation, without it being part of the drawing.
    ''' </summary>
    Private Sub PaintPreview(pen As CadPen, entity As DwgEntity)
        Dim args = New PaintEntityEventArgs(True, pen) With {
            .AnnotationScale = _view.AnnotationScale,
            .AnnotationRotation = _view.ScreenRotation
        }
        PaintEntityEventArgs.PaintEntity(entity, args)
    End Sub

    ''' <summary>
    ''' Every size comes from the style's millimetre values converted to model units. Annotative
    ''' scaling is off and every scale factor is 1, so those sizes apply unchanged. Both arrowheads
    ''' use ticks, and the entity goes on the style's annotation layer, which is created if missing.
    ''' </summary>
    Private Sub StyleDimension(dimension As DwgDimensionRotated)
        If dimension Is Nothing Then Return
        Dim accent = AccentColor()
        dimension.Color = accent
        dimension.TextColor = accent
        dimension.DimensionLineColor = accent
        dimension.ExtensionLineColor = accent
        dimension.TextHeight = _annotationHeight
        dimension.ArrowheadSize = BridgeSectionAnnotationStyle.PaperToModel(_annotationStyle.TickSizeMm, _annotationStyle.ScaleDenominator)
        dimension.TextGap = BridgeSectionAnnotationStyle.PaperToModel(_annotationStyle.GapMm, _annotationStyle.ScaleDenominator)
        dimension.ExtensionLineOffset = BridgeSectionAnnotationStyle.PaperToModel(_annotationStyle.ExtensionOffsetMm, _annotationStyle.ScaleDenominator)
        dimension.ExtensionLineExtend = BridgeSectionAnnotationStyle.PaperToModel(_annotationStyle.ExtensionBeyondMm, _annotationStyle.ScaleDenominator)
        dimension.Annotative = False
        dimension.AnnotationScale = 1.0
        dimension.ScaleFactor = 1.0
        dimension.LinearScaleFactor = 1.0
        dimension.ArrowheadType = AcDimArrowheadType.Tick
        dimension.Arrowhead1Type = AcDimArrowheadType.Tick
        dimension.Arrowhead2Type = AcDimArrowheadType.Tick
        dimension.VerticalTextPosition = AcDimVerticalJustification.Above
        dimension.HorizontalTextPosition = AcDimHorizontalJustification.AtCenter
        dimension.Fit = CType(3, AcDimFit)
        dimension.ForceLineInside = True
        dimension.DimSuffix = String.Empty
        dimension.PrimaryUnitsPrecision = CType(_annotationStyle.Precision, AcDimPrecision)
        dimension.Layer = EnsureAnnotationLayer()
    End Sub

    ''' <summary>
    ''' Uses the same text height, tick size and layer as dimensions, then updates the leader's text
    ''' and alignment.
    ''' </summary>
    Private Sub StyleLeader(leader As DwgLeader)
        If leader Is Nothing Then Return
        leader.Height = _annotationHeight
        leader.ArrowheadSize = BridgeSectionAnnotationStyle.PaperToModel(_annotationStyle.TickSizeMm, _annotationStyle.ScaleDenominator)
        leader.Annotative = False
        leader.AnnotationScale = 1.0
        leader.AutoMirror = True
        leader.Mirror = False
        leader.Layer = EnsureAnnotationLayer()
        UpdateLeaderGeometry(leader)
    End Sub

    ''' <summary>
    ''' The text always reflects vertex 0's Y. A label left of the anchor uses top alignment and one
    ''' to the right uses bottom alignment. At equal X the previous alignment is kept.
    ''' </summary>
    Private Shared Sub UpdateLeaderGeometry(leader As DwgLeader)
        If leader Is Nothing OrElse leader.Count = 0 Then Return
        leader.Content = ElevationText(leader(0).Y)
        If leader.Position.X < leader(0).X Then
            leader.VerticalAlignment = VerticalAlignment.TopText
        ElseIf leader.Position.X > leader(0).X Then
            leader.VerticalAlignment = VerticalAlignment.BottomText
        End If
    End Sub

    ''' <summary>
    ''' Places the text at the midpoint between the two upper points and clears the user-positioned
    ''' flag, so refresh code treats the text as automatic.
    ''' </summary>
    Private Shared Sub CenterDimensionText(dimension As DwgDimensionRotated)
        If dimension Is Nothing Then Return
        dimension.TextDefinitionPoint = New Vector2D(
            (dimension.UpperPoint1.X + dimension.UpperPoint2.X) / 2,
           (dimension.UpperPoint1.Y + dimension.UpperPoint2.Y) / 2)
        dimension.UserDefindTextPosition = False
    End Sub

    ''' <summary>
    ''' Looks up the style's layer by name, ignoring case, and adds it to the section drawing only
    ''' when no layer matches.
    ''' </summary>
    Private Function EnsureAnnotationLayer() As DwgLayer
        For Each item In _result.Drawing.Layers
            If String.Equals(item.Name, _annotationStyle.LayerName, StringComparison.OrdinalIgnoreCase) Then Return item
        Next
        Return _result.Drawing.Layers.Add(_annotationStyle.LayerName)
    End Function

    Private Shared Function AccentColor() As CadColor
        Return New CadColor(Color.FromArgb(37, 99, 235))
    End Function

    ''' <summary>
    ''' Edits a copy of the style, so a cancelled dialog or a failed Validate leaves the current
    ''' style as it was. Layer choices merge names from the section drawing, the source drawing when
    ''' present, and the current layer name. Applying to existing annotations also recentres
    ''' dimension text.
    ''' </summary>
    Private Sub EditAnnotationStyle(sender As Object, e As EventArgs)
        CancelAnnotation(False)
        Dim style = _annotationStyle.Copy()
        Dim layerNames = BridgeSectionLayerNames.Merge(
            _result.Drawing.Layers.Cast(Of DwgLayer)().Select(Function(item) item.Name),
            If(_result.Definition.Context.Drawing Is Nothing,
               Enumerable.Empty(Of String)(),
               _result.Definition.Context.Drawing.Layers.Cast(Of DwgLayer)().Select(Function(item) item.Name)),
            style.LayerName)
        Using dialog = BridgeSectionUiFactory.CreateStyleDialog(style, layerNames)
            If dialog.ShowDialog(_frame.Control) <> DialogResult.OK Then Return
            style = dialog.ReadStyle()

            Try
                style.Validate()
                _annotationStyle = style
                _annotationHeight = BridgeSectionAnnotationStyle.PaperToModel(style.TextHeightMm, style.ScaleDenominator)
                EnsureAnnotationLayer()
                If dialog.ApplyToExisting Then ApplyStyleToExistingAnnotations()
                SetStatus("Стиль аннотаций обновлён.")
                _view.Unlock()
                _view.Invalidate()
            Catch ex As Exception
                MessageBox.Show("Не удалось применить стиль." & Environment.NewLine & ex.Message,
                                "Стиль аннотаций", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End Try
        End Using
    End Sub

    Private Shared Function CreateStyleNumber(value As Double, decimalPlaces As Integer, maximum As Double) As NumericUpDown
        Return BridgeSectionUiFactory.CreateStyleNumber(value, decimalPlaces, maximum)
    End Function

    Private Sub ApplyStyleToExistingAnnotations()
        For Each dimension In _dimensions
            StyleDimension(dimension)
            CenterDimensionText(dimension)
        Next
        For Each leader In _leaders
            StyleLeader(leader)
        Next
    End Sub

    ''' <summary>
    ''' Builds the step prompt and puts it in both the header and the status. In Measure stage 2 the
    ''' live length is shown with up to three decimals; a first point (0,0) and a snap at (3,4) show
    ''' 5. A suffix names the active snap kind.
    ''' </summary>
    Private Sub UpdateAnnotationStatus()
        If _session.Mode = BridgeSectionAnnotationMode.None Then Return

        Dim message As String
        If _session.Mode = BridgeSectionAnnotationMode.Measure Then
            Select Case _session.Stage
                Case 1
                    message = DimensionCaption() & ": укажите первую точку. Esc — отмена."
                Case 2
                    message = DimensionCaption() & ": укажите вторую точку. Esc — отмена."
                    If _snapPoint.HasValue Then
                        Dim first = ToVector(_session.FirstPoint)
                        message &= " Текущая длина: " &
                                   BridgeSectionGeometry.Distance2D(first.X, first.Y, _snapPoint.Value.X, _snapPoint.Value.Y).ToString("0.###",
                                                                                                                                       CultureInfo.CurrentCulture) &
                                   " м."
                    End If
                Case Else
                    message = DimensionCaption() & ": укажите положение размерной линии. Esc — отмена."
                    Dim first = ToVector(_session.FirstPoint)
                    Dim second = ToVector(_session.SecondPoint)
                    message &= " Длина: " &
                               BridgeSectionGeometry.Distance2D(first.X, first.Y, second.X, second.Y).ToString("0.###",
                                                                                                                CultureInfo.CurrentCulture) &
                               " м."
            End Select
        Else
            message = If(_session.Stage = 1,
                         "Отметка: укажите точку высоты. Esc — отмена.",
                         "Отметка: укажите положение подписи. Высота: " &
                         ToVector(_session.FirstPoint).Y.ToString("0.000", CultureInfo.CurrentCulture) &
                         " м. Esc — отмена.")
        End If

        If _snapKind = BridgeSectionSnapKind.Endpoint Then
            message &= " Привязка: вершина."
        ElseIf _snapKind = BridgeSectionSnapKind.Intersection Then
            message &= " Привязка: пересечение."
        ElseIf _snapKind = BridgeSectionSnapKind.Nearest Then
            message &= " Привязка: ближайшая точка."
        End If

        _header.Text = message
        SetStatus(message)
    End Sub

    Private Function DimensionCaption() As String
        Return If(_dimensionKind = BridgeSectionDimensionKind.Linear,
                  "Линейный размер",
                  "Параллельный размер")
    End Function

    ''' <summary>
    ''' The tooltip repeats the text, so a status too long for the label can still be read in full.
    ''' </summary>
    Private Sub SetStatus(text As String)
        _status.Text = text
        _toolTip.SetToolTip(_status, text)
    End Sub

    ''' <summary>
    ''' Idle header: the definition caption followed by the half-width with up to two decimals.
    ''' </summary>
    Private Sub SetDefinitionHeader()
        _header.Text = _result.Definition.Caption &
                       " · полуширина " & _result.Definition.HalfWidth.ToString("0.##", CultureInfo.CurrentCulture) & " м"
    End Sub

    ''' <summary>
    ''' Reads only the first two elements of the array as X and Y.
    ''' </summary>
    Private Shared Function ToVector(point As Double()) As Vector2D
        Return New Vector2D(point(0), point(1))
    End Function

    ''' <summary>
    ''' Height with exactly three decimals in the current culture, so 12.3456 is shown as 12.346
    ''' with the culture's decimal separator.
    ''' </summary>
    Private Shared Function ElevationText(height As Double) As String
        Return "▽ " & height.ToString("0.000", CultureInfo.CurrentCulture) & " м"
    End Function

    ''' <summary>
    ''' When the user edits a tracked annotation directly, its binding is re-derived from where its
    ''' points now lie. Programmatic edits during a refresh or a leader update are ignored.
    ''' </summary>
    Private Sub OnDrawingEntityModified(sender As Object, e As EventArgs)
        If _updatingLeader OrElse _updatingAnnotations Then Return

        Dim dimension = TryCast(sender, DwgDimensionRotated)
        If dimension IsNot Nothing AndAlso _dimensions.Contains(dimension) Then
            RebindAnnotation(dimension, dimension.BasePoint1, dimension.BasePoint2)
            Return
        End If

        Dim leader = TryCast(sender, DwgLeader)
        If leader Is Nothing OrElse Not _leaders.Contains(leader) OrElse leader.Count = 0 Then Return

        ' UpdateLeaderGeometry writes to the leader, and the flag keeps the resulting modify event
        ' from re-entering this handler.
        _updatingLeader = True
        Try
            UpdateLeaderGeometry(leader)
            RebindAnnotation(leader, leader(0), Nothing)
        Finally
            _updatingLeader = False
        End Try
    End Sub

    ''' <summary>
    ''' If neither point lies on section geometry the binding is removed, so the annotation no
    ''' longer follows refreshes. Otherwise the binding is replaced with the newly found anchors.
    ''' </summary>
    Private Sub RebindAnnotation(entity As DwgEntity, first As Vector2D, second As Vector2D?)
        If _result Is Nothing Then Return
        Dim firstAnchor = FindAnchorAt(first)
        Dim secondAnchor = If(second.HasValue, FindAnchorAt(second.Value), Nothing)
        If firstAnchor Is Nothing AndAlso secondAnchor Is Nothing Then
            _bindings.Remove(entity)
        Else
            _bindings(entity) = New BridgeSectionAnnotationBinding() With {.First = firstAnchor, .Second = secondAnchor}
        End If
    End Sub

    ''' <summary>
    ''' Matches the existing point with a fixed tolerance of 1e-5 rather than a screen-based one,
    ''' since it expects the point to already lie on the geometry. A point at a crossing of two
    ''' segments gives an intersection anchor. Otherwise exactly one source must contain the point,
    ''' and two or more matching sources return Nothing.
    ''' </summary>
    Private Function FindAnchorAt(point As Vector2D) As BridgeSectionAssociativeAnchor
        Dim segments = BuildAssociationSegments(_result)
        Dim snap = BridgeSectionAnnotationGeometry.FindSnap({point.X, point.Y}, segments, 0.00001)
        If snap.Kind = BridgeSectionSnapKind.None OrElse
           BridgeSectionGeometry.Distance2D(point.X, point.Y, snap.Point(0), snap.Point(1)) > 0.00001 Then Return Nothing
        If snap.FirstSegment IsNot Nothing AndAlso snap.SecondSegment IsNot Nothing Then
            Return BridgeSectionAssociationGeometry.CreateIntersectionAnchor(snap.Point, snap.FirstSegment, snap.SecondSegment, segments)
        End If

        Dim matchingSources As New List(Of String)()
        For Each group In segments _
            .Where(Function(item) Not String.IsNullOrWhiteSpace(item.SourceKey)) _
            .GroupBy(Function(item) item.SourceKey, StringComparer.Ordinal)
            Dim sourceSnap = BridgeSectionAnnotationGeometry.FindSnap({point.X, point.Y}, group, 0.00001)
            If sourceSnap.Kind <> BridgeSectionSnapKind.None AndAlso
               BridgeSectionGeometry.Distance2D(point.X, point.Y, sourceSnap.Point(0), sourceSnap.Point(1)) <= 0.00001 Then
                matchingSources.Add(group.Key)
            End If
        Next
        ' Distinct count is the number of different sources touching the point; anything but one
        ' leaves the point unanchored.
        If matchingSources.Distinct(StringComparer.Ordinal).Count() <> 1 Then Return Nothing
        Dim sourceKey = matchingSources(0)
        Dim outputSegments = segments.Where(Function(item) StringComparer.Ordinal.Equals(item.SourceKey, sourceKey))
        Return BridgeSectionAssociationGeometry.CreateAnchor(sourceKey, {point.X, point.Y}, outputSegments)
    End Function
End Class
