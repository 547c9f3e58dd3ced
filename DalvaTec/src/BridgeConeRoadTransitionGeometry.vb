' Builds a gridded design surface that joins a source cross-section, whose points share one X, to
' a target cross-section, then samples the terrain under it to get surface area and fill volume.
' Build calls ResolvePlan, which validates the input, trims both guides to their active length and
' shifts the target so its crests meet the guide ends. Build then merges uniform and vertex-based
' stations into rows and columns and fills three side-by-side Coons patches. The patches are
' bounded by the sections, the two guides and two terrain-following daylight edges. The grid is
' checked for inverted cells and a self-intersecting outline before the ground grid and the
' quantities are computed. Every rejection throws, either InvalidDataException or
' BridgeConeTerrainCoverageException.
Option Strict On
Option Explicit On

''' <summary>
''' Строит смешанную сеть дорожного сопряжения моста и присоединяет её к земле.
''' </summary>
Public NotInheritable Class BridgeConeRoadTransitionGeometry
    ''' <summary>
    ''' Upper limit on the number of points in each input list: both sections and both guides.
    ''' </summary>
    Private Const MaximumInputPoints As Integer = 4096
    ''' <summary>
    ''' Upper limit on the number of rows and the number of columns. Station counts derived from the
    ''' step, the segment count and the vertices are all checked against it.
    ''' </summary>
    Private Const MaximumGridDimension As Integer = 4096
    ''' <summary>
    ''' Limit on rows times columns. A grid of 4096 by 4096 passes each dimension check but has
    ''' about 16.7 million nodes, so it is rejected here.
    ''' </summary>
    Private Const MaximumGridNodes As Long = 1000000L
    ''' <summary>
    ''' Any coordinate whose magnitude exceeds this is rejected. The same bound caps the step and
    ''' the tolerance. Because coordinate differences stay near 2e12, the squared sums in the
    ''' distance and area formulas stay far from overflow.
    ''' </summary>
    Private Const MaximumSafeCoordinate As Double = 1.0E12
    ''' <summary>
    ''' Relative factor for collinearity and orientation thresholds, and the absolute floor below
    ''' which a cell's area counts as degenerate.
    ''' </summary>
    Private Const GeometryTolerance As Double = 1.0E-12
    ''' <summary>
    ''' Double-precision machine epsilon, 2^-52. It scales the rounding estimate in
    ''' FractionMergeTolerance.
    ''' </summary>
    Private Const MachineEpsilon As Double = 2.2204460492503131E-16

    ''' <summary>
    ''' Private constructor: the class is only used through its Shared members and cannot be
    ''' instantiated.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Строит проектную поверхность дорожного сопряжения.
    ''' </summary>
    ''' <param name="request">Исходные геометрические данные.</param>
    ''' <param name="terrain">Функция отметок земли.</param>
    ''' <returns>Результат строительства сопряжения.</returns>
    Public Shared Function Build(
            request As BridgeConeRoadTransitionRequest,
            terrain As BridgeConeTerrainSampler) As BridgeConeRoadTransitionResult
        ' These checks come before ResolvePlan so that a missing terrain sampler fails before any
        ' geometry work is done.
        If request Is Nothing Then
            Throw New IO.InvalidDataException("Запрос дорожного сопряжения отсутствует.")
        End If
        If terrain Is Nothing Then
            Throw New IO.InvalidDataException("Источник отметок земли отсутствует.")
        End If

        ' ResolvePlan does all input validation. Every list read below is a fresh copy, not the
        ' caller's list.
        Dim plan = ResolvePlan(request)
        Dim sourceSection = plan.SourceSection
        Dim targetSection = plan.TargetSection
        Dim fullLeftGuide = plan.FullLeftGuide
        Dim fullRightGuide = plan.FullRightGuide
        Dim leftGuide = plan.ActiveLeftGuide
        Dim rightGuide = plan.ActiveRightGuide
        ' Everything downstream uses the shifted effective target, not the raw target section, so
        ' that the target crests lie exactly on the ends of the active guides.
        Dim planningTarget = plan.EffectiveTargetSection
        ' ValidateSection has already checked that the whole source section lies on this X within
        ' the tolerance.
        Dim sourceX = sourceSection(0).X

        ' Receives the merge tolerance of the longitudinal stations. SampleGuide reuses it so that
        ' a row whose fraction was merged near a guide vertex snaps onto that exact vertex.
        Dim fractionToleranceValue As Double = Nothing
        Dim longitudinalFractions = BuildLongitudinalFractions(
            sourceSection, planningTarget, leftGuide, rightGuide,
            request.LongitudinalStep, fractionToleranceValue)
        ' Slices are inclusive at both ends, so neighbouring patches share the crest point.
        ' Because 0 < left crest < right crest < last index, each patch has at least two points.
        Dim sourcePatches = New List(Of BridgeConeDesignPoint)() {
            SlicePoints(sourceSection, 0, request.SourceLeftCrestIndex),
            SlicePoints(sourceSection, request.SourceLeftCrestIndex, request.SourceRightCrestIndex),
            SlicePoints(sourceSection, request.SourceRightCrestIndex, sourceSection.Count - 1)
        }
        Dim targetPatches = New List(Of BridgeConeDesignPoint)() {
            SlicePoints(planningTarget, 0, request.TargetLeftCrestIndex),
            SlicePoints(planningTarget, request.TargetLeftCrestIndex, request.TargetRightCrestIndex),
            SlicePoints(planningTarget, request.TargetRightCrestIndex, planningTarget.Count - 1)
        }
        ' Each patch gets its own transverse stations and merge tolerance. The stations come from
        ' 3D arc length along that patch's source and target pieces.
        Dim transverseFractions(2) As List(Of Double)
        Dim transverseTolerances(2) As Double
        For patchIndex = 0 To 2
            transverseFractions(patchIndex) = BuildTransverseFractions(
                sourcePatches(patchIndex), targetPatches(patchIndex),
                request.TransverseSegmentCount, transverseTolerances(patchIndex))
        Next
        ' The column list concatenates the three patches and drops the duplicate crest column at
        ' each seam.
        Dim columns = BuildColumns(transverseFractions)
        ' Index of the left-crest column. For example, with patch fractions counts of 3 and 4, the
        ' left face is column 2.
        Dim leftFacePosition = transverseFractions(0).Count - 1
        ' Continuing that example, patch 1 adds 3 new columns, so the right face is column 2 + 3 =
        ' 5.
        Dim rightFacePosition = leftFacePosition + transverseFractions(1).Count - 1
        ValidateGridBudget(longitudinalFractions.Count, columns.Count)

        ' Both target end points are checked against the terrain before any row is sampled, so a
        ' target that does not sit on the ground fails early.
        PreflightTargetDaylightEndpoints(
            planningTarget(0),
            planningTarget(planningTarget.Count - 1),
            terrain, request.Tolerance)

        ' Each outer edge runs straight in plan from the section's end point to the effective
        ' target's end point. Its heights are read from the terrain at every longitudinal
        ' fraction.
        Dim leftDaylight = BuildDaylightBoundary(
            sourceSection(0), planningTarget(0), longitudinalFractions,
            terrain, request.Tolerance, "левая внешняя граница")
        Dim rightDaylight = BuildDaylightBoundary(
            sourceSection(sourceSection.Count - 1), planningTarget(planningTarget.Count - 1),
            longitudinalFractions, terrain, request.Tolerance, "правая внешняя граница")

        ' Anchors depend only on the column, so they are sampled once per column rather than once
        ' per node.
        Dim sourceAnchors = New BridgeConeDesignPoint(columns.Count - 1) {}
        Dim targetAnchors = New BridgeConeDesignPoint(columns.Count - 1) {}
        For columnIndex = 0 To columns.Count - 1
            Dim column = columns(columnIndex)
            sourceAnchors(columnIndex) = SamplePolyline3D(
                sourcePatches(column.PatchIndex), column.Fraction,
                transverseTolerances(column.PatchIndex))
            targetAnchors(columnIndex) = SamplePolyline3D(
                targetPatches(column.PatchIndex), column.Fraction,
                transverseTolerances(column.PatchIndex))
        Next

        Dim designGrid As New List(Of List(Of BridgeConeDesignPoint))(longitudinalFractions.Count)
        For rowIndex = 0 To longitudinalFractions.Count - 1
            Dim fraction = longitudinalFractions(rowIndex)
            ' Consecutive corner entries bound each patch. Entries 0 and 1 bound patch 0 (left
            ' daylight to left guide), entries 1 and 2 bound patch 1 (between the guides), and
            ' entries 2 and 3 bound patch 2 (right guide to right daylight).
            Dim corners = New BridgeConeDesignPoint() _
            {
                leftDaylight(rowIndex),
                SampleGuide(leftGuide, fraction, fractionToleranceValue),
                SampleGuide(rightGuide, fraction, fractionToleranceValue),
                rightDaylight(rowIndex)
            }
            Dim row As New List(Of BridgeConeDesignPoint)(columns.Count)
            For columnIndex = 0 To columns.Count - 1
                Dim column = columns(columnIndex)
                Dim patchIndex = column.PatchIndex
                Dim v = column.Fraction
                Dim sourceAnchor = sourceAnchors(columnIndex)
                Dim targetAnchor = targetAnchors(columnIndex)
                ' In the Coons patch, u is the row fraction and v is the column fraction within
                ' the patch. The anchors are the u = 0 and u = 1 curves, the corners are the v = 0
                ' and v = 1 curves, and the patch end points supply the bilinear corner term.
                row.Add(CoonsPoint(
                    fraction, v,
                    sourceAnchor, targetAnchor,
                    corners(patchIndex), corners(patchIndex + 1),
                    sourcePatches(patchIndex)(0), sourcePatches(patchIndex)(sourcePatches(patchIndex).Count - 1),
                    targetPatches(patchIndex)(0), targetPatches(patchIndex)(targetPatches(patchIndex).Count - 1)))
            Next
            designGrid.Add(row)
        Next
        ' The grid must be complete before validation, because the cell checks read neighbouring
        ' rows.
        ValidateDesignGrid(designGrid, sourceX, request.Tolerance)

        ' The outline ring is tested for plan self-intersection only after each cell has passed
        ' its own orientation check.
        Dim outerBoundary = BuildOuterBoundary(designGrid)
        ValidateSimpleBoundary(outerBoundary)

        ' Throws if the ground rises above any design node by more than the tolerance, so the
        ' volume below is a fill measure.
        Dim groundGrid = BuildGroundGrid(designGrid, terrain, request.Tolerance)
        ' A Double set to Nothing is 0.0. ComputeQuantities adds into both variables by reference,
        ' so they must start at zero.
        Dim surfaceArea As Double = Nothing
        Dim earthworkVolume As Double = Nothing
        ComputeQuantities(designGrid, groundGrid, surfaceArea, earthworkVolume)

        ' The active guides and the effective target are returned as new copies. The full guides
        ' are the copies already made in ResolvePlan.
        Return New BridgeConeRoadTransitionResult(
            designGrid, groundGrid,
            CopyPoints(planningTarget),
            CopyPoints(leftGuide), CopyPoints(rightGuide),
            fullLeftGuide, fullRightGuide, outerBoundary,
            leftFacePosition, rightFacePosition,
            earthworkVolume, surfaceArea)
    End Function

    ''' <summary>
    ''' Проверяет исходные данные и строит активные направляющие
    ''' и эффективное целевое сечение.
    ''' </summary>
    ''' <param name="request">Входной запрос.</param>
    ''' <returns>Детерминированный план строительства.</returns>
    Public Shared Function ResolvePlan(
            request As BridgeConeRoadTransitionRequest) As BridgeConeRoadTransitionPlanResult
        ' Null lists, size limits, step, tolerance and segment count are checked before anything
        ' is copied or indexed.
        ValidateRequest(request)

        ' Each list is rebuilt from newly constructed points, so validation and shifting work on
        ' lists the caller does not hold.
        Dim sourceSection = CopyPoints(request.SourceSection)
        Dim targetSection = CopyPoints(request.TargetSection)
        Dim leftGuide = CopyPoints(request.LeftGuide)
        Dim rightGuide = CopyPoints(request.RightGuide)
        Dim sourceX = sourceSection(0).X

        ' Only the source section must lie on the common X. Every section must also stay at or
        ' beyond sourceX minus the tolerance.
        ValidateSection(sourceSection, request.SourceLeftCrestIndex, request.SourceRightCrestIndex,
                        request.Tolerance, True, sourceX, "исходное сечение")
        ValidateSection(targetSection, request.TargetLeftCrestIndex, request.TargetRightCrestIndex,
                        request.Tolerance, False, sourceX, "целевое сечение")

        ' Each active guide starts exactly at its source crest and ends at the requested extent.
        ' Its heights rise linearly from the source crest Z to the target crest Z.
        Dim activeLeft = BuildActiveGuide(
            leftGuide, sourceSection(request.SourceLeftCrestIndex),
            targetSection(request.TargetLeftCrestIndex), request.LeftExtent,
            request.Tolerance, sourceX, "левая направляющая")
        Dim activeRight = BuildActiveGuide(
            rightGuide, sourceSection(request.SourceRightCrestIndex),
            targetSection(request.TargetRightCrestIndex), request.RightExtent,
            request.Tolerance, sourceX, "правая направляющая")
        ' The two guides may not touch anywhere in plan, not even at an end point.
        ValidateGuidePair(activeLeft, activeRight)

        ' The target is moved so that its left and right crests land on the plan positions of the
        ' active guide ends.
        Dim effectiveTarget = BuildEffectiveTarget(
            targetSection,
            request.TargetLeftCrestIndex, request.TargetRightCrestIndex,
            activeLeft(activeLeft.Count - 1), activeRight(activeRight.Count - 1))
        ' The shift can reorder Y values or create crossings, so the shifted section is validated
        ' again with the same crest indices.
        ValidateSection(effectiveTarget, request.TargetLeftCrestIndex, request.TargetRightCrestIndex,
                        request.Tolerance, False, sourceX, "эффективное целевое сечение")

        Return New BridgeConeRoadTransitionPlanResult(
            sourceSection, targetSection, effectiveTarget,
            activeLeft, activeRight, leftGuide, rightGuide)
    End Function

    Private Shared Sub ValidateRequest(
            request As BridgeConeRoadTransitionRequest)
        If request Is Nothing Then
            Throw New IO.InvalidDataException("Запрос дорожного сопряжения отсутствует.")
        End If
        If request.SourceSection Is Nothing OrElse
           request.TargetSection Is Nothing OrElse
           request.LeftGuide Is Nothing OrElse
           request.RightGuide Is Nothing Then
            Throw New IO.InvalidDataException("Списки геометрии дорожного сопряжения не заданы.")
        End If
        ' The size check is made before any per-point work, which bounds the quadratic
        ' intersection tests that follow.
        If request.SourceSection.Count > MaximumInputPoints OrElse
            request.TargetSection.Count > MaximumInputPoints OrElse
            request.LeftGuide.Count > MaximumInputPoints OrElse
            request.RightGuide.Count > MaximumInputPoints Then
            Throw New IO.InvalidDataException("Слишком много исходных точек дорожного сопряжения.")
        End If
        ' Step and tolerance must both be finite, positive and no larger than 1e12.
        RequireFinitePositive(request.LongitudinalStep, "Продольный шаг")
        RequireFinitePositive(request.Tolerance, "Допуск")
        ' The segment count must lie between 1 and 4096. Later it becomes a divisor, and it sets
        ' the number of uniform transverse stations.
        If request.TransverseSegmentCount < 1 OrElse
           request.TransverseSegmentCount > MaximumGridDimension Then
            Throw New IO.InvalidDataException(
                "Число поперечных сегментов выходит за допустимый диапазон.")
        End If
    End Sub

    Private Shared Sub ValidateSection(
            points As List(Of BridgeConeDesignPoint),
            leftCrestIndex As Integer,
            rightCrestIndex As Integer,
            tolerance As Double,
            requireCommonX As Boolean,
            sourceX As Double,
            caption As String)
        ' Four points is the minimum that allows one point outside each crest. The same message is
        ' used when the upper limit is exceeded.
        If points.Count < 4 OrElse points.Count > MaximumInputPoints Then
            Throw New IO.InvalidDataException(
                "Недостаточно точек: " & caption & ".")
        End If
        ' Requires 0 < left crest < right crest < last index. With four points, the only valid
        ' pair is left crest 1 and right crest 2.
        If leftCrestIndex <= 0 OrElse
           rightCrestIndex <= leftCrestIndex OrElse
           rightCrestIndex >= points.Count - 1 Then
            Throw New IO.InvalidDataException(
                "Неверные индексы бровок: " & caption & ".")
        End If
        ValidatePointList(points, caption)
        ' Y may not decrease by more than the tolerance from one point to the next, which keeps
        ' each section running one way across the road.
        For pointIndex = 1 To points.Count - 1
            If points(pointIndex).Y < points(pointIndex - 1).Y - tolerance Then
                Throw New IO.InvalidDataException(
                    "Нарушен порядок точек: " & caption & ".")
            End If
        Next

        ' Applied only to the source section, whose first point defines sourceX. Every point must
        ' lie within the tolerance of it.
        If requireCommonX AndAlso
           points.Any(Function(point) Math.Abs(point.X - sourceX) > tolerance) Then
            Throw New IO.InvalidDataException(
                "Исходное сечение должно иметь общую координату X.")
        End If
        ' Applies to every section, so no section reaches back behind the source plane.
        If points.Any(Function(point) point.X < sourceX - tolerance) Then
            Throw New IO.InvalidDataException(
                "Сечение выходит за исходную границу.")
        End If

        ' Checks the section in plan for crossings or fold-backs. Neighbouring segments may share
        ' their common vertex.
        ValidateSimplePolyline(points, caption)
    End Sub


    Private Shared Sub ValidatePointList(
            points As List(Of BridgeConeDesignPoint),
            caption As String)
        ' Duplicates are found by exact bit patterns of X, Y and Z. Points that differ in any bit
        ' pass, however close they are.
        Dim knownPoints As New HashSet(Of String)(StringComparer.Ordinal)
        For Each point In points
            ' Checking range first means NaN and infinities never reach the key, and an
            ' out-of-range point fails with the coordinate message.
            RequireSafePoint(point, caption)
            Dim key As String = CoordinateKey(point.X) & ":" &
                                CoordinateKey(point.Y) & ":" &
                                CoordinateKey(point.Z)
            If Not knownPoints.Add(key) Then
                Throw New IO.InvalidDataException(
                    "Список содержит дублирующуюся точку: " & caption & ".")
            End If
        Next
    End Sub

    Private Shared Function BuildActiveGuide(
            fullGuide As List(Of BridgeConeDesignPoint),
            sourceCrest As BridgeConeDesignPoint,
            targetCrest As BridgeConeDesignPoint,
            extent As Double?,
            tolerance As Double,
            sourceX As Double,
            caption As String) As List(Of BridgeConeDesignPoint)
        ' An empty guide passes this check and is handled by the straight-line branch below.
        ValidatePointList(fullGuide, caption)
        Dim infinite As New List(Of BridgeConeDesignPoint)()
        ' With no guide given, the path is a straight plan line from the source crest to the
        ' target crest. If the two crests coincide in plan, PlanCumulative throws.
        If fullGuide.Count = 0 Then
            infinite.Add(sourceCrest)
            infinite.Add(targetCrest)
        Else
            ' A given guide needs at least two points, and its first point must lie within the
            ' tolerance of the source crest in plan.
            If fullGuide.Count < 2 OrElse
               PlanDistance(fullGuide(0), sourceCrest) > tolerance Then
                Throw New IO.InvalidDataException(
                    "Направляющая не начинается в бровке: " & caption & ".")
            End If
            ' The source crest replaces the guide's first point, so the active guide starts
            ' exactly at the crest.
            infinite.Add(sourceCrest)
            For pointIndex = 1 To fullGuide.Count - 1
                infinite.Add(fullGuide(pointIndex))
            Next
        End If

        ' Cumulative plan length along the path. Zero-length plan segments are rejected here.
        Dim cumulative = PlanCumulative(infinite, caption)
        Dim availableLength = cumulative(cumulative.Count - 1)
        Dim activeLength = availableLength
        ' The extent may overshoot the available length only by the tolerance, and it is then
        ' clamped. For example, with 100 available and an extent of 100.0000001 at tolerance 1e-3,
        ' the active length is 100.
        If extent.HasValue Then
            If Not IsFinite(extent.Value) OrElse
               extent.Value <= tolerance OrElse
               extent.Value > availableLength + tolerance Then
                Throw New IO.InvalidDataException(
                    "Длина активной направляющей недопустима: " & caption & ".")
            End If
            activeLength = Math.Min(extent.Value, availableLength)
        End If

        ' Keeps vertices strictly before the active length, keeps an exact hit and stops, or cuts
        ' the crossing segment. For example, with cumulative lengths 0, 30, 80 and active length
        ' 50, vertex 1 is kept and the cut lies (50-30)/(80-30) = 0.4 along the next segment.
        Dim activePlan As New List(Of BridgeConeDesignPoint)() From {sourceCrest}
        For pointIndex = 1 To infinite.Count - 1
            If cumulative(pointIndex) < activeLength Then
                activePlan.Add(infinite(pointIndex))
            ElseIf cumulative(pointIndex) = activeLength Then
                activePlan.Add(infinite(pointIndex))
                Exit For
            Else
                Dim startCumulative = cumulative(pointIndex - 1)
                Dim toCurrent = (activeLength - startCumulative) /
                                (cumulative(pointIndex) - startCumulative)
                ' The cut point's Z is interpolated, but it is replaced below, so only its X and Y
                ' matter.
                activePlan.Add(InterpolatePoint(
                    infinite(pointIndex - 1), infinite(pointIndex), toCurrent))
                Exit For
            End If
        Next

        ' Recomputed over the trimmed path so that heights follow plan arc length along the active
        ' guide.
        Dim activeCumulative = PlanCumulative(activePlan, caption)
        Dim activeGuide As New List(Of BridgeConeDesignPoint)(activePlan.Count)
        For pointIndex = 0 To activePlan.Count - 1
            ' Heights are linear in plan arc length. With a source crest at Z 10, a target crest
            ' at Z 12 and a vertex at half length, Z is 11.
            Dim fraction = activeCumulative(pointIndex) / activeLength
            Dim z = sourceCrest.Z + (targetCrest.Z - sourceCrest.Z) * fraction
            activeGuide.Add(New BridgeConeDesignPoint(
                activePlan(pointIndex).X,
                activePlan(pointIndex).Y,
                z))
        Next
        ' The ends are pinned because rounding in the cumulative sums can leave the last fraction
        ' slightly off 1. The start becomes the source crest exactly, and the end keeps its plan
        ' position with the target crest's Z.
        activeGuide(0) = sourceCrest
        activeGuide(activeGuide.Count - 1) = New BridgeConeDesignPoint(
            activeGuide(activeGuide.Count - 1).X,
            activeGuide(activeGuide.Count - 1).Y,
            targetCrest.Z)
        ValidateActiveGuide(activeGuide, sourceX, caption)
        Return activeGuide
    End Function

    Private Shared Sub ValidateActiveGuide(
            points As List(Of BridgeConeDesignPoint),
            sourceX As Double,
            caption As String)
        For pointIndex = 0 To points.Count - 1
            ' This check has no tolerance: no active guide point may lie behind sourceX.
            If points(pointIndex).X < sourceX Then
                Throw New IO.InvalidDataException(
                    "Активная направляющая выходит за исходную границу: " & caption & ".")
            End If
            ' X must not decrease along the guide, so each guide advances away from the source
            ' plane and never turns back.
            If pointIndex > 0 AndAlso
               points(pointIndex).X < points(pointIndex - 1).X Then
                Throw New IO.InvalidDataException(
                    "Активная направляющая изгибается назад: " & caption & ".")
            End If
        Next
        ValidateSimplePolyline(points, caption)
    End Sub

    Private Shared Sub ValidateGuidePair(
            leftGuide As List(Of BridgeConeDesignPoint),
            rightGuide As List(Of BridgeConeDesignPoint))
        ' Tests every pair of segments with shared end points disallowed, so any contact between
        ' the guides is a conflict. The cost is the product of the two segment counts.
        For leftSegmentIndex = 0 To leftGuide.Count - 2
            For rightSegmentIndex = 0 To rightGuide.Count - 2
                If SegmentsConflict(
                    leftGuide(leftSegmentIndex), leftGuide(leftSegmentIndex + 1),
                    rightGuide(rightSegmentIndex), rightGuide(rightSegmentIndex + 1),
                    False) Then
                    Throw New IO.InvalidDataException(
                        "Направляющие дорожного сопряжения пересекаются.")
                End If
            Next
        Next
    End Sub

    Private Shared Function BuildEffectiveTarget(
            target As List(Of BridgeConeDesignPoint),
            leftIndex As Integer,
            rightIndex As Integer,
            leftEnd As BridgeConeDesignPoint,
            rightEnd As BridgeConeDesignPoint) As List(Of BridgeConeDesignPoint)
        ' Plan offsets that move each target crest onto the end of its active guide. Z is never
        ' shifted.
        Dim leftDeltaX = leftEnd.X - target(leftIndex).X
        Dim leftDeltaY = leftEnd.Y - target(leftIndex).Y
        Dim rightDeltaX = rightEnd.X - target(rightIndex).X
        Dim rightDeltaY = rightEnd.Y - target(rightIndex).Y

        ' Plan arc length between the crests. Vertical steps of zero plan length are allowed here,
        ' but the total must be positive.
        Dim targetCumulative = PlanCumulativeAllowVertical(
            SlicePoints(target, leftIndex, rightIndex))
        Dim targetLength = targetCumulative(targetCumulative.Count - 1)
        If targetLength <= 0.0 Then
            Throw New IO.InvalidDataException(
                "Между бровками целевого сечения нет плановой длины.")
        End If

        Dim result As New List(Of BridgeConeDesignPoint)(target.Count)
        For pointIndex = 0 To target.Count - 1
            Dim fraction As Double
            ' Points at or outside the left crest take the full left offset, and points at or
            ' outside the right crest take the full right offset.
            If pointIndex <= leftIndex Then
                fraction = 0.0
            ElseIf pointIndex >= rightIndex Then
                fraction = 1.0
            Else
                ' Interior points blend the two offsets by their plan arc-length position. The
                ' slice starts at the left crest, so the index is shifted. For example, with a
                ' left offset of (2,0), a right offset of (4,0) and a point at 25% of the
                ' crest-to-crest length, the point moves by (2.5,0).
                fraction = targetCumulative(pointIndex - leftIndex) / targetLength
            End If
            Dim deltaX = leftDeltaX + (rightDeltaX - leftDeltaX) * fraction
            Dim deltaY = leftDeltaY + (rightDeltaY - leftDeltaY) * fraction
            result.Add(New BridgeConeDesignPoint(
                target(pointIndex).X + deltaX,
                target(pointIndex).Y + deltaY,
                target(pointIndex).Z))
        Next
        Return result
    End Function

    Private Shared Function BuildLongitudinalFractions(
            source As List(Of BridgeConeDesignPoint),
            target As List(Of BridgeConeDesignPoint),
            leftGuide As List(Of BridgeConeDesignPoint),
            rightGuide As List(Of BridgeConeDesignPoint),
            stepValue As Double,
            ByRef fractionTolerance As Double) As List(Of Double)
        Dim leftLength = PlanLength(leftGuide)
        Dim rightLength = PlanLength(rightGuide)
        ' The straight plan spans of the two daylight edges also count, so a short guide cannot
        ' leave a long daylight edge coarsely sampled.
        Dim leftCap = PlanDistance(source(0), target(0))
        Dim rightCap = PlanDistance(
            source(source.Count - 1), target(target.Count - 1))
        Dim maximumLength = Math.Max(
            Math.Max(leftLength, rightLength),
            Math.Max(leftCap, rightCap))
        If Not IsFinite(maximumLength) OrElse maximumLength <= 0.0 Then
            Throw New IO.InvalidDataException(
                "Длина дорожного сопряжения недопустима.")
        End If

        ' For example, a longest length of 95 and a step of 10 give 10 intervals. At most 4095
        ' intervals are allowed, so at most 4096 uniform stations result.
        Dim intervalsValue = Math.Ceiling(maximumLength / stepValue)
        If Not IsFinite(intervalsValue) OrElse
           intervalsValue < 1.0 OrElse
           intervalsValue > MaximumGridDimension - 1 Then
            Throw New IO.InvalidDataException(
                "Слишком много продольных сечений.")
        End If

        Dim intervalCount = CInt(intervalsValue)
        Dim fractions As New List(Of Double)(intervalCount + 1)
        For stationIndex = 0 To intervalCount
            ' Uniform stations from 0 to 1 inclusive. Both ends are exactly 0.0 and 1.0.
            fractions.Add(CDbl(stationIndex) / CDbl(intervalCount))
        Next

        ' Every guide vertex gets a row at its normalized plan arc length, so the grid follows
        ' guide bends. Each guide is normalized by its own length.
        Dim leftVertexFractions = PlanVertexFractions(leftGuide)
        Dim rightVertexFractions = PlanVertexFractions(rightGuide)
        ' The merge tolerance is at most a quarter of the smallest gap inside any single profile,
        ' so no two stations of one profile can merge. Every profile contains exact 0 and 1, so
        ' both always survive the merge.
        fractionTolerance = FractionMergeTolerance(
            Math.Max(leftGuide.Count, rightGuide.Count),
            MinimumOwnFractionSeparation(
                fractions, leftVertexFractions, rightVertexFractions))
        ' The sorted set removes exact duplicates. The merge step then collapses values closer
        ' than the tolerance.
        Dim orderedFractions As New SortedSet(Of Double)(fractions)
        orderedFractions.UnionWith(leftVertexFractions)
        orderedFractions.UnionWith(rightVertexFractions)
        Dim result = MergeEquivalentFractions(
            orderedFractions, fractionTolerance)
        ' Vertex stations can push the count past the uniform limit, so the merged total is
        ' checked again.
        If result.Count > MaximumGridDimension Then
            Throw New IO.InvalidDataException(
                "Слишком много общих продольных станций.")
        End If
        Return result
    End Function

    ''' <summary>
    ''' Works like the longitudinal version, but the stations come from 3D arc length along the
    ''' source and target pieces of one patch. Both pieces share the same uniform segment count.
    ''' </summary>
    Private Shared Function BuildTransverseFractions(
            sourcePatch As List(Of BridgeConeDesignPoint),
            targetPatch As List(Of BridgeConeDesignPoint),
            intervalCount As Integer,
            ByRef fractionTolerance As Double) As List(Of Double)
        ' intervalCount is at least 1 after ValidateRequest, so the division is defined and the
        ' first and last stations are exactly 0 and 1.
        Dim fractions As New List(Of Double)(intervalCount + 1)
        For stationIndex = 0 To intervalCount
            fractions.Add(CDbl(stationIndex) / CDbl(intervalCount))
        Next
        Dim sourceVertexFractions = ThreeDimensionalVertexFractions(sourcePatch)
        Dim targetVertexFractions = ThreeDimensionalVertexFractions(targetPatch)
        fractionTolerance = FractionMergeTolerance(
            Math.Max(sourcePatch.Count, targetPatch.Count),
            MinimumOwnFractionSeparation(
                fractions,
                sourceVertexFractions,
                targetVertexFractions))
        Dim orderedFractions As New SortedSet(Of Double)(fractions)
        orderedFractions.UnionWith(sourceVertexFractions)
        orderedFractions.UnionWith(targetVertexFractions)
        Return MergeEquivalentFractions(orderedFractions, fractionTolerance)
    End Function

    ''' <summary>
    ''' Each column is a patch index plus a fraction within that patch. Columns run left to right
    ''' across all three patches.
    ''' </summary>
    Private Shared Function BuildColumns(
            patchFractions As List(Of Double)()) As List(Of ColumnDefinition)
        Dim columns As New List(Of ColumnDefinition)()
        For patchIndex = 0 To patchFractions.Length - 1
            For columnIndex = 0 To patchFractions(patchIndex).Count - 1
                ' A later patch's first station is 0.0, which is the same crest column as the
                ' previous patch's 1.0, so it is skipped. For example, patches with 3, 4 and 3
                ' stations give 3 + 3 + 2 = 8 columns.
                If patchIndex > 0 AndAlso columnIndex = 0 Then
                    Continue For
                End If
                columns.Add(New ColumnDefinition(
                    patchIndex, patchFractions(patchIndex)(columnIndex)))
            Next
        Next
        If columns.Count > MaximumGridDimension Then
            Throw New IO.InvalidDataException(
                "Слишком много поперечных станций.")
        End If
        Return columns
    End Function

    Private Shared Sub ValidateGridBudget(
            rowCount As Integer, columnCount As Integer)
        ' At least 2 rows and 4 columns exist whenever each patch has stations 0 and 1, because 2
        ' + 1 + 1 = 4. The product is computed in Long, so it cannot overflow Integer.
        If rowCount < 2 OrElse
           columnCount < 4 OrElse
           rowCount > MaximumGridDimension OrElse
           columnCount > MaximumGridDimension OrElse
           CLng(rowCount) * CLng(columnCount) > MaximumGridNodes Then
            Throw New IO.InvalidDataException(
                "Сетка дорожного сопряжения превышает допустимый бюджет.")
        End If
    End Sub


    Private Shared Function BuildDaylightBoundary(
            first As BridgeConeDesignPoint,
            last As BridgeConeDesignPoint,
            fractions As List(Of Double),
            terrain As BridgeConeTerrainSampler,
            tolerance As Double,
            caption As String) As List(Of BridgeConeDesignPoint)
        Dim boundary As New List(Of BridgeConeDesignPoint)(fractions.Count)
        For Each fraction In fractions
            ' The daylight edge is linear in the longitudinal fraction, independent of how the
            ' guides distribute their arc length.
            Dim xValue = first.X + (last.X - first.X) * fraction
            Dim yValue = first.Y + (last.Y - first.Y) * fraction
            Dim zValue = RequireTerrain(terrain, xValue, yValue)
            ' The exact comparisons with 0.0 and 1.0 work because both values survive the fraction
            ' merge exactly. The section end points must sit on the terrain within the tolerance.
            If fraction = 0.0 AndAlso Math.Abs(zValue - first.Z) > tolerance Then
                Throw New IO.InvalidDataException(
                    "Исходная точка не лежит на земле: " & caption & ".")
            End If
            If fraction = 1.0 AndAlso Math.Abs(zValue - last.Z) > tolerance Then
                Throw New IO.InvalidDataException(
                    "Целевая точка не лежит на земле: " & caption & ".")
            End If
            boundary.Add(New BridgeConeDesignPoint(xValue, yValue, zValue))
        Next
        Return boundary
    End Function

    Private Shared Sub PreflightTargetDaylightEndpoints(
            leftTarget As BridgeConeDesignPoint,
            rightTarget As BridgeConeDesignPoint,
            terrain As BridgeConeTerrainSampler,
            tolerance As Double)
        Dim leftOutside As Boolean
        Dim rightOutside As Boolean
        Dim leftTerrain As Double
        Dim rightTerrain As Double
        Dim leftFailure As Exception = Nothing
        Dim rightFailure As Exception = Nothing
        ' Both samples are taken before either failure is raised, so both end points are always
        ' queried. If both fail, the left failure is raised.
        Try
            ' The sampler returns True when it covers the point, which is how RequireTerrain reads
            ' it. leftOutside and rightOutside therefore hold True for covered points.
            leftOutside = terrain(leftTarget.X, leftTarget.Y, leftTerrain)
        Catch failure As Exception
            leftFailure = failure
        End Try
        Try
            rightOutside = terrain(rightTarget.X, rightTarget.Y, rightTerrain)
        Catch failure As Exception
            rightFailure = failure
        End Try
        If leftFailure IsNot Nothing Then
            Throw leftFailure
        End If
        If rightFailure IsNot Nothing Then
            Throw rightFailure
        End If
        ' Heights are checked for finiteness only at covered points. An uncovered point reports
        ' coverage failure even if its height is NaN.
        If (leftOutside AndAlso Not IsFinite(leftTerrain)) OrElse
           (rightOutside AndAlso Not IsFinite(rightTerrain)) Then
            Throw New IO.InvalidDataException(
                "ЦМР вернула недопустимую отметку.")
        End If
        If Not leftOutside OrElse Not rightOutside Then
            Throw New BridgeConeTerrainCoverageException(
                BridgeConeTerrainCoverageReason.PointOutsideSurface,
                "ЦМР не покрывает крайнюю точку целевого сечения дорожного сопряжения.")
        End If
        ' Both target end points must match the terrain height within the tolerance.
        If Math.Abs(leftTerrain - leftTarget.Z) > tolerance OrElse
           Math.Abs(rightTerrain - rightTarget.Z) > tolerance Then
            Throw New IO.InvalidDataException(
                "Крайняя точка целевого сечения не лежит на земле.")
        End If
    End Sub

    Private Shared Function BuildGroundGrid(
            designGrid As List(Of List(Of BridgeConeDesignPoint)),
            terrain As BridgeConeTerrainSampler,
            tolerance As Double) As List(Of List(Of BridgeConeDesignPoint))
        Dim result As New List(Of List(Of BridgeConeDesignPoint))(designGrid.Count)
        For Each row In designGrid
            Dim groundRow As New List(Of BridgeConeDesignPoint)(row.Count)
            For Each point In row
                ' Ground is sampled at each design node's plan position, so both grids have the
                ' same shape and identical X and Y.
                Dim zValue = RequireTerrain(terrain, point.X, point.Y)
                ' The design may lie below the ground only by the tolerance, which keeps the prism
                ' heights in ComputeQuantities non-negative beyond that tolerance.
                If zValue > point.Z + tolerance Then
                    Throw New IO.InvalidDataException(
                        "Земля расположена выше проектной поверхности сопряжения.")
                End If
                groundRow.Add(New BridgeConeDesignPoint(point.X, point.Y, zValue))
            Next
            result.Add(groundRow)
        Next
        Return result
    End Function

    Private Shared Function RequireTerrain(
            terrain As BridgeConeTerrainSampler,
            xValue As Double,
            yValue As Double) As Double
        Dim sampled As Double
        ' A False result means the sampler does not cover this plan position. It is reported as a
        ' coverage failure, separate from invalid data.
        If Not terrain(xValue, yValue, sampled) Then
            Throw New BridgeConeTerrainCoverageException(
                BridgeConeTerrainCoverageReason.PointOutsideSurface,
                "ЦМР не покрывает точку дорожного сопряжения.")
        End If
        If Not IsFinite(sampled) Then
            Throw New IO.InvalidDataException("ЦМР вернула недопустимую отметку.")
        End If
        Return sampled
    End Function

    Private Shared Function SampleGuide(
            points As List(Of BridgeConeDesignPoint),
            fraction As Double,
            fractionTolerance As Double) As BridgeConeDesignPoint
        ' The plan position comes from plan arc length, and the point snaps to a vertex when the
        ' fraction lies within the merge tolerance.
        Dim plan = SamplePolylinePlan(points, fraction, fractionTolerance)
        ' Z is linear in the fraction between the guide's end heights. This matches how
        ' BuildActiveGuide assigned vertex heights. For example, with a guide rising from 10 to
        ' 12, fraction 0.25 gives 10.5.
        Dim zValue = points(0).Z +
                     (points(points.Count - 1).Z - points(0).Z) * fraction
        Return New BridgeConeDesignPoint(plan.X, plan.Y, zValue)
    End Function

    Private Shared Function CoonsPoint(
            u As Double,
            v As Double,
            sourcePoint As BridgeConeDesignPoint,
            targetPoint As BridgeConeDesignPoint,
            leftPoint As BridgeConeDesignPoint,
            rightPoint As BridgeConeDesignPoint,
            sourceLeft As BridgeConeDesignPoint,
            sourceRight As BridgeConeDesignPoint,
            targetLeft As BridgeConeDesignPoint,
            targetRight As BridgeConeDesignPoint) As BridgeConeDesignPoint
        ' Nodes on the patch boundary return the boundary curve point itself, not a blended value.
        ' Adjacent patches therefore share bit-identical crest columns. The u checks come first,
        ' so at corners the source or target anchor wins over the side curve.
        If u = 0.0 Then
            Return sourcePoint
        End If
        If u = 1.0 Then
            Return targetPoint
        End If
        If v = 0.0 Then
            Return leftPoint
        End If
        If v = 1.0 Then
            Return rightPoint
        End If

        Dim xValue = CoonsCoordinate(
            u, v, sourcePoint.X, targetPoint.X, leftPoint.X, rightPoint.X,
            sourceLeft.X, sourceRight.X, targetLeft.X, targetRight.X)
        Dim yValue = CoonsCoordinate(
            u, v, sourcePoint.Y, targetPoint.Y, leftPoint.Y, rightPoint.Y,
            sourceLeft.Y, sourceRight.Y, targetLeft.Y, targetRight.Y)
        Dim zValue = CoonsCoordinate(
            u, v, sourcePoint.Z, targetPoint.Z, leftPoint.Z, rightPoint.Z,
            sourceLeft.Z, sourceRight.Z, targetLeft.Z, targetRight.Z)
        Return New BridgeConeDesignPoint(xValue, yValue, zValue)
    End Function

    Private Shared Function CoonsCoordinate(
            u As Double,
            v As Double,
            sourceValue As Double,
            targetValue As Double,
            leftValue As Double,
            rightValue As Double,
            sourceLeft As Double,
            sourceRight As Double,
            targetLeft As Double,
            targetRight As Double) As Double
        ' A bilinearly blended Coons patch: the two ruled interpolations added together, minus the
        ' bilinear interpolation of the four corners. For example, if every curve and corner is 5,
        ' this gives 5 + 5 - 5 = 5.
        Dim ruled = (1.0 - u) * sourceValue + u * targetValue +
                    (1.0 - v) * leftValue + v * rightValue
        Dim bilinear = (1.0 - u) * (1.0 - v) * sourceLeft +
                       (1.0 - u) * v * sourceRight +
                       u * (1.0 - v) * targetLeft +
                       u * v * targetRight
        Return ruled - bilinear
    End Function

    Private Shared Sub ValidateDesignGrid(
            grid As List(Of List(Of BridgeConeDesignPoint)),
            sourceX As Double,
            tolerance As Double)
        For Each row In grid
            For Each point In row
                RequireSafePoint(point, "сетка сопряжения")
                ' Nodes get the same tolerance against sourceX as the sections did.
                If point.X < sourceX - tolerance Then
                    Throw New IO.InvalidDataException(
                        "Сетка сопряжения выходит за исходную границу.")
                End If
            Next
        Next
        ' Each cell is split into two triangles along the same diagonal that ComputeQuantities
        ' uses, so the validated triangles are the ones measured.
        For rowIndex = 0 To grid.Count - 2
            For columnIndex = 0 To grid(rowIndex).Count - 2
                Dim p00 = grid(rowIndex)(columnIndex)
                Dim p10 = grid(rowIndex + 1)(columnIndex)
                Dim p11 = grid(rowIndex + 1)(columnIndex + 1)
                Dim p01 = grid(rowIndex)(columnIndex + 1)
                ValidateTriangle(p00, p10, p11)
                ValidateTriangle(p00, p11, p01)
                Dim area = TriangleArea3D(p00, p10, p11) +
                           TriangleArea3D(p00, p11, p01)
                ' Both triangles may individually be near-flat in plan, but the cell as a whole
                ' must have a real 3D area.
                If Not IsFinite(area) OrElse area <= GeometryTolerance Then
                    Throw New IO.InvalidDataException(
                        "Ячейка сопряжения вырождена.")
                End If
            Next
        Next
    End Sub

    Private Shared Sub ValidateTriangle(
            a As BridgeConeDesignPoint,
            b As BridgeConeDesignPoint,
            c As BridgeConeDesignPoint)
        Dim signedArea = SignedArea2(a, b, c)
        ' Twice the signed plan area may be negative only by the absolute tolerance. A clockwise
        ' triangle in this row-then-column order means the grid has folded over in plan.
        If Not IsFinite(signedArea) OrElse signedArea < -GeometryTolerance Then
            Throw New IO.InvalidDataException(
                "Сетка сопряжения вывернута.")
        End If
        If Not IsFinite(TriangleArea3D(a, b, c)) Then
            Throw New IO.InvalidDataException(
                "Площадь сетки сопряжения недопустима.")
        End If
    End Sub

    Private Shared Function BuildOuterBoundary(
            grid As List(Of List(Of BridgeConeDesignPoint))) _
            As List(Of BridgeConeDesignPoint)
        ' Walks the grid outline: the first row from left to right, down the last column, back
        ' along the last row, and up the first column to the starting node.
        Dim result As New List(Of BridgeConeDesignPoint)()
        For columnIndex = 0 To grid(0).Count - 1
            result.Add(grid(0)(columnIndex))
        Next
        For rowIndex = 1 To grid.Count - 1
            result.Add(grid(rowIndex)(grid(rowIndex).Count - 1))
        Next
        For columnIndex = grid(grid.Count - 1).Count - 2 To 0 Step -1
            result.Add(grid(grid.Count - 1)(columnIndex))
        Next
        ' The loop ends at row 0, so the ring repeats its first point. It has 2C + 2R - 3 points:
        ' a 2-row, 4-column grid gives 9 points and 8 segments.
        For rowIndex = grid.Count - 2 To 0 Step -1
            result.Add(grid(rowIndex)(0))
        Next
        Return result
    End Function

    Private Shared Sub ValidateSimpleBoundary(
            boundary As List(Of BridgeConeDesignPoint))
        ' The ring repeats its first point, so the segment count is one less than the point count.
        Dim segmentCount = boundary.Count - 1
        For firstIndex = 0 To segmentCount - 1
            For secondIndex = firstIndex + 1 To segmentCount - 1
                ' Neighbouring segments, including those separated only by zero-length plan
                ' segments, may share a vertex. So may the first and last segments, which meet at
                ' the closing point.
                Dim linked =
                    SegmentsArePlanAdjacent(
                        boundary, firstIndex, secondIndex) OrElse
                    (firstIndex = 0 AndAlso
                     secondIndex = segmentCount - 1)
                If SegmentsConflict(
                    boundary(firstIndex), boundary(firstIndex + 1),
                    boundary(secondIndex), boundary(secondIndex + 1),
                    linked) Then
                    Throw New IO.InvalidDataException(
                        "Внешняя граница дорожного сопряжения самопересекается.")
                End If
            Next
        Next
    End Sub

    Private Shared Sub ComputeQuantities(
            designGrid As List(Of List(Of BridgeConeDesignPoint)),
            groundGrid As List(Of List(Of BridgeConeDesignPoint)),
            ByRef surfaceArea As Double,
            ByRef earthworkVolume As Double)
        For rowIndex = 0 To designGrid.Count - 2
            For columnIndex = 0 To designGrid(rowIndex).Count - 2
                Dim p00 = designGrid(rowIndex)(columnIndex)
                Dim p10 = designGrid(rowIndex + 1)(columnIndex)
                Dim p11 = designGrid(rowIndex + 1)(columnIndex + 1)
                Dim p01 = designGrid(rowIndex)(columnIndex + 1)
                ' 3D surface area over the same triangulation that ValidateDesignGrid checked.
                surfaceArea += TriangleArea3D(p00, p10, p11) +
                               TriangleArea3D(p00, p11, p01)
                ' Each triangle adds a prism: plan area times the mean design-minus-ground height
                ' at its three vertices.
                earthworkVolume += TriangleVolume(
                    p00, p10, p11,
                    groundGrid(rowIndex)(columnIndex).Z,
                    groundGrid(rowIndex + 1)(columnIndex).Z,
                    groundGrid(rowIndex + 1)(columnIndex + 1).Z)
                earthworkVolume += TriangleVolume(
                    p00, p11, p01,
                    groundGrid(rowIndex)(columnIndex).Z,
                    groundGrid(rowIndex + 1)(columnIndex + 1).Z,
                    groundGrid(rowIndex)(columnIndex + 1).Z)
            Next
        Next
        ' Zero volume is rejected as well, so a design lying flush with the ground everywhere
        ' fails.
        If Not IsFinite(surfaceArea) OrElse
           Not IsFinite(earthworkVolume) OrElse
           surfaceArea <= 0.0 OrElse earthworkVolume <= 0.0 Then
            Throw New IO.InvalidDataException(
                "Площадь или объём дорожного сопряжения недопустимы.")
        End If
    End Sub

    Private Shared Function TriangleVolume(
            a As BridgeConeDesignPoint,
            b As BridgeConeDesignPoint,
            c As BridgeConeDesignPoint,
            groundA As Double,
            groundB As Double,
            groundC As Double) As Double
        ' Plan area of the triangle. After ValidateDesignGrid, twice the area is at least -1e-12,
        ' so half of it is at least -5e-13 and the clamp below sets it to zero.
        Dim area = SignedArea2(a, b, c) * 0.5
        If area < 0.0 AndAlso area >= -GeometryTolerance Then
            area = 0.0
        End If
        ' For example, a plan area of 2 with heights above ground of 1, 2 and 3 gives 2 * 6 / 3 =
        ' 4.
        Return area * ((a.Z - groundA) + (b.Z - groundB) +
                       (c.Z - groundC)) / 3.0
    End Function

    Private Shared Function SamplePolyline3D(
            points As List(Of BridgeConeDesignPoint),
            fraction As Double,
            fractionTolerance As Double) As BridgeConeDesignPoint
        Return SamplePolyline(points, fraction, False, fractionTolerance)
    End Function

    Private Shared Function SamplePolylinePlan(
            points As List(Of BridgeConeDesignPoint),
            fraction As Double,
            fractionTolerance As Double) As BridgeConeDesignPoint
        Return SamplePolyline(points, fraction, True, fractionTolerance)
    End Function

    ''' <summary>
    ''' Fractions at or beyond the ends return the end points without any arithmetic, which keeps
    ''' boundary samples exact.
    ''' </summary>
    Private Shared Function SamplePolyline(
            points As List(Of BridgeConeDesignPoint),
            fraction As Double,
            planOnly As Boolean,
            fractionTolerance As Double) As BridgeConeDesignPoint
        If fraction <= 0.0 Then
            Return points(0)
        End If
        If fraction >= 1.0 Then
            Return points(points.Count - 1)
        End If
        ' Plan mode rejects zero-length plan segments, and 3D mode rejects zero-length 3D
        ' segments. The cumulative lengths are recomputed on every call.
        Dim cumulative = If(planOnly,
                            PlanCumulative(points, "ломаная"),
                            ThreeDimensionalCumulative(points))
        Dim total = cumulative(cumulative.Count - 1)
        Dim target = fraction * total
        For pointIndex = 1 To points.Count - 1
            Dim vertexFraction = cumulative(pointIndex) / total
            ' The vertex snap is tested before the segment check. A fraction just below a vertex's
            ' fraction, within the tolerance, therefore returns that vertex instead of an
            ' interpolated point.
            If Math.Abs(fraction - vertexFraction) <= fractionTolerance Then
                Return points(pointIndex)
            End If
            If target < cumulative(pointIndex) Then
                Dim toCurrent = (target - cumulative(pointIndex - 1)) /
                                (cumulative(pointIndex) - cumulative(pointIndex - 1))
                Return InterpolatePoint(
                    points(pointIndex - 1), points(pointIndex), toCurrent)
            End If
        Next
        ' Reached only when rounding leaves the target at or past the final cumulative length.
        Return points(points.Count - 1)
    End Function

    Private Shared Function PlanVertexFractions(
            points As List(Of BridgeConeDesignPoint)) As List(Of Double)
        ' Zero plan segments throw inside PlanCumulative. Dividing by the total gives exactly 0
        ' for the first vertex and exactly 1 for the last.
        Dim cumulative = PlanCumulative(points, "направляющая")
        Dim total = cumulative(cumulative.Count - 1)
        Dim result As New List(Of Double)(cumulative.Count)
        For pointIndex = 0 To cumulative.Count - 1
            result.Add(cumulative(pointIndex) / total)
        Next
        Return result
    End Function

    Private Shared Function ThreeDimensionalVertexFractions(
            points As List(Of BridgeConeDesignPoint)) As List(Of Double)
        Dim cumulative = ThreeDimensionalCumulative(points)
        Dim total = cumulative(cumulative.Count - 1)
        If total <= 0.0 Then
            Throw New IO.InvalidDataException(
                "Длина поперечного фрагмента равна нулю.")
        End If
        Dim result As New List(Of Double)(cumulative.Count)
        For pointIndex = 0 To cumulative.Count - 1
            result.Add(cumulative(pointIndex) / total)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Возвращает наименьшее расстояние между двумя различными станциями
    ''' одного координатного профиля.
    ''' </summary>
    ''' <param name="profiles">Координатные профили поверхности.</param>
    ''' <returns>Наименьшее положительное расстояние.</returns>
    Private Shared Function MinimumOwnFractionSeparation(
            ParamArray profiles() As List(Of Double)) As Double
        ' The smallest gap between consecutive stations of one profile. Gaps between different
        ' profiles are ignored, because those stations are meant to merge when close.
        Dim minimumValue = Double.PositiveInfinity
        For Each profile In profiles
            For stationIndex = 1 To profile.Count - 1
                Dim difference = profile(stationIndex) -
                                 profile(stationIndex - 1)
                ' Each profile must be strictly increasing. A zero or negative gap means rounding
                ' has made two distinct stations equal.
                If Not IsFinite(difference) OrElse difference <= 0.0 Then
                    Throw New IO.InvalidDataException(
                        "Различные станции профиля неразличимы численно.")
                End If
                If difference < minimumValue Then
                    minimumValue = difference
                End If
            Next
        Next

        If Not IsFinite(minimumValue) OrElse minimumValue <= 0.0 Then
            Throw New IO.InvalidDataException(
                "Расстояние между станциями недопустимо.")
        End If
        Return minimumValue
    End Function

    ''' <summary>
    ''' Формирует долю, ниже которой две доли являются одной и той же
    ''' станцией при суммарной точности координат.
    ''' </summary>
    ''' <param name="accumulatedPointCount">
    ''' Число координатных точек, по которым могло накопиться округление.
    ''' </param>
    ''' <param name="minimumOwnSeparation">
    ''' Наименьшее расстояние между станциями одного входного профиля.
    ''' </param>
    ''' <returns>Положительный допуск объединения долей.</returns>
    Private Shared Function FractionMergeTolerance(
            accumulatedPointCount As Integer,
            minimumOwnSeparation As Double) As Double
        ' Rounding estimate that grows with the number of points summed. For 10 points it is 20 *
        ' 2^-52, about 4.44e-15.
        Dim forwardError =
            2.0 * Math.Max(1, accumulatedPointCount) * MachineEpsilon
        ' The gap from 1.0 to the next double, which is 2^-52.
        Dim oneUlp = BitConverter.Int64BitsToDouble(
            BitConverter.DoubleToInt64Bits(1.0) + 1L) - 1.0
        ' Sixteen units in the last place at 1.0, about 3.55e-15. This floor applies when only a
        ' few points were summed: with 4 points, 8 * 2^-52 is about 1.78e-15 and this larger value
        ' is used instead.
        Dim geometricScaleTolerance = oneUlp * 16.0
        ' The cap at a quarter of the smallest gap keeps stations of one profile from ever
        ' merging, however large the rounding estimate grows.
        Return Math.Min(minimumOwnSeparation * 0.25,
                        Math.Max(forwardError,
                                 geometricScaleTolerance))
    End Function

    Private Shared Function MergeEquivalentFractions(
            fractions As IEnumerable(Of Double),
            fractionTolerance As Double) As List(Of Double)
        Dim result As New List(Of Double)()
        Dim lastValue As Double
        ' Keeps a value only if it lies more than the tolerance from the last kept value, so the
        ' smallest value of a close cluster survives. A long chain of close values can still keep
        ' several members once the drift exceeds the tolerance.
        For Each value In fractions.OrderBy(Function(item) item)
            If result.Count = 0 OrElse
               Math.Abs(lastValue - value) > fractionTolerance Then
                lastValue = value
                result.Add(value)
            End If
        Next
        Return result
    End Function

    Private Shared Function PlanCumulative(
            points As List(Of BridgeConeDesignPoint),
            caption As String) As List(Of Double)
        Dim result As New List(Of Double)(points.Count) From {0.0}
        Dim total As Double
        Dim compensation As Double
        For pointIndex = 1 To points.Count - 1
            Dim distance = PlanDistance(points(pointIndex - 1), points(pointIndex))
            ' Zero or non-finite plan segments are rejected, so normalized fractions are strictly
            ' increasing and dividing by the total is defined.
            If Not IsFinite(distance) OrElse distance <= 0.0 Then
                Throw New IO.InvalidDataException(
                    "Нулевой плановый сегмент: " & caption & ".")
            End If
            ' Compensated summation keeps long cumulative lengths from drifting, which would shift
            ' station fractions.
            AddCompensated(distance, total, compensation)
            result.Add(total)
        Next
        Return result
    End Function

    Private Shared Function PlanCumulativeAllowVertical(
            points As List(Of BridgeConeDesignPoint)) As List(Of Double)
        Dim result As New List(Of Double)(points.Count) From {0.0}
        Dim total As Double
        Dim compensation As Double
        For pointIndex = 1 To points.Count - 1
            Dim distance = PlanDistance(points(pointIndex - 1), points(pointIndex))
            ' Zero plan length is allowed here, so vertical steps between crests pass. Only
            ' non-finite values are rejected.
            If Not IsFinite(distance) Then
                Throw New IO.InvalidDataException(
                    "Плановая длина недопустима.")
            End If
            AddCompensated(distance, total, compensation)
            result.Add(total)
        Next
        Return result
    End Function

    Private Shared Function ThreeDimensionalCumulative(
            points As List(Of BridgeConeDesignPoint)) As List(Of Double)
        Dim result As New List(Of Double)(points.Count) From {0.0}
        Dim total As Double
        Dim compensation As Double
        For pointIndex = 1 To points.Count - 1
            Dim distance = Distance3D(points(pointIndex - 1), points(pointIndex))
            ' A zero 3D segment would give two stations the same fraction, which is rejected.
            If Not IsFinite(distance) OrElse distance <= 0.0 Then
                Throw New IO.InvalidDataException(
                    "Нулевой трёхмерный сегмент поперечного сечения.")
            End If
            AddCompensated(distance, total, compensation)
            result.Add(total)
        Next
        Return result
    End Function


    ''' <summary>
    ''' Kahan summation: compensation holds the low-order part lost in the previous addition and is
    ''' subtracted from the next value before it is added.
    ''' </summary>
    Private Shared Sub AddCompensated(
            value As Double,
            ByRef total As Double,
            ByRef compensation As Double)
        Dim corrected = value - compensation
        Dim newTotal = total + corrected
        compensation = (newTotal - total) - corrected
        total = newTotal
    End Sub

    Private Shared Function PlanLength(
            points As List(Of BridgeConeDesignPoint)) As Double
        ' The cumulative list has one entry per point, so its last index equals points.Count - 1.
        Return PlanCumulative(points, "направляющая")(points.Count - 1)
    End Function

    Private Shared Function SlicePoints(
            points As List(Of BridgeConeDesignPoint),
            firstIndex As Integer,
            lastIndex As Integer) As List(Of BridgeConeDesignPoint)
        ' Both ends are inclusive. SlicePoints(list, 0, 2) returns 3 points, which is how
        ' neighbouring patches share a crest.
        Dim result As New List(Of BridgeConeDesignPoint)(
            lastIndex - firstIndex + 1)
        For pointIndex = firstIndex To lastIndex
            result.Add(points(pointIndex))
        Next
        Return result
    End Function

    Private Shared Function CopyPoints(
            points As IEnumerable(Of BridgeConeDesignPoint)) _
            As List(Of BridgeConeDesignPoint)
        Return points.Select(
            Function(point) New BridgeConeDesignPoint(point.X, point.Y, point.Z)).ToList()
    End Function

    Private Shared Function InterpolatePoint(
            first As BridgeConeDesignPoint,
            last As BridgeConeDesignPoint,
            fraction As Double) As BridgeConeDesignPoint
        ' Interpolates all three coordinates. Callers that need only plan positions discard or
        ' replace Z.
        Return New BridgeConeDesignPoint(
            first.X + (last.X - first.X) * fraction,
            first.Y + (last.Y - first.Y) * fraction,
            first.Z + (last.Z - first.Z) * fraction)
    End Function

    Private Shared Function PlanDistance(
            first As BridgeConeDesignPoint,
            last As BridgeConeDesignPoint) As Double
        Dim deltaX = last.X - first.X
        Dim deltaY = last.Y - first.Y
        ' Coordinates are capped at 1e12, so each difference is at most 2e12 and the sum of
        ' squares stays near 8e24, far below overflow.
        Return Math.Sqrt(deltaX * deltaX + deltaY * deltaY)
    End Function

    Private Shared Function Distance3D(
            first As BridgeConeDesignPoint,
            last As BridgeConeDesignPoint) As Double
        Dim deltaX = last.X - first.X
        Dim deltaY = last.Y - first.Y
        Dim deltaZ = last.Z - first.Z
        Return Math.Sqrt(deltaX * deltaX + deltaY * deltaY + deltaZ * deltaZ)
    End Function

    Private Shared Function TriangleArea3D(
            a As BridgeConeDesignPoint,
            b As BridgeConeDesignPoint,
            c As BridgeConeDesignPoint) As Double
        ' Half the length of the cross product of two edge vectors gives the area in 3D, including
        ' sloped faces.
        Dim abx = b.X - a.X
        Dim aby = b.Y - a.Y
        Dim abz = b.Z - a.Z
        Dim acx = c.X - a.X
        Dim acy = c.Y - a.Y
        Dim acz = c.Z - a.Z
        Dim crossX = aby * acz - abz * acy
        Dim crossY = abz * acx - abx * acz
        Dim crossZ = abx * acy - aby * acx
        Return Math.Sqrt(crossX * crossX + crossY * crossY + crossZ * crossZ) * 0.5
    End Function

    Private Shared Function SignedArea2(
            a As BridgeConeDesignPoint,
            b As BridgeConeDesignPoint,
            c As BridgeConeDesignPoint) As Double
        ' Twice the signed plan area. It is positive when a, b and c turn counterclockwise with X
        ' to the right and Y up, and zero when they are collinear.
        Return (b.X - a.X) * (c.Y - a.Y) -
               (b.Y - a.Y) * (c.X - a.X)
    End Function

    Private Shared Sub ValidateSimplePolyline(
            points As List(Of BridgeConeDesignPoint),
            caption As String)
        ' Every pair of segments is tested, which is quadratic in the point count. The inner loop
        ' starts at the next segment, so neighbours are tested too, with shared vertices allowed.
        For firstIndex = 0 To points.Count - 2
            For secondIndex = firstIndex + 1 To points.Count - 2
                Dim linked = SegmentsArePlanAdjacent(points, firstIndex, secondIndex)
                If SegmentsConflict(
                    points(firstIndex), points(firstIndex + 1),
                    points(secondIndex), points(secondIndex + 1),
                    linked) Then
                    Throw New IO.InvalidDataException(
                        "Ломаная самопересекается: " & caption & ".")
                End If
            Next
        Next
    End Sub

    Private Shared Function SegmentsArePlanAdjacent(
            points As List(Of BridgeConeDesignPoint),
            firstIndex As Integer,
            secondIndex As Integer) As Boolean
        ' Consecutive segments are always adjacent.
        If secondIndex = firstIndex + 1 Then
            Return True
        End If
        ' Non-consecutive segments also count as adjacent when every point between them equals the
        ' shared vertex in plan. For example, in A, B, B', C with B' above B, segments A-B and
        ' B'-C are adjacent.
        Dim sharedPoint = points(firstIndex + 1)
        For pointIndex = firstIndex + 2 To secondIndex
            If Not SamePlanPoint(sharedPoint, points(pointIndex)) Then
                Return False
            End If
        Next
        Return True
    End Function

    Private Shared Function SegmentsConflict(
            a As BridgeConeDesignPoint,
            b As BridgeConeDesignPoint,
            c As BridgeConeDesignPoint,
            d As BridgeConeDesignPoint,
            allowSharedEndpoint As Boolean) As Boolean
        ' Orientation of each segment's end points relative to the other segment. Zero means
        ' collinear within the scale-aware threshold.
        Dim first = OrientationSign(a, b, c)
        Dim second = OrientationSign(a, b, d)
        Dim third = OrientationSign(c, d, a)
        Dim fourth = OrientationSign(c, d, b)
        Dim geometricallyIntersecting As Boolean
        ' Any collinear end point lying on the other segment counts as contact, so touching counts
        ' as intersecting.
        If (first = 0 AndAlso PointOnSegment(c, a, b)) OrElse
           (second = 0 AndAlso PointOnSegment(d, a, b)) OrElse
           (third = 0 AndAlso PointOnSegment(a, c, d)) OrElse
           (fourth = 0 AndAlso PointOnSegment(b, c, d)) Then
            geometricallyIntersecting = True
        Else
            ' Otherwise the segments cross only when each straddles the other strictly.
            geometricallyIntersecting = first * second < 0 AndAlso
                                        third * fourth < 0
        End If
        If Not geometricallyIntersecting Then
            Return False
        End If
        If Not allowSharedEndpoint Then
            Return True
        End If
        ' If contact is allowed, the segments must share an end point in plan. Contact anywhere
        ' else is a conflict.
        Dim sharedEndpoint =
            SamePlanPoint(a, c) OrElse
            SamePlanPoint(a, d) OrElse
            SamePlanPoint(b, c) OrElse
            SamePlanPoint(b, d)
        If Not sharedEndpoint Then
            Return True
        End If
        ' A shared end point is allowed unless the segments are collinear and overlap beyond the
        ' tolerance. For example, (0,0)-(2,0) followed by (2,0)-(1,0) overlaps by 1 and conflicts,
        ' while (2,0)-(3,0) overlaps by 0 and passes.
        Return first = 0 AndAlso
               second = 0 AndAlso
               third = 0 AndAlso
               fourth = 0 AndAlso
               CollinearOverlapLength(a, b, c, d) >
               SegmentLinearTolerance(a, b, c, d)
    End Function

    Private Shared Function OrientationSign(
            a As BridgeConeDesignPoint,
            b As BridgeConeDesignPoint,
            c As BridgeConeDesignPoint) As Integer
        Dim areaValue = SignedArea2(a, b, c)
        Dim vectorLength1 = Math.Max(Math.Abs(b.X - a.X),
                                     Math.Abs(b.Y - a.Y))
        Dim vectorLength2 = Math.Max(Math.Abs(c.X - a.X),
                                     Math.Abs(c.Y - a.Y))
        ' The threshold scales with both vectors' max-norm lengths. Two vectors of length 1000
        ' give a collinearity band of ±1e-6.
        Dim threshold = vectorLength1 * vectorLength2 * GeometryTolerance
        If areaValue > threshold Then
            Return 1
        End If
        If areaValue < -threshold Then
            Return -1
        End If
        Return 0
    End Function

    Private Shared Function PointOnSegment(
            point As BridgeConeDesignPoint,
            first As BridgeConeDesignPoint,
            last As BridgeConeDesignPoint) As Boolean
        ' Passing the point twice gives no length of its own, so the tolerance comes from the
        ' segment's length and the coordinate scale.
        Dim tolerance = SegmentLinearTolerance(point, point, first, last)
        ' This only tests the bounding box. SegmentsConflict calls it only after a zero
        ' orientation has shown the point to be collinear.
        Return point.X >= Math.Min(first.X, last.X) - tolerance AndAlso
               point.X <= Math.Max(first.X, last.X) + tolerance AndAlso
               point.Y >= Math.Min(first.Y, last.Y) - tolerance AndAlso
               point.Y <= Math.Max(first.Y, last.Y) + tolerance
    End Function

    ''' <summary>
    ''' Вычисляет длину перекрытия коллинеарных плановых отрезков.
    ''' </summary>
    ''' <param name="firstStart">Начало первого отрезка.</param>
    ''' <param name="firstEnd">Конец первого отрезка.</param>
    ''' <param name="secondStart">Начало второго отрезка.</param>
    ''' <param name="secondEnd">Конец второго отрезка.</param>
    ''' <returns>Положительная длина перекрытия, ноль или дефектное значение.</returns>
    Private Shared Function CollinearOverlapLength(
            firstStart As BridgeConeDesignPoint,
            firstEnd As BridgeConeDesignPoint,
            secondStart As BridgeConeDesignPoint,
            secondEnd As BridgeConeDesignPoint) As Double
        Dim spanX = Math.Max(Math.Abs(firstEnd.X - firstStart.X),
                             Math.Abs(secondEnd.X - secondStart.X))
        Dim spanY = Math.Max(Math.Abs(firstEnd.Y - firstStart.Y),
                             Math.Abs(secondEnd.Y - secondStart.Y))
        ' The overlap is measured along the axis where the segments spread most, which avoids a
        ' near-zero span on a steep or flat segment.
        If spanX >= spanY Then
            Return Math.Max(
                0.0,
                Math.Min(Math.Max(firstStart.X, firstEnd.X),
                         Math.Max(secondStart.X, secondEnd.X)) -
                Math.Max(Math.Min(firstStart.X, firstEnd.X),
                         Math.Min(secondStart.X, secondEnd.X)))
        End If
        Return Math.Max(
            0.0,
            Math.Min(Math.Max(firstStart.Y, firstEnd.Y),
                     Math.Max(secondStart.Y, secondEnd.Y)) -
            Math.Max(Math.Min(firstStart.Y, firstEnd.Y),
                     Math.Min(secondStart.Y, secondEnd.Y)))
    End Function

    ''' <summary>
    ''' Формирует линейный допуск для четырёх точек одного сравнения.
    ''' </summary>
    ''' <param name="a">Начало первого отрезка.</param>
    ''' <param name="b">Конец первого отрезка.</param>
    ''' <param name="c">Начало второго отрезка.</param>
    ''' <param name="d">Конец второго отрезка.</param>
    ''' <returns>Положительный геометрический допуск.</returns>
    Private Shared Function SegmentLinearTolerance(
            a As BridgeConeDesignPoint,
            b As BridgeConeDesignPoint,
            c As BridgeConeDesignPoint,
            d As BridgeConeDesignPoint) As Double
        ' Relative part: 1e-12 times the largest coordinate change of either segment.
        Dim vectorDelta = Math.Max(
            Math.Max(Math.Abs(b.X - a.X), Math.Abs(b.Y - a.Y)),
            Math.Max(Math.Abs(d.X - c.X), Math.Abs(d.Y - c.Y)))
        ' Absolute part, taken from the largest coordinate magnitude involved. It absorbs rounding
        ' that a pure relative term would miss far from the origin.
        Dim coordinateScale = Math.Max(
            Math.Max(Math.Max(Math.Abs(a.X), Math.Abs(a.Y)),
                     Math.Max(Math.Abs(b.X), Math.Abs(b.Y))),
            Math.Max(Math.Max(Math.Abs(c.X), Math.Abs(c.Y)),
                     Math.Max(Math.Abs(d.X), Math.Abs(d.Y))))
        Dim oneUlpInDifference As Double
        ' With every coordinate zero there is no spacing to measure, so the smallest positive
        ' double is used instead.
        If coordinateScale = 0.0 Then
            oneUlpInDifference = Double.Epsilon
        Else
            ' The spacing between adjacent doubles at this magnitude. Near 1e6 it is 2^-33, about
            ' 1.16e-10, so 16 of them is about 1.86e-9. A segment delta of 100 adds 1e-10, giving
            ' about 1.96e-9.
            oneUlpInDifference =
                BitConverter.Int64BitsToDouble(
                    BitConverter.DoubleToInt64Bits(coordinateScale) + 1L) -
                coordinateScale
        End If
        Return vectorDelta * GeometryTolerance +
               oneUlpInDifference * 16.0
    End Function

    Private Shared Function SamePlanPoint(
            first As BridgeConeDesignPoint,
            second As BridgeConeDesignPoint) As Boolean
        ' Passing each point twice gives no vector length, so the tolerance is 16 units in the
        ' last place of the larger coordinate. X and Y are compared separately, not by distance.
        Dim tolerance = SegmentLinearTolerance(first, first, second, second)
        Return Math.Abs(first.X - second.X) <= tolerance AndAlso
               Math.Abs(first.Y - second.Y) <= tolerance
    End Function

    Private Shared Function SamePoint(
            first As BridgeConeDesignPoint,
            second As BridgeConeDesignPoint) As Boolean
        Return first.X = second.X AndAlso first.Y = second.Y AndAlso first.Z = second.Z
    End Function

    Private Shared Sub RequireSafePoint(
            point As BridgeConeDesignPoint,
            caption As String)
        ' NaN and infinities fail IsFinite, and magnitudes above 1e12 are refused, which keeps the
        ' later squared-distance and area arithmetic in range.
        If Not IsFinite(point.X) OrElse
           Not IsFinite(point.Y) OrElse
           Not IsFinite(point.Z) OrElse
           Math.Abs(point.X) > MaximumSafeCoordinate OrElse
           Math.Abs(point.Y) > MaximumSafeCoordinate OrElse
           Math.Abs(point.Z) > MaximumSafeCoordinate Then
            Throw New IO.InvalidDataException(
                "Точка имеет недопустимые координаты: " & caption & ".")
        End If
    End Sub

    Private Shared Sub RequireFinitePositive(
            value As Double,
            caption As String)
        ' Used for step and tolerance, which must be positive and share the coordinate magnitude
        ' cap.
        If Not IsFinite(value) OrElse
           value <= 0.0 OrElse
           value > MaximumSafeCoordinate Then
            Throw New IO.InvalidDataException(
                caption & " должен быть конечным положительным числом.")
        End If
    End Sub


    Private Shared Function CoordinateKey(value As Double) As String
        ' Negative zero compares equal to 0.0, so this assignment stores positive zero. Both zeros
        ' then give the same bit key, and a point at -0.0 matches one at 0.0.
        If value = 0.0 Then
            value = 0.0
        End If
        ' The raw 64-bit pattern is written as an invariant decimal, so the keys match only on
        ' bit-identical coordinates.
        Return BitConverter.DoubleToInt64Bits(value).ToString(
            Globalization.CultureInfo.InvariantCulture)
    End Function

    Private Shared Function IsFinite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

    ''' <summary>
    ''' One grid column: which patch it belongs to and its transverse fraction within that patch.
    ''' Its values are set only by the constructor.
    ''' </summary>
    Private NotInheritable Class ColumnDefinition
        Private _PatchIndex As Integer
        Private _Fraction As Double

        Friend Sub New(patchIndexValue As Integer, fractionValue As Double)
            _PatchIndex = patchIndexValue
            _Fraction = fractionValue
        End Sub

        Friend ReadOnly Property PatchIndex As Integer
            Get
                Return _PatchIndex
            End Get
        End Property

        Friend ReadOnly Property Fraction As Double
            Get
                Return _Fraction
            End Get
        End Property
    End Class

End Class
