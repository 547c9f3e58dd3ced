' Converts sheet documents into a multi-layout DWG drawing and writes it through the DWG export
' provider. Each page becomes a paper-space layout sized to its page format. Analytic curves
' become circles, arcs or ellipses after single-precision checks, lines become filled strips,
' polygons become triangle fans, and glyph outlines become solid hatches with wipeouts behind
' them. Every curve is first turned into a validated plan, so a rejected curve fails before any
' entity exists, and entity lists are disposed on failure until a layout holds them. Both export
' paths write a uniquely named temporary file beside the target, check that it is non-empty and
' then commit it; the snapshot path also revalidates the snapshot and calls optional checkpoints
' between stages.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.IO
Imports Topomatic.Acax.Export
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities

Namespace DrawingCore
Public NotInheritable Class WorkingDrawingDwgExporter

    ''' <summary>
    ''' Tolerance passed to GraphicsPath.Flatten in FlattenContours, so glyph curves are replaced by
    ''' chords that deviate from them by at most this amount in page units.
    ''' </summary>
    Private Const FlatteningToleranceMm As Single = 0.001F
    ''' <summary>
    ''' Shared distance and cross-product tolerance: consecutive glyph points closer than this are
    ''' merged, and the segment and point-in-polygon tests treat values within it as touching.
    ''' </summary>
    Private Const GeometryTolerance As Double = 1.0E-07
    ''' <summary>
    ''' Cap on entities per page, two million; BuildCurvePlans checks it before adding segment
    ''' counts, and EnsureEntityBudget checks it after each entity is added.
    ''' </summary>
    Private Const MaximumGeneratedEntities As Integer = 2 * 1000 * 1000
    ''' <summary>
    ''' Full turn in radians, the period of every native curve parameter used below.
    ''' </summary>
    Private Const TwoPi As Double = Math.PI * 2.0
    ''' <summary>
    ''' Largest allowed combined error, in millimetres, between an ellipse and its single-precision
    ''' DWG form; ValidateEllipseRepresentation sums the axis-ratio and endpoint errors against it.
    ''' </summary>
    Private Const MaximumNativeCurveErrorMm As Double = 0.0045
    ''' <summary>
    ''' Allowed lineweight codes. NativeLineweight matches a curve thickness against each code
    ''' divided by 100, so a thickness of 0.25 maps to code 25, and any value between codes is
    ''' rejected.
    ''' </summary>
    Private Shared ReadOnly SupportedLineweightCodes As Integer() = {
        5, 9, 13, 15, 18, 20, 25, 30, 35, 40, 50, 53, 60, 70, 80, 90,
        100, 106, 120, 140, 158, 200, 211}

    ''' <summary>
    ''' Curve interval in the ellipse's native parameter space, as produced by
    ''' CanonicalCurveInterval: the start is normalised into [0, 2π) and the sweep is always
    ''' positive.
    ''' </summary>
    Private NotInheritable Class NativeCurveInterval

        Friend Sub New(startParameter As Double, sweepParameter As Double)
            Me.StartParameter = startParameter
            Me.SweepParameter = sweepParameter
        End Sub

        Friend ReadOnly Property StartParameter As Double
        Friend ReadOnly Property SweepParameter As Double
    End Class
    ''' <summary>
    ''' One piece of a curve emitted as a single entity: a full circle or ellipse spanning 0 to 2π
    ''' when IsFull is set, otherwise an arc whose end lies at most π/2 after its start and never
    ''' past 2π.
    ''' </summary>
    Private NotInheritable Class NativeCurveSegment

        Friend Sub New(isFull As Boolean, startParameter As Double, endParameter As Double)
            Me.IsFull = isFull
            Me.StartParameter = startParameter
            Me.EndParameter = endParameter
        End Sub

        Friend ReadOnly Property IsFull As Boolean
        Friend ReadOnly Property StartParameter As Double
        Friend ReadOnly Property EndParameter As Double
    End Class

    ''' <summary>
    ''' Everything needed to create the entities of one sheet curve, gathered and validated before
    ''' any entity exists; NativeMinorRatio is the single-precision axis ratio and stays zero for
    ''' circles.
    ''' </summary>
    Private NotInheritable Class NativeCurvePlan

        Friend Sub New(
            decomposition As SheetEllipseDecomposition,
            isCircle As Boolean,
            circleRadius As Double,
            nativeMinorRatio As Double,
            weight As Lineweight,
            strokeRgb As Integer?,
            segments As IReadOnlyList(Of NativeCurveSegment))

            Me.Decomposition = decomposition
            Me.IsCircle = isCircle
            Me.CircleRadius = circleRadius
            Me.NativeMinorRatio = nativeMinorRatio
            Me.Weight = weight
            Me.StrokeRgb = strokeRgb
            Me.Segments = segments
        End Sub

        Friend ReadOnly Property Decomposition As SheetEllipseDecomposition
        Friend ReadOnly Property IsCircle As Boolean
        Friend ReadOnly Property CircleRadius As Double
        Friend ReadOnly Property NativeMinorRatio As Double
        Friend ReadOnly Property Weight As Lineweight
        Friend ReadOnly Property StrokeRgb As Integer?
        Friend ReadOnly Property Segments As IReadOnlyList(Of NativeCurveSegment)
    End Class

    ''' <summary>
    ''' Private constructor: the exporter is used only through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' True only when a DWG provider is registered and its extension, with or without a leading
    ''' dot, equals .dwg; unlike the export paths, this returns False instead of throwing.
    ''' </summary>
    Public Shared ReadOnly Property IsAvailable As Boolean
        Get
            Return Provider("DWG", ".dwg", throwIfMissing:=False) IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Public entry point for a publish snapshot, with no checkpoint callback.
    ''' </summary>
    Public Shared Sub Export(path As String, snapshot As WorkingDrawingBookPublishSnapshot)
        ExportNative(path, snapshot, "DWG", ".dwg", checkpoint:=Nothing)
    End Sub

    ''' <summary>
    ''' Exports standalone pages that are not tied to a book snapshot, so nothing is revalidated
    ''' between stages, and the file is committed by CommitStandaloneFile.
    ''' </summary>
    Public Shared Sub ExportPages(
        path As String,
        pages As IReadOnlyList(Of SheetDocument))

        ' The path is checked before the pages are cloned, so a blank path fails with nothing to
        ' dispose.
        If String.IsNullOrWhiteSpace(path) Then
            Throw New ArgumentException("Не указан путь экспорта.", NameOf(path))
        End If

        ' Pages are cloned and validated first; the clones are owned here and disposed by the
        ' outer Finally whether the export succeeds or fails.
        Dim validatedPages As List(Of SheetDocument) =
            BridgeConeDetailPageValidator.CloneValidated(pages)
        Try
            ' Resolving the full path first gives the directory to check and the base name for the
            ' temporary file.
            Dim fullPath As String = System.IO.Path.GetFullPath(path)
            Dim directoryPath As String = System.IO.Path.GetDirectoryName(fullPath)
            If String.IsNullOrEmpty(directoryPath) OrElse Not Directory.Exists(directoryPath) Then
                Throw New DirectoryNotFoundException("Каталог экспорта не найден.")
            End If
            Dim exportProvider As DrawingExportProvider =
                Provider("DWG", ".dwg", throwIfMissing:=True)
            ' The temporary file sits in the target directory and is named after the target, plus
            ' a random 32-digit GUID and .tmp.dwg. This keeps it on the target's volume for the
            ' later replace or move and keeps concurrent exports from colliding.
            Dim temporaryPath As String =
                System.IO.Path.Combine(
                    directoryPath,
                    System.IO.Path.GetFileNameWithoutExtension(fullPath) &
                    "." & Guid.NewGuid().ToString("N") & ".tmp.dwg")
            Try
                ' The drawing is disposed as soon as the provider has saved it, before the file is
                ' checked.
                Using drawing As Topomatic.Dwg.Drawing = CreatePagesDrawing(validatedPages)
                    exportProvider.SaveToFile(temporaryPath, drawing)
                End Using
                ' A missing or zero-length file after SaveToFile is treated as a provider failure,
                ' so an empty result never reaches the target path.
                If Not File.Exists(temporaryPath) OrElse
                   New FileInfo(temporaryPath).Length = 0L Then
                    Throw New InvalidDataException("Провайдер создал пустой файл.")
                End If
                CommitStandaloneFile(temporaryPath, fullPath)
            Finally
                ' Removes the temporary file if it is still present, whether the commit moved it
                ' away or an earlier step threw.
                If File.Exists(temporaryPath) Then File.Delete(temporaryPath)
            End Try
        Finally
            BridgeConeDetailPageValidator.DisposeAll(validatedPages)
        End Try
    End Sub

    ''' <summary>
    ''' Same as the public Export, but lets a caller observe or interrupt the named stages through
    ''' the checkpoint callback.
    ''' </summary>
    Friend Shared Sub Export(
        path As String,
        snapshot As WorkingDrawingBookPublishSnapshot,
        checkpoint As Action(Of String))

        ExportNative(path, snapshot, "DWG", ".dwg", checkpoint)
    End Sub

    ''' <summary>
    ''' Builds every paper-space entity of one page in a fixed order: curves, line strips, polygon
    ''' triangles, paper backgrounds and finally glyph hatches. The returned entities belong to the
    ''' caller; if any step throws, every entity created so far is disposed before rethrowing.
    ''' </summary>
    Friend Shared Function CreatePageEntities(
        document As SheetDocument) As IReadOnlyList(Of DwgEntity)

        If document Is Nothing Then Throw New ArgumentNullException(NameOf(document))

        ' All curve plans are built and validated before the first entity is created, so an
        ' unsupported thickness or precision fails with nothing to clean up.
        Dim curvePlans As IReadOnlyList(Of NativeCurvePlan) =
            BuildCurvePlans(document.Curves)
        Dim result As New List(Of DwgEntity)
        Try
            For Each plan In curvePlans
                For Each entity In CreateCurveEntities(plan)
                    result.Add(entity)
                    EnsureEntityBudget(result.Count)
                Next
            Next

            For Each line In document.Lines
                ' Hidden lines are split into dash pieces here, and each piece becomes its own
                ' filled strip.
                For Each segment In ExplicitSegments(line, document.Style)
                    result.Add(CreateStroke(segment))
                    EnsureEntityBudget(result.Count)
                Next
            Next

            ' Each polygon is filled as a fan of triangles sharing its first point; n points yield
            ' n − 2 solids, for example 4 points give (0,1,2) and (0,2,3).
            For Each polygon In document.Polygons
                If polygon.Points Is Nothing OrElse polygon.Points.Length < 3 Then
                    Throw New InvalidDataException(
                        "Многоугольник листа не содержит контура.")
                End If

                For index As Integer = 1 To polygon.Points.Length - 2
                    result.Add(CreateSolid(
                        polygon.Points(0),
                        polygon.Points(index),
                        polygon.Points(index + 1)))
                    EnsureEntityBudget(result.Count)
                Next
            Next

            ' All paper backgrounds are added in a separate pass before any glyph hatch, so every
            ' wipeout precedes every hatch in the entity list.
            For Each textPath In document.TextPaths
                If textPath.HasPaperBackground Then
                    result.Add(CreatePaperBackground(textPath.PaperBackgroundBounds))
                    EnsureEntityBudget(result.Count)
                End If
            Next

            For Each textPath In document.TextPaths
                ' A text path is skipped only when it has neither outline points nor visible text;
                ' any other path goes to CreateGlyphHatch, which rejects an outline with no
                ' points.
                If textPath.Path.PointCount = 0 AndAlso
                   String.IsNullOrWhiteSpace(textPath.Text) Then
                    Continue For
                End If
                result.Add(CreateGlyphHatch(textPath))
                EnsureEntityBudget(result.Count)
            Next
            Return result.AsReadOnly()
        Catch
            For Each entity In result
                entity.Dispose()
            Next
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Builds one layout per page for ExportPages, mirroring CreateDrawingSnapshot without snapshot
    ''' validation or checkpoints. The caller owns the returned drawing, and it is disposed here if
    ''' any page fails.
    ''' </summary>
    Private Shared Function CreatePagesDrawing(
        pages As IReadOnlyList(Of SheetDocument)) As Topomatic.Dwg.Drawing

        Dim drawing As New Topomatic.Dwg.Drawing()
        Try
            ' Wipeout display is switched off for the whole drawing as soon as any glyph on any
            ' page carries a paper background.
            If pages.Any(Function(page)
                             Return page.TextPaths.Any(Function(glyph)
                                                            Return glyph.HasPaperBackground
                                                        End Function)
                         End Function) Then
                drawing.DisplayWipeout = False
            End If
            ' Removes every paper layout the new drawing starts with and keeps only model space;
            ' walking backwards keeps the indices valid while items are removed.
            For index As Integer = drawing.Layouts.Count - 1 To 0 Step -1
                If Not drawing.Layouts(index).IsModel Then
                    drawing.Layouts.RemoveAt(index)
                End If
            Next
            Dim firstLayout As DwgLayout = Nothing
            For pageIndex As Integer = 0 To pages.Count - 1
                Dim page As SheetDocument = pages(pageIndex)
                ' Layouts are named Лист 1, Лист 2 and so on with invariant digits, and Index
                ' follows the same one-based page order.
                Dim layout As DwgLayout =
                    drawing.Layouts.Add(
                        "Лист " & (pageIndex + 1).ToString(
                            Globalization.CultureInfo.InvariantCulture))
                layout.Index = pageIndex + 1
                ' Штамп, рамку и сами ограничения страницы уже содержит листовой
                ' документ. Dynamic DWG paper margins внешнего CAD не переносятся
                ' в контентные координаты DXF/DWG и создавали ложное смещение.
                layout.DisplayMargin = False
                ' Paper size comes straight from the page format in millimetres, narrowed to
                ' single precision.
                layout.PaperWidth = CSng(page.RenderSpec.PageFormat.WidthMm)
                layout.PaperHeight = CSng(page.RenderSpec.PageFormat.HeightMm)
                layout.LeftMargin = 0.0F
                layout.RightMargin = 0.0F
                layout.TopMargin = 0.0F
                layout.BottomMargin = 0.0F
                layout.PaperImageOrigin = New Vector2D(0.0R, 0.0R)
                If firstLayout Is Nothing Then firstLayout = layout
                AttachPageEntities(drawing, layout, CreatePageEntities(page))
            Next
            ' The first page's layout becomes the active one.
            drawing.ActiveLayout = firstLayout
            Return drawing
        Catch
            drawing.Dispose()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Publishes the finished temporary file. File.Replace swaps it over an existing target without
    ''' a backup copy and ignores metadata errors; File.Move is used when there is no target yet.
    ''' </summary>
    Private Shared Sub CommitStandaloneFile(
        temporaryPath As String,
        fullPath As String)

        If File.Exists(fullPath) Then
            File.Replace(temporaryPath, fullPath, Nothing, True)
        Else
            File.Move(temporaryPath, fullPath)
        End If
    End Sub

    ''' <summary>
    ''' Snapshot export pipeline. The snapshot is validated again before building, between building
    ''' and saving, after the file is written and before each later checkpoint, so an invalidated
    ''' snapshot stops the export before the file is committed. Checkpoints fire in the order
    ''' before-start, after-page:N for each page, before-replace and before-commit.
    ''' </summary>
    Friend Shared Sub ExportNative(
        path As String,
        snapshot As WorkingDrawingBookPublishSnapshot,
        aliasValue As String,
        expectedExtension As String,
        checkpoint As Action(Of String))

        ' The snapshot is validated before the path, so a detached or rejected snapshot is
        ' reported even when the path is also blank.
        Validate(snapshot)

        If String.IsNullOrWhiteSpace(path) Then
            Throw New ArgumentException("Не указан путь экспорта.", NameOf(path))
        End If

        ' The provider is resolved before any file work, so a missing DWG provider fails without
        ' touching the directory.
        Dim exportProvider As DrawingExportProvider =
            Provider(aliasValue, expectedExtension, throwIfMissing:=True)

        Dim fullPath As String = System.IO.Path.GetFullPath(path)
        Dim directoryPath As String = System.IO.Path.GetDirectoryName(fullPath)
        If String.IsNullOrEmpty(directoryPath) OrElse Not Directory.Exists(directoryPath) Then
            Throw New DirectoryNotFoundException("Каталог экспорта не найден.")
        End If

        InvokeCheckpoint(checkpoint, "before-start")
        Validate(snapshot)

        ' Uses the same temporary naming as ExportPages, but ends in the expected extension, for
        ' example .tmp.dwg.
        Dim temporaryPath As String =
            System.IO.Path.Combine(
                directoryPath,
                System.IO.Path.GetFileNameWithoutExtension(fullPath) &
                "." & Guid.NewGuid().ToString("N") & ".tmp" & expectedExtension)

        Try
            ' Validation runs between building and saving, so a snapshot that stops being valid
            ' during the build is never saved.
            Using drawing As Topomatic.Dwg.Drawing = CreateDrawingSnapshot(snapshot, checkpoint)
                Validate(snapshot)
                exportProvider.SaveToFile(temporaryPath, drawing)
            End Using

            If Not File.Exists(temporaryPath) OrElse New FileInfo(temporaryPath).Length = 0L Then
                Throw New InvalidDataException("Провайдер создал пустой файл.")
            End If

            Validate(snapshot)
            InvokeCheckpoint(checkpoint, "before-replace")
            Validate(snapshot)
            InvokeCheckpoint(checkpoint, "before-commit")
            ' The final replace is delegated to the snapshot's owner, which receives both paths;
            ' the Finally below then removes the temporary file if it remains.
            snapshot.Owner.CommitExportSnapshotFile(snapshot, temporaryPath, fullPath)
        Finally
            If File.Exists(temporaryPath) Then File.Delete(temporaryPath)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the drawing for a publish snapshot with one layout per page, validating the snapshot
    ''' before each page and after each page's checkpoint. The caller owns the returned drawing, and
    ''' it is disposed here on any exception.
    ''' </summary>
    Friend Shared Function CreateDrawingSnapshot(
        snapshot As WorkingDrawingBookPublishSnapshot,
        checkpoint As Action(Of String)) As Topomatic.Dwg.Drawing
        Validate(snapshot)
        Dim drawing As New Topomatic.Dwg.Drawing()
        Try
            If snapshot.Pages.Any(Function(page)
                                      Return page.Document.TextPaths.Any(Function(glyph) glyph.HasPaperBackground)
                                  End Function) Then
                drawing.DisplayWipeout = False
            End If
            For index As Integer = drawing.Layouts.Count - 1 To 0 Step -1
                If Not drawing.Layouts(index).IsModel Then
                    drawing.Layouts.RemoveAt(index)
                End If
            Next
            Dim firstLayout As DwgLayout = Nothing
            For pageIndex As Integer = 0 To snapshot.Pages.Count - 1
                ' Revalidated before each page, so a snapshot that stops being valid halts the
                ' build at a page boundary.
                Validate(snapshot)
                Dim page As WorkingDrawingBookPublishPage = snapshot.Pages(pageIndex)
                Dim layout As DwgLayout =
                    drawing.Layouts.Add(
                        "Лист " & (pageIndex + 1).ToString(
                            Globalization.CultureInfo.InvariantCulture))
                layout.Index = pageIndex + 1
                ' Рамка, штамп и сами поля относятся к эталонному листу и уже
                ' являются частью страничных координат. Не передаём динамические
                ' поля DWG-шаблона, иначе они добавляются на Paper-space не в ту
                ' точку и DXF получает ложный лишний прямоугольник.
                layout.DisplayMargin = False
                layout.PaperWidth = CSng(page.RenderSpec.PageFormat.WidthMm)
                layout.PaperHeight = CSng(page.RenderSpec.PageFormat.HeightMm)
                layout.LeftMargin = 0.0F
                layout.RightMargin = 0.0F
                layout.TopMargin = 0.0F
                layout.BottomMargin = 0.0F
                layout.PaperImageOrigin = New Vector2D(0.0R, 0.0R)
                If firstLayout Is Nothing Then firstLayout = layout
                ' Entities that reach the layout are left to the drawing, and AttachPageEntities
                ' disposes the rest if adding fails.
                Dim entities As IReadOnlyList(Of DwgEntity) = CreatePageEntities(page.Document)
                AttachPageEntities(drawing, layout, entities)
                ' Checkpoint named after-page:1, after-page:2 and so on, fired once each page's
                ' entities are attached.
                InvokeCheckpoint(checkpoint, "after-page:" & (pageIndex + 1).ToString(Globalization.CultureInfo.InvariantCulture))
                Validate(snapshot)
            Next

            drawing.ActiveLayout = firstLayout
            Return drawing
        Catch
            drawing.Dispose()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Adds page entities to a layout's paper space in list order. Circles, arcs (DwgArc passes the
    ''' DwgCircle test) and ellipses are set to the continuous linetype at scale 1. If adding fails,
    ''' entities not yet in a database are disposed and the exception is rethrown.
    ''' </summary>
    Friend Shared Sub AttachPageEntities(
        drawing As Topomatic.Dwg.Drawing,
        layout As DwgLayout,
        entities As IReadOnlyList(Of DwgEntity))

        If drawing Is Nothing Then
            Throw New ArgumentNullException(NameOf(drawing))
        End If
        If layout Is Nothing Then Throw New ArgumentNullException(NameOf(layout))
        If entities Is Nothing Then Throw New ArgumentNullException(NameOf(entities))

        Try
            For Each entity In entities
                If TypeOf entity Is DwgCircle OrElse TypeOf entity Is DwgEllipse Then
                    entity.Linetype = drawing.Linetypes.Continuous
                    entity.LinetypeScale = 1.0R
                End If
                layout.PaperSpace.Add(entity)
            Next
        Catch
            DisposeDetachedEntities(entities)
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Disposes only the entities whose Database is still Nothing and skips null items, so entities
    ''' already added to a drawing are left to it.
    ''' </summary>
    Private Shared Sub DisposeDetachedEntities(
        entities As IEnumerable(Of DwgEntity))

        For Each entity In entities
            If entity IsNot Nothing AndAlso entity.Database Is Nothing Then
                entity.Dispose()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Turns each sheet curve into a NativeCurvePlan: a lineweight, an ellipse decomposition, a
    ''' circle test, and its painted spans split into native segments. A full span becomes one
    ''' 0-to-2π segment, and a partial span is normalised and split into quarter-turn pieces.
    ''' Non-circular curves also have their gaps and single-precision axis ratio checked.
    ''' </summary>
    Private Shared Function BuildCurvePlans(
        curves As IEnumerable(Of SheetCurve)) As IReadOnlyList(Of NativeCurvePlan)

        Dim plans As New List(Of NativeCurvePlan)()
        Dim curveCount As Integer
        For Each curve In curves
            Dim weight As Lineweight = NativeLineweight(curve.Thickness)
            Dim ellipse As SheetEllipseDecomposition =
                SheetCurveOutputGeometry.DecomposeEllipse(curve)

            Dim circleRadius As Double
            Dim isCircle As Boolean =
                SheetCurveOutputGeometry.TryGetCircleRadius(
                    curve,
                    circleRadius)

            Dim segments As New List(Of NativeCurveSegment)()
            Dim hasFullPaintedSpan As Boolean = False
            For Each span In SheetCurveOutputGeometry.PaintedSpans(curve)
                If span.IsFull Then
                    hasFullPaintedSpan = True
                    segments.Add(
                        New NativeCurveSegment(True, 0.0R, TwoPi))
                Else
                    AddNativeCurveSegments(
                        CanonicalCurveInterval(span, ellipse),
                        segments)
                End If
            Next
            ' The budget is checked as curveCount > limit − segments.Count rather than by adding
            ' first, so the sum cannot overflow; for example, with 1,999,999 already counted, a
            ' curve with 2 more segments is rejected.
            If curveCount > MaximumGeneratedEntities - segments.Count Then
                Throw New InvalidDataException(
                    "Лист превышает ограничение числа DWG/DXF-примитивов.")
            End If
            curveCount += segments.Count
            Dim minorRatio As Double
            ' Circles skip the gap and ratio checks, so their plan carries a ratio of zero, which
            ' CreateCircleEntity never reads.
            If Not isCircle Then
                ValidateEllipsePaintedGaps(segments, hasFullPaintedSpan)
                minorRatio = ValidateEllipseRepresentation(ellipse, segments)
            End If

            plans.Add(New NativeCurvePlan(
                ellipse,
                isCircle,
                circleRadius,
                minorRatio,
                weight,
                curve.StrokeRgb,
                segments.AsReadOnly()))
        Next

        Return plans.AsReadOnly()
    End Function

    ''' <summary>
    ''' Maps a positive finite thickness to the lineweight whose code divided by 100 equals it
    ''' within 1e-12; for example 0.35 returns code 35, while 0.32 throws.
    ''' </summary>
    Private Shared Function NativeLineweight(
        thickness As Double) As Lineweight

        If Not IsFinite(thickness) OrElse thickness <= 0.0R Then
            Throw New InvalidDataException(
                "Толщина кривой должна быть конечной и положительной.")
        End If

        For Each value In SupportedLineweightCodes
            If Math.Abs(thickness - value / 100.0R) <= 0.000000000001R Then
                Return CType(value, Lineweight)
            End If
        Next

        Throw New InvalidDataException(
            "Толщина кривой не поддерживается форматом DWG/DXF.")
    End Function

    ''' <summary>
    ''' Maps a span's angles into the ellipse's native parameter space by applying the
    ''' decomposition's orientation sign and parameter offset. A negative sweep is flipped, so the
    ''' start moves back by its length: with sign −1, offset 0, start 1.0 and sweep 0.5, the result
    ''' starts at −1.5, normalised to about 4.78, with sweep 0.5.
    ''' </summary>
    Private Shared Function CanonicalCurveInterval(
        span As SheetCurve,
        decomposition As SheetEllipseDecomposition
        ) As NativeCurveInterval

        Dim startAngle As Double =
            decomposition.OrientationSign * span.StartAngleRadians +
            decomposition.ParameterOffsetRadians
        Dim sweepAngle As Double =
            decomposition.OrientationSign * span.SweepAngleRadians
        ' A zero sweep is rejected here, so every interval passed on has a strictly positive
        ' length.
        If Not IsFinite(startAngle) OrElse Not IsFinite(sweepAngle) OrElse sweepAngle = 0.0R Then
            Throw New InvalidDataException(
                "Параметры аналитической кривой недопустимы для DWG/DXF.")
        End If

        If sweepAngle < 0.0R Then
            startAngle += sweepAngle
            sweepAngle = -sweepAngle
        End If
        Return New NativeCurveInterval(NormalizeAngle(startAngle), sweepAngle)
    End Function

    ''' <summary>
    ''' Splits a normalised interval into arcs of at most π/2 that never cross 2π, wrapping to 0
    ''' once the period ends. For start 5.5 and sweep 2.0 the pieces are (5.5, 2π), about 0.78 long,
    ''' then (0, about 1.22).
    ''' </summary>
    Private Shared Sub AddNativeCurveSegments(
        interval As NativeCurveInterval,
        result As ICollection(Of NativeCurveSegment))

        Dim start As Double = interval.StartParameter
        Dim remaining As Double = interval.SweepParameter
        Do While remaining > 0.0R
            Dim untilPeriod As Double = TwoPi - start
            ' A start of 2π or more restarts at 0, so the next step may use a full period.
            If untilPeriod <= 0.0R Then
                start = 0.0R
                untilPeriod = TwoPi
            End If
            Dim [step] As Double = Math.Min(remaining, Math.Min(Math.PI / 2.0R, untilPeriod))
            If Not IsFinite([step]) OrElse [step] <= 0.0R Then
                Throw New InvalidDataException(
                    "Не удалось разделить аналитическую кривую для DWG/DXF.")
            End If
            Dim [end] As Double = start + [step]
            ' The clamp keeps rounding in start + step from pushing the end past 2π.
            If [end] > TwoPi Then [end] = TwoPi
            result.Add(New NativeCurveSegment(False, start, [end]))
            ' Exact equality means this step consumed the rest of the sweep; otherwise the next
            ' piece starts at this end, or at 0 when the end reached 2π.
            If [step] = remaining Then
                remaining = 0.0R
            Else
                remaining -= [step]
                start = If([end] = TwoPi, 0.0R, [end])
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Checks that the unpainted gaps between partial arcs stay positive after rounding to single
    ''' precision, the precision the entities store. Arcs are sorted by start and merged into one
    ''' covered run; each gap before a later arc, and the wrap-around gap from the run's end back to
    ''' its start plus 2π, must remain above zero. A curve with a full painted span has no gap to
    ''' check.
    ''' </summary>
    Private Shared Sub ValidateEllipsePaintedGaps(
        segments As IEnumerable(Of NativeCurveSegment),
        hasFullPaintedSpan As Boolean)

        If hasFullPaintedSpan Then
            Return
        End If

        Dim arcs As New List(Of NativeCurveSegment)()
        For Each segment In segments
            If Not segment.IsFull Then
                arcs.Add(segment)
            End If
        Next
        If arcs.Count = 0 Then
            Return
        End If

        arcs.Sort(Function(first, second)
                      Return first.StartParameter.CompareTo(second.StartParameter)
                  End Function)
        Dim coveredStart As Double = arcs(0).StartParameter
        Dim coveredEnd As Double = arcs(0).EndParameter
        For index As Integer = 1 To arcs.Count - 1
            Dim arc As NativeCurveSegment = arcs(index)
            ' A start beyond the covered end opens a gap, while overlapping or touching arcs only
            ' extend the run.
            If arc.StartParameter > coveredEnd Then
                EnsureRoundedPositiveGap(coveredEnd, arc.StartParameter)
                coveredEnd = arc.EndParameter
            ElseIf arc.EndParameter > coveredEnd Then
                coveredEnd = arc.EndParameter
            End If
        Next
        ' The wrap-around gap exists only when the run falls short of a full turn; for example, a
        ' run from 0.5 to 6.0 leaves about 0.78 rad, computed from the single-precision ends.
        If coveredStart + TwoPi > coveredEnd Then
            Dim finalGap As Double = CSng(coveredStart) + TwoPi - CSng(coveredEnd)
            If Not IsFinite(finalGap) OrElse finalGap <= 0.0R Then
                Throw CollapsedCurveGap()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rounds both ends to single precision before subtracting, so two distinct double angles that
    ''' round to the same float count as a collapsed gap.
    ''' </summary>
    Private Shared Sub EnsureRoundedPositiveGap(
        finish As Double,
        start As Double)

        Dim gap As Double = CDbl(CSng(start)) - CDbl(CSng(finish))
        If Not IsFinite(gap) OrElse gap <= 0.0R Then
            Throw CollapsedCurveGap()
        End If
    End Sub

    Private Shared Function CollapsedCurveGap() As InvalidDataException
        Return New InvalidDataException(
            "Положительный промежуток кривой не представим в DWG/DXF.")
    End Function

    ''' <summary>
    ''' Rounds the minor-to-major ratio to single precision and requires it to stay in (0, 1]. The
    ''' error this rounding adds, the ratio shift times the major radius, plus each arc's larger
    ''' endpoint shift times the major radius, must not exceed MaximumNativeCurveErrorMm. For
    ''' example, a major radius of 100 and a ratio shift of 1e-8 add 1e-6 mm. The rounded ratio is
    ''' returned, so the entity uses exactly the checked value.
    ''' </summary>
    Private Shared Function ValidateEllipseRepresentation(
        decomposition As SheetEllipseDecomposition,
        segments As IEnumerable(Of NativeCurveSegment)) As Double

        Dim ratio As Double =
            decomposition.MinorRadius / decomposition.MajorRadius
        ' В DXF малая/большая ось хранится single float. Любое исчезновение
        ' эллиптичности сделает низкоточную кривую полным кругом.
        Dim roundedRatio As Double = CSng(ratio)
        If Not IsFinite(roundedRatio) OrElse roundedRatio <= 0.0R OrElse
           roundedRatio > 1.0R Then
            Throw New InvalidDataException(
                "Отношение осей эллипса не представимо в DWG/DXF.")
        End If
        Dim minorAxisError As Double =
            decomposition.MajorRadius * Math.Abs(roundedRatio - ratio)
        If Not IsFinite(minorAxisError) OrElse
           minorAxisError > MaximumNativeCurveErrorMm Then
            Throw New InvalidDataException(
                "Точность осей эллипса недостаточна для DWG/DXF.")
        End If

        For Each segment In segments
            ' Full segments need no endpoint check, since their parameters are fixed at 0 and 2π.
            If segment.IsFull Then
                Continue For
            End If
            Dim start As Double = CSng(segment.StartParameter)
            Dim [end] As Double = CSng(segment.EndParameter)
            ' Rounding must leave each arc's end strictly after its start.
            If Not IsFinite(start) OrElse Not IsFinite([end]) OrElse [end] <= start Then
                Throw New InvalidDataException(
                    "Параметры дуги эллипса не представимы в DWG/DXF.")
            End If

            Dim endpointError As Double =
                decomposition.MajorRadius * Math.Max(
                    Math.Abs(start - segment.StartParameter),
                    Math.Abs([end] - segment.EndParameter))
            If Not IsFinite(endpointError) OrElse
               minorAxisError + endpointError > MaximumNativeCurveErrorMm Then
                Throw New InvalidDataException(
                    "Точность дуги эллипса недостаточна для DWG/DXF.")
            End If
        Next

        Return roundedRatio
    End Function

    ''' <summary>
    ''' Creates one entity per segment of a plan: circles and arcs for circular plans, ellipses
    ''' otherwise. On failure, the entities made so far are disposed.
    ''' </summary>
    Private Shared Function CreateCurveEntities(
        plan As NativeCurvePlan) As IReadOnlyList(Of DwgEntity)

        Dim result As New List(Of DwgEntity)(plan.Segments.Count)
        Try
            For Each segment In plan.Segments
                result.Add(
                    If(plan.IsCircle,
                       CreateCircleEntity(plan, segment),
                       CType(CreateEllipseEntity(plan, segment), DwgEntity)))
            Next
            Return result.AsReadOnly()
        Catch
            DisposeDetachedEntities(result)
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Creates a full circle or an arc at the decomposition centre, with the plan's radius, colour
    ''' and lineweight. Arc angles are the segment parameters plus the angle of the major axis,
    ''' because the parameters are measured from that axis; for example, parameters 0 to π/2 with a
    ''' major axis at π/2 give angles π/2 to π.
    ''' </summary>
    Private Shared Function CreateCircleEntity(
        plan As NativeCurvePlan,
        segmentValue As NativeCurveSegment) As DwgEntity

        Dim entity As DwgCircle = Nothing
        Try
            ' A DwgArc is created through its DwgCircle type, so the shared properties below are
            ' set once.
            entity =
                If(segmentValue.IsFull,
                   New DwgCircle(),
                   CType(New DwgArc(), DwgCircle))
            entity.Center =
                New Vector3D(plan.Decomposition.Center.X,
                             plan.Decomposition.Center.Y,
                             0.0R)
            entity.Radius = plan.CircleRadius
            entity.Color = StrokeColor(plan.StrokeRgb)
            entity.Lineweight = plan.Weight
            If Not segmentValue.IsFull Then
                Dim rotation As Double = Math.Atan2(
                    plan.Decomposition.MajorUnit.Y,
                    plan.Decomposition.MajorUnit.X)
                With DirectCast(entity, DwgArc)
                    .StartAngle =
                        NormalizeAngle(segmentValue.StartParameter + rotation)
                    .EndAngle =
                        NormalizeAngle(segmentValue.EndParameter + rotation)
                End With
            End If
            Return entity
        Catch
            If entity IsNot Nothing Then entity.Dispose()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Creates a DwgEllipse from the decomposition centre, the major axis vector and the checked
    ''' single-precision ratio. Parameters are rounded to single precision, as in
    ''' ValidateEllipseRepresentation, and a full ellipse runs from 0 to 2π rounded to single.
    ''' </summary>
    Private Shared Function CreateEllipseEntity(
        plan As NativeCurvePlan,
        segmentValue As NativeCurveSegment) As DwgEllipse

        Dim entity As DwgEllipse = Nothing
        Try
            Dim startAngle As Double
            Dim endAngle As Double
            If segmentValue.IsFull Then
                startAngle = 0.0R
                endAngle = CSng(TwoPi)
            Else
                startAngle = CSng(segmentValue.StartParameter)
                endAngle = CSng(segmentValue.EndParameter)
            End If

            entity = New DwgEllipse()
            entity.Center =
                New Vector3D(plan.Decomposition.Center.X,
                             plan.Decomposition.Center.Y,
                             0.0R)
            ' The major axis vector is the unit direction scaled by the major radius; for example,
            ' unit (0, 1) with radius 20 gives (0, 20, 0).
            entity.MajorAxe =
                New Vector3D(
                    plan.Decomposition.MajorUnit.X *
                    plan.Decomposition.MajorRadius,
                    plan.Decomposition.MajorUnit.Y *
                    plan.Decomposition.MajorRadius,
                    0.0R)
            entity.MinorRatio = plan.NativeMinorRatio
            entity.StartParam = startAngle
            entity.EndParam = endAngle
            entity.Color = StrokeColor(plan.StrokeRgb)
            entity.Lineweight = plan.Weight
            Return entity
        Catch
            If entity IsNot Nothing Then entity.Dispose()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Wraps an angle into [0, 2π). VB's Mod keeps the sign of the dividend, so negative results
    ''' are shifted up, and exactly 2π is folded to 0; for example, −π/2 becomes 3π/2 and 4π becomes
    ''' 0.
    ''' </summary>
    Private Shared Function NormalizeAngle(value As Double) As Double
        Dim result As Double = value Mod TwoPi
        If result < 0.0R Then result += TwoPi
        Return If(result = 0.0R OrElse result = TwoPi, 0.0R, result)
    End Function

    ''' <summary>
    ''' Returns nothing for a zero-length line, the line itself when it is visible, and for a hidden
    ''' line a list of dash pieces along it. Each dash starts one period after the previous one, and
    ''' the last is cut at the line end: length 10 with dash 3 and gap 1 gives 0–3, 4–7 and 8–10.
    ''' </summary>
    Private Shared Function ExplicitSegments(
        line As SheetLine,
        style As CubeDrawingStyle) As IEnumerable(Of SheetLine)

        Dim dx As Double = line.B.X - line.A.X
        Dim dy As Double = line.B.Y - line.A.Y
        Dim length As Double = ScaledHypot(dx, dy)
        If length = 0.0R Then
            Return Array.Empty(Of SheetLine)()
        End If
        ' Линиями невидимого контура остаются только штриховые.
        ' Сплошной линией изображаются лишь видимые рёбра.
        If Not line.IsHidden Then Return {line}

        Dim dash As Double = style.HiddenDashLengthMm
        Dim gap As Double = style.HiddenGapLengthMm
        If Not IsFinite(dash) OrElse Not IsFinite(gap) OrElse dash <= 0.0R OrElse gap < 0.0R Then
            Throw New InvalidDataException("Параметры штриховой линии недопустимы.")
        End If
        Dim period As Double = dash + gap
        If Not IsFinite(period) OrElse period <= 0.0R Then
            Throw New InvalidDataException("Период штриховой линии недопустим.")
        End If
        ' The dash count is estimated before any piece is built and checked against the same
        ' two-million limit used inside the loop.
        Dim segmentCount As Double = Math.Ceiling(length / period)
        If Not IsFinite(segmentCount) OrElse segmentCount > 2.0 * 1000 * 1000 Then
            Throw New InvalidDataException("Штриховая линия превышает ограничение сложности.")
        End If
        Dim result As New List(Of SheetLine)()
        Dim directionX As Double = dx / length
        Dim directionY As Double = dy / length
        Dim cursor As Double = 0.0R
        Do While cursor < length
            Dim [next] As Double = Math.Min(length, cursor + dash)
            ' Stops the loop when adding the dash no longer moves the cursor in floating point,
            ' which would otherwise repeat forever.
            If Not IsFinite([next]) OrElse [next] <= cursor Then
                Throw New InvalidDataException(
                    "Штриховая линия не обеспечивает положительный шаг построения.")
            End If
            If result.Count >= 2 * 1000 * 1000 Then
                Throw New InvalidDataException(
                    "Штриховая линия превышает ограничение сложности.")
            End If
            ' Each piece keeps the thickness, dimension id and colour of its source line.
            result.Add(New SheetLine(
                New PaperPoint2(
                    line.A.X + directionX * cursor,
                    line.A.Y + directionY * cursor),
                New PaperPoint2(
                    line.A.X + directionX * [next],
                    line.A.Y + directionY * [next]),
                line.Thickness,
                False,
                line.DimensionId,
                line.StrokeRgb))
            If [next] >= length Then Exit Do
            Dim nextCursor As Double = cursor + period
            If Not IsFinite(nextCursor) OrElse nextCursor <= cursor Then
                Throw New InvalidDataException(
                    "Штриховая линия не обеспечивает положительный шаг построения.")
            End If
            cursor = nextCursor
        Loop
        Return result
    End Function

    ''' <summary>
    ''' Renders a line as a filled rectangle as wide as its thickness: the unit normal scaled by
    ''' half the thickness offsets both ends to each side. The corners are given as both ends on one
    ''' side, then both on the other, the order a solid uses to form a quadrilateral. For example, a
    ''' line from (0,0) to (10,0) with thickness 0.5 gets corners at y = ±0.25.
    ''' </summary>
    Private Shared Function CreateStroke(
        line As SheetLine) As DwgSolid

        Dim dx As Double = line.B.X - line.A.X
        Dim dy As Double = line.B.Y - line.A.Y
        Dim length As Double = ScaledHypot(dx, dy)
        If length = 0.0R Then
            Throw New InvalidDataException(
                "Нулевая линия не может быть экспортирована в DWG/DXF.")
        End If

        Dim half As Double = line.Thickness * 0.5
        Dim normalX As Double = -dy / length * half
        Dim normalY As Double = dx / length * half
        Return New DwgSolid() With {
            .First = New Vector3D(line.A.X + normalX, line.A.Y + normalY, 0.0R),
            .Second = New Vector3D(line.B.X + normalX, line.B.Y + normalY, 0.0R),
            .Third = New Vector3D(line.A.X - normalX, line.A.Y - normalY, 0.0R),
            .Fourth = New Vector3D(line.B.X - normalX, line.B.Y - normalY, 0.0R),
            .Color = StrokeColor(line.StrokeRgb)}
    End Function

    ''' <summary>
    ''' No colour maps to CadColor.White; otherwise the value is read as 0xRRGGBB, so &amp;HFF8000
    ''' gives red 255, green 128 and blue 0.
    ''' </summary>
    Private Shared Function StrokeColor(
        strokeRgb As Integer?) As CadColor

        If Not strokeRgb.HasValue Then Return CadColor.White
        Dim value As Integer = strokeRgb.Value
        Return New CadColor(
            System.Drawing.Color.FromArgb((value >> 16) And &HFF, (value >> 8) And &HFF, value And &HFF))
    End Function

    ''' <summary>
    ''' Computes the length of (dx, dy) as the larger component times √(1 + r²), where r is the
    ''' smaller component over the larger, so squaring cannot overflow; for example, (3, 4) gives 4
    ''' × √1.5625 = 5. Non-finite input or output throws, and a zero vector returns 0.
    ''' </summary>
    Private Shared Function ScaledHypot(
        dx As Double,
        dy As Double) As Double

        If Not IsFinite(dx) OrElse Not IsFinite(dy) Then
            Throw New InvalidDataException(
                "Координаты линии образуют недопустимое смещение.")
        End If
        Dim scale As Double = Math.Max(Math.Abs(dx), Math.Abs(dy))
        If scale = 0.0R Then Return 0.0R
        Dim ratio As Double = Math.Min(Math.Abs(dx), Math.Abs(dy)) / scale
        Dim result As Double = scale * Math.Sqrt(1.0R + ratio * ratio)
        If Not IsFinite(result) Then
            Throw New InvalidDataException(
                "Длина линии должна быть конечной.")
        End If
        Return result
    End Function

    ''' <summary>
    ''' True for any value except NaN and positive or negative infinity.
    ''' </summary>
    Private Shared Function IsFinite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

    ''' <summary>
    ''' A triangle stored as a solid: repeating the third point as the fourth collapses the
    ''' quadrilateral to three corners.
    ''' </summary>
    Private Shared Function CreateSolid(
        first As PaperPoint2,
        second As PaperPoint2,
        third As PaperPoint2) As DwgSolid

        Return New DwgSolid() With {
            .First = New Vector3D(first.X, first.Y, 0.0R),
            .Second = New Vector3D(second.X, second.Y, 0.0R),
            .Third = New Vector3D(third.X, third.Y, 0.0R),
            .Fourth = New Vector3D(third.X, third.Y, 0.0R),
            .Color = CadColor.White}
    End Function

    ''' <summary>
    ''' Builds a wipeout rectangle over the background bounds, adding the corners left-top,
    ''' right-top, right-bottom, left-bottom; the wipeout is disposed if any step fails.
    ''' </summary>
    Private Shared Function CreatePaperBackground(
        bounds As RectangleF) As DwgWipeout

        Dim result As New DwgWipeout()
        Try
            result.Add(New Vector2D(CDbl(bounds.Left), CDbl(bounds.Top)))
            result.Add(New Vector2D(CDbl(bounds.Right), CDbl(bounds.Top)))
            result.Add(New Vector2D(CDbl(bounds.Right), CDbl(bounds.Bottom)))
            result.Add(New Vector2D(CDbl(bounds.Left), CDbl(bounds.Bottom)))
            result.Elevation = 0.0R
            Return result
        Catch
            result.Dispose()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Fills a glyph outline as a solid hatch. The path is flattened into closed contours, checked
    ''' so that no two touch or cross, and each contour becomes a closed straight-edged polyline
    ''' loop. A contour inside an even number of others is marked outer, so a letter's outer ring is
    ''' filled while a hole inside it is not.
    ''' </summary>
    Private Shared Function CreateGlyphHatch(
        glyph As SheetGlyphPath) As DwgHatch

        ' Only alternate filling is accepted, because the loops below encode even-odd nesting.
        If glyph.Path.FillMode <> FillMode.Alternate Then
            Throw New NotSupportedException(
                "DWG/DXF поддерживает только Alternate-заливку контуров глифов.")
        End If

        Dim contours As List(Of List(Of PointF)) = FlattenContours(glyph.Path)
        ValidateContours(contours)
        Dim hatch As New DwgHatch() With {
            .PatternType = AcPatternType.Predefined,
            .PatternName = "SOLID",
            .PatternScale = 1.0R,
            .PatternDouble = False,
            .HatchStyle = AcHatchStyle.Normal,
            .Color = CadColor.White,
            .Elevation = 0.0R}

        For contourIndex As Integer = 0 To contours.Count - 1
            Dim contour As List(Of PointF) = contours(contourIndex)
            ' Nesting depth counts how many other contours contain this contour's first vertex;
            ' since contours cannot touch, any vertex gives the same answer.
            Dim nestingDepth As Integer = 0
            For otherIndex As Integer = 0 To contours.Count - 1
                If otherIndex <> contourIndex AndAlso
                   PointInPolygon(contour(0), contours(otherIndex)) Then
                    nestingDepth += 1
                End If
            Next

            Dim path As New PolylineBoundaryPath(contour.Count)
            path.LoopType = If(
                nestingDepth Mod 2 = 0,
                AcLoopType.Polyline Or AcLoopType.Outer,
                AcLoopType.Polyline)
            For Each point As PointF In contour
                ' A bulge of 0 makes every edge of the loop straight.
                path.Add(New BugleVector2D(New Vector2D(point.X, point.Y), 0.0F))
            Next
            path.IsClosed = True
            hatch.BoundaryPath.Add(path)
        Next

        Return hatch
    End Function

    ''' <summary>
    ''' Flattens a copy of the path, leaving the source unchanged, and splits it into closed
    ''' polygons using the standard path point types: 0 starts a figure, 1 is a line point and
    ''' &amp;H80 marks the figure's close. Consecutive points within GeometryTolerance are merged.
    ''' Open figures, other segment kinds and closed figures with fewer than three points throw.
    ''' </summary>
    Private Shared Function FlattenContours(
        source As GraphicsPath) As List(Of List(Of PointF))

        Using path As GraphicsPath = CType(source.Clone(), GraphicsPath)
            path.Flatten(Nothing, FlatteningToleranceMm)
            If path.PointCount = 0 Then
                Throw New InvalidDataException(
                    "Глиф не содержит замкнутых контуров.")
            End If

            Dim points() As PointF = path.PathPoints
            Dim types() As Byte = path.PathTypes
            Dim result As New List(Of List(Of PointF))()
            Dim current As List(Of PointF) = Nothing

            For index As Integer = 0 To points.Length - 1
                ' The low three bits hold the point type, and the high bit is the close flag.
                Dim segment As Byte = CByte(types(index) And 7)
                Dim closed As Boolean = (types(index) And &H80) <> 0
                If segment = 0 Then
                    If current IsNot Nothing Then
                        Throw New InvalidDataException(
                            "Открытый контур глифа не поддерживается.")
                    End If
                    current = New List(Of PointF)()
                    result.Add(current)
                ElseIf segment <> 1 OrElse current Is Nothing Then
                    Throw New InvalidDataException(
                        "После Flatten контур глифа содержит неподдерживаемый сегмент.")
                End If

                Dim point As PointF = points(index)
                If current.Count = 0 OrElse
                   DistanceSquared(current(current.Count - 1), point) > GeometryTolerance * GeometryTolerance Then
                    current.Add(point)
                End If
                If closed Then
                    ' A closing point equal to the first is removed, because the hatch loop is
                    ' closed anyway.
                    If current.Count > 1 AndAlso
                       DistanceSquared(current(0), current(current.Count - 1)) <= GeometryTolerance * GeometryTolerance Then
                        current.RemoveAt(current.Count - 1)
                    End If
                    If current.Count < 3 Then
                        Throw New InvalidDataException(
                            "Замкнутый контур глифа содержит менее трёх точек.")
                    End If
                    current = Nothing
                End If
            Next

            If current IsNot Nothing Then
                Throw New InvalidDataException(
                    "Открытый контур глифа не поддерживается.")
            End If
            If result.Count = 0 Then
                Throw New InvalidDataException(
                    "Глиф не содержит замкнутых контуров.")
            End If
            Return result
        End Using
    End Function

    ''' <summary>
    ''' Compares every pair of contours and throws when any of their edges touch or cross, because
    ''' the even-odd nesting in CreateGlyphHatch needs strictly separate contours.
    ''' </summary>
    Private Shared Sub ValidateContours(
        contours As List(Of List(Of PointF)))

        For first As Integer = 0 To contours.Count - 1
            For second As Integer = first + 1 To contours.Count - 1
                If PolygonsTouchOrCross(contours(first), contours(second)) Then
                    Throw New InvalidDataException(
                        "Контуры глифа касаются или пересекаются; чётность заливки неоднозначна.")
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Tests every edge of one closed polygon against every edge of the other, including the
    ''' closing edge from the last point back to the first.
    ''' </summary>
    Private Shared Function PolygonsTouchOrCross(
        first As List(Of PointF),
        second As List(Of PointF)) As Boolean

        For firstIndex As Integer = 0 To first.Count - 1
            Dim a1 As PointF = first(firstIndex)
            Dim a2 As PointF = first((firstIndex + 1) Mod first.Count)
            For secondIndex As Integer = 0 To second.Count - 1
                Dim b1 As PointF = second(secondIndex)
                Dim b2 As PointF = second((secondIndex + 1) Mod second.Count)
                If SegmentsIntersect(a1, a2, b1, b2) Then Return True
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' Segment test with tolerance: an endpoint within GeometryTolerance of the other segment's
    ''' line and inside its bounding box counts as touching. Otherwise, the segments intersect only
    ''' if each one's endpoints lie on opposite sides of the other.
    ''' </summary>
    Private Shared Function SegmentsIntersect(
        a As PointF,
        b As PointF,
        c As PointF,
        d As PointF) As Boolean

        Dim abC As Double = Cross(a, b, c)
        Dim abD As Double = Cross(a, b, d)
        Dim cdA As Double = Cross(c, d, a)
        Dim cdB As Double = Cross(c, d, b)
        If Math.Abs(abC) <= GeometryTolerance AndAlso OnSegment(a, b, c) Then
            Return True
        End If
        If Math.Abs(abD) <= GeometryTolerance AndAlso OnSegment(a, b, d) Then
            Return True
        End If
        If Math.Abs(cdA) <= GeometryTolerance AndAlso OnSegment(c, d, a) Then
            Return True
        End If
        If Math.Abs(cdB) <= GeometryTolerance AndAlso OnSegment(c, d, b) Then
            Return True
        End If
        Return (abC > 0.0R) <> (abD > 0.0R) AndAlso
               (cdA > 0.0R) <> (cdB > 0.0R)
    End Function

    ''' <summary>
    ''' Even-odd ray test: counts edges crossed by a horizontal ray running right from the point and
    ''' flips the result on each crossing. A point on an edge throws instead of picking a side,
    ''' which also catches contours that touch.
    ''' </summary>
    Private Shared Function PointInPolygon(
        point As PointF,
        polygon As List(Of PointF)) As Boolean

        Dim inside As Boolean
        For index As Integer = 0 To polygon.Count - 1
            Dim a As PointF = polygon(index)
            Dim b As PointF = polygon((index + 1) Mod polygon.Count)
            If Math.Abs(Cross(a, b, point)) <= GeometryTolerance AndAlso
               OnSegment(a, b, point) Then
                Throw New InvalidDataException(
                    "Контуры глифа касаются; чётность заливки неоднозначна.")
            End If
            ' The straddle condition means b.Y differs from a.Y, so the division is never by zero.
            If (a.Y > point.Y) <> (b.Y > point.Y) AndAlso
               point.X < a.X + (point.Y - a.Y) * (b.X - a.X) / (b.Y - a.Y) Then
                inside = Not inside
            End If
        Next
        Return inside
    End Function

    ''' <summary>
    ''' Twice the signed area of the triangle a, b, c: positive when c lies left of a→b, and zero
    ''' when the three points are collinear.
    ''' </summary>
    Private Shared Function Cross(
        a As PointF,
        b As PointF,
        c As PointF) As Double

        Return (b.X - a.X) * (c.Y - a.Y) - (b.Y - a.Y) * (c.X - a.X)
    End Function

    ''' <summary>
    ''' Bounding-box test widened by GeometryTolerance; it is meaningful only when the point is
    ''' already known to be collinear with a and b.
    ''' </summary>
    Private Shared Function OnSegment(
        a As PointF,
        b As PointF,
        point As PointF) As Boolean

        Return point.X >= Math.Min(a.X, b.X) - GeometryTolerance AndAlso
               point.X <= Math.Max(a.X, b.X) + GeometryTolerance AndAlso
               point.Y >= Math.Min(a.Y, b.Y) - GeometryTolerance AndAlso
               point.Y <= Math.Max(a.Y, b.Y) + GeometryTolerance
    End Function

    Private Shared Function DistanceSquared(
        first As PointF,
        second As PointF) As Double

        Dim dx As Double = second.X - first.X
        Dim dy As Double = second.Y - first.Y
        Return dx * dx + dy * dy
    End Function

    ''' <summary>
    ''' Looks up a provider by alias and accepts it only when its extension, normalised to a single
    ''' leading dot, matches the expected one ignoring case, so dwg and .DWG both match .dwg.
    ''' Otherwise it throws or returns Nothing, depending on throwIfMissing.
    ''' </summary>
    Private Shared Function Provider(
        aliasValue As String,
        expectedExtension As String,
        throwIfMissing As Boolean) As DrawingExportProvider

        Dim result As DrawingExportProvider = DrawingExportProvider.GetProvider(aliasValue)
        Dim extension As String =
            If(result Is Nothing, String.Empty, result.Extention)
        If result Is Nothing OrElse
           Not String.Equals("." & extension.TrimStart("."c), expectedExtension, StringComparison.OrdinalIgnoreCase) Then
            If throwIfMissing Then
                Throw New NotSupportedException($"Провайдер {aliasValue} для {expectedExtension} недоступен в установленном SDK.")
            End If
            Return Nothing
        End If

        Return result
    End Function

    ''' <summary>
    ''' Requires a snapshot linked to an owner; any further rejection comes from the owner's
    ''' ValidateExportSnapshot.
    ''' </summary>
    Private Shared Sub Validate(
        snapshot As WorkingDrawingBookPublishSnapshot)

        If snapshot Is Nothing Then Throw New ArgumentNullException(NameOf(snapshot))
        If snapshot.Owner Is Nothing Then
            Throw New InvalidOperationException("Снимок публикации не связан с комплектом.")
        End If
        snapshot.Owner.ValidateExportSnapshot(snapshot)
    End Sub

    ''' <summary>
    ''' Calls the optional checkpoint with a stage name; an exception from it aborts the export at
    ''' that stage.
    ''' </summary>
    Private Shared Sub InvokeCheckpoint(
        checkpoint As Action(Of String),
        phase As String)

        If checkpoint IsNot Nothing Then checkpoint(phase)
    End Sub

    ''' <summary>
    ''' Throws once a page's running entity count exceeds MaximumGeneratedEntities.
    ''' </summary>
    Private Shared Sub EnsureEntityBudget(count As Integer)
        If count > MaximumGeneratedEntities Then
            Throw New InvalidDataException(
                "Лист превышает ограничение числа DWG/DXF-примитивов.")
        End If
    End Sub

End Class
End Namespace
