' Builds per-view projection geometry and moves finished sheets to the screen, SVG files and
' printers. Paper rectangles become screen rectangles by mirroring Y against the paper height. The
' fitted drawing area is the frame minus fixed margins, kept above the title block. Every public
' output path first calls ThrowIfDisposed and ValidateOwnedResult, then requires
' result.CanPublish(session); SVG export checks it again after writing. CreateViewGeometry sends
' each configured view to a disabled, beam-row section, section, plan or normal geometry builder,
' and CreateEmittedPlanFeatureCatalog later flattens the plan features that view geometry holds.
Imports System.Buffers
Imports System.Drawing
Imports System.Drawing.Printing

Imports System.Globalization
Imports System.IO
Imports System.Text

Namespace DrawingCore
Partial Public NotInheritable Class ProjectionSheetRenderer
    Implements IDisposable

    ''' <summary>
    ''' Tests one candidate offset: every movable rectangle is shifted by (offsetX, offsetY), and
    ''' fixed rectangles are tested where they are. Each rectangle must lie inside the frame and
    ''' must not overlap any obstacle at zero gap. The first failure returns False, and empty inputs
    ''' return True. Example: an item at (10,10,5,5) with offset (3,-2) is tested at (13,8,5,5).
    ''' </summary>
    Private Shared Function PlacementFitsCandidate(
        movableBounds As IEnumerable(Of RectangleF),
        fixedBounds As IEnumerable(Of RectangleF),
        frame As RectangleF,
        obstacles As IEnumerable(Of RectangleF),
        offsetX As Double,
        offsetY As Double) As Boolean
        For Each itemBounds In movableBounds
            ' Only the position is shifted and narrowed to Single; width and height are unchanged.
            Dim itr = New RectangleF(CSng(itemBounds.Left + offsetX), CSng(itemBounds.Top + offsetY), itemBounds.Width, itemBounds.Height)
            If Not Contains(frame, itr) OrElse obstacles.Any(
                Function(obstacle) BoundsOverlapWithGap(itr, obstacle, 0R)) Then
                Return False
            End If
        Next

        ' Fixed bounds do not depend on the offset, so any fixed item outside the frame or on an
        ' obstacle rejects every candidate.
        For Each itemBounds In fixedBounds
            If Not Contains(frame, itemBounds) OrElse obstacles.Any(
                Function(obstacle) BoundsOverlapWithGap(itemBounds, obstacle, 0R)) Then
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Converts the footer's paper bounds to screen space and passes Nothing through when no footer
    ''' is shown.
    ''' </summary>
    Private Function FooterScreenBounds(
        settings As ProjectionDrawingSettings,
        annotations As ProjectionAnnotationDocument,
        renderSpec As SheetRenderSpec) As RectangleF?
        Dim footerPaperBounds = Me.FooterPaperBounds(
            settings,
            annotations,
            renderSpec)
        If Not footerPaperBounds.HasValue Then
            Return Nothing
        End If

        Return PaperToScreenBounds(footerPaperBounds.Value)
    End Function

    ''' <summary>
    ''' Measures the footer by building a temporary SheetDocument, adding only the footer text to
    ''' it, and reading that text's bounds. The document is disposed on return, but RectangleF is a
    ''' structure, so the returned bounds remain valid.
    ''' </summary>
    Private Function FooterPaperBounds(
        settings As ProjectionDrawingSettings,
        annotations As ProjectionAnnotationDocument,
        renderSpec As SheetRenderSpec) As RectangleF?
        ' A footer exists only when the annotations enable automatic dimensions and the settings
        ' actually provide some.
        If Not annotations.ShowAutomaticDimensions OrElse Not HasAutomaticDimensions(settings) Then
            Return Nothing
        End If

        Using document As New SheetDocument(
            settings.Style,
            settings.TitleFields,
            renderSpec)
            AddDimensionsFooter(
                document,
                settings,
                renderSpec)
            ' The document is new and AddDimensionsFooter adds one text, so index 0 is that footer
            ' text.
            Return document.TextPaths(0).Bounds
        End Using
    End Function

    ''' <summary>
    ''' Places the fixed dimensions caption in small text, left aligned with no rotation, 5 mm right
    ''' of the title block's left edge and 6 mm past its bottom edge in paper coordinates.
    ''' FooterPaperBounds measures the footer from this same call, so changing the offsets here
    ''' moves the measured bounds too.
    ''' </summary>
    Private Sub AddDimensionsFooter(
        document As SheetDocument,
        settings As ProjectionDrawingSettings,
        renderSpec As SheetRenderSpec)
        Dim title = renderSpec.PageFormat.TitleBlockBounds
        paperRenderer.AddText(
            document,
            "Габаритные размеры в локальной системе, мм",
            title.Left + 5.0,
            title.Bottom + 6.0,
            settings.Style.SmallTextHeightMm,
            "left",
            0.0,
            Nothing,
            True,
            New RectangleF(),
            False)
    End Sub

    ''' <summary>
    ''' Mirrors vertically against activePaperHeight and leaves X unchanged. Example: with height
    ''' 297, a paper rectangle with top 10 and bottom 20 becomes screen top 277 and bottom 287. The
    ''' active fields must describe the current sheet.
    ''' </summary>
    Private Function PaperToScreenBounds(bounds As RectangleF) As RectangleF
        Return RectangleF.FromLTRB(
            bounds.Left,
            CSng(activePaperHeight - bounds.Bottom),
            bounds.Right,
            CSng(activePaperHeight - bounds.Top))
    End Function

    ''' <summary>
    ''' Bounds the value from above first and then from below, so if minimum exceeds maximum the
    ''' result is minimum. Example: Clamp(5, 0, 3) gives 3.
    ''' </summary>
    Private Shared Function Clamp(
        value As Double,
        minimum As Double,
        maximum As Double) As Double
        Return Math.Max(minimum, Math.Min(maximum, value))
    End Function

    ''' <summary>
    ''' Uses the paper height, frame and title block of the sheet currently held in the active
    ''' fields.
    ''' </summary>
    Private Function FittedScreenBounds() As RectangleF
        Return FittedScreenBounds(
            activePaperHeight,
            activeFrameBounds,
            activeTitleBounds)
    End Function

    ''' <summary>
    ''' Same computation, taken from a render spec's page format instead of the active fields.
    ''' </summary>
    Private Function FittedScreenBounds(renderSpec As SheetRenderSpec) As RectangleF
        If renderSpec Is Nothing Then
            Throw New ArgumentNullException(NameOf(renderSpec))
        End If

        Return FittedScreenBounds(
            renderSpec.PageFormat.HeightMm,
            renderSpec.PageFormat.FrameBounds,
            renderSpec.PageFormat.TitleBlockBounds)
    End Function

    ''' <summary>
    ''' Flips both rectangles to screen space, then insets the frame by 8 mm on the left, right and
    ''' bottom and by 9 mm at the top. The bottom is further limited to 6 mm above the title block.
    ''' Example: height 297, frame paper Top 10 and Bottom 287 give screen 10..287; title paper Top
    ''' 10 and Bottom 65 give screen top 232. The result's top is 19 and its bottom is min(279, 226)
    ''' = 226.
    ''' </summary>
    Private Shared Function FittedScreenBounds(
        paperHeight As Double,
        frameBounds As RectangleF,
        titleBounds As RectangleF) As RectangleF
        Dim frame = RectangleF.FromLTRB(
            frameBounds.Left,
            CSng(paperHeight - frameBounds.Bottom),
            frameBounds.Right,
            CSng(paperHeight - frameBounds.Top))
        Dim title = RectangleF.FromLTRB(
            titleBounds.Left,
            CSng(paperHeight - titleBounds.Bottom),
            titleBounds.Right,
            CSng(paperHeight - titleBounds.Top))
        Return RectangleF.FromLTRB(
            frame.Left + 8.0F,
            frame.Top + 9.0F,
            frame.Right - 8.0F,
            Math.Min(frame.Bottom - 8.0F, title.Top - 6.0F))
    End Function

    ''' <summary>
    ''' Passes the zoom and pan values through unchanged; the paper renderer does all the drawing.
    ''' </summary>
    Public Sub Draw(
        graphics As Graphics,
        result As ProjectionSheetBuildResult,
        target As RectangleF,
        drawPaper As Boolean,
        Optional zoomMultiplier As Single = 1.0!,
        Optional panX As Single = 0.0!,
        Optional panY As Single = 0.0!)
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

    ''' <summary>
    ''' Writes the SVG to a temporary file beside the target, checks it, and only then swaps it into
    ''' place. A failure at any step leaves an existing target file untouched.
    ''' </summary>
    Public Sub ExportSvg(path As String, session As ProjectionDrawingSession, result As ProjectionSheetBuildResult)
        ThrowIfDisposed()
        ValidateOwnedResult(result)
        ' Checked before any file work, so a stale or invalid sheet never creates a temporary
        ' file.
        If Not result.CanPublish(session) Then
            Throw New InvalidOperationException(
                "Экспорт SVG отменён: лист устарел, изменён или содержит ошибки.")
        End If

        If String.IsNullOrWhiteSpace(path) Then
            Throw New ArgumentException("Не указан путь SVG.", NameOf(path))
        End If

        Dim targetPath As String
        ' GetFullPath resolves a relative path against the process's current directory.
        targetPath = System.IO.Path.GetFullPath(path)
        Dim targetDirectory = System.IO.Path.GetDirectoryName(targetPath)
        ' The target directory must already exist; it is not created.
        If String.IsNullOrEmpty(targetDirectory) OrElse
                Not Directory.Exists(targetDirectory) Then
            Throw New DirectoryNotFoundException("Каталог для SVG не найден.")
        End If

        Dim temporaryPath As String
        ' A GUID in N format makes the temporary name unique per call. Keeping the file in the
        ' target's own directory means the later Replace or Move stays within that directory.
        temporaryPath = System.IO.Path.Combine(
            targetDirectory,
            System.IO.Path.GetFileName(targetPath) & "." & Guid.NewGuid().ToString("N") & ".tmp")
        Try
            Dim document = paperRenderer.SerializeSvg(
                result.Document,
                "MIROBEX projection drawing",
                "0.######")
            ' CreateNew throws if a file of that name already exists, so no other file is
            ' overwritten.
            Using stream As New FileStream(
                temporaryPath,
                FileMode.CreateNew,
                FileAccess.Write,
                FileShare.None)
                ' UTF-8 is written without a byte-order mark.
                Using writer As New StreamWriter(stream, New UTF8Encoding(False))
                    writer.Write(document)
                    writer.Flush()
                    ' Flush(True) asks the operating system to write buffered data to disk before
                    ' the file is validated and swapped in.
                    stream.Flush(True)
                End Using
            End Using

            ' The file as written is checked against the source document before it can replace the
            ' target.
            ValidateSvg(temporaryPath, result.Document)
            ' The session can change while the file is being written, so publishability is checked
            ' again right before the swap.
            If Not result.CanPublish(session) Then
                Throw New InvalidOperationException(
                    "Экспорт SVG отменён: чертёж изменился во время записи.")
            End If

            ' File.Replace needs an existing destination and File.Move refuses one, so the method
            ' picks by existence. Nothing means no backup copy is kept.
            If File.Exists(targetPath) Then
                File.Replace(temporaryPath, targetPath, Nothing)
            Else
                File.Move(temporaryPath, targetPath)
            End If
        Finally
            ' After a successful Replace or Move the temporary path no longer exists, so this
            ' deletes only files left by a failed run.
            If File.Exists(temporaryPath) Then
                File.Delete(temporaryPath)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Rejects unpublishable sheets up front. The renderer gets a guard that combines CanPublish
    ''' with the optional additionalGuard; a Nothing additionalGuard counts as passing.
    ''' </summary>
    Public Function CreateOneToOnePrintDocument(
        result As ProjectionSheetBuildResult,
        session As ProjectionDrawingSession,
        printerSettings As PrinterSettings,
        Optional additionalGuard As Func(Of Boolean) = Nothing) As PrintDocument
        ThrowIfDisposed()
        ValidateOwnedResult(result)
        If Not result.CanPublish(session) Then
            Throw New InvalidOperationException(
                "Печать отменена: лист устарел, изменён или содержит ошибки.")
        End If

        Return paperRenderer.CreateOneToOnePrintDocument(
            result.Document,
            printerSettings,
            Function()
                Return result.CanPublish(session) AndAlso
                    (additionalGuard Is Nothing OrElse additionalGuard())
            End Function)
    End Function

    ''' <summary>
    ''' Publishable means intact, valid when first built, still a valid document, with an annotation
    ''' resolution that both the resolution and the session accept. IsIntactResult runs first, so
    ''' the later member accesses happen only after it has rejected Nothing and disposed inputs.
    ''' </summary>
    Friend Function CanPublishResult(
        result As ProjectionSheetBuildResult,
        session As ProjectionDrawingSession,
        renderSpec As SheetRenderSpec,
        expectedFingerprint As String,
        initiallyValid As Boolean) As Boolean
        Return IsIntactResult(
            result,
            session,
            renderSpec,
            expectedFingerprint) AndAlso
            initiallyValid AndAlso
            result.Document.IsValid AndAlso
            result.AnnotationResolution.CanPublish AndAlso
            session.CanExportWithResolution(result.AnnotationResolution)
    End Function

    ''' <summary>
    ''' Intact means the result still matches the session exactly. The session must be current and
    ''' hold the same capture instance. Settings, annotations and both render specs must be
    ''' semantically equal, the structure must be valid, and the primitive fingerprint must equal
    ''' the expected one ordinally.
    ''' </summary>
    Friend Function IsIntactResult(
        result As ProjectionSheetBuildResult,
        session As ProjectionDrawingSession,
        renderSpec As SheetRenderSpec,
        expectedFingerprint As String) As Boolean
        If disposedValue OrElse result Is Nothing OrElse
                result.IsDisposed OrElse session Is Nothing OrElse
                renderSpec Is Nothing OrElse
                session.Freshness <> AssociationFreshness.Current OrElse
                Not ReferenceEquals(session.SourceCapture, result.SourceCapture) OrElse
                Not result.Settings.SemanticallyEquals(session.CaptureSettings()) OrElse
                Not result.Annotations.SemanticallyEquals(session.Annotations) OrElse
                Not result.RenderSpec.SemanticallyEquals(renderSpec) OrElse
                Not result.Document.RenderSpec.SemanticallyEquals(renderSpec) OrElse
                Not DocumentIsStructurallyValid(result.Document) Then
            Return False
        End If

        ' Any exception while computing the fingerprint is treated as a mismatch instead of being
        ' passed on.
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
    ''' Produces one geometry entry per configured view, in settings order. Each enabled view takes
    ''' exactly one branch: beam-row section, section, top-view plan, or normal projection.
    ''' </summary>
    Private Function CreateViewGeometry(
        presentation As ProjectionPresentationState,
        settings As ProjectionDrawingSettings,
        eligiblePlanGeometry As ProjectionPlanGeometrySnapshot) As ProjectionViewGeometryCatalog
        Dim capture = presentation.SelectedComposition
        Dim result As New ProjectionViewGeometryCatalog()
        For Each view In settings.Views
            ' Models are filtered for the view before the enabled check, so disabled views also
            ' pay for this filter.
            Dim models = presentation.VisibleModels.Where(
                Function(item) view.IncludesModel(item.Reference)).ToArray()
            If Not view.Enabled Then
                result.Add(ProjectionViewGeometry.CreateDisabled(view))
                Continue For
            End If
            ' BeamRowNumber.Value throws if no row is set, so beam-row views must carry a row
            ' number.
            If view.SectionMode = ProjectionSectionMode.BeamRowSectionOnly Then
                If SelectedBeamRowIsHidden(capture, view) Then
                    Dim eligibleRows = BeamRowSectionGeometryBuilder.GetEligibleRows(
                        capture.Elements,
                        view.SectionElements)
                    ' When the selected row is hidden and no longer eligible, the view gets an
                    ' empty section whose diagnostic names the row. An eligible row still goes to
                    ' the normal section builder.
                    If Not eligibleRows.Contains(view.BeamRowNumber.Value) Then
                        result.Add(ProjectionViewGeometry.CreateSection(
                            view,
                            Enumerable.Empty(Of ProjectionSectionPartGeometry)(),
                            {"Ряд балок " & view.BeamRowNumber.Value.ToString(CultureInfo.InvariantCulture) &
                            " скрыт на текущем виде."},
                            Nothing,
                            Nothing,
                            False))
                        Continue For
                    End If
                End If
                result.Add(CreateBeamRowSectionGeometry(capture, view))
                Continue For
            End If
            If view.SectionMode = ProjectionSectionMode.SectionOnly Then
                result.Add(CreateSectionGeometry(capture, view))
                Continue For
            End If

            ' The empty-view diagnostic is added only when no visible model belongs to the view.
            Dim diagnostics As IEnumerable(Of String) = If(
                models.Length = 0,
                {EmptyViewDiagnostic(view)},
                Array.Empty(Of String)())
            Dim normalViewBounds = CreateNormalViewBounds(
                capture.Frame,
                models,
                view.View)
            ' Front views use a depth sign of -1; all other views use +1.
            Dim depthSign = If(view.View = ProjectionKind.Front, -1, 1)
            Dim projectionPlanGeometry = FilterPlanGeometryForView(
                eligiblePlanGeometry,
                presentation.VisibleModels,
                view)
            ' Element-orthographic top views use plan features only when features exist, the view
            ' has models, and every model is a model-representation beam of one of the two listed
            ' logical kinds.
            Dim hasPlanProjectionFeatures = settings.Kind = ProjectionDrawingKind.ElementOrthographic AndAlso
                projectionPlanGeometry.Features.Count > 0 AndAlso
                models.Length > 0 AndAlso
                models.All(Function(item)
                               Return item.Reference.Representation = SourceRepresentation.Model AndAlso
                                   (String.Equals(item.Reference.LogicalKind, "modelBeam", StringComparison.Ordinal) OrElse
                                    String.Equals(item.Reference.LogicalKind, "modelSiteMonolitBeams", StringComparison.Ordinal))
                           End Function)
            ' Bridge plans use the plan branch for top views when plan features exist or requested
            ' fallback axes are visible. Element drawings qualify through the check above.
            If view.View = ProjectionKind.Top AndAlso
                    ((settings.Kind = ProjectionDrawingKind.BridgePlan AndAlso
                      (projectionPlanGeometry.Features.Count > 0 OrElse
                       HasRequestedVisibleFallbackAxes(
                           capture,
                           settings))) OrElse
                     hasPlanProjectionFeatures) Then
                Dim sourcePlanFeatures = projectionPlanGeometry
                Dim planRenderPayload = ProjectionPlanRenderPayloadBuilder.Create(
                    capture.Frame,
                    sourcePlanFeatures)
                Dim featureEmission = ResolvePlanFeatureEmission(
                    capture,
                    settings,
                    planRenderPayload)
                Dim projection As SupportHiddenLineProjectionResult
                ' When the emitted plan features fully cover the models, the hidden-line
                ' projection is skipped. An empty projection that carries only the static quality
                ' notes is used instead.
                If CanSkipFullyCoveredPlanProjection(
                        settings,
                        models,
                        featureEmission.SuppressedRawIds) Then
                    projection = SupportHiddenLineGeometry.CreateEmptyProjectionWithStaticQualityNotes(models)
                Else
                    projection = GetProjection(
                        presentation,
                        view,
                        models,
                        depthSign)
                End If
                result.Add(ProjectionViewGeometry.CreatePlan(
                    view,
                    projection,
                    ComposePlanGeometry(
                        capture,
                        settings,
                        view,
                        projection,
                        featureEmission),
                    normalViewBounds,
                    diagnostics))
            Else
                ' Bridge-plan top views reach this branch only when they have no plan features and
                ' no visible fallback axes. They then get a stroke outset computed from the
                ' projection segments alone.
                Dim projection = GetProjection(
                    presentation,
                    view,
                    models,
                    depthSign)
                Dim explicitStrokeOutsetMm As Double = 0.0
                If settings.Kind = ProjectionDrawingKind.BridgePlan AndAlso
                        view.View = ProjectionKind.Top Then
                    explicitStrokeOutsetMm = CalculateExplicitStrokeOutsetMm(
                        capture,
                        settings,
                        projection.Segments,
                        Enumerable.Empty(Of ProjectionPlanRenderFeature)(),
                        Enumerable.Empty(Of ProjectionFallbackAxisGeometry)(),
                        EffectiveShowHiddenLines(settings, view))
                End If
                result.Add(ProjectionViewGeometry.CreateNormal(
                    view,
                    projection,
                    normalViewBounds,
                    diagnostics,
                    explicitStrokeOutsetMm))
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Builds the view's diagnostic text from its projection name.
    ''' </summary>
    Private Shared Function EmptyViewDiagnostic(view As ProjectionViewSettings) As String
        Return "Вид «" & ProjectionName(view.View) & "» не содержит видимых элементов."
    End Function

    ''' <summary>
    ''' Maps local 3D bounds to the two axes a view shows, returning Nothing when no points were
    ''' found. Left views negate Y, which swaps its limits; for example, Y in [2,7] becomes [-7,-2].
    ''' </summary>
    Private Shared Function CreateNormalViewBounds(
        frame As SourceFrame,
        models As IEnumerable(Of SourceElementSnapshot),
        view As ProjectionKind) As ViewGeometryBounds
        Dim bounds = GetLocalBounds(
            frame,
            models,
            True)
        If Not bounds.HasPoints Then
            Return Nothing
        End If

        Select Case view
            Case ProjectionKind.Front
                Return New ViewGeometryBounds(
                    bounds.MinimumX,
                    bounds.MaximumX,
                    bounds.MinimumZ,
                    bounds.MaximumZ)
            Case ProjectionKind.Top
                Return New ViewGeometryBounds(
                    bounds.MinimumX,
                    bounds.MaximumX,
                    bounds.MinimumY,
                    bounds.MaximumY)
            Case ProjectionKind.Left
                Return New ViewGeometryBounds(
                    -bounds.MaximumY,
                    -bounds.MinimumY,
                    bounds.MinimumZ,
                    bounds.MaximumZ)
            Case Else
                Throw New ArgumentOutOfRangeException(NameOf(view))
        End Select
    End Function

    ''' <summary>
    ''' Hidden keys are the globally visible models that this view excludes. With none hidden, the
    ''' source snapshot itself is returned. Example: visible A, B and C with the view including A
    ''' and C hides B, so a feature owned by {A,B} is dropped.
    ''' </summary>
    Private Shared Function FilterPlanGeometryForView(
        source As ProjectionPlanGeometrySnapshot,
        globallyVisibleModels As IEnumerable(Of SourceElementSnapshot),
        view As ProjectionViewSettings) As ProjectionPlanGeometrySnapshot
        Dim hiddenModelKeys = New HashSet(Of String)(
            globallyVisibleModels.Select(Function(model) model.Reference.SemanticKey),
            StringComparer.Ordinal)
        hiddenModelKeys.ExceptWith(
            globallyVisibleModels.Where(
                Function(model) view.IncludesModel(model.Reference)).Select(
                    Function(model) model.Reference.SemanticKey))
        If hiddenModelKeys.Count = 0 Then
            Return source
        End If

        Dim features = source.Features.Where(
            Function(feature) Not hiddenModelKeys.Overlaps(
                feature.OwnerSemanticKeys)).ToArray()
        Dim presentFeatureKeys = New HashSet(
            Of String)(
                features.Select(Function(feature) feature.StableKey),
                StringComparer.Ordinal)
        ' Issues tied to no feature are always kept; issues tied to a feature survive only if that
        ' feature does.
        Dim qualityIssues = source.QualityIssues.Where(
            Function(issue) issue.FeatureStableKey Is Nothing OrElse
                           presentFeatureKeys.Contains(issue.FeatureStableKey)).ToArray()
        ' When nothing survives, the shared Empty snapshot is returned instead of a new one.
        If features.Length = 0 AndAlso qualityIssues.Length = 0 Then
            Return ProjectionPlanGeometrySnapshot.Empty
        End If

        Return New ProjectionPlanGeometrySnapshot(
            features,
            qualityIssues)
    End Function

    ''' <summary>
    ''' Flattens every view's plan composition into one catalog of emitted features and their
    ''' rendered anchor curves. Views without a composition contribute nothing. viewGeometry must
    ''' contain an entry for each configured ViewId.
    ''' </summary>
    Private Shared Function CreateEmittedPlanFeatureCatalog(
        capture As SourceCapture,
        settings As ProjectionDrawingSettings,
        viewGeometry As ProjectionViewGeometryCatalog) As ProjectionEmittedPlanFeatureCatalog
        Dim features As New List(Of ProjectionEmittedPlanFeature)()
        Dim curves As New List(Of ProjectionEmittedPlanCurve)()
        For Each view In settings.Views
            Dim geometry = viewGeometry(view.ViewId)
            Dim composition = geometry.PlanComposition
            If composition Is Nothing Then
                Continue For
            End If

            For Each feature In composition.Features
                ' Each emitted feature is re-identified in the capture's scope with the
                ' PlanGeometry representation. Its curves share that reference.
                Dim emittedReference = New SourceElementReference(
                    capture.Scope,
                    feature.RawNativeId,
                    feature.StableKey,
                    feature.SourceRole,
                    SourceRepresentation.PlanGeometry)
                features.Add(New ProjectionEmittedPlanFeature(
                    geometry.Settings.ViewId,
                    geometry.Settings.View,
                    emittedReference))
                For Each curve In feature.RenderedAnchorCurves
                    curves.Add(New ProjectionEmittedPlanCurve(
                        geometry.Settings.ViewId,
                        geometry.Settings.View,
                        emittedReference,
                        curve.PrimitiveKey,
                        curve.FeatureGeometryRevision,
                        curve.EndpointsEmitted,
                        curve.InteriorEmitted,
                        curve.HasPhysicalElevation))
                Next
            Next
        Next
        Return New ProjectionEmittedPlanFeatureCatalog(
            features,
            curves)
    End Function

    ''' <summary>
    ''' Returns True as soon as any model beam in the selected row has a section entry marked not
    ''' visible. Beams without a section entry count as visible, and Nothing elements are skipped.
    ''' </summary>
    Private Shared Function SelectedBeamRowIsHidden(
        capture As SourceCapture,
        view As ProjectionViewSettings) As Boolean
        Dim rowNumber = view.BeamRowNumber.Value
        For Each element In capture.Elements
            If element IsNot Nothing AndAlso
                    element.Reference.Representation = SourceRepresentation.Model AndAlso
                    String.Equals(
                        element.Reference.LogicalKind,
                        "modelBeam",
                        StringComparison.Ordinal) AndAlso
                    element.BeamAxis IsNot Nothing AndAlso
                    element.BeamAxis.RowNumber = rowNumber Then
                Dim section = view.SectionElements.FirstOrDefault(
                    Function(item) item.Reference.SemanticKey = element.Reference.SemanticKey)
                If section IsNot Nothing AndAlso Not section.VisibleInView Then
                    Return True
                End If
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' Copies the built section's parts and contours into view-geometry types and turns its U/V
    ''' extents into view bounds. The built section itself is kept alongside them.
    ''' </summary>
    Private Shared Function CreateBeamRowSectionGeometry(
        capture As SourceCapture,
        view As ProjectionViewSettings) As ProjectionViewGeometry
        Dim section = BeamRowSectionGeometryBuilder.Create(
            capture.Frame,
            capture.Elements,
            view.SectionElements,
            view.BeamRowNumber.Value)
        Dim parts As New List(Of ProjectionSectionPartGeometry)()
        For Each part In section.Parts
            ' Select is deferred, so the contours are converted each time the part geometry
            ' enumerates them.
            Dim contours = part.Contours.Select(
                Function(contour)
                    Return New ProjectionSectionContourGeometry(
                        contour.Points,
                        contour.Closed)
                End Function)
            parts.Add(New ProjectionSectionPartGeometry(
                part.RawElementId,
                contours))
        Next

        Dim boundsValue = section.Bounds
        Dim bounds = New ViewGeometryBounds(
            boundsValue.MinimumU,
            boundsValue.MaximumU,
            boundsValue.MinimumV,
            boundsValue.MaximumV)
        Return ProjectionViewGeometry.CreateBeamRowSection(
            view,
            parts,
            bounds,
            section)
    End Function

End Class
End Namespace
