' Draws a wireframe preview of the bridge cone design and cuts facet triangles with a vertical
' section plane. DrawThreeDimensionalLegacy sends every design point through Project, which uses
' the yawValue and pitchValue angles. It collects the results as coloured ProjectedLine polylines,
' fits them to the control size and zoomValue, and then draws them. TriangleSectionSegments
' intersects triangles with a plan line and returns two-point segments in local (station,
' elevation) coordinates, clipped to stations at or past the origin. PlanBounds caches the first
' plan extent it computes in planReferenceBounds.
Option Strict On
Option Explicit On

Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Partial Public NotInheritable Class BridgeConeDesignPreviewControl
    Inherits Control

    ''' <summary>
    ''' All lines are projected before any drawing, because the fit-to-window scale depends on the
    ''' combined extent of every projected point.
    ''' </summary>
    Private Sub DrawThreeDimensionalLegacy(targetGraphics As Graphics)
        Dim projectedLines As New List(Of ProjectedLine)()
        For Each gridLine In geometryValue.DesignGrid
            projectedLines.Add(New ProjectedLine(gridLine.Select(Function(point) Project(point)).ToList(), Color.FromArgb(99, 102, 241), 1.0F))
        Next
        ' Cross lines run across the rows at every k-th column, where k = Max(1, columns \ 8). For
        ' example, 20 columns gives step 2, so 10 cross lines at indices 0, 2 … 18, and fewer than
        ' 8 columns gives step 1. Rows too short for an index are skipped, so ragged grids still
        ' draw.
        If geometryValue.DesignGrid.Count > 0 AndAlso geometryValue.DesignGrid(0).Count > 0 Then
            For longitudinalIndex = 0 To geometryValue.DesignGrid(0).Count - 1 Step Math.Max(1, geometryValue.DesignGrid(0).Count \ 8)
                Dim projectedCrossLine As New List(Of PointF)()
                For transversalIndex = 0 To geometryValue.DesignGrid.Count - 1
                    If geometryValue.DesignGrid(transversalIndex).Count > longitudinalIndex Then
                        projectedCrossLine.Add(Project(geometryValue.DesignGrid(transversalIndex)(longitudinalIndex)))
                    End If
                Next
                projectedLines.Add(New ProjectedLine(projectedCrossLine, Color.FromArgb(16, 185, 129), 1.0F))
            Next
        End If
        If geometryValue.RoadTransition IsNot Nothing Then
            AddProjectedGrid(projectedLines, geometryValue.RoadTransition.DesignGrid, Color.FromArgb(146, 101, 57))
        End If
        ' When support subtraction results exist, they replace the facet and grid drawing for
        ' concrete and riprap entirely.
        If HasSupportSubtractionResults() Then
            AddProjectedTriangles(projectedLines, SubtractedFaces(BridgeConeSubtractedPartKind.EarthworkCore), Color.FromArgb(146, 101, 57))
            AddProjectedTriangles(projectedLines, SubtractedFaces(BridgeConeSubtractedPartKind.ConcreteToe), Color.FromArgb(124, 58, 237))
            AddProjectedTriangles(projectedLines, SubtractedFaces(BridgeConeSubtractedPartKind.Riprap), Color.FromArgb(14, 116, 144))
        Else
            Dim concreteFacets = AllFacets(True)
            Dim riprapFacets = AllFacets(False)
            ' Facets are preferred for each material separately. The toe top and bottom grids are
            ' drawn only when that material has no facets at all.
            If concreteFacets.Count > 0 Then
                AddProjectedFacets(projectedLines, concreteFacets, Color.FromArgb(124, 58, 237))
            Else
                For Each toeTopGrid In ToeTopGrids(True)
                    AddProjectedGrid(projectedLines, toeTopGrid, Color.FromArgb(124, 58, 237))
                Next
                For Each toeBottomGrid In ToeBottomGrids(True)
                    AddProjectedGrid(projectedLines, toeBottomGrid, Color.FromArgb(139, 92, 246))
                Next
            End If
            If riprapFacets.Count > 0 Then
                AddProjectedFacets(projectedLines, riprapFacets, Color.FromArgb(14, 116, 144))
            Else
                For Each toeTopGrid In ToeTopGrids(False)
                    AddProjectedGrid(projectedLines, toeTopGrid, Color.FromArgb(14, 116, 144))
                Next
                For Each toeBottomGrid In ToeBottomGrids(False)
                    AddProjectedGrid(projectedLines, toeBottomGrid, Color.FromArgb(8, 145, 178))
                Next
            End If
        End If
        For Each stairGeometry As BridgeConeStairGeometryResult In PreviewStairs()
            For Each component In stairGeometry.Components
                ' The material match is an exact, case-sensitive comparison with "Steel". Any
                ' other value draws in red.
                Dim stairColor = If(component.Material = "Steel", Color.FromArgb(30, 41, 59), Color.FromArgb(220, 38, 38))
                For Each solid In component.Solids
                    For Each solidFace In solid.Faces
                        projectedLines.Add(New ProjectedLine(ClosedSolidFace(solid, solidFace).Select(Function(point) Project(point)).ToList(), stairColor, 1.2F))
                    Next
                Next
            Next
            For Each stairBodyWedge In stairGeometry.BodyWedges
                ' Each wedge outline is closed by appending its first vertex again, which requires
                ' TopVertices and BottomVertices to be non-empty.
                projectedLines.Add(New ProjectedLine(stairBodyWedge.TopVertices.Concat({stairBodyWedge.TopVertices(0)}).Select(Function(point) Project(point)).ToList(), Color.FromArgb(220, 38, 38), 1.8F))
                projectedLines.Add(New ProjectedLine(stairBodyWedge.BottomVertices.Concat({stairBodyWedge.BottomVertices(0)}).Select(Function(point) Project(point)).ToList(), Color.FromArgb(124, 58, 237), 1.0F))
            Next
            For Each railSegment In stairGeometry.RailSegments
                projectedLines.Add(New ProjectedLine(New List(Of PointF) From {
                    Project(railSegment.First),
                    Project(railSegment.Last)
                }, Color.FromArgb(30, 41, 59), 2.0F))
            Next
        Next
        Dim allPoints = projectedLines.SelectMany(Function(line) line.Points).ToList()
        If allPoints.Count = 0 Then Return
        Dim minX = allPoints.Min(Function(point) point.X)
        Dim maxX = allPoints.Max(Function(point) point.X)
        Dim minY = allPoints.Min(Function(point) point.Y)
        Dim maxY = allPoints.Max(Function(point) point.Y)
        ' The margins are 50 px horizontally and 70 px vertically. Math.Max(0.001, …) prevents
        ' division by zero when all points share an X or a Y. Taking the smaller ratio keeps the
        ' aspect ratio: a 650 px wide control with a 12-unit X extent gives 600 / 12 = 50 px per
        ' unit, before multiplying by zoomValue.
        Dim drawScale = CSng(Math.Min((Width - 50) / Math.Max(0.001, maxX - minX), (Height - 70) / Math.Max(0.001, maxY - minY)) * zoomValue)
        Dim centerX = (minX + maxX) * 0.5F
        Dim centerY = (minY + maxY) * 0.5F
        ' The extent centre maps to the control centre, and Y is negated because screen Y grows
        ' downward.
        Dim projectScreen As Func(Of PointF, PointF) =
            Function(point) New PointF(Width * 0.5F + CSng(((point.X - centerX) * drawScale)),
                                       Height * 0.5F - CSng(((point.Y - centerY) * drawScale)))
        For Each lineToDraw In projectedLines
            Using linePen As New Pen(lineToDraw.Color, lineToDraw.Width)
                Dim screenPoints = lineToDraw.Points.Select(projectScreen).ToArray()
                ' Polylines with fewer than two points are skipped, because DrawLines needs at
                ' least two points.
                If screenPoints.Length > 1 Then targetGraphics.DrawLines(linePen, screenPoints)
            End Using
        Next
        DrawLegend(targetGraphics, "3D · сетка в метрах · ЛКМ — вращение, колесо — масштаб")
    End Sub

    ''' <summary>
    ''' Draws both the rows and the columns of a grid at 1.4 px. The column count comes from the
    ''' first row, so the grid must be non-empty and every row must hold at least that many points.
    ''' </summary>
    Private Sub AddProjectedGrid(target As List(Of ProjectedLine), grid As List(Of List(Of BridgeConeDesignPoint)), lineColor As Color)
        For Each gridLine In grid
            target.Add(New ProjectedLine(gridLine.Select(Function(point) Project(point)).ToList(), lineColor, 1.4F))
        Next
        For longitudinalIndex = 0 To grid(0).Count - 1
            target.Add(New ProjectedLine(grid.Select(Function(gridLine) Project(gridLine(longitudinalIndex))).ToList(), lineColor, 1.4F))
        Next
    End Sub

    ''' <summary>
    ''' Each cell gives two closed outlines: the top triangle at 1.2 px and the bottom triangle at
    ''' 0.9 px.
    ''' </summary>
    Private Sub AddProjectedFacets(target As List(Of ProjectedLine), cells As IEnumerable(Of BridgeConeTerrainConformingCell), lineColor As Color)
        For Each cell In cells
            target.Add(New ProjectedLine(cell.TopTriangle.Concat({cell.TopTriangle(0)}).Select(Function(point) Project(point)).ToList(), lineColor, 1.2F))
            target.Add(New ProjectedLine(cell.BottomTriangle.Concat({cell.BottomTriangle(0)}).Select(Function(point) Project(point)).ToList(), lineColor, 0.9F))
        Next
    End Sub

    ''' <summary>
    ''' Gathers the main geometry's facets first, then each side geometry's facets in order. The
    ''' flag picks toe (concrete) facets or riprap facets.
    ''' </summary>
    Private Function AllFacets(concrete As Boolean) As List(Of BridgeConeTerrainConformingCell)
        Dim result As New List(Of BridgeConeTerrainConformingCell)()
        result.AddRange(If(concrete, geometryValue.ToeFacets, geometryValue.RiprapFacets))
        For Each sideGeometry In geometryValue.ToeSideGeometries
            result.AddRange(If(concrete, sideGeometry.ToeFacets, sideGeometry.RiprapFacets))
        Next
        Return result
    End Function

    Private Function FacetSectionSegments(concrete As Boolean,
                                          origin As BridgeConeDesignPoint,
                                          directionPoint As BridgeConeDesignPoint) _
        As List(Of List(Of BridgeConeDesignPoint))

        ' Sections the face triangles of every facet cell of the chosen material, always clipping
        ' to the outward ray.
        Return TriangleSectionSegments(AllFacets(concrete).SelectMany(Function(cell) cell.FaceTriangles),
                                       origin,
                                       directionPoint,
                                       True)
    End Function

    Private Function TriangleSectionSegments(faces As IEnumerable(Of List(Of BridgeConeDesignPoint)),
                                             origin As BridgeConeDesignPoint,
                                             directionPoint As BridgeConeDesignPoint,
                                             Optional outwardOnly As Boolean = True) _
        As List(Of List(Of BridgeConeDesignPoint))

        ' The direction is normalised in plan (X and Y only). Z plays no part in locating the
        ' section plane, so the plane is vertical.
        Dim directionX = directionPoint.X - origin.X
        Dim directionY = directionPoint.Y - origin.Y
        Dim directionLength = Math.Sqrt(directionX * directionX + directionY * directionY)
        ' Coincident origin and direction points give no usable line, so the result is empty.
        If directionLength <= 1.0E-09 Then Return New List(Of List(Of BridgeConeDesignPoint))()
        directionX /= directionLength
        directionY /= directionLength
        Dim result As New List(Of List(Of BridgeConeDesignPoint))()
        For Each face In faces
            Dim sectionPoints As New List(Of BridgeConeDesignPoint)()
            For edgeIndex = 0 To 2
                Dim firstPoint = face(edgeIndex)
                Dim secondPoint = face((edgeIndex + 1) Mod 3)
                ' This is the 2D cross product of the unit direction with the vector from origin
                ' to the vertex. It gives the perpendicular plan distance from the section line,
                ' with its sign telling which side the vertex lies on.
                Dim firstSignedDistance =
                    directionX * (firstPoint.Y - origin.Y) -
                    directionY * (firstPoint.X - origin.X)
                Dim secondSignedDistance =
                    directionX * (secondPoint.Y - origin.Y) -
                    directionY * (secondPoint.X - origin.X)
                ' A vertex within 1e-8 of the line is taken as a section point directly.
                If Math.Abs(firstSignedDistance) <= 1.0E-08 Then
                    AddUniqueSectionPoint(sectionPoints, firstPoint, origin, directionX, directionY)
                End If
                ' Only edges whose endpoints lie strictly on opposite sides are interpolated, with
                ' t = d1 / (d1 − d2). For example, d1 = 2 and d2 = −1 gives t = 2/3 along the
                ' edge, and Z is interpolated with the same t.
                If firstSignedDistance * secondSignedDistance < -0.0000000000000001 Then
                    Dim parameter = firstSignedDistance / (firstSignedDistance - secondSignedDistance)
                    Dim intersectionPoint As New BridgeConeDesignPoint(
                        firstPoint.X + (secondPoint.X - firstPoint.X) * parameter,
                        firstPoint.Y + (secondPoint.Y - firstPoint.Y) * parameter,
                        firstPoint.Z + (secondPoint.Z - firstPoint.Z) * parameter)
                    AddUniqueSectionPoint(sectionPoints, intersectionPoint, origin, directionX, directionY)
                End If
            Next
            ' Only faces that yield exactly two distinct points form a segment. A face touching
            ' the line at one vertex gives one point, and a face with all three vertices on the
            ' line gives three, so both are dropped.
            If sectionPoints.Count = 2 Then
                ' X here is the station along the direction, so sorting puts the segment in
                ' outward order before clipping.
                Dim orderedPoints = sectionPoints.OrderBy(Function(point) point.X).ToList()
                Dim visibleSegment = If(outwardOnly, ClipSectionSegmentToOutwardRay(orderedPoints), orderedPoints)
                If visibleSegment.Count = 2 Then
                    result.Add(visibleSegment)
                End If
            End If
        Next
        Return result
    End Function

    Private Shared Sub AddUniqueSectionPoint(target As List(Of BridgeConeDesignPoint),
                                             point As BridgeConeDesignPoint,
                                             origin As BridgeConeDesignPoint,
                                             directionX As Double,
                                             directionY As Double)

        ' Converts to section coordinates: X is the signed station along the direction, Y is the
        ' elevation, and Z is zero. Points within 0.01 of an existing one are merged, so a vertex
        ' lying on the line is not counted twice by its two edges.
        Dim localPoint As New BridgeConeDesignPoint(
            (point.X - origin.X) * directionX + (point.Y - origin.Y) * directionY,
            point.Z,
            0.0)
        If target.Any(Function(existingPoint) existingPoint.DistanceTo(localPoint) <= 0.01) Then Return
        target.Add(localPoint)
    End Sub

    Private Shared Function ClipSectionSegmentToOutwardRay(points As List(Of BridgeConeDesignPoint)) _
        As List(Of BridgeConeDesignPoint)

        ' The points arrive sorted by station, so a second point behind the origin means the whole
        ' segment lies behind it.
        If points Is Nothing OrElse points.Count <> 2 OrElse points(1).X < 0.0 Then
            Return New List(Of BridgeConeDesignPoint)()
        End If
        Dim firstPoint = points(0)
        Dim secondPoint = points(1)
        ' A segment straddling the origin is cut at station 0 by interpolating elevation. For
        ' example, (−2, 10) to (2, 14) gives t = 0.5 and a new start at (0, 12).
        If firstPoint.X < 0.0 Then
            Dim itemDeltaX = secondPoint.X - firstPoint.X
            ' A near-zero station span cannot be interpolated, so the segment is discarded.
            If itemDeltaX <= 0.00000001 Then Return New List(Of BridgeConeDesignPoint)()
            Dim parameter = -firstPoint.X / itemDeltaX
            firstPoint = New BridgeConeDesignPoint(
                0.0,
                firstPoint.Y + (secondPoint.Y - firstPoint.Y) * parameter,
                0.0)
        End If
        Return New List(Of BridgeConeDesignPoint) From {firstPoint, secondPoint}
    End Function

    ''' <summary>
    ''' This is an orthographic view: it rotates about Z by yaw, then tilts by pitch, and depth is
    ''' discarded. With pitch 0, screen Y equals Z, giving an elevation view; with pitch π/2, it
    ''' equals the rotated plan Y.
    ''' </summary>
    Private Function Project(point As BridgeConeDesignPoint) As PointF
        Dim cosYaw = Math.Cos(yawValue)
        Dim sinYaw = Math.Sin(yawValue)
        Dim x = point.X * cosYaw - point.Y * sinYaw
        Dim y = point.X * sinYaw + point.Y * cosYaw
        Dim cosPitch = Math.Cos(pitchValue)
        Dim sinPitch = Math.Sin(pitchValue)
        Dim screenY = (point.Z * cosPitch) + y * sinPitch
        Return New PointF(CSng(x), CSng(screenY))
    End Function

    Private Function PlanInfoArea() As RectangleF
        Return PlanLayout.InfoBounds
    End Function

    Private Function PlanPlotArea(informationArea As RectangleF) As RectangleF
        Return PlanLayout.PlotBounds
    End Function

    ''' <summary>
    ''' Once computed, the bounds are stored in planReferenceBounds, and later calls return that
    ''' rectangle whatever lines are passed in, so the plan scale stays fixed across redraws.
    ''' </summary>
    Private Function PlanBounds(lines As List(Of IEnumerable(Of BridgeConeDesignPoint))) As RectangleF
        If planReferenceBounds.HasValue Then Return planReferenceBounds.Value
        Dim adaptiveBounds = Bounds2D(lines.SelectMany(Function(line) line), False)
        planReferenceBounds = adaptiveBounds
        Return adaptiveBounds
    End Function

End Class
