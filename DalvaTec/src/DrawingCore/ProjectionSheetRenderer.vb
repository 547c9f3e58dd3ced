' Turns a projection drawing session into a finished paper sheet, and derives preset view settings
' for the canonical element pages. Build captures the session's settings and presentation, then
' resolves annotations against the plan and section features actually emitted. It lays out and
' draws the views with their dimensions, cut markers, annotations and captions, adds the title
' block, validates the page and packages it with a pick map and a fingerprint. For one build, the
' render spec's page format is swapped into instance fields and restored afterwards, so helpers
' read the current paper height, frame and title bounds from those fields. The Create...Settings
' methods return new settings rather than a sheet: views are switched to section modes, and the
' left section gets an automatically chosen scale when it has no override.
Option Strict On
Option Explicit On

Imports DalvaTec.ModelCore
Imports DalvaTec.ParametricCore
Imports Topomatic.Dtm.Layout
Imports TopoPolyline3 = Topomatic.Alg.Polyline3
Imports TopoPosition3 = Topomatic.Alg.Position3
Imports TopoVector3 = Topomatic.Alg.Vector3

Namespace DrawingCore
    Partial Public NotInheritable Class ProjectionSheetRenderer
        Implements IDisposable

        Private Const MaximumSupportedSheetSideMm As Double = 5000.0R
        Private Const AutomaticTextPackingToleranceMm As Double = 0.001R
        Private Const FallbackAxisBulgeThreshold As Double = 0.000000000001R
        Private Const SectionCoordinateClearance As Double = 0.00000001R
        ''' <summary>
        ''' Default frame rectangle spanning left 20, top 5, right 415, bottom 292, which is 395
        ''' wide and 287 tall; it seeds activeFrameBounds before any build has run.
        ''' </summary>
        Private Shared ReadOnly LegacyFrameBounds As RectangleF =
            RectangleF.FromLTRB(20.0F, 5.0F, 415.0F, 292.0F)

        ''' <summary>
        ''' Default title block rectangle, 185 wide and 55 tall, sharing the frame's top edge at 5
        ''' and right edge at 415.
        ''' </summary>
        Private Shared ReadOnly LegacyTitleBounds As RectangleF =
            RectangleF.FromLTRB(230.0F, 5.0F, 415.0F, 60.0F)

        ''' <summary>
        ''' Ascending candidate scale denominators for the beam-row left section;
        ''' ChooseReadableBeamRowLeftScale filters and reorders them, so this order does not decide
        ''' which one is picked.
        ''' </summary>
        Private Shared ReadOnly StandardScaleDenominators As Double() =
            {1.0R, 2.0R, 5.0R, 10.0R, 20.0R, 25.0R, 50.0R, 100.0R, 200.0R, 250.0R, 500.0R, 1000.0R, 2000.0R, 2500.0R, 5000.0R, 10000.0R}
        ''' <summary>
        ''' One instance draws the frame and the page title block for every build this renderer
        ''' performs.
        ''' </summary>
        Private ReadOnly paperRenderer As CubeSheetRenderer =
            New CubeSheetRenderer()
        Private projectionPresentation As ProjectionPresentationState
        ''' <summary>
        ''' Hidden-line projection results keyed with ordinal, case-sensitive comparison, so keys
        ''' that differ only in case stay separate entries.
        ''' </summary>
        Private ReadOnly projectionCache As Dictionary(Of String, SupportHiddenLineProjectionResult) =
            New Dictionary(Of String, SupportHiddenLineProjectionResult)(StringComparer.Ordinal)
        Private currentSectionDimensionView As ProjectionViewSettings
        Private disposedValue As Boolean
        ''' <summary>
        ''' Paper height of the page format being rendered. Build overwrites it from the render spec
        ''' and puts the previous value back in its Finally block; the initial 297 applies before
        ''' any build.
        ''' </summary>
        Private activePaperHeight As Double = 297.0R
        ''' <summary>
        ''' Frame rectangle passed to AddFrame during the current build; it is swapped and restored
        ''' together with activePaperHeight and activeTitleBounds.
        ''' </summary>
        Private activeFrameBounds As RectangleF = LegacyFrameBounds
        Private activeTitleBounds As RectangleF = LegacyTitleBounds
        Private lastAutoSizeGeometryPreparationCountValue As Integer

        ''' <summary>
        ''' Exposes lastAutoSizeGeometryPreparationCountValue to the assembly as a read-only count;
        ''' this property never changes it.
        ''' </summary>
        Friend ReadOnly Property LastAutoSizeGeometryPreparationCount As Integer
            Get
                Return lastAutoSizeGeometryPreparationCountValue
            End Get
        End Property


        ''' <summary>
        ''' Builds with the default spec: legacy A3 landscape page, legacy title profile, 1, 1 and
        ''' Nothing. It is the same spec the other single-argument entry points use, so their
        ''' settings and this sheet agree on the page.
        ''' </summary>
        Public Function Build(session As ProjectionDrawingSession) As ProjectionSheetBuildResult
            Return Build(
                session,
                New SheetRenderSpec(
                    SheetPageFormat.LegacyA3Landscape,
                    SheetTitleProfile.Legacy,
                    1,
                    1,
                    Nothing))
        End Function

        ''' <summary>
        ''' Produces the sheet result. On success, ownership of the new document passes to the
        ''' result; on any exception, the document is disposed here and the exception is rethrown.
        ''' </summary>
        Public Function Build(
                             session As ProjectionDrawingSession,
                             renderSpec As SheetRenderSpec
                             ) As ProjectionSheetBuildResult
            ' Handed to AddPlanAnnotations in the bridge-plan branch; it starts as False on every
            ' build.
            Dim planCaptionsPacked As Boolean = False
            ' Rejects use after Dispose before any argument is examined.
            ThrowIfDisposed()

            If session Is Nothing Then
                Throw New ArgumentNullException(NameOf(session))
            End If

            If renderSpec Is Nothing Then
                Throw New ArgumentNullException(NameOf(renderSpec))
            End If

            ' Every later step reads this one captured settings object. ValidateRuntimeViews
            ' checks it before any instance field is touched, so a rejection leaves the page
            ' format fields unchanged.
            Dim settings As ProjectionDrawingSettings = session.CaptureSettings()
            ValidateRuntimeViews(settings)

            ' The previous page format values are saved so the Finally block can restore them. The
            ' swap comes only after validation because the Try that undoes it starts further down.
            Dim previousPaperHeight As Double = activePaperHeight
            Dim previousFrameBounds As RectangleF = activeFrameBounds
            Dim previousTitleBounds As RectangleF = activeTitleBounds
            activePaperHeight = renderSpec.PageFormat.HeightMm
            activeFrameBounds = renderSpec.PageFormat.FrameBounds
            activeTitleBounds = renderSpec.PageFormat.TitleBlockBounds

            Dim sourceCapture As SourceCapture = session.SourceCapture
            Dim presentation As ProjectionPresentationState = session.GetPresentationState()
            ' Views, bounds and picking use the presentation's selected composition. The result
            ' still reports the session's own SourceCapture, and section feature emission reads
            ' that capture's frame.
            Dim effectiveCapture As SourceCapture = presentation.SelectedComposition
            Dim annotations As ProjectionAnnotationDocument = session.Annotations
            ' Plan geometry is filtered by the plan annotation options once, and both the
            ' empty-sheet test and view geometry creation use this filtered set.
            Dim planGeometry As ProjectionPlanGeometrySnapshot =
                FilterOptionEligiblePlanGeometry(presentation.VisiblePlanGeometry, settings.PlanAnnotationOptions)
            ' The document is created outside the Try, but its Catch disposes it if any later step
            ' fails.
            Dim document As SheetDocument = New SheetDocument(settings.Style, settings.TitleFields, renderSpec)
            Dim qualityNotes As List(Of String) = New List(Of String)()
            Dim beamRowWitnessLines As List(Of SheetLine) = New List(Of SheetLine)()
            Dim interactionOwners As Dictionary(Of String, ProjectionAnnotationInteractionOwner) =
                New Dictionary(Of String, ProjectionAnnotationInteractionOwner)(StringComparer.Ordinal)

            Try
                ' Notes about section lines hidden by a disabled host view are gathered first, so
                ' the intentionally hidden path reports them too.
                AddHiddenSectionHostQualityNotes(settings, qualityNotes)
                ' When nothing visible remains, the sheet becomes an unpublishable draft built by
                ' BuildIntentionallyHidden; the Finally still restores the page format on this
                ' early return.
                If IsIntentionallyEmptyPresentation(presentation, settings, planGeometry) Then
                    Return BuildIntentionallyHidden(
                        session,
                        sourceCapture,
                        effectiveCapture,
                        settings,
                        annotations,
                        renderSpec,
                        document,
                        qualityNotes)
                End If

                ' View geometry feeds both emitted feature catalogs, and annotation resolution
                ' depends on those catalogs, so these steps must run in this order.
                Dim viewGeometry As ProjectionViewGeometryCatalog =
                    CreateViewGeometry(presentation, settings, planGeometry)
                Dim emittedPlanFeatures As ProjectionEmittedPlanFeatureCatalog =
                    CreateEmittedPlanFeatureCatalog(effectiveCapture, settings, viewGeometry)
                Dim emittedSectionFeatures As ProjectionEmittedSectionFeatureCatalog =
                    CreateEmittedSectionFeatureCatalog(sourceCapture.Frame, viewGeometry)
                Dim annotationResolution As ProjectionAnnotationResolution =
                    session.ResolveAnnotations(emittedPlanFeatures, emittedSectionFeatures)

                ' The frame is drawn first and the line count is taken right after it, giving
                ' ValidateDocumentForSettings the boundary between frame lines and content lines.
                paperRenderer.AddFrame(document, activeFrameBounds)
                Dim linesAfterFrame As Integer = document.Lines.Count

                ' Plan bounds count toward the model bounds only when HasUsablePlanBounds accepts
                ' them for these settings and this geometry.
                Dim modelBounds As LocalBounds =
                    GetLocalBounds(
                        effectiveCapture.Frame,
                        presentation.VisibleModels,
                        HasUsablePlanBounds(settings, viewGeometry))
                Dim layout As ProjectionLayout =
                    CreateLayout(settings, modelBounds, viewGeometry, annotations.ShowAutomaticDimensions, renderSpec)
                AddViewOrigins(document, settings, layout)
                AddViewBounds(document, settings, layout, False)

                ' Pick elements start from the visible models and then gain the emitted section
                ' contours. The lookup is built only after that append, so AddView can find both
                ' kinds by key.
                Dim pickElements As List(Of ProjectionPickElement) =
                    CreatePickElements(effectiveCapture.Frame, presentation.VisibleModels)
                AddEmittedSectionPickElements(
                    pickElements,
                    effectiveCapture.Frame,
                    effectiveCapture.Elements,
                    emittedSectionFeatures)
                Dim pickElementLookup As Dictionary(Of String, ProjectionPickElement) =
                    CreatePickElementLookup(pickElements)
                Dim pickSegments As List(Of ProjectionPickSegment) = New List(Of ProjectionPickSegment)()
                Dim pickPoints As List(Of ProjectionPickPoint) = New List(Of ProjectionPickPoint)()
                Dim pickCurves As List(Of ProjectionPickCurve) = New List(Of ProjectionPickCurve)()
                Dim pickSectionSegments As List(Of ProjectionPickSectionSegment) =
                    New List(Of ProjectionPickSectionSegment)()
                ' One ordinal set is shared by every AddView call, so a key recorded while drawing
                ' one view is already present when the next view is drawn.
                Dim renderedElementKeys As HashSet(Of String) = New HashSet(Of String)(StringComparer.Ordinal)
                Dim dimensionCatalog As ProjectionDimensionDescriptorCatalog = Nothing
                ' The default caption baseline is the bottom of the top clearance bounds; only the
                ' bridge-plan branch replaces it.
                Dim captionBaseline As Double = layout.TopClearancePaperBounds.Bottom

                ' A bridge plan draws only the top view and uses the plan gabarit keys. Every
                ' other kind walks all configured views and uses the part gabarit keys.
                If settings.Kind = ProjectionDrawingKind.BridgePlan Then
                    ' A disabled top view is skipped, but the dimension catalog below is still
                    ' created, so this branch always returns one.
                    If viewGeometry(ProjectionKind.Top).Settings.Enabled Then
                        AddView(
                            document,
                            settings,
                            viewGeometry(ProjectionKind.Top),
                            effectiveCapture,
                            layout.TopOrigin,
                            qualityNotes,
                            pickSegments,
                            pickPoints,
                            pickCurves,
                            pickSectionSegments,
                            emittedSectionFeatures,
                            pickElementLookup,
                            renderedElementKeys)
                    End If

                    dimensionCatalog =
                        CreateDimensionCatalog(
                            document,
                            annotationResolution,
                            settings,
                            modelBounds,
                            layout,
                            viewGeometry,
                            annotations)
                    ' Only the two plan gabarit entries are drawn from the catalog. The catalog
                    ' itself exists regardless of the flag and is handed to
                    ' AddProjectionAnnotations below.
                    If annotations.ShowAutomaticDimensions Then
                        AddCatalogDimensions(
                            document,
                            dimensionCatalog,
                            New String() {"gabarit-plan-x", "gabarit-plan-y"})
                    End If

                    ' Pile annotations and plan captions need the top view to render normally,
                    ' which is checked separately from the Enabled test above.
                    If ViewRendersNormal(settings, ProjectionKind.Top) Then
                        AddPilePlanAnnotations(
                            document,
                            effectiveCapture,
                            settings,
                            layout,
                            viewGeometry(ProjectionKind.Top),
                            annotations.ShowAutomaticDimensions)
                    End If

                    ' Projection annotations are added after the catalog dimensions and before the
                    ' plan captions.
                    AddProjectionAnnotations(
                        document,
                        annotationResolution,
                        settings,
                        layout,
                        annotations,
                        dimensionCatalog,
                        qualityNotes)

                    ' The caption context is built only at this point, from a document that
                    ' already holds the dimensions and annotations.
                    If ViewRendersNormal(settings, ProjectionKind.Top) Then
                        Dim captionContext As PlanCaptionPlacementContext =
                            CreatePlanCaptionPlacementContext(document, settings, layout, annotations, renderSpec)
                        ' The True argument and planCaptionsPacked are passed straight through;
                        ' the returned baseline is the one AddCaptions uses later.
                        captionBaseline =
                            AddPlanAnnotations(
                                document,
                                effectiveCapture,
                                settings,
                                layout,
                                qualityNotes,
                                RenderedPlanAxisKeys(viewGeometry(ProjectionKind.Top)),
                                FallbackPlanAxes(viewGeometry(ProjectionKind.Top)),
                                captionContext,
                                True,
                                planCaptionsPacked)
                    End If
                Else
                    ' Views are drawn in the order of settings.Views. Each finds its geometry by
                    ' ViewId and its origin by both id and projection kind, so several views of
                    ' one kind, such as extra left sections, each get their own place.
                    For Each viewSettings As ProjectionViewSettings In settings.Views
                        Dim geometry As ProjectionViewGeometry = viewGeometry(viewSettings.ViewId)
                        If geometry.Settings.Enabled Then
                            AddView(
                                document,
                                settings,
                                geometry,
                                effectiveCapture,
                                layout.ViewOrigin(viewSettings.ViewId, viewSettings.View),
                                qualityNotes,
                                pickSegments,
                                pickPoints,
                                pickCurves,
                                pickSectionSegments,
                                emittedSectionFeatures,
                                pickElementLookup,
                                renderedElementKeys)
                        End If
                    Next

                    ' Built only after every view is drawn, from the same resolution, layout and
                    ' geometry as in the plan branch.
                    dimensionCatalog =
                        CreateDimensionCatalog(
                            document,
                            annotationResolution,
                            settings,
                            modelBounds,
                            layout,
                            viewGeometry,
                            annotations)
                    ' Part sheets draw four gabarit entries and then the section dimensions. Those
                    ' receive beamRowWitnessLines and interactionOwners, which later steps
                    ' consume.
                    If annotations.ShowAutomaticDimensions Then
                        AddCatalogDimensions(
                            document,
                            dimensionCatalog,
                            New String() {"gabarit-part-x", "gabarit-part-z", "gabarit-part-top-x", "gabarit-part-y"})
                        AddPartSectionDimensions(
                            document,
                            settings,
                            layout,
                            viewGeometry,
                            beamRowWitnessLines,
                            interactionOwners)
                    End If

                    ' Section cut markers are drawn whatever the automatic-dimension flag, and
                    ' they share the interactionOwners dictionary with the section dimensions.
                    AddSectionCutMarkers(document, settings, layout, viewGeometry, interactionOwners)
                    AddProjectionAnnotations(
                        document,
                        annotationResolution,
                        settings,
                        layout,
                        annotations,
                        dimensionCatalog,
                        qualityNotes)
                End If

                ' Runs after every dimension is placed, so the collected witness lines are split
                ' around all dimension glyphs. On bridge plans nothing adds to this list, so it
                ' stays empty.
                SplitBeamRowWitnessLinesAroundDimensionGlyphs(document, beamRowWitnessLines)
                ' Second line count, taken before captions, footer and title block; it marks where
                ' annotation lines end for validation.
                Dim linesAfterAnnotations As Integer = document.Lines.Count
                Dim captionOwners As IReadOnlyDictionary(Of SheetGlyphPath, ProjectionAnnotationInteractionOwner) =
                    AddCaptions(document, settings, layout, captionBaseline)
                ' Caption owners are combined with the owners gathered by dimensions and cut
                ' markers when the view interaction bounds are filled in.
                PopulateViewInteractionBounds(document, annotationResolution, captionOwners, interactionOwners)

                ' The footer needs both the session flag and at least one automatic dimension in
                ' the settings.
                If annotations.ShowAutomaticDimensions AndAlso HasAutomaticDimensions(settings) Then
                    AddDimensionsFooter(document, settings, renderSpec)
                End If

                ' Polygon, text and curve counts are taken before the title block is added, so
                ' validation compares counts that exclude the title block's primitives.
                Dim polygonCount As Integer = document.Polygons.Count
                Dim textPathCount As Integer = document.TextPaths.Count
                Dim curveCount As Integer = document.Curves.Count
                Dim drawingName As String = settings.TitleFields.DrawingName
                ' A blank or whitespace drawing name falls back to a default chosen first by sheet
                ' kind, then by title profile.
                If String.IsNullOrWhiteSpace(drawingName) Then
                    If settings.Kind = ProjectionDrawingKind.BridgePlan Then
                        drawingName = "План моста"
                    ElseIf renderSpec.TitleProfile = SheetTitleProfile.Legacy Then
                        drawingName = "Ортогональные проекции элемента"
                    Else
                        drawingName = "Ортогональные виды"
                    End If
                End If

                ' The scale label is always "1:" plus the sheet-wide denominator, even when
                ' individual views carry their own overrides.
                paperRenderer.AddPageTitleBlock(
                    document,
                    drawingName,
                    "1:" & ScaleLabel(settings.ScaleDenominator),
                    True)

                ' Validation receives the free-text ids and the ids of normal top-level
                ' annotations to check against the document, together with the counts recorded
                ' before the title block.
                ValidateDocumentForSettings(
                    document,
                    settings,
                    linesAfterFrame,
                    linesAfterAnnotations,
                    polygonCount,
                    textPathCount,
                    curveCount,
                    FreeTextAnnotationIds(annotations),
                    NormalTopLevelAnnotationIds(annotationResolution, settings))

                ' The result counts as valid only when the document's own flag and this structural
                ' check both pass.
                Dim structurallyValid As Boolean = DocumentIsStructurallyValid(document)
                ' The pick map is stamped with the effective capture's source revision, which ties
                ' hit-testing to the composition that was drawn.
                Dim pickMap As ProjectionPickMap =
                    New ProjectionPickMap(
                        effectiveCapture.SourceRevision,
                        pickElements,
                        pickSegments,
                        pickPoints,
                        pickCurves,
                        pickSectionSegments)

                ' Quality notes are de-duplicated with ordinal comparison, and LINQ Distinct keeps
                ' the first-seen order.
                Return New ProjectionSheetBuildResult(
                    Me,
                    document,
                    sourceCapture,
                    settings,
                    annotations,
                    annotationResolution,
                    pickMap,
                    emittedPlanFeatures,
                    emittedSectionFeatures,
                    dimensionCatalog,
                    renderSpec,
                    document.IsValid AndAlso structurallyValid,
                    PrimitiveFingerprint(document),
                    qualityNotes.Distinct(StringComparer.Ordinal))
            Catch
                ' Only failure disposes the document, because on success the caller receives it
                ' inside the result.
                document.Dispose()
                Throw
            Finally
                ' Restored on success, on failure and on the early hidden-sheet return alike.
                activePaperHeight = previousPaperHeight
                activeFrameBounds = previousFrameBounds
                activeTitleBounds = previousTitleBounds
            End Try
        End Function

        ''' <summary>
        ''' Adds one note for each enabled, sectioned view whose cut host view is disabled. The
        ''' designation appears on both sides of the dash, so designation A names the line A-A.
        ''' </summary>
        Private Shared Sub AddHiddenSectionHostQualityNotes(
                                                           settings As ProjectionDrawingSettings,
                                                           qualityNotes As IList(Of String)
                                                           )
            For Each viewSettings In settings.Views
                If Not viewSettings.Enabled OrElse viewSettings.SectionMode = ProjectionSectionMode.None Then
                    Continue For
                End If

                ' The host is looked up by SectionCutHostViewId, so the section view itself can
                ' stay enabled while its cut line is hidden.
                If Not settings.ViewSettings(viewSettings.SectionCutHostViewId).Enabled Then
                    Dim message As String =
                "Линия сечения «" & viewSettings.SectionDesignation & "-" & viewSettings.SectionDesignation & "» " &
                "скрыта, потому что вид её размещения отключён."
                    ' Views sharing a designation and a disabled host produce only one note.
                    If Not qualityNotes.Contains(message) Then
                        qualityNotes.Add(message)
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Builds the draft sheet for a presentation with nothing to draw. Annotations are resolved
        ''' against empty feature catalogs, and each resolution issue is printed as a warning and
        ''' also kept as a quality note.
        ''' </summary>
        Private Function BuildIntentionallyHidden(
                                                 session As ProjectionDrawingSession,
                                                 sourceCapture As SourceCapture,
                                                 effectiveCapture As SourceCapture,
                                                 settings As ProjectionDrawingSettings,
                                                 annotations As ProjectionAnnotationDocument,
                                                 renderSpec As SheetRenderSpec,
                                                 document As SheetDocument,
                                                 qualityNotes As IList(Of String)
                                                 ) As ProjectionSheetBuildResult
            Dim emittedPlanFeatures As ProjectionEmittedPlanFeatureCatalog =
                New ProjectionEmittedPlanFeatureCatalog(
                    Array.Empty(Of ProjectionEmittedPlanFeature)(),
                    Array.Empty(Of ProjectionEmittedPlanCurve)())
            Dim emittedSectionFeatures As ProjectionEmittedSectionFeatureCatalog =
                New ProjectionEmittedSectionFeatureCatalog(Array.Empty(Of ProjectionEmittedSectionContourSegment)())
            Dim annotationResolution As ProjectionAnnotationResolution =
                session.ResolveAnnotations(emittedPlanFeatures, emittedSectionFeatures)

            paperRenderer.AddFrame(document, activeFrameBounds)
            Dim linesAfterFrame As Integer = document.Lines.Count

            For Each issue In annotationResolution.Issues
                Dim message As String =
                    "Аннотация «" & issue.AnnotationId & "»: " & issue.Message
                AddWarning(document, message)
                If Not qualityNotes.Contains(message) Then
                    qualityNotes.Add(message)
                End If
            Next

            ' Free texts need no geometry, so they are still drawn on the draft.
            For Each freeText In annotations.FreeTexts
                AddProjectionFreeText(document, freeText)
            Next

            ' This warning is always added, and the result's validity flag is fixed at False
            ' below, which marks the sheet unpublishable.
            Dim hiddenGeometryMessage As String =
                "Все категории исходной геометрии плана скрыты настройками листа; " &
                "лист сохранён как непубликуемый черновик."
            AddWarning(document, hiddenGeometryMessage)
            If Not qualityNotes.Contains(hiddenGeometryMessage) Then
                qualityNotes.Add(hiddenGeometryMessage)
            End If

            Dim linesAfterAnnotations As Integer = document.Lines.Count
            Dim polygonCount As Integer = document.Polygons.Count
            Dim textPathCount As Integer = document.TextPaths.Count
            Dim curveCount As Integer = document.Curves.Count
            Dim drawingName As String = settings.TitleFields.DrawingName
            ' Unlike Build, the fallback name here is always the bridge-plan name, whatever the
            ' sheet kind or title profile.
            If String.IsNullOrWhiteSpace(drawingName) Then
                drawingName = "План моста"
            End If

            paperRenderer.AddPageTitleBlock(
                document,
                drawingName,
                "1:" & ScaleLabel(settings.ScaleDenominator),
                True)

            ' No normal top-level annotation ids are expected on a draft, so an empty ordinal set
            ' is passed.
            ValidateDocumentForSettings(
                document,
                settings,
                linesAfterFrame,
                linesAfterAnnotations,
                polygonCount,
                textPathCount,
                curveCount,
                FreeTextAnnotationIds(annotations),
                New HashSet(Of String)(StringComparer.Ordinal))

            ' The pick map has no elements, segments, points or curves but still carries the
            ' effective capture's revision.
            Dim pickMap As ProjectionPickMap =
                New ProjectionPickMap(
                    effectiveCapture.SourceRevision,
                    Array.Empty(Of ProjectionPickElement)(),
                    Array.Empty(Of ProjectionPickSegment)(),
                    Array.Empty(Of ProjectionPickPoint)(),
                    Array.Empty(Of ProjectionPickCurve)())

            Dim fingerprint As String = PrimitiveFingerprint(document)
            ' Returned with an empty dimension catalog and a False validity flag, while the
            ' document's ownership passes to the result as in Build.
            Return New ProjectionSheetBuildResult(
                Me,
                document,
                sourceCapture,
                settings,
                annotations,
                annotationResolution,
                pickMap,
                emittedPlanFeatures,
                emittedSectionFeatures,
                ProjectionDimensionDescriptorCatalog.Empty,
                renderSpec,
                False,
                fingerprint,
                qualityNotes.Distinct(StringComparer.Ordinal))
        End Function

        ''' <summary>
        ''' Uses the same default legacy A3 spec as Build(session) and forwards to the overload that
        ''' takes a spec.
        ''' </summary>
        Public Function CreateFittedSettings(session As ProjectionDrawingSession) As ProjectionDrawingSettings
            Return CreateFittedSettings(
                session,
                New SheetRenderSpec(
                    SheetPageFormat.LegacyA3Landscape,
                    SheetTitleProfile.Legacy,
                    1,
                    1,
                    Nothing))
        End Function

        ''' <summary>Creates the canonical A3 «План и два сечения» page from an existing orthographic session.</summary>
        Public Function CreatePlanAndSectionsSettings(session As ProjectionDrawingSession) As ProjectionDrawingSettings
            ' Forwards with the same default legacy A3 spec as Build(session).
            Return CreatePlanAndSectionsSettings(
                session,
                New SheetRenderSpec(
                    SheetPageFormat.LegacyA3Landscape,
                    SheetTitleProfile.Legacy,
                    1,
                    1,
                    Nothing))
        End Function

        ''' <summary>Creates the canonical A3 «План и два сечения» page from an existing orthographic session.</summary>
        Public Function CreatePlanAndSectionsSettings(
                                                     session As ProjectionDrawingSession,
                                                     renderSpec As SheetRenderSpec
                                                     ) As ProjectionDrawingSettings
            ThrowIfDisposed()

            If session Is Nothing Then
                Throw New ArgumentNullException(NameOf(session))
            End If

            If renderSpec Is Nothing Then
                Throw New ArgumentNullException(NameOf(renderSpec))
            End If

            Dim current As ProjectionDrawingSettings = session.CaptureSettings()
            ' Only element orthographic sheets qualify; any other kind throws before the canonical
            ' views are checked.
            If current.Kind <> ProjectionDrawingKind.ElementOrthographic Then
                Throw New InvalidOperationException(
                    "Пресет «План и два сечения» доступен только для ортогонального листа детали.")
            End If

            ValidateCanonicalRuntimeViews(current)

            ' Section coordinates are chosen against the effective capture, starting from each
            ' seed's current coordinate.
            Dim capture As SourceCapture = session.GetEffectiveCapture()

            Dim frontSeed As ProjectionViewSettings = current.ViewSettings(ProjectionKind.Front)
            Dim topSeed As ProjectionViewSettings = current.ViewSettings(ProjectionKind.Top)
            Dim leftSeed As ProjectionViewSettings = current.ViewSettings(ProjectionKind.Left)

            Dim frontSectionCoordinate As Double =
                ChooseSectionCoordinate(
                    capture,
                    frontSeed,
                    ProjectionKind.Front,
                    frontSeed.LocalCoordinateMetres)
            Dim leftSectionCoordinate As Double =
                ChooseSectionCoordinate(
                    capture,
                    leftSeed,
                    ProjectionKind.Left,
                    leftSeed.LocalCoordinateMetres)

            ' Index order matters: the code below treats views(2) as the left section. Front and
            ' left become section-only, and top stays a plain projection.
            Dim views As ProjectionViewSettings() =
                {
                    CreatePresetView(frontSeed, ProjectionSectionMode.SectionOnly, frontSectionCoordinate),
                    CreatePresetView(topSeed, ProjectionSectionMode.None, topSeed.LocalCoordinateMetres),
                    CreatePresetView(leftSeed, ProjectionSectionMode.SectionOnly, leftSectionCoordinate)
                }

            ' An explicit scale override on the left view is kept. Otherwise a scale is derived
            ' from its closed section for this page spec.
            If Not views(2).ScaleDenominatorOverride.HasValue Then
                ' Temporary settings holding the new views let CreateViewGeometry compute the left
                ' section as it will be configured, with the sheet-wide scale unchanged.
                Dim unscaledSettings As ProjectionDrawingSettings =
                    New ProjectionDrawingSettings(
                        current.Scope,
                        current.Kind,
                        current.SelectionMode,
                        current.References,
                        current.ScaleDenominator,
                        current.Origin,
                        current.ShowHiddenLines,
                        current.Style,
                        current.TitleFields,
                        current.PlanAnnotationOptions,
                        views,
                        current.HiddenPlanCategoryKeys,
                        current.PlanCategoryStyles)

                Dim unscaledGeometry As ProjectionViewGeometryCatalog =
                    CreateViewGeometry(
                        session.GetPresentationState(),
                        unscaledSettings,
                        FilterOptionEligiblePlanGeometry(
                            session.GetPresentationState().VisiblePlanGeometry,
                            unscaledSettings.PlanAnnotationOptions))
                ' When ClosedSectionScale returns Nothing, the view stays as created. A value is
                ' stored as an override, and CopyViewWithScale also sets the view's front link to
                ' False.
                Dim selectedScale As Double? =
                    ClosedSectionScale(unscaledGeometry(ProjectionKind.Left), renderSpec)
                If selectedScale.HasValue Then
                    views(2) = CopyViewWithScale(views(2), selectedScale)
                End If
            End If

            ' The returned settings keep everything from the captured settings except the view
            ' array.
            Return New ProjectionDrawingSettings(
                current.Scope,
                current.Kind,
                current.SelectionMode,
                current.References,
                current.ScaleDenominator,
                current.Origin,
                current.ShowHiddenLines,
                current.Style,
                current.TitleFields,
                current.PlanAnnotationOptions,
                views,
                current.HiddenPlanCategoryKeys,
                current.PlanCategoryStyles)
        End Function

        ''' <summary>
        ''' Builds one more left section view for a draft and checks it against the draft. The draft
        ''' is not changed; only the new view is returned.
        ''' </summary>
        Friend Function CreateExtraLeftSectionCandidate(
                                                       session As ProjectionDrawingSession,
                                                       draftSettings As ProjectionDrawingSettings,
                                                       seed As ProjectionViewSettings,
                                                       requestValue As ProjectionExtraSectionRequest
                                                       ) As ProjectionViewSettings
            ThrowIfDisposed()
            If session Is Nothing Then
                Throw New ArgumentNullException(NameOf(session))
            End If

            If draftSettings Is Nothing Then
                Throw New ArgumentNullException(NameOf(draftSettings))
            End If

            If seed Is Nothing Then
                Throw New ArgumentNullException(NameOf(seed))
            End If

            If requestValue Is Nothing Then
                Throw New ArgumentNullException(NameOf(requestValue))
            End If

            ' Both the sheet kind and the seed's projection are checked, so a seed of another
            ' projection throws even on an orthographic sheet.
            If draftSettings.Kind <> ProjectionDrawingKind.ElementOrthographic OrElse
                seed.View <> ProjectionKind.Left Then
                Throw New InvalidOperationException(
                    "Дополнительное сечение доступно только для ортогонального вида слева.")
            End If

            Dim capture As SourceCapture = session.GetEffectiveCapture()
            Dim sectionCoordinate As Double =
                ChooseSectionCoordinate(capture, seed, ProjectionKind.Left, seed.LocalCoordinateMetres)
            ' The front view is looked up by the literal id "front", and its scale override is
            ' copied onto the new section.
            Dim frontSettings As ProjectionViewSettings = draftSettings.ViewSettings("front")
            ' The candidate is enabled at zero paper offset and linked. It is section-only at the
            ' chosen coordinate, with no beam row, the requested id and designation, and "top" as
            ' its cut host view.
            Dim candidate As ProjectionViewSettings =
                New ProjectionViewSettings(
                    requestValue.NewViewId,
                    ProjectionKind.Left,
                    True,
                    New PaperPoint2(0, 0),
                    seed.HiddenMode,
                    ProjectionSectionMode.SectionOnly,
                    sectionCoordinate,
                    seed.SectionHatch,
                    seed.SectionElements,
                    frontSettings.ScaleDenominatorOverride,
                    True,
                    Nothing,
                    requestValue.SectionDesignation,
                    "top")

            ' ToList copies the draft's views, so appending the candidate leaves the draft's own
            ' collection as it was.
            Dim views As List(Of ProjectionViewSettings) = draftSettings.Views.ToList()
            views.Add(candidate)
            Dim candidateSettings As ProjectionDrawingSettings =
                New ProjectionDrawingSettings(
                    draftSettings.Scope,
                    draftSettings.Kind,
                    draftSettings.SelectionMode,
                    draftSettings.References,
                    draftSettings.ScaleDenominator,
                    draftSettings.Origin,
                    draftSettings.ShowHiddenLines,
                    draftSettings.Style,
                    draftSettings.TitleFields,
                    draftSettings.PlanAnnotationOptions,
                    views,
                    draftSettings.HiddenPlanCategoryKeys,
                    draftSettings.PlanCategoryStyles)
            ' A candidate whose section has no closed contour is rejected before the combined
            ' settings are checked.
            If CreateSectionGeometry(capture, candidate).ClosedSectionBounds Is Nothing Then
                Throw New InvalidOperationException(
                    "Для дополнительного сечения не найден замкнутый контур.")
            End If

            ' Throws if the combined views are not supported; the combined settings are then
            ' dropped and only the candidate is returned.
            ProjectionDrawingSettings.RequireSupportedNormalExtraViews(candidateSettings)
            Return candidate
        End Function

        ''' <summary>
        ''' Picks a new scale for the beam-row left section only when its current scale would need a
        ''' packed label fan. Example: an effective scale of 50 that packs tries 10000, 5000, 2500,
        ''' 2000, 1000, 500, 250, 200 and 100 in that order, returning the first that does not pack.
        ''' If every candidate packs, the method throws.
        ''' </summary>
        Private Function ChooseReadableBeamRowLeftScale(
                                                       current As ProjectionDrawingSettings,
                                                       views As ProjectionViewSettings(),
                                                       geometry As ProjectionViewGeometry,
                                                       renderSpec As SheetRenderSpec,
                                                       labelSpans As IEnumerable(Of SectionDimensionSpan),
                                                       coverageSpans As IEnumerable(Of SectionDimensionSpan)
                                                       ) As Double?
            ' The starting point is the left view's effective scale as EffectiveViewScale computes
            ' it from the settings and views(2).
            Dim preferredScale As Double = EffectiveViewScale(current, views(2))
            If Not BeamRowLeftScaleUsesPackedFan(
                    current,
                    geometry,
                    renderSpec,
                    labelSpans,
                    coverageSpans,
                    preferredScale) Then
                ' Nothing means the current scale already places the spans without packing, so the
                ' caller writes no override.
                Return Nothing
            End If

            For Each scale In StandardScaleDenominators.
                Where(Function(value As Double) value > preferredScale).
                OrderByDescending(Function(value As Double) value)
                If Not BeamRowLeftScaleUsesPackedFan(
                        current,
                        geometry,
                        renderSpec,
                        labelSpans,
                        coverageSpans,
                        scale) Then
                    Return scale
                End If
            Next

            Throw New InvalidOperationException(
                "Не удалось подобрать читаемый масштаб поперечного сечения для размерной цепочки.")
        End Function

        ''' <summary>
        ''' Places the section's dimension spans at one scale on a throw-away document and returns
        ''' the packed-fan flag that the trial placement leaves.
        ''' </summary>
        Private Function BeamRowLeftScaleUsesPackedFan(
                                                      current As ProjectionDrawingSettings,
                                                      geometry As ProjectionViewGeometry,
                                                      renderSpec As SheetRenderSpec,
                                                      labelSpans As IEnumerable(Of SectionDimensionSpan),
                                                      coverageSpans As IEnumerable(Of SectionDimensionSpan),
                                                      scaleDenominator As Double
                                                      ) As Boolean
            ' ClosedSectionBounds is read without a null check, so the geometry passed in must
            ' have a closed section.
            Dim closedBounds As ViewGeometryBounds = geometry.ClosedSectionBounds
            ' A zero origin serves the trial placement, whose document is discarded.
            Dim origin As PaperPoint2 = New PaperPoint2(0, 0)
            ' Paper rectangle of the closed section at the candidate scale, used as the clean area
            ' the spans are placed around.
            Dim cleanBounds As RectangleF =
                ProjectionPaperBounds(
                    closedBounds.MinimumU,
                    closedBounds.MaximumU,
                    closedBounds.MinimumV,
                    closedBounds.MaximumV,
                    origin,
                    scaleDenominator)

            Dim usesPackedFan As Boolean = False
            ' Using disposes the evaluation document when the method returns, so nothing drawn in
            ' this trial reaches a real sheet.
            Using evaluationDocument As SheetDocument = New SheetDocument(current.Style, current.TitleFields, renderSpec)
                ' The trial uses the key section-left-y. A placement that fails outright throws
                ' rather than counting as packed or unpacked.
                If Not TryAddDisjointSectionDimensionSpans(
                        evaluationDocument,
                        geometry,
                        origin,
                        cleanBounds,
                        closedBounds,
                        labelSpans,
                        coverageSpans,
                        "section-left-y",
                        scaleDenominator,
                        usesPackedFan) Then
                    Throw New InvalidOperationException(
                        "Не удалось оценить читаемость размерной цепочки поперечного сечения.")
                End If

                Return usesPackedFan
            End Using
        End Function

        ''' <summary>Creates the canonical A3 «План, продольный разрез ряда и поперечное сечение» page.</summary>
        Public Function CreateBeamRowAndSectionsSettings(
                                                        session As ProjectionDrawingSession,
                                                        rowNumber As Integer
                                                        ) As ProjectionDrawingSettings
            Return CreateBeamRowAndSectionsSettings(
                session,
                rowNumber,
                New SheetRenderSpec(
                    SheetPageFormat.LegacyA3Landscape,
                    SheetTitleProfile.Legacy,
                    1,
                    1,
                    Nothing))
        End Function

        ''' <summary>Creates the canonical A3 «План, продольный разрез ряда и поперечное сечение» page.</summary>
        Public Function CreateBeamRowAndSectionsSettings(
                                                        session As ProjectionDrawingSession,
                                                        rowNumber As Integer,
                                                        renderSpec As SheetRenderSpec
                                                        ) As ProjectionDrawingSettings
            ThrowIfDisposed()

            If session Is Nothing Then
                Throw New ArgumentNullException(NameOf(session))
            End If

            If renderSpec Is Nothing Then
                Throw New ArgumentNullException(NameOf(renderSpec))
            End If

            ' As in the plan-and-sections preset, only element orthographic sheets are accepted.
            Dim current As ProjectionDrawingSettings = session.CaptureSettings()
            If current.Kind <> ProjectionDrawingKind.ElementOrthographic Then
                Throw New InvalidOperationException(
                    "Пресет продольного сечения ряда доступен только для ортогонального листа детали.")
            End If

            ValidateCanonicalRuntimeViews(current)

            Dim capture As SourceCapture = session.GetEffectiveCapture()

            Dim frontSeed As ProjectionViewSettings = current.ViewSettings(ProjectionKind.Front)
            Dim topSeed As ProjectionViewSettings = current.ViewSettings(ProjectionKind.Top)
            Dim leftSeed As ProjectionViewSettings = current.ViewSettings(ProjectionKind.Left)

            ' The builder validates the selected row before the settings are returned.
            BeamRowSectionGeometryBuilder.Create(
                capture.Frame,
                capture.Elements,
                frontSeed.SectionElements,
                rowNumber)

            ' Only the left section coordinate is chosen here; the front view keeps its seed
            ' coordinate because it is drawn as a beam-row section.
            Dim leftSectionCoordinate As Double =
                ChooseSectionCoordinate(
                    capture,
                    leftSeed,
                    ProjectionKind.Left,
                    leftSeed.LocalCoordinateMetres)

            ' The front view becomes an unlinked beam-row section bound to rowNumber. The top view
            ' is enabled and linked, carrying the front view's scale override, and the left view
            ' is a section-only preset.
            Dim views As ProjectionViewSettings() =
                {
                    New ProjectionViewSettings(
                        frontSeed.ViewId,
                        frontSeed.View,
                        True,
                        New PaperPoint2(0, 0),
                        frontSeed.HiddenMode,
                        ProjectionSectionMode.BeamRowSectionOnly,
                        frontSeed.LocalCoordinateMetres,
                        frontSeed.SectionHatch,
                        frontSeed.SectionElements,
                        frontSeed.ScaleDenominatorOverride,
                        False,
                        rowNumber,
                        frontSeed.SectionDesignation,
                        frontSeed.SectionCutHostViewId),
                    New ProjectionViewSettings(
                        topSeed.ViewId,
                        topSeed.View,
                        True,
                        New PaperPoint2(0, 0),
                        topSeed.HiddenMode,
                        ProjectionSectionMode.None,
                        topSeed.LocalCoordinateMetres,
                        topSeed.SectionHatch,
                        topSeed.SectionElements,
                        frontSeed.ScaleDenominatorOverride,
                        True,
                        Nothing,
                        topSeed.SectionDesignation,
                        topSeed.SectionCutHostViewId),
                    CreatePresetView(
                        leftSeed,
                        ProjectionSectionMode.SectionOnly,
                        leftSectionCoordinate)
                }

            ' An explicit left override is kept. Otherwise the automatic scale depends on whether
            ' disjoint dimension spans exist and whether they would need a packed fan.
            If Not views(2).ScaleDenominatorOverride.HasValue Then
                Dim leftGeometry As ProjectionViewGeometry =
                    CreateSectionGeometry(capture, views(2))
                Dim labelSpans As List(Of SectionDimensionSpan) = Nothing
                Dim coverageSpans As List(Of SectionDimensionSpan) = Nothing
                ' When spans cannot be created, the left view keeps no override and the sheet-wide
                ' scale applies through its settings.
                If TryCreateDisjointLeftSectionSpans(leftGeometry, labelSpans, coverageSpans) Then
                    Dim selectedScale As Double? =
                        ChooseReadableBeamRowLeftScale(
                            current,
                            views,
                            leftGeometry,
                            renderSpec,
                            labelSpans,
                            coverageSpans)
                    ' A Nothing result means the effective scale already reads well, so views(2)
                    ' is left as created.
                    If selectedScale.HasValue Then
                        views(2) = CopyViewWithScale(views(2), selectedScale)
                    End If
                End If
            End If

            Return New ProjectionDrawingSettings(
                current.Scope,
                current.Kind,
                current.SelectionMode,
                current.References,
                current.ScaleDenominator,
                current.Origin,
                current.ShowHiddenLines,
                current.Style,
                current.TitleFields,
                current.PlanAnnotationOptions,
                views,
                current.HiddenPlanCategoryKeys,
                current.PlanCategoryStyles)
        End Function

        ''' <summary>
        ''' Copies a seed view as an enabled preset at zero paper offset with the given section mode
        ''' and coordinate. It keeps the seed's scale override and link flag and drops any beam-row
        ''' number.
        ''' </summary>
        Private Shared Function CreatePresetView(
                                                source As ProjectionViewSettings,
                                                sectionMode As ProjectionSectionMode,
                                                localCoordinateMetres As Double
                                                ) As ProjectionViewSettings
            Return New ProjectionViewSettings(
                source.ViewId,
                source.View,
                True,
                New PaperPoint2(0, 0),
                source.HiddenMode,
                sectionMode,
                localCoordinateMetres,
                source.SectionHatch,
                source.SectionElements,
                source.ScaleDenominatorOverride,
                source.LinkedToFront,
                Nothing,
                source.SectionDesignation,
                source.SectionCutHostViewId)
        End Function

        ''' <summary>
        ''' Copies a view unchanged except for the scale override, and always sets LinkedToFront to
        ''' False on the copy.
        ''' </summary>
        Private Shared Function CopyViewWithScale(
                                                 source As ProjectionViewSettings,
                                                 scaleDenominatorOverride As Double?
                                                 ) As ProjectionViewSettings
            Return New ProjectionViewSettings(
                source.ViewId,
                source.View,
                source.Enabled,
                source.PaperOffset,
                source.HiddenMode,
                source.SectionMode,
                source.LocalCoordinateMetres,
                source.SectionHatch,
                source.SectionElements,
                scaleDenominatorOverride,
                False,
                source.BeamRowNumber,
                source.SectionDesignation,
                source.SectionCutHostViewId)
        End Function

    End Class


End Namespace
