' Computes the supporting geometry for a stair laid along a plan ray over a slope surface given as
' a rectangular grid of points, with every cell split into two triangles along its p00–p11
' diagonal. TraceProfile samples the surface along the ray into distance/elevation nodes, and
' PartitionProfile splits those nodes into flat and descending runs. ResolveRiserCount then picks
' a step count for each flight within the riser and tread limits. Rail helpers append handrail and
' post bars to the result, and AddClippedTriangle cuts a plan footprint by surface triangles into
' volume wedges. Budget helpers keep running totals under a shared limit, throwing before it is
' exceeded.
Imports System.IO

Partial Public NotInheritable Class BridgeConeStairGeometry

    ''' <summary>
    ''' Every bound is an integer count of risers. Example: height 3.0, riser limits 0.12–0.17, run
    ''' 5.4, tread limits 0.3–0.4. The lower bound is max(ceil(17.65), ceil(13.5)) = 18, and the
    ''' upper bound is min(floor(25), floor(18)) = 18, so only 18 is allowed. The 1e-8 nudges stop
    ''' exact ratios such as 3.0/0.15 = 20 from being rounded up to 21 or down to 19.
    ''' </summary>
    Private Shared Function ResolveRiserCount(stair As BridgeConeStairDesignParameters, flightIndex As Integer, height As Double, horizontal As Double) As Integer
        Dim rule = stair.MaximumRiserHeight, minimum = Math.Ceiling(height / rule - 1.0E-08R), treadMinimum = Math.Ceiling(horizontal / stair.MaximumTreadDepth - 1.0E-08R), treadMaximum = Math.Floor(horizontal / stair.MinimumTreadDepth + 1.0E-08R), treadCount = Math.Max(minimum, treadMinimum), maximum = Math.Min(Math.Floor(height / stair.MinimumRiserHeight + 1.0E-08R), treadMaximum)
        If Not IsFinite(treadCount) OrElse Not IsFinite(maximum) OrElse treadCount < 1 OrElse treadCount > Int32.MaxValue OrElse maximum < treadCount Then Throw New InvalidDataException("Для марша №" & (flightIndex + 1).ToString() & " нельзя подобрать число ступеней в заданных пределах.")
        ' An override for this flight index replaces the smallest valid count but must still lie
        ' within the same range. Only the first matching override is used.
        Dim flight = stair.FlightOverrides.FirstOrDefault(Function(item As BridgeConeStairFlightOverrideParameters) item.FlightIndex = flightIndex), riserCount As Integer = If(flight Is Nothing, CInt(treadCount), flight.RiserCount)
        If riserCount < treadCount OrElse riserCount > maximum Then Throw New InvalidDataException("Для марша №" & (flightIndex + 1).ToString() & " нельзя подобрать число ступеней в заданных пределах.")
        Return riserCount
    End Function
    Private Shared Sub AddFreeWedgeBudget(ByRef current As Long, additional As Long)
        ' The check is written as current > limit − additional so the sum is never formed past the
        ' limit. Negative increments are rejected so the total can only grow.
        If additional < 0 OrElse current > MaximumFreeRailPosts - additional Then Throw New InvalidDataException("Геометрия свободной лестницы превышает лимит 20 000 граней тела.")
        current += additional
    End Sub
    Private Shared Sub AddFreeRailPostBudget(ByRef current As Long, stair As BridgeConeStairDesignParameters, length As Double)
        If stair.HandrailSide = BridgeConeStairHandrailSide.None Then Return
        ' Posts are spaced evenly with at most PostSpacing between them. Example: length 7 and
        ' spacing 2 give 4 spans, which is 5 posts per side, or 10 when both sides are railed.
        Dim requestedSegments = Math.Ceiling(length / stair.PostSpacing)
        ' The count is checked as a Double before the CLng conversion, so a huge or non-finite
        ' ratio throws a data error instead of an overflow.
        If Not IsFinite(requestedSegments) OrElse requestedSegments > 20000.0R Then Throw New InvalidDataException("Количество стоек перил свободной лестницы превышает лимит 20 000.")
        ' A zero length still counts as one span, which means two posts per side.
        Dim segmentCount As Long = Math.Max(1L, CLng(requestedSegments)), sideCount As Long = If(stair.HandrailSide = BridgeConeStairHandrailSide.Both, 2L, 1L), additional As Long = (segmentCount + 1L) * sideCount
        If current > MaximumFreeRailPosts - additional Then Throw New InvalidDataException("Количество стоек перил свободной лестницы превышает лимит 20 000.")
        current += additional
    End Sub
    ''' <summary>
    ''' Groups consecutive profile edges into runs that are either level or falling, with each run
    ''' spanning the nodes between two changes of kind. The profile needs at least two nodes and
    ''' must never rise by more than 1e-8 between neighbours. Runs whose Length is within 1e-8 are
    ''' dropped.
    ''' </summary>
    Private Shared Function PartitionProfile(profile As List(Of ProfileNode)) As List(Of ProfileSegment)
        Dim segments As New List(Of ProfileSegment), startProfileIndex As Integer, flat As Boolean = IsFlat(profile(0), profile(1))
        For index = 0 To profile.Count - 2
            Dim elevationDelta = profile(index + 1).Elevation - profile(index).Elevation
            If elevationDelta > 0.00000001R Then Throw New InvalidDataException("Профиль лестницы немонотонен в выбранном направлении.")
            Dim nextFlat = Math.Abs(elevationDelta) <= 0.00000001R
            ' A change of kind at node index closes the current run at that node, and the next run
            ' starts at that same node, so adjacent runs share an end point.
            If index > 0 AndAlso nextFlat <> flat Then segments.Add(New ProfileSegment(profile(startProfileIndex), profile(index), flat)) : startProfileIndex = index : flat = nextFlat
        Next
        segments.Add(New ProfileSegment(profile(startProfileIndex), profile(profile.Count - 1), flat))
        Return segments.Where(Function(item) item.Length > 0.00000001R).ToList()
    End Function
    Private Shared Function IsFlat(first As ProfileNode, second As ProfileNode) As Boolean
        Return Math.Abs(second.Elevation - first.Elevation) <= 0.00000001R
    End Function
    ''' <summary>
    ''' Distances are measured in multiples of (directionX, directionY), so they are plan lengths
    ''' only when the direction has unit length. Every ray crossing with a triangle edge becomes a
    ''' candidate station. Negative stations are dropped, and stations within 1e-8 of zero are
    ''' clamped to 0.
    ''' </summary>
    Private Shared Function TraceProfile(surface As List(Of List(Of BridgeConeDesignPoint)), anchor As BridgeConeDesignPoint, directionX As Double, directionY As Double) As List(Of ProfileNode)
        Dim stations As New List(Of Double) From {0.0R}
        For rowIndex = 0 To surface.Count - 2
            For columnIndex = 0 To surface(rowIndex).Count - 2
                Dim p00 = surface(rowIndex)(columnIndex), p01 = surface(rowIndex + 1)(columnIndex), p11 = surface(rowIndex + 1)(columnIndex + 1), p10 = surface(rowIndex)(columnIndex + 1)
                AddTriangleRayStations(stations, anchor, directionX, directionY, p00, p01, p11) : AddTriangleRayStations(stations, anchor, directionX, directionY, p00, p11, p10)
            Next
        Next
        stations = stations.Where(Function(value) value >= -0.00000001R).Select(Function(value) Math.Max(0.0R, value)).OrderBy(Function(value) value).ToList()
        Dim uniqueStations As New List(Of Double)
        For Each value In stations
            If uniqueStations.Count = 0 OrElse Math.Abs(value - uniqueStations(uniqueStations.Count - 1)) > 0.00000001R Then uniqueStations.Add(value)
        Next
        ' Each interval between neighbouring stations is tested at its midpoint. Coverage must
        ' start in the interval beginning at distance 0. Collection stops at the first uncovered
        ' interval after that, so only the continuous covered stretch from the anchor is kept.
        Dim ranges As New List(Of Double) From {0.0R}, insideSurface As Boolean
        For index = 0 To uniqueStations.Count - 2
            Dim startDistance As Double = uniqueStations(index), endDistance As Double = uniqueStations(index + 1), sample As Double
            If endDistance - startDistance <= 0.00000001R Then Continue For
            Dim inside = TrySurfaceElevation(surface, anchor.X + directionX * ((startDistance + endDistance) * 0.5R), anchor.Y + directionY * ((startDistance + endDistance) * 0.5R), sample)
            If inside AndAlso startDistance <= 0.00000001R AndAlso Not insideSurface Then insideSurface = True
            If insideSurface AndAlso Not inside Then Exit For
            If Not insideSurface Then Continue For
            ' The start is added only if no collected value lies within 1e-8 of it, while the end
            ' is always added. The exact-equality Distinct below removes only identical repeats.
            If ranges.All(Function(item) Math.Abs(item - startDistance) > 0.00000001R) Then ranges.Add(startDistance)
            ranges.Add(endDistance)
        Next
        ranges = ranges.Distinct().OrderBy(Function(value) value).ToList()
        ' The error is raised when the ray leaves the surface immediately, or when the midpoint of
        ' the interval starting at the anchor is not on it.
        If ranges.Count < 2 OrElse ranges(ranges.Count - 1) <= 0.00000001R Then Throw New InvalidOperationException("Поверхность укрепления не покрывает направление лестницы от бровки.")
        Dim nodes As New List(Of ProfileNode)(), distance As Double, elevation As Double
        For Each distance In ranges
            ' Only the anchor station may lie off the surface, for example on a crest edge lost to
            ' rounding. In that case it takes the anchor's own Z, and any other miss throws.
            If Not TrySurfaceElevation(surface, anchor.X + directionX * distance, anchor.Y + directionY * distance, elevation) Then If distance <= 0.00000001R Then elevation = anchor.Z Else Throw New InvalidOperationException("Профиль лестницы выходит за поверхность укрепления.")
            nodes.Add(New ProfileNode(distance, elevation))
        Next
        Return nodes
    End Function
    Private Shared Sub AddTriangleRayStations(stations As List(Of Double), anchor As BridgeConeDesignPoint, directionX As Double, directionY As Double, a As BridgeConeDesignPoint, b As BridgeConeDesignPoint, c As BridgeConeDesignPoint)
        AddRaySegmentStation(stations, anchor, directionX, directionY, a, b) : AddRaySegmentStation(stations, anchor, directionX, directionY, b, c) : AddRaySegmentStation(stations, anchor, directionX, directionY, c, a)
    End Sub
    ''' <summary>
    ''' Solves anchor + t·d = first + s·e, where d is the direction and e the edge, by taking cross
    ''' products with e and with d. This gives t = Cross(start, e) / Cross(d, e) and s =
    ''' Cross(start, d) / Cross(d, e). The value t is recorded only when s lies within the edge,
    ''' with 1e-8 slack.
    ''' </summary>
    Private Shared Sub AddRaySegmentStation(stations As List(Of Double), anchor As BridgeConeDesignPoint, directionX As Double, directionY As Double, first As BridgeConeDesignPoint, last As BridgeConeDesignPoint)
        Dim edgeX = last.X - first.X, edgeY = last.Y - first.Y, denominator = Cross(directionX, directionY, edgeX, edgeY), startX = first.X - anchor.X, startY = first.Y - anchor.Y
        If Math.Abs(denominator) <= 0.00000001R Then
            ' For parallel edges, a station is added only when the edge lies on the ray's line.
            ' Both endpoints are then projected onto the direction, which is exact for a unit
            ' direction.
            If Math.Abs(Cross(startX, startY, directionX, directionY)) <= 0.00000001R Then stations.Add(startX * directionX + startY * directionY) : stations.Add((last.X - anchor.X) * directionX + (last.Y - anchor.Y) * directionY)
            Return
        End If
        Dim rayDistance = Cross(startX, startY, edgeX, edgeY) / denominator, segmentParameter = Cross(startX, startY, directionX, directionY) / denominator
        If segmentParameter >= -0.00000001R AndAlso segmentParameter <= 1.00000001R Then stations.Add(rayDistance)
    End Sub
    ''' <summary>
    ''' Treats the first point of every grid row as a polyline and projects the target onto each of
    ''' its pieces in plan, clamping to the piece ends. Z is interpolated linearly along the piece.
    ''' The nearest projection wins, and ties keep the earlier piece. With fewer than two rows no
    ''' piece exists, so the method throws.
    ''' </summary>
    Private Shared Function FindFinishedCrestAnchor(surface As List(Of List(Of BridgeConeDesignPoint)), target As BridgeConeDesignPoint) As BridgeConeDesignPoint
        Dim bestPoint As BridgeConeDesignPoint, bestDistance As Double = Double.PositiveInfinity
        For railIndex = 0 To surface.Count - 2
            ' A piece whose squared length is within 1e-8 is treated as a point, so its start is
            ' used and no division by near zero happens.
            Dim first = surface(railIndex)(0), last = surface(railIndex + 1)(0), dx As Double = last.X - first.X, dy As Double = last.Y - first.Y, lengthSquared As Double = dx * dx + dy * dy, fraction As Double = If(lengthSquared <= 0.00000001R, 0.0R, Math.Max(0.0R, Math.Min(1.0R, ((target.X - first.X) * dx + (target.Y - first.Y) * dy) / lengthSquared))), point As New BridgeConeDesignPoint(first.X + dx * fraction, first.Y + dy * fraction, first.Z + (last.Z - first.Z) * fraction), distance As Double = (point.X - target.X) ^ 2 + (point.Y - target.Y) ^ 2
            If distance < bestDistance Then bestDistance = distance : bestPoint = point
        Next
        If Double.IsPositiveInfinity(bestDistance) Then Throw New InvalidOperationException("Не удалось определить бровку готового укрепления.")
        Return bestPoint
    End Function
    ''' <summary>
    ''' Left maps to NearLeft→FarLeft, Front maps to NearLeft→NearRight, and every other role maps
    ''' to FarRight→NearRight.
    ''' </summary>
    Private Shared Sub CrestEdge(boundary As BridgeConeDesignCrestBoundary, side As BridgeConeDesignSectionRole, ByRef first As BridgeConeDesignPoint, ByRef last As BridgeConeDesignPoint)
        Select Case side
            Case BridgeConeDesignSectionRole.Left : first = boundary.NearLeft : last = boundary.FarLeft
            Case BridgeConeDesignSectionRole.Front : first = boundary.NearLeft : last = boundary.NearRight
            Case Else : first = boundary.FarRight : last = boundary.NearRight
        End Select
    End Sub
    ''' <summary>
    ''' (−dy, dx)·width/2 is the left normal of the direction. The corners run start-right,
    ''' end-right, end-left, start-left, which is counter-clockwise when endDistance &gt;
    ''' startDistance and width is positive. All four corners share the given elevation.
    ''' </summary>
    Private Shared Function RectangleFootprint(anchor As BridgeConeDesignPoint, directionX As Double, directionY As Double, startDistance As Double, endDistance As Double, width As Double, elevation As Double) As List(Of BridgeConeDesignPoint)
        Dim normalX As Double = -directionY * width * 0.5R, normalY As Double = directionX * width * 0.5R, startX As Double = anchor.X + directionX * startDistance, startY As Double = anchor.Y + directionY * startDistance, endX As Double = anchor.X + directionX * endDistance, endY As Double = anchor.Y + directionY * endDistance
        Return New List(Of BridgeConeDesignPoint) From {New BridgeConeDesignPoint(startX - normalX, startY - normalY, elevation), New BridgeConeDesignPoint(endX - normalX, endY - normalY, elevation), New BridgeConeDesignPoint(endX + normalX, endY + normalY, elevation), New BridgeConeDesignPoint(startX + normalX, startY + normalY, elevation)}
    End Function
    Private Shared Sub AddFlightRails(result As BridgeConeStairGeometryResult, flight As BridgeConeStairFlightGeometry, stair As BridgeConeStairDesignParameters, anchor As BridgeConeDesignPoint, directionX As Double, directionY As Double)
        If stair.HandrailSide = BridgeConeStairHandrailSide.None Then Return
        ' Left adds multiplier −1 and Right adds +1 on this normal, so Both produces two identical
        ' rail sets mirrored across the stair axis.
        Dim normalX As Double = -directionY * stair.Width * 0.5R, normalY As Double = directionX * stair.Width * 0.5R, sides As New List(Of Double)
        If stair.HandrailSide = BridgeConeStairHandrailSide.Left OrElse stair.HandrailSide = BridgeConeStairHandrailSide.Both Then sides.Add(-1.0R)
        If stair.HandrailSide = BridgeConeStairHandrailSide.Right OrElse stair.HandrailSide = BridgeConeStairHandrailSide.Both Then sides.Add(1.0R)
        For Each side In sides
            Dim railNodes As New List(Of BridgeConeDesignPoint)
            ' Handrail nodes take every second WalkingProfile point, indexes 0, 2, …,
            ' 2·(RiserCount−1), plus the last point. The profile therefore needs at least
            ' 2·RiserCount − 1 points.
            For stepIndex = 0 To flight.RiserCount - 1
                railNodes.Add(flight.WalkingProfile(2 * stepIndex))
            Next
            railNodes.Add(flight.WalkingProfile(flight.WalkingProfile.Count - 1))
            For segmentIndex = 0 To railNodes.Count - 2
                Dim first = railNodes(segmentIndex), last = railNodes(segmentIndex + 1)
                result.RailSegments.Add(New BridgeConeStairRailGeometry(New BridgeConeDesignPoint(first.X + normalX * side, first.Y + normalY * side, first.Z + stair.HandrailHeight), New BridgeConeDesignPoint(last.X + normalX * side, last.Y + normalY * side, last.Z + stair.HandrailHeight), stair.BarSize, BridgeConeStairRailMemberKind.Handrail, BridgeConeStairRailOwnerKind.Flight, flight.FlightIndex, stair.BarSize))
            Next
            Dim postLength = flight.EndDistance - flight.StartDistance, segmentCount = Math.Max(1, CInt(Math.Ceiling(postLength / stair.PostSpacing)))
            For partIndex = 0 To segmentCount
                ' stepPosition is measured in treads from the flight start. The base of each post
                ' sits on the tread it falls on, while its top follows a straight sloping line
                ' clamped to the last tread. Example: TreadDepth 0.3 at distance 0.75 gives
                ' stepPosition 2.5. The base is at WalkingProfile(4).Z and the top at
                ' WalkingProfile(0).Z − 2.5·Rise + HandrailHeight.
                Dim fraction = partIndex / segmentCount, distance = flight.StartDistance + postLength * fraction, stepPosition = (distance - flight.StartDistance) / flight.TreadDepth, stepIndex = Math.Min(flight.RiserCount - 1, CInt(Math.Floor(Math.Max(0.0R, stepPosition)))), stepElevation = flight.WalkingProfile(2 * stepIndex).Z, topStepLevel = Math.Min(flight.RiserCount - 1, Math.Max(0.0R, stepPosition)), topElevation = flight.WalkingProfile(0).Z - topStepLevel * flight.Rise + stair.HandrailHeight, postX As Double = anchor.X + directionX * distance + normalX * side, postY As Double = anchor.Y + directionY * distance + normalY * side
                result.RailSegments.Add(New BridgeConeStairRailGeometry(New BridgeConeDesignPoint(postX, postY, stepElevation), New BridgeConeDesignPoint(postX, postY, topElevation), stair.BarSize, BridgeConeStairRailMemberKind.Post, BridgeConeStairRailOwnerKind.Flight, flight.FlightIndex, stair.BarSize))
            Next
        Next
    End Sub
    Private Shared Sub AddLandingRails(result As BridgeConeStairGeometryResult, landing As BridgeConeStairLandingGeometry, landingIndex As Integer, walkingZ As Double, stair As BridgeConeStairDesignParameters, anchor As BridgeConeDesignPoint, directionX As Double, directionY As Double)
        If stair.HandrailSide = BridgeConeStairHandrailSide.None Then Return
        Dim normalX As Double = -directionY * stair.Width * 0.5R, normalY As Double = directionX * stair.Width * 0.5R, sides As New List(Of Double)
        If stair.HandrailSide = BridgeConeStairHandrailSide.Left OrElse stair.HandrailSide = BridgeConeStairHandrailSide.Both Then sides.Add(-1.0R)
        If stair.HandrailSide = BridgeConeStairHandrailSide.Right OrElse stair.HandrailSide = BridgeConeStairHandrailSide.Both Then sides.Add(1.0R)
        For Each side In sides
            ' The landing rail is one straight bar at walkingZ + HandrailHeight from StartDistance
            ' to EndDistance, offset sideways by the same normal used for flights.
            Dim firstRail = PointOnRay(anchor, directionX, directionY, landing.StartDistance, walkingZ + stair.HandrailHeight), lastRail = PointOnRay(anchor, directionX, directionY, landing.EndDistance, walkingZ + stair.HandrailHeight)
            firstRail = New BridgeConeDesignPoint(firstRail.X + normalX * side, firstRail.Y + normalY * side, firstRail.Z) : lastRail = New BridgeConeDesignPoint(lastRail.X + normalX * side, lastRail.Y + normalY * side, lastRail.Z)
            result.RailSegments.Add(New BridgeConeStairRailGeometry(firstRail, lastRail, stair.BarSize, BridgeConeStairRailMemberKind.Handrail, BridgeConeStairRailOwnerKind.Landing, landingIndex, stair.BarSize))
            ' Posts are spread using landing.Length from StartDistance, with at least one span. A
            ' landing of length 2.5 with spacing 1 gets 3 spans and 4 posts per side.
            Dim postCount = Math.Max(1, CInt(Math.Ceiling(landing.Length / stair.PostSpacing)))
            For postIndex = 0 To postCount
                Dim distance = landing.StartDistance + landing.Length * postIndex / postCount, floorPoint = PointOnRay(anchor, directionX, directionY, distance, walkingZ)
                floorPoint = New BridgeConeDesignPoint(floorPoint.X + normalX * side, floorPoint.Y + normalY * side, floorPoint.Z) : result.RailSegments.Add(New BridgeConeStairRailGeometry(floorPoint, New BridgeConeDesignPoint(floorPoint.X, floorPoint.Y, floorPoint.Z + stair.HandrailHeight), stair.BarSize, BridgeConeStairRailMemberKind.Post, BridgeConeStairRailOwnerKind.Landing, landingIndex, stair.BarSize))
            Next
        Next
    End Sub
    ''' <summary>
    ''' Builds wedges between a flat walking level and the slope surface over one surface triangle.
    ''' The footprint is clipped to the triangle, fan-split into pieces, and each piece is raised to
    ''' walkingElevation with its base taken from the plane through a, b and c. The area of each
    ''' kept piece is added to coveredArea, so the caller can compare it with the footprint area.
    ''' </summary>
    Private Shared Sub AddClippedTriangle(result As List(Of BridgeConeStairBodyWedge), footprint As List(Of BridgeConeDesignPoint), walkingElevation As Double, minimumThickness As Double, a As BridgeConeDesignPoint, b As BridgeConeDesignPoint, c As BridgeConeDesignPoint, ByRef coveredArea As Double)
        Dim triangle As New List(Of BridgeConeDesignPoint) From {a, b, c}
        ' The clipping below keeps points left of each edge, which only works when the triangle
        ' runs counter-clockwise.
        If SignedArea(triangle) < 0.0R Then triangle.Reverse()
        Dim clipped As New List(Of BridgeConeDesignPoint)(footprint)
        For index = 0 To 2
            ' An empty or near-zero overlap falls below three points and is skipped without adding
            ' a wedge.
            clipped = ClipPolygon(clipped, triangle(index), triangle((index + 1) Mod 3))
            If clipped.Count < 3 Then Return
        Next
        For index = 1 To clipped.Count - 2
            Dim piece = {clipped(0), clipped(index), clipped(index + 1)}, pieceArea As Double = TriangleArea(piece(0), piece(1), piece(2))
            If pieceArea <= 0.00000001R Then Continue For
            Dim walkingPoints As New List(Of BridgeConeDesignPoint), surfacePoints As New List(Of BridgeConeDesignPoint), thicknessSum As Double = 0.0R
            For Each source In piece
                ' Clipped points carry Z = 0 from LineIntersection, so elevations are recomputed
                ' from X and Y against the original triangle instead of being read from the
                ' points.
                Dim surfaceElevation As Double = TriangleElevation(a, b, c, source.X, source.Y), thickness As Double = walkingElevation - surfaceElevation
                If thickness < minimumThickness - 0.00000001R Then Throw New InvalidOperationException("Тело лестницы не обеспечивает заданную минимальную толщину над укреплением.")
                walkingPoints.Add(New BridgeConeDesignPoint(source.X, source.Y, walkingElevation)) : surfacePoints.Add(New BridgeConeDesignPoint(source.X, source.Y, surfaceElevation)) : thicknessSum += thickness
            Next
            ' The thickness varies linearly over the piece, so its volume is exactly area × mean
            ' thickness. Example: area 0.5 and thicknesses 0.2, 0.3 and 0.4 give 0.5 · 0.9 / 3 =
            ' 0.15.
            Dim volume As Double = pieceArea * thicknessSum / 3.0R
            If Not IsFinite(volume) OrElse volume <= 0.0R Then Throw New InvalidOperationException("Объём тела лестницы вырожден.")
            result.Add(New BridgeConeStairBodyWedge(walkingPoints, surfacePoints, volume))
            coveredArea += pieceArea
        Next
    End Sub
    ''' <summary>
    ''' Performs one pass of clipping against the infinite line through edgeStart→edgeEnd. The
    ''' wrap-around from the last point to the first means a crossing is inserted each time the
    ''' inside/outside status flips between neighbours.
    ''' </summary>
    Private Shared Function ClipPolygon(source As List(Of BridgeConeDesignPoint), edgeStart As BridgeConeDesignPoint, edgeEnd As BridgeConeDesignPoint) As List(Of BridgeConeDesignPoint)
        Dim result As New List(Of BridgeConeDesignPoint)
        If source.Count = 0 Then Return result
        Dim previousPoint = source(source.Count - 1), previousInside = IsInside(previousPoint, edgeStart, edgeEnd)
        For Each currentPoint In source
            Dim currentInside = IsInside(currentPoint, edgeStart, edgeEnd)
            If currentInside <> previousInside Then result.Add(LineIntersection(previousPoint, currentPoint, edgeStart, edgeEnd))
            If currentInside Then result.Add(currentPoint)
            previousPoint = currentPoint : previousInside = currentInside
        Next
        Return RemoveDuplicatePoints(result)
    End Function
    Private Shared Function IsInside(point As BridgeConeDesignPoint, edgeStart As BridgeConeDesignPoint, edgeEnd As BridgeConeDesignPoint) As Boolean
        ' Points lying on the edge line, within −1e-8, count as inside, so shared edges do not
        ' remove touching regions.
        Return Cross(edgeEnd.X - edgeStart.X, edgeEnd.Y - edgeStart.Y, point.X - edgeStart.X, point.Y - edgeStart.Y) >= -0.00000001R
    End Function
    Private Shared Function LineIntersection(first As BridgeConeDesignPoint, last As BridgeConeDesignPoint, edgeStart As BridgeConeDesignPoint, edgeEnd As BridgeConeDesignPoint) As BridgeConeDesignPoint
        Dim firstX = last.X - first.X, firstY = last.Y - first.Y, secondX = edgeEnd.X - edgeStart.X, secondY = edgeEnd.Y - edgeStart.Y, denominator = Cross(firstX, firstY, secondX, secondY)
        ' When the lines are parallel, the first point is returned as a fallback.
        If Math.Abs(denominator) <= 0.00000001R Then Return first
        Dim fraction = Cross(edgeStart.X - first.X, edgeStart.Y - first.Y, secondX, secondY) / denominator
        Return New BridgeConeDesignPoint(first.X + firstX * fraction, first.Y + firstY * fraction, 0.0R)
    End Function
    Private Shared Function NormalizePolygon(source As List(Of BridgeConeDesignPoint)) As List(Of BridgeConeDesignPoint)
        Dim points As List(Of BridgeConeDesignPoint) = RemoveDuplicatePoints(source)
        ' A closing point equal to the first is removed, so the polygon is stored open.
        If points.Count > 1 AndAlso Distance2D(points(0), points(points.Count - 1)) <= 0.00000001R Then points.RemoveAt(points.Count - 1)
        If points.Count < 3 Then Throw New InvalidDataException("Контур тела лестницы содержит недостаточно разных точек.")
        If SignedArea(points) < 0.0R Then points.Reverse()
        Return points
    End Function
    ''' <summary>
    ''' Only neighbouring repeats and a final point matching the first are removed. Non-adjacent
    ''' repeats stay in place.
    ''' </summary>
    Private Shared Function RemoveDuplicatePoints(source As List(Of BridgeConeDesignPoint)) As List(Of BridgeConeDesignPoint)
        Dim result As New List(Of BridgeConeDesignPoint)
        For Each point In source
            If result.Count = 0 OrElse Distance2D(result(result.Count - 1), point) > 0.00000001R Then result.Add(point)
        Next
        If result.Count > 1 AndAlso Distance2D(result(0), result(result.Count - 1)) <= 0.00000001R Then result.RemoveAt(result.Count - 1)
        Return result
    End Function
    ''' <summary>
    ''' Uses the same cell split as TraceProfile, so stations and elevations refer to the same
    ''' triangles. The first triangle containing the point wins, which matters on shared edges only
    ''' when the surface is not continuous there.
    ''' </summary>
    Private Shared Function TrySurfaceElevation(surface As List(Of List(Of BridgeConeDesignPoint)), x As Double, y As Double, ByRef elevation As Double) As Boolean
        For rowIndex = 0 To surface.Count - 2
            For columnIndex = 0 To surface(rowIndex).Count - 2
                Dim p00 = surface(rowIndex)(columnIndex), p01 = surface(rowIndex + 1)(columnIndex), p11 = surface(rowIndex + 1)(columnIndex + 1), p10 = surface(rowIndex)(columnIndex + 1)
                If TryTriangleElevation(p00, p01, p11, x, y, elevation) OrElse TryTriangleElevation(p00, p11, p10, x, y, elevation) Then Return True
            Next
        Next
        Return False
    End Function
    Private Shared Function TryTriangleElevation(a As BridgeConeDesignPoint, b As BridgeConeDesignPoint, c As BridgeConeDesignPoint, x As Double, y As Double, ByRef elevation As Double) As Boolean
        ' The denominator is twice the signed plan area of the triangle. Triangles that are
        ' degenerate in plan never report a hit.
        Dim denominator = (b.Y - c.Y) * (a.X - c.X) + (c.X - b.X) * (a.Y - c.Y)
        If Math.Abs(denominator) <= 0.00000001R Then Return False
        Dim firstWeight = ((b.Y - c.Y) * (x - c.X) + (c.X - b.X) * (y - c.Y)) / denominator, secondWeight = ((c.Y - a.Y) * (x - c.X) + (a.X - c.X) * (y - c.Y)) / denominator, thirdWeight = 1.0R - firstWeight - secondWeight
        ' A weight down to −1e-8 is accepted, so points on or just outside an edge still count as
        ' inside.
        If firstWeight < -0.00000001R OrElse secondWeight < -0.00000001R OrElse thirdWeight < -0.00000001R Then Return False
        elevation = firstWeight * a.Z + secondWeight * b.Z + thirdWeight * c.Z : Return True
    End Function
    Private Shared Function TriangleElevation(a As BridgeConeDesignPoint, b As BridgeConeDesignPoint, c As BridgeConeDesignPoint, x As Double, y As Double) As Double
        Dim elevation As Double
        If Not TryTriangleElevation(a, b, c, x, y, elevation) Then Throw New InvalidOperationException("Точка отсечения вышла за грань поверхности.")
        Return elevation
    End Function
    Private Shared Sub ValidateSurface(surface As List(Of List(Of BridgeConeDesignPoint)))
        ' At least two rows and two columns are required to form one cell, and every row must have
        ' the same count as the first for the cell indexing to work.
        If surface Is Nothing OrElse surface.Count < 2 OrElse surface(0) Is Nothing OrElse surface(0).Count < 2 Then Throw New InvalidOperationException("Поверхность укрепления недостаточна для лестницы.")
        Dim columnCount = surface(0).Count
        If surface.Any(Function(row) row Is Nothing OrElse row.Count <> columnCount) Then Throw New InvalidOperationException("Поверхность укрепления должна быть прямоугольной сеткой.")
    End Sub
    Private Shared Function PointOnRay(anchor As BridgeConeDesignPoint, directionX As Double, directionY As Double, distance As Double, elevation As Double) As BridgeConeDesignPoint
        Return New BridgeConeDesignPoint(anchor.X + directionX * distance, anchor.Y + directionY * distance, elevation)
    End Function
    ''' <summary>
    ''' Applies the shoelace formula, which is positive for counter-clockwise order. The square
    ''' (0,0), (1,0), (1,1), (0,1) gives 1, and the reversed order gives −1.
    ''' </summary>
    Private Shared Function SignedArea(points As List(Of BridgeConeDesignPoint)) As Double
        Dim result As Double
        For index = 0 To points.Count - 1
            Dim nextIndex As Integer = (index + 1) Mod points.Count
            result += points(index).X * points(nextIndex).Y - points(nextIndex).X * points(index).Y
        Next
        Return result * 0.5R
    End Function
    Private Shared Function PolygonArea(points As List(Of BridgeConeDesignPoint)) As Double
        Return Math.Abs(SignedArea(points))
    End Function
    Private Shared Function TriangleArea(a As BridgeConeDesignPoint, b As BridgeConeDesignPoint, c As BridgeConeDesignPoint) As Double
        Return Math.Abs(Cross(b.X - a.X, b.Y - a.Y, c.X - a.X, c.Y - a.Y)) * 0.5R
    End Function
    ''' <summary>
    ''' Returns the Z component of the 2D cross product. It is positive when b turns
    ''' counter-clockwise from a, and zero when the two are parallel.
    ''' </summary>
    Private Shared Function Cross(ax As Double, ay As Double, bx As Double, by As Double) As Double
        Return ax * by - ay * bx
    End Function
    ''' <summary>
    ''' Z is ignored, so points stacked vertically count as duplicates in the polygon helpers.
    ''' </summary>
    Private Shared Function Distance2D(first As BridgeConeDesignPoint, last As BridgeConeDesignPoint) As Double
        Return Math.Sqrt((last.X - first.X) ^ 2 + (last.Y - first.Y) ^ 2)
    End Function

End Class
