' Converts bridge geometry already given as flat coordinate arrays into drawing coordinates: plan
' (X, Y) pairs, longitudinal (station, elevation) pairs, and merged longitudinal outlines built
' from projected triangles. It also lays views out on a sheet at standard scales and picks a free
' snapshot file name. Every coordinate array is flat, with values grouped in twos (X, Y) or threes
' (X, Y, Z), and each public method validates its input through the private Ensure and Validate
' helpers before doing any arithmetic. The station methods walk the axis polyline segment by
' segment and add up the travelled length, so stations are always measured from the first axis
' vertex and offset by the caller's start station.
Imports System.Globalization
Imports System.IO
Imports NetTopologySuite.Geometries
Imports NetTopologySuite.Operation.Union

''' <summary>
''' Pure geometric transforms used to turn an already extracted bridge solid
''' into top-view and longitudinal drawing geometry.
''' </summary>
Friend NotInheritable Class BridgeDrawingGeometry

    ' Projected coordinates are rounded before overlay; triangles whose area does not
    ' exceed this tolerance are left out of the final polygon union.
    Private Const ProjectedAreaTolerance As Double = 0.0000000001

    ''' <summary>
    ''' A single shared factory with default settings creates every projected triangle polygon, so
    ''' they all share one precision model for the union.
    ''' </summary>
    Private Shared ReadOnly GeometryFactory As New NetTopologySuite.Geometries.GeometryFactory()
    ''' <summary>
    ''' Ordered from the largest drawing to the smallest. SelectScale returns the first entry that
    ''' fits, so this ascending order is what makes it choose the most detailed scale that still
    ''' fits the cell.
    ''' </summary>
    Private Shared ReadOnly StandardScales As Double() = {
                                                      20, 25, 50, 100, 200,
                                                      250, 500, 1000, 2000,
                                                      2500, 5000, 10000}

    ''' <summary>
    ''' The private constructor prevents instances; every member is Shared.
    ''' </summary>
    Private Sub New()

    End Sub

