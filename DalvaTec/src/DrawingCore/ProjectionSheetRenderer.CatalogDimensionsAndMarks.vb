' Turns user-placed linear dimensions, leaders and level marks into lines, arrows and text on a
' SheetDocument, in paper coordinates. AddManualDimensionEntries builds a catalog entry for each
' user dimension, with a placement that holds its witnesses, label and baselines.
' ResolveDimensionGroups then moves the baselines of grouped members to even spacing from an
' anchor. AddCatalogDimensions draws the entries through the projection or basic emitters. The
' direct AddProjection* routines draw resolved annotations without the catalog. Every routine
' appends to the shared Lines and TextPaths lists and tags each item with a "user:" + AnnotationId
' key; several read back the text path that AddText has just appended.
Imports DalvaTec.Customization

Namespace DrawingCore
Partial Public NotInheritable Class ProjectionSheetRenderer
    Implements IDisposable

    ''' <summary>
    ''' Adds one entry to entries for each dimension intent in annotations, keyed "user:" +
    ''' AnnotationId. An entry gets a placement only when its intent resolved and its view can be
    ''' drawn; otherwise it is still added with a Nothing placement, so the key exists for later
    ''' group and catalog lookups. A key already in entries makes Add throw.
    ''' </summary>
    Private Sub AddManualDimensionEntries(entries As IDictionary(Of String, ProjectionDimensionCatalogEntry),
                                          document As SheetDocument,
                                          resolution As ProjectionAnnotationResolution,
                                          settings As ProjectionDrawingSettings,
                                          layout As ProjectionLayout,
                                          annotations As ProjectionAnnotationDocument)

        ' Indexes the resolved dimensions by annotation id so each intent can find its geometry.
        ' Ordinal comparison makes ids case-sensitive, and a repeated id in resolution.Dimensions
        ' makes Dictionary.Add throw an ArgumentException.
        Dim resolvedByAnnotationId = New Dictionary(Of String, ResolvedProjectionLinearDimension)(StringComparer.Ordinal)
        For Each resolved In resolution.Dimensions
            resolvedByAnnotationId.Add(resolved.Intent.AnnotationId, resolved)
        Next

        For Each intent In annotations.Dimensions
            Dim key = "user:" & intent.AnnotationId
            ' The orientation is fixed from the intent's view and first feature axis even when the
            ' dimension did not resolve, so unavailable entries still carry the orientation that
            ' group alignment compares against.
            Dim orientation = If(AnnotationAxisIsHorizontal(intent.View, intent.FirstFeature.Axis),
                                 ProjectionDimensionOrientation.Horizontal,
                                 ProjectionDimensionOrientation.Vertical)
            Dim placement As ProjectionDimensionPlacement = Nothing
            Dim resolved As ResolvedProjectionLinearDimension = Nothing
            ' All four checks must pass before a placement is built: the intent resolved, its view
            ' is enabled with a supported section mode, the document has bounds for that view, and
            ' the layout gives it an origin. AndAlso short-circuits, so a failed earlier check
            ' skips the later lookups.
            If resolvedByAnnotationId.TryGetValue(intent.AnnotationId, resolved) _
               AndAlso ViewSupportsManualAnnotations(settings, intent.ViewId) _
               AndAlso document.ViewBoundsById.ContainsKey(intent.ViewId) _
               AndAlso AnnotationViewOrigin(intent.ViewId, intent.View, layout) IsNot Nothing Then
                Dim viewOrigin = AnnotationViewOrigin(intent.ViewId, intent.View, layout)
                ' Both projected points go through the same view origin and effective view scale,
                ' so the two witnesses share one paper frame and their distance matches the drawn
                ' scale.
                Dim first = ToPaper(resolved.FirstProjectedPoint.U,
                                    resolved.FirstProjectedPoint.V,
                                    viewOrigin,
                                    EffectiveViewScale(settings, settings.ViewSettings(intent.ViewId)))
                Dim second = ToPaper(resolved.SecondProjectedPoint.U,
                                     resolved.SecondProjectedPoint.V,
                                     viewOrigin,
                                     EffectiveViewScale(settings, settings.ViewSettings(intent.ViewId)))
                Dim viewBounds = document.ViewBoundsById(intent.ViewId)
                ' When automatic dimensions are shown, manual ones move one more row away from the
                ' view so they do not sit on the automatic row. Example: text height 3.5 and gap
                ' 1.0 give 3.5 + 2 = 5.5, raised to the 7.0 floor; height 5 and gap 1.5 give 8.0.
                Dim noteGap As Double = 0.0
                If annotations.ShowAutomaticDimensions Then
                    noteGap = Math.Max(7.0,
                                       document.Style.DimensionTextHeightMm + document.Style.TextGapMm * 2.0)
                End If
                ' The natural baseline is where the dimension line sits before any user offset.
                ' Horizontal dimensions go past the view's Bottom edge. Vertical ones go past the
                ' Left edge for a Left view and past the Right edge for all other views, so they
                ' face away from the view.
                Dim naturalBaseline As Double
                If orientation = ProjectionDimensionOrientation.Horizontal Then
                    naturalBaseline = viewBounds.Bottom +
                                      document.Style.HorizontalDimensionOffsetMm +
                                      noteGap
                ElseIf intent.View = ProjectionKind.Left Then
                    naturalBaseline = viewBounds.Left -
                                      document.Style.VerticalDimensionOffsetMm -
                                      noteGap
                Else
                    naturalBaseline = viewBounds.Right +
                                      document.Style.VerticalDimensionOffsetMm +
                                      noteGap
                End If
                ' The two-argument If keeps TextOverride whenever it is not Nothing, even when it
                ' is an empty string. Otherwise the label is the measured length in millimetres,
                ' rounded half away from zero, with invariant digits: 1.2345 m gives 1234.5, which
                ' becomes "1235".
                Dim labelText = If(intent.TextOverride,
                                   Math.Round(resolved.MeasuredMetres * 1000.0,
                                              MidpointRounding.AwayFromZero) _
                                       .ToString("0", Globalization.CultureInfo.InvariantCulture))
                ' Manual dimensions always use the ProjectionWithOverrun policy, so
                ' AddCatalogDimension later draws them with AddProjectionHorizontalDimension or
                ' AddProjectionVerticalDimension.
                placement = CreateDimensionPlacement(orientation,
                                                     first,
                                                     second,
                                                     labelText,
                                                     ProjectionDimensionEmitterPolicy.ProjectionWithOverrun,
                                                     naturalBaseline,
                                                     intent.PaperManualOffset)
            End If
            ' False marks the entry as not automatic. The authored offset is stored on the entry
            ' apart from the placement, so group resolution can later keep the authored component
            ' that runs along the dimension.
            entries.Add(key,
                        New ProjectionDimensionCatalogEntry(key,
                                                            intent.ViewId,
                                                            intent.View,
                                                            orientation,
                                                            False,
                                                            intent.PaperManualOffset,
                                                            placement))
        Next
    End Sub

    ''' <summary>
    ''' A view takes manual annotations only when it is enabled and its section mode is None or
    ''' SectionOnly; every other section mode is refused.
    ''' </summary>
    Private Shared Function ViewSupportsManualAnnotations(settings As ProjectionDrawingSettings,
                                                          viewId As String) As Boolean
        Dim viewSettings = settings.ViewSettings(viewId)
        Return viewSettings.Enabled _
            AndAlso (viewSettings.SectionMode = ProjectionSectionMode.None _
                     OrElse viewSettings.SectionMode = ProjectionSectionMode.SectionOnly)
    End Function

    ''' <summary>
    ''' Builds a placement whose authored and resolved baselines both start at the user's position.
    ''' ResolveDimensionGroups may later replace only the resolved baseline and offset.
    ''' </summary>
    Private Shared Function CreateDimensionPlacement(orientation As ProjectionDimensionOrientation,
                                                     firstWitness As PaperPoint2,
                                                     secondWitness As PaperPoint2,
                                                     label As String,
                                                     emitterPolicy As ProjectionDimensionEmitterPolicy,
                                                     naturalBaseline As Double,
                                                     authoredOffset As PaperPoint2) _
        As ProjectionDimensionPlacement

        ' A horizontal dimension moves across its line by -offset.Y and a vertical one by
        ' +offset.X, the same signs AddProjectionDimension uses. Example: natural baseline 120 and
        ' offset (4, 6) give 114 when horizontal and 124 when vertical.
        Dim authoredBaseline = If(orientation = ProjectionDimensionOrientation.Horizontal,
                                  naturalBaseline - authoredOffset.Y,
                                  naturalBaseline + authoredOffset.X)
        Return New ProjectionDimensionPlacement(firstWitness,
                                                secondWitness,
                                                label,
                                                emitterPolicy,
                                                naturalBaseline,
                                                authoredBaseline,
                                                authoredBaseline,
                                                New PaperPoint2(authoredOffset.X, authoredOffset.Y))
    End Function

    ''' <summary>
    ''' Looks up a stored paper offset by dimension key and falls back to (0, 0) when the key has
    ''' none.
    ''' </summary>
    Private Shared Function AutomaticDimensionOffset(offsets As IDictionary(Of String, PaperPoint2),
                                                     dimensionKey As String) As PaperPoint2
        Dim storedOffset As PaperPoint2 = Nothing
        If offsets.TryGetValue(dimensionKey, storedOffset) Then
            Return storedOffset
        End If
        Return New PaperPoint2(0.0, 0.0)
    End Function

    ''' <summary>
    ''' Aligns each group's members on baselines spaced from the anchor's authored baseline. A group
    ''' whose anchor is missing or unavailable is skipped whole. A missing or unavailable member is
    ''' skipped but still keeps its index, so the later members hold their slots.
    ''' </summary>
    Private Shared Sub ResolveDimensionGroups(
        entries As IDictionary(Of String, ProjectionDimensionCatalogEntry),
        groups As IEnumerable(Of ProjectionDimensionAlignmentGroup))

        For Each group In groups
            Dim anchorEntry As ProjectionDimensionCatalogEntry = Nothing
            If Not entries.TryGetValue(group.AnchorDimensionKey, anchorEntry) _
               OrElse Not anchorEntry.IsAvailable Then Continue For
            For memberIndex = 0 To group.MemberDimensionKeys.Count - 1
                Dim memberKey = group.MemberDimensionKeys(memberIndex)
                Dim memberEntry As ProjectionDimensionCatalogEntry = Nothing
                If Not entries.TryGetValue(memberKey, memberEntry) _
                   OrElse Not memberEntry.IsAvailable Then Continue For
                Dim placement = memberEntry.Placement
                ' Member i sits i * NormalSign * SpacingMm away from the anchor; index 0 shares
                ' the anchor's baseline. The sign is subtracted for horizontal groups and added
                ' for vertical ones, matching the baseline signs in CreateDimensionPlacement.
                ' Example: anchor 110, sign 1, spacing 8, index 2 gives 94 when horizontal.
                Dim resolvedBaseline = If(group.Orientation = ProjectionDimensionOrientation.Horizontal,
                                          anchorEntry.Placement.AuthoredBaseline -
                                              memberIndex * group.NormalSign * group.SpacingMm,
                                          anchorEntry.Placement.AuthoredBaseline +
                                              memberIndex * group.NormalSign * group.SpacingMm)
                ' The new offset is derived back from the resolved baseline, so drawing from the
                ' offset lands on the same line. The component along the dimension keeps the
                ' authored value. Horizontal example: natural 120 and resolved 94 give Y = 26, and
                ' 120 - 26 = 94.
                Dim resolvedManualOffset As PaperPoint2
                If group.Orientation = ProjectionDimensionOrientation.Horizontal Then
                    resolvedManualOffset = New PaperPoint2(
                        memberEntry.AuthoredPaperManualOffset.X,
                        placement.NaturalBaseline - resolvedBaseline)
                Else
                    resolvedManualOffset = New PaperPoint2(
                        resolvedBaseline - placement.NaturalBaseline,
                        memberEntry.AuthoredPaperManualOffset.Y)
                End If
                ' Entries are replaced rather than changed in place. The authored baseline and
                ' authored offset are kept, so running the groups again starts from the user's
                ' values and not from an earlier result.
                entries(memberKey) = New ProjectionDimensionCatalogEntry(
                    memberEntry.DimensionKey,
                    memberEntry.ViewId,
                    memberEntry.View,
                    memberEntry.Orientation,
                    memberEntry.IsAutomatic,
                    memberEntry.AuthoredPaperManualOffset,
                    New ProjectionDimensionPlacement(placement.FirstWitness,
                                                     placement.SecondWitness,
                                                     placement.Label,
                                                     placement.EmitterPolicy,
                                                     placement.NaturalBaseline,
                                                     placement.AuthoredBaseline,
                                                     resolvedBaseline,
                                                     resolvedManualOffset))
            Next
        Next
    End Sub

    ''' <summary>
    ''' Draws catalog dimensions in the order of dimensionKeys. Keys that are missing from the
    ''' catalog, or whose entry is unavailable, produce no geometry.
    ''' </summary>
    Private Sub AddCatalogDimensions(document As SheetDocument,
                                     catalog As ProjectionDimensionDescriptorCatalog,
                                     dimensionKeys As IEnumerable(Of String))
        For Each dimensionKey In dimensionKeys
            Dim descriptor As ProjectionDimensionCatalogEntry = Nothing
            If Not catalog.TryGet(dimensionKey, descriptor) _
               OrElse Not descriptor.IsAvailable Then
                Continue For
            End If
            AddCatalogDimension(document, descriptor)
        Next
    End Sub

    ''' <summary>
    ''' Dispatches an entry by emitter policy and orientation. Projection entries keep their manual
    ''' offset through the text offset. Basic entries use the plain emitter only when the offset
    ''' along the line is exactly zero, and the offset variants otherwise.
    ''' </summary>
    Private Sub AddCatalogDimension(document As SheetDocument,
                                    entry As ProjectionDimensionCatalogEntry)
        Dim placement = entry.Placement
        If placement.EmitterPolicy = ProjectionDimensionEmitterPolicy.ProjectionWithOverrun Then
            If entry.Orientation = ProjectionDimensionOrientation.Horizontal Then
                AddProjectionHorizontalDimension(document,
                                                 placement.FirstWitness,
                                                 placement.SecondWitness,
                                                 placement.ResolvedBaseline,
                                                 placement.ResolvedPaperManualOffset.X,
                                                 placement.Label,
                                                 entry.DimensionKey)
            Else
                ' Y is negated because the vertical emitter adds its textOffsetY to the label's Y,
                ' while the stored offset uses the opposite sign for Y; AddProjectionDimension
                ' negates in the same way.
                AddProjectionVerticalDimension(document,
                                               placement.FirstWitness,
                                               placement.SecondWitness,
                                               placement.ResolvedBaseline,
                                               -placement.ResolvedPaperManualOffset.Y,
                                               placement.Label,
                                               entry.DimensionKey)
            End If
        Else
            If entry.Orientation = ProjectionDimensionOrientation.Horizontal Then
                If placement.ResolvedPaperManualOffset.X = 0.0 Then
                    ' The plain horizontal emitter takes the sorted X span and the first witness's
                    ' Y as the shared height of both witnesses; the second witness's Y is not
                    ' passed.
                    AddHorizontalDimension(document,
                                           Math.Min(placement.FirstWitness.X, placement.SecondWitness.X),
                                           Math.Max(placement.FirstWitness.X, placement.SecondWitness.X),
                                           placement.FirstWitness.Y,
                                           placement.ResolvedBaseline,
                                           placement.Label,
                                           entry.DimensionKey)
                Else
                    AddOffsetBasicHorizontalDimension(document, entry)
                End If
            ElseIf placement.ResolvedPaperManualOffset.Y = 0.0 Then
                AddVerticalDimension(document,
                                     Math.Min(placement.FirstWitness.Y, placement.SecondWitness.Y),
                                     Math.Max(placement.FirstWitness.Y, placement.SecondWitness.Y),
                                     placement.FirstWitness.X,
                                     placement.ResolvedBaseline,
                                     placement.Label,
                                     entry.DimensionKey)
            Else
                AddOffsetBasicVerticalDimension(document, entry)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Draws a basic horizontal dimension whose label is moved along the line by the resolved X
    ''' offset. The extension lines run straight from each witness to the baseline with no overrun,
    ''' and the dimension line is then stretched to reach the moved label.
    ''' </summary>
    Private Sub AddOffsetBasicHorizontalDimension(
        document As SheetDocument,
        entry As ProjectionDimensionCatalogEntry)

        Dim placement = entry.Placement
        Dim left = Math.Min(placement.FirstWitness.X, placement.SecondWitness.X)
        Dim right = Math.Max(placement.FirstWitness.X, placement.SecondWitness.X)
        Dim baseline = placement.ResolvedBaseline
        Dim thickness = document.Style.ThinLineWidthMm

        document.Lines.Add(New SheetLine(
            placement.FirstWitness,
            New PaperPoint2(placement.FirstWitness.X, baseline),
            thickness,
            False,
            entry.DimensionKey))
        document.Lines.Add(New SheetLine(
            placement.SecondWitness,
            New PaperPoint2(placement.SecondWitness.X, baseline),
            thickness,
            False,
            entry.DimensionKey))

        ' Lays the label out once at the origin, only to measure its width, and disposes that path
        ' at once; the visible label is added later by AddText.
        Dim textWidth As Double
        Using textPath = paperRenderer.CreateTextPath(
            placement.Label, 0.0, 0.0, document.Style.DimensionTextHeightMm, "left", 0.0,
            document.Style.FontKey)
            textWidth = textPath.GetBounds().Width
        End Using
        ' The label goes between the arrows only if the span fits the text, two arrows and two
        ' gaps. Example: width 10, arrow 2.5, gap 1 need 17 mm, so a 15 mm span moves the text,
        ' left-aligned, to right + 3.5.
        Dim requiredSpan = textWidth + document.Style.ArrowLengthMm * 2.0 +
                           document.Style.TextGapMm * 2.0
        Dim textInsideSpan = right - left >= requiredSpan
        Dim textCenterX = If(textInsideSpan, (left + right) * 0.5,
                             right + document.Style.ArrowLengthMm +
                             document.Style.TextGapMm)
        paperRenderer.AddText(document,
                              placement.Label,
                              textCenterX + placement.ResolvedPaperManualOffset.X,
                              baseline + document.Style.TextGapMm,
                              document.Style.DimensionTextHeightMm,
                              If(textInsideSpan, "center", "left"), 0.0,
                              entry.DimensionKey,
                              False, Nothing, False)

        ' Takes the label's path as the last TextPaths entry, so no text may be appended between
        ' AddText and this read.
        Dim textPathAdded = document.TextPaths(document.TextPaths.Count - 1)
        ' The arrows stay inside only if the label fits and, after its manual shift, its bounds
        ' still lie within [left, right]; otherwise both arrow angles swap.
        Dim arrowsInside = textInsideSpan AndAlso
                           textPathAdded.Bounds.Left >= left AndAlso
                           textPathAdded.Bounds.Right <= right
        If arrowsInside Then
            AddArrow(document, left, baseline, 0.0, entry.DimensionKey)
            AddArrow(document, right, baseline, 180.0, entry.DimensionKey)
        Else
            AddArrow(document, left, baseline, 180.0, entry.DimensionKey)
            AddArrow(document, right, baseline, 0.0, entry.DimensionKey)
        End If
        ' With outside arrows the line runs one arrow length past each witness. Min and Max then
        ' stretch it to cover the label's bounds, so a label moved beyond the span still sits on
        ' the line.
        Dim lineLeft = If(arrowsInside, left, left - document.Style.ArrowLengthMm)
        Dim lineRight = If(arrowsInside, right, right + document.Style.ArrowLengthMm)
        lineLeft = Math.Min(lineLeft, textPathAdded.Bounds.Left)
        lineRight = Math.Max(lineRight, textPathAdded.Bounds.Right)
        document.Lines.Add(New SheetLine(New PaperPoint2(lineLeft, baseline),
                                         New PaperPoint2(lineRight, baseline),
                                         thickness,
                                         False,
                                         entry.DimensionKey))
    End Sub

    ''' <summary>
    ''' Vertical version of the offset basic dimension. The label is rotated 90 degrees, so the
    ''' rotated path's Height is its length along the line. The label sits gap millimetres to the
    ''' low-X side of the baseline and is moved along Y by minus the resolved Y offset.
    ''' </summary>
    Private Sub AddOffsetBasicVerticalDimension(
        document As SheetDocument,
        entry As ProjectionDimensionCatalogEntry)

        Dim placement = entry.Placement
        Dim top = Math.Min(placement.FirstWitness.Y, placement.SecondWitness.Y)
        Dim bottom = Math.Max(placement.FirstWitness.Y, placement.SecondWitness.Y)
        Dim baseline = placement.ResolvedBaseline
        Dim thickness = document.Style.ThinLineWidthMm

        document.Lines.Add(New SheetLine(
            placement.FirstWitness, New PaperPoint2(baseline, placement.FirstWitness.Y),
            thickness, False, entry.DimensionKey))
        document.Lines.Add(New SheetLine(
            placement.SecondWitness, New PaperPoint2(baseline, placement.SecondWitness.Y),
            thickness, False, entry.DimensionKey))

        Dim textWidth As Double
        Using textPath = paperRenderer.CreateTextPath(
            placement.Label, 0.0, 0.0, document.Style.DimensionTextHeightMm, "left", 90.0,
            document.Style.FontKey)
            textWidth = textPath.GetBounds().Height
        End Using
        ' Uses the same fit test as the horizontal case, but along Y: overflowing text moves past
        ' the bottom witness by one arrow length and one gap, with left alignment.
        Dim requiredSpan = textWidth + document.Style.ArrowLengthMm * 2.0 +
                           document.Style.TextGapMm * 2.0
        Dim textInsideSpan = bottom - top >= requiredSpan
        Dim textCenterY = If(textInsideSpan, (top + bottom) * 0.5,
                             bottom + document.Style.ArrowLengthMm +
                             document.Style.TextGapMm)
        paperRenderer.AddText(document,
                              placement.Label,
                              baseline - document.Style.TextGapMm,
                              textCenterY - placement.ResolvedPaperManualOffset.Y,
                              document.Style.DimensionTextHeightMm,
                              If(textInsideSpan, "center", "left"), 90.0,
                              entry.DimensionKey,
                              False, Nothing, False)

        Dim textPathAdded = document.TextPaths(document.TextPaths.Count - 1)
        ' Arrows stay inside only if the rotated label's Top and Bottom fit between the witnesses.
        Dim arrowsInside = textInsideSpan AndAlso
                           textPathAdded.Bounds.Top >= top AndAlso
                           textPathAdded.Bounds.Bottom <= bottom
        If arrowsInside Then
            AddArrow(document, baseline, top, 90.0, entry.DimensionKey)
            AddArrow(document, baseline, bottom, -90.0, entry.DimensionKey)
        Else
            AddArrow(document, baseline, top, -90.0, entry.DimensionKey)
            AddArrow(document, baseline, bottom, 90.0, entry.DimensionKey)
        End If
        ' As in the horizontal case, the line grows by the arrow length when the arrows are
        ' outside and always covers the label's vertical extent.
        Dim lineTop = If(arrowsInside, top, top - document.Style.ArrowLengthMm)
        Dim lineBottom = If(arrowsInside, bottom, bottom + document.Style.ArrowLengthMm)
        lineTop = Math.Min(lineTop, textPathAdded.Bounds.Top)
        lineBottom = Math.Max(lineBottom, textPathAdded.Bounds.Bottom)
        document.Lines.Add(New SheetLine(New PaperPoint2(baseline, lineTop),
                                         New PaperPoint2(baseline, lineBottom),
                                         thickness, False, entry.DimensionKey))
    End Sub

    ''' <summary>
    ''' Draws a user dimension straight from its resolved geometry, without a catalog entry. The
    ''' baseline math is the same as in AddManualDimensionEntries and CreateDimensionPlacement, so
    ''' both paths put a given intent in the same place. There are no view-support or origin checks
    ''' here.
    ''' </summary>
    Private Sub AddProjectionDimension(document As SheetDocument,
                                       resolved As ResolvedProjectionLinearDimension,
                                       settings As ProjectionDrawingSettings,
                                       layout As ProjectionLayout,
                                       showAutomaticDimensions As Boolean)
        Dim intent = resolved.Intent
        Dim viewOrigin = AnnotationViewOrigin(intent.ViewId, intent.View, layout)
        Dim first = ToPaper(resolved.FirstProjectedPoint.U,
                            resolved.FirstProjectedPoint.V,
                            viewOrigin,
                            EffectiveViewScale(settings, settings.ViewSettings(intent.ViewId)))
        Dim second = ToPaper(resolved.SecondProjectedPoint.U,
                             resolved.SecondProjectedPoint.V,
                             viewOrigin,
                             EffectiveViewScale(settings, settings.ViewSettings(intent.ViewId)))
        Dim viewBounds = document.ViewBoundsById(intent.ViewId)
        Dim noteGap As Double = 0.0
        If showAutomaticDimensions Then
            noteGap = Math.Max(7.0,
                               document.Style.DimensionTextHeightMm + document.Style.TextGapMm * 2.0)
        End If
        Dim labelText = If(intent.TextOverride,
                           Math.Round(resolved.MeasuredMetres * 1000.0, MidpointRounding.AwayFromZero) _
                               .ToString("0", Globalization.CultureInfo.InvariantCulture))

        ' Horizontal line Y is the view Bottom plus the offset and gap, minus PaperManualOffset.Y.
        ' Example: bottom 200, offset 10, gap 7 and manual Y 3 give 214. The manual X offset only
        ' moves the text.
        If AnnotationAxisIsHorizontal(intent.View, intent.FirstFeature.Axis) Then
            AddProjectionHorizontalDimension(document,
                                             first,
                                             second,
                                             viewBounds.Bottom + document.Style.HorizontalDimensionOffsetMm + noteGap - intent.PaperManualOffset.Y,
                                             intent.PaperManualOffset.X,
                                             labelText,
                                             "user:" & intent.AnnotationId)
        Else
            ' Vertical dimensions go left of a Left view and right of any other view. The manual X
            ' offset moves the line, and the negated manual Y offset moves the text.
            Dim lineX As Double
            If intent.View = ProjectionKind.Left Then
                lineX = viewBounds.Left - document.Style.VerticalDimensionOffsetMm - noteGap
            Else
                lineX = viewBounds.Right + document.Style.VerticalDimensionOffsetMm + noteGap
            End If
            AddProjectionVerticalDimension(document,
                                           first,
                                           second,
                                           lineX + intent.PaperManualOffset.X,
                                           -intent.PaperManualOffset.Y,
                                           labelText,
                                           "user:" & intent.AnnotationId)
        End If
    End Sub

    ''' <summary>
    ''' Draws a projection horizontal dimension. Its extension lines overrun the dimension line by
    ''' AddProjectionExtension's fixed amount. A blank or whitespace label draws no text and counts
    ''' as zero width, so then only the arrows and gaps decide whether the arrows fit inside.
    ''' </summary>
    Private Sub AddProjectionHorizontalDimension(document As SheetDocument,
                                                 first As PaperPoint2,
                                                 second As PaperPoint2,
                                                 lineY As Double,
                                                 textOffsetX As Double,
                                                 label As String,
                                                 dimensionId As String)
        Dim left = Math.Min(first.X, second.X)
        Dim right = Math.Max(first.X, second.X)
        Dim thickness = document.Style.ThinLineWidthMm

        AddProjectionExtension(document, first.X, first.Y, first.X, lineY, thickness, dimensionId)
        AddProjectionExtension(document, second.X, second.Y, second.X, lineY, thickness, dimensionId)

        Dim hasLabel = Not String.IsNullOrWhiteSpace(label)
        Dim textWidth As Double = 0.0
        If hasLabel Then
            Using textPath = paperRenderer.CreateTextPath(
                label, 0.0, 0.0, document.Style.DimensionTextHeightMm, "left", 0.0,
                document.Style.FontKey)
                textWidth = textPath.GetBounds().Width
            End Using
        End If
        Dim requiredSpan = textWidth + document.Style.ArrowLengthMm * 2.0 +
                           document.Style.TextGapMm * 2.0
        ' Example: text width 8, arrow 3, gap 1 need 16 mm. A 20 mm span centres the label, and a
        ' 12 mm span puts it left-aligned at right + 4.
        Dim textInsideSpan = right - left >= requiredSpan
        Dim textCenterX = If(textInsideSpan, (left + right) * 0.5,
                             right + document.Style.ArrowLengthMm +
                             document.Style.TextGapMm)
        ' Stays Nothing when there is no label. The arrow test and the line stretch below both
        ' allow for that, so blank labels still get arrows and a line.
        Dim textPathAdded As SheetGlyphPath = Nothing
        If hasLabel Then
            paperRenderer.AddText(document,
                                  label,
                                  textCenterX + textOffsetX,
                                  lineY + document.Style.TextGapMm,
                                  document.Style.DimensionTextHeightMm,
                                  If(textInsideSpan, "center", "left"), 0.0, dimensionId,
                                  False, Nothing, True)
            textPathAdded = document.TextPaths(document.TextPaths.Count - 1)
        End If
        Dim arrowsInside = textInsideSpan AndAlso
                           (textPathAdded Is Nothing OrElse
                            (textPathAdded.Bounds.Left >= left AndAlso
                             textPathAdded.Bounds.Right <= right))
        If arrowsInside Then
            AddArrow(document, left, lineY, 0.0, dimensionId)
            AddArrow(document, right, lineY, 180.0, dimensionId)
        Else
            AddArrow(document, left, lineY, 180.0, dimensionId)
            AddArrow(document, right, lineY, 0.0, dimensionId)
        End If
        Dim lineLeft = If(arrowsInside, left, left - document.Style.ArrowLengthMm)
        Dim lineRight = If(arrowsInside, right, right + document.Style.ArrowLengthMm)
        If textPathAdded IsNot Nothing Then
            lineLeft = Math.Min(lineLeft, textPathAdded.Bounds.Left)
            lineRight = Math.Max(lineRight, textPathAdded.Bounds.Right)
        End If
        document.Lines.Add(
            New SheetLine(New PaperPoint2(lineLeft, lineY), New PaperPoint2(lineRight, lineY),
                          thickness, False, dimensionId))
    End Sub

    ''' <summary>
    ''' Vertical counterpart of AddProjectionHorizontalDimension. Extensions run along X from each
    ''' witness to lineX. The label is rotated 90 degrees and moved along Y by textOffsetY, and its
    ''' extent along the line is read from the rotated bounds' Height.
    ''' </summary>
    Private Sub AddProjectionVerticalDimension(document As SheetDocument,
                                               first As PaperPoint2,
                                               second As PaperPoint2,
                                               lineX As Double,
                                               textOffsetY As Double,
                                               label As String,
                                               dimensionId As String)
        Dim top = Math.Min(first.Y, second.Y)
        Dim bottom = Math.Max(first.Y, second.Y)
        Dim thickness = document.Style.ThinLineWidthMm

        AddProjectionExtension(document, first.X, first.Y, lineX, first.Y, thickness, dimensionId)
        AddProjectionExtension(document, second.X, second.Y, lineX, second.Y, thickness, dimensionId)

        Dim hasLabel = Not String.IsNullOrWhiteSpace(label)
        Dim textWidth As Double = 0.0
        If hasLabel Then
            Using textPath = paperRenderer.CreateTextPath(
                label, 0.0, 0.0, document.Style.DimensionTextHeightMm, "left", 90.0,
                document.Style.FontKey)
                textWidth = textPath.GetBounds().Height
            End Using
        End If
        Dim requiredSpan = textWidth + document.Style.ArrowLengthMm * 2.0 +
                           document.Style.TextGapMm * 2.0
        Dim textInsideSpan = bottom - top >= requiredSpan
        Dim textCenterY = If(textInsideSpan, (top + bottom) * 0.5,
                             bottom + document.Style.ArrowLengthMm +
                             document.Style.TextGapMm)
        Dim textPathAdded As SheetGlyphPath = Nothing
        If hasLabel Then
            paperRenderer.AddText(document,
                                  label,
                                  lineX - document.Style.TextGapMm,
                                  textCenterY + textOffsetY,
                                  document.Style.DimensionTextHeightMm,
                                  If(textInsideSpan, "center", "left"), 90.0, dimensionId,
                                  False, Nothing, True)
            textPathAdded = document.TextPaths(document.TextPaths.Count - 1)
        End If
        Dim arrowsInside = textInsideSpan AndAlso
                           (textPathAdded Is Nothing OrElse
                            (textPathAdded.Bounds.Top >= top AndAlso
                             textPathAdded.Bounds.Bottom <= bottom))
        If arrowsInside Then
            AddArrow(document, lineX, top, 90.0, dimensionId)
            AddArrow(document, lineX, bottom, -90.0, dimensionId)
        Else
            AddArrow(document, lineX, top, -90.0, dimensionId)
            AddArrow(document, lineX, bottom, 90.0, dimensionId)
        End If
        Dim lineTop = If(arrowsInside, top, top - document.Style.ArrowLengthMm)
        Dim lineBottom = If(arrowsInside, bottom, bottom + document.Style.ArrowLengthMm)
        If textPathAdded IsNot Nothing Then
            lineTop = Math.Min(lineTop, textPathAdded.Bounds.Top)
            lineBottom = Math.Max(lineBottom, textPathAdded.Bounds.Bottom)
        End If
        document.Lines.Add(
            New SheetLine(New PaperPoint2(lineX, lineTop), New PaperPoint2(lineX, lineBottom),
                          thickness, False, dimensionId))
    End Sub

    ''' <summary>
    ''' Draws an extension line from the witness to the dimension line, then extends it 2 units
    ''' further along the same direction by adding the unit vector times 2. Example: witness (10,
    ''' 50) and line point (10, 60) give length 10, so the line ends at (10, 62). With zero length
    ''' no overrun is added.
    ''' </summary>
    Private Shared Sub AddProjectionExtension(document As SheetDocument,
                                              witnessX As Double,
                                              witnessY As Double,
                                              lineX As Double,
                                              lineY As Double,
                                              thickness As Double,
                                              dimensionId As String)
        Dim endX = lineX
        Dim endY = lineY
        Dim deltaX = lineX - witnessX
        Dim deltaY = lineY - witnessY
        Dim deltaLength = Math.Sqrt(deltaX * deltaX + deltaY * deltaY)
        If deltaLength > 0.0 Then
            endX += deltaX / deltaLength * 2.0
            endY += deltaY / deltaLength * 2.0
        End If
        document.Lines.Add(
            New SheetLine(New PaperPoint2(witnessX, witnessY), New PaperPoint2(endX, endY),
                          thickness, False, dimensionId))
    End Sub

    ''' <summary>
    ''' Draws a leader: a line from the projected anchor to an elbow at the manual offset, an arrow
    ''' at the anchor, text past the elbow and an underline under the text. Offset X is added and
    ''' offset Y subtracted, so offset (10, 4) puts the elbow at (anchor.X + 10, anchor.Y - 4).
    ''' </summary>
    Private Sub AddProjectionLeader(document As SheetDocument,
                                    resolved As ResolvedProjectionLeader,
                                    settings As ProjectionDrawingSettings,
                                    layout As ProjectionLayout,
                                    qualityNotes As IList(Of String))
        Dim intent = resolved.Intent
        Dim viewOrigin = AnnotationViewOrigin(intent.ViewId, intent.View, layout)
        Dim anchor = ToPaper(resolved.ProjectedAnchor.U,
                             resolved.ProjectedAnchor.V,
                             viewOrigin,
                             EffectiveViewScale(settings, settings.ViewSettings(intent.ViewId)))
        Dim elbow = New PaperPoint2(anchor.X + intent.PaperManualOffset.X,
                                    anchor.Y - intent.PaperManualOffset.Y)
        Dim isZeroLeader = intent.PaperManualOffset.X = 0.0 _
                           AndAlso intent.PaperManualOffset.Y = 0.0
        ' Положительное смещение по X отправляет выноску вправо, а
        ' отрицательное — влево.  В обоих случаях текст построен
        ' зеркально относительно излома, поэтому стрелка всегда
        ' приходится на геометрию объекта.
        Dim horizontalDirection = If(intent.PaperManualOffset.X < 0.0, -1.0, 1.0)
        Dim dimensionId = "user:" & intent.AnnotationId

        ' Выноска без смещения имеет нулевой участок указателя:
        ' нулевая стрелка дала бы нечитаемый артефакт.  Пропускаем
        ' такой указатель и добавляем предупреждение, чтобы
        ' пользователь при необходимости сдвинул выноску на бумаге.
        If isZeroLeader Then
            Dim zeroLeaderWarning =
                "Выноска «" & intent.AnnotationId & "» имеет нулевой участок указателя."

            AddWarning(document, zeroLeaderWarning)
            ' The Contains check keeps qualityNotes from holding the same warning twice when the
            ' same id is drawn again; the document warning is added on every call.
            If Not qualityNotes.Contains(zeroLeaderWarning) Then
                qualityNotes.Add(zeroLeaderWarning)
            End If
        Else
            document.Lines.Add(
                New SheetLine(anchor, elbow, document.Style.ThinLineWidthMm, False, dimensionId))
            ' Atan2 of the anchor-to-elbow vector, converted to degrees, turns the arrow at the
            ' anchor along the leader.
            Dim arrowAngle = Math.Atan2(elbow.Y - anchor.Y, elbow.X - anchor.X) * 180.0 / Math.PI
            AddArrow(document, anchor.X, anchor.Y, arrowAngle, dimensionId)
        End If

        ' The text starts one gap past the elbow. Left alignment for rightward leaders and right
        ' alignment for leftward ones make it grow away from the anchor.
        Dim textX = elbow.X + horizontalDirection * document.Style.TextGapMm
        paperRenderer.AddText(document,
                              intent.Text,
                              textX,
                              elbow.Y + document.Style.TextGapMm,
                              document.Style.NoteTextHeightMm,
                              If(horizontalDirection > 0.0, "left", "right"), 0.0, dimensionId,
                              False, Nothing, True)
        Dim textPathAdded = document.TextPaths(document.TextPaths.Count - 1)
        ' The underline runs from the elbow to one gap past the text's far edge, read from the
        ' path AddText just appended.
        Dim underlineEnd = If(horizontalDirection > 0.0,
                              textPathAdded.Bounds.Right + document.Style.TextGapMm,
                              textPathAdded.Bounds.Left - document.Style.TextGapMm)
        document.Lines.Add(
            New SheetLine(elbow, New PaperPoint2(underlineEnd, elbow.Y),
                          document.Style.ThinLineWidthMm, False, dimensionId))
    End Sub

    ''' <summary>
    ''' Draws a level mark labelled with the formatted display elevation. Top views get the plan
    ''' form with a boxed label; every other view gets the side form, a V shape with a tail.
    ''' </summary>
    Private Sub AddProjectionLevelMark(document As SheetDocument,
                                       resolved As ResolvedProjectionLevelMark,
                                       settings As ProjectionDrawingSettings,
                                       layout As ProjectionLayout)
        Dim intent = resolved.Intent
        Dim viewOrigin = AnnotationViewOrigin(intent.ViewId, intent.View, layout)
        Dim anchor = ToPaper(resolved.ProjectedAnchor.U,
                             resolved.ProjectedAnchor.V,
                             viewOrigin,
                             EffectiveViewScale(settings, settings.ViewSettings(intent.ViewId)))
        Dim dimensionId = "user:" & intent.AnnotationId
        Dim label = FormatLevelElevation(resolved.DisplayElevationMetres)
        If intent.View = ProjectionKind.Top Then
            AddProjectionTopLevelMark(document,
                                      anchor,
                                      intent.PaperManualOffset,
                                      label,
                                      dimensionId)
        Else
            AddProjectionSideLevelMark(document,
                                       anchor,
                                       intent.PaperManualOffset,
                                       label,
                                       dimensionId)
        End If
    End Sub

    ''' <summary>
    ''' Draws the side level mark: two legs from the anchor, a vertical tail, and the label with an
    ''' underline from the tail. The legs reach 3/sqrt(2), about 2.12, on each axis, so each leg is
    ''' 3 long and they meet at a right angle.
    ''' </summary>
    Private Sub AddProjectionSideLevelMark(document As SheetDocument,
                                           anchor As PaperPoint2,
                                           offset As PaperPoint2,
                                           label As String,
                                           annotationId As String)
        Dim thickness = document.Style.ThinLineWidthMm
        Dim direction = 3.0 / Math.Sqrt(2.0)
        ' The mark's rise is 3 minus offset.Y, and its sign picks which way the legs open.
        ' Example: offset.Y 0 gives 3 and direction +1; offset.Y 10 gives -7 and direction -1.
        ' SideLevelAppliedRise gives the tail length used from here on.
        Dim appliedRise = 3.0 - offset.Y
        Dim verticalDirection = If(appliedRise < 0.0, -1.0, 1.0)
        Dim effectiveRise = SideLevelAppliedRise(appliedRise, verticalDirection)
        document.Lines.Add(New SheetLine(anchor,
                                         New PaperPoint2(anchor.X - direction,
                                                         anchor.Y + verticalDirection * direction),
                                         thickness, False, annotationId))
        document.Lines.Add(New SheetLine(anchor,
                                         New PaperPoint2(anchor.X + direction,
                                                         anchor.Y + verticalDirection * direction),
                                         thickness, False, annotationId))
        Dim tail = New PaperPoint2(anchor.X, anchor.Y + effectiveRise)
        document.Lines.Add(New SheetLine(anchor, tail, thickness, False, annotationId))
        ' The label follows the X offset from the anchor, while the underline starts at the tail's
        ' X (the anchor's X). So for a nonzero offset the underline also covers the horizontal gap
        ' to the text.
        Dim horizontalDirection = If(offset.X < 0.0, -1.0, 1.0)
        Dim textGap = document.Style.TextGapMm
        paperRenderer.AddText(document,
                              label,
                              anchor.X + offset.X + horizontalDirection * textGap,
                              tail.Y + textGap,
                              document.Style.NoteTextHeightMm,
                              If(horizontalDirection > 0.0, "left", "right"), 0.0, annotationId,
                              False, Nothing, True)
        Dim textPathAdded = document.TextPaths(document.TextPaths.Count - 1)
        Dim underlineEnd = If(horizontalDirection > 0.0,
                              textPathAdded.Bounds.Right + textGap,
                              textPathAdded.Bounds.Left - textGap)
        document.Lines.Add(
            New SheetLine(tail, New PaperPoint2(underlineEnd, tail.Y),
                          thickness, False, annotationId))
    End Sub

    ''' <summary>
    ''' Draws the plan level mark. With no offset it draws a small cross at the anchor, with arms
    ''' the length of ArrowHalfWidthMm. With an offset it draws a leader with an arrow at the anchor
    ''' pointing toward the moved text position. In both cases it draws a box around the label.
    ''' </summary>
    Private Sub AddProjectionTopLevelMark(document As SheetDocument,
                                          anchor As PaperPoint2,
                                          offset As PaperPoint2,
                                          label As String,
                                          annotationId As String)
        Dim textAnchor = New PaperPoint2(anchor.X + offset.X, anchor.Y - offset.Y)
        Dim thickness = document.Style.ThinLineWidthMm
        If offset.X = 0.0 AndAlso offset.Y = 0.0 Then
            Dim symbolHalfLength = document.Style.ArrowHalfWidthMm
            document.Lines.Add(New SheetLine(New PaperPoint2(anchor.X - symbolHalfLength, anchor.Y),
                                             New PaperPoint2(anchor.X + symbolHalfLength, anchor.Y),
                                             thickness, False, annotationId))
            document.Lines.Add(New SheetLine(New PaperPoint2(anchor.X, anchor.Y - symbolHalfLength),
                                             New PaperPoint2(anchor.X, anchor.Y + symbolHalfLength),
                                             thickness, False, annotationId))
        Else
            document.Lines.Add(New SheetLine(anchor, textAnchor, thickness, False, annotationId))
            Dim arrowAngle = Math.Atan2(textAnchor.Y - anchor.Y,
                                        textAnchor.X - anchor.X) * 180.0 / Math.PI
            AddArrow(document, anchor.X, anchor.Y, arrowAngle, annotationId)
        End If
        ' Text alignment follows the sign of offset.X, so the label grows away from the anchor; a
        ' zero X offset counts as rightward.
        Dim direction = If(offset.X < 0.0, -1.0, 1.0)
        Dim gap = document.Style.TextGapMm
        paperRenderer.AddText(document,
                              label,
                              textAnchor.X + direction * gap,
                              textAnchor.Y + gap,
                              document.Style.NoteTextHeightMm,
                              If(direction > 0.0, "left", "right"), 0.0, annotationId,
                              False, Nothing, True)
        Dim textBounds = document.TextPaths(document.TextPaths.Count - 1).Bounds
        ' The box is the label's bounds grown by one gap on every side, drawn as four thin lines
        ' in clockwise order from the top-left corner.
        textBounds.Inflate(CSng(gap), CSng(gap))
        document.Lines.Add(New SheetLine(New PaperPoint2(textBounds.Left, textBounds.Top),
                                         New PaperPoint2(textBounds.Right, textBounds.Top),
                                         thickness, False, annotationId))
        document.Lines.Add(New SheetLine(New PaperPoint2(textBounds.Right, textBounds.Top),
                                         New PaperPoint2(textBounds.Right, textBounds.Bottom),
                                         thickness, False, annotationId))
        document.Lines.Add(New SheetLine(New PaperPoint2(textBounds.Right, textBounds.Bottom),
                                         New PaperPoint2(textBounds.Left, textBounds.Bottom),
                                         thickness, False, annotationId))
        document.Lines.Add(New SheetLine(New PaperPoint2(textBounds.Left, textBounds.Bottom),
                                         New PaperPoint2(textBounds.Left, textBounds.Top),
                                         thickness, False, annotationId))
    End Sub

End Class
End Namespace
