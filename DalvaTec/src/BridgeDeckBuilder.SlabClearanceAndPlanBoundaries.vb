' Checks that a monolithic slab's underside stays above the beam tops and measures the depths
' between a zone's top and its chosen support surface, also checking that the support covers the
' zone. It also builds plan polylines for deck elements and settles which element keeps each
' shared plan edge. ResolvePlanBoundaryOwnership matches staged plan entities back to enabled deck
' elements by id, groups the elements by side and lets each adjacent pair decide an owner. When
' both sides start with a curb, it also removes their shared edges from both. Spatial loops pass
' one running Long through CountSpatialCandidates, so the limit caps the total work of one check.
Imports NetTopologySuite.Geometries
Imports NetTopologySuite.Index.Strtree
Imports NetTopologySuite.Operation.OverlayNG
Imports NetTopologySuite.Operation.Overlay
Imports Topomatic.Alg
Imports Topomatic.Alg.Road
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dtm
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities
Imports Topomatic.Planchet

Partial Public NotInheritable Class BridgeDeckBuilder

    ''' <summary>
    ''' Returns the XY bounding box of every vertex. With no triangles it stays a null envelope,
    ''' which intersects nothing, so ValidateSlabClearance then returns early.
    ''' </summary>
    Private Shared Function GetOverallEnvelope(triangles As IEnumerable(Of BeamTopTriangle)) As Envelope
        Dim result As New Envelope()
        For Each triangle As BeamTopTriangle In triangles
            result.ExpandToInclude(triangle.A.X, triangle.A.Y)
            result.ExpandToInclude(triangle.B.X, triangle.B.Y)
            result.ExpandToInclude(triangle.C.X, triangle.C.Y)
        Next

        Return result
    End Function

    ''' <summary>
    ''' The total is passed ByRef so one counter builds up over all query results of a check. For
    ''' example, with a limit of 1000, calls adding 600 and then 500 reach 1100, and the second call
    ''' throws with the caller's message.
    ''' </summary>
    Private Shared Sub CountSpatialCandidates(ByRef total As Long,
                                              count As Integer,
                                              message As String)
        total += count
        If total > MaximumLevelingCandidatePairs Then
            Throw New InvalidOperationException(message)
        End If
    End Sub

    ''' <summary>
    ''' Returns True when some part of the polygon has both clearances above GeometryTolerance at
    ''' once. The polygon is clipped by the first field, then by the second, and the remaining area
    ''' is tested against 1e-11. Empty polygons and polygons with near-zero area are rejected before
    ''' any clipping.
    ''' </summary>
    Private Shared Function HasPositiveVerticalOverlap(polygon As Polygon,
                                                       firstClearance As Func(Of Vector2D, Double),
                                                       secondClearance As Func(Of Vector2D, Double)) As Boolean

        If polygon Is Nothing OrElse polygon.IsEmpty OrElse polygon.Area <= 0.00000000001 Then
            Return False
        End If

        Dim coordinates As Coordinate() = polygon.ExteriorRing.Coordinates
        Dim points As New List(Of Vector2D)()
        ' NTS rings repeat the first coordinate at the end, so the loop stops one short. A
        ' triangle ring of 4 coordinates gives 3 points.
        For i As Integer = 0 To coordinates.Length - 2
            points.Add(New Vector2D(coordinates(i).X, coordinates(i).Y))
        Next

        points = ClipByMinimumClearance(points, firstClearance)
        ' After the first clip, fewer than three points cannot enclose area, so the second clip is
        ' skipped.
        If points.Count < 3 Then
            Return False
        End If

        points = ClipByMinimumClearance(points, secondClearance)
        Return PolygonArea(points) > 0.00000000001
    End Function

    ''' <summary>
    ''' Clips a closed polygon to the region where clearance minus GeometryTolerance is positive,
    ''' walking each edge in the manner of Sutherland–Hodgman. Each inside vertex is kept. Where an
    ''' edge changes side, a crossing point is inserted, treating clearance as linear along that
    ''' edge. Empty input gives an empty list.
    ''' </summary>
    Private Shared Function ClipByMinimumClearance(source As List(Of Vector2D),
                                                   clearance As Func(Of Vector2D, Double)) As List(Of Vector2D)

        Dim result As New List(Of Vector2D)()
        If source Is Nothing OrElse source.Count = 0 Then
            Return result
        End If

        ' Starting from the last point makes the first iteration handle the closing edge from the
        ' last vertex back to the first.
        Dim previous As Vector2D = source(source.Count - 1)
        Dim previousDistance As Double = clearance(previous) - GeometryTolerance
        Dim previousInside As Boolean = previousDistance > 0.0

        For Each current As Vector2D In source
            Dim currentDistance As Double = clearance(current) - GeometryTolerance
            Dim currentInside As Boolean = currentDistance > 0.0

            ' A crossing sits at the fraction ratio = prev/(prev−curr) along the edge. For
            ' example, distances 2 and −1 give 2/3, so the crossing lies two thirds of the way
            ' toward the current point. Near-equal distances are skipped to avoid dividing by
            ' almost zero.
            If currentDistance > 0.0 <> previousInside Then
                Dim denominator As Double = previousDistance - currentDistance
                If Math.Abs(denominator) > 0.000000000001 Then
                    Dim ratio As Double = previousDistance / denominator
                    result.Add(previous + (current - previous) * ratio)
                End If
            End If

            If currentInside Then
                result.Add(current)
            End If

            previous = current
            previousDistance = currentDistance
            previousInside = currentInside
        Next

        Return result
    End Function

    ''' <summary>
    ''' Shoelace formula, taking the absolute value so the winding order does not matter. For the
    ''' unit square (0,0),(1,0),(1,1),(0,1) the terms are 0+1+1+0=2, giving area 1. Fewer than three
    ''' points give 0.
    ''' </summary>
    Private Shared Function PolygonArea(points As List(Of Vector2D)) As Double
        If points Is Nothing OrElse points.Count < 3 Then
            Return 0.0
        End If

        Dim sum As Double = 0.0
        For i As Integer = 0 To points.Count - 1
            Dim first As Vector2D = points(i)
            Dim second As Vector2D = points(CInt((i + 1) Mod points.Count))
            sum += first.X * second.Y - second.X * first.Y
        Next

        Return Math.Abs(sum) * 0.5
    End Function

    ''' <summary>
    ''' Lowers every slab-top triangle by the slab thickness to get its underside. It then compares
    ''' that underside with each beam triangle it overlaps in plan, and throws if the underside is
    ''' lower than the beam top by more than the tolerance. With no beams the check passes.
    ''' </summary>
    Private Shared Sub ValidateSlabClearance(slab As BridgeMonolithicSlabParameters,
                                             slabTop As List(Of BeamTopTriangle),
                                             beamSurface As List(Of BeamTopTriangle))
        If beamSurface Is Nothing OrElse beamSurface.Count = 0 Then
            Return
        End If

        Dim factory As New GeometryFactory()
        Dim beamIndex As New TriangleSTRtreeIndex(beamSurface, factory)
        ' Skips all per-triangle work when the slab and the beams do not overlap in plan at all.
        If Not GetOverallEnvelope(slabTop).Intersects(beamIndex.OverallEnvelope) Then
            Return
        End If

        Dim candidatePairCount As Long = 0
        For Each slabTriangle In slabTop
            ' Only Z changes, so the lowered triangle has the same plan shape. For example, a top
            ' at 10.00 with thickness 0.25 gives an underside at 9.75, which fails against a beam
            ' top at 9.80.
            Dim lowerSlabTriangle As New BeamTopTriangle(New Vector3D(slabTriangle.A.Pos, slabTriangle.A.Z - slab.Thickness),
                                                         New Vector3D(slabTriangle.B.Pos, slabTriangle.B.Z - slab.Thickness),
                                                         New Vector3D(slabTriangle.C.Pos, slabTriangle.C.Z - slab.Thickness))
            Dim slabPolygon As Polygon = CreateTrianglePolygon(factory, lowerSlabTriangle)
            ' The tree query matches bounding boxes only. The real plan overlap comes from the
            ' Intersection below.
            Dim candidates As IList(Of IndexedTriangle) = beamIndex.Query(slabPolygon.EnvelopeInternal)
            CountSpatialCandidates(candidatePairCount, candidates.Count,
                                   "Сетка монолитной плиты «" & slab.Name & "» слишком сложна для проверки положения относительно балок.")
            For Each beamCandidate In candidates
                Dim intersection As Geometry
                Try
                    intersection = slabPolygon.Intersection(beamCandidate.Polygon)
                Catch ex As Exception
                    Throw New InvalidOperationException("Не удалось проверить положение монолитной плиты относительно балок.", ex)
                End Try

                For Each sharedPolygon As Polygon In GetPolygons(intersection)
                    If sharedPolygon.IsEmpty OrElse sharedPolygon.Area <= 0.000000000001 Then
                        Continue For
                    End If

                    ' Both surfaces are planar over the overlap, and the overlap of two triangles
                    ' is convex. The elevation difference is therefore linear there and reaches
                    ' its minimum at a vertex, so checking the vertices is enough.
                    For Each coordinate As Coordinate In sharedPolygon.ExteriorRing.Coordinates
                        Dim point As New Vector2D(coordinate.X, coordinate.Y)
                        Dim slabElevation As Double = InterpolateTriangleElevation(point, lowerSlabTriangle)
                        Dim beamElevation As Double = InterpolateTriangleElevation(point, beamCandidate.Triangle)
                        If slabElevation < beamElevation - GeometryTolerance Then
                            Throw New InvalidOperationException("Низ монолитной плиты «" & slab.Name & "» расположен ниже фактического верха балки. Увеличьте понижение балок или скорректируйте отметку либо толщину плиты.")
                        End If
                    Next
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Samples zone elevation minus support elevation at every vertex of each plan overlap between
    ''' zone and support triangles. It returns all the samples unsorted. It also throws if any zone
    ''' triangle reaches beyond the support. An empty support list throws, and an empty zone gives
    ''' an empty list.
    ''' </summary>
    Private Shared Function GetAvailableDepths(zoneName As String,
                                               zoneTop As List(Of BeamTopTriangle),
                                               support As List(Of BeamTopTriangle)) As List(Of Double)

        If support Is Nothing OrElse support.Count = 0 Then
            Throw New InvalidOperationException("Для зоны «" & zoneName & "» отсутствует выбранная опорная поверхность.")
        End If

        Dim factory As New GeometryFactory()
        Dim supportPolygons As List(Of Polygon) = support _
            .Select(Function(triangle As BeamTopTriangle) CreateTrianglePolygon(factory, triangle)) _
            .ToList()
        Dim supportIndex As New TriangleSTRtreeIndex(support, factory)
        ' The union is built once for the coverage test. The buffered copy also accepts hairline
        ' gaps or edges no more than GeometryTolerance outside the support.
        Dim supportUnion As Geometry = OverlayNGRobust.Union(supportPolygons.Cast(Of Geometry)())
        Dim supportCoverage As Geometry = supportUnion.Buffer(GeometryTolerance)

        Dim depths As New List(Of Double)()
        Dim candidatePairCount As Long = 0
        For Each zoneTriangle In zoneTop
            Dim zonePolygon As Polygon = CreateTrianglePolygon(factory, zoneTriangle)
            Dim candidates As IList(Of IndexedTriangle) = supportIndex.Query(zonePolygon.EnvelopeInternal)
            CountSpatialCandidates(candidatePairCount, candidates.Count,
                                   "Сетка зоны «" & zoneName & "» слишком сложна для проверки опорной поверхности.")
            For Each candidate In candidates
                Dim intersection As Geometry
                Try
                    ' The robust overlay is used here so that near-degenerate pairs of triangles
                    ' are less likely to throw.
                    intersection = OverlayNGRobust.Overlay(zonePolygon, candidate.Polygon, SpatialFunction.Intersection)
                Catch ex As Exception
                    Throw New InvalidOperationException("Не удалось совместить зону «" & zoneName & "» с опорной поверхностью.", ex)
                End Try

                For Each part As Polygon In GetPolygons(intersection)
                    If part.IsEmpty OrElse part.Area <= 0.000000000001 Then
                        Continue For
                    End If

                    For Each coordinate As Coordinate In part.ExteriorRing.Coordinates
                        Dim point As New Vector2D(coordinate.X, coordinate.Y)
                        Dim zoneElevation As Double = InterpolateTriangleElevation(point, zoneTriangle)
                        Dim supportElevation As Double = InterpolateTriangleElevation(point, candidate.Triangle)
                        ' A positive value means the zone lies above the support. For example, a
                        ' zone at 12.40 over a support at 12.10 gives 0.30.
                        depths.Add(zoneElevation - supportElevation)
                    Next
                Next
            Next

            Dim uncovered As Geometry
            Try
                uncovered = OverlayNGRobust.Overlay(zonePolygon, supportUnion, SpatialFunction.Difference)
            Catch ex As Exception
                Throw New InvalidOperationException("Не удалось проверить полноту опорной поверхности зоны «" & zoneName & "».", ex)
            End Try

            ' The allowed leftover is 1e-5 of the triangle's area, with a floor of 1e-11; a 50 m²
            ' triangle may leave 0.0005 uncovered. The check throws only when the uncovered area
            ' is larger than that and the buffered support also fails to cover the triangle.
            Dim meaningfulArea As Double = Math.Max(0.00000000001, zonePolygon.Area * 0.00001)
            If Not uncovered.IsEmpty AndAlso uncovered.Area > meaningfulArea AndAlso
               Not supportCoverage.Covers(zonePolygon) Then
                Throw New InvalidOperationException("Опорная поверхность не покрывает зону «" & zoneName & "» полностью. Ограничьте ширину зоны или выберите монолитную плиту.")
            End If
        Next

        Return depths
    End Function

    ''' <summary>
    ''' Converts a station and offset along the alignment's plan line into XY, and carries the
    ''' elevation over as Z. It throws when StaOffsetToPos reports the station as off the line; the
    ''' station is shown with up to three decimals.
    ''' </summary>
    Private Shared Function ToWorldPoint(alignment As Alignment,
                                         station As Double,
                                         offset As Double,
                                         elevation As Double) As Vector3D

        Dim position As New Vector2D()
        If Not alignment.Plan.CompoundLine.StaOffsetToPos(station, offset, position) Then
            Throw New InvalidOperationException("Пикет " & station.ToString("0.###") & " находится вне оси трассы.")
        End If

        Return New Vector3D(position, elevation)
    End Function

    ''' <summary>
    ''' Returns True at the first paired station where the inner and outer points are more than
    ''' GeometryTolerance apart in plan; Z is ignored. Only the length of the shorter list is
    ''' compared, and empty lists give False.
    ''' </summary>
    Private Shared Function WidthAtAnyStation(innerPoints As List(Of Vector3D),
                                              outerPoints As List(Of Vector3D)) As Boolean

        Dim count As Integer = Math.Min(innerPoints.Count, outerPoints.Count)
        For i As Integer = 0 To count - 1
            If (innerPoints(i).Pos - outerPoints(i).Pos).Length > GeometryTolerance Then
                Return True
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' A curb becomes an open line along its outer edge only. Every other kind becomes a closed
    ''' ring: the inner points forward, then the outer points in reverse. For example, I0,I1,I2 and
    ''' O0,O1,O2 give I0,I1,I2,O2,O1,O0, closing back to I0, so the boundary never crosses itself.
    ''' </summary>
    Private Shared Function CreatePlanEntity(element As BridgeDeckElement,
                                             innerPoints As List(Of Vector3D),
                                             outerPoints As List(Of Vector3D)) As StagedEntity

        Dim polyline As New DwgPolyline3D()
        If element.Kind = BridgeDeckElementKind.Curb Then
            For Each point As Vector3D In outerPoints
                polyline.Add(point)
            Next
        Else
            For Each point As Vector3D In innerPoints
                polyline.Add(point)
            Next
            For i As Integer = outerPoints.Count - 1 To 0 Step -1
                polyline.Add(outerPoints(i))
            Next
            polyline.Closed = True
        End If

        ApplyPlanDefaultColor(polyline, element.Kind)

        ' The type, element id and kind stored here are what ResolvePlanBoundaryOwnership later
        ' uses to match this entity to its deck element.
        Return New StagedEntity(polyline,
                                StructureElement.typeObject.bridgeDeckPlan,
                                element.Id,
                                element.Name,
                                element.Kind)
    End Function

    ''' <summary>
    ''' Returns a new list in the same order as the input. Entities that cannot be matched pass
    ''' through unchanged, and each matched plan entity is replaced by whatever
    ''' CreateResolvedPlanBoundaryEntities produces for it. With no parameters or elements, the
    ''' input is copied as it is.
    ''' </summary>
    Private Shared Function ResolvePlanBoundaryOwnership(source As List(Of StagedEntity),
                                                         parameters As BridgeDeckParameters) As List(Of StagedEntity)
        Dim result As New List(Of StagedEntity)()
        If source Is Nothing OrElse source.Count = 0 Then
            Return result
        End If

        If parameters Is Nothing OrElse parameters.Elements Is Nothing Then
            result.AddRange(source)
            Return result
        End If

        ' Lookups use the element id and also "elementId:layerId", so an entity staged for a layer
        ' maps to its parent element. When ids repeat, the first one wins.
        Dim logicalById As New Dictionary(Of String, PlanBoundaryLogicalElement)(StringComparer.Ordinal)
        Dim leftElements As New List(Of PlanBoundaryLogicalElement)()
        Dim rightElements As New List(Of PlanBoundaryLogicalElement)()

        For parameterOrder As Integer = 0 To parameters.Elements.Count - 1
            Dim element As BridgeDeckElement = parameters.Elements(parameterOrder)
            If element Is Nothing OrElse Not element.Enabled Then
                Continue For
            End If

            Dim logicalElement As New PlanBoundaryLogicalElement(element, parameterOrder)
            ' Every enabled element goes into a side list, even a kind that owns no boundary. Such
            ' an element sits between its neighbours and keeps them from being compared. Any side
            ' other than Left counts as right.
            If element.Side = BridgeDeckSide.Left Then
                leftElements.Add(logicalElement)
            Else
                rightElements.Add(logicalElement)
            End If

            If Not IsOwnedPlanBoundaryKind(element.Kind) OrElse String.IsNullOrEmpty(element.Id) Then
                Continue For
            End If

            If Not logicalById.ContainsKey(element.Id) Then
                logicalById.Add(element.Id, logicalElement)
            End If

            If element.Layers Is Nothing Then
                Continue For
            End If

            For Each layer As BridgeDeckLayer In element.Layers
                If layer Is Nothing OrElse String.IsNullOrEmpty(layer.Id) Then
                    Continue For
                End If

                Dim layerId As String = element.Id & ":" & layer.Id
                If Not logicalById.ContainsKey(layerId) Then
                    logicalById.Add(layerId, logicalElement)
                End If
            Next
        Next

        ' This array runs parallel to the input. A Nothing slot marks an entity that is passed
        ' through untouched in its original position.
        Dim sources(source.Count - 1) As PlanBoundarySource
        For sourceOrder As Integer = 0 To source.Count - 1
            Dim staged As StagedEntity = source(sourceOrder)
            If staged Is Nothing OrElse staged.Type <> StructureElement.typeObject.bridgeDeckPlan Then
                Continue For
            End If

            If Not staged.PlanKind.HasValue Then
                Continue For
            End If

            Dim logicalElement As PlanBoundaryLogicalElement = Nothing
            ' The staged kind must match the element's kind, so an entity whose kind differs from
            ' the element its id maps to is left alone.
            If Not logicalById.TryGetValue(staged.IdElement, logicalElement) OrElse
               staged.PlanKind.Value <> logicalElement.Element.Kind Then
                Continue For
            End If

            Dim polyline As DwgPolyline3D = TryCast(staged.Entity, DwgPolyline3D)
            ' A polyline needs at least two vertices to have a segment that can overlap another.
            If polyline Is Nothing OrElse polyline.Count < 2 Then
                Continue For
            End If

            Dim planSource As New PlanBoundarySource(staged, polyline, logicalElement, sourceOrder)
            sources(sourceOrder) = planSource
            logicalElement.Sources.Add(planSource)
            ' The element's SourceOrder keeps the earliest input position among its entities and
            ' is used as a tie-breaker when choosing an owner.
            logicalElement.SourceOrder = Math.Min(logicalElement.SourceOrder, sourceOrder)
        Next

        ResolveAdjacentPlanBoundaryOwnership(leftElements)
        ResolveAdjacentPlanBoundaryOwnership(rightElements)

        ' When the first enabled element on each side is a curb, neither curb outranks the other.
        ' Their shared edges are removed from both instead.
        If leftElements.Count > 0 AndAlso rightElements.Count > 0 AndAlso
           leftElements(0).Element.Kind = BridgeDeckElementKind.Curb AndAlso
           rightElements(0).Element.Kind = BridgeDeckElementKind.Curb Then
            RemoveMutualPlanBoundaryOverlaps(leftElements(0), rightElements(0))
        End If

        For sourceOrder As Integer = 0 To source.Count - 1
            Dim planSource As PlanBoundarySource = sources(sourceOrder)
            If planSource Is Nothing Then
                result.Add(source(sourceOrder))
            Else
                ' One source may expand into several entities, so the result can be longer than
                ' the input.
                result.AddRange(CreateResolvedPlanBoundaryEntities(planSource))
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Only these five kinds take part in edge ownership; every other kind is skipped.
    ''' </summary>
    Private Shared Function IsOwnedPlanBoundaryKind(kind As BridgeDeckElementKind) As Boolean
        Select Case kind
            Case BridgeDeckElementKind.Lane,
                 BridgeDeckElementKind.Median,
                 BridgeDeckElementKind.Sidewalk,
                 BridgeDeckElementKind.Safety,
                 BridgeDeckElementKind.Curb
                Return True
        End Select

        Return False
    End Function

    ''' <summary>
    ''' Compares only consecutive pairs in a side list. A pair is skipped if either element has a
    ''' kind that owns no boundary or has no matched entities, and that element then still separates
    ''' its neighbours.
    ''' </summary>
    Private Shared Sub ResolveAdjacentPlanBoundaryOwnership(elements As List(Of PlanBoundaryLogicalElement))
        For i As Integer = 0 To elements.Count - 2
            Dim first As PlanBoundaryLogicalElement = elements(i)
            Dim second As PlanBoundaryLogicalElement = elements(i + 1)

            If Not IsOwnedPlanBoundaryKind(first.Element.Kind) OrElse
               Not IsOwnedPlanBoundaryKind(second.Element.Kind) OrElse
               first.Sources.Count = 0 OrElse second.Sources.Count = 0 Then
                Continue For
            End If

            Dim owner As PlanBoundaryLogicalElement = SelectPlanBoundaryOwner(first, second)
            Dim loser As PlanBoundaryLogicalElement = If(owner Is first, second, first)
            RemoveOwnedPlanBoundaryOverlaps(loser, owner)
        Next
    End Sub

    ''' <summary>
    ''' The higher kind priority wins. On equal priority, the element whose entities came first in
    ''' the input wins, and after that the earlier element in the parameters. For example, a Lane
    ''' (2) beside a Sidewalk (1) keeps the shared edge, and the Sidewalk loses it.
    ''' </summary>
    Private Shared Function SelectPlanBoundaryOwner(first As PlanBoundaryLogicalElement,
                                                    second As PlanBoundaryLogicalElement) As PlanBoundaryLogicalElement
        Dim firstPriority As Integer = GetPlanBoundaryPriority(first.Element.Kind)
        Dim secondPriority As Integer = GetPlanBoundaryPriority(second.Element.Kind)
        If firstPriority <> secondPriority Then
            Return If(firstPriority > secondPriority, first, second)
        End If

        If first.SourceOrder <> second.SourceOrder Then
            Return If(first.SourceOrder < second.SourceOrder, first, second)
        End If

        Return If(first.ParameterOrder <= second.ParameterOrder, first, second)
    End Function

    ''' <summary>
    ''' Curb ranks highest and Sidewalk lowest. Kinds outside this list get 0, but they never reach
    ''' this function through ResolveAdjacentPlanBoundaryOwnership.
    ''' </summary>
    Private Shared Function GetPlanBoundaryPriority(kind As BridgeDeckElementKind) As Integer
        Select Case kind
            Case BridgeDeckElementKind.Curb
                Return 5
            Case BridgeDeckElementKind.Median
                Return 4
            Case BridgeDeckElementKind.Safety
                Return 3
            Case BridgeDeckElementKind.Lane
                Return 2
            Case BridgeDeckElementKind.Sidewalk
                Return 1
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Indexes the owner's segments once, then checks each loser segment against the owner segments
    ''' whose boxes are near it. Each overlap records a removal range on the loser segment only, so
    ''' the owner keeps its full edge. Zero-length loser segments are skipped.
    ''' </summary>
    Private Shared Sub RemoveOwnedPlanBoundaryOverlaps(loser As PlanBoundaryLogicalElement,
                                                       owner As PlanBoundaryLogicalElement)
        Dim ownerIndex As STRtree(Of PlanBoundarySegment) = CreatePlanBoundarySegmentIndex(owner)
        For Each loserSource As PlanBoundarySource In loser.Sources
            For segmentIndex As Integer = 0 To loserSource.SegmentCount - 1
                Dim start As New Vector3D()
                Dim finish As New Vector3D()
                GetPlanBoundarySegment(loserSource, segmentIndex, start, finish)
                If PlanBoundaryLengthSquared(start, finish) <= 0.000000000001 Then
                    Continue For
                End If

                Dim startRatio As Double
                Dim finishRatio As Double
                Dim ownerStartRatio As Double
                Dim ownerFinishRatio As Double
                For Each ownerSegment In ownerIndex.Query(CreatePlanBoundaryEnvelope(start, finish))
                    If TryGetPlanBoundaryOverlap(start, finish, ownerSegment.First, ownerSegment.Second,
                                                 startRatio, finishRatio, ownerStartRatio, ownerFinishRatio) Then
                        AddPlanBoundaryRemoval(loserSource, segmentIndex, startRatio, finishRatio)
                    End If
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Works like RemoveOwnedPlanBoundaryOverlaps, except that each overlap records a removal on
    ''' both segments. The shared stretch is therefore dropped from both curbs.
    ''' </summary>
    Private Shared Sub RemoveMutualPlanBoundaryOverlaps(firstLogical As PlanBoundaryLogicalElement,
                                                        secondLogical As PlanBoundaryLogicalElement)
        If firstLogical.Sources.Count = 0 OrElse secondLogical.Sources.Count = 0 Then
            Return
        End If

        Dim secondIndex As STRtree(Of PlanBoundarySegment) = CreatePlanBoundarySegmentIndex(secondLogical)
        Dim firstStartRatio As Double
        Dim firstFinishRatio As Double
        Dim secondStartRatio As Double
        Dim secondFinishRatio As Double
        For Each firstSource As PlanBoundarySource In firstLogical.Sources
            For segmentIndex As Integer = 0 To firstSource.SegmentCount - 1
                Dim start As New Vector3D()
                Dim finish As New Vector3D()
                GetPlanBoundarySegment(firstSource, segmentIndex, start, finish)
                If PlanBoundaryLengthSquared(start, finish) <= 0.000000000001 Then
                    Continue For
                End If

                For Each secondSegment In secondIndex.Query(CreatePlanBoundaryEnvelope(start, finish))
                    If TryGetPlanBoundaryOverlap(start, finish, secondSegment.First, secondSegment.Second,
                                                 firstStartRatio, firstFinishRatio, secondStartRatio, secondFinishRatio) Then
                        AddPlanBoundaryRemoval(firstSource, segmentIndex, firstStartRatio, firstFinishRatio)
                        AddPlanBoundaryRemoval(secondSegment.Source, secondSegment.SegmentIndex,
                                               secondStartRatio, secondFinishRatio)
                    End If
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Each segment of non-zero length is stored with its source and segment index, so a query hit
    ''' can record a removal on the exact segment it came from. Build is called after all inserts,
    ''' because an NTS STRtree accepts no inserts once it is built.
    ''' </summary>
    Private Shared Function CreatePlanBoundarySegmentIndex(logical As PlanBoundaryLogicalElement) As STRtree(Of PlanBoundarySegment)
        Dim index As New STRtree(Of PlanBoundarySegment)()
        For Each source As PlanBoundarySource In logical.Sources
            For segmentIndex As Integer = 0 To source.SegmentCount - 1
                Dim start As New Vector3D()
                Dim finish As New Vector3D()
                GetPlanBoundarySegment(source, segmentIndex, start, finish)
                If PlanBoundaryLengthSquared(start, finish) <= 0.000000000001 Then
                    Continue For
                End If

                index.Insert(CreatePlanBoundaryEnvelope(start, finish),
                             New PlanBoundarySegment(source, segmentIndex, start, finish))
            Next
        Next

        index.Build()
        Return index
    End Function

    ''' <summary>
    ''' Pads the segment's box by GeometryTolerance on every side. Horizontal and vertical segments
    ''' then still get a box with area, and nearly touching collinear segments still meet in the
    ''' tree query. For example, (0,0)–(10,0) becomes [−t,10+t]×[−t,t].
    ''' </summary>
    Private Shared Function CreatePlanBoundaryEnvelope(first As Vector3D,
                                                       second As Vector3D) As Envelope
        Return New Envelope(Math.Min(first.X, second.X) - GeometryTolerance,
                            Math.Max(first.X, second.X) + GeometryTolerance,
                            Math.Min(first.Y, second.Y) - GeometryTolerance,
                            Math.Max(first.Y, second.Y) + GeometryTolerance)
    End Function

End Class
