' Measures where projection views and their annotations land on the sheet, in paper units and in
' top-down screen units. SetViewLayout turns each view's U/V extent into a paper rectangle through
' ProjectionPaperBounds and ToPaper, and stores it in a ProjectionLayout. The probe methods then
' fill a temporary SheetDocument with dimensions, markers, annotations and captions, and
' DocumentPaperBounds merges every primitive into one rectangle. The screen variants mirror Y
' against the shared activePaperHeight field, which ToPaper also reads, so that field must hold
' the current sheet height before any of these calls.
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text
Imports Topomatic.FoundationClasses
Imports Topomatic.Dwg
Imports System.Numerics

Namespace DrawingCore
Partial Public NotInheritable Class ProjectionSheetRenderer
    Implements IDisposable

    ''' <summary>
    ''' Returns the paper rectangle one view takes once its dimensions, section markers and caption
    ''' are drawn. The view is laid out alone at the paper origin, so the result is relative to that
    ''' origin rather than to the view's final place on the sheet.
    ''' </summary>
    Private Function MeasureDecoratedViewBounds(
            settings As ProjectionDrawingSettings,
            bounds As LocalBounds,
            viewGeometry As ProjectionViewGeometryCatalog,
            view As ProjectionViewSettings,
            showAutomaticDimensions As Boolean,
            renderSpec As SheetRenderSpec) As RectangleF
        ' Restricts the settings to this view, so dimensions and captions for other views do not
        ' enlarge the measurement.
        Dim isolated = CreateIsolatedViewSettings(settings, view.ViewId)
        Dim layout As New ProjectionLayout()
        ' Measuring at (0, 0) lets a caller shift the result by the view's real origin afterwards.
        Dim origin = New PaperPoint2(0R, 0R)
        Dim geometry = viewGeometry(view.ViewId)
        layout.SetViewOrigin(geometry.Settings.ViewId, geometry.Settings.View, origin)
        ' SetViewLayout leaves the layout without bounds when the view is disabled or has no
        ' usable extent; the ViewHasBounds check below covers that case.
        SetViewLayout(layout, bounds, geometry, origin, EffectiveViewScale(isolated, view))

        ' The document is only a measuring probe and is disposed when the function returns.
        Using document As New SheetDocument(isolated.Style, isolated.TitleFields, renderSpec)
            Dim splitLines As New List(Of SheetLine)()
            If layout.ViewHasBounds(geometry.Settings.ViewId, geometry.Settings.View) Then
                document.SetViewBounds(
                    geometry.Settings.ViewId,
                    geometry.Settings.View,
                    layout.ViewBounds(geometry.Settings.ViewId, geometry.Settings.View))
            End If

            If showAutomaticDimensions Then
                AddPartDimensions(document, isolated, bounds, layout, viewGeometry, splitLines)
            End If

            AddSectionCutMarkers(document, settings, layout, viewGeometry, Nothing)
            ' A top clearance of zero applies no caption restriction from other views while
            ' measuring a single view.
            AddCaptions(document, isolated, layout, 0R)
            ' Runs after the dimensions so that any lines AddPartDimensions put in splitLines are
            ' cut around glyphs that already exist.
            SplitBeamRowWitnessLinesAroundDimensionGlyphs(document, splitLines)
            Return DocumentPaperBounds(document, isolated)
        End Using
    End Function

    ''' <summary>
    ''' Reports a view's extent in its own U/V coordinates, before scaling or placement. It returns
    ''' False, leaving the ByRef values untouched, when the view is disabled or lacks the bounds its
    ''' kind needs.
    ''' </summary>
    Private Shared Function TryViewCoordinateBounds(
            bounds As LocalBounds,
            geometry As ProjectionViewGeometry,
            ByRef minimumU As Double,
            ByRef maximumU As Double,
            ByRef minimumV As Double,
            ByRef maximumV As Double) As Boolean
        If Not geometry.Settings.Enabled Then
            Return False
        End If
        ' Section views use only their section extent, even when plan or normal bounds are also
        ' present.
        If IsSectionView(geometry.Settings) Then
            If geometry.SectionBounds Is Nothing Then
                Return False
            End If
            minimumU = geometry.SectionBounds.MinimumU
            maximumU = geometry.SectionBounds.MaximumU
            minimumV = geometry.SectionBounds.MinimumV
            maximumV = geometry.SectionBounds.MaximumV
            Return True
        End If
        Dim outerBounds = geometry.NormalBounds
        ' When a plan composition supplies dimension bounds, they replace the normal bounds, so
        ' the extent also covers plan dimensions.
        If geometry.PlanComposition?.DimensionBounds IsNot Nothing Then
            outerBounds = geometry.PlanComposition.DimensionBounds
        End If
        If outerBounds Is Nothing Then
            Return False
        End If
        minimumU = outerBounds.MinimumU
        maximumU = outerBounds.MaximumU
        minimumV = outerBounds.MinimumV
        maximumV = outerBounds.MaximumV
        Return True
    End Function

    ''' <summary>
    ''' Shifts an origin by an offset, for example (10, 20) plus (5, -3) gives (15, 17). A missing
    ''' origin stays Nothing, so an unplaced view stays unplaced.
    ''' </summary>
    Private Shared Function ApplyViewOffset(origin As PaperPoint2, offset As PaperPoint2) As PaperPoint2
        If origin Is Nothing Then
            Return Nothing
        End If
        Return New PaperPoint2(
            origin.X + offset.X,
            origin.Y + offset.Y)
    End Function

    ''' <summary>
    ''' Stores a view's paper rectangle in the layout, taking the extent from section bounds, then
    ''' plan bounds, then normal bounds, in that order. A disabled view, a missing origin or missing
    ''' bounds for the chosen case leaves the layout unchanged.
    ''' </summary>
    Private Sub SetViewLayout(
            layout As ProjectionLayout,
            bounds As LocalBounds,
            geometry As ProjectionViewGeometry,
            origin As PaperPoint2,
            scale As Double)
        If Not geometry.Settings.Enabled OrElse origin Is Nothing Then
            Return
        End If

        Dim paperBounds As RectangleF
        If IsSectionView(geometry.Settings) Then
            If geometry.SectionBounds Is Nothing Then
                Return
            End If
            paperBounds = ProjectionPaperBounds(
                geometry.SectionBounds.MinimumU,
                geometry.SectionBounds.MaximumU,
                geometry.SectionBounds.MinimumV,
                geometry.SectionBounds.MaximumV,
                origin,
                scale)
        ElseIf geometry.PlanComposition IsNot Nothing AndAlso geometry.PlanComposition.PlanBounds IsNot Nothing Then
            ' Plan bounds are used here, not the dimension bounds that TryViewCoordinateBounds
            ' prefers, so the layout holds the drawn plan only.
            paperBounds = ProjectionPaperBounds(
                geometry.PlanComposition.PlanBounds.MinimumU,
                geometry.PlanComposition.PlanBounds.MaximumU,
                geometry.PlanComposition.PlanBounds.MinimumV,
                geometry.PlanComposition.PlanBounds.MaximumV,
                origin,
                scale)
        Else
            If geometry.NormalBounds Is Nothing Then
                Return
            End If
            paperBounds = ProjectionPaperBounds(
                geometry.NormalBounds.MinimumU,
                geometry.NormalBounds.MaximumU,
                geometry.NormalBounds.MinimumV,
                geometry.NormalBounds.MaximumV,
                origin,
                scale)
        End If
        layout.SetViewBounds(geometry.Settings.ViewId, geometry.Settings.View, paperBounds)
        ' Only top views get clearance bounds, and they start as a copy of the view rectangle
        ' because RectangleF is a value type.
        If geometry.Settings.View = ProjectionKind.Top Then
            Dim clearanceBounds = paperBounds
            ' Inflate grows each side by the outset: a 100 x 40 rectangle with a 0.5 mm outset
            ' becomes 101 x 41, shifted by -0.5 on both axes.
            If geometry.ExplicitStrokeOutsetMm > 0R Then
                clearanceBounds.Inflate(CSng(geometry.ExplicitStrokeOutsetMm), CSng(geometry.ExplicitStrokeOutsetMm))
            End If
            layout.SetViewClearanceBounds(
                geometry.Settings.ViewId,
                geometry.Settings.View,
                clearanceBounds)
        End If
    End Sub

    ''' <summary>
    ''' Projects 3D local bounds onto a view's U/V plane and converts them to paper. A missing
    ''' origin gives an empty rectangle, and kinds other than Front, Top and Left throw.
    ''' </summary>
    Private Function ProjectionPaperBounds(
            bounds As LocalBounds,
            kind As ProjectionKind,
            origin As PaperPoint2,
            scale As Double) As RectangleF
        If origin Is Nothing Then
            Return RectangleF.Empty
        End If

        Dim minimumU As Double
        Dim maximumU As Double
        Dim minimumV As Double
        Dim maximumV As Double
        Select Case kind
            Case ProjectionKind.Front
                minimumU = bounds.MinimumX
                maximumU = bounds.MaximumX
                minimumV = bounds.MinimumZ
                maximumV = bounds.MaximumZ
            Case ProjectionKind.Top
                minimumU = bounds.MinimumX
                maximumU = bounds.MaximumX
                minimumV = bounds.MinimumY
                maximumV = bounds.MaximumY
            Case ProjectionKind.Left
                ' The left view looks along Y from the other side, so U runs over negated Y. Y
                ' from 2 to 5 gives U from -5 to -2, which keeps minimum at or below maximum.
                minimumU = -bounds.MaximumY
                maximumU = -bounds.MinimumY
                minimumV = bounds.MinimumZ
                maximumV = bounds.MaximumZ
            Case Else
                Throw New ArgumentOutOfRangeException(NameOf(kind))
        End Select

        Return ProjectionPaperBounds(minimumU, maximumU, minimumV, maximumV, origin, scale)
    End Function

    ''' <summary>
    ''' Converts the two opposite U/V corners to paper points and builds the rectangle that spans
    ''' them.
    ''' </summary>
    Private Function ProjectionPaperBounds(
            minimumU As Double,
            maximumU As Double,
            minimumV As Double,
            maximumV As Double,
            origin As PaperPoint2,
            scale As Double) As RectangleF
        Dim lowerLeft As PaperPoint2 = ToPaper(minimumU, minimumV, origin, scale)
        Dim upperRight As PaperPoint2 = ToPaper(maximumU, maximumV, origin, scale)
        ' Min and Max keep the rectangle well formed even if the mapping swaps the corners, for
        ' example with a negative scale.
        Return RectangleF.FromLTRB(
            CSng(Math.Min(lowerLeft.X, upperRight.X)),
            CSng(Math.Min(lowerLeft.Y, upperRight.Y)),
            CSng(Math.Max(lowerLeft.X, upperRight.X)),
            CSng(Math.Max(lowerLeft.Y, upperRight.Y)))
    End Function

    ''' <summary>
    ''' Returns the union of all laid-out view rectangles, mirrored into top-down screen
    ''' coordinates. It is empty when no view has bounds.
    ''' </summary>
    Private Function CombinedScreenBounds(
            settings As ProjectionDrawingSettings,
            layout As ProjectionLayout) As RectangleF
        Dim paperBounds As New List(Of RectangleF)()
        For Each view In settings.Views
            ' A bridge plan sheet shows only its top view, so the other views do not count toward
            ' its extent.
            If settings.Kind = ProjectionDrawingKind.BridgePlan AndAlso
                    view.View <> ProjectionKind.Top Then
                Continue For
            End If
            If layout.ViewHasBounds(view.ViewId, view.View) Then
                paperBounds.Add(layout.ViewBounds(view.ViewId, view.View))
            End If
        Next
        If paperBounds.Count = 0 Then
            Return RectangleF.Empty
        End If

        Dim result = paperBounds(0)
        For index = 1 To paperBounds.Count - 1
            result = RectangleF.Union(result, paperBounds(index))
        Next
        ' Mirrors Y against the sheet height. With a height of 297 and a union spanning Y from 150
        ' to 227, the screen rectangle spans Y from 70 to 147.
        Return RectangleF.FromLTRB(
            result.Left,
            CSng(activePaperHeight - result.Bottom),
            result.Right,
            CSng(activePaperHeight - result.Top))
    End Function

    ''' <summary>
    ''' Measures the full annotated content in screen coordinates, leaving out free-text
    ''' annotations. Their text is matched through the "user:" ids from FreeTextAnnotationIds.
    ''' </summary>
    Private Function ContentScreenBounds(
            settings As ProjectionDrawingSettings,
            capture As SourceCapture,
            bounds As LocalBounds,
            layout As ProjectionLayout,
            viewGeometry As ProjectionViewGeometryCatalog,
            annotations As ProjectionAnnotationDocument,
            annotationResolution As ProjectionAnnotationResolution,
            renderSpec As SheetRenderSpec) As RectangleF
        ' The probe document is disposed when measuring ends.
        Using document = CreateContentProbe(settings, capture, bounds, layout, viewGeometry, annotations, annotationResolution, renderSpec)
            Dim contentBounds = MovableDocumentPaperBounds(
                document,
                settings,
                FreeTextAnnotationIds(annotations))
            If contentBounds.IsEmpty Then
                Return RectangleF.Empty
            End If
            Return RectangleF.FromLTRB(
                contentBounds.Left,
                CSng(activePaperHeight - contentBounds.Bottom),
                contentBounds.Right,
                CSng(activePaperHeight - contentBounds.Top))
        End Using
    End Function

    ''' <summary>
    ''' Builds a content probe with no caption constraint and ignores whether caption placement
    ''' failed.
    ''' </summary>
    Private Function CreateContentProbe(
            settings As ProjectionDrawingSettings,
            capture As SourceCapture,
            bounds As LocalBounds,
            layout As ProjectionLayout,
            viewGeometry As ProjectionViewGeometryCatalog,
            annotations As ProjectionAnnotationDocument,
            annotationResolution As ProjectionAnnotationResolution,
            renderSpec As SheetRenderSpec) As SheetDocument
        Dim captionPlacementFailed As Boolean
        Return CreateContentProbe(
            settings,
            capture,
            bounds,
            layout,
            viewGeometry,
            annotations,
            annotationResolution,
            renderSpec,
            constrainCaptionPlacement:=False,
            captionPlacementFailed:=captionPlacementFailed)
    End Function

    ''' <summary>
    ''' Fills a new SheetDocument with view bounds, dimensions and annotations for the whole sheet.
    ''' It follows one path for bridge plans and another for all other drawings, then ends with
    ''' witness-line splitting and captions. On success the caller owns the returned document and
    ''' must dispose it.
    ''' </summary>
    Private Function CreateContentProbe(
            settings As ProjectionDrawingSettings,
            capture As SourceCapture,
            bounds As LocalBounds,
            layout As ProjectionLayout,
            viewGeometry As ProjectionViewGeometryCatalog,
            annotations As ProjectionAnnotationDocument,
            annotationResolution As ProjectionAnnotationResolution,
            renderSpec As SheetRenderSpec,
            constrainCaptionPlacement As Boolean,
            ByRef captionPlacementFailed As Boolean) As SheetDocument
        ' Cleared first so a caller never sees a failure left over from an earlier call.
        captionPlacementFailed = False
        Dim document As New SheetDocument(settings.Style, settings.TitleFields, renderSpec)
        Try
            Dim splitLines As New List(Of SheetLine)()
            ' The default caption limit is the bottom of the top view's clearance area. The bridge
            ' plan path may replace it with the value AddPlanAnnotations returns.
            Dim captionTopClearance = layout.TopClearancePaperBounds.Bottom
            AddViewBounds(
                document,
                settings,
                layout,
                settings.Kind = ProjectionDrawingKind.BridgePlan)
            Dim catalog As ProjectionDimensionDescriptorCatalog
            If settings.Kind = ProjectionDrawingKind.BridgePlan Then
                catalog = CreateDimensionCatalog(
                    document,
                    annotationResolution,
                    settings,
                    bounds,
                    layout,
                    viewGeometry,
                    annotations)
                ' Automatic dimensions are added only through the plan gabarit descriptors, and
                ' only when they are switched on.
                If annotations.ShowAutomaticDimensions Then
                    AddCatalogDimensions(
                        document,
                        catalog,
                        New String() {"gabarit-plan-x", "gabarit-plan-y"})
                End If
                If ViewRendersNormal(settings, ProjectionKind.Top) Then
                    AddPilePlanAnnotations(
                        document,
                        capture,
                        settings,
                        layout,
                        viewGeometry(ProjectionKind.Top),
                        annotations.ShowAutomaticDimensions)
                End If
                AddProjectionAnnotations(
                    document,
                    annotationResolution,
                    settings,
                    layout,
                    annotations,
                    catalog,
                    New List(Of String)())
                ' Plan captions are placed after the other annotations, so the placement context
                ' can see what is already in the document.
                If ViewRendersNormal(settings, ProjectionKind.Top) Then
                    Dim placement = CreatePlanCaptionPlacementContext(
                        document,
                        settings,
                        layout,
                        annotations,
                        renderSpec)
                    captionTopClearance = AddPlanAnnotations(
                        document,
                        capture,
                        settings,
                        layout,
                        New List(Of String)(),
                        RenderedPlanAxisKeys(viewGeometry(ProjectionKind.Top)),
                        FallbackPlanAxes(viewGeometry(ProjectionKind.Top)),
                        placement,
                        constrainCaptionPlacement,
                        captionPlacementFailed)
                End If
            Else
                catalog = CreateDimensionCatalog(
                    document,
                    annotationResolution,
                    settings,
                    bounds,
                    layout,
                    viewGeometry,
                    annotations)
                ' Part drawings take their overall dimensions from four gabarit descriptors.
                ' Section dimensions add lines to splitLines, and splitLines is filled only on
                ' this path.
                If annotations.ShowAutomaticDimensions Then
                    AddCatalogDimensions(
                        document,
                        catalog,
                        New String() {"gabarit-part-x", "gabarit-part-z", "gabarit-part-top-x", "gabarit-part-y"})
                    AddPartSectionDimensions(
                        document,
                        settings,
                        layout,
                        viewGeometry,
                        splitLines,
                        Nothing)
                End If
                AddSectionCutMarkers(
                    document,
                    settings,
                    layout,
                    viewGeometry,
                    Nothing)
                AddProjectionAnnotations(
                    document,
                    annotationResolution,
                    settings,
                    layout,
                    annotations,
                    catalog,
                    New List(Of String)())
            End If

            ' Runs after every dimension is added and before the captions, so the captions are
            ' placed against the final line work.
            SplitBeamRowWitnessLinesAroundDimensionGlyphs(document, splitLines)
            AddCaptions(document, settings, layout, captionTopClearance)
            Return document
        Catch
            document.Dispose()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Measures the whole document, including all text.
    ''' </summary>
    Private Shared Function DocumentPaperBounds(
            document As SheetDocument,
            settings As ProjectionDrawingSettings) As RectangleF
        Return DocumentPaperBounds(
            document,
            settings,
            fixedTextIds:=Nothing)
    End Function

    ''' <summary>
    ''' Measures the document while skipping text paths whose dimension id is in fixedTextIds.
    ''' </summary>
    Private Shared Function MovableDocumentPaperBounds(
            document As SheetDocument,
            settings As ProjectionDrawingSettings,
            fixedTextIds As ISet(Of String)) As RectangleF
        Return DocumentPaperBounds(document, settings, fixedTextIds)
    End Function

    ''' <summary>
    ''' Merges view rectangles, lines, curves, polygons and text into one paper rectangle. It
    ''' returns empty only when there is nothing at all to include.
    ''' </summary>
    Private Shared Function DocumentPaperBounds(
            document As SheetDocument,
            settings As ProjectionDrawingSettings,
            fixedTextIds As ISet(Of String)) As RectangleF
        Dim result As RectangleF = RectangleF.Empty
        Dim hasBounds As Boolean
        For Each pair In document.ViewBoundsById
            ' A section view's rectangle counts even when it is empty, so its position still
            ' stretches the result. Other views count only when they have size.
            If IsSectionView(settings.ViewSettings(pair.Key)) Then
                IncludeBounds(result, hasBounds, pair.Value)
            ElseIf Not pair.Value.IsEmpty Then
                IncludeBounds(result, hasBounds, pair.Value)
            End If
        Next
        For Each line In document.Lines
            ' Each line grows by half its thickness on every side. A 0.5 mm line from (10, 5) to
            ' (20, 5) covers 9.75 to 20.25 in X and 4.75 to 5.25 in Y.
            Dim radius = CSng(line.Thickness * 0.5R)
            IncludeBounds(
                result,
                hasBounds,
                RectangleF.FromLTRB(
                    CSng(Math.Min(line.A.X, line.B.X)) - radius,
                    CSng(Math.Min(line.A.Y, line.B.Y)) - radius,
                    CSng(Math.Max(line.A.X, line.B.X)) + radius,
                    CSng(Math.Max(line.A.Y, line.B.Y)) + radius))
        Next
        For Each curve In document.Curves
            If curve Is Nothing Then Continue For
            IncludeBounds(result, hasBounds, curve.Bounds)
        Next
        For Each polygon In document.Polygons
            Dim bounds = RectangleF.FromLTRB(
                CSng(polygon.Points.Min(Function(point) point.X)),
                CSng(polygon.Points.Min(Function(point) point.Y)),
                CSng(polygon.Points.Max(Function(point) point.X)),
                CSng(polygon.Points.Max(Function(point) point.Y)))
            IncludeBounds(result, hasBounds, bounds)
        Next
        For Each textPath In document.TextPaths
            ' Text whose dimension id is listed is left out of the measurement.
            If fixedTextIds IsNot Nothing AndAlso fixedTextIds.Contains(textPath.DimensionId) Then
                Continue For
            End If
            ' A text with a paper background is measured by its background, which can extend
            ' beyond the glyphs.
            Dim textBounds = If(
                textPath.HasPaperBackground,
                textPath.PaperBackgroundBounds,
                textPath.Bounds)
            IncludeBounds(result, hasBounds, textBounds)
        Next
        If Not hasBounds Then
            Return RectangleF.Empty
        End If
        Return result
    End Function

    ''' <summary>
    ''' Merges a rectangle into an aggregate, skipping empty values. RectangleF.IsEmpty is true for
    ''' zero width or zero height, so degenerate rectangles never count here.
    ''' </summary>
    Private Shared Sub IncludeBounds(ByRef aggregate As RectangleF, value As RectangleF)
        If value.IsEmpty Then
            Return
        End If
        aggregate = If(
            aggregate.IsEmpty,
            value,
            RectangleF.Union(aggregate, value))
    End Sub

    ''' <summary>
    ''' Merges by min and max and tracks "has anything" in a flag instead of IsEmpty. Zero-size
    ''' rectangles, such as a hairline or an empty section view, still extend the aggregate.
    ''' </summary>
    Private Shared Sub IncludeBounds(
            ByRef aggregate As RectangleF,
            ByRef hasBounds As Boolean,
            value As RectangleF)
        If Not hasBounds Then
            aggregate = value
            hasBounds = True
            Return
        End If

        ' Min and max are used instead of RectangleF.Union, so a degenerate first value is kept as
        ' a point the aggregate must cover.
        aggregate = RectangleF.FromLTRB(
            Math.Min(aggregate.Left, value.Left),
            Math.Min(aggregate.Top, value.Top),
            Math.Max(aggregate.Right, value.Right),
            Math.Max(aggregate.Bottom, value.Bottom))
    End Sub

    ''' <summary>
    ''' Builds ids as "user:" plus the annotation id, the same form the text paths carry as
    ''' DimensionId. The comparison is ordinal, so the case must match exactly.
    ''' </summary>
    Private Shared Function FreeTextAnnotationIds(
            annotations As ProjectionAnnotationDocument) As ISet(Of String)
        Return New HashSet(Of String)(
            annotations.FreeTexts.Select(Function(item) "user:" & item.AnnotationId),
            StringComparer.Ordinal)
    End Function

    ''' <summary>
    ''' Collects top-level keys for user dimensions, leaders and level marks in section-only views.
    ''' Level marks on top views that support manual annotations are also added. The set removes
    ''' duplicates.
    ''' </summary>
    Private Shared Function NormalTopLevelAnnotationIds(
            resolution As ProjectionAnnotationResolution,
            settings As ProjectionDrawingSettings) As ISet(Of String)
        Dim result As New HashSet(Of String)(StringComparer.Ordinal)
        For Each dimension In resolution.Dimensions
            If settings.ViewSettings(dimension.Intent.ViewId).SectionMode = ProjectionSectionMode.SectionOnly Then
                result.Add(TopLevelAnnotationKey(
                    dimension.Intent.ViewId,
                    "user:" & dimension.Intent.AnnotationId))
            End If
        Next
        For Each leader In resolution.Leaders
            If settings.ViewSettings(leader.Intent.ViewId).SectionMode = ProjectionSectionMode.SectionOnly Then
                result.Add(TopLevelAnnotationKey(
                    leader.Intent.ViewId,
                    "user:" & leader.Intent.AnnotationId))
            End If
        Next
        ' A level mark is added once, whichever branch matches first.
        For Each levelMark In resolution.LevelMarks
            If levelMark.Intent.View = ProjectionKind.Top AndAlso
               ViewSupportsManualAnnotations(settings, levelMark.Intent.ViewId) Then
                result.Add(TopLevelAnnotationKey(
                    levelMark.Intent.ViewId,
                    "user:" & levelMark.Intent.AnnotationId))
            ElseIf settings.ViewSettings(levelMark.Intent.ViewId).SectionMode = ProjectionSectionMode.SectionOnly Then
                result.Add(TopLevelAnnotationKey(
                    levelMark.Intent.ViewId,
                    "user:" & levelMark.Intent.AnnotationId))
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Maps a U/V point to paper. The origin's Y counts downward from the top edge, and positive V
    ''' moves up the sheet.
    ''' </summary>
    Private Function ToPaper(
            u As Double,
            v As Double,
            origin As PaperPoint2,
            scale As Double) As PaperPoint2
        ' The factor converts model units at 1:scale into paper units. At scale 100, with origin
        ' (50, 100) and a height of 297, U = 2 and V = 3 give (70, 227). Mirrored back, that is
        ' screen Y 70, which is origin Y minus 30.
        Dim scaleFactor As Double = 1000R / scale
        Return New PaperPoint2(
            origin.X + u * scaleFactor,
            activePaperHeight - origin.Y + v * scaleFactor)
    End Function

    ''' <summary>
    ''' Collects the local-frame bounds of every triangle vertex of the model snapshots. It throws
    ''' when no point was found, unless allowEmpty is set.
    ''' </summary>
    Private Shared Function GetLocalBounds(
            frame As SourceFrame,
            models As IEnumerable(Of SourceElementSnapshot),
            Optional allowEmpty As Boolean = False) As LocalBounds
        Dim result As New LocalBounds()
        For Each snapshot In models
            ' Snapshots whose representation is not the model are left out of the extent.
            If snapshot.Reference.Representation <> SourceRepresentation.Model Then
                Continue For
            End If
            For Each triangle In snapshot.Triangles
                result.Include(frame.ToLocal(triangle.A))
                result.Include(frame.ToLocal(triangle.B))
                result.Include(frame.ToLocal(triangle.C))
            Next
        Next
        If Not result.HasPoints AndAlso Not allowEmpty Then
            Throw New InvalidOperationException("Нет геометрии для проекционного чертежа.")
        End If
        Return result
    End Function

    ''' <summary>
    ''' Builds validation bounds from the document's ViewBounds, taking each id from
    ''' SheetViewIdentity.CanonicalId of the key and passing the key itself as the view. It then
    ''' runs the shared validation over the given content index ranges.
    ''' </summary>
    Private Sub ValidateDocument(
            document As SheetDocument,
            contentLineStart As Integer,
            contentLineEnd As Integer,
            contentPolygonEnd As Integer,
            contentGlyphEnd As Integer,
            contentCurveEnd As Integer,
            freeTextIds As ISet(Of String),
            normalTopLevelIds As ISet(Of String))
        ' ToArray takes a snapshot of the view bounds before validation runs.
        Dim viewBounds = document.ViewBounds.Select(
            Function(pair) New ViewValidationBounds(
                SheetViewIdentity.CanonicalId(pair.Key),
                pair.Key,
                pair.Value)).ToArray()
        ValidateDocumentCore(
            document,
            contentLineStart,
            contentLineEnd,
            contentPolygonEnd,
            contentGlyphEnd,
            contentCurveEnd,
            freeTextIds,
            normalTopLevelIds,
            viewBounds)
    End Sub

    ''' <summary>
    ''' Like ValidateDocument, but reads bounds keyed by view id and looks up each view's kind in
    ''' the settings.
    ''' </summary>
    Private Sub ValidateDocumentForSettings(
            document As SheetDocument,
            settings As ProjectionDrawingSettings,
            contentLineStart As Integer,
            contentLineEnd As Integer,
            contentPolygonEnd As Integer,
            contentGlyphEnd As Integer,
            contentCurveEnd As Integer,
            freeTextIds As ISet(Of String),
            normalTopLevelIds As ISet(Of String))
        ' A view id missing from the settings gets -1 cast to ProjectionKind instead of a real
        ' kind, so validation still receives an entry for it.
        Dim viewBounds = document.ViewBoundsById.Select(
            Function(pair) New ViewValidationBounds(
                pair.Key,
                If(settings.ViewSettings(pair.Key)?.View, CType(-1, ProjectionKind)),
                pair.Value)).ToArray()
        ValidateDocumentCore(
            document,
            contentLineStart,
            contentLineEnd,
            contentPolygonEnd,
            contentGlyphEnd,
            contentCurveEnd,
            freeTextIds,
            normalTopLevelIds,
            viewBounds)
    End Sub

End Class
End Namespace
