' Builds planar cut geometry for section views and turns projected hidden-line segments into sheet
' lines and pick data for other views. CreateSectionGeometry slices each model element in the
' view's local frame into 2D contours, collecting bounds and per-element diagnostics.
' CreateEmittedSectionFeatureCatalog later turns the closed contours of section-only views into
' ordered, world-anchored edge descriptors through CanonicalSectionLoop and the comparison
' helpers. AddView routes a view to the section or normal path. AddNormalView draws segments,
' applies top-plan category styles, records solid-stroke join incidents for AddHlrSolidStrokeJoins
' and fills the shared pick lists.
Imports DalvaTec.Stg

Namespace DrawingCore

    Partial Public NotInheritable Class ProjectionSheetRenderer
        Implements IDisposable

        ''' <summary>
        ''' Always returns a section geometry, even when nothing could be cut. Failures and empty or
        ''' open sections are reported only as diagnostics. The open-contour flag passed to
        ''' CreateSection is later used by CreateEmittedSectionFeatureCatalog to exclude the whole
        ''' view.
        ''' </summary>
        Private Function CreateSectionGeometry(
            capture As SourceCapture,
            view As ProjectionViewSettings) As ProjectionViewGeometry
            Dim parts As New List(Of ProjectionSectionPartGeometry)()
            Dim diagnostics As New List(Of String)()
            ' contentBounds takes every kept contour point, while cutBounds takes only points of
            ' closed loops with at least three points, so an open fragment widens the first but
            ' not the second.
            Dim contentBounds As New ViewGeometryBoundsBuilder()
            Dim cutBounds As New ViewGeometryBoundsBuilder()
            Dim hasOpenSectionContours As Boolean = False

            For Each element In capture.Elements
                ' Only model representations are cut; other representations of the same element
                ' are ignored here.
                If element.Reference.Representation <> SourceRepresentation.Model Then
                    Continue For
                End If

                ' Overrides are matched with FullReferenceEquals. An element with no matching
                ' override is cut by default, and any one of the three flags being off excludes
                ' it.
                Dim elementOverride = view.SectionElements.FirstOrDefault(Function(item) ProjectionSectionElementOverride.FullReferenceEquals(item.Reference, element.Reference))
                If elementOverride IsNot Nothing AndAlso
                        (Not elementOverride.VisibleInView OrElse Not elementOverride.IncludeInSection OrElse Not elementOverride.AllowCut) Then
                    Continue For
                End If

                ' The try is per element, so a failing transform or slice becomes a diagnostic
                ' carrying the exception message, and the remaining elements are still cut.
                Try
                    ' Triangles are taken into the capture frame's local coordinates and permuted
                    ' per view by TransformSectionPoint before slicing at the view's local
                    ' coordinate.
                    Dim localTriangles = TransformSectionTriangles(element.Triangles, capture.Frame, view.View)
                    Dim contours = SupportDrawingGeometry.Slice(localTriangles, view.LocalCoordinateMetres)
                    Dim contourGeometry As New List(Of ProjectionSectionContourGeometry)()
                    Dim elementHasOpenContour = False
                    For Each contour In contours
                        ' Only the first two components of each slice point are used, as the
                        ' view's U and V.
                        Dim points = contour.Points.Select(Function(point) New ViewPoint2(point(0), point(1))).ToArray()
                        ' A contour with fewer than two points cannot form a segment, so it is
                        ' dropped without touching the bounds or the open-contour flags.
                        If points.Length < 2 Then
                            Continue For
                        End If

                        For Each point In points
                            contentBounds.Include(point.U, point.V)
                        Next

                        contourGeometry.Add(New ProjectionSectionContourGeometry(points, contour.Closed))
                        ' A closed contour with exactly two points still goes into the part and
                        ' the content bounds, but it is neither counted as cut area nor flagged as
                        ' open.
                        If contour.Closed AndAlso points.Length >= 3 Then
                            For Each point In points
                                cutBounds.Include(point.U, point.V)
                            Next
                        ElseIf Not contour.Closed Then
                            elementHasOpenContour = True
                            hasOpenSectionContours = True
                        End If
                    Next
                    ' An element whose contours were all dropped produces no part, so there can be
                    ' fewer parts than cut elements.
                    If contourGeometry.Count > 0 Then
                        parts.Add(New ProjectionSectionPartGeometry(
                            element.Reference,
                            element.SourceRevision,
                            contourGeometry))
                    End If
                    ' Reported once per element, even when the element has several open contours.
                    If elementHasOpenContour Then
                        diagnostics.Add("Сечение элемента «" & element.Reference.RawElementId & "» содержит открытый контур; публикация заблокирована.")
                    End If
                Catch ex As Exception
                    diagnostics.Add("Сечение элемента «" & element.Reference.RawElementId & "» не построено: " & ex.Message)
                End Try
            Next

            ' Emptiness is judged from contentBounds, so a view whose only content is open
            ' contours is not reported as empty here.
            If Not contentBounds.HasPoints Then
                diagnostics.Add("Сечение вида «" & ProjectionName(view.View) & "» пусто; публикация заблокирована.")
            End If
            Return ProjectionViewGeometry.CreateSection(
                view,
                parts,
                diagnostics,
                contentBounds.CreateBounds(),
                cutBounds.CreateBounds(),
                hasOpenSectionContours)
        End Function

        ''' <summary>
        ''' Each triangle becomes a flat nine-value array holding A, then B, then C, each as
        ''' transformed X, Y, Z; this is the layout handed to SupportDrawingGeometry.Slice.
        ''' </summary>
        Private Shared Function TransformSectionTriangles(triangles As IEnumerable(Of ModelTriangle), frame As SourceFrame, view As ProjectionKind) As List(Of Double())
            Dim result As New List(Of Double())()
            For Each triangle In triangles
                Dim a = TransformSectionPoint(frame.ToLocal(triangle.A), view)
                Dim b = TransformSectionPoint(frame.ToLocal(triangle.B), view)
                Dim c = TransformSectionPoint(frame.ToLocal(triangle.C), view)
                result.Add(New Double() {a.X, a.Y, a.Z, b.X, b.Y, b.Z, c.X, c.Y, c.Z})
            Next
            Return result
        End Function

        ''' <summary>
        ''' Permutes local axes so the second component is the coordinate SectionWorldPoint treats
        ''' as the cut, and the first and third match its U and V. Front keeps (X,Y,Z) and Top gives
        ''' (X,Z,Y). Left gives (-Y,X,Z): local (2,5,7) becomes (-5,2,7), and SectionWorldPoint with
        ''' cut 2, U -5 and V 7 rebuilds local (2,5,7).
        ''' </summary>
        Private Shared Function TransformSectionPoint(point As ModelPoint3, view As ProjectionKind) As ModelPoint3
            Select Case view
                Case ProjectionKind.Front
                    Return New ModelPoint3(point.X, point.Y, point.Z)
                Case ProjectionKind.Top
                    Return New ModelPoint3(point.X, point.Z, point.Y)
                Case ProjectionKind.Left
                    Return New ModelPoint3(-point.Y, point.X, point.Z)
                ' Any other projection kind throws; inside CreateSectionGeometry that surfaces as
                ' a per-element diagnostic.
                Case Else
                    Throw New ArgumentOutOfRangeException(NameOf(view))
            End Select
        End Function

        ''' <summary>
        ''' A view contributes only when it is enabled, in section-only mode and free of open
        ''' contours, so one open contour anywhere in a view drops all of its descriptors.
        ''' Descriptors follow the enumeration order of geometry.Values.
        ''' </summary>
        Private Shared Function CreateEmittedSectionFeatureCatalog(
            frame As SourceFrame,
            geometry As ProjectionViewGeometryCatalog) As ProjectionEmittedSectionFeatureCatalog
            Dim descriptors As New List(Of ProjectionEmittedSectionContourSegment)()
            For Each view In geometry.Values
                If view.Settings.Enabled AndAlso
                        view.Settings.SectionMode = ProjectionSectionMode.SectionOnly AndAlso
                        Not view.HasOpenContours Then
                    descriptors.AddRange(CreateSectionDescriptors(frame, view.Settings, view.SectionParts))
                End If
            Next
            Return New ProjectionEmittedSectionFeatureCatalog(descriptors)
        End Function

        ''' <summary>
        ''' Emits one descriptor per edge of each canonical closed loop, including the closing edge
        ''' from the last point back to the first. Loops are sorted by canonical point sequence and
        ''' then by element reference, so contourIndex follows the geometry rather than the input
        ''' order of parts and contours.
        ''' </summary>
        Private Shared Function CreateSectionDescriptors(
            frame As SourceFrame,
            settings As ProjectionViewSettings,
            allParts As IEnumerable(Of ProjectionSectionPartGeometry)) As IEnumerable(Of ProjectionEmittedSectionContourSegment)
            Dim result As New List(Of ProjectionEmittedSectionContourSegment)()
            Dim contourIndex As Integer
            ' Each entry pairs the owning part with its canonical loop, so the reference and
            ' revision travel with the points through the sort.
            Dim loops As New List(Of Tuple(Of ProjectionSectionPartGeometry, List(Of ViewPoint2)))()
            For Each part In allParts
                ' Parts without a reference are skipped and produce no descriptors.
                If part.Reference Is Nothing Then
                    Continue For
                End If

                For Each contour In part.Contours
                    If Not contour.Closed Then
                        Continue For
                    End If

                    Dim points = CanonicalSectionLoop(contour.Points)
                    ' CanonicalSectionLoop can reduce a closed contour below three points, for
                    ' example a sliver whose vertices are all nearly collinear; such loops emit
                    ' nothing.
                    If points.Count >= 3 Then
                        loops.Add(Tuple.Create(part, points))
                    End If
                Next
            Next

            ' Ties on identical point sequences fall back to CompareReferences, so two elements
            ' with the same loop are ordered by reference.
            loops.Sort(Function(left, right)
                           Dim comparison = ComparePointSequences(left.Item2, right.Item2)
                           Return If(comparison = 0, ProjectionSectionElementOverride.CompareReferences(left.Item1.Reference, right.Item1.Reference), comparison)
                       End Function)

            For Each contour In loops
                Dim points = contour.Item2
                For index = 0 To points.Count - 1
                    Dim first = points(index)
                    ' The modulo wraps the last index to 0 and produces the closing edge, so a
                    ' three-point loop yields edges 0-1, 1-2 and 2-0.
                    Dim second = points((index + 1) Mod points.Count)
                    Dim startPoint = first
                    Dim endPoint = second
                    ' Endpoints are stored lowest-first by CompareViewPoints, so a segment reads
                    ' the same whichever way the loop runs. For example, the edge (1,1)→(0,1) is
                    ' emitted with start (0,1) and end (1,1).
                    If CompareViewPoints(startPoint, endPoint) > 0 Then
                        startPoint = second
                        endPoint = first
                    End If

                    ' Each segment carries both view-plane endpoints plus their world positions,
                    ' which SectionWorldPoint rebuilds from the view's cut coordinate.
                    result.Add(New ProjectionEmittedSectionContourSegment(
                        settings.ViewId,
                        settings.View,
                        settings.LocalCoordinateMetres,
                        contour.Item1.Reference,
                        contour.Item1.SourceRevision,
                        contourIndex,
                        index,
                        startPoint,
                        endPoint,
                        SectionWorldPoint(frame, settings.View, settings.LocalCoordinateMetres, startPoint),
                        SectionWorldPoint(frame, settings.View, settings.LocalCoordinateMetres, endPoint)))
                Next

                ' contourIndex counts emitted loops within this view only, starting at 0, and is
                ' shared by all edges of one loop; index is the edge's position in canonical
                ' order.
                contourIndex += 1
            Next

            Return result
        End Function

        ''' <summary>
        ''' Normalises a closed loop so equal shapes compare equal whatever their start vertex,
        ''' winding or redundant points. It drops nulls and a repeated closing point, collapses
        ''' consecutive duplicates and removes near-collinear vertices. It then clears negative
        ''' zeros and rotates and orients the loop to its lexicographically smallest walk.
        ''' </summary>
        Private Shared Function CanonicalSectionLoop(points As IEnumerable(Of ViewPoint2)) As List(Of ViewPoint2)
            Dim result = points.Where(Function(value) value IsNot Nothing).ToList()
            If result.Count > 1 AndAlso CompareViewPoints(result(0), result(result.Count - 1)) = 0 Then
                result.RemoveAt(result.Count - 1)
            End If

            Dim uniquePoints As New List(Of ViewPoint2)()
            For Each point In result
                If uniquePoints.Count = 0 OrElse CompareViewPoints(uniquePoints(uniquePoints.Count - 1), point) <> 0 Then
                    uniquePoints.Add(point)
                End If
            Next
            ' A second closing check is needed because the first removes only one trailing copy:
            ' A,B,A,A becomes A,B,A, and only this pass reduces it to A,B.
            If uniquePoints.Count > 1 AndAlso CompareViewPoints(uniquePoints(0), uniquePoints(uniquePoints.Count - 1)) = 0 Then
                uniquePoints.RemoveAt(uniquePoints.Count - 1)
            End If

            Dim changed = True
            ' Repeats until a pass removes nothing or fewer than three points remain. A vertex is
            ' removed when the cross product of its incoming and outgoing edges is within scale² ×
            ' FallbackAxisBulgeThreshold, where scale is the longer Manhattan edge length but at
            ' least 1. For (0,0),(1,0),(2,0),(2,1), vertex (1,0) has cross 1×0 − 0×1 = 0 and goes;
            ' an exact backtrack also gives zero.
            While changed AndAlso uniquePoints.Count >= 3
                changed = False
                ' Walking backwards keeps the lower indices valid after RemoveAt. Neighbours are
                ' taken modulo the current count, so the first and last points are also tested
                ' against each other.
                For index = uniquePoints.Count - 1 To 0 Step -1
                    Dim previous = uniquePoints((index + uniquePoints.Count - 1) Mod uniquePoints.Count)
                    Dim current = uniquePoints(index)
                    Dim following = uniquePoints((index + 1) Mod uniquePoints.Count)
                    Dim cross = (current.U - previous.U) * (following.V - current.V) -
                        (current.V - previous.V) * (following.U - current.U)
                    Dim scale = Math.Max(1.0R, Math.Max(
                        Math.Abs(current.U - previous.U) + Math.Abs(current.V - previous.V),
                        Math.Abs(following.U - current.U) + Math.Abs(following.V - current.V)))
                    If Math.Abs(cross) <= scale * scale * FallbackAxisBulgeThreshold Then
                        uniquePoints.RemoveAt(index)
                        changed = True
                    End If
                Next
            End While

            ' Loops of fewer than three points are returned without rotation;
            ' CreateSectionDescriptors discards them.
            If uniquePoints.Count < 3 Then
                Return uniquePoints
            End If

            ' value = 0R is also true for negative zero, so this stores -0 as +0 and leaves every
            ' other value unchanged.
            uniquePoints = uniquePoints.Select(
                Function(value) New ViewPoint2(
                    If(value.U = 0R, 0R, value.U),
                    If(value.V = 0R, 0R, value.V))).ToList()
            ' Finds the smallest point by U, then V. It can occur more than once, so each
            ' occurrence is tried as a start below.
            Dim first = uniquePoints(0)
            For index = 1 To uniquePoints.Count - 1
                If CompareViewPoints(uniquePoints(index), first) < 0 Then
                    first = uniquePoints(index)
                End If
            Next

            Dim bestStart = -1
            Dim bestDirection = 1
            For index = 0 To uniquePoints.Count - 1
                If CompareViewPoints(uniquePoints(index), first) <> 0 Then
                    Continue For
                End If

                ' Both directions are compared from each candidate start, and only a strictly
                ' smaller walk replaces the current best. For a square stored as
                ' (1,0),(1,1),(0,1),(0,0), the start is index 3. Forward gives (0,0),(1,0),… and
                ' backward gives (0,0),(0,1),…, so backward wins because (0,1) sorts before (1,0).
                For Each direction In New Integer() {1, -1}
                    If bestStart < 0 OrElse CompareLoopCandidates(uniquePoints, index, direction, bestStart, bestDirection) < 0 Then
                        bestStart = index
                        bestDirection = direction
                    End If
                Next
            Next

            Dim canonical = New List(Of ViewPoint2)(uniquePoints.Count)
            For offset = 0 To uniquePoints.Count - 1
                ' Adding Count before Mod keeps the index non-negative when the direction is -1.
                canonical.Add(uniquePoints((bestStart + bestDirection * offset + uniquePoints.Count) Mod uniquePoints.Count))
            Next
            Return canonical
        End Function

        ''' <summary>
        ''' Compares two full walks over the same loop point by point; 0 means the walks visit
        ''' identical points.
        ''' </summary>
        Private Shared Function CompareLoopCandidates(points As IList(Of ViewPoint2), leftStart As Integer, leftDirection As Integer, rightStart As Integer, rightDirection As Integer) As Integer
            For offset = 0 To points.Count - 1
                Dim comparison = CompareViewPoints(
                    points((leftStart + leftDirection * offset + points.Count) Mod points.Count),
                    points((rightStart + rightDirection * offset + points.Count) Mod points.Count))
                If comparison <> 0 Then
                    Return comparison
                End If
            Next

            Return 0
        End Function

        ''' <summary>
        ''' Compares point by point; when one sequence is a prefix of the other, the shorter one
        ''' sorts first.
        ''' </summary>
        Private Shared Function ComparePointSequences(left As IList(Of ViewPoint2), right As IList(Of ViewPoint2)) As Integer
            Dim count = Math.Min(left.Count, right.Count)
            For index = 0 To count - 1
                Dim comparison = CompareViewPoints(left(index), right(index))
                If comparison <> 0 Then
                    Return comparison
                End If
            Next

            Return left.Count.CompareTo(right.Count)
        End Function

        ''' <summary>
        ''' Orders by U, then V, using Double.CompareTo with no tolerance, so only exactly equal
        ''' coordinates compare equal.
        ''' </summary>
        Private Shared Function CompareViewPoints(left As ViewPoint2, right As ViewPoint2) As Integer
            Dim comparison = left.U.CompareTo(right.U)
            Return If(comparison = 0, left.V.CompareTo(right.V), comparison)
        End Function

        ''' <summary>
        ''' Rebuilds the local point from U, V and the cut coordinate using the same axis assignment
        ''' as TransformSectionPoint, then maps it into world coordinates through the frame.
        ''' </summary>
        Private Shared Function SectionWorldPoint(
            frame As SourceFrame,
            view As ProjectionKind,
            cut As Double,
            point As ViewPoint2) As ModelPoint3
            Dim local As ModelPoint3
            Select Case view
                Case ProjectionKind.Front
                    local = New ModelPoint3(point.U, cut, point.V)
                Case ProjectionKind.Top
                    local = New ModelPoint3(point.U, point.V, cut)
                Case ProjectionKind.Left
                    local = New ModelPoint3(cut, -point.U, point.V)
                Case Else
                    Throw New ArgumentOutOfRangeException(NameOf(view))
            End Select

            ' Computes world = Origin + x·XAxis + y·YAxis + z·ZAxis, written out per component.
            ' With unit axes and origin (10,0,0), local (2,5,7) becomes (12,5,7).
            Return New ModelPoint3(
                frame.Origin.X + local.X * frame.XAxis.X + local.Y * frame.YAxis.X + local.Z * frame.ZAxis.X,
                frame.Origin.Y + local.X * frame.XAxis.Y + local.Y * frame.YAxis.Y + local.Z * frame.ZAxis.Y,
                frame.Origin.Z + local.X * frame.XAxis.Z + local.Y * frame.YAxis.Z + local.Z * frame.ZAxis.Z)
        End Function

        ''' <summary>
        ''' Section views receive the emitted section catalogue and the section pick list. Other
        ''' views receive the capture, the segment, point and curve pick lists and the id lookups.
        ''' </summary>
        Private Sub AddView(
            document As SheetDocument,
            settings As ProjectionDrawingSettings,
            geometry As ProjectionViewGeometry,
            capture As SourceCapture,
            origin As PaperPoint2,
            qualityNotes As List(Of String),
            pickSegments As IList(Of ProjectionPickSegment),
            pickPoints As IList(Of ProjectionPickPoint),
            pickCurves As IList(Of ProjectionPickCurve),
            pickSectionSegments As IList(Of ProjectionPickSectionSegment),
            emittedSectionFeatures As ProjectionEmittedSectionFeatureCatalog,
            pickElementsByRawId As IDictionary(Of String, ProjectionPickElement),
            ambiguousPickIds As ISet(Of String))
            If IsSectionView(geometry.Settings) Then
                AddSectionView(document, settings, geometry, origin, qualityNotes, pickSectionSegments, emittedSectionFeatures)
            Else
                AddNormalView(document, settings, geometry, capture, origin, qualityNotes, pickSegments, pickPoints, pickCurves, pickElementsByRawId, ambiguousPickIds)
            End If
        End Sub

        ''' <summary>
        ''' Diagnostics become sheet warnings first. Each projected segment is then drawn, styled,
        ''' recorded for solid joins and made pickable. Join strokes are added only after all
        ''' segments, and plan-composition features and their picks come last.
        ''' </summary>
        Private Sub AddNormalView(
            document As SheetDocument,
            settings As ProjectionDrawingSettings,
            geometry As ProjectionViewGeometry,
            capture As SourceCapture,
            origin As PaperPoint2,
            qualityNotes As List(Of String),
            pickSegments As IList(Of ProjectionPickSegment),
            pickPoints As IList(Of ProjectionPickPoint),
            pickCurves As IList(Of ProjectionPickCurve),
            pickElementsByRawId As IDictionary(Of String, ProjectionPickElement),
            ambiguousPickIds As ISet(Of String))
            Dim view = geometry.Settings.View
            Dim projection = geometry.NormalProjection
            Dim showHiddenLines = EffectiveShowHiddenLines(settings, geometry.Settings)
            Dim scale = EffectiveViewScale(settings, geometry.Settings)
            Dim explicitLineIndex As Integer = 0
            For Each diagnostic In geometry.Diagnostics
                AddWarning(document, diagnostic)
                ' Diagnostics are added to qualityNotes only when not already present, but the
                ' projection's and the plan composition's own notes are appended without that
                ' check.
                If Not qualityNotes.Contains(diagnostic) Then
                    qualityNotes.Add(diagnostic)
                End If
            Next
            qualityNotes.AddRange(projection.QualityNotes)
            Dim segments As IReadOnlyList(Of SupportHiddenLineSegment) = projection.Segments
            ' Top-plan category styles apply only to Top views that belong to a bridge-plan
            ' drawing or have a plan composition.
            Dim useSourceTopPlanCategories = view = ProjectionKind.Top AndAlso
                (settings.Kind = ProjectionDrawingKind.BridgePlan OrElse
                 geometry.PlanComposition IsNot Nothing)
            Dim topCategoryStyles As IReadOnlyDictionary(Of String, ProjectionPlanCategoryStyle) = Nothing
            Dim hlrCategoryStyleKeys As IReadOnlyDictionary(Of String, String) = Nothing
            Dim modelElements As SourceElementSnapshot() = Nothing
            If geometry.PlanComposition IsNot Nothing Then
                ' With a plan composition, its retained segments replace the projection's segments
                ' entirely.
                segments = geometry.PlanComposition.RetainedSegments
                qualityNotes.AddRange(geometry.PlanComposition.QualityNotes)
            End If

            If useSourceTopPlanCategories Then
                topCategoryStyles = CreatePlanStyleLookup(settings)
                hlrCategoryStyleKeys = CreatePlanModelCategoryKeyLookup(capture)
                modelElements = capture.Elements.Where(
                    Function(item) item.Reference.Representation = SourceRepresentation.Model).ToArray()
            End If

            Dim hlrSolidJoins = New List(Of HlrSolidJoinIncident)()
            For Each segmentValue In segments
                ' When hidden lines are off, hidden segments get no line, join incident or pick.
                If segmentValue.IsHidden AndAlso Not showHiddenLines Then
                    Continue For
                End If

                ' Paper positions use the segment's X and Z as view U and V; the same pair feeds
                ' the pick segment's view points below.
                Dim paperA = ToPaper(segmentValue.A.X, segmentValue.A.Z, origin, scale)
                Dim paperB = ToPaper(segmentValue.B.X, segmentValue.B.Z, origin, scale)
                Dim defaultThickness = If(
                    segmentValue.IsHidden,
                    settings.Style.ThinLineWidthMm,
                    settings.Style.VisibleLineWidthMm)
                Dim projectionStyle = ResolvedPlanCategoryStyle.Inherited
                If useSourceTopPlanCategories Then
                    Dim categoryKey As String = Nothing
                    ' A segment whose binding id has no category key keeps the inherited style and
                    ' is drawn as a plain sheet line.
                    If hlrCategoryStyleKeys.TryGetValue(segmentValue.BindingId, categoryKey) Then
                        projectionStyle = ResolvePlanCategoryStyle(
                            topCategoryStyles,
                            {categoryKey})
                    End If
                End If
                ' Only styles with an override go through AddExplicitHlrLine, which is passed the
                ' running explicitLineIndex.
                If projectionStyle.HasAnyOverride Then
                    AddExplicitHlrLine(
                        document,
                        paperA,
                        paperB,
                        defaultThickness,
                        segmentValue.IsHidden,
                        projectionStyle,
                        explicitLineIndex)
                Else
                    document.Lines.Add(New SheetLine(paperA, paperB, defaultThickness, segmentValue.IsHidden))
                End If

                ' Joins use the effective thickness: the style's width when it is set, otherwise
                ' the hidden or visible default.
                Dim strokeThickness = If(
                    projectionStyle.LineWidthMm.HasValue,
                    projectionStyle.LineWidthMm.Value,
                    defaultThickness)
                Dim strokePattern = If(
                    projectionStyle.LinePattern.HasValue,
                    projectionStyle.LinePattern.Value,
                    ProjectionPlanLinePattern.Solid)
                ' Join incidents are recorded only for visible solid strokes with no colour or a
                ' colour value of 0, so dashed or coloured styled lines get no join treatment.
                If Not segmentValue.IsHidden AndAlso
                        strokePattern = ProjectionPlanLinePattern.Solid AndAlso
                        (Not projectionStyle.StrokeRgb.HasValue OrElse projectionStyle.StrokeRgb.Value = 0) Then
                    AddHlrSolidJoinIncidents(
                        hlrSolidJoins,
                        segmentValue,
                        paperA,
                        paperB,
                        strokeThickness)
                End If

                Dim pickElement As ProjectionPickElement = Nothing
                ' A segment with no entry is drawn but not pickable. An entry holding Nothing
                ' marks an ambiguous id. ISet.Add returns False for a repeat, so the note appears
                ' once per id in that set, and the segment stays unpickable.
                If pickElementsByRawId.TryGetValue(segmentValue.BindingId, pickElement) Then
                    If pickElement Is Nothing Then
                        If ambiguousPickIds.Add(segmentValue.BindingId) Then
                            qualityNotes.Add(
                                "Выбор на виде недоступен для неоднозначного идентификатора элемента: " &
                                segmentValue.BindingId)
                        End If
                        Continue For
                    End If

                    Dim pickSegment = New ProjectionPickSegment(
                        pickElement,
                        geometry.Settings.ViewId,
                        view,
                        New ViewPoint2(segmentValue.A.X, segmentValue.A.Z),
                        New ViewPoint2(segmentValue.B.X, segmentValue.B.Z),
                        paperA,
                        paperB,
                        segmentValue.IsHidden,
                        CreateExactPickPoints(segmentValue, pickElement, capture.Frame, view, origin, scale))
                    pickSegment.AttachSourceTrace(segmentValue.SourceTrace)
                    pickSegments.Add(pickSegment)
                End If
            Next

            ' Called once after the loop, so AddHlrSolidStrokeJoins receives the incidents from
            ' every drawn segment of this view together.
            AddHlrSolidStrokeJoins(document, hlrSolidJoins)

            ' modelElements and topCategoryStyles are still Nothing here unless top-plan
            ' categories were enabled above.
            If geometry.PlanComposition IsNot Nothing Then
                AddNativePlanGeometry(
                    document,
                    geometry.PlanComposition.Features,
                    modelElements,
                    topCategoryStyles,
                    origin,
                    scale)
                AddPlanCirclePickPoints(
                    geometry.Settings.ViewId,
                    geometry.Settings.View,
                    geometry.PlanComposition.Features,
                    capture.Frame,
                    capture.Scope,
                    origin,
                    scale,
                    pickPoints)
                AddPlanCurvePicks(
                    geometry.Settings.ViewId,
                    geometry.Settings.View,
                    geometry.PlanComposition.Features,
                    capture.Frame,
                    capture.Scope,
                    origin,
                    scale,
                    pickCurves)
            End If
        End Sub

        ''' <summary>
        ''' Records an incident for each segment end that lies on an endpoint of its source edge.
        ''' Segments without a source trace, or with a paper length of at most 1e-9, are skipped.
        ''' </summary>
        Private Shared Sub AddHlrSolidJoinIncidents(
            incidents As IList(Of HlrSolidJoinIncident),
            segmentValue As SupportHiddenLineSegment,
            paperA As PaperPoint2,
            paperB As PaperPoint2,
            thickness As Double)
            Dim trace = segmentValue.SourceTrace
            If trace Is Nothing OrElse PaperDistance(paperA, paperB) <= 0.000000001R Then
                Return
            End If

            ' For end A the common point is paperA and the other point is paperB; the call for end
            ' B swaps them, so each incident knows which way its segment leaves the vertex.
            AddHlrSolidJoinIncident(
                incidents,
                trace,
                trace.SourceTAtA,
                paperA,
                paperB,
                thickness)
            AddHlrSolidJoinIncident(
                incidents,
                trace,
                trace.SourceTAtB,
                paperB,
                paperA,
                thickness)
        End Sub

        Private Shared Sub AddHlrSolidJoinIncident(
            incidents As IList(Of HlrSolidJoinIncident),
            trace As SupportHiddenLineSourceTrace,
            sourceParameter As Double,
            commonPoint As PaperPoint2,
            otherPoint As PaperPoint2,
            thickness As Double)
            ' Only exact source parameters 0 or 1 qualify, meaning the segment end coincides with
            ' the source edge's start or end; an intermediate value such as 0.4 adds nothing.
            If sourceParameter <> 0R AndAlso sourceParameter <> 1R Then
                Return
            End If

            Dim point = If(sourceParameter = 0R, trace.WorldA, trace.WorldB)
            Dim ownerReference = trace.OwnerReference
            ' Joins scope, raw element id, semantic key, logical kind, representation number and
            ' source revision with '|', so owners or revisions that differ in these fields get
            ' different keys.
            Dim logicalKey = ownerReference.Scope.BridgeId & "|" &
                ownerReference.Scope.SupportAxisRawId & "|" &
                ownerReference.RawElementId & "|" &
                ownerReference.SemanticKey & "|" &
                ownerReference.LogicalKind & "|" &
                CInt(ownerReference.Representation).ToString(System.Globalization.CultureInfo.InvariantCulture) & "|" &
                trace.OwnerSourceRevision
            ' Names the source edge by its world endpoints in trace order, A then B.
            Dim edgeKey = HlrWorldPointKey(trace.WorldA) & "|" &
                HlrWorldPointKey(trace.WorldB)
            ' The incident key appends the world vertex, so ends of one owner meeting at exactly
            ' the same world point share a key.
            incidents.Add(New HlrSolidJoinIncident(
                logicalKey & "|" & HlrWorldPointKey(point),
                edgeKey,
                commonPoint,
                otherPoint,
                thickness,
                trace))
        End Sub

        ''' <summary>
        ''' Uses round-trip "R" formatting with the invariant culture, so keys match only for
        ''' exactly equal coordinates, with no tolerance and no locale-specific decimal separator.
        ''' </summary>
        Private Shared Function HlrWorldPointKey(point As ModelPoint3) As String
            Return point.X.ToString("R", System.Globalization.CultureInfo.InvariantCulture) & "," &
                point.Y.ToString("R", System.Globalization.CultureInfo.InvariantCulture) & "," &
                point.Z.ToString("R", System.Globalization.CultureInfo.InvariantCulture)
        End Function

    End Class

End Namespace
