' Draws the top (plan) view of a sheet with per-category line styles and bridge or support axes.
' It decides when an empty plan is intentional and merges category styles into one colour, width
' and pattern. It works out how far explicit line widths stretch the drawing, and adds fallback
' axes only where no native axis was drawn. It then writes plan features into a SheetDocument as
' lines and curves. The style lookup from CreatePlanStyleLookup feeds ResolvePlanCategoryStyle in
' both the outset calculation and AddNativePlanGeometry. A running path distance carries the dash
' phase from one primitive to the next, and a ByRef segment counter limits how many dash pieces
' can be emitted.
Option Strict On
Option Explicit On
Imports System.Collections.ObjectModel

Imports System.Numerics

Imports System.Drawing.Drawing2D

Namespace DrawingCore
Partial Public NotInheritable Class ProjectionSheetRenderer
    Implements IDisposable

    ''' <summary>
    ''' Returns True only for a Top projection where nothing would be drawn, yet source ink was
    ''' selected and the emptiness comes from the user's own hiding. Nothing drawn means no visible
    ''' model has triangles, there are no plan features and no fallback axis is requested. The
    ''' user's hiding means the presentation reports everything hidden, or at least one hidden
    ''' category key is one the presentation offers. If no key is hidden and the presentation is not
    ''' all-hidden, the result is False.
    ''' </summary>
    Private Shared Function IsIntentionallyEmptyPresentation(
            presentation As ProjectionPresentationState,
            settings As ProjectionDrawingSettings,
            eligiblePlanGeometry As ProjectionPlanGeometrySnapshot) As Boolean
        If settings.Kind <> ProjectionKind.Top Then
            Return False
        End If

        ' Any drawable content, or the absence of selected source ink, rules out an intentional
        ' empty result.
        If presentation.VisibleModels.Any(Function(item) item.Triangles.Count > 0) _
                OrElse eligiblePlanGeometry.Features.Count > 0 _
                OrElse HasRequestedVisibleFallbackAxes(presentation.SelectedComposition, settings) _
                OrElse Not presentation.HasSelectedSourceInk Then
            Return False
        End If

        ' Ordinal matching, so category keys that differ only in case count as different keys.
        Dim availableCategory As New HashSet(Of String)(presentation.AvailableCategoryKeys,
                                                        StringComparer.Ordinal)
        Dim hidesAvailableCategory = settings.HiddenPlanCategoryKeys.Any(
            Function(key) availableCategory.Contains(key))
        Return presentation.IsIntentionallyAllHidden OrElse hidesAvailableCategory
    End Function

    ''' <summary>
    ''' True when the bridge axis or the support axes would be drawn as fallback axes; a missing
    ''' capture or settings, or any non-Top view, gives False.
    ''' </summary>
    Private Shared Function HasRequestedVisibleFallbackAxes(
            capture As SourceCapture,
            settings As ProjectionDrawingSettings) As Boolean
        If capture Is Nothing OrElse settings Is Nothing OrElse settings.Kind <> ProjectionKind.Top Then
            Return False
        End If

        Dim annotations = capture.BridgePlanAnnotations
        Return FallbackAxisRequested(
                   annotations,
                   settings,
                   BridgePlanAnnotationGroup.BridgeAxis) OrElse FallbackAxisRequested(
                   annotations,
                   settings,
                   BridgePlanAnnotationGroup.SupportAxes)
    End Function

    ''' <summary>
    ''' A group counts as requested only when the annotation snapshot offers it, its show option is
    ''' on and its axis category is not hidden. Any group other than the two axis groups returns
    ''' False.
    ''' </summary>
    Private Shared Function FallbackAxisRequested(
            annotations As BridgePlanAnnotationSnapshot,
            settings As ProjectionDrawingSettings,
            group As BridgePlanAnnotationGroup) As Boolean
        If annotations Is Nothing OrElse Not annotations.IsAvailable(group) Then
            Return False
        End If

        Select Case group
            Case BridgePlanAnnotationGroup.BridgeAxis
                Return settings.PlanAnnotationOptions.ShowBridgeAxis _
                    AndAlso PlanCategoryVisible(settings, "axis/axisBridge")
            Case BridgePlanAnnotationGroup.SupportAxes
                Return settings.PlanAnnotationOptions.ShowSupportAxes _
                    AndAlso PlanCategoryVisible(settings, "axis/axisPillar")
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Feeding two opposite corners is enough to cover an axis-aligned rectangle in the bounds
    ''' builder.
    ''' </summary>
    Private Shared Sub IncludeBounds(
            builder As ViewGeometryBoundsBuilder,
            bounds As ProjectionPlanLocalBounds)
        builder.Include(bounds.MinimumU, bounds.MinimumV)
        builder.Include(bounds.MaximumU, bounds.MaximumV)
    End Sub
    ''' <summary>
    ''' Hidden categories apply only to Top projections; every other view treats every category as
    ''' visible.
    ''' </summary>
    Private Shared Function PlanCategoryVisible(
            settings As ProjectionDrawingSettings,
            categoryKey As String) As Boolean
        Return settings.Kind <> ProjectionKind.Top OrElse Not settings.HiddenPlanCategoryKeys.Contains(categoryKey, StringComparer.Ordinal)
    End Function

    ''' <summary>
    ''' Dictionary.Add throws ArgumentException on a repeated key, so the settings must list each
    ''' CategoryKey once.
    ''' </summary>
    Private Shared Function CreatePlanStyleLookup(settings As ProjectionDrawingSettings) As IReadOnlyDictionary(Of String, ProjectionPlanCategoryStyle)
        Dim result As New Dictionary(Of String, ProjectionPlanCategoryStyle)(StringComparer.Ordinal)
        For Each item In settings.PlanCategoryStyles
            result.Add(item.CategoryKey, item)
        Next

        Return result
    End Function
    ''' <summary>
    ''' Maps each model element's raw id to its plan category key, skipping non-model
    ''' representations. An id that occurs more than once is dropped, because it would be ambiguous.
    ''' For ids A, A, A: the first A is added, the second removes it and marks it duplicate, and the
    ''' third is skipped by the duplicate check.
    ''' </summary>
    Private Shared Function CreatePlanModelCategoryKeyLookup(capture As SourceCapture) As IReadOnlyDictionary(Of String, String)
        Dim result As New Dictionary(Of String, String)(StringComparer.Ordinal)
        Dim duplicates As New HashSet(Of String)(StringComparer.Ordinal)
        For Each element In capture.Elements
            If element.Reference.Representation <> SourceRepresentation.Model Then
                Continue For
            End If

            Dim rawId = element.Reference.RawElementId
            If result.ContainsKey(rawId) Then
                result.Remove(rawId)
                duplicates.Add(rawId)
                Continue For
            End If

            ' Without this check a third occurrence of a duplicated id would be added back.
            If Not duplicates.Contains(rawId) Then
                result.Add(rawId, ProjectionPlanCategoryClassifier.ModelCategoryKey(element.Reference))
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Merges the styles of several categories property by property: colour, width and pattern each
    ''' come from the first key that defines them. Keys are de-duplicated and walked in ordinal
    ''' order. Example: key a sets only width 0.5, and key b sets a colour and width 0.7. The result
    ''' is width 0.5 from a, the colour from b and no pattern. Inherited is returned when inputs are
    ''' missing or empty, or when no matched style sets anything.
    ''' </summary>
    Private Shared Function ResolvePlanCategoryStyle(
            styles As IReadOnlyDictionary(Of String, ProjectionPlanCategoryStyle),
            categoryKeys As IEnumerable(Of String)) As ResolvedPlanCategoryStyle
        If styles Is Nothing OrElse styles.Count = 0 OrElse categoryKeys Is Nothing Then
            Return ResolvedPlanCategoryStyle.Inherited
        End If

        Dim firstColor As Integer?
        Dim firstWidth As Double?
        Dim firstPattern As ProjectionPlanLinePattern?
        ' Sorting makes the merged result independent of the order in which the classifier yields
        ' keys.
        For Each categoryKey In categoryKeys.Distinct(StringComparer.Ordinal).OrderBy(
            Function(value) value, StringComparer.Ordinal)
            Dim resolvedStyle As ProjectionPlanCategoryStyle = Nothing
            If Not styles.TryGetValue(categoryKey, resolvedStyle) Then
                Continue For
            End If

            If Not firstColor.HasValue AndAlso resolvedStyle.StrokeRgb.HasValue Then
                firstColor = resolvedStyle.StrokeRgb
            End If
            If Not firstWidth.HasValue AndAlso resolvedStyle.LineWidthMm.HasValue Then
                firstWidth = resolvedStyle.LineWidthMm
            End If
            If Not firstPattern.HasValue AndAlso resolvedStyle.LinePattern.HasValue Then
                firstPattern = resolvedStyle.LinePattern
            End If

            ' Once all three properties are found, later keys cannot change anything.
            If firstColor.HasValue AndAlso firstWidth.HasValue AndAlso firstPattern.HasValue Then
                Exit For
            End If
        Next

        If Not firstColor.HasValue AndAlso Not firstWidth.HasValue AndAlso Not firstPattern.HasValue Then
            Return ResolvedPlanCategoryStyle.Inherited
        End If

        Return New ResolvedPlanCategoryStyle(firstColor, firstWidth, firstPattern)
    End Function
    ''' <summary>
    ''' Returns, in paper mm, the largest amount any drawn stroke sticks out beyond what its
    ''' inherited width already allows, so view bounds can be grown to fit. It walks retained
    ''' hidden-line segments, then plan features, then fallback axes, using the same style merge as
    ''' drawing. The result stays 0 when no explicit width exceeds its inherited width and no
    ''' pile-axis marker is present.
    ''' </summary>
    Private Shared Function CalculateExplicitStrokeOutsetMm(
            capture As SourceCapture,
            settings As ProjectionDrawingSettings,
            retainedSegments As IEnumerable(Of SupportHiddenLineSegment),
            features As IEnumerable(Of ProjectionPlanRenderFeature),
            fallbackAxes As IEnumerable(Of ProjectionFallbackAxisGeometry),
            showHiddenLines As Boolean) As Double
        Dim styles = CreatePlanStyleLookup(settings)
        Dim modelCategories = CreatePlanModelCategoryKeyLookup(capture)
        Dim selectedModels = capture.Elements.Where(
            Function(item) item.Reference.Representation = SourceRepresentation.Model).ToArray()
        Dim maximumOutset As Double
        For Each segment In retainedSegments
            ' Hidden segments count only when hidden lines are shown, matching what gets drawn.
            If segment.IsHidden AndAlso Not showHiddenLines Then
                Continue For
            End If
            Dim segmentCategory As String = Nothing
            ' Segments whose binding id is not a unique model id have no category, so they add no
            ' outset.
            If Not modelCategories.TryGetValue(
                       segment.BindingId,
                       segmentCategory) Then
                Continue For
            End If
            ' Hidden segments inherit the thin width and visible segments the visible width; only
            ' an explicit width above that adds outset.
            IncludeExplicitStrokeOutset(
                maximumOutset,
                ResolvePlanCategoryStyle(
                    styles,
                    {segmentCategory}),
                If(
                    segment.IsHidden,
                    settings.Style.ThinLineWidthMm,
                    settings.Style.VisibleLineWidthMm))
        Next

        For Each feature In features
            ' Features whose paths hold no primitives draw nothing and are skipped.
            Dim visiblePath = feature.Paths.Any(
                    Function(path) path.Primitives.Count > 0)
            If Not visiblePath Then
                Continue For
            End If

            ' Global axes are drawn thin by default, everything else at the visible width,
            ' mirroring AddNativePlanGeometry.
            Dim inheritedWidth = If(
                feature.SourceKind = ProjectionPlanSourceKind.GlobalAxis,
                settings.Style.ThinLineWidthMm,
                settings.Style.VisibleLineWidthMm)
            Dim styleValue = ResolvePlanCategoryStyle(
                    styles,
                    ProjectionPlanCategoryClassifier.FeatureCategoryKeys(
                        feature.SourceFeature,
                        selectedModels))
            ' Pile axes are drawn as a cross with 2.5 mm arms by AddPileAxisMarker, so their
            ' extent is the arm plus half the stroke width, explicit or not. Example: width 0.5
            ' gives 2.5 + 0.25 = 2.75 mm.
            If IsPileAxis(feature) Then
                Dim width = If(styleValue.LineWidthMm, inheritedWidth)
                Dim markerOutset = 2.5 + Math.Max(
                        0R,
                        width) * 0.5
                maximumOutset = Math.Max(
                    maximumOutset,
                    markerOutset)
                Continue For
            End If

            IncludeExplicitStrokeOutset(
                maximumOutset,
                styleValue,
                inheritedWidth)
        Next

        ' Fallback axes look up their style under "axis/" plus their role and inherit the thin
        ' width.
        For Each fallbackAxis In fallbackAxes
            IncludeExplicitStrokeOutset(
                maximumOutset,
                ResolvePlanCategoryStyle(
                    styles,
                    {"axis/" + fallbackAxis.Role}),
                settings.Style.ThinLineWidthMm)
        Next

        Return maximumOutset
    End Function

    ''' <summary>
    ''' Only an explicit width counts. The outset is half its excess over the inherited width,
    ''' floored at 0, and the running maximum is raised in place. Example: explicit 1.0 over
    ''' inherited 0.35 gives 0.325 mm; explicit 0.2 gives 0.
    ''' </summary>
    Private Shared Sub IncludeExplicitStrokeOutset(
            ByRef maximumOutsetMm As Double,
            styleValue As ResolvedPlanCategoryStyle,
            inheritedWidthMm As Double)
        If styleValue Is Nothing OrElse Not styleValue.LineWidthMm.HasValue Then
            Return
        End If

        maximumOutsetMm = Math.Max(
            maximumOutsetMm,
            Math.Max(
                0R,
                (styleValue.LineWidthMm.Value - inheritedWidthMm) * 0.5))
    End Sub
    ''' <summary>
    ''' The NUL separator keeps the role and the id from running together, so a different split of
    ''' the same characters cannot produce the same key. Lookups in CreateFallbackPlanAxes compare
    ''' against this exact form.
    ''' </summary>
    Private Shared Function PlanAxisKey(role As String, rawId As String) As String
        Return role + ChrW(0I) + rawId
    End Function
    ''' <summary>
    ''' Builds a fallback bridge axis and one axis per support, each only when its group is
    ''' requested and its key is not among the axes already drawn. This keeps an axis from being
    ''' drawn twice. Once a group is requested, renderedAxisKeys is dereferenced.
    ''' </summary>
    Private Shared Function CreateFallbackPlanAxes(
            capture As SourceCapture,
            settings As ProjectionDrawingSettings,
            renderedAxisKeys As ISet(Of String)) As IReadOnlyList(Of ProjectionFallbackAxisGeometry)
        Dim result As New List(Of ProjectionFallbackAxisGeometry)()
        Dim annotations = capture.BridgePlanAnnotations
        If FallbackAxisRequested(annotations, settings, BridgePlanAnnotationGroup.BridgeAxis) Then
            Dim bridgeKey = PlanAxisKey("axisBridge", annotations.Axis.AxisRawElementId)
            If Not renderedAxisKeys.Contains(bridgeKey) Then
                result.Add(ProjectionFallbackAxisGeometry.CreateBridge(capture.Frame, annotations.Axis))
            End If
        End If

        If FallbackAxisRequested(annotations, settings, BridgePlanAnnotationGroup.SupportAxes) Then
            For Each support In annotations.Supports
                Dim supportKey = PlanAxisKey("axisPillar", support.AxisRawElementId)
                If Not renderedAxisKeys.Contains(supportKey) Then
                    result.Add(ProjectionFallbackAxisGeometry.CreateSupport(capture.Frame, support))
                End If
            Next
        End If

        ' The list is wrapped so callers get a read-only view.
        Return New ReadOnlyCollection(Of ProjectionFallbackAxisGeometry)(result)
    End Function

    ''' <summary>
    ''' Returns Nothing when there is no geometry or plan composition.
    ''' </summary>
    Private Shared Function RenderedPlanAxisKeys(
            geometry As ProjectionViewGeometry) As ISet(Of String)
        Return If(
                    geometry Is Nothing OrElse
                    geometry.PlanComposition Is Nothing,
                    Nothing,
                    geometry.PlanComposition.RenderedAxisKeys)
    End Function

    ''' <summary>
    ''' Returns an empty array rather than Nothing, so callers can iterate without a check.
    ''' </summary>
    Private Shared Function FallbackPlanAxes(
            geometry As ProjectionViewGeometry) As IReadOnlyList(Of ProjectionFallbackAxisGeometry)
        Return If(
                    geometry Is Nothing OrElse
                    geometry.PlanComposition Is Nothing,
                    Array.Empty(Of ProjectionFallbackAxisGeometry)(),
                    geometry.PlanComposition.FallbackAxes)
    End Function

    ''' <summary>
    ''' True only for a Top projection whose catalog holds Top geometry with a plan composition that
    ''' has plan bounds.
    ''' </summary>
    Private Shared Function HasUsablePlanBounds(
            settings As ProjectionDrawingSettings,
            viewGeometry As ProjectionViewGeometryCatalog) As Boolean
        If settings.Kind <> ProjectionKind.Top Then
            Return False
        End If
        Dim geometry As ProjectionViewGeometry = Nothing
        If Not viewGeometry.TryGetValue(
                ProjectionKind.Top,
                geometry) Then
            Return False
        End If

        Return Not geometry.PlanComposition Is Nothing AndAlso
               Not geometry.PlanComposition.PlanBounds Is Nothing
    End Function
    ''' <summary>
    ''' Writes plan features onto the sheet. Each feature's category style is merged and its width
    ''' chosen; pile axes become a cross marker, and every other primitive is converted to paper
    ''' coordinates. With any style override, lines and curves take the explicit colour, width and
    ''' pattern. Without one, axis lines are chopped into a fixed dash-dot, axis curves get that
    ''' same dash array and other features are drawn plain. Distance accumulates along each path so
    ''' dashes continue across primitives. Solid, uncoloured non-axis paths also collect end
    ''' directions for the joins.
    ''' </summary>
    Private Sub AddNativePlanGeometry(
            document As SheetDocument,
            features As IEnumerable(Of ProjectionPlanRenderFeature),
            selectedModels As IEnumerable(Of SourceElementSnapshot),
            styles As IReadOnlyDictionary(Of String, ProjectionPlanCategoryStyle),
            origin As PaperPoint2,
            scaleDenominator As Double)
        ' Paper mm per local unit at scale 1:N, for example 10 at 1:100. It scales the conic axis
        ' vectors, which are directions and so take no origin offset.
        Dim currentScale = CDbl(1000R / scaleDenominator)

        For Each feature In features
            Dim isAxisLine = feature.SourceKind = ProjectionPlanSourceKind.GlobalAxis
            Dim inheritedWidth = If(
                    isAxisLine,
                    document.Style.ThinLineWidthMm,
                    document.Style.VisibleLineWidthMm)
            Dim styleValue = ResolvedPlanCategoryStyle.Inherited
            ' With no styles defined, resolution is skipped and the feature keeps inherited
            ' styling.
            If styles.Count > 0 Then
                styleValue = ResolvePlanCategoryStyle(
                        styles,
                        ProjectionPlanCategoryClassifier.FeatureCategoryKeys(
                            feature.SourceFeature,
                            selectedModels))
            End If

            Dim lineWidth As Double = inheritedWidth
            If Not styleValue.LineWidthMm Is Nothing Then
                lineWidth = styleValue.LineWidthMm.Value
            End If

            ' A missing pattern is passed as enum value 0.
            If IsPileAxis(feature) Then
                AddPileAxisMarker(
                    document,
                    feature,
                    origin,
                    scaleDenominator,
                    lineWidth,
                        styleValue.StrokeRgb,
                        CType(If(styleValue.LinePattern Is Nothing, 0I, CInt(styleValue.LinePattern)),
                              ProjectionPlanLinePattern))
                Continue For
            End If
            ' Axes default to dash-dot and other features to solid when no pattern is set.
            Dim defaultPattern = If(
                    isAxisLine,
                    ProjectionPlanLinePattern.DashDot,
                    ProjectionPlanLinePattern.Solid)
            Dim linePattern As ProjectionPlanLinePattern = CType(
                    If(
                        styleValue.LinePattern Is Nothing,
                        defaultPattern,
                        styleValue.LinePattern),
                    ProjectionPlanLinePattern)
            ' Joins are added only for non-axis solid strokes with no colour or colour 0.
            Dim sectionStroke = Not isAxisLine AndAlso
                    linePattern = ProjectionPlanLinePattern.Solid AndAlso
                    (Not styleValue.StrokeRgb.HasValue OrElse
                     styleValue.StrokeRgb.Value = 0I)

            For Each planPath In feature.Paths
                ' Dash phase and join collection restart for each path.
                Dim distance As Double = 0R
                Dim strokeCount As Integer = 0
                Dim strokes = New List(
                    Of DisplaySectionStrokePrimitive)()

                For Each primitive In planPath.Primitives
                    Dim line = TryCast(
                        primitive,
                        ProjectionPlanLocalLine)
                    If Not line Is Nothing Then
                        Dim first = ToPaper(
                                line.A.U,
                                line.A.V,
                                origin,
                                scaleDenominator)
                        Dim last = ToPaper(
                                line.B.U,
                                line.B.V,
                                origin,
                                scaleDenominator)
                        Dim pathDistance = PaperDistance(
                                first,
                                last)
                        If styleValue.HasAnyOverride Then
                            Dim pattern = CType(
                                    If(
                                        styleValue.LinePattern Is Nothing,
                                        defaultPattern,
                                        styleValue.LinePattern),
                                    ProjectionPlanLinePattern)
                            AddExplicitPlanLine(
                                document,
                                first,
                                last,
                                lineWidth,
                                styleValue.StrokeRgb,
                                pattern,
                                distance,
                                strokeCount)
                        Else
                            ' Unstyled axis lines are chopped at the document's thin width, not at
                            ' lineWidth.
                            If isAxisLine Then
                                AddPlanAxisLine(
                                    document,
                                    first,
                                    last,
                                    distance,
                                    strokeCount)
                            Else
                                document.Lines.Add(
                                    New SheetLine(
                                        first,
                                        last,
                                        lineWidth,
                                        False))
                            End If
                        End If
                        ' A stroke is collected only when UnitPaperDirection returns a direction;
                        ' a straight line uses it at both ends.
                        Dim direction = If(
                                sectionStroke,
                                UnitPaperDirection(
                                    first,
                                    last),
                                Nothing)
                        If Not direction Is Nothing Then
                            strokes.Add(
                                New DisplaySectionStrokePrimitive(
                                    first,
                                    last,
                                    direction,
                                    direction))
                        End If
                        ' The running distance lets the next primitive continue the dash pattern
                        ' where this one stopped.
                        distance += pathDistance
                        Continue For
                    End If

                    ' Every primitive that is not a line is cast to a conic; any other type makes
                    ' CType throw InvalidCastException.
                    Dim conic = CType(
                        primitive,
                        ProjectionPlanLocalConic)
                    Dim curve As SheetCurve
                    If styleValue.HasAnyOverride Then
                        Dim pattern =
                                CType(
                                    If(
                                    styleValue.LinePattern Is Nothing,
                                    defaultPattern,
                                    styleValue.LinePattern),
                                    ProjectionPlanLinePattern)
                        curve = New SheetCurve(
                            ToPaper(
                                conic.Center.U,
                                conic.Center.V,
                                origin,
                                scaleDenominator),
                            New PaperPoint2(
                                conic.U.U * currentScale,
                                conic.U.V * currentScale),
                            New PaperPoint2(
                                conic.V.U * currentScale,
                                conic.V.V * currentScale),
                            conic.StartAngleRadians,
                            conic.SweepAngleRadians,
                            lineWidth,
                            ExplicitPlanDashPattern(
                                document.Style,
                                pattern),
                            distance,
                            Nothing,
                            styleValue.StrokeRgb)
                    Else
                        ' Unstyled conics: axes get the 8-2-1-2 dash-dot with the running distance
                        ' as offset, and other features have no pattern and offset 0.
                        Dim pattern = If(
                                isAxisLine,
                                New Double() {
                                    8R,
                                    2R,
                                    1R,
                                    2R
                                },
                                Nothing)
                        curve = New SheetCurve(
                            ToPaper(
                                conic.Center.U,
                                conic.Center.V,
                                origin,
                                scaleDenominator),
                            New PaperPoint2(
                                conic.U.U * currentScale,
                                conic.U.V * currentScale),
                            New PaperPoint2(
                                conic.V.U * currentScale,
                                conic.V.V * currentScale),
                            conic.StartAngleRadians,
                            conic.SweepAngleRadians,
                            lineWidth,
                            pattern,
                            If(
                                isAxisLine,
                                distance,
                                0R),
                            Nothing)
                    End If
                    document.Curves.Add(curve)
                    If sectionStroke Then
                        ' The arc's end points and end tangents let AddSolidPathJoins join it to
                        ' neighbouring strokes.
                        Dim first = curve.Evaluate(
                                curve.StartAngleRadians)
                        Dim last = curve.Evaluate(
                                curve.StartAngleRadians + curve.SweepAngleRadians)
                        strokes.Add(
                            New DisplaySectionStrokePrimitive(
                                first,
                                last,
                                SheetCurveTangent(
                                    curve,
                                    False),
                                SheetCurveTangent(
                                    curve,
                                    True)))
                    End If
                    ' The curve length is added so the dash phase carries into the next primitive.
                    distance += SheetCurveOutputGeometry.CurveLengthMm(
                        curve)
                Next

                ' Joins use the path's closed flag so a closed path can also be joined between its
                ' last and first stroke.
                If sectionStroke Then
                    AddSolidPathJoins(
                        document,
                        strokes,
                        planPath.Closed,
                        lineWidth)
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Draws a cross of two 5 mm lines centred on the first point of the feature's first path. Each
    ''' arm starts at path length 0, so both arms begin their dash pattern at the same phase.
    ''' </summary>
    Private Sub AddPileAxisMarker(
            document As SheetDocument,
            feature As ProjectionPlanRenderFeature,
            origin As PaperPoint2,
            scaleDenominator As Double,
            thickness As Double,
            strokeRgb As Integer?,
            patternValue As ProjectionPlanLinePattern)
        Dim start = PlanPathStart(feature)
        Dim center = ToPaper(start.U, start.V, origin, scaleDenominator)
        Dim segmentCount As Integer
        AddExplicitPlanLine(document, New PaperPoint2(center.X - 2.5, center.Y), New PaperPoint2(center.X + 2.5, center.Y), thickness, strokeRgb, patternValue, 0.0R, segmentCount)
        ' The counter is reset so each arm gets its own dash budget.
        segmentCount = 0
        AddExplicitPlanLine(document, New PaperPoint2(center.X, center.Y - 2.5), New PaperPoint2(center.X, center.Y + 2.5), thickness, strokeRgb, patternValue, 0.0R, segmentCount)
    End Sub

    ''' <summary>
    ''' Needs at least one path with at least one primitive, or the indexing throws. For a conic,
    ''' the point is Center + U·cos(start) + V·sin(start); a start angle of 0 gives Center + U.
    ''' </summary>
    Private Shared Function PlanPathStart(feature As ProjectionPlanRenderFeature) As LocalViewPoint2
        Dim primitive = feature.Paths(0).Primitives(0)

        Dim localLine = TryCast(primitive, ProjectionPlanLocalLine)
        If Not localLine Is Nothing Then
            Return localLine.A
        End If
        Dim conic = CType(primitive, ProjectionPlanLocalConic)
        Return New LocalViewPoint2(conic.Center.U + conic.U.U * Math.Cos(conic.StartAngleRadians) + conic.V.U * Math.Sin(conic.StartAngleRadians), conic.Center.V + conic.U.V * Math.Cos(conic.StartAngleRadians) + conic.V.V * Math.Sin(conic.StartAngleRadians))
    End Function

    ''' <summary>
    ''' Chops one straight paper segment into dash-dot pieces, 8 mm dash, 2 mm gap, 1 mm dot and 2
    ''' mm gap, a 13 mm period. The pattern starts at phase pathLength mod 13. Example: pathLength 9
    ''' gives phase 9; skipping the 8 mm dash leaves index 1 with 1 mm to go. The segment therefore
    ''' opens with a 1 mm gap, then a 1 mm dot.
    ''' </summary>
    Private Shared Sub AddPlanAxisLine(document As SheetDocument, first As PaperPoint2, last As PaperPoint2, pathLength As Double, ByRef segmentCount As Integer)
        Dim dashPattern = New Double() {
            8R,
            2R,
            1R,
            2R
        }
        Dim patternLength As Double = dashPattern.Sum()
        Dim phase As Double = pathLength Mod patternLength
        If phase < 0R Then
            phase += patternLength
        End If

        Dim dashIndex As Integer
        ' The index check stops on the last entry, so the index never runs past the array.
        Do While phase >= dashPattern(dashIndex) AndAlso dashIndex < dashPattern.Length - 1
            phase -= dashPattern(dashIndex)
            dashIndex += 1
        Loop

        Dim remainingDash As Double = dashPattern(dashIndex) - phase
        Dim deltaX As Double = last.X - first.X
        Dim deltaY As Double = last.Y - first.Y
        Dim distance As Double = Math.Sqrt(deltaX * deltaX + deltaY * deltaY)
        ' A zero-length segment emits nothing and leaves the counter unchanged.
        If distance = 0R Then
            Return
        End If

        Dim offset As Double
        Do While offset < distance
            Dim nextValue As Double = Math.Min(remainingDash, distance - offset)
            ' Even indices are dashes or the dot; odd indices are gaps and emit nothing.
            Dim isDash As Boolean = dashIndex Mod 2 = 0
            If isDash AndAlso nextValue > 0R Then
                ' The ByRef counter limits dash pieces across calls that share it; the 200000th
                ' piece throws InvalidOperationException.
                If segmentCount >= 200000 Then
                    Throw New InvalidOperationException("Осевая линия содержит слишком много штрихов.")
                End If

                Dim startX As Double = first.X + deltaX * offset / distance
                Dim startY As Double = first.Y + deltaY * offset / distance
                Dim nextOffset = offset + nextValue
                Dim endX = first.X + deltaX * nextOffset / distance
                Dim endY = first.Y + deltaY * nextOffset / distance
                document.Lines.Add(New SheetLine(
                                   New PaperPoint2(startX, startY),
                                   New PaperPoint2(endX, endY),
                                   document.Style.ThinLineWidthMm,
                                   False))
                segmentCount += 1
            End If

            offset += nextValue
            remainingDash -= nextValue
            ' The tolerance absorbs floating-point residue, so a dash that is used up does not
            ' leave a near-zero sliver.
            If remainingDash <= 0.000000001R Then
                dashIndex = (dashIndex + 1) Mod dashPattern.Length
                remainingDash = dashPattern(dashIndex)
            End If
        Loop
    End Sub

    ''' <summary>
    ''' Draws a hidden-line segment with category overrides: the explicit width if set, else the
    ''' inherited one. Without a pattern it is one line that keeps the inherited hidden flag and the
    ''' explicit colour. With a pattern it is drawn by AddExplicitPlanLine, whose solid branch marks
    ''' the line not hidden.
    ''' </summary>
    Private Shared Sub AddExplicitHlrLine(document As SheetDocument, first As PaperPoint2, last As PaperPoint2, inheritedThickness As Double, inheritedHidden As Boolean, styleValue As ResolvedPlanCategoryStyle, ByRef segmentCount As Integer)
        Dim thickness = If(styleValue.LineWidthMm.HasValue, styleValue.LineWidthMm.Value, inheritedThickness)
        If styleValue.LinePattern Is Nothing Then
            document.Lines.Add(New SheetLine(first, last, thickness, inheritedHidden, Nothing, styleValue.StrokeRgb))
            Return
        End If

        AddExplicitPlanLine(document, first, last, thickness, styleValue.StrokeRgb, styleValue.LinePattern.Value, 0.0R, segmentCount)
    End Sub

    ''' <summary>
    ''' Solid gives an empty array, Dashed uses the style's hidden-line dash and gap, and DashDot
    ''' uses the fixed 8-2-1-2 mm sequence. Any other value throws ArgumentOutOfRangeException.
    ''' </summary>
    Private Shared Function ExplicitPlanDashPattern(styleValue As CubeDrawingStyle, patternValue As ProjectionPlanLinePattern) As Double()
        Select Case patternValue
            Case ProjectionPlanLinePattern.Solid
                Return Array.Empty(Of Double)()


            Case ProjectionPlanLinePattern.Dashed
                Return New Double() {
                    styleValue.HiddenDashLengthMm,
                    styleValue.HiddenGapLengthMm
                }
            Case ProjectionPlanLinePattern.DashDot
                Return New Double() {
                    8R,
                    2R,
                    1R,
                    2R
                }
            Case Else
                Throw New ArgumentOutOfRangeException(NameOf(patternValue))
        End Select
    End Function

    ''' <summary>
    ''' A solid pattern yields one coloured line. Any other pattern goes to the patterned routine,
    ''' with pathLength as the starting phase and segmentCount shared so the piece limit applies
    ''' across calls.
    ''' </summary>
    Private Shared Sub AddExplicitPlanLine(
            document As SheetDocument,
            first As PaperPoint2,
            last As PaperPoint2,
            thickness As Double,
            strokeRgb As Integer?,
            patternValue As ProjectionPlanLinePattern,
            pathLength As Double,
            ByRef segmentCount As Integer)
        If patternValue = ProjectionPlanLinePattern.Solid Then
            document.Lines.Add(
                New SheetLine(
                    first,
                    last,
                    thickness,
                    False,
                    Nothing,
                    strokeRgb))
            Return
        End If

        AddExplicitPatternedPlanLine(
            document,
            first,
            last,
            thickness,
            strokeRgb,
            ExplicitPlanDashPattern(
                document.Style,
                patternValue),
            pathLength,
            segmentCount)
    End Sub

End Class
End Namespace
