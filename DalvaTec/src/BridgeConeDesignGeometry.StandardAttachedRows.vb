' Builds the rows of a standard cone boundary where the design surface attaches to a connection,
' and inserts extra rows wherever the ground contact moves from one phase of the ray to another. A
' deformed row walks its ray through ordered segments (upper, connector, optional shelf, then the
' lower tiers) until one meets ground. The row records that segment's phase ordinal, while classic
' rows carry -1. StandardAttachedInsertPhaseRows compares the ordinals of neighbouring built rows
' and bisects along an interpolated row until a phase marker point lies on ground, then inserts
' that row. StandardAttachedPhaseDifference rebuilds the same first-order geometry as the deformed
' builder, so the marker points it tests are the points a rebuilt row's ray passes through.
Partial Public NotInheritable Class BridgeConeDesignGeometry

    ''' <summary>
    ''' Looks at each adjacent pair of rows and, for every phase marker strictly crossed between
    ''' their contact ordinals, finds the fraction where the marker point meets ground. It returns
    ''' True when at least one row was inserted. builtRows must line up index-for-index with rows at
    ''' the time of the call, because ordinals are read by the same index as the boundary rows.
    ''' phaseRows must not already hold an inserted row, since Dictionary.Add throws on a duplicate
    ''' key.
    ''' </summary>
    Private Shared Function StandardAttachedInsertPhaseRows(rows As List(Of StandardBoundaryRow),
                                                            phaseRows As Dictionary(Of StandardBoundaryRow, Integer),
                                                            builtRows As List(Of StandardAttachedBuiltRow),
                                                            parameters As BridgeConeEndDesignParameters,
                                                            calculation As BridgeConeStandardCalculationResult,
                                                            context As BridgeConeStandardEvaluationContext,
                                                            cap As BridgeConeStandardActualCapReference,
                                                            connection As BridgeConeNasadkaConnectionParameters,
                                                            tolerance As Double,
                                                            terrain As BridgeConeTerrainSampler) As Boolean
        ' Candidates are only collected during the scan, because inserting straight away would
        ' shift the indices the loop is still reading from rows and builtRows.
        Dim candidates As New List(Of StandardAttachedPhaseRow)()
        For before As Integer = 0 To rows.Count - 2
            Dim first As StandardBoundaryRow = rows(before)
            Dim last As StandardBoundaryRow = rows(before + 1)
            Dim phaseFirst As StandardBoundaryRow = Nothing
            Dim phaseLast As StandardBoundaryRow = Nothing
            ' Pairs of mixed kinds that don't meet at the arc–front junction are skipped, and so
            ' are pairs of any kind other than the two arcs and the front.
            If Not StandardAttachedTryPhaseBracket(first, last, parameters.StandardDesign.AbutmentWidth, phaseFirst, phaseLast) Then Continue For
            Dim firstTaper As BridgeConeStandardScalarJet2 = StandardAttachedTaper(phaseFirst, cap, connection, tolerance)
            Dim lastTaper As BridgeConeStandardScalarJet2 = StandardAttachedTaper(phaseLast, cap, connection, tolerance)
            ' When neither end passes a nonzero taper value, no phase transition is looked for
            ' between them.
            If firstTaper.Value = 0.0R AndAlso lastTaper.Value = 0.0R Then Continue For
            ' Markers are 0 for upper, 1 for connector, 2 for shelf (only when the shelf has
            ' width), then 2 + t for tiers 1 to Count-2. Example: with four tiers and a shelf the
            ' markers are 0,1,2,3,4; without a shelf they are 0,1,3,4.
            Dim markers As New List(Of Integer) From {0, 1}
            If connection.ShelfWidth > 0.0R Then markers.Add(2)
            For tierIndex As Integer = 1 To calculation.Tiers.Count - 2
                markers.Add(2 + tierIndex)
            Next
            For Each marker As Integer In markers
                ' A marker is tested only when lowOrdinal <= marker < highOrdinal. Example:
                ' ordinals 1 and 3 test markers 1 and 2, but not 0 or 3. A classic row's ordinal
                ' of -1 makes firstOrdinal negative, so no pair involving it is processed.
                Dim firstOrdinal As Integer = Math.Min(builtRows(before).PhaseOrdinal, builtRows(before + 1).PhaseOrdinal)
                Dim lastOrdinal As Integer = Math.Max(builtRows(before).PhaseOrdinal, builtRows(before + 1).PhaseOrdinal)
                If firstOrdinal < 0 OrElse firstOrdinal > marker OrElse lastOrdinal <= marker Then Continue For
                ' Each difference is the marker point's elevation minus ground, so its sign tells
                ' which side of the ground the point lies at that end of the bracket.
                Dim firstDifference As Double = StandardAttachedPhaseDifference(phaseFirst, marker, parameters, calculation, context, cap, connection, tolerance, terrain)
                Dim lastDifference As Double = StandardAttachedPhaseDifference(phaseLast, marker, parameters, calculation, context, cap, connection, tolerance, terrain)
                ' If either end already sits on ground within StandardTiny, no row is inserted for
                ' this marker.
                If Math.Abs(firstDifference) <= StandardTiny OrElse Math.Abs(lastDifference) <= StandardTiny Then Continue For
                ' AndAlso binds tighter than OrElse, so this reads as "the two ends have opposite
                ' signs".
                If firstDifference < 0.0R AndAlso lastDifference > 0.0R OrElse firstDifference > 0.0R AndAlso lastDifference < 0.0R Then
                    Dim fraction As Double = StandardAttachedFindPhaseFraction(phaseFirst, phaseLast, marker, firstDifference, parameters, calculation, context, cap, connection, tolerance, terrain)
                    ' Fractions within StandardTiny of 0, or effectively at 1, are dropped, so an
                    ' inserted row never duplicates an existing endpoint.
                    If fraction > StandardTiny AndAlso fraction < 0.999999999999R Then candidates.Add(New StandardAttachedPhaseRow(before, fraction, marker, StandardAttachedInterpolateBoundaryRow(phaseFirst, phaseLast, fraction)))
                Else
                    ' Reaching here means the ordinals differ but the marker's difference has the
                    ' same sign at both ends, so the transition cannot be bracketed. The throw
                    ' uses a separate message when ground comes from a terrain surface.
                    If parameters.GroundMode = BridgeConeDesignGroundMode.TerrainSurface Then Throw New InvalidOperationException("Переход контакта с ЦМР не удаётся представить текущей сеткой.")
                    Throw New InvalidOperationException("Не удалось локализовать строку смены фазы контакта сопряжения.")
                End If
            Next
        Next
        ' The size limit is checked before any insertion, so when it throws, rows and phaseRows
        ' are left unchanged.
        If rows.Count + candidates.Count > StandardMaximumBoundaryRows Then Throw New InvalidOperationException("Граница типового конуса со строками контакта превышает 4096 строк.")
        ' Inserting from the highest index down keeps lower candidate indices valid. Within one
        ' gap, descending fraction means the smaller fraction is inserted last at RowIndex + 1, so
        ' the new rows end up in ascending fraction order.
        For Each candidate As StandardAttachedPhaseRow In candidates.OrderByDescending(Function(item As StandardAttachedPhaseRow) item.RowIndex).ThenByDescending(Function(item As StandardAttachedPhaseRow) item.Fraction)
            rows.Insert(candidate.RowIndex + 1, candidate.Row)
            ' The inserted row is keyed to its marker, so a later build can tell the deformed
            ' builder which segment should hold its contact.
            phaseRows.Add(candidate.Row, candidate.Marker)
        Next
        Return candidates.Count > 0
    End Function

    ''' <summary>
    ''' Decides whether two neighbouring rows can be interpolated for a phase search, and returns
    ''' the endpoints to interpolate between. When both rows are the same kind, they are used as
    ''' they are. At the arc–front junction, an arc row at theta π/2 is replaced by the equivalent
    ''' front row at offset ∓halfWidth and station 0. This way both endpoints are Front rows, which
    ''' interpolation needs because it keeps the first row's kind. Example: an abutment width of 10
    ''' gives front offsets -5 and +5.
    ''' </summary>
    Private Shared Function StandardAttachedTryPhaseBracket(first As StandardBoundaryRow, last As StandardBoundaryRow, abutmentWidth As Double, ByRef phaseFirst As StandardBoundaryRow, ByRef phaseLast As StandardBoundaryRow) As Boolean
        phaseFirst = first
        phaseLast = last
        ' Same-kind pairs qualify only for LeftArc, Front and RightArc, which are the kinds
        ' StandardAttachedRole accepts.
        If first.Kind = last.Kind Then Return first.Kind = StandardBoundaryKind.LeftArc OrElse first.Kind = StandardBoundaryKind.Front OrElse first.Kind = StandardBoundaryKind.RightArc
        Dim halfWidth As Double = abutmentWidth / 2.0R
        If first.Kind = StandardBoundaryKind.LeftArc AndAlso Math.Abs(first.Theta - Math.PI / 2.0R) <= StandardTiny AndAlso last.Kind = StandardBoundaryKind.Front Then
            phaseFirst = New StandardBoundaryRow(StandardBoundaryKind.Front, Math.PI / 2.0R, -halfWidth, 0.0R)
            Return True
        End If
        If first.Kind = StandardBoundaryKind.Front AndAlso last.Kind = StandardBoundaryKind.RightArc AndAlso Math.Abs(last.Theta - Math.PI / 2.0R) <= StandardTiny Then
            phaseLast = New StandardBoundaryRow(StandardBoundaryKind.Front, Math.PI / 2.0R, halfWidth, 0.0R)
            Return True
        End If
        ' An arc-to-arc pair with both ends at π/2 spans the whole front, so both ends are swapped
        ' for front rows.
        If first.Kind = StandardBoundaryKind.LeftArc AndAlso Math.Abs(first.Theta - Math.PI / 2.0R) <= StandardTiny AndAlso last.Kind = StandardBoundaryKind.RightArc AndAlso Math.Abs(last.Theta - Math.PI / 2.0R) <= StandardTiny Then
            phaseFirst = New StandardBoundaryRow(StandardBoundaryKind.Front, Math.PI / 2.0R, -halfWidth, 0.0R)
            phaseLast = New StandardBoundaryRow(StandardBoundaryKind.Front, Math.PI / 2.0R, halfWidth, 0.0R)
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Bisects the fraction in [0,1] for a sign change of the phase difference. Only the low end's
    ''' sign is tracked, so the caller must pass the first end's difference and guarantee the last
    ''' end has the opposite sign. The search stops early on a near-zero difference or when the
    ''' midpoint can no longer split the interval in double precision, so it usually ends well
    ''' before 80 passes. Otherwise it returns the midpoint of the final bracket.
    ''' </summary>
    Private Shared Function StandardAttachedFindPhaseFraction(first As StandardBoundaryRow, last As StandardBoundaryRow, marker As Integer, firstDifference As Double, parameters As BridgeConeEndDesignParameters, calculation As BridgeConeStandardCalculationResult, context As BridgeConeStandardEvaluationContext, cap As BridgeConeStandardActualCapReference, connection As BridgeConeNasadkaConnectionParameters, tolerance As Double, terrain As BridgeConeTerrainSampler) As Double
        Dim low As Double = 0.0R
        Dim high As Double = 1.0R
        Dim lowDifference As Double = firstDifference
        For unused As Integer = 0 To 79
            Dim fraction As Double = (low + high) / 2.0R
            If fraction = low OrElse fraction = high Then Exit For
            Dim currentRow As StandardBoundaryRow = StandardAttachedInterpolateBoundaryRow(first, last, fraction)
            Dim currentDifference As Double = StandardAttachedPhaseDifference(currentRow, marker, parameters, calculation, context, cap, connection, tolerance, terrain)
            If Math.Abs(currentDifference) <= StandardTiny Then Return fraction
            ' A midpoint with the same sign as the low end means the crossing lies above it, so
            ' the low end moves up and takes the new difference. Otherwise the high end moves
            ' down.
            If lowDifference < 0.0R AndAlso currentDifference < 0.0R OrElse lowDifference > 0.0R AndAlso currentDifference > 0.0R Then
                low = fraction
                lowDifference = currentDifference
            Else
                high = fraction
            End If
        Next
        Return (low + high) / 2.0R
    End Function

    ''' <summary>
    ''' Interpolates theta, front offset and station linearly and keeps the first row's kind.
    ''' Example: fraction 0.25 between offsets -5 and 5 gives -2.5.
    ''' </summary>
    Private Shared Function StandardAttachedInterpolateBoundaryRow(first As StandardBoundaryRow, last As StandardBoundaryRow, fraction As Double) As StandardBoundaryRow
        Return New StandardBoundaryRow(first.Kind, first.Theta + (last.Theta - first.Theta) * fraction, first.FrontOffset + (last.FrontOffset - first.FrontOffset) * fraction, first.Station + (last.Station - first.Station) * fraction)
    End Function

    ''' <summary>
    ''' Returns how far the point for the given marker lies above ground (negative when below) on
    ''' this row. Marker 0 uses the tier-0 finished outer point, 1 uses the first-order Fin, 2 uses
    ''' Fout, and higher markers use the lower point of tier marker-2. The arguments match the
    ''' evaluations in StandardAttachedBuildDeformedRow, so the sign agrees with where that
    ''' builder's ray would meet ground.
    ''' </summary>
    Private Shared Function StandardAttachedPhaseDifference(row As StandardBoundaryRow, marker As Integer, parameters As BridgeConeEndDesignParameters, calculation As BridgeConeStandardCalculationResult, context As BridgeConeStandardEvaluationContext, cap As BridgeConeStandardActualCapReference, connection As BridgeConeNasadkaConnectionParameters, tolerance As Double, terrain As BridgeConeTerrainSampler) As Double
        Dim role As BridgeConeDesignSectionRole = StandardAttachedRole(row)
        Dim chartParameter As Double = StandardAttachedChartParameter(row)
        Dim outerTier As BridgeConeStandardTierResult = calculation.Tiers(0)
        Dim finishedOuter As BridgeConeStandardFinishedBaselineJet = StandardAttachedFinishedBaseline(context, 0, outerTier.OuterDepth, role, chartParameter)
        Dim finishedInner As BridgeConeStandardFinishedBaselineJet = context.EvaluateFinishedB0Jet(role, chartParameter, 0.0R)
        ' This is the same first-order evaluation the deformed builder uses for its connector and
        ' shelf, so Fin and Fout here are the same points its ray passes through.
        Dim first As BridgeConeStandardAttachedFirstOrderResult = EvaluateStandardAttachedFirstOrder(finishedOuter, finishedInner, finishedInner, cap.EvaluateExtension(role, chartParameter), StandardAttachedTaper(row, cap, connection, tolerance), connection.ShelfWidth, connection.ShelfCrossfallPermille / 1000.0R, role, 1.0R)
        Dim point As BridgeConeDesignPoint
        Select Case marker
            Case 0
                point = finishedOuter.Point
            Case 1
                point = first.Fin
            Case 2
                point = first.Fout
            Case Else
                ' Example: marker 3 evaluates tier 1, and marker 4 evaluates tier 2.
                Dim tierIndex As Integer = marker - 2
                Dim tier As BridgeConeStandardTierResult = calculation.Tiers(tierIndex)
                Dim finishedLower As BridgeConeStandardFinishedBaselineJet = StandardAttachedFinishedBaseline(context, tierIndex, tier.OuterDepth, role, chartParameter)
                point = EvaluateStandardAttachedFirstOrder(finishedOuter, finishedInner, finishedLower, cap.EvaluateExtension(role, chartParameter), StandardAttachedTaper(row, cap, connection, tolerance), connection.ShelfWidth, connection.ShelfCrossfallPermille / 1000.0R, role, 0.0R).Lower.Point
        End Select
        ' Ground is sampled at the marker point's plan position, so the result is a vertical gap.
        Return point.Z - StandardGround(parameters, terrain, point.X, point.Y)
    End Function

    ''' <summary>
    ''' Gives the taper jet for a row. Front rows pass length 0 against the left taper limit, and
    ''' extension rows pass the full left taper length. Arc rows measure arc length at the row's
    ''' theta on the matching cap arc and clamp it to [0, limit], dropping the derivatives when
    ''' clamped. Example: with limit 6 and tolerance 0.001, an arc length of 5.9995 snaps to 6 with
    ''' zero derivatives.
    ''' </summary>
    Private Shared Function StandardAttachedTaper(row As StandardBoundaryRow, cap As BridgeConeStandardActualCapReference, connection As BridgeConeNasadkaConnectionParameters, tolerance As Double) As BridgeConeStandardScalarJet2
        If row.Kind = StandardBoundaryKind.Front Then Return EvaluateStandardTaperJet(0.0R, connection.LeftTaperLength, 0.0R, 0.0R)
        If StandardIsExtensionRow(row) Then Return EvaluateStandardTaperJet(connection.LeftTaperLength, connection.LeftTaperLength, 0.0R, 0.0R)
        Dim arc As BridgeConeStandardFinishedB0Arc = If(row.Kind = StandardBoundaryKind.LeftArc, cap.LeftArc, cap.RightArc)
        Dim limit As Double = If(row.Kind = StandardBoundaryKind.LeftArc, connection.LeftTaperLength, connection.RightTaperLength)
        Dim length As BridgeConeStandardArcLengthJet2 = arc.Evaluate(row.Theta)
        ' Lengths at or within max(StandardTiny, tolerance) of the limit are treated as fully
        ' tapered, so tiny overshoots don't bring in derivative noise.
        If length.Value >= limit OrElse Math.Abs(length.Value - limit) <= Math.Max(StandardTiny, tolerance) Then Return EvaluateStandardTaperJet(limit, limit, 0.0R, 0.0R)
        If length.Value <= 0.0R Then Return EvaluateStandardTaperJet(0.0R, limit, 0.0R, 0.0R)
        Return EvaluateStandardTaperJet(length.Value, limit, length.D1, length.D2)
    End Function

    ''' <summary>
    ''' Builds a row along the classic ray. It finds the daylight contact, builds the profile
    ''' columns, and takes each column's contact point or its standard tier point. It then pads the
    ''' points so the phase points sit where a deformed row would put them. The phase ordinal is -1,
    ''' so StandardAttachedInsertPhaseRows never brackets across this row, and Fout is recorded as
    ''' fin with its known flag set to False.
    ''' </summary>
    Private Shared Function StandardAttachedBuildClassicRow(parameters As BridgeConeEndDesignParameters,
                                                            reference As BridgeConeStandardReference,
                                                            calculation As BridgeConeStandardCalculationResult,
                                                            connection As BridgeConeNasadkaConnectionParameters,
                                                            row As StandardBoundaryRow,
                                                            radialSegmentCount As Integer,
                                                            maxRayLength As Double,
                                                            tolerance As Double,
                                                            terrain As BridgeConeTerrainSampler,
                                                            terrainProfile As BridgeConeTerrainProfileSampler) As StandardAttachedBuiltRow
        Dim contact As StandardDaylightContact = StandardFindDaylight(parameters, reference, calculation, row, maxRayLength, tolerance, terrain, terrainProfile)
        Dim columns As List(Of StandardProfileColumn) = StandardBuildProfileColumns(calculation, contact, radialSegmentCount)
        Dim pointsByColumn As New List(Of BridgeConeDesignPoint)(columns.Count)
        Dim groundByColumn As New List(Of BridgeConeDesignPoint)(columns.Count)
        For columnIndex As Integer = 0 To columns.Count - 1
            Dim column As StandardProfileColumn = columns(columnIndex)
            Dim point As BridgeConeDesignPoint
            Dim currentGround As Double
            ' Columns that carry a contact point use the contact's ground elevation, so the row
            ' doesn't resample terrain at the daylight point.
            If column.ContactPoint.HasValue Then
                point = column.ContactPoint.Value
                currentGround = contact.GroundElevation
            Else
                point = StandardPoint(reference, parameters.StandardDesign, calculation, row, column.TierIndex, column.Depth)
                currentGround = StandardGround(parameters, terrain, point.X, point.Y)
            End If
            ' The last column is forced onto the contact ground elevation so the row ends exactly
            ' on ground. Only earlier columns are checked for dipping below ground by more than
            ' tolerance.
            If columnIndex = columns.Count - 1 Then
                currentGround = contact.GroundElevation
                point = New BridgeConeDesignPoint(point.X, point.Y, currentGround)
            ElseIf point.Z < currentGround - tolerance Then
                Throw New InvalidOperationException("Проектная поверхность типового конуса пересекает основание до линии подошвы.")
            End If
            pointsByColumn.Add(point)
            groundByColumn.Add(New BridgeConeDesignPoint(point.X, point.Y, currentGround))
        Next
        Dim outerOuter As BridgeConeStandardTierResult = calculation.Tiers(0)
        Dim innerOuter As BridgeConeStandardTierResult = calculation.Tiers(1)
        ' upperOuter is tier 0 at its outer depth and fin is tier 1 at its inner depth. These are
        ' the points used to align this row with the deformed rows' connector phase.
        Dim upperOuter As BridgeConeDesignPoint = StandardPoint(reference, parameters.StandardDesign, calculation, row, 0, outerOuter.OuterDepth)
        Dim fin As BridgeConeDesignPoint = StandardPoint(reference, parameters.StandardDesign, calculation, row, 1, innerOuter.InnerDepth)
        StandardAttachedAlignClassicRow(pointsByColumn, groundByColumn, upperOuter, fin, contact, radialSegmentCount, connection.ShelfWidth > 0.0R)
        Dim lowerOuterPoints As New List(Of BridgeConeDesignPoint)()
        Dim lowerOuterKnown As New List(Of Boolean)()
        For tierIndex As Integer = 1 To calculation.Tiers.Count - 2
            Dim lowerPoint As BridgeConeDesignPoint = StandardPoint(reference, parameters.StandardDesign, calculation, row, tierIndex, calculation.Tiers(tierIndex).OuterDepth)
            lowerOuterPoints.Add(lowerPoint)
            ' Each flag records whether that tier's outer point actually appears in the row, since
            ' a ray that meets ground early never reaches it.
            lowerOuterKnown.Add(StandardAttachedContainsPoint(pointsByColumn, lowerPoint))
        Next
        Return New StandardAttachedBuiltRow(pointsByColumn, groundByColumn, upperOuter, StandardAttachedContainsPoint(pointsByColumn, upperOuter), fin,
                                           StandardAttachedContainsPoint(pointsByColumn, fin), fin, False, lowerOuterPoints, lowerOuterKnown,
                                           "q0 " & contact.IncomingPatch.ToString & " segment=" & contact.SegmentOrdinal.ToString,
                                           -1)
    End Function

    ''' <summary>
    ''' Pads a classic row with repeated degenerate points so each phase group spans
    ''' radialSegmentCount points, as in a deformed row. The ground list gets matching inserts so
    ''' both lists stay the same length. Example: with radialSegmentCount 4 and fin directly after
    ''' upperOuter, three copies of upperOuter go in between, so fin closes a four-point connector
    ''' group.
    ''' </summary>
    Private Shared Sub StandardAttachedAlignClassicRow(points As List(Of BridgeConeDesignPoint),
                                                       ground As List(Of BridgeConeDesignPoint),
                                                       upperOuter As BridgeConeDesignPoint,
                                                       fin As BridgeConeDesignPoint,
                                                       contact As StandardDaylightContact,
                                                       radialSegmentCount As Integer,
                                                       hasShelf As Boolean)
        Dim outerIndex As Integer = points.FindIndex(Function(point As BridgeConeDesignPoint) StandardSamePoint(point, upperOuter))
        ' With upperOuter absent or already the last point, there is nothing after it to align,
        ' and the lists are left unchanged.
        If outerIndex < 0 OrElse outerIndex = points.Count - 1 Then Return
        Dim insertAt As Integer = outerIndex + 1
        ' fin directly follows upperOuter, so fin itself supplies the last point of the connector
        ' group. insertAt then skips past fin.
        If points.FindIndex(insertAt, Function(point As BridgeConeDesignPoint) StandardSamePoint(point, fin)) = insertAt Then
            For repeatIndex As Integer = 1 To radialSegmentCount - 1
                points.Insert(insertAt, upperOuter)
                ground.Insert(insertAt, ground(outerIndex))
                insertAt += 1
            Next
            insertAt += 1
        ElseIf contact.IncomingPatch = StandardIncomingPatchKind.HorizontalWedge AndAlso StandardSamePoint(points(points.Count - 1), contact.ContactPoint) Then
            For repeatIndex As Integer = 1 To radialSegmentCount - 1
                points.Insert(insertAt, upperOuter)
                ground.Insert(insertAt, ground(outerIndex))
                insertAt += 1
            Next
            insertAt += 1
        ElseIf Not StandardSamePoint(upperOuter, fin) Then
            Return
        Else
            ' When upperOuter and fin coincide, the whole connector group of radialSegmentCount
            ' points is made of copies.
            For repeatIndex As Integer = 1 To radialSegmentCount
                points.Insert(insertAt, upperOuter)
                ground.Insert(insertAt, ground(outerIndex))
                insertAt += 1
            Next
        End If
        ' The shelf group is padded with copies of fin only when a shelf exists and fin is in the
        ' row. It reuses the ground entry just before the insertion point.
        If hasShelf AndAlso StandardAttachedContainsPoint(points, fin) Then
            Dim shelfGround As BridgeConeDesignPoint = ground(insertAt - 1)
            For repeatIndex As Integer = 1 To radialSegmentCount
                points.Insert(insertAt, fin)
                ground.Insert(insertAt, shelfGround)
                insertAt += 1
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds a row along the deformed ray by appending semantic segments in phase order until one
    ''' meets ground. Each segment is then sampled into radialSegmentCount plan points. phaseMarker
    ''' names the segment that should hold contact for an inserted phase row; a negative value
    ''' matches no segment. If contact happens in an earlier segment than phaseMarker, the row
    ''' cannot represent its event and the method throws. The row's phase ordinal comes from the
    ''' segment that made contact.
    ''' </summary>
    Private Shared Function StandardAttachedBuildDeformedRow(parameters As BridgeConeEndDesignParameters,
                                                             reference As BridgeConeStandardReference,
                                                             calculation As BridgeConeStandardCalculationResult,
                                                             context As BridgeConeStandardEvaluationContext,
                                                             cap As BridgeConeStandardActualCapReference,
                                                             connection As BridgeConeNasadkaConnectionParameters,
                                                             row As StandardBoundaryRow,
                                                             taper As BridgeConeStandardScalarJet2,
                                                             radialSegmentCount As Integer,
                                                             maxRayLength As Double,
                                                             tolerance As Double,
                                                             terrain As BridgeConeTerrainSampler,
                                                             terrainProfile As BridgeConeTerrainProfileSampler,
                                                             phaseMarker As Integer) As StandardAttachedBuiltRow
        Dim role As BridgeConeDesignSectionRole = StandardAttachedRole(row)
        Dim chartParameter As Double = StandardAttachedChartParameter(row)
        Dim outerOuter As BridgeConeStandardTierResult = calculation.Tiers(0)
        Dim innerOuter As BridgeConeStandardTierResult = calculation.Tiers(1)
        Dim finishedOuter As BridgeConeStandardFinishedBaselineJet = StandardAttachedFinishedBaseline(context, 0, outerOuter.OuterDepth, role, chartParameter)
        Dim finishedInner As BridgeConeStandardFinishedBaselineJet = context.EvaluateFinishedB0Jet(role, chartParameter, 0.0R)
        Dim cap0B0 As BridgeConeStandardCurveJet2 = cap.EvaluateExtension(role, chartParameter)
        Dim slope As Double = connection.ShelfCrossfallPermille / 1000.0R
        Dim first As BridgeConeStandardAttachedFirstOrderResult = EvaluateStandardAttachedFirstOrder(finishedOuter, finishedInner, finishedInner, cap0B0, taper, connection.ShelfWidth, slope, role, 1.0R)
        ' The ray starts at tier 0's inner depth, while the Upper segment ends at the finished
        ' outer point. StandardRequireCrestAboveGround is called on this starting point before any
        ' segment is added.
        Dim upperOuter As BridgeConeDesignPoint = StandardPoint(reference, parameters.StandardDesign, calculation, row, 0, outerOuter.InnerDepth)
        StandardRequireCrestAboveGround(parameters, terrain, upperOuter, tolerance)
        Dim segments As New List(Of StandardAttachedSemanticSegment)()
        ' state carries the accumulated plan length and the contact ground elevation across all
        ' segment additions.
        Dim state As New StandardAttachedRayState()
        Dim current As BridgeConeDesignPoint = upperOuter
        ' Each call returns True when the segment meets ground. The flag passed tells it whether
        ' this segment is the one expected to hold the event contact.
        Dim contacted As Boolean = StandardAttachedAddSemanticSegment(segments, state, StandardAttachedSegmentKind.Upper, 0, current, finishedOuter.Point, parameters, terrain, terrainProfile, maxRayLength, phaseMarker = 0, tolerance)
        If contacted Then
            If phaseMarker > 0 Then Throw New InvalidOperationException("Контакт строки события наступил раньше границы сопряжения.")
        Else
            current = finishedOuter.Point
            contacted = StandardAttachedAddSemanticSegment(segments, state, StandardAttachedSegmentKind.Connector, -1, current, first.Fin, parameters, terrain, terrainProfile, maxRayLength, phaseMarker = 1, tolerance)
            If contacted Then
                If phaseMarker > 1 Then Throw New InvalidOperationException("Контакт строки внешней границы полки наступил раньше её начала.")
            Else
                current = first.Fin
                ' The shelf segment exists only for a positive shelf width. Without it, the lower
                ' tiers start from Fin.
                If connection.ShelfWidth > 0.0R Then
                    contacted = StandardAttachedAddSemanticSegment(segments, state, StandardAttachedSegmentKind.Shelf, -1, current, first.Fout, parameters, terrain, terrainProfile, maxRayLength, phaseMarker = 2, tolerance)
                    If contacted Then
                        If phaseMarker > 2 Then Throw New InvalidOperationException("Контакт строки яруса наступил раньше внешней границы полки.")
                    Else
                        current = first.Fout
                    End If
                End If
                If Not contacted Then
                    ' Unlike the marker list, this loop includes the last tier, so every tier's
                    ' lower face is walked before continuing beyond it.
                    For tierIndex As Integer = 1 To calculation.Tiers.Count - 1
                        Dim tier As BridgeConeStandardTierResult = calculation.Tiers(tierIndex)
                        Dim finishedTierLower As BridgeConeStandardFinishedBaselineJet = StandardAttachedFinishedBaseline(context, tierIndex, tier.OuterDepth, role, chartParameter)
                        Dim tierFirst As BridgeConeStandardAttachedFirstOrderResult = EvaluateStandardAttachedFirstOrder(finishedOuter, finishedInner, finishedTierLower, cap0B0, taper, connection.ShelfWidth, slope, role, 0.0R)
                        If StandardAttachedAddSemanticSegment(segments, state, StandardAttachedSegmentKind.Lower, tierIndex, current, tierFirst.Lower.Point, parameters, terrain, terrainProfile, maxRayLength, phaseMarker = 2 + tierIndex, tolerance) Then
                            If phaseMarker > 2 + tierIndex Then Throw New InvalidOperationException("Контакт строки события наступил раньше границы нижнего яруса.")
                            contacted = True
                            Exit For
                        End If
                        current = tierFirst.Lower.Point
                    Next
                End If
                If Not contacted Then
                    ' With no contact after every tier, the last tier's lower face is extended by
                    ' the unused plan length converted to depth. Example: maxRayLength 50, 38
                    ' already used and a plan rate of 2 add 6 to the last tier's outer depth.
                    Dim lastIndex As Integer = calculation.Tiers.Count - 1
                    Dim lastTier As BridgeConeStandardTierResult = calculation.Tiers(lastIndex)
                    Dim remainingLength As Double = maxRayLength - state.PlanLength
                    If remainingLength <= StandardTiny Then Throw New InvalidOperationException("Предельной длины луча недостаточно для достижения основания.")
                    Dim planRate As Double = StandardPlanRate(row, lastTier)
                    RequireFinitePositive(planRate, "Плановая скорость луча типового конуса")
                    Dim continuationDepth As Double = lastTier.OuterDepth + remainingLength / planRate
                    Dim finishedContinuation As BridgeConeStandardFinishedBaselineJet = StandardAttachedFinishedBaseline(context, lastIndex, continuationDepth, role, chartParameter)
                    Dim continuation As BridgeConeStandardAttachedFirstOrderResult = EvaluateStandardAttachedFirstOrder(finishedOuter, finishedInner, finishedContinuation, cap0B0, taper, connection.ShelfWidth, slope, role, 0.0R)
                    ' The continuation is never an event segment and uses StandardTiny instead of
                    ' tolerance. If it still misses ground, the ray is too short.
                    If Not StandardAttachedAddSemanticSegment(segments, state, StandardAttachedSegmentKind.Lower, lastIndex, current, continuation.Lower.Point, parameters, terrain, terrainProfile, maxRayLength, False, StandardTiny) Then
                        Throw New InvalidOperationException("Предельной длины луча недостаточно для достижения основания.")
                    End If
                    ' After the continuation, the code expects the last two segments to be the
                    ' last tier's Lower segment followed by a contact segment. It merges them into
                    ' one Lower contact segment, so that tier keeps a single radial group. The
                    ' contact fraction is measured along the merged segment.
                    Dim contactSegment As StandardAttachedSemanticSegment = segments(segments.Count - 1)
                    Dim continuationSegment As StandardAttachedSemanticSegment = segments(segments.Count - 2)
                    If continuationSegment.Kind <> StandardAttachedSegmentKind.Lower OrElse continuationSegment.TierIndex <> lastIndex Then
                        Throw New InvalidOperationException("Продолжение нижнего яруса потеряло исходный участок.")
                    End If
                    segments(segments.Count - 2) = New StandardAttachedSemanticSegment(StandardAttachedSegmentKind.Lower, lastIndex,
                                                                                       continuationSegment.StartPoint, contactSegment.EndPoint,
                                                                                       contactSegment.SampleEndPoint, True,
                                                                                       StandardAttachedSegmentFraction(continuationSegment.StartPoint, contactSegment.SampleEndPoint, contactSegment.EndPoint))
                    segments.RemoveAt(segments.Count - 1)
                End If
            End If
        End If
        ' Produces upperOuter plus radialSegmentCount points per segment. In a contact segment,
        ' samples at or past ContactFraction collapse onto EndPoint, so the count stays fixed.
        ' Example: with 4 samples and contact fraction 0.6, samples 0.25 and 0.5 are interpolated,
        ' and 0.75 and 1.0 both equal EndPoint.
        Dim planPoints As New List(Of BridgeConeDesignPoint)(1 + radialSegmentCount * segments.Count) From {upperOuter}
        For Each segment As StandardAttachedSemanticSegment In segments
            For repeat As Integer = 1 To radialSegmentCount
                Dim fraction As Double = CDbl(repeat) / CDbl(radialSegmentCount)
                If repeat = radialSegmentCount OrElse (segment.IsContact AndAlso fraction >= segment.ContactFraction) Then
                    planPoints.Add(segment.EndPoint)
                Else
                    ' Interpolation runs toward SampleEndPoint rather than EndPoint, so the
                    ' samples before contact follow the segment's full sampled direction.
                    planPoints.Add(StandardInterpolatePoint(segment.StartPoint, segment.SampleEndPoint, fraction))
                End If
            Next
        Next
        Dim designPoints As New List(Of BridgeConeDesignPoint)(planPoints.Count)
        For pointIndex As Integer = 0 To planPoints.Count - 1
            Dim point As BridgeConeDesignPoint = planPoints(pointIndex)
            ' These are ground points at each plan position and become the row's ground list. The
            ' final point takes the recorded contact ground so the row ends exactly on it.
            Dim currentGround As Double = If(pointIndex = planPoints.Count - 1, state.ContactGround, StandardGround(parameters, terrain, point.X, point.Y))
            designPoints.Add(New BridgeConeDesignPoint(point.X, point.Y, currentGround))
        Next
        ' Tier outer points are recomputed for tiers 1 to Count-2, with a flag for whether each
        ' lies on this row's sampled path.
        Dim lowerOuterPoints As New List(Of BridgeConeDesignPoint)()
        Dim lowerOuterKnown As New List(Of Boolean)()
        For tierIndex As Integer = 1 To calculation.Tiers.Count - 2
            Dim tier As BridgeConeStandardTierResult = calculation.Tiers(tierIndex)
            Dim finishedTierLower As BridgeConeStandardFinishedBaselineJet = StandardAttachedFinishedBaseline(context, tierIndex, tier.OuterDepth, role, chartParameter)
            Dim tierFirst As BridgeConeStandardAttachedFirstOrderResult = EvaluateStandardAttachedFirstOrder(finishedOuter, finishedInner, finishedTierLower, cap0B0, taper, connection.ShelfWidth, slope, role, 0.0R)
            lowerOuterPoints.Add(tierFirst.Lower.Point)
            lowerOuterKnown.Add(StandardAttachedContainsPoint(planPoints, tierFirst.Lower.Point))
        Next
        ' Fout counts as known only when a shelf exists and its point was reached. The label
        ' string names the contact segment and tier.
        Return New StandardAttachedBuiltRow(planPoints, designPoints, finishedOuter.Point, StandardAttachedContainsPoint(planPoints, finishedOuter.Point),
                                           first.Fin, StandardAttachedContainsPoint(planPoints, first.Fin), first.Fout,
                                           connection.ShelfWidth > 0.0R AndAlso StandardAttachedContainsPoint(planPoints, first.Fout), lowerOuterPoints, lowerOuterKnown,
                                           "q>0 " & segments(segments.Count - 1).Kind.ToString & " tier=" & segments(segments.Count - 1).TierIndex.ToString,
                                           StandardAttachedPhaseOrdinal(segments(segments.Count - 1)))
    End Function

    ''' <summary>
    ''' Maps a contact segment to the same numbering as the phase markers: Upper 0, Connector 1,
    ''' Shelf 2, Lower tier t to 2 + t. Example: contact on tier 2's lower face gives 4.
    ''' </summary>
    Private Shared Function StandardAttachedPhaseOrdinal(segment As StandardAttachedSemanticSegment) As Integer
        Select Case segment.Kind
            Case StandardAttachedSegmentKind.Upper
                Return 0
            Case StandardAttachedSegmentKind.Connector
                Return 1
            Case StandardAttachedSegmentKind.Shelf
                Return 2
            Case StandardAttachedSegmentKind.Lower
                Return 2 + segment.TierIndex
            Case Else
                Throw New InvalidOperationException("Неизвестная фаза луча сопряжения.")
        End Select
    End Function

    ''' <summary>
    ''' Evaluates the tier baseline jet at the given depth and wraps it as a finished jet, passing
    ''' Nothing and zero for the remaining arguments.
    ''' </summary>
    Private Shared Function StandardAttachedFinishedBaseline(context As BridgeConeStandardEvaluationContext, tierIndex As Integer, depth As Double, role As BridgeConeDesignSectionRole, chartParameter As Double) As BridgeConeStandardFinishedBaselineJet
        Return CreateStandardFinishedBaselineJet(context.EvaluateBaselineJet(tierIndex, depth, role, chartParameter), Nothing, 0.0R)
    End Function

    ''' <summary>
    ''' Only the two arcs and the front map to a section role. Any other kind throws, so other rows
    ''' cannot take the deformed path or the phase search.
    ''' </summary>
    Private Shared Function StandardAttachedRole(row As StandardBoundaryRow) As BridgeConeDesignSectionRole
        Select Case row.Kind
            Case StandardBoundaryKind.LeftArc
                Return BridgeConeDesignSectionRole.Left
            Case StandardBoundaryKind.Front
                Return BridgeConeDesignSectionRole.Front
            Case StandardBoundaryKind.RightArc
                Return BridgeConeDesignSectionRole.Right
            Case Else
                Throw New InvalidOperationException("Продление боковой стороны должно строиться по классическому лучу.")
        End Select
    End Function

    ''' <summary>
    ''' Front rows are charted by lateral offset and arc rows by angle. This matches how
    ''' StandardAttachedTryPhaseBracket builds front rows from offsets ±halfWidth.
    ''' </summary>
    Private Shared Function StandardAttachedChartParameter(row As StandardBoundaryRow) As Double
        Return If(row.Kind = StandardBoundaryKind.Front, row.FrontOffset, row.Theta)
    End Function

End Class
