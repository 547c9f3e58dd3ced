' Fits projection drawings onto a sheet and picks where closed cross-sections are cut. The
' isolated-view helper copies the settings with a zero origin and with the requested view switched
' on. The section-cut search gathers cuttable model elements as owners, ranks candidate cut
' values, and slices each one until a valid closed polygon appears. The fitting pass tries scale
' denominators, measures the laid-out content and centres the first one that fits. It swaps the
' renderer's active paper height, frame and title bounds for the requested page and restores them
' afterwards, because the layout helpers read those fields. The auto-size entry points differ only
' in the minimum applied format they pass to one shared routine.
Imports NetTopologySuite.Geometries

Namespace DrawingCore
Partial Public NotInheritable Class ProjectionSheetRenderer
    Implements IDisposable


    ''' <summary>
    ''' Copies the settings with the overall origin and every view offset reset to (0, 0). A view
    ''' stays enabled if it already was, and the view whose id matches activeViewId, compared
    ''' case-insensitively, is enabled as well. All other per-view and sheet values pass through
    ''' unchanged.
    ''' </summary>
    Private Shared Function CreateIsolatedViewSettings(
        settings As ProjectionDrawingSettings,
        activeViewId As String) As ProjectionDrawingSettings
        Dim views = settings.Views.
            Select(Function(view) New ProjectionViewSettings(
                view.ViewId, view.View,
                view.Enabled OrElse String.Equals(view.ViewId, activeViewId, StringComparison.OrdinalIgnoreCase),
                New PaperPoint2(0.0, 0.0), view.HiddenMode,
                view.SectionMode,
                view.LocalCoordinateMetres, view.SectionHatch, view.SectionElements,
                view.ScaleDenominatorOverride, view.LinkedToFront, view.BeamRowNumber,
                view.SectionDesignation, view.SectionCutHostViewId)).
            ToArray()
        Return New ProjectionDrawingSettings(
            settings.Scope,
            settings.Kind,
            settings.SelectionMode,
            settings.References,
            settings.ScaleDenominator,
            New PaperPoint2(0.0, 0.0),
            settings.ShowHiddenLines,
            settings.Style,
            settings.TitleFields,
            settings.PlanAnnotationOptions,
            views,
            settings.HiddenPlanCategoryKeys,
            settings.PlanCategoryStyles)
    End Function

    ''' <summary>
    ''' Returns Nothing when the geometry has no closed section bounds. Otherwise it returns the
    ''' first entry, in list order, of StandardScaleDenominators at which the section extent in
    ''' metres, times 1000 and divided by the denominator, fits the available millimetres. For
    ''' example, 12 m wide at 1:50 gives 240 mm, which fits a width of 330. It throws when no entry
    ''' fits.
    ''' </summary>
    Private Function ClosedSectionScale(
        geometry As ProjectionViewGeometry,
        renderSpec As SheetRenderSpec) As Double?
        If geometry.ClosedSectionBounds Is Nothing Then
            Return Nothing
        End If

        Dim availableWidthMm As Double
        Dim availableHeightMm As Double
        ' The legacy A3 landscape sheet with the legacy title profile uses a fixed area. Any other
        ' sheet scales its fitted frame by the same ratios, so a 379 × 210 frame yields exactly
        ' 330 × 40.
        If renderSpec.PageFormat.SemanticallyEquals(SheetPageFormat.LegacyA3Landscape) AndAlso
            renderSpec.TitleProfile = SheetTitleProfile.Legacy Then
            availableWidthMm = 330.0
            availableHeightMm = 40.0
        Else
            Dim frame = FittedScreenBounds(renderSpec)
            availableWidthMm = frame.Width * 330.0 / 379.0
            availableHeightMm = frame.Height * 40.0 / 210.0
        End If
        ' U extents are checked against the width and V extents against the height, both in
        ' metres.
        Dim sectionWidthMeters = geometry.ClosedSectionBounds.MaximumU - geometry.ClosedSectionBounds.MinimumU
        Dim sectionHeightMeters = geometry.ClosedSectionBounds.MaximumV - geometry.ClosedSectionBounds.MinimumV
        For Each candidate In StandardScaleDenominators
            If sectionWidthMeters * 1000.0 / candidate <= availableWidthMm AndAlso
                sectionHeightMeters * 1000.0 / candidate <= availableHeightMm Then
                Return candidate
            End If
        Next

        Throw New InvalidOperationException("Замкнутое поперечное сечение не вписывается в лист в допустимом масштабе.")
    End Function

    ''' <summary>
    ''' Picks the coordinate along the section axis at which to slice model elements so that at
    ''' least one closed, valid contour results. In section-only mode the fallback is kept when it
    ''' already works. Otherwise candidates are ranked and tested in order, and the method throws
    ''' when no element can be cut or no candidate validates.
    ''' </summary>
    Private Shared Function ChooseSectionCoordinate(
        capture As SourceCapture,
        view As ProjectionViewSettings,
        sectionView As ProjectionKind,
        fallback As Double) As Double
        Dim owners As New List(Of SectionCoordinateOwner)()
        For Each elementValue In capture.Elements
            If elementValue.Reference.Representation <> SourceRepresentation.Model Then
                Continue For
            End If

            ' The first override matching the full reference decides. An element that the override
            ' hides, excludes from the section or marks as not cuttable is skipped. An element
            ' without any override is always considered.
            Dim elementOverride = view.SectionElements.FirstOrDefault(
                Function(item) ProjectionSectionElementOverride.FullReferenceEquals(item.Reference, elementValue.Reference))
            If elementOverride IsNot Nothing AndAlso
                (Not elementOverride.VisibleInView OrElse
                    Not elementOverride.IncludeInSection OrElse
                    Not elementOverride.AllowCut) Then
                Continue For
            End If

            Dim owner = CreateSectionCoordinateOwner(capture.Frame, elementValue, sectionView)
            If owner IsNot Nothing Then
                owners.Add(owner)
            End If
        Next

        If owners.Count = 0 Then
            Throw NoSectionCoordinateFailure(sectionView)
        End If

        Dim factory As New GeometryFactory()
        ' The fallback is honoured only for section-only views, and only if slicing there actually
        ' yields a valid contour. Other modes always search the candidates.
        If view.SectionMode = ProjectionSectionMode.SectionOnly AndAlso
            IsValidSectionCoordinate(owners, fallback, factory) Then
            Return fallback
        End If

        ' Keys are exact double values, so equal midpoints from several owners merge into one
        ' entry. The Boolean records whether any owner contributed the value as its interval
        ' midpoint.
        Dim candidates As New Dictionary(Of Double, Boolean)
        For Each owner In owners
            AddSectionCoordinateCandidate(candidates, owner.Interval.Midpoint, True)
            For index = 0 To owner.VertexCoordinates.Count - 2
                Dim leftValue = owner.VertexCoordinates(index)
                Dim rightValue = owner.VertexCoordinates(index + 1)
                ' Halving each side first avoids the overflow that leftValue + rightValue could
                ' hit with huge magnitudes.
                Dim midpoint = leftValue * 0.5 + rightValue * 0.5
                ' A gap midpoint is kept only if it clears both neighbouring vertex values by more
                ' than SectionCoordinateClearance. A gap exactly twice the clearance is therefore
                ' rejected, because both tests are strict.
                If midpoint - leftValue > SectionCoordinateClearance AndAlso
                    rightValue - midpoint > SectionCoordinateClearance Then
                    AddSectionCoordinateCandidate(candidates, midpoint, False)
                End If
            Next
        Next

        Dim overallMinimum = owners.Min(Function(item) item.Interval.Minimum)
        Dim overallMaximum = owners.Max(Function(item) item.Interval.Maximum)
        Dim overallMidpoint = overallMinimum * 0.5 + overallMaximum * 0.5
        ' PotentialCount is the number of owners for which the value lies strictly inside their
        ' vertex range with clearance on both sides. Ties prefer interval midpoints, then the
        ' value nearest the midpoint of the combined extent of all owners, then the smaller value,
        ' so the order is deterministic.
        Dim orderedCandidates = candidates.
            Select(Function(item) New SectionCoordinateCandidate(item.Key, owners.Where(Function(owner) HasSectionCoordinateClearance(owner, item.Key)).Count(), item.Value, Math.Abs(item.Key - overallMidpoint))).
            OrderByDescending(Function(candidate) candidate.PotentialCount).
            ThenByDescending(Function(candidate) candidate.IsLegacyMidpoint).
            ThenBy(Function(candidate) candidate.DistanceFromOverallMidpoint).
            ThenBy(Function(candidate) candidate.Value)
        ' Slicing is the expensive step, so it is done lazily in ranked order and stops at the
        ' first success.
        For Each candidate In orderedCandidates
            If IsValidSectionCoordinate(owners, candidate.Value, factory) Then
                Return candidate.Value
            End If
        Next

        Throw NoSectionCoordinateFailure(sectionView)
    End Function

    ''' <summary>
    ''' Transforms the element's triangles into the section frame and collects items 1, 4 and 7 of
    ''' each transformed triangle. These are the values the cut coordinate is later compared
    ''' against. After dropping non-finite values and duplicates they are sorted ascending, which
    ''' HasSectionCoordinateClearance relies on for its binary search.
    ''' </summary>
    Private Shared Function CreateSectionCoordinateOwner(
        frame As SourceFrame,
        elementValue As SourceElementSnapshot,
        sectionView As ProjectionKind) As SectionCoordinateOwner
        Dim transformedTriangles = TransformSectionTriangles(elementValue.Triangles, frame, sectionView)
        Dim vertexCoordinates =
            transformedTriangles.SelectMany(Function(triangle) New Double() {
                triangle(1),
                triangle(4),
                triangle(7)}).
            Where(AddressOf IsFiniteSectionValue).
            Distinct().
            OrderBy(Function(value) value).
            ToArray()
        ' An element with fewer than two distinct finite values has no extent along the axis, so
        ' it yields no owner and can never be cut.
        If vertexCoordinates.Length < 2 OrElse vertexCoordinates(vertexCoordinates.Length - 1) <= vertexCoordinates(0) Then
            Return Nothing
        End If

        Return New SectionCoordinateOwner(
            transformedTriangles,
            vertexCoordinates)
    End Function

    ''' <summary>
    ''' Adds a new candidate, or upgrades an existing one to an interval midpoint. A flag that is
    ''' already True is never cleared, so insertion order does not change the result.
    ''' </summary>
    Private Shared Sub AddSectionCoordinateCandidate(
        candidates As IDictionary(Of Double, Boolean),
        value As Double,
        isLegacyMidpoint As Boolean)
        Dim existingIsLegacyMidpoint As Boolean
        If candidates.TryGetValue(value, existingIsLegacyMidpoint) Then
            If isLegacyMidpoint AndAlso Not existingIsLegacyMidpoint Then
                candidates(value) = True
            End If
        Else
            candidates.Add(value, isLegacyMidpoint)
        End If
    End Sub

    ''' <summary>
    ''' Lower-bound binary search over the sorted vertex values. It leaves index at the first entry
    ''' greater than or equal to value.
    ''' </summary>
    Private Shared Function HasSectionCoordinateClearance(
        owner As SectionCoordinateOwner,
        value As Double) As Boolean
        If Not IsFiniteSectionValue(value) Then
            Return False
        End If

        Dim index = 0
        Dim count = owner.VertexCoordinates.Count
        While index < count
            Dim middle = index + (count - index) \ 2
            If owner.VertexCoordinates(middle) < value Then
                index = middle + 1
            Else
                count = middle
            End If
        End While
        ' Index 0 means the value is at or below the smallest vertex, and index Count means it is
        ' above the largest, so both lie outside the element.
        If index <= 0 OrElse index >= owner.VertexCoordinates.Count Then
            Return False
        End If

        ' The value must sit strictly between two neighbours, with clearance on each side. A value
        ' equal to a vertex fails, because that vertex is found at index and the difference is 0.
        ' For example, with vertices 0, 1 and 3, the value 2 finds index 2 and passes if the
        ' clearance is below 1.
        Return value - owner.VertexCoordinates(index - 1) > SectionCoordinateClearance AndAlso
            owner.VertexCoordinates(index) - value > SectionCoordinateClearance
    End Function

    ''' <summary>
    ''' Returns True as soon as any owner that clears the value slices into at least one valid
    ''' closed contour. Owners without clearance, and owners whose slicing throws, are skipped
    ''' rather than failing the search.
    ''' </summary>
    Private Shared Function IsValidSectionCoordinate(
        owners As IEnumerable(Of SectionCoordinateOwner),
        value As Double,
        geometryFactory As GeometryFactory) As Boolean
        If Not IsFiniteSectionValue(value) Then
            Return False
        End If

        For Each owner In owners
            If Not HasSectionCoordinateClearance(owner, value) Then
                Continue For
            End If

            Dim contours As List(Of BridgeSectionContour)
            Try
                contours = SupportDrawingGeometry.Slice(owner.TransformedTriangles, value)
            Catch
                Continue For
            End Try

            For Each contour In contours
                If IsValidClosedSectionContour(contour, geometryFactory) Then
                    Return True
                End If
            Next
        Next

        Return False
    End Function

    ''' <summary>
    ''' Builds a polygon from the contour and accepts it only if it is non-empty, topologically
    ''' valid, and has a finite positive area. Any exception during construction counts as invalid.
    ''' </summary>
    Private Shared Function IsValidClosedSectionContour(
        contour As BridgeSectionContour,
        geometryFactory As GeometryFactory) As Boolean
        If contour Is Nothing OrElse Not contour.Closed OrElse contour.Points.Count < 3 Then
            Return False
        End If

        Try
            Dim origin = contour.Points(0)
            If Not IsFiniteSectionPoint(origin) Then
                Return False
            End If

            ' VB array bounds are inclusive, so this allocates Count + 1 slots. The extra last
            ' slot repeats the first point to close the ring.
            Dim coordinates(contour.Points.Count) As Coordinate
            For index = 0 To contour.Points.Count - 1
                Dim point = contour.Points(index)
                If Not IsFiniteSectionPoint(point) Then
                    Return False
                End If

                ' Points are shifted so the first one sits at the origin. Validity and area do not
                ' depend on translation, and this keeps the magnitudes small.
                coordinates(index) = New Coordinate(point(0) - origin(0), point(1) - origin(1))
            Next
            coordinates(coordinates.Length - 1) = New Coordinate(coordinates(0))
            Dim polygon = geometryFactory.CreatePolygon(geometryFactory.CreateLinearRing(coordinates))
            Return Not polygon.IsEmpty AndAlso
                polygon.IsValid AndAlso
                IsFiniteSectionValue(polygon.Area) AndAlso
                polygon.Area > 0.0
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A point needs at least two finite components. Only the first two are ever read.
    ''' </summary>
    Private Shared Function IsFiniteSectionPoint(point As Double()) As Boolean
        Return point IsNot Nothing AndAlso
            point.Length >= 2 AndAlso
            IsFiniteSectionValue(point(0)) AndAlso
            IsFiniteSectionValue(point(1))
    End Function

    Private Shared Function IsFiniteSectionValue(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso
            Not Double.IsInfinity(value)
    End Function

    ''' <summary>An enabled view whose scale override is its own, not taken over through the link to the front view.</summary>
    Private Shared Function HasExplicitFixedScale(view As ProjectionViewSettings) As Boolean
        Return view IsNot Nothing AndAlso view.Enabled AndAlso view.ScaleDenominatorOverride.HasValue AndAlso Not view.LinkedToFront
    End Function

    ''' <summary>
    ''' Builds, but does not throw, the failure reported when no closed section can be found for the
    ''' named projection.
    ''' </summary>
    Private Shared Function NoSectionCoordinateFailure(sectionView As ProjectionKind) As InvalidOperationException
        Return New InvalidOperationException(
            "Не удалось подобрать замкнутое сечение для вида «" & ProjectionName(sectionView) & "».")
    End Function

    ''' <summary>
    ''' Convenience overload that wraps the page format in a render spec with the legacy title
    ''' profile.
    ''' </summary>
    Public Function CreateFittedSettings(
        session As ProjectionDrawingSession,
        pageFormat As SheetPageFormat) As ProjectionDrawingSettings
        If pageFormat Is Nothing Then
            Throw New ArgumentNullException(NameOf(pageFormat))
        End If
        Return CreateFittedSettings(session, New SheetRenderSpec(pageFormat, SheetTitleProfile.Legacy, 1, 1, Nothing))
    End Function

    ''' <summary>
    ''' Fits the session's captured settings to the page. For each candidate scale it lays out the
    ''' content with a zero origin and measures its screen bounds. The first candidate whose bounds
    ''' fit the maximum area wins, and its origin offset centres the content in that area. Fixed
    ''' scales either pass as given or make the method throw.
    ''' </summary>
    Public Function CreateFittedSettings(
        session As ProjectionDrawingSession,
        renderSpec As SheetRenderSpec) As ProjectionDrawingSettings
        ThrowIfDisposed()
        If session Is Nothing Then
            Throw New ArgumentNullException(NameOf(session))
        End If
        If renderSpec Is Nothing Then
            Throw New ArgumentNullException(NameOf(renderSpec))
        End If
        Dim settings = session.CaptureSettings()
        ValidateRuntimeViews(settings)
        ' The layout and measuring helpers read these fields, so they are pointed at the requested
        ' page for the duration and restored in Finally, even when fitting throws.
        Dim previousHeight = activePaperHeight
        Dim previousFrameBounds = activeFrameBounds
        Dim previousTitleBounds = activeTitleBounds
        activePaperHeight = renderSpec.PageFormat.HeightMm
        activeFrameBounds = renderSpec.PageFormat.FrameBounds
        activeTitleBounds = renderSpec.PageFormat.TitleBlockBounds
        Try
            Dim presentation = session.GetPresentationState()
            Dim capture = presentation.SelectedComposition
            Dim geometryCapture = FilterOptionEligiblePlanGeometry(
                presentation.VisiblePlanGeometry,
                settings.PlanAnnotationOptions)
            ' An intentionally empty presentation has nothing to measure, so the captured settings
            ' come back unchanged.
            If IsIntentionallyEmptyPresentation(presentation, settings, geometryCapture) Then
                Return settings
            End If
            Dim geometry = CreateViewGeometry(presentation, settings, geometryCapture)
            Dim bounds = GetLocalBounds(capture.Frame, presentation.VisibleModels,
                HasUsablePlanBounds(settings, geometry))
            Dim featureCatalog = CreateEmittedPlanFeatureCatalog(capture, settings, geometry)
            Dim sectionFeatureCatalog = CreateEmittedSectionFeatureCatalog(session.SourceCapture.Frame, geometry)
            Dim resolution = session.ResolveAnnotations(
                featureCatalog,
                sectionFeatureCatalog)
            ' The legacy A3 landscape sheet with the legacy title profile uses a fixed rectangle.
            ' Every other sheet uses FittedScreenBounds().
            Dim maximum =
                If(renderSpec.PageFormat.SemanticallyEquals(SheetPageFormat.LegacyA3Landscape) AndAlso
                    renderSpec.TitleProfile = SheetTitleProfile.Legacy,
                    RectangleF.FromLTRB(28.0F, 14.0F, 407.0F, 224.0F),
                    FittedScreenBounds())
            ' With the plan-and-sections layout, or when any view after the first three is an
            ' enabled section-only view, the area widens to the frame minus 5 on each side. Its
            ' top and bottom stay as they were.
            If UsesPlanAndSectionsLayout(settings) OrElse settings.Views.Skip(3).Any(Function(view) view.Enabled AndAlso view.SectionMode = ProjectionSectionMode.SectionOnly) Then
                maximum = RectangleF.FromLTRB(activeFrameBounds.Left + 5.0F, maximum.Top, activeFrameBounds.Right - 5.0F, maximum.Bottom)
            End If
            Dim hasAutomaticScale = settings.Views.Any(Function(view) view.Enabled AndAlso Not view.ScaleDenominatorOverride.HasValue)
            Dim hasFixedScale = settings.Views.Any(Function(view) view.Enabled AndAlso view.ScaleDenominatorOverride.HasValue)
            Dim hasFixedFrontScale = settings.ViewSettings(ProjectionKind.Front).ScaleDenominatorOverride.HasValue
            Dim hasIndependentFixedScales = settings.Views.Any(AddressOf HasExplicitFixedScale)
            Dim automaticCandidates As IEnumerable(Of Double)
            ' An independent fixed scale pins the sheet to its current denominator. Otherwise any
            ' view that still needs an automatic scale lets the whole standard list be tried. When
            ' every enabled view has an override, only the current denominator is tested.
            If hasIndependentFixedScales Then
                automaticCandidates = {settings.ScaleDenominator}
            ElseIf hasAutomaticScale Then
                automaticCandidates = StandardScaleDenominators
            Else
                automaticCandidates = {settings.ScaleDenominator}
            End If
            Dim selectedScale = settings.ScaleDenominator
            Dim selectedOrigin = settings.Origin
            Dim fitted = False
            For Each candidate In automaticCandidates
                Dim candidateSettings = New ProjectionDrawingSettings(settings.Scope, settings.Kind, settings.SelectionMode,
                    settings.References, candidate, New PaperPoint2(0.0, 0.0),
                    settings.ShowHiddenLines, settings.Style, settings.TitleFields,
                    settings.PlanAnnotationOptions, settings.Views,
                    settings.HiddenPlanCategoryKeys,
                    settings.PlanCategoryStyles)
                Dim layout = CreateLayout(candidateSettings, bounds, geometry, session.Annotations.ShowAutomaticDimensions, renderSpec)
                Dim screenBounds = ContentScreenBounds(candidateSettings, capture, bounds, layout, geometry,
                    session.Annotations, resolution, renderSpec)
                ' Equality counts as fitting. Because the test is written as Not greater-than, a
                ' NaN extent also counts as fitting.
                If Not (screenBounds.Width > maximum.Width) AndAlso Not (screenBounds.Height > maximum.Height) Then
                    selectedScale = candidate
                    ' The offset moves the content centre onto the centre of the area. For
                    ' example, an area spanning 28 to 407 has its centre at 217.5, and content
                    ' spanning 50 to 150 has its centre at 100, so deltaX is 117.5.
                    Dim deltaX = maximum.Left + maximum.Width * 0.5 - (screenBounds.Left + screenBounds.Width * 0.5)
                    Dim deltaY = maximum.Top + maximum.Height * 0.5 - (screenBounds.Top + screenBounds.Height * 0.5)
                    selectedOrigin = New PaperPoint2(deltaX, deltaY)
                    fitted = True
                    Exit For
                End If
            Next
            ' If nothing fits and any enabled view has a fixed scale, the method throws. Otherwise
            ' it falls back to the last standard denominator and the original origin, without
            ' checking that this fits.
            If Not fitted Then
                If hasFixedScale OrElse hasIndependentFixedScales Then
                    Throw New InvalidOperationException("Виды не вписываются в лист с заданными фиксированными масштабами.")
                End If
                selectedScale = StandardScaleDenominators(StandardScaleDenominators.Length - 1)
                selectedOrigin = settings.Origin
            End If
            Return New ProjectionDrawingSettings(settings.Scope, settings.Kind, settings.SelectionMode,
                settings.References, selectedScale, selectedOrigin,
                settings.ShowHiddenLines, settings.Style, settings.TitleFields,
                settings.PlanAnnotationOptions, settings.Views,
                settings.HiddenPlanCategoryKeys,
                settings.PlanCategoryStyles)
        Finally
            activePaperHeight = previousHeight
            activeFrameBounds = previousFrameBounds
            activeTitleBounds = previousTitleBounds
        End Try
    End Function

    ''' <summary>
    ''' Uses the render spec's own page format as the minimum applied format. A null spec passes a
    ''' null format to the core routine.
    ''' </summary>
    Public Function CreateAutoSizedSettings(
        session As ProjectionDrawingSession,
        renderSpec As SheetRenderSpec) As ProjectionSheetAutoSizeResult
        Return CreateAutoSizedSettingsCore(session, renderSpec, renderSpec?.PageFormat)
    End Function

    ''' <summary>
    ''' Lets internal callers supply a minimum applied format different from the spec's page format.
    ''' </summary>
    Friend Function CreateAutoSizedSettings(
        session As ProjectionDrawingSession,
        renderSpec As SheetRenderSpec,
        minimumAppliedFormat As SheetPageFormat) As ProjectionSheetAutoSizeResult
        Return CreateAutoSizedSettingsCore(session, renderSpec, minimumAppliedFormat)
    End Function

    ''' <summary>
    ''' Passes no minimum applied format at all to the core routine.
    ''' </summary>
    Friend Function CreateBestFitSettings(
        session As ProjectionDrawingSession,
        renderSpec As SheetRenderSpec) As ProjectionSheetAutoSizeResult
        Return CreateAutoSizedSettingsCore(session, renderSpec, Nothing)
    End Function

    ''' <summary>
    ''' Non-throwing variant of CreateAutoSizedSettings. It reports success through the return value
    ''' and fills resultValue when it succeeds.
    ''' </summary>
    Friend Function TryCreateAutoSizedSettings(
        session As ProjectionDrawingSession,
        renderSpec As SheetRenderSpec,
        ByRef resultValue As ProjectionSheetAutoSizeResult) As Boolean
        Return TryCreateAutoSizedSettingsCore(session, renderSpec, renderSpec?.PageFormat, resultValue)
    End Function

    Friend Function TryCreateBestFitSettings(
        session As ProjectionDrawingSession,
        renderSpec As SheetRenderSpec,
        ByRef resultValue As ProjectionSheetAutoSizeResult) As Boolean
        Return TryCreateAutoSizedSettingsCore(session, renderSpec, Nothing, resultValue)
    End Function

    ''' <summary>
    ''' Throwing wrapper over the Try routine. It turns a False result into an
    ''' InvalidOperationException and otherwise returns the filled result.
    ''' </summary>
    Private Function CreateAutoSizedSettingsCore(
        session As ProjectionDrawingSession,
        renderSpec As SheetRenderSpec,
        minimumAppliedFormat As SheetPageFormat) As ProjectionSheetAutoSizeResult
        Dim result As ProjectionSheetAutoSizeResult = Nothing
        If TryCreateAutoSizedSettingsCore(session, renderSpec, minimumAppliedFormat, result) Then
            Return result
        End If

        Throw New InvalidOperationException(
            "Виды не помещаются на допустимый стандартный или дополнительный лист без изменения масштаба.")
    End Function

End Class

End Namespace
