' Computes the ground contact of a tiered embankment slope that hangs off a bridge cap. The slope
' runs along each boundary sample's normal, and each tier drops by its height and is followed by a
' flat berm. It also builds the stations, break lines, core grids and quantities that come from
' that slope profile. AttachedProfileElevation and AttachedProfileBreakDistances define the
' piecewise profile, and every other method reuses them, so changing either one changes contact
' search, station layout and break lines together. Each method is Shared and keeps no state of its
' own: results go into the passed BridgeConeDesignGeometryResult, and failures surface as
' exceptions.
Imports System.Globalization
Imports System.IO

Partial Public NotInheritable Class BridgeConeDesignGeometry
    '''<summary>Малая величина, допустимая для численной погрешности без изменения заданной геометрии.</summary>
    '''<summary>Минимальная значимая длина рассчитанного среза трапецоида в метрах.</summary>


    ''' <summary>Проверяет, чтобы все полки одной насыпи не складывались и не пересекались.</summary>
    Private Shared Sub ValidateAttachedShelf(samples As List(Of AttachedBoundarySample))
        ' The first pass tests every pair of shelf segments (FinishedInner to FinishedOuter); a
        ' crossing means the shelf folds over itself. Pairs whose inner points lie within
        ' MinimumLength of each other are skipped, because segments starting at the same point
        ' would always register as touching.
        For first = 0 To samples.Count - 1
            Dim sample = samples(first)
            For second As Integer = first + 1 To samples.Count - 1
                Dim [next] = samples(second)
                If Distance2D(sample.FinishedInner, [next].FinishedInner) <= MinimumLength Then
                    Continue For
                End If
                If SegmentsCross(sample.FinishedInner.X, sample.FinishedInner.Y, sample.FinishedOuter.X, sample.FinishedOuter.Y,
                    [next].FinishedInner.X, [next].FinishedInner.Y, [next].FinishedOuter.X, [next].FinishedOuter.Y) Then
                    Throw New InvalidOperationException("Полка сопряжения с насадкой складывается или самопересекается.")
                End If
            Next
        Next
        ' The second pass treats the outer points as a polyline and tests edge first→first+1
        ' against each later edge that shares no vertex with it, starting at first+2. The bound
        ' Count - 2 keeps second + 1 in range. With five samples (edges 0..3), edge 0 is tested
        ' against edges 2 and 3, and edge 1 against edge 3.
        For first = 0 To samples.Count - 2
            For second As Integer = first + 2 To samples.Count - 2
                If SegmentsCross(samples(first).FinishedOuter.X, samples(first).FinishedOuter.Y, samples(first + 1).FinishedOuter.X, samples(first + 1).FinishedOuter.Y,
                    samples(second).FinishedOuter.X, samples(second).FinishedOuter.Y, samples(second + 1).FinishedOuter.X, samples(second + 1).FinishedOuter.Y) Then
                    Throw New InvalidOperationException("Внешняя кромка полки насадки самопересекается.")
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Returns the horizontal distance along the sample normal at which the attached profile first
    ''' reaches the ground. The crest must stand more than tolerance above the ground at the sample
    ''' point. This guarantees a positive difference at distance 0, which the bracket search below
    ''' relies on.
    ''' </summary>
    Private Shared Function FindAttachedDaylight(parameters As BridgeConeEndDesignParameters, sample As BoundarySample, maximum As Double, tolerance As Double, terrain As BridgeConeTerrainSampler, terrainProfile As BridgeConeTerrainProfileSampler) As Double
        If sample.CrestElevation - RequireGround(parameters, terrain, sample.X, sample.Y) <= tolerance Then Throw New InvalidOperationException("Основание достигает или превышает внешнюю кромку полки насадки.")
        ' In terrain-surface mode with a profile sampler, the segment-wise analytic search
        ' replaces the stepped scan.
        If parameters.GroundMode = BridgeConeDesignGroundMode.TerrainSurface AndAlso terrainProfile IsNot Nothing Then Return FindAttachedDaylightOnTerrainProfile(parameters, sample, maximum, tolerance, terrain, terrainProfile)
        Dim near = 0.0R
        ' The step is at most 0.1, shrinks to maximum/4096 on short rays, and never drops below
        ' tolerance. The station count is capped at 20000 by widening the step. Example: maximum
        ' 5000 gives a step of 0.1 and 50000 stations, so the count becomes 20000 and the step
        ' 0.25.
        Dim [step] = Math.Max(tolerance, Math.Min(0.1R, maximum / 4096.0R))
        Dim count = CInt(Math.Ceiling(maximum / [step]))
        If count > 20000 Then
            count = 20000
            [step] = maximum / count
        End If
        ' The scan stops at the first station where the profile is at or below the ground. The
        ' previous station (near) is still above, so the crossing is bracketed and bisected until
        ' the bracket is no wider than tolerance, and the bracket's midpoint is returned.
        For index = 1 To count
            ' Math.Min keeps the last station at maximum when count * step overshoots it.
            Dim distance = Math.Min(maximum, index * [step])
            If AttachedProfileDifference(parameters, sample, distance, terrain) <= 0.0R Then
                While distance - near > tolerance
                    Dim middle = (near + distance) / 2.0R
                    If AttachedProfileDifference(parameters, sample, middle, terrain) > 0.0R Then
                        near = middle
                    Else
                        distance = middle
                    End If
                End While
                Return (near + distance) / 2.0R
            End If
            ' The current station becomes the lower end of the next bracket, since its difference
            ' was positive.
            near = distance
        Next
        ' No sign change was found within maximum.
        Throw New InvalidOperationException("Подошва конуса не найдена в пределах " & maximum.ToString("0.###", CultureInfo.InvariantCulture) & " м.")
    End Function

    ''' <summary>
    ''' Works on an explicit terrain profile along the ray instead of sampled ground. Points are
    ''' sorted by distance and added one by one, and each new ground segment is checked for contact
    ''' as soon as it forms, so the first contact along the ray wins. Missing, short or flagged
    ''' profiles lead to coverage exceptions that differ from the plain not-found failure.
    ''' </summary>
    Private Shared Function FindAttachedDaylightOnTerrainProfile(parameters As BridgeConeEndDesignParameters, sample As BoundarySample,
        maximum As Double, tolerance As Double, terrain As BridgeConeTerrainSampler, terrainProfile As BridgeConeTerrainProfileSampler) As Double
        ' The profile sampler is invoked with the ray origin, its direction and its length.
        Dim nativeProfile = terrainProfile(sample.X, sample.Y, sample.NormalX, sample.NormalY, maximum)
        If nativeProfile Is Nothing Then Throw New BridgeConeTerrainCoverageException(BridgeConeTerrainCoverageReason.ProfileMissing, "ЦМР не содержит профиль по лучу откоса.")

        Dim pointsList = New List(Of BridgeConeTerrainProfilePoint)()
        For Each profilePoint As BridgeConeTerrainProfilePoint In nativeProfile.OrderBy(Function(item) item.Distance)
            ' Any non-finite station or elevation aborts the whole search rather than being
            ' skipped.
            If Not IsFinite(profilePoint.Distance) OrElse Not IsFinite(profilePoint.Elevation) Then Throw New InvalidDataException("Профиль ЦМР содержит недопустимые значения.")
            ' Points more than tolerance outside [0, maximum] are ignored; points just outside are
            ' clamped onto the range below.
            If profilePoint.Distance < -tolerance OrElse profilePoint.Distance > maximum + tolerance Then Continue For

            Dim clampedDistance = Math.Max(0.0R, Math.Min(maximum, profilePoint.Distance))
            ' Округление продолжения Cogo не должно создавать искусственный скачок профиля.
            If pointsList.Count > 0 AndAlso Math.Abs(clampedDistance - pointsList(pointsList.Count - 1).Distance) <= 0.000000001R Then
                ' Stations within 1e-9 of the previous one replace it, keeping the later
                ' elevation, so no zero-length ground segment is formed.
                pointsList(pointsList.Count - 1) = New BridgeConeTerrainProfilePoint(clampedDistance, profilePoint.Elevation)
            Else
                pointsList.Add(New BridgeConeTerrainProfilePoint(clampedDistance, profilePoint.Elevation))
            End If

            ' The first kept point must lie within tolerance of the ray start; it is then moved to
            ' exactly 0 so the first ground segment begins at the shelf edge.
            If pointsList.Count = 1 Then
                If pointsList(0).Distance > tolerance Then
                    Throw New BridgeConeTerrainCoverageException(BridgeConeTerrainCoverageReason.ProfileStartNotCovered, "ЦМР не покрывает начало луча откоса без экстраполяции.")
                End If
                pointsList(0) = New BridgeConeTerrainProfilePoint(0.0R, pointsList(0).Elevation)
                ' При совпадении начала профиля и внешней кромки полки точка превращения уже оказывается выше
                ' поверхности земли. Начальная точка является устойчивой границей, а не контактом участка.
                If AttachedProfileElevation(parameters, sample, 0.0R) - pointsList(0).Elevation <= 0.0R Then Return 0.0R
            ElseIf pointsList.Count > 1 Then
                ' Each new ground segment is intersected with the profile, split at the profile's
                ' tier and berm breaks.
                Dim contact = FindAttachedProfileSegmentContact(parameters, sample, pointsList(pointsList.Count - 2), pointsList(pointsList.Count - 1), tolerance, terrain, AttachedProfileBreakDistances(parameters, sample))
                If contact.HasValue Then Return contact.Value
            End If
        Next

        ' Reached only when no segment produced a contact; fewer than two points means there was
        ' no usable ground line at all.
        If pointsList.Count < 2 Then ThrowTerrainProfileCoverage(nativeProfile, BridgeConeTerrainCoverageReason.ProfileMissing, "ЦМР не содержит непрерывный профиль по лучу откоса.")
        Dim lastDistance = pointsList(pointsList.Count - 1).Distance
        ' A profile that stops more than tolerance short of maximum cannot rule out a contact
        ' farther out, so it is reported as a coverage problem instead of being extrapolated.
        If maximum - lastDistance > tolerance Then ThrowTerrainProfileCoverage(nativeProfile, BridgeConeTerrainCoverageReason.ProfileEndsBeforeContact, "ЦМР заканчивается раньше найденной подошвы конуса; экстраполяция не используется.")
        Dim explicitStateProfile = TryCast(nativeProfile, BridgeConeTerrainProfile)
        ' A profile flagged InvalidNativeData is not accepted as proof that no contact exists,
        ' even when it spans the whole ray.
        If explicitStateProfile IsNot Nothing AndAlso explicitStateProfile.DiagnosticKind = BridgeConeTerrainProfileDiagnosticKind.InvalidNativeData Then _
            ThrowTerrainProfileCoverage(nativeProfile, BridgeConeTerrainCoverageReason.ProfileEndsBeforeContact, "Профиль ЦМР не подтверждает отсутствие контакта.")
        ' The profile covers the full ray and stays below the slope throughout.
        Throw New InvalidOperationException("Подошва конуса не найдена в пределах " & maximum.ToString("0.###", CultureInfo.InvariantCulture) & " м.")
    End Function

    ''' <summary>Находит пересечение между соседними точками земли только внутри её сегмента.</summary>
    Private Shared Function FindAttachedProfileSegmentContact(parameters As BridgeConeEndDesignParameters,
        sample As BoundarySample, profileFirst As BridgeConeTerrainProfilePoint, profileLast As BridgeConeTerrainProfilePoint,
        tolerance As Double, terrain As BridgeConeTerrainSampler, breakDistances As IEnumerable(Of Double)) As Double?
        ' Stations must increase; a reversed pair means the profile was not sorted.
        If profileLast.Distance < profileFirst.Distance Then Throw New InvalidDataException("Станции профиля ЦМР расположены не по порядку.")
        ' Интервалы строятся между переломами земли и насыпи, чтобы каждый случай относился только к
        ' своей кусочной аналитической функции и не зависел от выбранного столбца или шага.
        Dim transitions = New SortedSet(Of Double) From {profileFirst.Distance, profileLast.Distance}
        ' Only breaks strictly inside the segment are added; the SortedSet drops duplicates of the
        ' endpoints.
        For Each transitionDistance In breakDistances
            If transitionDistance > profileFirst.Distance AndAlso transitionDistance < profileLast.Distance Then transitions.Add(transitionDistance)
        Next
        Dim intervalBoundaries = transitions.ToList()
        ' Within one interval the ground is linear (interpolated between the two profile points)
        ' and the profile is linear (a single slope run or berm). Their difference is therefore
        ' linear, and a sign change has exactly one root. Example: left 10, right 12, differences
        ' 0.4 and −0.1 give 10 + 0.4·2/0.5 = 11.6.
        For index = 0 To intervalBoundaries.Count - 2
            Dim left = intervalBoundaries(index), right = intervalBoundaries(index + 1)
            Dim middle = (left + right) * 0.5R
            ' Each interval's two ends and its midpoint go through ValidateStrictTerrainCoverage
            ' before its elevations are used.
            ValidateStrictTerrainCoverage(parameters, terrain, sample, left)
            ValidateStrictTerrainCoverage(parameters, terrain, sample, middle)
            ValidateStrictTerrainCoverage(parameters, terrain, sample, right)
            Dim profileSpan = profileLast.Distance - profileFirst.Distance
            ' When the ground segment is no longer than tolerance, both fractions become 1, so the
            ' whole interval uses profileLast's elevation and no near-zero division occurs.
            Dim leftFraction = If(profileSpan <= tolerance, 1.0R, (left - profileFirst.Distance) / profileSpan)
            Dim rightFraction = If(profileSpan <= tolerance, 1.0R, (right - profileFirst.Distance) / profileSpan)
            Dim leftTerrain = profileFirst.Elevation + (profileLast.Elevation - profileFirst.Elevation) * leftFraction
            Dim rightTerrain = profileFirst.Elevation + (profileLast.Elevation - profileFirst.Elevation) * rightFraction
            Dim leftDifference = AttachedProfileElevation(parameters, sample, left) - leftTerrain
            Dim rightDifference = AttachedProfileElevation(parameters, sample, right) - rightTerrain
            ' A left end already at or below ground is itself the contact.
            If leftDifference <= 0.0R Then Return left
            If rightDifference <= 0.0R Then
                Dim denominator = leftDifference - rightDifference
                ' When the two differences are nearly equal (within StandardTiny), the
                ' interpolation is unstable, so the right end is returned instead.
                Return If(Math.Abs(denominator) <= StandardTiny, right, left + leftDifference * (right - left) / denominator)
            End If
        Next
        ' Nothing (an empty Double?) tells the caller to continue with the next ground segment.
        Return Nothing
    End Function

    ''' <summary>
    ''' Positive while the profile is above the ground at the point that lies distance along the
    ''' sample normal.
    ''' </summary>
    Private Shared Function AttachedProfileDifference(
        parameters As BridgeConeEndDesignParameters,
        sample As BoundarySample,
        distance As Double,
        terrain As BridgeConeTerrainSampler) As Double
        Dim x = sample.X + sample.NormalX * distance
        Dim y = sample.Y + sample.NormalY * distance
        Return AttachedProfileElevation(parameters, sample, distance) - RequireGround(parameters, terrain, x, y)
    End Function

    ''' <summary>
    ''' Walks the tiers, where each slope run covers height * slope horizontally while dropping
    ''' height, and a flat berm follows every tier but the last. Past the final tier the last slope
    ''' simply continues down. Example: crest 100, two tiers of height 6 and slope 1.5, berm 2.
    ''' Distance 9 gives 94, distance 10 lies on the berm at 94, and distance 14 gives 100 − 6 −
    ''' 3/1.5 = 92. Negative distances are treated as 0.
    ''' </summary>
    Private Shared Function AttachedProfileElevation(parameters As BridgeConeEndDesignParameters, sample As BoundarySample, distance As Double) As Double
        Dim value = Math.Max(0.0R, distance)
        Dim tierCount = EffectiveTierCount(parameters)
        Dim verticalAccumulated = 0.0R
        ' Used only when the distance lies beyond every tier, to extend the last slope below its
        ' nominal height.
        Dim lastTierSlope = TierSlope(parameters, sample, tierCount - 1)
        For tier = 0 To tierCount - 1
            Dim slope = TierSlope(parameters, sample, tier)
            Dim height = TierHeight(parameters, tier)
            Dim horizontalLength = height * slope
            If value <= horizontalLength Then Return sample.CrestElevation - verticalAccumulated - value / slope
            value -= horizontalLength
            verticalAccumulated += height
            lastTierSlope = slope
            If tier < tierCount - 1 Then
                Dim bermWidth = TierBermWidth(parameters, tier)
                If value <= bermWidth Then Return sample.CrestElevation - verticalAccumulated
                value -= bermWidth
            End If
        Next
        Return sample.CrestElevation - verticalAccumulated - value / lastTierSlope
    End Function

    ''' <summary>Возвращает расстояния от оси насадки до неизменных переломов профиля.</summary>
    Private Shared Function AttachedProfileBreakDistances(parameters As BridgeConeEndDesignParameters, sample As BoundarySample) As List(Of Double)
        ' Lists 0, the end of each slope run, and the end of each berm, with no berm after the
        ' last tier. For the example above the result is 0, 9, 11, 20, in increasing order.
        Dim result = New List(Of Double) From {0.0R}
        Dim current = 0.0R
        Dim tierCount = EffectiveTierCount(parameters)
        For tier = 0 To tierCount - 1
            current += TierHeight(parameters, tier) * TierSlope(parameters, sample, tier)
            result.Add(current)
            If tier < tierCount - 1 Then
                current += TierBermWidth(parameters, tier)
                result.Add(current)
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Produces station distances from 0 to daylight that include every profile break before
    ''' daylight. It subdivides the break intervals until the total reaches at least
    ''' requestedSegments. Extra divisions are shared in proportion to each interval's length using
    ''' largest remainders.
    ''' </summary>
    Private Shared Function BuildAttachedProfileStations(parameters As BridgeConeEndDesignParameters, sample As BoundarySample, daylight As Double, requestedSegments As Integer) As List(Of Double)
        Dim breaks = AttachedProfileBreakDistances(parameters, sample)
        ' Breaks beyond daylight are clamped onto it and then removed as duplicates in the next
        ' loop.
        breaks.Add(daylight)
        For index = 0 To breaks.Count - 1
            breaks(index) = Math.Max(0.0R, Math.Min(daylight, breaks(index)))
        Next
        ' target is never below the number of break intervals.
        Dim target = Math.Max(breaks.Count - 1, requestedSegments)
        Dim boundaries = New List(Of Double) From {0.0R}
        For index = 1 To breaks.Count - 1
            If breaks(index) > boundaries(boundaries.Count - 1) + 0.0000000001R Then boundaries.Add(breaks(index))
        Next
        If boundaries(boundaries.Count - 1) < daylight - 0.0000000001R Then boundaries.Add(daylight)
        ' The last boundary is forced to exactly daylight, even when a break fell within 1e-10
        ' below it.
        boundaries(boundaries.Count - 1) = daylight
        Dim segments = boundaries.Count - 1, divisions = New Integer(segments - 1) {}, fractions = New Double(segments - 1) {}
        ' Example: daylight 20, boundaries 0, 9, 11, 20 and target 10 give 3 segments and
        ' remainder 7. The shares are 3.15, 0.7 and 3.15, so the divisions start at 4, 1, 4 with
        ' fractions 0.15, 0.7, 0.15. The loop below then gives the extra one to the middle
        ' interval, for 4, 2, 4.
        Dim remainder = target - segments
        For index = 0 To segments - 1
            divisions(index) = 1
            If remainder > 0 Then
                Dim share = remainder * (boundaries(index + 1) - boundaries(index)) / daylight
                Dim whole = CInt(Math.Floor(share))
                divisions(index) += whole
                fractions(index) = share - whole
            End If
        Next
        ' Each pass gives one extra division to the interval with the largest leftover fraction,
        ' with ties going to the lower index. That interval's fraction is then set to −1 so it is
        ' not chosen again while others remain.
        While divisions.Sum() < target
            Dim bestIndex = 0
            For index = 1 To segments - 1
                If fractions(index) > fractions(bestIndex) Then bestIndex = index
            Next
            divisions(bestIndex) += 1
            fractions(bestIndex) = -1.0R
        End While
        Dim result = New List(Of Double) From {0.0R}
        For index = 0 To segments - 1
            Dim divisionCount = divisions(index), startDistance = boundaries(index), endDistance = boundaries(index + 1)
            For division = 1 To divisionCount
                ' The last division takes endDistance exactly, so interpolation rounding cannot
                ' shift a break.
                result.Add(If(division = divisionCount, endDistance, startDistance + (endDistance - startDistance) * division / divisionCount))
            Next
        Next
        Return result
    End Function

    ''' <summary>
    ''' Fills the core grids under the cap. Each longitudinal fraction gives a transverse line
    ''' between the left and right crest edges, interpolated corner to corner. Nodes along that line
    ''' are lowered by reserve and paired with the ground below them. Every design node must stay
    ''' more than tolerance above the ground.
    ''' </summary>
    Private Shared Sub BuildAttachedCoreGrids(result As BridgeConeDesignGeometryResult,
        parameters As BridgeConeEndDesignParameters,
        boundary As BridgeConeDesignCrestBoundary,
        reserve As Double,
        longitudinalFractions As List(Of Double),
        transverseFractions As List(Of Double),
        terrain As BridgeConeTerrainSampler,
        tolerance As Double)
        ' The node count is multiplied as Long so that large fraction lists cannot overflow
        ' Integer before the limit check.
        If CLng(longitudinalFractions.Count) * CLng(transverseFractions.Count) > StandardMaximumGridNodes Then Throw New InvalidOperationException("Сетка внутреннего тела конуса превышает 1 000 000 точек. Увеличьте шаг дискретизации.")

        For Each fraction In longitudinalFractions
            Dim near = Lerp(boundary.NearLeft, boundary.FarLeft, fraction)
            Dim far = Lerp(boundary.NearRight, boundary.FarRight, fraction)
            Dim designRow = New List(Of BridgeConeDesignPoint)()
            Dim groundRow = New List(Of BridgeConeDesignPoint)()
            For Each transverseFraction In transverseFractions
                Dim point = Lerp(near, far, transverseFraction)
                Dim designPoint = New BridgeConeDesignPoint(point.X, point.Y, point.Z - reserve)
                Dim ground = RequireGround(parameters, terrain, designPoint.X, designPoint.Y)
                If designPoint.Z <= ground + tolerance Then Throw New InvalidOperationException("Основание пересекает внутреннее тело конуса под насадкой.")
                designRow.Add(designPoint)
                groundRow.Add(New BridgeConeDesignPoint(designPoint.X, designPoint.Y, ground))
            Next
            result.CoreDesignGrid.Add(designRow)
            result.CoreGroundGrid.Add(groundRow)
        Next
    End Sub

    ''' <summary>
    ''' Same grid construction, but the left and right edges come from points at the given fraction
    ''' along the resolved crest paths instead of straight corner interpolation.
    ''' </summary>
    Private Shared Sub BuildAttachedCoreGrids(result As BridgeConeDesignGeometryResult,
        parameters As BridgeConeEndDesignParameters,
        paths As BridgeConeResolvedCrestPaths,
        reserve As Double,
        longitudinalFractions As List(Of Double),
        transverseFractions As List(Of Double),
        terrain As BridgeConeTerrainSampler,
        tolerance As Double)
        If CLng(longitudinalFractions.Count) * CLng(transverseFractions.Count) > StandardMaximumGridNodes Then Throw New InvalidOperationException("Сетка внутреннего тела конуса превышает 1 000 000 точек. Увеличьте шаг дискретизации.")

        For Each fraction In longitudinalFractions
            Dim near = BridgeConeCrestPathGeometry.PointAtFraction(paths.Left, fraction)
            Dim far = BridgeConeCrestPathGeometry.PointAtFraction(paths.Right, fraction)
            Dim designRow = New List(Of BridgeConeDesignPoint)()
            Dim groundRow = New List(Of BridgeConeDesignPoint)()
            For Each transverseFraction In transverseFractions
                Dim point = Lerp(near, far, transverseFraction)
                Dim designPoint = New BridgeConeDesignPoint(point.X, point.Y, point.Z - reserve)
                Dim ground = RequireGround(parameters, terrain, designPoint.X, designPoint.Y)
                If designPoint.Z <= ground + tolerance Then Throw New InvalidOperationException("Основание пересекает внутреннее тело конуса под насадкой.")
                designRow.Add(designPoint)
                groundRow.Add(New BridgeConeDesignPoint(designPoint.X, designPoint.Y, ground))
            Next
            result.CoreDesignGrid.Add(designRow)
            result.CoreGroundGrid.Add(groundRow)
        Next
    End Sub

    ''' <summary>
    ''' Adds one break line per tier except the last, at the end of that tier's slope run; the last
    ''' tier has no following berm.
    ''' </summary>
    Private Shared Sub BuildAttachedTierBreaklines(result As BridgeConeDesignGeometryResult, parameters As BridgeConeEndDesignParameters, samples As List(Of BoundarySample), rayLengths As List(Of Double))
        For tier = 0 To EffectiveTierCount(parameters) - 2
            AddAttachedProfileBreakline(result.TierBreaklines, result, parameters, samples, rayLengths, Function(boundarySample) AttachedTierSlopeEndDistance(parameters, boundarySample, tier))
        Next
    End Sub

    ''' <summary>
    ''' Adds the outer berm edge after each tier except the last; berms no wider than MinimumLength
    ''' produce no line.
    ''' </summary>
    Private Shared Sub BuildAttachedBermBreaklines(result As BridgeConeDesignGeometryResult, parameters As BridgeConeEndDesignParameters, samples As List(Of BoundarySample), rayLengths As List(Of Double))
        For tier = 0 To EffectiveTierCount(parameters) - 2
            If TierBermWidth(parameters, tier) <= MinimumLength Then Continue For
            AddAttachedProfileBreakline(result.BermBreaklines, result, parameters, samples, rayLengths, Function(boundarySample) AttachedTierSlopeEndDistance(parameters, boundarySample, tier) + TierBermWidth(parameters, tier))
        Next
    End Sub

    ''' <summary>Добавляет линию излома профиля с учётом укорочения до границы основания.</summary>
    Private Shared Sub AddAttachedProfileBreakline(target As List(Of List(Of BridgeConeDesignPoint)), result As BridgeConeDesignGeometryResult,
        parameters As BridgeConeEndDesignParameters, samples As List(Of BoundarySample), rayLengths As List(Of Double), distanceSelector As Func(Of BoundarySample, Double))
        ' samples, rayLengths and result.Daylight are indexed in parallel. Each break distance is
        ' clamped to its ray length. When it reaches the ray end (within a relative 1e-9), the
        ' stored daylight point is reused so the line meets the daylight exactly. Otherwise a
        ' point on the profile is computed.
        Dim breakline = New List(Of BridgeConeDesignPoint)()
        For index = 0 To samples.Count - 1
            Dim boundarySample = samples(index)
            Dim distance = Math.Min(distanceSelector(boundarySample), rayLengths(index))
            If Math.Abs(distance - rayLengths(index)) <= 0.000000001 * Math.Max(1.0R, rayLengths(index)) Then
                breakline.Add(result.Daylight(index))
            Else
                breakline.Add(New BridgeConeDesignPoint(boundarySample.X + boundarySample.NormalX * distance, boundarySample.Y + boundarySample.NormalY * distance,
                    AttachedProfileElevation(parameters, boundarySample, distance)))
            End If
        Next
        ' A break line that LinesCoincide matches to the daylight line is dropped, so that edge is
        ' not duplicated.
        If Not LinesCoincide(breakline, result.Daylight) Then target.Add(breakline)
    End Sub

    ''' <summary>
    ''' Sums the slope runs of tiers 0..tierIndex and the berms between them. With the earlier
    ''' example, tier 1 ends at 9 + 2 + 9 = 20, matching the break list.
    ''' </summary>
    Private Shared Function AttachedTierSlopeEndDistance(parameters As BridgeConeEndDesignParameters, sample As BoundarySample, tierIndex As Integer) As Double
        Dim distance = 0.0R
        For tier = 0 To tierIndex
            distance += TierHeight(parameters, tier) * TierSlope(parameters, sample, tier)
            If tier < tierIndex Then distance += TierBermWidth(parameters, tier)
        Next
        Return distance
    End Function

    ''' <summary>
    ''' Spans the samples with a positive shelf width, widened by one sample on each side within
    ''' bounds. It takes column 1 of each design-grid row in reverse order. Example: widths positive
    ''' at indices 3..5 out of 8 give rows 6 down to 2; with no positive width no line is added.
    ''' </summary>
    Private Shared Sub AddAttachedShelfOuterBreakline(result As BridgeConeDesignGeometryResult, samples As List(Of AttachedBoundarySample))
        Dim first = samples.FindIndex(Function(item) item.ShelfWidth > 0.0R)
        If first < 0 Then Return
        Dim last = samples.FindLastIndex(Function(item) item.ShelfWidth > 0.0R)
        Dim startIndex = Math.Max(0, first - 1)
        Dim endIndex = Math.Min(samples.Count - 1, last + 1)
        Dim line = New List(Of BridgeConeDesignPoint)()
        For index = endIndex To startIndex Step -1
            line.Add(result.DesignGrid(index)(1))
        Next
        result.BermBreaklines.Add(line)
    End Sub

    ''' <summary>
    ''' The return value of each grid accumulation is added to EarthworkGrossVolume. The shelf
    ''' call's fourth argument, shelfSlope, then becomes SlopeArea.
    ''' </summary>
    Private Shared Sub ComputeAttachedQuantities(result As BridgeConeDesignGeometryResult)
        Dim shelfSlope As Double, coreVolume As Double
        result.EarthworkGrossVolume += AccumulateGridQuantities(result.DesignGrid, result.GroundGrid, True, shelfSlope)
        result.SlopeArea = shelfSlope
        result.EarthworkGrossVolume += AccumulateGridQuantities(result.CoreDesignGrid, result.CoreGroundGrid, False, coreVolume)
    End Sub

    ''' <summary>
    ''' Immutable boundary row descriptor; Station defaults to 0 when omitted.
    ''' </summary>
    Private NotInheritable Class StandardBoundaryRow
        Friend Sub New(kind As StandardBoundaryKind, theta As Double, frontOffset As Double, Optional station As Double = 0.0R)
            _Kind = kind : _Theta = theta : _FrontOffset = frontOffset : _Station = station
        End Sub
        Friend ReadOnly Property Kind As StandardBoundaryKind
        Friend ReadOnly Property Theta As Double
        Friend ReadOnly Property FrontOffset As Double
        Friend ReadOnly Property Station As Double
    End Class

    ''' <summary>
    ''' Immutable location of a depth within a tier, with a flag for the wedge case.
    ''' </summary>
    Private NotInheritable Class StandardProfileLocation
        Friend Sub New(tierIndex As Integer, depth As Double, isWedge As Boolean)
            _TierIndex = tierIndex : _Depth = depth : _IsWedge = isWedge
        End Sub
        Friend ReadOnly Property TierIndex As Integer
        Friend ReadOnly Property Depth As Double
        Friend ReadOnly Property IsWedge As Boolean
    End Class
    ''' <summary>
    ''' Immutable profile column; the contact point and clamped flag are optional and start empty
    ''' and False.
    ''' </summary>
    Private NotInheritable Class StandardProfileColumn
        Friend Sub New(tierIndex As Integer, depth As Double, incomingPatch As StandardIncomingPatchKind, incomingTierIndex As Integer, Optional contactPoint As BridgeConeDesignPoint? = Nothing, Optional isClamped As Boolean = False)
            _TierIndex = tierIndex : _Depth = depth : _IncomingPatch = incomingPatch : _IncomingTierIndex = incomingTierIndex : _ContactPoint = contactPoint : _IsClamped = isClamped
        End Sub
        Friend ReadOnly Property TierIndex As Integer : Friend ReadOnly Property Depth As Double : Friend ReadOnly Property IncomingPatch As StandardIncomingPatchKind : Friend ReadOnly Property IncomingTierIndex As Integer : Friend ReadOnly Property ContactPoint As BridgeConeDesignPoint? : Friend ReadOnly Property IsClamped As Boolean
        ''' <summary>
        ''' Returns a copy carrying the contact and leaves the current instance unchanged.
        ''' </summary>
        Friend Function WithContact(point As BridgeConeDesignPoint, clamped As Boolean) As StandardProfileColumn
            Return New StandardProfileColumn(TierIndex, Depth, IncomingPatch, IncomingTierIndex, point, clamped)
        End Function
    End Class
    Partial Private NotInheritable Class StandardDaylightContact
    End Class
End Class
