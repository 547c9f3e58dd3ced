' Emits dimension lines, section-cut markers, view captions and view origins onto a SheetDocument
' for a projection sheet. The dimension helpers first measure their label with
' paperRenderer.CreateTextPath to decide whether arrows and text fit between the witness lines; if
' not, they flip the arrows outward and put the label past the maximum end. Section-cut drawing
' walks the enabled section views, finds each host view in the layout, and draws either one cut
' across the host's bounds or one short marker per beam-row part, with labels pushed outside the
' host's paper bounds. Captions and cut markers record which view owns each emitted item in
' dictionaries, and this relies on the text path just added being the last entry of
' document.TextPaths. Dimension ids are rewritten through SectionDimensionId using the
' currentSectionDimensionView field, so the ids these helpers emit depend on that field's value at
' call time.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Globalization

Namespace DrawingCore
    Partial Public NotInheritable Class ProjectionSheetRenderer
        Implements IDisposable

        ''' <summary>
        ''' True only for a view that is enabled and has no section mode. The view is looked up by
        ''' id in settings.ViewSettings.
        ''' </summary>
        Private Shared Function ViewRendersNormal(settings As ProjectionDrawingSettings, viewId As String) As Boolean
            Dim view = settings.ViewSettings(viewId)
            Return view.Enabled AndAlso view.SectionMode = ProjectionSectionMode.None
        End Function

        ''' <summary>
        ''' Overload that maps a projection kind to its canonical view id and then applies the same
        ''' check.
        ''' </summary>
        Private Shared Function ViewRendersNormal(settings As ProjectionDrawingSettings, view As ProjectionKind) As Boolean
            Return ViewRendersNormal(settings, ProjectionViewIdentity.CanonicalId(view))
        End Function

        ''' <summary>
        ''' Both section-only and beam-row section-only modes count as sections.
        ''' ProjectionSectionMode.None and any other mode do not.
        ''' </summary>
        Private Shared Function IsSectionView(view As ProjectionViewSettings) As Boolean
            Return view.SectionMode = ProjectionSectionMode.SectionOnly OrElse view.SectionMode = ProjectionSectionMode.BeamRowSectionOnly
        End Function

        ''' <summary>
        ''' On a Top-kind sheet, only a normally rendered top view enables automatic dimensions. On
        ''' other sheets, a normal front or top view is enough, and so is any enabled section view.
        ''' </summary>
        Private Shared Function HasAutomaticDimensions(settings As ProjectionDrawingSettings) As Boolean
            If settings.Kind = ProjectionKind.Top Then Return ViewRendersNormal(settings, ProjectionKind.Top)
            Return ViewRendersNormal(settings, ProjectionKind.Front) OrElse
                ViewRendersNormal(settings, ProjectionKind.Top) OrElse
                settings.Views.Any(Function(view) view.Enabled AndAlso IsSectionView(view))
        End Function

        ''' <summary>
        ''' Draws a horizontal dimension between minimumX and maximumX. Witness lines run from
        ''' witnessY to dimensionY at both ends. Then comes either the inside layout (a line, arrows
        ''' and a centred label) or, when the span is too short, the outside layout. The id is first
        ''' rewritten for the current section view. Lines and arrows get an ink id only if
        ''' AutomaticPlanDimensionInkId accepts the id, while the label always carries the rewritten
        ''' id.
        ''' </summary>
        Private Sub AddHorizontalDimension(document As SheetDocument, minimumX As Double, maximumX As Double, witnessY As Double,
                                           dimensionY As Double, label As String, dimensionId As String)
            dimensionId = SectionDimensionId(currentSectionDimensionView, dimensionId)
            Dim lineWidthMm As Double = document.Style.ThinLineWidthMm
            Dim automaticInkId = AutomaticPlanDimensionInkId(dimensionId)
            document.Lines.Add(New SheetLine(New PaperPoint2(minimumX, witnessY), New PaperPoint2(minimumX, dimensionY),
                                             lineWidthMm, False, automaticInkId))
            document.Lines.Add(New SheetLine(New PaperPoint2(maximumX, witnessY), New PaperPoint2(maximumX, dimensionY),
                                             lineWidthMm, False, automaticInkId))
            Dim labelWidthMm As Double
            Dim labelHeightMm As Double
            ' The label is traced at the origin with no rotation only to read its width. The path
            ' is disposed at once, and the visible text is added later through AddText.
            Using textPath As GraphicsPath = paperRenderer.CreateTextPath(label, 0.0, 0.0, document.Style.DimensionTextHeightMm,
                                                                          "left", 0.0, document.Style.FontKey)
                Dim textBounds As RectangleF = textPath.GetBounds()
                labelWidthMm = textBounds.Width
            End Using
            ' Despite its name, labelHeightMm is the span length the inside layout needs: label
            ' width plus two arrow lengths plus two text gaps. For example, a 6 mm label with 2.5
            ' mm arrows and 1 mm gaps needs 6 + 5 + 2 = 13 mm, so a 10 mm span takes the outside
            ' branch.
            labelHeightMm = labelWidthMm + document.Style.ArrowLengthMm * 2.0 + document.Style.TextGapMm * 2.0
            If maximumX - minimumX >= labelHeightMm Then
                document.Lines.Add(New SheetLine(New PaperPoint2(minimumX, dimensionY), New PaperPoint2(maximumX, dimensionY),
                                                 lineWidthMm, False, automaticInkId))
                ' AddArrow puts the tip at the given point and the body along the angle. So 0° at
                ' minimumX and 180° at maximumX leave both arrow bodies inside the span, with the
                ' tips on the witness lines.
                AddArrow(document, minimumX, dimensionY, 0.0, automaticInkId)
                AddArrow(document, maximumX, dimensionY, 180.0, automaticInkId)
                ' The label is centred on the span and raised one text gap in +Y from the
                ' dimension line.
                paperRenderer.AddText(document, label, (minimumX + maximumX) * 0.5, dimensionY + document.Style.TextGapMm,
                                      document.Style.DimensionTextHeightMm, "center", 0.0, dimensionId, False, Nothing, False)
            Else
                ' Outside layout: the angles are swapped so both arrow bodies lie outside the
                ' span, while the tips stay on the witness lines.
                AddArrow(document, minimumX, dimensionY, 180.0, automaticInkId)
                AddArrow(document, maximumX, dimensionY, 0.0, automaticInkId)
                ' The label starts past the right arrow plus one text gap and is left-aligned, so
                ' it grows away from the span.
                Dim labelX As Double = maximumX + document.Style.ArrowLengthMm + document.Style.TextGapMm
                paperRenderer.AddText(document, label, labelX, dimensionY + document.Style.TextGapMm,
                                      document.Style.DimensionTextHeightMm, "left", 0.0, dimensionId, False, Nothing, False)
                ' The last entry of document.TextPaths is read as the label AddText just
                ' registered. Its bounds give the label's actual right edge.
                Dim registeredTextPath As SheetGlyphPath = document.TextPaths(document.TextPaths.Count - 1)
                ' The line runs from the outer end of the left arrow (one arrow length before
                ' minimumX) through the span and under the whole label.
                document.Lines.Add(New SheetLine(New PaperPoint2(minimumX - document.Style.ArrowLengthMm, dimensionY),
                                                 New PaperPoint2(registeredTextPath.Bounds.Right, dimensionY),
                                                 lineWidthMm, False, automaticInkId))
            End If
        End Sub

        ''' <summary>
        ''' Vertical counterpart of AddHorizontalDimension. Witness lines run from witnessX to
        ''' dimensionX at minimumY and maximumY, and the label is rotated 90°.
        ''' </summary>
        Private Sub AddVerticalDimension(document As SheetDocument, minimumY As Double, maximumY As Double, witnessX As Double,
                                         dimensionX As Double, label As String, dimensionId As String)
            dimensionId = SectionDimensionId(currentSectionDimensionView, dimensionId)
            Dim lineWidthMm As Double = document.Style.ThinLineWidthMm
            Dim automaticInkId = AutomaticPlanDimensionInkId(dimensionId)
            document.Lines.Add(New SheetLine(New PaperPoint2(witnessX, minimumY), New PaperPoint2(dimensionX, minimumY),
                                             lineWidthMm, False, automaticInkId))
            document.Lines.Add(New SheetLine(New PaperPoint2(witnessX, maximumY), New PaperPoint2(dimensionX, maximumY),
                                             lineWidthMm, False, automaticInkId))
            Dim labelWidthMm As Double
            Dim labelHeightMm As Double
            Using textPath As GraphicsPath = paperRenderer.CreateTextPath(label, 0.0, 0.0, document.Style.DimensionTextHeightMm,
                                                                          "left", 90.0, document.Style.FontKey)
                Dim textBounds As RectangleF = textPath.GetBounds()
                ' With a 90° rotation the text's length lies along Y, so the bounds' Height serves
                ' as the label length.
                labelWidthMm = textBounds.Height
            End Using
            labelHeightMm = labelWidthMm + document.Style.ArrowLengthMm * 2.0 + document.Style.TextGapMm * 2.0
            ' Same fit rule as the horizontal case, measured along Y.
            If maximumY - minimumY >= labelHeightMm Then
                document.Lines.Add(New SheetLine(New PaperPoint2(dimensionX, minimumY), New PaperPoint2(dimensionX, maximumY),
                                                 lineWidthMm, False, automaticInkId))
                ' A 90° arrow at minimumY and a -90° arrow at maximumY put both bodies inside the
                ' span, with the tips on the witness lines.
                AddArrow(document, dimensionX, minimumY, 90.0, automaticInkId)
                AddArrow(document, dimensionX, maximumY, -90.0, automaticInkId)
                ' The rotated label is centred on the span and set one text gap in -X from the
                ' dimension line.
                paperRenderer.AddText(document, label, dimensionX - document.Style.TextGapMm, (minimumY + maximumY) * 0.5,
                                      document.Style.DimensionTextHeightMm, "center", 90.0, dimensionId, False, Nothing, False)
            Else
                ' Outside layout mirrors the horizontal one: the arrows are flipped to lie outside
                ' the span, and the label sits beyond maximumY.
                AddArrow(document, dimensionX, minimumY, -90.0, automaticInkId)
                AddArrow(document, dimensionX, maximumY, 90.0, automaticInkId)
                Dim labelY As Double = maximumY + document.Style.ArrowLengthMm + document.Style.TextGapMm
                paperRenderer.AddText(document, label, dimensionX - document.Style.TextGapMm, labelY,
                                      document.Style.DimensionTextHeightMm, "left", 90.0, dimensionId, False, Nothing, False)
                Dim registeredTextPath As SheetGlyphPath = document.TextPaths(document.TextPaths.Count - 1)
                ' The line starts one arrow length before minimumY and ends at the bottom of the
                ' label's registered bounds.
                document.Lines.Add(New SheetLine(New PaperPoint2(dimensionX, minimumY - document.Style.ArrowLengthMm),
                                                 New PaperPoint2(dimensionX, registeredTextPath.Bounds.Bottom),
                                                 lineWidthMm, False, automaticInkId))
            End If
        End Sub

        ''' <summary>
        ''' Returns the id itself only for the listed prefixes or exact names, and Nothing
        ''' otherwise, including for null or empty input. Any id already rewritten by
        ''' SectionDimensionId starts with "section-view:", so it passes whatever its inner id is.
        ''' </summary>
        Private Shared Function AutomaticPlanDimensionInkId(value As String) As String
            If String.IsNullOrEmpty(value) Then Return Nothing
            If value.StartsWith("span:", StringComparison.Ordinal) OrElse
               value.StartsWith("section-view:", StringComparison.Ordinal) OrElse
               value.StartsWith("gabarit-plan-", StringComparison.Ordinal) OrElse
               value.StartsWith("pile-chain:", StringComparison.Ordinal) OrElse
               String.Equals(value, "gabarit-part-x", StringComparison.Ordinal) OrElse
               String.Equals(value, "gabarit-part-z", StringComparison.Ordinal) OrElse
               String.Equals(value, "gabarit-part-top-x", StringComparison.Ordinal) OrElse
               String.Equals(value, "gabarit-part-y", StringComparison.Ordinal) Then Return value
            Return Nothing
        End Function

        ''' <summary>
        ''' The id is left unchanged when there is no view, the id is empty, or the view id equals
        ''' the canonical id for its kind. Otherwise it becomes "section-view:", the view id's
        ''' length, the view id and the original id, joined by colons. For example, view "A-A" with
        ''' "span:2" gives "section-view:3:A-A:span:2". The length field keeps the parts separable
        ''' even if the view id contains colons.
        ''' </summary>
        Private Shared Function SectionDimensionId(view As ProjectionViewSettings, legacyId As String) As String
            If view Is Nothing OrElse String.IsNullOrEmpty(legacyId) OrElse
               String.Equals(view.ViewId, ProjectionViewIdentity.CanonicalId(view.View), StringComparison.Ordinal) Then Return legacyId
            Return "section-view:" & view.ViewId.Length.ToString(CultureInfo.InvariantCulture) & ":" & view.ViewId & ":" & legacyId
        End Function

        ''' <summary>
        ''' Adds a filled triangle with its tip at (x, y) and its base one arrow length away along
        ''' angleDegrees, spreading half-width to each side along the normal. For example, angle 0
        ''' at (10, 5) with length 3 and half-width 1 gives (10,5), (13,6) and (13,4).
        ''' </summary>
        Private Shared Sub AddArrow(document As SheetDocument, x As Double, y As Double, angleDegrees As Double, Optional dimensionId As String = Nothing)
            Dim radians = angleDegrees * System.Math.PI / 180.0
            Dim directionX = System.Math.Cos(radians)
            Dim directionY = System.Math.Sin(radians)
            Dim normalX = -directionY
            Dim normalY = directionX
            Dim lengthMm = document.Style.ArrowLengthMm
            Dim halfWidthMm = document.Style.ArrowHalfWidthMm
            document.Polygons.Add(New SheetPolygon(New PaperPoint2() {
                New PaperPoint2(x, y),
                New PaperPoint2(x + directionX * lengthMm + normalX * halfWidthMm, y + directionY * lengthMm + normalY * halfWidthMm),
                New PaperPoint2(x + directionX * lengthMm - normalX * halfWidthMm, y + directionY * lengthMm - normalY * halfWidthMm)},
                dimensionId))
        End Sub

        ''' <summary>
        ''' For each enabled section view, finds its host through SectionCutHostViewId and skips it
        ''' if the host is disabled or has no layout bounds. Beam-row sections are handed to
        ''' AddBeamRowSectionCutMarkers. Every other section maps LocalCoordinateMetres into the
        ''' host's paper space and draws one cut spanning the host bounds. sectionCutOwners may be
        ''' Nothing, in which case no owners are recorded.
        ''' </summary>
        Private Sub AddSectionCutMarkers(document As SheetDocument, settings As ProjectionDrawingSettings, layout As ProjectionLayout,
                                         viewGeometry As ProjectionViewGeometryCatalog,
                                         Optional sectionCutOwners As IDictionary(Of String, ProjectionAnnotationInteractionOwner) = Nothing)
            For Each sectionView As ProjectionViewSettings In settings.Views
                If Not sectionView.Enabled OrElse sectionView.SectionMode = ProjectionSectionMode.None Then Continue For
                Dim hostView As ProjectionViewSettings = settings.ViewSettings(sectionView.SectionCutHostViewId)
                If Not hostView.Enabled OrElse Not layout.ViewHasBounds(hostView.ViewId, hostView.View) Then Continue For
                Dim origin = layout.ViewOrigin(hostView.ViewId, hostView.View)
                Dim planBounds = layout.ViewBounds(hostView.ViewId, hostView.View)
                ' The scale comes from the host view, because the cut is drawn in the host's paper
                ' coordinates.
                Dim scale = EffectiveViewScale(settings, hostView)
                If sectionView.SectionMode = ProjectionSectionMode.BeamRowSectionOnly Then
                    AddBeamRowSectionCutMarkers(document, origin, planBounds, scale, viewGeometry(sectionView.ViewId).BeamRowGeometry,
                                                sectionView.SectionDesignation, sectionCutOwners, hostView)
                    Continue For
                End If
                Dim coordinate As Double
                Dim horizontal As Boolean
                Dim arrowDirection As Double
                ' A front cut on a top host is horizontal at local V with arrows toward +Y. A
                ' front cut on any other host is vertical at the negated local U with arrows
                ' toward -X. A left cut is vertical at +U with arrows toward +X. A top cut is
                ' horizontal at V with arrows toward -Y. Any other kind throws.
                Select Case sectionView.View
                    Case ProjectionKind.Front
                        If hostView.View = ProjectionKind.Top Then
                            coordinate = ToPaper(0.0, sectionView.LocalCoordinateMetres, origin, scale).Y
                            horizontal = True
                            arrowDirection = 1.0
                        Else
                            coordinate = ToPaper(-sectionView.LocalCoordinateMetres, 0.0, origin, scale).X
                            horizontal = False
                            arrowDirection = -1.0
                        End If
                    Case ProjectionKind.Left
                        coordinate = ToPaper(sectionView.LocalCoordinateMetres, 0.0, origin, scale).X
                        horizontal = False
                        arrowDirection = 1.0
                    Case ProjectionKind.Top
                        coordinate = ToPaper(0.0, sectionView.LocalCoordinateMetres, origin, scale).Y
                        horizontal = True
                        arrowDirection = -1.0
                    Case Else
                        Throw New ArgumentOutOfRangeException(NameOf(sectionView))
                End Select
                ' The base cut id for the kind is rewritten for section views whose id is not the
                ' canonical one. This keeps several sections of the same kind on distinct ids.
                Dim dimensionId = SectionDimensionId(sectionView, SectionCutDimensionId(sectionView.View))
                AddSectionCutMarker(document, planBounds, coordinate, horizontal, dimensionId, sectionView.SectionDesignation, arrowDirection)
                RegisterSectionCutOwner(sectionCutOwners, dimensionId, hostView)
            Next
        End Sub

        ''' <summary>
        ''' Fixed base id for each cut kind. The same id tags the cut's line, arrows and both
        ''' labels.
        ''' </summary>
        Private Shared Function SectionCutDimensionId(view As ProjectionKind) As String
            Select Case view
                Case ProjectionKind.Front : Return "section-cut:1-1"
                Case ProjectionKind.Left : Return "section-cut:2-2"
                Case ProjectionKind.Top : Return "section-cut:3-3"
                Case Else : Throw New ArgumentOutOfRangeException(NameOf(view))
            End Select
        End Function

        ''' <summary>
        ''' Does nothing when owners is Nothing. It assigns through the indexer, so a repeated id
        ''' overwrites the earlier owner instead of throwing.
        ''' </summary>
        Private Shared Sub RegisterSectionCutOwner(owners As IDictionary(Of String, ProjectionAnnotationInteractionOwner),
                                                   dimensionId As String,
                                                   hostView As ProjectionViewSettings)
            If owners IsNot Nothing Then
                owners(dimensionId) = New ProjectionAnnotationInteractionOwner(hostView.ViewId, hostView.View)
            End If
        End Sub

        ''' <summary>
        ''' Draws one short marker per part, from TopMarkerStart to TopMarkerEnd in top-view
        ''' coordinates, each under its own id. The label is then placed only twice: beside the
        ''' endpoint with the smallest U and beside the one with the largest U. Missing or empty
        ''' geometry returns before anything is drawn, which guarantees minimumPoint and
        ''' maximumPoint are set when the labels are placed.
        ''' </summary>
        Private Sub AddBeamRowSectionCutMarkers(document As SheetDocument, topOrigin As PaperPoint2, topPaperBounds As RectangleF,
                                                topScale As Double, rowGeometry As BeamRowSectionGeometry, label As String,
                                                sectionCutOwners As IDictionary(Of String, ProjectionAnnotationInteractionOwner),
                                                hostView As ProjectionViewSettings)
            If rowGeometry Is Nothing OrElse rowGeometry.Parts.Count = 0 Then Return
            Dim minimumPart As BeamRowSectionPart = Nothing
            Dim maximumPart As BeamRowSectionPart = Nothing
            Dim minimumPoint As ViewPoint2 = Nothing
            Dim maximumPoint As ViewPoint2 = Nothing
            For Each part In rowGeometry.Parts
                Dim dimensionId = RowSectionCutId(rowGeometry.RowNumber, part)
                RegisterSectionCutOwner(sectionCutOwners, dimensionId, hostView)
                Dim startPoint = ToPaper(part.TopMarkerStart.U, part.TopMarkerStart.V, topOrigin, topScale)
                Dim endPoint = ToPaper(part.TopMarkerEnd.U, part.TopMarkerEnd.V, topOrigin, topScale)
                document.Lines.Add(New SheetLine(startPoint, endPoint, document.Style.ThinLineWidthMm, False, dimensionId))
                ' Both end arrows point toward +Y, with style sizes floored at 2 mm length and 0.8
                ' mm half-width.
                AddSectionDirectionArrow(document, startPoint.X, startPoint.Y, 0.0, 1.0, System.Math.Max(2.0, document.Style.ArrowLengthMm),
                                         System.Math.Max(0.8, document.Style.ArrowHalfWidthMm), dimensionId)
                AddSectionDirectionArrow(document, endPoint.X, endPoint.Y, 0.0, 1.0, System.Math.Max(2.0, document.Style.ArrowLengthMm),
                                         System.Math.Max(0.8, document.Style.ArrowHalfWidthMm), dimensionId)
                ' Both ends of every part are scanned. The comparisons are strict, so on a tie in
                ' U the first point found keeps the role.
                For Each point In {part.TopMarkerStart, part.TopMarkerEnd}
                    If minimumPoint Is Nothing OrElse point.U < minimumPoint.U Then
                        minimumPoint = point
                        minimumPart = part
                    End If
                    If maximumPoint Is Nothing OrElse point.U > maximumPoint.U Then
                        maximumPoint = point
                        maximumPart = part
                    End If
                Next
            Next
            ' The initial label offset from the extreme point is one text height plus two text
            ' gaps.
            Dim labelGapMm As Double = document.Style.DimensionTextHeightMm + document.Style.TextGapMm * 2.0
            Dim minimumPaper = ToPaper(minimumPoint.U, minimumPoint.V, topOrigin, topScale)
            Dim maximumPaper = ToPaper(maximumPoint.U, maximumPoint.V, topOrigin, topScale)
            Dim minimumTextX = minimumPaper.X - labelGapMm
            Dim maximumTextX = maximumPaper.X + labelGapMm
            ' Clearance from the top view's paper bounds is one text gap plus half the visible
            ' line width, so labels clear the outline stroke.
            Dim textGapToOuterEdgeMm As Double = document.Style.TextGapMm + document.Style.VisibleLineWidthMm * 0.5
            Using minimumPath As GraphicsPath = paperRenderer.CreateTextPath(label, minimumTextX, minimumPaper.Y,
                                                                            document.Style.DimensionTextHeightMm, "center",
                                                                            0.0, document.Style.FontKey)
                Dim minimumBounds As RectangleF = minimumPath.GetBounds()
                Dim minimumEdge = topPaperBounds.Left - textGapToOuterEdgeMm
                ' If the left label's right side still crosses the clearance edge, it is shifted
                ' left by the overlap. For example, a right side at 52 against an edge at 49.4
                ' moves the label 2.6 mm left.
                If minimumBounds.Right > minimumEdge Then minimumTextX -= minimumBounds.Right - minimumEdge
            End Using
            Using maximumPath As GraphicsPath = paperRenderer.CreateTextPath(label, maximumTextX, maximumPaper.Y,
                                                                            document.Style.DimensionTextHeightMm, "center",
                                                                            0.0, document.Style.FontKey)
                Dim maximumBounds As RectangleF = maximumPath.GetBounds()
                Dim maximumEdge = topPaperBounds.Right + textGapToOuterEdgeMm
                ' Mirror of the left case: the right label is shifted right until its left side
                ' clears the edge.
                If maximumBounds.Left < maximumEdge Then maximumTextX += maximumEdge - maximumBounds.Left
            End Using
            ' Each label takes the id of the part that supplied its extreme point, so it is
            ' grouped with that part's marker.
            paperRenderer.AddText(document, label, minimumTextX, minimumPaper.Y, document.Style.DimensionTextHeightMm, "center", 0.0,
                                  RowSectionCutId(rowGeometry.RowNumber, minimumPart), False, Nothing, False)
            paperRenderer.AddText(document, label, maximumTextX, maximumPaper.Y, document.Style.DimensionTextHeightMm, "center", 0.0,
                                  RowSectionCutId(rowGeometry.RowNumber, maximumPart), False, Nothing, False)
        End Sub

        ''' <summary>
        ''' Builds "section-cut:1-1:row:&lt;row&gt;:span:&lt;span&gt;:&lt;RawElementId&gt;" using
        ''' invariant culture, so the digits do not vary with locale. For example, row 2, span 3 and
        ''' element "B7" give "section-cut:1-1:row:2:span:3:B7".
        ''' </summary>
        Private Shared Function RowSectionCutId(rowNumber As Integer, part As BeamRowSectionPart) As String
            Return "section-cut:1-1:row:" & rowNumber.ToString(CultureInfo.InvariantCulture) _
                & ":span:" & part.SpanNumber.ToString(CultureInfo.InvariantCulture) & ":" & part.RawElementId
        End Function

        ''' <summary>
        ''' Draws a thin cut line across the full plan bounds. At both ends it adds open arrows
        ''' pointing perpendicular to the line in the arrowDirection sense. The label is placed
        ''' twice outside the bounds. Arrow sizes are floored at 2 mm length and 0.8 mm half-width.
        ''' </summary>
        Private Sub AddSectionCutMarker(document As SheetDocument, planBounds As RectangleF, coordinate As Double, horizontal As Boolean,
                                        dimensionId As String, label As String, Optional arrowDirection As Double = 1.0)
            Dim lineWidthMm As Double = document.Style.ThinLineWidthMm
            Dim arrowLengthMm = System.Math.Max(2.0, document.Style.ArrowLengthMm)
            Dim arrowHalfWidthMm = System.Math.Max(0.8, document.Style.ArrowHalfWidthMm)
            Dim labelGapMm As Double = document.Style.DimensionTextHeightMm + document.Style.TextGapMm * 2.0
            Dim textGapToOuterEdgeMm As Double = document.Style.TextGapMm + document.Style.VisibleLineWidthMm * 0.5
            If horizontal Then
                document.Lines.Add(New SheetLine(New PaperPoint2(planBounds.Left, coordinate), New PaperPoint2(planBounds.Right, coordinate),
                                                lineWidthMm, False, dimensionId))
                AddSectionDirectionArrow(document, planBounds.Left, coordinate, 0.0, arrowDirection, arrowLengthMm, arrowHalfWidthMm, dimensionId)
                AddSectionDirectionArrow(document, planBounds.Right, coordinate, 0.0, arrowDirection, arrowLengthMm, arrowHalfWidthMm, dimensionId)
                ' Each label starts labelGapMm outside the bounds. It is then pushed further out
                ' only if its measured text would come closer than textGapToOuterEdgeMm to the
                ' bounds.
                Dim leftTextX = planBounds.Left - labelGapMm
                Dim rightTextX = planBounds.Right + labelGapMm
                Using leftPath As GraphicsPath = paperRenderer.CreateTextPath(label, leftTextX, coordinate,
                                                                             document.Style.DimensionTextHeightMm, "center",
                                                                             0.0, document.Style.FontKey)
                    Dim leftBounds As RectangleF = leftPath.GetBounds()
                    Dim leftEdge = planBounds.Left - textGapToOuterEdgeMm
                    If leftBounds.Right > leftEdge Then leftTextX -= leftBounds.Right - leftEdge
                End Using
                Using rightPath As GraphicsPath = paperRenderer.CreateTextPath(label, rightTextX, coordinate,
                                                                              document.Style.DimensionTextHeightMm, "center",
                                                                              0.0, document.Style.FontKey)
                    Dim rightBounds As RectangleF = rightPath.GetBounds()
                    Dim rightEdge = planBounds.Right + textGapToOuterEdgeMm
                    If rightBounds.Left < rightEdge Then rightTextX += rightEdge - rightBounds.Left
                End Using
                paperRenderer.AddText(document, label, leftTextX, coordinate, document.Style.DimensionTextHeightMm, "center", 0.0, dimensionId, False, Nothing, False)
                paperRenderer.AddText(document, label, rightTextX, coordinate, document.Style.DimensionTextHeightMm, "center", 0.0, dimensionId, False, Nothing, False)
            Else
                ' Vertical cut: the same steps along Y, with labels above and below the bounds.
                ' The text is still unrotated.
                document.Lines.Add(New SheetLine(New PaperPoint2(coordinate, planBounds.Top), New PaperPoint2(coordinate, planBounds.Bottom),
                                                lineWidthMm, False, dimensionId))
                AddSectionDirectionArrow(document, coordinate, planBounds.Top, arrowDirection, 0.0, arrowLengthMm, arrowHalfWidthMm, dimensionId)
                AddSectionDirectionArrow(document, coordinate, planBounds.Bottom, arrowDirection, 0.0, arrowLengthMm, arrowHalfWidthMm, dimensionId)
                Dim topTextY = planBounds.Top - labelGapMm
                Dim bottomTextY = planBounds.Bottom + labelGapMm
                Using topPath As GraphicsPath = paperRenderer.CreateTextPath(label, coordinate, topTextY,
                                                                            document.Style.DimensionTextHeightMm, "center",
                                                                            0.0, document.Style.FontKey)
                    Dim topBounds As RectangleF = topPath.GetBounds()
                    Dim topEdge = planBounds.Top - textGapToOuterEdgeMm
                    ' The overlap is measured from the real glyph bounds, so taller text moves
                    ' further away.
                    If topBounds.Bottom > topEdge Then topTextY -= topBounds.Bottom - topEdge
                End Using
                Using bottomPath As GraphicsPath = paperRenderer.CreateTextPath(label, coordinate, bottomTextY,
                                                                               document.Style.DimensionTextHeightMm, "center",
                                                                               0.0, document.Style.FontKey)
                    Dim bottomBounds As RectangleF = bottomPath.GetBounds()
                    Dim bottomEdge = planBounds.Bottom + textGapToOuterEdgeMm
                    If bottomBounds.Top < bottomEdge Then bottomTextY += bottomEdge - bottomBounds.Top
                End Using
                paperRenderer.AddText(document, label, coordinate, topTextY, document.Style.DimensionTextHeightMm, "center", 0.0, dimensionId, False, Nothing, False)
                paperRenderer.AddText(document, label, coordinate, bottomTextY, document.Style.DimensionTextHeightMm, "center", 0.0, dimensionId, False, Nothing, False)
            End If
        End Sub

        ''' <summary>
        ''' Adds an open arrowhead of two strokes, from the tip (base plus direction times length)
        ''' back to base plus and minus normal times halfWidth, with no stroke across the base. The
        ''' direction is not normalised, so callers pass unit vectors. For example, base (0,0),
        ''' direction (0,1), length 2 and half-width 0.8 give tip (0,2) with strokes to (-0.8,0) and
        ''' (0.8,0).
        ''' </summary>
        Private Shared Sub AddSectionDirectionArrow(document As SheetDocument, baseX As Double, baseY As Double,
                                                    directionX As Double, directionY As Double, length As Double, halfWidth As Double,
                                                    dimensionId As String)
            Dim tipX = baseX + directionX * length
            Dim tipY = baseY + directionY * length
            Dim normalX = -directionY
            Dim normalY = directionX
            document.Lines.Add(New SheetLine(New PaperPoint2(tipX, tipY), New PaperPoint2(baseX + normalX * halfWidth, baseY + normalY * halfWidth),
                                             document.Style.ThinLineWidthMm, False, dimensionId))
            document.Lines.Add(New SheetLine(New PaperPoint2(tipX, tipY), New PaperPoint2(baseX - normalX * halfWidth, baseY - normalY * halfWidth),
                                             document.Style.ThinLineWidthMm, False, dimensionId))
        End Sub

        ''' <summary>
        ''' Adds the top view's scale to the plan caption under the SPDS title profile, or when any
        ''' enabled view overrides its scale denominator. This is the same condition AddCaptions
        ''' uses for includeCaptionScale.
        ''' </summary>
        Private Shared Function PlanCaptionText(document As SheetDocument, settings As ProjectionDrawingSettings) As String
            Dim caption = "План"
            If document.RenderSpec.TitleProfile = SheetTitleProfile.Spds OrElse
               settings.Views.Any(Function(view) view.Enabled AndAlso view.ScaleDenominatorOverride.HasValue) Then
                caption &= " · М 1:" & ScaleLabel(EffectiveViewScale(settings, ProjectionKind.Top))
            End If
            Return caption
        End Function

        ''' <summary>
        ''' Places the captions and returns a map from each caption's glyph path to its owning view.
        ''' The map is keyed by reference, so two paths with equal content stay separate entries.
        ''' There are three cases: a Top-kind sheet, a sheet where a view beyond the first three is
        ''' enabled, and otherwise the fixed front, top and left captions.
        ''' </summary>
        Private Function AddCaptions(document As SheetDocument, settings As ProjectionDrawingSettings, layout As ProjectionLayout,
                                     planAnnotationBottom As Double) As IReadOnlyDictionary(Of SheetGlyphPath, ProjectionAnnotationInteractionOwner)
            Dim captionOwners As New Dictionary(Of SheetGlyphPath, ProjectionAnnotationInteractionOwner)(SheetGlyphPathReferenceComparer.Instance)
            Dim includeCaptionScale = document.RenderSpec.TitleProfile = SheetTitleProfile.Spds OrElse
                                      settings.Views.Any(Function(view) view.Enabled AndAlso view.ScaleDenominatorOverride.HasValue)
            If settings.Kind = ProjectionKind.Top Then
                ' A Top-kind sheet with no top bounds returns the empty map.
                If Not document.ViewBounds.ContainsKey(ProjectionKind.Top) Then Return captionOwners
                AddCaption(document, PlanCaptionText(document, settings), layout.TopPaperBounds, True, planAnnotationBottom)
                RegisterLastCaptionOwner(document, captionOwners, settings.ViewSettings(ProjectionKind.Top))
                Return captionOwners
            End If

            ' The first three entries of settings.Views are treated as the basic views. If any
            ' later entry is enabled, every view with bounds in ViewBoundsById is captioned, in
            ' list order.
            If settings.Views.Skip(3).Any(Function(view) view.Enabled) Then
                Dim placedCaptionBounds As New List(Of RectangleF)()
                For Each view In settings.Views
                    Dim viewBounds As RectangleF = Nothing
                    If Not document.ViewBoundsById.TryGetValue(view.ViewId, viewBounds) Then Continue For
                    Dim caption = ViewCaption(view, If(includeCaptionScale, New Double?(EffectiveViewScale(settings, view)), Nothing))
                    ' The bounds of captions already placed are passed along, so each caption's Y
                    ' can account for the earlier ones. Order in settings.Views therefore decides
                    ' which caption yields.
                    Dim captionY = CalculateExtraViewCaptionY(document, caption, viewBounds, placedCaptionBounds)
                    paperRenderer.AddText(document, caption, viewBounds.Left + viewBounds.Width * 0.5, captionY,
                                          document.Style.NoteTextHeightMm, "center", 0.0, Nothing, True, Nothing, False)
                    Dim registeredTextPath As SheetGlyphPath = document.TextPaths(document.TextPaths.Count - 1)
                    ' Add throws on a duplicate key. Under the reference comparer, that happens
                    ' only if the same path object is registered twice.
                    captionOwners.Add(registeredTextPath, New ProjectionAnnotationInteractionOwner(view.ViewId, view.View))
                    placedCaptionBounds.Add(registeredTextPath.Bounds)
                Next
                Return captionOwners
            End If

            ' Fallback layout: front, top and left captions in that order, each only if the
            ' document has bounds for that kind. Nothing is passed where the plan case passes
            ' planAnnotationBottom.
            If document.ViewBounds.ContainsKey(ProjectionKind.Front) Then
                AddCaption(document, ViewCaption(settings.ViewSettings(ProjectionKind.Front),
                                                 If(includeCaptionScale, New Double?(EffectiveViewScale(settings, ProjectionKind.Front)), Nothing)),
                           layout.FrontPaperBounds, True, Nothing)
                RegisterLastCaptionOwner(document, captionOwners, settings.ViewSettings(ProjectionKind.Front))
            End If
            If document.ViewBounds.ContainsKey(ProjectionKind.Top) Then
                AddCaption(document, ViewCaption(settings.ViewSettings(ProjectionKind.Top),
                                                 If(includeCaptionScale, New Double?(EffectiveViewScale(settings, ProjectionKind.Top)), Nothing)),
                           layout.TopPaperBounds, True, Nothing)
                RegisterLastCaptionOwner(document, captionOwners, settings.ViewSettings(ProjectionKind.Top))
            End If
            If document.ViewBounds.ContainsKey(ProjectionKind.Left) Then
                AddCaption(document, ViewCaption(settings.ViewSettings(ProjectionKind.Left),
                                                 If(includeCaptionScale, New Double?(EffectiveViewScale(settings, ProjectionKind.Left)), Nothing)),
                           layout.LeftPaperBounds, True, Nothing)
                RegisterLastCaptionOwner(document, captionOwners, settings.ViewSettings(ProjectionKind.Left))
            End If
            Return captionOwners
        End Function

        ''' <summary>
        ''' Pairs the most recently added text path with the view. It must be called straight after
        ''' AddCaption, before any other text is added, or the wrong path is registered.
        ''' </summary>
        Private Shared Sub RegisterLastCaptionOwner(document As SheetDocument,
                                                    captionOwners As IDictionary(Of SheetGlyphPath, ProjectionAnnotationInteractionOwner),
                                                    view As ProjectionViewSettings)
            Dim textPath As SheetGlyphPath = document.TextPaths(document.TextPaths.Count - 1)
            captionOwners.Add(textPath, New ProjectionAnnotationInteractionOwner(view.ViewId, view.View))
        End Sub

        ''' <summary>
        ''' Copies the layout origin into the document for each view that has layout bounds. Views
        ''' without bounds get no origin.
        ''' </summary>
        Private Shared Sub AddViewOrigins(document As SheetDocument, settings As ProjectionDrawingSettings, layout As ProjectionLayout)
            For Each view In settings.Views
                If layout.ViewHasBounds(view.ViewId, view.View) Then
                    document.SetViewOrigin(view.ViewId, view.View, layout.ViewOrigin(view.ViewId, view.View))
                End If
            Next
        End Sub

    End Class
End Namespace
