' Finds the smallest sheet format on which the session's projection drawing fits, together with a
' drawing origin for that sheet. TryCreateAutoSizedSettingsCore prepares view geometry, bounds and
' annotation resolution once, then walks candidate formats from AutoSizeFormats in ascending area
' and asks TryFindAutoSizeOrigin for an origin on each. That search temporarily swaps the
' renderer's active paper height, frame and title-block bounds to the candidate page and restores
' them afterwards. It first tries the current origin, then renders a probe at origin zero and
' turns frame and obstacle limits into shift ranges and breakpoints. Each candidate origin is
' confirmed by a full re-render in AutoSizeOriginFits.
Imports DalvaTec.Helper
Imports System.Drawing
Imports System.Windows.Forms
Imports Topomatic.Core

Namespace DrawingCore
Partial Public NotInheritable Class ProjectionSheetRenderer
    Implements IDisposable



    ''' <summary>
    ''' Returns True with resultValue set in one of two cases: the presentation is intentionally
    ''' empty, giving the unchanged format and settings, or a candidate format has a fitting origin.
    ''' Returns False when no candidate fits.
    ''' </summary>
    Private Function TryCreateAutoSizedSettingsCore(session As ProjectionDrawingSession, renderSpec As SheetRenderSpec, minimumAppliedFormat As SheetPageFormat, ByRef resultValue As ProjectionSheetAutoSizeResult) As Boolean
        resultValue = Nothing
        ThrowIfDisposed()
        If session Is Nothing Then Throw New ArgumentNullException(NameOf(session))
        If renderSpec Is Nothing Then Throw New ArgumentNullException(NameOf(renderSpec))

        Dim settings = session.CaptureSettings()
        ValidateRuntimeViews(settings)
        ' The counter stays 0 when the empty-presentation shortcut returns. It becomes 1 once
        ' geometry is prepared, and it does not grow with the number of candidates tried.
        lastAutoSizeGeometryPreparationCountValue = 0

        Dim presentation = session.GetPresentationState()
        Dim composition = presentation.SelectedComposition
        Dim visiblePlanGeometry = FilterOptionEligiblePlanGeometry(
            presentation.VisiblePlanGeometry,
            settings.PlanAnnotationOptions)
        ' An intentionally empty drawing keeps the requested format and settings as they are and
        ' skips the origin search entirely.
        If IsIntentionallyEmptyPresentation(presentation, settings, visiblePlanGeometry) Then
            resultValue = New ProjectionSheetAutoSizeResult(renderSpec.PageFormat, settings)
            Return True
        End If

        Dim viewGeometry = CreateViewGeometry(presentation, settings, visiblePlanGeometry)
        Dim bounds = GetLocalBounds(
                composition.Frame,
                presentation.VisibleModels,
                HasUsablePlanBounds(settings, viewGeometry))
        lastAutoSizeGeometryPreparationCountValue = 1

        ' The feature catalogs and the annotation resolution are built once, outside the loop, and
        ' every candidate format reuses them.
        Dim emittedPlanFeatures = CreateEmittedPlanFeatureCatalog(composition, settings, viewGeometry)
        Dim emittedSectionFeatures = CreateEmittedSectionFeatureCatalog(session.SourceCapture.Frame, viewGeometry)
        Dim annotationResolution = session.ResolveAnnotations(emittedPlanFeatures, emittedSectionFeatures)

        ' Area comes first, so the smallest sheet that fits wins. On equal area, standard formats
        ' come before A4-module formats, and the remaining keys make the order deterministic. For
        ' example, a one-column, two-row landscape A4 module is 297 by 420 mm, so it sorts after
        ' any standard format with that same area.
        For Each candidate In AutoSizeFormats(
                renderSpec.PageFormat,
                minimumAppliedFormat) _
            .OrderBy(Function(value) value.WidthMm * value.HeightMm) _
            .ThenBy(Function(value) If(value.Kind = SheetFormatKind.A4Modules, 1, 0)) _
            .ThenBy(Function(value) value.WidthMm) _
            .ThenBy(Function(value) value.HeightMm) _
            .ThenBy(Function(value) CInt(value.Orientation)) _
            .ThenBy(Function(value) If(value.Columns, 0)) _
            .ThenBy(Function(value) If(value.Rows, 0))
            Dim candidateSpec As SheetRenderSpec
            Try
                ' The spec constructor may reject a format with ArgumentException; that candidate
                ' is skipped instead of ending the search.
                candidateSpec = New SheetRenderSpec(
                    candidate,
                    renderSpec.TitleProfile,
                    renderSpec.SheetNumber,
                    renderSpec.TotalSheets,
                    renderSpec.TitleMetadata)
            Catch ex As ArgumentException
                Continue For
            End Try

            Dim selectedOrigin As PaperPoint2 = Nothing
            If Not TryFindAutoSizeOrigin(
                    settings,
                    composition,
                    bounds,
                    viewGeometry,
                    session.Annotations,
                    annotationResolution,
                    candidateSpec,
                    selectedOrigin) Then
                Continue For
            End If

            ' The result pairs the winning format with a copy of the settings that carries the
            ' chosen origin.
            resultValue = New ProjectionSheetAutoSizeResult(
                candidate,
                SettingsWithOrigin(settings, selectedOrigin))
            Return True
        Next

        ' None of the candidate formats could place the drawing.
        Return False
    End Function

    ''' <summary>
    ''' Produces the A4 to A0 series in both orientations, plus A4-module grids of up to 20 by 20
    ''' whose sides stay within MaximumSupportedSheetSideMm. When minimumAppliedFormat is Nothing,
    ''' every generated format is returned. Otherwise a format is kept only if it is at least as
    ''' wide and as tall as both the current format and the minimum.
    ''' </summary>
    Private Shared Function AutoSizeFormats(current As SheetPageFormat, minimumAppliedFormat As SheetPageFormat) As IEnumerable(Of SheetPageFormat)
        Dim formats As New List(Of SheetPageFormat)()

        For Each kind In {
            SheetFormatKind.A4,
            SheetFormatKind.A3,
            SheetFormatKind.A2,
            SheetFormatKind.A1,
            SheetFormatKind.A0}
            For Each orientation In {SheetOrientation.Portrait, SheetOrientation.Landscape}
                Dim candidate As New SheetPageFormat(kind, orientation)
                If minimumAppliedFormat Is Nothing OrElse
                        (FormatDoesNotShrink(candidate, current) AndAlso
                         FormatDoesNotShrink(candidate, minimumAppliedFormat)) Then
                    formats.Add(candidate)
                End If
            Next
        Next

        For Each orientation In {SheetOrientation.Portrait, SheetOrientation.Landscape}
            For columns = 1 To 20
                For rows = 1 To 20
                    ' Portrait modules are 210 mm wide and 297 mm tall per cell, and landscape
                    ' swaps the two. For example, landscape with 3 columns and 2 rows gives 891 by
                    ' 420 mm.
                    Dim width = If(
                        orientation = SheetOrientation.Portrait,
                        210.0 * columns,
                        297.0 * columns)
                    Dim height = If(
                        orientation = SheetOrientation.Portrait,
                        297.0 * rows,
                        210.0 * rows)
                    ' Continue For skips only this rows value, so the remaining row counts for the
                    ' same columns are still checked.
                    If width > MaximumSupportedSheetSideMm OrElse
                            height > MaximumSupportedSheetSideMm Then
                        Continue For
                    End If

                    Dim candidate = SheetPageFormat.CreateA4Modules(orientation, columns, rows)
                    If minimumAppliedFormat Is Nothing OrElse
                            (FormatDoesNotShrink(candidate, current) AndAlso
                             FormatDoesNotShrink(candidate, minimumAppliedFormat)) Then
                        formats.Add(candidate)
                    End If
                Next
            Next
        Next

        Return formats
    End Function

    ''' <summary>
    ''' The 0.0001 mm tolerance lets formats of equal size pass despite floating-point rounding.
    ''' Both sides must hold, so turning a portrait sheet to landscape fails whenever one side gets
    ''' smaller.
    ''' </summary>
    Private Shared Function FormatDoesNotShrink(candidate As SheetPageFormat, current As SheetPageFormat) As Boolean
        Return candidate.WidthMm + 0.0001 >= current.WidthMm AndAlso
               candidate.HeightMm + 0.0001 >= current.HeightMm
    End Function

    ''' <summary>
    ''' Returns True with the origin to use on renderSpec's page, or False when the views overlap,
    ''' nothing is drawn, or no shift keeps all content inside the frame and clear of the title
    ''' block and footer.
    ''' </summary>
    Private Function TryFindAutoSizeOrigin(
            current As ProjectionDrawingSettings,
            capture As SourceCapture,
            bounds As LocalBounds,
            viewGeometry As ProjectionViewGeometryCatalog,
            annotations As ProjectionAnnotationDocument,
            annotationResolution As ProjectionAnnotationResolution,
            renderSpec As SheetRenderSpec,
            ByRef selectedOrigin As PaperPoint2) As Boolean
        ' The active page values are switched to the candidate's, so bounds computed during this
        ' search refer to that sheet. Finally restores them, even on exceptions, so the renderer's
        ' state is the same after the call.
        Dim previousPaperHeight = activePaperHeight
        Dim previousFrameBounds = activeFrameBounds
        Dim previousTitleBounds = activeTitleBounds
        activePaperHeight = renderSpec.PageFormat.HeightMm
        activeFrameBounds = renderSpec.PageFormat.FrameBounds
        activeTitleBounds = renderSpec.PageFormat.TitleBlockBounds
        Try
            Dim fixedTextIds = FreeTextAnnotationIds(annotations)
            ' Half the visible line width accounts for stroke thickness. The frame shrinks by it
            ' and the title block grows by it, so stroked edges cannot touch.
            Dim strokeExtent = CSng(current.Style.VisibleLineWidthMm * 0.5)
            Dim frame = PaperToScreenBounds(activeFrameBounds)
            frame.Inflate(-strokeExtent, -strokeExtent)
            Dim titleBlock = PaperToScreenBounds(activeTitleBounds)
            titleBlock.Inflate(strokeExtent, strokeExtent)

            Dim fixedObstacles As New List(Of RectangleF) From {titleBlock}

            Dim footerBounds = FooterScreenBounds(current, annotations, renderSpec)
            If footerBounds.HasValue Then
                Dim footerScreenBounds = footerBounds.Value
                ' Footer clearance is at least 1, or the larger of the dimension text height and
                ' the text gap if that is bigger.
                Dim footerClearance = Math.Max(1.0, Math.Max(current.Style.DimensionTextHeightMm, current.Style.TextGapMm))
                footerScreenBounds.Inflate(CSng(footerClearance), CSng(footerClearance))
                fixedObstacles.Add(footerScreenBounds)
            End If

            ' The cheapest outcome is tried first: if everything already fits at the current
            ' origin with stroke-only clearance, the drawing is not moved.
            If frame.Width > 0.0F AndAlso frame.Height > 0.0F Then
                If AutoSizeOriginFits(
                        current, capture, bounds, viewGeometry, annotations,
                        annotationResolution, renderSpec, frame, fixedObstacles, fixedTextIds) Then
                    selectedOrigin = current.Origin
                    Return True
                End If
            End If

            ' The fallback search uses a stricter margin of 1 plus the stroke half-width, applied
            ' both inside the frame and around the title block.
            Dim visibleFrameClearance = 1.0F + strokeExtent
            Dim visibleFrame = PaperToScreenBounds(activeFrameBounds)
            visibleFrame.Inflate(-visibleFrameClearance, -visibleFrameClearance)
            If visibleFrame.Width <= 0.0F OrElse visibleFrame.Height <= 0.0F Then Return False

            Dim visibleTitleBlock = PaperToScreenBounds(activeTitleBounds)
            visibleTitleBlock.Inflate(visibleFrameClearance, visibleFrameClearance)
            Dim visibleObstacles As New List(Of RectangleF) From {visibleTitleBlock}
            If footerBounds.HasValue Then
                Dim visibleFooterBounds = footerBounds.Value
                Dim footerClearance = Math.Max(1.0, Math.Max(current.Style.DimensionTextHeightMm, current.Style.TextGapMm))
                visibleFooterBounds.Inflate(CSng(footerClearance), CSng(footerClearance))
                visibleObstacles.Add(visibleFooterBounds)
            End If

            ' The probe is rendered at origin (0,0). Each candidate origin below is treated as an
            ' offset added to these unshifted bounds.
            Dim zeroOriginSettings = SettingsWithOrigin(current, New PaperPoint2(0.0, 0.0))
            Dim zeroOriginLayout = CreateLayout(
                zeroOriginSettings,
                bounds,
                viewGeometry,
                annotations.ShowAutomaticDimensions,
                renderSpec)
            Using zeroOriginDocument = CreateContentProbe(
                    zeroOriginSettings,
                    capture,
                    bounds,
                    zeroOriginLayout,
                    viewGeometry,
                    annotations,
                    annotationResolution,
                    renderSpec)
                ' Any two overlapping view rectangles reject this sheet outright. The check
                ' compares every pair, so its cost grows with the square of the view count.
                Dim viewBounds = zeroOriginDocument.ViewBoundsById.Values.ToArray()
                For firstIndex = 0 To viewBounds.Length - 1
                    For secondIndex = firstIndex + 1 To viewBounds.Length - 1
                        If viewBounds(firstIndex).IntersectsWith(viewBounds(secondIndex)) Then
                            Return False
                        End If
                    Next
                Next

                Dim primitiveBounds = ScreenPrimitiveBounds(zeroOriginDocument, fixedTextIds)
                If primitiveBounds.Count = 0 Then Return False

                ' The union of all primitives is the content box that has to fit in the frame.
                Dim unshiftedBounds = primitiveBounds(0)
                For boundsIndex = 1 To primitiveBounds.Count - 1
                    unshiftedBounds = RectangleF.Union(unshiftedBounds, primitiveBounds(boundsIndex))
                Next

                ' These bounds define the allowed shift range that keeps the content box inside
                ' the frame. For example, a frame from 10 to 200 and content from 30 to 100 allows
                ' X shifts from -20 to 100. If the minimum exceeds the maximum, the content is
                ' larger than the frame.
                Dim minimumXDelta As Double = visibleFrame.Left - unshiftedBounds.Left
                Dim maximumXDelta As Double = visibleFrame.Right - unshiftedBounds.Right
                Dim minimumYDelta As Double = visibleFrame.Top - unshiftedBounds.Top
                Dim maximumYDelta As Double = visibleFrame.Bottom - unshiftedBounds.Bottom
                If minimumXDelta > maximumXDelta OrElse
                        minimumYDelta > maximumYDelta Then
                    Return False
                End If

                ' Fixed-text bounds are tested alone at zero offset. If they already collide, no
                ' origin is tried on this sheet.
                Dim fixedTextBounds = FixedTextScreenBounds(zeroOriginDocument, fixedTextIds)
                If Not PlacementFitsCandidate(
                        Array.Empty(Of RectangleF)(),
                        fixedTextBounds,
                        visibleFrame,
                        visibleObstacles,
                        0.0,
                        0.0) Then
                    Return False
                End If

                ' Each primitive and obstacle pair gives the open range of shifts that would make
                ' them overlap. For example, an obstacle spanning X 150 to 200 and a primitive
                ' spanning X 20 to 40 forbid X shifts strictly between 110 and 180.
                Dim primitiveObstacles As New List(Of RectangleF)()
                For Each unshiftedBound In primitiveBounds
                    For Each unshiftedObstacle In visibleObstacles
                        primitiveObstacles.Add(RectangleF.FromLTRB(
                            unshiftedObstacle.Left - unshiftedBound.Right,
                            unshiftedObstacle.Top - unshiftedBound.Bottom,
                            unshiftedObstacle.Right - unshiftedBound.Left,
                            unshiftedObstacle.Bottom - unshiftedBound.Top))
                    Next
                Next

                ' The X candidates are the clamped current origin, both range ends, and every
                ' forbidden-range edge. Blocking can only change at those edges, so they cover
                ' every distinct case.
                Dim clampedInitialX = Clamp(current.Origin.X, minimumXDelta, maximumXDelta)
                Dim clampedInitialY = Clamp(current.Origin.Y, minimumYDelta, maximumYDelta)
                Dim candidateXValues As New List(Of Double) From {
                    clampedInitialX,
                    minimumXDelta,
                    maximumXDelta}
                For Each obstacle In primitiveObstacles
                    candidateXValues.Add(Clamp(obstacle.Left, minimumXDelta, maximumXDelta))
                    candidateXValues.Add(Clamp(obstacle.Right, minimumXDelta, maximumXDelta))
                Next

                Dim exactCandidates As New List(Of PaperPoint2)()
                Dim seenCandidates As New HashSet(Of String)(StringComparer.Ordinal)
                For Each candidateX In candidateXValues.Distinct().OrderBy(Function(value) value)
                    ' Only obstacles whose open X range strictly contains candidateX block this
                    ' column. Sitting exactly on an edge is allowed.
                    Dim frameBlockingObstacles = primitiveObstacles.
                        Where(Function(obstacle) obstacle.Left < candidateX AndAlso candidateX < obstacle.Right).
                        ToArray()
                    Dim candidateYValues As New List(Of Double) From {
                        clampedInitialY,
                        minimumYDelta,
                        maximumYDelta}
                    For Each obstacle In frameBlockingObstacles
                        candidateYValues.Add(Clamp(obstacle.Top, minimumYDelta, maximumYDelta))
                        candidateYValues.Add(Clamp(obstacle.Bottom, minimumYDelta, maximumYDelta))
                    Next

                    ' For each X, the Y candidates come from the same kind of edges, taken only
                    ' from the obstacles that block this column.
                    For Each candidateY In candidateYValues.Distinct().OrderBy(Function(value) value)
                        ' A Y value strictly inside a blocking range would overlap that obstacle,
                        ' so it is skipped before the costlier placement test.
                        If frameBlockingObstacles.Any(
                                Function(obstacle) obstacle.Top < candidateY AndAlso candidateY < obstacle.Bottom) Then
                            Continue For
                        End If
                        If Not PlacementFitsCandidate(
                                primitiveBounds,
                                fixedTextBounds,
                                visibleFrame,
                                visibleObstacles,
                                candidateX,
                                candidateY) Then
                            Continue For
                        End If

                        ' The key joins the two formatted coordinates with a NUL separator, so
                        ' repeated points from different edges are kept only once.
                        Dim key = Number(candidateX) & ControlChars.NullChar & Number(candidateY)
                        If seenCandidates.Add(key) Then
                            exactCandidates.Add(New PaperPoint2(candidateX, candidateY))
                        End If
                    Next
                Next

                ' Candidates nearest the current origin, by squared distance, are tried first,
                ' with ties broken by Y and then X. Each candidate is re-rendered at its real
                ' origin, and the first full fit wins.
                For Each candidateOrigin In exactCandidates.OrderBy(
                        Function(value) (value.X - current.Origin.X) * (value.X - current.Origin.X) +
                                        (value.Y - current.Origin.Y) * (value.Y - current.Origin.Y)).ThenBy(
                        Function(value) value.Y).ThenBy(
                        Function(value) value.X)
                    Dim candidateSettings = SettingsWithOrigin(current, candidateOrigin)
                    If Not AutoSizeOriginFits(
                            candidateSettings, capture, bounds, viewGeometry,
                            annotations, annotationResolution, renderSpec, visibleFrame,
                            visibleObstacles, fixedTextIds) Then
                        Continue For
                    End If

                    selectedOrigin = candidateOrigin
                    Return True
                Next
            End Using
            ' Every exact candidate failed the full render check.
            Return False
        Finally
            activePaperHeight = previousPaperHeight
            activeFrameBounds = previousFrameBounds
            activeTitleBounds = previousTitleBounds
        End Try
    End Function

    ''' <summary>
    ''' Builds the layout and renders a probe with the given settings. It fails when the probe
    ''' reports True through its ByRef flag, when any two views overlap, or when nothing is drawn.
    ''' Otherwise it checks the primitives and fixed text in place, at zero offset, against the
    ''' frame and obstacles.
    ''' </summary>
    Private Function AutoSizeOriginFits(
            settings As ProjectionDrawingSettings,
            capture As SourceCapture,
            bounds As LocalBounds,
            viewGeometry As ProjectionViewGeometryCatalog,
            annotations As ProjectionAnnotationDocument,
            annotationResolution As ProjectionAnnotationResolution,
            renderSpec As SheetRenderSpec,
            frame As RectangleF,
            obstacles As IEnumerable(Of RectangleF),
            fixedTextIds As ISet(Of String)) As Boolean
        Dim layout = CreateLayout(
            settings,
            bounds,
            viewGeometry,
            annotations.ShowAutomaticDimensions,
            renderSpec)

        Dim geometryCompleteness As Boolean
        Using document = CreateContentProbe(
                settings, capture, bounds, layout, viewGeometry, annotations,
                annotationResolution, renderSpec, True,
                geometryCompleteness)
            If geometryCompleteness Then Return False

            Dim viewBounds = document.ViewBoundsById.Values.ToArray()
            For firstIndex = 0 To viewBounds.Length - 1
                For secondIndex = firstIndex + 1 To viewBounds.Length - 1
                    If viewBounds(firstIndex).IntersectsWith(viewBounds(secondIndex)) Then
                        Return False
                    End If
                Next
            Next

            Dim primitiveBounds = ScreenPrimitiveBounds(document, fixedTextIds)
            If primitiveBounds.Count = 0 Then Return False

            Dim fixedTextBounds = FixedTextScreenBounds(document, fixedTextIds)
            Return PlacementFitsCandidate(
                primitiveBounds,
                fixedTextBounds,
                frame,
                obstacles,
                0.0,
                0.0)
        End Using
    End Function

    ''' <summary>
    ''' Creates a new settings object that copies every field except the origin, which is replaced
    ''' by the given value.
    ''' </summary>
    Private Shared Function SettingsWithOrigin(settings As ProjectionDrawingSettings, origin As PaperPoint2) As ProjectionDrawingSettings
        Return New ProjectionDrawingSettings(
            settings.Scope,
            settings.Kind,
            settings.SelectionMode,
            settings.References,
            settings.ScaleDenominator,
            origin,
            settings.ShowHiddenLines,
            settings.Style,
            settings.TitleFields,
            settings.PlanAnnotationOptions,
            settings.Views,
            settings.HiddenPlanCategoryKeys,
            settings.PlanCategoryStyles)
    End Function

    ''' <summary>
    ''' Collects one screen rectangle for each drawn item: view frames, lines, curves, polygons and
    ''' non-fixed text. The result is used to check placement.
    ''' </summary>
    Private Function ScreenPrimitiveBounds(document As SheetDocument, fixedTextIds As ISet(Of String)) As List(Of RectangleF)
        Dim obstacles As New List(Of RectangleF)()
        For Each bounds In document.ViewBoundsById.Values
            Dim visualBounds = bounds
            ' The inflation covers the stroke: with a 0.5 mm line width, each side grows by 0.25.
            ' Rectangles that are empty after inflation are skipped.
            visualBounds.Inflate(CSng(document.Style.VisibleLineWidthMm * 0.5), CSng(document.Style.VisibleLineWidthMm * 0.5))
            If Not visualBounds.IsEmpty Then obstacles.Add(PaperToScreenBounds(visualBounds))
        Next

        For Each line In document.Lines
            ' A line from (10,5) to (2,8) with thickness 0.4 gives the rectangle with left, top,
            ' right and bottom of 1.8, 4.8, 10.2 and 8.2.
            Dim extent = CSng(line.Thickness * 0.5)
            Dim bounds = RectangleF.FromLTRB(
                CSng(Math.Min(line.A.X, line.B.X)) - extent,
                CSng(Math.Min(line.A.Y, line.B.Y)) - extent,
                CSng(Math.Max(line.A.X, line.B.X)) + extent,
                CSng(Math.Max(line.A.Y, line.B.Y)) + extent)
            obstacles.Add(PaperToScreenBounds(bounds))
        Next

        For Each curve In document.Curves
            If curve IsNot Nothing Then obstacles.Add(PaperToScreenBounds(curve.Bounds))
        Next

        For Each polygon In document.Polygons
            Dim bounds = RectangleF.FromLTRB(
                CSng(polygon.Points.Min(Function(point) point.X)),
                CSng(polygon.Points.Min(Function(point) point.Y)),
                CSng(polygon.Points.Max(Function(point) point.X)),
                CSng(polygon.Points.Max(Function(point) point.Y)))
            obstacles.Add(PaperToScreenBounds(bounds))
        Next

        ' Fixed text is left out here and handled separately by FixedTextScreenBounds. Text with a
        ' paper background uses the background rectangle, because that area is what gets covered.
        For Each glyph In document.TextPaths
            If fixedTextIds.Contains(glyph.DimensionId) Then Continue For
            Dim bounds = If(glyph.HasPaperBackground, glyph.PaperBackgroundBounds, glyph.Bounds)
            obstacles.Add(PaperToScreenBounds(bounds))
        Next

        Return obstacles
    End Function

    ''' <summary>
    ''' Selects exactly the text that ScreenPrimitiveBounds leaves out, using the same choice
    ''' between background and glyph bounds.
    ''' </summary>
    Private Function FixedTextScreenBounds(
            document As SheetDocument,
            fixedTextIds As ISet(Of String)) As List(Of RectangleF)
        Return document.TextPaths.
            Where(Function(glyph) fixedTextIds.Contains(glyph.DimensionId)).
            Select(Function(glyph)
                       Dim bounds = If(
                           glyph.HasPaperBackground,
                           glyph.PaperBackgroundBounds,
                           glyph.Bounds)
                       Return PaperToScreenBounds(bounds)
                   End Function).
            ToList()
    End Function

End Class
End Namespace
