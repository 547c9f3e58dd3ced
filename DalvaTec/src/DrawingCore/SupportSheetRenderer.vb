' Builds a bridge-support drawing sheet in millimetre paper coordinates from a captured model and
' its drawing settings. It then draws, exports to SVG or prints that sheet, but exports and prints
' only while the sheet still matches the study it came from. BuildCore is the single assembly
' path: it adds the frame, the front view from a cached hidden-line projection, the hatched
' section, the dimensions and the captions, then records layout warnings and a SHA-256 fingerprint
' of every primitive. CreateFittedViews runs BuildCore repeatedly on temporary studies to choose
' standard scales and centre both views in fixed paper zones. Export and printing recheck
' freshness, capture identity, settings and the fingerprint through CanPublishResult, and every
' public member refuses to run after Dispose.
#Region "Imports"
Imports System.Collections.ObjectModel
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports System.Xml
Imports System.Drawing.Drawing2D
Imports System.Drawing.Printing
Imports System.Security.Cryptography
#End Region

Namespace DrawingCore
''' <summary>
''' Строит лист чертежа опоры моста в системе векторных бумажных координат.
''' </summary>
Public NotInheritable Class SupportSheetRenderer
    Implements IDisposable

    ''' <summary>
    ''' Upper bound on the number of hatch lines per call. CreateHatchSegments throws instead of
    ''' returning a truncated hatch when the range of line indices is larger than this.
    ''' </summary>
    Private Const MaximumHatchLines As Integer = 100000
    ''' <summary>
    ''' Running total of edge crossings over all hatch lines of one call. Going past it throws, so a
    ''' very small spacing on a large contour cannot grow the intersection lists without limit.
    ''' </summary>
    Private Const MaximumHatchIntersections As Integer = 2000000
    ''' <summary>
    ''' Shared tolerance in paper millimetres. NormalizeLoop merges points closer than this, the
    ''' hatch line index range is widened by it at both ends, and hatch segments no longer than it
    ''' are dropped.
    ''' </summary>
    Private Const CoordinateTolerance As Double = 0.0000001R
    ''' <summary>
    ''' Drawing frame in paper millimetres (left 20, top 5, right 415, bottom 292). Content lines,
    ''' arrows, texts and view boxes are checked against it with a 0.02 mm allowance.
    ''' </summary>
    Private Shared ReadOnly FrameBounds As RectangleF = RectangleF.FromLTRB(20.0F, 5.0F, 415.0F, 292.0F)
    ''' <summary>
    ''' Title-block rectangle in the same coordinates. Any content glyph, view box or inflated
    ''' content box that intersects it produces a warning.
    ''' </summary>
    Private Shared ReadOnly TitleBounds As RectangleF = RectangleF.FromLTRB(230.0F, 5.0F, 415.0F, 60.0F)

    ''' <summary>
    ''' Supplies the frame, title block, text, screen drawing, SVG serialisation and print document.
    ''' It is disposed together with this renderer.
    ''' </summary>
    Private ReadOnly paperRenderer As New CubeSheetRenderer()
    ''' <summary>
    ''' Capture whose front projection is held in cachedHiddenLineOutcome. It is compared by
    ''' reference, so a different capture object is projected again even if its content is equal.
    ''' </summary>
    Private hiddenLineCapture As SourceCapture
    ''' <summary>
    ''' Last projection outcome, including a failed one. BuildCore, AddFront and GetFrontSegments
    ''' reuse it while the capture object stays the same.
    ''' </summary>
    Private cachedHiddenLineOutcome As HiddenLineOutcome
    Private disposedValue As Boolean

    ''' <summary>
    ''' Создаёт лист и его неизменяемое проекционное состояние.
    ''' </summary>
    Public Function Build(ByVal study As SupportDrawingStudySession) As SupportSheetBuildResult
        ThrowIfDisposed()

        If study Is Nothing Then
            Throw New ArgumentNullException(NameOf(study))
        End If

        ' The layout collected during building is only needed by fitting and validation, so this
        ' public entry point discards it.
        Dim layout As SupportLayoutData = Nothing
        Return BuildCore(study, layout)
    End Function

    Private Function BuildCore(
        ByVal study As SupportDrawingStudySession,
        ByRef layout As SupportLayoutData) As SupportSheetBuildResult

        ' Capture and settings are read once here and both are stored in the result, so later
        ' publication checks compare against exactly what was drawn.
        Dim capture As SourceCapture = study.Document.LastKnownCapture
        Dim settings As SupportDrawingSettings = study.CaptureSettings()
        Dim document As New SheetDocument(settings.Style, settings.TitleFields)
        ' Each Add step appends primitives to document and records the same lines, polygons and
        ' glyphs, plus bounding boxes, in layout. The order matters: AddCaptions places captions
        ' from the bounds gathered by AddFront, AddSection and AddDimensions.
        layout = New SupportLayoutData()

        Try
            paperRenderer.AddFrame(document)
            AddFront(document, layout, capture, settings)
            AddSection(document, layout, capture, settings)
            AddDimensions(document, layout, study, capture, settings)
            AddCaptions(document, layout, settings)

            ' An empty or blank drawing name in the title fields falls back to a fixed title, so
            ' the title block always has text.
            Dim drawingName As String = settings.TitleFields.DrawingName
            If String.IsNullOrWhiteSpace(drawingName) Then
                drawingName = "Чертёж опоры"
            End If

            ' The scale in the title block comes from the front view only. The section's scale
            ' appears in its own caption.
            paperRenderer.AddTitleBlock(
                document,
                drawingName,
                "1:" + SupportSheetRenderer.ScaleLabel(settings.FrontView.ScaleDenominator),
                True,
                Nothing,
                1,
                1,
                "A3")
            ' Runs after the title block is added, so title texts are also checked against their
            ' cells. It only appends warnings; it never removes primitives.
            ValidateSupportDocument(document, layout)

            Dim structurallyValid As Boolean = DocumentIsStructurallyValid(document)

            ' Taken after validation, so the warnings are part of the hash. CanPublishResult
            ' recomputes the hash from the same document and compares the two.
            Dim fingerprint As String = PrimitiveFingerprint(document)

            ' The validity passed here joins the document's own flag with the structural check at
            ' build time. The front projection's quality notes travel with the result; they come
            ' from the cache, so no second projection runs.
            Return New SupportSheetBuildResult(
                Me,
                document,
                capture,
                settings,
                document.IsValid AndAlso structurallyValid,
                fingerprint,
                HiddenLines(capture).QualityNotes)
        Catch
            ' On any failure the half-built document is disposed before the exception is rethrown.
            ' On success the returned result takes it over.
            document.Dispose()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Рисует готовые бумажные примитивы без проведения модельных алгоритмов.
    ''' </summary>
    Public Sub Draw(
        ByVal graphics As Graphics,
        ByVal result As SupportSheetBuildResult,
        ByVal target As RectangleF,
        ByVal drawPaper As Boolean,
        ByVal Optional zoomMultiplier As Single = 1.0F,
        ByVal Optional panX As Single = 0.0F,
        ByVal Optional panY As Single = 0.0F)

        ' Unlike ExportSvg and printing, Draw does not require the result to be publishable. The
        ' result only has to be built by this instance and not disposed.
        ThrowIfDisposed()
        ValidateOwnedResult(result)
        paperRenderer.Draw(
            graphics,
            result.Document,
            target,
            drawPaper,
            zoomMultiplier,
            panX,
            panY)
    End Sub

    Public Sub ExportSvg(
        ByVal path As String,
        ByVal study As SupportDrawingStudySession,
        ByVal result As SupportSheetBuildResult)

        ThrowIfDisposed()
        ValidateOwnedResult(result)

        ' First publication gate, checked before anything touches the file system.
        If Not result.CanPublish(study) Then
            Throw New InvalidOperationException(
                "Экспорт SVG отменён: лист устарел, изменён или содержит ошибки.")
        End If

        If String.IsNullOrWhiteSpace(path) Then
            Throw New ArgumentException("Не указан путь SVG.", NameOf(path))
        End If

        ' GetFullPath resolves a relative path against the process's current directory, so the
        ' directory check and the temporary file use the final location.
        Dim fullPath As String = IO.Path.GetFullPath(path)
        Dim directoryPath As String = IO.Path.GetDirectoryName(fullPath)

        If String.IsNullOrEmpty(directoryPath) OrElse Not Directory.Exists(directoryPath) Then
            Throw New DirectoryNotFoundException("Каталог для SVG не найден.")
        End If

        ' The temporary file lives in the target's own directory under the target name plus a
        ' random GUID, for example "plan.svg" becomes "plan.svg.<32 hex digits>.tmp". This keeps
        ' the later Replace or Move inside one directory.
        Dim temporaryPath As String = IO.Path.Combine(
            directoryPath,
            IO.Path.GetFileName(fullPath) + "." + Guid.NewGuid().ToString("N") + ".tmp")

        Try
            ' The title text and number format are passed unchanged to the paper renderer, which
            ' produces the whole SVG text in memory before any file is opened.
            Dim svgText As String = paperRenderer.SerializeSvg(
                result.Document,
                "MIROBEX support drawing",
                "0.######")

            ' CreateNew makes the open fail rather than overwrite if a file with that name already
            ' exists. FileShare.None keeps other handles off the file while it is written.
            Using stream As New FileStream(
                temporaryPath,
                FileMode.CreateNew,
                FileAccess.Write,
                FileShare.None)

                ' UTF8Encoding(False) writes no byte-order mark.
                Using writer As New StreamWriter(stream, New System.Text.UTF8Encoding(False))
                    writer.Write(svgText)
                    writer.Flush()
                    ' Flush(True) also asks the operating system to flush its buffers to disk
                    ' before the file is parsed and renamed.
                    stream.Flush(True)
                End Using
            End Using

            ' Parses the written file back, so a malformed or incomplete SVG throws before it can
            ' take the place of the target.
            ValidateSvg(temporaryPath, result.Document)

            ' Second publication gate. If the study changed while the file was being written, the
            ' throw leaves the target untouched and the Finally block removes the temporary file.
            If Not result.CanPublish(study) Then
                Throw New InvalidOperationException(
                    "Экспорт SVG отменён: чертёж изменился во время записи.")
            End If

            ' File.Replace swaps the existing target for the new file; passing Nothing as the
            ' backup name means no backup copy is kept. File.Move is used when there is no target
            ' yet.
            If File.Exists(fullPath) Then
                File.Replace(temporaryPath, fullPath, Nothing)
            Else
                File.Move(temporaryPath, fullPath)
            End If
        Finally
            ' After a successful Replace or Move the temporary file no longer exists, so this
            ' delete only acts on failure paths.
            If File.Exists(temporaryPath) Then
                File.Delete(temporaryPath)
            End If
        End Try
    End Sub

    Public Function CreateOneToOnePrintDocument(
        ByVal result As SupportSheetBuildResult,
        ByVal study As SupportDrawingStudySession,
        ByVal printerSettings As PrinterSettings,
        ByVal Optional additionalGuard As Func(Of Boolean) = Nothing) As PrintDocument

        ThrowIfDisposed()
        ValidateOwnedResult(result)

        ' Printing is refused immediately if the sheet is already stale or invalid.
        If Not result.CanPublish(study) Then
            Throw New InvalidOperationException(
                "Печать отменена: лист устарел, изменён или содержит ошибки.")
        End If

        ' The delegate captures result and study and evaluates CanPublish each time it is called.
        ' With AndAlso, additionalGuard is only called when CanPublish is True.
        Dim guard As Func(Of Boolean) = Function() result.CanPublish(study) AndAlso
            (additionalGuard Is Nothing OrElse additionalGuard())

        Return paperRenderer.CreateOneToOnePrintDocument(
            result.Document,
            printerSettings,
            guard)
    End Function

    Friend Function CanPublishResult(
        ByVal result As SupportSheetBuildResult,
        ByVal study As SupportDrawingStudySession,
        ByVal expectedFingerprint As String,
        ByVal initiallyValid As Boolean) As Boolean

        ' Cheap disqualifiers come first: a disposed renderer, a missing or disposed result, a
        ' missing study, or a result that was not valid when built.
        If disposedValue OrElse result Is Nothing OrElse
           result.IsDisposed OrElse study Is Nothing OrElse
           Not initiallyValid Then
            Return False
        End If

        ' Публикация допускается только согласованному текущему листу.
        If study.Freshness <> AssociationFreshness.Current OrElse
           Not ReferenceEquals(study.Document.LastKnownCapture, result.SourceCapture) OrElse
           Not result.Settings.SemanticallyEquals(study.CaptureSettings()) OrElse
           Not result.Document.IsValid OrElse
           Not DocumentIsStructurallyValid(result.Document) Then
            Return False
        End If

        ' The fingerprint is recomputed from the current primitives and compared ordinally. Any
        ' change since build to a line, polygon, curve, glyph path, warning or view box makes it
        ' differ; an exception while hashing also counts as not publishable.
        Try
            Return String.Equals(
                expectedFingerprint,
                PrimitiveFingerprint(result.Document),
                StringComparison.Ordinal)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Преобразует метры модели в мм бумаги с осью Z вверх.
    ''' </summary>
    Friend Shared Function ToSheetPoint(
        ByVal xMetres As Double,
        ByVal zMetres As Double,
        ByVal view As SupportViewDefinition,
        ByVal Optional offset As PaperPoint2 = Nothing) As PaperPoint2

        ' Scales metres to millimetres by 1000 / ScaleDenominator and places the result relative
        ' to PaperOrigin, where 297 is the height of the landscape A3 sheet. Example: origin (100,
        ' 150), denominator 100, x = 2 m, z = 3 m gives X = 100 + 20 = 120 and Y = 297 − 150 + 30
        ' = 177. Offset X is added and offset Y is subtracted.
        If view Is Nothing Then
            Throw New ArgumentNullException(NameOf(view))
        End If

        ContractValidation.Finite(xMetres, NameOf(xMetres))
        ContractValidation.Finite(zMetres, NameOf(zMetres))

        Dim offsetX As Double = If(offset Is Nothing, 0.0R, offset.X)
        Dim offsetY As Double = If(offset Is Nothing, 0.0R, offset.Y)

        Return New PaperPoint2(
            view.PaperOrigin.X + xMetres * 1000.0R / view.ScaleDenominator + offsetX,
            297.0R - view.PaperOrigin.Y + zMetres * 1000.0R / view.ScaleDenominator - offsetY)
    End Function

    ''' <summary>
    ''' Создаёт отдельные отрезки штриховки замкнутых контуров заданной толщины.
    ''' </summary>
    Friend Shared Function CreateHatchSegments(
        ByVal loops As IEnumerable(Of PaperPoint2()),
        ByVal hatch As SupportHatchSettings,
        ByVal lineWidthMm As Double) As IReadOnlyList(Of SheetLine)

        ' A null loop list, null hatch settings or a non-finite or non-positive line width throw
        ' even when hatching is disabled.
        If loops Is Nothing Then
            Throw New ArgumentNullException(NameOf(loops))
        End If

        If hatch Is Nothing Then
            Throw New ArgumentNullException(NameOf(hatch))
        End If

        ContractValidation.Finite(lineWidthMm, NameOf(lineWidthMm))

        If lineWidthMm <= 0.0R Then
            Throw New ArgumentOutOfRangeException(NameOf(lineWidthMm))
        End If

        Dim normalizedLoops As New List(Of PaperPoint2())()

        ' Нормализация удаляет повторяющиеся точки и дубликат замыкания, но не заменяет
        ' промежуточные точки упрощением.
        For Each [loop] As PaperPoint2() In loops
            If [loop] Is Nothing Then
                Throw New ArgumentException(
                    "Контур штриховки не задан.",
                    NameOf(loops))
            End If

            ' A loop left with fewer than three distinct points after normalisation encloses no
            ' area and is skipped without error.
            Dim normalized As PaperPoint2() = NormalizeLoop([loop])

            If normalized.Length >= 3 Then
                normalizedLoops.Add(normalized)
            End If
        Next

        ' Hatching that is disabled, or has no usable loop, yields an empty read-only list rather
        ' than Nothing.
        If Not hatch.Enabled OrElse normalizedLoops.Count = 0 Then
            Return New ReadOnlyCollection(Of SheetLine)(New List(Of SheetLine)())
        End If

        ' Hatch lines run along (cos, sin), and (−sin, cos) is the unit normal across them. u is
        ' each point's projection on that normal, and hatch line k is the line u = k·spacing. At
        ' 0° the normal is (0, 1), so u equals paper Y and the lines are horizontal.
        Dim angleRadians As Double = hatch.AngleDegrees * Math.PI / 180.0R
        Dim cosine As Double = Math.Cos(angleRadians)
        Dim sine As Double = Math.Sin(angleRadians)
        Dim tangentX As Double = -sine
        Dim tangentZ As Double = cosine

        Dim minimumU As Double = Double.PositiveInfinity
        Dim maximumU As Double = Double.NegativeInfinity

        For Each [loop] As PaperPoint2() In normalizedLoops
            For index As Integer = 0 To [loop].Length - 1
                Dim projectionU As Double = (
                    [loop](index).X * tangentX +
                    [loop](index).Y * tangentZ)

                minimumU = Math.Min(minimumU, projectionU)
                maximumU = Math.Max(maximumU, projectionU)
            Next
        Next

        ' Index range of hatch lines that meet the loops' u range. Example: spacing 2 and u from 1
        ' to 7 gives first = ceil(0.9999999/2) = 1 and last = floor(7.0000001/2) = 3, so lines at
        ' u = 2, 4, 6. The tolerance keeps a line lying exactly on the boundary inside the range.
        Dim firstLine As Long = CType(Math.Ceiling((minimumU - CoordinateTolerance) / hatch.SpacingMm), Long)
        Dim lastLine As Long = CType(Math.Floor((maximumU + CoordinateTolerance) / hatch.SpacingMm), Long)

        If lastLine < firstLine Then
            Return New ReadOnlyCollection(Of SheetLine)(New List(Of SheetLine)())
        End If

        ' The count is checked before any segment is built, so an oversized request costs no
        ' allocation.
        If lastLine - firstLine + 1L > MaximumHatchLines Then
            Throw New InvalidOperationException(
                "Штриховка требует больше " +
                MaximumHatchLines.ToString(CultureInfo.InvariantCulture) +
                " линий; результат не усечён.")
        End If

        Dim intersectionCount As Long = 0L
        Dim segments As New List(Of SheetLine)()

        For lineIndex As Long = firstLine To lastLine
            ' u value of this hatch line; every edge of every loop is tested against it.
            Dim parameter As Double = lineIndex * hatch.SpacingMm
            Dim intersections As New List(Of Double)()

            For Each [loop] As PaperPoint2() In normalizedLoops
                For pointIndex As Integer = 0 To [loop].Length - 1
                    Dim first As PaperPoint2 = [loop](pointIndex)
                    Dim second As PaperPoint2 = [loop](
                        (pointIndex + 1) Mod [loop].Length)
                    Dim firstU As Double =
                        first.X * tangentX +
                        first.Y * tangentZ
                    Dim secondU As Double =
                        second.X * tangentX +
                        second.Y * tangentZ

                    ' Half-open crossing rule: an edge counts when one end is at or below the line
                    ' and the other is strictly above it. A vertex lying on the line is counted
                    ' once by its two edges, an edge lying along the line is not counted, and a
                    ' touching peak gives zero or two crossings, so closed loops stay even.
                    If (firstU <= parameter AndAlso secondU > parameter) OrElse
                       (secondU <= parameter AndAlso firstU > parameter) Then

                        ' The rule above guarantees secondU differs from firstU, so the division
                        ' is safe, and factor falls in [0, 1).
                        Dim factor As Double =
                            (parameter - firstU) /
                            (secondU - firstU)
                        Dim x As Double =
                            first.X +
                            (second.X - first.X) * factor
                        Dim z As Double =
                            first.Y +
                            (second.Y - first.Y) * factor

                        ' Внутренняя координата ведёт через точку (0; spacing·k)
                        ' перпендикулярно оси штриховки; это не вводит параллельный
                        ' или поточечный сдвиг.
                        intersections.Add(x * cosine + z * sine)

                        intersectionCount += 1L
                        If intersectionCount > MaximumHatchIntersections Then
                            Throw New InvalidOperationException(
                                "Штриховка создаёт слишком много пересечений; результат не усечён.")
                        End If
                    End If
                Next
            Next

            ' Sorting along the line and pairing 1st–2nd, 3rd–4th applies the even-odd rule, so
            ' inner loops become holes. Example: an outer square crossed at s = 0 and 10 with a
            ' hole crossed at 3 and 7 sorts to 0, 3, 7, 10 and gives the segments 0–3 and 7–10.
            intersections.Sort()

            ' An odd number of crossings on one line cannot be split into inside spans, so the
            ' call throws rather than guess which pair to drop.
            If intersections.Count Mod 2 <> 0 Then
                Throw New InvalidOperationException(
                    "Замкнутые контуры штриховки дают нечётное число пересечений.")
            End If

            For pairIndex As Integer = 0 To intersections.Count - 2 Step 2
                Dim start As Double = intersections(pairIndex)
                Dim [end] As Double = intersections(pairIndex + 1)

                ' Spans no longer than the tolerance, such as a line grazing a corner, produce no
                ' segment.
                If [end] - start <= CoordinateTolerance Then
                    Continue For
                End If

                ' Maps back to paper with s·(cos, sin) + u·(−sin, cos). At 0° with u = 4 and s
                ' from 1 to 9 this gives the segment (1, 4)–(9, 4). Segments are never hidden and
                ' use the caller's width.
                segments.Add(New SheetLine(
                    New PaperPoint2(
                        cosine * start + tangentX * parameter,
                        sine * start + tangentZ * parameter),
                    New PaperPoint2(
                        cosine * [end] + tangentX * parameter,
                        sine * [end] + tangentZ * parameter),
                    lineWidthMm,
                    False))
            Next
        Next

        Return New ReadOnlyCollection(Of SheetLine)(segments)
    End Function

    Public Function CreateFittedViews(ByVal study As SupportDrawingStudySession) _
        As IReadOnlyList(Of SupportViewDefinition)

        ThrowIfDisposed()
        If study Is Nothing Then
            Throw New ArgumentNullException(NameOf(study))
        End If

        ' Fixed paper zones for the two views. Both begin at Y = 70, clear of the title block's Y
        ' range 5–60, and the front zone ends 20 mm before the section zone starts.
        Dim settings As SupportDrawingSettings = study.CaptureSettings()
        Dim frontZone As RectangleF = RectangleF.FromLTRB(
            28.0F, 70.0F, 205.0F, 280.0F)
        Dim sectionZone As RectangleF = RectangleF.FromLTRB(
            225.0F, 70.0F, 407.0F, 280.0F)
        ' Allowed scale denominators in ascending order. FirstScaleIndex relies on that order to
        ' return the smallest one that is large enough.
        Dim standardScales As Double() = {
            1.0R, 2.0R, 5.0R, 10.0R, 20.0R, 25.0R, 50.0R,
            100.0R, 200.0R, 250.0R, 500.0R, 1000.0R,
            2000.0R, 2500.0R, 5000.0R, 10000.0R}
        Dim capture As SourceCapture = study.Document.LastKnownCapture
        Dim frontBounds As LocalBounds = LocalModelBounds(capture.Elements, capture.Frame)

        ' Without model triangles there is nothing to fit the front view to. An empty section is
        ' allowed and handled below.
        If frontBounds Is Nothing Then
            Throw New InvalidOperationException("Нет геометрии для вписывания главного вида.")
        End If

        Dim sectionBounds As LocalBounds = LocalSectionBounds(capture, study)
        ' This estimate compares only the geometry extent with the zone size. Dimensions, arrows
        ' and captions are not counted, so the loop below may move to larger denominators.
        Dim requiredFrontScale As Double = SupportDrawingStudySession.SelectScaleDenominator(
            frontBounds.MaximumX - frontBounds.MinimumX,
            frontBounds.MaximumZ - frontBounds.MinimumZ,
            frontZone.Width,
            frontZone.Height)
        ' With no section geometry, the configured section scale is kept as the starting point.
        Dim requiredSectionScale As Double = If(
            sectionBounds Is Nothing,
            settings.SectionView.ScaleDenominator,
            SupportDrawingStudySession.SelectScaleDenominator(
                sectionBounds.MaximumX - sectionBounds.MinimumX,
                sectionBounds.MaximumZ - sectionBounds.MinimumZ,
                sectionZone.Width,
                sectionZone.Height))
        ' Index into standardScales; for example a required 37 gives index 6 (denominator 50).
        Dim frontIndex As Integer = FirstScaleIndex(standardScales, requiredFrontScale)
        Dim sectionIndex As Integer = FirstScaleIndex(standardScales, requiredSectionScale)
        Dim selectedFront As SupportViewDefinition = Nothing
        Dim selectedSection As SupportViewDefinition = Nothing

        ' At most eight rounds. A round either returns or advances at least one scale index, so
        ' the loop ends by success, by running out of scales, or by running out of rounds, and the
        ' last two throw.
        For iteration As Integer = 1 To 8
            If frontIndex >= standardScales.Length OrElse
               sectionIndex >= standardScales.Length Then
                Exit For
            End If

            ' Candidate views use origin (0, 0) only to measure content size at this scale.
            ' CenterView later moves the origin.
            Dim scale As Double = standardScales(frontIndex)
            Dim sectionScale As Double = standardScales(sectionIndex)
            Dim front As SupportViewDefinition =
                New SupportViewDefinition(
                    "support-front",
                    SupportViewKind.Front,
                    New PaperPoint2(0.0R, 0.0R),
                    scale,
                    0.0R)
            Dim section As SupportViewDefinition =
                New SupportViewDefinition(
                    "support-section",
                    SupportViewKind.Section,
                    New PaperPoint2(0.0R, 0.0R),
                    sectionScale,
                    settings.SectionView.SectionYMetres)
            Dim candidate As SupportDrawingSettings = WithViews(
                settings,
                front,
                section)
            ' The candidate study reuses the same capture object, so the renderer's hidden-line
            ' cache is hit and the front projection is not recomputed for each candidate.
            Dim candidateStudy As SupportDrawingStudySession =
                CreateStudy(study.Document.LastKnownCapture, candidate)
            Dim candidateLayout As SupportLayoutData = Nothing

            ' Using disposes each candidate sheet as soon as its layout has been measured; only
            ' layout data survives.
            Using BuildCore(candidateStudy, candidateLayout)
                If candidateLayout.FrontContentBounds IsNot Nothing Then
                    ' Content bounds include dimension lines, arrows and texts. Inflating them by
                    ' half the thickest stroke compares the inked extent with the zone.
                    Dim formattedFrontBounds As RectangleF = InflatedContentBounds(
                        candidateLayout,
                        CType(candidateLayout.FrontContentBounds, RectangleF))

                    If formattedFrontBounds.Width <= frontZone.Width AndAlso
                       formattedFrontBounds.Height <= frontZone.Height Then
                        ' Only the size has been checked so far. The position comes from
                        ' CenterView and is verified by the second build below.
                        selectedFront = CenterView(front, formattedFrontBounds, frontZone)
                    Else
                        frontIndex += 1
                    End If
                Else
                    ' Front geometry exists here, so empty front content means the projection
                    ' failed; AddFront only leaves a warning in that case.
                    Throw New InvalidOperationException(
                        "Главный вид не содержит доступной геометрии.")
                End If

                If candidateLayout.SectionContentBounds IsNot Nothing Then
                    Dim formattedSectionBounds As RectangleF = InflatedContentBounds(
                        candidateLayout,
                        CType(candidateLayout.SectionContentBounds, RectangleF))

                    If formattedSectionBounds.Width <= sectionZone.Width AndAlso
                       formattedSectionBounds.Height <= sectionZone.Height Then
                        selectedSection = CenterView(
                            section,
                            formattedSectionBounds,
                            sectionZone)
                    Else
                        sectionIndex += 1
                    End If
                Else
                    ' When the cut yields nothing, the section view is placed so that model point
                    ' (0, 0) lands at the zone centre, and the empty section counts as fitted.
                    selectedSection = New SupportViewDefinition(
                        "support-section",
                        SupportViewKind.Section,
                        New PaperPoint2(
                            sectionZone.Left + sectionZone.Width * 0.5R,
                            297.0R - (sectionZone.Top + sectionZone.Height * 0.5R)),
                        sectionScale,
                        settings.SectionView.SectionYMetres)
                End If
            End Using

            ' Centring can push dimensions or captions out of a zone or into each other, so the
            ' centred views are built once more and checked as a whole.
            If selectedFront IsNot Nothing AndAlso selectedSection IsNot Nothing Then
                Dim fittedSettings As SupportDrawingSettings = WithViews(
                    settings,
                    selectedFront,
                    selectedSection)
                Dim fittedStudy As SupportDrawingStudySession =
                    CreateStudy(study.Document.LastKnownCapture, fittedSettings)
                Dim fittedLayout As SupportLayoutData = Nothing

                Using BuildCore(fittedStudy, fittedLayout)
                    ' Section content is required only if section geometry was found before
                    ' fitting. A section that then vanishes fails the check instead of passing as
                    ' empty.
                    If LayoutFits(
                        fittedLayout,
                        frontZone,
                        sectionZone,
                        sectionBounds IsNot Nothing) Then

                        Return New ReadOnlyCollection(Of SupportViewDefinition)(
                            New List(Of SupportViewDefinition) From {selectedFront,
                                                                      selectedSection})
                    End If
                End Using

                ' Если эмпирически выбранная дискретная шкала вышла за рабочую
                ' зону, разрешается только увеличение масштаба и повторная проверка
                ' вместе с размерами, надписями и основной надписью.
                frontIndex += 1
                sectionIndex += 1
                selectedFront = Nothing
                selectedSection = Nothing
            End If
        Next

        Throw New InvalidOperationException(
            "Не удалось вписать фактическую геометрию, размеры и надписи в рабочие зоны листа.")
    End Function

    Private Shared Function LayoutFits(
        ByVal layout As SupportLayoutData,
        ByVal frontZone As RectangleF,
        ByVal sectionZone As RectangleF,
        ByVal requireSectionContent As Boolean) As Boolean

        ' Missing front content, or missing section content when it is required, fails at once.
        If layout Is Nothing OrElse layout.FrontContentBounds Is Nothing OrElse
           (requireSectionContent AndAlso layout.SectionContentBounds Is Nothing) Then

            Return False
        End If

        If Not Contains(frontZone,
                        InflatedContentBounds(
                            layout,
                            CType(layout.FrontContentBounds, RectangleF))) Then

            Return False
        End If

        If layout.SectionContentBounds IsNot Nothing AndAlso
           Not Contains(sectionZone,
                        InflatedContentBounds(
                            layout,
                            CType(layout.SectionContentBounds, RectangleF))) Then

            Return False
        End If

        ' Pairwise check of every content glyph against every other; any overlap of caption or
        ' dimension texts rejects the layout.
        For firstIndex As Integer = 0 To layout.ContentGlyphs.Count - 1
            For secondIndex As Integer = firstIndex + 1 To layout.ContentGlyphs.Count - 1
                If layout.ContentGlyphs(firstIndex).Bounds.IntersectsWith(
                    layout.ContentGlyphs(secondIndex).Bounds) Then

                    Return False
                End If
            Next
        Next

        Return True
    End Function

    Private Shared Function FirstScaleIndex(
        ByVal standard As Double(),
        ByVal required As Double) As Integer

        ' Returns the first denominator not smaller than required. A requirement above the largest
        ' entry returns standard.Length, which makes the fitting loop stop and throw.
        For index As Integer = 0 To standard.Length - 1
            If standard(index) >= required Then
                Return index
            End If
        Next

        Return standard.Length
    End Function

    Private Shared Function InflatedContentBounds(
        ByVal layout As SupportLayoutData,
        ByVal bounds As RectangleF) As RectangleF

        Dim inflation As Double
        ' Half the thickest content line, so a box built from line centre points grows to cover
        ' the stroke. Example: a widest line of 0.5 mm inflates every side by 0.25 mm, adding 0.5
        ' mm to width and height.
        If layout.ContentLines.Count = 0 Then
            inflation = 0.0R
        Else
            inflation = layout.ContentLines.Max(
                Function(item As SheetLine) item.Thickness) * 0.5R
        End If

        Dim margin As Single = CType(inflation, Single)

        bounds.Inflate(margin, margin)
        Return bounds
    End Function

    Private Shared Function CenterView(
        ByVal view As SupportViewDefinition,
        ByVal bounds As RectangleF,
        ByVal zone As RectangleF) As SupportViewDefinition

        ' Shift that moves the content box centre onto the zone centre. Example: zone 28–205 has
        ' centre 116.5, content from 40 to 90 has centre 65, so shiftX = 51.5 and origin X grows
        ' by 51.5.
        Dim shiftX As Double =
            zone.Left + zone.Width * 0.5R -
            (bounds.Left + bounds.Width * 0.5R)
        Dim shiftY As Double =
            zone.Top + zone.Height * 0.5R -
            (bounds.Top + bounds.Height * 0.5R)

        ' Y is subtracted because ToSheetPoint uses 297 − PaperOrigin.Y; lowering the origin's Y
        ' by shiftY raises every paper Y by shiftY.
        Return New SupportViewDefinition(
            view.ViewId,
            view.Kind,
            New PaperPoint2(
                view.PaperOrigin.X + shiftX,
                view.PaperOrigin.Y - shiftY),
            view.ScaleDenominator,
            view.SectionYMetres)
    End Function

    Private Shared Function WithViews(
        ByVal settings As SupportDrawingSettings,
        ByVal front As SupportViewDefinition,
        ByVal section As SupportViewDefinition) _
        As SupportDrawingSettings

        ' Copies every setting except the two view definitions, so fitting varies only placement
        ' and scale.
        Return New SupportDrawingSettings(
            settings.Scope,
            settings.References,
            front,
            section,
            settings.Displays,
            settings.DimensionSettings,
            settings.Style,
            settings.TitleFields,
            settings.ShowHiddenLines)
    End Function

    Private Shared Function CreateStudy(
        ByVal capture As SourceCapture,
        ByVal settings As SupportDrawingSettings) As SupportDrawingStudySession

        ' Временная сессия используется только как локальный снимок вычисления.
        Dim study As New SupportDrawingStudySession(
            capture,
            settings.Style)

        ' Settings are applied after construction, so the temporary session carries the candidate
        ' views instead of the style defaults.
        study.ApplySettings(settings)
        Return study
    End Function

