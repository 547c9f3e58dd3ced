' Turns a four-corner crest outline into an ordered ring of boundary samples, and finds for each
' sample where the designed cone slope meets the ground. ValidateCrestBoundary checks the outline.
' SampleCrest walks the left side, the front and the right side, and adds corner fans whose
' normals and left/front/right weights blend from one side to the next; BuildSectionRowIndices
' then picks one representative row per side. For a sample, ProfileElevation and
' ProfileBreakDistances describe the stepped design profile (abutment berm, tiers, intermediate
' berms), with slopes blended from the sample's weights. FindDaylight either marches and bisects
' against sampled ground or intersects a terrain profile segment by segment, and
' BuildProfileStations lays out stations from the crest out to a given daylight distance while
' keeping every profile break.
Partial Public NotInheritable Class BridgeConeDesignGeometry

    ''' <summary>
    ''' Returns the crest elevation the sampler reports at (x, y); SampleCrest calls it only in
    ''' road-elevation mode. A missing sampler or an uncovered point raises
    ''' InvalidOperationException, while a NaN or infinite value raises InvalidDataException, so
    ''' callers can tell absent data from bad data.
    ''' </summary>
    Private Shared Function RequireCrestElevation(
        sampler As BridgeConeTerrainSampler,
        x As Double,
        y As Double) As Double
        If sampler Is Nothing Then
            Throw New InvalidOperationException(
                "Источник дорожных отметок бровки недоступен.")
        End If

        Dim elevation As Double
        ' The delegate's Boolean result says whether the point is covered, and elevation is read
        ' only after a True result.
        If Not sampler.Invoke(x, y, elevation) Then
            Throw New InvalidOperationException(
                "Источник дорожных отметок не содержит значение в точке бровки.")
        End If
        If Not IsFinite(elevation) Then
            Throw New IO.InvalidDataException(
                "Источник дорожных отметок вернул недопустимое значение.")
        End If

        Return elevation
    End Function

    ''' <summary>
    ''' Requires the four crest corners to form a strictly convex quadrilateral taken in the order
    ''' NearLeft, FarLeft, FarRight, NearRight, turning counterclockwise in X-Y (every cross product
    ''' positive). Z is checked only when requireElevations is True.
    ''' </summary>
    Private Shared Sub ValidateCrestBoundary(
        boundary As BridgeConeDesignCrestBoundary,
        requireElevations As Boolean)
        If boundary Is Nothing Then
            Throw New InvalidOperationException(
                "Контур бровки конуса отсутствует.")
        End If

        Dim points() As BridgeConeDesignPoint = {
            boundary.NearLeft,
            boundary.FarLeft,
            boundary.FarRight,
            boundary.NearRight
        }
        ' Coordinates are checked before any geometry, because a NaN would make both the length
        ' test and the cross-product test compare False and let a broken outline pass.
        For Each item In points
            If Not IsFinite(item.X) OrElse Not IsFinite(item.Y) Then
                Throw New InvalidOperationException(
                    "Контур бровки конуса содержит недопустимые координаты.")
            End If
            If requireElevations AndAlso Not IsFinite(item.Z) Then
                Throw New InvalidOperationException(
                    "Контур верха откосных крыльев содержит недопустимую отметку.")
            End If
        Next

        ' For each corner, the edge to the next corner (wrapping with Mod) must be longer than
        ' MinimumLength, and the turn into the following edge must be a left turn. Example:
        ' NearLeft (0,0), FarLeft (10,0), FarRight (10,8), NearRight (0,8). The first edge is
        ' (10,0), and the next corner gives cross = 10·8 − 0·0 = 80, which passes.
        For index As Integer = 0 To points.Length - 1
            Dim firstPoint = points(index)
            Dim secondPoint = points(
                (index + 1) Mod points.Length)
            Dim deltaX = secondPoint.X - firstPoint.X
            Dim deltaY = secondPoint.Y - firstPoint.Y
            Dim edgeLength = Math.Sqrt(
                deltaX * deltaX + deltaY * deltaY)
            If edgeLength <= MinimumLength Then
                Throw New InvalidOperationException(
                    "Контур бровки конуса содержит участок нулевой длины.")
            End If

            Dim thirdPoint = points(
                (index + 2) Mod points.Length)
            ' cross is the z-component of this edge crossed with the next one. Requiring it above
            ' 1e-9 at all four corners rejects collinear corners, reflex corners and clockwise
            ' order. It also rejects crossed bow-tie outlines, because those mix turn signs.
            Dim cross =
                deltaX * (thirdPoint.Y - secondPoint.Y) -
                deltaY * (thirdPoint.X - secondPoint.X)
            If cross <= 0.000000001 Then
                Throw New InvalidOperationException(
                    "Контур бровки конуса должен быть выпуклым и задан " &
                    "без самопересечений.")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Builds the crest samples in one open chain: the left side (segment 0), the front (segment 1)
    ''' and the right side (segment 2), with a fan of samples at each near corner. The far edge
    ''' between FarRight and FarLeft is not sampled.
    ''' </summary>
    Private Shared Function SampleCrest(
        parameters As BridgeConeEndDesignParameters,
        stepValue As Double,
        boundary As BridgeConeDesignCrestBoundary,
        crestElevationSampler As BridgeConeTerrainSampler) _
        As List(Of BoundarySample)
        ' This order differs from ValidateCrestBoundary's order: the chain runs from the far-left
        ' corner, through both near corners, to the far-right corner.
        Dim points() As BridgeConeDesignPoint = {
            boundary.FarLeft,
            boundary.NearLeft,
            boundary.NearRight,
            boundary.FarRight
        }
        Dim lengths As New List(Of Double)
        Dim normals As New List(Of Double())

        ' Each side's normal is its direction turned 90° left, (−dy, dx)/length, so it is a unit
        ' vector. With counterclockwise corners this reversed walk puts the normals outside the
        ' quadrilateral. In the example above, FarLeft→NearLeft has direction (−10,0) and normal
        ' (0,−1), which points away from the interior.
        For sideIndex As Integer = 0 To 2
            Dim deltaX =
                points(sideIndex + 1).X - points(sideIndex).X
            Dim deltaY =
                points(sideIndex + 1).Y - points(sideIndex).Y
            Dim sideLength = Math.Sqrt(
                deltaX * deltaX + deltaY * deltaY)
            If sideLength <= MinimumLength Then
                Throw New InvalidOperationException(
                    "Бровка конуса содержит участок нулевой длины.")
            End If
            lengths.Add(sideLength)
            normals.Add(
                {-deltaY / sideLength, deltaX / sideLength})
        Next

        Dim divisions As New List(Of Integer)
        ' In road-elevation mode, both lateral sides take sideCounts(0) and the front takes
        ' sideCounts(1) from CoreGridSubdivisionCounts. Otherwise each side gets ceil(length/step)
        ' divisions, at least one. For example, a side of length 10.5 with step 2 gets 6 divisions
        ' of 1.75.
        If IsRoadElevationMode(parameters.CrestElevationMode) Then
            Dim sideCounts() As Integer =
                CoreGridSubdivisionCounts(boundary, stepValue)
            divisions.Add(sideCounts(0))
            divisions.Add(sideCounts(1))
            divisions.Add(sideCounts(0))
        Else
            For Each sideLength In lengths
                divisions.Add(Math.Max(1,
                                       CInt(Math.Ceiling(
                                            sideLength /
                                            stepValue))))
            Next
        End If
        Dim sideRowCount = divisions.Sum()
        ' The angle between consecutive side normals sets how many fan segments each near corner
        ' gets, with at least one. For example, a turn of 0.1 rad divided by the constant gives
        ' ceil(2.86) = 3 segments, which is 4 samples at that corner.
        Dim frontTurn = NormalTurn(normals(0), normals(1))
        Dim sideTurn = NormalTurn(normals(1), normals(2))
        Dim fanSegmentCountLeft =
            Math.Max(1,
                     CInt(Math.Ceiling(frontTurn /
                                       0.03490658503988659)))
        Dim fanSegmentCountRight =
            Math.Max(1,
                     CInt(Math.Ceiling(sideTurn /
                                       0.03490658503988659)))
        ' The row budget is checked before any sample is built. The chain below emits 1 + (sum −
        ' 3) + (left + 1) + (right + 1) + 1 = sum + left + right + 1 rows, so the estimate here
        ' (two more than that) passing guarantees the result fits.
        If sideRowCount + fanSegmentCountLeft +
           fanSegmentCountRight + 3 >
           StandardMaximumBoundaryRows Then
            Throw New InvalidOperationException(
                "Граница конуса требует более " &
                StandardMaximumBoundaryRows.ToString() &
                " точек. Увеличьте шаг дискретизации.")
        End If

        Dim result As New List(Of BoundarySample)
        For sideIndex As Integer = 0 To 2
            Dim startPoint = points(sideIndex)
            Dim endPoint = points(sideIndex + 1)
            Dim directionX = endPoint.X - startPoint.X
            Dim directionY = endPoint.Y - startPoint.Y
            Dim stepCount = divisions(sideIndex)

            ' Only the first side emits its start corner. The start corners of the front and right
            ' sides come from the preceding corner fan, so positions repeat only inside the fans.
            If sideIndex = 0 Then
                result.Add(CreateBoundarySample(
                    startPoint.X,
                    startPoint.Y,
                    startPoint.Z,
                    normals(0)(0),
                    normals(0)(1),
                    0,
                    0.0))
            End If

            ' Emits interior points only (1 to stepCount − 1); with a single division the side
            ' adds nothing here. Z is interpolated linearly between the corner elevations, and
            ' road-elevation mode later replaces it.
            For vertexIndex As Integer = 1 To stepCount - 1
                Dim fraction = vertexIndex / stepCount
                result.Add(CreateBoundarySample(
                               startPoint.X +
                               directionX * fraction,
                               startPoint.Y +
                               directionY * fraction,
                               startPoint.Z +
                               (endPoint.Z - startPoint.Z) *
                               fraction,
                               normals(sideIndex)(0),
                               normals(sideIndex)(1),
                               sideIndex,
                               0.0))
            Next

            ' At NearLeft and NearRight, fanCount + 1 samples share the corner position while the
            ' normal sweeps from this side's normal to the next side's. Fraction 0 gives this
            ' side's pure weight, fraction 1 gives the next side's, and the samples between blend
            ' the two, so the slope changes smoothly around the corner.
            If sideIndex < 2 Then
                Dim fanCount =
                    If(sideIndex = 0,
                       fanSegmentCountLeft,
                       fanSegmentCountRight)
                Dim firstNormal As Double() =
                    normals(sideIndex)
                Dim secondNormal As Double() =
                    normals(sideIndex + 1)
                For fanIndex As Integer = 0 To fanCount
                    Dim fraction =
                        fanIndex / fanCount
                    Dim interpolatedFanNormal =
                        InterpolateNormal(firstNormal,
                                          secondNormal,
                                          fraction)
                    result.Add(CreateBoundarySample(
                                   endPoint.X,
                                   endPoint.Y,
                                   endPoint.Z,
                                   interpolatedFanNormal(0),
                                   interpolatedFanNormal(1),
                                   sideIndex,
                                   fraction))
                Next
            End If
        Next

        ' The closing FarRight sample carries the right side's normal and pure right weight,
        ' mirroring the FarLeft opening sample.
        result.Add(CreateBoundarySample(
            points(3).X,
            points(3).Y,
            points(3).Z,
            normals(2)(0),
            normals(2)(1),
            2,
            0.0))

        ' Every sample's Z, fan samples included, is replaced by the road sampler's value at its
        ' X-Y, while normals and weights are kept. A single uncovered or invalid point aborts the
        ' whole ring.
        If IsRoadElevationMode(parameters.CrestElevationMode) Then
            For rowIndex As Integer = 0 To result.Count - 1
                Dim sample = result(rowIndex)
                result(rowIndex) =
                    New BoundarySample(
                        sample.X,
                        sample.Y,
                        RequireCrestElevation(
                            crestElevationSampler,
                            sample.X,
                            sample.Y),
                        sample.NormalX,
                        sample.NormalY,
                        sample.LeftWeight,
                        sample.FrontWeight,
                        sample.RightWeight)
            Next
        End If

        Return result
    End Function

    ''' <summary>
    ''' Converts a side index and fan fraction into left/front/right weights that sum to 1. Segment
    ''' 0 with fraction f gives (1−f, f, 0), segment 1 gives (0, 1−f, f), fraction 0 gives the
    ''' segment's pure weight, and any other index gives pure right. For example, segment 0 with f =
    ''' 0.25 gives (0.75, 0.25, 0). At f = 1 the results are exactly 0.0 and 1.0, which
    ''' FindSectionRow's equality tests depend on.
    ''' </summary>
    Private Shared Function CreateBoundarySample(
        x As Double,
        y As Double,
        crestElevation As Double,
        normalX As Double,
        normalY As Double,
        segmentIndex As Integer,
        fanFraction As Double) As BoundarySample
        If segmentIndex = 0 AndAlso fanFraction > 0.0 Then
            Return New BoundarySample(
                x, y, crestElevation, normalX, normalY,
                1.0 - fanFraction, fanFraction, 0.0)
        End If
        If segmentIndex = 1 AndAlso fanFraction > 0.0 Then
            Return New BoundarySample(
                x, y, crestElevation, normalX, normalY,
                0.0, 1.0 - fanFraction, fanFraction)
        End If

        If segmentIndex = 0 Then
            Return New BoundarySample(
                x, y, crestElevation, normalX, normalY,
                1.0, 0.0, 0.0)
        End If
        If segmentIndex = 1 Then
            Return New BoundarySample(
                x, y, crestElevation, normalX, normalY,
                0.0, 1.0, 0.0)
        End If

        Return New BoundarySample(
            x, y, crestElevation, normalX, normalY,
            0.0, 0.0, 1.0)
    End Function

    ''' <summary>
    ''' Returns the angle in radians (0 to π) between two unit normals. The dot product is clamped
    ''' to [−1, 1] because rounding can push it slightly outside, and Acos would then return NaN.
    ''' </summary>
    Private Shared Function NormalTurn(
        first As Double(),
        second As Double()) As Double
        Return Math.Acos(Math.Max(-1.0,
                                  Math.Min(1.0,
                                           first(0) * second(0) +
                                           first(1) * second(1))))
    End Function

    ''' <summary>
    ''' Rotates from the first unit vector toward the second along the shorter arc and returns the
    ''' unit vector at the given fraction. Delta is wrapped into [−π, π] so crossing Atan2's ±π cut
    ''' does not go the long way round. For example, angles 170° and −170° give a delta of −340°,
    ''' wrapped to +20°, so fraction 0.5 yields 180°.
    ''' </summary>
    Private Shared Function InterpolateNormal(
        first As Double(),
        second As Double(),
        fraction As Double) As Double()
        Dim firstAngle =
            Math.Atan2(first(1), first(0))
        Dim delta =
            Math.Atan2(second(1), second(0)) - firstAngle
        Do While delta > Math.PI
            delta -= 2.0 * Math.PI
        Loop
        Do While delta < -Math.PI
            delta += 2.0 * Math.PI
        Loop
        Dim angle =
            firstAngle + delta * fraction
        Return {Math.Cos(angle),
                Math.Sin(angle)}
    End Function

    ''' <summary>
    ''' Stores, for each slope role, the row used as that side's design section: the pure-weight
    ''' sample nearest the midpoint of the matching crest side. The pure-weight filter limits each
    ''' search to that side's own samples and the fan ends at its corners.
    ''' </summary>
    Private Shared Sub BuildSectionRowIndices(
        result As BridgeConeDesignGeometryResult,
        samples As List(Of BoundarySample),
        boundary As BridgeConeDesignCrestBoundary)
        result.SectionRowIndices(
            BridgeConeDesignSectionRole.LeftSlope) =
            FindSectionRow(
                samples,
                boundary.NearLeft,
                boundary.FarLeft,
                Function(sample) sample.LeftWeight = 1.0 AndAlso
                    sample.FrontWeight = 0.0 AndAlso
                    sample.RightWeight = 0.0)
        result.SectionRowIndices(
            BridgeConeDesignSectionRole.FrontAlignment) =
            FindSectionRow(
                samples,
                boundary.NearLeft,
                boundary.NearRight,
                Function(sample) sample.LeftWeight = 0.0 AndAlso
                    sample.FrontWeight = 1.0 AndAlso
                    sample.RightWeight = 0.0)
        result.SectionRowIndices(
            BridgeConeDesignSectionRole.RightSlope) =
            FindSectionRow(
                samples,
                boundary.FarRight,
                boundary.NearRight,
                Function(sample) sample.LeftWeight = 0.0 AndAlso
                    sample.FrontWeight = 0.0 AndAlso
                    sample.RightWeight = 1.0)
    End Sub

    ''' <summary>
    ''' Returns the index of the matching sample with the smallest squared distance to the midpoint
    ''' of first and last. Squaring avoids the square root without changing the order, and the
    ''' strict less-than keeps the earliest row on ties. Throws when no sample matches.
    ''' </summary>
    Private Shared Function FindSectionRow(
        samples As List(Of BoundarySample),
        first As BridgeConeDesignPoint,
        last As BridgeConeDesignPoint,
        selector As Func(Of BoundarySample, Boolean)) As Integer
        Dim centerX = (first.X + last.X) * 0.5
        Dim centerY = (first.Y + last.Y) * 0.5
        Dim bestRow = -1
        Dim bestDistance = Double.PositiveInfinity
        For rowIndex As Integer = 0 To samples.Count - 1
            Dim sample = samples(rowIndex)
            If Not selector(sample) Then
                Continue For
            End If
            Dim deltaX = sample.X - centerX
            Dim deltaY = sample.Y - centerY
            Dim distance =
                deltaX * deltaX + deltaY * deltaY
            If distance < bestDistance Then
                bestRow = rowIndex
                bestDistance = distance
            End If
        Next
        If bestRow < 0 Then
            Throw New InvalidOperationException(
                "Не удалось выбрать расчётное сечение откоса.")
        End If
        Return bestRow
    End Function

    ''' <summary>
    ''' Returns the horizontal distance along the sample's normal at which the design profile first
    ''' reaches the ground. The crest must stand more than tolerance above the ground at the sample
    ''' point, so the search starts from a positive balance at distance 0. With a terrain surface
    ''' and a profile sampler, the profile-intersection path is used; otherwise ground is sampled
    ''' point by point.
    ''' </summary>
    Private Shared Function FindDaylight(
        parameters As BridgeConeEndDesignParameters,
        sample As BoundarySample,
        maximum As Double,
        tolerance As Double,
        terrain As BridgeConeTerrainSampler,
        terrainProfile As BridgeConeTerrainProfileSampler) As Double
        If sample.CrestElevation -
           RequireGround(
               parameters,
               terrain,
               sample.X,
               sample.Y) <= tolerance Then
            Throw New InvalidOperationException(
                "Основание достигает или превышает бровку конуса.")
        End If
        If parameters.GroundMode =
           BridgeConeDesignGroundMode.TerrainSurface AndAlso
           terrainProfile IsNot Nothing Then
            Return FindDaylightOnTerrainProfile(
                parameters, sample, maximum, tolerance,
                terrain, terrainProfile)
        End If

        ' The step is the smaller of 0.1 and maximum/4096, never below tolerance, and is widened
        ' so there are at most 20000 steps. With a small tolerance: maximum 50 gives about 0.0122
        ' and 4096 steps; 1000 gives 0.1 and 10000 steps; 5000 would need 50000 steps, so the step
        ' becomes 0.25 with 20000 steps.
        Dim low = 0.0
        Dim stepSize =
            Math.Min(0.1, maximum / 4096.0)
        stepSize = Math.Max(tolerance, stepSize)
        Dim sampleCount =
            CInt(Math.Ceiling(maximum / stepSize))
        If sampleCount > 20000 Then
            sampleCount = 20000
            stepSize = maximum / sampleCount
        End If

        ' low always holds the last distance where the profile was still above ground. The first
        ' step end at or below ground therefore brackets a crossing, and bisection halves [low,
        ' high] until it is narrower than tolerance, then returns the midpoint. Crossings are
        ' detected only at step ends.
        For stepIndex As Integer =
            1 To sampleCount
            Dim high =
                Math.Min(maximum,
                         stepIndex * stepSize)
            Dim x =
                sample.X + sample.NormalX * high
            Dim y =
                sample.Y + sample.NormalY * high
            If ProfileElevation(
                   parameters,
                   sample,
                   high) -
               RequireGround(
                   parameters,
                   terrain,
                   x,
                   y) <= 0.0 Then
                Do While high - low > tolerance
                    Dim middle = (low + high) * 0.5
                    x = sample.X + sample.NormalX * middle
                    y = sample.Y + sample.NormalY * middle
                    If ProfileElevation(
                           parameters,
                           sample,
                           middle) -
                       RequireGround(
                           parameters,
                           terrain,
                           x,
                           y) > 0.0 Then
                        low = middle
                    Else
                        high = middle
                    End If
                Loop
                Return (low + high) * 0.5
            End If
            low = high
        Next

        ' Reached only when the profile stayed above ground along the whole search length. maximum
        ' is formatted with the invariant culture and up to three decimals.
        Throw New InvalidOperationException(
            "Подошва конуса не найдена в пределах " &
            maximum.ToString(
                "0.###",
                Globalization.CultureInfo.InvariantCulture) &
            " м.")
    End Function

    ''' <summary>
    ''' Intersects the design profile with a terrain profile taken along the ray. Points are walked
    ''' in distance order and each new segment is tested as soon as it exists, so the nearest
    ''' contact is returned without testing farther segments. Points outside [−tolerance, maximum +
    ''' tolerance] are ignored and the rest are clamped into [0, maximum]. When no contact is found,
    ''' the failure reason comes from coverage checks and the profile's own diagnostics.
    ''' </summary>
    Private Shared Function FindDaylightOnTerrainProfile(
        parameters As BridgeConeEndDesignParameters,
        sample As BoundarySample,
        maximum As Double,
        tolerance As Double,
        terrain As BridgeConeTerrainSampler,
        terrainProfile As BridgeConeTerrainProfileSampler) _
        As Double
        Dim source =
            terrainProfile.Invoke(
                sample.X,
                sample.Y,
                sample.NormalX,
                sample.NormalY,
                maximum)
        If source Is Nothing Then
            Throw New BridgeConeTerrainCoverageException(
                BridgeConeTerrainCoverageReason.ProfileMissing,
                "ЦМР не содержит профиль по лучу откоса.")
        End If

        Dim clipped As New List(Of BridgeConeTerrainProfilePoint)
        ' The finite check runs before the range filter, so an invalid point fails the search once
        ' it is reached, even if it lies outside the ray's range.
        For Each item In source.OrderBy(
            Function(point) point.Distance)
            If Not IsFinite(item.Distance) OrElse
               Not IsFinite(item.Elevation) Then
                Throw New IO.InvalidDataException(
                    "Профиль ЦМР содержит недопустимые значения.")
            End If
            If item.Distance < -tolerance OrElse
               item.Distance > maximum + tolerance Then
                Continue For
            End If

            Dim distance =
                Math.Max(0.0,
                         Math.Min(maximum, item.Distance))
            ' A point within 1e-9 of the previous one replaces it instead of creating a
            ' zero-length segment. The later elevation wins, and the segment ending there is
            ' re-tested with it below.
            If clipped.Count > 0 AndAlso
               Math.Abs(distance -
                        clipped(clipped.Count - 1).Distance) <=
               0.000000001 Then
                clipped(clipped.Count - 1) =
                    New BridgeConeTerrainProfilePoint(
                        distance, item.Elevation)
            Else
                clipped.Add(
                    New BridgeConeTerrainProfilePoint(
                        distance, item.Elevation))
            End If

            ' The first kept point must lie within tolerance of distance 0, because nothing is
            ' extrapolated toward the crest; it is then snapped to 0. If the design profile at 0
            ' is already at or below that terrain elevation, contact is at 0.
            If clipped.Count = 1 Then
                If clipped(0).Distance > tolerance Then
                    Throw New BridgeConeTerrainCoverageException(
                        BridgeConeTerrainCoverageReason.ProfileStartNotCovered,
                        "ЦМР не покрывает начало луча откоса " &
                        "без экстраполяции.")
                End If
                clipped(0) =
                    New BridgeConeTerrainProfilePoint(
                        0.0, clipped(0).Elevation)
                If ProfileElevation(
                       parameters,
                       sample,
                       0.0) -
                   clipped(0).Elevation <= 0.0 Then
                    Return 0.0
                End If
            ElseIf clipped.Count > 1 Then
                Dim candidate =
                    FindProfileSegmentContact(
                        parameters,
                        sample,
                        clipped(clipped.Count - 2),
                        clipped(clipped.Count - 1),
                        tolerance,
                        terrain,
                        ProfileBreakDistances(parameters, sample))
                If candidate.HasValue Then
                    Return candidate.Value
                End If
            End If
        Next
        ' Fewer than two kept points means no segment could be tested, so this is reported as
        ' missing coverage.
        If clipped.Count < 2 Then
            ThrowTerrainProfileCoverage(
                source,
                BridgeConeTerrainCoverageReason.ProfileMissing,
                "ЦМР не содержит непрерывный профиль " &
                "по лучу откоса.")
        End If

        ' A profile that stops more than tolerance short of maximum cannot show that the slope
        ' misses the ground farther out. It is therefore reported as a coverage gap rather than as
        ' no contact.
        Dim coveredDistance = clipped(clipped.Count - 1).Distance
        If maximum - coveredDistance > tolerance Then
            ThrowTerrainProfileCoverage(
                source,
                BridgeConeTerrainCoverageReason.ProfileEndsBeforeContact,
                "ЦМР заканчивается раньше найденной подошвы " &
                "конуса; экстраполяция не используется.")
        End If

        ' A full-length profile flagged as invalid native data is also not accepted as proof of no
        ' contact. ThrowTerrainProfileCoverage turns that flag into InvalidDataException carrying
        ' the profile's own message.
        Dim diagnosedProfile =
            TryCast(source, BridgeConeTerrainProfile)
        If diagnosedProfile IsNot Nothing AndAlso
           diagnosedProfile.DiagnosticKind =
           BridgeConeTerrainProfileDiagnosticKind.InvalidNativeData Then
            ThrowTerrainProfileCoverage(
                source,
                BridgeConeTerrainCoverageReason.ProfileEndsBeforeContact,
                "Профиль ЦМР не подтверждает отсутствие контакта.")
        End If

        ' Only a profile that covers the whole ray with no diagnostic objection reaches this plain
        ' not-found failure, which uses the same message as the sampled-ground path.
        Throw New InvalidOperationException(
            "Подошва конуса не найдена в пределах " &
            maximum.ToString(
                "0.###",
                Globalization.CultureInfo.InvariantCulture) &
            " м.")
    End Function

    ''' <summary>
    ''' Splits one terrain-profile segment at every design break lying strictly inside it. On each
    ''' sub-interval both the design profile and the interpolated terrain are straight, so their
    ''' difference (the balance) is linear. The first sub-interval whose balance reaches zero or
    ''' below gives the contact, solved by linear interpolation. Returns Nothing when the balance
    ''' stays positive over the whole segment.
    ''' </summary>
    Private Shared Function FindProfileSegmentContact(
        parameters As BridgeConeEndDesignParameters,
        sample As BoundarySample,
        profileFirst As BridgeConeTerrainProfilePoint,
        profileLast As BridgeConeTerrainProfilePoint,
        tolerance As Double,
        terrain As BridgeConeTerrainSampler,
        breakDistances As IEnumerable(Of Double)) _
        As Double?
        If profileLast.Distance < profileFirst.Distance Then
            Throw New IO.InvalidDataException(
                "Станции профиля ЦМР расположены не по порядку.")
        End If

        ' SortedSet keeps the stations in ascending order and drops a break that coincides with an
        ' endpoint.
        Dim stations =
            New SortedSet(Of Double) From {
                profileFirst.Distance,
                profileLast.Distance
            }
        For Each breakDistance In breakDistances
            If breakDistance >
               profileFirst.Distance AndAlso
               breakDistance <
               profileLast.Distance Then
                stations.Add(breakDistance)
            End If
        Next

        Dim orderedStations = stations.ToList()
        For index As Integer = 0 To orderedStations.Count - 2
            Dim firstDistance = orderedStations(index)
            Dim secondDistance = orderedStations(index + 1)
            Dim middleDistance =
                (firstDistance + secondDistance) * 0.5
            ' Each sub-interval's start, middle and end go through RequireGround via
            ' ValidateStrictTerrainCoverage, so a contact is reported only where that check also
            ' succeeds. The sampled values are discarded; only the profile elevations are
            ' compared.
            ValidateStrictTerrainCoverage(
                parameters,
                terrain,
                sample,
                firstDistance)
            ValidateStrictTerrainCoverage(
                parameters,
                terrain,
                sample,
                middleDistance)
            ValidateStrictTerrainCoverage(
                parameters,
                terrain,
                sample,
                secondDistance)

            ' Terrain is interpolated across the whole profile segment, not the sub-interval. A
            ' segment span within tolerance uses the later point's elevation at both ends.
            Dim stationSpan =
                profileLast.Distance -
                profileFirst.Distance
            Dim firstFraction =
                If(stationSpan <= tolerance,
                   1.0,
                   (firstDistance -
                    profileFirst.Distance) /
                   stationSpan)
            Dim secondFraction =
                If(stationSpan <= tolerance,
                   1.0,
                   (secondDistance -
                    profileFirst.Distance) /
                   stationSpan)
            Dim firstTerrain =
                profileFirst.Elevation +
                (profileLast.Elevation -
                 profileFirst.Elevation) *
                firstFraction
            Dim secondTerrain =
                profileFirst.Elevation +
                (profileLast.Elevation -
                 profileFirst.Elevation) *
                secondFraction
            Dim firstBalance =
                ProfileElevation(
                    parameters,
                    sample,
                    firstDistance) -
                firstTerrain
            Dim secondBalance =
                ProfileElevation(
                    parameters,
                    sample,
                    secondDistance) -
                secondTerrain
            ' A non-positive balance at the sub-interval start means contact there. Otherwise the
            ' root is d1 + b1·(d2 − d1)/(b1 − b2); for example, b1 = 0.3 and b2 = −0.1 between 10
            ' and 12 give 10 + 0.3·2/0.4 = 11.5. A balance change within StandardTiny returns d2
            ' to avoid dividing by almost zero.
            If firstBalance <= 0.0 Then
                Return firstDistance
            End If
            If secondBalance <= 0.0 Then
                Dim balanceChange =
                    firstBalance - secondBalance
                If Math.Abs(balanceChange) <=
                   StandardTiny Then
                    Return secondDistance
                End If
                Return firstDistance +
                       firstBalance *
                       (secondDistance -
                        firstDistance) /
                       balanceChange
            End If
        Next

        Return Nothing
    End Function

    ''' <summary>
    ''' Always throws. A source that is a BridgeConeTerrainProfile with one of the listed diagnostic
    ''' kinds gets the matching exception with its own message, and invalid native data becomes
    ''' InvalidDataException. Any other source or kind falls back to the caller's default reason and
    ''' message.
    ''' </summary>
    Private Shared Sub ThrowTerrainProfileCoverage(
        source As List(Of BridgeConeTerrainProfilePoint),
        defaultReason As BridgeConeTerrainCoverageReason,
        defaultMessage As String)
        Dim diagnosedProfile =
            TryCast(source, BridgeConeTerrainProfile)
        If diagnosedProfile IsNot Nothing Then
            Select Case diagnosedProfile.DiagnosticKind
                Case BridgeConeTerrainProfileDiagnosticKind.InvalidNativeData
                    Throw New IO.InvalidDataException(
                        diagnosedProfile.DiagnosticMessage)
                Case BridgeConeTerrainProfileDiagnosticKind.NoCoverage
                    Throw New BridgeConeTerrainCoverageException(
                        BridgeConeTerrainCoverageReason.ProfileMissing,
                        diagnosedProfile.DiagnosticMessage)
                Case BridgeConeTerrainProfileDiagnosticKind.StartNotCovered
                    Throw New BridgeConeTerrainCoverageException(
                        BridgeConeTerrainCoverageReason.ProfileStartNotCovered,
                        diagnosedProfile.DiagnosticMessage)
                Case BridgeConeTerrainProfileDiagnosticKind.CoverageEnded,
                     BridgeConeTerrainProfileDiagnosticKind.DisconnectedGap
                    Throw New BridgeConeTerrainCoverageException(
                        BridgeConeTerrainCoverageReason.ProfileEndsBeforeContact,
                        diagnosedProfile.DiagnosticMessage)
            End Select
        End If

        Throw New BridgeConeTerrainCoverageException(
            defaultReason,
            defaultMessage)
    End Sub

    ''' <summary>
    ''' Evaluates ground at the given distance along the sample's normal only for RequireGround's
    ''' checks; the elevation is discarded.
    ''' </summary>
    Private Shared Sub ValidateStrictTerrainCoverage(
        parameters As BridgeConeEndDesignParameters,
        terrain As BridgeConeTerrainSampler,
        sample As BoundarySample,
        distance As Double)
        RequireGround(
            parameters,
            terrain,
            sample.X + sample.NormalX * distance,
            sample.Y + sample.NormalY * distance)
    End Sub

    ''' <summary>
    ''' Piecewise-linear lookup over a profile sorted by distance. It uses the first segment whose
    ''' end is at or beyond distance (with 1e-9 slack). A distance before the first point
    ''' extrapolates along the first segment, one past the last returns the last elevation, and a
    ''' zero-length segment returns its second elevation.
    ''' </summary>
    Private Shared Function InterpolateTerrain(
        profile As List(Of BridgeConeTerrainProfilePoint),
        distance As Double) As Double
        For index As Integer = 0 To profile.Count - 2
            Dim first = profile(index)
            Dim second = profile(index + 1)
            If distance <= second.Distance + 0.000000001 Then
                Dim span = second.Distance - first.Distance
                If span <= 0.000000001 Then
                    Return second.Elevation
                End If

                Dim fraction =
                    (distance - first.Distance) / span
                Return first.Elevation +
                       (second.Elevation - first.Elevation) *
                       fraction
            End If
        Next
        Return profile(profile.Count - 1).Elevation
    End Function

    ''' <summary>
    ''' Produces stations from 0 to daylight for laying out the slope. Every design break inside
    ''' that range is kept as a station, and at least requestedSegments intervals are spread over
    ''' the break-to-break segments in proportion to their lengths.
    ''' </summary>
    Private Shared Function BuildProfileStations(
        parameters As BridgeConeEndDesignParameters,
        sample As BoundarySample,
        daylight As Double,
        requestedSegments As Integer) As List(Of Double)
        Dim breaks =
            ProfileBreakDistances(parameters, sample)
        ' Breaks beyond daylight are clamped onto it and merge into the final station; breaks
        ' below 0 merge into 0.
        breaks.Add(daylight)
        For index As Integer = 0 To breaks.Count - 1
            breaks(index) =
                Math.Max(0.0,
                         Math.Min(daylight, breaks(index)))
        Next

        ' stationCount is the target number of intervals. It is never fewer than one per break
        ' segment counted before duplicates are removed.
        Dim stationCount =
            Math.Max(breaks.Count - 1,
                     requestedSegments)
        ' Keeps only breaks more than 1e-10 past the previously kept one, which assumes the breaks
        ' do not decrease. The last station is then forced to exactly daylight.
        Dim result As New List(Of Double) From {0.0}
        For index As Integer = 1 To breaks.Count - 1
            If breaks(index) >
               result(result.Count - 1) + 0.0000000001 Then
                result.Add(breaks(index))
            End If
        Next
        If result(result.Count - 1) <
           daylight - 0.0000000001 Then
            result.Add(daylight)
        End If
        result(result.Count - 1) = daylight

        Dim segmentCount =
            result.Count - 1
        Dim counts(segmentCount - 1) As Integer
        Dim residues(segmentCount - 1) As Double
        Dim extraRows =
            stationCount - segmentCount
        ' Each segment gets one interval plus the floor of its length-proportional share of the
        ' extras. Leftover intervals go one at a time to the largest fractional residue, ties to
        ' the lowest index, and −1 marks a segment already topped up. Example: segments 0–2 and
        ' 2–10 with target 8 have 6 extras, giving exact shares 1.2 and 4.8 and counts 2 and 5;
        ' the last interval goes to the second segment, making 2 and 6.
        For index As Integer = 0 To segmentCount - 1
            counts(index) = 1
            If extraRows > 0 Then
                Dim exactExtra =
                    extraRows *
                    (result(index + 1) - result(index)) /
                    daylight
                Dim integerExtra =
                    CInt(Math.Floor(exactExtra))
                counts(index) += integerExtra
                residues(index) =
                    exactExtra - integerExtra
            End If
        Next

        Dim assigned = counts.Sum()
        Do While assigned < stationCount
            Dim bestIndex = 0
            For index As Integer = 1 To segmentCount - 1
                If residues(index) > residues(bestIndex) Then
                    bestIndex = index
                End If
            Next
            counts(bestIndex) += 1
            residues(bestIndex) = -1.0
            assigned += 1
        Loop

        ' Subdivides each segment evenly and writes its end value directly, so break distances
        ' appear with no rounding drift. The example yields 0, 1, 2, then steps of 8/6 up to 10:
        ' nine stations.
        Dim stations As New List(Of Double) From {0.0}
        For segmentIndex As Integer = 0 To segmentCount - 1
            Dim intervals =
                counts(segmentIndex)
            Dim startDistance =
                result(segmentIndex)
            Dim endDistance =
                result(segmentIndex + 1)
            For interval As Integer = 1 To intervals
                stations.Add(
                    If(interval = intervals,
                       endDistance,
                       startDistance +
                       (endDistance - startDistance) *
                       interval / intervals))
            Next
        Next
        Return stations
    End Function

    ''' <summary>
    ''' Returns the design elevation at a horizontal distance from the crest along the sample's
    ''' normal. The profile is a flat abutment berm, then tiers that each drop their height over
    ''' height × slope horizontally, separated by flat intermediate berms; the last tier's slope
    ''' continues past the final tier. Slope is horizontal run per unit of drop. Example: berm 2 and
    ''' two tiers of height 3 at slope 1.5 with a berm of 1 between them; distance 5 gives crest −
    ''' 2, 7 gives crest − 3, and 9 gives crest − 4.
    ''' </summary>
    Private Shared Function ProfileElevation(
        parameters As BridgeConeEndDesignParameters,
        sample As BoundarySample,
        distance As Double) As Double
        Dim remaining =
            Math.Max(0.0,
                     distance -
                     parameters.AbutmentBermWidth)
        Dim drop = 0.0
        Dim tierCount =
            EffectiveTierCount(parameters)
        ' Pre-loading the last tier's slope gives the continuation after the loop a value even
        ' when the loop does not run.
        Dim slope =
            TierSlope(
                parameters,
                sample,
                tierCount - 1)

        For tierIndex As Integer =
            0 To tierCount - 1
            slope =
                TierSlope(parameters, sample, tierIndex)
            Dim height =
                TierHeight(parameters, tierIndex)
            Dim horizontal = height * slope
            ' A point on a slope lies remaining/slope below that tier's top. A point on a berm
            ' stays at the level reached at the end of the tier.
            If remaining <= horizontal Then
                Return sample.CrestElevation -
                       drop -
                       remaining / slope
            End If

            remaining -= horizontal
            drop += height
            If tierIndex < tierCount - 1 Then
                Dim bermWidth =
                    TierBermWidth(parameters, tierIndex)
                If remaining <= bermWidth Then
                    Return sample.CrestElevation - drop
                End If
                remaining -= bermWidth
            End If
        Next

        Return sample.CrestElevation -
               drop -
               remaining / slope
    End Function

    ''' <summary>
    ''' Lists the distances where the design profile changes grade, using the same layout as
    ''' ProfileElevation: 0, the end of the abutment berm, then each tier's toe and each
    ''' intermediate berm's end. The example parameters give 0, 2, 6.5, 7.5, 12. The profile is
    ''' linear between consecutive entries, which FindProfileSegmentContact and BuildProfileStations
    ''' rely on.
    ''' </summary>
    Private Shared Function ProfileBreakDistances(
        parameters As BridgeConeEndDesignParameters,
        sample As BoundarySample) As List(Of Double)
        Dim result As New List(Of Double) From {
            0.0,
            parameters.AbutmentBermWidth
        }
        Dim distance =
            parameters.AbutmentBermWidth
        Dim tierCount =
            EffectiveTierCount(parameters)
        For tierIndex As Integer =
            0 To tierCount - 1
            Dim slope =
                TierSlope(parameters, sample, tierIndex)
            distance +=
                TierHeight(parameters, tierIndex) * slope
            result.Add(distance)

            If tierIndex < tierCount - 1 Then
                distance +=
                    TierBermWidth(parameters, tierIndex)
                result.Add(distance)
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' A non-empty TierOverrides list takes precedence over the uniform settings here and in the
    ''' tier accessors below. Its length becomes the tier count, and each entry supplies one tier's
    ''' values.
    ''' </summary>
    Private Shared Function EffectiveTierCount(
        parameters As BridgeConeEndDesignParameters) As Integer
        If parameters.TierOverrides IsNot Nothing AndAlso
           parameters.TierOverrides.Count > 0 Then
            Return parameters.TierOverrides.Count
        End If
        Return parameters.TierCount
    End Function

    Private Shared Function TierHeight(
        parameters As BridgeConeEndDesignParameters,
        tierIndex As Integer) As Double
        If parameters.TierOverrides IsNot Nothing AndAlso
           parameters.TierOverrides.Count > 0 Then
            Return parameters.TierOverrides(tierIndex).Height
        End If
        Return parameters.TierHeight
    End Function

    Private Shared Function TierBermWidth(
        parameters As BridgeConeEndDesignParameters,
        tierIndex As Integer) As Double
        If parameters.TierOverrides IsNot Nothing AndAlso
           parameters.TierOverrides.Count > 0 Then
            Return parameters.TierOverrides(
                tierIndex).BermWidthAfter
        End If
        Return parameters.IntermediateBermWidth
    End Function

    ''' <summary>
    ''' Blends the left, front and right slope ratios by the sample's weights, so pure samples get
    ''' one side's ratio and corner fan samples get a mix. For example, weights (0.75, 0.25, 0) with
    ''' left 1.5 and front 1.25 give 1.125 + 0.3125 = 1.4375.
    ''' </summary>
    Private Shared Function TierSlope(
        parameters As BridgeConeEndDesignParameters,
        sample As BoundarySample,
        tierIndex As Integer) As Double
        Dim frontSlopeRatio =
            parameters.FrontSlopeRatio
        Dim leftSlopeRatio =
            parameters.LeftSlopeRatio
        Dim rightSlopeRatio =
            parameters.RightSlopeRatio
        If parameters.TierOverrides IsNot Nothing AndAlso
           parameters.TierOverrides.Count > 0 Then
            Dim tier =
                parameters.TierOverrides(tierIndex)
            frontSlopeRatio = tier.FrontSlopeRatio
            leftSlopeRatio = tier.LeftSlopeRatio
            rightSlopeRatio = tier.RightSlopeRatio
        End If
        Return sample.LeftWeight * leftSlopeRatio +
               sample.FrontWeight * frontSlopeRatio +
               sample.RightWeight * rightSlopeRatio
    End Function

End Class
