' Hosts an interactive on-screen preview of a support drawing sheet with zoom, pan and
' highlighting of one selected element. SetStudy builds a sheet result, the front-view visibility
' segments and per-element section contours from a study session, and only commits them if every
' step succeeds. OnPaint fits the fixed sheet into the client area, delegates sheet drawing to the
' sheet renderer with the same zoom and pan, then overlays the selected element's edges, section
' contours and front dimensions. Mouse handlers change the shared zoom and pan fields that both
' the renderer call and the overlay read, so the two layers stay aligned.
Imports DalvaTec.DrawingCore

Friend NotInheritable Class SupportDrawingPreviewControl
    Inherits Control

    ''' <summary>
    ''' Raised only at the end of a successful SetStudy, after the new sheet has replaced the old
    ''' one. It is not raised when the study is cleared or when building fails.
    ''' </summary>
    Friend Event SheetChanged As EventHandler

    ''' <summary>
    ''' Sheet size in millimetres (ISO A3 landscape). OnPaint fits this rectangle into the control
    ''' before zoom and pan are applied.
    ''' </summary>
    Private Const SheetWidthMm As Double = 420.0
    Private Const SheetHeightMm As Double = 297.0

    ''' <summary>
    ''' One entry per model element of the current capture that has a matching display entry. It is
    ''' rebuilt only after a full successful SetStudy and searched by binding id for the selection
    ''' overlay.
    ''' </summary>
    Private ReadOnly parts As New List(Of PreviewPart)
    ''' <summary>
    ''' Turns text into glyph paths in sheet millimetres for DrawPaperText. It is owned by this
    ''' control and disposed with it.
    ''' </summary>
    Private ReadOnly textRenderer As New CubeSheetRenderer()
    ''' <summary>
    ''' Builds, draws, exports and prints the sheet. The control owns its current result and must
    ''' dispose each replaced result through DisposeSheetResult.
    ''' </summary>
    Private ReadOnly sheetRenderer As New SupportSheetRenderer()
    Private studyValue As SupportDrawingStudySession
    Private sheetResultValue As SupportSheetBuildResult
    ''' <summary>
    ''' Binding id of the highlighted element, compared ordinally with PreviewPart.BindingId.
    ''' Nothing or an id with no matching part draws no overlay.
    ''' </summary>
    Private selectedBindingIdValue As String
    ''' <summary>
    ''' Non-empty only when a SetStudy failed with no earlier sheet to fall back on. OnPaint then
    ''' shows this message instead of the sheet.
    ''' </summary>
    Private errorValue As String
    Private hiddenLineCapture As SourceCapture
    ''' <summary>
    ''' Front-view segments of the last committed capture, in X/Z metres. The IsHidden flag
    ''' separates visible edges from hidden ones.
    ''' </summary>
    Private hiddenLineSegments As IReadOnlyList(Of SupportHiddenLineSegment) = Array.Empty(Of SupportHiddenLineSegment)()
    Private hiddenLineFailure As Exception
    Private showHiddenLinesValue As Boolean
    ''' <summary>
    ''' Zoom factor applied on top of the fit scale, kept between 0.25 and 8 by OnMouseWheel.
    ''' FitSheet resets it to 1.
    ''' </summary>
    Private zoomMultiplierValue As Single = 1.0F
    ''' <summary>
    ''' Pan offsets in screen pixels, added after centring. They are not scaled by zoom, so the
    ''' sheet follows the mouse one-to-one.
    ''' </summary>
    Private panXValue As Single
    Private panYValue As Single
    Private panning As Boolean
    ''' <summary>
    ''' Last mouse position seen during a pan. Each move adds only the delta since this point.
    ''' </summary>
    Private panAnchor As Point

    Friend Sub New()
        ' Double buffering prevents flicker, since every zoom or pan step repaints the whole
        ' sheet.
        DoubleBuffered = True
        BackColor = BridgeModernDialogStyle.CanvasColor
        ForeColor = BridgeModernDialogStyle.TextColor
        Dock = DockStyle.Fill
        MinimumSize = New Size(480, 360)
        ' Makes the control focusable so OnMouseDown can call Focus and mouse-wheel zoom reaches
        ' it.
        SetStyle(ControlStyles.Selectable, True)
        TabStop = True
    End Sub

    Friend Property SelectedBindingId As String
        Get
            Return selectedBindingIdValue
        End Get
        Set(value As String)
            selectedBindingIdValue = value
            Invalidate()
        End Set
    End Property

    Friend Property ShowHiddenLines As Boolean
        Get
            Return showHiddenLinesValue
        End Get
        Set(value As Boolean)
            ' Skips the repaint when the value is unchanged.
            If showHiddenLinesValue = value Then
                Return
            End If

            showHiddenLinesValue = value
            Invalidate()
        End Set
    End Property

    Friend ReadOnly Property SheetResult As SupportSheetBuildResult
        Get
            Return sheetResultValue
        End Get
    End Property

    ''' <summary>
    ''' Returns a fresh array copied from the sheet document, so callers cannot change the
    ''' renderer's warning list. Returns an empty array before any sheet exists.
    ''' </summary>
    Friend ReadOnly Property SheetWarnings As IReadOnlyList(Of String)
        Get
            Return If(sheetResultValue Is Nothing, Array.Empty(Of String)(), sheetResultValue.Document.Warnings.ToArray())
        End Get
    End Property

    Friend ReadOnly Property SheetQualityNotes As IReadOnlyList(Of String)
        Get
            Return If(sheetResultValue Is Nothing,
                Array.Empty(Of String)(),
                sheetResultValue.QualityNotes.ToArray())
        End Get
    End Property

    ''' <summary>
    ''' Restores the plain fitted view. With zoom at 1 and no pan, OnPaint centres the whole A3
    ''' sheet in the available area.
    ''' </summary>
    Friend Sub FitSheet()
        zoomMultiplierValue = 1.0F
        panXValue = 0F
        panYValue = 0F
        Invalidate()
    End Sub

    ''' <summary>
    ''' False while no sheet has been built. Otherwise the decision belongs to the sheet result for
    ''' the given study.
    ''' </summary>
    Friend Function CanPublish(study As SupportDrawingStudySession) As Boolean
        Return sheetResultValue IsNot Nothing AndAlso sheetResultValue.CanPublish(study)
    End Function

    ''' <summary>
    ''' Requires a committed sheet and throws InvalidOperationException otherwise. The study is
    ''' passed separately, so callers should pass the same session that was given to SetStudy.
    ''' </summary>
    Friend Sub ExportSvg(path As String, study As SupportDrawingStudySession)
        If sheetResultValue Is Nothing Then
            Throw New InvalidOperationException("Лист ещё не сформирован.")
        End If
        sheetRenderer.ExportSvg(path, study, sheetResultValue)
    End Sub

    ''' <summary>
    ''' The guard delegate and printer settings go straight to the renderer. The returned
    ''' PrintDocument prints the current sheet result, so the control must not be given a new study
    ''' while printing.
    ''' </summary>
    Friend Function CreatePrintDocument(study As SupportDrawingStudySession, printerSettings As Printing.PrinterSettings, guard As Func(Of Boolean)) As Printing.PrintDocument
        If sheetResultValue Is Nothing Then
            Throw New InvalidOperationException("Лист ещё не сформирован.")
        End If
        Return sheetRenderer.CreateOneToOnePrintDocument(sheetResultValue, study, printerSettings, guard)
    End Function

    ''' <summary>
    ''' Delegates to the renderer and does not touch any preview state.
    ''' </summary>
    Friend Function CreateFittedViews(study As SupportDrawingStudySession) As IReadOnlyList(Of SupportViewDefinition)
        Return sheetRenderer.CreateFittedViews(study)
    End Function

    ''' <summary>
    ''' Replaces all preview state from a study. Nothing clears the preview and returns without
    ''' raising SheetChanged. Otherwise every new value is built into locals first and assigned to
    ''' fields only at the end, so an exception part-way through leaves the previous parts, segments
    ''' and sheet intact.
    ''' </summary>
    Friend Sub SetStudy(study As SupportDrawingStudySession)
        ' The clear branch resets the data but keeps zoom, pan, selection and the hidden-line
        ' toggle.
        If study Is Nothing Then
            studyValue = Nothing
            parts.Clear()
            errorValue = String.Empty
            hiddenLineCapture = Nothing
            hiddenLineSegments = Array.Empty(Of SupportHiddenLineSegment)()
            DisposeSheetResult()
            Invalidate()
            Return
        End If

        ' Holds the freshly built sheet until it is committed, so the Catch block can dispose it
        ' if a later step throws.
        Dim newSheet As SupportSheetBuildResult = Nothing
        Try
            Dim capture = study.Document.LastKnownCapture
            newSheet = sheetRenderer.Build(study)

            Dim newHiddenLineSegments = sheetRenderer.GetFrontSegments(capture)
            Dim newParts As New List(Of PreviewPart)()
            ' ToDictionary throws on a duplicate binding id. That exception lands in the Catch
            ' below like any other build failure.
            Dim displaysByBinding = study.Displays.ToDictionary(Function(item) item.BindingId, StringComparer.Ordinal)
            For Each element In capture.Elements
                ' Only model representations become preview parts. Other representations of the
                ' same element are ignored.
                If element.Reference.Representation <> SourceRepresentation.Model Then
                    Continue For
                End If

                Dim display As SupportElementDisplay = Nothing
                ' Elements with no display entry for their raw id get no preview part, so they can
                ' never be selected or dimensioned here.
                If displaysByBinding.TryGetValue(element.Reference.RawElementId, display) Then
                    ' Triangles are converted into the capture frame's local coordinates.
                    ' Dimensions and section cuts are then measured in the same X/Z system the
                    ' front view uses.
                    Dim triangles = ToLocalTriangles(element.Triangles, study.Document.LastKnownCapture.Frame)
                    Dim contours As List(Of BridgeSectionContour)
                    ' A failed section projection for one element only empties that element's
                    ' contours. The element still gets a part, so it stays selectable and
                    ' dimensionable.
                    Try
                        contours = SupportDrawingGeometry.ProjectSection(triangles, study.SectionView.SectionYMetres, display.IncludeInSection, display.AllowCut)
                    Catch
                        contours = New List(Of BridgeSectionContour)()
                    End Try
                    newParts.Add(New PreviewPart(element.Reference.RawElementId, display, triangles, contours))
                End If
            Next

            studyValue = study
            parts.Clear()
            parts.AddRange(newParts)
            hiddenLineCapture = capture
            hiddenLineSegments = newHiddenLineSegments
            hiddenLineFailure = Nothing
            errorValue = String.Empty
            ' The old result is disposed before the new one is assigned. Clearing the local
            ' afterwards hands ownership to the field, so no path disposes the committed sheet.
            DisposeSheetResult()
            sheetResultValue = newSheet
            newSheet = Nothing
        Catch ex As Exception
            ' Disposes only the uncommitted sheet. A result that is already committed is never
            ' touched here.
            If newSheet IsNot Nothing Then
                newSheet.Dispose()
            End If
            ' If a sheet from an earlier study is still shown, the preview keeps it unchanged and
            ' only rethrows. With no sheet at all, it switches to the error state so OnPaint shows
            ' ex.Message for the failed study.
            If sheetResultValue Is Nothing Then
                studyValue = study
                parts.Clear()
                errorValue = ex.Message
                DisposeSheetResult()
                Invalidate()
            End If
            ' Rethrows so the caller sees the failure. SheetChanged is not raised on this path.
            Throw
        End Try
        Invalidate()
        RaiseEvent SheetChanged(Me, EventArgs.Empty)
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        MyBase.OnPaint(e)
        e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias
        e.Graphics.Clear(BackColor)

        ' Checked in priority order: no study, then a build error, then no sheet. Each case paints
        ' only a centred message.
        If studyValue Is Nothing Then
            DrawCenteredMessage(e.Graphics, "Выберите опору.", ForeColor)
            Return
        End If

        If errorValue.Length > 0 Then
            DrawCenteredMessage(e.Graphics, errorValue, Color.DarkRed)
            Return
        End If

        If sheetResultValue Is Nothing Then
            DrawCenteredMessage(e.Graphics, "Нет геометрии для предпросмотра.", Color.DarkRed)
            Return
        End If

        ' Margins are in screen pixels. topInset reserves a band above the sheet for the bold
        ' title drawn at the margin.
        Dim sheetMargin = 18.0F
        Dim topInset = 34.0F
        Dim available = New RectangleF(sheetMargin, sheetMargin + topInset, Math.Max(1.0F, ClientSize.Width - 2.0F * sheetMargin), Math.Max(1.0F, ClientSize.Height - 2.0F * sheetMargin - topInset))
        ' Picks the scale that fits both sheet dimensions. Example: a 1000×700 client gives
        ' available 964×630 at (18, 52). 964/420 ≈ 2.295 and 630/297 ≈ 2.121, so 2.121 is used,
        ' the sheet is about 891×630 px, and it is centred at X ≈ 54.5.
        Dim fitScale = CSng(Math.Min(available.Width / SheetWidthMm, available.Height / SheetHeightMm))
        Dim sheetScale = fitScale * zoomMultiplierValue
        ' Centres the zoomed sheet in the available rectangle and then shifts it by the pan. This
        ' rectangle must match the one the renderer computes from the same arguments, or the
        ' overlay would drift from the sheet.
        Dim sheet = New RectangleF(
            available.X + (available.Width - CSng(SheetWidthMm * sheetScale)) / 2.0F + panXValue,
            available.Y + (available.Height - CSng(SheetHeightMm * sheetScale)) / 2.0F + panYValue,
            CSng(SheetWidthMm * sheetScale),
            CSng(SheetHeightMm * sheetScale))

        ' A translucent copy of the sheet offset by 4 px is drawn first, so the renderer's sheet
        ' covers all of it except a thin shadow edge.
        Using shadowBrush = New SolidBrush(Color.FromArgb(30, Color.Black))
            e.Graphics.FillRectangle(shadowBrush, sheet.X + 4.0F, sheet.Y + 4.0F, sheet.Width, sheet.Height)
        End Using

        Using titleFont = New Font(Font, FontStyle.Bold)
            Using titleBrush = New SolidBrush(ForeColor)
                e.Graphics.DrawString("Исследование связанного чертежа опоры", titleFont, titleBrush, sheetMargin, sheetMargin)
            End Using
        End Using

        ' The renderer receives the available area, zoom and pan rather than the sheet rectangle
        ' and does its own fitting. The overlay is drawn afterwards so it sits on top.
        sheetRenderer.Draw(e.Graphics, sheetResultValue, available, True, zoomMultiplierValue, panXValue, panYValue)
        DrawSelectionOverlay(e.Graphics, sheet, sheetScale)
    End Sub

    ''' <summary>
    ''' Highlights the selected part in three layers, all using the same paper mapping as the sheet:
    ''' its visible front segments in the accent colour, its section contours in blue, and, when
    ''' hidden lines are enabled, its hidden front segments dashed and translucent. Selected
    ''' dimensions are drawn last.
    ''' </summary>
    Private Sub DrawSelectionOverlay(graphics As Graphics, sheet As RectangleF, sheetScale As Single)
        Dim selectedPart = parts.FirstOrDefault(Function(item) String.Equals(item.BindingId, selectedBindingIdValue, StringComparison.Ordinal))
        If selectedPart Is Nothing Then
            Return
        End If

        ' Line widths come from the document style in millimetres and are multiplied by the screen
        ' scale, so they follow zoom like the printed sheet.
        Dim selectedLineWidth = CSng(studyValue.Document.Style.VisibleLineWidthMm) * sheetScale
        Dim selectedHiddenLineWidth = CSng(studyValue.Document.Style.ThinLineWidthMm) * sheetScale
        Using selectedPen = CreateSelectionPen(BridgeModernDialogStyle.AccentColor, selectedLineWidth)
            ' Front segments are matched to the part by binding id, not by geometry. A part with
            ' no segments gets no front highlight.
            For Each segment In hiddenLineSegments.Where(Function(item) Not item.IsHidden AndAlso String.Equals(item.BindingId, selectedPart.BindingId, StringComparison.Ordinal))
                Dim points = PaperPoints(segment, studyValue.FrontView, sheet, sheetScale)
                graphics.DrawLine(selectedPen, points(0), points(1))
            Next
        End Using
        Using selectedSectionPen = CreateSelectionPen(Color.FromArgb(30, 64, 175), selectedLineWidth)
            For Each contour In selectedPart.SectionContours
                Dim points = PaperPoints(contour.Points, studyValue.SectionView, sheet, sheetScale)
                ' Contours that map to fewer than two points cannot form a line and are skipped.
                If points.Length < 2 Then
                    Continue For
                End If

                ' Closed contours are drawn as polygons so the closing edge back to the first
                ' point appears. Open ones are drawn as polylines.
                If contour.Closed Then
                    graphics.DrawPolygon(selectedSectionPen, points)
                Else
                    graphics.DrawLines(selectedSectionPen, points)
                End If
            Next
        End Using

        If showHiddenLinesValue Then
            Using selectedHiddenPen = CreatePaperPen(Color.FromArgb(120, BridgeModernDialogStyle.AccentColor), selectedHiddenLineWidth)
                ' GDI+ dash lengths are multiples of the pen width, so millimetre lengths are
                ' divided by the thin line width. Example: a 3 mm dash with a 0.25 mm thin line
                ' gives 12.
                selectedHiddenPen.DashPattern = New Single() {
                    CSng(studyValue.Document.Style.HiddenDashLengthMm / studyValue.Document.Style.ThinLineWidthMm),
                    CSng(studyValue.Document.Style.HiddenGapLengthMm / studyValue.Document.Style.ThinLineWidthMm)}
                For Each segment In hiddenLineSegments.Where(Function(item) item.IsHidden AndAlso String.Equals(item.BindingId, selectedPart.BindingId, StringComparison.Ordinal))
                    Dim points = PaperPoints(segment, studyValue.FrontView, sheet, sheetScale)
                    graphics.DrawLine(selectedHiddenPen, points(0), points(1))
                Next
            End Using
        End If
        DrawSelectedDimensions(graphics, sheet, sheetScale)
    End Sub
    Private Sub DrawFront(graphics As Graphics, sheet As RectangleF, sheetScale As Single)
        Dim view = studyValue.FrontView
        Dim visibleLineWidth = CSng(studyValue.Document.Style.VisibleLineWidthMm) * sheetScale
        Dim hiddenLineWidth = CSng(studyValue.Document.Style.ThinLineWidthMm) * sheetScale
        Dim drawnContours = 0
        If showHiddenLinesValue Then
            Using hiddenPen = CreatePaperPen(Color.FromArgb(115, 115, 115), hiddenLineWidth)
                hiddenPen.DashPattern = New Single() {
                    CSng(studyValue.Document.Style.HiddenDashLengthMm / studyValue.Document.Style.ThinLineWidthMm),
                    CSng(studyValue.Document.Style.HiddenGapLengthMm / studyValue.Document.Style.ThinLineWidthMm)}
                For Each segment In hiddenLineSegments.Where(Function(item) item.IsHidden)
                    Dim points = PaperPoints(segment, view, sheet, sheetScale)
                    graphics.DrawLine(hiddenPen, points(0), points(1))
                    drawnContours += 1
                Next
            End Using
        End If
        Using contourPen = CreatePaperPen(Color.Black, visibleLineWidth)
            For Each segment In hiddenLineSegments.Where(Function(item) Not item.IsHidden)
                Dim points = PaperPoints(segment, view, sheet, sheetScale)
                graphics.DrawLine(contourPen, points(0), points(1))
                drawnContours += 1
            Next
        End Using

        If drawnContours = 0 Then
            DrawEmptyViewMessage(graphics, sheet, sheetScale, view, "Нет контуров главного вида")
        End If
        DrawViewCaption(graphics, sheet, sheetScale, view, "Главный вид 1:" & view.ScaleDenominator.ToString("0.###") & " — видимость по треугольной сетке (mesh, не B-Rep)", FrontBounds())
        DrawSelectedDimensions(graphics, sheet, sheetScale)
    End Sub

    Private Sub DrawSection(graphics As Graphics, sheet As RectangleF, sheetScale As Single)
        Dim view = studyValue.SectionView
        Dim sectionContours = 0
        Dim sectionLineWidth = CSng(studyValue.Document.Style.VisibleLineWidthMm) * sheetScale
        Dim defaultSectionWidth = CSng(studyValue.Document.Style.ThinLineWidthMm) * sheetScale

        For Each part In parts
            Using sectionPath As New Drawing2D.GraphicsPath(Drawing2D.FillMode.Alternate)
                For Each contour In part.SectionContours
                    Dim points = PaperPoints(contour.Points, view, sheet, sheetScale)
                    If points.Length < 2 Then
                        Continue For
                    End If
                    sectionContours += 1
                    If contour.Closed Then
                        sectionPath.AddPolygon(points)
                    Else
                        Using openPen = CreatePaperPen(Color.FromArgb(153, 84, 20), defaultSectionWidth)
                            graphics.DrawLines(openPen, points)
                        End Using
                    End If
                Next

                If sectionPath.PointCount > 0 Then
                    Dim hatch = part.Display.EffectiveSectionHatch
                    If part.Display.AllowCut AndAlso hatch.Enabled Then
                        DrawVectorHatch(graphics, sectionPath, sheet, sheetScale, hatch, defaultSectionWidth)
                    End If
                    Using outlinePen = CreatePaperPen(Color.FromArgb(30, 64, 175), sectionLineWidth)
                        graphics.DrawPath(outlinePen, sectionPath)
                    End Using
                End If
            End Using
        Next

        If sectionContours = 0 Then
            DrawEmptyViewMessage(graphics, sheet, sheetScale, view, "Сечение не содержит контуров")
        End If
        DrawViewCaption(graphics, sheet, sheetScale, view, "Сечение 1:" & view.ScaleDenominator.ToString("0.###") & ", Y = " & view.SectionYMetres.ToString("0.###") & " м", SectionBounds())
    End Sub

    Private Shared Sub DrawVectorHatch(graphics As Graphics, closedPath As Drawing2D.GraphicsPath, sheet As RectangleF, sheetScale As Single, hatch As SupportHatchSettings, lineWidth As Single)
        Dim spacingPixels = hatch.SpacingMm * sheetScale
        If spacingPixels <= 0.0R Then
            Return
        End If

        Dim angle = hatch.AngleDegrees * Math.PI / 180.0R
        Dim cosine = Math.Cos(angle)
        Dim sine = -Math.Sin(angle)
        Dim normalX = -sine
        Dim normalY = cosine
        Dim corners = {
            New PointF(sheet.Left, sheet.Top),
            New PointF(sheet.Right, sheet.Top),
            New PointF(sheet.Right, sheet.Bottom),
            New PointF(sheet.Left, sheet.Bottom)}
        Dim minimumOffset = Double.PositiveInfinity
        Dim maximumOffset = Double.NegativeInfinity
        For Each corner In corners
            Dim offset = (corner.X - sheet.X) * normalX + (corner.Y - sheet.Y) * normalY
            minimumOffset = Math.Min(minimumOffset, offset)
            maximumOffset = Math.Max(maximumOffset, offset)
        Next
        Dim firstIndex = CInt(Math.Floor(minimumOffset / spacingPixels)) - 1
        Dim lastIndex = CInt(Math.Ceiling(maximumOffset / spacingPixels)) + 1
        If lastIndex - firstIndex + 1 > 4096 Then
            lastIndex = firstIndex + 4096 - 1
        End If
        Dim directionRadius = Math.Sqrt(CDbl(sheet.Width * sheet.Width + sheet.Height * sheet.Height)) * 1.5R
        Dim state = graphics.Save()
        Try
            graphics.SetClip(sheet, Drawing2D.CombineMode.Intersect)
            graphics.SetClip(closedPath, Drawing2D.CombineMode.Intersect)
            Using hatchPen = CreatePaperPen(Color.FromArgb(135, 37, 99, 235), lineWidth)
                For index = firstIndex To lastIndex
                    Dim offset = index * spacingPixels
                    Dim baseX = sheet.X + normalX * offset
                    Dim baseY = sheet.Y + normalY * offset
                    graphics.DrawLine(hatchPen,
                        CSng(baseX - cosine * directionRadius),
                        CSng(baseY - sine * directionRadius),
                        CSng(baseX + cosine * directionRadius),
                        CSng(baseY + sine * directionRadius))
                Next
            End Using
        Finally
            graphics.Restore(state)
        End Try
    End Sub
    ''' <summary>
    ''' Draws the front-view width and height of the selected part, but only for the document
    ''' dimensions whose ids are "front:X:" or "front:Z:" followed by the binding id. Extents come
    ''' from the part's local triangles, and witness lines run from the extreme vertices to a
    ''' dimension line offset outside the part.
    ''' </summary>
    Private Sub DrawSelectedDimensions(graphics As Graphics, sheet As RectangleF, sheetScale As Single)
        Dim selectedPart = parts.FirstOrDefault(Function(item) String.Equals(item.BindingId, selectedBindingIdValue, StringComparison.Ordinal))
        If selectedPart Is Nothing Then Return
        ' Returns [minX, maxX, minZ, maxZ] in metres, so indexes 0–3 below follow that order.
        Dim bounds = ComputeBounds(selectedPart.LocalTriangles)
        Dim horizontal = studyValue.Document.Dimensions.FirstOrDefault(Function(item) String.Equals(item.DimensionId, "front:X:" & selectedPart.BindingId, StringComparison.Ordinal))
        Dim vertical = studyValue.Document.Dimensions.FirstOrDefault(Function(item) String.Equals(item.DimensionId, "front:Z:" & selectedPart.BindingId, StringComparison.Ordinal))
        Dim view = studyValue.FrontView
        If horizontal IsNot Nothing Then
            ' The horizontal dimension sits below the part. The style offset in paper millimetres
            ' is turned into metres at view scale. Example: 10 mm at 1:50 is 0.5 m below minZ.
            Dim y = bounds(2) - studyValue.Document.Style.HorizontalDimensionOffsetMm * view.ScaleDenominator / 1000.0R
            ' The first witness is the leftmost vertex and the second the rightmost, so witness
            ' lines start on real geometry rather than at bounding-box corners.
            Dim firstWitness = FindWitness(selectedPart.LocalTriangles, True, True)
            Dim secondWitness = FindWitness(selectedPart.LocalTriangles, True, False)
            Dim first = PaperPoint(bounds(0), y, view, sheet, sheetScale, Nothing)
            Dim second = PaperPoint(bounds(1), y, view, sheet, sheetScale, Nothing)
            DrawDimension(graphics,
                PaperPoint(firstWitness(0), firstWitness(1), view, sheet, sheetScale, Nothing),
                PaperPoint(secondWitness(0), secondWitness(1), view, sheet, sheetScale, Nothing),
                first, second, horizontal.LastComputedMetres, horizontal.PaperManualOffset, sheet, sheetScale)
        End If
        If vertical IsNot Nothing Then
            ' The vertical dimension sits to the right of maxX, offset the same way, and spans
            ' minZ to maxZ.
            Dim x = bounds(1) + studyValue.Document.Style.VerticalDimensionOffsetMm * view.ScaleDenominator / 1000.0R
            Dim firstWitness = FindWitness(selectedPart.LocalTriangles, False, True)
            Dim secondWitness = FindWitness(selectedPart.LocalTriangles, False, False)
            Dim first = PaperPoint(x, bounds(2), view, sheet, sheetScale, Nothing)
            Dim second = PaperPoint(x, bounds(3), view, sheet, sheetScale, Nothing)
            DrawDimension(graphics,
                PaperPoint(firstWitness(0), firstWitness(1), view, sheet, sheetScale, Nothing),
                PaperPoint(secondWitness(0), secondWitness(1), view, sheet, sheetScale, Nothing),
                first, second, vertical.LastComputedMetres, vertical.PaperManualOffset, sheet, sheetScale)
        End If
    End Sub

    ''' <summary>
    ''' Draws two witness lines, the dimension line and inward arrows, then places the measured
    ''' value as text at the line's midpoint. The midpoint is converted back to sheet millimetres so
    ''' the manual paper offset and text gap, which are in millimetres, can be added before drawing.
    ''' </summary>
    Private Sub DrawDimension(graphics As Graphics, firstWitness As PointF, secondWitness As PointF, first As PointF, second As PointF, valueMetres As Double, manualOffset As PaperPoint2, sheet As RectangleF, sheetScale As Single)
        Dim dimensionLineWidth = CSng(studyValue.Document.Style.ThinLineWidthMm) * sheetScale
        Using pen = CreatePaperPen(Color.FromArgb(180, 37, 99, 235), dimensionLineWidth)
            graphics.DrawLine(pen, firstWitness, first)
            graphics.DrawLine(pen, secondWitness, second)
            graphics.DrawLine(pen, first, second)
        End Using
        Dim dx = second.X - first.X
        Dim dy = second.Y - first.Y
        Dim length = CSng(Math.Sqrt(dx * dx + dy * dy))
        ' A zero-length line has no direction, so the arrows are skipped but the text is still
        ' drawn.
        If length > 0.0F Then
            dx /= length
            dy /= length
            Dim arrowLength = CSng(studyValue.Document.Style.ArrowLengthMm) * sheetScale
            Dim arrowHalfWidth = CSng(studyValue.Document.Style.ArrowHalfWidthMm) * sheetScale
            Using brush = New SolidBrush(Color.FromArgb(180, 37, 99, 235))
                ' Each arrow's apex sits on an end point and its base extends toward the other
                ' end, so both arrows point outward at the extension lines.
                DrawArrow(graphics, brush, first, dx, dy, arrowLength, arrowHalfWidth)
                DrawArrow(graphics, brush, second, -dx, -dy, arrowLength, arrowHalfWidth)
            End Using
        End If
        ' The value is written as whole millimetres with invariant formatting. Example: 1.2345 m
        ' becomes "1235".
        Dim text = (valueMetres * 1000.0R).ToString("0", Globalization.CultureInfo.InvariantCulture)
        Dim manualOffsetMillimetresX = If(manualOffset Is Nothing, 0.0R, manualOffset.X)
        Dim manualOffsetMillimetresY = If(manualOffset Is Nothing, 0.0R, manualOffset.Y)
        ' Converts the midpoint from screen pixels back to sheet millimetres by removing the sheet
        ' origin and dividing by the scale.
        Dim centreX = (first.X + second.X) * 0.5R - sheet.X
        Dim centreY = (first.Y + second.Y) * 0.5R - sheet.Y
        centreX = centreX / sheetScale + manualOffsetMillimetresX
        centreY = centreY / sheetScale + manualOffsetMillimetresY
        Dim textAngle = 0.0R
        ' A line that is at least as wide as it is tall gets upright text shifted in Y by the text
        ' gap. Otherwise the text is shifted in X and rotated 90 degrees to run along the vertical
        ' line.
        If Math.Abs(second.X - first.X) >= Math.Abs(second.Y - first.Y) Then
            centreY += studyValue.Document.Style.TextGapMm
        Else
            centreX -= studyValue.Document.Style.TextGapMm
            textAngle = 90.0R
        End If
        DrawPaperText(graphics, text, centreX, centreY, studyValue.Document.Style.DimensionTextHeightMm, "center", BridgeModernDialogStyle.AccentColor, sheet, sheetScale, True, textAngle)
    End Sub

    ''' <summary>
    ''' Fills a triangle with its tip at apex. Its base centre lies length pixels along the unit
    ''' direction, and the base corners lie halfWidth either side along the perpendicular (-dy, dx).
    ''' </summary>
    Private Shared Sub DrawArrow(graphics As Graphics, brush As Brush, apex As PointF, directionX As Single, directionY As Single, length As Single, halfWidth As Single)
        Dim baseX = apex.X + directionX * length
        Dim baseY = apex.Y + directionY * length
        Dim normalX = -directionY * halfWidth
        Dim normalY = directionX * halfWidth
        graphics.FillPolygon(brush, {
            apex,
            New PointF(baseX + normalX, baseY + normalY),
            New PointF(baseX - normalX, baseY - normalY)})
    End Sub

    ''' <summary>
    ''' Widths below one pixel cannot be drawn thinner in GDI+, so they are faded instead: alpha is
    ''' scaled by the width, capped at 1, with a minimum of 1. Example: a 0.4 px black line gets
    ''' alpha 102 of 255.
    ''' </summary>
    Private Shared Function CreatePaperPen(color As Color, widthPixels As Single) As Pen
        Dim widthMillimetres = Math.Min(1.0R, CDbl(widthPixels))
        Dim alpha = Math.Max(1, CInt(color.A * widthMillimetres))
        Return New Pen(Color.FromArgb(alpha, color), widthPixels)
    End Function

    ''' <summary>
    ''' Keeps selection highlights visible at any zoom. The pen is at least 1 px wide, and alpha
    ''' rises from 90 to 255 as the width goes from 0 to 1 px. Example: 0.5 px gives alpha 172 on a
    ''' 1 px pen.
    ''' </summary>
    Private Shared Function CreateSelectionPen(color As Color, widthPixels As Single) As Pen
        Dim widthMillimetres = Math.Min(1.0R, Math.Max(0.0R, CDbl(widthPixels)))
        Dim alpha = Math.Min(255, CInt(90.0R + 165.0R * widthMillimetres))
        Return New Pen(Color.FromArgb(alpha, color), Math.Max(1.0F, widthPixels))
    End Function

    Private Sub DrawViewCaption(graphics As Graphics, sheet As RectangleF, sheetScale As Single, view As SupportViewDefinition, caption As String, bounds As Double())
        Dim anchor = If(bounds Is Nothing,
            PaperPoint(0.0R, 0.0R, view, sheet, sheetScale, Nothing),
            PaperPoint(bounds(0), bounds(3), view, sheet, sheetScale, Nothing))
        Dim x = (anchor.X - sheet.X) / sheetScale
        Dim y = (anchor.Y - sheet.Y) / sheetScale - 9.0R
        DrawPaperText(graphics, caption, x, y, studyValue.Document.Style.NoteTextHeightMm, "left", BridgeModernDialogStyle.MutedTextColor, sheet, sheetScale, False)
    End Sub

    Private Sub DrawLegend(graphics As Graphics, sheet As RectangleF, sheetScale As Single)
        Dim text = "Размеры показаны для выбранного элемента. Замкнутые разрешённые срезы заштрихованы; открытые контуры остаются линиями."
        DrawPaperText(graphics, text, 8.0R, 285.0R, studyValue.Document.Style.SmallTextHeightMm, "left", BridgeModernDialogStyle.MutedTextColor, sheet, sheetScale, False)
    End Sub
    Private Sub DrawEmptyViewMessage(graphics As Graphics, sheet As RectangleF, sheetScale As Single, view As SupportViewDefinition, message As String)
        DrawPaperText(graphics, message, view.PaperOrigin.X, view.PaperOrigin.Y, studyValue.Document.Style.NoteTextHeightMm, "center", Color.DarkRed, sheet, sheetScale, False)
    End Sub

    ''' <summary>
    ''' Flattens each triangle into nine doubles, x, y, z for each of the three vertices, in the
    ''' capture frame. Later code reads X at offsets 0, 3, 6 and Z two places after each.
    ''' </summary>
    Private Shared Function ToLocalTriangles(triangles As IEnumerable(Of ModelTriangle), frame As SourceFrame) As List(Of Double())
        Dim result As New List(Of Double())()
        For Each triangle In triangles
            Dim first = frame.ToLocal(triangle.A)
            Dim second = frame.ToLocal(triangle.B)
            Dim third = frame.ToLocal(triangle.C)
            result.Add(New Double() {first.X, first.Y, first.Z, second.X, second.Y, second.Z, third.X, third.Y, third.Z})
        Next
        Return result
    End Function

    ''' <summary>
    ''' Builds the glyph path in sheet millimetres, mirrors it vertically about its own centre line
    ''' so its bounds stay put, then scales by sheetScale and moves it to the sheet origin. With
    ''' background set, a mostly opaque white box inflated by 2×1 px is filled first so the text
    ''' stays readable over lines.
    ''' </summary>
    Private Sub DrawPaperText(graphics As Graphics, text As String, xMm As Double, yMm As Double, capHeightMm As Double, alignment As String, color As Color, sheet As RectangleF, sheetScale As Single, background As Boolean, Optional angleDegrees As Double = 0.0R)
        Using path = textRenderer.CreateTextPath(text, xMm, yMm, capHeightMm, alignment, angleDegrees, studyValue.Document.Style.FontKey)
            Dim localBounds = path.GetBounds()
            ' The matrix maps y to (top + bottom) − y. Top and bottom of the bounds swap places,
            ' so the glyphs flip without moving.
            Using flip = New Drawing2D.Matrix(1.0F, 0.0F, 0.0F, -1.0F, 0.0F, localBounds.Top + localBounds.Bottom)
                path.Transform(flip)
            End Using
            Using transform = New Drawing2D.Matrix(sheetScale, 0.0F, 0.0F, sheetScale, sheet.X, sheet.Y)
                path.Transform(transform)
            End Using
            If background Then
                Dim bounds = path.GetBounds()
                bounds.Inflate(2.0F, 1.0F)
                Using backgroundBrush = New SolidBrush(Color.FromArgb(225, Color.White))
                    graphics.FillRectangle(backgroundBrush, bounds)
                End Using
            End If
            Using brush = New SolidBrush(color)
                graphics.FillPath(brush, path)
            End Using
        End Using
    End Sub

    Private Function FrontBounds() As Double()
        If hiddenLineSegments.Count = 0 Then
            Return Nothing
        End If
        Return New Double() {
            hiddenLineSegments.Min(Function(item) Math.Min(item.A.X, item.B.X)),
            hiddenLineSegments.Max(Function(item) Math.Max(item.A.X, item.B.X)),
            hiddenLineSegments.Min(Function(item) Math.Min(item.A.Z, item.B.Z)),
            hiddenLineSegments.Max(Function(item) Math.Max(item.A.Z, item.B.Z))}
    End Function

    Private Function SectionBounds() As Double()
        Return ComputeContourBounds(parts.SelectMany(Function(part) part.SectionContours).
            Select(Function(contour) contour.Points.SelectMany(Function(point) point)))
    End Function

    Private Shared Function ComputeContourBounds(contours As IEnumerable(Of IEnumerable(Of Double))) As Double()
        Dim minimumX = Double.PositiveInfinity
        Dim maximumX = Double.NegativeInfinity
        Dim minimumZ = Double.PositiveInfinity
        Dim maximumZ = Double.NegativeInfinity
        For Each contour In contours
            Dim values = contour.ToArray()
            For index = 0 To values.Length - 2 Step 2
                minimumX = Math.Min(minimumX, values(index))
                maximumX = Math.Max(maximumX, values(index))
                minimumZ = Math.Min(minimumZ, values(index + 1))
                maximumZ = Math.Max(maximumZ, values(index + 1))
            Next
        Next
        If Double.IsInfinity(minimumX) Then
            Return Nothing
        End If
        Return New Double() {minimumX, maximumX, minimumZ, maximumZ}
    End Function

    ''' <summary>
    ''' Returns the (x, z) of one extreme vertex: lowest or highest X when alongX is set, otherwise
    ''' lowest or highest Z. Ties on X go to the smaller Z, and ties on Z go to the larger X.
    ''' Example: vertices (0, 2) and (0, 1) with minimum X give (0, 1). Throws when there are no
    ''' triangles.
    ''' </summary>
    Private Shared Function FindWitness(triangles As IEnumerable(Of Double()), alongX As Boolean, minimum As Boolean) As Double()
        Dim selectedFirst As Double
        Dim selectedSecond As Double
        Dim selectedValue = If(minimum, Double.PositiveInfinity, Double.NegativeInfinity)
        Dim found = False
        For Each triangle In triangles
            For vertex = 0 To 6 Step 3
                Dim firstValue = triangle(vertex)
                Dim secondValue = triangle(vertex + 2)
                Dim value = If(alongX, firstValue, secondValue)
                Dim replace = If(minimum, value < selectedValue, value > selectedValue)
                If Not replace AndAlso found AndAlso value = selectedValue Then
                    replace = If(alongX, secondValue < selectedSecond, firstValue > selectedFirst)
                End If
                ' The Not found test makes the first vertex seen always the starting candidate,
                ' whatever the comparison says.
                If replace OrElse Not found Then
                    selectedValue = value
                    selectedFirst = firstValue
                    selectedSecond = secondValue
                    found = True
                End If
            Next
        Next
        If Not found Then
            Throw New InvalidOperationException("Не найдены вершины для размерной линии.")
        End If
        Return New Double() {selectedFirst, selectedSecond}
    End Function

    ''' <summary>
    ''' Scans the X and Z of every vertex and ignores Y, which is depth in the front view. With no
    ''' triangles the result stays at positive and negative infinity.
    ''' </summary>
    Private Shared Function ComputeBounds(triangles As IEnumerable(Of Double())) As Double()
        Dim minimumX = Double.PositiveInfinity
        Dim maximumX = Double.NegativeInfinity
        Dim minimumZ = Double.PositiveInfinity
        Dim maximumZ = Double.NegativeInfinity
        For Each triangle In triangles
            For vertex = 0 To 6 Step 3
                minimumX = Math.Min(minimumX, triangle(vertex))
                maximumX = Math.Max(maximumX, triangle(vertex))
                minimumZ = Math.Min(minimumZ, triangle(vertex + 2))
                maximumZ = Math.Max(maximumZ, triangle(vertex + 2))
            Next
        Next
        Return New Double() {minimumX, maximumX, minimumZ, maximumZ}
    End Function

    ''' <summary>
    ''' Reads a flat sequence as x, z pairs. A trailing odd value is ignored because the loop stops
    ''' two before the end.
    ''' </summary>
    Private Shared Function PaperPoints(contour As IEnumerable(Of Double), view As SupportViewDefinition, sheet As RectangleF, sheetScale As Single) As PointF()
        Dim values = contour.ToArray()
        Dim result(values.Length \ 2 - 1) As PointF
        For index = 0 To values.Length - 2 Step 2
            result(index \ 2) = PaperPoint(values(index), values(index + 1), view, sheet, sheetScale, Nothing)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Each point must hold at least x and z in metres. A missing or short point throws, and an
    ''' empty contour returns an empty array.
    ''' </summary>
    Private Shared Function PaperPoints(contour As IEnumerable(Of Double()), view As SupportViewDefinition, sheet As RectangleF, sheetScale As Single) As PointF()
        If contour Is Nothing Then Throw New ArgumentNullException(NameOf(contour))
        Dim points = contour.ToArray()
        If points.Length = 0 Then Return New PointF() {}
        Dim result(points.Length - 1) As PointF
        For index = 0 To points.Length - 1
            Dim point = points(index)
            If point Is Nothing OrElse point.Length < 2 Then
                Throw New InvalidOperationException("Контур сечения содержит неполную точку.")
            End If
            result(index) = PaperPoint(point(0), point(1), view, sheet, sheetScale, Nothing)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Front segments are projected by dropping Y, so only each end's X and Z reach the paper.
    ''' </summary>
    Private Shared Function PaperPoints(segmentValue As SupportHiddenLineSegment, view As SupportViewDefinition, sheet As RectangleF, sheetScale As Single) As PointF()
        If segmentValue Is Nothing Then
            Throw New ArgumentNullException(NameOf(segmentValue))
        End If
        Return {
            PaperPoint(segmentValue.A.X, segmentValue.A.Z, view, sheet, sheetScale, Nothing),
            PaperPoint(segmentValue.B.X, segmentValue.B.Z, view, sheet, sheetScale, Nothing)}
    End Function

    ''' <summary>
    ''' Maps model metres to screen pixels. Metres become paper millimetres at 1:ScaleDenominator
    ''' from the view's origin, with Z subtracted because paper Y grows downward; the result is then
    ''' scaled onto the sheet. Example: origin (100, 150) mm at 1:50 with x = 2 m and z = 1 m gives
    ''' (140, 130) mm.
    ''' </summary>
    Private Shared Function PaperPoint(xMetres As Double, zMetres As Double, view As SupportViewDefinition, sheet As RectangleF, sheetScale As Single, manualOffset As PaperPoint2) As PointF
        Dim manualOffsetMillimetresX = If(manualOffset Is Nothing, 0.0R, manualOffset.X)
        Dim manualOffsetMillimetresY = If(manualOffset Is Nothing, 0.0R, manualOffset.Y)
        Dim localX = view.PaperOrigin.X + xMetres * 1000.0R / view.ScaleDenominator + manualOffsetMillimetresX
        Dim localY = view.PaperOrigin.Y - zMetres * 1000.0R / view.ScaleDenominator + manualOffsetMillimetresY
        Return New PointF(sheet.X + CSng(localX) * sheetScale, sheet.Y + CSng(localY) * sheetScale)
    End Function

    Private Sub DrawCenteredMessage(graphics As Graphics, message As String, color As Color)
        Using format As New StringFormat() With {.Alignment = StringAlignment.Center, .LineAlignment = StringAlignment.Center}
            Using brush = New SolidBrush(color)
                graphics.DrawString(message, Font, brush, ClientRectangle, format)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Each wheel step multiplies or divides zoom by 1.15, clamped to 0.25–8. From 1, fifteen steps
    ''' up would reach about 8.14, so the fifteenth stops at 8. It repaints only if the value
    ''' actually changed.
    ''' </summary>
    Protected Overrides Sub OnMouseWheel(e As MouseEventArgs)
        MyBase.OnMouseWheel(e)
        Dim before = zoomMultiplierValue
        If e.Delta > 0 Then
            zoomMultiplierValue = Math.Min(8.0F, zoomMultiplierValue * 1.15F)
        ElseIf e.Delta < 0 Then
            zoomMultiplierValue = Math.Max(0.25F, zoomMultiplierValue / 1.15F)
        End If
        If before <> zoomMultiplierValue Then Invalidate()
    End Sub

    ''' <summary>
    ''' Focus is taken on every click so later wheel events reach this control. Middle or right drag
    ''' starts panning, and mouse capture keeps moves arriving when the pointer leaves the control.
    ''' </summary>
    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        MyBase.OnMouseDown(e)
        Focus()
        If e.Button = MouseButtons.Middle OrElse e.Button = MouseButtons.Right Then
            panning = True
            panAnchor = e.Location
            Cursor = Cursors.Hand
            Capture = True
        End If
    End Sub

    Protected Overrides Sub OnMouseMove(e As MouseEventArgs)
        MyBase.OnMouseMove(e)
        If panning Then
            ' Adds only the movement since the last event, then moves the anchor. A fast drag
            ' therefore builds up the same total offset as a slow one.
            panXValue += e.X - panAnchor.X
            panYValue += e.Y - panAnchor.Y
            panAnchor = e.Location
            Invalidate()
        End If
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        MyBase.OnMouseUp(e)
        If panning Then
            panning = False
            Cursor = Cursors.Default
            Capture = False
        End If
    End Sub

    ''' <summary>
    ''' The single place where the owned sheet result is released. Clearing the field afterwards
    ''' prevents a second Dispose and tells OnPaint there is no sheet.
    ''' </summary>
    Private Sub DisposeSheetResult()
        If sheetResultValue IsNot Nothing Then
            sheetResultValue.Dispose()
            sheetResultValue = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Releases the sheet result first, then the two renderers the control created itself.
    ''' </summary>
    Protected Overrides Sub Dispose(disposing As Boolean)
        If disposing Then
            DisposeSheetResult()
            sheetRenderer.Dispose()
            textRenderer.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    ''' <summary>
    ''' Immutable record of one previewable element. It holds its binding id, display settings,
    ''' triangles in the capture's local frame and its section contours, which are empty when
    ''' projection failed.
    ''' </summary>
    Private NotInheritable Class PreviewPart
        Friend Sub New(bindingId As String, display As SupportElementDisplay, localTriangles As List(Of Double()), sectionContours As List(Of BridgeSectionContour))
            Me.BindingId = bindingId
            Me.Display = display
            Me.LocalTriangles = localTriangles
            Me.SectionContours = sectionContours
        End Sub

        Friend ReadOnly Property BindingId As String
        Friend ReadOnly Property Display As SupportElementDisplay
        Friend ReadOnly Property LocalTriangles As List(Of Double())
        Friend ReadOnly Property SectionContours As List(Of BridgeSectionContour)
    End Class
End Class