#Region "Построение листа"

    Private Sub AddFront(
        ByVal document As SheetDocument,
        ByVal layout As SupportLayoutData,
        ByVal capture As SourceCapture,
        ByVal settings As SupportDrawingSettings)

        ' A failed projection leaves a warning and no front lines. The caller then finds no front
        ' content and reports it.
        Dim outcome As HiddenLineOutcome = HiddenLines(capture)

        If outcome.Failure IsNot Nothing Then
            AddWarning(document, "Главный вид не построен: " + outcome.Failure.Message)
            Return
        End If

        For Each segment As SupportHiddenLineSegment In outcome.Segments
            ' Hidden segments are left out unless ShowHiddenLines is set. When drawn, they use the
            ' thin width and carry the hidden flag.
            If segment.IsHidden AndAlso Not settings.ShowHiddenLines Then
                Continue For
            End If

            Dim start As PaperPoint2 = ToSheetPoint(
                segment.A.X,
                segment.A.Z,
                settings.FrontView)
            Dim [end] As PaperPoint2 = ToSheetPoint(
                segment.B.X,
                segment.B.Z,
                settings.FrontView)

            AddContentLine(
                document,
                layout,
                start,
                [end],
                If(segment.IsHidden,
                    settings.Style.ThinLineWidthMm,
                    settings.Style.VisibleLineWidthMm),
                segment.IsHidden)
            ' FrontBounds covers projected geometry only and is used for view checks and caption
            ' centring. FrontContentBounds also receives dimensions, arrows and captions later.
            layout.IncludeFront(start)
            layout.IncludeFront([end])
            layout.IncludeFrontContent(start)
            layout.IncludeFrontContent([end])
        Next
    End Sub

    Private Sub AddSection(
        ByVal document As SheetDocument,
        ByVal layout As SupportLayoutData,
        ByVal capture As SourceCapture,
        ByVal settings As SupportDrawingSettings)

        ' ToDictionary throws on a repeated BindingId; that exception escapes AddSection and fails
        ' the whole build.
        Dim displayByBindingId As Dictionary(Of String, SupportElementDisplay) =
            settings.Displays.
                ToDictionary(
                    Function(item As SupportElementDisplay) item.BindingId,
                    StringComparer.Ordinal)

        For Each element As SourceElementSnapshot In capture.Elements
            ' Only elements of the model representation are cut.
            If element.Reference.Representation <> SourceRepresentation.Model Then
                Continue For
            End If

            Dim display As SupportElementDisplay = Nothing

            ' Elements without a display entry, or excluded from the section, are skipped.
            If Not displayByBindingId.TryGetValue(
                element.Reference.RawElementId,
                display) OrElse Not display.IncludeInSection Then

                Continue For
            End If

            ' Failures are caught per element, so one element that cannot be cut becomes a warning
            ' naming it and the other elements are still drawn.
            Try
                ' Triangles go into the capture's local frame before being cut at SectionYMetres,
                ' the same frame that LocalSectionBounds uses when fitting.
                Dim localTriangles As List(Of Double()) = ToLocalTriangles(
                    element.Triangles,
                    capture.Frame)
                Dim contours As List(Of BridgeSectionContour) =
                    SupportDrawingGeometry.ProjectSection(
                        localTriangles,
                        settings.SectionView.SectionYMetres,
                        display.IncludeInSection,
                        display.AllowCut)

                ' An open contour from an element that may be cut cannot be hatched. A warning is
                ' added, but the open outline is still drawn below.
                If display.AllowCut AndAlso
                   contours.Any(Function(item As BridgeSectionContour) Not item.Closed) Then

                    AddWarning(
                        document,
                        "Элемент «" + display.BindingId +
                        "» образует открытый контур сечения; публикация заблокирована.")
                End If

                Dim closedPaperContours As New List(Of PaperPoint2())()

                For Each contour As BridgeSectionContour In contours
                    ' Each contour point is taken as (x, z) in metres and mapped through the
                    ' section view.
                    Dim points As PaperPoint2() = contour.Points.
                        Select(Function(point As Double()) ToSheetPoint(
                            point(0),
                            point(1),
                            settings.SectionView)).
                        ToArray()

                    If points.Length < 2 Then
                        Continue For
                    End If

                    ' Consecutive points become edges; a closed contour also gets the edge from
                    ' its last point back to the first, and only those closed contours are
                    ' hatched.
                    For pointIndex As Integer = 0 To points.Length - 2
                        AddContentLine(
                            document,
                            layout,
                            points(pointIndex),
                            points(pointIndex + 1),
                            settings.Style.VisibleLineWidthMm,
                            False)
                    Next

                    If contour.Closed AndAlso points.Length >= 3 Then
                        AddContentLine(
                            document,
                            layout,
                            points(points.Length - 1),
                            points(0),
                            settings.Style.VisibleLineWidthMm,
                            False)
                        closedPaperContours.Add(points)
                    End If

                    ' Every point, including those of open contours, widens both the section
                    ' geometry box and the section content box.
                    For Each paperPoint As PaperPoint2 In points
                        layout.IncludeSection(paperPoint)
                        layout.IncludeSectionContent(paperPoint)
                    Next
                Next

                ' Hatching needs permission to cut, at least one closed contour and an enabled
                ' effective hatch. All closed contours of the element are hatched together, so
                ' nested ones form holes.
                If display.AllowCut AndAlso
                   closedPaperContours.Count > 0 AndAlso
                   display.EffectiveSectionHatch.Enabled Then

                    For Each segment As SheetLine In CreateHatchSegments(
                        closedPaperContours,
                        display.EffectiveSectionHatch,
                        settings.Style.ThinLineWidthMm)

                        ' Hatch segments go through AddContentLine, so they are validated against
                        ' the frame and counted for stroke inflation like outline edges.
                        AddContentLine(
                            document,
                            layout,
                            segment.A,
                            segment.B,
                            segment.Thickness,
                            False)
                    Next
                End If
            Catch ex As Exception
                AddWarning(
                    document,
                    "Сечение элемента «" + display.BindingId +
                    "» не построено: " + ex.Message)
            End Try
        Next
    End Sub

    Private Sub AddDimensions(
        ByVal document As SheetDocument,
        ByVal layout As SupportLayoutData,
        ByVal study As SupportDrawingStudySession,
        ByVal capture As SourceCapture,
        ByVal settings As SupportDrawingSettings)

        ' Keyed by dimension id. A repeated id throws, and an id missing from the settings means
        ' the dimension is not drawn.
        Dim visibility As Dictionary(Of String, Boolean) =
            settings.DimensionSettings.
                ToDictionary(
                    Function(item As SupportDimensionSettings) item.DimensionId,
                    Function(item As SupportDimensionSettings) item.Visible,
                    StringComparer.Ordinal)
        ' Only model elements can anchor dimensions, keyed by their raw element id with ordinal
        ' comparison.
        Dim elements As Dictionary(Of String, SourceElementSnapshot) =
            capture.Elements.
                Where(Function(item As SourceElementSnapshot) _
                          item.Reference.Representation =
                          SourceRepresentation.Model).
                ToDictionary(
                    Function(item As SourceElementSnapshot) item.Reference.RawElementId,
                    StringComparer.Ordinal)

        For Each dimension As DrawingDimensionIntent In study.Document.Dimensions
            Dim visible As Boolean
            If Not visibility.TryGetValue(dimension.DimensionId, visible) OrElse
               Not visible Then

                Continue For
            End If

            ' Each dimension is built in its own try, so an unresolved binding or unsupported axis
            ' becomes a warning and the other dimensions are still drawn.
            Try
                AddDimension(
                    document,
                    layout,
                    dimension,
                    elements,
                    capture.Frame,
                    settings.FrontView)
            Catch ex As Exception
                AddWarning(
                    document,
                    "Размер «" + dimension.DimensionId +
                    "» не построен: " + ex.Message)
            End Try
        Next
    End Sub

    Private Sub AddDimension(
        ByVal document As SheetDocument,
        ByVal layout As SupportLayoutData,
        ByVal dimensionValue As DrawingDimensionIntent,
        ByVal elements As IDictionary(Of String, SourceElementSnapshot),
        ByVal frame As SourceFrame,
        ByVal view As SupportViewDefinition)

        ' Each witness is the extreme vertex of the bound element along the feature's axis, in the
        ' local frame; only its X and Z reach the paper.
        Dim firstPoint3 As ModelPoint3 = ResolveWitness(
            dimensionValue.FirstFeature,
            elements,
            frame)
        Dim secondPoint3 As ModelPoint3 = ResolveWitness(
            dimensionValue.SecondFeature,
            elements,
            frame)
        Dim firstWitness As PaperPoint2 = ToSheetPoint(
            firstPoint3.X,
            firstPoint3.Z,
            view)
        Dim secondWitness As PaperPoint2 = ToSheetPoint(
            secondPoint3.X,
            secondPoint3.Z,
            view)

        Dim dimensionLineStart As PaperPoint2
        Dim dimensionLineEnd As PaperPoint2
        Dim textX As Double
        Dim textY As Double
        Dim rotation As Double

        ' The first feature's axis alone chooses the layout. X gives a horizontal dimension with
        ' the dimension line at a fixed Z; Z gives a vertical one at a fixed X.
        If dimensionValue.FirstFeature.Axis = SemanticAxis.X Then
            ' The dimension line sits below the lower of the two elements' minimum Z. The paper
            ' offset is turned into metres by offset·scale/1000; for example 10 mm at 1:100 is 1
            ' m.
            Dim controlZ As Double = Math.Min(
                ElementBounds(
                    dimensionValue.FirstFeature.BindingId,
                    elements,
                    frame).MinimumZ,
                ElementBounds(
                    dimensionValue.SecondFeature.BindingId,
                    elements,
                    frame).MinimumZ) -
                (document.Style.HorizontalDimensionOffsetMm *
                    view.ScaleDenominator / 1000.0R)
            dimensionLineStart = ToSheetPoint(
                firstPoint3.X,
                controlZ,
                view)
            dimensionLineEnd = ToSheetPoint(
                secondPoint3.X,
                controlZ,
                view)
            ' Text is centred on the dimension line, shifted by TextGapMm and by the intent's
            ' manual offset; the Y offset is subtracted to match ToSheetPoint.
            textX = (dimensionLineStart.X + dimensionLineEnd.X) * 0.5R +
                dimensionValue.PaperManualOffset.X
            textY = (dimensionLineStart.Y + dimensionLineEnd.Y) * 0.5R +
                document.Style.TextGapMm -
                dimensionValue.PaperManualOffset.Y
        ElseIf dimensionValue.FirstFeature.Axis = SemanticAxis.Z Then
            ' A vertical dimension is placed beyond the larger of the two elements' maximum X,
            ' converted the same way from paper millimetres.
            Dim controlX As Double = Math.Max(
                ElementBounds(
                    dimensionValue.FirstFeature.BindingId,
                    elements,
                    frame).MaximumX,
                ElementBounds(
                    dimensionValue.SecondFeature.BindingId,
                    elements,
                    frame).MaximumX) +
                (document.Style.VerticalDimensionOffsetMm *
                    view.ScaleDenominator / 1000.0R)
            dimensionLineStart = ToSheetPoint(
                controlX,
                firstPoint3.Z,
                view)
            dimensionLineEnd = ToSheetPoint(
                controlX,
                secondPoint3.Z,
                view)
            textX = (dimensionLineStart.X + dimensionLineEnd.X) * 0.5R -
                document.Style.TextGapMm +
                dimensionValue.PaperManualOffset.X
            textY = (dimensionLineStart.Y + dimensionLineEnd.Y) * 0.5R -
                dimensionValue.PaperManualOffset.Y
            ' Vertical dimension text is rotated 90°. A horizontal one keeps rotation at its
            ' default of 0.
            rotation = 90.0R
        Else
            Throw New InvalidOperationException(
                "На главном виде поддерживаются размеры X и Z.")
        End If

        ' Witness lines join each feature point to its end of the dimension line.
        AddContentLine(
            document,
            layout,
            firstWitness,
            dimensionLineStart,
            document.Style.ThinLineWidthMm,
            False)
        AddContentLine(
            document,
            layout,
            secondWitness,
            dimensionLineEnd,
            document.Style.ThinLineWidthMm,
            False)
        AddContentLine(
            document,
            layout,
            dimensionLineStart,
            dimensionLineEnd,
            document.Style.ThinLineWidthMm,
            False)
        ' Each arrow apex sits on a dimension line end, and its base extends toward the other end,
        ' so both arrowheads point outward from inside the line.
        AddArrow(document, layout, dimensionLineStart, Angle(dimensionLineStart, dimensionLineEnd))
        AddArrow(document, layout, dimensionLineEnd, Angle(dimensionLineEnd, dimensionLineStart))
        layout.IncludeFrontContent(firstWitness)
        layout.IncludeFrontContent(secondWitness)
        layout.IncludeFrontContent(dimensionLineStart)
        layout.IncludeFrontContent(dimensionLineEnd)

        ' The stored length in metres is printed as whole millimetres with the invariant culture;
        ' for example 2.3454 m becomes "2345".
        Dim dimensionText As String =
            (dimensionValue.LastComputedMetres * 1000.0R).ToString("0", CultureInfo.InvariantCulture)

        paperRenderer.AddText(
            document,
            dimensionText,
            textX,
            textY,
            document.Style.DimensionTextHeightMm,
            "center",
            rotation,
            dimensionValue.DimensionId,
            False,
            Nothing,
            False)
        ' Relies on AddText having appended exactly one glyph as the last text path. That glyph is
        ' recorded as content and widens the front content box.
        layout.ContentGlyphs.Add(document.TextPaths(document.TextPaths.Count - 1))
        layout.IncludeFrontContent(
            document.TextPaths(document.TextPaths.Count - 1).Bounds)
    End Sub

    Private Sub AddCaptions(
        ByVal document As SheetDocument,
        ByVal layout As SupportLayoutData,
        ByVal settings As SupportDrawingSettings)

        ' A caption is added only for a view that has geometry bounds.
        If layout.FrontBounds IsNot Nothing Then
            Dim frontBounds As RectangleF = CType(layout.FrontBounds, RectangleF)
            ' The front caption is placed 8 mm below the smallest Y of the full content box, which
            ' includes dimensions, and centred on the geometry box.
            Dim frontCaptionTop As Double =
                If(layout.FrontContentBounds Is Nothing,
                   frontBounds.Top,
                   CType(layout.FrontContentBounds, RectangleF).Top)
            paperRenderer.AddText(
                document,
                "Главный вид 1:" +
                    SupportSheetRenderer.ScaleLabel(settings.FrontView.ScaleDenominator),
                frontBounds.Left + frontBounds.Width * 0.5R,
                frontCaptionTop - 8.0R,
                settings.Style.NoteTextHeightMm,
                "center",
                0.0R,
                Nothing,
                True,
                Nothing,
                False)
            layout.ContentGlyphs.Add(document.TextPaths(document.TextPaths.Count - 1))
            layout.IncludeFrontContent(document.TextPaths(document.TextPaths.Count - 1).Bounds)
        End If

        ' The section caption uses the geometry box and shows the scale and the cut position. For
        ' example Y = 1.25 is printed as "1.25" through the "0.###" format.
        If layout.SectionBounds IsNot Nothing Then
            Dim sectionBounds As RectangleF = CType(layout.SectionBounds, RectangleF)
            paperRenderer.AddText(
                document,
                "Сечение 1:" +
                    SupportSheetRenderer.ScaleLabel(settings.SectionView.ScaleDenominator) +
                    ", Y=" +
                    settings.SectionView.SectionYMetres.ToString("0.###", CultureInfo.InvariantCulture) +
                    " м",
                sectionBounds.Left + sectionBounds.Width * 0.5R,
                sectionBounds.Top - 8.0R,
                settings.Style.NoteTextHeightMm,
                "center",
                0.0R,
                Nothing,
                True,
                Nothing,
                False)
            layout.ContentGlyphs.Add(document.TextPaths(document.TextPaths.Count - 1))
            layout.IncludeSectionContent(document.TextPaths(document.TextPaths.Count - 1).Bounds)
        End If
    End Sub

