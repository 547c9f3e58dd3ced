' Places plan captions and builds the overall and section dimensions for a projection sheet,
' appending text paths, lines and related items to the shared SheetDocument. Plan text first goes
' through a preferred automatic search; if that result is not clean, an alternate position is
' measured against the top view and searched again against the heading and footer obstacles. Each
' accepted caption is also added to the caller's occupied list, so later placements see it.
' Section dimensions run view by view: each view is made current in a renderer field, and
' afterwards every item it appended is mapped to an interaction owner keyed by dimension id.
Imports System.Drawing.Drawing2D
Imports System.Globalization
Imports System.Runtime.CompilerServices
Imports Topomatic.Sfc
Imports Topomatic.Alg.Road.AxisAnalysis
Imports Topomatic.DoubleNumerics

Namespace DrawingCore
Partial Public NotInheritable Class ProjectionSheetRenderer
        Implements IDisposable

        ''' <summary>
        ''' Chooses a Y for centred plan text, adds the glyph path to the document and to the
        ''' occupied list, and returns it. captionPlacementFailed is only ever set to True here and
        ''' never cleared, so the caller must reset it between runs.
        ''' </summary>
        Private Function AddNonOverlappingPlanText(
                                                document As SheetDocument,
                                                textValue As String,
                                                x As Double,
                                                baseY As Double,
                                                capHeight As Double,
                                                dimensionId As String,
                                                occupied As List(Of RectangleF),
                                                settings As ProjectionDrawingSettings,
                                                captionContext As PlanCaptionPlacementContext,
                                                constrainCaptionPlacement As Boolean,
                                                ByRef captionPlacementFailed As Boolean) As SheetGlyphPath
            ' The preferred search starts at baseY with factor 1.0, has no extra obstacles or
            ' target bottom, and is limited by the top view bounds.
            Dim preferred = SearchAutomaticPlanTextY(
                                                    document,
                                                    textValue,
                                                    x,
                                                    baseY,
                                                    capHeight,
                                                    1.0,
                                                    occupied,
                                                    constrainCaptionPlacement,
                                                    False,
                                                    Nothing,
                                                    Nothing,
                                                    settings,
                                                    True,
                                                    captionContext.TopViewBounds)
            ' A clean preferred result is used as is, and the alternate path below is skipped.
            Dim best = preferred
            If Not preferred.Clean Then
                Dim measuredBounds As RectangleF
                ' This path exists only to measure the text's bounds at baseY; it is disposed
                ' straight after.
                Using measuredPath = paperRenderer.CreateTextPath(
                                                                 textValue,
                                                                 x,
                                                                 baseY,
                                                                 capHeight,
                                                                 "center",
                                                                 0,
                                                                 document.Style.FontKey)
                    measuredBounds = measuredPath.GetBounds()
                End Using
                ' The alternate target is a bottom edge one TextGapMm short of the top view's Top
                ' edge.
                Dim alternateTarget = captionContext.TopViewBounds.Top - document.Style.TextGapMm
                ' Shifts the baseline by the gap between the measured bottom and the target. For
                ' example, baseY 120, measured bottom 121.5 and target 80 give 78.5.
                Dim alternateY = baseY + alternateTarget - measuredBounds.Bottom
                ' Measuring again at the shifted Y corrects the small drift left by the linear
                ' shift, so the text bottom does not pass the target.
                alternateY = NormalizePlanTextBottom(
                                                    document,
                                                    textValue,
                                                    x,
                                                    alternateY,
                                                    capHeight,
                                                    alternateTarget)
                ' The alternate search uses factor -1.0, the flag True, the footer and heading
                ' bounds as obstacles, and the target bottom, with no view bounds limit.
                Dim alternate = SearchAutomaticPlanTextY(
                                                        document,
                                                        textValue,
                                                        x,
                                                        alternateY,
                                                        capHeight,
                                                        -1.0,
                                                        occupied,
                                                        constrainCaptionPlacement,
                                                        True,
                                                        AlternatePlanCaptionTextObstacles(document, settings, captionContext),
                                                        alternateTarget,
                                                        Nothing,
                                                        False,
                                                        Nothing)
                If alternate.Clean Then
                    best = alternate
                Else
                    ' When neither result is clean, the alternate wins only if it has a visible
                    ' candidate and either the preferred has none or the alternate scores lower.
                    ' The failure flag is raised whichever of the two is kept.
                    If alternate.HasVisibleCandidate AndAlso
                       (Not preferred.HasVisibleCandidate OrElse alternate.Score < preferred.Score) Then
                        best = alternate
                    End If
                    captionPlacementFailed = True
                End If
            End If
            ' The final text path is built at the chosen Y. Unlike the measurement paths, it is
            ' not disposed here because it is handed to the SheetGlyphPath.
            Dim y = best.Y
            Dim textPath = paperRenderer.CreateTextPath(
                                                       textValue,
                                                       x,
                                                       y,
                                                       capHeight,
                                                       "center",
                                                       0,
                                                       document.Style.FontKey)
            Dim glyphPath As New SheetGlyphPath(textValue, textPath, dimensionId, True, RectangleF.Empty)
            document.TextPaths.Add(glyphPath)
            ' Recording the bounds makes later text searches that share this list treat this
            ' caption as an obstacle.
            occupied.Add(glyphPath.Bounds)
            Return glyphPath
        End Function

        ''' <summary>
        ''' Moves candidateY until the measured text bottom is no greater than maximumBottom, then
        ''' returns the adjusted Y as a Single. There are at most four measurements and three
        ''' corrections. If the bottom still exceeds the limit after that, or Y cannot be lowered
        ''' further, the last Y is returned unchanged.
        ''' </summary>
        Private Function NormalizePlanTextBottom(
                                             document As SheetDocument,
                                             textValue As String,
                                             x As Double,
                                             candidateY As Double,
                                             capHeight As Double,
                                             maximumBottom As Double) As Double
            Dim currentY = CSng(candidateY)
            ' Flooring the limit to a Single keeps the correction from landing on a value that
            ' rounds back past maximumBottom.
            Dim limitBottom = FloorFiniteSingle(maximumBottom)
            For iteration = 0 To 3
                Dim measuredBottom As Single
                Using textPath = paperRenderer.CreateTextPath(
                                                             textValue,
                                                             x,
                                                             currentY,
                                                             capHeight,
                                                             "center",
                                                             0,
                                                             document.Style.FontKey)
                    measuredBottom = textPath.GetBounds().Bottom
                End Using
                ' The check compares against the double maximumBottom, not the floored limit, so a
                ' bottom exactly on the limit is accepted.
                If measuredBottom <= maximumBottom Then
                    Return currentY
                End If
                ' The fourth measurement only checks; no further correction is made.
                If iteration = 3 Then Exit For
                ' Subtracts the overshoot from Y. For example, Y 100, measured bottom 52.3 and
                ' limit 50 give about 97.7, floored to a Single.
                Dim correctedY = FloorFiniteSingle(currentY - (CDbl(measuredBottom) - CDbl(limitBottom)))
                ' When the overshoot is below Single precision, flooring can leave Y unchanged, so
                ' Y is forced one representable step lower.
                If correctedY >= currentY Then correctedY = PreviousFiniteSingle(currentY)
                ' A Y that still does not decrease, as at Single.MinValue, would loop without
                ' progress, so the loop ends.
                If correctedY >= currentY Then Exit For
                currentY = correctedY
            Next
            Return currentY
        End Function

        ''' <summary>
        ''' Returns the largest Single that is not greater than value. NaN, infinities and values
        ''' outside the Single range throw InvalidOperationException.
        ''' </summary>
        Private Shared Function FloorFiniteSingle(value As Double) As Single
            If Double.IsNaN(value) OrElse
               Double.IsInfinity(value) OrElse
               value < Single.MinValue OrElse
               value > Single.MaxValue Then
                Throw New InvalidOperationException(
                    "Координата подписи не представима числом Single.")
            End If
            ' CSng rounds to the nearest Single, which can be above the input. For example, the
            ' Single nearest to 0.1 is slightly greater than the double 0.1.
            Dim result = CSng(value)
            ' When rounding went up, stepping down once gives the floor, because the nearest
            ' Single and the next lower one bracket the input.
            If result > value Then result = PreviousFiniteSingle(result)
            Return result
        End Function

        ''' <summary>
        ''' Returns the next representable Single below value by stepping its IEEE bit pattern.
        ''' Non-finite input throws.
        ''' </summary>
        Private Shared Function PreviousFiniteSingle(value As Single) As Single
            If Single.IsNaN(value) OrElse Single.IsInfinity(value) Then
                Throw New InvalidOperationException(
                    "Координата подписи должна быть конечной.")
            End If
            ' Nothing lies below MinValue, so it is returned unchanged. Callers detect this by
            ' seeing that the result did not decrease.
            If value = Single.MinValue Then Return value
            ' Zero needs its own fixed result: subtracting one from its all-zero bit pattern would
            ' not produce the adjacent negative value.
            If value = 0 Then Return BitConverter.ToSingle(BitConverter.GetBytes(-2147483647), 0)
            Dim bits = BitConverter.ToInt32(BitConverter.GetBytes(value), 0)
            ' For positive values a smaller bit pattern means a smaller magnitude. For negative
            ' values a larger pattern means a larger magnitude. Either way the result is lower.
            Return BitConverter.ToSingle(
                BitConverter.GetBytes(If(value > 0, bits - 1, bits + 1)),
                0)
        End Function

        ''' <summary>
        ''' Builds the obstacles for the alternate caption search: the footer bounds when present,
        ''' and the plan heading bounds computed without a candidate, so only captions already
        ''' placed push the heading down.
        ''' </summary>
        Private Function AlternatePlanCaptionTextObstacles(
                                                                document As SheetDocument,
                                                                settings As ProjectionDrawingSettings,
                                                                captionContext As PlanCaptionPlacementContext) _
                                                                As IEnumerable(Of RectangleF)
            Dim obstacles = New List(Of RectangleF)
            If captionContext.FooterBounds.HasValue Then
                obstacles.Add(captionContext.FooterBounds.Value)
            End If
            obstacles.Add(PlanHeadingBounds(document, settings, Nothing, captionContext.TopViewBounds))
            Return obstacles
        End Function

        ''' <summary>
        ''' Reports whether the plan heading would still be visible with the candidate placed. It
        ''' always succeeds when placement is unconstrained.
        ''' </summary>
        Private Function PlanHeadingFits(
                                    document As SheetDocument,
                                    settings As ProjectionDrawingSettings,
                                    candidateBounds As RectangleF,
                                    constrainCaptionPlacement As Boolean,
                                    headingViewBounds As RectangleF?) As Boolean
            If Not constrainCaptionPlacement Then Return True
            Return PlanCaptionIsVisible(
                                       document,
                                       PlanHeadingBounds(document, settings, candidateBounds, headingViewBounds),
                                       True)
        End Function

        ''' <summary>
        ''' Measures where the plan heading would land below the top view, after every post-view
        ''' caption and the optional candidate. Returns RectangleF.Empty when there is no override
        ''' and the document has no top view bounds.
        ''' </summary>
        Private Function PlanHeadingBounds(
                                      document As SheetDocument,
                                      settings As ProjectionDrawingSettings,
                                      candidateBounds As RectangleF?,
                                      viewBoundsOverride As RectangleF?) As RectangleF
            Dim topBounds As RectangleF
            If viewBoundsOverride.HasValue Then
                topBounds = viewBoundsOverride.Value
            ElseIf Not document.ViewBounds.TryGetValue(ProjectionKind.Top, topBounds) Then
                Return RectangleF.Empty
            End If
            ' Starts from the view's bottom and keeps the largest Bottom among the view, matching
            ' captions and the candidate. That largest value is passed to CalculateCaptionY.
            Dim bottomY = CDbl(topBounds.Bottom)
            ' Only captions whose ids carry the prefixes recognised by IsPostViewPlanCaptionId
            ' push the heading; other text paths are ignored.
            For Each pathPart In document.TextPaths
                If IsPostViewPlanCaptionId(pathPart.DimensionId) Then
                    bottomY = Math.Max(bottomY, CDbl(pathPart.Bounds.Bottom))
                End If
            Next
            If candidateBounds.HasValue Then
                bottomY = Math.Max(bottomY, CDbl(candidateBounds.Value.Bottom))
            End If
            Dim text = PlanCaptionText(document, settings)
            Dim y = CalculateCaptionY(
                                     document,
                                     text,
                                     topBounds,
                                     True,
                                     bottomY,
                                     candidateBounds)
            ' The heading is centred horizontally on the view at NoteTextHeightMm. The path is
            ' used only for measurement and is disposed when the Using block ends.
            Using headingPath = paperRenderer.CreateTextPath(
                                                            text,
                                                            topBounds.Left + topBounds.Width * 0.5,
                                                            y,
                                                            document.Style.NoteTextHeightMm,
                                                            "center",
                                                            0,
                                                            document.Style.FontKey)
                Return headingPath.GetBounds()
            End Using
        End Function

        ''' <summary>
        ''' True for non-empty ids starting with axis-length:, support-axis: or support-level:,
        ''' compared ordinally and case-sensitively. Null or empty ids give False.
        ''' </summary>
        Private Shared Function IsPostViewPlanCaptionId(dimensionId As String) As Boolean
            Return Not String.IsNullOrEmpty(dimensionId) AndAlso
                    (dimensionId.StartsWith("axis-length:", StringComparison.Ordinal) OrElse
                     dimensionId.StartsWith("support-axis:", StringComparison.Ordinal) OrElse
                     dimensionId.StartsWith("support-level:", StringComparison.Ordinal))
        End Function

        ''' <summary>
        ''' Maps each annotation group to its Russian display name.
        ''' </summary>
        Private Shared Function AnnotationGroupName(group As BridgePlanAnnotationGroup) As String
            Select Case group
                Case BridgePlanAnnotationGroup.BridgeAxis
                    Return "Ось моста"
                Case BridgePlanAnnotationGroup.SupportAxes
                    Return "Оси опор"
                Case BridgePlanAnnotationGroup.SpanChain
                    Return "Цепочка пролётов"
                Case BridgePlanAnnotationGroup.AxisLength
                    Return "Длина по оси"
                Case BridgePlanAnnotationGroup.SupportAxisElevations
                    Return "Отметки осей опор"
                ' Any group value without a case here falls back to the enum member's name.
                Case Else
                    Return group.ToString()
            End Select
        End Function

        ''' <summary>
        ''' Converts metres to a whole-millimetre string, rounding halves away from zero with
        ''' invariant culture. For example, 0.0625 gives "63" and -0.0625 gives "-63".
        ''' </summary>
        Private Shared Function MillimetresAway(valueMetres As Double) As String
            Return Math.Round(valueMetres * 1000.0, 0, MidpointRounding.AwayFromZero).ToString(
                "0",
                CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Formats a level in metres with three decimals and an explicit sign: 1.5 gives "+1.500",
        ''' -0.25 gives "-0.250", and zero gives "0.000".
        ''' </summary>
        Private Shared Function SignedLevel(valueMetres As Double) As String
            ' A negative zero compares equal to 0.0, so this assignment replaces it with positive
            ' zero before formatting.
            If valueMetres = 0.0 Then valueMetres = 0.0
            Return valueMetres.ToString("+0.000;-0.000;0.000", CultureInfo.InvariantCulture)
        End Function

        ''' <summary>
        ''' Adds the overall plan width and height dimensions, labelled with the extents of the top
        ''' view's model coordinates. Nothing is added unless the top view renders normally, the
        ''' layout has top bounds, and coordinate bounds can be taken.
        ''' </summary>
        Private Sub AddPlanDimensions(
                                     document As SheetDocument,
                                     settings As ProjectionDrawingSettings,
                                     bounds As LocalBounds,
                                     layout As ProjectionLayout,
                                     geometry As ProjectionViewGeometry)
            Dim minimumU As Double,
                maximumU As Double,
                minimumV As Double,
                maximumV As Double
            If ViewRendersNormal(settings, ProjectionKind.Top) AndAlso
               layout.TopHasBounds AndAlso
               TryViewCoordinateBounds(
                                      bounds,
                                      geometry,
                                      minimumU,
                                      maximumU,
                                      minimumV,
                                      maximumV) Then
                Dim paperBounds As RectangleF
                ' With a plan composition, the dimensioned box comes from the model extents
                ' projected at the top view's scale. Otherwise the layout's top paper bounds are
                ' used.
                If geometry.PlanComposition IsNot Nothing Then
                    paperBounds = ProjectionPaperBounds(
                                                       minimumU,
                                                       maximumU,
                                                       minimumV,
                                                       maximumV,
                                                       layout.TopOrigin,
                                                       EffectiveViewScale(settings, ProjectionKind.Top))
                Else
                    paperBounds = layout.TopPaperBounds
                End If
                ' The dimension line sits HorizontalDimensionOffsetMm beyond the smaller Top of
                ' the two boxes, so it clears both the dimensioned extent and the layout bounds.
                AddHorizontalDimension(
                                      document,
                                      paperBounds.Left,
                                      paperBounds.Right,
                                      paperBounds.Top,
                                      Math.Min(paperBounds.Top, layout.TopPaperBounds.Top) -
                                      settings.Style.HorizontalDimensionOffsetMm,
                                      Millimetres(maximumU - minimumU),
                                      "gabarit-plan-x")
                ' In the same way, the vertical dimension is offset from the larger Right edge of
                ' the two boxes.
                AddVerticalDimension(
                                    document,
                                    paperBounds.Top,
                                    paperBounds.Bottom,
                                    paperBounds.Right,
                                    Math.Max(paperBounds.Right, layout.TopPaperBounds.Right) +
                                    settings.Style.VerticalDimensionOffsetMm,
                                    Millimetres(maximumV - minimumV),
                                    "gabarit-plan-y")
            End If
        End Sub

        ''' <summary>
        ''' Adds overall part dimensions for the front and top views, then the section dimensions
        ''' for every configured view. Section owners are not collected on this path.
        ''' </summary>
        Private Sub AddPartDimensions(
                                     document As SheetDocument,
                                     settings As ProjectionDrawingSettings,
                                     bounds As LocalBounds,
                                     layout As ProjectionLayout,
                                     viewGeometry As ProjectionViewGeometryCatalog,
                                     Optional beamRowWitnessLines As IList(Of SheetLine) = Nothing)
            Dim minimumU As Double,
                maximumU As Double,
                minimumV As Double,
                maximumV As Double
            ' The front view gets its width above the view and its height to the left.
            If ViewRendersNormal(settings, ProjectionKind.Front) AndAlso
               layout.FrontHasBounds AndAlso
               TryViewCoordinateBounds(
                                      bounds,
                                      viewGeometry(ProjectionKind.Front),
                                      minimumU,
                                      maximumU,
                                      minimumV,
                                      maximumV) Then
                Dim paperBounds = layout.FrontPaperBounds
                AddHorizontalDimension(
                                      document,
                                      paperBounds.Left,
                                      paperBounds.Right,
                                      paperBounds.Top,
                                      paperBounds.Top - settings.Style.HorizontalDimensionOffsetMm,
                                      Millimetres(maximumU - minimumU),
                                      "gabarit-part-x")
                AddVerticalDimension(
                                    document,
                                    paperBounds.Top,
                                    paperBounds.Bottom,
                                    paperBounds.Left,
                                    paperBounds.Left - settings.Style.VerticalDimensionOffsetMm,
                                    Millimetres(maximumV - minimumV),
                                    "gabarit-part-z")
            End If
            Dim topMinU As Double,
                topMaxU As Double,
                topMinV As Double,
                topMaxV As Double
            ' The top view gets its depth to the right of the view.
            If ViewRendersNormal(settings, ProjectionKind.Top) AndAlso
               layout.TopHasBounds AndAlso
               TryViewCoordinateBounds(
                                      bounds,
                                      viewGeometry(ProjectionKind.Top),
                                      topMinU,
                                      topMaxU,
                                      topMinV,
                                      topMaxV) Then
                Dim paperBounds = layout.TopPaperBounds
                ' The top view's width is dimensioned only when the front view is not rendered
                ' normally, so the X extent appears once, either as gabarit-part-x or as
                ' gabarit-part-top-x.
                If Not ViewRendersNormal(settings, ProjectionKind.Front) Then
                    AddHorizontalDimension(
                                          document,
                                          paperBounds.Left,
                                          paperBounds.Right,
                                          paperBounds.Top,
                                          paperBounds.Top - settings.Style.HorizontalDimensionOffsetMm,
                                          Millimetres(topMaxU - topMinU),
                                          "gabarit-part-top-x")
                End If
                AddVerticalDimension(
                                    document,
                                    paperBounds.Top,
                                    paperBounds.Bottom,
                                    paperBounds.Right,
                                    paperBounds.Right + settings.Style.VerticalDimensionOffsetMm,
                                    Millimetres(topMaxV - topMinV),
                                    "gabarit-part-y")
            End If
            ' Section dimensions are added even when neither front nor top produced overall
            ' dimensions.
            AddPartSectionDimensions(document, settings, layout, viewGeometry, beamRowWitnessLines)
        End Sub

        ''' <summary>
        ''' Runs AddSectionDimensions once for each configured view, then links the items that call
        ''' appended to that view's interaction owner.
        ''' </summary>
        Private Sub AddPartSectionDimensions(
                                        document As SheetDocument,
                                        settings As ProjectionDrawingSettings,
                                        layout As ProjectionLayout,
                                        viewGeometry As ProjectionViewGeometryCatalog,
                                        Optional beamRowWitnessLines As IList(Of SheetLine) = Nothing,
                                        Optional sectionDimensionOwners As IDictionary(Of String, ProjectionAnnotationInteractionOwner) = Nothing)
            For Each view In settings.Views
                Dim geometry = viewGeometry(view.ViewId)
                ' The collection counts taken before the call mark where this view's items begin.
                Dim lineStart = document.Lines.Count
                Dim polygonStart = document.Polygons.Count
                Dim glyphStart = document.TextPaths.Count
                Dim curveStart = document.Curves.Count
                ' currentSectionDimensionView is shared renderer state read during
                ' AddSectionDimensions. The Finally block restores the earlier value even if the
                ' call throws, so nested or later calls see the right view.
                Dim previousView = currentSectionDimensionView
                currentSectionDimensionView = view
                Try
                    AddSectionDimensions(document, settings, layout, geometry, beamRowWitnessLines)
                Finally
                    currentSectionDimensionView = previousView
                End Try
                ' Registration runs after the Finally block, so it is skipped when
                ' AddSectionDimensions throws.
                RegisterSectionDimensionOwners(
                                              document,
                                              lineStart,
                                              polygonStart,
                                              glyphStart,
                                              curveStart,
                                              sectionDimensionOwners,
                                              view)
            Next
        End Sub

        ''' <summary>
        ''' Maps the dimension id of each line, polygon, text path and curve added since the
        ''' recorded starts to one owner built from the view. This relies on the collections only
        ''' being appended to during the view's pass.
        ''' </summary>
        Private Shared Sub RegisterSectionDimensionOwners(
                                                         document As SheetDocument,
                                                         lineStart As Integer,
                                                         polygonStart As Integer,
                                                         glyphStart As Integer,
                                                         curveStart As Integer,
                                                         owners As IDictionary(Of String, ProjectionAnnotationInteractionOwner),
                                                         view As ProjectionViewSettings)
            ' Without an owners dictionary, nothing is recorded and no owner object is created.
            If owners Is Nothing Then Return
            Dim owner = New ProjectionAnnotationInteractionOwner(view.ViewId, view.View)
            For index = lineStart To document.Lines.Count - 1
                RegisterSectionDimensionOwner(owners, document.Lines(index).DimensionId, owner)
            Next
            For index = polygonStart To document.Polygons.Count - 1
                RegisterSectionDimensionOwner(owners, document.Polygons(index).DimensionId, owner)
            Next
            For index = glyphStart To document.TextPaths.Count - 1
                RegisterSectionDimensionOwner(owners, document.TextPaths(index).DimensionId, owner)
            Next
            For index = curveStart To document.Curves.Count - 1
                RegisterSectionDimensionOwner(owners, document.Curves(index).DimensionId, owner)
            Next
        End Sub

        ''' <summary>
        ''' Stores the owner under the id, replacing any earlier entry, so the last view to add a
        ''' given id owns it. Null and empty ids are skipped.
        ''' </summary>
        Private Shared Sub RegisterSectionDimensionOwner(
                                                      owners As IDictionary(Of String, ProjectionAnnotationInteractionOwner),
                                                      dimensionId As String,
                                                      owner As ProjectionAnnotationInteractionOwner)
            If Not String.IsNullOrEmpty(dimensionId) Then
                owners(dimensionId) = owner
            End If
        End Sub

        ''' <summary>
        ''' Adds width and height dimensions for one enabled section view, measured from its closed
        ''' section bounds. Beam-row-only sections are passed to their own routine.
        ''' </summary>
        Private Sub AddSectionDimensions(
                                        document As SheetDocument,
                                        settings As ProjectionDrawingSettings,
                                        layout As ProjectionLayout,
                                        geometry As ProjectionViewGeometry,
                                        Optional beamRowWitnessLines As IList(Of SheetLine) = Nothing)
            ' Disabled views, views that are not sections and views without closed section bounds
            ' produce nothing.
            If Not settings.ViewSettings(geometry.Settings.ViewId).Enabled OrElse
               Not IsSectionView(geometry.Settings) OrElse
               geometry.ClosedSectionBounds Is Nothing Then Return
            Dim origin = layout.ViewOrigin(geometry.Settings.ViewId, geometry.Settings.View)
            If origin Is Nothing OrElse Not layout.ViewHasBounds(geometry.Settings.ViewId, geometry.Settings.View) Then Return
            Dim bounds = geometry.ClosedSectionBounds
            ' The closed bounds are projected to paper at the view's effective scale. Every
            ' dimension position below comes from this rectangle.
            Dim paperBounds = ProjectionPaperBounds(
                                                   bounds.MinimumU, bounds.MaximumU,
                                                   bounds.MinimumV, bounds.MaximumV, origin,
                                                   EffectiveViewScale(settings, geometry.Settings))
            If geometry.Settings.SectionMode = ProjectionSectionMode.BeamRowSectionOnly Then
                AddBeamRowSectionDimensions(
                                           document, settings, geometry,
                                           origin, paperBounds, bounds, beamRowWitnessLines)
                Return
            End If
            Dim tag As String
            Dim verticalTag As String
            Dim vertical = False
            Dim disjointComponentsPlaced As Boolean
            ' Each view kind gets fixed dimension ids. Only the top section puts its vertical
            ' dimension on the right side; front and left put it on the left.
            Select Case geometry.Settings.View
                Case ProjectionKind.Front
                    tag = "section-front-x"
                    verticalTag = "section-front-z"
                Case ProjectionKind.Top
                    tag = "section-top-x"
                    verticalTag = "section-top-y"
                    vertical = True
                Case ProjectionKind.Left
                    tag = "section-left-y"
                    verticalTag = "section-left-z"
                ' Any other view kind is rejected with an exception, not skipped.
                Case Else
                    Throw New ArgumentOutOfRangeException("geometry")
            End Select
            ' Left sections in the plan-and-sections layout, or with a view id other than "left",
            ' first try separate dimensions for disjoint components. When that succeeds, both the
            ' overall width and the component chain are left out.
            If geometry.Settings.View = ProjectionKind.Left AndAlso
               (UsesPlanAndSectionsLayout(settings) OrElse
                Not String.Equals(geometry.Settings.ViewId, "left", StringComparison.Ordinal)) Then
                disjointComponentsPlaced = TryAddDisjointLeftSectionComponentDimensions(
                                                                                       document, settings,
                                                                                       geometry, origin,
                                                                                       paperBounds, bounds)
            End If
            ' A zero or inverted extent gets no dimension.
            If bounds.MaximumU > bounds.MinimumU AndAlso Not disjointComponentsPlaced Then
                AddHorizontalDimension(
                                      document, paperBounds.Left,
                                      paperBounds.Right, paperBounds.Top,
                                      paperBounds.Top - settings.Style.HorizontalDimensionOffsetMm,
                                      Millimetres(bounds.MaximumU - bounds.MinimumU), tag)
            End If
            If bounds.MaximumV > bounds.MinimumV Then
                Dim verticalX = If(vertical, paperBounds.Right, paperBounds.Left)
                Dim verticalLabelX = If(vertical,
                                        paperBounds.Right + settings.Style.VerticalDimensionOffsetMm,
                                        paperBounds.Left - settings.Style.VerticalDimensionOffsetMm)
                AddVerticalDimension(
                                    document, paperBounds.Top,
                                    paperBounds.Bottom, verticalX, verticalLabelX,
                                    Millimetres(bounds.MaximumV - bounds.MinimumV), verticalTag)
            End If
            ' The same condition as above, but reached only when disjoint placement did not
            ' happen, so the component chain is the fallback.
            If geometry.Settings.View = ProjectionKind.Left AndAlso
               (UsesPlanAndSectionsLayout(settings) OrElse
                Not String.Equals(geometry.Settings.ViewId, "left", StringComparison.Ordinal)) AndAlso
               Not disjointComponentsPlaced Then
                AddLeftSectionComponentDimensions(
                                                 document, settings,
                                                 geometry, origin, paperBounds, bounds)
            End If
        End Sub

        ''' <summary>
        ''' Dimensions a longitudinal beam-row section: the width of each part and the gaps between
        ''' parts along U, plus the overall height.
        ''' </summary>
        Private Sub AddBeamRowSectionDimensions(
                                            document As SheetDocument,
                                            settings As ProjectionDrawingSettings,
                                            geometry As ProjectionViewGeometry,
                                            origin As PaperPoint2,
                                            paperBounds As RectangleF,
                                            closedBounds As ViewGeometryBounds,
                                            beamRowWitnessLines As IList(Of SheetLine))
            Dim rowGeometry = geometry.BeamRowGeometry
            ' With no row geometry or no parts, not even the height dimension is added.
            If rowGeometry Is Nothing OrElse rowGeometry.Parts.Count = 0 Then Return
            ' Sorting on every key, with ordinal string comparison, keeps the span order and ids
            ' stable across runs.
            Dim parts = rowGeometry.Parts.OrderBy(Function(item) item.MinimumU) _
                                  .ThenBy(Function(item) item.MaximumU) _
                                  .ThenBy(Function(item) item.SpanNumber) _
                                  .ThenBy(Function(item) item.AxisRawId, StringComparer.Ordinal) _
                                  .ThenBy(Function(item) item.RawElementId, StringComparer.Ordinal) _
                                  .ToArray()
            Dim componentSpans = New List(Of SectionDimensionSpan)()
            Dim allSpans = New List(Of SectionDimensionSpan)()
            ' previousMaximum is the furthest U reached so far, and previousPart is the part that
            ' reached it. Gaps are measured from that reach, not from the part just before in
            ' sorted order.
            Dim previousMaximum = parts(0).MaximumU
            Dim previousPart = parts(0)
            ' The row counts as disjoint until some part starts before the current reach. Parts
            ' that only touch keep it disjoint.
            Dim disjoint = True
            For index = 0 To parts.Length - 1
                Dim part = parts(index)
                If index > 0 Then
                    If part.MinimumU < previousMaximum Then disjoint = False
                    ' For example, parts at U [0,1.2], [1.0,2.0] and [2.5,3.0]: the second
                    ' overlaps, so the row is not disjoint, and the reach becomes 2.0. The third
                    ' then yields a gap from 2.0 to 2.5 keyed by the second and third parts.
                    If part.MinimumU > previousMaximum Then
                        Dim gapLabel = Millimetres(part.MinimumU - previousMaximum)
                        Dim gap = New SectionDimensionSpan(
                                                          previousMaximum,
                                                          part.MinimumU,
                                                          gapLabel,
                                                          "section-front-row-gap:" &
                                                          rowGeometry.RowNumber.ToString(CultureInfo.InvariantCulture) & ":" &
                                                          RowDimensionOwnerKey(previousPart) & ":" & RowDimensionOwnerKey(part))
                        allSpans.Add(gap)
                        ' A gap whose label is "0" stays in allSpans but is kept out of the
                        ' component chain.
                        If Not String.Equals(gapLabel, "0", StringComparison.Ordinal) Then
                            componentSpans.Add(gap)
                        End If
                    End If
                End If
                Dim width = New SectionDimensionSpan(
                                                    part.MinimumU,
                                                    part.MaximumU,
                                                    Millimetres(part.MaximumU - part.MinimumU),
                                                    "section-front-row-width:" &
                                                    rowGeometry.RowNumber.ToString(CultureInfo.InvariantCulture) & ":" &
                                                    RowDimensionOwnerKey(part))
                allSpans.Add(width)
                componentSpans.Add(width)
                ' The reach moves forward only; a part fully inside an earlier one leaves it
                ' unchanged.
                If part.MaximumU > previousMaximum Then
                    previousMaximum = part.MaximumU
                    previousPart = part
                End If
            Next
            ' Disjoint rows get the separate span placement and its result is ignored. Overlapping
            ' rows get one overall width plus a chain of component lanes.
            If disjoint Then
                TryAddDisjointSectionDimensionSpans(
                                                   document, settings, geometry,
                                                   origin,
                                                   paperBounds, closedBounds,
                                                   componentSpans, allSpans, "section-front-x")
            Else
                ' Both ends are mapped at the closed bounds' minimum V, and Min/Max order the
                ' paper X values whichever way ToPaper maps U.
                Dim scale = EffectiveViewScale(settings, geometry.Settings)
                Dim closedMinimum = ToPaper(
                                           closedBounds.MinimumU, closedBounds.MinimumV, origin, scale)
                Dim closedMaximum = ToPaper(
                                           closedBounds.MaximumU, closedBounds.MinimumV, origin, scale)
                AddTaggedHorizontalDimension(
                                            document,
                                            Math.Min(closedMinimum.X, closedMaximum.X),
                                            Math.Max(closedMinimum.X, closedMaximum.X),
                                            paperBounds.Top,
                                            paperBounds.Top - settings.Style.HorizontalDimensionOffsetMm,
                                            Millimetres(closedBounds.MaximumU - closedBounds.MinimumU),
                                            "section-front-x",
                                            beamRowWitnessLines)
                ' The Russian text is the message used when the component chain cannot be placed
                ' without crossings.
                AddSectionComponentDimensionLanes(
                                                 document, settings, geometry,
                                                 origin, paperBounds, closedBounds,
                                                 componentSpans, True,
                                                 "Не удалось разместить цепочку размеров продольного сечения ряда без пересечений.",
                                                 beamRowWitnessLines)
            End If
            ' Height is dimensioned on the left only when the closed bounds have a positive V
            ' extent.
            If closedBounds.MaximumV > closedBounds.MinimumV Then
                AddVerticalDimension(
                                    document,
                                    paperBounds.Top,
                                    paperBounds.Bottom,
                                    paperBounds.Left,
                                    paperBounds.Left - settings.Style.VerticalDimensionOffsetMm,
                                    Millimetres(closedBounds.MaximumV - closedBounds.MinimumV),
                                    "section-front-z")
            End If
        End Sub

        ''' <summary>
        ''' Builds "span:rawId", for example "3:B12", which is embedded in the row dimension ids.
        ''' Two parts give the same key only when both values match.
        ''' </summary>
        Private Shared Function RowDimensionOwnerKey(part As BeamRowSectionPart) As String
            Return part.SpanNumber.ToString(CultureInfo.InvariantCulture) & ":" & part.RawElementId
        End Function

        ''' <summary>
        ''' Adds a chain of widths and gaps for the outer components of a left section. At least two
        ''' components are needed; otherwise nothing is added.
        ''' </summary>
        Private Sub AddLeftSectionComponentDimensions(
                                                    document As SheetDocument,
                                                    settings As ProjectionDrawingSettings,
                                                    geometry As ProjectionViewGeometry,
                                                    origin As PaperPoint2,
                                                    paperBounds As RectangleF,
                                                    closedBounds As ViewGeometryBounds)
            Dim components As List(Of SectionComponentInterval) = Nothing
            If Not TryGetOuterSectionComponents(geometry, components) OrElse components.Count < 2 Then
                Return
            End If

            ' Ordering by extent, then owner id (ordinal) and contour index makes the chain and
            ' its ids deterministic.
            Dim orderedComponents = components.OrderBy(Function(item) item.Minimum) _
                                              .ThenBy(Function(item) item.Maximum) _
                                              .ThenBy(Function(item) item.OwnerId, StringComparer.Ordinal) _
                                              .ThenBy(Function(item) item.ContourIndex) _
                                              .ToArray()
            Dim allSpans = New List(Of SectionDimensionSpan)()
            Dim previousMaximum = orderedComponents(0).Maximum
            Dim previousComponent = orderedComponents(0)
            For index = 0 To orderedComponents.Length - 1
                Dim component = orderedComponents(index)
                ' As in the beam-row routine, gaps are measured from the furthest maximum reached
                ' so far, and overlapping components add no gap.
                If index > 0 AndAlso component.Minimum > previousMaximum Then
                    Dim gapLabel = Millimetres(component.Minimum - previousMaximum)
                    ' Unlike the beam-row routine, gaps whose label is "0" are dropped entirely.
                    If Not String.Equals(gapLabel, "0", StringComparison.Ordinal) Then
                        allSpans.Add(New SectionDimensionSpan(
                                                             previousMaximum,
                                                             component.Minimum,
                                                             gapLabel,
                                                             "section-left-component-gap:" &
                                                             ComponentKey(previousComponent) & ":" &
                                                             ComponentKey(component)))
                    End If
                End If
                allSpans.Add(New SectionDimensionSpan(
                                                     component.Minimum,
                                                     component.Maximum,
                                                     Millimetres(component.Maximum - component.Minimum),
                                                     "section-left-component-width:" & ComponentKey(component)))
                If component.Maximum > previousMaximum Then
                    previousMaximum = component.Maximum
                    previousComponent = component
                End If
            Next

            ' The whole list is passed as the component chain with False where the beam-row
            ' routine passes True. No overall width is added here.
            AddSectionComponentDimensionLanes(
                                            document, settings, geometry,
                                            origin, paperBounds, closedBounds,
                                            allSpans, False,
                                            "Не удалось разместить цепочку размеров компонентов поперечного сечения без пересечений.")
        End Sub

End Class
End Namespace
