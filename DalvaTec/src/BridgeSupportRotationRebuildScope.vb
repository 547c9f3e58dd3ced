' Keeps a per-thread record of one support being turned while the bridge beams are rebuilt, and
' uses it to set, check and persist the clearances between beam ends at that support. Capture
' reads where the outermost beam rows meet the support along the alignment now and where their
' trajectories cross the new axis. Begin makes that state active until the returned scope is
' disposed, and the Try/Apply methods then rewrite the pillar's Clearence, RightClearence and
' MinClearence from it. Interior supports are measured between the facing ends of the two adjacent
' spans. End supports are measured against the near face of the rebuilt cabinet wall. The
' validation methods compare measured gaps with the minimum or with a snapshot taken before the
' turn, and throw on any mismatch beyond 0.002.
Imports Topomatic.Alg
Imports Newtonsoft.Json
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities
Imports Topomatic.Dwg.Smt

''' <summary>
''' Сохраняет новую ось пролёта во время перестроения балок выбранной опоры.
''' </summary>
Friend NotInheritable Class BridgeSupportRotationRebuildScope
    Implements IDisposable

    ''' <summary>
    ''' Thread-static, so each thread sees only a state it began itself. Nothing means no rotation
    ''' rebuild is in progress, and several methods below then return early, report False or fall
    ''' back to persisted pillar data.
    ''' </summary>
    <ThreadStatic> Private Shared ActiveState As BridgeSupportRotationState

    ''' <summary>
    ''' State that was active when this scope was created. Dispose puts it back, so scopes can nest
    ''' but must be disposed in the reverse order of Begin.
    ''' </summary>
    Private ReadOnly _previous As BridgeSupportRotationState
    ''' <summary>
    ''' Makes Dispose idempotent: a second call must not restore _previous again after a later scope
    ''' may have changed ActiveState.
    ''' </summary>
    Private _disposed As Boolean

    ''' <summary>
    ''' True between Begin and the disposal of its scope, on the current thread only.
    ''' </summary>
    Friend Shared ReadOnly Property IsActive As Boolean
        Get
            Return ActiveState IsNot Nothing
        End Get
    End Property

    ''' <summary>
    ''' Private, so Begin is the only way in. The constructor pushes state as the active one and
    ''' remembers what it replaced.
    ''' </summary>
    Private Sub New(ByVal state As BridgeSupportRotationState)
        _previous = ActiveState
        ActiveState = state
    End Sub

    ''' <summary>
    ''' Builds the state without activating it. It records the current stations of the lowest and
    ''' highest beam rows at the support, where the same rows' trajectories cross targetAxis, the
    ''' pillar's present gaps, and the direction in which stations grow across the support.
    ''' </summary>
    Friend Shared Function Capture(ByVal beams As Dictionary(Of Integer, Dictionary(Of Integer, StructureElement)),
                                   ByVal trajectories As Dictionary(Of Integer, StructureElement),
                                   ByVal supportNumber As Integer, ByVal pillar As Pillar,
                                   ByVal alignment As Alignment,
                                   ByVal targetAxis As DwgLine) As BridgeSupportRotationState
        ' Support numbers start at 1, so 0 or a negative number is rejected together with a
        ' missing pillar or alignment.
        If pillar Is Nothing OrElse alignment Is Nothing OrElse supportNumber <= 0 Then
            Throw New ArgumentException("Не заданы параметры выбранной опоры.")
        End If

        Dim leftStation = 0.0
        Dim rightStation = 0.0
        Dim traversalSign = 0
        ' Also yields the sign of station growth that TryApply later requires to be unchanged.
        If Not TryGetSideStations(beams, supportNumber, alignment, leftStation, rightStation, traversalSign) Then
            Throw New InvalidOperationException("Не удалось определить положение крайних рядов балок на выбранной опоре.")
        End If

        Dim targetLeftStation = 0.0
        Dim targetRightStation = 0.0
        ' Each target station is where the new axis crosses an outer row's trajectory, taking the
        ' crossing nearest to that row's current station.
        If Not TryGetTargetSideStations(beams, trajectories, supportNumber, alignment, targetAxis, leftStation,
                                        rightStation, targetLeftStation, targetRightStation) Then
            Throw New InvalidOperationException("Новая ось опоры не пересекает траектории крайних рядов балок.")
        End If

        ' A RightClearence of zero or less means the pillar stores one gap for both sides, so the
        ' left Clearence is reused. For example, Clearence 0.05 with RightClearence 0 gives
        ' rightGap 0.05.
        Dim rightGap = If(pillar.RightClearence > 0.0, pillar.RightClearence, pillar.Clearence)
        ' Same fallback for the minimum: MinClearence 0 with gaps 0.05 and 0.07 gives a minimum of
        ' 0.05, the smaller side.
        Dim minimumGap = If(pillar.MinClearence > 0.0, pillar.MinClearence, Math.Min(pillar.Clearence, rightGap))

        Return New BridgeSupportRotationState With {
            .SupportNumber = supportNumber,
            .Alignment = alignment,
            .MinimumGap = minimumGap,
            .CurrentLeftGap = pillar.Clearence,
            .CurrentRightGap = rightGap,
            .InitialLeftStation = leftStation,
            .InitialRightStation = rightStation,
            .TargetLeftStation = targetLeftStation,
            .TargetRightStation = targetRightStation,
            .TraversalSign = traversalSign
        }
    End Function

    ''' <summary>
    ''' Activates state for the current thread until the returned object is disposed. A Using block
    ''' guarantees the previous state comes back even when the rebuild throws.
    ''' </summary>
    Friend Shared Function Begin(ByVal state As BridgeSupportRotationState) As IDisposable
        Return New BridgeSupportRotationRebuildScope(state)
    End Function

    ''' <summary>
    ''' Acts only when a scope is active for this very support; for any other support it returns
    ''' False and leaves the pillar unchanged. Stations of the current beams are re-read so their
    ''' traversal sign can be compared with the captured one.
    ''' </summary>
    Friend Shared Function TryApply(ByVal supportNumber As Integer,
                                    ByVal beams As Dictionary(Of Integer,
                                                                Dictionary(Of Integer, StructureElement)),
                                    ByVal pillar As Pillar) As Boolean
        If ActiveState Is Nothing OrElse supportNumber <> ActiveState.SupportNumber Then Return False
        If pillar Is Nothing Then Throw New ArgumentNullException(NameOf(pillar))

        Dim currentLeft = 0.0
        Dim currentRight = 0.0
        Dim currentSign = 0
        If Not TryGetSideStations(beams, supportNumber, ActiveState.Alignment, currentLeft, currentRight, currentSign) Then
            Throw New InvalidOperationException("Не удалось пересчитать крайние ряды балок выбранной опоры.")
        End If
        ' The captured station shifts are passed to the gap calculation together with
        ' TraversalSign, so a different sign now would not match them.
        If currentSign <> ActiveState.TraversalSign Then
            Throw New InvalidOperationException("Направление раскладки балок изменилось при повороте опоры.")
        End If

        ' The shifts are target minus initial station per side; for example, a left row moving
        ' from 100.00 to 100.30 passes 0.30. The helper turns them, with the captured gaps and
        ' minimum, into new left and right gaps and a common station shift.
        Dim resolvedGaps = BridgeRotationGeometry.ResolveRotatedSupportGaps(
            ActiveState.MinimumGap,
            ActiveState.CurrentLeftGap,
            ActiveState.CurrentRightGap,
            ActiveState.TargetLeftStation - ActiveState.InitialLeftStation,
            ActiveState.TargetRightStation - ActiveState.InitialRightStation,
            ActiveState.TraversalSign)

        pillar.Clearence = resolvedGaps.LeftGap
        pillar.RightClearence = resolvedGaps.RightGap
        pillar.MinClearence = ActiveState.MinimumGap
        ' Stored on the shared state object, so later readers of ActiveState on this thread see
        ' the shift from the latest apply.
        ActiveState.LastCommonStationShift = resolvedGaps.CommonStationShift

        Return True
    End Function

    ''' <summary>
    ''' Named entry point that only forwards to ApplyTargetGaps.
    ''' </summary>
    Friend Shared Sub ApplyInitialTargetGaps(
            ByVal beams As Dictionary(Of Integer,
                                         Dictionary(Of Integer, StructureElement)),
            ByVal pillars As Dictionary(Of Integer, List(Of StructureElement)))
        ApplyTargetGaps(beams, pillars)
    End Sub

    ''' <summary>
    ''' Collects the row numbers of beams in the two spans on either side of the support
    ''' (supportNumber - 1 and supportNumber), then intersects targetAxis with the trajectories of
    ''' the lowest and highest row. Both sides must succeed, and a missing or zero-length axis fails
    ''' at once.
    ''' </summary>
    Friend Shared Function TryGetTargetSideStations(ByVal beams As Dictionary(Of Integer, Dictionary(Of Integer, StructureElement)),
                                                    ByVal trajectories As Dictionary(Of Integer, StructureElement),
                                                    ByVal supportNumber As Integer, ByVal alignment As Alignment,
                                                    ByVal targetAxis As DwgLine,
                                                    ByVal initialLeftStation As Double,
                                                    ByVal initialRightStation As Double,
                                                    ByRef targetLeftStation As Double,
                                                    ByRef targetRightStation As Double) As Boolean
        If trajectories Is Nothing OrElse targetAxis Is Nothing OrElse targetAxis.Length <= 0.0 Then Return False

        ' SortedSet gives the extreme rows through Min and Max. A row present on only one side of
        ' the support still counts.
        Dim rows As New SortedSet(Of Integer)
        For Each element In BridgeFixedBeamLengthPreservationScopeBeamEnumerator(beams)
            Dim beam = element.getBeamI()
            If beam Is Nothing Then Continue For
            If beam.numberProlet = supportNumber - 1 OrElse beam.numberProlet = supportNumber Then
                rows.Add(beam.numberRow)
            End If
        Next
        If rows.Count = 0 Then Return False

        Return TryGetTrajectoryIntersectionStation(trajectories, rows.Min, alignment, targetAxis,
                                                   initialLeftStation, targetLeftStation) AndAlso
               TryGetTrajectoryIntersectionStation(trajectories, rows.Max, alignment, targetAxis,
                                                   initialRightStation, targetRightStation)
    End Function

    ''' <summary>
    ''' Intersects a lengthened copy of targetAxis with the row's trajectory polyline and returns
    ''' the alignment station of the crossing closest to referenceStation. For example, reference
    ''' 120.0 with crossings at stations 119.6 and 135.0 yields 119.6.
    ''' </summary>
    Private Shared Function TryGetTrajectoryIntersectionStation(ByVal trajectories As Dictionary(Of Integer, StructureElement),
                                                                ByVal rowNumber As Integer,
                                                                ByVal alignment As Alignment,
                                                                ByVal targetAxis As DwgLine,
                                                                ByVal referenceStation As Double,
                                                                ByRef resultStation As Double) As Boolean
        If Not trajectories.ContainsKey(rowNumber) OrElse trajectories(rowNumber) Is Nothing Then Return False

        ' Only polyline trajectories are usable; any other entity type fails this row.
        Dim polyline = TryCast(trajectories(rowNumber).DWGEntity, DwgPolyline)
        If polyline Is Nothing Then Return False

        Dim path = New Polyline3D()
        polyline.GetPolyline(path)
        ' A fresh line is built, so extending it below does not move the caller's axis entity.
        Dim extendedAxis = New DwgLine() With {
            .StartPoint = targetAxis.StartPoint,
            .EndPoint = targetAxis.EndPoint
        }
        ' Lengthened by 1000 at each end so the support axis can reach a trajectory that lies
        ' beyond its drawn length.
        If Not BridgeGeometry.extendLine(extendedAxis, 1000.0, 1000.0, 3) Then Return False

        Dim intersections = path.GetIntersections(extendedAxis.StartPoint.Pos, extendedAxis.EndPoint.Pos)
        If intersections Is Nothing Then Return False

        ' Crossings that cannot be projected onto the alignment are skipped. If none projects,
        ' resultStation is not set and False is returned.
        Dim hasResult = False
        Dim bestDistance = Double.MaxValue
        For Each point In intersections
            Dim station = 0.0
            Dim height = 0.0
            If BridgeRotationGeometry.TryProjectPlanPoint(alignment, point, station, height) Then
                Dim distance = Math.Abs(station - referenceStation)
                If distance < bestDistance Then
                    bestDistance = distance
                    resultStation = station
                    hasResult = True
                End If
            End If
        Next

        Return hasResult
    End Function

    ''' <summary>
    ''' Writes the rotated gaps into the active support's pillar and stores the pillar back as JSON
    ''' in KeyParameter. It does nothing when no scope is active or the support is not listed. A
    ''' listed support whose entry is malformed, or that TryApply cannot handle, throws.
    ''' </summary>
    Private Shared Sub ApplyTargetGaps(ByVal beams As Dictionary(Of Integer, Dictionary(Of Integer, StructureElement)),
                                       ByVal pillars As Dictionary(Of Integer, List(Of StructureElement)))
        If ActiveState Is Nothing OrElse pillars Is Nothing OrElse Not pillars.ContainsKey(ActiveState.SupportNumber) Then
            Return
        End If

        Dim supportEntries = pillars(ActiveState.SupportNumber)
        If supportEntries Is Nothing OrElse supportEntries.Count < 2 Then
            Throw New InvalidOperationException("Выбранная опора не найдена после расчёта балок.")
        End If

        ' The pillar parameters are read from the second entry of the support's list, as
        ' throughout this file.
        Dim pillarElement = supportEntries(1)
        Dim supportPillar = If(pillarElement Is Nothing, Nothing, pillarElement.getPillar())
        If supportPillar Is Nothing OrElse Not TryApply(ActiveState.SupportNumber, beams, supportPillar) Then
            Throw New InvalidOperationException("Не удалось сохранить зазоры выбранной опоры.")
        End If
        ' Only the KeyParameter string is updated here; unlike the final apply methods, no XRecord
        ' is written.
        pillarElement.KeyParameter = JsonConvert.SerializeObject(supportPillar)
    End Sub

    ''' <summary>
    ''' After beams are restored, measures the real clearance at each row of the active support and
    ''' requires each one to reach MinimumGap. The smaller outer-row gap must also equal MinimumGap
    ''' within 0.002. The first and last row values then become the left and right gaps, persisted
    ''' both to KeyParameter and to the drawing's XRecords.
    ''' </summary>
    Friend Shared Sub ApplyFinalMeasuredGaps(
            ByVal beams As Dictionary(Of Integer, Dictionary(Of Integer, StructureElement)),
            ByVal pillars As Dictionary(Of Integer, List(Of StructureElement)))
        If ActiveState Is Nothing OrElse pillars Is Nothing OrElse
           Not pillars.ContainsKey(ActiveState.SupportNumber) Then Return

        Dim supportEntries = pillars(ActiveState.SupportNumber)
        If supportEntries Is Nothing OrElse supportEntries.Count < 2 Then
            Throw New InvalidOperationException("Выбранная опора не найдена после восстановления балок.")
        End If
        Dim pillarElement = supportEntries(1)
        Dim supportPillar = If(pillarElement Is Nothing, Nothing, pillarElement.getPillar())
        If supportPillar Is Nothing Then
            Throw New InvalidOperationException("Параметры выбранной опоры повреждены после восстановления балок.")
        End If

        ' Strict mode: a broken beam, a duplicate row or a row missing from one adjacent span
        ' throws instead of being skipped. An end support measures as empty here and is left
        ' untouched.
        Dim measured = MeasureSupportClearances(beams, ActiveState.SupportNumber, Nothing, False, True)
        If measured.Count = 0 Then Return

        ValidateMeasuredClearances(measured, ActiveState.MinimumGap, ActiveState.SupportNumber)
        ' SortedDictionary order makes First the lowest row number and Last the highest. With a
        ' single row, both gaps take the same value.
        Dim leftGap = measured.First().Value
        Dim rightGap = measured.Last().Value
        ' For example, MinimumGap 0.050 with outer gaps 0.051 and 0.080 passes (difference 0.001),
        ' while 0.053 and 0.080 throws.
        If Math.Abs(Math.Min(leftGap, rightGap) - ActiveState.MinimumGap) > 0.002 Then
            Throw New InvalidOperationException("После восстановления балок минимальный зазор выбранной опоры не совпадает с табличным.")
        End If
        supportPillar.Clearence = leftGap
        supportPillar.RightClearence = rightGap
        supportPillar.MinClearence = ActiveState.MinimumGap
        pillarElement.KeyParameter = JsonConvert.SerializeObject(supportPillar)
        ' The drawing entity must exist and accept the XRecord write under PROJECT_STRUCTURES;
        ' otherwise it throws.
        If pillarElement.DWGEntity Is Nothing OrElse
           Not FuncXRecords.setXRecords(pillarElement.DWGEntity, StructureElement.tableXRecords.PROJECT_STRUCTURES,
                                         pillarElement, "") Then
            Throw New InvalidOperationException("Не удалось сохранить фактические зазоры выбранной опоры.")
        End If
    End Sub

    Friend Shared Function TryResolveTerminalWallOffset(
            ByVal axisLinePillar As DwgLine,
            ByVal listBeamsPillar As List(Of Dictionary(Of Integer, StructureElement)),
            ByVal supportNumber As Integer,
            ByRef clearanceBeam As Double) As Boolean
        ' Without a persisted pillar and outside an active scope, this overload always returns
        ' False, because TryGetPersistedTerminalMinimum rejects Nothing.
        Return TryResolveTerminalWallOffset(axisLinePillar, listBeamsPillar, supportNumber, Nothing, clearanceBeam)
    End Function

    ''' <summary>
    ''' Вычисляет положение шкафной стенки крайней опоры по внешнему торцу
    ''' крайнего ряда балок и минимальному табличному зазору.
    ''' </summary>
    Friend Shared Function TryResolveTerminalWallOffset(
            ByVal axisLinePillar As DwgLine,
            ByVal listBeamsPillar As List(Of Dictionary(Of Integer, StructureElement)),
            ByVal supportNumber As Integer,
            ByVal persistedPillar As Pillar,
            ByRef clearanceBeam As Double) As Boolean
        ' Reset first, so every False path leaves the ByRef at 0.
        clearanceBeam = 0.0

        ' The minimum comes from the active scope, but only for its own support; another support
        ' under an active scope returns False. Without a scope, the persisted pillar must pass
        ' TryGetPersistedTerminalMinimum.
        Dim minimumGap = 0.0
        If ActiveState IsNot Nothing Then
            If supportNumber <> ActiveState.SupportNumber Then Return False
            minimumGap = ActiveState.MinimumGap
        ElseIf Not TryGetPersistedTerminalMinimum(persistedPillar, minimumGap) Then
            Return False
        End If

        ' Once a minimum is known, missing or bad geometry is reported as an exception rather than
        ' a False result.
        If axisLinePillar Is Nothing OrElse axisLinePillar.Length <= 0.0 Then
            Throw New InvalidOperationException("Ось выбранной крайней опоры отсутствует.")
        End If

        Dim sectionsByRow As SortedDictionary(Of Integer, List(Of Vector3D)) = Nothing
        Dim measureAtStart = False
        If Not TryCollectTerminalSections(listBeamsPillar, sectionsByRow, measureAtStart) Then
            Throw New InvalidOperationException("Не удалось восстановить торцы балок выбранной крайней опоры.")
        End If
        ' For support 1 the beams must come from the second list and be measured at their starts.
        ' For any other end support they must come from the first list and be measured at their
        ' ends.
        If measureAtStart <> (supportNumber = 1) Then
            Throw New InvalidOperationException("Положение крайней опоры не соответствует смежному пролёту.")
        End If

        Dim normalX = 0.0
        Dim normalY = 0.0
        If Not TryGetTerminalOutwardNormal(axisLinePillar, measureAtStart, normalX, normalY) Then
            Throw New InvalidOperationException("Не удалось определить внешнюю сторону крайней опоры.")
        End If

        ' Finds the corner reaching farthest along the outward normal across all rows, measured
        ' from the axis start point.
        Dim farthestPointOffset = Double.MinValue
        For Each section In sectionsByRow.Values
            For Each point In section
                Dim offset = SignedProjection(point, axisLinePillar.StartPoint, normalX, normalY)
                If Not IsFinite(offset) Then
                    Throw New InvalidOperationException("Геометрия торца балки содержит некорректную координату.")
                End If
                If offset > farthestPointOffset Then farthestPointOffset = offset
            Next
        Next
        ' The wall is placed MinimumGap beyond that corner; for example, farthest offset 0.42 with
        ' minimum 0.05 gives clearanceBeam 0.47.
        clearanceBeam = farthestPointOffset + minimumGap

        If Not IsFinite(clearanceBeam) Then
            Throw New InvalidOperationException("Не удалось вычислить положение шкафной стенки крайней опоры.")
        End If
        ' Each corner's distance to the wall is clearanceBeam minus its own offset. The loop
        ' confirms that every one reaches minimumGap within 0.001.
        For Each section In sectionsByRow.Values
            For Each point In section
                Dim pointClearance = clearanceBeam -
                                     SignedProjection(point, axisLinePillar.StartPoint, normalX, normalY)
                If Not IsFinite(pointClearance) OrElse pointClearance + 0.001 < minimumGap Then
                    Throw New InvalidOperationException("Расчётное положение шкафной стенки не обеспечивает минимальный зазор.")
                End If
            Next
        Next
        Return True
    End Function

    ''' <summary>
    ''' Accepts a stored pillar only when its three gaps are finite, non-negative and consistent,
    ''' with MinClearence equal to the smaller side within 0.002. For example, 0.04/0.06/0.04 passes
    ''' and 0.04/0.06/0.05 fails.
    ''' </summary>
    Private Shared Function TryGetPersistedTerminalMinimum(
            ByVal pillar As Pillar, ByRef minimumGap As Double) As Boolean
        minimumGap = 0.0
        If pillar Is Nothing Then Return False

        Dim leftGap = pillar.Clearence
        Dim rightGap = pillar.RightClearence
        Dim minGap = pillar.MinClearence
        If Not IsFinite(leftGap) OrElse Not IsFinite(rightGap) OrElse Not IsFinite(minGap) OrElse
           leftGap < 0.0 OrElse rightGap < 0.0 OrElse minGap < 0.0 Then Return False

        ' All three at zero is let through and gives a minimum of 0. Otherwise a RightClearence of
        ' zero is refused; for example, 0.05/0/0 returns False.
        Dim nullPillar = leftGap = 0.0 AndAlso rightGap = 0.0 AndAlso minGap = 0.0
        If rightGap <= 0.0 AndAlso Not nullPillar Then Return False

        If Math.Abs(minGap - Math.Min(leftGap, rightGap)) > 0.002 Then Return False

        minimumGap = minGap
        Return True
    End Function

    ''' <summary>
    ''' For an end support after rebuilding, measures each row's gap from the beam end corners to
    ''' the near face of the cabinet wall built for the matching part, using the beams each nozzle
    ''' selects. Every row must be measured, every corner must reach MinimumGap, and the smaller
    ''' outer-row gap must equal it. The results are then written to the pillar, KeyParameter and
    ''' XRecords.
    ''' </summary>
    Friend Shared Sub ApplyFinalTerminalMeasuredGaps(
            ByVal objects As Dictionary(Of StructureElement.typeObject, List(Of StructureElement)),
            ByVal pillars As Dictionary(Of Integer, List(Of StructureElement)))
        If ActiveState Is Nothing OrElse objects Is Nothing OrElse pillars Is Nothing Then Return

        Dim supportNumber = ActiveState.SupportNumber
        If Not pillars.ContainsKey(supportNumber) Then
            Throw New InvalidOperationException("Выбранная крайняя опора не найдена после перестроения.")
        End If

        Dim listBeamsPillar = Pillar.getBeamsPillarByNumber(supportNumber, objects)
        Dim sectionsByRow As SortedDictionary(Of Integer, List(Of Vector3D)) = Nothing
        Dim measureAtStart = False
        ' Returns quietly when the beams do not form a one-sided layout, for example an interior
        ' support with beams on both sides.
        If Not TryCollectTerminalSections(listBeamsPillar, sectionsByRow, measureAtStart) Then Return
        If measureAtStart <> (supportNumber = 1) Then
            Throw New InvalidOperationException("Положение крайней опоры не соответствует смежному пролёту.")
        End If

        ' Walls of this support are keyed by part number. A Number of 0 or less is treated as part
        ' 1, and a later wall with the same key replaces an earlier one.
        Dim cabinetWalls As New Dictionary(Of Integer, CabinetWallPillar)()
        If objects.ContainsKey(StructureElement.typeObject.axisCabinetWall) AndAlso
           objects(StructureElement.typeObject.axisCabinetWall) IsNot Nothing Then
            For Each element In objects(StructureElement.typeObject.axisCabinetWall)
                Dim wall = If(element Is Nothing, Nothing, element.getCabinetWallPillar())
                If wall IsNot Nothing AndAlso wall.NumberPillar = supportNumber Then
                    cabinetWalls(Math.Max(1, wall.Number)) = wall
                End If
            Next
        End If
        ' With no cabinet wall there is nothing to measure against, so the support is left as it
        ' is.
        If cabinetWalls.Count = 0 Then Return
        If Not objects.ContainsKey(StructureElement.typeObject.axisNozzle) OrElse
           objects(StructureElement.typeObject.axisNozzle) Is Nothing Then
            Throw New InvalidOperationException("Для шкафной стенки крайней опоры не найдена насадка.")
        End If

        ' The axis is re-read from the rebuilt objects, so offsets are measured in the new
        ' geometry rather than the captured one.
        Dim axisElement = Pillar.getAxisPillar(objects, supportNumber, False)
        Dim supportAxis = If(axisElement Is Nothing, Nothing, TryCast(axisElement.DWGEntity, DwgLine))
        If supportAxis Is Nothing OrElse supportAxis.Length <= 0.0 Then
            Throw New InvalidOperationException("Ось выбранной крайней опоры не найдена после перестроения.")
        End If
        Dim normalX = 0.0
        Dim normalY = 0.0
        If Not TryGetTerminalOutwardNormal(supportAxis, measureAtStart, normalX, normalY) Then
            Throw New InvalidOperationException("Не удалось определить внешнюю сторону крайней опоры.")
        End If

        Dim measured = New SortedDictionary(Of Integer, Double)()
        ' Counts nozzles belonging to this support; a count of zero is an error after the loop.
        Dim nozzlesByPart = 0
        For Each element In objects(StructureElement.typeObject.axisNozzle)
            Dim nozzle = If(element Is Nothing, Nothing, element.getNozzlePillar())
            If nozzle Is Nothing OrElse nozzle.NumberPillar <> supportNumber Then Continue For
            nozzlesByPart += 1
            Dim partNumber = Math.Max(1, nozzle.Number)
            If Not cabinetWalls.ContainsKey(partNumber) Then
                Throw New InvalidOperationException("Для части крайней опоры не найдена перестроенная шкафная стенка.")
            End If

            ' Only the beams chosen by this nozzle's BeamFrom, BeamTo and BeamRows are measured
            ' against its wall. They must lie on the same side as the whole support's beams.
            Dim partSections =
                SupportBeamSelection.Filter(listBeamsPillar, nozzle.BeamFrom, nozzle.BeamTo, nozzle.BeamRows)
            Dim partMap As SortedDictionary(Of Integer, List(Of Vector3D)) = Nothing
            Dim partStart = False
            If Not TryCollectTerminalSections(partSections, partMap, partStart) OrElse
               partStart <> measureAtStart Then
                Throw New InvalidOperationException("Не удалось сопоставить балки с частью выбранной крайней опоры.")
            End If
            Dim wallPoint1 = New Vector3D()
            Dim wallPoint2 = New Vector3D()
            If Not TryGetCabinetNearFace(cabinetWalls(partNumber), wallPoint1, wallPoint2) Then
                Throw New InvalidOperationException("Не удалось прочитать ближнюю грань перестроенной шкафной стенки.")
            End If
            ' Both near-face points are projected onto the normal. They must agree within 0.002
            ' for the face to count as parallel to the axis, and their mean becomes the wall
            ' position.
            Dim offset1 = SignedProjection(wallPoint1, supportAxis.StartPoint, normalX, normalY)
            Dim offset2 = SignedProjection(wallPoint2, supportAxis.StartPoint, normalX, normalY)
            If Not IsFinite(offset1) OrElse Not IsFinite(offset2) OrElse
               Math.Abs(offset1 - offset2) > 0.002 Then
                Throw New InvalidOperationException("Ближняя грань шкафной стенки не параллельна оси крайней опоры.")
            End If
            Dim cabinetOffset = (offset1 + offset2) / 2.0

            For Each entry In partMap
                Dim rowDistance = Double.MaxValue
                For Each point In entry.Value
                    ' Distance along the normal from a corner to the wall, positive when the wall
                    ' lies farther out. Each corner must clear MinimumGap less 0.001, and the row
                    ' keeps its smallest corner distance.
                    Dim pointDistance = cabinetOffset - SignedProjection(point, supportAxis.StartPoint, normalX, normalY)
                    If Not IsFinite(pointDistance) OrElse pointDistance + 0.001 < ActiveState.MinimumGap Then
                        Throw New InvalidOperationException(
                            $"Фактический зазор крайней опоры №{supportNumber} в ряду {entry.Key} меньше табличного минимума.")
                    End If
                    If pointDistance < rowDistance Then rowDistance = pointDistance
                Next

                ' A row covered by several parts keeps the smallest gap among them.
                If measured.ContainsKey(entry.Key) Then
                    measured(entry.Key) = Math.Min(measured(entry.Key), rowDistance)
                Else
                    measured.Add(entry.Key, rowDistance)
                End If
            Next
        Next
        ' Every row of the whole end layout must have been measured by some part. For example,
        ' rows 1 to 4 with nozzles covering only rows 1 to 3 throw.
        If nozzlesByPart = 0 OrElse measured.Count <> sectionsByRow.Count OrElse
           sectionsByRow.Keys.Any(Function(row) Not measured.ContainsKey(row)) Then
            Throw New InvalidOperationException("Не для всех рядов балок крайней опоры измерен фактический зазор.")
        End If

        ValidateMeasuredClearances(measured, ActiveState.MinimumGap, supportNumber)
        Dim leftGap = measured.First().Value
        Dim rightGap = measured.Last().Value
        If Math.Abs(Math.Min(leftGap, rightGap) - ActiveState.MinimumGap) > 0.002 Then
            Throw New InvalidOperationException("После перестроения минимальный крайний зазор не совпадает с табличным.")
        End If

        Dim supportEntries = pillars(supportNumber)
        If supportEntries Is Nothing OrElse supportEntries.Count < 2 OrElse
           supportEntries(1) Is Nothing Then
            Throw New InvalidOperationException("Параметры выбранной крайней опоры повреждены.")
        End If
        Dim supportPillar = supportEntries(1).getPillar()
        If supportPillar Is Nothing Then
            Throw New InvalidOperationException("Параметры выбранной крайней опоры повреждены.")
        End If
        ' Left and right gaps are the lowest and highest row values, while MinimumGap is kept as
        ' captured rather than recomputed from them.
        supportPillar.Clearence = leftGap
        supportPillar.RightClearence = rightGap
        supportPillar.MinClearence = ActiveState.MinimumGap
        supportEntries(1).KeyParameter = JsonConvert.SerializeObject(supportPillar)
        If supportEntries(1).DWGEntity Is Nothing OrElse
           Not FuncXRecords.setXRecords(supportEntries(1).DWGEntity,
                                            StructureElement.tableXRecords.PROJECT_STRUCTURES,
                                            supportEntries(1), "") Then
            Throw New InvalidOperationException("Не удалось сохранить фактические зазоры крайней опоры.")
        End If
    End Sub

    ''' <summary>
    ''' Builds, per row key, the four end-corner points of each beam on the support side. Exactly
    ''' one of the first two lists must hold beams: beams only in the second list are measured at
    ''' their starts, beams only in the first at their ends. Both or neither returns False.
    ''' </summary>
    Private Shared Function TryCollectTerminalSections(
            ByVal listBeamsPillar As List(Of Dictionary(Of Integer, StructureElement)),
            ByRef sections As SortedDictionary(Of Integer, List(Of Vector3D)),
            ByRef measureAtStart As Boolean) As Boolean
        sections = New SortedDictionary(Of Integer, List(Of Vector3D))()
        If listBeamsPillar Is Nothing OrElse listBeamsPillar.Count < 2 Then Return False

        Dim firstPartHasBeams = listBeamsPillar(0) IsNot Nothing AndAlso listBeamsPillar(0).Count > 0
        Dim secondPartHasBeams = listBeamsPillar(1) IsNot Nothing AndAlso listBeamsPillar(1).Count > 0
        If firstPartHasBeams = secondPartHasBeams Then Return False
        measureAtStart = secondPartHasBeams

        Dim beams = If(secondPartHasBeams, listBeamsPillar(1), listBeamsPillar(0))
        For Each entry In beams.OrderBy(Function(item) item.Key)
            Dim element = entry.Value
            Dim axis = If(element Is Nothing, Nothing, TryCast(element.DWGEntity, DwgLine))
            Dim beam = If(element Is Nothing, Nothing, element.getBeamI())
            ' Any beam without a positive-length axis line or without beam data fails the whole
            ' collection, rather than leaving one row unmeasured.
            If axis Is Nothing OrElse axis.Length <= 0.0 OrElse beam Is Nothing Then Return False

            Dim restoredStart As New List(Of Vector3D)()
            Dim restoredEnd As New List(Of Vector3D)()
            ' Any change the restore call makes lands on a JSON round-trip copy, not on the stored
            ' beam.
            If Not CalculationBeams.restoreElementsBeam(axis, CloneBeamForMeasurement(beam), restoredStart, restoredEnd,
                                                        CalculationBeams.rectoreBeam.fullBeam) Then Return False
            Dim points = If(measureAtStart, restoredStart, restoredEnd)
            ' A face must have exactly four corners, and a repeated row key fails rather than
            ' overwriting an earlier one.
            If points Is Nothing OrElse points.Count <> 4 OrElse sections.ContainsKey(entry.Key) Then
                Return False
            End If
            sections.Add(entry.Key, points)
        Next

        Return sections.Count > 0
    End Function

    ''' <summary>
    ''' Returns a unit vector toward one side of the axis. The axis is offset by 1.0 one way for the
    ''' first support and the other way otherwise, and the difference between the midpoints of the
    ''' axis and the offset line gives the direction, normalised to length 1.
    ''' </summary>
    Private Shared Function TryGetTerminalOutwardNormal(ByVal supportAxis As DwgLine,
                                                        ByVal firstSupport As Boolean,
                                                        ByRef normalX As Double,
                                                        ByRef normalY As Double) As Boolean
        normalX = 0.0
        normalY = 0.0
        If supportAxis Is Nothing OrElse supportAxis.Length <= 0.0 Then Return False

        Dim sideSelector = New List(Of DwgEntity)()
        supportAxis.Offset(sideSelector, If(firstSupport, 1.0, -1.0))
        If sideSelector.Count = 0 Then Return False
        Dim sideLine = TryCast(sideSelector(0), DwgLine)
        If sideLine Is Nothing OrElse sideLine.Length <= 0.0 Then Return False

        Dim axisMidX = (supportAxis.StartPoint.X + supportAxis.EndPoint.X) / 2.0
        Dim axisMidY = (supportAxis.StartPoint.Y + supportAxis.EndPoint.Y) / 2.0
        Dim sideMidX = (sideLine.StartPoint.X + sideLine.EndPoint.X) / 2.0
        Dim sideMidY = (sideLine.StartPoint.Y + sideLine.EndPoint.Y) / 2.0
        normalX = sideMidX - axisMidX
        normalY = sideMidY - axisMidY

        Dim normalLength = Math.Sqrt(normalX * normalX + normalY * normalY)
        ' Rejects a degenerate or NaN offset before dividing by its length.
        If Not IsFinite(normalLength) OrElse normalLength <= 0.000000001 Then Return False
        normalX = normalX / normalLength
        normalY = normalY / normalLength
        Return True
    End Function

    ''' <summary>
    ''' Reads the two points coded "rightPt1" and "rightPt2" from the wall's point model, each moved
    ''' by its stored offsets (X and Y reduced by dx and dy, Z increased by dz). Both must be
    ''' present, and a repeated code keeps the last one seen.
    ''' </summary>
    Private Shared Function TryGetCabinetNearFace(ByVal wall As CabinetWallPillar,
                                                  ByRef rightPoint1 As Vector3D,
                                                  ByRef rightPoint2 As Vector3D) As Boolean
        If wall Is Nothing OrElse wall._elementBridgePoint Is Nothing OrElse
           wall._elementBridgePoint.ListPointModel Is Nothing Then Return False

        Dim hasPoint1 = False
        Dim hasPoint2 = False
        For Each point In wall._elementBridgePoint.ListPointModel.Values
            If point Is Nothing Then Continue For
            If String.Equals(point.Code, "rightPt1", StringComparison.Ordinal) Then
                rightPoint1 = New Vector3D(point.X - point.dx, point.Y - point.dy, point.Z + point.dz)
                hasPoint1 = True
            ElseIf String.Equals(point.Code, "rightPt2", StringComparison.Ordinal) Then
                rightPoint2 = New Vector3D(point.X - point.dx, point.Y - point.dy, point.Z + point.dz)
                hasPoint2 = True
            End If
        Next
        Return hasPoint1 AndAlso hasPoint2
    End Function

    ''' <summary>
    ''' Signed plan-view distance of point from origin along the unit normal, with Z ignored. For
    ''' example, point (3, 4), origin (1, 1) and normal (0, 1) give 3.
    ''' </summary>
    Private Shared Function SignedProjection(ByVal point As Vector3D, ByVal origin As Vector3D,
                                             ByVal normalX As Double, ByVal normalY As Double) As Double
        Return (point.X - origin.X) * normalX + (point.Y - origin.Y) * normalY
    End Function

    ''' <summary>
    ''' Rejects NaN and both infinities. This matters because any comparison with NaN is false, so
    ''' checks such as "less than the minimum" would otherwise let NaN through.
    ''' </summary>
    Private Shared Function IsFinite(ByVal value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

    ''' <summary>
    ''' Checks only while a rotation scope is active on this thread; the Unscoped variant below
    ''' always checks.
    ''' </summary>
    Friend Shared Sub ValidateMinimumClearances(
            ByVal beams As Dictionary(Of Integer, Dictionary(Of Integer, StructureElement)),
            ByVal pillars As Dictionary(Of Integer, List(Of StructureElement)))
        If Not IsActive Then Return
        ValidateMinimumClearancesCore(beams, pillars)
    End Sub

    Friend Shared Sub ValidateMinimumClearancesUnscoped(
            ByVal beams As Dictionary(Of Integer, Dictionary(Of Integer, StructureElement)),
            ByVal pillars As Dictionary(Of Integer, List(Of StructureElement)))
        ValidateMinimumClearancesCore(beams, pillars)
    End Sub

    ''' <summary>
    ''' Фиксирует до поворота ожидаемые зазоры опор по номерам рядов:
    ''' левый для рядов с номером не больше нуля, правый для остальных.
    ''' </summary>
    Friend Shared Function CaptureCoordinatedClearances(
            ByVal beams As Dictionary(Of Integer, Dictionary(Of Integer, StructureElement)),
            ByVal pillars As Dictionary(Of Integer, List(Of StructureElement))) _
            As Dictionary(Of Integer, Dictionary(Of Integer, Double))
        ' Supports are visited in ascending number, and malformed pillar data throws
        ' InvalidDataException. A support with no measurable interior rows gets no entry, so the
        ' later check falls back to the pillar's stored gaps for it.
        If beams Is Nothing OrElse pillars Is Nothing Then
            Throw New ArgumentNullException("Балки и опоры должны быть заданы.")
        End If
        Dim captured As New Dictionary(Of Integer, Dictionary(Of Integer, Double))()

        For Each supportNumber In pillars.Keys.OrderBy(Function(value) value)
            Dim supportEntries = pillars(supportNumber)
            If supportEntries Is Nothing OrElse supportEntries.Count < 2 OrElse
               supportEntries(1) Is Nothing Then
                Throw New IO.InvalidDataException($"Параметры опоры №{supportNumber} повреждены.")
            End If
            Dim supportPillar = supportEntries(1).getPillar()
            If supportPillar Is Nothing OrElse Double.IsNaN(supportPillar.Clearence) OrElse
               Double.IsInfinity(supportPillar.Clearence) OrElse Double.IsNaN(supportPillar.RightClearence) OrElse
               Double.IsInfinity(supportPillar.RightClearence) OrElse supportPillar.Clearence < 0.0 OrElse
               supportPillar.RightClearence < 0.0 Then
                Throw New IO.InvalidDataException($"Зазоры опоры №{supportNumber} повреждены.")
            End If

            Dim measured = MeasureSupportClearances(beams, supportNumber, Nothing, False, True)
            If measured.Count = 0 Then Continue For
            ' The expected values come from the pillar, and measured supplies only the row set.
            ' For example, rows -1, 0, 1 and 2 with Clearence 0.05 and RightClearence 0.07 capture
            ' 0.05, 0.05, 0.07 and 0.07.
            Dim rightGap = If(supportPillar.RightClearence > 0.0, supportPillar.RightClearence, supportPillar.Clearence)
            captured(supportNumber) = measured.ToDictionary(Function(entry) entry.Key,
                                                            Function(entry) If(entry.Key <= 0,
                                                                               supportPillar.Clearence,
                                                                               rightGap))
        Next

        Return captured
    End Function

    ''' <summary>
    ''' Проверяет фактические зазоры опор после поворота.
    ''' </summary>
    Friend Shared Sub ValidateCoordinatedClearances(
            ByVal beams As Dictionary(Of Integer, Dictionary(Of Integer, StructureElement)),
            ByVal pillars As Dictionary(Of Integer, List(Of StructureElement)))
        ' Without a snapshot, every support is compared with its pillar's stored gaps.
        ValidateCoordinatedClearancesCore(beams, pillars, Nothing)
    End Sub

    Friend Shared Sub ValidateCoordinatedClearancesWithSnapshot(
            ByVal beams As Dictionary(Of Integer, Dictionary(Of Integer, StructureElement)),
            ByVal pillars As Dictionary(Of Integer, List(Of StructureElement)),
            ByVal capturedClearances As Dictionary(Of Integer, Dictionary(Of Integer, Double)))
        ' With a snapshot, supports found in it are compared row by row with the captured values.
        ValidateCoordinatedClearancesCore(beams, pillars, capturedClearances)
    End Sub

    ''' <summary>
    ''' First applies the minimum-gap check to all supports. Then, for each support with measured
    ''' interior rows, it either matches the snapshot row by row or compares the outer rows with the
    ''' pillar's stored gaps, all within 0.002.
    ''' </summary>
    Private Shared Sub ValidateCoordinatedClearancesCore(
            ByVal beams As Dictionary(Of Integer, Dictionary(Of Integer, StructureElement)),
            ByVal pillars As Dictionary(Of Integer, List(Of StructureElement)),
            ByVal capturedClearances As Dictionary(Of Integer, Dictionary(Of Integer, Double)))
        ValidateMinimumClearancesCore(beams, pillars)

        For Each supportEntry In pillars
            Dim entries = supportEntry.Value
            If entries Is Nothing OrElse entries.Count < 2 OrElse entries(1) Is Nothing Then
                Throw New IO.InvalidDataException($"Параметры опоры №{supportEntry.Key} повреждены.")
            End If
            Dim supportPillar = entries(1).getPillar()
            If supportPillar Is Nothing Then Throw New IO.InvalidDataException("Параметры опоры повреждены.")

            Dim measured = MeasureSupportClearances(beams, supportEntry.Key, Nothing, False, True)
            If measured.Count = 0 Then Continue For

            Dim capturedRows As Dictionary(Of Integer, Double) = Nothing
            If capturedClearances IsNot Nothing AndAlso
               capturedClearances.TryGetValue(supportEntry.Key, capturedRows) Then
                ' Equal counts, plus every current row being found in the snapshot, mean the two
                ' row sets are identical.
                If capturedRows Is Nothing OrElse capturedRows.Count <> measured.Count Then
                    Throw New InvalidOperationException(
                        $"Состав рядов опоры №{supportEntry.Key} изменился при повороте.")
                End If
                For Each current In measured
                    Dim capturedValue = 0.0
                    If Not capturedRows.TryGetValue(current.Key, capturedValue) OrElse
                       Double.IsNaN(capturedValue) OrElse Double.IsInfinity(capturedValue) OrElse
                       Math.Abs(current.Value - capturedValue) > 0.002 Then
                        Throw New InvalidOperationException(
                            $"Фактический зазор опоры №{supportEntry.Key} в ряду {current.Key} изменился при повороте.")
                    End If
                Next
                Continue For
            End If

            ' Without a snapshot, only outer rows are compared with the stored gaps; inner rows
            ' are covered by the minimum check above.
            Dim leftGap = supportPillar.Clearence
            Dim rightGap = If(supportPillar.RightClearence > 0.0, supportPillar.RightClearence, supportPillar.Clearence)
            Dim firstRow = measured.First()
            Dim lastRow = measured.Last()

            ' A single row is matched to the left gap when its number is 0 or below and to the
            ' right gap otherwise, the same split CaptureCoordinatedClearances uses.
            If measured.Count = 1 Then
                Dim settlingGap = If(firstRow.Key <= 0, leftGap, rightGap)
                If Math.Abs(firstRow.Value - settlingGap) > 0.002 Then
                    Throw New InvalidOperationException(
                        $"Фактический зазор опоры №{supportEntry.Key} в ряду {firstRow.Key} изменился при повороте.")
                End If
            Else
                If Math.Abs(firstRow.Value - leftGap) > 0.002 Then
                    Throw New InvalidOperationException(
                        $"Фактический зазор опоры №{supportEntry.Key} в ряду {firstRow.Key} изменился при повороте.")
                End If
                If Math.Abs(lastRow.Value - rightGap) > 0.002 Then
                    Throw New InvalidOperationException(
                        $"Фактический зазор опоры №{supportEntry.Key} в ряду {lastRow.Key} изменился при повороте.")
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' For each support with measurable interior rows, takes the minimum from MinClearence, or from
    ''' the smaller stored gap if that is 0 or below. Every measured row is then checked against it.
    ''' </summary>
    Private Shared Sub ValidateMinimumClearancesCore(
            ByVal beams As Dictionary(Of Integer, Dictionary(Of Integer, StructureElement)),
            ByVal pillars As Dictionary(Of Integer, List(Of StructureElement)))
        If beams Is Nothing OrElse pillars Is Nothing Then
            Throw New ArgumentNullException("Балки и опоры должны быть заданы.")
        End If

        For Each supportEntry In pillars
            Dim entries = supportEntry.Value
            If entries Is Nothing OrElse entries.Count < 2 OrElse entries(1) Is Nothing Then
                Throw New IO.InvalidDataException($"Параметры опоры №{supportEntry.Key} повреждены.")
            End If
            Dim supportPillar = entries(1).getPillar()
            If supportPillar Is Nothing Then
                Throw New IO.InvalidDataException($"Параметры опоры №{supportEntry.Key} повреждены.")
            End If
            Dim measured = MeasureSupportClearances(beams, supportEntry.Key, Nothing, False, True)
            If measured.Count = 0 Then Continue For

            Dim rightGap = If(supportPillar.RightClearence > 0.0, supportPillar.RightClearence, supportPillar.Clearence)
            Dim minimumGap = If(supportPillar.MinClearence > 0.0, supportPillar.MinClearence,
                                Math.Min(supportPillar.Clearence, rightGap))
            ValidateMeasuredClearances(measured, minimumGap, supportEntry.Key)
        Next
    End Sub

    ''' <summary>
    ''' Rejects a NaN, infinite or negative minimum as bad data. A row fails if it is non-finite, at
    ''' or above 999998.0, or more than 0.001 below the minimum; for example, minimum 0.05 accepts
    ''' 0.0495 but rejects 0.0485.
    ''' </summary>
    Private Shared Sub ValidateMeasuredClearances(
            ByVal measured As SortedDictionary(Of Integer, Double),
            ByVal minimumGap As Double,
            ByVal supportNumber As Integer)
        If Double.IsNaN(minimumGap) OrElse Double.IsInfinity(minimumGap) OrElse minimumGap < 0.0 Then
            Throw New IO.InvalidDataException("Табличный минимальный зазор опоры некорректен.")
        End If

        For Each current In measured
            If Double.IsNaN(current.Value) OrElse Double.IsInfinity(current.Value) OrElse
               current.Value >= 999998.0 OrElse current.Value + 0.001 < minimumGap Then
                Throw New InvalidOperationException($"Фактический зазор опоры №{supportNumber} в ряду {current.Key} меньше табличного минимума.")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Lax overload: broken beams are skipped and duplicate rows overwritten instead of throwing.
    ''' </summary>
    Private Shared Function MeasureSupportClearances(
            ByVal beams As Dictionary(Of Integer, Dictionary(Of Integer, StructureElement)),
            ByVal supportNumber As Integer,
            ByVal supportAxis As DwgLine,
            ByVal allowTerminal As Boolean) As SortedDictionary(Of Integer, Double)
        Return MeasureSupportClearances(beams, supportNumber, supportAxis, allowTerminal, False)
    End Function

    ''' <summary>
    ''' Groups beams by numberProlet and numberRow and looks up the spans numbered supportNumber - 1
    ''' and supportNumber. With both present, it measures each row found in both. With one side
    ''' only, and allowTerminal set with a usable axis, it measures that side's rows against
    ''' supportAxis. The strict flag turns broken beams, duplicate rows and one-sided rows into
    ''' exceptions.
    ''' </summary>
    Private Shared Function MeasureSupportClearances(
            ByVal beams As Dictionary(Of Integer, Dictionary(Of Integer, StructureElement)),
            ByVal supportNumber As Integer, ByVal supportAxis As DwgLine,
            ByVal allowTerminal As Boolean, ByVal requireCompleteInteriorRows As Boolean) As SortedDictionary(Of Integer, Double)
        Dim byProlet As New Dictionary(Of Integer, Dictionary(Of Integer, BeamI))()
        For Each element In BridgeFixedBeamLengthPreservationScopeBeamEnumerator(beams)
            Dim beam = element?.getBeamI()
            If beam Is Nothing Then
                If requireCompleteInteriorRows Then
                    Throw New IO.InvalidDataException("Параметры балки повреждены при проверке зазоров.")
                End If
                Continue For
            End If

            If Not byProlet.ContainsKey(beam.numberProlet) Then
                byProlet.Add(beam.numberProlet, New Dictionary(Of Integer, BeamI)())
            End If
            If requireCompleteInteriorRows AndAlso
               byProlet(beam.numberProlet).ContainsKey(beam.numberRow) Then
                Throw New IO.InvalidDataException($"Найдено несколько балок одного ряда в пролёте №{beam.numberProlet}.")
            End If
            ' Without the strict flag, a later beam in the same span and row replaces the earlier
            ' one.
            byProlet(beam.numberProlet)(beam.numberRow) = beam
        Next

        Dim firstBeams As Dictionary(Of Integer, BeamI) = Nothing
        Dim secondBeams As Dictionary(Of Integer, BeamI) = Nothing
        byProlet.TryGetValue(supportNumber - 1, firstBeams)
        byProlet.TryGetValue(supportNumber, secondBeams)

        Dim result = New SortedDictionary(Of Integer, Double)()
        If firstBeams IsNot Nothing AndAlso secondBeams IsNot Nothing Then
            ' The union exposes rows present on only one side. Strict mode throws for them; lax
            ' mode leaves them out of the result.
            Dim rowNumbers = firstBeams.Keys.Union(secondBeams.Keys).OrderBy(Function(value) value).ToList()
            If requireCompleteInteriorRows AndAlso
               rowNumbers.Any(Function(row) Not firstBeams.ContainsKey(row) OrElse Not secondBeams.ContainsKey(row)) Then
                Throw New InvalidOperationException(
                    $"Для опоры №{supportNumber} отсутствует балка смежного пролёта в одном из рядов.")
            End If
            For Each row In rowNumbers
                If firstBeams.ContainsKey(row) AndAlso secondBeams.ContainsKey(row) Then
                    result(row) = CalculationBeams.getClearenceBeams(
                        CloneBeamForMeasurement(firstBeams(row)), CloneBeamForMeasurement(secondBeams(row)), Nothing)
                End If
            Next
            If requireCompleteInteriorRows AndAlso result.Count = 0 Then
                Throw New InvalidOperationException($"Не удалось измерить фактические зазоры опоры №{supportNumber}.")
            End If
            Return result
        End If

        If Not allowTerminal OrElse supportAxis Is Nothing OrElse supportAxis.Length <= 0.0 Then Return result

        ' Only one side exists here. If it is the span after the support, its beams are measured
        ' at their starts; otherwise at their ends.
        Dim terminal = If(secondBeams, firstBeams)
        If terminal Is Nothing Then Return result
        Dim measureAtStart = secondBeams IsNot Nothing
        For Each row In terminal.Keys.OrderBy(Function(value) value)
            result(row) = MeasureTerminalClearance(
                CloneBeamForMeasurement(terminal(row)), supportAxis, measureAtStart)
        Next
        Return result
    End Function

    ''' <summary>
    ''' The JSON round trip yields a separate BeamI, so measurement helpers work on a copy and the
    ''' stored beam is not touched.
    ''' </summary>
    Private Shared Function CloneBeamForMeasurement(ByVal source As BeamI) As BeamI
        If source Is Nothing Then Return Nothing
        Return JsonConvert.DeserializeObject(Of BeamI)(JsonConvert.SerializeObject(source))
    End Function

    ''' <summary>
    ''' Находит наиболее близкую к оси крайней опоры ближнюю грань торца балки.
    ''' Используются точные 3D-прямые торцы кинематической модели, а не проекция
    ''' формы на смещённые полилинии.
    ''' </summary>
    Private Shared Function MeasureTerminalClearance(ByVal beam As BeamI,
                                                     ByVal supportAxis As DwgLine,
                                                     ByVal measureAtStart As Boolean) As Double
        ' NaN marks a failed measurement, and ValidateMeasuredClearances rejects it.
        If beam Is Nothing OrElse beam._elementBridgePoint Is Nothing Then Return Double.NaN
        Dim beamAxis = New DwgLine()
        beamAxis.StartPoint = beam._elementBridgePoint.StartAxisPoint
        beamAxis.EndPoint = beam._elementBridgePoint.EndAxisPoint
        Dim restoredStart As New List(Of Vector3D)(), restoredEnd As New List(Of Vector3D)()
        If Not CalculationBeams.restoreElementsBeam(beamAxis, beam, restoredStart, restoredEnd, CalculationBeams.rectoreBeam.fullBeam) OrElse
           restoredStart.Count <> 4 OrElse restoredEnd.Count <> 4 Then Return Double.NaN

        ' For each of the four corners on the measured end, takes the distance to the vertical
        ' plane through the support axis along the line to the matching corner at the other end,
        ' and returns the smallest.
        Dim clearance = Double.MaxValue
        For index = 0 To 3
            Dim point = If(measureAtStart, restoredStart(index), restoredEnd(index))
            Dim line = If(measureAtStart, restoredEnd(index), restoredStart(index))
            Dim pointClearance = MathFunction.SignedDistanceFromSegmentStartToVerticalPlane(
                supportAxis.StartPoint.Pos, supportAxis.EndPoint.Pos, point, line)
            If pointClearance < clearance Then clearance = pointClearance
        Next
        Return clearance
    End Function

    ''' <summary>
    ''' Collects, per row, the beam endpoints that touch the support: the end point of lines in span
    ''' supportNumber - 1 and the start point of lines in span supportNumber. The averaged points of
    ''' the lowest and highest rows are projected onto the alignment to give leftStation and
    ''' rightStation. Each beam whose two ends both project also votes on the direction in which
    ''' stations grow.
    ''' </summary>
    Friend Shared Function TryGetSideStations(ByVal beams As Dictionary(Of Integer, Dictionary(Of Integer, StructureElement)),
                                              ByVal supportNumber As Integer,
                                              ByVal alignment As Alignment,
                                              ByRef leftStation As Double,
                                              ByRef rightStation As Double,
                                              ByRef traversalSign As Integer) As Boolean
        Dim sourcesByRow = New SortedDictionary(Of Integer, List(Of Vector3D))()
        Dim progressSigns = New List(Of Integer)()
        For Each element In BridgeFixedBeamLengthPreservationScopeBeamEnumerator(beams)
            Dim beam = element.getBeamI()
            Dim polyline = TryCast(element.DWGEntity, DwgLine)
            If beam Is Nothing OrElse polyline Is Nothing OrElse polyline.Length <= 0.0 Then Continue For
            Dim support As Vector3D
            Dim nextSupport As Vector3D
            If beam.numberProlet = supportNumber - 1 Then
                support = polyline.EndPoint
                nextSupport = polyline.StartPoint
            ElseIf beam.numberProlet = supportNumber Then
                support = polyline.StartPoint
                nextSupport = polyline.EndPoint
            Else
                Continue For
            End If

            If Not sourcesByRow.ContainsKey(beam.numberRow) Then
                sourcesByRow.Add(beam.numberRow, New List(Of Vector3D)())
            End If
            sourcesByRow(beam.numberRow).Add(support)

            Dim currentStation = 0.0
            Dim currentHeight = 0.0
            Dim nextStation = 0.0
            Dim nextHeight = 0.0
            If BridgeRotationGeometry.TryProjectPlanPoint(alignment, support.Pos, currentStation, currentHeight) AndAlso
               BridgeRotationGeometry.TryProjectPlanPoint(alignment, nextSupport.Pos, nextStation, nextHeight) Then
                ' Both cases give +1 when stations increase from span supportNumber - 1 through
                ' the support into span supportNumber. For example, a beam before the support
                ' running from station 80 to 100 gives Sign(100 - 80) = +1.
                Dim progressSign = If(beam.numberProlet = supportNumber - 1,
                                      Math.Sign(currentStation - nextStation),
                                      Math.Sign(nextStation - currentStation))
                If progressSign <> 0 Then progressSigns.Add(progressSign)
            End If
        Next
        If sourcesByRow.Count = 0 Then Return False

        ' A row with beams on both sides contributes both endpoints, so its point is their mean.
        Dim leftSource = Average(sourcesByRow.First().Value)
        Dim rightSource = Average(sourcesByRow.Last().Value)
        Dim height = 0.0
        If Not BridgeRotationGeometry.TryProjectPlanPoint(alignment, leftSource.Pos, leftStation, height) OrElse
           Not BridgeRotationGeometry.TryProjectPlanPoint(alignment, rightSource.Pos, rightStation, height) Then
            Return False
        End If

        ' Majority vote, where a tie or no votes gives +1. For example, votes +1, +1 and -1 sum to
        ' 1 and give +1.
        traversalSign = If(progressSigns.Count = 0 OrElse progressSigns.Sum() >= 0, 1, -1)
        Return True
    End Function

    ''' <summary>
    ''' Component-wise mean; an empty list throws rather than returning a zero point.
    ''' </summary>
    Private Shared Function Average(ByVal points As List(Of Vector3D)) As Vector3D
        If points Is Nothing OrElse points.Count = 0 Then Throw New ArgumentException(NameOf(points))
        Return New Vector3D(points.Average(Function(point) point.X),
                            points.Average(Function(point) point.Y),
                            points.Average(Function(point) point.Z))
    End Function

    ''' <summary>
    ''' Restores the state that was active before this scope, so an outer scope resumes; repeat
    ''' calls do nothing.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If _disposed Then Return
        _disposed = True
        ActiveState = _previous
    End Sub

    ''' <summary>
    ''' Flattens all spans into one sequence, skipping null spans and null elements and yielding
    ''' each IdElement once. Elements whose IdElement is Nothing all map to the same empty key, so
    ''' only the first of them is yielded.
    ''' </summary>
    Private Shared Iterator Function BridgeFixedBeamLengthPreservationScopeBeamEnumerator(
            ByVal beams As Dictionary(Of Integer, Dictionary(Of Integer, StructureElement))) As IEnumerable(Of StructureElement)
        If beams Is Nothing Then Return

        Dim seenIds As New HashSet(Of String)(StringComparer.Ordinal)
        For Each span In beams.Values
            If span Is Nothing Then Continue For
            For Each element In span.Values
                If element Is Nothing OrElse Not seenIds.Add(If(element.IdElement, String.Empty)) Then Continue For
                Yield element
            Next
        Next
    End Function

End Class