#End Region

#Region "Неизменяемое проекционное состояние"

    Private Function HiddenLines(ByVal capture As SourceCapture) As HiddenLineOutcome
        ' A hit requires the same capture object and a stored outcome; a failed outcome is reused
        ' as well and is not retried.
        If ReferenceEquals(capture, hiddenLineCapture) AndAlso
           cachedHiddenLineOutcome IsNot Nothing Then

            Return cachedHiddenLineOutcome
        End If

        Try
            ' An exception from the projection is turned into an outcome with empty lists and the
            ' exception attached, so building continues and reports it as a warning.
            Dim projection As SupportHiddenLineProjectionResult =
                SupportHiddenLineGeometry.ProjectFrontDetailed(capture, 1)
            Dim outcome As New HiddenLineOutcome(
                projection.Segments,
                projection.QualityNotes,
                Nothing)

            cachedHiddenLineOutcome = outcome
        Catch ex As Exception
            Dim outcome As New HiddenLineOutcome(
                Array.Empty(Of SupportHiddenLineSegment)(),
                Array.Empty(Of String)(),
                ex)

            cachedHiddenLineOutcome = outcome
        End Try

        ' The capture is recorded after either branch, so the next call with the same object
        ' returns the stored outcome.
        hiddenLineCapture = capture
        Return cachedHiddenLineOutcome
    End Function

    Friend Function GetFrontSegments(
        ByVal capture As SourceCapture) _
        As IReadOnlyList(Of SupportHiddenLineSegment)

        ThrowIfDisposed()
        If capture Is Nothing Then
            Throw New ArgumentNullException(NameOf(capture))
        End If

        Dim outcome As HiddenLineOutcome = HiddenLines(capture)
        ' A failed projection is returned as an empty list rather than an exception.
        If outcome.Failure IsNot Nothing Then
            Return Array.Empty(Of SupportHiddenLineSegment)()
        End If

        Return outcome.Segments
    End Function

