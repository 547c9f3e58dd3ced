' Builds the geometry of a monolithic or assembled stair, either placed on a bridge cone crest or
' set freely in plan. Build validates the parameters, then dispatches in this order: to
' BuildDesigned when a designed profile exists, to BuildFreePlan for free placement, and otherwise
' to the crest-anchored path. The crest-anchored path traces the surface along the stair
' direction, trims the trace to the range the full stair width covers, and splits it into landings
' and flights. Each landing and flight then gets body wedges, walking and bearing profiles, and
' rails. The free terrain path samples the ground along the axis and both edges, refining by
' midpoint bisection, and a single counter caps the number of sampled points.
Imports System.IO
Imports System.Globalization

Partial Public NotInheritable Class BridgeConeStairGeometry
    ''' <summary>
    ''' General tolerance for distance and elevation comparisons: the offset range, landing lengths,
    ''' landing-to-flight contact and the terminal drop.
    ''' </summary>
    Private Const Tolerance As Double = 0.00000001
    Private Const MaximumWedges As Integer = 20000
    Private Const MaximumFreeRailPosts As Long = 20000L
    Private Shared ReadOnly MaximumNativeRailDimension As Double = 8.5070586659632215E+37
    Private Shared ReadOnly ClearanceFactory As New NetTopologySuite.Geometries.GeometryFactory()
    ''' <summary>
    ''' Role names compared without regard to case, so "Step" and "STEP" both match "step".
    ''' </summary>
    Private Shared ReadOnly ClearanceStructuralRoles As New System.Collections.Generic.HashSet(Of String)(New String() {"step", "stringer", "step-support", "platform", "platform-frame", "bearing"}, StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' AddRefinedTerrainProfile also uses this value as the smallest station interval it will still
    ''' bisect.
    ''' </summary>
    Private Const ClearanceCoordinateTolerance As Double = 0.000000001
    ''' <summary>
    ''' AddRefinedTerrainProfile also uses this value as the largest elevation deviation from linear
    ''' interpolation that it accepts without splitting.
    ''' </summary>
    Private Const ClearanceBaseAreaTolerance As Double = 0.0000000001
    Private Const ClearancePlaneTolerance As Double = 0.00000001
    Private Const MaximumClearanceFaceVertices As Integer = 100000
    Private Const MaximumClearanceInputTriangles As Integer = 500000
    Private Const MaximumClearanceSurfaceTriangles As Integer = 500000
    Private Const MaximumClearanceOutputTriangles As Integer = 500000
    Private Const MaximumClearanceCandidatePairs As Integer = 2000000

    ''' <summary>
    ''' The private constructor prevents instantiation, so the class is used only through its shared
    ''' members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns the stair geometry for the chosen mode; coneGeometry is required only by the
    ''' crest-anchored path, and terrain only by the free terrain path. Geometric infeasibility
    ''' raises InvalidDataException, and a failed surface lookup at the end raises
    ''' InvalidOperationException.
    ''' </summary>
    Public Shared Function Build(stair As BridgeConeStairDesignParameters,
                                 coneGeometry As BridgeConeDesignGeometryResult,
                                 Optional terrain As BridgeConeTerrainSampler = Nothing) As BridgeConeStairGeometryResult
        ' Validation runs before the dispatch, so the designed and free-plan modes also go through
        ' it.
        Validate(stair)
        If stair.DesignedProfile IsNot Nothing Then
            Return BuildDesigned(stair, coneGeometry, terrain)
        End If
        If stair.PlacementMode = BridgeConeStairPlacementMode.FreePlan Then
            Return BuildFreePlan(stair, terrain)
        End If
        ' Only this path reads the cone geometry, so a null coneGeometry is accepted in the two
        ' modes above.
        If coneGeometry Is Nothing OrElse coneGeometry.EffectiveCrestBoundary Is Nothing Then
            Throw New ArgumentNullException(NameOf(coneGeometry))
        End If
        Dim basePath = BridgeConeCrestPathGeometry.CrestPath(coneGeometry, stair.CrestSide)
        Dim totalLength = BridgeConeCrestPathGeometry.Length(basePath)
        ' The offset must lie within [0, totalLength] up to Tolerance; for example, with a length
        ' of 12.0 an offset of 12.000000005 passes and is clamped to 12.0 on the next line.
        If stair.OffsetAlongCrest < -Tolerance OrElse stair.OffsetAlongCrest > totalLength + Tolerance Then
            Throw New InvalidDataException("Положение лестницы выходит за выбранную сторону бровки.")
        End If
        Dim startDistance = Math.Max(0.0, Math.Min(totalLength, stair.OffsetAlongCrest))
        Dim anchor = BridgeConeCrestPathGeometry.PointAtDistance(basePath, startDistance)
        Dim directionX As Double
        Dim directionY As Double
        ' The azimuth is in degrees, counterclockwise from +X: 90 gives (0, 1). Otherwise the
        ' direction is outward from the crest path at the anchor, and the flag selects the front
        ' side.
        If stair.DirectionMode = BridgeConeStairDirectionMode.PlanAzimuth Then
            Dim radians = stair.PlanAzimuthDegrees * Math.PI / 180.0R
            directionX = Math.Cos(radians)
            directionY = Math.Sin(radians)
        Else
            Dim direction = BridgeConeCrestPathGeometry.OutwardDirection(basePath, startDistance, stair.CrestSide = BridgeConeDesignSectionRole.Front)
            directionX = direction(0)
            directionY = direction(1)
        End If
        ' Assembled construction is delegated before any surface grid is read.
        If stair.ConstructionType <> BridgeConeStairConstructionType.MonolithicOnGround Then
            Return BridgeConeStairAssemblyGeometry.Build(stair, anchor, directionX, directionY)
        End If
        ' The coverage grid prefers the finished surface and falls back to the design grid. The
        ' profile grid prefers the design grid and falls back to the coverage grid.
        Dim coverageGrid = coneGeometry.FinishedSurfaceGrid
        If coverageGrid Is Nothing OrElse coverageGrid.Count = 0 Then coverageGrid = coneGeometry.DesignGrid
        ValidateSurface(coverageGrid)
        Dim profileGrid = coneGeometry.DesignGrid
        Dim hasProjectProfile = profileGrid IsNot Nothing AndAlso profileGrid.Count > 0
        If Not hasProjectProfile Then profileGrid = coverageGrid
        If hasProjectProfile Then ValidateSurface(profileGrid)
        ' The coverage anchor is the crest point on the finished surface. The project profile
        ' starts from the crest-path anchor only when a design grid exists.
        Dim coverageAnchor = FindFinishedCrestAnchor(coverageGrid, anchor)
        Dim projectAnchor = If(hasProjectProfile, anchor, coverageAnchor)
        Dim profile = TraceProfile(profileGrid, projectAnchor, directionX, directionY)
        ' The distance of the last traced point is where the project profile ends along the ray.
        Dim projectBottomLength = profile(profile.Count - 1).Distance
        Dim finishedProfile = If(hasProjectProfile, TraceProfile(coverageGrid, coverageAnchor, directionX, directionY), profile)
        Dim finishedTopLength = finishedProfile(finishedProfile.Count - 1).Distance
        ' Landings may extend only to the shorter of the finished trace and the project trace.
        Dim landingTopLength = Math.Min(finishedTopLength, projectBottomLength)
        Dim availableStart As Double
        Dim availableEnd As Double
        ' availableStart and availableEnd are filled by this call. They become StartSetback, and
        ' their difference becomes BuiltLength.
        FullWidthAvailableRange(coverageGrid, coverageAnchor, directionX, directionY, stair.Width,
                                landingTopLength, availableStart, availableEnd)
        ' The profile is cut to the available range; the grid, anchor and direction are passed
        ' along so the cut ends can be placed on the surface.
        profile = SliceProfile(profile, availableStart, availableEnd, profileGrid, projectAnchor, directionX, directionY)
        Dim segments = PartitionProfile(profile)
        ' Twice the daylight tolerance, but never below 1e-8; for example, a DaylightTolerance of
        ' 0.005 gives 0.01.
        Dim minimumLandingLength = Math.Max(0.00000001, coneGeometry.DaylightTolerance * 2.0)
        ' Trailing landings this short are dropped, so a sliver of flat ground after the last
        ' flight does not fail the MinimumLandingLength check below.
        While segments.Count > 0 AndAlso segments(segments.Count - 1).IsLanding AndAlso segments(segments.Count - 1).Length <= minimumLandingLength
            segments.RemoveAt(segments.Count - 1)
        End While
        ' At least one descending segment must remain after trimming.
        If Not segments.Any(Function(item) Not item.IsLanding) Then
            Throw New InvalidDataException("На выбранном направлении отсутствует нисходящий участок для лестницы.")
        End If

        ' Output coordinates are measured from the finished crest anchor. CenterAvailableLength is
        ' the finished trace length, not the built length.
        Dim result = New BridgeConeStairGeometryResult() With {
            .StairId = stair.Id,
            .Name = stair.Name,
            .Anchor = coverageAnchor,
            .DirectionX = directionX,
            .DirectionY = directionY,
            .Width = stair.Width,
            .StartSetback = availableStart,
            .CenterAvailableLength = finishedTopLength,
            .BuiltLength = availableEnd - availableStart
        }
        ' One raise is added to every tread and landing top, so the whole walking surface shifts
        ' up uniformly.
        Dim walkingRaise = RequiredWalkingRaise(stair, segments, coverageGrid, coverageAnchor, directionX, directionY)
        result.WalkingProfileRaise = walkingRaise
        Dim landingIndex = 0
        Dim flightIndex = 0
        For Each segment In segments
            If segment.IsLanding Then
                ' Landing length comes from the surface trace, so a landing shorter than the
                ' requested minimum is rejected rather than stretched.
                If segment.Length + Tolerance < stair.MinimumLandingLength Then
                    Throw New InvalidDataException("Фактическая площадка короче заданной минимальной длины.")
                End If
                Dim landing = New BridgeConeStairLandingGeometry() With {
                    .Length = segment.Length,
                    .Width = stair.Width,
                    .StartDistance = segment.StartDistance,
                    .EndDistance = segment.EndDistance
                }
                ' A landing is flat at its start elevation, with the slab and the walking raise on
                ' top; the bearing points below sit one slab thickness under it.
                Dim topElevation = segment.StartElevation + stair.SlabThickness + walkingRaise
                Dim footprint = RectangleFootprint(coverageAnchor, directionX, directionY,
                                                   segment.StartDistance, segment.EndDistance,
                                                   stair.Width, topElevation)
                landing.BodyWedges.AddRange(CreateBodyWedges(footprint, topElevation, coverageGrid, stair.SlabThickness))
                result.Landings.Add(landing)
                result.BodyWedges.AddRange(landing.BodyWedges)
                result.WalkingProfile.Add(PointOnRay(coverageAnchor, directionX, directionY, segment.StartDistance, topElevation))
                result.WalkingProfile.Add(PointOnRay(coverageAnchor, directionX, directionY, segment.EndDistance, topElevation))
                result.BearingProfile.Add(PointOnRay(coverageAnchor, directionX, directionY, segment.StartDistance, topElevation - stair.SlabThickness))
                result.BearingProfile.Add(PointOnRay(coverageAnchor, directionX, directionY, segment.EndDistance, topElevation - stair.SlabThickness))
                AddLandingRails(result, landing, landingIndex, topElevation, stair, coverageAnchor, directionX, directionY)
                landingIndex += 1
            Else
                ' Risers split the drop and the run equally; for example, a 1.5 m drop over a 3.0
                ' m run with 10 risers gives a rise of 0.15 and a tread of 0.30.
                Dim flightDrop = segment.Length
                Dim flightDifference = segment.StartElevation - segment.EndElevation
                Dim flightRiserCount = ResolveRiserCount(stair, flightIndex, flightDifference, flightDrop)
                Dim rise = flightDifference / flightRiserCount
                Dim treadDepth = flightDrop / flightRiserCount
                ' The handrail must clear one rise plus half the bar size; with a rise of 0.15 and
                ' a bar of 0.04, the height must exceed 0.17.
                If stair.HandrailSide <> BridgeConeStairHandrailSide.None AndAlso
                   stair.HandrailHeight <= rise + stair.BarSize * 0.5 Then
                    Throw New InvalidDataException("Высота перил должна превышать высоту подступенка с учётом размера сечения.")
                End If
                Dim flight = New BridgeConeStairFlightGeometry() With {
                    .FlightIndex = flightIndex,
                    .RiserCount = flightRiserCount,
                    .InternalRiserCount = Math.Max(0, flightRiserCount - 1),
                    .Rise = rise,
                    .TreadDepth = treadDepth,
                    .StartDistance = segment.StartDistance,
                    .EndDistance = segment.EndDistance
                }
                ' Tread i spans [start + i·tread, start + (i+1)·tread] at the segment start
                ' elevation minus i rises. The last tread therefore sits one rise above the
                ' segment end elevation.
                For riserIndex = 0 To flightRiserCount - 1
                    Dim start = segment.StartDistance + riserIndex * treadDepth
                    Dim finish = start + treadDepth
                    Dim currentElevation = segment.StartElevation - riserIndex * rise
                    Dim topElevation = currentElevation + stair.SlabThickness + walkingRaise
                    Dim footprint = RectangleFootprint(coverageAnchor, directionX, directionY,
                                                       start, finish, stair.Width, topElevation)
                    flight.BodyWedges.AddRange(CreateBodyWedges(footprint, topElevation, coverageGrid, stair.SlabThickness))
                    flight.WalkingProfile.Add(PointOnRay(coverageAnchor, directionX, directionY, start, topElevation))
                    flight.WalkingProfile.Add(PointOnRay(coverageAnchor, directionX, directionY, finish, topElevation))
                    flight.BearingProfile.Add(PointOnRay(coverageAnchor, directionX, directionY, start, topElevation - stair.SlabThickness))
                    flight.BearingProfile.Add(PointOnRay(coverageAnchor, directionX, directionY, finish, topElevation - stair.SlabThickness))
                Next
                result.Flights.Add(flight)
                result.BodyWedges.AddRange(flight.BodyWedges)
                result.WalkingProfile.AddRange(flight.WalkingProfile)
                result.BearingProfile.AddRange(flight.BearingProfile)
                AddFlightRails(result, flight, stair, coverageAnchor, directionX, directionY)
                flightIndex += 1
            End If
        Next
        ' Concrete volume sums every wedge from both landings and flights.
        result.ConcreteVolume = result.BodyWedges.Sum(Function(item) item.Volume)
        ' Contact counts as a transition, because a landing starting exactly where a flight ends
        ' satisfies both bounds. The count is 1 however many landings touch the flight.
        For Each flight In result.Flights
            If result.Landings.Any(Function(landing) landing.StartDistance <= flight.EndDistance + Tolerance AndAlso
                                                     landing.EndDistance >= flight.StartDistance - Tolerance) Then
                flight.LandingTransitionCount = 1
            End If
        Next

        ' The finished surface is sampled at the built end on the ray from the coverage anchor.
        Dim finalElevation As Double
        If Not TrySurfaceElevation(coverageGrid, coverageAnchor.X + directionX * availableEnd,
                                   coverageAnchor.Y + directionY * availableEnd,
                                   finalElevation) Then
            Throw New InvalidOperationException("Не удалось определить отметку готовой поверхности в конце лестницы.")
        End If
        ' The last walking point includes the slab and the raise. For example, a tread top of
        ' 101.35 over a surface of 101.20 leaves a drop of 0.15, which requires an end connection;
        ' a negative value beyond Tolerance is an error.
        Dim terminalWave = result.WalkingProfile(result.WalkingProfile.Count - 1).Z - finalElevation
        If terminalWave < -Tolerance Then
            Throw New InvalidOperationException("Конец лестницы оказался ниже готовой поверхности.")
        End If
        result.TerminalDrop = Math.Max(0.0, terminalWave)
        result.RequiresEndConnection = result.TerminalDrop > Tolerance
        If result.RequiresEndConnection Then
            ' The extra sentence is added only when the built end stops more than the minimum
            ' landing length short of the finished trace.
            result.Warning = "Внешний конец лестницы требует отдельного сопряжения; остаточный перепад " &
                             result.TerminalDrop.ToString("0.###", CultureInfo.InvariantCulture) & " м." &
                             If(availableEnd < finishedTopLength - minimumLandingLength, " Длина ограничена полным покрытием по ширине лестницы.", String.Empty)
        End If
        Return result
    End Function

    ''' <summary>
    ''' Free placement always takes its direction from the azimuth, and the anchor's elevation is
    ''' set to 0.
    ''' </summary>
    Private Shared Function BuildFreePlan(stair As BridgeConeStairDesignParameters,
                                          terrain As BridgeConeTerrainSampler) As BridgeConeStairGeometryResult
        Dim radians = stair.PlanAzimuthDegrees * Math.PI / 180.0R
        Dim directionX = Math.Cos(radians)
        Dim directionY = Math.Sin(radians)
        Dim anchor = New BridgeConeDesignPoint(stair.LocalAnchorX, stair.LocalAnchorY, 0.0)

        ' Assembled construction is delegated before the vertical mode is considered.
        If stair.ConstructionType <> BridgeConeStairConstructionType.MonolithicOnGround Then
            Return BridgeConeStairAssemblyGeometry.Build(stair, anchor, directionX, directionY)
        End If
        If stair.VerticalMode = BridgeConeStairVerticalMode.StrictTerrainSurface Then
            Return BuildFreeTerrainMonolithic(stair, anchor, directionX, directionY, terrain)
        End If

        Return BuildFreeExplicitMonolithic(stair, anchor, directionX, directionY)
    End Function

    ''' <summary>
    ''' Builds one flight with no landings between the explicit upper and lower elevations. The
    ''' wedges are cut against a flat ground at the anchor's elevation, which BuildFreePlan sets to
    ''' 0.
    ''' </summary>
    Private Shared Function BuildFreeExplicitMonolithic(stair As BridgeConeStairDesignParameters,
                                                        anchor As BridgeConeDesignPoint,
                                                        directionX As Double,
                                                        directionY As Double) As BridgeConeStairGeometryResult
        Dim samplerStair = stair
        Dim samplerAnchor = anchor
        Dim sampleDirectionX = directionX
        Dim sampleDirectionY = directionY
        Dim anchorSampler = New BridgeConeTerrainSampler(
            Function(x, y, ByRef elevation)
                elevation = samplerAnchor.Z
                Return True
            End Function)
        Dim totalDrop = Math.Abs(samplerStair.ProfileUpperElevation - samplerStair.ProfileLowerElevation)
        Dim riserCount = ResolveRiserCount(stair, 0, totalDrop, stair.PlanRunLength)
        ' A Long assigned Nothing starts at 0; the budget helpers accumulate into it by reference
        ' before any geometry is created.
        Dim wedgeBudget As Long = Nothing
        ' Each riser reserves two wedges in the budget.
        AddFreeWedgeBudget(wedgeBudget, 2L * riserCount)
        Dim railPostBudget As Long = Nothing
        AddFreeRailPostBudget(railPostBudget, stair, stair.PlanRunLength)
        Dim rise = (stair.ProfileLowerElevation - stair.ProfileUpperElevation) / riserCount
        Dim treadDepth = stair.PlanRunLength / riserCount
        ' The handrail check uses the unsigned rise, matching the positive Rise stored on the
        ' flight.
        If stair.HandrailSide <> BridgeConeStairHandrailSide.None AndAlso
           stair.HandrailHeight <= totalDrop / riserCount + stair.BarSize * 0.5 Then
            Throw New InvalidDataException("Высота перил должна превышать высоту подступенка с учётом размера сечения.")
        End If

        Dim result = CreateFreeResult(stair, anchor, directionX, directionY)
        Dim flight = New BridgeConeStairFlightGeometry() With {
            .FlightIndex = 0,
            .RiserCount = riserCount,
            .InternalRiserCount = Math.Max(0, riserCount - 1),
            .Rise = totalDrop / riserCount,
            .TreadDepth = treadDepth,
            .StartDistance = 0.0,
            .EndDistance = stair.PlanRunLength
        }
        For riserIndex = 0 To riserCount - 1
            Dim start = riserIndex * treadDepth
            Dim finish = start + treadDepth
            ' For example, with upper 10, lower 8.5 and 10 risers, the rise is -0.15. Riser 0 then
            ' spans 10 to 9.85, and its top is the higher value, 10, plus the slab. If lower
            ' exceeds upper, the higher value is the next elevation instead.
            Dim currentElevation = samplerStair.ProfileUpperElevation + rise * riserIndex
            Dim nextElevation = currentElevation + rise
            Dim topElevation = Math.Max(currentElevation, nextElevation) + stair.SlabThickness
            Dim footprint = RectangleFootprint(anchor, directionX, directionY, start, finish, stair.Width,
                                               topElevation)
            flight.BodyWedges.AddRange(CreateSampledBodyWedges(footprint, topElevation, anchorSampler,
                                                               stair.SlabThickness))
            flight.WalkingProfile.Add(PointOnRay(anchor, directionX, directionY, start, topElevation))
            flight.WalkingProfile.Add(PointOnRay(anchor, directionX, directionY, finish, topElevation))
            flight.BearingProfile.Add(PointOnRay(anchor, directionX, directionY, start, topElevation - stair.SlabThickness))
            flight.BearingProfile.Add(PointOnRay(anchor, directionX, directionY, finish, topElevation - stair.SlabThickness))
        Next
        result.Flights.Add(flight)
        result.BodyWedges.AddRange(flight.BodyWedges)
        result.WalkingProfile.AddRange(flight.WalkingProfile)
        result.BearingProfile.AddRange(flight.BearingProfile)
        AddFlightRails(result, flight, stair, anchor, directionX, directionY)
        ' The explicit lower elevation serves as the surface elevation at the stair end.
        CompleteFreeResult(result, stair.ProfileLowerElevation)
        Return result
    End Function

    ''' <summary>
    ''' Follows the sampled ground: the axis profile is split into landings and flights, and the
    ''' wedges are cut against the terrain sampler.
    ''' </summary>
    Private Shared Function BuildFreeTerrainMonolithic(stair As BridgeConeStairDesignParameters,
                                                       anchor As BridgeConeDesignPoint,
                                                       directionX As Double,
                                                       directionY As Double,
                                                       terrain As BridgeConeTerrainSampler) As BridgeConeStairGeometryResult
        If terrain Is Nothing Then Throw New InvalidDataException("Для свободной лестницы в строгом режиме не выбрана поверхность земли.")
        ' One base segment per maximum tread depth. At most 166665 segments give 166666 nodes of
        ' three samples each, which is 499998 points and stays under the 500000 cap that
        ' refinement samples also count toward.
        Dim requiredSegmentsValue = Math.Ceiling(stair.PlanRunLength / stair.MaximumTreadDepth)
        If Not IsFinite(requiredSegmentsValue) OrElse requiredSegmentsValue > 166665.0R Then
            Throw New InvalidDataException("Продольный профиль свободной лестницы превышает 500 000 расчётных точек.")
        End If
        ' A zero run gives Ceiling of 0, so at least one segment is forced.
        Dim segmentCount = Math.Max(1, CInt(requiredSegmentsValue))
        Dim nodes = New List(Of ProfileNode)()
        Dim calculationPointCount = 0
        Dim sampledNode = SampleTerrainProfileNode(stair, anchor, directionX, directionY, terrain, 0.0, calculationPointCount)
        nodes.Add(sampledNode)
        ' Each base station is sampled and the interval from the previous node is refined. The
        ' refinement appends intermediate nodes and then nextNode, so the list ends at the current
        ' station before the next pass.
        For nodeIndex = 0 To segmentCount - 1
            Dim distance = stair.PlanRunLength * (nodeIndex + 1) / segmentCount
            Dim nextNode = SampleTerrainProfileNode(stair, anchor, directionX, directionY, terrain, distance,
                                                    calculationPointCount)
            AddRefinedTerrainProfile(nodes, nodes(nodes.Count - 1), nextNode, stair, anchor, directionX,
                                     directionY, terrain, calculationPointCount)
        Next

        Dim surfaceLowerElevation = nodes.Min(Function(item) item.Elevation)
        Dim surfaceUpperElevation = nodes.Max(Function(item) item.Elevation)
        ' The end elevation is taken before any flattening, so CompleteFreeResult still receives
        ' the sampled ground at the end.
        Dim surfaceEndElevation = nodes(nodes.Count - 1).Elevation
        ' If the total relief is below one minimum riser (for example 0.08 against 0.12), the
        ' profile becomes one level at the highest sampled elevation.
        If surfaceUpperElevation - surfaceLowerElevation < stair.MinimumRiserHeight - Tolerance Then
            nodes = New List(Of ProfileNode) From {
                New ProfileNode(0.0, surfaceUpperElevation),
                New ProfileNode(stair.PlanRunLength, surfaceUpperElevation)}
        End If
        Dim segments = PartitionSampledProfile(nodes)
        ' A missing flight is an error only when the relief could have held a riser; the flattened
        ' case may contain landings only.
        If Not segments.Any(Function(item) Not item.IsLanding) AndAlso
           surfaceUpperElevation - surfaceLowerElevation >= stair.MinimumRiserHeight - Tolerance Then
            Throw New InvalidDataException("В расчётных точках отсутствует нисходящий участок для лестницы.")
        End If
        ' The first pass resolves riser counts and accumulates both budgets before any geometry is
        ' created. The second pass reads riserCounts by the same index, and each landing reserves
        ' two wedges.
        Dim riserCounts = New List(Of Integer)(segments.Count)
        Dim wedgeBudget As Long = Nothing
        Dim railPostBudget As Long = Nothing
        Dim flightIndex = 0
        For Each segment In segments
            If segment.IsLanding Then
                riserCounts.Add(0)
                AddFreeWedgeBudget(wedgeBudget, 2L)
            Else
                Dim riserCount = ResolveRiserCount(stair, flightIndex,
                                                   segment.StartElevation - segment.EndElevation,
                                                   segment.Length)
                riserCounts.Add(riserCount)
                AddFreeWedgeBudget(wedgeBudget, 2L * riserCount)
                flightIndex += 1
            End If
            AddFreeRailPostBudget(railPostBudget, stair, segment.Length)
        Next
        Dim result = CreateFreeResult(stair, anchor, directionX, directionY)
        ' The raise is derived from the terrain sampler across all segments and then added to
        ' every top elevation below.
        Dim walkingRaise = RequiredSampledWalkingRaise(stair, segments, anchor, directionX, directionY,
                                                       terrain)
        result.WalkingProfileRaise = walkingRaise
        Dim landingIndex = 0
        flightIndex = 0
        For index = 0 To segments.Count - 1
            Dim segment = segments(index)
            If segment.IsLanding Then
                If segment.Length + Tolerance < stair.MinimumLandingLength Then
                    Throw New InvalidDataException("Фактическая площадка короче заданной минимальной длины.")
                End If
                ' The landing top is flat at its start elevation plus slab and raise, and is
                ' stored on the landing, unlike in the crest path.
                Dim topElevation = segment.StartElevation + stair.SlabThickness + walkingRaise
                Dim landing = New BridgeConeStairLandingGeometry() With {
                    .StartDistance = segment.StartDistance,
                    .EndDistance = segment.EndDistance,
                    .Length = segment.Length,
                    .Width = stair.Width,
                    .TopElevation = topElevation
                }
                Dim footprint = RectangleFootprint(anchor, directionX, directionY,
                                                   segment.StartDistance, segment.EndDistance,
                                                   stair.Width, topElevation)
                landing.BodyWedges.AddRange(CreateSampledBodyWedges(footprint, topElevation, terrain,
                                                                    stair.SlabThickness))
                result.Landings.Add(landing)
                result.BodyWedges.AddRange(landing.BodyWedges)
                result.WalkingProfile.Add(PointOnRay(anchor, directionX, directionY,
                                                     segment.StartDistance, topElevation))
                result.WalkingProfile.Add(PointOnRay(anchor, directionX, directionY,
                                                     segment.EndDistance, topElevation))
                result.BearingProfile.Add(PointOnRay(anchor, directionX, directionY,
                                                     segment.StartDistance, topElevation - stair.SlabThickness))
                result.BearingProfile.Add(PointOnRay(anchor, directionX, directionY,
                                                     segment.EndDistance, topElevation - stair.SlabThickness))
                AddLandingRails(result, landing, landingIndex, topElevation, stair, anchor, directionX,
                                directionY)
                landingIndex += 1
            Else
                Dim surfaceDrop = segment.StartElevation - segment.EndElevation
                Dim riserCount = riserCounts(index)
                Dim rise = surfaceDrop / riserCount
                Dim treadDepth = segment.Length / riserCount
                If stair.HandrailSide <> BridgeConeStairHandrailSide.None AndAlso
                   stair.HandrailHeight <= rise + stair.BarSize * 0.5 Then
                    Throw New InvalidDataException("Высота перил должна превышать высоту подступенка с учётом размера сечения.")
                End If
                Dim flight = New BridgeConeStairFlightGeometry() With {
                    .FlightIndex = flightIndex,
                    .RiserCount = riserCount,
                    .InternalRiserCount = Math.Max(0, riserCount - 1),
                    .Rise = rise,
                    .TreadDepth = treadDepth,
                    .StartDistance = segment.StartDistance,
                    .EndDistance = segment.EndDistance
                }
                ' Same tread layout as in Build: the last tread lands one rise above the segment
                ' end.
                For riserIndex = 0 To riserCount - 1
                    Dim start = segment.StartDistance + riserIndex * treadDepth
                    Dim finish = start + treadDepth
                    Dim currentElevation = segment.StartElevation - riserIndex * rise
                    Dim topElevation = currentElevation + stair.SlabThickness + walkingRaise
                    Dim footprint = RectangleFootprint(anchor, directionX, directionY, start, finish,
                                                       stair.Width, topElevation)
                    flight.BodyWedges.AddRange(CreateSampledBodyWedges(footprint, topElevation, terrain,
                                                                      stair.SlabThickness))
                    flight.WalkingProfile.Add(PointOnRay(anchor, directionX, directionY, start, topElevation))
                    flight.WalkingProfile.Add(PointOnRay(anchor, directionX, directionY, finish, topElevation))
                    flight.BearingProfile.Add(PointOnRay(anchor, directionX, directionY, start,
                                                         topElevation - stair.SlabThickness))
                    flight.BearingProfile.Add(PointOnRay(anchor, directionX, directionY, finish,
                                                         topElevation - stair.SlabThickness))
                Next
                result.Flights.Add(flight)
                result.BodyWedges.AddRange(flight.BodyWedges)
                result.WalkingProfile.AddRange(flight.WalkingProfile)
                result.BearingProfile.AddRange(flight.BearingProfile)
                AddFlightRails(result, flight, stair, anchor, directionX, directionY)
                flightIndex += 1
            End If
        Next
        ' Touching counts as a transition, as in Build.
        For Each flight In result.Flights
            If result.Landings.Any(Function(landing) landing.StartDistance <= flight.EndDistance + Tolerance AndAlso
                               landing.EndDistance >= flight.StartDistance - Tolerance) Then
                flight.LandingTransitionCount = 1
            End If
        Next
        ' The note records that the surface was checked only at sampled nodes, with the base
        ' spacing shown in invariant format.
        result.Note = "Строгая поверхность проверена только в расчётных узлах продольного профиля и кромок; шаг не более " &
                      stair.MaximumTreadDepth.ToString("0.###", CultureInfo.InvariantCulture) & " м."
        CompleteFreeResult(result, surfaceEndElevation)
        Return result
    End Function

    ''' <summary>
    ''' Samples the left edge, axis and right edge at a station, offset along the left normal
    ''' (-directionY, directionX). For anchor (0,0), direction (1,0), width 2 and station 5, the
    ''' points are (5,-1), (5,0) and (5,1). All three must be defined and finite, but only the axis
    ''' elevation is kept.
    ''' </summary>
    Private Shared Function SampleTerrainProfileNode(stair As BridgeConeStairDesignParameters,
                                                     anchor As BridgeConeDesignPoint,
                                                     directionX As Double,
                                                     directionY As Double,
                                                     terrain As BridgeConeTerrainSampler,
                                                     station As Double,
                                                     ByRef calculationPointCount As Integer) As ProfileNode
        Dim axisElevation As Double
        For Each offset In {-stair.Width * 0.5, 0.0, stair.Width * 0.5}
            ' The counter is passed by reference through every node and refinement call of one
            ' build, so the 500000 cap covers the whole profile.
            calculationPointCount += 1
            If calculationPointCount > 500000 Then
                Throw New InvalidDataException("Продольный профиль свободной лестницы превышает 500 000 расчётных точек.")
            End If
            Dim x = anchor.X + directionX * station - directionY * offset
            Dim y = anchor.Y + directionY * station + directionX * offset
            Dim elevation As Double
            If Not terrain.Invoke(x, y, elevation) OrElse Not IsFinite(elevation) Then
                Throw New InvalidDataException("Не определена отметка поверхности в расчётной точке свободной лестницы.")
            End If
            ' The middle offset, 0, is the axis sample kept in the node.
            If Math.Abs(offset) <= Tolerance Then axisElevation = elevation
        Next
        Return New ProfileNode(station, axisElevation)
    End Function

    ''' <summary>
    ''' Bisects an interval until the axis elevation is linear within ClearanceBaseAreaTolerance, or
    ''' until the interval falls to ClearanceCoordinateTolerance. Only the end node is appended,
    ''' since first is already in the list. For example, with (0, 10) to (2, 9) the midpoint should
    ''' read 9.5; a reading of 9.3 splits the interval into [0, 1] and [1, 2].
    ''' </summary>
    Private Shared Sub AddRefinedTerrainProfile(target As List(Of ProfileNode),
                                                first As ProfileNode,
                                                last As ProfileNode,
                                                stair As BridgeConeStairDesignParameters,
                                                anchor As BridgeConeDesignPoint,
                                                directionX As Double,
                                                directionY As Double,
                                                terrain As BridgeConeTerrainSampler,
                                                ByRef calculationPointCount As Integer)
        If last.Distance - first.Distance <= ClearanceCoordinateTolerance Then
            target.Add(last)
        Else
            Dim middle = SampleTerrainProfileNode(stair, anchor, directionX, directionY, terrain,
                                                  (first.Distance + last.Distance) * 0.5, calculationPointCount)
            Dim interpolatedElevation = (first.Elevation + last.Elevation) * 0.5
            If Math.Abs(middle.Elevation - interpolatedElevation) <= ClearanceBaseAreaTolerance Then
                target.Add(last)
            Else
                ' The left half is refined before the right, so the nodes stay in increasing
                ' station order.
                AddRefinedTerrainProfile(target, first, middle, stair, anchor, directionX,
                                         directionY, terrain, calculationPointCount)
                AddRefinedTerrainProfile(target, middle, last, stair, anchor, directionX,
                                         directionY, terrain, calculationPointCount)
            End If
        End If
    End Sub
End Class
