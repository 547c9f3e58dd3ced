' Builds the stair's lower clearance envelope and checks the finished cone surface under it, with
' all plan coordinates shifted by an origin. Stair triangles are shifted and have Z negated. Each
' triangle's footprint then loses every overlap where another triangle is higher in that inverted
' frame, and what is left is re-triangulated with Z negated back, so at each plan point only the
' lowest original face remains. ValidateEnvelopeCoverage compares the plan area before and after
' that step. The finished surface grid is split into facets in the same shifted frame, and
' overlapping facets must agree in height inside the design coverage, with every failure raised as
' ClearanceDiagnosticException.
Partial Public NotInheritable Class BridgeConeStairGeometry

    ''' <summary>
    ''' Returns the constrained Delaunay triangles of the polygon, which callers walk with
    ''' EnumerateClearancePolygons.
    ''' </summary>
    Private Shared Function TriangulateClearancePolygon(polygon As NetTopologySuite.Geometries.Polygon,
                                                        caption As String) As NetTopologySuite.Geometries.Geometry
        ' Each recognised geometry failure, including aggregates accepted by
        ' IsKnownClearanceGeometryAggregate, is rethrown as ClearanceDiagnosticException with the
        ' caption prefixed and the original as inner exception; any other exception passes through
        ' unchanged.
        Try
            Return NetTopologySuite.Triangulate.Polygon.ConstrainedDelaunayTriangulator.Triangulate(polygon)
        Catch ex As NetTopologySuite.Geometries.TopologyException
            Throw New ClearanceDiagnosticException(caption + " не удалось триангулировать.", ex)
        Catch ex As ArgumentException
            Throw New ClearanceDiagnosticException(caption + " не удалось триангулировать.", ex)
        Catch ex As InvalidOperationException
            Throw New ClearanceDiagnosticException(caption + " не удалось триангулировать.", ex)
        Catch ex As AggregateException When IsKnownClearanceGeometryAggregate(ex)
            Throw New ClearanceDiagnosticException(caption + " не удалось триангулировать.", ex)
        End Try
    End Function


    ''' <summary>
    ''' Negating Z turns the lowest original face into the highest, so CreateLowerEnvelope can keep
    ''' the higher face at each point. The source position is kept as Index, so indexes skip numbers
    ''' wherever a degenerate triangle is dropped.
    ''' </summary>
    Private Shared Function CreateInvertedTriangles(source As IList(Of ClearanceRawTriangle),
                                                    originX As Double,
                                                    originY As Double,
                                                    areaTolerance As Double) As List(Of ClearancePlaneTriangle)
        Dim result = New List(Of ClearancePlaneTriangle)(source.Count)
        For index = 0 To source.Count - 1
            Dim raw = source(index)
            Dim invertedA = New BridgeConeDesignPoint(raw.A.X - originX, raw.A.Y - originY, -raw.A.Z)
            Dim invertedB = New BridgeConeDesignPoint(raw.B.X - originX, raw.B.Y - originY, -raw.B.Z)
            Dim invertedC = New BridgeConeDesignPoint(raw.C.X - originX, raw.C.Y - originY, -raw.C.Z)
            ' B and C are swapped when ClearanceCross2D is negative, so every stored triangle has
            ' the same plan winding, with a non-negative cross value.
            If ClearanceCross2D(invertedA, invertedB, invertedC) < 0.0 Then
                Dim point = invertedB
                invertedB = invertedC
                invertedC = point
            End If

            Dim triangle = New ClearancePlaneTriangle(index, invertedA, invertedB, invertedC)
            ' Triangles whose plan area is at or below areaTolerance, such as vertical faces seen
            ' edge-on, add nothing to the projection and are skipped.
            If triangle.Footprint.Area <= areaTolerance Then Continue For
            result.Add(triangle)
        Next index

        If result.Count = 0 Then Throw New ClearanceDiagnosticException("Нижняя оболочка лестницы не содержит невырожденных треугольников.")
        Return result
    End Function


    ''' <summary>
    ''' Each triangle in turn acts as owner: its footprint is trimmed by every region where an
    ''' overlapping candidate is higher in the inverted frame, and the rest is re-triangulated into
    ''' the result.
    ''' </summary>
    Private Shared Function CreateLowerEnvelope(inverted As IList(Of ClearancePlaneTriangle),
                                                areaTolerance As Double,
                                                elevationTolerance As Double) As List(Of ClearancePlaneTriangle)
        Dim index = BuildClearanceIndex(inverted)
        Dim result = New List(Of ClearancePlaneTriangle)()
        Dim candidatePairs = 0

        ' Owners and candidates are both taken in Index order, so pair counting and output order
        ' (and therefore the new indexes) do not depend on the order the spatial index returns
        ' items.
        For Each current In inverted.OrderBy(Function(item) item.Index)
            Dim remaining As NetTopologySuite.Geometries.Geometry = current.Footprint.Copy()
            Dim candidates = index.Query(current.Footprint.EnvelopeInternal).OrderBy(Function(item) item.Index).ToList()
            For Each candidate In candidates
                ' Once remaining is empty the owner is fully hidden, so its further candidates are
                ' skipped without counting toward MaximumClearanceCandidatePairs.
                If candidate.Index = current.Index OrElse remaining.IsEmpty Then Continue For
                candidatePairs += 1
                If candidatePairs > MaximumClearanceCandidatePairs Then
                    Throw New ClearanceDiagnosticException(
                        "Нижняя оболочка лестницы содержит слишком много пересекающихся граней.")
                End If

                Dim overlap = ClearanceOverlay(current.Footprint, candidate.Footprint,
                                               NetTopologySuite.Operation.Overlay.SpatialFunction.Intersection)
                ' Overlaps no larger than areaTolerance, such as shared edges between neighbours,
                ' are ignored, so touching faces never trim each other.
                If overlap.IsEmpty OrElse overlap.Area <= areaTolerance Then Continue For
                ' Only the part where the candidate is higher in the inverted frame, meaning lower
                ' in the original, is cut away; where the owner is higher it keeps the area and
                ' the candidate loses it in its own pass.
                Dim higherRegion = CreateHigherInvertedRegion(current, candidate, overlap, areaTolerance, elevationTolerance)
                If higherRegion IsNot Nothing AndAlso Not higherRegion.IsEmpty Then
                    remaining = ClearanceOverlay(remaining, higherRegion,
                                                 NetTopologySuite.Operation.Overlay.SpatialFunction.Difference)
                End If
            Next candidate

            AddClearanceEnvelopeGeometry(result, remaining, current, areaTolerance)
            ' The limit is checked after each owner, so the list can pass 500 000 by one owner's
            ' triangles before the exception is thrown.
            If result.Count > 500000 Then
                Throw New ClearanceDiagnosticException(
                    "Нижняя оболочка лестницы превышает лимит 500 000 выходных треугольников.")
            End If
        Next current

        If result.Count = 0 Then Throw New ClearanceDiagnosticException("Нижняя оболочка лестницы пуста.")
        Return result
    End Function

    ''' <summary>
    ''' Returns the part of overlap that the candidate claims from the owner, or Nothing when it
    ''' claims none.
    ''' </summary>
    Private Shared Function CreateHigherInvertedRegion(owner As ClearancePlaneTriangle,
                                                       candidate As ClearancePlaneTriangle,
                                                       overlap As NetTopologySuite.Geometries.Geometry,
                                                       areaTolerance As Double,
                                                       elevationTolerance As Double) _
        As NetTopologySuite.Geometries.Geometry
        ' For faces IsSamePlane treats as coplanar, the lower index takes the whole overlap, so
        ' exactly one of the pair keeps it.
        If candidate.IsSamePlane(owner) Then Return If(candidate.Index < owner.Index, overlap, Nothing)

        Dim result = New List(Of NetTopologySuite.Geometries.Geometry)()
        For Each polygon In EnumerateClearancePolygons(overlap)
            ' Only the exterior ring is used, minus its repeated closing vertex; a ring of 4
            ' coordinates gives 3 vertices.
            Dim coordinates = polygon.ExteriorRing.Coordinates.Take(polygon.ExteriorRing.NumPoints - 1).
                Select(Function(point) New NetTopologySuite.Geometries.Coordinate(point)).
                ToList()
            ' A positive value means the candidate lies above the owner at that vertex in the
            ' inverted frame.
            Dim values = coordinates.Select(Function(point) candidate.Elevation(point.X, point.Y) - owner.Elevation(point.X, point.Y)).ToArray()
            Dim hasHigher = values.Any(Function(value) value > 0.0)
            Dim hasLower = values.Any(Function(value) value < 0.0)
            ' With no positive value, either the owner is at or above the candidate everywhere, or
            ' every difference is exactly zero; in the all-zero case the lower-index tie-break
            ' used for coplanar faces applies.
            If Not hasHigher Then
                If Not hasLower AndAlso candidate.Index < owner.Index Then result.Add(polygon)
                Continue For
            End If

            ' All values non-negative with at least one positive: the candidate is at or above the
            ' owner at every vertex and takes the whole polygon.
            If Not hasLower Then
                result.Add(polygon)
                Continue For
            End If

            ' Mixed signs where some vertex is within elevationTolerance of zero and none exceeds
            ' elevationTolerance give the whole polygon to the candidate instead of clipping a
            ' thin sliver; e.g. values 0.0, 0.0004, -0.002 with tolerance 0.001.
            Dim hasEqual = values.Any(Function(value) same(value, 0.0, elevationTolerance))
            Dim hasStrictlyHigher = values.Any(Function(value) value > elevationTolerance)
            If hasEqual AndAlso Not hasStrictlyHigher Then
                result.Add(polygon)
                Continue For
            End If

            ' Otherwise the polygon is clipped to where the difference is positive; fewer than
            ' three points or a non-finite coordinate means the crossing could not be placed
            ' reliably.
            Dim clipped = ClipByInvertedHeightDifference(coordinates, owner, candidate)
            If clipped.Count < 3 OrElse clipped.Any(Function(point) Not IsFinite(point.X) OrElse
                                                                      Not IsFinite(point.Y)) Then
                Throw New ClearanceDiagnosticException(
                    "Не удалось устойчиво определить тонкую область нижней оболочки лестницы.")
            End If
            ' The first point is repeated because a polygon shell must be a closed ring.
            clipped.Add(New NetTopologySuite.Geometries.Coordinate(clipped(0)))
            Dim clippedPolygon = ClearanceFactory.CreatePolygon(clipped.ToArray())
            ' A clipped piece that is too small, non-finite or invalid is an error rather than
            ' being dropped, so no higher area can silently remain with the owner.
            If Not IsFinite(clippedPolygon.Area) OrElse clippedPolygon.Area <= areaTolerance OrElse
               Not New NetTopologySuite.Operation.Valid.IsValidOp(clippedPolygon).IsValid Then
                Throw New ClearanceDiagnosticException(
                    "Не удалось устойчиво определить тонкую область нижней оболочки лестницы.")
            End If
            result.Add(clippedPolygon)
        Next polygon

        If result.Count = 0 Then Return Nothing
        ' The accepted pieces are unioned into one geometry for the Difference in
        ' CreateLowerEnvelope.
        Return ClearanceUnion(result)
    End Function


    ''' <summary>
    ''' Walks each edge from the previous vertex to the current one, keeping vertices where
    ''' candidate minus owner elevation is positive and inserting the crossing wherever an edge
    ''' changes sign.
    ''' </summary>
    Private Shared Function ClipByInvertedHeightDifference(points As IList(Of NetTopologySuite.Geometries.Coordinate),
                                                           owner As ClearancePlaneTriangle,
                                                           candidate As ClearancePlaneTriangle) _
        As List(Of NetTopologySuite.Geometries.Coordinate)
        Dim result = New List(Of NetTopologySuite.Geometries.Coordinate)()
        If points.Count = 0 Then Return result

        ' Starting with the last vertex as previous makes the first edge the closing edge, so
        ' every edge is visited once.
        Dim previous = points(points.Count - 1)
        Dim previousValue = candidate.Elevation(previous.X, previous.Y) - owner.Elevation(previous.X, previous.Y)
        For Each current In points
            Dim currentValue = candidate.Elevation(current.X, current.Y) - owner.Elevation(current.X, current.Y)
            Dim previousHigher = previousValue > 0.0
            Dim currentHigher = currentValue > 0.0
            ' The crossing lies at ratio previousValue/(previousValue-currentValue) along the
            ' edge: values 2 and -1 give 2/3, two thirds of the way from previous. Zero counts as
            ' not higher, so an edge from 2 to 0 gives ratio 1 and emits the current vertex as the
            ' crossing.
            If previousHigher <> currentHigher Then
                Dim denominator = previousValue - currentValue
                If denominator <> 0.0 Then
                    Dim ratio = previousValue / denominator
                    result.Add(New NetTopologySuite.Geometries.Coordinate(
                        previous.X + (current.X - previous.X) * ratio,
                        previous.Y + (current.Y - previous.Y) * ratio))
                End If
            End If
            If currentHigher Then result.Add(New NetTopologySuite.Geometries.Coordinate(current))
            previous = current
            previousValue = currentValue
        Next current

        ' A crossing can coincide with a neighbouring kept vertex, so adjacent duplicates are
        ' removed before the caller builds a ring.
        Return RemoveClearanceAdjacentDuplicates(result)
    End Function


    ''' <summary>
    ''' Remaining triangles take Z from the source's elevation, negated back to the original sign.
    ''' Each gets result.Count as its Index, so envelope indexes run consecutively from zero,
    ''' whatever the source indexes.
    ''' </summary>
    Private Shared Sub AddClearanceEnvelopeGeometry(result As List(Of ClearancePlaneTriangle),
                                                    geometry As NetTopologySuite.Geometries.Geometry,
                                                    source As ClearancePlaneTriangle,
                                                    areaTolerance As Double)
        For Each polygon In EnumerateClearancePolygons(geometry)
            If polygon.Area <= areaTolerance Then Continue For
            Dim triangulated = TriangulateClearancePolygon(polygon, "Нижняя оболочка лестницы")
            For Each triangle In EnumerateClearancePolygons(triangulated)
                If triangle.Area <= areaTolerance Then Continue For
                ' In a triangle's closed ring the first three coordinates are its corners.
                Dim coordinates = triangle.ExteriorRing.Coordinates
                Dim a = New BridgeConeDesignPoint(coordinates(0).X, coordinates(0).Y,
                    -source.Elevation(coordinates(0).X, coordinates(0).Y))
                Dim b = New BridgeConeDesignPoint(coordinates(1).X, coordinates(1).Y,
                    -source.Elevation(coordinates(1).X, coordinates(1).Y))
                Dim c = New BridgeConeDesignPoint(coordinates(2).X, coordinates(2).Y,
                    -source.Elevation(coordinates(2).X, coordinates(2).Y))
                If ClearanceCross2D(a, b, c) < 0.0 Then
                    Dim point = b
                    b = c
                    c = point
                End If
                result.Add(New ClearancePlaneTriangle(result.Count, a, b, c))
            Next triangle
        Next polygon
    End Sub

    ''' <summary>
    ''' SymDifference counts plan area lost from the source and area that appeared only in the
    ''' envelope.
    ''' </summary>
    Private Shared Sub ValidateEnvelopeCoverage(sourceCoverage As NetTopologySuite.Geometries.Geometry,
                                                envelopeCoverage As NetTopologySuite.Geometries.Geometry,
                                                planScale As Double,
                                                areaTolerance As Double)
        Dim uncovered = ClearanceOverlay(sourceCoverage, envelopeCoverage,
            NetTopologySuite.Operation.Overlay.SpatialFunction.SymDifference)
        Dim coverageTolerance = ClearanceCoverageTolerance(sourceCoverage, planScale, areaTolerance)
        If uncovered.Area > coverageTolerance Then _
            Throw New ClearanceDiagnosticException(
                "Нижняя оболочка лестницы потеряла часть проекции при расчёте оболочки.")
    End Sub

    ''' <summary>
    ''' The allowance is the largest of three terms: a fixed multiple of areaTolerance, a share of
    ''' the area, and a band along the boundary; e.g. with coordinate tolerance 1e-9 and boundary
    ''' length 100, the band term is 100 × 1e-9 × 4 = 4e-7.
    ''' </summary>
    Private Shared Function ClearanceCoverageTolerance(geometry As NetTopologySuite.Geometries.Geometry,
                                                       planScale As Double,
                                                       areaTolerance As Double) As Double
        ' The coordinate tolerance grows with plan size: planScale 1e4 gives 1e-8 whenever that
        ' exceeds ClearanceCoordinateTolerance.
        Dim coordinateTolerance = Math.Max(ClearanceCoordinateTolerance, planScale * 1.0E-12)
        Return Math.Max(areaTolerance * 32.0,
                        Math.Max(geometry.Area * ClearanceBaseAreaTolerance,
                                 geometry.Length * coordinateTolerance * 4.0))
    End Function

    ''' <summary>
    ''' Each grid cell is split along the p00 to p11 diagonal into two facets in the shifted frame,
    ''' with Z kept uninverted.
    ''' </summary>
    Private Shared Function CreateFinishedSurfaceTriangles(grid As List(Of List(Of BridgeConeDesignPoint)),
                                                           designCoverage As NetTopologySuite.Geometries.Geometry,
                                                           originX As Double, originY As Double,
                                                           areaTolerance As Double) As List(Of ClearancePlaneTriangle)
        Dim result = New List(Of ClearancePlaneTriangle)()
        ' A null or empty grid has no facets and is not an error, but a grid whose first row is
        ' null is.
        If grid Is Nothing OrElse grid.Count = 0 Then Return result
        If grid(0) Is Nothing Then Throw New ClearanceDiagnosticException("Сетка готовой поверхности конуса содержит пустую строку.")

        Dim columnCount = grid(0).Count
        For Each row In grid
            If row Is Nothing OrElse row.Count <> columnCount Then _
                Throw New ClearanceDiagnosticException("Готовая поверхность конуса должна быть прямоугольной сеткой.")
            For Each point In row
                If Not IsFinite(point.X) OrElse Not IsFinite(point.Y) OrElse Not IsFinite(point.Z) Then
                    Throw New ClearanceDiagnosticException(
                        "Сетка готовой поверхности конуса содержит неконечную координату.")
                End If
            Next point
        Next row
        ' Rows and points are validated first, so a single row or column returns empty only after
        ' its coordinates passed the checks.
        If grid.Count < 2 OrElse columnCount < 2 Then Return result
        ' The count is computed in Long so large grids cannot overflow before the check; 501 × 501
        ' points give 2 × 500 × 500 = 500 000 and pass, while one more row fails.
        If 2L * (grid.Count - 1) * (columnCount - 1) > 500000L Then _
            Throw New ClearanceDiagnosticException(
                "Готовая поверхность конуса превышает лимит 500 000 фасет точной проверки опирания.")
        Dim designEnvelope = designCoverage.EnvelopeInternal
        ' Index advances even when a facet is skipped, so facet indexes stay tied to grid
        ' position: row 1, column 2 with columnCount 5 gives 2 × (1 × 4 + 2) = 12 and 13.
        Dim index = 0
        For row = 0 To grid.Count - 2
            For column = 0 To columnCount - 2
                Dim p00 = grid(row)(column)
                Dim p10 = grid(row + 1)(column)
                Dim p11 = grid(row + 1)(column + 1)
                Dim p01 = grid(row)(column + 1)
                AddFinishedSurfaceTriangle(result, index, p00, p10, p11, designEnvelope, originX, originY,
                                           areaTolerance)
                index += 1
                AddFinishedSurfaceTriangle(result, index, p00, p11, p01, designEnvelope, originX, originY,
                                           areaTolerance)
                index += 1
            Next column
        Next row
        Return result
    End Function

    Private Shared Sub AddFinishedSurfaceTriangle(target As List(Of ClearancePlaneTriangle), index As Integer,
                                                  worldA As BridgeConeDesignPoint,
                                                  worldB As BridgeConeDesignPoint,
                                                  worldC As BridgeConeDesignPoint,
                                                  designEnvelope As NetTopologySuite.Geometries.Envelope,
                                                  originX As Double,
                                                  originY As Double,
                                                  areaTolerance As Double)
        Dim a = New BridgeConeDesignPoint(worldA.X - originX, worldA.Y - originY, worldA.Z)
        Dim b = New BridgeConeDesignPoint(worldB.X - originX, worldB.Y - originY, worldB.Z)
        Dim c = New BridgeConeDesignPoint(worldC.X - originX, worldC.Y - originY, worldC.Z)
        ' Half the absolute ClearanceCross2D is compared with areaTolerance as the facet's plan
        ' area.
        If Math.Abs(ClearanceCross2D(a, b, c)) * 0.5 <= areaTolerance Then Return
        Dim triangleEnvelope = New NetTopologySuite.Geometries.Envelope(
            Math.Min(a.X, Math.Min(b.X, c.X)), Math.Max(a.X, Math.Max(b.X, c.X)),
            Math.Min(a.Y, Math.Min(b.Y, c.Y)), Math.Max(a.Y, Math.Max(b.Y, c.Y)))
        ' Only bounding boxes are compared, so facets that miss the coverage but share its box are
        ' still kept; designCoverage must be in the same shifted frame.
        If Not triangleEnvelope.Intersects(designEnvelope) Then Return
        If ClearanceCross2D(a, b, c) < 0.0 Then
            Dim point = b
            b = c
            c = point
        End If
        target.Add(New ClearancePlaneTriangle(index, a, b, c))
    End Sub

    ''' <summary>
    ''' Where two facets overlap in plan inside the design coverage, they must agree in height
    ''' within elevationTolerance; otherwise the surface under the stair has no single height.
    ''' </summary>
    Private Shared Sub ValidateFinishedSurfaceAmbiguity(surfaceTriangles As IList(Of ClearancePlaneTriangle),
                                                        designCoverage As NetTopologySuite.Geometries.Geometry,
                                                        areaTolerance As Double,
                                                        elevationTolerance As Double)
        Dim index = BuildClearanceIndex(surfaceTriangles)
        Dim candidatePairs = 0
        For Each current In surfaceTriangles.OrderBy(Function(item) item.Index)
            Dim candidates = index.Query(current.Footprint.EnvelopeInternal).OrderBy(Function(item) item.Index).ToList()
            For Each candidate In candidates
                ' Skipping candidates with Index at or below the current one excludes the facet
                ' itself and checks each unordered pair only once.
                If candidate.Index <= current.Index Then Continue For
                candidatePairs += 1
                If candidatePairs > MaximumClearanceCandidatePairs Then _
                    Throw New ClearanceDiagnosticException(
                        "Готовая поверхность конуса содержит слишком много пересекающихся фасет в области лестницы.")
                Dim overlap = ClearanceOverlay(current.Footprint, candidate.Footprint,
                    NetTopologySuite.Operation.Overlay.SpatialFunction.Intersection)
                If overlap.IsEmpty OrElse overlap.Area <= areaTolerance Then Continue For
                ' Only the part of the overlap inside the design coverage matters; overlaps
                ' elsewhere are allowed.
                Dim stairCone = ClearanceOverlay(overlap, designCoverage,
                    NetTopologySuite.Operation.Overlay.SpatialFunction.Intersection)
                If stairCone.IsEmpty OrElse stairCone.Area <= areaTolerance Then Continue For
                ' Heights are compared only at the vertices of the clipped region.
                For Each coordinate In stairCone.Coordinates
                    If Math.Abs(current.Elevation(coordinate.X, coordinate.Y) -
                                candidate.Elevation(coordinate.X, coordinate.Y)) > elevationTolerance Then _
                        Throw New ClearanceDiagnosticException(
                            "Готовая поверхность конуса имеет перекрывающиеся фасеты с разными отметками в области лестницы.")
                Next coordinate
            Next candidate
        Next current
    End Sub

    ''' <summary>
    ''' The comparison is inclusive: a difference exactly equal to tolerance counts as the same.
    ''' </summary>
    Private Shared Function Same(first As Double, second As Double, tolerance As Double) As Boolean
        Return Math.Abs(first - second) <= tolerance
    End Function

End Class
