' Builds a drawing sheet (frame, orthographic and isometric views of a cuboid, dimensions, notes
' and title block) as paper-millimetre geometry in a SheetDocument, then turns that one document
' into SVG, PNG, screen previews and 1:1 printer output. Build fills the document in a fixed order
' and ValidateDocument then records layout warnings; ExportSvg and the print methods stop with
' that warning text when the document is not valid. Every raster path uses one layout: the page is
' fitted into the target rectangle, centred, and drawn through a Y-up matrix, with curves, lines
' and polygons first, white text backgrounds next and glyph outlines last. Drag previews either
' redraw everything with some renderer ids suppressed and an overlay document on top, or blit a
' cached geometry-only bitmap and redraw only text and overlay. Text becomes outlines from a
' private copy of a GOST font, cached per font key and released by Dispose.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Drawing.Printing
Imports System.Drawing.Text
Imports System.Globalization
Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace DrawingCore
    ''' <summary>
    ''' Строит единый лист очищенной проекции и выводит его в SVG/PNG/печать 1:1 без дополнительных преобразований.
    ''' </summary>
    Public NotInheritable Class CubeSheetRenderer
        Implements IDisposable

        ''' <summary>
        ''' A3 landscape paper size in millimetres. ExportPng derives the image height from this
        ''' ratio, while the drawing paths take the actual size from the document's RenderSpec page
        ''' format.
        ''' </summary>
        Public Const PaperWidth As Double = 420D
        Public Const PaperHeight As Double = 297D
        Public Const GostFontPath As String =
        "C:\Windows\Fonts\GOST Common Italic.ttf"

        ''' <summary>
        ''' Верхний предел кэша фона предварительного просмотра на экранных
        ''' пикселях (32 MiB). В пределах этого бюджета во время перетаскивания
        ''' сохраняется весь геометрический фон листа; лист, для которого бюджет
        ''' недостижим, рисуется обычным путём вместо деградации до белого бланка.
        ''' </summary>
        Private Const DragBaseCacheMaximumBytes As Long = 33554432L
        ''' <summary>
        ''' Font resources keyed by font key with ordinal comparison. GetFontResources creates each
        ''' entry on first request, and the entries stay owned here until Dispose releases them all.
        ''' </summary>
        Private ReadOnly _fontCache As Dictionary(Of String, FontResources) =
            New Dictionary(Of String, FontResources)(StringComparer.Ordinal)
        ''' <summary>
        ''' Set by Dispose. The drag-preview and cache methods check it and throw
        ''' ObjectDisposedException.
        ''' </summary>
        Private disposedValue As Boolean


        ''' <summary>
        ''' Loads the italic GOST font at construction, so a missing or unreadable font file fails
        ''' here with FileNotFoundException or InvalidOperationException instead of during the first
        ''' export.
        ''' </summary>
        Public Sub New()
            GetFontResources("gost-common-italic")
        End Sub

        ''' <summary>
        ''' Клонирует выходную геометрию листа без сериализации через SVG.
        ''' </summary>
        Friend Shared Function CloneDocument(source As SheetDocument) As SheetDocument
            If source Is Nothing Then Throw New ArgumentNullException(NameOf(source))
            ' The new document starts from the source's style, title fields and render spec. Every
            ' primitive below gets its points rebuilt as new PaperPoint2 values, while thickness,
            ' dash, colour and id fields are carried over as they are.
            Dim document = New SheetDocument(
                source.Style,
                source.TitleFields,
                source.RenderSpec)
            ' Any failure while filling the copy disposes the partly built document, which may
            ' already own cloned glyph paths, before rethrowing.
            Try
                For Each line In source.Lines
                    document.Lines.Add(New SheetLine(
                       New PaperPoint2(line.A.X, line.A.Y),
                       New PaperPoint2(line.B.X, line.B.Y),
                       line.Thickness,
                       line.IsHidden,
                       line.DimensionId,
                       line.StrokeRgb))
                Next
                ' Curves keep their centre and U, V axis vectors as new points. Start and sweep
                ' angles, dash pattern and phase are passed through unchanged.
                For Each curve In source.Curves
                    document.Curves.Add(New SheetCurve(
                    New PaperPoint2(curve.Center.X, curve.Center.Y),
                    New PaperPoint2(curve.U.X, curve.U.Y),
                    New PaperPoint2(curve.V.X, curve.V.Y),
                    curve.StartAngleRadians,
                    curve.SweepAngleRadians,
                    curve.Thickness,
                    curve.DashPatternMm,
                    curve.DashPhaseMm,
                    curve.DimensionId,
                    curve.StrokeRgb))
                Next
                ' Polygon vertices are copied into a new array, so the clone does not share the
                ' source's point array.
                For Each polygon In source.Polygons
                    document.Polygons.Add(New SheetPolygon(
                    polygon.Points.Select(Function(point) _
                    New PaperPoint2(point.X, point.Y)).ToArray(),
                    polygon.DimensionId))
                Next
                ' Glyph outlines are GDI+ paths, so each one is cloned. Ownership of the clone
                ' moves from clonedPath to the SheetGlyphPath as soon as that is constructed.
                For Each text As SheetGlyphPath In source.TextPaths
                    Dim clonedPath As GraphicsPath = Nothing
                    Try
                        clonedPath = CType(text.Path.Clone(), GraphicsPath)
                        Dim glyph = New SheetGlyphPath(
                        text.Text, clonedPath, text.DimensionId, text.IsAnnotation,
                        text.AllowedBounds, text.HasPaperBackground, text.PaperBackgroundBounds)
                        ' Clearing the local marks the handover, so the Finally below disposes the
                        ' clone only when the SheetGlyphPath constructor itself threw.
                        clonedPath = Nothing
                        ' If the list rejects the glyph, the glyph now holding the cloned path is
                        ' disposed here, because the document never took it.
                        Try
                            document.TextPaths.Add(glyph)
                        Catch
                            glyph.Dispose()
                            Throw
                        End Try
                    Finally
                        If clonedPath IsNot Nothing Then clonedPath.Dispose()
                    End Try
                Next
                ' Warnings are carried over so the clone reports the same layout problems as its
                ' source. CopyViewLayoutsTo then transfers the source's view layouts.
                document.Warnings.AddRange(source.Warnings)
                source.CopyViewLayoutsTo(document, True)
                Return document
            Catch
                document.Dispose()
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Собирает все элементы листа из текущих проекций и размерной сцены.
        ''' </summary>
        Public Function Build(session As CubeDrawingSession) As SheetDocument
            ' The style's font is loaded before any geometry is built. An unknown font key or a
            ' missing font file therefore fails before the document exists.
            If session Is Nothing Then Throw New ArgumentNullException(NameOf(session))
            GetFontResources(session.Style.FontKey)
            Dim document = New SheetDocument(session.Style, session.TitleFields)
            ' The order matters. AddViews records the view bounds that the isometric caption and
            ' ValidateDocument read, and dimensions reuse the front-view placement. Validation
            ' runs last so it sees every line, polygon and text path.
            AddFrame(document)
            AddViews(document, session)
            AddDimensions(document, session)
            AddNotes(document)
            AddTitleBlock(document, session)
            ' Validation only appends warnings, and the document is returned even when it has
            ' problems. ExportSvg, the print methods or the caller decide what to do with it.
            ValidateDocument(document)
            Return document
        End Function

        ''' <summary>
        ''' Записывает SVG только из утверждённой геометрии листа.
        ''' </summary>
        Public Sub ExportSvg(path As String, session As CubeDrawingSession)
            ' The sheet is rebuilt from the session for each export. The Using block disposes the
            ' document and its glyph paths after writing.
            If String.IsNullOrWhiteSpace(path) Then Throw New ArgumentException("Не указан путь SVG.", NameOf(path))
            Using document = Build(session)
                ' A document that is not valid is not written. The exception message joins all of
                ' its layout warnings with spaces.
                If Not document.IsValid Then
                    Throw New InvalidOperationException(
                        "Экспорт SVG отменён: " & String.Join(" ", document.Warnings))
                End If
                ' Written as UTF-8 without a byte-order mark, matching the encoding declared in
                ' the XML header.
                File.WriteAllText(
                     path,
                     SerializeSvg(document, "MIROBEX drawing laboratory"),
                     New UTF8Encoding(False))
            End Using
        End Sub

        ''' <summary>
        ''' Растеризует ту же геометрию в PNG с сохранением пропорций формата A3 landscape.
        ''' </summary>
        Public Sub ExportPng(
        path As String,
        session As CubeDrawingSession,
        Optional widthPixels As Integer = 1680)
            If String.IsNullOrWhiteSpace(path) Then Throw New ArgumentException("Не указан путь PNG.", NameOf(path))
            ' The 420-pixel minimum keeps at least one pixel per millimetre of A3 width.
            If widthPixels < 420 Then Throw New ArgumentOutOfRangeException(NameOf(widthPixels))
            ' The height keeps the A3 proportion: the default 1680 pixels gives CInt(1680 × 297 /
            ' 420) = 1188.
            Dim heightPixels = CInt(widthPixels * PaperHeight / PaperWidth)

            Using document = Build(session)
                Using bitmap = New Bitmap(widthPixels, heightPixels, PixelFormat.Format32bppArgb)
                    Using canvas = Graphics.FromImage(bitmap)
                        ' The bitmap is cleared to white and the sheet is drawn with drawPaper
                        ' False, so the PNG has no gray page border. The target is the whole
                        ' bitmap, which gives 4 pixels per millimetre at the default width.
                        canvas.Clear(Color.White)
                        Draw(canvas, document, New RectangleF(0, 0, widthPixels, heightPixels), False)
                        ' The resolution is set after drawing and only changes the DPI stored in
                        ' the PNG, not its pixels.
                        bitmap.SetResolution(96, 96)
                        bitmap.Save(path, ImageFormat.Png)
                    End Using
                End Using
            End Using
        End Sub

        ''' <summary>
        ''' Рисует уже построенный лист, масштабируя его пропорционально области просмотра.
        ''' </summary>
        Public Sub Draw(
                        graphics As Graphics,
                        document As SheetDocument,
                        target As RectangleF,
                        drawPaper As Boolean,
                        Optional zoomMultiplier As Single = 1.0!,
                        Optional panX As Single = 0.0!,
                        Optional panY As Single = 0.0!)
            ' Delegates to the shared drawing path with no suppressed ids and no overlay.
            ' zoomMultiplier scales the fitted page, and panX/panY shift it in device units.
            DrawCore(
                graphics,
                document,
                target,
                drawPaper,
                zoomMultiplier,
                panX,
                panY,
                Nothing,
                Nothing)
        End Sub

        ''' <summary>
        ''' Рисует основной лист предварительного просмотра без одной аннотации
        ''' и накладывает на тот же трансформированный холст её перетаскиваемую
        ''' репрезентацию. Используется только внутри модуля, чтобы перемещения
        ''' следовали за курсором, не перестраивая геометрию оригинала.
        ''' </summary>
        Friend Sub DrawWithAnnotationOverlay(
            graphics As Graphics,
            baseDocument As SheetDocument,
            target As RectangleF,
            drawPaper As Boolean,
            suppressedRendererId As String,
            overlay As SheetDocument)
            ' Zoom and pan are fixed at 1 and 0 here, so the overlay lines up only with an
            ' unzoomed, centred preview.
            If overlay Is Nothing Then Throw New ArgumentNullException(NameOf(overlay))
            If String.IsNullOrWhiteSpace(suppressedRendererId) _
                Then Throw New ArgumentException("Не задан идентификатор перемещаемой аннотации.", NameOf(suppressedRendererId))

            ' Only the annotation being dragged is hidden from the base sheet. Its moved copy
            ' comes from the overlay document, which is drawn with nothing suppressed.
            Dim suppressed = New HashSet(Of String)(StringComparer.Ordinal) From {suppressedRendererId}
            DrawCore(
                graphics,
                baseDocument,
                target,
                drawPaper,
                1.0!,
                0.0!,
                0.0!,
                suppressed,
                overlay)
        End Sub

        ''' <summary>
        ''' Рисует прямоугольный лист и накладывает на тот же холст временную
        ''' размерную линию. Примитивы исходного листа не изменяются.
        ''' </summary>
        Friend Sub DrawWithDimensionOverlay(
            graphics As Graphics,
            baseDocument As SheetDocument,
            target As RectangleF,
            drawPaper As Boolean,
            overlay As ProjectionDimensionDragOverlay)
            If overlay Is Nothing Then Throw New ArgumentNullException(NameOf(overlay))
            If disposedValue Then Throw New ObjectDisposedException(NameOf(CubeSheetRenderer))

            ' The overlay is checked against this base document before anything is drawn. Whatever
            ' that check throws stops the call before the Graphics is touched.
            overlay.ValidateForDraw(baseDocument)
            ' The overlay decides which base primitives disappear while dragging, and ids are
            ' compared ordinally.
            Dim suppressed = New HashSet(Of String)(overlay.SuppressedRendererIds, StringComparer.Ordinal)
            DrawCore(
                graphics,
                baseDocument,
                target,
                drawPaper,
                1.0!,
                0.0!,
                0.0!,
                suppressed,
                overlay.Document)
        End Sub

        ''' <summary>
        ''' Создаёт кэш полного статического фона предварительного просмотра
        ''' листа в реальном размере перетаскиваемого холста. Возвращает
        ''' <c>Nothing</c>, когда кэш не может быть выделен в пределах
        ''' бюджета; вызывающая сторона сохраняет обычный путь
        ''' отрисовки без подмены изображения листа белым прямоугольником.
        ''' </summary>
        Friend Function TryCreateDragBaseCache(
            baseDocument As SheetDocument,
            target As RectangleF,
            drawPaper As Boolean,
            canvasSize As Size,
            backgroundColor As Color,
            suppressedRendererIds As IEnumerable(Of String)) As DragBaseCache
            If baseDocument Is Nothing Then Throw New ArgumentNullException(NameOf(baseDocument))
            If disposedValue Then Throw New ObjectDisposedException(NameOf(CubeSheetRenderer))
            ' An empty canvas yields no cache rather than an exception, so the caller keeps
            ' drawing the normal way.
            If canvasSize.Width <= 0 OrElse canvasSize.Height <= 0 _
                    Then Return Nothing

            ' The budget is checked at 4 bytes per pixel without overflow, by comparing the height
            ' against the budget divided by the row size. A 1920-pixel-wide canvas has 7680-byte
            ' rows, so at most 33554432 \ 7680 = 4369 rows fit and 1920 × 1080 is accepted. Any
            ' width above 8388608 pixels is rejected before the division.
            Dim imageBytes = CLng(canvasSize.Width) * 4L
            If imageBytes > DragBaseCacheMaximumBytes _
                    OrElse canvasSize.Height > DragBaseCacheMaximumBytes \ imageBytes _
                    Then Return Nothing
            Dim bitmap As Bitmap = Nothing
            ' When GDI+ reports an allocation failure as OutOfMemoryException or
            ' ExternalException, no cache is built. These are not errors for the caller.
            Try
                bitmap = New Bitmap(canvasSize.Width, canvasSize.Height,
                                    PixelFormat.Format32bppPArgb)
            Catch ex As OutOfMemoryException
                Return Nothing
            Catch ex As Runtime.InteropServices.ExternalException
                Return Nothing
            End Try

            Dim canvas As Graphics = Nothing
            Try
                ' If the Graphics cannot be created, the bitmap is still owned here and is
                ' disposed before returning Nothing.
                canvas = Graphics.FromImage(bitmap)
            Catch ex As OutOfMemoryException
                bitmap.Dispose()
                Return Nothing
            Catch ex As Runtime.InteropServices.ExternalException
                bitmap.Dispose()
                Return Nothing
            End Try

            Dim cache As DragBaseCache = Nothing
            Try
                ' The cache takes ownership of the bitmap, and clearing the local keeps the
                ' Finally from disposing it. From here on, failures dispose the cache instead.
                cache = New DragBaseCache(
                    bitmap, baseDocument, target, drawPaper, canvasSize,
                    backgroundColor, suppressedRendererIds)
                bitmap = Nothing

                ' Очистка заполняет также область, не занятую бумажным
                ' прямоугольником, устанавливая прежний цвет вместо прозрачности.
                canvas.Clear(backgroundColor)
                ' Статический кэш намеренно хранит только геометрию. Текстовые
                ' примитивы рисуются поверх кэша при каждой отрисовке вместе
                ' с перемещаемой аннотацией.
                DrawGeometryOnly(canvas, baseDocument, target, drawPaper,
                    New HashSet(Of String)(
                        If(suppressedRendererIds, Enumerable.Empty(Of String)()),
                        StringComparer.Ordinal))
                ' The returned cache remembers the document, target, paper flag, canvas size,
                ' colour and suppressed ids it was rendered with. MatchesForDraw compares against
                ' these on every frame.
                Return cache
            Catch ex As OutOfMemoryException
                ' Rendering that runs out of GDI+ resources disposes the cache, and with it the
                ' bitmap, and reports that no cache exists.
                If cache IsNot Nothing Then cache.Dispose()
                Return Nothing
            Catch ex As Runtime.InteropServices.ExternalException
                If cache IsNot Nothing Then cache.Dispose()
                Return Nothing
            Catch
                ' Any other exception also releases the cache, but it is rethrown because it is
                ' not a resource shortage.
                If cache IsNot Nothing Then cache.Dispose()
                Throw
            Finally
                ' The drawing surface is released in every case. The bitmap is disposed here only
                ' if it never reached the cache.
                canvas.Dispose()
                If bitmap IsNot Nothing Then bitmap.Dispose()
            End Try
        End Function

        ''' <summary>
        ''' Cached variant of the annotation drag draw. It uses the same single suppressed id, but
        ''' takes the base sheet from the bitmap cache while the cache still matches.
        ''' </summary>
        Friend Sub DrawWithAnnotationOverlay(
            graphics As Graphics,
            baseDocument As SheetDocument,
            target As RectangleF,
            drawPaper As Boolean,
            suppressedRendererId As String,
            overlay As SheetDocument,
            cache As DragBaseCache)
            If overlay Is Nothing Then Throw New ArgumentNullException(NameOf(overlay))
            If String.IsNullOrWhiteSpace(suppressedRendererId) _
                Then Throw New ArgumentException("Не задан идентификатор перемещаемой аннотации.", NameOf(suppressedRendererId))
            If disposedValue Then Throw New ObjectDisposedException(NameOf(CubeSheetRenderer))

            ' The cache matches only if it was built with exactly this one suppressed id and no
            ' others.
            Dim suppressed = New HashSet(Of String)(StringComparer.Ordinal) From {suppressedRendererId}
            DrawCachedCore(
                graphics, baseDocument, target, drawPaper, suppressed, overlay, cache)
        End Sub

        ''' <summary>
        ''' Cached variant of the dimension drag draw. The overlay's suppressed ids must equal the
        ''' set the cache was built with, otherwise DrawCachedCore falls back to a full redraw.
        ''' </summary>
        Friend Sub DrawWithDimensionOverlay(
            graphics As Graphics,
            baseDocument As SheetDocument,
            target As RectangleF,
            drawPaper As Boolean,
            overlay As ProjectionDimensionDragOverlay,
            cache As DragBaseCache)
            If overlay Is Nothing Then Throw New ArgumentNullException(NameOf(overlay))
            If disposedValue Then Throw New ObjectDisposedException(NameOf(CubeSheetRenderer))

            overlay.ValidateForDraw(baseDocument)
            Dim suppressed = New HashSet(Of String)(overlay.SuppressedRendererIds, StringComparer.Ordinal)
            DrawCachedCore(
                graphics, baseDocument, target, drawPaper, suppressed,
                overlay.Document, cache)
        End Sub

        ''' <summary>
        ''' Рисует статический фон из кэша и накладывает только подвижные
        ''' примитивы. Если кэш не соответствует документу, области вывода или
        ''' набору подавленных примитивов, выполняется полный путь отрисовки.
        ''' </summary>
        Private Sub DrawCachedCore(
            graphics As Graphics,
            document As SheetDocument,
            target As RectangleF,
            drawPaper As Boolean,
            suppressedRendererIds As HashSet(Of String),
            overlay As SheetDocument,
            cache As DragBaseCache)
            If graphics Is Nothing Then Throw New ArgumentNullException(NameOf(graphics))
            If document Is Nothing Then Throw New ArgumentNullException(NameOf(document))
            ' A missing, disposed or mismatched cache takes the full DrawCore path with the same
            ' suppression and overlay. That path produces the same layers in the same order as the
            ' cached one.
            If cache Is Nothing OrElse Not cache.MatchesForDraw(
                    document, target, drawPaper, suppressedRendererIds) Then
                ' Несоответствие кэша — обычный случай после смены документа
                ' или геометрии и не является деградацией изображения листа.
                DrawCore(
                    graphics, document, target, drawPaper, 1.0!, 0.0!, 0.0!,
                    suppressedRendererIds, overlay)
                Return
            End If

            ' Overlay curves are prepared before the cached image is blitted, so an invalid
            ' overlay curve width throws before anything reaches the Graphics.
            Dim preparedOverlayCurves As PreparedCurveInk = Nothing
            Try
                preparedOverlayCurves = PrepareCurveInk(overlay)
                ' The cached bitmap is drawn unscaled at device origin (0, 0), pixel for pixel as
                ' it was rendered.
                cache.Draw(graphics)

                ' The layout is recomputed with the same formula as DrawGeometryOnly, without zoom
                ' or pan, so text and overlay land on the cached geometry. Example: an 840 × 600
                ' target and a 420 × 297 page give scale min(2, 2.02) = 2, paper 840 × 594 and
                ' paperTop 3.
                Dim pageWidthMm = document.RenderSpec.PageFormat.WidthMm
                Dim pageHeightMm = document.RenderSpec.PageFormat.HeightMm
                Dim renderScale = Math.Min(
                 target.Width / CSng(pageWidthMm),
                 target.Height / CSng(pageHeightMm))
                Dim paperSize = New SizeF(
                CSng(pageWidthMm) * renderScale,
                CSng(pageHeightMm) * renderScale)
                Dim paperLeft = target.Left + (target.Width - paperSize.Width) / 2.0!
                Dim paperTop = target.Top + (target.Height - paperSize.Height) / 2.0!

                Dim state = graphics.Save()
                Try
                    graphics.SmoothingMode = SmoothingMode.AntiAlias
                    graphics.PixelOffsetMode = PixelOffsetMode.HighQuality
                    ' Y-up matrix: paper point (x, y) maps to (paperLeft + x·scale, paperTop +
                    ' paperHeight − y·scale), so y = 0 is the lower paper edge. With the example
                    ' above, (20, 5) lands at (40, 587). Graphics.Transform keeps its own copy, so
                    ' the matrix can be disposed right after it is assigned.
                    Using paperTransform =
                 New Matrix(renderScale, 0, 0, -renderScale,
                            paperLeft, paperTop + paperSize.Height)
                        graphics.Transform = paperTransform
                    End Using

                    ' Геометрия оверлея ложится поверх кэшированного фона;
                    ' подложки и текст листа и оверлея рисуются после неё.
                    DrawPreparedGeometry(
                        graphics, overlay, preparedOverlayCurves,
                        Nothing, document.Style)
                    ' White text backgrounds go over all geometry, base and overlay alike, so
                    ' lines running under a label are masked. Suppressed base labels get neither a
                    ' background nor glyphs.
                    DrawPaperBackgrounds(graphics, document, suppressedRendererIds)
                    DrawPaperBackgrounds(graphics, overlay, Nothing)
                    ' Glyphs come last, so no background box can cover another label's outline.
                    DrawGlyphs(graphics, document, suppressedRendererIds)
                    DrawGlyphs(graphics, overlay, Nothing)
                Finally
                    graphics.Restore(state)
                End Try
            Finally
                ' Prepared overlay paths are GDI+ objects and are released even when drawing
                ' throws.
                If preparedOverlayCurves IsNot Nothing Then preparedOverlayCurves.Dispose()
            End Try
        End Sub

        ''' <summary>
        ''' Рисует только геометрию листа в тех же преобразованиях, что и
        ''' полный путь, исключая текстовые примитивы. При включённом фоне
        ''' формата оставляет белую подложку под геометрией так же, как
        ''' полная отрисовка.
        ''' </summary>
        Private Shared Sub DrawGeometryOnly(
            graphics As Graphics,
            document As SheetDocument,
            target As RectangleF,
            drawPaper As Boolean,
            suppressedRendererIds As HashSet(Of String))
            Dim prepared As PreparedCurveInk = Nothing
            Try
                ' Кривые готовятся для всего документа; подавленные примитивы
                ' пропускаются при рисовании по их идентификатору.
                prepared = PrepareCurveInk(document)
                ' Uses the same fit-and-centre layout as DrawCachedCore, so the cached image and
                ' the live layers coincide. Zoom and pan do not apply to this path.
                Dim pageWidthMm = document.RenderSpec.PageFormat.WidthMm
                Dim pageHeightMm = document.RenderSpec.PageFormat.HeightMm
                Dim renderScale = Math.Min(
                    target.Width / CSng(pageWidthMm),
                    target.Height / CSng(pageHeightMm))
                Dim paperSize = New SizeF(
                    CSng(pageWidthMm) * renderScale,
                    CSng(pageHeightMm) * renderScale)
                Dim paperLeft = target.Left + (target.Width - paperSize.Width) / 2.0!
                Dim paperTop = target.Top + (target.Height - paperSize.Height) / 2.0!

                ' The paper rectangle is drawn in device units before the transform is set, so its
                ' one-pixel gray border does not scale with the sheet.
                If drawPaper Then
                    graphics.FillRectangle(
                        Brushes.White, paperLeft, paperTop, paperSize.Width, paperSize.Height)
                    graphics.DrawRectangle(
                        Pens.DimGray, paperLeft, paperTop, paperSize.Width, paperSize.Height)
                End If
                Dim state = graphics.Save()
                Try
                    graphics.SmoothingMode = SmoothingMode.AntiAlias
                    graphics.PixelOffsetMode = PixelOffsetMode.HighQuality
                    Using paperTransform =
                        New Matrix(renderScale, 0, 0, -renderScale,
                            paperLeft, paperTop + paperSize.Height)
                        graphics.Transform = paperTransform
                    End Using
                    ' Only curves, lines and polygons are painted here. Text backgrounds and
                    ' glyphs are left for the per-frame pass.
                    DrawPreparedGeometry(
                        graphics, document, prepared, suppressedRendererIds, document.Style)
                Finally
                    graphics.Restore(state)
                End Try
            Finally
                If prepared IsNot Nothing Then prepared.Dispose()
            End Try
        End Sub

        ''' <summary>
        ''' Единый путь отрисовки листа на экран и в растр.
        ''' </summary>
        Private Sub DrawCore(
                             graphics As Graphics,
                             document As SheetDocument,
                             target As RectangleF,
                             drawPaper As Boolean,
                             zoomMultiplier As Single,
                             panX As Single,
                             panY As Single,
                             suppressedRendererIds As HashSet(Of String),
                             overlay As SheetDocument)
            If graphics Is Nothing Then Throw New ArgumentNullException(NameOf(graphics))
            If document Is Nothing Then Throw New ArgumentNullException(NameOf(document))
            ' Both prepared sets are owned by this method and disposed in the outer Finally. That
            ' includes the case where the overlay's preparation fails after the base set was
            ' already prepared.
            Dim preparedCurves As PreparedCurveInk = Nothing
            Dim preparedOverlayCurves As PreparedCurveInk = Nothing
            Try
                preparedCurves = PrepareCurveInk(document)
                If overlay IsNot Nothing Then preparedOverlayCurves = PrepareCurveInk(overlay)
                Dim renderScale =
                    Math.Min(
                        target.Width / CSng(PaperWidth),
                               target.Height / CSng(PaperHeight)) * zoomMultiplier
                Dim pageWidthMm = document.RenderSpec.PageFormat.WidthMm
                Dim pageHeightMm = document.RenderSpec.PageFormat.HeightMm
                ' The fit scale comes from the document's page format and is multiplied by the
                ' zoom. With a 1000 × 600 target, a 420 × 297 page and zoom 2 it is min(2.381,
                ' 2.020) × 2 ≈ 4.04.
                renderScale = Math.Min(target.Width / CSng(pageWidthMm),
                                 target.Height / CSng(pageHeightMm)) * zoomMultiplier


                ' Centring uses the zoomed size, so zooming grows the page around the target's
                ' centre before the pan offset is added. No clip is set here, so the page may
                ' extend past the target.
                Dim paperSize = New SizeF(
                CSng(pageWidthMm) * renderScale,
                CSng(pageHeightMm) * renderScale)
                ' Панорамирование сдвигает центрированный лист.
                Dim paperLeft = target.Left + (target.Width - paperSize.Width) / 2.0! + panX
                Dim paperTop = target.Top + (target.Height - paperSize.Height) / 2.0! + panY

                ' The paper fill and border are drawn in device units before the Y-up transform,
                ' as in DrawGeometryOnly.
                If drawPaper Then
                    graphics.FillRectangle(
                        Brushes.White, paperLeft, paperTop, paperSize.Width, paperSize.Height)
                    graphics.DrawRectangle(
                        Pens.DimGray, paperLeft, paperTop, paperSize.Width, paperSize.Height)
                End If

                ' Smoothing, pixel offset and transform change only between Save and Restore, so
                ' the caller's Graphics settings come back even if drawing throws.
                Dim state = graphics.Save()

                Try
                    graphics.SmoothingMode = SmoothingMode.AntiAlias
                    graphics.PixelOffsetMode = PixelOffsetMode.HighQuality

                    ' Y вверх используется только здесь.
                    Using paperTransform =
                     New Matrix(renderScale, 0, 0, -renderScale,
                                paperLeft, paperTop + paperSize.Height)
                        graphics.Transform = paperTransform
                    End Using

                    ' Layer order is base geometry, overlay geometry, white text backgrounds for
                    ' base and overlay, then all glyphs, which hides lines under labels, overlay
                    ' lines under base labels included. Overlay geometry uses the base document's
                    ' style for hidden-line dashes.
                    DrawPreparedGeometry(
                        graphics, document, preparedCurves,
                        suppressedRendererIds, document.Style)
                    If overlay IsNot Nothing Then
                        DrawPreparedGeometry(
                            graphics, overlay, preparedOverlayCurves,
                            Nothing, document.Style)
                    End If
                    DrawPaperBackgrounds(graphics, document, suppressedRendererIds)
                    If overlay IsNot Nothing Then DrawPaperBackgrounds(graphics, overlay, Nothing)
                    DrawGlyphs(graphics, document, suppressedRendererIds)
                    If overlay IsNot Nothing Then DrawGlyphs(graphics, overlay, Nothing)
                Finally
                    graphics.Restore(state)
                End Try
            Finally
                If preparedOverlayCurves IsNot Nothing Then preparedOverlayCurves.Dispose()
                If preparedCurves IsNot Nothing Then preparedCurves.Dispose()
            End Try
        End Sub

        ''' <summary>
        ''' Builds one width and one path per document curve, in the order of document.Curves, so
        ''' DrawPreparedGeometry can address all three by the same index.
        ''' </summary>
        Private Shared Function PrepareCurveInk(
            document As SheetDocument) As PreparedCurveInk

            Dim prepared = New PreparedCurveInk(document.Curves.Count)
            Try
                For Each curve In document.Curves
                    ' All widths are validated in a first pass, before any GDI+ path is created. A
                    ' thickness above Single.MaxValue is rejected before the conversion, which
                    ' would otherwise turn it into infinity.
                    If curve.Thickness > Single.MaxValue _
                            Then Throw InvalidCurveOutputWidth()

                    Dim width = CSng(curve.Thickness)
                    ' NaN, infinite and non-positive widths all raise InvalidDataException. A
                    ' thickness of 0.0 or NaN on any one curve stops preparation of the whole
                    ' document.
                    If Single.IsNaN(width) _
                            OrElse Single.IsInfinity(width) _
                            OrElse width <= 0.0F Then
                        Throw InvalidCurveOutputWidth()
                    End If
                    prepared.Widths.Add(width)
                Next
                For Each curve In document.Curves
                    ' Paths are created in a second pass with tolerance 0.005 passed to
                    ' SheetCurveOutputGeometry.CreatePath. A path the list fails to take is
                    ' disposed at once, and earlier ones are released through prepared.Dispose in
                    ' the Catch.
                    Dim path = SheetCurveOutputGeometry.CreatePath(curve, 0.005)
                    Try
                        prepared.Paths.Add(path)
                    Catch
                        path.Dispose()
                        Throw
                    End Try
                Next
                Return prepared
            Catch
                prepared.Dispose()
                Throw
            End Try
        End Function

        Private Shared Sub DrawPreparedGeometry(
            graphics As Graphics,
            document As SheetDocument,
            preparedCurves As PreparedCurveInk,
            suppressedRendererIds As HashSet(Of String),
            style As CubeDrawingStyle)

            ' Curves are drawn by index into the prepared lists. The document's Curves must not
            ' change between PrepareCurveInk and this call, or paths, widths and curves would be
            ' paired by the wrong index.
            For i = 0 To preparedCurves.Paths.Count - 1
                Dim curveValue = document.Curves(i)
                ' Suppressed curves and prepared paths with no points are skipped.
                If RendererIdSuppressed(curveValue.DimensionId, suppressedRendererIds) _
                        OrElse preparedCurves.Paths(i).PointCount = 0 Then Continue For
                ' The pen width is the validated prepared width in paper millimetres, because the
                ' Graphics already carries the paper transform.
                Using pen = New Pen(
                    StrokeColor(curveValue.StrokeRgb),
                    preparedCurves.Widths(i))
                    ' Flat caps end the stroke exactly at the path ends instead of extending it by
                    ' half the width.
                    pen.StartCap = LineCap.Flat
                    pen.EndCap = LineCap.Flat
                    pen.DashStyle = DashStyle.Solid
                    graphics.DrawPath(pen, preparedCurves.Paths(i))
                End Using
            Next
            For Each line In document.Lines
                If RendererIdSuppressed(line.DimensionId, suppressedRendererIds) Then Continue For

                ' A line pen takes the line's stroke colour, or black when none is set, and the
                ' line's own thickness in millimetres.
                Using pen = New Pen(StrokeColor(line.StrokeRgb), CSng(line.Thickness))

                    ' GDI+ dash lengths are multiples of the pen width, so the style's millimetre
                    ' lengths are divided by the thickness. For a 0.5 mm line and a 4 mm dash the
                    ' pattern entry is 8. The SVG writer uses the same style lengths directly in
                    ' millimetres.
                    If line.IsHidden Then
                        pen.DashPattern = New Single() {
                        CSng(style.HiddenDashLengthMm / line.Thickness),
                        CSng(style.HiddenGapLengthMm / line.Thickness)}
                    End If

                    graphics.DrawLine(pen, CSng(line.A.X), CSng(line.A.Y),
                                 CSng(line.B.X), CSng(line.B.Y))
                End Using
            Next

            ' Polygons, including the arrowheads from AddArrow, are filled solid black and ignore
            ' any stroke colour.
            For Each polygon In document.Polygons
                If RendererIdSuppressed(polygon.DimensionId, suppressedRendererIds) Then Continue For
                Dim points = Array.ConvertAll(polygon.Points,
                 Function(point) New PointF(CSng(point.X), CSng(point.Y)))
                graphics.FillPolygon(Brushes.Black, points)
            Next
        End Sub

        ''' <summary>
        ''' Fills the white box behind every text path that asked for one, skipping suppressed ids.
        ''' The boxes are in paper millimetres and are drawn under the current transform.
        ''' </summary>
        Private Shared Sub DrawPaperBackgrounds(
            graphics As Graphics,
            document As SheetDocument,
            suppressedRendererIds As HashSet(Of String))

            For Each glyph In document.TextPaths
                If glyph.HasPaperBackground _
                        AndAlso Not RendererIdSuppressed(glyph.DimensionId, suppressedRendererIds) Then
                    graphics.FillRectangle(Brushes.White, glyph.PaperBackgroundBounds)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Fills every glyph outline black except those whose dimension id is suppressed. The glyph
        ''' paths are already in paper coordinates.
        ''' </summary>
        Private Shared Sub DrawGlyphs(
            graphics As Graphics,
            document As SheetDocument,
            suppressedRendererIds As HashSet(Of String))

            For Each glyph In document.TextPaths
                If RendererIdSuppressed(glyph.DimensionId, suppressedRendererIds) Then Continue For
                graphics.FillPath(Brushes.Black, glyph.Path)
            Next
        End Sub

        ''' <summary>
        ''' A Nothing set suppresses nothing. Otherwise membership follows the set's comparer, which
        ''' is ordinal wherever this class creates the sets.
        ''' </summary>
        Private Shared Function RendererIdSuppressed(
            rendererId As String,
            suppressedRendererIds As HashSet(Of String)) As Boolean
            Return suppressedRendererIds IsNot Nothing _
                AndAlso suppressedRendererIds.Contains(rendererId)
        End Function

        ''' <summary>
        ''' No colour means black. Otherwise the low 24 bits are read as 0xRRGGBB with full opacity,
        ''' so 0x336699 gives (51, 102, 153) and higher bits are ignored.
        ''' </summary>
        Private Shared Function StrokeColor(strokeRgb As Integer?) As Color
            If Not strokeRgb.HasValue _
                Then Return Color.Black
            Dim rgb = strokeRgb.Value
            Return Color.FromArgb((rgb >> 16) And 255, (rgb >> 8) And 255, rgb And 255)
        End Function

        ''' <summary>
        ''' Отправляет итоговый SheetDocument в принтер без дополнительного масштабирования.
        ''' </summary>
        Public Sub PrintOneToOne(
                                 document As SheetDocument,
                                 printerSettings As PrinterSettings)
            ' Validity is checked here and again in CreateOneToOnePrintDocument. The PrintDocument
            ' is disposed after Print returns or throws.
            If document Is Nothing Then Throw New ArgumentNullException(NameOf(document))
            If printerSettings Is Nothing Then Throw New ArgumentNullException(NameOf(printerSettings))
            If Not document.IsValid Then
                Throw New InvalidOperationException(
        "Печать отменена: " & String.Join(" ", document.Warnings))
            End If

            Using printDocument = CreateOneToOnePrintDocument(document, printerSettings)
                printDocument.Print()
            End Using
        End Sub

        ''' <summary>
        ''' Создаёт готовый к стандартному диалогу печати 1:1 документ. Проверяет,
        ''' что выбранный принтер действительно сообщает формат листа: отправка
        ''' изменённой геометрии в принтер, который его не поддерживает, была бы
        ''' скрытым пересчётом, а печать не может подменяться режимом подгонки
        ''' или автоматически подбираемым форматом бумаги.
        ''' </summary>
        Public Function CreateOneToOnePrintDocument(
            document As SheetDocument,
            printerSettings As PrinterSettings,
            Optional guard As Func(Of Boolean) = Nothing) As PrintDocument

            If document Is Nothing Then Throw New ArgumentNullException(NameOf(document))
            If printerSettings Is Nothing Then Throw New ArgumentNullException(NameOf(printerSettings))
            If Not document.IsValid Then
                Throw New InvalidOperationException(
                    "Печать отменена: " & String.Join(" ", document.Warnings))
            End If
            ' The printer must list a paper whose size matches the page in one of the two
            ' orientations. Otherwise ResolveOneToOnePaperSize throws and nothing is printed.
            Dim pageFormat = document.RenderSpec.PageFormat
            Dim selectedPaper = ResolveOneToOnePaperSize(
                pageFormat, printerSettings.PaperSizes.Cast(Of PaperSize)())
            ' PaperSize reports hundredths of an inch, and × 25.4 / 100 converts to millimetres. A
            ' paper reported as 1169 × 1654 gives 296.926 × 420.116 mm.
            Dim widthMm = selectedPaper.Width * 25.4 / 100.0
            Dim heightMm = selectedPaper.Height * 25.4 / 100.0
            ' Допуск в десятые доли миллиметра учитывает ровно округление
            ' свойств PaperSize PrintDocument (1/100 дюйма), но любое
            ' отличие больше него было бы не округлением, а изменением
            ' геометрии.
            Const paperExactTolerance As Double = 0.3
            ' Landscape is chosen when the paper's reported width matches the page height and its
            ' height matches the page width. For a 420 × 297 page the example paper matches this
            ' way (0.074 and 0.116 are both within 0.3), so it prints landscape. A paper that
            ' matches as given leaves landscape False.
            Dim landscape = (Math.Abs(widthMm - pageFormat.HeightMm) _
                              <= paperExactTolerance AndAlso
                             Math.Abs(heightMm - pageFormat.WidthMm) _
                              <= paperExactTolerance)
            Dim printDocument = New PrintDocument()
            Try
                printDocument.PrinterSettings = printerSettings
                printDocument.DefaultPageSettings.PaperSize = selectedPaper
                printDocument.DefaultPageSettings.Landscape = landscape
                ' With OriginAtMargins False, the Graphics origin sits at the corner of the
                ' printable area. PrintPage therefore shifts the target back by the hard margins.
                printDocument.OriginAtMargins = False
                ' When a guard is given, it is checked as printing starts and again for the page.
                ' A False result sets Cancel and throws InvalidOperationException.
                AddHandler printDocument.BeginPrint,
                    Sub(sender, e)
                        If guard IsNot Nothing AndAlso Not guard() Then
                            e.Cancel = True
                            Throw New InvalidOperationException(
                                "Печать отменена: чертёж опоры изменился после формирования листа.")
                        End If
                    End Sub
                AddHandler printDocument.PrintPage,
                    Sub(sender, e)
                        If guard IsNot Nothing AndAlso Not guard() Then
                            e.Cancel = True
                            Throw New InvalidOperationException(
                                "Печать отменена: чертёж опоры изменился после формирования листа.")
                        End If
                        ' Page units are millimetres and the target is exactly the page size, so
                        ' Draw's fit scale is min(W/W, H/H) = 1. That gives one paper millimetre
                        ' per printed millimetre, with no fit-to-page scaling.
                        e.Graphics.PageUnit = GraphicsUnit.Millimeter
                        ' Hard margins arrive in hundredths of an inch, and the negative offset
                        ' moves paper (0, 0) back to the physical paper corner. A margin of 25
                        ' hundredths gives 6.35 mm.
                        Dim hardMarginX = CSng(
                            e.PageSettings.HardMarginX * 25.4 / 100.0)
                        Dim hardMarginY = CSng(
                            e.PageSettings.HardMarginY * 25.4 / 100.0)
                        Draw(e.Graphics, document,
                             New RectangleF(
                                 -hardMarginX, -hardMarginY, CSng(pageFormat.WidthMm),
                                 CSng(pageFormat.HeightMm)), False)
                        ' Each job prints exactly one page.
                        e.HasMorePages = False
                    End Sub
                ' The caller owns the returned PrintDocument. It is disposed here only if
                ' configuring it throws.
                Return printDocument
            Catch
                printDocument.Dispose()
                Throw
            End Try
        End Function

        ''' <summary>
        ''' Сопоставляет формату листа ровно ту форму бумаги принтера, которая
        ''' сообщает такие же размеры. Допуск в десятые доли
        ''' миллиметра необходим из-за округления свойств PaperSize
        ''' PrintDocument до целых сотых дюйма.
        ''' </summary>
        Private Shared Function ResolveOneToOnePaperSize(
            pageFormat As SheetPageFormat,
            paperSizes As IEnumerable(Of PaperSize)) As PaperSize

            If pageFormat Is Nothing Then Throw New ArgumentNullException(NameOf(pageFormat))
            If paperSizes Is Nothing Then Throw New ArgumentNullException(NameOf(paperSizes))
            ' Допуск в десятые доли миллиметра учитывает ровно округление
            ' свойств PaperSize PrintDocument (1/100 дюйма), но достаточно
            ' мал, чтобы любая иная форма листа считалась отказом, а не
            ' согласием на подмену.
            Const paperExactTolerance As Double = 0.3
            ' Returns the first listed paper that matches the page in one of the two orientations
            ' within 0.3 mm on both sides. Nothing entries are skipped, and the printer's list
            ' order decides between several matches.
            For Each candidate In paperSizes
                If candidate Is Nothing Then Continue For

                Dim widthMm = candidate.Width * 25.4 / 100.0
                Dim heightMm = candidate.Height * 25.4 / 100.0
                Dim portraitMatches =
                    Math.Abs(widthMm - pageFormat.WidthMm) _
                        <= paperExactTolerance AndAlso
                    Math.Abs(heightMm - pageFormat.HeightMm) _
                        <= paperExactTolerance
                Dim landscapeMatches =
                    Math.Abs(widthMm - pageFormat.HeightMm) _
                        <= paperExactTolerance AndAlso
                    Math.Abs(heightMm - pageFormat.WidthMm) _
                        <= paperExactTolerance
                If portraitMatches OrElse landscapeMatches Then
                    Return candidate
                End If
            Next
            ' Without a match, 1:1 printing is impossible. The message gives both orientations of
            ' the required size, such as 420×297 and 297×420.
            Throw New InvalidOperationException(String.Format(
                CultureInfo.InvariantCulture,
                "Выбранный принтер не сообщает формат " &
                "{0:0.###}×{1:0.###} мм. " &
                "Печать 1:1 отменена; используйте PDF или выберите " &
                "подходящий формат принтера " &
                "({1:0.###}×{0:0.###} " &
                "мм при повороте).",
                pageFormat.WidthMm, pageFormat.HeightMm))
        End Function

        ''' <summary>
        ''' Создаёт контуры текста по высоте прописных букв и утверждённому
        ''' горизонтальному выравниванию; угол передаётся в градусах.
        ''' </summary>
        Public Function CreateTextPath(text As String, x As Double, y As Double, capHeight As Double, alignment As String, angleDegrees As Double,
        Optional fontKey As String = "gost-common-italic") As GraphicsPath
            ' Nothing throws. An empty string gives a path with no points, whose bounds are empty.
            If text Is Nothing Then Throw New ArgumentNullException(NameOf(text))
            Dim resources = GetFontResources(fontKey)
            ' The raw path is set at em size 100 in the font's downward y axis. scale = capHeight
            ' / RawCapHeight makes a capital H exactly capHeight tall, and the negative y factor
            ' flips the outline into the sheet's Y-up space.
            Dim path = resources.RawTextPath(text)
            Dim scale = CSng(capHeight / resources.RawCapHeight)
            Using baseTransform = New Matrix(scale, 0, 0, -scale, 0, 0)
                path.Transform(baseTransform)
            End Using
            ' After the flip, bounds.Top is the lowest point of the ink. The translation below
            ' therefore puts the ink's bottom edge on y and the chosen edge or centre of the ink
            ' on x.
            Dim bounds = path.GetBounds()
            Dim leftOffset As Single
            ' Only the exact strings "center" and "right" are special; any other value, Nothing
            ' included, aligns left. Example: ink starting at Left 2 with Width 10 gives offsets
            ' −7 for center (ink from −5 to 5 around x), −12 for right and −2 for left.
            Select Case alignment
                Case "center" : leftOffset = -bounds.Width / 2 - bounds.Left
                Case "right" : leftOffset = -bounds.Width - bounds.Left
                Case Else : leftOffset = -bounds.Left
            End Select
            ' The order is align, then rotate about the anchor, then move to (x, y).
            ' MatrixOrder.Append makes each step apply after the previous one.
            Using transform = New Matrix()
                transform.Translate(leftOffset, -bounds.Top)
                If angleDegrees <> 0.0R _
                    Then transform.Rotate(CSng(angleDegrees), MatrixOrder.Append)
                transform.Translate(CSng(x), CSng(y), MatrixOrder.Append)
                path.Transform(transform)
            End Using
            Return path
        End Function

        ''' <summary>
        ''' Default A3 frame from (20, 5) to (415, 292) in paper mm, the same rectangle
        ''' ValidateDocument checks against.
        ''' </summary>
        Friend Sub AddFrame(document As SheetDocument)
            AddRectangle(document, 20.0R, 5.0R, 395.0R, 287.0R, document.Style.VisibleLineWidthMm)
        End Sub

        ''' <summary>
        ''' Draws the frame from explicit bounds. With Y up, bounds.Top is the lower edge and Top +
        ''' Height the upper one.
        ''' </summary>
        Friend Sub AddFrame(
                            document As SheetDocument, bounds As RectangleF)
            If document Is Nothing Then Throw New ArgumentNullException(NameOf(document))
            AddRectangle(document, bounds.Left, bounds.Top,
             bounds.Width, bounds.Height,
             document.Style.VisibleLineWidthMm)
        End Sub

        Private Sub AddViews(document As SheetDocument, session As CubeDrawingSession)
            Dim model = session.Model

            ' Фронтальный вид закреплён на листе; вид сверху и вид слева
            ' отсчитываются от него с учётом размеров модели.
            Dim frontOrigin = New PaperPoint2(65.0R, 165.0R)
            ' Model sizes are multiplied by 1000 and divided by the ortho scale denominator: a
            ' width of 0.1 at scale 2 gives 50 mm of paper.
            Dim frontWidth = model.Width * 1000.0R / session.OrthoScale
            Dim depth = model.Depth * 1000.0R / session.OrthoScale
            ' With Y up, the top view sits below the front view, its origin 30 mm plus the scaled
            ' depth lower. The left view goes to the right: for 50 mm width and 30 mm depth its
            ' origin x is 65 + 50 + 45 + 30 = 190.
            Dim topOrigin = New PaperPoint2(frontOrigin.X, frontOrigin.Y - 30.0R - depth)
            Dim leftOrigin = New PaperPoint2(frontOrigin.X + frontWidth + 45.0R + depth, frontOrigin.Y)

            ' Each AddProjectedView call also records that view's bounds in the document, which
            ' the caption below and ValidateDocument read.
            AddProjectedView(document, model, ProjectionKind.Front,
               frontOrigin, session.OrthoScale)
            AddProjectedView(document, model, ProjectionKind.Top,
               topOrigin, session.OrthoScale)
            AddProjectedView(document, model, ProjectionKind.Left,
               leftOrigin, session.OrthoScale)

            ' The isometric edges are projected here only to measure them. The origin is (350,
            ' 120) minus the centre of the edges' scaled U/V bounds.
            Dim edges = CubeProjector.Project(model, ProjectionKind.Isometric)
            Dim isoFactor As Double = 1000.0R / session.IsoScale
            Dim bounds = ProjectedBounds(edges, isoFactor)
            Dim isoOrigin = New PaperPoint2(
               350.0R - (bounds.Left + bounds.Right) / 2.0R,
               120.0R - (bounds.Top + bounds.Bottom) / 2.0R)
            AddProjectedView(document, model, ProjectionKind.Isometric,
               isoOrigin, session.IsoScale)
            ' The caption is centred at x = 350, 8 mm above the isometric view's upper edge
            ' (RectangleF.Bottom is the larger y). It gets a white background and the annotation
            ' flag, so ValidateDocument checks it against views and other annotations.
            AddText(document,
        $"Аксонометрия (1:{ScaleLabel(session.IsoScale)})",
        350.0R, document.ViewBounds(ProjectionKind.Isometric).Bottom + 8.0R,
        document.Style.DimensionTextHeightMm, "center", 0.0R,
        Nothing, True)
        End Sub

        ''' <summary>
        ''' Adds one line per projected edge and stores the paper bounding box of all endpoints for
        ''' the view kind. Hidden edges use the thin width and are flagged hidden, so the renderers
        ''' dash them.
        ''' </summary>
        Private Sub AddProjectedView(document As SheetDocument, model As CuboidModel, kind As ProjectionKind, origin As PaperPoint2, scale As Double)
            Dim edges = CubeProjector.Project(model, kind)
            Dim minX = Double.PositiveInfinity
            Dim minY = Double.PositiveInfinity
            Dim maxX = Double.NegativeInfinity
            Dim maxY = Double.NegativeInfinity

            For Each edge In edges
                Dim first = CubeProjector.ToPaper(edge.A, origin, scale)
                Dim second = CubeProjector.ToPaper(edge.B, origin, scale)
                document.Lines.Add(New SheetLine(
           first, second,
               If(edge.IsHidden, document.Style.ThinLineWidthMm, document.Style.VisibleLineWidthMm),
               edge.IsHidden))
                ' The bounds track endpoints in paper mm. With no edges, the stored rectangle is
                ' built from the infinite starting values.
                minX = Math.Min(minX, Math.Min(first.X, second.X))
                minY = Math.Min(minY, Math.Min(first.Y, second.Y))
                maxX = Math.Max(maxX, Math.Max(first.X, second.X))
                maxY = Math.Max(maxY, Math.Max(first.Y, second.Y))
            Next

            document.SetViewBounds(kind, RectangleF.FromLTRB(
                     CSng(minX), CSng(minY),
                     CSng(maxX), CSng(maxY)))
        End Sub

        Private Sub AddDimensions(
            document As SheetDocument,
            session As CubeDrawingSession)

            ' The front view's corners are recomputed from the same constants as AddViews: origin
            ' (65, 165) and a 30 mm gap to the top view. Changing the placement in one method
            ' without the other detaches the dimensions from the views.
            Dim model = session.Model
            Dim factor As Double = 1000.0R / session.OrthoScale
            Dim frontX As Double = 65.0R
            Dim frontY As Double = 165.0R
            Dim frontRight = frontX + model.Width * factor
            Dim frontTop = frontY + model.Height * factor
            Dim topY = frontY - 30.0R - model.Depth * factor

            ' Each dimension takes its drag offset from the session. For the width, the offset's Y
            ' moves the dimension line and its X moves the label along it.
            Dim width As PaperPoint2 = session.GetDimensionOffset("width")
            ' The width dimension line lies above the front view, at its top edge plus the style's
            ' horizontal offset plus the dragged Y.
            Dim horizontalY = frontTop +
            document.Style.HorizontalDimensionOffsetMm +
            width.Y
            AddHorizontalDimension(
                document, frontX, frontRight, frontTop, horizontalY,
                DimensionLabel(session, "width"),
                (frontX + frontRight) / 2.0R + width.X,
                "width")

            Dim height As PaperPoint2 = session.GetDimensionOffset("height")
            ' The height dimension line sits left of the front view, at frontX minus the vertical
            ' offset plus the dragged X. Its label moves along Y.
            Dim verticalX = frontX -
            document.Style.VerticalDimensionOffsetMm + height.X
            AddVerticalDimension(
                document, frontY, frontTop, frontX, verticalX,
                DimensionLabel(session, "height"),
                (frontY + frontTop) / 2.0R + height.Y,
                "height")

            Dim depth As PaperPoint2 = session.GetDimensionOffset("depth")
            ' The depth dimension is drawn beside the top view, from its lower edge topY up to
            ' frontY − 30, at the same default x as the height dimension.
            Dim depthX = frontX -
            document.Style.VerticalDimensionOffsetMm + depth.X
            AddVerticalDimension(
                document, topY, frontY - 30.0R, frontX, depthX,
                DimensionLabel(session, "depth"),
                ((topY + frontY - 30.0R) / 2.0R) + depth.Y,
                "depth")
        End Sub

        Private Sub AddHorizontalDimension(document As SheetDocument,
                                         x1 As Double, x2 As Double,
                                         originY As Double, dimensionY As Double,
                                         label As String, labelX As Double,
                                         dimensionId As String)
            ' direction is +1 when the dimension line is above the measured edge and −1 when it is
            ' below. Extension lines start 1 mm off the edge and stop 2 mm past the dimension
            ' line: originY 200 with dimensionY 210 gives lines from 201 to 212.
            Dim direction = If(dimensionY >= originY, 1.0R, -1.0R)
            AddLine(document, x1, originY + direction, x1, dimensionY + 2 * direction,
              document.Style.ThinLineWidthMm)
            AddLine(document, x2, originY + direction, x2, dimensionY + 2 * direction,
              document.Style.ThinLineWidthMm)
            AddLine(document, x1, dimensionY, x2, dimensionY, document.Style.ThinLineWidthMm)
            ' Arrow tips sit on the endpoints with their bodies pointing inward: 0° at x1 extends
            ' toward +x, and 180° at x2 extends toward −x.
            AddArrow(document, x1, dimensionY, 0.0R)
            AddArrow(document, x2, dimensionY, 180.0R)
            ' The label is centred at labelX with its ink bottom TextGapMm above the dimension
            ' line. It carries the dimension id, so drags can suppress it.
            AddText(document, label, labelX, dimensionY + document.Style.TextGapMm,
         document.Style.DimensionTextHeightMm, "center", 0.0R, dimensionId)
        End Sub

        Private Sub AddVerticalDimension(document As SheetDocument,
                                     y1 As Double, y2 As Double,
                                     originX As Double, dimensionX As Double,
                                     label As String, labelY As Double,
                                     dimensionId As String)
            ' Same construction turned by 90°, with direction taken from the side of dimensionX
            ' relative to originX. The arrows at 90° and 270° point their bodies inward, which
            ' expects y1 below y2.
            Dim direction = If(dimensionX >= originX, 1.0R, -1.0R)
            AddLine(document, originX + direction, y1, dimensionX + 2 * direction, y1,
              document.Style.ThinLineWidthMm)
            AddLine(document, originX + direction, y2, dimensionX + 2 * direction, y2,
              document.Style.ThinLineWidthMm)
            AddLine(document, dimensionX, y1, dimensionX, y2, document.Style.ThinLineWidthMm)
            AddArrow(document, dimensionX, y1, 90.0R)
            AddArrow(document, dimensionX, y2, 270.0R)
            ' The label is rotated 90° and anchored TextGapMm to the left of the dimension line,
            ' at labelY.
            AddText(document, label, dimensionX - document.Style.TextGapMm, labelY,
         document.Style.DimensionTextHeightMm, "center", 90.0R, dimensionId)
        End Sub

        Private Sub AddArrow(document As SheetDocument, x As Double, y As Double, angleDegrees As Double)
            Dim radians = angleDegrees * Math.PI / 180.0R
            Dim cosine = Math.Cos(radians)
            Dim sine = Math.Sin(radians)
            ' Triangle in local coordinates: the tip at the origin, and two base corners
            ' ArrowLengthMm along the axis and ±ArrowHalfWidthMm across it.
            Dim local(2, 1) As Double
            local(0, 0) = 0.0R : local(0, 1) = 0.0R
            local(1, 0) = document.Style.ArrowLengthMm : local(1, 1) = document.Style.ArrowHalfWidthMm
            local(2, 0) = document.Style.ArrowLengthMm : local(2, 1) = -document.Style.ArrowHalfWidthMm
            Dim points(2) As PaperPoint2

            ' Each local point is rotated by the angle and moved to (x, y). At 180°, an arrow
            ' length of 3 puts the base corners at x − 3.
            For i = 0 To 2
                Dim u = local(i, 0)
                Dim v = local(i, 1)
                points(i) = New PaperPoint2(
             x + u * cosine - v * sine,
             y + u * sine + v * cosine)
            Next

            document.Polygons.Add(New SheetPolygon(points))
        End Sub

        ''' <summary>
        ''' Adds four left-aligned notes stacked downward from y = 253 at x = 335, flagged as
        ''' annotations with white backgrounds. The last note is the title fields' material text.
        ''' </summary>
        Private Sub AddNotes(document As SheetDocument)
            AddText(document, "Лаборатория чертежей", 335.0R, 253.0R,
          document.Style.NoteTextHeightMm, "left", 0.0R,
          Nothing, True)
            AddText(document, "Кубоид — рабочий образец", 335.0R, 245.0R,
          document.Style.NoteTextHeightMm, "left", 0.0R,
          Nothing, True)
            AddText(document, "Размеры в мм", 335.0R, 233.0R,
          document.Style.NoteTextHeightMm, "left", 0.0R,
          Nothing, True)
            AddText(document, document.TitleFields.Material, 335.0R, 225.0R,
          document.Style.NoteTextHeightMm, "left", 0.0R,
          Nothing, True)
        End Sub

        Private Sub AddTitleBlock(
            document As SheetDocument,
            session As CubeDrawingSession)

            ' A drawing name in the title fields wins; an empty one falls back to a name built
            ' from the model's sizes. The scale is written as "1:" plus the ortho scale
            ' denominator.
            Dim drawingName = If(
        String.IsNullOrEmpty(document.TitleFields.DrawingName),
        ModelTitle(session.Model),
        document.TitleFields.DrawingName)

            AddTitleBlock(
        document,
        drawingName,
        "1:" & ScaleLabel(session.OrthoScale))
        End Sub

        ''' <summary>
        ''' Рисует форму 1 по ГОСТ 2.104-2006 в заданных границах основной
        ''' надписи; без них — в правом нижнем углу рамки листа A3. Текст
        ''' переменных полей может проверяться против допустимой ячейки и
        ''' остального текста основной надписи.
        ''' </summary>
        Friend Sub AddTitleBlock(
            document As SheetDocument,
            drawingName As String,
            scaleText As String,
            Optional boundVariableFields As Boolean = False,
            Optional titleBounds As RectangleF? = Nothing,
            Optional sheetNumber As Integer = 1,
            Optional totalSheets As Integer = 1,
            Optional formatCaption As String = "A3")

            If document Is Nothing Then Throw New ArgumentNullException(NameOf(document))
            If drawingName Is Nothing Then Throw New ArgumentNullException(NameOf(drawingName))
            If String.IsNullOrWhiteSpace(scaleText) Then
                Throw New ArgumentException(
            "Масштаб основной надписи не задан.",
            NameOf(scaleText))
            End If

            ' Without bounds, the block occupies (230, 5)–(415, 60): 185 mm wide and 55 mm tall,
            ' in the lower right corner of the default frame. All offsets below are measured from
            ' its lower left corner, since y grows upward.
            Dim titleArea = If(titleBounds.HasValue, titleBounds.Value,
                               RectangleF.FromLTRB(230.0F, 5.0F, 415.0F, 60.0F))
            Dim x As Double = titleArea.Left
            Dim y As Double = titleArea.Top
            Dim strongLine = document.Style.VisibleLineWidthMm
            Dim thinLine = document.Style.ThinLineWidthMm

            ' Форма 1 по ГОСТ 2.104-2006: прямоугольник 55 мм высотой и
            ' 185 мм шириной.
            AddTitleRectangle(document, titleArea, strongLine)
            ' Strong lines split the block into the 65 mm column on the left, the designation
            ' strip above y + 40 from x + 65, the name cell and the material cell below it, and
            ' the right-hand cells from x + 135.
            AddLine(document, x + 65.0R, y, x + 65.0R, y + 55.0R, strongLine)
            AddLine(document, x + 135.0R, y, x + 135.0R, y + 40.0R, strongLine)
            AddLine(document, x + 65.0R, y + 40.0R, x + 185.0R, y + 40.0R, strongLine)
            AddLine(document, x + 65.0R, y + 15.0R, x + 135.0R, y + 15.0R, strongLine)
            AddLine(document, x + 135.0R, y + 25.0R, x + 185.0R, y + 25.0R, strongLine)
            AddLine(document, x + 135.0R, y + 10.0R, x + 185.0R, y + 10.0R, strongLine)
            AddLine(document, x + 150.0R, y + 25.0R, x + 150.0R, y + 40.0R, thinLine)
            AddLine(document, x + 165.0R, y + 25.0R, x + 165.0R, y + 40.0R, thinLine)
            AddLine(document, x + 135.0R, y + 35.0R, x + 185.0R, y + 35.0R, thinLine)
            AddLine(document, x + 160.0R, y + 10.0R, x + 160.0R, y + 25.0R, thinLine)
            ' The upper-left part, from y + 30 to y + 55, gets the change-table columns and rows.
            ' The lower part, from y to y + 30, holds the author rows, separated from it by a
            ' strong line at y + 30.
            For Each dividerX In New Double() {7.0R, 17.0R, 40.0R, 55.0R}
                AddLine(
                    document, x + dividerX, y + 30.0R,
                    x + dividerX, y + 55.0R, thinLine)
            Next
            For Each rowY In New Double() {35.0R, 40.0R,
                                           45.0R, 50.0R}
                AddLine(document, x, y + rowY,
                     x + 65.0R, y + rowY, thinLine)
            Next
            AddLine(document, x, y + 30.0R, x + 65.0R, y + 30.0R, strongLine)
            For Each dividerX In New Double() {17.0R, 40.0R, 55.0R}
                AddLine(
                    document, x + dividerX, y,
                    x + dividerX, y + 30.0R, thinLine)
            Next
            For Each rowY In New Double() {5.0R, 10.0R, 15.0R, 20.0R, 25.0R}
                AddLine(document, x, y + rowY,
                     x + 65.0R, y + rowY, thinLine)
            Next

            ' Cell takes left, bottom, right and top in paper terms. designationCell covers the
            ' full 120 × 15 mm strip at the top right.
            Dim designationCell = Cell(x + 65.0R, y + 40.0R,
         x + 185.0R, y + 55.0R)
            ' With boundVariableFields, the variable text is fitted now, and wrapping and warnings
            ' happen here. Otherwise it is placed as one line, and only ValidateDocument later
            ' compares it with the cell given as allowed bounds.
            If boundVariableFields Then
                AddBoundedTitleText(
                    document, document.TitleFields.Designation,
                    x + 125.0R, y + 45.0R, document.Style.TitleTextHeightMm,
                    designationCell, "обозначение")
            Else
                AddText(document, document.TitleFields.Designation,
                     x + 125.0R, y + 45.0R, document.Style.TitleTextHeightMm,
                     "center", 0.0R, Nothing, False, designationCell)
            End If
            ' Fixed headings and author labels use the small text height and get no allowed
            ' bounds, so they are not checked against any cell.
            Dim changeHeadingX = New Double() {3.5R, 12.0R, 28.5R, 47.5R, 60.0R}
            Dim changeHeadings = New String() {"Изм.", "Лист", "№ докум.", "Подп.", "Дата"}
            For i = 0 To changeHeadingX.Length - 1
                AddText(document, changeHeadings(i),
                     x + changeHeadingX(i), y + 31.0R, document.Style.SmallTextHeightMm, "center",
                     0.0R, Nothing)
            Next
            Dim authorRowY = New Double() {26.0R, 21.0R, 11.0R, 1.0R}
            Dim authorLabels = New String() {"Разраб.", "Пров.", "Н. контр.", "Утв."}
            For i = 0 To authorRowY.Length - 1
                AddText(document, authorLabels(i),
                     x + 1.0R, y + authorRowY(i), document.Style.SmallTextHeightMm, "left",
                     0.0R, Nothing)
            Next

            Dim documentNameCell = Cell(x + 65.0R, y + 15.0R, x + 135.0R, y + 40.0R)
            Dim materialCell = Cell(x + 65.0R, y, x + 135.0R, y + 15.0R)
            If boundVariableFields Then
                AddBoundedTitleText(
                    document, drawingName, x + 100.0R, y + 27.0R,
                    document.Style.TitleTextHeightMm, documentNameCell,
                    "наименование")
                AddBoundedTitleText(
                    document, document.TitleFields.Material,
                    x + 100.0R, y + 5.0R, document.Style.NoteTextHeightMm,
                    materialCell, "материал")
            Else
                AddText(document, drawingName, x + 100.0R, y + 27.0R,
                     document.Style.TitleTextHeightMm, "center", 0.0R, Nothing, False, documentNameCell)
                AddText(document, document.TitleFields.Material, x + 100.0R, y + 5.0R,
                     document.Style.NoteTextHeightMm, "center", 0.0R, Nothing, False, materialCell)
            End If
            ' The caption row sits at y + 36, just under the strong line at y + 40. The scale text
            ' goes below its caption at y + 28.
            AddText(document, "Лит.", x + 142.5, y + 36.0R, document.Style.SmallTextHeightMm,
                 "center", 0.0R, Nothing)
            AddText(document, "Масса", x + 157.5, y + 36.0R, document.Style.SmallTextHeightMm,
                 "center", 0.0R, Nothing)
            AddText(document, "Масштаб", x + 175.0R, y + 36.0R, document.Style.SmallTextHeightMm,
                 "center", 0.0R, Nothing)
            AddText(document, scaleText, x + 175.0R, y + 28.0R,
                 document.Style.NoteTextHeightMm, "center", 0.0R,
                 Nothing)
            ' Sheet numbers are formatted with the invariant culture.
            AddText(document, "Лист " & sheetNumber.ToString(CultureInfo.InvariantCulture),
                 x + 147.5, y + 16.0R, document.Style.NoteTextHeightMm, "center",
                 0.0R, Nothing)
            AddText(document, "Листов " & totalSheets.ToString(CultureInfo.InvariantCulture),
                 x + 172.5, y + 16.0R, document.Style.NoteTextHeightMm, "center",
                 0.0R, Nothing)

            Dim organizationCell = Cell(x + 135.0R, y, x + 185.0R, y + 10.0R)
            ' The caption's Latin A is displayed as Cyrillic, so "A3" becomes "Формат А3".
            Dim formatText = "Формат " & DisplayFormatCaption(formatCaption)
            If boundVariableFields Then
                ' In bound mode, the format caption is built first and its ink box, grown by 0.5
                ' mm, is reserved. The organization text must fit its cell without touching that
                ' box, and otherwise wraps or warns.
                Dim formatPath = CreateTextPath(
                    formatText, x + 180.0R, y + 1.0R,
                    document.Style.SmallTextHeightMm, "right", 0.0R,
                    document.Style.FontKey)
                Try
                    Dim formatBounds = formatPath.GetBounds()
                    formatBounds.Inflate(0.5!, 0.5!)
                    AddBoundedTitleText(
                        document, document.TitleFields.Organization,
                        x + 160.0R, y + 6.0R, document.Style.NoteTextHeightMm,
                        organizationCell, "организация", formatBounds)
                    ' The format path is handed to the document with the organization cell as its
                    ' allowed bounds. Clearing the local keeps the Finally from disposing it, so
                    ' the Finally disposes it only if an earlier step threw.
                    document.TextPaths.Add(New SheetGlyphPath(
                        formatText, formatPath,
                        Nothing, False, organizationCell))
                    formatPath = Nothing
                Finally
                    If formatPath IsNot Nothing Then formatPath.Dispose()
                End Try
            Else
                AddText(document, document.TitleFields.Organization, x + 160.0R, y + 6.0R,
                     document.Style.NoteTextHeightMm, "center", 0.0R, Nothing, False, organizationCell)

                AddText(document, formatText, x + 180.0R, y + 1.0R,
                     document.Style.SmallTextHeightMm, "right", 0.0R, Nothing)
            End If
        End Sub

        ''' <summary>
        ''' Рисует основную надпись текущего листа по профилю из параметров
        ''' листа: форму по умолчанию, форму 3 СПДС или форму 1 ЕСКД, а затем
        ''' поле инвентарного номера.
        ''' </summary>
        Friend Sub AddPageTitleBlock(
            document As SheetDocument,
            drawingName As String,
            scaleText As String,
            Optional boundVariableFields As Boolean = False)

            If document Is Nothing Then Throw New ArgumentNullException(NameOf(document))
            If drawingName Is Nothing Then Throw New ArgumentNullException(NameOf(drawingName))
            If String.IsNullOrWhiteSpace(scaleText) Then
                Throw New ArgumentException(
            "Масштаб основной надписи не задан.",
            NameOf(scaleText))
            End If

            ' The Legacy profile reuses the form above inside the page format's title bounds, with
            ' its sheet numbers and caption, and adds no inventory field. The Spds profile draws
            ' form 3, and any other profile draws the ESKD form; both are followed by the
            ' inventory field.
            Dim spec = document.RenderSpec
            If spec.TitleProfile = SheetTitleProfile.Legacy Then
                AddTitleBlock(
                    document, drawingName, scaleText, boundVariableFields,
                    spec.PageFormat.TitleBlockBounds, spec.SheetNumber,
                    spec.TotalSheets, spec.PageFormat.CompactFormatCaption)
                Return
            End If

            Dim titleArea = spec.PageFormat.TitleBlockBounds
            Dim x As Double = titleArea.Left
            Dim y As Double = titleArea.Top
            If spec.TitleProfile = SheetTitleProfile.Spds Then
                AddSpdsForm3(document, drawingName, x, y, spec)
            Else
                AddEskdForm1(document, drawingName, scaleText, x, y, spec)
            End If
            AddInventoryFreeField(document, spec)
        End Sub

        Private Sub AddSpdsForm3(
            document As SheetDocument,
            drawingName As String,
            x As Double,
            y As Double,
            spec As SheetRenderSpec)

            Dim strongLine = document.Style.VisibleLineWidthMm
            Dim thinLine = document.Style.ThinLineWidthMm
            AddTitleRectangle(document, spec.PageFormat.TitleBlockBounds, strongLine)
            AddLine(document, x + 65.0R, y, x + 65.0R, y + 55.0R, strongLine)
            ' The same 185 × 55 mm outline and 65 mm left column as the other forms, with ten 5 mm
            ' rows on the left. Only the row line at y + 30 is strong.
            For Each rowY In New Double() {5.0R, 10.0R, 15.0R, 20.0R, 25.0R, 30.0R, 35.0R, 40.0R, 45.0R, 50.0R}
                AddLine(document, x, y + rowY, x + 65.0R, y + rowY,
                     If(rowY = 30.0R, strongLine, thinLine))
            Next
            ' Author rows below y + 30 are split at 20, 40 and 55 mm. Change-table rows above it
            ' are split at 10, 20, 30, 40 and 55 mm, one more column than the ESKD form.
            For Each dividerX In New Double() {20.0R, 40.0R, 55.0R}
                AddLine(document, x + dividerX, y, x + dividerX, y + 30.0R, thinLine)
            Next
            For Each dividerX In New Double() {10.0R, 20.0R, 30.0R, 40.0R, 55.0R}
                AddLine(document, x + dividerX, y + 30.0R, x + dividerX, y + 55.0R, thinLine)
            Next
            ' Right part: the designation strip above y + 45, the project strip from y + 30 to y +
            ' 45, object and name cells left of x + 135, and stage, sheet and total cells to the
            ' right.
            AddLine(document, x + 65.0R, y + 15.0R, x + 185.0R, y + 15.0R, strongLine)
            AddLine(document, x + 65.0R, y + 30.0R, x + 185.0R, y + 30.0R, thinLine)
            AddLine(document, x + 65.0R, y + 45.0R, x + 185.0R, y + 45.0R, strongLine)
            AddLine(document, x + 135.0R, y, x + 135.0R, y + 30.0R, strongLine)
            AddLine(document, x + 135.0R, y + 25.0R, x + 185.0R, y + 25.0R, thinLine)
            AddLine(document, x + 150.0R, y + 15.0R, x + 150.0R, y + 30.0R, thinLine)
            AddLine(document, x + 165.0R, y + 15.0R, x + 165.0R, y + 30.0R, thinLine)
            ' Seven edges give six header cells. edges must hold one more entry than labels.
            AddChangeHeaders(document, x, y,
                New Double() {0.0R, 10.0R, 20.0R, 30.0R, 40.0R, 55.0R, 65.0R},
                New String() {"Изм.", "Кол.уч.", "Лист", "№ док.", "Подп.", "Дата"})
            AddAuthorFields(document, x, y, 20.0R, 40.0R, 55.0R, spec)

            ' A non-blank drawing name in the title fields overrides the one passed in.
            Dim name = If(String.IsNullOrWhiteSpace(document.TitleFields.DrawingName),
                          drawingName, document.TitleFields.DrawingName)
            AddBoundedTitleText(document, document.TitleFields.Designation,
                x + 125.0R, y + 46.0R, document.Style.TitleTextHeightMm,
                Cell(x + 65.0R, y + 45.0R, x + 185.0R, y + 55.0R), "обозначение")
            AddBoundedTitleText(document, spec.TitleMetadata.ProjectName,
                x + 125.0R, y + 31.0R, document.Style.NoteTextHeightMm,
                Cell(x + 65.0R, y + 30.0R, x + 185.0R, y + 45.0R), "проект")
            AddBoundedTitleText(document, spec.TitleMetadata.ObjectName,
                x + 100.0R, y + 16.0R, document.Style.NoteTextHeightMm,
                Cell(x + 65.0R, y + 15.0R, x + 135.0R, y + 30.0R), "объект")
            AddBoundedTitleText(document, name,
                x + 100.0R, y + 1.0R, document.Style.TitleTextHeightMm,
                Cell(x + 65.0R, y, x + 135.0R, y + 15.0R), "наименование")
            ' The organization sits from y + 5 to y + 15 and the format caption in the 5 mm strip
            ' beneath it, each bounded by its own cell.
            AddBoundedTitleText(document, document.TitleFields.Organization,
                x + 160.0R, y + 6.0R, document.Style.NoteTextHeightMm,
                Cell(x + 135.0R, y + 5.0R, x + 185.0R, y + 15.0R), "организация")
            AddBoundedTitleText(document,
                "Формат " & DisplayFormatCaption(spec.PageFormat.CompactFormatCaption),
                x + 160.0R, y + 0.5, document.Style.SmallTextHeightMm,
                Cell(x + 135.0R, y, x + 185.0R, y + 5.0R), "формат")
            ' The caption row runs from y + 25 to y + 30, and the values below it are fitted into
            ' the 10 mm cells starting at y + 15.
            AddCellCaption(document, "Стадия", Cell(x + 135.0R, y + 25.0R, x + 150.0R, y + 30.0R))
            AddCellCaption(document, "Лист", Cell(x + 150.0R, y + 25.0R, x + 165.0R, y + 30.0R))
            AddCellCaption(document, "Листов", Cell(x + 165.0R, y + 25.0R, x + 185.0R, y + 30.0R))
            AddBoundedTitleText(document, spec.TitleMetadata.Stage,
                x + 142.5, y + 16.0R, document.Style.SmallTextHeightMm,
                Cell(x + 135.0R, y + 15.0R, x + 150.0R, y + 25.0R), "стадия")
            AddBoundedTitleText(document, spec.SheetNumber.ToString(CultureInfo.InvariantCulture),
                x + 157.5, y + 16.0R, document.Style.SmallTextHeightMm,
                Cell(x + 150.0R, y + 15.0R, x + 165.0R, y + 25.0R), "лист")
            AddBoundedTitleText(document, spec.TotalSheets.ToString(CultureInfo.InvariantCulture),
                x + 175.0R, y + 16.0R, document.Style.SmallTextHeightMm,
                Cell(x + 165.0R, y + 15.0R, x + 185.0R, y + 25.0R), "листов")
        End Sub

        Private Sub AddEskdForm1(
            document As SheetDocument,
            drawingName As String,
            scaleText As String,
            x As Double,
            y As Double,
            spec As SheetRenderSpec)

            Dim strongLine = document.Style.VisibleLineWidthMm
            Dim thinLine = document.Style.ThinLineWidthMm
            AddTitleRectangle(document, spec.PageFormat.TitleBlockBounds, strongLine)
            ' The right part differs from the SPDS form. Designation sits above y + 40, with a
            ' small cell from x + 175 split at y + 50. Literas take three 5 mm columns between x +
            ' 135 and x + 150, with mass and scale cells to their right. The sheet/total row runs
            ' from y + 15 to y + 20, split at x + 155.
            AddLine(document, x + 65.0R, y, x + 65.0R, y + 55.0R, strongLine)
            For Each rowY In New Double() {5.0R, 10.0R, 15.0R, 20.0R, 25.0R, 30.0R, 35.0R, 40.0R, 45.0R, 50.0R}
                AddLine(document, x, y + rowY, x + 65.0R, y + rowY,
                     If(rowY = 30.0R, strongLine, thinLine))
            Next
            For Each dividerX In New Double() {17.0R, 40.0R, 55.0R}
                AddLine(document, x + dividerX, y, x + dividerX, y + 30.0R, thinLine)
            Next
            For Each dividerX In New Double() {7.0R, 17.0R, 40.0R, 55.0R}
                AddLine(document, x + dividerX, y + 30.0R, x + dividerX, y + 55.0R, thinLine)
            Next
            AddLine(document, x + 65.0R, y + 15.0R, x + 135.0R, y + 15.0R, strongLine)
            AddLine(document, x + 65.0R, y + 40.0R, x + 185.0R, y + 40.0R, strongLine)
            AddLine(document, x + 135.0R, y, x + 135.0R, y + 40.0R, strongLine)
            AddLine(document, x + 135.0R, y + 15.0R, x + 185.0R, y + 15.0R, thinLine)
            AddLine(document, x + 135.0R, y + 20.0R, x + 185.0R, y + 20.0R, thinLine)
            AddLine(document, x + 135.0R, y + 35.0R, x + 185.0R, y + 35.0R, thinLine)
            AddLine(document, x + 150.0R, y + 20.0R, x + 150.0R, y + 40.0R, thinLine)
            AddLine(document, x + 167.0R, y + 20.0R, x + 167.0R, y + 40.0R, thinLine)
            AddLine(document, x + 140.0R, y + 20.0R, x + 140.0R, y + 35.0R, thinLine)
            AddLine(document, x + 145.0R, y + 20.0R, x + 145.0R, y + 35.0R, thinLine)
            AddLine(document, x + 155.0R, y + 15.0R, x + 155.0R, y + 20.0R, thinLine)
            AddLine(document, x + 175.0R, y + 40.0R, x + 175.0R, y + 55.0R, thinLine)
            AddLine(document, x + 175.0R, y + 50.0R, x + 185.0R, y + 50.0R, thinLine)
            ' Six edges for five change-table headers.
            AddChangeHeaders(document, x, y,
                New Double() {0.0R, 7.0R, 17.0R, 40.0R, 55.0R, 65.0R},
                New String() {"Изм.", "Лист", "№ докум.", "Подп.", "Дата"})
            AddAuthorFields(document, x, y, 17.0R, 40.0R, 55.0R, spec)

            Dim name = If(String.IsNullOrWhiteSpace(document.TitleFields.DrawingName),
                          drawingName, document.TitleFields.DrawingName)
            AddBoundedTitleText(document, document.TitleFields.Designation,
                x + 120.0R, y + 41.0R, document.Style.TitleTextHeightMm,
                Cell(x + 65.0R, y + 40.0R, x + 175.0R, y + 55.0R), "обозначение")
            AddBoundedTitleText(document, name,
                x + 100.0R, y + 16.0R, document.Style.TitleTextHeightMm,
                Cell(x + 65.0R, y + 15.0R, x + 135.0R, y + 40.0R), "наименование")
            AddBoundedTitleText(document, document.TitleFields.Material,
                x + 100.0R, y + 1.0R, document.Style.NoteTextHeightMm,
                Cell(x + 65.0R, y, x + 135.0R, y + 15.0R), "материал")
            AddBoundedTitleText(document, document.TitleFields.Organization,
                x + 160.0R, y + 6.0R, document.Style.NoteTextHeightMm,
                Cell(x + 135.0R, y + 5.0R, x + 185.0R, y + 15.0R), "организация")
            AddBoundedTitleText(document,
                "Формат " & DisplayFormatCaption(spec.PageFormat.CompactFormatCaption),
                x + 160.0R, y + 0.5, document.Style.SmallTextHeightMm,
                Cell(x + 135.0R, y, x + 185.0R, y + 5.0R), "формат")
            AddCellCaption(document, "Лит.", Cell(x + 135.0R, y + 35.0R, x + 150.0R, y + 40.0R))
            AddCellCaption(document, "Масса", Cell(x + 150.0R, y + 35.0R, x + 167.0R, y + 40.0R))
            AddCellCaption(document, "Масштаб", Cell(x + 167.0R, y + 35.0R, x + 185.0R, y + 40.0R))
            ' The sheet cell and the total cell each hold a left caption and a right-aligned
            ' number. AddInlineCellText places both without wrapping.
            Dim sheetCell = Cell(x + 135.0R, y + 15.0R, x + 155.0R, y + 20.0R)
            Dim totalSheetsCell = Cell(x + 155.0R, y + 15.0R, x + 185.0R, y + 20.0R)
            AddInlineCellText(document, "Лист", sheetCell,
                Math.Min(document.Style.SmallTextHeightMm, 1.8), "left", "лист")
            AddInlineCellText(document, "Листов", totalSheetsCell,
                Math.Min(document.Style.SmallTextHeightMm, 1.8), "left", "листов")
            AddCellCaption(document, "Вер.", Cell(x + 175.0R, y + 50.0R, x + 185.0R, y + 55.0R))
            ' The stage text becomes the litera characters, one per 5 mm column.
            AddEskdLiteras(document, spec.TitleMetadata.Stage, x, y)
            ' The scale is fitted into the 18 × 15 mm cell under its caption.
            AddBoundedTitleText(document, scaleText,
                x + 176.0R, y + 21.0R, document.Style.SmallTextHeightMm,
                Cell(x + 167.0R, y + 20.0R, x + 185.0R, y + 35.0R), "масштаб")
            AddInlineCellText(document, spec.SheetNumber.ToString(CultureInfo.InvariantCulture),
                sheetCell, document.Style.SmallTextHeightMm, "right", "лист")
            AddInlineCellText(document, spec.TotalSheets.ToString(CultureInfo.InvariantCulture),
                totalSheetsCell, document.Style.SmallTextHeightMm, "right", "листов")
        End Sub

        Private Sub AddChangeHeaders(
            document As SheetDocument,
            x As Double,
            y As Double,
            edges As Double(),
            labels As String())

            ' Each label i fills the 5 mm row from y + 30 between edges(i) and edges(i + 1). edges
            ' needs at least one more entry than labels, or the last label's right edge is out of
            ' range.
            For i = 0 To labels.Length - 1
                AddCellCaption(document, labels(i),
                    Cell(x + edges(i), y + 30.0R, x + edges(i + 1), y + 35.0R))
            Next
        End Sub

        Private Sub AddAuthorFields(
            document As SheetDocument,
            x As Double,
            y As Double,
            nameLeft As Double,
            signatureLeft As Double,
            dateLeft As Double,
            spec As SheetRenderSpec)

            Dim labels As String()
            Dim names As String()
            Dim rowOffsets As Double()
            ' The ESKD profile has five rows, including a technical-control row whose empty name
            ' is skipped; other profiles have four. rowOffsets are measured from the block's lower
            ' edge, so the entry at 25 is the top author row.
            If spec.TitleProfile = SheetTitleProfile.Eskd Then
                labels = New String() {"Утв.", "Н. контр.", "Т. контр.", "Пров.", "Разраб."}
                names = New String() {
                    spec.TitleMetadata.ApprovedBy, spec.TitleMetadata.NormControl,
                    String.Empty, spec.TitleMetadata.CheckedBy, spec.TitleMetadata.DevelopedBy}
                rowOffsets = New Double() {0.0R, 5.0R, 15.0R, 20.0R, 25.0R}
            Else
                labels = New String() {"Утв.", "Н. контр.", "Пров.", "Разраб."}
                names = New String() {
                    spec.TitleMetadata.ApprovedBy, spec.TitleMetadata.NormControl,
                    spec.TitleMetadata.CheckedBy, spec.TitleMetadata.DevelopedBy}
                rowOffsets = New Double() {0.0R, 5.0R, 15.0R, 25.0R}
            End If
            ' Labels fill the column from x to x + nameLeft, and names fill the next column up to
            ' signatureLeft. The signature column up to dateLeft stays empty, and both texts use
            ' the label as field name in warnings.
            For i = 0 To labels.Length - 1
                Dim rowY = y + rowOffsets(i)
                AddBoundedTitleText(document, labels(i),
                    x + nameLeft * 0.5, rowY + 0.5, document.Style.SmallTextHeightMm,
                    Cell(x, rowY, x + nameLeft, rowY + 5.0R), labels(i))
                AddBoundedTitleText(document, names(i),
                    x + (nameLeft + signatureLeft) * 0.5, rowY + 0.5, document.Style.SmallTextHeightMm,
                    Cell(x + nameLeft, rowY, x + signatureLeft, rowY + 5.0R), labels(i))
            Next
            ' Only one date is written: in the top author row from dateLeft to x + 65, at a cap
            ' height of at most 1.8 mm.
            AddBoundedTitleText(document, spec.TitleMetadata.DateText,
                x + (dateLeft + 65.0R) * 0.5, y + 25.5,
                Math.Min(document.Style.SmallTextHeightMm, 1.8),
                Cell(x + dateLeft, y + 25.0R, x + 65.0R, y + 30.0R), "дата")
        End Sub

        Private Sub AddCellCaption(
            document As SheetDocument,
            text As String,
            bounds As RectangleF)

            ' Captions are centred in their cell, 0.5 mm above its lower edge, at the small text
            ' height capped at 1.8 mm. A style height of 2.5 becomes 1.8.
            AddBoundedTitleText(document, text,
                bounds.Left + bounds.Width * 0.5, bounds.Top + 0.5,
                Math.Min(document.Style.SmallTextHeightMm, 1.8), bounds, text)
        End Sub

        Private Sub AddInlineCellText(
            document As SheetDocument,
            text As String,
            bounds As RectangleF,
            capHeight As Double,
            alignment As String,
            fieldName As String)

            If String.IsNullOrWhiteSpace(text) Then Return
            ' "left" anchors 0.5 mm inside the left edge, and any other value anchors 0.5 mm
            ' inside the right edge. The same string goes to CreateTextPath as the alignment.
            Dim anchorX As Double = If(
                String.Equals(alignment, "left", StringComparison.Ordinal),
                bounds.Left + 0.5, bounds.Right - 0.5)
            Dim path = CreateTextPath(
                text, anchorX, bounds.Top + 0.5, capHeight, alignment, 0.0R,
                document.Style.FontKey)
            ' No wrapping is tried. Overflowing text is kept as it is, and one warning per field
            ' name is added, with duplicates filtered by exact text.
            If Not TitlePathFits(path, bounds, Nothing) Then
                Dim warning = "Текст основной надписи («" & fieldName & "») не помещается в предназначенную ячейку."
                If Not document.Warnings.Contains(warning) Then
                    document.Warnings.Add(warning)
                End If
            End If
            document.TextPaths.Add(New SheetGlyphPath(text, path, Nothing, False, bounds))
        End Sub

        ''' <summary>
        ''' Рисует контур основной надписи. Если надпись примыкает к рамке
        ''' листа по левой, правой и нижней кромкам, общая с рамкой сторона
        ''' не дублируется.
        ''' </summary>
        Private Sub AddTitleRectangle(
            document As SheetDocument,
            bounds As RectangleF,
            thickness As Double)

            ' RectangleF.Top is the lower edge in Y-up paper. When the block's left, right and
            ' lower edges lie within 0.0001 mm of the frame's, the lower edge is left to the
            ' frame, and only the left, upper and right sides are drawn.
            Dim frame = document.RenderSpec.PageFormat.FrameBounds
            If Not (Math.Abs(bounds.Left - frame.Left) <= 0.0001F AndAlso
                    Math.Abs(bounds.Right - frame.Right) <= 0.0001F AndAlso
                    Math.Abs(bounds.Top - frame.Top) <= 0.0001F) Then
                AddRectangle(document, bounds.Left, bounds.Top, bounds.Width, bounds.Height, thickness)
                Return
            End If
            AddLine(document, bounds.Left, bounds.Top, bounds.Left, bounds.Bottom, thickness)
            AddLine(document, bounds.Left, bounds.Bottom, bounds.Right, bounds.Bottom, thickness)
            AddLine(document, bounds.Right, bounds.Bottom, bounds.Right, bounds.Top, thickness)
        End Sub

        ''' <summary>
        ''' Заменяет латинскую букву A в обозначении формата на кириллическую А.
        ''' </summary>
        Private Shared Function DisplayFormatCaption(value As String) As String
            ' Nothing yields an empty string. Only a leading Latin A directly followed by a digit
            ' is replaced, so "A3" becomes "А3", while "A", "A-3" and "B4" come back unchanged.
            If value Is Nothing Then Return String.Empty
            If value.Length > 1 AndAlso value(0) = "A"c AndAlso Char.IsDigit(value(1)) Then
                Return "А" & value.Substring(1)
            End If
            Return value
        End Function

        Private Sub AddEskdLiteras(
            document As SheetDocument,
            text As String,
            x As Double,
            y As Double)

            If String.IsNullOrWhiteSpace(text) Then Return
            Dim elements = New List(Of String)()
            ' The trimmed text is split into text elements, so a letter with a combining mark
            ' counts as one litera.
            Dim enumerator = StringInfo.GetTextElementEnumerator(text.Trim())
            While enumerator.MoveNext()
                elements.Add(CStr(enumerator.Current))
            End While
            Dim literaCell = Cell(x + 135.0R, y + 20.0R, x + 150.0R, y + 35.0R)
            ' With more than three elements, one warning is added and the whole text is fitted
            ' into the 15 mm litera cell.
            If elements.Count > 3 Then
                Dim warning = "Текст основной надписи («литера») содержит более трёх знаков."
                If Not document.Warnings.Contains(warning) Then
                    document.Warnings.Add(warning)
                End If
                AddBoundedTitleText(document, text,
                    x + 142.5, y + 21.0R, document.Style.SmallTextHeightMm,
                    literaCell, "литера")
                Return
            End If
            ' Up to three elements go one per 5 mm column, centred at x + 137.5, 142.5 and 147.5.
            ' A single element is checked against the whole cell rather than its column.
            For i = 0 To elements.Count - 1
                Dim bounds = If(elements.Count = 1, literaCell,
                    Cell(x + 135.0R + i * 5.0R, y + 20.0R, x + 140.0R + i * 5.0R, y + 35.0R))
                AddText(document, elements(i), x + 137.5 + i * 5.0R, y + 21.0R,
                    document.Style.SmallTextHeightMm, "center", 0.0R, Nothing, False, bounds)
            Next
        End Sub

        Private Sub AddInventoryFreeField(
            document As SheetDocument,
            spec As SheetRenderSpec)

            If String.IsNullOrWhiteSpace(spec.TitleMetadata.InventoryNumber) Then Return
            Dim bounds As RectangleF
            Dim textX As Double
            Dim textY As Double
            Dim angle As Double
            ' On a physical A4 landscape sheet, the field is a 20 mm horizontal band along the
            ' upper edge, inset 5 mm left and right, with the text 12 mm below the edge. On other
            ' sheets it is a 20 mm vertical strip at the left edge, with the text turned 90° at x
            ' = 10 and mid-height.
            If spec.PageFormat.IsPhysicalA4Landscape Then
                bounds = RectangleF.FromLTRB(
                    5.0F, CSng(spec.PageFormat.HeightMm - 20.0R),
                    CSng(spec.PageFormat.WidthMm - 5.0R), CSng(spec.PageFormat.HeightMm))
                textX = spec.PageFormat.WidthMm * 0.5
                textY = spec.PageFormat.HeightMm - 12.0R
                angle = 0.0R
            Else
                bounds = RectangleF.FromLTRB(
                    0.0F, 5.0F, 20.0F, CSng(spec.PageFormat.HeightMm - 5.0R))
                textX = 10.0R
                textY = spec.PageFormat.HeightMm * 0.5
                angle = 90.0R
            End If
            AddText(document, spec.TitleMetadata.InventoryNumber, textX, textY,
                document.Style.SmallTextHeightMm, "center", angle, Nothing, False, bounds)
        End Sub

        ''' <summary>
        ''' Строит прямоугольник ячейки основной надписи по её граничным
        ''' координатам на листе.
        ''' </summary>
        Private Shared Function Cell(left As Double, bottom As Double, right As Double, top As Double) As RectangleF
            ' Arguments are in paper order left, bottom, right, top. FromLTRB stores bottom as
            ' RectangleF.Top, which suits the Y-up sheet.
            Return RectangleF.FromLTRB(
                CSng(left), CSng(bottom), CSng(right), CSng(top))
        End Function

        Private Sub AddBoundedTitleText(
            document As SheetDocument,
            text As String,
            x As Double,
            y As Double,
            capHeight As Double,
            allowedBounds As RectangleF,
            fieldName As String,
            Optional reservedBounds As RectangleF? = Nothing)

            ' Blank text adds nothing. Otherwise there are three tries in order: one centred line
            ' if it fits the cell and avoids the reserved box, then a wrapped multi-line path,
            ' then the single line kept visible with a warning.
            If String.IsNullOrWhiteSpace(text) Then Return
            Dim path = CreateTextPath(
        text, x, y, capHeight, "center", 0.0R, document.Style.FontKey)
            Try
                If TitlePathFits(path, allowedBounds, reservedBounds) Then
                    ' The document takes the single-line path, and clearing the local keeps the
                    ' Finally from disposing it.
                    document.TextPaths.Add(New SheetGlyphPath(text, path, Nothing, False, allowedBounds))
                    path = Nothing
                    Return
                End If

                Dim wrappedPath = TryCreateWrappedTitlePath(
                    document, text, capHeight, allowedBounds, reservedBounds)
                If wrappedPath IsNot Nothing Then
                    ' In the wrapped case, the unused single-line path is still held in the local
                    ' and is released by the Finally.
                    document.TextPaths.Add(New SheetGlyphPath(text, wrappedPath, Nothing, False, allowedBounds))
                    Return
                End If

                ' Текст, не помещающийся в ячейку даже с переносом, остаётся
                ' видимым, а лист получает предупреждение.
                document.TextPaths.Add(New SheetGlyphPath(text, path, Nothing, False, allowedBounds))
                path = Nothing
                ' The warning names the field and is added only once per distinct text.
                Dim warning = $"Текст основной надписи («{fieldName}») не помещается в предназначенную ячейку."
                If Not document.Warnings.Contains(warning) Then
                    document.Warnings.Add(warning)
                End If
            Finally
                If path IsNot Nothing Then path.Dispose()
            End Try
        End Sub

        Private Function TryCreateWrappedTitlePath(
            document As SheetDocument,
            text As String,
            capHeight As Double,
            allowedBounds As RectangleF,
            reservedBounds As RectangleF?) As GraphicsPath

            ' Lines are laid out in the cell shrunk by 0.5 mm on each side. A cell of 1 mm or less
            ' in either direction cannot take wrapped text.
            Dim slot = allowedBounds
            slot.Inflate(-0.5!, -0.5!)
            If slot.Width <= 0.0! OrElse slot.Height <= 0.0! _
                    Then Return Nothing

            ' Every row gets the height of the tallest explicit line, so the rows are evenly
            ' spaced.
            Dim lineHeight = MeasureMaximumTitleLineHeight(
                document, text, capHeight)
            ' Если межстрочный зазор не положителен, строки разводятся на 0,5 мм.
            Dim lineAdvance = lineHeight + document.Style.TextGapMm
            If lineAdvance <= lineHeight Then lineAdvance = lineHeight + 0.5

            Dim resultPath = New GraphicsPath()
            Try
                ' Rows run downward from the slot's upper edge, which is RectangleF.Bottom in
                ' Y-up. A 15 mm cell gives a 14 mm slot; with line height 3.5 and advance 4.5,
                ' rows start 3.5, 8 and 12.5 mm below the top. A fourth row at 17 falls outside,
                ' so at most three lines fit.
                Dim y = slot.Bottom - lineHeight
                Dim position = 0
                While position < text.Length AndAlso
                        y >= slot.Top - 0.02
                    Dim lineBounds = RectangleF.FromLTRB(
                        slot.Left, CSng(y), slot.Right, CSng(y + lineHeight))
                    ' A row that crosses the reserved box is cut to end 0.5 mm before the box's
                    ' left edge. If no width is left, wrapping fails.
                    If reservedBounds.HasValue _
                            AndAlso lineBounds.IntersectsWith(reservedBounds.Value) Then
                        lineBounds.Width = Math.Max(
                            0.0!,
                            reservedBounds.Value.Left - 0.5! - lineBounds.Left)
                    End If
                    If lineBounds.Width <= 0.0! Then Return DisposeAndNothing(resultPath)

                    ' Explicit CR or LF breaks end a row. An empty explicit line uses up a row and
                    ' just skips its break characters.
                    Dim explicitBreak = FindLineBreak(text, position)
                    Dim explicitLength = If(
                        explicitBreak < 0, text.Length - position,
                        explicitBreak - position)
                    If explicitLength = 0 Then
                        position += LineBreakLength(text, position)
                        y -= lineAdvance
                        Continue While
                    End If

                    ' Finds the longest prefix of the current explicit line that fits the row. If
                    ' it is shorter than the line, it is cut back to just after the last
                    ' whitespace inside it, when there is any.
                    Dim length = LargestFittingPrefix(
                        document, text, position, explicitLength, capHeight,
                        lineBounds, allowedBounds, reservedBounds)
                    If length <= 0 Then Return DisposeAndNothing(resultPath)
                    If length < explicitLength Then
                        Dim spaceBreak = LastWhitespaceBreak(text, position, length)
                        If spaceBreak > 0 Then length = spaceBreak
                    End If

                    ' Trailing whitespace stays in the line. The row text is centred within its
                    ' possibly shortened width and checked again against the cell and the reserved
                    ' box.
                    Dim line = text.Substring(position, length)

                    Using linePath = CreateTextPath(
                        line, lineBounds.Left + lineBounds.Width * 0.5,
                        lineBounds.Top, capHeight, "center", 0.0R,
                        document.Style.FontKey)
                        If Not TitlePathFits(linePath, allowedBounds, reservedBounds) _
                                Then Return DisposeAndNothing(resultPath)
                        If linePath.PointCount <> 0 Then resultPath.AddPath(linePath, False)
                    End Using
                    ' When the row reaches the explicit break, the CR, LF or CR LF after it is
                    ' skipped as well.
                    position += length
                    If position = explicitBreak Then
                        position += LineBreakLength(text, position)
                    End If
                    y -= lineAdvance
                End While

                ' Success needs all of the text placed and some ink. Running out of rows or
                ' producing no outline returns Nothing and disposes the partial path.
                If position <> text.Length OrElse resultPath.PointCount = 0 _
                        Then Return DisposeAndNothing(resultPath)
                Return resultPath
            Catch
                resultPath.Dispose()
                Throw
            End Try
        End Function

        Private Function MeasureMaximumTitleLineHeight(
            document As SheetDocument,
            text As String,
            capHeight As Double) As Double

            ' Starts from capHeight and raises it to the tallest ink height among the explicit
            ' lines, so descenders or accents enlarge every row. Empty lines and lines without
            ' outline points do not count.
            Dim maximumHeight = capHeight
            Dim position = 0
            While position < text.Length
                Dim explicitBreak = FindLineBreak(text, position)
                Dim explicitLength = If(
                        explicitBreak < 0, text.Length - position,
                        explicitBreak - position)
                If explicitLength > 0 Then
                    Using path = CreateTextPath(
                            text.Substring(position, explicitLength),
                            0.0R, 0.0R, capHeight, "left", 0.0R,
                            document.Style.FontKey)
                        If path.PointCount <> 0 _
                                Then maximumHeight = Math.Max(
                                    maximumHeight, CDbl(path.GetBounds().Height))
                    End Using
                End If
                If explicitBreak < 0 Then Exit While
                position = explicitBreak + LineBreakLength(text, explicitBreak)
            End While
            Return maximumHeight
        End Function

        Private Function LargestFittingPrefix(
            document As SheetDocument,
            text As String,
            offset As Integer,
            length As Integer,
            capHeight As Double,
            slot As RectangleF,
            allowedBounds As RectangleF,
            reservedBounds As RectangleF?) As Integer

            ' Binary search over prefix lengths 1 to length, assuming a longer prefix is never
            ' narrower: a fitting candidate moves low up, a failing one moves high down. It
            ' returns 0 when even one character fails. For length 10 the first candidates are 5,
            ' then 8 or 2, about four path builds instead of ten.
            Dim low = 1
            Dim high = length
            Dim result = 0
            While low <= high
                Dim candidate = low + (high - low) \ 2
                Using path = CreateTextPath(
                    text.Substring(offset, candidate), slot.Left + slot.Width * 0.5,
                    slot.Top, capHeight, "center", 0.0R,
                    document.Style.FontKey)
                    ' A prefix fits only if it stays inside the allowed cell, avoids the reserved
                    ' box and lies inside the row rectangle. An outline with no points passes.
                    If Not TitlePathFits(path, allowedBounds, reservedBounds) _
                            OrElse path.PointCount <> 0 AndAlso Not Contains(slot, path.GetBounds()) Then
                        high = candidate - 1
                    Else
                        result = candidate
                        low = candidate + 1
                    End If
                End Using
            End While
            Return result
        End Function

        Private Shared Function LastWhitespaceBreak(
            text As String,
            offset As Integer,
            maximumLength As Integer) As Integer

            ' Scans the prefix backward and returns the length up to and including the last
            ' whitespace: for "ab cd" with offset 0 and length 5 it returns 3. Zero means there is
            ' no whitespace, and the caller keeps the full prefix.
            For i = maximumLength - 1 To 0 Step -1
                If Char.IsWhiteSpace(text(offset + i)) Then Return i + 1
            Next
            Return 0
        End Function

        Private Shared Function FindLineBreak(text As String, offset As Integer) As Integer
            ' Returns the index of the next CR or LF at or after offset, or −1 when the rest of
            ' the text has none.
            For i = offset To text.Length - 1
                If text(i) = ControlChars.Cr OrElse text(i) = ControlChars.Lf Then Return i
            Next
            Return -1
        End Function

        Private Shared Function LineBreakLength(text As String, offset As Integer) As Integer
            ' CR LF counts as one break of length 2, and a lone CR or LF as 1. Any other
            ' character, or the end of the text, gives 0.
            If offset >= text.Length Then Return 0
            If text(offset) = ControlChars.Cr AndAlso
                    offset + 1 < text.Length AndAlso
                    text(offset + 1) = ControlChars.Lf Then Return 2
            If text(offset) = ControlChars.Cr OrElse
                    text(offset) = ControlChars.Lf Then Return 1
            Return 0
        End Function

        Private Shared Function TitlePathFits(
            path As GraphicsPath,
            allowedBounds As RectangleF,
            reservedBounds As RectangleF?) As Boolean

            ' An outline with no points, such as one for spaces only, fits.
            If path.PointCount = 0 Then Return True
            Dim bounds = path.GetBounds()
            ' Containment uses the 0.02 mm tolerance of Contains, while any overlap with the
            ' reserved box fails.
            Return Contains(allowedBounds, bounds) AndAlso
                (Not reservedBounds.HasValue OrElse
                 Not bounds.IntersectsWith(reservedBounds.Value))
        End Function

        Private Shared Function DisposeAndNothing(
            path As GraphicsPath) As GraphicsPath

            path.Dispose()
            Return Nothing
        End Function

        Friend Sub AddText(
                           document As SheetDocument, text As String,
                           x As Double, y As Double, capHeight As Double,
                           alignment As String, angleDegrees As Double,
                           dimensionId As String,
                           Optional isAnnotation As Boolean = False,
                           Optional allowedBounds As RectangleF = Nothing,
               Optional hasPaperBackground As Boolean = False)
            ' Ownership of the new path passes from this method to the SheetGlyphPath once it is
            ' built, and then to the document once Add succeeds. Each failure point disposes
            ' whichever object holds the path at that moment.
            Dim path As GraphicsPath = Nothing
            Try
                path = CreateTextPath(
           text, x, y, capHeight, alignment, angleDegrees,
           document.Style.FontKey)
                ' A white background is recorded only when there is ink. Its box is the ink bounds
                ' grown by half the text gap, at most 0.5 mm: a gap of 0.6 gives 0.3 mm on each
                ' side, and a gap of 2 gives 0.5.
                Dim paperBackgroundDrawn = hasPaperBackground AndAlso
                                           path.PointCount > 0
                Dim paperBackgroundBounds As RectangleF =
                    RectangleF.Empty
                Dim glyph As SheetGlyphPath
                If paperBackgroundDrawn Then
                    paperBackgroundBounds = path.GetBounds()
                    Dim gap =
                        CSng(Math.Min(0.5, document.Style.TextGapMm * 0.5))
                    paperBackgroundBounds.Inflate(gap, gap)
                End If
                ' allowedBounds defaults to an empty rectangle, which ValidateDocument treats as
                ' having no cell to check.
                glyph = New SheetGlyphPath(
                    text, path, dimensionId, isAnnotation,
                    allowedBounds, paperBackgroundDrawn,
                    paperBackgroundBounds)
                path = Nothing
                Try
                    document.TextPaths.Add(glyph)
                Catch
                    glyph.Dispose()
                    Throw
                End Try
            Finally
                If path IsNot Nothing Then path.Dispose()
            End Try
        End Sub

        Private Shared Sub AddRectangle(document As SheetDocument, x As Double, y As Double, width As Double, height As Double, thickness As Double)
            AddLine(document, x, y, x + width, y, thickness)
            AddLine(document, x + width, y, x + width, y + height, thickness)
            AddLine(document, x + width, y + height, x, y + height, thickness)
            AddLine(document, x, y + height, x, y, thickness)
        End Sub

        ''' <summary>
        ''' Every line added here is solid (not hidden), has no stroke colour, so it draws black,
        ''' and carries no dimension id.
        ''' </summary>
        Private Shared Sub AddLine(document As SheetDocument, x1 As Double, y1 As Double, x2 As Double, y2 As Double, thickness As Double)
            document.Lines.Add(
            New SheetLine(
            New PaperPoint2(x1, y1),
            New PaperPoint2(x2, y2),
            thickness, False))
        End Sub

        ''' <summary>
        ''' Returns the box of all edge endpoints in the projector's U/V coordinates multiplied by
        ''' factor, without any origin. AddViews uses it to place the isometric view.
        ''' </summary>
        Private Shared Function ProjectedBounds(edges As IEnumerable(Of ProjectedEdge), factor As Double) As RectangleF
            Dim minX = Double.PositiveInfinity
            Dim minY = Double.PositiveInfinity
            Dim maxX = Double.NegativeInfinity
            Dim maxY = Double.NegativeInfinity

            For Each edge In edges
                For Each point In {edge.A, edge.B}
                    minX = Math.Min(minX, point.U * factor)
                    minY = Math.Min(minY, point.V * factor)
                    maxX = Math.Max(maxX, point.U * factor)
                    maxY = Math.Max(maxY, point.V * factor)
                Next
            Next

            Return RectangleF.FromLTRB(
   CSng(minX), CSng(minY),
   CSng(maxX), CSng(maxY))
        End Function

        Private Shared Function DimensionLabel(
            session As CubeDrawingSession,
            dimensionId As String) As String

            ' Math.Round uses banker's rounding, so 12.5 becomes "12" and 13.5 becomes "14". The
            ' result is formatted without decimals.
            Return Math.Round(session.GetDimensionValue(dimensionId)).ToString(
        "0", CultureInfo.InvariantCulture)
        End Function

        Private Shared Function ModelTitle(model As CuboidModel) As String
            ' Sizes are turned into whole millimetres from the model's values × 1000. When all
            ' three are equal the title is "Куб 100"; otherwise it is "Блок" with width × depth ×
            ' height, such as "Блок 200×100×50".
            Dim wholeWidth = Math.Round(model.Width * 1000.0R).ToString(
        "0", CultureInfo.InvariantCulture)

            Dim wholeHeight = Math.Round(model.Height * 1000.0R).ToString(
        "0", CultureInfo.InvariantCulture)

            Dim wholeDepth = Math.Round(model.Depth * 1000.0R).ToString(
        "0", CultureInfo.InvariantCulture)
            If wholeWidth = wholeHeight AndAlso wholeWidth = wholeDepth Then
                Return "Куб " & wholeWidth
            End If

            Return "Блок " & wholeWidth & "×" & wholeDepth & "×" &
                              wholeHeight
        End Function

        Private Shared Function ScaleLabel(value As Double) As String
            ' Up to three decimals without trailing zeros: 2 gives "2", 2.5 gives "2.5" and
            ' 0.33333 gives "0.333".
            Return value.ToString("0.###", CultureInfo.InvariantCulture)
        End Function

        Private Shared Sub ValidateDocument(
            document As SheetDocument)

            ' The checks use the fixed A3 frame (20, 5)–(415, 292) and title area (230, 5)–(415,
            ' 60). They only add warnings and never move or remove anything.
            Dim frame = RectangleF.FromLTRB(20.0F, 5.0F, 415.0F, 292.0F)
            Dim sheetHasOutOfFrameLine = False
            ' Lines and polygon points together produce at most one warning. The scan stops at the
            ' first endpoint more than 0.02 mm outside the frame.
            For Each line In document.Lines
                If Not ContainsPoint(frame, line.A) _
                        OrElse Not ContainsPoint(frame, line.B) Then
                    sheetHasOutOfFrameLine = True
                    Exit For
                End If
            Next
            If Not sheetHasOutOfFrameLine Then
                For Each polygon In document.Polygons
                    For Each point In polygon.Points
                        If Not ContainsPoint(frame, point) Then
                            sheetHasOutOfFrameLine = True
                            Exit For
                        End If
                    Next
                    If sheetHasOutOfFrameLine Then Exit For
                Next
            End If
            If sheetHasOutOfFrameLine Then
                document.Warnings.Add("Линии оформления выходят за рамку листа. Подберите масштаб или смещение.")
            End If

            ' A view must fit the frame within 0.02 mm, and each view that does not gets its own
            ' warning.
            For Each view In document.ViewBounds
                If Not Contains(frame, view.Value) Then
                    document.Warnings.Add("Вид «" & ProjectionName(view.Key) & "» выходит за рамку листа. Увеличьте знаменатель масштаба.")
                End If
            Next

            ' Ошибкой является только фактическое пересечение вида с
            ' основной надписью.
            Dim titleBounds = RectangleF.FromLTRB(230.0F, 5.0F, 415.0F, 60.0F)
            ' Any overlap of a view box with the title area is reported. Boxes that only share an
            ' edge do not count, since IntersectsWith needs an overlap.
            For Each view In document.ViewBounds
                Dim bounds = view.Value
                If bounds.IntersectsWith(titleBounds) Then
                    document.Warnings.Add($"Вид «{ProjectionName(view.Key)}» пересекает основную надпись. Подберите масштаб.")
                End If
            Next
            ' Each pair of the four views is tested once, six pairs in all. This reads ViewBounds
            ' for all four kinds, which AddViews has set.
            Dim views = New ProjectionKind() {
                 ProjectionKind.Front, ProjectionKind.Top,
                 ProjectionKind.Left, ProjectionKind.Isometric}
            For i = 0 To views.Length - 1
                For j = i + 1 To views.Length - 1
                    Dim bounds = document.ViewBounds(views(i))
                    If bounds.IntersectsWith(document.ViewBounds(views(j))) Then
                        document.Warnings.Add($"Виды «{ProjectionName(views(i))}» " &
                           $"и «{ProjectionName(views(j))}» перекрываются. " &
                           "Подберите масштаб.")
                    End If
                Next
            Next
            ' For text with a white background, the background box is what must fit, since that is
            ' what the renderers paint.
            For Each glyph In document.TextPaths
                Dim glyphBounds = If(
                        glyph.HasPaperBackground,
                        glyph.PaperBackgroundBounds,
                        glyph.Bounds)
                If Not Contains(frame, glyphBounds) Then
                    document.Warnings.Add($"Текст «{glyph.Text}» выходит за рамку листа.")
                End If
                ' An empty allowed rectangle means the text has no cell. Otherwise the text must
                ' lie inside its cell within 0.02 mm.
                Dim allowed = glyph.AllowedBounds
                If Not allowed.IsEmpty AndAlso Not Contains(glyph.AllowedBounds, glyphBounds) Then
                    document.Warnings.Add($"Текст «{glyph.Text}» не помещается в предназначенную ячейку основной надписи.")
                End If
                ' Dimension texts are checked against views and the title area, annotations
                ' against views only, and each text reports only the first view it overlaps. The
                ' view checks use the ink box even when a background exists.
                If Not String.IsNullOrEmpty(glyph.DimensionId) Then
                    For Each view In document.ViewBounds
                        If glyph.Bounds.IntersectsWith(view.Value) Then
                            document.Warnings.Add("Текст размера «" & glyph.Text & "» перекрывает вид «" & ProjectionName(view.Key) & "».")
                            Exit For
                        End If
                    Next
                    If glyphBounds.IntersectsWith(titleBounds) Then
                        document.Warnings.Add($"Текст размера «{glyph.Text}» перекрывает основную надпись.")
                    End If
                ElseIf glyph.IsAnnotation Then
                    For Each view In document.ViewBounds
                        If glyph.Bounds.IntersectsWith(view.Value) Then
                            document.Warnings.Add("Надпись «" & glyph.Text & "» перекрывает вид «" & ProjectionName(view.Key) & "».")
                            Exit For
                        End If
                    Next
                End If
            Next

            ' Each pair of annotations is compared once by ink box, so n annotations cost n(n −
            ' 1)/2 tests.
            For i = 0 To document.TextPaths.Count - 1
                If Not document.TextPaths(i).IsAnnotation Then Continue For
                For j = i + 1 To document.TextPaths.Count - 1
                    If document.TextPaths(j).IsAnnotation AndAlso
                            document.TextPaths(i).Bounds.IntersectsWith(document.TextPaths(j).Bounds) Then
                        document.Warnings.Add($"Надписи «{document.TextPaths(i).Text}» и " &
                          $"«{document.TextPaths(j).Text}» перекрываются.")
                    End If
                Next
            Next
        End Sub

        Private Shared Function ContainsPoint(
            frame As RectangleF, point As PaperPoint2) As Boolean
            ' Applies the same 0.02 mm tolerance as Contains to a single paper point.
            Return point.X >= frame.Left - 0.02 AndAlso
                   point.X <= frame.Right + 0.02 AndAlso
                   point.Y >= frame.Top - 0.02 AndAlso
                   point.Y <= frame.Bottom + 0.02
        End Function

        Private Shared Function Contains(outer As RectangleF, inner As RectangleF) As Boolean
            ' Допуск 0,02 мм поглощает погрешность округления координат листа.
            Return inner.Left >= outer.Left - 0.02! AndAlso
                   inner.Right <= outer.Right + 0.02! AndAlso
                   inner.Top >= outer.Top - 0.02! AndAlso
                   inner.Bottom <= outer.Bottom + 0.02!
        End Function

        Private Shared Function ProjectionName(kind As ProjectionKind) As String
            ' The isometric kind and any other unlisted kind share the last name.
            Select Case kind
                Case ProjectionKind.Front : Return "спереди"
                Case ProjectionKind.Top : Return "сверху"
                Case ProjectionKind.Left : Return "слева"
                Case Else : Return "аксонометрия"
            End Select
        End Function

        Friend Function SerializeSvg(
                                     document As SheetDocument,
                                     metadataLabel As String,
                                     Optional coordinateFormat As String = "0.###") As String
            If document Is Nothing Then Throw New ArgumentNullException(NameOf(document))
            If String.IsNullOrWhiteSpace(metadataLabel) Then
                Throw New ArgumentException("Описание SVG не задано.", NameOf(metadataLabel))
            End If
            ' Font resources are looked up for the document's style. Their family name and file
            ' hash go into the metadata, which ties the file to the exact font used for the
            ' outlines.
            Dim resources = GetFontResources(document.Style.FontKey)
            Dim builder As New StringBuilder()
            builder.AppendLine("<?xml version=""1.0"" encoding=""utf-8""?>")
            ' Width and height are given in mm, and the viewBox uses the same numbers, so one user
            ' unit is one millimetre.
            Dim svgWidth = SvgNumber(document.RenderSpec.PageFormat.WidthMm, coordinateFormat)
            Dim svgHeight = SvgNumber(document.RenderSpec.PageFormat.HeightMm, coordinateFormat)
            builder.Append("<svg xmlns=""http://www.w3.org/2000/svg"" width=""")
            builder.Append(svgWidth).Append("mm"" height=""").Append(svgHeight)
            builder.Append("mm"" viewBox=""0 0 ").Append(svgWidth).Append(" ")
            builder.Append(svgHeight).AppendLine(""">")
            builder.Append("  <metadata>").Append(EscapeXml(metadataLabel))
            builder.Append("; font-key: ").Append(EscapeXml(document.Style.FontKey))
            builder.Append("; family: ").Append(EscapeXml(resources.Family.Name))
            builder.Append("; sha256: ").Append(resources.Hash).AppendLine("</metadata>")
            builder.Append("  <rect x=""0"" y=""0"" width=""").Append(svgWidth).Append(""" height=""")
            builder.Append(svgHeight).AppendLine(""" fill=""white""/>")
            ' The group flips y by translating by the page height and then applying scale(1 −1).
            ' Paper coordinates with Y up are therefore written unchanged, matching the matrix
            ' used on screen.
            builder.Append("  <g transform=""translate(0 ").Append(svgHeight).AppendLine(") scale(1 -1)"" fill=""none"" stroke=""black"" stroke-linecap=""butt"" stroke-linejoin=""miter"">")

            ' Elements follow the screen order: curves, lines, polygons, text backgrounds, then
            ' glyphs. Later elements paint over earlier ones, so backgrounds mask the geometry
            ' under text. Nothing is suppressed in SVG output.
            For Each curve In document.Curves
                AppendSvgCurve(builder, curve)
            Next

            For Each line In document.Lines
                ' Each line becomes a two-point path. Numbers use coordinateFormat, which by
                ' default gives at most three decimals.
                builder.Append("    <path d=""M ").Append(SvgNumber(line.A.X, coordinateFormat)).Append(" ").Append(SvgNumber(line.A.Y, coordinateFormat))
                builder.Append(" L ").Append(SvgNumber(line.B.X, coordinateFormat)).Append(" ").Append(SvgNumber(line.B.Y, coordinateFormat))
                builder.Append(""" stroke-width=""").Append(SvgNumber(line.Thickness, coordinateFormat)).Append(""""c)
                If line.StrokeRgb.HasValue Then
                    ' X6 writes the colour as six hex digits: 3368601 becomes "336699".
                    builder.Append(" stroke=""#").Append(line.StrokeRgb.Value.ToString("X6", CultureInfo.InvariantCulture)).Append(""""c)
                End If
                ' Hidden lines use the style's dash and gap directly in millimetres, unlike the
                ' GDI+ pen, which needs them in pen widths.
                If line.IsHidden Then
                    builder.Append(" stroke-dasharray=").Append(""""c).Append(SvgNumber(document.Style.HiddenDashLengthMm, coordinateFormat))
                    builder.Append(" ").Append(SvgNumber(document.Style.HiddenGapLengthMm, coordinateFormat))
                    builder.Append(""""c)
                End If
                builder.AppendLine("/>")
            Next

            For Each polygon In document.Polygons
                builder.Append("    <path d=""")

                ' Each polygon is written as a closed M/L path, filled black with no stroke.
                For i = 0 To polygon.Points.Length - 1
                    builder.Append(If(i = 0, "M ", " L "))
                    builder.Append(SvgNumber(polygon.Points(i).X, coordinateFormat)).Append(" ")
                    builder.Append(SvgNumber(polygon.Points(i).Y, coordinateFormat))
                Next

                builder.AppendLine(" Z"" fill=""black"" stroke=""none""/>")
            Next

            ' Backgrounds come in their own pass before all glyphs, so no background hides another
            ' text's outline.
            For Each glyph In document.TextPaths
                If glyph.HasPaperBackground Then
                    Dim bounds = glyph.PaperBackgroundBounds
                    builder.Append("    <path d=""M ").Append(SvgNumber(bounds.Left, coordinateFormat))
                    builder.Append(" ").Append(SvgNumber(bounds.Top, coordinateFormat))
                    builder.Append(" L ").Append(SvgNumber(bounds.Right, coordinateFormat))
                    builder.Append(" ").Append(SvgNumber(bounds.Top, coordinateFormat))
                    builder.Append(" L ").Append(SvgNumber(bounds.Right, coordinateFormat))
                    builder.Append(" ").Append(SvgNumber(bounds.Bottom, coordinateFormat))
                    builder.Append(" L ").Append(SvgNumber(bounds.Left, coordinateFormat))
                    builder.Append(" ").Append(SvgNumber(bounds.Bottom, coordinateFormat))
                    builder.AppendLine(" Z"" fill=""white"" stroke=""none""/>")
                End If
            Next

            For Each glyph In document.TextPaths
                builder.Append("    <path d=""").Append(ToSvgPathData(glyph.Path, coordinateFormat))
                builder.AppendLine(""" fill=""black"" stroke=""none""/>")
            Next

            builder.AppendLine("  </g>")

            ' Layout warnings, if there are any, are appended after the drawing as a second
            ' metadata element, joined with " | ".
            If document.Warnings.Count > 0 Then
                builder.Append("  <metadata>Layout warnings: ").Append(
           EscapeXml(String.Join(" | ", document.Warnings))).AppendLine("</metadata>")
            End If

            builder.AppendLine("</svg>")
            Return builder.ToString()
        End Function

        Private Shared Sub AppendSvgCurve(
            builder As StringBuilder,
            curveValue As SheetCurve)

            ' The curve's ellipse is decomposed into radii, major-axis direction and orientation.
            ' rotation is the major-axis angle in degrees, so a major unit of (0, 1) gives 90.
            Dim decomposition = SheetCurveOutputGeometry.DecomposeEllipse(curveValue)
            Dim spans = SheetCurveOutputGeometry.PaintedSpans(curveValue)
            Dim rotation = Math.Atan2(
       decomposition.MajorUnit.Y, decomposition.MajorUnit.X) * 180.0R / Math.PI
            builder.Append("    <path d=""")
            ' Each painted span starts with its own M, so the gaps between spans stay unpainted.
            For Each span In spans
                Dim start = span.Evaluate(span.StartAngleRadians)
                builder.Append("M ").Append(SvgCurveNumber(start.X)).Append(" ")
                builder.Append(SvgCurveNumber(start.Y)).Append(" ")
                ' A span is split into arcs of at most a quarter turn: a 200° sweep becomes
                ' ceil(200 / 90) = 3 arcs of about 66.7° each.
                Dim segments =
            CInt(Math.Ceiling(Math.Abs(span.SweepAngleRadians) / (Math.PI / 2.0R)))
                Dim arcSweep = span.SweepAngleRadians / segments
                For i = 1 To segments
                    ' End points are evaluated on the curve at each step. For a full span, the
                    ' last arc ends on the exact start point rather than a re-evaluated one.
                    Dim target =
                                If(span.IsFull AndAlso i = segments, start,
                                   span.Evaluate(span.StartAngleRadians +
                                                 span.SweepAngleRadians * i / segments))
                    AppendSvgArc(builder, decomposition, rotation, arcSweep, target)
                Next
                ' Z замыкает только полный контур: последняя дуга полного
                ' контура заканчивается точно в его начальной точке.
                If span.IsFull Then builder.Append("Z ")
            Next
            ' The stroke width and colour follow the path data. Without StrokeRgb, the group's
            ' black stroke applies.
            builder.Append(""" stroke-width=""").Append(SvgCurveNumber(curveValue.Thickness)).Append(""""c)

            If curveValue.StrokeRgb.HasValue Then
                builder.Append(" stroke=""#")
                builder.Append(curveValue.StrokeRgb.Value.ToString(
                   "X6", CultureInfo.InvariantCulture)).Append(""""c)
            End If
            builder.AppendLine("/>")

        End Sub

        Private Shared Sub AppendSvgArc(builder As StringBuilder, decomposition As SheetEllipseDecomposition, rotationDegrees As Double, sourceSweep As Double, finishPoint As PaperPoint2)
            ' The sweep is multiplied by the decomposition's orientation sign before the flags are
            ' derived from it.
            Dim sweep = decomposition.OrientationSign * sourceSweep
            ' Arcs from AppendSvgCurve are at most a quarter turn, so the large-arc flag comes out
            ' 0 for them. The sweep flag is 1 for a positive sweep and 0 otherwise.
            Dim large = If(Math.Abs(sweep) > Math.PI, 1, 0)
            Dim clockwise = If(sweep > 0.0R, 1, 0)

            ' Radii, rotation and end point use G17, so the arc is written at full double
            ' precision.
            builder.Append("A ").Append(SvgCurveNumber(decomposition.MajorRadius)).Append(" ")
            builder.Append(SvgCurveNumber(decomposition.MinorRadius)).Append(" ")
            builder.Append(SvgCurveNumber(rotationDegrees)).Append(" ")
            builder.Append(large.ToString(CultureInfo.InvariantCulture)).Append(" ")
            builder.Append(clockwise.ToString(CultureInfo.InvariantCulture)).Append(" ")
            builder.Append(SvgCurveNumber(finishPoint.X)).Append(" ")
            builder.Append(SvgCurveNumber(finishPoint.Y)).Append(" ")

        End Sub

        ''' <summary>
        ''' Координаты, радиусы и повороты SVG аналитической кривой
        ''' сериализуются в формате G17 без округления «0.###»: округление
        ''' исказило бы аналитически проверенный контур. Признаки большой
        ''' дуги и направления (0 или 1) не относятся к этому правилу.
        ''' </summary>
        Private Shared Function SvgCurveNumber(value As Double) As String
            ' G17 round-trips, so parsing the text gives back the identical double: 0.1 is written
            ' as 0.10000000000000001.
            Return value.ToString("G17", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Both width checks in PrepareCurveInk raise the same InvalidDataException through this
        ''' factory.
        ''' </summary>
        Private Shared Function InvalidCurveOutputWidth() _
            As InvalidDataException
            Return New InvalidDataException(
            "Толщина аналитической кривой не представима " &
            "положительным конечным числом Single.")
        End Function

        Private Shared Function ToSvgPathData(path As GraphicsPath, Optional coordinateFormat As String = "0.###") As String
            ' Walks the GDI+ path point by point. The low 7 bits of each type give the kind: 0
            ' starts a figure (M), 1 is a line (L), and 3 begins a cubic Bézier whose three points
            ' are written together (C). Bit 128 closes the figure.
            Dim data = path.PathData
            Dim builder As New StringBuilder()

            For index = 0 To data.Points.Length - 1
                Dim pointType = CByte(data.Types(index) And 127)
                Dim closeFigure = (data.Types(index) And 128) <> 0

                If pointType = 0 Then
                    builder.Append("M ").Append(SvgNumber(data.Points(index).X, coordinateFormat)).Append(" ").
                    Append(SvgNumber(data.Points(index).Y, coordinateFormat)).Append(" ")
                ElseIf pointType = 1 Then
                    builder.Append("L ").Append(SvgNumber(data.Points(index).X, coordinateFormat)).Append(" ").
                    Append(SvgNumber(data.Points(index).Y, coordinateFormat)).Append(" ")
                ElseIf pointType = 3 AndAlso index + 2 < data.Points.Length Then
                    ' A Bézier uses the next two points as well. Its close flag is read from the
                    ' third point, and the loop index then skips past both.
                    builder.Append("C ").
                        Append(SvgNumber(data.Points(index).X, coordinateFormat)).Append(" ").
                        Append(SvgNumber(data.Points(index).Y, coordinateFormat)).Append(" ").
                        Append(SvgNumber(data.Points(index + 1).X, coordinateFormat)).Append(" ").
                        Append(SvgNumber(data.Points(index + 1).Y, coordinateFormat)).Append(" ").
                        Append(SvgNumber(data.Points(index + 2).X, coordinateFormat)).Append(" ").
                        Append(SvgNumber(data.Points(index + 2).Y, coordinateFormat)).Append(" ")
                    closeFigure = (data.Types(index + 2) And 128) <> 0
                    index += 2
                End If

                If closeFigure Then builder.Append("Z ")
            Next

            ' Trim drops the trailing space, and an empty path gives an empty d attribute.
            Return builder.ToString().Trim()
        End Function

        Private Shared Function Number(value As Double) As String
            Return value.ToString("0.###", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' The invariant culture keeps "." as the decimal separator whatever the system locale, as
        ''' SVG numbers require.
        ''' </summary>
        Private Shared Function SvgNumber(value As Double, format As String) As String
            Return value.ToString(format, CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' The ampersand is replaced first, so the entities added for &lt; and &gt; are not escaped
        ''' a second time.
        ''' </summary>
        Private Shared Function EscapeXml(value As String) As String
            Return value.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;")
        End Function

        Private Function GetFontResources(fontKey As String) As FontResources
            Dim resources As FontResources = Nothing

            ' Each font key is loaded once and then served from the cache, so each font file is
            ' read and hashed once per renderer.
            If _fontCache.TryGetValue(fontKey, resources) Then Return resources

            Dim fileName As String

            ' Only the two known keys are accepted, each mapped to a file name in the system Fonts
            ' folder. Any other key throws ArgumentException before the file system is touched.
            Select Case fontKey
                Case "gost-common-italic" : fileName = "GOST Common Italic.ttf"
                Case "gost-common" : fileName = "GOST Common.ttf"
                Case Else : Throw New ArgumentException("Неизвестный ключ шрифта: " & fontKey, NameOf(fontKey))
            End Select

            Dim fontPath = Path.Combine(
         Environment.GetFolderPath(Environment.SpecialFolder.Fonts),
         fileName)
            ' If loading fails, the FontResources constructor throws before anything is cached, so
            ' the next call tries again.
            resources = New FontResources(fontPath)
            _fontCache.Add(fontKey, resources)
            Return resources
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Marks the renderer as disposed, releases every cached font and empties the cache.
            disposedValue = True
            For Each resources As FontResources In _fontCache.Values
                resources.Dispose()
            Next
            _fontCache.Clear()
        End Sub

        ''' <summary>
        ''' Holds a pre-rendered bitmap of a sheet's geometry together with the inputs it was
        ''' rendered with. It owns the bitmap and frees it on Dispose.
        ''' </summary>
        Friend NotInheritable Class DragBaseCache
            Implements IDisposable

            Private ReadOnly bitmapValue As Bitmap
            Private ReadOnly documentValue As SheetDocument
            ''' <summary>
            ''' The target, paper flag, canvas size and background are compared exactly, so any
            ''' resize or change in them gives a mismatch.
            ''' </summary>
            Private ReadOnly targetValue As RectangleF
            Private ReadOnly drawPaperValue As Boolean
            Private ReadOnly canvasSizeValue As Size
            ''' <summary>
            ''' The background is kept as an ARGB integer, so colours compare by value rather than
            ''' by Color identity or name.
            ''' </summary>
            Private ReadOnly backgroundArgbValue As Integer
            ''' <summary>
            ''' A private copy of the suppressed ids, so later changes to the caller's collection do
            ''' not affect matching.
            ''' </summary>
            Private ReadOnly suppressedRendererIdsValue As HashSet(Of String)
            Private disposedValue As Boolean

            Friend Sub New(
                bitmap As Bitmap,
                document As SheetDocument,
                target As RectangleF,
                drawPaper As Boolean,
                canvasSize As Size,
                backgroundColor As Color,
                suppressedRendererIds As IEnumerable(Of String))
                bitmapValue = bitmap
                documentValue = document
                targetValue = target
                drawPaperValue = drawPaper
                canvasSizeValue = canvasSize
                backgroundArgbValue = backgroundColor.ToArgb()
                ' A Nothing collection is stored as an empty set.
                suppressedRendererIdsValue = New HashSet(Of String)(
                If(suppressedRendererIds, Enumerable.Empty(Of String)()), StringComparer.Ordinal)
            End Sub

            Friend ReadOnly Property IsDisposed As Boolean
                Get
                    Return disposedValue
                End Get
            End Property

            ''' <summary>
            ''' Full match for reusing the cache: everything MatchesForDraw checks, plus canvas size
            ''' and background colour.
            ''' </summary>
            Friend Function Matches(
                document As SheetDocument,
                target As RectangleF,
                drawPaper As Boolean,
                canvasSize As Size,
                backgroundColor As Color,
                suppressedRendererIds As IEnumerable(Of String)) As Boolean
                Return MatchesForDraw(
                    document, target, drawPaper, suppressedRendererIds) _
                    AndAlso canvasSizeValue = canvasSize _
                    AndAlso backgroundArgbValue = backgroundColor.ToArgb()
            End Function

            Friend Function MatchesForDraw(
                document As SheetDocument,
                target As RectangleF,
                drawPaper As Boolean,
                suppressedRendererIds As IEnumerable(Of String)) As Boolean
                ' The document is compared by reference, so a rebuilt or cloned document does not
                ' match even when its content is equal.
                If disposedValue OrElse
                    Not Object.ReferenceEquals(documentValue, document) OrElse
                    targetValue <> target OrElse
                    drawPaperValue <> drawPaper Then
                    Return False
                End If
                ' Checks set equality without building a set: every given id must be cached, and
                ' the count must equal the cached count. Nothing counts as an empty set, and
                ' duplicates in the argument raise the count and cause a mismatch.
                Dim count = 0
                If suppressedRendererIds IsNot Nothing Then
                    For Each rendererId In suppressedRendererIds
                        count += 1
                        If Not suppressedRendererIdsValue.Contains(rendererId) _
                                Then Return False
                    Next
                End If
                Return count = suppressedRendererIdsValue.Count
            End Function

            Friend Sub Draw(graphics As Graphics)
                If graphics Is Nothing Then Throw New ArgumentNullException(NameOf(graphics))
                If disposedValue Then Throw New ObjectDisposedException(NameOf(DragBaseCache))
                graphics.DrawImageUnscaled(bitmapValue, 0, 0)
            End Sub

            Public Sub Dispose() Implements IDisposable.Dispose
                ' Further Dispose calls do nothing after the first.
                If disposedValue Then Return
                disposedValue = True
                bitmapValue.Dispose()
            End Sub
        End Class

        ''' <summary>
        ''' Удерживает частную коллекцию шрифтов GDI+ и фиксирует хеш файла
        ''' шрифта для метаданных SVG.
        ''' </summary>
        Private NotInheritable Class FontResources
            Implements IDisposable

            Public ReadOnly Path As String
            Public ReadOnly Fonts As PrivateFontCollection
            Public ReadOnly Family As FontFamily
            Public ReadOnly RawCapHeight As Single
            Public ReadOnly Hash As String

            Public Sub New(fontPath As String)
                ' A missing file throws FileNotFoundException with the path, before any GDI+
                ' object is created.
                If Not File.Exists(fontPath) _
                        Then Throw New FileNotFoundException(
                                "Не найден обязательный шрифт ГОСТ: " & fontPath &
                                ". Установите шрифт и повторите операцию.", fontPath)
                Me.Path = fontPath
                Fonts = New PrivateFontCollection()
                Fonts.AddFontFile(fontPath)
                ' A file that loads but yields no font family is rejected. Otherwise the first
                ' family is used.
                If Fonts.Families.Length = 0 _
                    Then Throw New InvalidOperationException(
                            "Не удалось загрузить обязательный шрифт ГОСТ.")
                Family = Fonts.Families(0)
                ' The cap height is the ink height of "H" at the raw em size 100. CreateTextPath
                ' scales by capHeight / RawCapHeight, so if "H" measures 70 units, a 3.5 mm cap
                ' height uses a scale of 0.05.
                Using measureRaw = RawTextPath("H")
                    RawCapHeight = measureRaw.GetBounds().Height
                End Using
                ' A zero height would make the scale infinite, so such a font is rejected.
                If RawCapHeight <= 0.0F Then
                    Throw New InvalidOperationException(
       "Не удалось определить высоту прописной буквы " &
       "шрифта ГОСТ.")
                End If
                ' SHA-256 of the font file, written as 64 lowercase hex digits without dashes, for
                ' the SVG metadata.
                Using stream = File.OpenRead(fontPath)
                    Using sha As SHA256 = SHA256.Create()
                        Hash = BitConverter.ToString(sha.ComputeHash(stream)).
                Replace("-", "").ToLowerInvariant()
                    End Using
                End Using
            End Sub

            ''' <summary>
            ''' Builds an unscaled outline at em size 100 from PointF.Empty, with typographic format
            ''' and no clipping. The caller owns the returned path.
            ''' </summary>
            Public Function RawTextPath(text As String) As GraphicsPath

                Dim textPath As New GraphicsPath()

                Using format As StringFormat =
             CType(StringFormat.GenericTypographic.Clone(), StringFormat)
                    format.FormatFlags = format.FormatFlags Or
                                        StringFormatFlags.NoClip
                    textPath.AddString(
                text, Family, 0, 100.0F, PointF.Empty, format)
                End Using
                Return textPath
            End Function

            ''' <summary>
            ''' The family is disposed before the collection that holds it.
            ''' </summary>
            Public Sub Dispose() Implements IDisposable.Dispose
                Family.Dispose()
                Fonts.Dispose()
            End Sub

        End Class

        ''' <summary>
        ''' Curve paths and pen widths for one document, index-aligned with document.Curves. Dispose
        ''' frees every path and empties both lists.
        ''' </summary>
        Private NotInheritable Class PreparedCurveInk
            Implements IDisposable

            Friend ReadOnly Paths As List(Of GraphicsPath)
            Friend ReadOnly Widths As List(Of Single)

            Friend Sub New(capacity As Integer)
                Paths = New List(Of GraphicsPath)(capacity)
                Widths = New List(Of Single)(capacity)
            End Sub

            Public Sub Dispose() Implements IDisposable.Dispose
                For Each path In Paths
                    path.Dispose()
                Next
                Paths.Clear()
                Widths.Clear()
            End Sub
        End Class
    End Class
End Namespace
