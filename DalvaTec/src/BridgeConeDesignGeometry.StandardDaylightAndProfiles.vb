' Builds the analytical layout of a standard tiered cone: crest points and effective crest paths,
' side-extension guide lines, the daylight contact where each boundary row's design profile meets
' the ground, the per-row profile columns, and the breakline counts. StandardFindDaylight walks
' the nominal tier locations from StandardNominalLocations as plan segments. It tests each segment
' against the ground through StandardFindSegmentHit, which uses either a constant ground elevation
' or a sampled terrain profile. The resulting contact drives StandardBuildProfileColumns, and
' StandardBuildMixedProfileColumns pads every row to one shared column count so the grid stays
' rectangular. StandardPlanMetadataLineCount must select the same breakline columns as
' StandardPopulatePlanMetadata, or the two results disagree.
Option Strict On
Option Explicit On

Partial Public NotInheritable Class BridgeConeDesignGeometry

#Region "Standard analytical layout"

    ''' <summary>
    ''' Precondition: calculation holds at least one tier, and result.Crest starts empty, so crest
    ''' indices match row indices. Both effective paths must end up with at least one point, or
    ''' reading their ends fails.
    ''' </summary>
    Private Shared Sub StandardPopulateCrestMetadata(ByVal result As BridgeConeDesignGeometryResult,
                                                     ByVal spec As BridgeConeStandardParameters,
                                                     ByVal reference As BridgeConeStandardReference,
                                                     ByVal calculation As BridgeConeStandardCalculationResult,
                                                     ByVal rows As List(Of StandardBoundaryRow))
        ' Every crest point is placed at tier 0 at its inner depth, the top edge of the cone for
        ' each boundary row.
        Dim topTier As BridgeConeStandardTierResult = calculation.Tiers(0)
        For Each row In rows
            result.Crest.Add(StandardPoint(reference, spec, calculation, row, 0, topTier.InnerDepth))
        Next

        ' Without a side extension, the left path runs from the last point of the leading LeftArc
        ' block back to row 0, and the right path runs from the first RightArc row to the final
        ' row. Example: kinds LeftArc, LeftArc, another kind, RightArc, RightArc give left path
        ' Crest(1), Crest(0) and right path Crest(3), Crest(4).
        If result.Parameters.StandardSideExtension Is Nothing Then
            Dim leftArcCount As Integer = rows.TakeWhile(Function(row) row.Kind = StandardBoundaryKind.LeftArc).Count()
            Dim rightLineStart As Integer = rows.FindIndex(Function(row) row.Kind = StandardBoundaryKind.RightArc)
            For index = leftArcCount - 1 To 0 Step -1
                result.EffectiveLeftCrestPath.Add(result.Crest(index))
            Next
            For index = rightLineStart To rows.Count - 1
                result.EffectiveRightCrestPath.Add(result.Crest(index))
            Next
        Else
            ' With a side extension, only the LeftArc and RightArc spans are taken. The row 0 and
            ' last-row crest points are appended only when that side's extent is positive, so a
            ' zero extent leaves the path ending on the arc.
            Dim leftFoundationFaceStart As Integer = rows.FindIndex(Function(row) row.Kind = StandardBoundaryKind.LeftArc)
            Dim leftFoundationFaceEnd As Integer = rows.FindLastIndex(Function(row) row.Kind = StandardBoundaryKind.LeftArc)
            Dim rightFoundationFaceStart As Integer = rows.FindIndex(Function(row) row.Kind = StandardBoundaryKind.RightArc)
            Dim rightFoundationFaceEnd As Integer = rows.FindLastIndex(Function(row) row.Kind = StandardBoundaryKind.RightArc)
            For index = leftFoundationFaceEnd To leftFoundationFaceStart Step -1
                result.EffectiveLeftCrestPath.Add(result.Crest(index))
            Next
            ' Comparing with a strictly positive extent means a zero or negative extent adds no
            ' point.
            If result.Parameters.StandardSideExtension.LeftExtent > 0.0# Then
                result.EffectiveLeftCrestPath.Add(result.Crest(0))
            End If
            For index = rightFoundationFaceStart To rightFoundationFaceEnd
                result.EffectiveRightCrestPath.Add(result.Crest(index))
            Next
            If result.Parameters.StandardSideExtension.RightExtent > 0.0# Then
                result.EffectiveRightCrestPath.Add(result.Crest(result.Crest.Count - 1))
            End If
        End If

        ' The boundary takes the four path ends in the order left start, left end, right end,
        ' right start, so the right path is entered reversed relative to how it was built.
        Dim effectiveLeftStart = result.EffectiveLeftCrestPath(0)
        Dim effectiveLeftEnd = result.EffectiveLeftCrestPath(result.EffectiveLeftCrestPath.Count - 1)
        Dim effectiveRightStart = result.EffectiveRightCrestPath(0)
        Dim effectiveRightEnd = result.EffectiveRightCrestPath(result.EffectiveRightCrestPath.Count - 1)
        result.EffectiveCrestBoundary = New BridgeConeDesignCrestBoundary(effectiveLeftStart, effectiveLeftEnd,
                                                                         effectiveRightEnd, effectiveRightStart)
    End Sub

    ''' <summary>
    ''' Uses result.FinishedSurfaceGrid, indexed by the same row order as rows. It therefore has to
    ''' run after that grid is filled. Returns with no change when no side extension is configured.
    ''' </summary>
    Private Shared Sub StandardPopulateSideExtensionResult(ByVal result As BridgeConeDesignGeometryResult,
                                                           ByVal parameters As BridgeConeEndDesignParameters,
                                                           ByVal rows As List(Of StandardBoundaryRow))
        Dim extension As BridgeConeStandardSideExtensionParameters = parameters.StandardSideExtension
        If extension Is Nothing Then Return

        ' The left foundation face is the first LeftArc row whose Theta is within StandardTiny of
        ' zero. The right face is the last such RightArc row. Both must exist, or the extension
        ' cannot be anchored and the method throws.
        Dim leftFoundationFace As Integer = rows.FindIndex(Function(row)
                                                               Return row.Kind = StandardBoundaryKind.LeftArc AndAlso
                                                                      Math.Abs(row.Theta) <= StandardTiny
                                                           End Function)
        Dim rightFoundationFace As Integer = rows.FindLastIndex(Function(row)
                                                                    Return row.Kind = StandardBoundaryKind.RightArc AndAlso
                                                                           Math.Abs(row.Theta) <= StandardTiny
                                                                End Function)
        If leftFoundationFace < 0 OrElse rightFoundationFace < 0 Then
            Throw New InvalidOperationException("Не удалось определить начало продления боковых откосов.")
        End If

        ' Column 0 of a finished grid row is its crest point, so each extension starts from the
        ' finished crest of the face row.
        Dim leftFace = result.FinishedSurfaceGrid(leftFoundationFace)(0)
        Dim rightFace = result.FinishedSurfaceGrid(rightFoundationFace)(0)
        ' The limit points mark the reserve length. They shift only X, so the guides lie parallel
        ' to the X axis at the face's Y and Z.
        Dim leftLimit = StandardOffsetGuidePoint(leftFace, extension.LeftReserveLength,
                                                 "Предельная точка продления левого откоса")
        Dim rightLimit = StandardOffsetGuidePoint(rightFace, extension.RightReserveLength,
                                                  "Предельная точка продления правого откоса")
        ' Each extension line always starts at its face point. A second point is added only for a
        ' positive extent, so a zero extent leaves a one-point line.
        Dim leftLine As New List(Of BridgeConeDesignPoint) From {leftFace}
        Dim rightLine As New List(Of BridgeConeDesignPoint) From {rightFace}
        If extension.LeftExtent > 0.0# Then
            leftLine.Add(StandardOffsetGuidePoint(leftFace, extension.LeftExtent, "Точка продления левого откоса"))
        End If
        If extension.RightExtent > 0.0# Then
            rightLine.Add(StandardOffsetGuidePoint(rightFace, extension.RightExtent, "Точка продления правого откоса"))
        End If
        ' The first two lists are the reserve guides (face to limit), and the last two are the
        ' actual extension lines.
        result.StandardSideExtension = New BridgeConeStandardSideExtensionResult(
            New List(Of BridgeConeDesignPoint) From {leftFace, leftLimit},
            New List(Of BridgeConeDesignPoint) From {rightFace, rightLimit},
            leftLine, rightLine)
    End Sub

    ''' <summary>
    ''' Offsets only along X and keeps Y and Z. For example, source X = 10 with offset 2.5 gives X =
    ''' 12.5. The new coordinate is checked under the given caption before the point is built.
    ''' </summary>
    Private Shared Function StandardOffsetGuidePoint(ByVal source As BridgeConeDesignPoint,
                                                     ByVal offset As Double,
                                                     ByVal caption As String) As BridgeConeDesignPoint
        Dim x As Double = source.X + offset
        StandardRequireSafeCoordinate(x, caption)
        Return New BridgeConeDesignPoint(x, source.Y, source.Z)
    End Function
    ''' <summary>
    ''' Walks consecutive nominal locations as straight segments between profile points of this row.
    ''' Plan length is spent until maxRayLength runs out or the ground is hit. If nothing is hit,
    ''' the last tier is continued past its outer depth with the remaining length. The returned
    ''' contact records tier, depth, segment ordinal, ground elevation, a plan point and the
    ''' incoming patch kind.
    ''' </summary>
    Private Shared Function StandardFindDaylight(ByVal parameters As BridgeConeEndDesignParameters,
                                                 ByVal reference As BridgeConeStandardReference,
                                                 ByVal calculation As BridgeConeStandardCalculationResult,
                                                 ByVal row As StandardBoundaryRow,
                                                 ByVal maxRayLength As Double,
                                                 ByVal tolerance As Double,
                                                 ByVal terrain As BridgeConeTerrainSampler,
                                                 ByVal terrainProfile As BridgeConeTerrainProfileSampler) _
        As StandardDaylightContact
        Dim locations = StandardNominalLocations(calculation)
        ' Running plan length already used by earlier segments. It starts at zero, and the
        ' remaining budget is derived from it.
        Dim consumedLength As Double
        For index = 1 To locations.Count - 1
            Dim startLocation = locations(index - 1)
            Dim endLocation = locations(index)
            Dim startPoint = StandardPoint(reference, parameters.StandardDesign, calculation, row,
                                           startLocation.TierIndex, startLocation.Depth)
            Dim endPoint = StandardPoint(reference, parameters.StandardDesign, calculation, row,
                                         endLocation.TierIndex, endLocation.Depth)
            Dim segmentLength As Double = StandardPlanDistance(startPoint, endPoint)
            ' Segments with no plan length are skipped. If the very first one is degenerate, the
            ' crest-above-ground check still runs here, because the later check only fires for
            ' index 1.
            If segmentLength <= StandardTiny Then
                If index = 1 Then StandardRequireCrestAboveGround(parameters, terrain, startPoint, tolerance)
                Continue For
            End If

            ' The last usable segment is cut to the remaining length. Example: segment 10, max 25,
            ' consumed 20 gives allowance 5, fraction 0.5, and the end point moves to the segment
            ' midpoint.
            Dim segmentAllowance As Double = Math.Min(segmentLength, maxRayLength - consumedLength)
            If segmentAllowance <= 0.0# Then Exit For
            Dim allowanceFraction As Double = segmentAllowance / segmentLength
            If allowanceFraction < 1.0# Then endPoint = StandardInterpolatePoint(startPoint, endPoint,
                                                                                 allowanceFraction)

            ' Only the first real segment starts at the crest, so the ground check is done once,
            ' before any hit test.
            If index = 1 Then StandardRequireCrestAboveGround(parameters, terrain, startPoint, tolerance)
            Dim hit = StandardFindSegmentHit(parameters, terrainProfile, startPoint, endPoint)
            If hit IsNot Nothing Then
                ' hit.Fraction is measured on the possibly shortened segment. Multiplying by
                ' allowanceFraction converts it to a fraction of the full nominal segment.
                ' Example: fraction 0.5 on a half-length segment gives 0.25.
                Dim hitDistance As Double = hit.Fraction * allowanceFraction
                ' A wedge segment is the horizontal step into tier 1's inner depth. A hit strictly
                ' inside it becomes a HorizontalWedge contact. A hit at its start counts as the
                ' end of the previous slope segment, with ordinal index - 1.
                If endLocation.IsWedge Then
                    Dim planE As New BridgeConeDesignPoint(startPoint.X + (endPoint.X - startPoint.X) * hit.Fraction,
                                                           startPoint.Y + (endPoint.Y - startPoint.Y) * hit.Fraction,
                                                           hit.GroundElevation)
                    If StandardPlanDistance(startPoint, planE) > StandardTiny Then
                        Return New StandardDaylightContact(endLocation.TierIndex, endLocation.Depth, index,
                                                           hit.GroundElevation, planE,
                                                           StandardIncomingPatchKind.HorizontalWedge)
                    End If
                    Return New StandardDaylightContact(startLocation.TierIndex, startLocation.Depth, index - 1,
                                                       hit.GroundElevation, planE,
                                                       StandardIncomingPatchKind.Slope)
                End If

                ' When the segment crosses into a new tier, its depth range starts at that tier's
                ' inner depth rather than the previous tier's outer depth. Example: start 2, end
                ' 6, hitDistance 0.25 gives contact depth 3.
                Dim tierIndex As Integer = endLocation.TierIndex
                Dim startDepth As Double = If(startLocation.TierIndex = tierIndex,
                                              startLocation.Depth,
                                              calculation.Tiers(tierIndex).InnerDepth)
                Dim contactDepth As Double = startDepth + (endLocation.Depth - startDepth) * hitDistance
                Dim planPoint = StandardPoint(reference, parameters.StandardDesign, calculation, row,
                                              tierIndex, contactDepth)
                Return New StandardDaylightContact(tierIndex, contactDepth, index, hit.GroundElevation,
                                                   New BridgeConeDesignPoint(planPoint.X, planPoint.Y,
                                                                             hit.GroundElevation),
                                                   StandardIncomingPatchKind.Slope)
            End If
            ' The loop stops after a truncated segment, because the ray budget is then used up.
            consumedLength += segmentAllowance
            If allowanceFraction < 1.0# Then Exit For
        Next

        ' Reached when no segment met the ground. The bottom tier is extended from its last
        ' nominal depth into the remaining budget.
        Dim lastTierIndex As Integer = calculation.Tiers.Count - 1
        Dim lastTier As BridgeConeStandardTierResult = calculation.Tiers(lastTierIndex)
        Dim lastLocation = locations(locations.Count - 1)
        Dim contactStart = StandardPoint(reference, parameters.StandardDesign, calculation, row,
                                         lastTierIndex, lastLocation.Depth)
        ' An exhausted budget, including one spent by truncation above, leaves nothing to extend
        ' and throws.
        Dim remainingAllowance As Double = maxRayLength - consumedLength
        If remainingAllowance <= StandardTiny Then
            Throw New InvalidOperationException("Предельной длины луча недостаточно для достижения основания.")
        End If
        ' StandardPlanRate gives plan length per unit depth for this row and tier. Dividing the
        ' remaining length by it gives the extra depth. Example: outer depth 8, remaining 6, rate
        ' 1.5 gives 12.
        Dim planRate As Double = StandardPlanRate(row, lastTier)
        RequireFinitePositive(planRate, "Плановая скорость луча типового конуса")
        Dim verticalExtension As Double = lastTier.OuterDepth + remainingAllowance / planRate
        If Not StandardIsFinite(verticalExtension) Then
            Throw New IO.InvalidDataException("Глубина продолжения нижнего яруса выходит за числовой диапазон.")
        End If
        Dim extensionEnd = StandardPoint(reference, parameters.StandardDesign, calculation, row,
                                         lastTierIndex, verticalExtension)
        ' The extension segment must reach the ground. Otherwise the ray is too short, and the
        ' method throws rather than returning a contact.
        Dim extensionHit = StandardFindSegmentHit(parameters, terrainProfile, contactStart, extensionEnd)
        If extensionHit Is Nothing Then
            Throw New InvalidOperationException("Предельной длины луча недостаточно для достижения основания.")
        End If
        ' The contact depth is interpolated between outer depth and extension depth by the hit
        ' fraction. The ordinal is the last location index, so the contact belongs to the final
        ' segment.
        Dim extensionContactDepth = lastTier.OuterDepth + (verticalExtension - lastTier.OuterDepth) * extensionHit.Fraction
        Dim contact = StandardPoint(reference, parameters.StandardDesign, calculation, row,
                                    lastTierIndex, extensionContactDepth)
        Return New StandardDaylightContact(lastTierIndex, extensionContactDepth, locations.Count - 1,
                                           extensionHit.GroundElevation,
                                           New BridgeConeDesignPoint(contact.X, contact.Y,
                                                                     extensionHit.GroundElevation),
                                           StandardIncomingPatchKind.Slope)
    End Function
    ''' <summary>
    ''' Needs at least two tiers. Yields the top tier's inner and outer depth, then an optional
    ''' wedge location, then every lower tier's outer depth. Example: three tiers with a wedge give
    ''' five locations and four segments.
    ''' </summary>
    Private Shared Function StandardNominalLocations(ByVal calculation As BridgeConeStandardCalculationResult) _
        As List(Of StandardProfileLocation)
        Dim result As New List(Of StandardProfileLocation)()
        Dim topTier As BridgeConeStandardTierResult = calculation.Tiers(0)
        result.Add(New StandardProfileLocation(0, topTier.InnerDepth, False))
        result.Add(New StandardProfileLocation(0, topTier.OuterDepth, False))

        Dim firstLowerTier As BridgeConeStandardTierResult = calculation.Tiers(1)
        ' A lower tier with a smaller front slope than the top tier is rejected, and equal slopes
        ' add no wedge. This keeps the wedge flag consistent with the column builder and the
        ' breakline methods.
        If firstLowerTier.FrontSlope < topTier.FrontSlope Then
            Throw New InvalidOperationException(
                "Фронтальный откос первого нижнего яруса образует инвертированный клин.")
        End If
        If firstLowerTier.FrontSlope > topTier.FrontSlope Then
            result.Add(New StandardProfileLocation(1, firstLowerTier.InnerDepth, True))
        End If
        For tierIndex = 1 To calculation.Tiers.Count - 1
            result.Add(New StandardProfileLocation(tierIndex, calculation.Tiers(tierIndex).OuterDepth, False))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns the fraction of the first-to-last segment where the design line meets the ground,
    ''' with the ground elevation there. Returns Nothing when no contact is shown on this segment.
    ''' </summary>
    Private Shared Function StandardFindSegmentHit(ByVal parameters As BridgeConeEndDesignParameters,
                                                   ByVal terrainProfile As BridgeConeTerrainProfileSampler,
                                                   ByVal first As BridgeConeDesignPoint,
                                                   ByVal last As BridgeConeDesignPoint) As StandardSegmentHit
        ' Constant mode example: first Z 10, last Z 4, ground 7 gives fraction (10 - 7) / (10 - 4)
        ' = 0.5. A start below ground throws, a start exactly on ground hits at 0, and an end
        ' still above ground or a near-flat segment gives no hit.
        If parameters.GroundMode = BridgeConeDesignGroundMode.ConstantElevation Then
            Dim groundElevation As Double = parameters.GroundElevation
            Dim firstDelta As Double = first.Z - groundElevation
            Dim lastDelta As Double = last.Z - groundElevation
            If firstDelta < 0.0# Then
                Throw New InvalidOperationException(
                    "Основание расположено выше проектной поверхности.")
            End If
            If firstDelta = 0.0# Then Return New StandardSegmentHit(0.0#, groundElevation)
            If lastDelta > 0.0# Then Return Nothing
            Dim denominator As Double = first.Z - last.Z
            If Math.Abs(denominator) <= StandardTiny Then Return Nothing
            Return New StandardSegmentHit(firstDelta / denominator, groundElevation)
        End If

        ' Every mode other than constant elevation needs the exact terrain profile sampler.
        If terrainProfile Is Nothing Then
            Throw New InvalidOperationException("Для режима ЦМР не передан точный профиль поверхности.")
        End If
        Return StandardFindProfileHit(terrainProfile, first, last)
    End Function
    ''' <summary>
    ''' Samples ground along the plan segment from first toward last. Each profile point's Distance
    ''' is measured from first. The design elevation is linearly interpolated by distance, and the
    ''' first point where it drops to ground level or below is taken as the contact.
    ''' </summary>
    Private Shared Function StandardFindProfileHit(ByVal profileSampler As BridgeConeTerrainProfileSampler,
                                                   ByVal first As BridgeConeDesignPoint,
                                                   ByVal last As BridgeConeDesignPoint) As StandardSegmentHit
        Dim length As Double = StandardPlanDistance(first, last)
        ' A segment with no plan length has no direction to sample, so no hit is reported.
        If length <= StandardTiny Then Return Nothing
        Dim directionX As Double = (last.X - first.X) / length
        Dim directionY As Double = (last.Y - first.Y) / length
        Dim profile = profileSampler(first.X, first.Y, directionX, directionY, length)
        If profile Is Nothing Then
            Throw New BridgeConeTerrainCoverageException(BridgeConeTerrainCoverageReason.ProfileMissing,
                                                         "ЦМР не вернула профиль по отрезку луча.")
        End If
        If profile.Count = 0 Then
            StandardThrowProfileCoverage(profile, BridgeConeTerrainCoverageReason.ProfileMissing,
                                         "Профиль ЦМР не покрывает отрезок луча.")
        End If

        ' The profile must start at distance zero. Extrapolating back to the segment start is
        ' refused.
        Dim previous = profile(0)
        StandardValidateProfilePoint(previous, 0.0#, length)
        If Math.Abs(previous.Distance) > StandardTiny Then
            Throw New BridgeConeTerrainCoverageException(BridgeConeTerrainCoverageReason.ProfileStartNotCovered,
                                                         "Профиль ЦМР не покрывает начало отрезка без экстраполяции.")
        End If
        Dim previousParameter As Double = previous.Distance / length
        Dim previousDelta As Double = first.Z + (last.Z - first.Z) * previousParameter - previous.Elevation
        ' A design line already at or below ground at the start hits at the profile's first
        ' distance.
        If previousDelta <= 0.0# Then Return New StandardSegmentHit(previousParameter, previous.Elevation)
        If profile.Count < 2 Then
            StandardThrowProfileCoverage(profile, BridgeConeTerrainCoverageReason.ProfileMissing,
                                         "Профиль ЦМР не покрывает отрезок луча.")
        End If
        For index = 1 To profile.Count - 1
            Dim current = profile(index)
            StandardValidateProfilePoint(current, previous.Distance, length)
            Dim currentParameter As Double = current.Distance / length
            Dim currentDelta As Double = first.Z + (last.Z - first.Z) * currentParameter - current.Elevation
            ' Linear interpolation between the two points that bracket the sign change. Example:
            ' delta 2 at distance 10 and -1 at 16 gives fraction 2/3, a hit at distance 14, and
            ' elevation interpolated by the same fraction. A zero span falls back to the previous
            ' point.
            If currentDelta <= 0.0# Then
                Dim span As Double = previousDelta - currentDelta
                Dim fraction As Double = If(Math.Abs(span) <= StandardTiny,
                                            0.0#,
                                            previousDelta / span)
                Dim hitDistance As Double = previous.Distance +
                                            (current.Distance - previous.Distance) * fraction
                Dim elevation As Double = previous.Elevation +
                                          (current.Elevation - previous.Elevation) * fraction
                Return New StandardSegmentHit(hitDistance / length, elevation)
            End If
            ' StandardValidateProfilePoint compares each point with the previous distance, so
            ' distances must never decrease. Equal distances pass.
            previous = current
            previousDelta = currentDelta
        Next
        ' With no crossing, a no-contact result is trusted only if the profile reaches the segment
        ' end within one floating-point step or StandardTiny. A shorter profile could hide a
        ' contact beyond its last point.
        If Math.Abs(profile(profile.Count - 1).Distance - length) > StandardProfileEndpointTolerance(length) Then
            StandardThrowProfileCoverage(profile, BridgeConeTerrainCoverageReason.ProfileEndsBeforeContact,
                                         "Профиль ЦМР заканчивается раньше возможного контакта.")
        End If
        ' A profile flagged as holding invalid native data cannot confirm that no contact exists,
        ' even when it spans the whole segment.
        Dim bridgeProfile = TryCast(profile, BridgeConeTerrainProfile)
        If bridgeProfile IsNot Nothing AndAlso
           bridgeProfile.DiagnosticKind = BridgeConeTerrainProfileDiagnosticKind.InvalidNativeData Then
            StandardThrowProfileCoverage(profile, BridgeConeTerrainCoverageReason.ProfileEndsBeforeContact,
                                         "Профиль ЦМР не подтверждает отсутствие контакта.")
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Always throws. Diagnostic kinds carried by a BridgeConeTerrainProfile take priority and keep
    ''' their own message. A plain list, or any other kind, uses the given default reason and
    ''' message.
    ''' </summary>
    Private Shared Sub StandardThrowProfileCoverage(ByVal profile As List(Of BridgeConeTerrainProfilePoint),
                                                    ByVal defaultReason As BridgeConeTerrainCoverageReason,
                                                    ByVal defaultMessage As String)
        Dim diagnosedProfile = TryCast(profile, BridgeConeTerrainProfile)
        If diagnosedProfile IsNot Nothing Then
            Select Case diagnosedProfile.DiagnosticKind
                Case BridgeConeTerrainProfileDiagnosticKind.InvalidNativeData
                    Throw New IO.InvalidDataException(diagnosedProfile.DiagnosticMessage)
                Case BridgeConeTerrainProfileDiagnosticKind.NoCoverage
                    Throw New BridgeConeTerrainCoverageException(BridgeConeTerrainCoverageReason.ProfileMissing,
                                                                 diagnosedProfile.DiagnosticMessage)
                Case BridgeConeTerrainProfileDiagnosticKind.StartNotCovered
                    Throw New BridgeConeTerrainCoverageException(BridgeConeTerrainCoverageReason.ProfileStartNotCovered,
                                                                 diagnosedProfile.DiagnosticMessage)
                Case BridgeConeTerrainProfileDiagnosticKind.CoverageEnded,
                     BridgeConeTerrainProfileDiagnosticKind.DisconnectedGap
                    Throw New BridgeConeTerrainCoverageException(BridgeConeTerrainCoverageReason.ProfileEndsBeforeContact,
                                                                 diagnosedProfile.DiagnosticMessage)
            End Select
        End If
        Throw New BridgeConeTerrainCoverageException(defaultReason, defaultMessage)
    End Sub

    ''' <summary>
    ''' Gives the gap from |length| to the next larger double, but never less than StandardTiny.
    ''' When that gap is not a finite positive number, such as at the largest finite double,
    ''' StandardTiny is returned.
    ''' </summary>
    Private Shared Function StandardProfileEndpointTolerance(ByVal length As Double) As Double
        Dim magnitude As Double = Math.Abs(length)
        Dim ulp As Double = BitConverter.Int64BitsToDouble(BitConverter.DoubleToInt64Bits(magnitude) + 1L) -
                            magnitude
        If Not StandardIsFinite(ulp) OrElse ulp <= 0.0# Then Return StandardTiny
        Return Math.Max(StandardTiny, ulp)
    End Function

    ''' <summary>
    ''' Rejects non-finite values and distances outside the minimum-to-maximum range. Both ends are
    ''' inclusive, so a point may repeat the previous distance or sit exactly at the segment end.
    ''' </summary>
    Private Shared Sub StandardValidateProfilePoint(ByVal point As BridgeConeTerrainProfilePoint,
                                                    ByVal minimumDistance As Double,
                                                    ByVal maximumDistance As Double)
        If Not StandardIsFinite(point.Distance) OrElse
           Not StandardIsFinite(point.Elevation) OrElse
           point.Distance < minimumDistance OrElse
           point.Distance > maximumDistance Then
            Throw New IO.InvalidDataException("Профиль ЦМР содержит недопустимые данные.")
        End If
    End Sub

    ''' <summary>
    ''' The crest must be above ground by strictly more than tolerance. Example: crest 10, ground
    ''' 9.95, tolerance 0.05 gives a difference of exactly 0.05, which throws.
    ''' </summary>
    Private Shared Sub StandardRequireCrestAboveGround(ByVal parameters As BridgeConeEndDesignParameters,
                                                       ByVal terrain As BridgeConeTerrainSampler,
                                                       ByVal crest As BridgeConeDesignPoint,
                                                       ByVal tolerance As Double)
        Dim groundElevation As Double = StandardGround(parameters, terrain, crest.X, crest.Y)
        If crest.Z - groundElevation <= tolerance Then
            Throw New InvalidOperationException(
                "Основание должно быть ниже верхней бровки типового конуса.")
        End If
    End Sub

    ''' <summary>
    ''' Needs a non-empty list. Returns True only when every contact has the same segment ordinal
    ''' and tier as the first, and the first is not a wedge contact. A single slope contact returns
    ''' True.
    ''' </summary>
    Private Shared Function StandardContactsShareSegment(ByVal contacts As List(Of StandardDaylightContact)) As Boolean
        Dim first As StandardDaylightContact = contacts(0)
        If first.IncomingPatch = StandardIncomingPatchKind.HorizontalWedge Then Return False
        For index = 1 To contacts.Count - 1
            Dim contact = contacts(index)
            If contact.SegmentOrdinal <> first.SegmentOrdinal OrElse contact.TierIndex <> first.TierIndex Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Lays out one row's columns from the crest to its contact depth. Each non-degenerate slope
    ''' span gets radialSegmentCount columns, and the wedge gets one. Example: count 4, contact in
    ''' tier 2, wedge present gives 1 + 4 + 1 + 4 + 4 = 14 columns.
    ''' </summary>
    Private Shared Function StandardBuildProfileColumns(ByVal calculation As BridgeConeStandardCalculationResult,
                                                        ByVal contact As StandardDaylightContact,
                                                        ByVal radialSegmentCount As Integer) _
        As List(Of StandardProfileColumn)
        Dim columns As New List(Of StandardProfileColumn)()
        Dim topTier As BridgeConeStandardTierResult = calculation.Tiers(0)
        ' The crest column carries no incoming patch and -1 for the tier argument that slope
        ' columns fill with their tier index.
        columns.Add(New StandardProfileColumn(0, topTier.InnerDepth, StandardIncomingPatchKind.None, -1,
                                              Nothing, False))
        ' A contact inside the top tier ends the row there, with the top span subdivided only up
        ' to the contact depth.
        If contact.TierIndex = 0 Then
            StandardAppendProfileSegment(columns, 0, topTier.InnerDepth, contact.Depth, radialSegmentCount)
            Return columns
        End If
        StandardAppendProfileSegment(columns, 0, topTier.InnerDepth, topTier.OuterDepth, radialSegmentCount)
        Dim firstLowerTier = calculation.Tiers(1)
        ' The wedge is a single column at tier 1's inner depth. A wedge contact ends the row on
        ' it, with no slope columns below.
        If firstLowerTier.FrontSlope > topTier.FrontSlope Then
            columns.Add(New StandardProfileColumn(1, firstLowerTier.InnerDepth, StandardIncomingPatchKind.HorizontalWedge,
                                                  -1, Nothing, False))
            If contact.IncomingPatch = StandardIncomingPatchKind.HorizontalWedge Then Return columns
        End If
        ' Lower tiers are filled in full down to the contact tier, which is cut at the contact
        ' depth.
        For tierIndex = 1 To contact.TierIndex
            Dim tier = calculation.Tiers(tierIndex)
            If tierIndex = contact.TierIndex Then
                StandardAppendProfileSegment(columns, tierIndex, tier.InnerDepth, contact.Depth, radialSegmentCount)
                Exit For
            End If
            StandardAppendProfileSegment(columns, tierIndex, tier.InnerDepth, tier.OuterDepth, radialSegmentCount)
        Next
        Return columns
    End Function

    ''' <summary>
    ''' Pads a row's columns to masterColumnCount by repeating its last column, so all rows share
    ''' one column count. Example: a row of 10 against 14 gets 4 copies. A row longer than the
    ''' master cannot be shrunk and throws.
    ''' </summary>
    Private Shared Function StandardBuildMixedProfileColumns(ByVal calculation As BridgeConeStandardCalculationResult,
                                                             ByVal contact As StandardDaylightContact,
                                                             ByVal radialSegmentCount As Integer,
                                                             ByVal masterColumnCount As Integer) _
        As List(Of StandardProfileColumn)
        Dim result = StandardBuildProfileColumns(calculation, contact, radialSegmentCount)
        Dim lastColumn As StandardProfileColumn = result(result.Count - 1)
        ' The row's real last column gets the contact point with False. Padding copies get the
        ' same point with True, so they can be told apart from the real column.
        result(result.Count - 1) = lastColumn.WithContact(contact.ContactPoint, False)
        While result.Count < masterColumnCount
            result.Add(lastColumn.WithContact(contact.ContactPoint, True))
        End While
        If result.Count <> masterColumnCount Then
            Throw New InvalidOperationException(
                "Контакты с основанием создают непрямоугольную сетку типового конуса.")
        End If
        Return result
    End Function

    ''' <summary>
    ''' Appends count columns evenly spaced after startDepth but not at it, since the previous
    ''' column already holds that depth. Example: 2 to 6 with count 4 gives 3, 4, 5, 6. The last
    ''' column is set to finishDepth exactly, and a span no longer than StandardTiny adds nothing.
    ''' </summary>
    Private Shared Sub StandardAppendProfileSegment(ByVal result As List(Of StandardProfileColumn),
                                                    ByVal tierIndex As Integer,
                                                    ByVal startDepth As Double,
                                                    ByVal finishDepth As Double,
                                                    ByVal count As Integer)
        If finishDepth <= startDepth + StandardTiny Then Return
        For ordinal = 1 To count
            Dim t As Double = CDbl(ordinal) / CDbl(count)
            Dim depth As Double =
                If(ordinal = count, finishDepth, startDepth + (finishDepth - startDepth) * t)
            result.Add(New StandardProfileColumn(tierIndex, depth, StandardIncomingPatchKind.Slope, tierIndex,
                                                 Nothing, False))
        Next
    End Sub

    ''' <summary>
    ''' The finished crest is column 0 of every grid row. Breaklines are looked up at each tier's
    ''' outer depth except the bottom tier's, plus the wedge column when one exists. Only columns
    ''' that StandardIsInternalProfileColumn accepts are drawn.
    ''' </summary>
    Private Shared Sub StandardPopulatePlanMetadata(ByVal result As BridgeConeDesignGeometryResult,
                                                    ByVal calculation As BridgeConeStandardCalculationResult,
                                                    ByVal columnsByRow As List(Of List(Of StandardProfileColumn)),
                                                    ByVal finishedGrid As List(Of List(Of BridgeConeDesignPoint)))
        For Each row In finishedGrid
            result.FinishedCrest.Add(row(0))
        Next
        For tierIndex = 0 To calculation.Tiers.Count - 2
            Dim columnIndex As Integer = StandardFindProfileColumn(columnsByRow, tierIndex,
                                                                   calculation.Tiers(tierIndex).OuterDepth)
            If StandardIsInternalProfileColumn(columnsByRow, columnIndex) Then
                StandardAddInternalBreakline(result.TierBreaklines, finishedGrid, columnsByRow, columnIndex)
            End If
        Next
        Dim firstTier = calculation.Tiers(0)
        Dim firstLowerTier = calculation.Tiers(1)
        If firstLowerTier.FrontSlope > firstTier.FrontSlope Then
            Dim bermIndex As Integer = StandardFindProfileColumn(columnsByRow, 1, firstLowerTier.InnerDepth)
            If StandardIsInternalProfileColumn(columnsByRow, bermIndex) Then
                StandardAddInternalBreakline(result.BermBreaklines, finishedGrid, columnsByRow, bermIndex)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Starts at 1 for the finished crest line, then adds fragment counts for the same tier and
    ''' wedge columns chosen in StandardPopulatePlanMetadata. Keep both selections in step.
    ''' </summary>
    Private Shared Function StandardPlanMetadataLineCount(ByVal calculation As BridgeConeStandardCalculationResult,
                                                          ByVal columnsByRow As List(Of List(Of StandardProfileColumn))) _
        As Integer
        Dim result As Integer = 1
        For tierIndex = 0 To calculation.Tiers.Count - 2
            Dim columnIndex As Integer = StandardFindProfileColumn(columnsByRow, tierIndex,
                                                                   calculation.Tiers(tierIndex).OuterDepth)
            result += StandardInternalBreaklineFragmentCount(columnsByRow, columnIndex)
        Next

        Dim firstTier = calculation.Tiers(0)
        Dim firstLowerTier = calculation.Tiers(1)
        If firstLowerTier.FrontSlope > firstTier.FrontSlope Then
            Dim bermIndex As Integer = StandardFindProfileColumn(columnsByRow, 1, firstLowerTier.InnerDepth)
            result += StandardInternalBreaklineFragmentCount(columnsByRow, bermIndex)
        End If
        Return result
    End Function

#End Region

End Class
