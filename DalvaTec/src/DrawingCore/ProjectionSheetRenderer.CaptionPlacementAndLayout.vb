' Places view bounds, interaction bounds and captions on a projection sheet, and works out where
' each projection view's origin sits on paper. CreateLayout sets the front, top and left origins
' (standard arrangement, plan-and-sections arrangement, or bridge plan only) and then lines up
' further views to the right; AddViewBounds copies the resulting bounds into the SheetDocument.
' PopulateViewInteractionBounds maps each emitted caption, line, polygon and curve back to its
' owning view through TryInteractionOwner and widens that view's interaction area. Caption
' placement puts text below a view's content and steps it down until it clears dimension text and
' earlier captions.
Namespace DrawingCore
    Partial Public NotInheritable Class ProjectionSheetRenderer
        Implements IDisposable

#Region "Centralized annotation placement"
        ''' <summary>
        ''' Copies each view's layout bounds into the document. Views for which the layout reports
        ''' no bounds are skipped rather than given an empty rectangle.
        ''' </summary>
        Private Shared Sub AddViewBounds(document As SheetDocument, settings As ProjectionDrawingSettings, layout As ProjectionLayout, useTopClearance As Boolean)
            For Each view In settings.Views
                If Not layout.ViewHasBounds(view.ViewId, view.View) Then
                    Continue For
                End If

                Dim bounds = layout.ViewBounds(view.ViewId, view.View)
                ' Only the top view swaps to its clearance bounds, and only when the caller asks
                ' for it; every other view keeps its plain layout bounds.
                If useTopClearance AndAlso view.View = ProjectionKind.Top Then
                    bounds = layout.ViewClearanceBounds(view.ViewId, view.View)
                End If

                document.SetViewBounds(view.ViewId, view.View, bounds)
            Next
        End Sub

        ''' <summary>
        ''' Rebuilds each view's interaction area as its view bounds grown by the bounds of every
        ''' annotation element that can be traced to that view. Elements with no resolvable owner
        ''' leave all views unchanged.
        ''' </summary>
        Private Shared Sub PopulateViewInteractionBounds(document As SheetDocument,
                                                         annotationResolution As ProjectionAnnotationResolution,
                                                         captionOwners As IReadOnlyDictionary(Of SheetGlyphPath, ProjectionAnnotationInteractionOwner),
                                                         sectionCutOwners As IReadOnlyDictionary(Of String, ProjectionAnnotationInteractionOwner))
            ' Keys carry a "user:" prefix so they can be matched directly against element
            ' DimensionIds. Assignment through the indexer means a later entry with the same id
            ' replaces an earlier one, so a leader overrides a dimension and a level mark
            ' overrides both.
            Dim annotationOwners As New Dictionary(Of String, ProjectionAnnotationInteractionOwner)(StringComparer.Ordinal)
            For Each dimension In annotationResolution.Dimensions
                annotationOwners("user:" & dimension.Intent.AnnotationId) =
                    New ProjectionAnnotationInteractionOwner(dimension.Intent.ViewId, dimension.Intent.View)
            Next
            For Each leader In annotationResolution.Leaders
                annotationOwners("user:" & leader.Intent.AnnotationId) =
                    New ProjectionAnnotationInteractionOwner(leader.Intent.ViewId, leader.Intent.View)
            Next
            For Each levelMark In annotationResolution.LevelMarks
                annotationOwners("user:" & levelMark.Intent.AnnotationId) =
                    New ProjectionAnnotationInteractionOwner(levelMark.Intent.ViewId, levelMark.Intent.View)
            Next

            ' Called before any union, so the unions below grow from the view bounds.
            document.ResetViewInteractionBoundsFromViewBounds()
            For Each caption In document.TextPaths
                Dim owner As ProjectionAnnotationInteractionOwner = Nothing
                ' An explicit caption-to-owner mapping wins. Otherwise the owner is inferred from
                ' the glyph's DimensionId, or from its text when it has no DimensionId.
                If captionOwners IsNot Nothing AndAlso captionOwners.TryGetValue(caption, owner) Then
                    IncludeInteractionBounds(document, owner.ViewId, owner.View, caption.Bounds)
                ElseIf TryInteractionOwner(caption.DimensionId,
                                           caption.Text,
                                           annotationOwners,
                                           sectionCutOwners,
                                           owner) Then
                    IncludeInteractionBounds(document, owner.ViewId, owner.View, caption.Bounds)
                End If
            Next

            For Each line In document.Lines
                Dim owner As ProjectionAnnotationInteractionOwner = Nothing
                If TryInteractionOwner(line.DimensionId, Nothing, annotationOwners, sectionCutOwners, owner) Then
                    ' Half the stroke width, with a floor of 0.1, so that a perfectly horizontal
                    ' or vertical line still yields a rectangle with area. For example, a
                    ' thickness of 0.35 pads by 0.175, while a thickness of 0.1 pads by 0.1 rather
                    ' than 0.05.
                    Dim padding = CSng(Math.Max(line.Thickness * 0.5, 0.1))
                    Dim bounds = RectangleF.FromLTRB(
                        CSng(Math.Min(line.A.X, line.B.X)) - padding,
                        CSng(Math.Min(line.A.Y, line.B.Y)) - padding,
                        CSng(Math.Max(line.A.X, line.B.X)) + padding,
                        CSng(Math.Max(line.A.Y, line.B.Y)) + padding)
                    IncludeInteractionBounds(document, owner.ViewId, owner.View, bounds)
                End If
            Next

            For Each polygon In document.Polygons
                Dim owner As ProjectionAnnotationInteractionOwner = Nothing
                If TryInteractionOwner(polygon.DimensionId, Nothing, annotationOwners, sectionCutOwners, owner) Then
                    ' Polygon bounds are the unpadded min/max of its points. Points must be
                    ' non-empty here, because LINQ Min and Max throw on an empty sequence.
                    Dim bounds = RectangleF.FromLTRB(
                        CSng(polygon.Points.Min(Function(point) point.X)),
                        CSng(polygon.Points.Min(Function(point) point.Y)),
                        CSng(polygon.Points.Max(Function(point) point.X)),
                        CSng(polygon.Points.Max(Function(point) point.Y)))
                    IncludeInteractionBounds(document, owner.ViewId, owner.View, bounds)
                End If
            Next

            For Each curve In document.Curves
                If curve Is Nothing Then
                    Continue For
                End If

                Dim owner As ProjectionAnnotationInteractionOwner = Nothing
                If TryInteractionOwner(curve.DimensionId, Nothing, annotationOwners, sectionCutOwners, owner) Then
                    IncludeInteractionBounds(document, owner.ViewId, owner.View, curve.Bounds)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Resolves the view an annotation element belongs to. Lookup order is section-cut owners,
        ''' then the user annotation table, then fixed id prefixes for automatic section and gabarit
        ''' dimensions, and finally caption text. The text fallback is used only when dimensionId is
        ''' null or empty. It returns False, with owner left as Nothing, when nothing matches.
        ''' </summary>
        Private Shared Function TryInteractionOwner(dimensionId As String,
                                                    text As String,
                                                    annotationOwners As IReadOnlyDictionary(Of String, ProjectionAnnotationInteractionOwner),
                                                    sectionCutOwners As IReadOnlyDictionary(Of String, ProjectionAnnotationInteractionOwner),
                                                    ByRef owner As ProjectionAnnotationInteractionOwner) As Boolean
            owner = Nothing
            If Not String.IsNullOrEmpty(dimensionId) Then
                Dim candidate As ProjectionAnnotationInteractionOwner = Nothing
                If sectionCutOwners IsNot Nothing AndAlso sectionCutOwners.TryGetValue(dimensionId, candidate) Then
                    owner = candidate
                ElseIf annotationOwners IsNot Nothing AndAlso annotationOwners.TryGetValue(dimensionId, candidate) Then
                    owner = candidate
                ElseIf dimensionId.StartsWith("section-top-", StringComparison.Ordinal) OrElse
                       dimensionId.StartsWith("gabarit-plan-", StringComparison.Ordinal) OrElse
                       dimensionId.StartsWith("gabarit-part-top-", StringComparison.Ordinal) OrElse
                       String.Equals(dimensionId, "gabarit-part-y", StringComparison.Ordinal) Then
                    owner = New ProjectionAnnotationInteractionOwner(
                        SheetViewIdentity.CanonicalId(ProjectionKind.Top), ProjectionKind.Top)
                ElseIf dimensionId.StartsWith("section-front-", StringComparison.Ordinal) OrElse
                       String.Equals(dimensionId, "gabarit-part-x", StringComparison.Ordinal) OrElse
                       String.Equals(dimensionId, "gabarit-part-z", StringComparison.Ordinal) Then
                    owner = New ProjectionAnnotationInteractionOwner(
                        SheetViewIdentity.CanonicalId(ProjectionKind.Front), ProjectionKind.Front)
                ElseIf dimensionId.StartsWith("section-left-", StringComparison.Ordinal) Then
                    owner = New ProjectionAnnotationInteractionOwner(
                        SheetViewIdentity.CanonicalId(ProjectionKind.Left), ProjectionKind.Left)
                End If
            ElseIf Not String.IsNullOrEmpty(text) Then
                ' These prefixes match the plain captions ViewCaption produces for the front, top
                ' and left views, plus the "План" plan caption. StartsWith still matches when a
                ' scale suffix is appended. Section captions are not matched by text.
                If text.StartsWith("Главный вид", StringComparison.Ordinal) Then
                    owner = New ProjectionAnnotationInteractionOwner(
                        SheetViewIdentity.CanonicalId(ProjectionKind.Front), ProjectionKind.Front)
                ElseIf text.StartsWith("Вид сверху", StringComparison.Ordinal) OrElse
                       text.StartsWith("План", StringComparison.Ordinal) Then
                    owner = New ProjectionAnnotationInteractionOwner(
                        SheetViewIdentity.CanonicalId(ProjectionKind.Top), ProjectionKind.Top)
                ElseIf text.StartsWith("Вид слева", StringComparison.Ordinal) Then
                    owner = New ProjectionAnnotationInteractionOwner(
                        SheetViewIdentity.CanonicalId(ProjectionKind.Left), ProjectionKind.Left)
                End If
            End If

            Return owner IsNot Nothing
        End Function

        Private Shared Sub IncludeInteractionBounds(document As SheetDocument,
                                                    viewId As String,
                                                    view As ProjectionKind,
                                                    bounds As RectangleF)
            document.UnionViewInteractionBounds(viewId, view, bounds)
        End Sub

        ''' <summary>
        ''' Builds a view caption: a section designation repeated around a hyphen for section views
        ''' (with the beam row appended in BeamRowSectionOnly mode), or the fixed front/top/left
        ''' title otherwise, followed by an optional scale suffix.
        ''' </summary>
        Private Shared Function ViewCaption(view As ProjectionViewSettings, scaleDenominator As Double?) As String
            Dim caption As String
            If view.SectionMode = ProjectionSectionMode.BeamRowSectionOnly Then
                ' BeamRowNumber must have a value in this mode, because Nullable.Value throws when
                ' it is empty.
                caption = "Сечение " & view.SectionDesignation & "-" & view.SectionDesignation & " · ряд " &
                          view.BeamRowNumber.Value.ToString(Globalization.CultureInfo.InvariantCulture)
            ElseIf view.SectionMode <> ProjectionSectionMode.None Then
                caption = "Сечение " & view.SectionDesignation & "-" & view.SectionDesignation
            Else
                Select Case view.View
                    Case ProjectionKind.Front
                        caption = "Главный вид"
                    Case ProjectionKind.Top
                        caption = "Вид сверху"
                    Case ProjectionKind.Left
                        caption = "Вид слева"
                    Case Else
                        ' Any projection kind other than front, top or left is rejected, but only
                        ' for non-section views.
                        Throw New ArgumentOutOfRangeException(NameOf(view))
                End Select
            End If

            If scaleDenominator.HasValue Then
                ' The scale is appended after a middle dot in the form "М 1:" plus ScaleLabel of
                ' the denominator. A caption with no denominator has no suffix.
                caption &= " · М 1:" & ScaleLabel(scaleDenominator.Value)
            End If

            Return caption
        End Function

        ''' <summary>
        ''' Emits a caption horizontally centred on the view bounds, at the Y that CalculateCaptionY
        ''' chooses, using the note text height.
        ''' </summary>
        Private Sub AddCaption(document As SheetDocument,
                               text As String,
                               bounds As RectangleF,
                               clearDimensionGlyphs As Boolean,
                               Optional minimumContentBottom As Double? = Nothing)
            Dim captionY = CalculateCaptionY(document, text, bounds, clearDimensionGlyphs, minimumContentBottom, Nothing)
            paperRenderer.AddText(document, text, bounds.Left + bounds.Width * 0.5, captionY, document.Style.NoteTextHeightMm, "center", 0.0,
                                 Nothing, True, Nothing, False)
        End Sub

        ''' <summary>
        ''' Chooses a caption baseline below the view content and, when asked, steps it down until
        ''' the caption's rendered box clears every dimension glyph. For example, with bounds.Bottom
        ''' = 100, minimumContentBottom = 110 and TextGapMm = 1.5, the start is 113. If the caption
        ''' box top is 112 and it overlaps a dimension box whose inflated bottom is 120, the next Y
        ''' is 113 + 120 − 112 = 121.
        ''' </summary>
        Private Function CalculateCaptionY(document As SheetDocument,
                                           text As String,
                                           bounds As RectangleF,
                                           clearDimensionGlyphs As Boolean,
                                           minimumContentBottom As Double?,
                                           additionalDimensionBounds As RectangleF?) As Double
            Dim centerX = bounds.Left + bounds.Width * 0.5
            Dim contentBottom As Double = bounds.Bottom
            If minimumContentBottom.HasValue Then
                contentBottom = Math.Max(contentBottom, minimumContentBottom.Value)
            End If

            ' The start sits two text gaps below whichever is lower: the view bounds or the
            ' caller's minimum content bottom.
            Dim captionY = contentBottom + document.Style.TextGapMm * 2.0
            If clearDimensionGlyphs Then
                ' Obstacles are only text glyphs that carry a DimensionId, plus an optional extra
                ' rectangle from the caller. Lines and other non-dimension text are not
                ' considered.
                Dim dimensionBounds = New List(Of RectangleF)(
                    document.TextPaths.Where(Function(glyph) Not String.IsNullOrEmpty(glyph.DimensionId)).
                        Select(Function(glyph) glyph.Bounds))
                If additionalDimensionBounds.HasValue Then
                    dimensionBounds.Add(additionalDimensionBounds.Value)
                End If

                ' Each pass that moves the caption puts it below at least one obstacle's inflated
                ' box, so Count + 1 passes bound the search. The loop ends early once a pass finds
                ' no overlap.
                For iteration = 0 To dimensionBounds.Count
                    Dim captionBounds As RectangleF
                    ' The caption is measured by building its real text path at the candidate Y,
                    ' so the box reflects the actual font and alignment.
                    Using path = paperRenderer.CreateTextPath(text,
                                                             centerX,
                                                             captionY,
                                                             document.Style.NoteTextHeightMm,
                                                             "center",
                                                             0.0,
                                                             document.Style.FontKey)
                        captionBounds = path.GetBounds()
                    End Using

                    Dim nextCaptionY = captionY
                    For Each dimensionBound In dimensionBounds
                        Dim inflated = dimensionBound
                        inflated.Inflate(CSng(document.Style.TextGapMm), CSng(document.Style.TextGapMm))
                        If captionBounds.IntersectsWith(inflated) Then
                            ' The shift that moves the caption's top exactly to the inflated
                            ' obstacle's bottom. Taking the maximum over all overlaps clears the
                            ' deepest obstacle in one step.
                            nextCaptionY = Math.Max(nextCaptionY, captionY + inflated.Bottom - captionBounds.Top)
                        End If
                    Next

                    If nextCaptionY <= captionY Then
                        Exit For
                    End If

                    captionY = nextCaptionY
                Next
            End If

            Return captionY
        End Function

        ''' <summary>
        ''' Same stepping search as CalculateCaptionY, used for extra-view captions. It always
        ''' clears obstacles, starts two gaps below bounds.Bottom with no minimum, and treats
        ''' captions already emitted as obstacles alongside dimension glyphs, so successive captions
        ''' do not stack on each other.
        ''' </summary>
        Private Function CalculateExtraViewCaptionY(document As SheetDocument,
                                                    text As String,
                                                    bounds As RectangleF,
                                                    emittedCaptionBounds As IEnumerable(Of RectangleF)) As Double
            Dim centerX = bounds.Left + bounds.Width * 0.5
            Dim captionY = bounds.Bottom + document.Style.TextGapMm * 2.0
            Dim obstacleBounds = New List(Of RectangleF)(
                document.TextPaths.Where(Function(glyph) Not String.IsNullOrEmpty(glyph.DimensionId)).
                    Select(Function(glyph) glyph.Bounds))
            obstacleBounds.AddRange(emittedCaptionBounds)

            For iteration = 0 To obstacleBounds.Count
                Dim captionBounds As RectangleF
                Using path = paperRenderer.CreateTextPath(text,
                                                         centerX,
                                                         captionY,
                                                         document.Style.NoteTextHeightMm,
                                                         "center",
                                                         0.0,
                                                         document.Style.FontKey)
                    captionBounds = path.GetBounds()
                End Using

                Dim nextCaptionY = captionY
                For Each obstacle In obstacleBounds
                    Dim inflated = obstacle
                    inflated.Inflate(CSng(document.Style.TextGapMm), CSng(document.Style.TextGapMm))
                    If captionBounds.IntersectsWith(inflated) Then
                        nextCaptionY = Math.Max(nextCaptionY, captionY + inflated.Bottom - captionBounds.Top)
                    End If
                Next

                If nextCaptionY <= captionY Then
                    Exit For
                End If

                captionY = nextCaptionY
            Next

            Return captionY
        End Function
#End Region

#Region "Projection layout"

        ''' <summary>
        ''' Computes paper origins and per-view layout for all views. The order matters: base
        ''' origins are set first, then paper offsets, then front linking, then SetViewLayout. Extra
        ''' views can only be placed after the first three views' layout exists, and
        ''' CombinedScreenBounds is computed last.
        ''' </summary>
        Private Function CreateLayout(settings As ProjectionDrawingSettings,
                                      bounds As LocalBounds,
                                      viewGeometry As ProjectionViewGeometryCatalog,
                                      showAutomaticDimensions As Boolean,
                                      renderSpec As SheetRenderSpec) As ProjectionLayout
            Dim layout As New ProjectionLayout()
            ' 1000 divided by the effective view scale converts model extents to paper. For
            ' example, a scale of 50 gives a factor of 20.
            Dim frontScale = 1000.0 / EffectiveViewScale(settings, ProjectionKind.Front)
            Dim topScale = 1000.0 / EffectiveViewScale(settings, ProjectionKind.Top)
            Dim leftScale = 1000.0 / EffectiveViewScale(settings, ProjectionKind.Left)
            ' The gap between views has a floor of 24. For example, an offset of 10, a text height
            ' of 3.5 and a gap of 1.5 give 16.5, so 24 is used.
            Dim spacing = Math.Max(24.0, settings.Style.HorizontalDimensionOffsetMm + settings.Style.DimensionTextHeightMm + settings.Style.TextGapMm * 2.0)

            If settings.Kind = ProjectionDrawingKind.BridgePlan Then
                ' A bridge plan sets only the top origin here. Front and left keep whatever
                ' default the ProjectionLayout has before offsets are applied.
                layout.TopOrigin = settings.Origin
            ElseIf UsesPlanAndSectionsLayout(settings) Then
                SetPlanAndSectionsOrigins(layout, settings, bounds, viewGeometry, showAutomaticDimensions, renderSpec)
            Else
                layout.FrontOrigin = settings.Origin
                ' The top view's origin is placed one spacing beyond the Y reached by the front
                ' view's MinimumZ, further shifted by the plan's MaximumY extent at the top scale.
                Dim planBoardOriginY = settings.Origin.Y - bounds.MinimumZ * frontScale
                layout.TopOrigin = New PaperPoint2(settings.Origin.X, planBoardOriginY + spacing + bounds.MaximumY * topScale)
                ' The left view goes to the right of the front view's MaximumX edge plus spacing,
                ' shifted by MaximumY at the left scale.
                Dim leftBoardOriginX = settings.Origin.X + bounds.MaximumX * frontScale
                layout.LeftOrigin = New PaperPoint2(leftBoardOriginX + spacing + bounds.MaximumY * leftScale, settings.Origin.Y)
            End If

            layout.FrontOrigin = ApplyViewOffset(layout.FrontOrigin, settings.ViewSettings(ProjectionKind.Front).PaperOffset)
            layout.TopOrigin = ApplyViewOffset(layout.TopOrigin, settings.ViewSettings(ProjectionKind.Top).PaperOffset)
            layout.LeftOrigin = ApplyViewOffset(layout.LeftOrigin, settings.ViewSettings(ProjectionKind.Left).PaperOffset)
            ' Linking is applied after the paper offset, so a linked view's offset along the
            ' shared axis has no effect: top shares the front's X, and left shares the front's Y.
            If settings.ViewSettings(ProjectionKind.Top).LinkedToFront Then
                layout.TopOrigin = New PaperPoint2(layout.FrontOrigin.X, layout.TopOrigin.Y)
            End If
            If settings.ViewSettings(ProjectionKind.Left).LinkedToFront Then
                layout.LeftOrigin = New PaperPoint2(layout.LeftOrigin.X, layout.FrontOrigin.Y)
            End If

            SetViewLayout(layout, bounds, viewGeometry(ProjectionKind.Front), layout.FrontOrigin, EffectiveViewScale(settings, ProjectionKind.Front))
            SetViewLayout(layout, bounds, viewGeometry(ProjectionKind.Top), layout.TopOrigin, EffectiveViewScale(settings, ProjectionKind.Top))
            SetViewLayout(layout, bounds, viewGeometry(ProjectionKind.Left), layout.LeftOrigin, EffectiveViewScale(settings, ProjectionKind.Left))

            ' Views beyond the first three are taken to be extra views. Skip(3) relies on the
            ' front, top and left views occupying the first three positions.
            If settings.Views.Count > 3 Then
                ' The cursor for extra views starts right of the front view plus spacing, and also
                ' right of the left view when the left view is enabled.
                Dim currentExtraLeftBounds = settings.Origin.X + bounds.MaximumX * frontScale + spacing
                If settings.ViewSettings(ProjectionKind.Left).Enabled Then
                    currentExtraLeftBounds += (bounds.MaximumY - bounds.MinimumY) * leftScale + spacing
                End If

                ' Non-section extra views are placed in a row. Each takes a slot one
                ' MaximumY−MinimumY width at its own scale, followed by spacing.
                For Each view In settings.Views.Skip(3).Where(Function(item) item.SectionMode = ProjectionSectionMode.None)
                    If Not view.Enabled Then
                        Continue For
                    End If

                    Dim viewScale = 1000.0 / EffectiveViewScale(settings, view)
                    Dim viewOrigin = ApplyViewOffset(
                        New PaperPoint2(currentExtraLeftBounds + bounds.MaximumY * viewScale, settings.Origin.Y),
                        view.PaperOffset)
                    If view.LinkedToFront Then
                        viewOrigin = New PaperPoint2(viewOrigin.X, layout.FrontOrigin.Y)
                    End If
                    layout.SetViewOrigin(view.ViewId, view.View, viewOrigin)
                    SetViewLayout(layout, bounds, viewGeometry(view.ViewId), viewOrigin, EffectiveViewScale(settings, view))
                    currentExtraLeftBounds += (bounds.MaximumY - bounds.MinimumY) * viewScale + spacing
                Next

                If settings.Views.Any(Function(item) item.Enabled AndAlso item.SectionMode <> ProjectionSectionMode.None) Then
                    ' Section extra views go right of the rightmost decorated extent of the three
                    ' main views and the plain extra views. Subtracting spacing removes the
                    ' trailing gap left by the loop above.
                    Dim currentExtraBounds = currentExtraLeftBounds - spacing
                    For Each view In settings.Views.Where(Function(item) item.Enabled AndAlso
                                                             (String.Equals(item.ViewId, "front", StringComparison.Ordinal) OrElse
                                                              String.Equals(item.ViewId, "top", StringComparison.Ordinal) OrElse
                                                              String.Equals(item.ViewId, "left", StringComparison.Ordinal) OrElse
                                                              item.SectionMode = ProjectionSectionMode.None))
                        Dim measuredBounds = MeasureDecoratedViewBounds(settings, bounds, viewGeometry, view, showAutomaticDimensions, renderSpec)
                        ' Measured decorated bounds are relative to the origin, so adding the
                        ' origin X gives the absolute right edge, dimensions included.
                        currentExtraBounds = Math.Max(currentExtraBounds, layout.ViewOrigin(view.ViewId, view.View).X + measuredBounds.Right)
                    Next

                    For Each view In settings.Views.Skip(3).Where(Function(item) item.Enabled AndAlso item.SectionMode <> ProjectionSectionMode.None)
                        Dim viewBounds = MeasureDecoratedViewBounds(settings, bounds, viewGeometry, view, showAutomaticDimensions, renderSpec)
                        ' Subtracting viewBounds.Left makes the section's decorated left edge land
                        ' exactly one spacing to the right. For example, with a cursor of 300,
                        ' spacing of 24 and a Left of −15, the origin X is 339 and the left edge
                        ' falls at 324.
                        Dim viewOrigin = ApplyViewOffset(
                            New PaperPoint2(currentExtraBounds + spacing - viewBounds.Left, settings.Origin.Y),
                            view.PaperOffset)
                        If view.LinkedToFront Then
                            viewOrigin = New PaperPoint2(viewOrigin.X, layout.FrontOrigin.Y)
                        End If
                        layout.SetViewOrigin(view.ViewId, view.View, viewOrigin)
                        SetViewLayout(layout, bounds, viewGeometry(view.ViewId), viewOrigin, EffectiveViewScale(settings, view))
                        ' The cursor advances to this section's absolute decorated right edge, so
                        ' the next section starts after it.
                        currentExtraBounds = viewOrigin.X + viewBounds.Right
                    Next
                End If
            End If
            layout.CombinedScreenBounds = CombinedScreenBounds(settings, layout)
            Return layout
        End Function

        ''' <summary>
        ''' The plan-and-sections arrangement applies only to element drawings whose front view is a
        ''' section, whose top view is a plain plan, and whose left view is section-only.
        ''' </summary>
        Private Shared Function UsesPlanAndSectionsLayout(settings As ProjectionDrawingSettings) As Boolean
            Return settings.Kind = ProjectionDrawingKind.ElementOrthographic AndAlso
                   IsSectionView(settings.ViewSettings(ProjectionKind.Front)) AndAlso
                   settings.ViewSettings(ProjectionKind.Top).SectionMode = ProjectionSectionMode.None AndAlso
                   settings.ViewSettings(ProjectionKind.Left).SectionMode = ProjectionSectionMode.SectionOnly
        End Function

        ''' <summary>
        ''' Lays out the front section, plan and left section using their measured decorated bounds
        ''' rather than raw model extents, so that dimension text is included in the spacing.
        ''' </summary>
        Private Sub SetPlanAndSectionsOrigins(layout As ProjectionLayout,
                                              settings As ProjectionDrawingSettings,
                                              bounds As LocalBounds,
                                              viewGeometry As ProjectionViewGeometryCatalog,
                                              showAutomaticDimensions As Boolean,
                                              renderSpec As SheetRenderSpec)
            ' The clearance between views is at least 4, and grows to two text gaps when that is
            ' larger.
            Dim dimensionClearance = Math.Max(4.0, settings.Style.TextGapMm * 2.0)
            Dim frontBounds = MeasureDecoratedViewBounds(settings, bounds, viewGeometry, settings.ViewSettings(ProjectionKind.Front), showAutomaticDimensions, renderSpec)
            Dim planBounds = MeasureDecoratedViewBounds(settings, bounds, viewGeometry, settings.ViewSettings(ProjectionKind.Top), showAutomaticDimensions, renderSpec)
            Dim leftBounds = MeasureDecoratedViewBounds(settings, bounds, viewGeometry, settings.ViewSettings(ProjectionKind.Left), showAutomaticDimensions, renderSpec)

            layout.FrontOrigin = settings.Origin
            ' The plan origin Y is offset from the front origin by the plan's decorated top minus
            ' the front's decorated bottom, less the clearance. For example, with an origin Y of
            ' 0, a plan Top of −40, a front Bottom of 30 and a clearance of 4, the result is −74.
            layout.TopOrigin = New PaperPoint2(settings.Origin.X, settings.Origin.Y + planBounds.Top - frontBounds.Bottom - dimensionClearance)

            ' Builds the union box of the front and plan decorated bounds in sheet terms. Origin X
            ' is added and origin Y is subtracted, matching the sign convention of these measured
            ' bounds.
            Dim architecturalLeft = Math.Min(frontBounds.Left + layout.FrontOrigin.X, planBounds.Left + layout.TopOrigin.X)
            Dim architecturalRight = Math.Max(frontBounds.Right + layout.FrontOrigin.X, planBounds.Right + layout.TopOrigin.X)
            Dim architecturalTop = Math.Min(frontBounds.Top - layout.FrontOrigin.Y, planBounds.Top - layout.TopOrigin.Y)
            Dim architecturalBottom = Math.Max(frontBounds.Bottom - layout.FrontOrigin.Y, planBounds.Bottom - layout.TopOrigin.Y)
            ' The width that placing the left section beside the front and plan would need.
            Dim sideProbeWidth = architecturalRight - architecturalLeft + dimensionClearance + leftBounds.Width

            ' The left section goes beside the others when it is linked to the front or fits
            ' within the active frame width less 10. Beside placement centres it vertically on the
            ' union box. Otherwise it is centred horizontally on the union and placed one
            ' clearance past its edge.
            If settings.ViewSettings(ProjectionKind.Left).LinkedToFront OrElse
               sideProbeWidth <= activeFrameBounds.Width - 10.0 Then
                layout.LeftOrigin = New PaperPoint2(
                    architecturalRight + dimensionClearance - leftBounds.Left,
                    (leftBounds.Top + leftBounds.Bottom - architecturalTop - architecturalBottom) * 0.5)
            Else
                layout.LeftOrigin = New PaperPoint2(
                    (architecturalLeft + architecturalRight - leftBounds.Left - leftBounds.Right) * 0.5,
                    leftBounds.Bottom - architecturalTop + dimensionClearance)
            End If
        End Sub
#End Region
    End Class
End Namespace