#End Region

#Region "Проверки доступности листа"

    Private Shared Sub ValidateSupportDocument(
        ByVal document As SheetDocument,
        ByVal layout As SupportLayoutData)

        ' The stroke radius is used as an inset, so the whole stroke, not just the centre line,
        ' must lie inside the frame. Example: at x = 20.3 with thickness 0.7, 20.3 < 20 + 0.35 −
        ' 0.02, so a warning is added. Exit For stops after the first hit because AddWarning would
        ' drop repeats anyway.
        For Each line As SheetLine In layout.ContentLines
            Dim strokeRadius As Double = line.Thickness * 0.5R
            If Not PointInside(FrameBounds, line.A, strokeRadius) OrElse
               Not PointInside(FrameBounds, line.B, strokeRadius) Then

                AddWarning(
                    document,
                    "Геометрия или размерные линии выходят за рамку листа.")
                Exit For
            End If
        Next

        ' Arrow polygons are checked by their vertices with no inset, since they have no stroke
        ' width.
        For Each polygon As SheetPolygon In layout.ContentPolygons
            If polygon.Points.Any(
                Function(point As PaperPoint2) _
                    Not PointInside(FrameBounds, point, 0.0R)) Then

                AddWarning(
                    document,
                    "Стрелки размеров выходят за рамку листа.")
                Exit For
            End If
        Next

        ' Content glyphs are the dimension texts and captions; when a paper background is drawn
        ' behind a glyph, that larger box is checked.
        For Each glyph As SheetGlyphPath In layout.ContentGlyphs
            Dim visualBounds As RectangleF =
                If(glyph.HasPaperBackground,
                   glyph.PaperBackgroundBounds,
                   glyph.Bounds)
            If Not Contains(FrameBounds, visualBounds) Then
                AddWarning(
                    document,
                    "Надпись «" + glyph.Text +
                    "» выходит за рамку листа.")
            End If
            If visualBounds.IntersectsWith(TitleBounds) Then
                AddWarning(
                    document,
                    "Надпись «" + glyph.Text +
                    "» пересекает основную надпись.")
            End If
        Next

        ' Every text, title-block texts included, must lie in the frame. A text with a non-empty
        ' AllowedBounds must also fit its cell.
        For Each text As SheetGlyphPath In document.TextPaths
            Dim visualBounds As RectangleF =
                If(text.HasPaperBackground,
                   text.PaperBackgroundBounds,
                   text.Bounds)
            If Not Contains(FrameBounds, visualBounds) Then
                AddWarning(
                    document,
                    "Текст «" + text.Text +
                        "» выходит за рамку листа.")
            End If
            Dim allowedBounds As RectangleF = text.AllowedBounds
            If Not allowedBounds.IsEmpty AndAlso
               Not Contains(text.AllowedBounds, visualBounds) Then
                AddWarning(
                    document,
                    "Текст основной надписи «" + text.Text +
                        "» не помещается в предназначенную ячейку.")
            End If
        Next

        ' View boxes are geometry-only; the inflated content boxes are checked separately below.
        ValidateViewBounds(document, layout.FrontBounds, "главный вид")
        ValidateViewBounds(document, layout.SectionBounds, "сечение")

        If layout.FrontBounds IsNot Nothing AndAlso
           layout.SectionBounds IsNot Nothing AndAlso
           layout.FrontBounds.Value.IntersectsWith(
               layout.SectionBounds.Value) Then

            AddWarning(document, "Главный вид и сечение перекрываются.")
        End If

        ' Largest stroke over all content lines, or 0 when there are none; half of it inflates the
        ' content boxes.
        Dim maximumThickness As Double
        If layout.ContentLines.Count = 0 Then
            maximumThickness = 0.0R
        Else
            maximumThickness = layout.ContentLines.Max(
                Function(item As SheetLine) item.Thickness)
        End If
        Dim maximumStrokeRadius As Single = CType(
                maximumThickness * 0.5R,
                Single)

        Dim frontContentInflated As RectangleF? =
            Inflate(layout.FrontContentBounds, maximumStrokeRadius)
        Dim sectionContentInflated As RectangleF? =
            Inflate(layout.SectionContentBounds, maximumStrokeRadius)

        ValidateContentBounds(
            document,
            frontContentInflated,
            "главного вида")
        ValidateContentBounds(
            document,
            sectionContentInflated,
            "сечения")

        If frontContentInflated IsNot Nothing AndAlso
           sectionContentInflated IsNot Nothing AndAlso
           frontContentInflated.Value.IntersectsWith(
               sectionContentInflated.Value) Then

            AddWarning(
                document,
                "Оформление главного вида и сечения перекрывается.")
        End If

        ' Every pair of content glyphs is tested, with one warning per overlapping pair, naming
        ' both texts.
        For firstIndex As Integer = 0 To layout.ContentGlyphs.Count - 1
            For secondIndex As Integer = firstIndex + 1 To layout.ContentGlyphs.Count - 1
                If layout.ContentGlyphs(firstIndex).Bounds.IntersectsWith(
                    layout.ContentGlyphs(secondIndex).Bounds) Then

                    AddWarning(
                        document,
                        "Надписи «" +
                            layout.ContentGlyphs(firstIndex).Text +
                            "» и «" +
                            layout.ContentGlyphs(secondIndex).Text +
                            "» перекрываются.")
                End If
            Next
        Next
    End Sub

    Private Shared Sub ValidateContentBounds(
        ByVal document As SheetDocument,
        ByVal bounds As RectangleF?,
        ByVal name As String)

        ' A view without content has nothing to check.
        If bounds Is Nothing Then
            Return
        End If

        If Not Contains(
            FrameBounds,
            CType(bounds, RectangleF)) Then

            AddWarning(
                document,
                "Полное оформление " + name +
                " выходит за рамку листа.")
        End If

        If CType(bounds, RectangleF).
               IntersectsWith(TitleBounds) Then

            AddWarning(
                document,
                "Полное оформление " + name +
                " пересекает основную надпись.")
        End If
    End Sub

    Private Shared Function Inflate(
        ByVal bounds As RectangleF?,
        ByVal amount As Single) As RectangleF?

        ' A missing box stays missing instead of becoming an inflated empty rectangle.
        If bounds Is Nothing Then
            Return Nothing
        End If

        Dim result As RectangleF = CType(bounds, RectangleF)
        result.Inflate(amount, amount)
        Return result
    End Function

    Private Shared Sub ValidateViewBounds(
        ByVal document As SheetDocument,
        ByVal bounds As RectangleF?,
        ByVal name As String)

        If bounds Is Nothing Then
            Return
        End If

        If Not Contains(
            FrameBounds,
            CType(bounds, RectangleF)) Then

            AddWarning(
                document,
                "Вид «" + name +
                "» выходит за рамку листа.")
        End If

        If CType(bounds, RectangleF).
            IntersectsWith(TitleBounds) Then

            AddWarning(
                document,
                "Вид «" + name +
                "» пересекает основную надпись.")
        End If
    End Sub

    Private Shared Function DocumentIsStructurallyValid(
         ByVal document As SheetDocument) As Boolean

        ' The check needs a style and title fields, finite line coordinates with positive finite
        ' thickness, valid curves, polygons of at least three finite points, and non-empty glyph
        ' paths with finite points.
        If document Is Nothing OrElse
           document.Style Is Nothing OrElse
           document.TitleFields Is Nothing Then
            Return False
        End If

        Try
            For Each line As SheetLine In document.Lines
                If line Is Nothing OrElse
                   line.A Is Nothing OrElse
                   line.B Is Nothing OrElse
                   Not Finite(line.A.X) OrElse
                   Not Finite(line.A.Y) OrElse
                   Not Finite(line.B.X) OrElse
                   Not Finite(line.B.Y) OrElse
                   Not Finite(line.Thickness) OrElse
                   line.Thickness <= 0.0R Then

                    Return False
                End If
            Next

            For Each curve As SheetCurve In document.Curves
                If curve Is Nothing OrElse Not curve.IsStructurallyValid() Then
                    Return False
                End If
            Next

            For Each polygon As SheetPolygon In document.Polygons
                If polygon Is Nothing OrElse
                   polygon.Points Is Nothing OrElse
                   polygon.Points.Length < 3 Then

                    Return False
                End If

                For Each point As PaperPoint2 In polygon.Points
                    If point Is Nothing OrElse
                       Not Finite(point.X) OrElse
                       Not Finite(point.Y) Then

                        Return False
                    End If
                Next
            Next

            For Each glyph As SheetGlyphPath In document.TextPaths
                If glyph Is Nothing OrElse
                   glyph.Path Is Nothing OrElse
                   glyph.Text Is Nothing OrElse
                   glyph.Path.PointCount = 0 Then

                    Return False
                End If

                If glyph.Path.PathData.Points.Any(
                    Function(point As System.Drawing.PointF) _
                        Not Finite(point.X) OrElse
                        Not Finite(point.Y)) Then
                    Return False
                End If
                ' The glyph reports whether its paper background still matches its current path.
                If Not glyph.PaperBackgroundIsValidForCurrentPath() Then
                    Return False
                End If
            Next

            ' Any exception while walking the primitives means the document is not valid rather
            ' than being propagated.
            Return document.Warnings.All(
                Function(item As String) item IsNot Nothing)
        Catch
            Return False
        End Try
    End Function

    Private Shared Function PrimitiveFingerprint(
        ByVal document As SheetDocument) As String

        Dim raw As New StringBuilder()

        ' Format "R" writes each double so that it parses back to the same value, so even a
        ' last-bit change to a coordinate changes the hash.
        raw.Append("style|").
            Append(document.Style.Name).Append("|").
            Append(document.Style.FontKey).Append("|").
            Append(Number(document.Style.VisibleLineWidthMm)).Append("|").
            Append(Number(document.Style.ThinLineWidthMm)).
            AppendLine()

        ' Lines are written in document order, so reordering identical primitives also changes the
        ' fingerprint.
        For Each line As SheetLine In document.Lines
            raw.Append("l|").
                Append(Number(line.A.X)).Append("|").
                Append(Number(line.A.Y)).Append("|").
                Append(Number(line.B.X)).Append("|").
                Append(Number(line.B.Y)).Append("|").
                Append(Number(line.Thickness)).Append("|").
                Append(line.IsHidden.ToString())
            ' The colour is written only when set, so lines without a colour add no field.
            If line.StrokeRgb.HasValue Then
                raw.Append("|rgb|").
                    Append(line.StrokeRgb.Value.ToString("X6",
                        CultureInfo.InvariantCulture))
            End If
            raw.AppendLine()
        Next

        ' The curve header and entries are written only when curves exist; each curve writes its
        ' own fields.
        If document.Curves.Count > 0 Then

            raw.Append("curves|").
                Append(document.Curves.Count.ToString(
                       CultureInfo.InvariantCulture)).AppendLine()
            For index As Integer = 0 To document.Curves.Count - 1
                document.Curves(index).AppendFingerprint(
                   raw,
                   index)
            Next
        End If

        For Each polygon As SheetPolygon In document.Polygons
            raw.Append("p|").
                Append(polygon.Points.Length.ToString(
                       CultureInfo.InvariantCulture))

            For Each point As PaperPoint2 In polygon.Points
                raw.Append("|").
                    Append(Number(point.X)).Append("|").
                    Append(Number(point.Y))
            Next

            raw.AppendLine()
        Next

        For Each glyph As SheetGlyphPath In document.TextPaths
            raw.Append("t|").
                Append(glyph.Text).Append("|").
                Append(glyph.DimensionId).Append("|").
                Append(glyph.IsAnnotation.ToString()).
                AppendLine()

            ' Glyph paths contribute every point type and coordinate, so a change in font or text
            ' placement changes the hash even when the text stays the same.
            Dim path As PathData = glyph.Path.PathData
            For index As Integer = 0 To path.Points.Length - 1
                raw.Append(path.Types(index).ToString(
                   CultureInfo.InvariantCulture)).Append("|").
                    Append(Number(path.Points(index).X)).Append("|").
                    Append(Number(path.Points(index).Y)).
                    AppendLine()
            Next
            If glyph.HasPaperBackground Then
                raw.Append("paper-background|").
                    Append(Number(glyph.PaperBackgroundBounds.Left)).Append("|").
                    Append(Number(glyph.PaperBackgroundBounds.Top)).Append("|").
                    Append(Number(glyph.PaperBackgroundBounds.Right)).Append("|").
                    Append(Number(glyph.PaperBackgroundBounds.Bottom)).
                    AppendLine()
            End If
        Next

        ' Warnings are hashed too, so a warning added after build makes the result unpublishable.
        For Each warning As String In document.Warnings
            raw.Append("w|").Append(warning).AppendLine()
        Next
        ' View boxes are sorted by their integer key so the output does not depend on dictionary
        ' enumeration order.
        For Each pair As KeyValuePair(Of ProjectionKind, RectangleF) In document.ViewBounds.OrderBy(Function(item As KeyValuePair(Of ProjectionKind, RectangleF)) CType(item.Key, Integer))

            raw.Append("v|").
                Append(CType(pair.Key, Integer).ToString(
                       CultureInfo.InvariantCulture)).Append("|").
                Append(Number(pair.Value.Left)).Append("|").
                Append(Number(pair.Value.Top)).Append("|").
                Append(Number(pair.Value.Right)).Append("|").
                Append(Number(pair.Value.Bottom)).
                AppendLine()
        Next

        ' The UTF-8 bytes of the dump are hashed with SHA-256 and written as 64 lower-case
        ' hexadecimal characters without separators.
        Using algorithm As SHA256 = SHA256.Create()
            Return BitConverter.ToString(
                algorithm.ComputeHash(
                    Encoding.UTF8.GetBytes(raw.ToString()))).
                    Replace("-", String.Empty).ToLowerInvariant()
        End Using
    End Function

    Private Shared Sub ValidateSvg(
        ByVal path As String,
        ByVal document As SheetDocument)

        ' DTDs are ignored and no resolver is set, so the check reads only the file itself.
        Dim readerSettings As New XmlReaderSettings() With {
            .DtdProcessing = DtdProcessing.Ignore,
            .XmlResolver = Nothing}
        Dim xml As XDocument
        Using reader As XmlReader = XmlReader.Create(path, readerSettings)
            xml = XDocument.Load(reader, LoadOptions.None)
        End Using

        If xml.Root Is Nothing OrElse
           Not String.Equals(
                xml.Root.Name.LocalName,
                "svg",
                StringComparison.Ordinal) Then

            Throw New InvalidDataException(
                "Проверка SVG не пройдена.")
        End If

        ' Every path element at any depth is counted. Each line, curve, polygon and glyph must
        ' yield one, plus one per glyph background. Example: 10 lines, 2 arrows and 3 texts, one
        ' with a background, must give 16.
        Dim pathCount As Integer = xml.Descendants().Count(
            Function(item As XElement) item.Name.LocalName = "path")
        Dim expected As Integer =
            document.Lines.Count +
            document.Curves.Count +
            document.Polygons.Count +
            document.TextPaths.Count +
            document.TextPaths.Where(Function(glyph As SheetGlyphPath) _
                                         glyph.HasPaperBackground).Count()

        If pathCount <> expected Then
            Throw New InvalidDataException(
                "SVG содержит неполный набор векторных примитивов.")
        End If
    End Sub