#Region "----------------------------- PUBLIC  METHODS --------------------------------"

    ''' <summary>
    ''' Projects a world space polyline onto a plan whose X axis points to (<paramref name="directionX"/>, <paramref name="directionY"/>)
    ''' in the world XY plane. Result contains (planX, planY) per input vertex.
    ''' </summary>
    Friend Shared Function ToPlanCoordinates(ByVal worldXyz As Double(), ByVal originX As Double,
                                             ByVal originY As Double, ByVal directionX As Double,
                                             ByVal directionY As Double) As Double()
        ' Validation requires at least one full X, Y, Z triple, so the result array built below
        ' always holds at least one pair.
        ValidateTriples(worldXyz, "worldXyz")
        EnsureFinite(originX, "originX")
        EnsureFinite(originY, "originY")
        EnsureFinite(directionX, "directionX")
        EnsureFinite(directionY, "directionY")

        ' StableHypot returns exactly 0 only when both components are 0, so only a truly zero
        ' direction is rejected. Any other length, however tiny, is normalised.
        Dim directionLength As Double = StableHypot(directionX, directionY)
        If directionLength <= 0.0 Then Throw New ArgumentException("Направление оси не должно быть нулевым.", "directionX")

        ' u is the unit plan X axis and v is u rotated 90 degrees counter-clockwise, so plan Y
        ' points to the left of the direction. Example: direction (3, 4) gives u = (0.6, 0.8) and
        ' v = (-0.8, 0.6); point (5, 5, z) with origin (0, 0) maps to (7, -1).
        Dim ux As Double = directionX / directionLength
        Dim uy As Double = directionY / directionLength
        Dim vx As Double = -uy
        Dim vy As Double = ux

        ' Two output values per input triple; Z is dropped.
        Dim result As Double() = New Double((worldXyz.Length \ 3) * 2 - 1) {}
        Dim resultIndex As Integer
        For i As Integer = 0 To worldXyz.Length - 1 Step 3
            Dim dx As Double = worldXyz(i) - originX
            Dim dy As Double = worldXyz(i + 1) - originY
            ' Dot products with u and v give the plan coordinates of the offset from the origin.
            result(resultIndex) = dx * ux + dy * uy
            result(resultIndex + 1) = dx * vx + dy * vy
            resultIndex += 2
        Next

        Return result
    End Function

    ''' <summary>
    ''' Projects world points onto the nearest point of the 2D axis and creates
    ''' pairs of (station, elevation). Duplicate vertices arising from several
    ''' adjacent faces are kept; the caller can thin them separately.
    ''' </summary>
    ''' <param name="axisXy">Plane axis coordinates X, Y.</param>
    ''' <param name="worldXyz"> Three-dimensional points to project on the axis</param>
    Friend Shared Function ToLongitudinalCoordinates(ByVal axisXy As Double(), ByVal worldXyz As Double(),
                                                     ByVal axisStartStation As Double) As Double()
        ' The axis needs at least two vertices (four values), and ValidateAxis below also requires
        ' at least one segment whose endpoints differ.
        ValidatePairs(axisXy, "axisXy", 2)
        ValidateTriples(worldXyz, "worldXyz")
        EnsureFinite(axisStartStation, "axisStartStation")
        ValidateAxis(axisXy)

        Dim result As Double() = New Double((worldXyz.Length \ 3) * 2 - 1) {}
        Dim resultIndex As Integer
        For i As Integer = 0 To worldXyz.Length - 1 Step 3
            ' ProjectStation clamps to the axis, so points beyond either end receive station 0 or
            ' the full axis length before the start station is added.
            result(resultIndex) = axisStartStation + ProjectStation(axisXy, worldXyz(i), worldXyz(i + 1))
            ' Elevation is the world Z taken unchanged.
            result(resultIndex + 1) = worldXyz(i + 2)
            resultIndex += 2
        Next

        Return result
    End Function

    ''' <summary>
    ''' Projects an unsliced solid onto a longitudinal section plane represented by
    ''' its world axis. Unlike <see cref="ToLongitudinalCoordinates"/> the first and
    ''' the last axis segments are extended beyond the axis ends, so faces that stick
    ''' out past the abutments are not cropped away.
    ''' </summary>
    Friend Shared Function ProjectLongitudinalContours(ByVal axisXy As Double(),
                                                       ByVal triangles As IEnumerable(Of Double()),
                                                       ByVal axisStartStation As Double) As List(Of Double())
        ValidatePairs(axisXy, "axisXy", 2)
        EnsureFinite(axisStartStation, "axisStartStation")
        ValidateAxis(axisXy)
        If triangles Is Nothing Then Throw New ArgumentNullException("triangles")

        Dim projectedTriangles As New List(Of Polygon)()
        For Each triangle As Double() In triangles
            ' The group check only enforces a multiple of three values with at least three
            ' vertices; the explicit length test that follows narrows this to exactly nine values.
            ValidateCoordinateGroups(triangle, "triangles", 3, 3)
            If triangle.Length <> 9 Then Throw New ArgumentException("Каждая грань должна содержать три вершины.", "triangles")

            Dim projectedVertices As Double() = New Double(5) {}
            For i As Integer = 0 To 2
                ' Stations and elevations are rounded to five decimals so that vertices shared by
                ' adjacent faces land on identical coordinates. That keeps the union from leaving
                ' slivers or gaps along shared edges.
                projectedVertices(i * 2) = Math.Round(axisStartStation + ProjectExtendedStation(axisXy, triangle(i * 3), triangle(i * 3 + 1)), 5)
                projectedVertices(i * 2 + 1) = Math.Round(triangle(i * 3 + 2), 5)
            Next

            ' The ring repeats its first vertex at the end, because a polygon shell must be
            ' closed.
            Dim coordinates As Coordinate() =
                New Coordinate() {
                         New Coordinate(projectedVertices(0), projectedVertices(1)),
                         New Coordinate(projectedVertices(2), projectedVertices(3)),
                         New Coordinate(projectedVertices(4), projectedVertices(5)),
                         New Coordinate(projectedVertices(0), projectedVertices(1))}
            Dim projectedPolygon As Polygon = GeometryFactory.CreatePolygon(coordinates)
            ' Faces seen edge-on project to collinear points with zero area and are dropped here,
            ' together with invalid or near-degenerate triangles, so they never reach the union.
            If projectedPolygon.IsValid AndAlso projectedPolygon.Area > ProjectedAreaTolerance Then projectedTriangles.Add(projectedPolygon)
        Next

        ' An empty list is returned when every face was discarded or no faces were supplied.
        If projectedTriangles.Count = 0 Then Return New List(Of Double())()

        ' The unary union dissolves all overlapping and touching triangles into their combined
        ' outline. The result may be a single Polygon, a MultiPolygon or a collection.
        Dim dissolved As Geometry = NetTopologySuite.Operation _
                                        .Union _
                                        .UnaryUnionOp _
                                        .Union(projectedTriangles.Cast(Of NetTopologySuite.Geometries.Geometry)().ToList())
        Dim result As New List(Of Double())()
        ' Output order per polygon is its exterior ring followed by each of its holes. Each ring
        ' is a closed (station, elevation) sequence whose first and last points are equal.
        For Each dissolvedPolygon As Polygon In EnumeratePolygons(dissolved)
            AddRing(result, dissolvedPolygon.ExteriorRing)
            For hole As Integer = 0 To dissolvedPolygon.NumInteriorRings - 1
                AddRing(result, dissolvedPolygon.GetInteriorRingN(hole))
            Next
        Next
        Return result
    End Function

    ''' <summary>
    ''' Places view width and height in metres into virtual sheets of a standard
    ''' progression scale. Views are arranged in rows and their
    ''' separate scales are allowed to differ like in an album of drawings. Each
    ''' result tuple contains left, bottom in [mm], width, height in [mm] and scale.
    ''' </summary>
    Friend Shared Function CreateSheetSpec(ByVal viewSizes As Double(), ByVal sheetWidth As Double,
                                           ByVal sheetHeight As Double, ByVal margin As Double,
                                           ByVal gap As Double) As BridgeDrawingSheetSpec
        ' View sizes come in (width, height) pairs in metres, and at least one view is required.
        ' Sheet size, margin and gap are in millimetres.
        ValidateCoordinateGroups(viewSizes, "viewSizes", 2, 1)
        EnsurePositive(sheetWidth, "sheetWidth")
        EnsurePositive(sheetHeight, "sheetHeight")
        EnsureNonNegative(margin, "margin")
        EnsureNonNegative(gap, "gap")
        ' Both sheet dimensions must exceed twice the margin; otherwise the usable area would be
        ' empty or negative.
        If sheetWidth <= 2.0 * margin OrElse sheetHeight <= 2.0 * margin Then Throw New ArgumentException("Поля не оставляют рабочей области листа.", "margin")

        For Each size As Double In viewSizes
            EnsurePositive(size, "viewSizes")
        Next

        ' The number of views is the number of (width, height) pairs, and each view gets one cell
        ' from CreateCells in the same order.
        Dim count As Integer = viewSizes.Length \ 2
        Dim cells As Double() = CreateCells(count, sheetWidth, sheetHeight, margin, gap)
        ' Five values per view: left, bottom, width, height and scale, matching the layout that
        ' BridgeDrawingSheetSpec.Placements exposes.
        Dim placements As Double() = New Double((count * 5) - 1) {}
        For i As Integer = 0 To count - 1
            Dim cell As Integer = i * 4
            Dim viewWidth As Double = viewSizes(i * 2)
            Dim viewHeight As Double = viewSizes(i * 2 + 1)
            Dim cellWidth As Double = cells(cell + 2)
            Dim cellHeight As Double = cells(cell + 3)
            ' Example: a 420 by 297 sheet with margin 10, gap 10 and two views gives cells 400
            ' wide and 133.5 high. A 60 m by 8 m view does not fit at 1:100 (600 mm wide) but fits
            ' at 1:200 (300 by 40 mm).
            Dim scale As Double = SelectScale(viewWidth, viewHeight, cellWidth, cellHeight)
            Dim width As Double = MetresToMillimetres(viewWidth) / scale
            Dim height As Double = MetresToMillimetres(viewHeight) / scale
            Dim placement As Integer = i * 5
            ' The view is centred in its cell. In the example above the first view, in the top
            ' cell, gets left = 10 + (400 - 300) / 2 = 60 and bottom = 153.5 + (133.5 - 40) / 2 =
            ' 200.25.
            placements(placement) = cells(cell) + (cellWidth - width) / 2.0
            placements(placement + 1) = cells(cell + 1) + (cellHeight - height) / 2.0
            placements(placement + 2) = width
            placements(placement + 3) = height
            placements(placement + 4) = scale
        Next

        Return New BridgeDrawingSheetSpec(sheetWidth, sheetHeight, placements)
    End Function

    ''' <summary>
    ''' Chooses a drawing file name that does not clash with the names of the
    ''' sibling files, appending _2, _3 and so on to the requested name.
    ''' </summary>
    Friend Shared Function NextSnapshotFileName(ByVal desiredFileName As String, ByVal siblingFileNames As IEnumerable(Of String)) As String
        If String.IsNullOrWhiteSpace(desiredFileName) Then Throw New ArgumentException("Имя чертежа не задано.", "desiredFileName")

        ' Any directory part is stripped, so the returned name is always a bare file name.
        Dim requestedName As String = Path.GetFileName(desiredFileName.Trim())
        If requestedName.Length = 0 Then Throw New ArgumentException("Имя чертежа не задано.", "desiredFileName")

        ' Comparison ignores case, so "plan.DWG" blocks "Plan.dwg". Blank sibling entries are
        ' skipped and a Nothing list counts as no siblings.
        Dim existingNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        If siblingFileNames IsNot Nothing Then
            For Each name As String In siblingFileNames
                If Not String.IsNullOrWhiteSpace(name) Then existingNames.Add(Path.GetFileName(name.Trim()))
            Next
        End If

        ' The requested name is returned unchanged, apart from trimming and path stripping, when
        ' nothing clashes with it.
        If Not existingNames.Contains(requestedName) Then Return requestedName

        Dim extension As String = Path.GetExtension(requestedName)
        Dim baseName As String = Path.GetFileNameWithoutExtension(requestedName)
        ' Numbering starts at 2 and the suffix goes before the last extension. Example: with
        ' "plan.dwg" and "Plan_2.dwg" present, a request for "Plan.dwg" returns "Plan_3.dwg". The
        ' loop always ends because the set of existing names is finite.
        Dim index As Integer = 2
        Do
            Dim candidate As String = baseName & "_" & index.ToString(CultureInfo.InvariantCulture) & extension
            If Not existingNames.Contains(candidate) Then Return candidate
            index += 1
        Loop
    End Function

    ''' <summary>
    ''' Converts metres to millimetres, rejecting NaN and infinite input.
    ''' </summary>
    Friend Shared Function MetresToMillimetres(ByVal value As Double) As Double
        EnsureFinite(value, "value")
        Return value * 1000.0
    End Function

    ''' <summary>
    ''' Projects a plan point onto the nearest point of the world axis and returns
    ''' the station measured from the axis start.
    ''' </summary>
    Friend Shared Function ProjectStation(ByVal axisXy As Double(), ByVal x As Double, ByVal y As Double) As Double
        ValidatePairs(axisXy, "axisXy", 2)
        EnsureFinite(x, "x")
        EnsureFinite(y, "y")
        ValidateAxis(axisXy)

        ' Distances are compared squared; the square root is only needed for segment lengths when
        ' accumulating the station.
        Dim bestDistance As Double = Double.PositiveInfinity
        Dim bestStation As Double
        Dim travelledLength As Double
        For i As Integer = 0 To axisXy.Length - 4 Step 2
            Dim segmentX As Double = axisXy(i + 2) - axisXy(i)
            Dim segmentY As Double = axisXy(i + 3) - axisXy(i + 1)
            Dim segmentLengthSquare As Double = segmentX * segmentX + segmentY * segmentY
            ' Zero-length segments are skipped. They add nothing to the travelled length, so
            ' stations on later segments are unaffected.
            If segmentLengthSquare <= 0.0 Then Continue For

            Dim parameter As Double = ((x - axisXy(i)) * segmentX + (y - axisXy(i + 1)) * segmentY) / segmentLengthSquare
            ' Clamping the parameter to [0, 1] keeps the foot point on the segment, so stations
            ' never fall outside 0 to the total axis length.
            parameter = Math.Max(0.0, Math.Min(1.0, parameter))
            Dim projectedX As Double = axisXy(i) + parameter * segmentX
            Dim projectedY As Double = axisXy(i + 1) + parameter * segmentY
            Dim distanceX As Double = x - projectedX
            Dim distanceY As Double = y - projectedY
            Dim distanceSquare As Double = distanceX * distanceX + distanceY * distanceY
            Dim segmentLength As Double = Math.Sqrt(segmentLengthSquare)
            ' The strict comparison means that on a tie, for example at a shared vertex, the
            ' earlier segment wins. Example: axis (0,0), (10,0), (10,10) and point (12, 5):
            ' segment 1 gives squared distance 29, segment 2 gives 4 at parameter 0.5, so the
            ' station is 10 + 5 = 15.
            If distanceSquare < bestDistance Then
                bestDistance = distanceSquare
                bestStation = travelledLength + parameter * segmentLength
            End If
            travelledLength += segmentLength
        Next

        Return bestStation
    End Function

    ''' <summary>
    ''' A projection used only for contouring overhangs. Unlike an ordinary point station,
    ''' it extends the first and the last segments beyond an open axis end.
    ''' </summary>
    Private Shared Function ProjectExtendedStation(ByVal axisXy As Double(), ByVal x As Double, ByVal y As Double) As Double
        ValidatePairs(axisXy, "axisXy", 2)
        EnsureFinite(x, "x")
        EnsureFinite(y, "y")
        ValidateAxis(axisXy)

        Dim bestDistance As Double = Double.PositiveInfinity
        Dim bestStation As Double
        Dim travelledLength As Double
        For i As Integer = 0 To axisXy.Length - 4 Step 2
            Dim segmentX As Double = axisXy(i + 2) - axisXy(i)
            Dim segmentY As Double = axisXy(i + 3) - axisXy(i + 1)
            Dim segmentLengthSquare As Double = segmentX * segmentX + segmentY * segmentY
            If segmentLengthSquare <= 0.0 Then Continue For

            Dim parameter As Double = ((x - axisXy(i)) * segmentX + (y - axisXy(i + 1)) * segmentY) / segmentLengthSquare
            ' The first segment keeps negative parameters and the last keeps parameters above 1,
            ' so points past the axis ends get stations below 0 or beyond the total length.
            ' Interior segments are clamped as in ProjectStation.
            If i > 0 Then parameter = Math.Max(0.0, parameter)
            ' With a single-segment axis both conditions are false, so the parameter is not
            ' clamped at all. Example: axis (0,0), (10,0) and point (-3, 1) give station -3.
            If i < axisXy.Length - 4 Then parameter = Math.Min(1.0, parameter)
            Dim projectedX As Double = axisXy(i) + parameter * segmentX
            Dim projectedY As Double = axisXy(i + 1) + parameter * segmentY
            Dim distanceX As Double = x - projectedX
            Dim distanceY As Double = y - projectedY
            Dim distanceSquare As Double = distanceX * distanceX + distanceY * distanceY
            Dim segmentLength As Double = Math.Sqrt(segmentLengthSquare)
            If distanceSquare < bestDistance Then
                bestDistance = distanceSquare
                bestStation = travelledLength + parameter * segmentLength
            End If
            travelledLength += segmentLength
        Next

        Return bestStation
    End Function

    ''' <summary>
    ''' Returns the world point and unit tangent belonging to the requested station.
    ''' The result tuple contains X, Y, unit tangent X and unit tangent Y.
    ''' </summary>
    Friend Shared Function PointAndTangentAtStation(ByVal axisXy As Double(), ByVal axisStartStation As Double,
                                                    ByVal station As Double) As Double()
        ValidatePairs(axisXy, "axisXy", 2)
        EnsureFinite(axisStartStation, "axisStartStation")
        EnsureFinite(station, "station")
        ValidateAxis(axisXy)

        ' The requested station is made relative to the first axis vertex before it is compared
        ' with segment lengths.
        Dim localStation As Double = station - axisStartStation
        Dim travelledLength As Double
        For i As Integer = 0 To axisXy.Length - 4 Step 2
            travelledLength += StableHypot(axisXy(i + 2) - axisXy(i), axisXy(i + 3) - axisXy(i + 1))
        Next

        ' Stations up to 1e-6 outside the axis are accepted and clamped onto it; anything further
        ' out throws.
        If localStation < -0.000001 OrElse localStation > travelledLength + 0.000001 Then Throw New ArgumentOutOfRangeException("station", "Пикет находится вне оси моста.")
        localStation = Math.Max(0.0, Math.Min(travelledLength, localStation))

        Dim segmentStart As Double
        For i As Integer = 0 To axisXy.Length - 4 Step 2
            Dim deltaX As Double = axisXy(i + 2) - axisXy(i)
            Dim deltaY As Double = axisXy(i + 3) - axisXy(i + 1)
            Dim segmentLength As Double = StableHypot(deltaX, deltaY)
            If segmentLength <= 0.0 Then Continue For

            ' The same 1e-6 slack picks the earlier segment at a shared vertex, so the tangent
            ' returned there is that of the segment ending at the vertex. Example: axis (0,0),
            ' (10,0), (10,10) with start station 100 and station 115 gives point (10, 5) and
            ' tangent (0, 1).
            If localStation <= segmentStart + segmentLength + 0.000001 Then
                Dim parameter As Double = Math.Max(0.0, Math.Min(1.0, (localStation - segmentStart) / segmentLength))
                Return New Double() {
                    axisXy(i) + parameter * deltaX,
                    axisXy(i + 1) + parameter * deltaY,
                    deltaX / segmentLength,
                    deltaY / segmentLength}
            End If
            segmentStart += segmentLength
        Next

        ' Reached only if no positive-length segment accepts the station.
        Throw New InvalidOperationException("Не удалось вычислить точку на оси моста.")
    End Function

