' Checks, measures and builds the strip-shaped grids used for the toe and riprap of each side.
' Each grid is a list of sections, and each section is a row of points; a strip row has exactly
' two points, a start and an end. Validation first checks the triangulated quads between
' consecutive sections for a consistent winding. It then checks that each strip's closed outline
' does not cross itself, and finally that the strips of different sides do not overlap, including
' concrete against riprap. Volume is the signed tetrahedron sum over the closed surface, plan area
' is the sum of triangle areas, and ground strips are built by offsetting inner points along
' sample normals and sampling the terrain.
Partial Public NotInheritable Class BridgeConeDesignGeometry


    ''' <summary>
    ''' Each quad between sections i and i+1 is split along the diagonal from start(i) to end(i+1).
    ''' All four triangles, top and bottom, must be non-degenerate and share one sign. A strip that
    ''' folds back on itself, or a top and bottom wound in opposite directions, therefore throws.
    ''' Fewer than two sections, mismatched section counts, or any row that is not exactly two
    ''' points fails before any geometry is read.
    ''' </summary>
    Private Shared Sub ValidateStripGeometry(top As List(Of List(Of BridgeConeDesignPoint)), bottom As List(Of List(Of BridgeConeDesignPoint)), caption As String)
        If top.Count < 2 OrElse bottom.Count <> top.Count OrElse
           top.Any(Function(row) row Is Nothing OrElse row.Count <> 2) OrElse
           bottom.Any(Function(row) row Is Nothing OrElse row.Count <> 2) Then
            Throw New InvalidOperationException("Недостаточно сечений для построения " & caption & ".")
        End If

        ' Example: section 0 is (0,0)-(1,0) and section 1 is (0,1)-(1,1), which gives -1 and -1,
        ' so it passes. If section 1 is swapped to (1,1)-(0,1), the values are +1 and -1, so the
        ' signs differ and it throws.
        For sectionIndex = 0 To top.Count - 2
            Dim topStartTriangle = SignedTriangleArea2D(top(sectionIndex)(0), top(sectionIndex + 1)(0), top(sectionIndex + 1)(1))
            Dim topEndTriangle = SignedTriangleArea2D(top(sectionIndex)(0), top(sectionIndex + 1)(1), top(sectionIndex)(1))
            Dim bottomStartTriangle = SignedTriangleArea2D(bottom(sectionIndex)(0), bottom(sectionIndex + 1)(0), bottom(sectionIndex + 1)(1))
            Dim bottomEndTriangle = SignedTriangleArea2D(bottom(sectionIndex)(0), bottom(sectionIndex + 1)(1), bottom(sectionIndex)(1))
            ' Near-zero areas are rejected first, so Math.Sign below never sees zero and only
            ' compares real orientations.
            If Math.Abs(topStartTriangle) <= StandardTiny OrElse Math.Abs(topEndTriangle) <= StandardTiny OrElse
               Math.Abs(bottomStartTriangle) <= StandardTiny OrElse Math.Abs(bottomEndTriangle) <= StandardTiny OrElse
               Math.Sign(topStartTriangle) <> Math.Sign(topEndTriangle) OrElse
               Math.Sign(topStartTriangle) <> Math.Sign(bottomStartTriangle) OrElse
               Math.Sign(topStartTriangle) <> Math.Sign(bottomEndTriangle) Then
                Throw New InvalidOperationException("Сетка " & caption & " вывернута или самопересекается.")
            End If
        Next
        ' The per-quad test is local, so a strip that curls round and crosses a distant part of
        ' itself still passes it; the outline tests catch that case.
        ValidateSimpleFootprint(top, caption)
        ValidateSimpleFootprint(bottom, caption)
    End Sub

    ''' <summary>
    ''' Gives twice the signed area, which is the Z component of the cross product
    ''' (second-first)×(third-first). It is positive when the three points turn counter-clockwise.
    ''' Example: (0,0),(1,0),(0,1) gives 1.
    ''' </summary>
    Private Shared Function SignedTriangleArea2D(first As BridgeConeDesignPoint, second As BridgeConeDesignPoint, third As BridgeConeDesignPoint) As Double
        Return (second.X - first.X) * (third.Y - first.Y) - (second.Y - first.Y) * (third.X - first.X)
    End Function

    ''' <summary>
    ''' Tests every pair of non-adjacent outline edges, counting mere touching as an intersection.
    ''' For a two-section strip the outline has four edges, so only the pairs (0,2) and (1,3) are
    ''' compared.
    ''' </summary>
    Private Shared Sub ValidateSimpleFootprint(grid As List(Of List(Of BridgeConeDesignPoint)), caption As String)
        Dim footprint = StripFootprint(grid)
        For firstIndex = 0 To footprint.Count - 1
            Dim firstEnd = (firstIndex + 1) Mod footprint.Count
            For secondIndex = firstIndex + 1 To footprint.Count - 1
                Dim secondEnd = (secondIndex + 1) Mod footprint.Count
                ' Adjacent edges always share a vertex and would always "touch". secondEnd =
                ' firstIndex covers the wrap-around pair. Example: with four points, edges 0 and 3
                ' are skipped because edge 3 ends at point 0.
                If firstEnd = secondIndex OrElse secondEnd = firstIndex Then Continue For
                If SegmentsIntersect(footprint(firstIndex), footprint(firstEnd), footprint(secondIndex), footprint(secondEnd), True) Then
                    Throw New InvalidOperationException("Контур " & caption & " самопересекается.")
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Start points are walked forward and end points backward, giving a closed ring of 2n points
    ''' with no repeated closing vertex. Only row indices 0 and 1 are read.
    ''' </summary>
    Private Shared Function StripFootprint(grid As List(Of List(Of BridgeConeDesignPoint))) As List(Of BridgeConeDesignPoint)
        Dim footprint As New List(Of BridgeConeDesignPoint)
        For sectionIndex = 0 To grid.Count - 1
            footprint.Add(grid(sectionIndex)(0))
        Next
        For sectionIndex = grid.Count - 1 To 0 Step -1
            footprint.Add(grid(sectionIndex)(1))
        Next
        Return footprint
    End Function

    ''' <summary>
    ''' Compares each unordered pair of sides for one material, on both the top and bottom grids. A
    ''' side counts as empty by its top grid alone.
    ''' </summary>
    Private Shared Sub ValidateSideFootprints(sides As List(Of BridgeConeToeSideGeometry), concrete As Boolean)
        For firstIndex = 0 To sides.Count - 2
            Dim firstTopGrid = If(concrete, sides(firstIndex).ToeTopGrid, sides(firstIndex).RiprapTopGrid)
            Dim firstBottomGrid = If(concrete, sides(firstIndex).ToeBottomGrid, sides(firstIndex).RiprapBottomGrid)
            If firstTopGrid.Count = 0 Then Continue For
            For secondIndex = firstIndex + 1 To sides.Count - 1
                Dim secondTopGrid = If(concrete, sides(secondIndex).ToeTopGrid, sides(secondIndex).RiprapTopGrid)
                Dim secondBottomGrid = If(concrete, sides(secondIndex).ToeBottomGrid, sides(secondIndex).RiprapBottomGrid)
                If secondTopGrid.Count = 0 Then Continue For
                If FootprintsOverlap(firstTopGrid, secondTopGrid) OrElse FootprintsOverlap(firstBottomGrid, secondBottomGrid) Then
                    Throw New InvalidOperationException("Конструкции подошвы соседних сторон физически перекрываются.")
                End If
            Next
        Next
        ' Only the concrete pass also checks concrete against riprap, so calling with concrete set
        ' to True covers the mixed pairs.
        If concrete Then ValidateCrossMaterialSideFootprints(sides)
    End Sub

    ''' <summary>
    ''' The outer loop is always the concrete strip and the inner loop the riprap strip, so every
    ''' ordered concrete/riprap pairing between different Side values is tried. A side's own
    ''' concrete and riprap are never compared.
    ''' </summary>
    Private Shared Sub ValidateCrossMaterialSideFootprints(sides As List(Of BridgeConeToeSideGeometry))
        For Each concreteSide In sides
            If concreteSide.ToeTopGrid.Count = 0 Then Continue For
            For Each riprapSide In sides
                If concreteSide.Side = riprapSide.Side OrElse riprapSide.RiprapTopGrid.Count = 0 Then Continue For
                If FootprintsOverlap(concreteSide.ToeTopGrid, riprapSide.RiprapTopGrid) OrElse
                   FootprintsOverlap(concreteSide.ToeBottomGrid, riprapSide.RiprapBottomGrid) Then
                    Throw New InvalidOperationException("Бетонный упор и рисберма соседних сторон физически перекрываются.")
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Overlap means either two outline edges properly cross, or a vertex of one outline lies
    ''' strictly inside the other. The second test catches one outline wholly inside the other with
    ''' no crossing edges. Touching is excluded in both tests, so strips sharing an edge or a vertex
    ''' are not treated as overlapping.
    ''' </summary>
    Private Shared Function FootprintsOverlap(firstGrid As List(Of List(Of BridgeConeDesignPoint)), secondGrid As List(Of List(Of BridgeConeDesignPoint))) As Boolean
        Dim firstFootprint = StripFootprint(firstGrid)
        Dim secondFootprint = StripFootprint(secondGrid)
        For firstIndex = 0 To firstFootprint.Count - 1
            For secondIndex = 0 To secondFootprint.Count - 1
                If SegmentsIntersect(
                    firstFootprint(firstIndex),
                    firstFootprint(If(firstIndex + 1 = firstFootprint.Count, 0, firstIndex + 1)),
                    secondFootprint(secondIndex),
                    secondFootprint(If(secondIndex + 1 = secondFootprint.Count, 0, secondIndex + 1)),
                    False) Then
                    Return True
                End If
            Next
        Next
        Return firstFootprint.Any(Function(point) PointInsideFootprint(point, secondFootprint)) OrElse
               secondFootprint.Any(Function(point) PointInsideFootprint(point, firstFootprint))
    End Function

    ''' <summary>
    ''' A proper crossing needs each segment's endpoints to lie on opposite sides of the other
    ''' segment's line. Example: (0,0)-(2,2) against (0,2)-(2,0) gives the products 4×-4 and -4×4,
    ''' both negative, so the result is True.
    ''' </summary>
    Private Shared Function SegmentsIntersect(firstStart As BridgeConeDesignPoint, firstEnd As BridgeConeDesignPoint, secondStart As BridgeConeDesignPoint, secondEnd As BridgeConeDesignPoint, includeTouching As Boolean) As Boolean
        Const tiny = 0.0000000001
        Dim firstToSecondStart = SignedTriangleArea2D(firstStart, firstEnd, secondStart)
        Dim firstToSecondEnd = SignedTriangleArea2D(firstStart, firstEnd, secondEnd)
        Dim secondToFirstStart = SignedTriangleArea2D(secondStart, secondEnd, firstStart)
        Dim secondToFirstEnd = SignedTriangleArea2D(secondStart, secondEnd, firstEnd)
        If firstToSecondStart * firstToSecondEnd < -tiny AndAlso secondToFirstStart * secondToFirstEnd < -tiny Then Return True
        If Not includeTouching Then Return False
        ' When touching counts, it is enough for one endpoint to be collinear with the other
        ' segment and within that segment's bounding box.
        Return (Math.Abs(firstToSecondStart) <= tiny AndAlso PointOnSegment(secondStart, firstStart, firstEnd, tiny)) OrElse
               (Math.Abs(firstToSecondEnd) <= tiny AndAlso PointOnSegment(secondEnd, firstStart, firstEnd, tiny)) OrElse
               (Math.Abs(secondToFirstStart) <= tiny AndAlso PointOnSegment(firstStart, secondStart, secondEnd, tiny)) OrElse
               (Math.Abs(secondToFirstEnd) <= tiny AndAlso PointOnSegment(firstEnd, secondStart, secondEnd, tiny))
    End Function

    ''' <summary>
    ''' This is only a bounding-box check; it means "on the segment" because every caller pairs it
    ''' with a collinearity test.
    ''' </summary>
    Private Shared Function PointOnSegment(point As BridgeConeDesignPoint, first As BridgeConeDesignPoint, last As BridgeConeDesignPoint, tolerance As Double) As Boolean
        Return point.X >= Math.Min(first.X, last.X) - tolerance AndAlso
               point.X <= Math.Max(first.X, last.X) + tolerance AndAlso
               point.Y >= Math.Min(first.Y, last.Y) - tolerance AndAlso
               point.Y <= Math.Max(first.Y, last.Y) + tolerance
    End Function

    ''' <summary>
    ''' A point lying on any edge returns False, so boundary points count as outside. After that, an
    ''' even-odd ray is cast towards +X.
    ''' </summary>
    Private Shared Function PointInsideFootprint(point As BridgeConeDesignPoint, polygon As List(Of BridgeConeDesignPoint)) As Boolean
        For vertexIndex = 0 To polygon.Count - 1
            Dim nextIndex = If(vertexIndex + 1 = polygon.Count, 0, vertexIndex + 1)
            If Math.Abs(SignedTriangleArea2D(polygon(vertexIndex), polygon(nextIndex), point)) <= 0.0000000001 AndAlso
               PointOnSegment(point, polygon(vertexIndex), polygon(nextIndex), 0.0000000001) Then
                Return False
            End If
        Next
        Dim inside = False
        Dim previousIndex = polygon.Count - 1
        For vertexIndex = 0 To polygon.Count - 1
            ' This is a half-open straddle test, so a vertex lying exactly on the ray's height is
            ' counted once, not twice. Straddling also guarantees the Y difference in the division
            ' below is non-zero.
            If (polygon(vertexIndex).Y > point.Y) <> (polygon(previousIndex).Y > point.Y) Then
                ' Example: for the square (0,0),(2,0),(2,2),(0,2) and the point (1,1), the edges
                ' crossing y=1 meet it at x=2 and x=0. Only x=2 lies to the right, so there is one
                ' toggle and the point is inside.
                If point.X < (polygon(previousIndex).X - polygon(vertexIndex).X) * (point.Y - polygon(vertexIndex).Y) /
                             (polygon(previousIndex).Y - polygon(vertexIndex).Y) + polygon(vertexIndex).X Then
                    inside = Not inside
                End If
            End If
            previousIndex = vertexIndex
        Next
        Return inside
    End Function

    ''' <summary>
    ''' For each pair of consecutive sections, this takes the four end-side points (index 1) of top
    ''' and bottom. The plane is built through topRight, nextTopRight and nextBottomRight, and the
    ''' test measures how far bottomRight lies from it. Fewer than two sections returns True.
    ''' </summary>
    Private Shared Function OuterFaceQuadsArePlanar(
        top As List(Of List(Of BridgeConeDesignPoint)),
        bottom As List(Of List(Of BridgeConeDesignPoint))) As Boolean

        For sectionIndex = 0 To top.Count - 2
            Dim topRight = top(sectionIndex)(1)
            Dim nextTopRight = top(sectionIndex + 1)(1)
            Dim nextBottomRight = bottom(sectionIndex + 1)(1)
            Dim bottomRight = bottom(sectionIndex)(1)
            Dim firstX = nextTopRight.X - topRight.X
            Dim firstY = nextTopRight.Y - topRight.Y
            Dim firstZ = nextTopRight.Z - topRight.Z
            Dim secondX = nextBottomRight.X - topRight.X
            Dim secondY = nextBottomRight.Y - topRight.Y
            Dim secondZ = nextBottomRight.Z - topRight.Z
            Dim normalX = firstY * secondZ - firstZ * secondY
            Dim normalY = firstZ * secondX - firstX * secondZ
            Dim normalZ = firstX * secondY - firstY * secondX
            Dim normalLength = Math.Sqrt(normalX * normalX + normalY * normalY + normalZ * normalZ)
            ' Three collinear or coincident points define no plane, so the quad is reported as not
            ' planar.
            If normalLength <= StandardTiny Then Return False
            Dim distanceFromOriginPlane = Math.Abs(
                normalX * (bottomRight.X - topRight.X) +
                normalY * (bottomRight.Y - topRight.Y) +
                normalZ * (bottomRight.Z - topRight.Z)) / normalLength
            ' The tolerance is 1e-8 times the longest edge from topRight, but never less than 1e-8
            ' in absolute terms.
            Dim scale = Math.Max(1.0, Math.Max(Distance3D(topRight, nextTopRight),
                                               Math.Max(Distance3D(topRight, nextBottomRight),
                                                        Distance3D(topRight, bottomRight))))
            If distanceFromOriginPlane > 0.00000001 * scale Then Return False
        Next
        Return True
    End Function

    Private Shared Function Distance3D(first As BridgeConeDesignPoint, second As BridgeConeDesignPoint) As Double
        Dim deltaX = second.X - first.X
        Dim deltaY = second.Y - first.Y
        Dim deltaZ = second.Z - first.Z
        Return Math.Sqrt(deltaX * deltaX + deltaY * deltaY + deltaZ * deltaZ)
    End Function

    ''' <summary>
    ''' Sums signed tetrahedra from one fixed origin over a closed surface made of top, bottom, two
    ''' long walls and two end caps; this sum equals six times the enclosed volume. Any origin gives
    ''' the same total, and using a grid point keeps the magnitudes small. Rows may be any width,
    ''' but each must have as many points as top(0). Math.Abs makes the result independent of the
    ''' overall winding.
    ''' </summary>
    Private Shared Function ClosedGridVolume(top As List(Of List(Of BridgeConeDesignPoint)), bottom As List(Of List(Of BridgeConeDesignPoint))) As Double
        Dim origin = top(0)(0)
        Dim sixVolume As Double
        For sectionIndex = 0 To top.Count - 2
            For vertexIndex = 0 To top(0).Count - 2
                ' Bottom quads use the reverse vertex order of top quads, so the two faces point
                ' in opposite directions, as a closed surface requires.
                sixVolume += QuadSixVolume(top(sectionIndex)(vertexIndex), top(sectionIndex)(vertexIndex + 1), top(sectionIndex + 1)(vertexIndex + 1), top(sectionIndex + 1)(vertexIndex), origin)
                sixVolume += QuadSixVolume(bottom(sectionIndex)(vertexIndex), bottom(sectionIndex + 1)(vertexIndex), bottom(sectionIndex + 1)(vertexIndex + 1), bottom(sectionIndex)(vertexIndex + 1), origin)
            Next
        Next
        ' The side walls run along offsets 0 and lastOffset, and the end caps close sections 0 and
        ' lastSection.
        Dim lastSection = top.Count - 1
        Dim lastOffset = top(0).Count - 1
        For sectionIndex = 0 To lastSection - 1
            sixVolume += QuadSixVolume(top(sectionIndex)(0), top(sectionIndex + 1)(0), bottom(sectionIndex + 1)(0), bottom(sectionIndex)(0), origin)
            sixVolume += QuadSixVolume(top(sectionIndex)(lastOffset), bottom(sectionIndex)(lastOffset), bottom(sectionIndex + 1)(lastOffset), top(sectionIndex + 1)(lastOffset), origin)
        Next
        For vertexIndex = 0 To lastOffset - 1
            sixVolume += QuadSixVolume(top(0)(vertexIndex), bottom(0)(vertexIndex), bottom(0)(vertexIndex + 1), top(0)(vertexIndex + 1), origin)
            sixVolume += QuadSixVolume(top(lastSection)(vertexIndex), top(lastSection)(vertexIndex + 1), bottom(lastSection)(vertexIndex + 1), bottom(lastSection)(vertexIndex), origin)
        Next
        Return Math.Abs(sixVolume) / 6.0
    End Function

    Private Shared Function QuadSixVolume(first As BridgeConeDesignPoint, second As BridgeConeDesignPoint, third As BridgeConeDesignPoint, fourth As BridgeConeDesignPoint, origin As BridgeConeDesignPoint) As Double
        ' The quad is split along the first–third diagonal, so for a non-planar quad the result
        ' depends on that choice.
        Return TriangleSixVolume(first, second, third, origin) + TriangleSixVolume(third, fourth, first, origin)
    End Function

    ''' <summary>
    ''' Computes the scalar triple product of the three vectors measured from origin, which is six
    ''' times the signed tetrahedron volume. Example: (1,0,0),(0,1,0),(0,0,1) from (0,0,0) gives 1,
    ''' a volume of 1/6.
    ''' </summary>
    Private Shared Function TriangleSixVolume(first As BridgeConeDesignPoint, second As BridgeConeDesignPoint, third As BridgeConeDesignPoint, origin As BridgeConeDesignPoint) As Double
        Dim firstX = first.X - origin.X
        Dim firstY = first.Y - origin.Y
        Dim firstZ = first.Z - origin.Z
        Dim secondX = second.X - origin.X
        Dim secondY = second.Y - origin.Y
        Dim secondZ = second.Z - origin.Z
        Dim thirdX = third.X - origin.X
        Dim thirdY = third.Y - origin.Y
        Dim thirdZ = third.Z - origin.Z
        Return firstX * (secondY * thirdZ - secondZ * thirdY) - firstY * (secondX * thirdZ - secondZ * thirdX) + firstZ * (secondX * thirdY - secondY * thirdX)
    End Function

    Private Shared Sub BuildGroundStrip(inner As List(Of BridgeConeDesignPoint),
                                        samples As List(Of BoundarySample),
                                        width As Double,
                                        depth As Double,
                                        parameters As BridgeConeEndDesignParameters,
                                        terrain As BridgeConeTerrainSampler,
                                        top As List(Of List(Of BridgeConeDesignPoint)),
                                        bottom As List(Of List(Of BridgeConeDesignPoint)))
        ' inner needs at least samples.Count points, matched by index. The outer point lies width
        ' along the sample normal, which is exactly width away when the normal has unit length.
        ' Elevations come from RequireGround at both plan points. The bottom row is the same plan
        ' points lowered by depth, and each row has the two points that ValidateStripGeometry
        ' expects. Rows are appended to the lists passed in.
        For sectionIndex = 0 To samples.Count - 1
            Dim sample = samples(sectionIndex)
            Dim start = inner(sectionIndex)
            Dim endX = start.X + sample.NormalX * width
            Dim endY = start.Y + sample.NormalY * width
            Dim startElevation = RequireGround(parameters, terrain, start.X, start.Y)
            Dim endElevation = RequireGround(parameters, terrain, endX, endY)
            top.Add(New List(Of BridgeConeDesignPoint) From {
                New BridgeConeDesignPoint(start.X, start.Y, startElevation),
                New BridgeConeDesignPoint(endX, endY, endElevation)})
            bottom.Add(New List(Of BridgeConeDesignPoint) From {
                New BridgeConeDesignPoint(start.X, start.Y, startElevation - depth),
                New BridgeConeDesignPoint(endX, endY, endElevation - depth)})
        Next
    End Sub

    ''' <summary>
    ''' Uses the same diagonal split as ValidateStripGeometry but with unsigned triangle areas.
    ''' Example: the strip (0,0)-(1,0), (0,1)-(1,1) gives 0.5 + 0.5 = 1.
    ''' </summary>
    Private Shared Function StripPlanArea(grid As List(Of List(Of BridgeConeDesignPoint))) As Double
        Dim area As Double
        For sectionIndex = 0 To grid.Count - 2
            area += TriangleArea2D(grid(sectionIndex)(0), grid(sectionIndex + 1)(0), grid(sectionIndex + 1)(1))
            area += TriangleArea2D(grid(sectionIndex)(0), grid(sectionIndex + 1)(1), grid(sectionIndex)(1))
        Next
        Return area
    End Function

    Private Shared Function TriangleArea2D(first As BridgeConeDesignPoint, second As BridgeConeDesignPoint, third As BridgeConeDesignPoint) As Double
        ' Half the absolute 2D cross product; Z is ignored, so this is the area in plan.
        Return Math.Abs((second.X - first.X) * (third.Y - first.Y) - (second.Y - first.Y) * (third.X - first.X)) * 0.5
    End Function

    ''' <summary>
    ''' Half the length of the 3D cross product, giving the true area of a sloped triangle.
    ''' </summary>
    Private Shared Function TriangleArea3D(first As BridgeConeDesignPoint, second As BridgeConeDesignPoint, third As BridgeConeDesignPoint) As Double
        Dim x1 = second.X - first.X
        Dim y1 = second.Y - first.Y
        Dim z1 = second.Z - first.Z
        Dim x2 = third.X - first.X
        Dim y2 = third.Y - first.Y
        Dim z2 = third.Z - first.Z
        Dim nx = y1 * z2 - z1 * y2
        Dim ny = z1 * x2 - x1 * z2
        Dim nz = x1 * y2 - y1 * x2
        Return Math.Sqrt(nx * nx + ny * ny + nz * nz) * 0.5
    End Function

    Private Shared Sub RequireFinite(value As Double, caption As String)
        ' NaN and both infinities are rejected as data errors, with the caption naming the value.
        If Not IsFinite(value) Then
            Throw New IO.InvalidDataException(caption & " содержит недопустимое значение.")
        End If
    End Sub

    Private Shared Sub RequireFinitePositive(value As Double, caption As String)
        RequireFinite(value, caption)
        ' Values that are positive but not above MinimumLength are also rejected.
        If value <= MinimumLength Then
            Throw New IO.InvalidDataException(caption & " должен быть больше нуля.")
        End If
    End Sub

    Private Shared Sub RequireFiniteNonNegative(value As Double, caption As String)
        RequireFinite(value, caption)
        ' Zero is accepted, and so is -0.0, because -0.0 < 0.0 is False.
        If value < 0.0 Then
            Throw New IO.InvalidDataException(caption & " не может быть отрицательным.")
        End If
    End Sub

    Private Shared Function IsFinite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

End Class
