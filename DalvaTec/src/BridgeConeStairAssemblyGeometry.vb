' Builds a 3D solid model of a prefabricated steel or precast concrete stair from design
' parameters, anchored at a point and laid out along a plan direction. Build and BuildDesigned
' both go through BuildCore, which first validates everything, including a count budget. It then
' lays out steps, stringers, landings, supports, bearing beams and rails in a local
' station/lateral/elevation frame and converts each point to world coordinates with Point. Every
' solid goes through CreateSolid and every component through AddComponent, which updates volume,
' mass and the running solid count on the shared result. With a compiled profile, landing widths,
' marks, thicknesses and the walking and bearing profiles come from compiled segments, taken in
' the same order as the assembly's flights and platforms. AppendDesignedSupports runs later on an
' already built result.
Imports System.Globalization
Imports System.IO

Public NotInheritable Class BridgeConeStairAssemblyGeometry

    ''' <summary>
    ''' Geometric tolerance used in nearly every comparison of stations, elevations and lengths, so
    ''' values that differ by rounding noise count as equal.
    ''' </summary>
    Private Const Tolerance As Double = 0.00000001
    ''' <summary>
    ''' Upper limit on both the number of components and the number of solids in one result;
    ''' ValidateBudget checks it in advance and AddComponent checks it again while building.
    ''' </summary>
    Private Const MaximumComponents As Integer = 20000
    ''' <summary>
    ''' Density multiplied by volume for every component whose material is "Concrete"; steel
    ''' components use the assembly's SteelDensity instead.
    ''' </summary>
    Private Const ConcreteDensity As Double = 2400.0

    ''' <summary>
    ''' Private constructor: the class only exposes shared members and is never instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Builds the stair from its own assembly parameters only. No compiled profile is used, so
    ''' landings take the stair width, marks stay empty and the walking and bearing profiles come
    ''' from the flights themselves.
    ''' </summary>
    Public Shared Function Build(
        stair As BridgeConeStairDesignParameters,
        anchor As BridgeConeDesignPoint?,
        directionX As Double,
        directionY As Double) As BridgeConeStairGeometryResult

        Return BuildCore(stair, anchor, directionX, directionY, Nothing)
    End Function

    ''' <summary>
    ''' Builds the stair with a compiled profile that supplies tread thickness per flight, landing
    ''' widths, marks, material pieces and the final walking and bearing profiles. The compiled
    ''' segments must match the assembly's flights and platforms in count and order; otherwise
    ''' DesignedFlightSegment or DesignedLandingSegment throws.
    ''' </summary>
    Friend Shared Function BuildDesigned(
        stair As BridgeConeStairDesignParameters,
        anchor As BridgeConeDesignPoint?,
        directionX As Double,
        directionY As Double,
        compiled As BridgeConeStairCompiledProfile) As BridgeConeStairGeometryResult

        If compiled Is Nothing Then Throw New ArgumentNullException(NameOf(compiled))
        Return BuildCore(stair, anchor, directionX, directionY, compiled)
    End Function

    ''' <summary>
    ''' Shared build path. Validation runs before any geometry is made, so a failing input never
    ''' yields a partly filled result. Flights are processed top down, each starting at the
    ''' elevation where the previous one ended. Landings, supports, beams and rails follow, then the
    ''' designed profile, if present, replaces the walking and bearing profiles.
    ''' </summary>
    Private Shared Function BuildCore(
        stair As BridgeConeStairDesignParameters,
        anchor As BridgeConeDesignPoint?,
        directionX As Double,
        directionY As Double,
        compiled As BridgeConeStairCompiledProfile) As BridgeConeStairGeometryResult

        ' Runs before the anchor check, so a null stair is reported ahead of a missing anchor.
        ValidateCore(stair, compiled)
        If Not anchor.HasValue Then Throw New ArgumentNullException(NameOf(anchor))

        Dim anchorValue = anchor.Value
        ' Rejects NaN and infinite coordinates, which would otherwise spread silently into every
        ' vertex through Point.
        RequireFinite(anchorValue.X, "Координата X точки привязки")
        RequireFinite(anchorValue.Y, "Координата Y точки привязки")
        RequireFinite(anchorValue.Z, "Отметка точки привязки")
        RequireFinite(directionX, "DirectionX")
        RequireFinite(directionY, "DirectionY")
        ' The largest absolute component is used as a first scale, so squaring in the length
        ' calculation cannot overflow or underflow. For example, (3, 4) becomes (0.75, 1), whose
        ' length 1.25 then gives the unit vector (0.6, 0.8).
        Dim directionNorm = Math.Max(Math.Abs(directionX), Math.Abs(directionY))
        If directionNorm <= Tolerance Then
            Throw New InvalidDataException("Направление сборной лестницы имеет нулевую длину.")
        End If
        ' Inputs with a component larger than the square root of Double.MaxValue are rejected
        ' outright, even though the prescaling would handle them.
        If directionNorm > Math.Sqrt(Double.MaxValue) Then
            Throw New InvalidDataException("Направление сборной лестницы выходит за допустимый диапазон.")
        End If
        directionX /= directionNorm
        directionY /= directionNorm
        ' After prescaling, the largest component is exactly 1, so this length lies between 1 and
        ' the square root of 2; the check guards against NaN reaching this point.
        Dim directionLength = Math.Sqrt(directionX * directionX + directionY * directionY)
        If Not IsFinite(directionLength) OrElse directionLength <= Tolerance Then
            Throw New InvalidDataException("Направление сборной лестницы выходит за допустимый диапазон.")
        End If
        ' From here on the direction has unit length. Point and ProjectedStation both depend on
        ' this: stations measured along the direction are then true distances, and the lateral
        ' axis is perpendicular with the same scale.
        directionX /= directionLength
        directionY /= directionLength

        Dim assembly = stair.Assembly
        ' Copies stair-level values into the result header. An end connection is required whenever
        ' the terminal drop is above the tolerance.
        Dim result As New BridgeConeStairGeometryResult With {
            .StairId = stair.Id,
            .Name = stair.Name,
            .Anchor = anchorValue,
            .DirectionX = directionX,
            .DirectionY = directionY,
            .Width = stair.Width,
            .StartSetback = assembly.StartOffset,
            .ConstructionType = stair.ConstructionType,
            .TerminalDrop = assembly.TerminalDrop,
            .RequiresEndConnection = assembly.TerminalDrop > Tolerance,
            .Note = If(assembly.Note, String.Empty)}
        ' The warning shows the drop with at most three decimals in invariant culture, so the
        ' decimal separator does not depend on the machine's locale.
        If result.RequiresEndConnection Then
            result.Warning =
                "Внешний конец лестницы требует отдельного сопряжения; остаточный перепад " &
                assembly.TerminalDrop.ToString("0.###", CultureInfo.InvariantCulture) & " м."
        End If

        ' Running elevation of the walking surface at the top of the current flight. It starts at
        ' the assembly's top elevation and falls by StepCount × RiserHeight per flight.
        Dim currentElevation = assembly.TopElevation
        For flightIndex = 0 To assembly.Flights.Count - 1
            Dim flight = assembly.Flights(flightIndex)
            Dim designedSegment = DesignedFlightSegment(compiled, flightIndex)
            ' A designed segment's thickness overrides the assembly thickness. Without one,
            ' grating treads use the bar height and solid treads use StepThickness.
            Dim treadThickness = If(designedSegment Is Nothing, EffectiveTreadThickness(assembly), designedSegment.Thickness)
            ' Elevation at the foot of the flight. For example, 10 risers of 0.15 starting at 5.0
            ' end at 3.5, which is both the last step's top and the start of the next flight.
            Dim endElevation = currentElevation - flight.StepCount * flight.RiserHeight
            ' Distances in the flight record include StartOffset, while stations passed to Point
            ' and the geometry helpers exclude it, because Point adds the offset itself. A landing
            ' transition is counted only when a platform starts at this flight's end at the same
            ' elevation (see HasFollowingPlatform).
            Dim flightResult As New BridgeConeStairFlightGeometry With {
                .FlightIndex = flightIndex,
                .RiserCount = flight.StepCount,
                .InternalRiserCount = Math.Max(0, flight.StepCount - 1),
                .LandingTransitionCount =
                    If(HasFollowingPlatform(assembly, flight, endElevation), 1, 0),
                .Rise = flight.RiserHeight,
                .TreadDepth = flight.TreadSpacing,
                .StartDistance = assembly.StartOffset + flight.StartStation,
                .EndDistance = assembly.StartOffset + flight.StartStation + flight.StepCount * flight.TreadSpacing,
                .SourceSegmentId = If(designedSegment Is Nothing, Nothing, designedSegment.Id),
                .Mark = If(designedSegment Is Nothing, String.Empty, designedSegment.Mark),
                .Thickness = If(designedSegment Is Nothing, 0.0, designedSegment.Thickness)}
            ' Each step adds two walking points on its top surface, at the start and end of its
            ' tread spacing. The profile is therefore a staircase polyline that begins at the top
            ' of the first step, one riser below the flight start.
            For stepIndex = 0 To flight.StepCount - 1
                Dim firstStation = flight.StartStation + stepIndex * flight.TreadSpacing
                Dim lastStation = firstStation + flight.TreadSpacing
                ' The top of step k lies (k + 1) risers below the flight start: step 0 sits one
                ' riser down and the last step reaches endElevation.
                Dim stepElevation = currentElevation - (stepIndex + 1) * flight.RiserHeight
                ' Walking points lie on the centre line (lateral 0).
                Dim firstPoint = Point(anchorValue, directionX, directionY, assembly.StartOffset, firstStation, 0.0, stepElevation)
                Dim secondPoint = Point(anchorValue, directionX, directionY, assembly.StartOffset, lastStation, 0.0, stepElevation)
                flightResult.WalkingProfile.Add(firstPoint)
                flightResult.WalkingProfile.Add(secondPoint)
                result.WalkingProfile.Add(firstPoint)
                result.WalkingProfile.Add(secondPoint)
                ' AddStep receives the flight start elevation rather than stepElevation and
                ' derives the step top itself from the step index.
                AddStep(
                    result, stair, assembly, anchorValue, directionX, directionY,
                    flightIndex, stepIndex, flight, currentElevation, treadThickness)
            Next
            ' Closing point at the end of the run and the flight's end elevation; it ends both the
            ' flight's own walking profile and the combined one.
            Dim terminalPoint = Point(
                anchorValue, directionX, directionY, assembly.StartOffset,
                flight.StartStation + flight.StepCount * flight.TreadSpacing, 0.0, endElevation)
            flightResult.WalkingProfile.Add(terminalPoint)
            result.WalkingProfile.Add(terminalPoint)
            ' The stringers are built after the steps, and their components are returned so that
            ' the bearing profile can be taken from the actual stringer solids.
            Dim stringerComponents = AddStringers(
                result, stair, assembly, anchorValue, directionX, directionY,
                flightIndex, flight, currentElevation, treadThickness)
            ' The bearing profile is the lower envelope of the first stringer's solids, projected
            ' onto the station/elevation plane. The first stringer always exists because
            ' validation requires StringerCount > 0.
            Dim flightBearing = ProjectedBoundary(
                stringerComponents(0), anchorValue, directionX, directionY,
                assembly.StartOffset, upper:=False)
            ' ProjectedBoundary returns stations without StartOffset, so each item goes back
            ' through Point with the offset to become a world point.
            For Each item In flightBearing
                flightResult.BearingProfile.Add(
                    Point(anchorValue, directionX, directionY, assembly.StartOffset, item.Station, 0, item.Elevation))
            Next
            ' The combined bearing profile is the concatenation of the flights' profiles in flight
            ' order; a designed profile later replaces it.
            result.BearingProfile.AddRange(flightResult.BearingProfile)
            result.Flights.Add(flightResult)
            ' The next flight starts where this one ended, so flights are assumed to descend in
            ' list order.
            currentElevation = endElevation
        Next

        ' Landings are independent of the running elevation; each uses its own TopElevation and
        ' StartStation.
        For platformIndex = 0 To assembly.Platforms.Count - 1
            Dim platform = assembly.Platforms(platformIndex)
            ' Returns Nothing without a compiled profile, otherwise the platformIndex-th landing
            ' segment, or throws if there are too few.
            Dim designedSegment = DesignedLandingSegment(compiled, platformIndex)
            ' Thickness here is the designed thickness, or 0 when there is no designed segment.
            ' The solid itself, built in AddPlatform, always uses the platform's own Thickness.
            Dim landing As New BridgeConeStairLandingGeometry With {
                .StartDistance = assembly.StartOffset + platform.StartStation,
                .EndDistance = assembly.StartOffset + platform.StartStation + platform.Length,
                .Length = platform.Length,
                .Width = If(designedSegment Is Nothing, stair.Width, designedSegment.Width),
                .TopElevation = platform.TopElevation,
                .SourceSegmentId = If(designedSegment Is Nothing, Nothing, designedSegment.Id),
                .Mark = If(designedSegment Is Nothing, String.Empty, designedSegment.Mark),
                .Thickness = If(designedSegment Is Nothing, 0.0, designedSegment.Thickness)}
            result.Landings.Add(landing)
            ' AddPlatform receives the designed segment too, so the solid width and material
            ' pieces match the landing record.
            AddPlatform(result, stair, assembly, anchorValue, directionX, directionY, platformIndex, platform, designedSegment)
        Next
        ' Supports and bearing beams come after the flights and landings, so their component ids
        ' follow in the result's component list.
        For supportIndex = 0 To assembly.Supports.Count - 1
            AddSupport(
                result, stair, assembly, anchorValue, directionX, directionY,
                supportIndex, assembly.Supports(supportIndex))
        Next
        For beamIndex = 0 To assembly.BearingBeams.Count - 1
            AddBearingBeam(
                result, stair, assembly, anchorValue, directionX, directionY,
                beamIndex, assembly.BearingBeams(beamIndex))
        Next
        ' Rails are built last among the components, because wing rails need the compiled segment
        ' widths and platform rails need the designed landing widths.
        AddRails(result, stair, assembly, anchorValue, directionX, directionY, compiled)
        ' Runs after all components exist, because it copies each flight's bearing profile built
        ' above.
        If compiled IsNot Nothing Then
            ApplyDesignedProfile(result, stair, assembly, anchorValue, directionX, directionY, compiled)
        End If
        ' Built length is the farthest end station over all flights and platforms, without
        ' StartOffset. For example, a flight ending at 2.7 and a platform from 2.7 to 4.2 give
        ' 4.2. DefaultIfEmpty keeps Max from throwing when both lists are empty.
        Dim builtLength =
            assembly.Flights.Select(Function(item) item.StartStation + item.StepCount * item.TreadSpacing).
                Concat(assembly.Platforms.Select(Function(item) item.StartStation + item.Length)).
                DefaultIfEmpty(0.0).Max()
        result.BuiltLength = builtLength
        result.CenterAvailableLength = builtLength
        ' Sums the volumes of concrete components only; steel components are left out.
        ' AppendDesignedSupports later recomputes this total, including body wedges.
        result.ConcreteVolume =
            Aggregate component In result.Components
            Where component.Material = "Concrete"
            Into Sum(component.Volume)

        Return result
    End Function

    ''' <summary>
    ''' Finds the compiled segment for a flight by counting only Flight segments in list order. For
    ''' example, with segments Landing, Flight, Landing, Flight, flight index 1 maps to the fourth
    ''' segment. Each call rescans from the start.
    ''' </summary>
    Private Shared Function DesignedFlightSegment(compiled As BridgeConeStairCompiledProfile, flightIndex As Integer) As BridgeConeStairCompiledProfileSegment
        If compiled Is Nothing Then Return Nothing
        Dim current As Integer
        For Each segment In compiled.Segments
            If segment.Kind <> BridgeConeStairDesignedSegmentKind.Flight Then Continue For
            If current = flightIndex Then Return segment
            current += 1
        Next
        ' Reached only when the compiled profile has fewer flight segments than the index asks
        ' for.
        Throw New InvalidDataException(
            "Составной профиль не соответствует маршам сборной лестницы.")
    End Function

    ''' <summary>
    ''' Same ordinal lookup as DesignedFlightSegment, but over Landing segments. ValidateBudget
    ''' calls it for every platform, so a count mismatch is caught during validation, before any
    ''' geometry is built.
    ''' </summary>
    Private Shared Function DesignedLandingSegment(compiled As BridgeConeStairCompiledProfile, landingIndex As Integer) As BridgeConeStairCompiledProfileSegment
        If compiled Is Nothing Then Return Nothing
        Dim current As Integer
        For Each segment In compiled.Segments
            If segment.Kind <> BridgeConeStairDesignedSegmentKind.Landing Then Continue For
            If current = landingIndex Then Return segment
            current += 1
        Next
        Throw New InvalidDataException(
            "Составной профиль не соответствует площадкам сборной лестницы.")
    End Function

    ''' <summary>
    ''' Rebuilds the walking and bearing profiles from the compiled nodes and segments instead of
    ''' the assembly stations. Node stations are passed with a start offset of 0, so they are
    ''' measured from the anchor directly. Flight bearing profiles are copied from the flights
    ''' already built, so the compiled Flight segments must line up one to one with
    ''' assembly.Flights.
    ''' </summary>
    Private Shared Sub ApplyDesignedProfile(
        result As BridgeConeStairGeometryResult,
        stair As BridgeConeStairDesignParameters,
        assembly As BridgeConeStairAssemblyParameters,
        anchor As BridgeConeDesignPoint,
        directionX As Double,
        directionY As Double,
        compiled As BridgeConeStairCompiledProfile)

        ' Both profiles are cleared first, so nothing from the per-flight pass remains.
        result.WalkingProfile.Clear()
        ' The designed walking profile always starts at the anchor point itself, at the anchor's
        ' elevation.
        result.WalkingProfile.Add(anchor)
        result.BearingProfile.Clear()
        Dim flightIndex As Integer
        For Each segment In compiled.Segments
            ' Node indices come from the compiled profile and are used as they are; an invalid
            ' index makes the list access throw.
            Dim firstNode = compiled.Nodes(segment.StartNodeIndex)
            Dim lastNode = compiled.Nodes(segment.EndNodeIndex)
            If segment.Kind = BridgeConeStairDesignedSegmentKind.Flight Then
                ' Rebuilds the stepped walking line of a designed flight from its first node: step
                ' k has its top (k + 1) rises below the node and covers one tread depth.
                For stepIndex = 0 To segment.StepCount - 1
                    Dim firstStation = firstNode.Station + stepIndex * segment.TreadDepth
                    Dim lastStation = firstStation + segment.TreadDepth
                    Dim elevation = firstNode.WalkingElevation - (stepIndex + 1) * segment.Rise
                    AppendDesignedPoint(
                        result.WalkingProfile,
                        Point(anchor, directionX, directionY, 0.0, firstStation, 0.0, elevation))
                    AppendDesignedPoint(
                        result.WalkingProfile,
                        Point(anchor, directionX, directionY, 0.0, lastStation, 0.0, elevation))
                Next
                ' Flight bearing comes from the flight geometry in the order the Flight segments
                ' are met, which is why flightIndex only advances in this branch.
                result.BearingProfile.AddRange(result.Flights(flightIndex).BearingProfile)
                flightIndex += 1
            Else
                ' A landing adds points only at its two nodes, so its walking line is a straight
                ' segment between them. AppendDesignedPoint skips a point equal to the previous
                ' one, such as a shared node between adjacent landings.
                AppendDesignedPoint(
                    result.WalkingProfile,
                    Point(anchor, directionX, directionY, 0.0, firstNode.Station, 0.0, firstNode.WalkingElevation))
                AppendDesignedPoint(
                    result.WalkingProfile,
                    Point(anchor, directionX, directionY, 0.0, lastNode.Station, 0.0, lastNode.WalkingElevation))
                ' Landing bearing is flat, at the first node's walking elevation less the segment
                ' thickness. Steel stairs are lowered further by the platform frame height,
                ' because the frame hangs below the slab (see AddPlatformFrame).
                Dim bearingElevation = firstNode.WalkingElevation - segment.Thickness
                If stair.ConstructionType = BridgeConeStairConstructionType.Steel Then
                    bearingElevation -= assembly.PlatformFrameProfile.Height
                End If
                result.BearingProfile.Add(
                    Point(anchor, directionX, directionY, 0.0, firstNode.Station, 0.0, bearingElevation))
                result.BearingProfile.Add(
                    Point(anchor, directionX, directionY, 0.0, lastNode.Station, 0.0, bearingElevation))
            End If
        Next
    End Sub

    ''' <summary>
    ''' Appends a point unless it exactly equals the last point in the list. The comparison is
    ''' exact, so points that differ only by rounding are both kept.
    ''' </summary>
    Private Shared Sub AppendDesignedPoint(target As List(Of BridgeConeDesignPoint), value As BridgeConeDesignPoint)
        If target.Count > 0 Then
            Dim last = target(target.Count - 1)
            If last.X = value.X AndAlso last.Y = value.Y AndAlso last.Z = value.Z Then Return
        End If
        target.Add(value)
    End Sub

    ''' <summary>
    ''' Checks that a precast stringer of the assembly's depth can carry this flight. It rebuilds
    ''' the same stations as AddStringers and requires the stepped top to stay above the sloped
    ''' bottom at every one of them. Stations are local, with 0 at the start of the bearing length
    ''' before the flight.
    ''' </summary>
    Private Shared Sub ValidatePrecastStringer(
        stair As BridgeConeStairDesignParameters,
        assembly As BridgeConeStairAssemblyParameters,
        flight As BridgeConeStairAssemblyFlightParameters)

        ' The stringers must fit side by side within the stair width. For example, 2 stringers of
        ' 0.2 fit in a width of 1.0.
        If assembly.StringerCount * assembly.StringerWidth > stair.Width + Tolerance Then
            Throw New InvalidDataException("Косоуры не помещаются в заданную ширину лестницы.")
        End If
        ' A stringer shallower than one riser could not span the jump between two tread levels.
        If assembly.StringerDepth + Tolerance < flight.RiserHeight Then
            Throw New InvalidDataException("Высота косоура недостаточна для заданного подъёма ступени.")
        End If

        ' The stringer's top boundary covers the bearing length in front of the flight plus its
        ' full run.
        Dim totalRun = flight.StepCount * flight.TreadSpacing
        Dim totalBoundaryLength = assembly.StringerBearingLength + totalRun
        ' Local station where the first step's front edge rests. A step deeper than its tread
        ' spacing moves this point back by the difference: bearing 0.2, step depth 0.32 and
        ' spacing 0.3 give 0.18.
        Dim inclineStart = assembly.StringerBearingLength - (assembly.StepDepth - flight.TreadSpacing)
        Dim upperBearing = assembly.StringerUpperBearingLength
        Dim inclineEnd = totalBoundaryLength - assembly.StringerLowerBearingLength
        ' The first step must land within the stringer; a negative start or one beyond the whole
        ' length fails.
        If inclineStart < -0.00000001 OrElse inclineStart > totalBoundaryLength + Tolerance Then
            Throw New InvalidDataException("Опорная часть косоура не обеспечивает посадку первой ступени.")
        End If
        ' The bottom only slopes between the upper bearing length and inclineEnd, so this interval
        ' must have positive length.
        If inclineEnd <= upperBearing + Tolerance Then
            Throw New InvalidDataException("Наклонная часть косоура должна иметь положительную длину.")
        End If
        Dim totalDrop = flight.StepCount * flight.RiserHeight

        ' Checkpoints are the two ends, both bearing breaks, the first step edge and every later
        ' step edge. These are the only places where the top or bottom changes form, so checking
        ' them covers the whole stringer.
        Dim stations As New List(Of Double) From {0.0, totalBoundaryLength, upperBearing, inclineEnd, inclineStart}
        For stepIndex = 1 To flight.StepCount - 1
            stations.Add(inclineStart + stepIndex * flight.TreadSpacing)
        Next
        ' Stations outside the stringer, such as a negative upper bearing break, are skipped
        ' rather than rejected.
        For Each station In stations.Where(Function(item) item >= -0.00000001 AndAlso item <= totalBoundaryLength + Tolerance)
            ' Number of treads already reached at this station, which sets the stringer top. With
            ' the first edge at 0.18 and spacing 0.3, station 0.48 gives ceil(1 + 1e-8) = 2, so on
            ' a step edge the lower tread counts. Before the first edge the top stays at 0.
            Dim tread = If(station < inclineStart - Tolerance, 0, Math.Min(flight.StepCount, Math.Max(1, CInt(Math.Ceiling((station - inclineStart) / flight.TreadSpacing + Tolerance)))))
            Dim treadTop = -tread * flight.RiserHeight
            Dim bottom = StringerBottom(station, upperBearing, inclineEnd, totalDrop, assembly.StringerDepth)
            ' The top must remain strictly above the bottom. Equal or crossing faces would give
            ' the stringer zero or negative depth at that station.
            If treadTop <= bottom + Tolerance Then
                Throw New InvalidDataException("Нижняя грань косоура пересекает ступенчатую верхнюю грань.")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Counts, before any geometry is built, the components and solids the build will create, using
    ''' the same rules as the builders. The inputs are rejected when either count exceeds
    ''' MaximumComponents. Every addition goes through AddBudget, which saturates instead of
    ''' overflowing, so huge inputs still end in the same clear exception.
    ''' </summary>
    Private Shared Sub ValidateBudget(
        stair As BridgeConeStairDesignParameters,
        assembly As BridgeConeStairAssemblyParameters,
        compiled As BridgeConeStairCompiledProfile)

        Dim components = 0L
        Dim primitives = 0L
        ' A solid tread is one solid. A steel grating tread is n load bars plus up to n − 1 cross
        ' pieces, counted at the maximum even though AddStep skips narrow gaps.
        Dim stepSolids = 1L
        If stair.ConstructionType = BridgeConeStairConstructionType.Steel AndAlso
            assembly.TreadKind = BridgeConeStairTreadKind.Grating Then
            ' For example, 10 load bars count as 19 solids per step.
            Dim barCount = GratingLoadBarCount(assembly)
            stepSolids = barCount + Math.Max(0L, barCount - 1L)
        End If
        ' Per flight: one component per step, and one stringer component per stringer.
        For Each flight In assembly.Flights
            AddBudget(components, flight.StepCount)
            AddBudget(primitives, flight.StepCount * stepSolids)
            AddBudget(components, assembly.StringerCount)
            If stair.ConstructionType = BridgeConeStairConstructionType.PrecastConcrete Then
                ' A precast stringer has at most StepCount + 4 prism segments, one per gap between
                ' its StepCount + 5 sorted stations.
                AddBudget(primitives, assembly.StringerCount * (flight.StepCount + 4L))
            Else
                ' A steel stringer has one solid per profile part. Each step then adds a seat
                ' component per stringer, with two solids: the seat box and the web prism.
                AddBudget(primitives, assembly.StringerCount * ProfileSolidCount(assembly.StringerProfile))
                AddBudget(components, CLng(flight.StepCount) * assembly.StringerCount)
                AddBudget(primitives, CLng(flight.StepCount) * assembly.StringerCount * 2L)
            End If
        Next
        ' A landing is one component, or one per designed material piece when the compiled segment
        ' lists them.
        For platformIndex = 0 To assembly.Platforms.Count - 1
            Dim materialCount = 1L
            If compiled IsNot Nothing Then
                Dim designedSegment = DesignedLandingSegment(compiled, platformIndex)
                If designedSegment.MaterialPieces IsNot Nothing Then materialCount = designedSegment.MaterialPieces.Count
            End If
            AddBudget(components, materialCount)
            AddBudget(primitives, materialCount)
        Next
        ' A steel landing adds four frame members: two sides and two ends.
        If stair.ConstructionType = BridgeConeStairConstructionType.Steel Then
            AddBudget(components, assembly.Platforms.Count * 4L)
            AddBudget(primitives, assembly.Platforms.Count * 4L * ProfileSolidCount(assembly.PlatformFrameProfile))
        End If
        ' Each support adds a footing; a post adds a post, and for steel also a base plate.
        For Each support In assembly.Supports
            AddBudget(components, 1L)
            AddBudget(primitives, 1L)
            If support.HasPost Then
                AddBudget(components, 1L)
                AddBudget(primitives, If(stair.ConstructionType = BridgeConeStairConstructionType.Steel, ProfileSolidCount(assembly.SupportProfile), 1L))
                If stair.ConstructionType = BridgeConeStairConstructionType.Steel Then
                    AddBudget(components, 1L)
                    AddBudget(primitives, 1L)
                End If
            End If
        Next
        AddBudget(components, assembly.BearingBeams.Count)
        AddBudget(primitives, assembly.BearingBeams.Count)
        ' Rail counts are multiplied by the number of handrail sides: 2 for Both, 0 for None, 1
        ' otherwise.
        Dim sides = If(stair.HandrailSide = BridgeConeStairHandrailSide.Both, 2L,
                   If(stair.HandrailSide = BridgeConeStairHandrailSide.None, 0L, 1L))
        If sides > 0 Then
            For Each flight In assembly.Flights
                Dim run = flight.StepCount * flight.TreadSpacing
                ' For each run: one handrail, ceil(run / PostSpacing) + 1 posts, and max(1,
                ' floor(run / InfillSpacing)) infills, matching AddRails. Removing overlapping
                ' posts later can only lower these counts.
                AddRailBudget(components, primitives, sides, 1L, assembly.HandrailProfile)
                AddRailBudget(components, primitives, sides, SafeIntervalCount(run, stair.PostSpacing, True), assembly.PostProfile)
                AddRailBudget(components, primitives, sides, Math.Max(1L, SafeIntervalCount(run, assembly.InfillSpacing, False)), assembly.InfillProfile)
            Next
            For Each platform In assembly.Platforms
                AddRailBudget(components, primitives, sides, 1L, assembly.HandrailProfile)
                AddRailBudget(components, primitives, sides, SafeIntervalCount(platform.Length, stair.PostSpacing, True), assembly.PostProfile)
                AddRailBudget(components, primitives, sides, Math.Max(1L, SafeIntervalCount(platform.Length, assembly.InfillSpacing, False)), assembly.InfillProfile)
            Next
            ' A width change between consecutive compiled segments adds a transverse handrail over
            ' half the width difference, with only its internal posts and infills. For example,
            ' widths 1.6 then 1.2 give a depth of 0.2.
            If compiled IsNot Nothing Then
                For index = 1 To compiled.Segments.Count - 1
                    Dim wingDepth = Math.Abs(compiled.Segments(index - 1).Width - compiled.Segments(index).Width) * 0.5
                    If wingDepth <= Tolerance Then Continue For
                    AddRailBudget(components, primitives, sides, 1L, assembly.HandrailProfile)
                    AddRailBudget(components, primitives, sides, SafeInternalPointCount(wingDepth, stair.PostSpacing), assembly.PostProfile)
                    AddRailBudget(components, primitives, sides, SafeInternalPointCount(wingDepth, assembly.InfillSpacing), assembly.InfillProfile)
                Next
            End If
        End If
        ' Exceeding either limit rejects the whole stair; AddComponent repeats the check during
        ' the build as a second barrier.
        If components > MaximumComponents OrElse primitives > MaximumComponents Then
            Throw New InvalidDataException("Сборная лестница превышает ограничение 20000 компонентов и тел.")
        End If
    End Sub

    ''' <summary>
    ''' Adds count members on each side, where each member is one component with as many solids as
    ''' its profile has parts.
    ''' </summary>
    Private Shared Sub AddRailBudget(
        ByRef components As Long,
        ByRef primitives As Long,
        sides As Long,
        count As Long,
        profile As BridgeConeStairSectionParameters)

        AddBudget(components, sides * count)
        AddBudget(primitives, sides * count * ProfileSolidCount(profile))
    End Sub

    ''' <summary>
    ''' Saturating addition: a negative or oversized addition, or a sum past the limit, sets the
    ''' value just above MaximumComponents. The total can then never overflow, and the final check
    ''' always fails for it.
    ''' </summary>
    Private Shared Sub AddBudget(ByRef value As Long, addition As Long)
        If addition < 0 OrElse addition > MaximumComponents OrElse value > MaximumComponents - addition Then
            value = MaximumComponents + 1L
        Else
            value = value + addition
        End If
    End Sub

    ''' <summary>
    ''' Number of members along a length. With endpoints it is intervals + 1 posts, without
    ''' endpoints the number of interior infills. For example, length 5 and spacing 1.5 give 5 posts
    ''' or 3 infills. An infinite or NaN quotient, or one above the limit, returns a value over the
    ''' limit.
    ''' </summary>
    Private Shared Function SafeIntervalCount(length As Double, spacing As Double, includeEndpoints As Boolean) As Long
        Dim quotient = length / spacing
        If Not IsFinite(quotient) OrElse quotient > MaximumComponents Then Return MaximumComponents + 1L
        ' Ceiling is used so that no interval is longer than the spacing; the + 1 adds the post at
        ' the far end.
        If includeEndpoints Then Return CLng(Math.Ceiling(quotient)) + 1L
        Return CLng(Math.Floor(quotient))
    End Function

    ''' <summary>
    ''' Counts internal points only, excluding both ends. For example, depth 0.5 and spacing 0.2
    ''' give ceil(2.5) − 1 = 2 points.
    ''' </summary>
    Private Shared Function SafeInternalPointCount(length As Double, spacing As Double) As Long
        Dim quotient = length / spacing
        If Not IsFinite(quotient) OrElse quotient > MaximumComponents Then Return MaximumComponents + 1L
        Return Math.Max(0L, CLng(Math.Ceiling(quotient)) - 1L)
    End Function

    ''' <summary>
    ''' Number of grating load bars across the step depth: the bars fit within StepDepth and are
    ''' placed every GratingBarSpacing. For example, depth 0.3, bar width 0.005 and spacing 0.03
    ''' give floor(9.83) + 1 = 10 bars.
    ''' </summary>
    Private Shared Function GratingLoadBarCount(assembly As BridgeConeStairAssemblyParameters) As Long
        Dim positionSpan = assembly.StepDepth - assembly.GratingBarWidth
        If positionSpan < -0.00000001 Then Return MaximumComponents + 1L
        Dim quotient = Math.Max(0, positionSpan) / assembly.GratingBarSpacing
        If Not IsFinite(quotient) OrElse quotient > MaximumComponents Then Return MaximumComponents + 1L
        ' The tolerance lets an exact fit, such as a span of exactly 9 spacings, count that last
        ' bar despite rounding.
        Return CLng(Math.Floor(quotient + Tolerance)) + 1L
    End Function

    ''' <summary>
    ''' Solids per profile member, matching CreateProfileMember: 1 for a solid rectangle, 3 for a
    ''' channel, 4 for any other kind. A null profile returns a count over the limit, so the budget
    ''' check rejects it.
    ''' </summary>
    Private Shared Function ProfileSolidCount(profile As BridgeConeStairSectionParameters) As Long
        If profile Is Nothing Then Return MaximumComponents + 1L
        Select Case profile.SectionKind
            Case BridgeConeStairSectionKind.SolidRectangle : Return 1
            Case BridgeConeStairSectionKind.Channel : Return 3
            Case Else : Return 4
        End Select
    End Function

    ''' <summary>
    ''' Tread thickness used when no designed segment gives one: the bar height for gratings,
    ''' StepThickness otherwise.
    ''' </summary>
    Private Shared Function EffectiveTreadThickness(assembly As BridgeConeStairAssemblyParameters) As Double
        If assembly.TreadKind = BridgeConeStairTreadKind.Grating Then
            Return assembly.GratingBarHeight
        End If
        Return assembly.StepThickness
    End Function

    ''' <summary>
    ''' Validation entry point without a compiled profile, for callers that only need the checks.
    ''' </summary>
    Friend Shared Sub Validate(stair As BridgeConeStairDesignParameters)
        ValidateCore(stair, Nothing)
    End Sub

    ''' <summary>
    ''' Checks every parameter the builders read, so the geometry code can assume finite, positive
    ''' dimensions and non-null lists. All failures are InvalidDataException, except a null stair.
    ''' The budget check runs last, because it reads values validated above.
    ''' </summary>
    Private Shared Sub ValidateCore(stair As BridgeConeStairDesignParameters, compiled As BridgeConeStairCompiledProfile)
        If stair Is Nothing Then Throw New ArgumentNullException(NameOf(stair))
        Dim designedLayout = compiled IsNot Nothing
        If String.IsNullOrWhiteSpace(stair.Id) Then Throw New InvalidDataException("Id сборной лестницы не задан.")
        ' Comparing the enum with Nothing tests for its zero value, so a zero ConstructionType
        ' counts as unset, as does any undefined value.
        If stair.ConstructionType = Nothing OrElse Not [Enum].IsDefined(GetType(BridgeConeStairConstructionType), stair.ConstructionType) Then _
            Throw New InvalidDataException("ConstructionType сборной лестницы не задан.")
        RequireFinitePositive(stair.Width, NameOf(stair.Width))
        If Not [Enum].IsDefined(GetType(BridgeConeStairHandrailSide), stair.HandrailSide) Then _
            Throw New InvalidDataException("HandrailSide сборной лестницы не задан.")
        If stair.HandrailSide <> BridgeConeStairHandrailSide.None Then
            RequireFinitePositive(stair.HandrailHeight, NameOf(stair.HandrailHeight))
            RequireFinitePositive(stair.PostSpacing, NameOf(stair.PostSpacing))
        End If
        Dim assembly = stair.Assembly
        If assembly Is Nothing Then Throw New InvalidDataException("Assembly сборной лестницы отсутствует.")
        RequireFinite(assembly.TopElevation, NameOf(assembly.TopElevation))
        RequireFinite(assembly.StartOffset, NameOf(assembly.StartOffset))
        RequireFinitePositive(assembly.StepDepth, NameOf(assembly.StepDepth))
        RequireFinitePositive(assembly.StepThickness, NameOf(assembly.StepThickness))
        If Not [Enum].IsDefined(GetType(BridgeConeStairTreadKind), assembly.TreadKind) Then _
            Throw New InvalidDataException("TreadKind не задан.")
        RequireFinitePositive(assembly.SteelDensity, NameOf(assembly.SteelDensity))
        RequireFinitePositive(assembly.GratingBarWidth, NameOf(assembly.GratingBarWidth))
        RequireFinitePositive(assembly.GratingBarHeight, NameOf(assembly.GratingBarHeight))
        RequireFinitePositive(assembly.GratingBarSpacing, NameOf(assembly.GratingBarSpacing))
        If assembly.GratingBarSpacing + Tolerance < assembly.GratingBarWidth Then _
            Throw New InvalidDataException("GratingBarSpacing меньше GratingBarWidth.")
        If assembly.TreadKind = BridgeConeStairTreadKind.Grating AndAlso
            assembly.GratingBarWidth > assembly.StepDepth + Tolerance Then _
            Throw New InvalidDataException("Ширина полосы решётчатой ступени превышает глубину ступени.")
        RequireFinitePositive(assembly.StringerWidth, NameOf(assembly.StringerWidth))
        RequireFinitePositive(assembly.StringerDepth, NameOf(assembly.StringerDepth))
        If assembly.StringerCount <= 0 Then Throw New InvalidDataException("StringerCount должен быть больше нуля.")
        RequireFiniteNonNegative(assembly.StringerBearingLength, NameOf(assembly.StringerBearingLength))
        RequireFiniteNonNegative(assembly.StringerUpperBearingLength, NameOf(assembly.StringerUpperBearingLength))
        RequireFiniteNonNegative(assembly.StringerLowerBearingLength, NameOf(assembly.StringerLowerBearingLength))
        RequireFiniteNonNegative(assembly.TerminalDrop, NameOf(assembly.TerminalDrop))
        RequireFinitePositive(assembly.InfillSpacing, NameOf(assembly.InfillSpacing))
        ' AndAlso binds tighter than OrElse, so this reads: Flights is null, or (it is empty and
        ' no compiled profile is given). A designed layout may therefore have no flights, provided
        ' it has landings.
        If assembly.Flights Is Nothing OrElse assembly.Flights.Count = 0 AndAlso Not designedLayout Then _
            Throw New InvalidDataException("Flights сборной лестницы отсутствуют.")
        If assembly.Platforms Is Nothing Then Throw New InvalidDataException("Platforms сборной лестницы отсутствуют.")
        ' A designed layout needs at least one flight or landing.
        If designedLayout AndAlso assembly.Flights.Count = 0 AndAlso assembly.Platforms.Count = 0 Then _
            Throw New InvalidDataException("Составной профиль сборной лестницы не содержит маршей или площадок.")
        If assembly.Supports Is Nothing Then Throw New InvalidDataException("Supports сборной лестницы отсутствуют.")
        If assembly.BearingBeams Is Nothing Then _
            Throw New InvalidDataException("BearingBeams сборной лестницы отсутствуют.")
        For Each flight In assembly.Flights
            If flight Is Nothing Then Throw New InvalidDataException("Flights содержит пустой марш.")
            RequireFinite(flight.StartStation, "Flight.StartStation")
            If flight.StepCount <= 0 Then Throw New InvalidDataException("Flight.StepCount должен быть больше нуля.")
            RequireFinitePositive(flight.RiserHeight, "Flight.RiserHeight")
            RequireFinitePositive(flight.TreadSpacing, "Flight.TreadSpacing")
            ' Checks the derived run, rise and end station for overflow, since each flight's
            ' dimensions are finite on their own but their products may not be.
            Dim runLength = flight.StepCount * flight.TreadSpacing
            Dim rise = flight.StepCount * flight.RiserHeight
            If Not IsFinite(runLength) OrElse Not IsFinite(rise) OrElse
                Not IsFinite(flight.StartStation + runLength) Then _
                Throw New InvalidDataException("Размеры марша выходят за допустимый диапазон.")
            ' Only precast stairs need the stringer depth check; steel stringers are fitted later
            ' by lowering them in AddStringers.
            If stair.ConstructionType = BridgeConeStairConstructionType.PrecastConcrete Then _
                ValidatePrecastStringer(stair, assembly, flight)
        Next
        For Each platform In assembly.Platforms
            If platform Is Nothing Then Throw New InvalidDataException("Platforms содержит пустую площадку.")
            RequireFinite(platform.StartStation, "Platform.StartStation")
            RequireFinitePositive(platform.Length, "Platform.Length")
            RequireFinite(platform.TopElevation, "Platform.TopElevation")
            RequireFinitePositive(platform.Thickness, "Platform.Thickness")
        Next
        For Each support In assembly.Supports
            If support Is Nothing Then Throw New InvalidDataException("Supports содержит пустую опору.")
            RequireFinite(support.Station, "Support.Station")
            RequireFinite(support.FootingBottomElevation, "Support.FootingBottomElevation")
            RequireFinitePositive(support.FootingHeight, "Support.FootingHeight")
            RequireFinitePositive(support.FootingBottomWidth, "Support.FootingBottomWidth")
            RequireFinitePositive(support.FootingBottomLength, "Support.FootingBottomLength")
            RequireFinitePositive(support.FootingTopWidth, "Support.FootingTopWidth")
            RequireFinitePositive(support.FootingTopLength, "Support.FootingTopLength")
            If support.HasPost Then
                RequireFinitePositive(support.PostWidth, "Support.PostWidth")
                RequireFinitePositive(support.PostDepth, "Support.PostDepth")
                RequireFinitePositive(support.PostHeight, "Support.PostHeight")
            End If
        Next
        For Each beam In assembly.BearingBeams
            If beam Is Nothing Then Throw New InvalidDataException("BearingBeams содержит пустую балку.")
            RequireFinite(beam.StartStation, "BearingBeam.StartStation")
            RequireFinitePositive(beam.Length, "BearingBeam.Length")
            RequireFinite(beam.TopElevation, "BearingBeam.TopElevation")
            RequireFinitePositive(beam.Width, "BearingBeam.Width")
            RequireFinitePositive(beam.Depth, "BearingBeam.Depth")
        Next
        ' Steel-only checks: profiles, base plates and step seats. The seat must fit within both
        ' the step depth and every flight's tread spacing, and its width within the stringer
        ' profile.
        If stair.ConstructionType = BridgeConeStairConstructionType.Steel Then
            ValidateSection(assembly.StringerProfile, NameOf(assembly.StringerProfile))
            ValidateSection(assembly.SupportProfile, NameOf(assembly.SupportProfile))
            ValidateSection(assembly.PlatformFrameProfile, NameOf(assembly.PlatformFrameProfile))
            RequireFinitePositive(assembly.BasePlateWidth, NameOf(assembly.BasePlateWidth))
            RequireFinitePositive(assembly.BasePlateLength, NameOf(assembly.BasePlateLength))
            RequireFinitePositive(assembly.BasePlateThickness, NameOf(assembly.BasePlateThickness))
            RequireFinitePositive(assembly.SteelSeatLength, NameOf(assembly.SteelSeatLength))
            RequireFinitePositive(assembly.SteelSeatWidth, NameOf(assembly.SteelSeatWidth))
            RequireFinitePositive(assembly.SteelSeatThickness, NameOf(assembly.SteelSeatThickness))
            RequireFinitePositive(assembly.SteelSeatWebThickness, NameOf(assembly.SteelSeatWebThickness))
            RequireFinitePositive(assembly.SteelSeatClearance, NameOf(assembly.SteelSeatClearance))
            If Not IsFinite(assembly.SteelSeatThickness + assembly.SteelSeatClearance) Then _
                Throw New InvalidDataException("Размеры опоры ступени выходят за допустимый диапазон.")
            ' Any flight whose tread spacing is shorter than the seat fails the whole stair.
            If assembly.SteelSeatLength > assembly.StepDepth + Tolerance OrElse
                assembly.Flights.Any(Function(item) assembly.SteelSeatLength > item.TreadSpacing + Tolerance) Then _
                Throw New InvalidDataException("Длина опоры ступени превышает доступную глубину или шаг ступеней.")
            If assembly.SteelSeatWidth > assembly.StringerProfile.Width + Tolerance Then _
                Throw New InvalidDataException("Ширина опоры ступени превышает ширину косоура.")
            If assembly.SteelSeatWebThickness > Math.Min(assembly.SteelSeatWidth, assembly.StringerProfile.Width) + Tolerance Then _
                Throw New InvalidDataException("Толщина стенки опоры ступени превышает её доступную ширину.")
            ' Uses the steel profile width, where precast stairs use StringerWidth in
            ' ValidatePrecastStringer.
            If assembly.StringerCount * assembly.StringerProfile.Width > stair.Width + Tolerance Then _
                Throw New InvalidDataException("Косоуры не помещаются в заданную ширину лестницы.")
            If 2.0 * assembly.PlatformFrameProfile.Width > stair.Width + Tolerance Then _
                Throw New InvalidDataException("Профиль рамы площадки не помещается в ширину лестницы.")
            ' A landing must be longer than two frame widths, or the side frame members, shortened
            ' by one frame width at each end, would have zero or negative length.
            If assembly.Platforms.Any(Function(item) item.Length <= 2.0 * assembly.PlatformFrameProfile.Width + Tolerance) Then _
                Throw New InvalidDataException("Длина площадки недостаточна для рамного профиля.")
        End If
        ' Rail profiles are only needed when there is at least one handrail side.
        If stair.HandrailSide <> BridgeConeStairHandrailSide.None Then
            ValidateSection(assembly.PostProfile, NameOf(assembly.PostProfile))
            ValidateSection(assembly.HandrailProfile, NameOf(assembly.HandrailProfile))
            ValidateSection(assembly.InfillProfile, NameOf(assembly.InfillProfile))
        End If
        ' ValidateBudget is given the compiled profile so it can count designed material pieces
        ' and wing rails.
        ValidateBudget(stair, assembly, compiled)
    End Sub

    ''' <summary>
    ''' Adds one step component. Its front edge ends at the step's tread spacing and it reaches back
    ''' StepDepth. Its top is (stepIndex + 1) risers below the flight start and its depth is the
    ''' tread thickness.
    ''' </summary>
    Private Shared Sub AddStep(
        result As BridgeConeStairGeometryResult,
        stair As BridgeConeStairDesignParameters,
        assembly As BridgeConeStairAssemblyParameters,
        anchor As BridgeConeDesignPoint,
        directionX As Double,
        directionY As Double,
        flightIndex As Integer,
        stepIndex As Integer,
        flight As BridgeConeStairAssemblyFlightParameters,
        flightStartElevation As Double,
        treadThickness As Double)

        ' The station at which this step's tread spacing ends. Step 0 ends one spacing past the
        ' flight start.
        Dim lastStation = flight.StartStation + (stepIndex + 1) * flight.TreadSpacing
        ' When StepDepth exceeds TreadSpacing, the tread reaches back under the step above. For
        ' example, spacing 0.3 and depth 0.32 give step 1 a span of 0.28 to 0.6.
        Dim firstStation = lastStation - assembly.StepDepth
        Dim topElevation = flightStartElevation - (stepIndex + 1) * flight.RiserHeight
        Dim material = If(stair.ConstructionType = BridgeConeStairConstructionType.Steel, "Steel", "Concrete")
        Dim component As New BridgeConeStairComponentGeometry(
            "step:" & flightIndex.ToString() & ":" & stepIndex.ToString(),
            "Ступень " & (stepIndex + 1).ToString(),
            "step",
            material)
        ' Steel grating treads are modelled as load bars that span the full stair width, plus
        ' short cross pieces in the gaps between neighbouring bars.
        If stair.ConstructionType = BridgeConeStairConstructionType.Steel AndAlso
            assembly.TreadKind = BridgeConeStairTreadKind.Grating Then
            Dim barCount = CInt(GratingLoadBarCount(assembly))
            Dim centers As New List(Of Double)
            For barIndex = 0 To barCount - 1
                ' Bar centres start half a bar width after the step's back edge and repeat every
                ' GratingBarSpacing.
                Dim center = firstStation + assembly.GratingBarWidth * 0.5 + barIndex * assembly.GratingBarSpacing
                centers.Add(center)
                component.Solids.Add(CreateBox(
                    anchor, directionX, directionY, assembly.StartOffset,
                    center - assembly.GratingBarWidth * 0.5, center + assembly.GratingBarWidth * 0.5,
                    -stair.Width * 0.5, stair.Width * 0.5,
                    topElevation - treadThickness, topElevation))
            Next
            ' A cross piece fills the clear gap between two neighbouring bars, one bar width wide
            ' and centred on the stair axis.
            For barIndex = 0 To centers.Count - 2
                Dim firstLoadBearing = centers(barIndex) + assembly.GratingBarWidth * 0.5
                Dim lastLoadBearing = centers(barIndex + 1) - assembly.GratingBarWidth * 0.5
                ' Gaps no wider than one bar width get no cross piece, so some steps can have
                ' fewer solids than the budget counted.
                If lastLoadBearing - firstLoadBearing <= assembly.GratingBarWidth + Tolerance Then Continue For
                component.Solids.Add(CreateBox(
                    anchor, directionX, directionY, assembly.StartOffset,
                    firstLoadBearing, lastLoadBearing,
                    -assembly.GratingBarWidth * 0.5, assembly.GratingBarWidth * 0.5,
                    topElevation - treadThickness, topElevation))
            Next
        Else
            ' A solid tread is a single box across the full stair width.
            component.Solids.Add(CreateBox(
                anchor, directionX, directionY, assembly.StartOffset,
                firstStation, lastStation, -stair.Width * 0.5, stair.Width * 0.5,
                topElevation - treadThickness, topElevation))
        End If
        ' Steel density is always passed along; AddComponent picks ConcreteDensity itself when the
        ' material is concrete.
        AddComponent(result, component, assembly.SteelDensity)
    End Sub

    ''' <summary>
    ''' Builds the stringers of one flight and returns them in stringer order. Precast stringers are
    ''' stacks of prism segments with a stepped top and a sloped bottom. Steel stringers are
    ''' straight profile members, extended to cover the first and last steps, lowered until every
    ''' step seat fits above them, and then given seats.
    ''' </summary>
    Private Shared Function AddStringers(
        result As BridgeConeStairGeometryResult,
        stair As BridgeConeStairDesignParameters,
        assembly As BridgeConeStairAssemblyParameters,
        anchor As BridgeConeDesignPoint,
        directionX As Double,
        directionY As Double,
        flightIndex As Integer,
        flight As BridgeConeStairAssemblyFlightParameters,
        startElevation As Double,
        treadThickness As Double) As List(Of BridgeConeStairComponentGeometry)

        Dim components As New List(Of BridgeConeStairComponentGeometry)
        If stair.ConstructionType = BridgeConeStairConstructionType.PrecastConcrete Then
            ' Local station 0 of a precast stringer lies at the start of its bearing length,
            ' before the flight; firstStation turns local stations back into flight stations.
            Dim firstStation = flight.StartStation - assembly.StringerBearingLength
            Dim totalBoundaryLength =
                assembly.StringerBearingLength + flight.StepCount * flight.TreadSpacing
            ' Same breakpoints as ValidatePrecastStringer, so the validated stringer is the same
            ' one that gets built.
            Dim inclineStart = assembly.StringerBearingLength - (assembly.StepDepth - flight.TreadSpacing)
            Dim upperBearing = assembly.StringerUpperBearingLength
            Dim inclineEnd = totalBoundaryLength - assembly.StringerLowerBearingLength
            Dim totalDrop = flight.StepCount * flight.RiserHeight
            ' Stations sorted and deduplicated split the stringer into segments. Within each
            ' segment the top is flat and the bottom is a straight line.
            Dim stations As New List(Of Double) From {0.0, totalBoundaryLength, upperBearing, inclineEnd, inclineStart}
            For stepIndex = 1 To flight.StepCount - 1
                stations.Add(inclineStart + stepIndex * flight.TreadSpacing)
            Next
            ' Clamps stations into the stringer length and drops those outside it; Distinct
            ' removes exact repeats, such as a bearing break that lands on a step edge.
            stations = (
                From station In stations
                Where station >= -0.00000001 AndAlso station <= totalBoundaryLength + Tolerance
                Select Math.Max(0.0, Math.Min(totalBoundaryLength, station))
            ).Distinct().OrderBy(Function(item) item).ToList()
            ' LateralPosition spreads the stringers evenly with the outer ones flush to the stair
            ' edges.
            For stringerIndex = 0 To assembly.StringerCount - 1
                Dim lateral = LateralPosition(
                    stair.Width, assembly.StringerWidth, assembly.StringerCount, stringerIndex)
                Dim component As New BridgeConeStairComponentGeometry(
                    "stringer:" & flightIndex.ToString() & ":" & stringerIndex.ToString(),
                    flight.StringerMark,
                    "stringer",
                    "Concrete")
                For segmentIndex = 0 To stations.Count - 2
                    Dim firstBoundaryStation = stations(segmentIndex)
                    Dim lastBoundaryStation = stations(segmentIndex + 1)
                    ' Zero-length segments left after clamping produce no prism.
                    If lastBoundaryStation - firstBoundaryStation <= Tolerance Then Continue For
                    Dim midpointStation = (firstBoundaryStation + lastBoundaryStation) * 0.5
                    ' Treads reached at the segment midpoint set the flat top for the whole
                    ' segment. Using the midpoint avoids the choice between two levels at an edge
                    ' that ValidatePrecastStringer has to make.
                    Dim completedTreads =
                        If(midpointStation <= inclineStart, 0,
                           Math.Min(flight.StepCount,
                                    CInt(Math.Ceiling(
                                        (midpointStation - inclineStart) / flight.TreadSpacing))))
                    Dim firstTreadTop = -completedTreads * flight.RiserHeight
                    Dim firstBottom = StringerBottom(
                        firstBoundaryStation, upperBearing, inclineEnd, totalDrop, assembly.StringerDepth)
                    Dim lastBottom = StringerBottom(
                        lastBoundaryStation, upperBearing, inclineEnd, totalDrop, assembly.StringerDepth)
                    ' Quadrilateral in station/elevation: a flat top at the underside of the
                    ' reached tread, and the sloped bottom between the two boundary stations. Both
                    ' are offset from the flight start elevation less the tread thickness.
                    Dim section As New List(Of SectionPoint) From {
                        New SectionPoint(firstStation + firstBoundaryStation, startElevation - treadThickness + firstTreadTop),
                        New SectionPoint(firstStation + lastBoundaryStation, startElevation - treadThickness + firstTreadTop),
                        New SectionPoint(firstStation + lastBoundaryStation, startElevation - treadThickness + lastBottom),
                        New SectionPoint(firstStation + firstBoundaryStation, startElevation - treadThickness + firstBottom)}
                    component.Solids.Add(CreateSectionPrism(
                        anchor, directionX, directionY, assembly.StartOffset,
                        section, lateral, assembly.StringerWidth))
                Next
                AddComponent(result, component, assembly.SteelDensity)
                components.Add(component)
            Next
        Else
            ' Steel stringers are built, measured against their real solids, and rebuilt up to two
            ' times. This is because the projected upper edge of a tilted profile differs from its
            ' axis line.
            For stringerIndex = 0 To assembly.StringerCount - 1
                Dim lateral = LateralPosition(
                    stair.Width, assembly.StringerProfile.Width,
                    assembly.StringerCount, stringerIndex)
                ' The initial stringer runs from the bearing length in front of the flight to the
                ' end of its run.
                Dim bearingStartStation = flight.StartStation - assembly.StringerBearingLength
                Dim bearingEndStation =
                    flight.StartStation + flight.StepCount * flight.TreadSpacing
                ' The member axis lies half a profile height below the underside of the first
                ' step, so the profile top starts at the tread underside. The end drops by the
                ' flight's full rise.
                Dim startTopElevation =
                    startElevation - treadThickness - assembly.StringerProfile.Height * 0.5
                Dim endTopElevation = startTopElevation - flight.StepCount * flight.RiserHeight
                Dim component = CreateSteelStringer(
                    anchor, directionX, directionY, assembly, flightIndex, stringerIndex,
                    flight.StringerMark, bearingStartStation, bearingEndStation,
                    lateral, startTopElevation, endTopElevation)
                ' Upper envelope of the actual solids, used to see how far the sloped, tilted
                ' profile really reaches along the flight.
                Dim boundary = ProjectedBoundary(
                    component, anchor, directionX, directionY, assembly.StartOffset, upper:=True)
                ' The stringer must reach back to the first step's back edge and forward to the
                ' end of the run.
                Dim firstTargetStation = flight.StartStation + flight.TreadSpacing - assembly.StepDepth
                Dim lastTargetStation = flight.StartStation + flight.StepCount * flight.TreadSpacing
                Dim topSlope = (endTopElevation - startTopElevation) /
                    (bearingEndStation - bearingStartStation)
                ' Extends the start along the same slope, so the axis stays one straight line. For
                ' example, with slope −0.5 an extension of −0.1 in station raises the start
                ' elevation by 0.05.
                If boundary(0).Station > firstTargetStation + Tolerance Then
                    Dim startExtension = firstTargetStation - boundary(0).Station
                    bearingStartStation += startExtension
                    startTopElevation += topSlope * startExtension
                End If
                If boundary(boundary.Count - 1).Station < lastTargetStation - Tolerance Then
                    Dim terminalExtension = lastTargetStation - boundary(boundary.Count - 1).Station
                    bearingEndStation += terminalExtension
                    endTopElevation += topSlope * terminalExtension
                End If
                ' Rebuilt so that the overlap check below measures the extended stringer.
                component = CreateSteelStringer(
                    anchor, directionX, directionY, assembly, flightIndex, stringerIndex,
                    flight.StringerMark, bearingStartStation, bearingEndStation,
                    lateral, startTopElevation, endTopElevation)
                boundary = ProjectedBoundary(
                    component, anchor, directionX, directionY, assembly.StartOffset, upper:=True)
                ' Largest amount by which the stringer's top rises above the level where any step
                ' seat needs its clearance.
                Dim maximumOverlap As Double
                For stepIndex = 0 To flight.StepCount - 1
                    Dim lastStation = flight.StartStation + (stepIndex + 1) * flight.TreadSpacing
                    Dim firstStation = lastStation - assembly.StepDepth
                    ' The stringer top under step k may reach no higher than the step top less the
                    ' tread thickness, seat thickness and clearance.
                    Dim requiredElevation =
                        startElevation - (stepIndex + 1) * flight.RiserHeight - treadThickness -
                        assembly.SteelSeatThickness - assembly.SteelSeatClearance
                    For Each station In BoundaryStations(boundary, firstStation, lastStation)
                        maximumOverlap = Math.Max(
                            maximumOverlap,
                            BoundaryElevation(boundary, station) - requiredElevation)
                    Next
                Next
                ' Lowering both ends by the worst overlap moves the whole stringer down parallel
                ' to itself, which clears every seat at once.
                If maximumOverlap > Tolerance Then
                    startTopElevation -= maximumOverlap
                    endTopElevation -= maximumOverlap
                    component = CreateSteelStringer(
                        anchor, directionX, directionY, assembly, flightIndex, stringerIndex,
                        flight.StringerMark, bearingStartStation, bearingEndStation,
                        lateral, startTopElevation, endTopElevation)
                    boundary = ProjectedBoundary(
                        component, anchor, directionX, directionY, assembly.StartOffset, upper:=True)
                End If
                AddComponent(result, component, assembly.SteelDensity)
                components.Add(component)
                ' Seats are built against the final upper boundary, so each web reaches exactly
                ' down to the stringer.
                AddSteelStepSupports(
                    result, assembly, anchor, directionX, directionY,
                    flightIndex, stringerIndex, flight,
                    startElevation, treadThickness, lateral, boundary)
            Next
        End If
        Return components
    End Function

    ''' <summary>
    ''' Creates one steel stringer as a profile member between two axis points. Its id depends only
    ''' on the flight and stringer index, so rebuilding it gives the same id.
    ''' </summary>
    Private Shared Function CreateSteelStringer(
        anchor As BridgeConeDesignPoint,
        directionX As Double,
        directionY As Double,
        assembly As BridgeConeStairAssemblyParameters,
        flightIndex As Integer,
        stringerIndex As Integer,
        mark As String,
        startStation As Double,
        endStation As Double,
        lateral As Double,
        startElevation As Double,
        endElevation As Double) As BridgeConeStairComponentGeometry

        Dim component As New BridgeConeStairComponentGeometry(
            "stringer:" & flightIndex.ToString() & ":" & stringerIndex.ToString(),
            mark, "stringer", "Steel")
        component.Solids.AddRange(CreateProfileMember(
            anchor, directionX, directionY, assembly.StartOffset,
            New LocalPoint(startStation, lateral, startElevation),
            New LocalPoint(endStation, lateral, endElevation),
            assembly.StringerProfile))
        Return component
    End Function

    ''' <summary>
    ''' Adds a seat under every step for one stringer: a flat plate directly under the tread, and a
    ''' web prism that fills the space between the plate and the stringer's upper boundary.
    ''' </summary>
    Private Shared Sub AddSteelStepSupports(
        result As BridgeConeStairGeometryResult,
        assembly As BridgeConeStairAssemblyParameters,
        anchor As BridgeConeDesignPoint,
        directionX As Double,
        directionY As Double,
        flightIndex As Integer,
        stringerIndex As Integer,
        flight As BridgeConeStairAssemblyFlightParameters,
        startElevation As Double,
        treadThickness As Double,
        lateral As Double,
        upperBoundary As List(Of SectionPoint))

        For stepIndex = 0 To flight.StepCount - 1
            Dim lastStation = flight.StartStation + (stepIndex + 1) * flight.TreadSpacing
            ' The seat is aligned with the front end of the step's tread spacing and is
            ' SteelSeatLength long.
            Dim firstStation = lastStation - assembly.SteelSeatLength
            Dim supportTop = startElevation - (stepIndex + 1) * flight.RiserHeight - treadThickness
            Dim supportBottom = supportTop - assembly.SteelSeatThickness
            Dim component As New BridgeConeStairComponentGeometry(
                "step-support:" & flightIndex.ToString() & ":" & stepIndex.ToString() & ":" & stringerIndex.ToString(),
                flight.StringerMark,
                "step-support",
                "Steel")
            component.Solids.Add(CreateBox(
                anchor, directionX, directionY, assembly.StartOffset,
                firstStation, lastStation,
                lateral - assembly.SteelSeatWidth * 0.5, lateral + assembly.SteelSeatWidth * 0.5,
                supportBottom, supportTop))
            ' Stringer top along the seat length. BoundarySegment throws if the seat reaches past
            ' the stringer's boundary.
            Dim polygon = BoundarySegment(upperBoundary, firstStation, lastStation)
            Dim section As New List(Of SectionPoint) From {
                New SectionPoint(firstStation, supportBottom),
                New SectionPoint(lastStation, supportBottom)}
            ' The boundary points are appended in reverse, so the section closes as one loop:
            ' along the plate underside, then back along the stringer top.
            For pointIndex = polygon.Count - 1 To 0 Step -1
                section.Add(polygon(pointIndex))
            Next
            component.Solids.Add(CreateSectionPrism(
                anchor, directionX, directionY, assembly.StartOffset,
                section, lateral, assembly.SteelSeatWebThickness))
            AddComponent(result, component, assembly.SteelDensity)
        Next
    End Sub

    ''' <summary>
    ''' Bottom elevation of a precast stringer relative to its top reference, as a function of local
    ''' station. It is flat at −depth up to the station passed second (the callers pass the upper
    ''' bearing length), slopes linearly down by totalDrop until inclineEnd, and stays flat after
    ''' that. For example, with breaks 0.1 and 1.0, drop 0.45 and depth 0.3, station 0.55 gives
    ''' −0.525.
    ''' </summary>
    Private Shared Function StringerBottom(
        station As Double,
        inclineStart As Double,
        inclineEnd As Double,
        totalDrop As Double,
        depth As Double) As Double

        ' A non-positive slope length is treated as no slope, which avoids dividing by zero.
        If station <= inclineStart OrElse inclineEnd <= inclineStart Then Return -depth
        If station >= inclineEnd Then Return -totalDrop - depth
        Return -depth - totalDrop * (station - inclineStart) / (inclineEnd - inclineStart)
    End Function

    ''' <summary>
    ''' Projects every edge of every face of a component onto the station/elevation plane and traces
    ''' the highest (upper) or lowest envelope of those edges. The result is a polyline sorted by
    ''' station, used as a stringer's top or bottom boundary.
    ''' </summary>
    Private Shared Function ProjectedBoundary(
        component As BridgeConeStairComponentGeometry,
        anchor As BridgeConeDesignPoint,
        directionX As Double,
        directionY As Double,
        startOffset As Double,
        upper As Boolean) As List(Of SectionPoint)

        Dim edges As New List(Of ProjectedEdge)
        ' Station keys are rounded to 8 decimals, so ends that differ only by rounding noise share
        ' one key. The SortedSet keeps them unique and in ascending order.
        Dim tolerantStations As New SortedSet(Of Double)
        For Each solid In component.Solids
            For Each face In solid.Faces
                For vertexIndex = 0 To face.Length - 1
                    Dim firstPoint = solid.Vertices(face(vertexIndex))
                    Dim lastPoint = solid.Vertices(face((vertexIndex + 1) Mod face.Length))
                    Dim edge As New ProjectedEdge(
                        ProjectedStation(firstPoint, anchor, directionX, directionY, startOffset),
                        firstPoint.Z,
                        ProjectedStation(lastPoint, anchor, directionX, directionY, startOffset),
                        lastPoint.Z)
                    edges.Add(edge)
                    ' Both ends of each edge become candidate breakpoints of the envelope.
                    tolerantStations.Add(Math.Round(edge.FirstStation, 8))
                    tolerantStations.Add(Math.Round(edge.LastStation, 8))
                Next
            Next
        Next
        If edges.Count = 0 OrElse tolerantStations.Count = 0 Then _
            Throw New InvalidDataException("Профиль косоура не содержит геометрических рёбер.")
        ' Edges are sorted by their lower station so the sweep below can activate them in order.
        edges.Sort(Function(first, last) first.MinimumStation.CompareTo(last.MinimumStation))
        Dim stations = tolerantStations.ToArray()
        Dim activeEdges As New List(Of ProjectedEdge)
        Dim nextEdge = 0
        Dim values As New List(Of SectionPoint)
        For stationIndex = 0 To stations.Length - 1
            Dim station = stations(stationIndex)
            ' Sweep: edges that start at or before this station become active.
            While nextEdge < edges.Count AndAlso edges(nextEdge).MinimumStation <= station + Tolerance
                activeEdges.Add(edges(nextEdge))
                nextEdge += 1
            End While
            ' Edges that ended before this station are dropped; the others stay active until they
            ' are passed.
            activeEdges.RemoveAll(Function(edge) edge.MaximumStation < station - Tolerance)
            Dim elevation = If(upper, Double.NegativeInfinity, Double.PositiveInfinity)
            For Each edge In activeEdges
                Dim edgeElevation As Double
                ' A vertical edge in projection only counts at its own station, where it
                ' contributes its higher or lower end.
                If Math.Abs(edge.LastStation - edge.FirstStation) <= Tolerance Then
                    If Math.Abs(station - edge.FirstStation) > Tolerance Then Continue For
                    edgeElevation = If(upper,
                        Math.Max(edge.FirstElevation, edge.LastElevation),
                        Math.Min(edge.FirstElevation, edge.LastElevation))
                Else
                    Dim fraction = (station - edge.FirstStation) / (edge.LastStation - edge.FirstStation)
                    edgeElevation = edge.FirstElevation + fraction * (edge.LastElevation - edge.FirstElevation)
                End If
                ' Keeps the highest elevation of all active edges for the upper envelope, or the
                ' lowest for the lower one.
                elevation = If(upper, Math.Max(elevation, edgeElevation), Math.Min(elevation, edgeElevation))
            Next
            If Not IsFinite(elevation) Then _
                Throw New InvalidDataException("Не удалось определить фактическую границу косоура.")
            ' Elevations are rounded like the stations, so near-equal results compare equal in
            ' RemoveCollinear.
            values.Add(New SectionPoint(station, Math.Round(elevation, 8)))
            ' Between two stations, the envelope may switch from one edge to another where two
            ' sloped edges cross; those crossing points are added here.
            If stationIndex < stations.Length - 1 Then
                AddEnvelopeSwitches(
                    values, activeEdges, station, stations(stationIndex + 1), upper)
            End If
        Next
        ' Straight runs are merged so the boundary keeps only its real corners.
        Return RemoveCollinear(values)
    End Function

    ''' <summary>
    ''' Finds the crossings where the envelope changes edge inside one interval between stations. No
    ''' edge ends within the interval, so every edge spanning its midpoint spans it fully. The
    ''' envelope is then the hull of those edges' lines.
    ''' </summary>
    Private Shared Sub AddEnvelopeSwitches(
        values As List(Of SectionPoint),
        activeEdges As List(Of ProjectedEdge),
        firstStation As Double,
        lastStation As Double,
        upper As Boolean)

        If lastStation - firstStation <= Tolerance Then Return
        ' Only edges that span the midpoint count; vertical edges are skipped because they have no
        ' slope.
        Dim testStation = (firstStation + lastStation) * 0.5
        ' For the upper envelope the lines are negated, so the same lower-envelope routine
        ' computes −max, and the sign restores the elevation at the end.
        Dim sign = If(upper, -1.0, 1.0)
        Dim lines As New List(Of ProjectedLine)
        For Each edge In activeEdges
            If Math.Abs(edge.LastStation - edge.FirstStation) <= Tolerance OrElse
                testStation < edge.MinimumStation OrElse testStation > edge.MaximumStation Then Continue For
            Dim slope = (edge.LastElevation - edge.FirstElevation) / (edge.LastStation - edge.FirstStation)
            lines.Add(New ProjectedLine(
                sign * slope,
                sign * (edge.FirstElevation - slope * edge.FirstStation)))
        Next
        ' With a single line the envelope cannot switch.
        If lines.Count < 2 Then Return
        lines = lines.OrderByDescending(Function(item) item.Slope).
            ThenBy(Function(item) item.Intercept).ToList()
        ' Of lines with equal slope only the first, with the lowest intercept, is kept; it alone
        ' can lie on the lower envelope.
        Dim uniqueLines As New List(Of ProjectedLine)
        For Each line In lines
            If uniqueLines.Count > 0 AndAlso
                Math.Abs(uniqueLines(uniqueLines.Count - 1).Slope - line.Slope) <= Tolerance Then Continue For
            uniqueLines.Add(line)
        Next
        ' Lower envelope of lines sorted by descending slope: each new line becomes lowest beyond
        ' its crossing with the previous hull line.
        Dim hull As New List(Of ProjectedLine)
        Dim breakpoints As New List(Of Double)
        For Each line In uniqueLines
            Dim breakpoint = Double.NegativeInfinity
            While hull.Count > 0
                Dim lastLine = hull(hull.Count - 1)
                ' Crossing station of two lines, from m1·x + b1 = m2·x + b2.
                breakpoint = (line.Intercept - lastLine.Intercept) / (lastLine.Slope - line.Slope)
                If hull.Count = 1 OrElse breakpoint > breakpoints(breakpoints.Count - 1) + Tolerance Then Exit While
                hull.RemoveAt(hull.Count - 1)
                breakpoints.RemoveAt(breakpoints.Count - 1)
            End While
            If hull.Count = 0 Then breakpoint = Double.NegativeInfinity
            hull.Add(line)
            breakpoints.Add(breakpoint)
        Next
        ' Only crossings strictly inside the interval are added; those at the ends coincide with
        ' the swept stations already added.
        For hullIndex = 1 To breakpoints.Count - 1
            Dim switchStation = breakpoints(hullIndex)
            If switchStation <= firstStation + Tolerance OrElse
                switchStation >= lastStation - Tolerance Then Continue For
            ' The first hull line has no crossing, so hull index i pairs with the crossing where
            ' line i takes over.
            Dim switchElevation = sign * (hull(hullIndex).Slope * switchStation + hull(hullIndex).Intercept)
            values.Add(New SectionPoint(
                Math.Round(switchStation, 8), Math.Round(switchElevation, 8)))
        Next
    End Sub

    ''' <summary>
    ''' Inverse of Point along the stair axis: the dot product of the offset from the anchor with
    ''' the unit direction, less StartOffset. The result is in the same station units the builders
    ''' use.
    ''' </summary>
    Private Shared Function ProjectedStation(
        point As BridgeConeDesignPoint,
        anchor As BridgeConeDesignPoint,
        directionX As Double,
        directionY As Double,
        startOffset As Double) As Double

        Return (point.X - anchor.X) * directionX + (point.Y - anchor.Y) * directionY - startOffset
    End Function

    ''' <summary>
    ''' Drops consecutive duplicates within the tolerance and removes middle points that lie on a
    ''' straight line. For example, (0, 0), (1, −1), (2, −2) becomes (0, 0), (2, −2).
    ''' </summary>
    Private Shared Function RemoveCollinear(values As List(Of SectionPoint)) As List(Of SectionPoint)
        Dim result As New List(Of SectionPoint)
        For Each item In values
            If result.Count > 0 AndAlso Math.Abs(result(result.Count - 1).Station - item.Station) <= Tolerance AndAlso
                Math.Abs(result(result.Count - 1).Elevation - item.Elevation) <= Tolerance Then Continue For
            Do While result.Count >= 2
                Dim a = result(result.Count - 2)
                Dim b = result(result.Count - 1)
                ' A cross product close to zero means the last kept point lies on the line from
                ' its predecessor to the new point, so it is removed and the check repeats further
                ' back.
                If Math.Abs((b.Station - a.Station) * (item.Elevation - b.Elevation) -
                    (b.Elevation - a.Elevation) * (item.Station - b.Station)) <= 0.0000001 Then
                    result.RemoveAt(result.Count - 1)
                Else
                    Exit Do
                End If
            Loop
            result.Add(item)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Stations at which to sample the boundary over [firstStation, lastStation]: both ends plus
    ''' every boundary vertex in between, sorted and deduplicated.
    ''' </summary>
    Private Shared Function BoundaryStations(
        boundary As List(Of SectionPoint),
        firstStation As Double,
        lastStation As Double) As List(Of Double)

        Dim result As New SortedSet(Of Double) From {
            Math.Round(firstStation, 8),
            Math.Round(lastStation, 8)}
        For Each item In boundary
            If item.Station >= firstStation - Tolerance AndAlso item.Station <= lastStation + Tolerance Then _
                result.Add(item.Station)
        Next
        Return result.ToList()
    End Function

    ''' <summary>
    ''' Samples the boundary at those stations to give the polyline under a seat. A station outside
    ''' the boundary is rejected, not extrapolated.
    ''' </summary>
    Private Shared Function BoundarySegment(
        boundary As List(Of SectionPoint),
        firstStation As Double,
        lastStation As Double) As List(Of SectionPoint)

        Return BoundaryStations(boundary, firstStation, lastStation).Select(
            Function(station)
                Dim elevation = BoundaryElevation(boundary, station)
                If Not IsFinite(elevation) Then _
                    Throw New InvalidDataException("Опора ступени выходит за фактическую границу косоура.")
                Return New SectionPoint(station, elevation)
            End Function).ToList()
    End Function

    ''' <summary>
    ''' Linear interpolation on the first boundary segment whose station range contains the station,
    ''' with the tolerance.
    ''' </summary>
    Private Shared Function BoundaryElevation(boundary As List(Of SectionPoint), station As Double) As Double
        For index = 0 To boundary.Count - 2
            Dim first = boundary(index)
            Dim last = boundary(index + 1)
            If station < first.Station - Tolerance OrElse station > last.Station + Tolerance Then Continue For
            ' On a vertical step in the boundary the higher elevation is returned.
            If Math.Abs(last.Station - first.Station) <= Tolerance Then Return Math.Max(first.Elevation, last.Elevation)
            Dim fraction = (station - first.Station) / (last.Station - first.Station)
            Return first.Elevation + fraction * (last.Elevation - first.Elevation)
        Next
        ' NaN signals a station outside the boundary; callers check it with IsFinite, or it drops
        ' out of Math.Max.
        Return Double.NaN
    End Function

    ''' <summary>
    ''' Adds a landing as one slab, or as one slab per designed material piece. The slab width comes
    ''' from the designed segment when there is one. Steel landings also get a perimeter frame.
    ''' </summary>
    Private Shared Sub AddPlatform(
        result As BridgeConeStairGeometryResult,
        stair As BridgeConeStairDesignParameters,
        assembly As BridgeConeStairAssemblyParameters,
        anchor As BridgeConeDesignPoint,
        directionX As Double,
        directionY As Double,
        index As Integer,
        platform As BridgeConeStairAssemblyPlatformParameters,
        designedSegment As BridgeConeStairCompiledProfileSegment)

        Dim material = If(stair.ConstructionType = BridgeConeStairConstructionType.Steel, "Steel", "Concrete")
        Dim platformWidth = If(designedSegment Is Nothing, stair.Width, designedSegment.Width)
        ' A designed segment without material pieces still produces a single slab, but with the
        ' designed width.
        If designedSegment Is Nothing OrElse designedSegment.MaterialPieces Is Nothing Then
            Dim component As New BridgeConeStairComponentGeometry(
                "platform:" & index.ToString(), platform.Mark, "platform", material)
            component.Solids.Add(CreateBox(
                anchor, directionX, directionY, assembly.StartOffset,
                platform.StartStation, platform.StartStation + platform.Length,
                -platformWidth * 0.5, platformWidth * 0.5,
                platform.TopElevation - platform.Thickness, platform.TopElevation))
            AddComponent(result, component, assembly.SteelDensity)
        Else
            ' Each piece is placed relative to the platform start and spans the whole slab width
            ' and thickness.
            For Each piece In designedSegment.MaterialPieces
                Dim pieceStart = platform.StartStation + piece.StartOffset
                Dim component As New BridgeConeStairComponentGeometry(
                    "platform:" & index.ToString() & ":piece:" & piece.Id,
                    piece.Mark,
                    "platform",
                    material)
                component.Solids.Add(CreateBox(
                    anchor, directionX, directionY, assembly.StartOffset,
                    pieceStart, pieceStart + piece.Length,
                    -platformWidth * 0.5, platformWidth * 0.5,
                    platform.TopElevation - platform.Thickness, platform.TopElevation))
                AddComponent(result, component, assembly.SteelDensity)
            Next
        End If
        ' The frame uses the same width as the slab, so it follows a designed landing width.
        If stair.ConstructionType = BridgeConeStairConstructionType.Steel Then
            AddPlatformFrame(
                result, assembly, anchor, directionX, directionY,
                index, platform, platformWidth)
        End If
    End Sub

    ''' <summary>
    ''' Frames a steel landing with two side members and two end members, all hanging with their
    ''' axis half a profile height below the slab underside.
    ''' </summary>
    Private Shared Sub AddPlatformFrame(
        result As BridgeConeStairGeometryResult,
        assembly As BridgeConeStairAssemblyParameters,
        anchor As BridgeConeDesignPoint,
        directionX As Double,
        directionY As Double,
        platformIndex As Integer,
        platform As BridgeConeStairAssemblyPlatformParameters,
        effectiveWidth As Double)

        ' The frame's top face touches the underside of the slab.
        Dim lateralElevation = platform.TopElevation - platform.Thickness -
            assembly.PlatformFrameProfile.Height * 0.5
        ' Side members are centred half a frame width inside each slab edge, so their outer faces
        ' are flush with the edges.
        Dim lateralPositions = {
            -effectiveWidth * 0.5 + assembly.PlatformFrameProfile.Width * 0.5,
            effectiveWidth * 0.5 - assembly.PlatformFrameProfile.Width * 0.5}
        For lateralIndex = 0 To lateralPositions.Length - 1
            Dim component As New BridgeConeStairComponentGeometry(
                "platform-frame:" & platformIndex.ToString() & ":side:" & lateralIndex.ToString(),
                platform.Mark,
                "platform-frame",
                "Steel")
            component.Solids.AddRange(CreateProfileMember(
                anchor, directionX, directionY, assembly.StartOffset,
                New LocalPoint(platform.StartStation + assembly.PlatformFrameProfile.Width,
                               lateralPositions(lateralIndex), lateralElevation),
                New LocalPoint(platform.StartStation + platform.Length - assembly.PlatformFrameProfile.Width,
                               lateralPositions(lateralIndex), lateralElevation),
                assembly.PlatformFrameProfile))
            AddComponent(result, component, assembly.SteelDensity)
        Next
        ' End members span the full width and are centred half a frame width inside each end. The
        ' side members run between them: for a length of 3 and a frame width of 0.1, sides run
        ' from 0.1 to 2.9 and ends sit at 0.05 and 2.95.
        For endIndex = 0 To 1
            Dim endStation = If(
                endIndex = 0,
                platform.StartStation + assembly.PlatformFrameProfile.Width * 0.5,
                platform.StartStation + platform.Length - assembly.PlatformFrameProfile.Width * 0.5)
            Dim component As New BridgeConeStairComponentGeometry(
                "platform-frame:" & platformIndex.ToString() & ":end:" & endIndex.ToString(),
                platform.Mark,
                "platform-frame",
                "Steel")
            component.Solids.AddRange(CreateProfileMember(
                anchor, directionX, directionY, assembly.StartOffset,
                New LocalPoint(endStation, -effectiveWidth * 0.5, lateralElevation),
                New LocalPoint(endStation, effectiveWidth * 0.5, lateralElevation),
                assembly.PlatformFrameProfile))
            AddComponent(result, component, assembly.SteelDensity)
        Next
    End Sub

    ''' <summary>
    ''' Adds support footings, posts and base plates placed by designed records to a result that is
    ''' already built. It uses the result's stored anchor and direction with a start offset of 0, so
    ''' record stations are measured from the anchor. Each component is checked before it is added,
    ''' and the concrete volume is recomputed afterwards.
    ''' </summary>
    Friend Shared Sub AppendDesignedSupports(
        result As BridgeConeStairGeometryResult,
        stair As BridgeConeStairDesignParameters,
        assembly As BridgeConeStairAssemblyParameters,
        records As IList(Of BridgeConeStairDesignedSupportBuildRecord))

        If result Is Nothing Then Throw New ArgumentNullException(NameOf(result))
        If stair Is Nothing Then Throw New ArgumentNullException(NameOf(stair))
        If assembly Is Nothing Then Throw New ArgumentNullException(NameOf(assembly))
        ' Nothing to add means the result, including its concrete volume, is left as it is.
        If records Is Nothing OrElse records.Count = 0 Then Return
        Dim anchor = result.Anchor
        For Each record In records
            Dim support = record.Source
            Dim footing As New BridgeConeStairComponentGeometry(
                "footing:" & support.Id, support.Mark, "footing", "Concrete")
            footing.Solids.Add(CreateLateralFrustum(
                anchor, result.DirectionX, result.DirectionY, 0.0,
                record.Station, record.Lateral, record.FootingBottomElevation,
                support.FootingHeight, support.FootingBottomLength, support.FootingBottomWidth,
                support.FootingTopLength, support.FootingTopWidth))
            ' Footings are always concrete, so they are checked with ConcreteDensity.
            ValidateDesignedSupportComponent(footing, ConcreteDensity)
            AddComponent(result, footing, assembly.SteelDensity)
            If support.HasPost Then
                Dim firstElevation = record.FootingTopElevation
                ' On steel stairs the post starts on top of a base plate of the support's own
                ' thickness.
                If stair.ConstructionType = BridgeConeStairConstructionType.Steel Then _
                    firstElevation += support.BasePlateThickness
                Dim post As New BridgeConeStairComponentGeometry(
                    "support:" & support.Id, support.Mark, "support",
                    If(stair.ConstructionType = BridgeConeStairConstructionType.Steel, "Steel", "Concrete"))
                post.Solids.AddRange(CreateProfileMember(
                    anchor, result.DirectionX, result.DirectionY, 0.0,
                    New LocalPoint(record.Station, record.Lateral, firstElevation),
                    New LocalPoint(record.Station, record.Lateral, firstElevation + support.PostHeight),
                    support.PostSection))
                ValidateDesignedSupportComponent(
                    post,
                    If(post.Material = "Steel", assembly.SteelDensity, ConcreteDensity))
                AddComponent(result, post, assembly.SteelDensity)
                If stair.ConstructionType = BridgeConeStairConstructionType.Steel Then
                    Dim basePlate As New BridgeConeStairComponentGeometry(
                        "base-plate:" & support.Id, support.Mark, "base-plate", "Steel")
                    basePlate.Solids.Add(CreateBox(
                        anchor, result.DirectionX, result.DirectionY, 0.0,
                        record.Station - support.BasePlateLength * 0.5,
                        record.Station + support.BasePlateLength * 0.5,
                        record.Lateral - support.BasePlateWidth * 0.5,
                        record.Lateral + support.BasePlateWidth * 0.5,
                        record.FootingTopElevation,
                        record.FootingTopElevation + support.BasePlateThickness))
                    ValidateDesignedSupportComponent(basePlate, assembly.SteelDensity)
                    AddComponent(result, basePlate, assembly.SteelDensity)
                End If
            End If
        Next
        ' Recomputed from scratch, so body wedges, together with all concrete components including
        ' the new footings, make up the total.
        result.ConcreteVolume = result.BodyWedges.Sum(Function(item) item.Volume) +
            result.Components.Where(Function(item) item.Material = "Concrete").Sum(Function(item) item.Volume)
    End Sub

    ''' <summary>
    ''' Rejects a designed support component whose geometry cannot produce a valid mass: missing
    ''' solids, non-positive or non-finite volumes, non-finite vertices, faces whose vertices are
    ''' all collinear, or a total mass that overflows.
    ''' </summary>
    Private Shared Sub ValidateDesignedSupportComponent(component As BridgeConeStairComponentGeometry, density As Double)
        If component Is Nothing OrElse component.Solids Is Nothing OrElse
            component.Solids.Count = 0 Then _
            Throw New InvalidDataException("Геометрия проектной опоры не содержит тел.")
        If Not IsFinite(density) OrElse density <= 0.0 Then _
            Throw New InvalidDataException("Плотность материала проектной опоры недопустима.")

        Dim volume = 0.0
        For Each solid In component.Solids
            If solid Is Nothing OrElse Not IsFinite(solid.Volume) OrElse solid.Volume <= 0.0 Then _
                Throw New InvalidDataException("Объём тела проектной опоры недопустим.")
            For Each vertex In solid.Vertices
                If Not IsFinite(vertex.X) OrElse Not IsFinite(vertex.Y) OrElse Not IsFinite(vertex.Z) Then _
                    Throw New InvalidDataException("Координаты тела проектной опоры недопустимы.")
            Next
            For Each face In solid.Faces
                If Not HasNonCollinearVertices(solid, face) Then _
                    Throw New InvalidDataException("Грань тела проектной опоры вырождена.")
            Next
            volume += solid.Volume
            If Not IsFinite(volume) Then _
                Throw New InvalidDataException("Суммарный объём проектной опоры недопустим.")
        Next
        If Not IsFinite(volume * density) Then _
            Throw New InvalidDataException("Масса проектной опоры недопустима.")
    End Sub

    ''' <summary>
    ''' A face is accepted when any three of its vertices are not collinear; every triple is tried,
    ''' so one degenerate corner does not fail the face.
    ''' </summary>
    Private Shared Function HasNonCollinearVertices(solid As BridgeConeStairSolidGeometry, face As Integer()) As Boolean
        If face Is Nothing OrElse face.Length < 3 Then Return False
        For first = 0 To face.Length - 3
            Dim firstPoint = solid.Vertices(face(first))
            For second As Integer = first + 1 To face.Length - 2
                Dim secondPoint = solid.Vertices(face(second))
                For third = second + 1 To face.Length - 1
                    Dim thirdPoint = solid.Vertices(face(third))
                    If NonCollinear(firstPoint, secondPoint, thirdPoint) Then Return True
                Next
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' Tests three points for non-collinearity through the cross product of the two edge vectors
    ''' from the first point. Collinear points such as (0, 0, 0), (1, 0, 0), (2, 0, 0) give a zero
    ''' cross product.
    ''' </summary>
    Private Shared Function NonCollinear(
        first As BridgeConeDesignPoint,
        second As BridgeConeDesignPoint,
        third As BridgeConeDesignPoint) As Boolean

        Dim firstX = second.X - first.X
        Dim firstY = second.Y - first.Y
        Dim firstZ = second.Z - first.Z
        Dim secondX = third.X - first.X
        Dim secondY = third.Y - first.Y
        Dim secondZ = third.Z - first.Z
        ' Dividing by the largest component keeps the products within range, both for tiny and for
        ' huge coordinates. Coincident points give a scale of 0 and count as collinear.
        Dim largestScale = Math.Max(
            Math.Max(Math.Max(Math.Abs(firstX), Math.Abs(firstY)), Math.Abs(firstZ)),
            Math.Max(Math.Max(Math.Abs(secondX), Math.Abs(secondY)), Math.Abs(secondZ)))
        If Not IsFinite(largestScale) OrElse largestScale <= 0.0 Then Return False

        firstX /= largestScale
        firstY /= largestScale
        firstZ /= largestScale
        secondX /= largestScale
        secondY /= largestScale
        secondZ /= largestScale
        ' Any nonzero component of the cross product means the points span a plane.
        Dim crossX = firstY * secondZ - firstZ * secondY
        Dim crossY = firstZ * secondX - firstX * secondZ
        Dim crossZ = firstX * secondY - firstY * secondX
        Return IsFinite(crossX) AndAlso IsFinite(crossY) AndAlso
            IsFinite(crossZ) AndAlso (crossX <> 0.0 OrElse crossY <> 0.0 OrElse crossZ <> 0.0)
    End Function

    ''' <summary>
    ''' Adds an assembly support: a concrete footing frustum on the stair axis, and optionally a
    ''' post on top of it. The post is a steel profile standing on a base plate, or a concrete box.
    ''' </summary>
    Private Shared Sub AddSupport(
        result As BridgeConeStairGeometryResult,
        stair As BridgeConeStairDesignParameters,
        assembly As BridgeConeStairAssemblyParameters,
        anchor As BridgeConeDesignPoint,
        directionX As Double,
        directionY As Double,
        index As Integer,
        support As BridgeConeStairAssemblySupportParameters)

        Dim footing As New BridgeConeStairComponentGeometry(
            "footing:" & index.ToString(), support.Mark, "footing", "Concrete")
        footing.Solids.Add(CreateFrustum(
            anchor, directionX, directionY, assembly.StartOffset,
            support.Station, support.FootingBottomElevation, support.FootingHeight,
            support.FootingBottomLength, support.FootingBottomWidth,
            support.FootingTopLength, support.FootingTopWidth))
        AddComponent(result, footing, assembly.SteelDensity)
        If Not support.HasPost Then Return

        ' Posts start on the footing top; steel posts start one base plate thickness higher so the
        ' plate fits beneath them.
        Dim footingTopElevation = support.FootingBottomElevation + support.FootingHeight
        Dim firstPostElevation = footingTopElevation
        Dim post As New BridgeConeStairComponentGeometry(
            "support:" & index.ToString(), support.Mark, "support",
            If(stair.ConstructionType = BridgeConeStairConstructionType.Steel, "Steel", "Concrete"))
        ' A vertical profile member, in which CreateOrientedBox aligns the section width with the
        ' station and the section height with the lateral direction.
        If stair.ConstructionType = BridgeConeStairConstructionType.Steel Then
            firstPostElevation += assembly.BasePlateThickness
            post.Solids.AddRange(CreateProfileMember(
                anchor, directionX, directionY, assembly.StartOffset,
                New LocalPoint(support.Station, 0, firstPostElevation),
                New LocalPoint(support.Station, 0, firstPostElevation + support.PostHeight),
                assembly.SupportProfile))
        Else
            ' A concrete post has PostDepth along the station and PostWidth across.
            post.Solids.Add(CreateBox(
                anchor, directionX, directionY, assembly.StartOffset,
                support.Station - support.PostDepth * 0.5,
                support.Station + support.PostDepth * 0.5,
                -support.PostWidth * 0.5, support.PostWidth * 0.5,
                firstPostElevation, firstPostElevation + support.PostHeight))
        End If
        AddComponent(result, post, assembly.SteelDensity)

        ' The base plate sits between the footing top and the post bottom.
        If stair.ConstructionType = BridgeConeStairConstructionType.Steel Then
            Dim basePlate As New BridgeConeStairComponentGeometry(
                "base-plate:" & index.ToString(), support.Mark, "base-plate", "Steel")
            basePlate.Solids.Add(CreateBox(
                anchor, directionX, directionY, assembly.StartOffset,
                support.Station - assembly.BasePlateLength * 0.5,
                support.Station + assembly.BasePlateLength * 0.5,
                -assembly.BasePlateWidth * 0.5, assembly.BasePlateWidth * 0.5,
                footingTopElevation, footingTopElevation + assembly.BasePlateThickness))
            AddComponent(result, basePlate, assembly.SteelDensity)
        End If
    End Sub

    ''' <summary>
    ''' Adds a bearing beam as a box centred on the stair axis, hanging Depth below its
    ''' TopElevation.
    ''' </summary>
    Private Shared Sub AddBearingBeam(
        result As BridgeConeStairGeometryResult,
        stair As BridgeConeStairDesignParameters,
        assembly As BridgeConeStairAssemblyParameters,
        anchor As BridgeConeDesignPoint,
        directionX As Double,
        directionY As Double,
        index As Integer,
        beam As BridgeConeStairAssemblyBearingBeamParameters)

        Dim material = If(stair.ConstructionType = BridgeConeStairConstructionType.Steel, "Steel", "Concrete")
        Dim component As New BridgeConeStairComponentGeometry(
            "bearing:" & index.ToString(), beam.Mark, "bearing", material)
        component.Solids.Add(CreateBox(
            anchor, directionX, directionY, assembly.StartOffset,
            beam.StartStation, beam.StartStation + beam.Length,
            -beam.Width * 0.5, beam.Width * 0.5,
            beam.TopElevation - beam.Depth, beam.TopElevation))
        AddComponent(result, component, assembly.SteelDensity)
    End Sub

    ''' <summary>
    ''' Builds handrails, posts and infill bars on each requested side for every flight, platform
    ''' and designed width change. Handrails are added at once. Posts and infills are first
    ''' collected as candidates, then overlapping ones are removed, with posts taking precedence
    ''' over infills and platform posts over flight posts.
    ''' </summary>
    Private Shared Sub AddRails(
        result As BridgeConeStairGeometryResult,
        stair As BridgeConeStairDesignParameters,
        assembly As BridgeConeStairAssemblyParameters,
        anchor As BridgeConeDesignPoint,
        directionX As Double,
        directionY As Double,
        compiled As BridgeConeStairCompiledProfile)

        If stair.HandrailSide = BridgeConeStairHandrailSide.None Then Return
        ' Side signs: −1 for Left and +1 for Right, applied to lateral offsets. Positive lateral
        ' lies 90° counterclockwise from the stair direction in plan (see Point).
        Dim sides As New List(Of Double)
        If stair.HandrailSide = BridgeConeStairHandrailSide.Left OrElse
            stair.HandrailSide = BridgeConeStairHandrailSide.Both Then sides.Add(-1.0)
        If stair.HandrailSide = BridgeConeStairHandrailSide.Right OrElse
            stair.HandrailSide = BridgeConeStairHandrailSide.Both Then sides.Add(1.0)
        ' Maps each compiled segment index to its ordinal among landings, or −1 for flights. This
        ' lets wing rails be named after the landing they belong to.
        Dim landingIndexBySegment As Integer()
        If compiled Is Nothing Then
            landingIndexBySegment = Nothing
        Else
            landingIndexBySegment = New Integer(compiled.Segments.Count - 1) {}
            Dim landingIndex = 0
            For segmentIndex = 0 To compiled.Segments.Count - 1
                landingIndexBySegment(segmentIndex) = -1
                If compiled.Segments(segmentIndex).Kind =
                    BridgeConeStairDesignedSegmentKind.Landing Then
                    landingIndexBySegment(segmentIndex) = landingIndex
                    landingIndex += 1
                End If
            Next
        End If

        ' Each side gathers its own candidates, so posts are only compared against posts on the
        ' same side.
        For Each sideSign In sides
            Dim lateral = sideSign * stair.Width * 0.5
            Dim verticalCandidates As New List(Of VerticalRailCandidate)
            Dim infillCandidates As New List(Of VerticalRailCandidate)

            ' Tracks the flight start elevation the same way BuildCore does, so rails follow the
            ' same descending flights.
            Dim currentElevation = assembly.TopElevation
            For flightIndex = 0 To assembly.Flights.Count - 1
                Dim flight = assembly.Flights(flightIndex)
                Dim run = flight.StepCount * flight.TreadSpacing
                Dim drop = flight.StepCount * flight.RiserHeight
                AddRailMember(
                    result, assembly, anchor, directionX, directionY,
                    "rail-handrail:flight:" & flightIndex.ToString() & ":" & SideKey(sideSign),
                    "rail-handrail",
                    New LocalPoint(flight.StartStation, lateral, currentElevation + stair.HandrailHeight),
                    New LocalPoint(
                        flight.StartStation + run, lateral,
                        currentElevation - drop + stair.HandrailHeight),
                    assembly.HandrailProfile)
                ' At least one interval, so short runs still get posts at both ends. For example,
                ' a run of 2.7 with spacing 1.2 gives 3 intervals and posts at 0, 0.9, 1.8 and
                ' 2.7.
                Dim postIntervals = Math.Max(1, CInt(Math.Ceiling(run / stair.PostSpacing)))
                For postIndex = 0 To postIntervals
                    Dim station = run * postIndex / postIntervals
                    ' The post stands on the tread covering its station. At station 0.45 with
                    ' spacing 0.3, ceil(1.5) − 1 = 1 gives step 1. Station 0 clamps to step 0, and
                    ' a station exactly on a step edge belongs to the step before it.
                    Dim tread = Math.Max(
                        0,
                        Math.Min(
                            flight.StepCount - 1,
                            CInt(Math.Ceiling(station / flight.TreadSpacing - Tolerance)) - 1))
                    Dim topElevation = currentElevation - (tread + 1) * flight.RiserHeight
                    ' The post top follows the sloped handrail, which runs HandrailHeight above a
                    ' straight line from the flight start to its end elevation.
                    Dim railTopElevation =
                        currentElevation - drop * station / run + stair.HandrailHeight
                    verticalCandidates.Add(New VerticalRailCandidate(
                        "rail-post:flight:" & flightIndex.ToString() & ":" & SideKey(sideSign) & ":" & postIndex.ToString(),
                        "rail-post",
                        New LocalPoint(flight.StartStation + station, lateral, topElevation),
                        New LocalPoint(flight.StartStation + station, lateral, railTopElevation),
                        assembly.PostProfile))
                Next
                ' Infill bars for this flight use the same tread and rail rules as the posts.
                AddInfillCandidates(
                    infillCandidates, assembly, flightIndex, sideSign, lateral,
                    flight.StartStation, run, currentElevation, drop,
                    stair.HandrailHeight, flight.RiserHeight, flight.TreadSpacing)
                currentElevation -= drop
            Next

            ' Platform rails are level at HandrailHeight above the platform top, along the
            ' platform edge.
            For platformIndex = 0 To assembly.Platforms.Count - 1
                Dim platform = assembly.Platforms(platformIndex)
                ' With a compiled profile the rail follows the designed landing width, so it can
                ' stand wider or narrower than the stair.
                Dim platformWidth = If(compiled Is Nothing, stair.Width,
                    DesignedLandingSegment(compiled, platformIndex).Width)
                Dim platformLateral = sideSign * platformWidth * 0.5
                AddRailMember(
                    result, assembly, anchor, directionX, directionY,
                    "rail-handrail:platform:" & platformIndex.ToString() & ":" & SideKey(sideSign),
                    "rail-handrail",
                    New LocalPoint(
                        platform.StartStation, platformLateral,
                        platform.TopElevation + stair.HandrailHeight),
                    New LocalPoint(
                        platform.StartStation + platform.Length, platformLateral,
                        platform.TopElevation + stair.HandrailHeight),
                    assembly.HandrailProfile)
                ' Same interval rule as on flights: evenly spaced posts, ends included.
                Dim postIntervals = Math.Max(1, CInt(Math.Ceiling(platform.Length / stair.PostSpacing)))
                For postIndex = 0 To postIntervals
                    Dim station = platform.Length * postIndex / postIntervals
                    verticalCandidates.Add(New VerticalRailCandidate(
                        "rail-post:platform:" & platformIndex.ToString() & ":" & SideKey(sideSign) & ":" & postIndex.ToString(),
                        "rail-post",
                        New LocalPoint(platform.StartStation + station, platformLateral, platform.TopElevation),
                        New LocalPoint(
                            platform.StartStation + station, platformLateral,
                            platform.TopElevation + stair.HandrailHeight),
                        assembly.PostProfile))
                Next
                ' Infills are evenly spaced strictly inside the platform length: intervals bars at
                ' Length × i / (intervals + 1). For example, a length of 1.0 with spacing 0.12
                ' gives 8 bars every 1/9.
                Dim infillIntervals = Math.Max(1, CInt(Math.Floor(platform.Length / assembly.InfillSpacing)))
                For infillIndex = 1 To infillIntervals
                    Dim station = platform.Length * infillIndex / (infillIntervals + 1)
                    infillCandidates.Add(New VerticalRailCandidate(
                        "rail-infill:platform:" & platformIndex.ToString() & ":" & SideKey(sideSign) & ":" & infillIndex.ToString(),
                        "rail-infill",
                        New LocalPoint(platform.StartStation + station, platformLateral, platform.TopElevation),
                        New LocalPoint(
                            platform.StartStation + station, platformLateral,
                            platform.TopElevation + stair.HandrailHeight),
                        assembly.InfillProfile))
                Next
            Next

            ' Where consecutive compiled segments differ in width, a transverse rail closes the
            ' step in the edge at the node where the later segment begins.
            If compiled IsNot Nothing Then
                For wingIndex = 1 To compiled.Segments.Count - 1
                    Dim firstSegment = compiled.Segments(wingIndex - 1)
                    Dim lastSegment = compiled.Segments(wingIndex)
                    If Math.Abs(firstSegment.Width - lastSegment.Width) <= Tolerance Then Continue For
                    ' The wider of the two segments owns the wing and must be a landing; otherwise
                    ' the transition is rejected.
                    Dim platformSegmentIndex =
                        If(firstSegment.Width > lastSegment.Width, wingIndex - 1, wingIndex)
                    Dim landingItemIndex = landingIndexBySegment(platformSegmentIndex)
                    If landingItemIndex < 0 Then _
                        Throw New InvalidDataException("Переход ширины должен принадлежать площадке.")
                    ' The wing stands at the start node of the later segment, at that node's
                    ' walking elevation.
                    Dim node = compiled.Nodes(lastSegment.StartNodeIndex)
                    Dim firstLateral = sideSign * firstSegment.Width * 0.5
                    Dim lastLateral = sideSign * lastSegment.Width * 0.5
                    Dim offset = Math.Abs(lastLateral - firstLateral)
                    Dim postIntervals = Math.Max(1, CInt(Math.Ceiling(offset / stair.PostSpacing)))
                    AddRailMember(
                        result, assembly, anchor, directionX, directionY,
                        "rail-handrail:platform:" & landingItemIndex.ToString() &
                            ":wing:" & wingIndex.ToString() & ":" & SideKey(sideSign),
                        "rail-handrail",
                        New LocalPoint(
                            node.Station, firstLateral,
                            node.WalkingElevation + stair.HandrailHeight),
                        New LocalPoint(
                            node.Station, lastLateral,
                            node.WalkingElevation + stair.HandrailHeight),
                        assembly.HandrailProfile)
                    ' Only internal posts are added; the end points of the wing are not given
                    ' posts here.
                    For postIndex = 1 To postIntervals - 1
                        Dim fraction = CDbl(postIndex) / postIntervals
                        Dim postLateral = firstLateral + (lastLateral - firstLateral) * fraction
                        verticalCandidates.Add(New VerticalRailCandidate(
                            "rail-post:platform:" & landingItemIndex.ToString() &
                                ":wing:" & wingIndex.ToString() & ":" &
                                SideKey(sideSign) & ":" & postIndex.ToString(),
                            "rail-post",
                            New LocalPoint(node.Station, postLateral, node.WalkingElevation),
                            New LocalPoint(
                                node.Station, postLateral,
                                node.WalkingElevation + stair.HandrailHeight),
                            assembly.PostProfile))
                    Next
                    ' Infills are also internal only, with at least one interval, so a short wing
                    ' may get none.
                    Dim infillIntervals = Math.Max(1, CInt(Math.Ceiling(offset / assembly.InfillSpacing)))
                    For infillIndex = 1 To infillIntervals - 1
                        Dim fraction = CDbl(infillIndex) / infillIntervals
                        Dim infillLateral = firstLateral + (lastLateral - firstLateral) * fraction
                        infillCandidates.Add(New VerticalRailCandidate(
                            "rail-infill:platform:" & landingItemIndex.ToString() &
                                ":wing:" & wingIndex.ToString() & ":" &
                                SideKey(sideSign) & ":" & infillIndex.ToString(),
                            "rail-infill",
                            New LocalPoint(node.Station, infillLateral, node.WalkingElevation),
                            New LocalPoint(
                                node.Station, infillLateral,
                                node.WalkingElevation + stair.HandrailHeight),
                            assembly.InfillProfile))
                    Next
                Next
            End If
            ' Posts are resolved first, then infills are resolved against the kept posts, so an
            ' infill that collides with any post is dropped.
            Dim resolvedPosts = ResolveVerticalRailCandidates(verticalCandidates, Nothing)
            Dim resolvedInfill = ResolveVerticalRailCandidates(infillCandidates, resolvedPosts)
            For Each item In resolvedPosts.Concat(resolvedInfill)
                AddRailMember(
                    result, assembly, anchor, directionX, directionY,
                    item.Id, item.Role, item.First, item.Last, item.Section)
            Next
        Next
    End Sub

    Private Shared Sub AddInfillCandidates(
        target As List(Of VerticalRailCandidate),
        assembly As BridgeConeStairAssemblyParameters,
        flightIndex As Integer,
        sideSign As Double,
        lateral As Double,
        startStation As Double,
        run As Double,
        startElevation As Double,
        drop As Double,
        handrailHeight As Double,
        riser As Double,
        spacing As Double)

        Dim intervals = Math.Max(1, CInt(Math.Floor(run / assembly.InfillSpacing)))
        For infillIndex = 1 To intervals
            Dim station = run * infillIndex / (intervals + 1)
            Dim tread = CInt(Math.Floor(station / spacing))
            tread = Math.Max(
                0,
                Math.Min(
                    CInt(drop / riser) - 1,
                    CInt(Math.Ceiling(station / spacing - Tolerance)) - 1))
            Dim infillBottom = startElevation - (tread + 1) * riser
            Dim infillTop = startElevation - drop * station / run + handrailHeight
            target.Add(New VerticalRailCandidate(
                "rail-infill:flight:" & flightIndex.ToString() & ":" & SideKey(sideSign) & ":" & infillIndex.ToString(),
                "rail-infill",
                New LocalPoint(startStation + station, lateral, infillBottom),
                New LocalPoint(startStation + station, lateral, infillTop),
                assembly.InfillProfile))
        Next
    End Sub

    ''' <summary>
    ''' Keeps candidates in a fixed order and drops each one that overlaps a blocker, or an already
    ''' kept candidate with an identical section. The order makes the result deterministic: by
    ''' lateral, platform-owned first, then station, bottom elevation and id.
    ''' </summary>
    Private Shared Function ResolveVerticalRailCandidates(
        candidates As IEnumerable(Of VerticalRailCandidate),
        blockers As IEnumerable(Of VerticalRailCandidate)) As List(Of VerticalRailCandidate)

        Dim result As New List(Of VerticalRailCandidate)
        Dim existing = If(blockers, Enumerable.Empty(Of VerticalRailCandidate)()).ToList()
        ' Platform candidates sort ahead of flight candidates at the same lateral position, so
        ' where a flight meets a platform the platform's post is kept.
        For Each candidate In candidates.OrderBy(
            Function(item) item.First.Lateral).ThenBy(
            Function(item) VerticalRailOwnerPriority(item.Id)).ThenBy(
            Function(item) item.First.Station).ThenBy(
            Function(item) Math.Min(item.First.Elevation, item.Last.Elevation)).ThenBy(
            Function(item) item.Id, StringComparer.Ordinal)
            ' Blockers remove a candidate whatever its section; among candidates only matching
            ' sections count as duplicates.
            If existing.Any(Function(item) VerticalRailOverlap(candidate, item)) OrElse
                result.FirstOrDefault(
                    Function(item) CompatibleSection(candidate.Section, item.Section) AndAlso
                        VerticalRailOverlap(candidate, item)) IsNot Nothing Then Continue For
            result.Add(candidate)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Candidates whose id contains ":platform:" have priority 0, all others 1.
    ''' </summary>
    Private Shared Function VerticalRailOwnerPriority(id As String) As Integer
        If id.IndexOf(":platform:", StringComparison.Ordinal) >= 0 Then Return 0
        Return 1
    End Function

    ''' <summary>
    ''' Two sections match when kind, width, height and wall thickness agree within the tolerance.
    ''' </summary>
    Private Shared Function CompatibleSection(first As BridgeConeStairSectionParameters, last As BridgeConeStairSectionParameters) As Boolean
        Return first.SectionKind = last.SectionKind AndAlso
            Math.Abs(first.Width - last.Width) <= Tolerance AndAlso
            Math.Abs(first.Height - last.Height) <= Tolerance AndAlso
            Math.Abs(first.WallThickness - last.WallThickness) <= Tolerance
    End Function

    ''' <summary>
    ''' Treats vertical rail members as boxes and tests overlap in station, lateral and elevation,
    ''' each by more than the tolerance.
    ''' </summary>
    Private Shared Function VerticalRailOverlap(first As VerticalRailCandidate, last As VerticalRailCandidate) As Boolean
        ' Section width runs along the station for a vertical member, matching the orientation
        ' CreateOrientedBox gives vertical members.
        Dim projectedWidthOverlap =
            Math.Min(first.First.Station + first.Section.Width * 0.5,
                     last.First.Station + last.Section.Width * 0.5) -
            Math.Max(first.First.Station - first.Section.Width * 0.5,
                     last.First.Station - last.Section.Width * 0.5)
        ' Section height runs across, along the lateral axis.
        Dim sectionWidthOverlap =
            Math.Min(first.First.Lateral + first.Section.Height * 0.5,
                     last.First.Lateral + last.Section.Height * 0.5) -
            Math.Max(first.First.Lateral - first.Section.Height * 0.5,
                     last.First.Lateral - last.Section.Height * 0.5)
        Dim heightOverlap =
            Math.Min(Math.Max(first.First.Elevation, first.Last.Elevation),
                     Math.Max(last.First.Elevation, last.Last.Elevation)) -
            Math.Max(Math.Min(first.First.Elevation, first.Last.Elevation),
                     Math.Min(last.First.Elevation, last.Last.Elevation))
        Return projectedWidthOverlap > Tolerance AndAlso
            sectionWidthOverlap > Tolerance AndAlso heightOverlap > Tolerance
    End Function

    ''' <summary>
    ''' Adds one steel rail component with an empty mark, built as a profile member between two
    ''' local points.
    ''' </summary>
    Private Shared Sub AddRailMember(
        result As BridgeConeStairGeometryResult,
        assembly As BridgeConeStairAssemblyParameters,
        anchor As BridgeConeDesignPoint,
        directionX As Double,
        directionY As Double,
        id As String,
        role As String,
        first As LocalPoint,
        last As LocalPoint,
        section As BridgeConeStairSectionParameters)

        Dim component As New BridgeConeStairComponentGeometry(
            id, String.Empty, role, "Steel")
        component.Solids.AddRange(CreateProfileMember(
            anchor, directionX, directionY, assembly.StartOffset, first, last, section))
        AddComponent(result, component, assembly.SteelDensity)
    End Sub

    ''' <summary>
    ''' Builds a straight member of the given section between two local axis points, as one box per
    ''' section part. The section is centred on the axis, so width and height extend half each way.
    ''' </summary>
    Private Shared Function CreateProfileMember(
        anchor As BridgeConeDesignPoint,
        directionX As Double,
        directionY As Double,
        startOffset As Double,
        first As LocalPoint,
        last As LocalPoint,
        section As BridgeConeStairSectionParameters) As List(Of BridgeConeStairSolidGeometry)

        Dim result As New List(Of BridgeConeStairSolidGeometry)
        Dim width = section.Width
        Dim height = section.Height
        Dim wall = section.WallThickness
        ' A solid rectangle is one full box; its wall thickness is not used.
        Select Case section.SectionKind
            Case BridgeConeStairSectionKind.SolidRectangle
                result.Add(CreateOrientedBox(
                    anchor, directionX, directionY, startOffset, first, last,
                    -width * 0.5, width * 0.5, -height * 0.5, height * 0.5))
            ' A channel is a web on the negative width side plus two flanges at the top and
            ' bottom, starting where the web ends so the parts do not overlap.
            Case BridgeConeStairSectionKind.Channel
                result.Add(CreateOrientedBox(
                    anchor, directionX, directionY, startOffset, first, last,
                    -width * 0.5, -width * 0.5 + wall, -height * 0.5, height * 0.5))
                result.Add(CreateOrientedBox(
                    anchor, directionX, directionY, startOffset, first, last,
                    -width * 0.5 + wall, width * 0.5, height * 0.5 - wall, height * 0.5))
                result.Add(CreateOrientedBox(
                    anchor, directionX, directionY, startOffset, first, last,
                    -width * 0.5 + wall, width * 0.5, -height * 0.5, -height * 0.5 + wall))
            ' Any other kind is built as a closed box: two full-width flanges and two webs fitted
            ' between them.
            Case Else
                result.Add(CreateOrientedBox(
                    anchor, directionX, directionY, startOffset, first, last,
                    -width * 0.5, width * 0.5, height * 0.5 - wall, height * 0.5))
                result.Add(CreateOrientedBox(
                    anchor, directionX, directionY, startOffset, first, last,
                    -width * 0.5, width * 0.5, -height * 0.5, -height * 0.5 + wall))
                result.Add(CreateOrientedBox(
                    anchor, directionX, directionY, startOffset, first, last,
                    -width * 0.5, -width * 0.5 + wall, -height * 0.5 + wall, height * 0.5 - wall))
                result.Add(CreateOrientedBox(
                    anchor, directionX, directionY, startOffset, first, last,
                    width * 0.5 - wall, width * 0.5, -height * 0.5 + wall, height * 0.5 - wall))
        End Select
        Return result
    End Function

    ''' <summary>
    ''' Builds a box whose length follows the axis from first to last and whose cross-section is
    ''' given in a local frame. The v axis is horizontal and perpendicular to the member; w
    ''' completes a right-handed frame. For a member along the station, v is lateral and w is
    ''' vertical; for a vertical member, v is the station and w is lateral.
    ''' </summary>
    Private Shared Function CreateOrientedBox(
        anchor As BridgeConeDesignPoint,
        directionX As Double,
        directionY As Double,
        startOffset As Double,
        first As LocalPoint,
        last As LocalPoint,
        vMinimum As Double,
        vMaximum As Double,
        wMinimum As Double,
        wMaximum As Double) As BridgeConeStairSolidGeometry

        ' The axis vector in local station/lateral/elevation components; a member shorter than the
        ' tolerance is rejected.
        Dim uX = last.Station - first.Station
        Dim uY = last.Lateral - first.Lateral
        Dim uZ = last.Elevation - first.Elevation
        Dim length = Math.Sqrt(uX * uX + uY * uY + uZ * uZ)
        If length <= Tolerance Then Throw New InvalidDataException("Профильный элемент сборной лестницы вырожден.")
        uX /= length
        uY /= length
        uZ /= length
        Dim vX As Double
        Dim vY As Double
        Dim vZ As Double
        ' For a vertical member the horizontal part vanishes, so v falls back to the station axis.
        Dim horizontal = Math.Sqrt(uX * uX + uY * uY)
        If horizontal > Tolerance Then
            vX = -uY / horizontal
            vY = uX / horizontal
            vZ = 0.0
        Else
            vX = 1.0
            vY = 0.0
            vZ = 0.0
        End If
        ' w = u × v, so it is perpendicular to both and, for a sloped member, points upward.
        Dim wX = uY * vZ - uZ * vY
        Dim wY = uZ * vX - uX * vZ
        Dim wZ = uX * vY - uY * vX
        Dim wLength = Math.Sqrt(wX * wX + wY * wY + wZ * wZ)
        If wLength <= Tolerance Then _
            Throw New InvalidDataException("Не удалось определить сечение профильного элемента лестницы.")
        wX /= wLength
        wY /= wLength
        wZ /= wLength
        Dim vertices As New List(Of BridgeConeDesignPoint) From {
            WorldPoint(anchor, directionX, directionY, startOffset, first, vX, vY, vZ, vMinimum, wX, wY, wZ, wMinimum),
            WorldPoint(anchor, directionX, directionY, startOffset, first, vX, vY, vZ, vMaximum, wX, wY, wZ, wMinimum),
            WorldPoint(anchor, directionX, directionY, startOffset, first, vX, vY, vZ, vMaximum, wX, wY, wZ, wMaximum),
            WorldPoint(anchor, directionX, directionY, startOffset, first, vX, vY, vZ, vMinimum, wX, wY, wZ, wMaximum),
            WorldPoint(anchor, directionX, directionY, startOffset, last, vX, vY, vZ, vMinimum, wX, wY, wZ, wMinimum),
            WorldPoint(anchor, directionX, directionY, startOffset, last, vX, vY, vZ, vMaximum, wX, wY, wZ, wMinimum),
            WorldPoint(anchor, directionX, directionY, startOffset, last, vX, vY, vZ, vMaximum, wX, wY, wZ, wMaximum),
            WorldPoint(anchor, directionX, directionY, startOffset, last, vX, vY, vZ, vMinimum, wX, wY, wZ, wMaximum)}
        ' Volume is the exact box volume, length × section width × section height.
        Return CreateSolid(vertices, BoxFaces(), length * (vMaximum - vMinimum) * (wMaximum - wMinimum))
    End Function

    ''' <summary>
    ''' Offsets an axis point by v and w in local coordinates, then maps it to world coordinates
    ''' through Point.
    ''' </summary>
    Private Shared Function WorldPoint(
        anchor As BridgeConeDesignPoint,
        directionX As Double,
        directionY As Double,
        startOffset As Double,
        axisPoint As LocalPoint,
        vx As Double,
        vy As Double,
        vz As Double,
        v As Double,
        wx As Double,
        wy As Double,
        wz As Double,
        w As Double) As BridgeConeDesignPoint

        Dim station = axisPoint.Station + vx * v + wx * w
        Dim lateral = axisPoint.Lateral + vy * v + wy * w
        Dim elevation = axisPoint.Elevation + vz * v + wz * w
        Return Point(anchor, directionX, directionY, startOffset, station, lateral, elevation)
    End Function

    ''' <summary>
    ''' Axis-aligned box in the local frame: station, lateral and elevation ranges. Its vertices are
    ''' listed bottom ring first, then top ring, in the order BoxFaces expects.
    ''' </summary>
    Private Shared Function CreateBox(
        anchor As BridgeConeDesignPoint,
        directionX As Double,
        directionY As Double,
        startOffset As Double,
        firstStation As Double,
        lastStation As Double,
        firstLateral As Double,
        lastLateral As Double,
        bottom As Double,
        top As Double) As BridgeConeStairSolidGeometry

        Dim vertices As New List(Of BridgeConeDesignPoint)
        vertices.Add(Point(anchor, directionX, directionY, startOffset, firstStation, firstLateral, bottom))
        vertices.Add(Point(anchor, directionX, directionY, startOffset, lastStation, firstLateral, bottom))
        vertices.Add(Point(anchor, directionX, directionY, startOffset, lastStation, lastLateral, bottom))
        vertices.Add(Point(anchor, directionX, directionY, startOffset, firstStation, lastLateral, bottom))
        vertices.Add(Point(anchor, directionX, directionY, startOffset, firstStation, firstLateral, top))
        vertices.Add(Point(anchor, directionX, directionY, startOffset, lastStation, firstLateral, top))
        vertices.Add(Point(anchor, directionX, directionY, startOffset, lastStation, lastLateral, top))
        vertices.Add(Point(anchor, directionX, directionY, startOffset, firstStation, lastLateral, top))
        ' The volume comes from the local ranges, which stay exact because the world mapping only
        ' rotates and translates.
        Dim volume = (lastStation - firstStation) * (lastLateral - firstLateral) * (top - bottom)
        Return CreateSolid(vertices, BoxFaces(), volume)
    End Function

    ''' <summary>
    ''' Extrudes a station/elevation polygon sideways by the given width, centred on centerLateral.
    ''' The first copy of the points is at −width/2, the second at +width/2, and each polygon edge
    ''' gets a side quad.
    ''' </summary>
    Private Shared Function CreateSectionPrism(
        anchor As BridgeConeDesignPoint,
        directionX As Double,
        directionY As Double,
        startOffset As Double,
        section As List(Of SectionPoint),
        centerLateral As Double,
        width As Double) As BridgeConeStairSolidGeometry

        Dim vertices As New List(Of BridgeConeDesignPoint)
        ' Vertices 0 to n − 1 are on the near side, n to 2n − 1 on the far side.
        For Each lateralFraction In New Double() {-0.5, 0.5}
            Dim lateral = centerLateral + width * lateralFraction
            For Each item In section
                vertices.Add(
                    Point(anchor, directionX, directionY, startOffset,
                          item.Station, lateral, item.Elevation))
            Next
        Next
        Dim pointCount = section.Count
        Dim faces As New List(Of Integer())
        ' The far cap is reversed so both caps start in opposite winding; CreateSolid still
        ' reorients any face that points inward.
        faces.Add(Enumerable.Range(0, pointCount).ToArray())
        faces.Add(Enumerable.Reverse(Enumerable.Range(pointCount, pointCount)).ToArray())
        For index = 0 To pointCount - 1
            Dim nextIndex = (index + 1) Mod pointCount
            faces.Add({index, nextIndex, pointCount + nextIndex, pointCount + index})
        Next
        ' Volume is the shoelace area of the section times the width.
        Return CreateSolid(vertices, faces, PolygonArea(section) * width)
    End Function

    ''' <summary>
    ''' Rectangular footing frustum centred on the stair axis at a station: the bottom rectangle at
    ''' the bottom elevation, the top rectangle height above it.
    ''' </summary>
    Private Shared Function CreateFrustum(
        anchor As BridgeConeDesignPoint,
        directionX As Double,
        directionY As Double,
        startOffset As Double,
        station As Double,
        bottom As Double,
        height As Double,
        bottomLength As Double,
        bottomWidth As Double,
        topLength As Double,
        topWidth As Double) As BridgeConeStairSolidGeometry

        Dim vertices As New List(Of BridgeConeDesignPoint)
        vertices.Add(Point(anchor, directionX, directionY, startOffset,
                           station - bottomLength * 0.5, -bottomWidth * 0.5, bottom))
        vertices.Add(Point(anchor, directionX, directionY, startOffset,
                           station + bottomLength * 0.5, -bottomWidth * 0.5, bottom))
        vertices.Add(Point(anchor, directionX, directionY, startOffset,
                           station + bottomLength * 0.5, bottomWidth * 0.5, bottom))
        vertices.Add(Point(anchor, directionX, directionY, startOffset,
                           station - bottomLength * 0.5, bottomWidth * 0.5, bottom))
        vertices.Add(Point(anchor, directionX, directionY, startOffset,
                           station - topLength * 0.5, -topWidth * 0.5, bottom + height))
        vertices.Add(Point(anchor, directionX, directionY, startOffset,
                           station + topLength * 0.5, -topWidth * 0.5, bottom + height))
        vertices.Add(Point(anchor, directionX, directionY, startOffset,
                           station + topLength * 0.5, topWidth * 0.5, bottom + height))
        vertices.Add(Point(anchor, directionX, directionY, startOffset,
                           station - topLength * 0.5, topWidth * 0.5, bottom + height))
        Dim bottomArea = bottomLength * bottomWidth
        Dim topArea = topLength * topWidth
        Dim middleArea = (bottomLength + topLength) * 0.5 * ((bottomWidth + topWidth) * 0.5)
        ' Prismatoid formula h × (A_bottom + 4 × A_middle + A_top) / 6, with the middle section at
        ' the averaged dimensions. For a 2 × 2 bottom, a 1 × 1 top and height 1, this gives (4 + 9
        ' + 1) / 6 ≈ 2.333.
        Dim volume = height * (bottomArea + 4.0 * middleArea + topArea) / 6.0
        Return CreateSolid(vertices, BoxFaces(), volume)
    End Function

    ''' <summary>
    ''' Same frustum as CreateFrustum, but centred at a given lateral offset instead of on the axis.
    ''' </summary>
    Private Shared Function CreateLateralFrustum(
        anchor As BridgeConeDesignPoint,
        directionX As Double,
        directionY As Double,
        startOffset As Double,
        station As Double,
        lateral As Double,
        bottom As Double,
        height As Double,
        bottomLength As Double,
        bottomWidth As Double,
        topLength As Double,
        topWidth As Double) As BridgeConeStairSolidGeometry

        Dim vertices As New List(Of BridgeConeDesignPoint)
        vertices.Add(Point(anchor, directionX, directionY, startOffset,
                           station - bottomLength * 0.5, lateral - bottomWidth * 0.5, bottom))
        vertices.Add(Point(anchor, directionX, directionY, startOffset,
                           station + bottomLength * 0.5, lateral - bottomWidth * 0.5, bottom))
        vertices.Add(Point(anchor, directionX, directionY, startOffset,
                           station + bottomLength * 0.5, lateral + bottomWidth * 0.5, bottom))
        vertices.Add(Point(anchor, directionX, directionY, startOffset,
                           station - bottomLength * 0.5, lateral + bottomWidth * 0.5, bottom))
        vertices.Add(Point(anchor, directionX, directionY, startOffset,
                           station - topLength * 0.5, lateral - topWidth * 0.5, bottom + height))
        vertices.Add(Point(anchor, directionX, directionY, startOffset,
                           station + topLength * 0.5, lateral - topWidth * 0.5, bottom + height))
        vertices.Add(Point(anchor, directionX, directionY, startOffset,
                           station + topLength * 0.5, lateral + topWidth * 0.5, bottom + height))
        vertices.Add(Point(anchor, directionX, directionY, startOffset,
                           station - topLength * 0.5, lateral + topWidth * 0.5, bottom + height))
        Dim bottomArea = bottomLength * bottomWidth
        Dim topArea = topLength * topWidth
        Dim middleArea = (bottomLength + topLength) * 0.5 * ((bottomWidth + topWidth) * 0.5)
        Dim volume = height * (bottomArea + 4.0 * middleArea + topArea) / 6.0
        Return CreateSolid(vertices, BoxFaces(), volume)
    End Function

    ''' <summary>
    ''' Wraps vertices and faces into a solid and orients every face outward. A face's normal, from
    ''' its first three vertices, must point away from the average of all vertices. Volumes are
    ''' stored as absolute values.
    ''' </summary>
    Private Shared Function CreateSolid(
        vertices As List(Of BridgeConeDesignPoint),
        candidateFaces As List(Of Integer()),
        volume As Double) As BridgeConeStairSolidGeometry

        ' Average of all vertices, used as the interior reference point.
        Dim centroid As New BridgeConeDesignPoint(
            vertices.Average(Function(item) item.X),
            vertices.Average(Function(item) item.Y),
            vertices.Average(Function(item) item.Z))
        Dim faces As New List(Of Integer())
        For Each candidateFace In candidateFaces
            ' Each face is copied before it may be reversed, so the caller's arrays are left
            ' unchanged.
            Dim face = DirectCast(candidateFace.Clone(), Integer())
            Dim firstPoint = vertices(face(0))
            Dim secondPoint = vertices(face(1))
            Dim thirdPoint = vertices(face(2))
            Dim normalX = (secondPoint.Y - firstPoint.Y) * (thirdPoint.Z - firstPoint.Z) -
                (secondPoint.Z - firstPoint.Z) * (thirdPoint.Y - firstPoint.Y)
            Dim normalY = (secondPoint.Z - firstPoint.Z) * (thirdPoint.X - firstPoint.X) -
                (secondPoint.X - firstPoint.X) * (thirdPoint.Z - firstPoint.Z)
            Dim normalZ = (secondPoint.X - firstPoint.X) * (thirdPoint.Y - firstPoint.Y) -
                (secondPoint.Y - firstPoint.Y) * (thirdPoint.X - firstPoint.X)
            Dim faceCentroid As New BridgeConeDesignPoint(
                face.Average(Function(index) vertices(index).X),
                face.Average(Function(index) vertices(index).Y),
                face.Average(Function(index) vertices(index).Z))
            ' A normal pointing toward the solid's centre means inward winding, so the vertex
            ' order is reversed.
            If normalX * (faceCentroid.X - centroid.X) +
                normalY * (faceCentroid.Y - centroid.Y) +
                normalZ * (faceCentroid.Z - centroid.Z) < 0 Then _
                Array.Reverse(face)
            faces.Add(face)
        Next
        Return New BridgeConeStairSolidGeometry(vertices, faces, Math.Abs(volume))
    End Function

    ''' <summary>
    ''' Six faces of an eight-vertex box: vertices 0 to 3 are the bottom ring and 4 to 7 the top
    ''' ring, in matching order.
    ''' </summary>
    Private Shared Function BoxFaces() As List(Of Integer())
        Dim result As New List(Of Integer())
        result.Add({0, 3, 2, 1})
        result.Add({4, 5, 6, 7})
        result.Add({0, 1, 5, 4})
        result.Add({1, 2, 6, 5})
        result.Add({2, 3, 7, 6})
        result.Add({3, 0, 4, 7})
        Return result
    End Function

    ''' <summary>
    ''' Shoelace formula over the closed polygon; the absolute value makes the area independent of
    ''' winding. A unit square gives 1.
    ''' </summary>
    Private Shared Function PolygonArea(points As IList(Of SectionPoint)) As Double
        Dim result = 0.0
        For index = 0 To points.Count - 1
            Dim nextIndex = (index + 1) Mod points.Count
            result += points(index).Station * points(nextIndex).Elevation -
                points(nextIndex).Station * points(index).Elevation
        Next
        Return Math.Abs(result) * 0.5
    End Function

    ''' <summary>
    ''' Registers a component in the result: it enforces the component and solid limits, sets the
    ''' volume as the sum of the solids and the mass from steel density or ConcreteDensity, and
    ''' updates the running solid count.
    ''' </summary>
    Private Shared Sub AddComponent(
        result As BridgeConeStairGeometryResult,
        component As BridgeConeStairComponentGeometry,
        steelDensity As Double)

        ' Checked before adding, so a failing component leaves the result's lists and counters
        ' unchanged.
        If result.Components.Count >= MaximumComponents OrElse
            result.AssemblyPrimitiveCount + component.Solids.Count > MaximumComponents Then _
            Throw New InvalidDataException("Сборная лестница превышает ограничение 20000 компонентов и тел.")
        component.Volume = component.Solids.Sum(Function(item) item.Volume)
        component.Mass = component.Volume *
            If(component.Material = "Steel", steelDensity, ConcreteDensity)
        result.Components.Add(component)
        result.AssemblyPrimitiveCount += component.Solids.Count
    End Sub

    ''' <summary>
    ''' Maps local coordinates to world ones. The station, plus startOffset, runs along the unit
    ''' direction; lateral runs along the direction turned 90° counterclockwise; elevation is used
    ''' as is. For direction (1, 0), station 2 and lateral 1 land 2 along X and 1 along Y from the
    ''' anchor.
    ''' </summary>
    Private Shared Function Point(
        anchor As BridgeConeDesignPoint,
        directionX As Double,
        directionY As Double,
        startOffset As Double,
        station As Double,
        lateral As Double,
        elevation As Double) As BridgeConeDesignPoint

        Dim projectedStation = startOffset + station
        Return New BridgeConeDesignPoint(
            anchor.X + directionX * projectedStation - directionY * lateral,
            anchor.Y + directionY * projectedStation + directionX * lateral,
            elevation)
    End Function

    ''' <summary>
    ''' True when some platform starts at this flight's end station, at most 0.02 past it and no
    ''' more than the tolerance before it, with its top at the flight's end elevation within the
    ''' tolerance.
    ''' </summary>
    Private Shared Function HasFollowingPlatform(
        assembly As BridgeConeStairAssemblyParameters,
        flight As BridgeConeStairAssemblyFlightParameters,
        endElevation As Double) As Boolean

        Dim endStation = flight.StartStation + flight.StepCount * flight.TreadSpacing
        Return assembly.Platforms.Any(
            Function(platform)
                Return platform.StartStation >= endStation - Tolerance AndAlso
                    platform.StartStation <= endStation + 0.02 AndAlso
                    Math.Abs(platform.TopElevation - endElevation) <= Tolerance
            End Function)
    End Function

    ''' <summary>
    ''' Centre of member index out of count, spread evenly with the outer members flush to the edges
    ''' of totalWidth. For example, width 1.2, member width 0.1 and count 3 give −0.55, 0 and 0.55;
    ''' a single member is centred.
    ''' </summary>
    Private Shared Function LateralPosition(
        totalWidth As Double,
        memberWidth As Double,
        count As Integer,
        index As Integer) As Double

        If count = 1 Then Return 0.0
        Dim firstCenter = -totalWidth * 0.5 + memberWidth * 0.5
        Dim lastCenter = totalWidth * 0.5 - memberWidth * 0.5
        Return firstCenter + (lastCenter - firstCenter) * index / (count - 1)
    End Function

    ''' <summary>
    ''' Negative side signs become "left", everything else "right"; this only feeds component ids.
    ''' </summary>
    Private Shared Function SideKey(value As Double) As String
        Return If(value < 0.0, "left", "right")
    End Function

    ''' <summary>
    ''' Checks a section profile. Solid rectangles may have a zero wall thickness; the other kinds
    ''' need a positive wall that leaves room inside.
    ''' </summary>
    Private Shared Sub ValidateSection(value As BridgeConeStairSectionParameters, caption As String)
        If value Is Nothing Then Throw New InvalidDataException(caption & " отсутствует.")
        If Not [Enum].IsDefined(GetType(BridgeConeStairSectionKind), value.SectionKind) Then _
            Throw New InvalidDataException(caption & ".SectionKind не задан.")
        RequireFinitePositive(value.Width, caption & ".Width")
        RequireFinitePositive(value.Height, caption & ".Height")
        If value.SectionKind = BridgeConeStairSectionKind.SolidRectangle Then
            RequireFiniteNonNegative(value.WallThickness, caption & ".WallThickness")
        Else
            RequireFinitePositive(value.WallThickness, caption & ".WallThickness")
            ' For example, width 0.1, height 0.2 and wall 0.05 are rejected, because two walls use
            ' the full 0.1.
            If value.WallThickness * 2.0 >= Math.Min(value.Width, value.Height) - Tolerance Then _
                Throw New InvalidDataException(caption & ".WallThickness не оставляет внутреннего сечения.")
        End If
    End Sub

    ''' <summary>
    ''' Rejects NaN and both infinities with a message built from the caption.
    ''' </summary>
    Private Shared Sub RequireFinite(value As Double, caption As String)
        If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then _
            Throw New InvalidDataException(caption & " содержит недопустимое значение.")
    End Sub

    ''' <summary>
    ''' True for ordinary numbers; false for NaN and either infinity.
    ''' </summary>
    Private Shared Function IsFinite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

    ''' <summary>
    ''' Finite and strictly greater than zero.
    ''' </summary>
    Private Shared Sub RequireFinitePositive(value As Double, caption As String)
        RequireFinite(value, caption)
        If value <= 0.0 Then Throw New InvalidDataException(caption & " должен быть больше нуля.")
    End Sub

    ''' <summary>
    ''' Finite and zero or greater.
    ''' </summary>
    Private Shared Sub RequireFiniteNonNegative(value As Double, caption As String)
        RequireFinite(value, caption)
        If value < 0.0 Then Throw New InvalidDataException(caption & " не может быть отрицательным.")
    End Sub

    ''' <summary>
    ''' A point in the vertical plane of the stair axis: the station along the axis and the
    ''' elevation.
    ''' </summary>
    Private Structure SectionPoint
        Public ReadOnly Station As Double
        Public ReadOnly Elevation As Double
        Public Sub New(station As Double, elevation As Double)
            Me.Station = station
            Me.Elevation = elevation
        End Sub
    End Structure

    ''' <summary>
    ''' One face edge projected onto the station/elevation plane, with its end points in their
    ''' original order.
    ''' </summary>
    Private NotInheritable Class ProjectedEdge
        Public ReadOnly FirstStation As Double
        Public ReadOnly FirstElevation As Double
        Public ReadOnly LastStation As Double
        Public ReadOnly LastElevation As Double
        Public Sub New(firstStation As Double, firstElevation As Double, lastStation As Double, lastElevation As Double)
            Me.FirstStation = firstStation
            Me.FirstElevation = firstElevation
            Me.LastStation = lastStation
            Me.LastElevation = lastElevation
        End Sub
        ''' <summary>
        ''' Lower and upper station of the edge, whatever its direction, used to activate and retire
        ''' edges during the sweep.
        ''' </summary>
        Public ReadOnly Property MinimumStation As Double
            Get
                Return Math.Min(FirstStation, LastStation)
            End Get
        End Property
        Public ReadOnly Property MaximumStation As Double
            Get
                Return Math.Max(FirstStation, LastStation)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A line as elevation = Slope × station + Intercept, possibly negated for the upper envelope.
    ''' </summary>
    Private Structure ProjectedLine
        Public ReadOnly Slope As Double
        Public ReadOnly Intercept As Double
        Public Sub New(slope As Double, intercept As Double)
            Me.Slope = slope
            Me.Intercept = intercept
        End Sub
    End Structure

    ''' <summary>
    ''' A proposed post or infill bar, with its id, role, axis end points and section, kept until
    ''' overlaps are resolved.
    ''' </summary>
    Private NotInheritable Class VerticalRailCandidate
        Public ReadOnly Id As String
        Public ReadOnly Role As String
        Public Property First As LocalPoint
        Public Property Last As LocalPoint
        Public ReadOnly Section As BridgeConeStairSectionParameters
        Public Sub New(id As String, role As String, first As LocalPoint, last As LocalPoint, section As BridgeConeStairSectionParameters)
            Me.Id = id
            Me.Role = role
            Me.First = first
            Me.Last = last
            Me.Section = section
        End Sub
    End Class

    ''' <summary>
    ''' Coordinates in the stair's local frame: station along the axis, lateral offset across it and
    ''' absolute elevation.
    ''' </summary>
    Private Structure LocalPoint
        Public ReadOnly Station As Double
        Public ReadOnly Lateral As Double
        Public ReadOnly Elevation As Double
        Public Sub New(station As Double, lateral As Double, elevation As Double)
            Me.Station = station
            Me.Lateral = lateral
            Me.Elevation = elevation
        End Sub
    End Structure

End Class