#End Region

#Region "----------------------------- PRIVATE METHODS --------------------------------"

    ''' <summary>
    ''' Returns four values per cell: left, bottom, width and height in millimetres, with the origin
    ''' at the sheet's bottom-left corner. Cell order runs from top to bottom.
    ''' </summary>
    Private Shared Function CreateCells(ByVal count As Integer,
                                        ByVal sheetWidth As Double,
                                        ByVal sheetHeight As Double,
                                        ByVal margin As Double,
                                        ByVal gap As Double) As Double()
        Dim availableWidth As Double = sheetWidth - 2.0 * margin
        Dim availableHeight As Double = sheetHeight - 2.0 * margin
        Dim cells As Double() = New Double((count * 4) - 1) {}

        ' One, two or three views are stacked in a single full-width column, with the first view
        ' at the top.
        If count = 1 Then
            SetCell(cells, 0, margin, margin, availableWidth, availableHeight)
            Return cells
        ElseIf count = 2 Then
            Dim cellHeight As Double = (availableHeight - gap) / 2.0
            If cellHeight <= 0.0 Then Throw New ArgumentException("Зазор не оставляет места для видов.", "gap")

            SetCell(cells, 0, margin, margin + cellHeight + gap, availableWidth, cellHeight)
            SetCell(cells, 1, margin, margin, availableWidth, cellHeight)
            Return cells
        ElseIf count = 3 Then
            Dim cellHeight As Double = (availableHeight - 2.0 * gap) / 3.0
            If cellHeight <= 0.0 Then Throw New ArgumentException("Зазор не оставляет места для видов.", "gap")

            SetCell(cells, 0, margin, margin + 2.0 * (cellHeight + gap), availableWidth, cellHeight)
            SetCell(cells, 1, margin, margin + cellHeight + gap, availableWidth, cellHeight)
            SetCell(cells, 2, margin, margin, availableWidth, cellHeight)
            Return cells
        End If

        ' Four or more views use a near-square grid filled row by row from the top-left. Example:
        ' 5 views give 3 columns and 2 rows, with the bottom row holding two cells aligned to the
        ' left.
        Dim columns As Integer = CInt(Math.Ceiling(Math.Sqrt(CDbl(count))))
        Dim rows As Integer = CInt(Math.Ceiling(CDbl(count) / CDbl(columns)))
        Dim cellWidth As Double = (availableWidth - gap * (columns - 1)) / columns
        Dim columnCellHeight As Double = (availableHeight - gap * (rows - 1)) / rows
        If cellWidth <= 0.0 OrElse columnCellHeight <= 0.0 Then Throw New ArgumentException("Зазор не оставляет места для видов.", "gap")

        For i As Integer = 0 To count - 1
            Dim row As Integer = i \ columns
            Dim column As Integer = i Mod columns
            ' Rows are counted from the top, while bottom coordinates grow upward, hence the (rows
            ' - row - 1) factor.
            SetCell(cells, i, margin + column * (cellWidth + gap), margin + (rows - row - 1) * (columnCellHeight + gap), cellWidth, columnCellHeight)
        Next

        Return cells
    End Function

    ''' <summary>
    ''' Recursively flattens multi-geometries and collections into their polygons; a Nothing or
    ''' empty source yields nothing.
    ''' </summary>
    Private Shared Iterator Function EnumeratePolygons(ByVal source As Geometry) As IEnumerable(Of Polygon)
        If source Is Nothing OrElse source.IsEmpty Then Return

        Dim found As Polygon = TryCast(source, Polygon)
        If found IsNot Nothing Then
            Yield found
            Return
        End If

        For i As Integer = 0 To source.NumGeometries - 1
            For Each item As Polygon In EnumeratePolygons(source.GetGeometryN(i))
                Yield item
            Next
        Next
    End Function

    ''' <summary>
    ''' Rings with fewer than four points cannot be closed polygons and are skipped. Otherwise the
    ''' coordinates are flattened into (X, Y) pairs, and the closing point is kept.
    ''' </summary>
    Private Shared Sub AddRing(ByVal result As IList(Of Double()), ByVal ring As LineString)
        If ring Is Nothing OrElse ring.NumPoints < 4 Then Return

        Dim coordinates As Coordinate() = ring.Coordinates
        Dim projected As Double() = New Double((coordinates.Length * 2) - 1) {}
        For i As Integer = 0 To coordinates.Length - 1
            projected(i * 2) = coordinates(i).X
            projected(i * 2 + 1) = coordinates(i).Y
        Next
        result.Add(projected)
    End Sub

    Private Shared Sub SetCell(ByVal cells As Double(), ByVal index As Integer, ByVal left As Double, ByVal bottom As Double, ByVal width As Double, ByVal height As Double)
        Dim i As Integer = index * 4
        cells(i) = left
        cells(i + 1) = bottom
        cells(i + 2) = width
        cells(i + 3) = height
    End Sub

    ''' <summary>
    ''' Returns the first standard scale, from most to least detailed, at which the view in
    ''' millimetres fits the cell. A 1e-9 mm slack lets exact fits pass despite rounding. Throws if
    ''' even the last scale is too large for the cell.
    ''' </summary>
    Private Shared Function SelectScale(ByVal widthMetres As Double, ByVal heightMetres As Double,
                                        ByVal availableWidth As Double, ByVal availableHeight As Double) As Double
        For Each scale As Double In StandardScales
            If MetresToMillimetres(widthMetres) / scale <= availableWidth + 0.000000001 AndAlso
               MetresToMillimetres(heightMetres) / scale <= availableHeight + 0.000000001 Then Return scale
        Next

        Throw New ArgumentException("Вид не помещается на листе в поддерживаемых масштабах.", "widthMetres")
    End Function

    ''' <summary>
    ''' Returns as soon as any segment has distinct endpoints. It throws only when every axis vertex
    ''' coincides, so repeated vertices are allowed as long as one real segment exists.
    ''' </summary>
    Private Shared Sub ValidateAxis(ByVal axisXy As Double())
        For i As Integer = 0 To axisXy.Length - 4 Step 2
            If axisXy(i) <> axisXy(i + 2) OrElse axisXy(i + 1) <> axisXy(i + 3) Then Return
        Next
        Throw New ArgumentException("Ось не должна быть вырожденной.", "axisXy")
    End Sub

    Private Shared Sub ValidateTriples(ByVal values As Double(), ByVal parameterName As String)
        ValidateCoordinateGroups(values, parameterName, 3, 1)
    End Sub

    Private Shared Sub ValidatePairs(ByVal values As Double(), ByVal parameterName As String, ByVal stride As Integer)
        ValidateCoordinateGroups(values, parameterName, stride, 2)
    End Sub

    ''' <summary>
    ''' The array must be non-null, have a length that is a multiple of the stride and contain at
    ''' least the minimum number of groups, and every value must be finite.
    ''' </summary>
    Private Shared Sub ValidateCoordinateGroups(ByVal values As Double(), ByVal parameterName As String, ByVal stride As Integer, ByVal minimumGroupCount As Integer)
        If values Is Nothing OrElse values.Length < stride * minimumGroupCount OrElse values.Length Mod stride <> 0 Then Throw New ArgumentException("Некорректный массив координат.", parameterName)

        For Each value As Double In values
            EnsureFinite(value, parameterName)
        Next
    End Sub

    Private Shared Sub EnsureFinite(ByVal value As Double, ByVal parameterName As String)
        If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then Throw New ArgumentException("Число должно быть конечным.", parameterName)
    End Sub

    Private Shared Sub EnsurePositive(ByVal value As Double, ByVal parameterName As String)
        EnsureFinite(value, parameterName)
        If value <= 0.0 Then Throw New ArgumentException("Размер должен быть положительным.", parameterName)
    End Sub

    Private Shared Sub EnsureNonNegative(ByVal value As Double, ByVal parameterName As String)
        EnsureFinite(value, parameterName)
        If value < 0.0 Then Throw New ArgumentException("Число не должно быть отрицательным.", parameterName)
    End Sub

    ''' <summary>
    ''' Dividing by the larger magnitude keeps the squared terms within [0, 2], so very large or
    ''' very small components neither overflow nor underflow. Example: (3, 4) gives 4 * sqrt(0.5625
    ''' + 1) = 5.
    ''' </summary>
    Private Shared Function StableHypot(ByVal first As Double, ByVal second As Double) As Double
        Dim scale As Double = Math.Max(Math.Abs(first), Math.Abs(second))
        If scale = 0.0 Then Return 0.0
        Return scale * Math.Sqrt((first / scale) * (first / scale) + (second / scale) * (second / scale))
    End Function

#End Region

End Class
