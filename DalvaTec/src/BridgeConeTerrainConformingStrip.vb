' Builds a solid strip whose top follows a terrain surface and whose thickness follows a pair of
' design grids. Build validates the grids and terrain and splits each grid cell into two plan
' triangles. It passes each triangle to AddSourceTriangle with running totals of expected area,
' covered area and volume. AddSourceTriangle clips the triangle against every terrain triangle
' with NetTopologySuite and requires the fragments to cover it without gaps or overlaps. It then
' fans each fragment into triangles, lifts their corners onto the terrain and pairs each corner
' with a bottom point at the interpolated design thickness. CreateCellFaces closes each pair into
' an eight-face solid, and the volumes of these solids are summed into the result.
Imports System.IO

Public NotInheritable Class BridgeConeTerrainConformingStrip
    ''' <summary>
    ''' Upper bound on source-triangle × terrain-triangle overlay tests, checked once in Build
    ''' before any clipping starts.
    ''' </summary>
    Private Const MaximumCandidatePairs As Integer = 1000000
    ''' <summary>
    ''' Cap on the number of output cells across the whole strip; AddSourceTriangle checks it before
    ''' adding each cell.
    ''' </summary>
    Private Const MaximumCells As Integer = 100000

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Grids are indexed [row][column] and must have the same shape. Tolerance is a length, and it
    ''' is squared wherever it bounds an area. Any invalid input, gap or overlap throws instead of
    ''' producing a partial result.
    ''' </summary>
    Public Shared Function Build(
        topGrid As List(Of List(Of BridgeConeDesignPoint)),
        bottomGrid As List(Of List(Of BridgeConeDesignPoint)),
        terrainTriangles As IEnumerable(Of BridgeConeTerrainTriangle),
        tolerance As Double) As BridgeConeTerrainConformingStripResult
        ValidateGridPair(topGrid, bottomGrid)
        If terrainTriangles Is Nothing Then
            Throw New ArgumentNullException(NameOf(terrainTriangles))
        End If
        If Not IsFinite(tolerance) OrElse tolerance <= 0.0 Then
            Throw New ArgumentOutOfRangeException(NameOf(tolerance))
        End If

        ' Materialised once because the list is walked again for every source triangle.
        Dim terrain As List(Of BridgeConeTerrainTriangle) = terrainTriangles.ToList()
        If terrain.Count = 0 Then
            Throw New BridgeConeTerrainCoverageException(
                BridgeConeTerrainCoverageReason.ExactFacetCoverageMissing,
                "Поверхность не содержит треугольников под полосой.")
        End If
        ' Все фрагменты ограничены покрытием источника; верхняя оценка не допускает взрывной перебор пар треугольников.
        For Each triangle As BridgeConeTerrainTriangle In terrain
            ValidateTerrainTriangle(triangle, tolerance)
        Next

        ' Estimates the work as two source triangles per grid cell times all terrain triangles.
        ' Example: an 11×11 grid gives 10×10×2 = 200 source triangles, so 5000 terrain triangles
        ' pass and 5001 are rejected.
        If CLng((topGrid.Count - 1) * (topGrid(0).Count - 1) * 2) * CLng(terrain.Count) > MaximumCandidatePairs Then
            Throw New InvalidDataException("Слишком много треугольников поверхности для точного построения полосы.")
        End If

        Dim cells As New List(Of BridgeConeTerrainConformingCell)()
        Dim expectedArea As Double
        Dim actualArea As Double
        Dim totalVolume As Double

        ' Cell corners are A (row, column), B (next row), C (next row and column) and D (next
        ' column). The cell is split along A–C into ABC and ACD. The bottom grid uses the same
        ' indices, so each top corner pairs with its own bottom corner.
        For row As Integer = 0 To topGrid.Count - 2
            For column As Integer = 0 To topGrid(row).Count - 2
                Dim topA As BridgeConeDesignPoint = topGrid(row)(column)
                Dim topB As BridgeConeDesignPoint = topGrid(row + 1)(column)
                Dim topC As BridgeConeDesignPoint = topGrid(row + 1)(column + 1)
                Dim topD As BridgeConeDesignPoint = topGrid(row)(column + 1)
                Dim bottomA As BridgeConeDesignPoint = bottomGrid(row)(column)
                Dim bottomB As BridgeConeDesignPoint = bottomGrid(row + 1)(column)
                Dim bottomC As BridgeConeDesignPoint = bottomGrid(row + 1)(column + 1)
                Dim bottomD As BridgeConeDesignPoint = bottomGrid(row)(column + 1)

                ' Both halves update the same ByRef totals and the shared cells list.
                AddSourceTriangle(topA, topB, topC, bottomA, bottomB, bottomC, terrain, tolerance, cells, expectedArea, actualArea, totalVolume)
                AddSourceTriangle(topA, topC, topD, bottomA, bottomC, bottomD, terrain, tolerance, cells, expectedArea, actualArea, totalVolume)
            Next
        Next

        ' Requires the summed volume to exceed the strip's plan area times tolerance, which means
        ' an average thickness above tolerance. Example: 50 square units at tolerance 0.001 need
        ' more than 0.05.
        If cells.Count = 0 OrElse Not IsFinite(totalVolume) OrElse totalVolume <= expectedArea * tolerance Then
            Throw New InvalidDataException("Точное тело полосы имеет нулевой объем.")
        End If

        Return New BridgeConeTerrainConformingStripResult(cells, actualArea, totalVolume)
    End Function

    ''' <summary>
    ''' Clips one source plan triangle against the terrain, checks exact coverage, and appends one
    ''' prism cell per fan triangle of each fragment. expectedArea grows by the source area,
    ''' actualArea by the covered area and totalVolume by each cell's volume.
    ''' </summary>
    Private Shared Sub AddSourceTriangle(
        topA As BridgeConeDesignPoint,
        topB As BridgeConeDesignPoint,
        topC As BridgeConeDesignPoint,
        bottomA As BridgeConeDesignPoint,
        bottomB As BridgeConeDesignPoint,
        bottomC As BridgeConeDesignPoint,
        terrain As List(Of BridgeConeTerrainTriangle),
        tolerance As Double,
        cells As List(Of BridgeConeTerrainConformingCell),
        ByRef expectedArea As Double,
        ByRef actualArea As Double,
        ByRef totalVolume As Double)
        ' Half the absolute cross product gives the plan area; only X and Y are used.
        Dim sourceArea As Double = Math.Abs(SignedArea2D(topA, topB, topC)) * 0.5
        If sourceArea <= tolerance * tolerance Then
            Throw New InvalidDataException("Полоса содержит вырожденную ячейку.")
        End If

        expectedArea += sourceArea
        ' Fragment area threshold: 32·tolerance² for ordinary cells, growing with the source area
        ' only for very large ones. Example: tolerance 0.001 gives 3.2e-5 unless the source area
        ' exceeds 3.2e7.
        Dim areaTolerance As Double = Math.Max(tolerance * tolerance * 32.0, sourceArea * 1.0E-12)
        Dim factory As New NetTopologySuite.Geometries.GeometryFactory()
        Dim stripTriangle As NetTopologySuite.Geometries.Polygon = CreatePlanTriangle(factory, topA, topB, topC)
        ' Полигональные пересечения обрабатывают общие рёбра и узлы без пограничных ложных фрагментов.
        Dim fragments As New List(Of Tuple(Of BridgeConeTerrainTriangle, NetTopologySuite.Geometries.Geometry))()

        ' Every terrain triangle is tested against this source triangle; these are the pairs
        ' bounded in Build.
        For Each surfaceTriangle As BridgeConeTerrainTriangle In terrain
            Dim terrainTriangle As NetTopologySuite.Geometries.Polygon =
                CreatePlanTriangle(factory, surfaceTriangle.A, surfaceTriangle.B, surfaceTriangle.C)
            ' Robust plan intersection of the two triangles. The result may be empty, a polygon,
            ' or a collection that also holds lines or points from touching edges.
            Dim overlay As NetTopologySuite.Geometries.Geometry =
                NetTopologySuite.Operation.OverlayNG.OverlayNGRobust.Overlay(
                    stripTriangle,
                    terrainTriangle,
                    NetTopologySuite.Operation.Overlay.SpatialFunction.Intersection)
            For Each fragment As NetTopologySuite.Geometries.Polygon In GetPolygons(overlay)
                ' Fragments at or below the threshold are dropped as slivers.
                If fragment.Area > areaTolerance Then
                    fragments.Add(Tuple.Create(surfaceTriangle, CType(fragment, NetTopologySuite.Geometries.Geometry)))
                End If
            Next
        Next

        If fragments.Count = 0 Then
            Throw New BridgeConeTerrainCoverageException(
                BridgeConeTerrainCoverageReason.ExactFacetCoverageMissing,
                "Поверхность не полностью покрывает полосу.")
        End If

        ' Summed fragment area compared with this union reveals overlaps, and subtracting the
        ' union from the source triangle reveals gaps.
        Dim fragmentUnion As NetTopologySuite.Geometries.Geometry =
            NetTopologySuite.Operation.OverlayNG.OverlayNGRobust.Union(fragments.Select(Function(item) item.Item2))
        Dim uncovered As NetTopologySuite.Geometries.Geometry =
            NetTopologySuite.Operation.OverlayNG.OverlayNGRobust.Overlay(
                stripTriangle,
                fragmentUnion,
                NetTopologySuite.Operation.Overlay.SpatialFunction.Difference)
        ' Overlapping terrain triangles make the summed area exceed the union. Example: two
        ' fragments of 1.0 sharing 0.2 sum to 2.0 against a union of 1.8, an excess of 0.2.
        If fragments.Sum(Function(item) item.Item2.Area) - fragmentUnion.Area > areaTolerance Then
            Throw New InvalidDataException("Треугольники поверхности перекрываются в пределах полосы.")
        End If
        ' Any uncovered remainder above the threshold is a gap in the terrain under the strip.
        If Not uncovered.IsEmpty AndAlso uncovered.Area > areaTolerance Then
            Throw New BridgeConeTerrainCoverageException(
                BridgeConeTerrainCoverageReason.ExactFacetCoverageMissing,
                "Поверхность не полностью покрывает полосу.")
        End If

        ' Covered area goes into the result; expectedArea only feeds the final volume threshold in
        ' Build.
        actualArea += fragmentUnion.Area
        ' Each fragment stays tied to the terrain triangle it came from, and that triangle
        ' supplies the fragment's heights.
        For Each terrainPair As Tuple(Of BridgeConeTerrainTriangle, NetTopologySuite.Geometries.Geometry) In fragments
            Dim terrainTriangle As BridgeConeTerrainTriangle = terrainPair.Item1
            For Each fragment As NetTopologySuite.Geometries.Polygon In GetPolygons(terrainPair.Item2)
                ' The fan triangulation below walks only the exterior ring, so a hole cannot be
                ' represented.
                If fragment.NumInteriorRings <> 0 Then
                    Throw New InvalidDataException("Пересечение поверхности с полосой имеет отверстие.")
                End If

                ' The exterior ring repeats its first coordinate at the end, so that copy is
                ' dropped.
                Dim ring As IEnumerable(Of NetTopologySuite.Geometries.Coordinate) =
                    fragment.ExteriorRing.Coordinates.Take(fragment.ExteriorRing.Coordinates.Length - 1)
                Dim planPoints As List(Of BridgeConeDesignPoint) = ring.Select(
                    Function(value) New BridgeConeDesignPoint(value.X, value.Y, 0.0)).ToList()
                ' Fans from the first ring vertex, so n vertices give n − 2 triangles. The
                ' intersection of two triangles is convex, so every fan triangle lies inside the
                ' fragment.
                For triangleIndex As Integer = 1 To planPoints.Count - 2
                    Dim planA As BridgeConeDesignPoint = planPoints(0)
                    Dim planB As BridgeConeDesignPoint = planPoints(triangleIndex)
                    Dim planC As BridgeConeDesignPoint = planPoints(triangleIndex + 1)
                    Dim fragmentArea As Double = Math.Abs(SignedArea2D(planA, planB, planC)) * 0.5
                    ' Thin fan triangles are skipped; their area stays in actualArea but adds no
                    ' cell or volume.
                    If fragmentArea <= areaTolerance Then
                        Continue For
                    End If
                    ' Checked before each add, so the shared list never grows past MaximumCells
                    ' during one Build call.
                    If cells.Count >= MaximumCells Then
                        Throw New InvalidDataException("Превышено допустимое число точных фасет полосы.")
                    End If

                    ' Top corners keep the fragment's plan position and take their height from the
                    ' terrain triangle that produced the fragment.
                    Dim topTriangle As List(Of BridgeConeDesignPoint) = New List(Of BridgeConeDesignPoint) From {
                        TerrainPoint(planA, terrainTriangle, tolerance),
                        TerrainPoint(planB, terrainTriangle, tolerance),
                        TerrainPoint(planC, terrainTriangle, tolerance)}
                    ' Bottom corners come from the source cell rather than the terrain, so the
                    ' cell keeps the design thickness.
                    Dim bottomTriangle As List(Of BridgeConeDesignPoint) = New List(Of BridgeConeDesignPoint) From {
                        PairedBottom(topTriangle(0), topA, topB, topC, bottomA, bottomB, bottomC, tolerance),
                        PairedBottom(topTriangle(1), topA, topB, topC, bottomA, bottomB, bottomC, tolerance),
                        PairedBottom(topTriangle(2), topA, topB, topC, bottomA, bottomB, bottomC, tolerance)}
                    Dim faces As List(Of List(Of BridgeConeDesignPoint)) =
                        CreateCellFaces(topTriangle, bottomTriangle, tolerance)
                    Dim volume As Double = ClosedVolume(faces)
                    ' Volume must exceed plan area times tolerance, which means a mean thickness
                    ' above tolerance.
                    If Not IsFinite(volume) OrElse volume <= fragmentArea * tolerance Then
                        Throw New InvalidDataException("Фасета точной полосы имеет нулевой объем.")
                    End If
                    cells.Add(New BridgeConeTerrainConformingCell(topTriangle, bottomTriangle, faces, volume))
                    totalVolume += volume
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Closed three-corner plan ring; Z is ignored and the first point is repeated to close the
    ''' ring as the library requires.
    ''' </summary>
    Private Shared Function CreatePlanTriangle(
        factory As NetTopologySuite.Geometries.GeometryFactory,
        a As BridgeConeDesignPoint,
        b As BridgeConeDesignPoint,
        c As BridgeConeDesignPoint) As NetTopologySuite.Geometries.Polygon
        Return factory.CreatePolygon(New NetTopologySuite.Geometries.Coordinate() {
            New NetTopologySuite.Geometries.Coordinate(a.X, a.Y),
            New NetTopologySuite.Geometries.Coordinate(b.X, b.Y),
            New NetTopologySuite.Geometries.Coordinate(c.X, c.Y),
            New NetTopologySuite.Geometries.Coordinate(a.X, a.Y)})
    End Function

    ''' <summary>
    ''' Flattens an overlay result into its polygons, dropping any lines and points.
    ''' </summary>
    Private Shared Function GetPolygons(
        geometry As NetTopologySuite.Geometries.Geometry) As List(Of NetTopologySuite.Geometries.Polygon)
        Dim result As New List(Of NetTopologySuite.Geometries.Polygon)()
        CollectPolygons(geometry, result)
        Return result
    End Function

    Private Shared Sub CollectPolygons(
        geometry As NetTopologySuite.Geometries.Geometry,
        result As List(Of NetTopologySuite.Geometries.Polygon))
        ' Empty and null inputs add nothing.
        If geometry Is Nothing OrElse geometry.IsEmpty Then
            Return
        End If

        Dim polygon As NetTopologySuite.Geometries.Polygon =
            TryCast(geometry, NetTopologySuite.Geometries.Polygon)
        If polygon IsNot Nothing Then
            result.Add(polygon)
            Return
        End If

        Dim collection As NetTopologySuite.Geometries.GeometryCollection =
            TryCast(geometry, NetTopologySuite.Geometries.GeometryCollection)
        ' MultiPolygon is a GeometryCollection in this library, so it is walked here as well, and
        ' nested collections recurse.
        If collection IsNot Nothing Then
            For i As Integer = 0 To collection.NumGeometries - 1
                CollectPolygons(collection.GetGeometryN(i), result)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Lifts a plan point onto the plane of a terrain triangle by weighting its three Z values with
    ''' barycentric coordinates; X and Y are kept. Example: weights 0.5, 0.25 and 0.25 on heights
    ''' 10, 12 and 14 give 11.5.
    ''' </summary>
    Private Shared Function TerrainPoint(
        planPoint As BridgeConeDesignPoint,
        triangle As BridgeConeTerrainTriangle,
        tolerance As Double) As BridgeConeDesignPoint
        Dim coordinates As Double() = Barycentric(planPoint, triangle.A, triangle.B, triangle.C, tolerance)
        Return New BridgeConeDesignPoint(
            planPoint.X,
            planPoint.Y,
            coordinates(0) * triangle.A.Z +
            coordinates(1) * triangle.B.Z +
            coordinates(2) * triangle.C.Z)
    End Function

    ''' <summary>
    ''' Finds the bottom corner paired with a terrain-lifted top point. Barycentric weights of its
    ''' plan position in the source top triangle interpolate the corner thicknesses (top Z minus
    ''' bottom Z) and the bottom plan position. The bottom Z is the actual top Z minus that
    ''' thickness. Example: thicknesses 1, 2 and 3 with weights 0.5, 0.25 and 0.25 give 1.75, so a
    ''' top at 10 yields a bottom at 8.25.
    ''' </summary>
    Private Shared Function PairedBottom(
        actualTop As BridgeConeDesignPoint,
        topA As BridgeConeDesignPoint,
        topB As BridgeConeDesignPoint,
        topC As BridgeConeDesignPoint,
        bottomA As BridgeConeDesignPoint,
        bottomB As BridgeConeDesignPoint,
        bottomC As BridgeConeDesignPoint,
        tolerance As Double) As BridgeConeDesignPoint
        Dim coordinates As Double() = Barycentric(actualTop, topA, topB, topC, tolerance)
        Dim thickness As Double = coordinates(0) * (topA.Z - bottomA.Z) +
            coordinates(1) * (topB.Z - bottomB.Z) +
            coordinates(2) * (topC.Z - bottomC.Z)
        ' A thickness at or below tolerance means the bottom would touch or cross the
        ' terrain-lifted top.
        If Not IsFinite(thickness) OrElse thickness <= tolerance Then
            Throw New InvalidDataException("Нижняя грань точной полосы пересекает верхнюю.")
        End If

        Return New BridgeConeDesignPoint(
            coordinates(0) * bottomA.X + coordinates(1) * bottomB.X + coordinates(2) * bottomC.X,
            coordinates(0) * bottomA.Y + coordinates(1) * bottomB.Y + coordinates(2) * bottomC.Y,
            actualTop.Z - thickness)
    End Function

    ''' <summary>
    ''' Returns weights for a, b and c as ratios of signed sub-areas. The weights sum to 1 and fall
    ''' outside 0..1 for points outside the triangle. Example: a (0,0), b (2,0), c (0,2) and point
    ''' (0.5,0.5) give area 4, alpha 2/4 = 0.5, beta 1/4 = 0.25 and gamma 0.25.
    ''' </summary>
    Private Shared Function Barycentric(
        point As BridgeConeDesignPoint,
        a As BridgeConeDesignPoint,
        b As BridgeConeDesignPoint,
        c As BridgeConeDesignPoint,
        tolerance As Double) As Double()
        Dim area As Double = SignedArea2D(a, b, c)
        ' Rejects near-degenerate triangles before dividing by their doubled area.
        If Math.Abs(area) <= tolerance * tolerance Then
            Throw New InvalidDataException("Не удалось вычислить соответствие фасеты полосы.")
        End If

        Dim alpha As Double = SignedArea2D(point, b, c) / area
        Dim beta As Double = SignedArea2D(a, point, c) / area
        Dim gamma As Double = 1.0 - alpha - beta
        Return New Double() {alpha, beta, gamma}
    End Function

    ''' <summary>
    ''' Строит шесть боковых и две основные грани точной ячейки.
    ''' </summary>
    Friend Shared Function CreateCellFaces(
        topTriangle As IList(Of BridgeConeDesignPoint),
        bottomTriangle As IList(Of BridgeConeDesignPoint),
        tolerance As Double) As List(Of List(Of BridgeConeDesignPoint))
        ' Corners must be in matching order, with top(i) paired with bottom(i); any other count is
        ' rejected.
        If topTriangle Is Nothing OrElse bottomTriangle Is Nothing OrElse
           topTriangle.Count <> 3 OrElse bottomTriangle.Count <> 3 Then
            Throw New InvalidDataException("Для точной фасеты требуется по три верхние и нижние вершины.")
        End If

        Dim faces As New List(Of List(Of BridgeConeDesignPoint))()
        ' The top face is wound 0-2-1 and the bottom face 0-1-2, so in an upright prism their
        ' normals point opposite ways.
        AddOrientedFace(faces, topTriangle(0), topTriangle(2), topTriangle(1), tolerance)
        AddOrientedFace(faces, bottomTriangle(0), bottomTriangle(1), bottomTriangle(2), tolerance)

        ' Each side quad between corner and nextCorner is split into two triangles along one
        ' diagonal.
        For corner As Integer = 0 To 2
            Dim nextCorner As Integer = (corner + 1) Mod 3
            ' firstTopSquared is the squared length of the diagonal
            ' top(corner)–bottom(nextCorner); firstBottomSquared is that of
            ' top(nextCorner)–bottom(corner).
            Dim firstTopSquared As Double =
                DistanceSquared3D(topTriangle(corner), bottomTriangle(nextCorner))
            Dim firstBottomSquared As Double =
                DistanceSquared3D(topTriangle(nextCorner), bottomTriangle(corner))
            Dim firstDiagonal As Boolean
            ' The longer diagonal is used. When the two lengths differ by no more than tolerance²,
            ' the X, Y, Z order of the two top corners decides, so near-ties resolve
            ' deterministically.
            If Math.Abs(firstTopSquared - firstBottomSquared) <= tolerance * tolerance Then
                firstDiagonal = ComparePoints(topTriangle(corner), topTriangle(nextCorner)) <= 0
            Else
                firstDiagonal = firstTopSquared > firstBottomSquared
            End If
            ' Both triangles share the chosen diagonal and traverse it in opposite directions,
            ' keeping the quad's winding from top(corner) to top(nextCorner).
            If firstDiagonal Then
                AddOrientedFace(faces, topTriangle(corner), topTriangle(nextCorner), bottomTriangle(nextCorner), tolerance)
                AddOrientedFace(faces, topTriangle(corner), bottomTriangle(nextCorner), bottomTriangle(corner), tolerance)
            Else
                AddOrientedFace(faces, topTriangle(corner), topTriangle(nextCorner), bottomTriangle(corner), tolerance)
                AddOrientedFace(faces, topTriangle(nextCorner), bottomTriangle(nextCorner), bottomTriangle(corner), tolerance)
            End If
        Next

        If faces.Count <> 8 Then
            Throw New InvalidDataException("Фасета точной полосы содержит вырожденную грань.")
        End If
        ' Flips all faces when the top corners run counter-clockwise in plan; the volume-sign
        ' check below then settles the final orientation.
        If SignedArea2D(topTriangle(0), topTriangle(1), topTriangle(2)) > 0.0 Then
            ReverseFaces(faces)
        End If
        ' After this step the signed volume is non-negative, meaning the faces wind outward under
        ' the right-hand rule.
        If SignedClosedVolume(faces) < 0.0 Then
            ReverseFaces(faces)
        End If
        Return faces
    End Function

    ''' <summary>
    ''' Appends a triangle in the given order unless its cross product is too short. The squared
    ''' length is (2·area)², so faces with area at or below tolerance²/2 throw.
    ''' </summary>
    Private Shared Sub AddOrientedFace(
        faces As List(Of List(Of BridgeConeDesignPoint)),
        first As BridgeConeDesignPoint,
        second As BridgeConeDesignPoint,
        third As BridgeConeDesignPoint,
        tolerance As Double)
        Dim nx As Double = (second.Y - first.Y) * (third.Z - first.Z) -
            (second.Z - first.Z) * (third.Y - first.Y)
        Dim ny As Double = (second.Z - first.Z) * (third.X - first.X) -
            (second.X - first.X) * (third.Z - first.Z)
        Dim nz As Double = (second.X - first.X) * (third.Y - first.Y) -
            (second.Y - first.Y) * (third.X - first.X)
        If nx * nx + ny * ny + nz * nz <= Math.Pow(tolerance, 4.0) Then
            Throw New InvalidDataException("Фасета точной полосы содержит вырожденную грань.")
        End If
        faces.Add(New List(Of BridgeConeDesignPoint) From {first, second, third})
    End Sub

    ''' <summary>
    ''' Orientation-independent volume used for the per-cell check and the totals.
    ''' </summary>
    Private Shared Function ClosedVolume(
        faces As IEnumerable(Of List(Of BridgeConeDesignPoint))) As Double
        Return Math.Abs(SignedClosedVolume(faces))
    End Function

    ''' <summary>
    ''' Sums signed tetrahedron volumes from a reference point to each triangular face. For a
    ''' closed, consistently wound surface the total equals the enclosed volume wherever the
    ''' reference point lies. The average of all face vertices, repeats included, serves as that
    ''' point.
    ''' </summary>
    Private Shared Function SignedClosedVolume(
        faces As IEnumerable(Of List(Of BridgeConeDesignPoint))) As Double
        Dim materialized As List(Of List(Of BridgeConeDesignPoint)) = faces.ToList()
        Dim points As List(Of BridgeConeDesignPoint) = materialized.SelectMany(
            Function(face) face).ToList()
        Dim centroid As New BridgeConeDesignPoint(
            points.Average(Function(point) point.X),
            points.Average(Function(point) point.Y),
            points.Average(Function(point) point.Z))
        Dim signedVolume As Double
        For Each face As List(Of BridgeConeDesignPoint) In materialized
            Dim x1 As Double = face(0).X - centroid.X
            Dim y1 As Double = face(0).Y - centroid.Y
            Dim z1 As Double = face(0).Z - centroid.Z
            Dim x2 As Double = face(1).X - centroid.X
            Dim y2 As Double = face(1).Y - centroid.Y
            Dim z2 As Double = face(1).Z - centroid.Z
            Dim x3 As Double = face(2).X - centroid.X
            Dim y3 As Double = face(2).Y - centroid.Y
            Dim z3 As Double = face(2).Z - centroid.Z
            ' The triple product of the three centred corners over six is the signed volume of one
            ' tetrahedron.
            signedVolume += (x1 * (y2 * z3 - z2 * y3) +
                            y1 * (z2 * x3 - x2 * z3) +
                            z1 * (x2 * y3 - y2 * x3)) / 6.0
        Next
        Return signedVolume
    End Function

    ''' <summary>
    ''' Swaps the second and third vertices in place, flipping each face normal; callers see the
    ''' change because these same lists are returned.
    ''' </summary>
    Private Shared Sub ReverseFaces(faces As IEnumerable(Of List(Of BridgeConeDesignPoint)))
        For Each face As List(Of BridgeConeDesignPoint) In faces
            Dim second As BridgeConeDesignPoint = face(1)
            face(1) = face(2)
            face(2) = second
        Next
    End Sub

    ''' <summary>
    ''' Requires at least 2×2 nodes and equal row counts. Every row of both grids must match the
    ''' length of the first top row, and all coordinates must be finite.
    ''' </summary>
    Private Shared Sub ValidateGridPair(
        topGrid As List(Of List(Of BridgeConeDesignPoint)),
        bottomGrid As List(Of List(Of BridgeConeDesignPoint)))
        If topGrid Is Nothing OrElse bottomGrid Is Nothing OrElse
           topGrid.Count < 2 OrElse topGrid.Count <> bottomGrid.Count OrElse
           topGrid(0) Is Nothing OrElse topGrid(0).Count < 2 Then
            Throw New InvalidDataException("Недостаточно узлов для точной полосы.")
        End If

        Dim columnCount As Integer = topGrid(0).Count
        For row As Integer = 0 To topGrid.Count - 1
            If topGrid(row) Is Nothing OrElse bottomGrid(row) Is Nothing OrElse
               topGrid(row).Count <> columnCount OrElse bottomGrid(row).Count <> columnCount Then
                Throw New InvalidDataException("Сетки точной полосы имеют разные размеры.")
            End If
            For column As Integer = 0 To columnCount - 1
                ValidatePoint(topGrid(row)(column))
                ValidatePoint(bottomGrid(row)(column))
            Next
        Next
    End Sub

    ''' <summary>
    ''' Null, non-finite or plan-degenerate terrain triangles (area at or below tolerance²) are
    ''' rejected up front. A triangle that passes has a doubled area above 2·tolerance², so
    ''' Barycentric's area check on it cannot fail.
    ''' </summary>
    Private Shared Sub ValidateTerrainTriangle(
        triangle As BridgeConeTerrainTriangle,
        tolerance As Double)
        If triangle Is Nothing Then
            Throw New InvalidDataException("Поверхность содержит пустой треугольник.")
        End If
        ValidatePoint(triangle.A)
        ValidatePoint(triangle.B)
        ValidatePoint(triangle.C)
        Dim area As Double = Math.Abs(SignedArea2D(triangle.A, triangle.B, triangle.C)) * 0.5
        If area <= tolerance * tolerance Then
            Throw New InvalidDataException("Поверхность содержит вырожденный треугольник.")
        End If
    End Sub

    Private Shared Sub ValidatePoint(point As BridgeConeDesignPoint)
        If Not IsFinite(point.X) OrElse Not IsFinite(point.Y) OrElse Not IsFinite(point.Z) Then
            Throw New InvalidDataException("Геометрия точной полосы содержит неконечную координату.")
        End If
    End Sub

    ''' <summary>
    ''' Twice the signed plan area of a, b and c, positive when they run counter-clockwise with X to
    ''' the right and Y up.
    ''' </summary>
    Private Shared Function SignedArea2D(
        a As BridgeConeDesignPoint,
        b As BridgeConeDesignPoint,
        c As BridgeConeDesignPoint) As Double
        Return (b.X - a.X) * (c.Y - a.Y) - (b.Y - a.Y) * (c.X - a.X)
    End Function

    Private Shared Function DistanceSquared3D(
        first As BridgeConeDesignPoint,
        second As BridgeConeDesignPoint) As Double
        Dim dx As Double = first.X - second.X
        Dim dy As Double = first.Y - second.Y
        Dim dz As Double = first.Z - second.Z
        Return dx * dx + dy * dy + dz * dz
    End Function

    ''' <summary>
    ''' Lexicographic order by X, then Y, then Z, used as the tie-break in CreateCellFaces.
    ''' </summary>
    Private Shared Function ComparePoints(
        first As BridgeConeDesignPoint,
        second As BridgeConeDesignPoint) As Integer
        Dim comparison As Integer = first.X.CompareTo(second.X)
        If comparison <> 0 Then
            Return comparison
        End If
        comparison = first.Y.CompareTo(second.Y)
        If comparison <> 0 Then
            Return comparison
        End If
        Return first.Z.CompareTo(second.Z)
    End Function

    Private Shared Function IsFinite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

End Class
