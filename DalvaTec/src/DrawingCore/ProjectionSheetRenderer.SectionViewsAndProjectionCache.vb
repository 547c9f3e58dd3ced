' Turns computed section and hidden-line geometry into sheet primitives and selection data for
' orthographic views. AddSectionView converts each section contour to paper.
' AddDisplaySectionContour then draws it as arcs and lines and fills the joins between strokes
' through AddSolidStrokeJoin, after which AddSectionView hatches the closed contours and records
' pickable section segments. The pick-element helpers build frame-local bounding boxes per source
' element and add bounds for section owners that lack them. GetProjection memoizes hidden-line
' projections per presentation instance in projectionCache, keyed by an order-independent string;
' for top views it applies per-owner boundary masks, falling back to the unmasked segments with a
' quality note when a mask fails.
Namespace DrawingCore

    Partial Public NotInheritable Class ProjectionSheetRenderer
        Implements IDisposable


#Region "Completion of the orthographic view family"

        ' Complete circular runs are emitted as native sheet curves, remaining edges as lines.
        ' Each emitted stroke records its start and end tangents for the joins between strokes.
        Private Sub AddDisplaySectionContour(
            document As SheetDocument,
            contour As ProjectionSectionContourGeometry,
            origin As PaperPoint2,
            scaleDenominator As Double,
            lineWidthMm As Double)
            ' Builds the display path from the contour's model-space points; a path with no edges
            ' draws nothing and adds no joins.
            Dim path = CreateDisplaySectionPath(contour.Points, contour.Closed)
            If path.Edges.Count = 0 Then
                Return
            End If

            ' Arc runs are indexed two ways: by the edge where each run begins, so its curve is
            ' emitted once, and by every edge it covers, so those edges are not drawn again as
            ' lines. Indices wrap with Mod, so on a closed path of six edges a three-edge run
            ' starting at edge 5 covers edges 5, 0 and 1.
            Dim arcRuns = CreateDisplaySectionArcRuns(path)
            Dim arcRunsByStart = New Dictionary(Of Integer, DisplaySectionArcRun)()
            Dim arcRunByEdge(path.Edges.Count - 1) As DisplaySectionArcRun
            For Each run In arcRuns
                ' Dictionary.Add throws if two runs report the same start edge.
                arcRunsByStart.Add(run.StartEdgeIndex, run)
                For offset = 0 To run.EdgeCount - 1
                    arcRunByEdge((run.StartEdgeIndex + offset) Mod path.Edges.Count) = run
                Next
            Next

            ' Holds the stroke that draws each edge; all edges of one arc run share a single
            ' primitive instance, which the join loop uses to tell arc-internal nodes from stroke
            ' boundaries.
            Dim strokeByEdge(path.Edges.Count - 1) As DisplaySectionStrokePrimitive
            For edgeIndex = 0 To path.Edges.Count - 1
                Dim arcRun As DisplaySectionArcRun = Nothing
                If arcRunsByStart.TryGetValue(edgeIndex, arcRun) Then
                    Dim center = ToPaper(arcRun.Center.U, arcRun.Center.V, origin, scaleDenominator)
                    ' Model metres become paper millimetres at the view scale, e.g. a 0.05 m
                    ' radius at 1:10 gives 0.05 × 1000 / 10 = 5 mm.
                    Dim radius = arcRun.RadiusMetres * 1000.0 / scaleDenominator
                    ' The curve is an axis-aligned circle: U and V are perpendicular radius
                    ' vectors, and the start angle and signed sweep come straight from the run.
                    document.Curves.Add(New SheetCurve(
                        center,
                        New PaperPoint2(radius, 0.0),
                        New PaperPoint2(0.0, radius),
                        arcRun.StartAngleRadians,
                        arcRun.SweepAngleRadians,
                        lineWidthMm,
                        Nothing,
                        0.0,
                        Nothing))
                    ' The sweep sign orients the tangents along the direction of travel, so a
                    ' clockwise run yields reversed tangents.
                    Dim sweepSign = Math.Sign(arcRun.SweepAngleRadians)
                    ' The stroke's end point is the last node of the run's final edge, found with
                    ' wrap-around on closed paths.
                    Dim lastEdge = path.Edges((edgeIndex + arcRun.EdgeCount - 1) Mod path.Edges.Count)
                    Dim primitive = New DisplaySectionStrokePrimitive(
                        ToPaper(path.Edges(edgeIndex).FirstNode.Point.U, path.Edges(edgeIndex).FirstNode.Point.V, origin, scaleDenominator),
                        ToPaper(lastEdge.LastNode.Point.U, lastEdge.LastNode.Point.V, origin, scaleDenominator),
                        CircleTangent(arcRun.StartAngleRadians, sweepSign),
                        CircleTangent(arcRun.StartAngleRadians + arcRun.SweepAngleRadians, sweepSign))
                    For offset = 0 To arcRun.EdgeCount - 1
                        strokeByEdge((edgeIndex + offset) Mod path.Edges.Count) = primitive
                    Next
                ElseIf arcRunByEdge(edgeIndex) Is Nothing Then
                    Dim edge = path.Edges(edgeIndex)
                    Dim firstPaper = ToPaper(edge.FirstNode.Point.U, edge.FirstNode.Point.V, origin, scaleDenominator)
                    Dim lastPaper = ToPaper(edge.LastNode.Point.U, edge.LastNode.Point.V, origin, scaleDenominator)
                    document.Lines.Add(New SheetLine(firstPaper, lastPaper, lineWidthMm, False))
                    ' A straight line has the same tangent at both ends; a zero-length edge gets
                    ' Nothing, which later suppresses the joins at its nodes.
                    Dim direction = UnitPaperDirection(firstPaper, lastPaper)
                    strokeByEdge(edgeIndex) = New DisplaySectionStrokePrimitive(
                        firstPaper, lastPaper, direction, direction)
                End If
            Next

            ' Raw fallback paths keep their strokes but receive no join fills.
            If path.IsRawFallback Then
                Return
            End If
            ' Open display paths need only joins at their interior nodes. Closed display paths,
            ' including one composed of several runs, join every boundary node.
            Dim includeFirst = Not path.Closed
            ' Example: an open path with three edges and four nodes joins at nodes 1 and 2; a
            ' closed path with four edges joins at nodes 0 to 3, node 0 pairing the last edge with
            ' the first.
            Dim lastJoinIndex = If(path.Closed, path.Nodes.Count - 1, path.Nodes.Count - 2)
            For nodeIndex = If(includeFirst, 1, 0) To lastJoinIndex
                Dim incoming = strokeByEdge(
                    (nodeIndex + path.Edges.Count - 1) Mod path.Edges.Count)
                Dim outgoing = strokeByEdge(nodeIndex Mod path.Edges.Count)
                ' Nodes inside one arc run see the same primitive on both sides and are skipped,
                ' so joins appear only where separate strokes meet.
                If incoming IsNot Nothing AndAlso outgoing IsNot Nothing AndAlso
                   Not ReferenceEquals(incoming, outgoing) Then
                    AddSolidStrokeJoin(
                        document,
                        ToPaper(path.Nodes(nodeIndex).Point.U, path.Nodes(nodeIndex).Point.V, origin, scaleDenominator),
                        incoming.EndTangent,
                        outgoing.StartTangent,
                        lineWidthMm)
                End If
            Next
        End Sub

        ''' <summary>
        ''' Returns the unit vector from first to last, or Nothing when the points coincide or the
        ''' length is not finite.
        ''' </summary>
        Private Shared Function UnitPaperDirection(
                first As PaperPoint2,
                last As PaperPoint2) As PaperPoint2
            Dim du = last.X - first.X
            Dim dv = last.Y - first.Y
            Dim length = Math.Sqrt(du * du + dv * dv)
            Return If(length = 0.0 OrElse Not Finite(length),
                      Nothing,
                      New PaperPoint2(du / length, dv / length))
        End Function

        ''' <summary>
        ''' Uses the derivative of center + U·cos(a) + V·sin(a) at the start or end angle, flipped
        ''' by the sweep sign so it points along travel; returns Nothing for a null curve or a
        ''' degenerate length.
        ''' </summary>
        Private Shared Function SheetCurveTangent(curve As SheetCurve, atEnd As Boolean) As PaperPoint2
            If curve Is Nothing Then
                Return Nothing
            End If
            Dim angle = curve.StartAngleRadians + If(atEnd, curve.SweepAngleRadians, 0.0)
            Dim sweepSign = Math.Sign(curve.SweepAngleRadians)
            Dim du = (-curve.U.X * Math.Sin(angle) + curve.V.X * Math.Cos(angle)) * sweepSign
            Dim dv = (-curve.U.Y * Math.Sin(angle) + curve.V.Y * Math.Cos(angle)) * sweepSign
            Dim length = Math.Sqrt(du * du + dv * dv)
            Return If(length = 0.0 OrElse Not Finite(length), Nothing, New PaperPoint2(du / length, dv / length))
        End Function

#End Region

        ''' <summary>
        ''' Joins each consecutive pair of strokes and, for a closed path, the last stroke back to
        ''' the first; fewer than two strokes need no join.
        ''' </summary>
        Private Shared Sub AddSolidPathJoins(
            document As SheetDocument,
            strokes As IReadOnlyList(Of DisplaySectionStrokePrimitive),
            closed As Boolean,
            widthMm As Double)
            If strokes Is Nothing OrElse strokes.Count < 2 Then
                Return
            End If

            For index = 1 To strokes.Count - 1
                AddSolidPathJoin(document, strokes(index - 1), strokes(index), widthMm)
            Next
            If closed Then
                AddSolidPathJoin(document, strokes(strokes.Count - 1), strokes(0), widthMm)
            End If
        End Sub

        Private Shared Sub AddSolidPathJoin(
            document As SheetDocument,
            incoming As DisplaySectionStrokePrimitive,
            outgoing As DisplaySectionStrokePrimitive,
            widthMm As Double)
            ' A join is filled only where the incoming stroke ends within 0.000001 paper units of
            ' where the outgoing one starts; separated strokes are left unjoined.
            If incoming Is Nothing OrElse outgoing Is Nothing OrElse
               PaperDistance(incoming.Last, outgoing.First) > 0.000001 Then
                Return
            End If
            ' Apex geometry uses the actual final incoming and initial outgoing tangent of the
            ' shared stroke path, so it stays tangent-continuous on a circular arc.
            AddSolidStrokeJoin(
                document,
                outgoing.First,
                incoming.EndTangent,
                outgoing.StartTangent,
                widthMm)
        End Sub

        ' Fills the join at a vertex from the actual entry and exit tangents. A miter corner
        ' within the miter limit is filled as a quadrilateral, an over-limit join as a bevel
        ' triangle; a straight or reversing continuation adds no fill.
        Private Shared Sub AddSolidStrokeJoin(
            document As SheetDocument,
            vertex As PaperPoint2,
            incomingTangent As PaperPoint2,
            outgoingTangent As PaperPoint2,
            widthMm As Double,
            Optional miterLimit As Double = 4.0)
            ' Missing geometry or a non-positive or non-finite width adds nothing.
            If document Is Nothing OrElse vertex Is Nothing OrElse
               incomingTangent Is Nothing OrElse outgoingTangent Is Nothing OrElse
               Not Finite(widthMm) OrElse widthMm <= 0.0 Then
                Return
            End If
            Dim inputLength = Math.Sqrt(incomingTangent.X * incomingTangent.X +
                                        incomingTangent.Y * incomingTangent.Y)
            Dim outputLength = Math.Sqrt(outgoingTangent.X * outgoingTangent.X +
                                         outgoingTangent.Y * outgoingTangent.Y)
            If inputLength = 0.0 OrElse outputLength = 0.0 OrElse
               Not Finite(inputLength) OrElse Not Finite(outputLength) Then
                Return
            End If
            ' Tangents are normalised here, so callers may pass vectors of any non-zero length.
            Dim ix = incomingTangent.X / inputLength
            Dim iy = incomingTangent.Y / inputLength
            Dim ox = outgoingTangent.X / outputLength
            Dim oy = outgoingTangent.Y / outputLength

            ' The cross product gives the turn direction and the dot product the turn angle. A
            ' near-collinear turn (cross within SectionCoordinateClearance) or an almost fully
            ' reversed direction adds no fill.
            Dim cross = ix * oy - iy * ox
            Dim dot = ix * ox + iy * oy
            If Math.Abs(cross) <= SectionCoordinateClearance OrElse
               dot <= -0.99999999 Then
                Return
            End If

            ' side selects the outer side of the turn: for a left turn (cross > 0) the normals
            ' point to the right of each direction, where the gap between the stroke edges opens.
            Dim side = If(cross > 0.0, 1.0, -1.0)
            Dim half = widthMm * 0.5
            Dim inputNormalX = side * iy
            Dim inputNormalY = -side * ix
            Dim outputNormalX = side * oy
            Dim outputNormalY = -side * ox
            Dim inputPoint = New PaperPoint2(
                vertex.X + inputNormalX * half,
                vertex.Y + inputNormalY * half)
            Dim outputPoint = New PaperPoint2(
                vertex.X + outputNormalX * half,
                vertex.Y + outputNormalY * half)
            ' Solves inputPoint + t·incoming = outputPoint + s·outgoing for t by Cramer's rule,
            ' giving the intersection of the two outer stroke edges. Example: width 1, incoming
            ' (1,0), outgoing (0,1) give cross 1, inputPoint vertex+(0,−0.5), outputPoint
            ' vertex+(0.5,0), t = 0.5 and a miter at vertex+(0.5,−0.5).
            Dim rhsX = outputPoint.X - inputPoint.X
            Dim rhsY = outputPoint.Y - inputPoint.Y
            Dim inputParameter = (rhsX * oy - rhsY * ox) / cross
            Dim miterPoint = New PaperPoint2(
                inputPoint.X + inputParameter * ix,
                inputPoint.Y + inputParameter * iy)
            ' In that example the miter lies 0.707 from the vertex, below the limit of 4 × 0.5 =
            ' 2, so the quadrilateral is used; sharper turns push the miter out and switch to the
            ' bevel triangle.
            Dim miterDistance = PaperDistance(vertex, miterPoint)
            If Not Finite(miterDistance) OrElse miterDistance > miterLimit * half Then
                document.Polygons.Add(New SheetPolygon(New PaperPoint2() {
                    vertex, inputPoint, outputPoint}))
            Else
                document.Polygons.Add(New SheetPolygon(New PaperPoint2() {
                    vertex, inputPoint, miterPoint, outputPoint}))
            End If
        End Sub

        Private Sub AddSectionView(
            document As SheetDocument,
            settings As ProjectionDrawingSettings,
            geometry As ProjectionViewGeometry,
            origin As PaperPoint2,
            qualityNotes As IList(Of String),
            pickSectionSegments As IList(Of ProjectionPickSectionSegment),
            emittedSectionFeatures As ProjectionEmittedSectionFeatureCatalog)
            Dim view = geometry
            Dim paperOrigin = origin
            ' Each view diagnostic becomes a sheet warning and is added to qualityNotes once, even
            ' if several views report it.
            For Each note In view.Diagnostics
                AddWarning(document, note)
                If Not qualityNotes.Contains(note) Then
                    qualityNotes.Add(note)
                End If
            Next
            ' The view's own scale override, when present, replaces the drawing scale.
            Dim scaleDenominator = EffectiveViewScale(settings, view.Settings)

            For Each part In view.SectionParts
                Dim hatchPaths As New List(Of PaperPoint2())
                For Each contour In part.Contours
                    ' The paper points serve only the point-count checks and hatching; the drawn
                    ' outline is rebuilt from the model-space contour by AddDisplaySectionContour.
                    Dim paperPoints = contour.Points.Select(
                        Function(point) ToPaper(point.U, point.V, paperOrigin, scaleDenominator)).ToArray()
                    ' Contours with fewer than two points are neither drawn nor hatched.
                    If paperPoints.Length < 2 Then
                        Continue For
                    End If
                    AddDisplaySectionContour(
                        document,
                        contour,
                        paperOrigin,
                        scaleDenominator,
                        settings.Style.VisibleLineWidthMm)

                    ' A closed contour is both a display boundary and a hatch path.
                    ' Open contours contribute only visible display lines.
                    If contour.Closed AndAlso paperPoints.Length >= 3 Then
                        hatchPaths.Add(paperPoints)
                    End If
                Next
                ' Hatching is generated per section part from all of its closed contours together,
                ' using the thin line width and the view's hatch settings.
                If hatchPaths.Count > 0 Then
                    For Each segment In
                        SupportSheetRenderer.CreateHatchSegments(
                            hatchPaths,
                            view.Settings.SectionHatch,
                            settings.Style.ThinLineWidthMm)
                        document.Lines.Add(segment)
                    Next
                End If
            Next

            ' Pick segments are recorded only for section-only views without open contours. They
            ' come from the whole emitted catalog and are mapped to paper through each segment's
            ' canonical endpoints.
            If view.Settings.SectionMode = ProjectionSectionMode.SectionOnly AndAlso
                Not view.HasOpenContours Then
                For Each segment In emittedSectionFeatures.Segments
                    pickSectionSegments.Add(New ProjectionPickSectionSegment(
                        segment,
                        ToPaper(segment.CanonicalA.U, segment.CanonicalA.V, paperOrigin, scaleDenominator),
                        ToPaper(segment.CanonicalB.U, segment.CanonicalB.V, paperOrigin, scaleDenominator)))
                Next
            End If
        End Sub

        Private Shared Function EffectiveShowHiddenLines(
            settings As ProjectionDrawingSettings,
            view As ProjectionViewSettings) As Boolean
            ' The per-view mode overrides the global setting; an unknown enum value throws.
            Select Case view.HiddenMode
                Case ProjectionHiddenLineMode.InheritGlobal
                    Return settings.ShowHiddenLines
                Case ProjectionHiddenLineMode.Show
                    Return True
                Case ProjectionHiddenLineMode.Hide
                    Return False
                Case Else
                    Throw New ArgumentOutOfRangeException(NameOf(view))
            End Select
        End Function

        Private Shared Function EffectiveViewScale(
            settings As ProjectionDrawingSettings,
            view As ProjectionViewSettings) As Double
            ' A null override falls back to the drawing's scale denominator.
            Return If(view.ScaleDenominatorOverride, settings.ScaleDenominator)
        End Function

        Private Shared Function EffectiveViewScale(
            settings As ProjectionDrawingSettings,
            view As ProjectionKind) As Double
            ' Looks up the view's settings by kind and applies the same override rule.
            Return EffectiveViewScale(settings, settings.ViewSettings(view))
        End Function

        Private Shared Function CreatePickElements(
            frame As SourceFrame,
            models As IEnumerable(Of SourceElementSnapshot)) As List(Of ProjectionPickElement)
            ' Bounds are in the frame's local coordinates and cover every vertex of every
            ' triangle; results follow the input order.
            Dim result As New List(Of ProjectionPickElement)()
            For Each source In models
                Dim minX = Double.PositiveInfinity
                Dim maxX = Double.NegativeInfinity
                Dim minY = Double.PositiveInfinity
                Dim maxY = Double.NegativeInfinity
                Dim minZ = Double.PositiveInfinity
                Dim maxZ = Double.NegativeInfinity
                Dim hasTriangle = False

                For Each triangle In source.Triangles
                    For Each modelPoint In {triangle.A, triangle.B, triangle.C}
                        Dim point = frame.ToLocal(modelPoint)
                        minX = Math.Min(minX, point.X)
                        maxX = Math.Max(maxX, point.X)
                        minY = Math.Min(minY, point.Y)
                        maxY = Math.Max(maxY, point.Y)
                        minZ = Math.Min(minZ, point.Z)
                        maxZ = Math.Max(maxZ, point.Z)
                        hasTriangle = True
                    Next
                Next
                ' Elements without triangles have no bounds and produce no pick element.
                If hasTriangle Then
                    result.Add(New ProjectionPickElement(
                        source.Reference,
                        source.SourceRevision,
                        New ProjectionElementBounds(minX, maxX, minY, maxY, minZ, maxZ)))
                End If
            Next
            Return result
        End Function

        ' Emitted section ownership is part of the API contract: every contour segment must be
        ' attributable to exactly one selectable owner. An owner without pick bounds receives
        ' the bounds of its current host snapshot.
        Private Shared Sub AddEmittedSectionPickElements(
            result As IList(Of ProjectionPickElement),
            frame As SourceFrame,
            models As IEnumerable(Of SourceElementSnapshot),
            emittedSections As ProjectionEmittedSectionFeatureCatalog)
            ' Owners are matched by reference together with source revision, so a new revision of
            ' an element counts as a different owner.
            Dim pickOwners As New HashSet(Of SectionPickOwnerIdentity)(
                result.Select(
                    Function(value) New SectionPickOwnerIdentity(value.Reference, value.SourceRevision)))
            Dim hostsByOwner As New Dictionary(Of SectionPickOwnerIdentity, SourceElementSnapshot)()
            For Each model In models
                ' If two models share an identity, the later one wins as host.
                hostsByOwner(New SectionPickOwnerIdentity(model.Reference, model.SourceRevision)) = model
            Next

            ' Only segment owners not yet in result are processed; adding each owner afterwards
            ' means several segments of one owner add a single element.
            For Each segment In emittedSections.Segments
                Dim owner = New SectionPickOwnerIdentity(segment.Reference, segment.SourceRevision)
                If pickOwners.Contains(owner) Then
                    Continue For
                End If
                Dim host As SourceElementSnapshot = Nothing
                If Not hostsByOwner.TryGetValue(owner, host) Then
                    ' A segment whose owner is not among the current models breaks the contract
                    ' and throws.
                    Throw New InvalidOperationException(
                        "Владелец выведенного контура сечения отсутствует в текущем составе.")
                End If
                Dim ownerHostElements = CreatePickElements(frame, {host})
                ' With a single host, a count other than one means it has no triangles, so no
                ' bounds can be built and the method throws.
                If ownerHostElements.Count <> 1 Then
                    Throw New InvalidOperationException(
                        "Для владельца контура сечения не удалось построить границы выбора.")
                End If
                result.Add(ownerHostElements(0))
                pickOwners.Add(owner)
            Next
        End Sub

        ''' <summary>
        ''' Indexes pick elements by raw element id with ordinal comparison. An id seen twice stays
        ''' in the dictionary but maps to Nothing, so lookups of ambiguous ids find no element.
        ''' </summary>
        Private Shared Function CreatePickElementLookup(
            elements As IEnumerable(Of ProjectionPickElement)) As Dictionary(Of String, ProjectionPickElement)
            Dim result As New Dictionary(Of String, ProjectionPickElement)(StringComparer.Ordinal)
            For Each value In elements
                Dim rawElementId = value.Reference.RawElementId
                If result.ContainsKey(rawElementId) Then
                    result(rawElementId) = Nothing
                Else
                    result.Add(rawElementId, value)
                End If
            Next
            Return result
        End Function

        ' The cache captures geometric input only and is cleared when the presentation changes.
        ' Element order is removed before the key is built; hatching and display interpretation
        ' are deliberately outside the cache.
        Private Function GetProjection(
                presentation As ProjectionPresentationState,
                view As ProjectionViewSettings,
                visibleModels As IReadOnlyList(Of SourceElementSnapshot),
                observerSide As Integer) As SupportHiddenLineProjectionResult
            ' The cache is tied to the presentation instance by reference; any new instance, even
            ' an equal one, empties it.
            If Not ReferenceEquals(presentation, projectionPresentation) Then
                projectionPresentation = presentation
                projectionCache.Clear()
            End If

            Dim key = ProjectionCacheKey(view, visibleModels, observerSide)
            Dim projection As SupportHiddenLineProjectionResult = Nothing
            If Not projectionCache.TryGetValue(key, projection) Then
                ' An empty model set skips projection and yields only static quality notes, which
                ' are cached like any other result.
                If visibleModels.Count = 0 Then
                    projection =
                        SupportHiddenLineGeometry.CreateEmptyProjectionWithStaticQualityNotes(visibleModels)
                Else
                    projection = SupportHiddenLineGeometry.ProjectDetailed(
                        presentation.SelectedComposition.Frame,
                        visibleModels,
                        view.View,
                        observerSide,
                        True)
                    ' Top views also have boundary masks applied, and the masked result is what
                    ' gets cached.
                    If view.View = ProjectionKind.Top Then
                        projection =
                            ApplyTopBoundaryMasks(
                                presentation.SelectedComposition.Frame, visibleModels, projection)
                    End If
                End If
                ' Later calls with the same key reuse this result until the presentation instance
                ' changes.
                projectionCache.Add(key, projection)
            End If
            Return projection
        End Function

        Private Shared Function ProjectionCacheKey(
            view As ProjectionViewSettings,
            visibleModels As IEnumerable(Of SourceElementSnapshot),
            observerSide As Integer) As String
            ' Sorting a copy by reference makes the key independent of element order without
            ' touching the caller's list.
            Dim models = visibleModels.ToArray()
            Array.Sort(
                models,
                Function(left, right) ProjectionSectionElementOverride.CompareReferences(
                    left.Reference, right.Reference))

            ' Key layout: view id, view kind, observer side and model count, then for each model
            ' its scope ids, raw id, semantic key, logical kind and representation. Any input that
            ' changes the projection must appear in this key for cached results to match.
            Dim builder As New System.Text.StringBuilder()
            AppendProjectionCachePart(builder, view.ViewId)
            builder.Append("|").Append(CInt(view.View).ToString(Globalization.CultureInfo.InvariantCulture)).
                Append("|").Append(observerSide.ToString(Globalization.CultureInfo.InvariantCulture)).
                Append("|").Append(models.Length.ToString(Globalization.CultureInfo.InvariantCulture))
            For Each source In models
                Dim reference = source.Reference
                builder.Append("|")
                AppendProjectionCachePart(builder, reference.Scope.BridgeId)
                AppendProjectionCachePart(builder, reference.Scope.SupportAxisRawId)
                AppendProjectionCachePart(builder, reference.RawElementId)
                AppendProjectionCachePart(builder, reference.SemanticKey)
                AppendProjectionCachePart(builder, reference.LogicalKind)
                builder.Append(CInt(reference.Representation).
                               ToString(Globalization.CultureInfo.InvariantCulture)).Append(";")
            Next
            Return builder.ToString()
        End Function

        Private Shared Sub AppendProjectionCachePart(
                builder As System.Text.StringBuilder,
                value As String)
            ' Each part is length-prefixed, so "ab" then "c" gives "2:ab;1:c;" while "a" then "bc"
            ' gives "1:a;2:bc;", and parts cannot run together. Nothing and an empty string both
            ' give "0:;".
            Dim text = If(value, String.Empty)
            builder.Append(text.Length.ToString(Globalization.CultureInfo.InvariantCulture)).
                Append(":").Append(text).Append(";")
        End Sub

        Private Shared Function ApplyTopBoundaryMasks(
            frame As SourceFrame,
            models As IEnumerable(Of SourceElementSnapshot),
            projection As SupportHiddenLineProjectionResult) As SupportHiddenLineProjectionResult
            Dim modelArray = models.ToArray()
            ' Only models carrying a top boundary mask declare an owner; sorting the distinct ids
            ' makes the order of fallback notes deterministic.
            Dim declaredOwners =
                modelArray.
                Where(Function(item) item.TopBoundaryMask IsNot Nothing).
                Select(Function(item) item.Reference.RawElementId).
                Distinct(StringComparer.Ordinal).
                OrderBy(Function(value) value, StringComparer.Ordinal).
                ToArray()
            ' With no masks the original projection instance is returned unchanged.
            If declaredOwners.Length = 0 Then
                Return projection
            End If

            Dim segmentsByOwner =
                New Dictionary(Of String, Dictionary(Of SupportHiddenLineSegment, IReadOnlyList(Of SupportHiddenLineSegment)))(
                    StringComparer.Ordinal)
            Dim qualityNotes = New List(Of String)(projection.QualityNotes)
            For Each ownerId In declaredOwners
                ' Candidates include every model with that raw id, masked or not. Anything but
                ' exactly one candidate leaves the owner's segments untouched and adds a fallback
                ' note.
                Dim candidates = modelArray.Where(Function(item) item.Reference.RawElementId = ownerId).ToArray()
                If candidates.Length <> 1 Then
                    qualityNotes.Add(TopBoundaryFallbackNote(ownerId, "идентификатор владельца неоднозначен"))
                    Continue For
                End If
                ' Any failure inside this block, including either coverage check, becomes a
                ' fallback note and leaves that owner's segments unmasked; an owner is recorded
                ' only after both checks pass.
                Try
                    Dim boundary = LocalTopBoundary(candidates(0).TopBoundaryMask, frame)
                    Dim ownerSegments =
                        projection.Segments.Where(Function(item) item.BindingId = ownerId).ToArray()
                    Dim tolerance = TopBoundaryTolerance(boundary)
                    ' Coverage is checked before filtering, so a boundary the original hidden-line
                    ' result never drew is reported rather than masked.
                    If Not BoundaryCovered(boundary, ownerSegments, tolerance) Then
                        Throw New InvalidOperationException("исходная HLR не покрывает границу")
                    End If
                    Dim ownerCuts = New Dictionary(Of SupportHiddenLineSegment, IReadOnlyList(Of SupportHiddenLineSegment))()
                    Dim ownerOutput As New List(Of SupportHiddenLineSegment)()
                    For Each segment In ownerSegments
                        Dim cuts = FilterTopBoundarySegment(segment, boundary, tolerance)
                        ' Each original segment maps to its cut pieces; if two segments compare
                        ' equal, Dictionary.Add throws and the owner falls back.
                        ownerCuts.Add(segment, cuts)
                        ownerOutput.AddRange(cuts)
                    Next
                    If Not BoundaryCovered(boundary, ownerOutput, tolerance) Then
                        Throw New InvalidOperationException("отфильтрованная HLR не покрывает границу")
                    End If
                    segmentsByOwner.Add(ownerId, ownerCuts)
                Catch ex As Exception
                    qualityNotes.Add(TopBoundaryFallbackNote(ownerId, ex.Message))
                End Try
            Next

            Dim result As New List(Of SupportHiddenLineSegment)()
            ' Rebuilds the segment list in its original order, replacing each masked owner's
            ' segment with its cuts and passing all other segments through.
            For Each segment In projection.Segments
                Dim ownerSegments As Dictionary(Of SupportHiddenLineSegment, IReadOnlyList(Of SupportHiddenLineSegment)) = Nothing
                Dim cuts As IReadOnlyList(Of SupportHiddenLineSegment) = Nothing
                If segmentsByOwner.TryGetValue(segment.BindingId, ownerSegments) AndAlso
                   ownerSegments.TryGetValue(segment, cuts) Then
                    result.AddRange(cuts)
                Else
                    result.Add(segment)
                End If
            Next
            ' The quality notes keep the originals plus any fallback notes, with ordinal
            ' duplicates removed.
            Return New SupportHiddenLineProjectionResult(
                result,
                qualityNotes.Distinct(StringComparer.Ordinal))
        End Function

    End Class

End Namespace