#End Region

    Private Shared Sub AddContentLine(
        ByVal document As SheetDocument,
        ByVal layout As SupportLayoutData,
        ByVal a As PaperPoint2,
        ByVal b As PaperPoint2,
        ByVal thickness As Double,
        ByVal hidden As Boolean)

        ' The same line object goes into both lists, keeping the document's primitives and the
        ' layout's checked content in step.
        Dim line As New SheetLine(a, b, thickness, hidden)
        document.Lines.Add(line)
        layout.ContentLines.Add(line)
    End Sub

    Private Shared Sub AddArrow(
        ByVal document As SheetDocument,
        ByVal layout As SupportLayoutData,
        ByVal apex As PaperPoint2,
        ByVal angleDegrees As Double)

        ' Apex plus two base corners, ArrowLengthMm along the angle and ±ArrowHalfWidthMm across
        ' it. Example: angle 0°, length 3, half width 0.5, apex (x, y) gives corners (x+3, y+0.5)
        ' and (x+3, y−0.5).
        Dim angleRadians As Double = angleDegrees * Math.PI / 180.0R
        Dim cosine As Double = Math.Cos(angleRadians)
        Dim sine As Double = Math.Sin(angleRadians)
        Dim points As PaperPoint2() = New PaperPoint2() {
            apex,
            New PaperPoint2(
                apex.X + document.Style.ArrowLengthMm * cosine -
                document.Style.ArrowHalfWidthMm * sine,
                apex.Y + document.Style.ArrowLengthMm * sine +
                document.Style.ArrowHalfWidthMm * cosine),
            New PaperPoint2(
                apex.X + document.Style.ArrowLengthMm * cosine +
                document.Style.ArrowHalfWidthMm * sine,
                apex.Y + document.Style.ArrowLengthMm * sine -
                document.Style.ArrowHalfWidthMm * cosine)
        }
        Dim polygon As New SheetPolygon(points)

        document.Polygons.Add(polygon)
        layout.ContentPolygons.Add(polygon)
        ' Arrow vertices always widen the front content box, since only front-view dimensions draw
        ' arrows.
        For Each point As PaperPoint2 In points
            layout.IncludeFrontContent(point)
        Next
    End Sub

    Private Shared Function ResolveWitness(
        ByVal feature As SemanticFeatureReference,
        ByVal elements As IDictionary(Of String, SourceElementSnapshot),
        ByVal frame As SourceFrame) As ModelPoint3

        Dim element As SourceElementSnapshot = Nothing
        ' A binding that is not a model element throws, and AddDimensions turns that into a
        ' warning.
        If Not elements.TryGetValue(feature.BindingId, element) Then
            Throw New InvalidOperationException(
                "Не найдена привязка " + feature.BindingId + ".")
        End If

        Dim best As ModelPoint3 = Nothing

        For Each triangle As ModelTriangle In element.Triangles
            Dim points As ModelPoint3() = New ModelPoint3() {
                frame.ToLocal(triangle.A),
                frame.ToLocal(triangle.B),
                frame.ToLocal(triangle.C)
            }

            ' All three vertices of every triangle are candidates; vertices shared by triangles
            ' are simply compared again.
            For Each point As ModelPoint3 In points
                If best Is Nothing OrElse
                   BetterWitness(point, best, feature) Then

                    best = point
                End If
            Next
        Next

        ' An element without triangles has no witness point.
        If best Is Nothing Then
            Throw New InvalidOperationException(
                "Не найдены вершины размерной привязки.")
        End If

        Return best
    End Function

    Private Shared Function BetterWitness(
        ByVal candidate As ModelPoint3,
        ByVal current As ModelPoint3,
        ByVal feature As SemanticFeatureReference) As Boolean

        Dim candidateValue As Double = AxisValue(candidate, feature.Axis)
        Dim currentValue As Double = AxisValue(current, feature.Axis)

        ' The extreme value along the feature's axis decides first; ties are broken by fixed rules
        ' so the same vertex is chosen regardless of triangle order.
        If candidateValue <> currentValue Then
            Return If(feature.Extremum = SemanticExtremum.Minimum,
                      candidateValue < currentValue,
                      candidateValue > currentValue)
        End If

        ' For an X feature, ties prefer the lower Z and then the lower Y, so the dimension is
        ' anchored at the bottom of the matching edge.
        If feature.Axis = SemanticAxis.X Then
            If candidate.Z <> current.Z Then
                Return candidate.Z < current.Z
            End If

            Return candidate.Y < current.Y
        End If

        ' For a Z feature, ties prefer the larger X and then the lower Y, on the side where the
        ' vertical dimension line is placed.
        If feature.Axis = SemanticAxis.Z Then
            If candidate.X <> current.X Then
                Return candidate.X > current.X
            End If

            Return candidate.Y < current.Y
        End If

        ' For any other axis, ties prefer the lower X.
        Return candidate.X < current.X
    End Function

    Private Shared Function AxisValue(
        ByVal point As ModelPoint3,
        ByVal axis As SemanticAxis) As Double

        Select Case axis
            Case SemanticAxis.X
                Return point.X
            Case SemanticAxis.Y
                Return point.Y
            Case SemanticAxis.Z
                Return point.Z
            Case Else
                Throw New ArgumentOutOfRangeException(NameOf(axis))
        End Select
    End Function

    Private Shared Function ElementBounds(
        ByVal bindingId As String,
        ByVal elements As IDictionary(Of String, SourceElementSnapshot),
        ByVal frame As SourceFrame) _
        As LocalBounds

        ' The binding must be present in the model-element map; otherwise this throws like
        ' ResolveWitness.
        Dim element As SourceElementSnapshot = Nothing
        If Not elements.TryGetValue(bindingId, element) Then
            Throw New InvalidOperationException(
                "Не найдена привязка " + bindingId + ".")
        End If

        Return SupportSheetRenderer.LocalModelBounds(
            New SourceElementSnapshot() {element},
            frame)
    End Function

    Private Shared Function LocalModelBounds(
        ByVal elements As IEnumerable(Of SourceElementSnapshot),
        ByVal frame As SourceFrame) _
        As LocalBounds

        ' Stays Nothing when no model triangle is found, which CreateFittedViews treats as no
        ' front geometry.
        Dim bounds As LocalBounds = Nothing

        For Each element As SourceElementSnapshot In elements
            If element.Reference.Representation <>
               SourceRepresentation.Model Then

                Continue For
            End If

            For Each triangle As ModelTriangle In element.Triangles
                If bounds Is Nothing Then
                    bounds = New LocalBounds()
                End If

                ' Only local X and Z are kept, matching the front view's plane.
                bounds.Include(frame.ToLocal(triangle.A))
                bounds.Include(frame.ToLocal(triangle.B))
                bounds.Include(frame.ToLocal(triangle.C))
            Next
        Next

        Return bounds
    End Function

    Private Shared Function LocalSectionBounds(
        ByVal capture As SourceCapture,
        ByVal study As SupportDrawingStudySession) As LocalBounds

        Dim displays As Dictionary(Of String, SupportElementDisplay) =
            study.Displays.
                ToDictionary(
                    Function(item As SupportElementDisplay) item.BindingId,
                    StringComparer.Ordinal)
        ' Stays Nothing when nothing is cut, so fitting falls back to the configured section
        ' scale.
        Dim bounds As LocalBounds = Nothing

        For Each element As SourceElementSnapshot In capture.Elements
            If element.Reference.Representation <> SourceRepresentation.Model Then
                Continue For
            End If

            Dim display As SupportElementDisplay = Nothing
            If Not displays.TryGetValue(element.Reference.RawElementId, display) OrElse
               Not display.IncludeInSection Then

                Continue For
            End If

            ' Uses the same local triangles, cut position and cut permission as AddSection, so the
            ' fitting estimate matches what will be drawn; contour points are (x, z) pairs in
            ' metres.
            For Each contour As BridgeSectionContour In SupportDrawingGeometry.ProjectSection(
                ToLocalTriangles(element.Triangles, capture.Frame),
                study.SectionView.SectionYMetres,
                True,
                display.AllowCut)
                For Each point As Double() In contour.Points
                    If bounds Is Nothing Then
                        bounds = New LocalBounds()
                    End If

                    bounds.Include(point(0), point(1))
                Next
            Next
        Next

        Return bounds
    End Function

    Private Shared Function FitView(
        ByVal viewId As String,
        ByVal kind As SupportViewKind,
        ByVal bounds As LocalBounds,
        ByVal zone As RectangleF,
        ByVal sectionYMetres As Double,
        ByVal style As CubeDrawingStyle,
        ByVal reserveDimensions As Boolean) As SupportViewDefinition

        Dim horizontalReserve As Double =
            If(reserveDimensions,
               style.VerticalDimensionOffsetMm +
               style.DimensionTextHeightMm +
               style.TextGapMm + 8.0R,
               8.0R)
        Dim verticalReserve As Double =
            If(reserveDimensions,
               style.HorizontalDimensionOffsetMm +
               style.DimensionTextHeightMm +
               style.TextGapMm + 8.0R,
               8.0R)
        Dim availableWidth As Double =
            Math.Max(1.0R, zone.Width - horizontalReserve)
        Dim availableHeight As Double =
            Math.Max(
                1.0R,
                zone.Height - verticalReserve -
                style.NoteTextHeightMm - 8.0R)
        Dim scale As Double = SupportDrawingStudySession.SelectScaleDenominator(
            bounds.MaximumX - bounds.MinimumX,
            bounds.MaximumZ - bounds.MinimumZ,
            availableWidth,
            availableHeight)
        Dim centerX As Double = (bounds.MinimumX + bounds.MaximumX) * 0.5R
        Dim centerZ As Double = (bounds.MinimumZ + bounds.MaximumZ) * 0.5R
        Dim zoneCenterX As Double = zone.Left + zone.Width * 0.5R
        Dim zoneCenterY As Double = zone.Top + zone.Height * 0.5R

        Return New SupportViewDefinition(
            viewId,
            kind,
            New PaperPoint2(
                zoneCenterX - centerX * 1000.0R / scale,
                297.0R - zoneCenterY + centerZ * 1000.0R / scale),
            scale,
            sectionYMetres)
    End Function

    Private Shared Function HasVisibleDimensions(
        ByVal study As SupportDrawingStudySession) As Boolean

        Return study.Document.Dimensions.Any(
            Function(item As DrawingDimensionIntent) _
                study.IsDimensionVisible(item.DimensionId))
    End Function

    Private Shared Function ToLocalTriangles(
        ByVal triangles As IEnumerable(Of ModelTriangle),
        ByVal frame As SourceFrame) As List(Of Double())

        Dim result As New List(Of Double())()

        For Each triangle As ModelTriangle In triangles
            Dim a As ModelPoint3 = frame.ToLocal(triangle.A)
            Dim b As ModelPoint3 = frame.ToLocal(triangle.B)
            Dim c As ModelPoint3 = frame.ToLocal(triangle.C)

            ' Flat layout of nine values per triangle: a, b, c, each as X, Y, Z in the local
            ' frame.
            result.Add(New Double() {a.X, a.Y, a.Z, b.X, b.Y, b.Z, c.X, c.Y, c.Z})
        Next

        Return result
    End Function

    ''' <summary>
    ''' Удаляет повторяющиеся соседние точки и дубликат замыкания, не теряя
    ''' ни одной уникальной точки исходной границы.
    ''' </summary>
    Private Shared Function NormalizeLoop(ByVal points As PaperPoint2()) _
        As PaperPoint2()

        ' Example: [A, A, B, C, A] becomes [A, B, C]. A null point throws instead of being
        ' skipped.
        Dim result As New List(Of PaperPoint2)()

        For Each point As PaperPoint2 In points
            If point Is Nothing Then
                Throw New ArgumentException(
                    "Контур штриховки содержит пустую точку.",
                    NameOf(points))
            End If

            If result.Count = 0 OrElse
               DistanceSquared(result(result.Count - 1), point) >
                (CoordinateTolerance * CoordinateTolerance) Then

                result.Add(point)
            End If
        Next

        ' Only one closing duplicate is removed. A loop that collapses to one point stays a single
        ' point and is later dropped for having fewer than three.
        If result.Count > 1 AndAlso
           DistanceSquared(result(0), result(result.Count - 1)) <=
                (CoordinateTolerance * CoordinateTolerance) Then

            result.RemoveAt(result.Count - 1)
        End If

        Return result.ToArray()
    End Function

    Private Shared Function DistanceSquared(
        ByVal first As PaperPoint2,
        ByVal second As PaperPoint2) As Double

        Dim dx As Double = second.X - first.X
        Dim dy As Double = second.Y - first.Y
        ' Compared with the squared tolerance, so no square root is needed.
        Return dx * dx + dy * dy
    End Function

    Private Shared Function Angle(
        ByVal a As PaperPoint2,
        ByVal b As PaperPoint2) As Double

        ' Direction from a toward b in degrees, in the range −180 to 180; for example (0, 0) to
        ' (0, 5) gives 90.
        Return Math.Atan2(b.Y - a.Y, b.X - a.X) *
               180.0R / Math.PI
    End Function

    Private Shared Function PointInside(
        ByVal r As RectangleF,
        ByVal p As PaperPoint2,
        ByVal inset As Double) As Boolean

        ' Shrinks the rectangle by inset on every side and then allows 0.02 mm of slack.
        Return p.X >= r.Left + inset - 0.02R AndAlso
               p.X <= r.Right - inset + 0.02R AndAlso
               p.Y >= r.Top + inset - 0.02R AndAlso
               p.Y <= r.Bottom - inset + 0.02R
    End Function

    Private Shared Function Contains(
        ByVal outer As RectangleF,
        ByVal inner As RectangleF) As Boolean

        ' Same 0.02 mm slack as PointInside, so boxes that touch the frame through float rounding
        ' are not flagged.
        Return inner.Left >= outer.Left - 0.02F AndAlso
               inner.Right <= outer.Right + 0.02F AndAlso
               inner.Top >= outer.Top - 0.02F AndAlso
               inner.Bottom <= outer.Bottom + 0.02F
    End Function

    Private Shared Sub AddWarning(
        ByVal document As SheetDocument,
        ByVal message As String)

        ' Exact string comparison drops repeated messages, so a warning produced by many
        ' primitives appears once in the document and in the fingerprint.
        If Not document.Warnings.Contains(message) Then
            document.Warnings.Add(message)
        End If
    End Sub

    Private Shared Function Finite(ByVal value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

    Private Shared Function Number(ByVal value As Double) As String
        ' Round-trip formatting with the invariant culture, so the fingerprint does not depend on
        ' the machine's locale.
        Return value.ToString("R", CultureInfo.InvariantCulture)
    End Function

    Private Shared Function ScaleLabel(ByVal value As Double) As String
        ' At most three decimals and no trailing zeros, for example 100 gives "100" and 12.5 gives
        ' "12.5".
        Return value.ToString("0.###", CultureInfo.InvariantCulture)
    End Function

    Private Sub ValidateOwnedResult(ByVal result As SupportSheetBuildResult)
        If result Is Nothing Then
            Throw New ArgumentNullException(NameOf(result))
        End If

        ' The result must point back to this exact instance; a sheet built by another renderer is
        ' rejected even if it holds the same content.
        If Not ReferenceEquals(result.OwnerForValidation, Me) Then
            Throw New ArgumentException(
                "Результат создан другим экземпляром renderer-а.",
                NameOf(result))
        End If

        If result.IsDisposed Then
            Throw New ObjectDisposedException("SupportSheetBuildResult")
        End If
    End Sub

    Private Sub ThrowIfDisposed()
        If disposedValue Then
            Throw New ObjectDisposedException(NameOf(SupportSheetRenderer))
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' A second call does nothing. The first clears the projection cache and disposes the paper
        ' renderer; later calls to public members throw.
        If disposedValue Then
            Return
        End If

        disposedValue = True
        hiddenLineCapture = Nothing
        cachedHiddenLineOutcome = Nothing
        paperRenderer.Dispose()
    End Sub

    ''' <summary>
    ''' Result of one front projection: segments and quality notes on success, or empty lists with
    ''' Failure set.
    ''' </summary>
    Private NotInheritable Class HiddenLineOutcome
        Friend ReadOnly Segments As IReadOnlyList(Of SupportHiddenLineSegment)
        Friend ReadOnly QualityNotes As IReadOnlyList(Of String)
        Friend ReadOnly Failure As Exception

        Friend Sub New(
            ByVal segmentsValue As IReadOnlyList(Of SupportHiddenLineSegment),
            ByVal qualityNotesValue As IReadOnlyList(Of String),
            ByVal failureValue As Exception)

            Segments = segmentsValue
            QualityNotes = qualityNotesValue
            Failure = failureValue
        End Sub
    End Class

    ''' <summary>
    ''' Side record of one build. It lists the content primitives to check and tracks four boxes:
    ''' geometry-only and full-content boxes for the front view and the section. Each box is Nothing
    ''' until its first point or box arrives.
    ''' </summary>
    Private NotInheritable Class SupportLayoutData
        Friend ReadOnly ContentLines As New List(Of SheetLine)()
        Friend ReadOnly ContentPolygons As New List(Of SheetPolygon)()
        Friend ReadOnly ContentGlyphs As New List(Of SheetGlyphPath)()

        Friend Property FrontBounds As RectangleF?
        Friend Property SectionBounds As RectangleF?
        Friend Property FrontContentBounds As RectangleF?
        Friend Property SectionContentBounds As RectangleF?

        Friend Sub IncludeFront(ByVal point As PaperPoint2)
            FrontBounds = SupportLayoutData.Include(FrontBounds, point)
        End Sub

        Friend Sub IncludeSection(ByVal point As PaperPoint2)
            SectionBounds = SupportLayoutData.Include(SectionBounds, point)
        End Sub

        Friend Sub IncludeFrontContent(ByVal point As PaperPoint2)
            FrontContentBounds = SupportLayoutData.Include(FrontContentBounds, point)
        End Sub
        Friend Sub IncludeFrontContent(ByVal bounds As RectangleF)
            FrontContentBounds = SupportLayoutData.Include(
                FrontContentBounds,
                bounds)
        End Sub

        Friend Sub IncludeSectionContent(ByVal point As PaperPoint2)
            SectionContentBounds = SupportLayoutData.Include(SectionContentBounds, point)
        End Sub
        Friend Sub IncludeSectionContent(ByVal bounds As RectangleF)
            SectionContentBounds = SupportLayoutData.Include(
                SectionContentBounds,
                bounds)
        End Sub

        Private Shared Function Include(
            ByVal bounds As RectangleF?,
            ByVal point As PaperPoint2) As RectangleF

            ' The first point yields a zero-size box at that point, and later points only widen
            ' it; coordinates are narrowed to Single.
            If bounds Is Nothing Then
                Return RectangleF.FromLTRB(CType(point.X, Single), CType(point.Y, Single),
                                    CType(point.X, Single), CType(point.Y, Single))
            End If

            Return RectangleF.FromLTRB(
                Math.Min(CType(bounds, RectangleF).Left, CType(point.X, Single)),
                Math.Min(CType(bounds, RectangleF).Top, CType(point.Y, Single)),
                Math.Max(CType(bounds, RectangleF).Right, CType(point.X, Single)),
                Math.Max(CType(bounds, RectangleF).Bottom, CType(point.Y, Single)))
        End Function

        Private Shared Function Include(
            ByVal bounds As RectangleF?,
            ByVal added As RectangleF) As RectangleF

            ' Merging into a missing box returns the added box unchanged.
            If bounds Is Nothing Then
                Return added
            End If

            Return RectangleF.FromLTRB(
                Math.Min(CType(bounds, RectangleF).Left, added.Left),
                Math.Min(CType(bounds, RectangleF).Top, added.Top),
                Math.Max(CType(bounds, RectangleF).Right, added.Right),
                Math.Max(CType(bounds, RectangleF).Bottom, added.Bottom))
        End Function
    End Class

    ''' <summary>
    ''' Model-space box in the local X–Z plane. It starts at infinities so the first Include sets
    ''' all four limits.
    ''' </summary>
    Private NotInheritable Class LocalBounds
        Friend MinimumX As Double = Double.PositiveInfinity
        Friend MaximumX As Double = Double.NegativeInfinity
        Friend MinimumZ As Double = Double.PositiveInfinity
        Friend MaximumZ As Double = Double.NegativeInfinity

        Friend Sub Include(ByVal point As ModelPoint3)
            Include(point.X, point.Z)
        End Sub

        Friend Sub Include(ByVal x As Double, ByVal z As Double)
            MinimumX = Math.Min(MinimumX, x)
            MaximumX = Math.Max(MaximumX, x)
            MinimumZ = Math.Min(MinimumZ, z)
            MaximumZ = Math.Max(MaximumZ, z)
        End Sub
    End Class
End Class
End Namespace
