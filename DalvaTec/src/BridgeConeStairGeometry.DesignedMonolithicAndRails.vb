' Builds the solid body and handrail geometry for designed monolithic stairs. A single straight
' flight goes through BuildDesignedMonolithic, which cuts the run into equal steps and gets
' concrete wedges from CreateDesignedBodyWedges. A composed profile of flights and landings is
' checked by ValidateCustomMonolithicJoints and ValidateCustomRailBudget; AddCustomDesignedRails
' then lays handrails, width-transition rails and posts, placing each post through
' AddCustomDesignedPost. ApplyDesignedTerminal snaps the last walking point onto the profile end
' and records any leftover drop, and CloneDesignedStair gives an independent copy of the
' parameters. Invalid input is reported as InvalidDataException.
Imports System.Collections.Generic
Imports Newtonsoft.Json

Partial Public NotInheritable Class BridgeConeStairGeometry


    ''' <summary>
    ''' Builds one straight flight from the upper walking elevation down to the end elevation, with
    ''' equal risers and treads. Walking, bearing and body data are first gathered on the flight and
    ''' then copied into the result.
    ''' </summary>
    Private Shared Function BuildDesignedMonolithic(
        stair As BridgeConeStairDesignParameters,
        profile As BridgeConeStairResolvedProfile) As BridgeConeStairGeometryResult

        ' The stair descends from UpperWalkingElevation, so the difference must be positive. The
        ' 1e-8 tolerance also rejects a flat run, which would give a zero rise; NaN or infinite
        ' values fail IsFinite.
        Dim topRiseDifference = profile.UpperWalkingElevation - profile.EndWalkingElevation
        If Not IsFinite(topRiseDifference) OrElse topRiseDifference <= 0.00000001 Then
            Throw New System.IO.InvalidDataException(
                "Верхняя отметка лестницы должна быть выше нижней отметки.")
        End If

        ' The converter chooses the step count from the run length and total rise. Everything
        ' below divides by it, so it must be at least one.
        Dim stepCount = BridgeConeStairConstructionConverter.ResolveSingleFlightStepCount(
            stair, profile.RunLength, topRiseDifference)
        ' The product is taken as Long, so a very large step count cannot overflow Integer before
        ' it is compared with the limit.
        If 2L * stepCount > MaximumFreeRailPosts Then
            Throw New System.IO.InvalidDataException(
                "Тело лестницы превышает допустимое число граней.")
        End If

        ' Equal division gives every step the same size. For example, a rise of 1.5 and a run of
        ' 3.0 with 10 steps gives rise 0.15 and tread 0.3.
        Dim rise = topRiseDifference / stepCount
        Dim treadDepth = profile.RunLength / stepCount
        ' A handrail at or below one riser plus half the bar section would sit inside the next
        ' step. When there is no handrail the check is skipped.
        If stair.HandrailSide <> BridgeConeStairHandrailSide.None AndAlso
                stair.HandrailHeight <= rise + stair.BarSize * 0.5 Then
            Throw New System.IO.InvalidDataException(
                "Высота перил должна превышать высоту подступенка с учётом размера сечения.")
        End If

        Dim railBudget As Long
        AddFreeRailPostBudget(railBudget, stair, profile.RunLength)
        Dim result As New BridgeConeStairGeometryResult With {
            .StairId = stair.Id,
            .Name = stair.Name,
            .Anchor = profile.Anchor,
            .DirectionX = profile.DirectionX,
            .DirectionY = profile.DirectionY,
            .Width = stair.Width,
            .StartSetback = 0.0,
            .CenterAvailableLength = profile.RunLength,
            .BuiltLength = profile.RunLength,
            .ConstructionType = stair.ConstructionType
        }
        Dim flight As New BridgeConeStairFlightGeometry With {
            .FlightIndex = 0,
            .RiserCount = stepCount,
            .InternalRiserCount = Math.Max(0, stepCount - 1),
            .Rise = rise,
            .TreadDepth = treadDepth,
            .StartDistance = 0.0,
            .EndDistance = profile.RunLength
        }
        ' Leaving the sampler as Nothing makes CreateDesignedBodyWedges hang each step's underside
        ' at the slab thickness below its tread, with no terrain sampling.
        Dim terrainSampler As BridgeConeTerrainSampler = Nothing

        ' Steps are generated from the top down. Step i spans run distances i*tread to
        ' (i+1)*tread.
        For stepIndex As Integer = 0 To stepCount - 1
            Dim startRun = stepIndex * treadDepth
            Dim endRun = startRun + treadDepth
            ' Step 0 already sits one rise below the upper elevation. With rise 0.15, step 2 sits
            ' 0.45 below it.
            Dim walkingElevation = profile.UpperWalkingElevation -
                (stepIndex + 1) * rise
            Dim stepFootprint = RectangleFootprint(
                profile.Anchor, profile.DirectionX, profile.DirectionY,
                startRun, endRun, stair.Width, walkingElevation)
            flight.BodyWedges.AddRange(
                CreateDesignedBodyWedges(
                    stepFootprint, walkingElevation, terrainSampler,
                    stair.SlabThickness))
            ' Both tread corners share one elevation. Consecutive steps differ only in Z at the
            ' shared run distance, so the profile draws vertical risers.
            flight.WalkingProfile.Add(
                PointOnRay(profile.Anchor, profile.DirectionX,
                           profile.DirectionY, startRun, walkingElevation))
            flight.WalkingProfile.Add(
                PointOnRay(profile.Anchor, profile.DirectionX,
                           profile.DirectionY, endRun, walkingElevation))
            ' The bearing line is a straight slope from the top, starting a rise plus slab
            ' thickness below the upper elevation. At a tread's start it lies exactly
            ' SlabThickness below that tread, and at its end SlabThickness plus one rise below.
            ' With rise 0.15 and tread 0.3, step 2 has its tread at upper−0.45 and its bearing at
            ' upper−0.45−slab, then upper−0.60−slab.
            flight.BearingProfile.Add(
                PointOnRay(profile.Anchor, profile.DirectionX,
                           profile.DirectionY, startRun,
                           profile.UpperWalkingElevation - rise - stair.SlabThickness -
                           topRiseDifference * startRun / profile.RunLength))
            flight.BearingProfile.Add(
                PointOnRay(profile.Anchor, profile.DirectionX,
                           profile.DirectionY, endRun,
                           profile.UpperWalkingElevation - rise - stair.SlabThickness -
                           topRiseDifference * endRun / profile.RunLength))
        Next

        ' The flight keeps its own lists and the result receives copies of them. AddFlightRails is
        ' called only after both are filled.
        result.Flights.Add(flight)
        result.BodyWedges.AddRange(flight.BodyWedges)
        result.WalkingProfile.AddRange(flight.WalkingProfile)
        result.BearingProfile.AddRange(flight.BearingProfile)
        AddFlightRails(result, flight, stair, profile.Anchor,
                       profile.DirectionX, profile.DirectionY)
        ' Concrete volume is the sum of the wedge volumes, so it includes only the wedges produced
        ' in the loop above.
        result.ConcreteVolume = result.BodyWedges.Sum(
            Function(item) item.Volume)
        Return result
    End Function

    ''' <summary>
    ''' Splits a tread footprint into sampled wedges and recomputes each wedge's volume from its
    ''' vertical edge heights.
    ''' </summary>
    Private Shared Function CreateDesignedBodyWedges(
        footprint As List(Of BridgeConeDesignPoint),
        walkingElevation As Double,
        sampler As BridgeConeTerrainSampler,
        minimumThickness As Double) As List(Of BridgeConeStairBodyWedge)

        ' A designed body without ground under it has its underside the thickness below the tread.
        If sampler Is Nothing Then sampler = Function(x As Double, y As Double, ByRef z As Double)
                                                 z = walkingElevation - minimumThickness
                                                 Return True
                                             End Function
        ' The sampler captures walkingElevation and minimumThickness from this call, so each
        ' footprint gets a flat underside at its own elevation.
        Dim sampledWedges = CreateSampledBodyWedges(
            footprint, walkingElevation, sampler, minimumThickness)
        Dim resultWedges As New List(Of BridgeConeStairBodyWedge)(sampledWedges.Count)
        For Each sourceWedge In sampledWedges
            ' Despite its name, this accumulates the sum of top-minus-bottom heights over all
            ' vertices. The division by 3.0 below turns it into the mean for a three-vertex wedge.
            Dim averageHeight = 0.0
            For vertexIndex = 0 To sourceWedge.TopVertices.Count - 1
                averageHeight += sourceWedge.TopVertices(vertexIndex).Z -
                    sourceWedge.BottomVertices(vertexIndex).Z
            Next
            ' The area comes from the first three top vertices only. Area times mean edge height
            ' gives the volume of a triangular prism with a slanted top or bottom. For example,
            ' area 0.5 with heights 0.2, 0.3 and 0.4 gives 0.5 × 0.9 / 3 = 0.15.
            Dim footprintArea = TriangleArea(
                sourceWedge.TopVertices(0), sourceWedge.TopVertices(1),
                sourceWedge.TopVertices(2))
            resultWedges.Add(New BridgeConeStairBodyWedge(
                                 sourceWedge.TopVertices,
                                 sourceWedge.BottomVertices,
                                 footprintArea * averageHeight / 3.0))
        Next
        Return resultWedges
    End Function

    ''' <summary>
    ''' Checks that the body keeps a positive thickness wherever a flight follows another segment.
    ''' The first segment and segments that follow a flight are not checked as the later segment.
    ''' </summary>
    Private Shared Sub ValidateCustomMonolithicJoints(
        compiled As BridgeConeStairCompiledProfile)

        For index = 1 To compiled.Segments.Count - 1
            Dim previous = compiled.Segments(index - 1)
            Dim current = compiled.Segments(index)
            If current.Kind <> BridgeConeStairDesignedSegmentKind.Flight Then Continue For

            ' After a landing, the flight's first riser drops below the landing's top, so only the
            ' landing thickness minus that rise remains. For example, 0.2 − 0.15 = 0.05 passes,
            ' while 0.15 − 0.17 fails. After a flight, the earlier flight's rise is added back.
            Dim previousBoundaryThickness As Double
            If previous.Kind = BridgeConeStairDesignedSegmentKind.Landing Then
                previousBoundaryThickness = previous.Thickness - current.Rise
            Else
                previousBoundaryThickness = previous.Rise + previous.Thickness - current.Rise
            End If

            If Not IsFinite(previousBoundaryThickness) OrElse
                    previousBoundaryThickness <= 0.00000001 Then
                ' A missing Id is shown as an empty string, so the message can still be built.
                Throw New System.IO.InvalidDataException(
                    "Участки '" & (If(previous.Id, String.Empty)) &
                    "' и '" & (If(current.Id, String.Empty)) &
                    "' не имеют положительного сопряжения граней монолитного тела.")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Pre-counts the posts that AddCustomDesignedRails would emit, and rejects the stair before
    ''' any geometry is added. It returns early when there are no handrails.
    ''' </summary>
    Private Shared Sub ValidateCustomRailBudget(
        stair As BridgeConeStairDesignParameters,
        compiled As BridgeConeStairCompiledProfile)

        If stair.HandrailSide = BridgeConeStairHandrailSide.None Then Return

        Dim mainPostCount As Long
        For Each segment In compiled.Segments
            ' A zero-length segment gives a count of 0 and is rejected here. A zero or non-finite
            ' PostSpacing gives a non-finite count and fails IsFinite.
            Dim currentCount = Math.Ceiling(segment.Length / stair.PostSpacing)
            If Not IsFinite(currentCount) OrElse
                    currentCount < 1.0 OrElse currentCount > 20000.0 Then
                Throw New System.IO.InvalidDataException(
                    "Количество стоек перил составной лестницы превышает лимит 20 000.")
            End If
            mainPostCount = mainPostCount + CLng(Math.Round(currentCount))
            ' The running total is checked after each segment, so the sum cannot grow unbounded
            ' before the final product check.
            If mainPostCount >= MaximumFreeRailPosts Then
                Throw New System.IO.InvalidDataException(
                    "Количество стоек перил составной лестницы превышает лимит 20 000.")
            End If
        Next

        ' Transition posts match the rail that spans half the width change at each width step. For
        ' example, widths 3.0 and 2.0 with spacing 1.0 give ceil(0.5) = 1 post.
        Dim widthTransitionPostCount As Long
        For index = 1 To compiled.Segments.Count - 1
            If Not (Math.Abs(compiled.Segments(index - 1).Width -
                        compiled.Segments(index).Width) > 0.00000001) Then Continue For
            Dim currentCount = Math.Ceiling(
                Math.Abs(compiled.Segments(index - 1).Width -
                         compiled.Segments(index).Width) * 0.5 /
                stair.PostSpacing)
            ' The total is compared as Max minus the current count rather than as a sum, so the
            ' addition cannot overflow.
            If Not IsFinite(currentCount) OrElse
                    currentCount < 1.0 OrElse
                    currentCount > 20000.0 OrElse
                    widthTransitionPostCount > MaximumFreeRailPosts - CLng(Math.Round(currentCount)) Then
                Throw New System.IO.InvalidDataException(
                    "Количество стоек перил составной лестницы превышает лимит 20 000.")
            End If
            widthTransitionPostCount = widthTransitionPostCount + CLng(Math.Round(currentCount))
        Next

        Dim sideCount = If(stair.HandrailSide = BridgeConeStairHandrailSide.Both,
                           2L, 1L)
        ' The added 1 is the extra post at the upper end of each side. Both sides double the
        ' total.
        If (mainPostCount + 1L + widthTransitionPostCount) * sideCount >
                MaximumFreeRailPosts Then
            Throw New System.IO.InvalidDataException(
                "Количество стоек перил составной лестницы превышает лимит 20 000.")
        End If
    End Sub

    ''' <summary>
    ''' Lays a continuous handrail over all segments on each chosen side, then adds cross rails
    ''' where the width changes and finally one closing post at the top. Requires at least one
    ''' compiled segment.
    ''' </summary>
    Private Shared Sub AddCustomDesignedRails(
        result As BridgeConeStairGeometryResult,
        stair As BridgeConeStairDesignParameters,
        profile As BridgeConeStairResolvedProfile,
        compiled As BridgeConeStairCompiledProfile)

        If stair.HandrailSide = BridgeConeStairHandrailSide.None Then Return

        ' Maps each segment to its ordinal among landings only, with -1 for flights.
        ' Width-transition rails use it to name the landing that owns them.
        Dim landingOwnerIndexes(compiled.Segments.Count - 1) As Integer
        Dim nextLandingIndex As Integer
        For segmentIndex = 0 To compiled.Segments.Count - 1
            landingOwnerIndexes(segmentIndex) = -1
            If compiled.Segments(segmentIndex).Kind =
                    BridgeConeStairDesignedSegmentKind.Landing Then
                landingOwnerIndexes(segmentIndex) = nextLandingIndex
                nextLandingIndex += 1
            End If
        Next

        ' Left uses −1 and right +1 as the multiplier on the perpendicular offset (−DirectionY,
        ' DirectionX). Both sides run left first, then right.
        Dim railSigns As New System.Collections.Generic.List(Of Double)
        If stair.HandrailSide = BridgeConeStairHandrailSide.Left OrElse
                stair.HandrailSide = BridgeConeStairHandrailSide.Both Then
            railSigns.Add(-1.0)
        End If
        If stair.HandrailSide = BridgeConeStairHandrailSide.Right OrElse
                stair.HandrailSide = BridgeConeStairHandrailSide.Both Then
            railSigns.Add(1.0)
        End If

        Dim nextFlightIndex As Integer
        Dim nextRailLandingIndex As Integer
        For Each railSign In railSigns
            ' The flight and landing ordinals restart for each side, so both sides give the same
            ' owner indexes.
            nextFlightIndex = 0
            nextRailLandingIndex = 0
            For Each segment In compiled.Segments
                ' The side offset is half of this segment's own width. Rails of segments with
                ' different widths therefore end at different lateral positions, which the
                ' transition rails below join.
                Dim sideOffsetX = -profile.DirectionY * segment.Width * 0.5
                Dim sideOffsetY = profile.DirectionX * segment.Width * 0.5
                Dim startNode = compiled.Nodes(segment.StartNodeIndex)
                Dim endNode = compiled.Nodes(segment.EndNodeIndex)
                Dim topStart = PointOnRay(
                    profile.Anchor, profile.DirectionX, profile.DirectionY,
                    startNode.Station, startNode.WalkingElevation + stair.HandrailHeight)
                Dim topEnd = PointOnRay(
                    profile.Anchor, profile.DirectionX, profile.DirectionY,
                    endNode.Station, endNode.WalkingElevation + stair.HandrailHeight)
                topStart = New BridgeConeDesignPoint(
                    topStart.X + sideOffsetX * railSign,
                    topStart.Y + sideOffsetY * railSign,
                    topStart.Z)
                topEnd = New BridgeConeDesignPoint(
                    topEnd.X + sideOffsetX * railSign,
                    topEnd.Y + sideOffsetY * railSign,
                    topEnd.Z)
                Dim ownerKind = If(
                    segment.Kind = BridgeConeStairDesignedSegmentKind.Flight,
                    BridgeConeStairRailOwnerKind.Flight,
                    BridgeConeStairRailOwnerKind.Landing)
                Dim ownerIndex = If(ownerKind = BridgeConeStairRailOwnerKind.Flight,
                                    nextFlightIndex, nextRailLandingIndex)
                result.RailSegments.Add(New BridgeConeStairRailGeometry(
                                            topStart, topEnd, stair.BarSize,
                                            BridgeConeStairRailMemberKind.Handrail,
                                            ownerKind, ownerIndex, stair.BarSize))
                ' Posts sit at fractions k/n of the segment, leaving out the segment's end. The
                ' next segment's first post, or the closing post, stands there instead. For
                ' example, length 2.5 with spacing 1.0 gives 3 posts at 0, 0.833 and 1.667.
                Dim postIntervalCount = Math.Max(
                    1, CInt(Math.Ceiling(segment.Length / stair.PostSpacing)))
                For postIndex = 0 To postIntervalCount - 1
                    Dim ratio = CDbl(postIndex) / CDbl(postIntervalCount)
                    Dim station = startNode.Station + segment.Length * ratio
                    AddCustomDesignedPost(
                        result, stair, profile, segment, startNode, station,
                        railSign, sideOffsetX, sideOffsetY, ownerKind, ownerIndex)
                Next
                If segment.Kind = BridgeConeStairDesignedSegmentKind.Flight Then
                    nextFlightIndex += 1
                Else
                    nextRailLandingIndex += 1
                End If
            Next

            ' At each width change a horizontal rail is drawn at the junction node, from the
            ' earlier segment's edge to the later one's.
            For segmentIndex = 1 To compiled.Segments.Count - 1
                Dim previous = compiled.Segments(segmentIndex - 1)
                Dim current = compiled.Segments(segmentIndex)
                If Math.Abs(previous.Width - current.Width) <= 0.00000001 Then
                    Continue For
                End If
                ' The wider of the two segments owns the transition, and it must be a landing. A
                ' wider flight makes the stair invalid.
                Dim ownerSegmentIndex = If(previous.Width > current.Width,
                                           segmentIndex - 1, segmentIndex)
                Dim transitionLandingIndex = landingOwnerIndexes(ownerSegmentIndex)
                If transitionLandingIndex < 0 Then
                    Throw New System.IO.InvalidDataException(
                        "Переход ширины должен принадлежать площадке.")
                End If
                Dim node = compiled.Nodes(current.StartNodeIndex)
                Dim topElevation = node.WalkingElevation + stair.HandrailHeight
                Dim topPointLowerSide = PointOnRay(
                    profile.Anchor, profile.DirectionX, profile.DirectionY,
                    node.Station, topElevation)
                Dim topPointUpperSide = topPointLowerSide
                Dim lowerSideOffset = railSign * previous.Width * 0.5
                Dim upperSideOffset = railSign * current.Width * 0.5
                topPointLowerSide = New BridgeConeDesignPoint(
                    topPointLowerSide.X - profile.DirectionY * lowerSideOffset,
                    topPointLowerSide.Y + profile.DirectionX * lowerSideOffset,
                    topPointLowerSide.Z)
                topPointUpperSide = New BridgeConeDesignPoint(
                    topPointUpperSide.X - profile.DirectionY * upperSideOffset,
                    topPointUpperSide.Y + profile.DirectionX * upperSideOffset,
                    topPointUpperSide.Z)
                result.RailSegments.Add(New BridgeConeStairRailGeometry(
                                            topPointLowerSide, topPointUpperSide,
                                            stair.BarSize,
                                            BridgeConeStairRailMemberKind.Handrail,
                                            BridgeConeStairRailOwnerKind.Landing,
                                            transitionLandingIndex,
                                            stair.BarSize))
                ' Posts run from the lower-side offset toward the upper side, leaving out the
                ' upper-side end. Their feet sit at the junction node's walking elevation.
                Dim postSpan = Math.Abs(upperSideOffset - lowerSideOffset)
                Dim transitionPostIntervalCount = Math.Max(
                    1, CInt(Math.Ceiling(postSpan / stair.PostSpacing)))
                For postIndex = 0 To transitionPostIntervalCount - 1
                    Dim ratio = CDbl(postIndex) /
                        CDbl(transitionPostIntervalCount)
                    Dim sideOffset = lowerSideOffset + (upperSideOffset - lowerSideOffset) * ratio
                    Dim bottomPoint = PointOnRay(
                        profile.Anchor, profile.DirectionX, profile.DirectionY,
                        node.Station, node.WalkingElevation)
                    bottomPoint = New BridgeConeDesignPoint(
                        bottomPoint.X - profile.DirectionY * sideOffset,
                        bottomPoint.Y + profile.DirectionX * sideOffset,
                        bottomPoint.Z)
                    result.RailSegments.Add(New BridgeConeStairRailGeometry(
                                                bottomPoint,
                                                New BridgeConeDesignPoint(
                                                    bottomPoint.X,
                                                    bottomPoint.Y,
                                                    topElevation),
                                                stair.BarSize,
                                                BridgeConeStairRailMemberKind.Post,
                                                BridgeConeStairRailOwnerKind.Landing,
                                                transitionLandingIndex,
                                                stair.BarSize))
                Next
            Next

            ' Closes the rail with a post at the end node of the last segment. Its owner index is
            ' the last entry of result.Flights or result.Landings, so those lists must already be
            ' filled.
            Dim upperSegment = compiled.Segments(compiled.Segments.Count - 1)
            Dim upperNode = compiled.Nodes(upperSegment.EndNodeIndex)
            Dim upperSideOffsetX = -profile.DirectionY * upperSegment.Width * 0.5
            Dim upperSideOffsetY = profile.DirectionX * upperSegment.Width * 0.5
            Dim upperOwner = If(upperSegment.Kind = BridgeConeStairDesignedSegmentKind.Flight,
                                BridgeConeStairRailOwnerKind.Flight,
                                BridgeConeStairRailOwnerKind.Landing)
            AddCustomDesignedPost(
                result, stair, profile, upperSegment,
                compiled.Nodes(upperSegment.StartNodeIndex),
                upperNode.Station, railSign, upperSideOffsetX,
                upperSideOffsetY, upperOwner,
                If(upperOwner = BridgeConeStairRailOwnerKind.Flight,
                   result.Flights.Count - 1, result.Landings.Count - 1))
        Next
    End Sub

    ''' <summary>
    ''' Adds one vertical post at a station along a segment, from the walking surface under it up to
    ''' the handrail line, shifted to the chosen side.
    ''' </summary>
    Private Shared Sub AddCustomDesignedPost(
        result As BridgeConeStairGeometryResult,
        stair As BridgeConeStairDesignParameters,
        profile As BridgeConeStairResolvedProfile,
        segment As BridgeConeStairCompiledProfileSegment,
        firstNode As BridgeConeStairCompiledProfileNode,
        station As Double,
        sign As Double,
        sideX As Double,
        sideY As Double,
        ownerKind As BridgeConeStairRailOwnerKind,
        ownerIndex As Integer)

        Dim walkingElevation As Double
        If segment.Kind = BridgeConeStairDesignedSegmentKind.Landing Then
            walkingElevation = firstNode.WalkingElevation
        Else
            ' The tread under the station is found by flooring the distance over the tread depth,
            ' clamped to the segment's steps. At the segment end this gives StepCount and is
            ' clamped to the last tread. For example, an offset of 0.8 with tread 0.3 gives step
            ' 2, so the foot is 3 rises below the start node.
            Dim stepIndex = Math.Min(
                segment.StepCount - 1,
                Math.Max(0, CInt(Math.Floor(
                    (station - firstNode.Station) / segment.TreadDepth))))
            walkingElevation = firstNode.WalkingElevation - (stepIndex + 1) * segment.Rise
        End If

        ' The clamped ratio keeps the post top between the segment's start and end heights.
        Dim ratio = Math.Max(
            0.0, Math.Min(1.0, (station - firstNode.Station) / segment.Length))
        ' The top falls linearly by segment.Height along the segment, plus the handrail height. It
        ' follows the handrail line when the end node lies Height below the start.
        Dim topElevation = firstNode.WalkingElevation -
            segment.Height * ratio + stair.HandrailHeight
        Dim bottomPoint = PointOnRay(
            profile.Anchor, profile.DirectionX, profile.DirectionY,
            station, walkingElevation)
        bottomPoint = New BridgeConeDesignPoint(
            bottomPoint.X + sideX * sign,
            bottomPoint.Y + sideY * sign, bottomPoint.Z)
        result.RailSegments.Add(New BridgeConeStairRailGeometry(
                                    bottomPoint,
                                    New BridgeConeDesignPoint(
                                        bottomPoint.X,
                                        bottomPoint.Y,
                                        topElevation),
                                    stair.BarSize,
                                    BridgeConeStairRailMemberKind.Post,
                                    ownerKind, ownerIndex, stair.BarSize))
    End Sub

    ''' <summary>
    ''' Appends a point unless it equals the last point exactly. Coordinates are compared without
    ''' tolerance, so nearly equal points are still both kept.
    ''' </summary>
    Private Shared Sub AppendDistinct(
        target As List(Of BridgeConeDesignPoint),
        value As BridgeConeDesignPoint)

        If target.Count > 0 Then
            Dim previous = target(target.Count - 1)
            If previous.X = value.X AndAlso
               previous.Y = value.Y AndAlso
               previous.Z = value.Z Then
                Return
            End If
        End If
        target.Add(value)
    End Sub

    ''' <summary>
    ''' Finishes a designed stair at the profile end: fixes the lengths, records the leftover drop
    ''' and snaps the last walking point onto profile.EndPoint.
    ''' </summary>
    Private Shared Sub ApplyDesignedTerminal(
        result As BridgeConeStairGeometryResult,
        profile As BridgeConeStairResolvedProfile,
        Optional preserveSegmentTopology As Boolean = False)

        result.BuiltLength = profile.RunLength
        result.CenterAvailableLength = profile.RunLength
        result.TerminalClearance = profile.TerminalClearance
        ' With no clearance the drop is 0. Only a drop above 1e-8 requires an end connection, so
        ' zero or negative clearance does not. For example, 0.12345 is reported as "0.123 м".
        result.TerminalDrop = If(profile.TerminalClearance.HasValue, profile.TerminalClearance.Value, 0.0)
        result.RequiresEndConnection = result.TerminalDrop > 0.00000001
        If result.RequiresEndConnection Then
            result.Warning = "Внешний конец лестницы требует отдельного сопряжения; остаточный перепад " &
                result.TerminalDrop.ToString("0.###", System.Globalization.CultureInfo.InvariantCulture) & " м."
        End If
        ' With an empty walking profile only the end point is added. The flights are left
        ' unchanged.
        If result.WalkingProfile.Count = 0 Then
            result.WalkingProfile.Add(profile.EndPoint)
            Return
        End If
        Dim endpointIndex = result.WalkingProfile.Count - 1
        result.WalkingProfile(endpointIndex) = profile.EndPoint
        ' When preserveSegmentTopology is set, the flights keep their own last points and only the
        ' combined profile is snapped.
        If Not preserveSegmentTopology AndAlso
                result.Flights.Count > 0 AndAlso
                result.Flights(result.Flights.Count - 1).WalkingProfile.Count > 0 Then
            Dim profileEndpointIndex = result.Flights(
                result.Flights.Count - 1).WalkingProfile.Count - 1
            result.Flights(result.Flights.Count - 1).WalkingProfile(
                profileEndpointIndex) = profile.EndPoint
        End If
    End Sub

    ''' <summary>
    ''' Deep-copies the parameters by a JSON round trip, so the copy can be changed without touching
    ''' the original. Only members that Json.NET serializes are carried over.
    ''' </summary>
    Private Shared Function CloneDesignedStair(
        value As BridgeConeStairDesignParameters) As BridgeConeStairDesignParameters

        ' Replace makes Json.NET build new objects and collections. Otherwise it would reuse ones
        ' created by the constructor and append to them.
        Return JsonConvert.DeserializeObject(Of BridgeConeStairDesignParameters)(
            JsonConvert.SerializeObject(value),
            New JsonSerializerSettings With {
                .ObjectCreationHandling = ObjectCreationHandling.Replace
            })
    End Function

End Class
