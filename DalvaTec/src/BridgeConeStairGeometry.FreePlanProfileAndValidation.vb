' Derives the geometry of a free-plan stair from a walking profile and the terrain beneath it, and
' checks the stair's design parameters. Profile nodes are split into flat landings and descending
' flights, and each landing or step footprint is compared against the ground to find how far the
' walking surface must be raised. Ground comes either from a point sampler or from a grid of rows
' of points, where each cell (a,b,c,d) is always split into triangles (a,b,c) and (a,c,d). A
' full-width coverage range along the stair direction is found on the grid, and SliceProfile cuts
' a profile to such a range. Concrete body wedges are built under a level walking elevation, and
' Validate rejects inconsistent parameters before any geometry is built.
Imports System.IO
Imports System.Globalization
Imports System.Runtime.InteropServices
Imports Topomatic.Arrangements
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg.Smt
Imports Topomatic.FoundationClasses

Partial Public NotInheritable Class BridgeConeStairGeometry

    ''' <summary>
    ''' Uses sampler values only at footprint points and returns the largest non-negative lift that
    ''' keeps every landing and every tread at or above the sampled terrain.
    ''' </summary>
    Private Shared Function RequiredSampledWalkingRaise(
        stair As BridgeConeStairDesignParameters,
        segments As List(Of ProfileSegment),
        anchor As BridgeConeDesignPoint,
        directionX As Double,
        directionY As Double,
        terrain As BridgeConeTerrainSampler) As Double

        ' Starts at the default 0.0, so terrain lying wholly below the profile gives no lift.
        Dim required As Double
        ' Counts only flights, not landings, so ResolveRiserCount receives the index of the
        ' current flight among flights.
        Dim resolvedRiserCount As Integer = 0
        For Each segment In segments
            If segment.IsLanding Then
                Dim footprint = RectangleFootprint(anchor, directionX, directionY, segment.StartDistance, segment.EndDistance, stair.Width, 0.0)
                ' A landing is treated as flat, so its start elevation is compared with the
                ' highest sampled point over its whole footprint.
                required = Math.Max(required, MaximumSampledElevation(footprint, terrain) - segment.StartElevation)
            Else
                ' Positive for a descending flight, because PartitionSampledProfile only lets
                ' elevation fall along distance.
                Dim flightDrop = segment.StartElevation - segment.EndElevation
                ' The divisions below need a non-zero count. Example: drop 1.5 and length 3.0 with
                ' 10 risers give riserHeight 0.15 and treadDepth 0.3.
                Dim riserCount = ResolveRiserCount(stair, resolvedRiserCount, flightDrop, segment.Length)
                Dim riserHeight = flightDrop / riserCount
                Dim treadDepth = segment.Length / riserCount
                For riser = 0 To riserCount - 1
                    Dim runStart = segment.StartDistance + riser * treadDepth
                    Dim footprint = RectangleFootprint(anchor, directionX, directionY, runStart, runStart + treadDepth, stair.Width, 0.0)
                    ' Each tread is taken at the level of its upper riser. In the example, riser 3
                    ' spans 0.9 to 1.2 from the segment start and sits 0.45 below StartElevation.
                    Dim tread = segment.StartElevation - riser * riserHeight
                    required = Math.Max(required, MaximumSampledElevation(footprint, terrain) - tread)
                Next
                resolvedRiserCount += 1
            End If
        Next

        Return Math.Max(0.0, required)
    End Function

    ''' <summary>
    ''' Returns negative infinity for an empty footprint. Any point the sampler cannot resolve, or
    ''' any non-finite value, aborts the whole calculation instead of being skipped.
    ''' </summary>
    Private Shared Function MaximumSampledElevation(footprint As List(Of BridgeConeDesignPoint), terrain As BridgeConeTerrainSampler) As Double
        Dim result As Double = Double.NegativeInfinity
        Dim z As Double
        For Each point In footprint
            ' OrElse short-circuits, so z is tested for finiteness only after the sampler reports
            ' success.
            If Not terrain(point.X, point.Y, z) OrElse Not IsFinite(z) Then
                Throw New InvalidDataException("Не определена отметка поверхности в расчётной точке свободной лестницы.")
            End If
            result = Math.Max(result, z)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Groups consecutive profile steps into segments that are either all flat or all descending.
    ''' The profile must have at least two nodes, because nodes 0 and 1 are read before the loop.
    ''' </summary>
    Private Shared Function PartitionSampledProfile(profile As List(Of ProfileNode)) As List(Of ProfileSegment)
        Dim segments As New List(Of ProfileSegment)
        Dim segmentStart As Integer
        Dim firstLength = profile(1).Distance - profile(0).Distance
        Dim firstDrop = profile(1).Elevation - profile(0).Elevation
        ' Seeded from the first step so that index 0 never closes a segment. Example: distances
        ' 0,1,2,3 with elevations 5,5,4,3 yield a landing from 0 to 1 and a flight from 1 to 3.
        Dim landingFlat = (firstDrop >= 0.0 AndAlso firstDrop <= 1.0E-08) OrElse
                          Math.Abs(firstDrop) <= Math.Max(1.0E-12, 1.0E-08 * Math.Max(firstLength, 1.0E-08))

        For index = 0 To profile.Count - 2
            Dim length = profile(index + 1).Distance - profile(index).Distance
            Dim drop = profile(index + 1).Elevation - profile(index).Elevation
            ' The flatness tolerance scales with step length. Length 2 gives 2e-8, so a drop of
            ' -1.5e-8 still counts as flat. Length 0.001 gives 1e-11.
            Dim lengthTolerance = Math.Max(1.0E-12, 1.0E-08 * Math.Max(length, 1.0E-08))
            ' Any rise above 1e-8 along the direction rejects the profile, which keeps flightDrop
            ' non-negative in the raise calculations.
            If drop > 1.0E-08 Then
                Throw New InvalidDataException("Профиль лестницы немонотонен в выбранном направлении.")
            End If

            Dim flatSegment = (drop >= 0.0 AndAlso drop <= 1.0E-08) OrElse
                              Math.Abs(drop) <= lengthTolerance
            ' When flatness changes, the running segment is closed at the current node and a new
            ' one starts there.
            If index > 0 AndAlso flatSegment <> landingFlat Then
                segments.Add(New ProfileSegment(profile(segmentStart), profile(index), landingFlat))
                segmentStart = index
                landingFlat = flatSegment
            End If
        Next

        segments.Add(New ProfileSegment(profile(segmentStart), profile(profile.Count - 1), landingFlat))

        ' Removes segments of negligible length, for example those left by near-duplicate nodes.
        Return segments.Where(Function(item) item.Length > 1.0E-08).ToList()
    End Function

    ''' <summary>
    ''' Leaves BodyWedges, WalkingProfile and the derived totals unset. CompleteFreeResult reads
    ''' those members and needs WalkingProfile to be non-empty.
    ''' </summary>
    Private Shared Function CreateFreeResult(
        stair As BridgeConeStairDesignParameters,
        anchor As BridgeConeDesignPoint,
        directionX As Double,
        directionY As Double) As BridgeConeStairGeometryResult

        Return New BridgeConeStairGeometryResult() With {
            .StairId = stair.Id,
            .Name = stair.Name,
            .Anchor = anchor,
            .DirectionX = directionX,
            .DirectionY = directionY,
            .Width = stair.Width,
            .StartSetback = 0.0,
            .CenterAvailableLength = stair.PlanRunLength,
            .BuiltLength = stair.PlanRunLength,
            .ConstructionType = stair.ConstructionType
        }
    End Function

    ''' <summary>
    ''' Totals wedge volume and compares the last walking-profile node with the base elevation at
    ''' the outer end. Example: last Z 12.40 over base 12.15 gives TerminalDrop 0.25 and a warning
    ''' that prints 0.25 with invariant culture and at most three decimals.
    ''' </summary>
    Private Shared Sub CompleteFreeResult(result As BridgeConeStairGeometryResult, endBaseElevation As Double)
        result.ConcreteVolume = result.BodyWedges.Sum(Function(item) item.Volume)
        result.TerminalDrop = Math.Max(0.0, result.WalkingProfile(result.WalkingProfile.Count - 1).Z - endBaseElevation)
        result.RequiresEndConnection = result.TerminalDrop > 1.0E-08
        If result.RequiresEndConnection Then
            result.Warning = "Внешний конец лестницы требует отдельного сопряжения; остаточный перепад " &
                result.TerminalDrop.ToString("0.###", CultureInfo.InvariantCulture) & " м."
        End If
    End Sub

    ''' <summary>
    ''' Builds two wedges under a flat walking elevation over a four-corner footprint, with the
    ''' ground taken from the sampler at the corners only.
    ''' </summary>
    Private Shared Function CreateSampledBodyWedges(
        footprint As List(Of BridgeConeDesignPoint),
        walkingElevation As Double,
        sampler As BridgeConeTerrainSampler,
        minimumThickness As Double) As List(Of BridgeConeStairBodyWedge)

        Dim plan = NormalizePolygon(footprint)
        ' The footprint must normalize to exactly four vertices, since the fixed triangle indices
        ' below address corners 0 to 3.
        If plan.Count <> 4 OrElse PolygonArea(plan) <= 1.0E-08 Then
            Throw New InvalidDataException("Контур тела свободной лестницы повреждён.")
        End If

        Dim bases As New List(Of BridgeConeDesignPoint)()
        Dim z As Double
        For Each point In plan
            If Not sampler(point.X, point.Y, z) OrElse Not IsFinite(z) Then
                Throw New InvalidDataException("Не определена отметка поверхности в расчётной точке свободной лестницы.")
            End If
            ' A corner closer than minimumThickness to the walking elevation (with 1e-8 slack)
            ' fails the whole body, not just that corner.
            If walkingElevation - z < minimumThickness - 1.0E-08 Then
                Throw New InvalidOperationException("Тело лестницы не обеспечивает заданную минимальную толщину над основанием.")
            End If
            bases.Add(New BridgeConeDesignPoint(point.X, point.Y, z))
        Next

        Dim result As New List(Of BridgeConeStairBodyWedge)()
        Dim triangles As Integer()() = {
            New Integer() {0, 1, 2},
            New Integer() {0, 2, 3}
        }
        ' Reset for each triangle. It holds the sum of the three corner heights of the wedge.
        Dim integratedVerticalArea As Double
        For triangleIndex = 0 To triangles.Length - 1
            integratedVerticalArea = 0.0
            Dim triangle = triangles(triangleIndex)
            Dim top As New List(Of BridgeConeDesignPoint)()
            Dim baseRing As New List(Of BridgeConeDesignPoint)()
            For Each vertex In triangle
                top.Add(New BridgeConeDesignPoint(plan(vertex).X, plan(vertex).Y, walkingElevation))
                baseRing.Add(bases(vertex))
                integratedVerticalArea += walkingElevation - bases(vertex).Z
            Next

            Dim footprintArea = TriangleArea(plan(triangle(0)), plan(triangle(1)), plan(triangle(2)))
            ' Triangle area times the mean corner height is the volume between a flat top and a
            ' planar base. Example: area 2 with heights 0.3, 0.4 and 0.5 gives 2 × 1.2 / 3 = 0.8.
            result.Add(New BridgeConeStairBodyWedge(top, baseRing, footprintArea * integratedVerticalArea / 3.0))
        Next

        Return result
    End Function

    ''' <summary>
    ''' Narrows [0, centerLength] to the distance range over which the whole stair width lies on the
    ''' surface grid. It first intersects the coverage of the two edge rays, then shrinks the end
    ''' until the full rectangle is covered.
    ''' </summary>
    Private Shared Sub FullWidthAvailableRange(
        surface As List(Of List(Of BridgeConeDesignPoint)),
        anchor As BridgeConeDesignPoint,
        directionX As Double,
        directionY As Double,
        width As Double,
        centerLength As Double,
        ByRef startDistance As Double,
        ByRef endDistance As Double)

        ' The direction rotated by +90° and scaled by half the width. With direction (1,0) and
        ' width 3 this gives (0,1.5), putting the edge rays 1.5 either side of the anchor.
        Dim normalX = -directionY * width * 0.5
        Dim normalY = directionX * width * 0.5
        startDistance = 0.0
        endDistance = centerLength

        For Each side In New Double() {-1.0, 1.0}
            Dim originX = anchor.X + normalX * side
            Dim originY = anchor.Y + normalY * side
            Dim sideStart As Double
            Dim sideEnd As Double
            RayCoverageInterval(surface, New BridgeConeDesignPoint(originX, originY, 0.0), directionX, directionY, sideStart, sideEnd)
            startDistance = Math.Max(startDistance, sideStart)
            endDistance = Math.Min(endDistance, sideEnd)
        Next

        ' Edge rays that share no common covered stretch leave no usable length.
        If endDistance - startDistance <= 1.0E-08 Then
            Throw New InvalidOperationException("Поверхность укрепления не покрывает полосу лестницы по длине.")
        End If

        ' Covered edges do not prove that the interior is covered, so the area test is run on the
        ' whole rectangle.
        If Not CorridorCovered(surface, anchor, directionX, directionY, width, startDistance, endDistance) Then
            Dim lowerBound = startDistance
            Dim upperBound = endDistance
            ' Bisection keeps start..lowerBound covered and start..upperBound uncovered.
            ' lowerBound begins valid because CorridorCovered accepts a zero-length range. Sixty
            ' halvings shrink the gap by a factor of 2^60, assuming coverage shrinks monotonically
            ' as the end moves further out.
            For iteration = 0 To 59
                Dim candidate = (lowerBound + upperBound) * 0.5
                If CorridorCovered(surface, anchor, directionX, directionY, width, startDistance, candidate) Then
                    lowerBound = candidate
                Else
                    upperBound = candidate
                End If
            Next

            endDistance = lowerBound
        End If

        If endDistance - startDistance <= 1.0E-08 Then
            Throw New InvalidOperationException("Поверхность укрепления не покрывает полосу лестницы по длине.")
        End If
    End Sub

    ''' <summary>
    ''' Returns the first contiguous covered stretch along a ray from its origin. Candidate
    ''' breakpoints are gathered from every grid triangle, and the midpoint of each gap between them
    ''' is tested.
    ''' </summary>
    Private Shared Sub RayCoverageInterval(
        surface As List(Of List(Of BridgeConeDesignPoint)),
        rayOrigin As BridgeConeDesignPoint,
        directionX As Double,
        directionY As Double,
        ByRef startDistance As Double,
        ByRef endDistance As Double)

        ' Distance 0 is always a station, so coverage can start right at the origin.
        Dim stations As New List(Of Double) From {0.0}
        For row = 0 To surface.Count - 2
            For column = 0 To surface(row).Count - 2
                Dim a = surface(row)(column)
                Dim b = surface(row + 1)(column)
                Dim c = surface(row + 1)(column + 1)
                Dim d = surface(row)(column + 1)
                AddTriangleRayStations(stations, rayOrigin, directionX, directionY, a, b, c)
                AddTriangleRayStations(stations, rayOrigin, directionX, directionY, a, c, d)
            Next
        Next

        ' Crossings behind the origin are dropped, and tiny negative round-off is clamped to 0,
        ' before sorting.
        stations = stations.Where(Function(value) value >= -1.0E-08).
            Select(Function(value) Math.Max(0.0, value)).
            OrderBy(Function(value) value).
            ToList()
        Dim uniqueStations As New List(Of Double)()
        For Each station In stations
            ' Merges stations within 1e-8 of the last kept one, so no near-empty gap is tested.
            If uniqueStations.Count = 0 OrElse Math.Abs(station - uniqueStations(uniqueStations.Count - 1)) > 1.0E-08 Then
                uniqueStations.Add(station)
            End If
        Next

        Dim coverageStarted As Boolean
        For index = 0 To uniqueStations.Count - 2
            Dim left = uniqueStations(index)
            Dim right = uniqueStations(index + 1)
            If right - left <= 1.0E-08 Then
                Continue For
            End If

            Dim z As Double
            ' One midpoint per gap stands for the whole gap, which relies on the stations
            ' including every place where coverage can change.
            Dim covered = TrySurfaceElevation(surface, rayOrigin.X + directionX * ((left + right) * 0.5), rayOrigin.Y + directionY * ((left + right) * 0.5), z)
            If covered AndAlso Not coverageStarted Then
                startDistance = left
                coverageStarted = True
            ElseIf coverageStarted AndAlso Not covered Then
                ' Stops at the first uncovered gap after coverage began, so a later covered
                ' stretch is ignored.
                Exit For
            End If

            If coverageStarted AndAlso covered Then
                endDistance = right
            End If
        Next

        ' Throws when nothing is covered, or when the covered stretch is shorter than 1e-8.
        If Not coverageStarted OrElse endDistance - startDistance <= 1.0E-08 Then
            Throw New InvalidOperationException("Поверхность укрепления не покрывает край полосы лестницы.")
        End If
    End Sub

    ''' <summary>
    ''' Compares the area of the corridor rectangle with the sum of its overlaps with every grid
    ''' triangle, using the absolute ClearanceCoordinateTolerance.
    ''' </summary>
    Private Shared Function CorridorCovered(
        surface As List(Of List(Of BridgeConeDesignPoint)),
        anchor As BridgeConeDesignPoint,
        directionX As Double,
        directionY As Double,
        width As Double,
        startDistance As Double,
        endDistance As Double) As Boolean

        ' A degenerate range counts as covered. FullWidthAvailableRange's bisection depends on
        ' this for its starting bound.
        If endDistance - startDistance <= 1.0E-08 Then
            Return True
        End If

        Dim corridor = NormalizePolygon(RectangleFootprint(anchor, directionX, directionY, startDistance, endDistance, width, 0.0))
        Dim corridorArea = PolygonArea(corridor)
        Dim coveredArea As Double
        For row = 0 To surface.Count - 2
            For column = 0 To surface(row).Count - 2
                Dim a = surface(row)(column)
                Dim b = surface(row + 1)(column)
                Dim c = surface(row + 1)(column + 1)
                Dim d = surface(row)(column + 1)
                coveredArea += ClippedArea(corridor, a, b, c)
                coveredArea += ClippedArea(corridor, a, c, d)
            Next
        Next

        Return Math.Abs(coveredArea - corridorArea) <= ClearanceCoordinateTolerance
    End Function

    Private Shared Function ClippedArea(
        footprint As List(Of BridgeConeDesignPoint),
        a As BridgeConeDesignPoint,
        b As BridgeConeDesignPoint,
        c As BridgeConeDesignPoint) As Double

        Dim triangle = New List(Of BridgeConeDesignPoint) From {a, b, c}
        ' Reverses clockwise triangles so every triangle reaches ClipPolygon with the same
        ' winding, whatever the orientation of the grid.
        If SignedArea(triangle) < 0.0 Then
            triangle.Reverse()
        End If

        Dim clipped = footprint.ToList()
        For index = 0 To 2
            clipped = ClipPolygon(clipped, triangle(index), triangle((index + 1) Mod 3))
            ' Once fewer than three vertices remain there is no overlap, and later edges cannot
            ' restore one.
            If clipped.Count < 3 Then
                Return 0.0
            End If
        Next

        Return PolygonArea(clipped)
    End Function

    ''' <summary>
    ''' Rebuilds a profile for [startDistance, endDistance]. The two end nodes take their elevations
    ''' from the surface grid, and only original nodes lying strictly inside the range by more than
    ''' 1e-8 are kept. Example: nodes at 0, 1, 2 and 3 with range 0.5 to 2.0 give nodes 0.5
    ''' (surface), 1, and 2.0 (surface).
    ''' </summary>
    Private Shared Function SliceProfile(
        profile As List(Of ProfileNode),
        startDistance As Double,
        endDistance As Double,
        surface As List(Of List(Of BridgeConeDesignPoint)),
        anchor As BridgeConeDesignPoint,
        directionX As Double,
        directionY As Double) As List(Of ProfileNode)

        Dim result As New List(Of ProfileNode)()
        Dim z As Double
        If Not TrySurfaceElevation(surface, anchor.X + directionX * startDistance, anchor.Y + directionY * startDistance, z) Then
            Throw New InvalidOperationException("Не удалось определить отметку безопасного начала лестницы.")
        End If
        result.Add(New ProfileNode(startDistance, z))
        result.AddRange(profile.Where(Function(node) node.Distance > startDistance + 1.0E-08 AndAlso node.Distance < endDistance - 1.0E-08))
        If Not TrySurfaceElevation(surface, anchor.X + directionX * endDistance, anchor.Y + directionY * endDistance, z) Then
            Throw New InvalidOperationException("Не удалось определить отметку безопасного конца лестницы.")
        End If
        result.Add(New ProfileNode(endDistance, z))

        If result.Count < 2 Then
            Throw New InvalidOperationException("Полного покрытия по ширине недостаточно для марша лестницы.")
        End If

        Return result
    End Function

    ''' <summary>
    ''' Same lift rule as RequiredSampledWalkingRaise, except that ground height comes from grid
    ''' triangles clipped to each footprint rather than from point samples.
    ''' </summary>
    Private Shared Function RequiredWalkingRaise(
        stair As BridgeConeStairDesignParameters,
        segments As List(Of ProfileSegment),
        surface As List(Of List(Of BridgeConeDesignPoint)),
        anchor As BridgeConeDesignPoint,
        directionX As Double,
        directionY As Double) As Double

        Dim required As Double
        Dim resolvedRiserCount As Integer = 0
        For Each segment In segments
            If segment.IsLanding Then
                Dim footprint = RectangleFootprint(anchor, directionX, directionY, segment.StartDistance, segment.EndDistance, stair.Width, 0.0)
                required = Math.Max(required, MaximumSurfaceElevation(footprint, surface) - segment.StartElevation)
            Else
                Dim flightDrop = segment.StartElevation - segment.EndElevation
                Dim riserCount = ResolveRiserCount(stair, resolvedRiserCount, flightDrop, segment.Length)
                Dim riserHeight = flightDrop / riserCount
                Dim treadDepth = segment.Length / riserCount
                For riser = 0 To riserCount - 1
                    Dim runStart = segment.StartDistance + riser * treadDepth
                    Dim footprint = RectangleFootprint(anchor, directionX, directionY, runStart, runStart + treadDepth, stair.Width, 0.0)
                    Dim tread = segment.StartElevation - riser * riserHeight
                    required = Math.Max(required, MaximumSurfaceElevation(footprint, surface) - tread)
                Next
                resolvedRiserCount += 1
            End If
        Next

        Return Math.Max(0.0, required)
    End Function

    ''' <summary>
    ''' Takes the highest Z among the vertices that ClipPolygon produces for each triangle's overlap
    ''' with the footprint. It throws when no triangle overlaps at all.
    ''' </summary>
    Private Shared Function MaximumSurfaceElevation(
        footprint As List(Of BridgeConeDesignPoint),
        surface As List(Of List(Of BridgeConeDesignPoint))) As Double

        Dim plan = NormalizePolygon(footprint)
        Dim result As Double = Double.NegativeInfinity
        For row = 0 To surface.Count - 2
            For column = 0 To surface(row).Count - 2
                Dim a = surface(row)(column)
                Dim b = surface(row + 1)(column)
                Dim c = surface(row + 1)(column + 1)
                Dim d = surface(row)(column + 1)
                result = Math.Max(result, MaximumClippedTriangleElevation(plan, a, b, c))
                result = Math.Max(result, MaximumClippedTriangleElevation(plan, a, c, d))
            Next
        Next

        If Double.IsNegativeInfinity(result) Then
            Throw New InvalidOperationException("Поверхность укрепления не покрывает тело лестницы.")
        End If

        Return result
    End Function

    ''' <summary>
    ''' Returns negative infinity for no overlap, so the caller's Math.Max passes over that
    ''' triangle.
    ''' </summary>
    Private Shared Function MaximumClippedTriangleElevation(
        footprint As List(Of BridgeConeDesignPoint),
        a As BridgeConeDesignPoint,
        b As BridgeConeDesignPoint,
        c As BridgeConeDesignPoint) As Double

        Dim triangle = New List(Of BridgeConeDesignPoint) From {a, b, c}
        If SignedArea(triangle) < 0.0 Then
            triangle.Reverse()
        End If

        Dim clipped = footprint.ToList()
        For index = 0 To 2
            clipped = ClipPolygon(clipped, triangle(index), triangle((index + 1) Mod 3))
            If clipped.Count < 3 Then
                Return Double.NegativeInfinity
            End If
        Next

        Return clipped.Max(Function(point) point.Z)
    End Function

    ''' <summary>
    ''' Clips the footprint against each grid triangle, and AddClippedTriangle collects wedges while
    ''' adding the overlap area into coveredArea by reference. The union of the pieces must match
    ''' the plan area.
    ''' </summary>
    Public Shared Function CreateBodyWedges(
        footprint As List(Of BridgeConeDesignPoint),
        walkingElevation As Double,
        finishedSurfaceGrid As List(Of List(Of BridgeConeDesignPoint)),
        minimumThickness As Double) As List(Of BridgeConeStairBodyWedge)

        If footprint Is Nothing OrElse footprint.Count < 3 Then
            Throw New InvalidDataException("Контур тела лестницы не задан.")
        End If
        If Not IsFinite(walkingElevation) OrElse Not IsFinite(minimumThickness) OrElse minimumThickness <= 0.0 Then
            Throw New InvalidDataException("Отметка или толщина тела лестницы недопустима.")
        End If

        ValidateSurface(finishedSurfaceGrid)
        Dim plan = NormalizePolygon(footprint)
        Dim planArea = PolygonArea(plan)
        If planArea <= 1.0E-08 Then
            Throw New InvalidDataException("Контур тела лестницы имеет нулевую площадь.")
        End If

        Dim result As New List(Of BridgeConeStairBodyWedge)()
        Dim coveredArea As Double
        For row = 0 To finishedSurfaceGrid.Count - 2
            For column = 0 To finishedSurfaceGrid(row).Count - 2
                Dim a = finishedSurfaceGrid(row)(column)
                Dim b = finishedSurfaceGrid(row + 1)(column)
                Dim c = finishedSurfaceGrid(row + 1)(column + 1)
                Dim d = finishedSurfaceGrid(row)(column + 1)

                AddClippedTriangle(result, plan, walkingElevation, minimumThickness, a, b, c, coveredArea)
                AddClippedTriangle(result, plan, walkingElevation, minimumThickness, a, c, d, coveredArea)

                ' Checked after each cell, so the wedge count can exceed MaximumWedges by at most
                ' the two triangles of one cell before this throws.
                If result.Count > MaximumWedges Then
                    Throw New InvalidOperationException("Тело лестницы превышает допустимое число граней.")
                End If
            Next
        Next

        ' Relative tolerance with an absolute floor. A plan area of 12 allows a mismatch of
        ' 1.2e-6, and very small plans allow 1e-8.
        Dim coverageTolerance = Math.Max(1.0E-08, planArea * 1.0E-07)
        If Math.Abs(coveredArea - planArea) > coverageTolerance Then
            Throw New InvalidOperationException("Поверхность укрепления не покрывает полную ширину тела лестницы.")
        End If
        If result.Count = 0 Then
            Throw New InvalidOperationException("Не удалось разбить тело лестницы по поверхности укрепления.")
        End If

        Return result
    End Function

    ''' <summary>
    ''' Checks a stair definition and normalizes a null Name to an empty string, which changes the
    ''' passed object. Designed-profile stairs and non-monolithic stairs leave through their own
    ''' validators before the step and handrail checks.
    ''' </summary>
    Friend Shared Sub Validate(stair As BridgeConeStairDesignParameters)
        If stair Is Nothing Then
            Throw New ArgumentNullException(NameOf(stair))
        End If
        If String.IsNullOrWhiteSpace(stair.Id) Then
            Throw New InvalidDataException("Идентификатор лестницы не задан.")
        End If

        If stair.Name Is Nothing Then
            stair.Name = String.Empty
        End If
        If Not [Enum].IsDefined(GetType(BridgeConeStairPlacementMode), stair.PlacementMode) Then
            Throw New InvalidDataException("Способ размещения лестницы не задан.")
        End If
        If Not [Enum].IsDefined(GetType(BridgeConeStairVerticalMode), stair.VerticalMode) Then
            Throw New InvalidDataException("Высотный режим лестницы не задан.")
        End If
        If Not [Enum].IsDefined(GetType(BridgeConeStairHandrailSide), stair.HandrailSide) Then
            Throw New InvalidDataException("Сторона перил не задана.")
        End If
        If Not [Enum].IsDefined(GetType(BridgeConeStairConstructionType), stair.ConstructionType) Then
            Throw New InvalidDataException("Тип конструкции лестницы не задан.")
        End If
        RequireFinitePositive(stair.Width, "Ширина лестницы")

        If stair.DesignedProfile IsNot Nothing Then
            ValidateDesignedStair(stair)
            Return
        End If

        ' Every placement mode other than LegacyCrest is validated with free-plan anchor
        ' coordinates.
        If stair.PlacementMode = BridgeConeStairPlacementMode.LegacyCrest Then
            If Not [Enum].IsDefined(GetType(BridgeConeDesignSectionRole), stair.CrestSide) Then
                Throw New InvalidDataException("Сторона бровки лестницы не задана.")
            End If
            If Not [Enum].IsDefined(GetType(BridgeConeStairDirectionMode), stair.DirectionMode) Then
                Throw New InvalidDataException("Направление лестницы не задано.")
            End If
            RequireFiniteNonNegative(stair.OffsetAlongCrest, "Положение лестницы")
            RequireFinite(stair.PlanAzimuthDegrees, "Азимут лестницы")
        Else
            RequireFinite(stair.LocalAnchorX, "Координата X свободной лестницы")
            RequireFinite(stair.LocalAnchorY, "Координата Y свободной лестницы")
            RequireFinite(stair.PlanAzimuthDegrees, "Азимут свободной лестницы")
            ' A free plan run length is required only for monolithic stairs; other construction
            ' types are checked by the assembly validator below.
            If stair.ConstructionType = BridgeConeStairConstructionType.Monolithic Then
                RequireFinitePositive(stair.PlanRunLength, "Длина свободной лестницы в плане")
            End If
        End If

        If stair.ConstructionType <> BridgeConeStairConstructionType.Monolithic Then
            BridgeConeStairAssemblyGeometry.Validate(stair)
            Return
        End If
        If stair.PlacementMode = BridgeConeStairPlacementMode.FreePlan Then
            If stair.VerticalMode = BridgeConeStairVerticalMode.LegacyConeSurface Then
                Throw New InvalidDataException("Для свободной монолитной лестницы выберите явный профиль или поверхность земли.")
            End If
            If stair.VerticalMode = BridgeConeStairVerticalMode.ExplicitStraightProfile Then
                RequireFinite(stair.ProfileUpperElevation, "Верхняя отметка профиля лестницы")
                RequireFinite(stair.ProfileLowerElevation, "Нижняя отметка профиля лестницы")
                ' The upper elevation must exceed the lower one by more than 1e-8, so an explicit
                ' profile always descends.
                If stair.ProfileUpperElevation <= stair.ProfileLowerElevation + 1.0E-08 Then
                    Throw New InvalidDataException("Верхняя отметка явного профиля должна быть выше нижней отметки.")
                End If
            End If
        End If

        RequireFinitePositive(stair.SlabThickness, "Толщина тела лестницы")
        RequireFinitePositive(stair.MinimumRiserHeight, "Минимальная высота подступенка")
        RequireFinitePositive(stair.MaximumRiserHeight, "Максимальная высота подступенка")
        RequireFinitePositive(stair.MinimumTreadDepth, "Минимальная глубина проступи")
        RequireFinitePositive(stair.MaximumTreadDepth, "Максимальная глубина проступи")
        RequireFiniteNonNegative(stair.MinimumLandingLength, "Минимальная длина площадки")
        RequireFinitePositive(stair.HandrailHeight, "Высота перил")
        RequireFinitePositive(stair.PostSpacing, "Шаг стоек")
        RequireFinitePositive(stair.BarSize, "Размер сечения перил")
        If stair.HandrailHeight > MaximumNativeRailDimension OrElse stair.BarSize > MaximumNativeRailDimension Then
            Throw New InvalidDataException("Размеры перил превышают допустимый диапазон нативной геометрии.")
        End If
        ' Equal minimum and maximum values are allowed, which fixes that dimension.
        If stair.MinimumRiserHeight > stair.MaximumRiserHeight OrElse stair.MinimumTreadDepth > stair.MaximumTreadDepth Then
            Throw New InvalidDataException("Минимальные размеры ступеней превышают максимальные.")
        End If

        If stair.FlightOverrides Is Nothing Then
            Throw New InvalidDataException("Переопределения маршей отсутствуют.")
        End If
        Dim rows As New HashSet(Of Integer)()
        For Each rowOverride In stair.FlightOverrides
            ' HashSet.Add returns False for a flight index already seen, so duplicate overrides
            ' fail just like null entries, negative indices and non-positive riser counts.
            If rowOverride Is Nothing OrElse rowOverride.FlightIndex < 0 OrElse rowOverride.RiserCount <= 0 OrElse Not rows.Add(rowOverride.FlightIndex) Then
                Throw New InvalidDataException("Переопределения маршей повреждены или повторяются.")
            End If
        Next
    End Sub

End Class
