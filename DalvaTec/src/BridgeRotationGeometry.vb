' Computes plan geometry for turning a straight axis about a pivot on a project alignment and for
' finding where such an axis meets the alignment again. GetTangentAngle gives the alignment
' direction at a station. CreateDefiningSupportAxis uses that direction to build the axis, and
' ResolveControlPointSkewDegrees inverts the same angle formula from a picked point.
' TryGetDefiningPivot, TryGetDefiningPivotAtOffset and TryGetSupportLineStation take an axis and
' return the crossing station and an elevated pivot, using Newton refinement on the alignment's
' station/offset mapping. The class keeps no state, and each public Try method writes its ByRef
' results only when it returns True.
Imports Topomatic
Imports Topomatic.Alg
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg.Entities

''' <summary>
''' Чистая геометрия вращения опоры: определяющая ось, пикет трассы и пересечение с трассой.
''' </summary>
Public NotInheritable Class BridgeRotationGeometry

    ''' <summary>
    ''' Private constructor so the class cannot be instantiated; every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Строит определяющую ось, повёрнутую на угол опоры от нормали к направлению трассы в точке поворота.
    ''' </summary>
    ''' <param name="pivot">Точка поворота опоры.</param>
    ''' <param name="tangentAngle">Угол направления трассы в радианах.</param>
    ''' <param name="skewDegrees">Угол опоры в градусах.</param>
    ''' <param name="leftLength">Длина левого плеча оси.</param>
    ''' <param name="rightLength">Длина правого плеча оси.</param>
    ''' <returns>Определяющая ось с одинаковыми отметками концов.</returns>
    Public Shared Function CreateDefiningSupportAxis(ByVal pivot As Cad.Foundation.Vector3D,
                                                     ByVal tangentAngle As Double,
                                                     ByVal skewDegrees As Double,
                                                     ByVal leftLength As Double,
                                                     ByVal rightLength As Double) As Dwg.Entities.DwgLine

        ' Validates the inputs before any trigonometry, so NaN or infinity cannot reach the
        ' endpoints, and a zero or negative arm length is rejected.
        If Not IsFinite(pivot.X) OrElse
           Not IsFinite(pivot.Y) OrElse
           Not IsFinite(pivot.Z) OrElse
           Not IsFinite(tangentAngle) OrElse
           Not IsFinite(skewDegrees) OrElse
           Not IsFinite(leftLength) OrElse leftLength <= 0.0R OrElse
           Not IsFinite(rightLength) OrElse rightLength <= 0.0R Then
            Throw New ArgumentOutOfRangeException("Параметры оси определяющей опоры должны быть конечными, а длины — положительными.")
        End If

        ' The axis direction is the alignment tangent turned by 90 degrees, which gives the
        ' normal, plus the skew converted to radians. For example, tangent 0 and skew 0 give 90
        ' degrees, so the axis runs along +Y; skew 30 gives 120 degrees.
        Dim angle As Double = tangentAngle + Math.PI / 2.0R + skewDegrees * Math.PI / 180.0R

        Dim directionX As Double = Math.Cos(angle)
        Dim directionY As Double = Math.Sin(angle)

        ' The left arm goes backwards along the direction and the right arm goes forwards, so the
        ' pivot lies on the axis and splits it into leftLength and rightLength. Both ends keep
        ' pivot.Z, which makes the axis level. For example, pivot (10, 20, 5) with direction (0,
        ' 1), left 3 and right 4 gives a start of (10, 17, 5) and an end of (10, 24, 5).
        Dim leftStart As New Cad.Foundation.Vector3D(pivot.X - directionX * leftLength,
                                                     pivot.Y - directionY * leftLength,
                                                     pivot.Z)
        Dim rightEnd As New Cad.Foundation.Vector3D(pivot.X + directionX * rightLength,
                                                    pivot.Y + directionY * rightLength,
                                                    pivot.Z)

        ' Finite inputs can still overflow when they are huge, so the computed coordinates are
        ' checked again before the line is built.
        If Not IsFinite(leftStart.X) OrElse
           Not IsFinite(leftStart.Y) OrElse
           Not IsFinite(rightEnd.X) OrElse
           Not IsFinite(rightEnd.Y) Then

            Throw New ArgumentOutOfRangeException("Координаты оси определяющей опоры вышли за допустимый диапазон.")
        End If

        Return New Dwg.Entities.DwgLine() With {.StartPoint = leftStart,
                                                .EndPoint = rightEnd}

    End Function

    ''' <summary>
    ''' Возвращает пикет плана для исходной точки записи в таблице.
    ''' </summary>
    ''' <param name="currentStation">Пикет расчётной точки.</param>
    ''' <param name="horizontalOffset">Продольное смещение точки, в метрах.</param>
    ''' <returns>Пикет строки таблицы.</returns>
    Public Shared Function ResolveRotationBaseStation(ByVal currentStation As Double,
                                                      ByVal horizontalOffset As Double) As Double

        ' Rejects non-finite input so the subtraction cannot yield NaN or infinity from bad
        ' arguments.
        If Not IsFinite(currentStation) OrElse Not IsFinite(horizontalOffset) Then
            Throw New ArgumentOutOfRangeException("Пикет и продольное смещение должны быть конечными.")
        End If

        ' The base station is the current station minus the longitudinal offset. For example,
        ' station 100 with offset 2.5 gives 97.5, and a negative offset moves the result ahead.
        Dim result As Double = currentStation - horizontalOffset

        ' Guards against overflow of the difference when both finite operands are extreme.
        If Not IsFinite(currentStation - horizontalOffset) Then
            Throw New ArgumentOutOfRangeException("Расчётный пикет вышел за допустимый диапазон.")
        End If

        Return result

    End Function

    ''' <summary>
    ''' Определяет угол опоры по точке направления, оставаясь в координатах проекта.
    ''' </summary>
    ''' <param name="pivot">Опорная точка поворота.</param>
    ''' <param name="controlPoint">Точка направления второго вызова.</param>
    ''' <param name="tangentAngle">Угол направления трассы в опорной точке, в радианах.</param>
    ''' <returns>Угол опоры в градусах в симметричном диапазоне.</returns>
    Public Shared Function ResolveControlPointSkewDegrees(ByVal pivot As Cad.Foundation.Vector2D,
                                                          ByVal controlPoint As Cad.Foundation.Vector2D,
                                                          ByVal tangentAngle As Double) As Double

        ' Validates every coordinate and the tangent angle before computing the direction vector.
        If Not IsFinite(pivot.X) OrElse
           Not IsFinite(pivot.Y) OrElse
           Not IsFinite(controlPoint.X) OrElse
           Not IsFinite(controlPoint.Y) OrElse
           Not IsFinite(tangentAngle) Then
            Throw New ArgumentOutOfRangeException("Координаты и направление трассы должны быть конечными.")
        End If

        Dim deltaX As Double = controlPoint.X - pivot.X
        Dim deltaY As Double = controlPoint.Y - pivot.Y
        ' The plan distance from the pivot to the control point is only used to reject points that
        ' coincide with the pivot, within 1e-9. Atan2 would give a meaningless direction for such
        ' a point.
        Dim magnitude As Double = Math.Sqrt(deltaX * deltaX + deltaY * deltaY)

        If magnitude <= 0.000000001R Then
            Throw New ArgumentException("Точка направления должна отличаться от точки поворота.")
        End If

        Dim controlAngle As Double = Math.Atan2(deltaY, deltaX)
        ' Inverts the angle formula of CreateDefiningSupportAxis: skew = control direction −
        ' tangent − 90°. The result is folded into (−90, 90], so opposite picks give the same
        ' skew. With tangent 0, a point straight up (+Y) gives 0, and a point at (1, 1) gives −45.
        ' A point straight down gives −180, which folds to 0.
        Dim skewDegrees As Double = NormalizeUndirectedDegrees((controlAngle - tangentAngle - Math.PI / 2.0R) * 180.0R / Math.PI)

        ' A skew near ±90 degrees would lay the axis along the alignment, so there would be no
        ' usable crossing. Anything within 0.001 degree of that is rejected.
        If Math.Abs(skewDegrees) >= 89.999R Then
            Throw New ArgumentOutOfRangeException("Направление опоры не должно быть параллельно трассе.")
        End If

        Return skewDegrees

    End Function

    ''' <summary>
    ''' Возвращает точку опоры после перемещения параметричных точек объекта.
    ''' </summary>
    ''' <param name="currentPivot">Текущая точка опоры.</param>
    ''' <param name="basePoint">Исходная точка перемещения.</param>
    ''' <param name="targetPoint">Конечная точка перемещения.</param>
    ''' <returns>Новая точка опоры.</returns>
    Public Shared Function ResolveMovedPivot(ByVal currentPivot As Cad.Foundation.Vector2D,
                                             ByVal basePoint As Cad.Foundation.Vector2D,
                                             ByVal targetPoint As Cad.Foundation.Vector2D) As Cad.Foundation.Vector2D

        ' Validates all three points before taking the move vector.
        If Not IsFinite(currentPivot.X) OrElse
           Not IsFinite(currentPivot.Y) OrElse
           Not IsFinite(basePoint.X) OrElse
           Not IsFinite(basePoint.Y) OrElse
           Not IsFinite(targetPoint.X) OrElse
           Not IsFinite(targetPoint.Y) Then
            Throw New ArgumentOutOfRangeException("Координаты перемещения должны быть конечными.")
        End If

        ' The pivot is moved by the same vector as the base-to-target move. For example, pivot (5,
        ' 5) with base (0, 0) and target (2, −1) becomes (7, 4).
        Dim deltaX As Double = targetPoint.X - basePoint.X
        Dim deltaY As Double = targetPoint.Y - basePoint.Y

        ' A zero-length move, within 1e-9, is treated as an error instead of returning the pivot
        ' unchanged.
        If Math.Sqrt(deltaX * deltaX + deltaY * deltaY) <= 0.000000001R Then
            Throw New ArgumentException("Точки перемещения должны различаться.")
        End If

        Return New Cad.Foundation.Vector2D(currentPivot.X + deltaX, currentPivot.Y + deltaY)

    End Function

    ''' <summary>
    ''' Recomputes the left and right gaps after rotation, then shifts both by one common amount so
    ''' that the smaller gap equals minimumGap exactly. traversalSign, which must be −1 or 1, flips
    ''' the sign of both midpoint station deltas. Each delta counts twice in the gap, and the
    ''' returned station shift carries the traversal sign back.
    ''' </summary>
    Friend Shared Function ResolveRotatedSupportGaps(ByVal minimumGap As Double,
                                                     ByVal currentLeftGap As Double,
                                                     ByVal currentRightGap As Double,
                                                     ByVal leftMidpointStationDelta As Double,
                                                     ByVal rightMidpointStationDelta As Double,
                                                     ByVal traversalSign As Integer) As BridgeRotatedSupportGaps

        If Not IsFinite(minimumGap) OrElse minimumGap < 0.0R OrElse
           Not IsFinite(currentLeftGap) OrElse currentLeftGap < 0.0R OrElse
           Not IsFinite(currentRightGap) OrElse currentRightGap < 0.0R OrElse
           Not IsFinite(leftMidpointStationDelta) OrElse
           Not IsFinite(rightMidpointStationDelta) OrElse
           traversalSign <> -1 AndAlso traversalSign <> 1 Then

            Throw New ArgumentOutOfRangeException("Зазоры, смещения и направление обхода должны быть конечными и допустимыми.")
        End If

        ' Aligns the midpoint deltas with the traversal direction, so the same geometry read in
        ' the opposite direction gives the same gap change.
        Dim selectedLeftDelta As Double = traversalSign * leftMidpointStationDelta
        Dim selectedRightDelta As Double = traversalSign * rightMidpointStationDelta
        ' Each gap changes by twice the signed midpoint delta.
        Dim rotatedLeftGap As Double = currentLeftGap + 2.0R * selectedLeftDelta
        Dim rotatedRightGap As Double = currentRightGap + 2.0R * selectedRightDelta

        If Not IsFinite(rotatedLeftGap) OrElse Not IsFinite(rotatedRightGap) Then
            Throw New ArgumentOutOfRangeException("Результат пересчёта зазоров вышел за допустимый диапазон.")
        End If

        ' commonShift is half of what the smaller gap lacks to reach minimumGap. It is negative
        ' when both gaps exceed the minimum, so both gaps then shrink. Example: minimum 0.05,
        ' current gaps 0.05 and 0.05, deltas 0.02 and −0.01, sign 1. The rotated gaps are 0.09 and
        ' 0.03, so commonShift = (0.05 − 0.03) / 2 = 0.01. The final gaps are 0.11 and 0.05, and
        ' the returned shift is 0.01.
        Dim commonShift As Double = (minimumGap - Math.Min(rotatedLeftGap, rotatedRightGap)) / 2.0R
        Dim finalLeftGap As Double = rotatedLeftGap + 2.0R * commonShift
        Dim finalRightGap As Double = rotatedRightGap + 2.0R * commonShift

        ' Final check that both gaps are finite and non-negative before they are returned.
        If Not IsFinite(finalLeftGap) OrElse
           Not IsFinite(finalRightGap) OrElse
           finalLeftGap < 0.0R OrElse
           finalRightGap < 0.0R Then
            Throw New InvalidOperationException("После поворота получены недопустимые зазоры опоры.")
        End If

        ' The gaps are returned unsigned, but the common shift is multiplied by traversalSign so
        ' the caller can apply it in station terms.
        Return New BridgeRotatedSupportGaps(finalLeftGap, finalRightGap, traversalSign * commonShift)

    End Function

    ''' <summary>
    ''' Returns the width needed to cover requiredLeft and requiredRight, measured from an axis that
    ''' sits axisOffset from the width's centre, and never returns less than oldWidth. Each side
    ''' needs twice its half-width: the left side subtracts the offset and the right side adds it.
    ''' </summary>
    Friend Shared Function ResolveRequiredRigelWidth(ByVal oldWidth As Double,
                                                     ByVal axisOffset As Double,
                                                     ByVal requiredLeft As Double,
                                                     ByVal requiredRight As Double) As Double

        If Not IsFinite(oldWidth) OrElse oldWidth < 0.0R OrElse
           Not IsFinite(axisOffset) OrElse
           Not IsFinite(requiredLeft) OrElse requiredLeft < 0.0R OrElse
           Not IsFinite(requiredRight) OrElse requiredRight < 0.0R Then

            Throw New ArgumentOutOfRangeException("Размеры ригеля должны быть конечными и неотрицательными.")
        End If

        ' Example: oldWidth 10, axisOffset 0.5, requiredLeft 6, requiredRight 4. The left side
        ' gives 2 × 5.5 = 11 and the right side gives 2 × 4.5 = 9, so the result is 11. If both
        ' sides need less than oldWidth, the old width is kept.
        Dim result As Double = Math.Max(oldWidth,
                                        Math.Max(2.0R * (requiredLeft - axisOffset),
                                                 2.0R * (requiredRight + axisOffset)))
        If Not IsFinite(result) OrElse result < 0.0R Then
            Throw New InvalidOperationException("Требуемая ширина ригеля вышла за допустимый диапазон.")
        End If

        Return result

    End Function

    ''' <summary>
    ''' Находит пикет произвольной плановой точки ближе к исходной проекции, без прыжка на другой изгиб трассы.
    ''' </summary>
    ''' <param name="alignment">Трасса проекта.</param>
    ''' <param name="point">Плановая точка.</param>
    ''' <param name="station">Найденный уточнённый пикет точки.</param>
    ''' <param name="offset">Расстояние в плане от трассы до точки, в метрах.</param>
    ''' <returns>True, если точка успешно спроектирована на трассу.</returns>
    Public Shared Function TryProjectPlanPoint(ByVal alignment As Alignment,
                                               ByVal point As Cad.Foundation.Vector2D,
                                               ByRef station As Double,
                                               ByRef offset As Double) As Boolean

        ' Invalid input returns False and leaves station and offset unchanged.
        If alignment Is Nothing OrElse Not IsFinite(point.X) OrElse Not IsFinite(point.Y) Then
            Return False
        End If

        Dim foundStation As Double = 0.0R
        Dim foundOffset As Double = 0.0R

        ' PosToStaOffset gives a first station/offset guess. It must succeed and return finite
        ' values before refinement starts from it.
        If Not alignment.Plan.CompoundLine.PosToStaOffset(point, foundStation, foundOffset) OrElse
           Not IsFinite(foundStation) OrElse Not IsFinite(foundOffset) Then
            Return False
        End If

        ' Newton refinement polishes the guess locally. The guess decides which part of the
        ' alignment is used, and refinement stays near it. The outputs are written only after
        ' refinement confirms the point within 0.1 mm.
        If Not TryRefineProjection(alignment, point, foundStation, foundOffset) Then
            Return False
        End If

        station = foundStation
        offset = foundOffset
        Return True

    End Function

    ''' <summary>
    ''' Runs two-dimensional Newton iteration on the mapping (station, offset) → plan position,
    ''' until StaOffsetToPos reproduces the point within 0.0001. station and offset are updated in
    ''' place, so a caller that wants untouched values on failure must pass copies, as
    ''' TryProjectPlanPoint does.
    ''' </summary>
    Private Shared Function TryRefineProjection(ByVal alignment As Alignment,
                                                ByVal point As Cad.Foundation.Vector2D,
                                                ByRef station As Double,
                                                ByRef offset As Double) As Boolean

        Dim iteration As Integer = 0

        ' The body runs at most eight times: the counter goes from 1 to 8 and looping stops once
        ' it exceeds 7.
        Do

            Dim currentPos As Cad.Foundation.Vector2D
            If Not alignment.Plan.CompoundLine.StaOffsetToPos(station, offset, currentPos) Then
                Return False
            End If

            Dim currentDeltaX As Double = point.X - currentPos.X
            Dim currentDeltaY As Double = point.Y - currentPos.Y

            ' Returns True at once when the current estimate already maps onto the target point.
            If Math.Sqrt(currentDeltaX * currentDeltaX + currentDeltaY * currentDeltaY) <= 0.0001R Then
                Return True
            End If

            Dim beforeStationPos As Cad.Foundation.Vector2D
            Dim afterStationPos As Cad.Foundation.Vector2D
            Dim beforeOffsetPos As Cad.Foundation.Vector2D
            Dim afterOffsetPos As Cad.Foundation.Vector2D

            ' Central differences with a step of ±0.001 in station and in offset give the four
            ' partial derivatives of position. Any failed evaluation, for example one that steps
            ' past the alignment's ends, aborts the refinement.
            If Not alignment.Plan.CompoundLine.StaOffsetToPos(station - 0.001R, offset, beforeStationPos) OrElse
               Not alignment.Plan.CompoundLine.StaOffsetToPos(station + 0.001R, offset, afterStationPos) OrElse
               Not alignment.Plan.CompoundLine.StaOffsetToPos(station, offset - 0.001R, beforeOffsetPos) OrElse
               Not alignment.Plan.CompoundLine.StaOffsetToPos(station, offset + 0.001R, afterOffsetPos) Then
                Return False
            End If

            Dim stationDerivativeX As Double = (afterStationPos.X - beforeStationPos.X) / 0.002R
            Dim stationDerivativeY As Double = (afterStationPos.Y - beforeStationPos.Y) / 0.002R
            Dim offsetDerivativeX As Double = (afterOffsetPos.X - beforeOffsetPos.X) / 0.002R
            Dim offsetDerivativeY As Double = (afterOffsetPos.Y - beforeOffsetPos.Y) / 0.002R

            ' The Jacobian determinant of the 2×2 system. A near-zero value means station and
            ' offset no longer move the point independently, so the Newton step cannot be solved
            ' and the method returns False.
            Dim jacobianDeterminant As Double = stationDerivativeX * offsetDerivativeY -
                                                stationDerivativeY * offsetDerivativeX
            If Not IsFinite(jacobianDeterminant) OrElse
               Math.Abs(jacobianDeterminant) <= 0.000000000001R Then
                Return False
            End If

            ' Solves J·(dStation, dOffset) = (dx, dy) by Cramer's rule and adds the step to the
            ' current estimate.
            station += (currentDeltaX * offsetDerivativeY -
                        currentDeltaY * offsetDerivativeX) / jacobianDeterminant
            offset += (stationDerivativeX * currentDeltaY -
                       stationDerivativeY * currentDeltaX) / jacobianDeterminant

            If Not IsFinite(station) OrElse Not IsFinite(offset) Then
                Return False
            End If

            iteration += 1

        Loop While iteration <= 7

        ' After the iteration limit, the estimate is accepted only if it still maps within 0.0001
        ' of the point. If it does not, the method returns False.
        Dim refinedPos As Cad.Foundation.Vector2D

        Return alignment.Plan.CompoundLine.StaOffsetToPos(station, offset, refinedPos) AndAlso
               Distance2D(refinedPos, point) <= 0.0001R

    End Function

    ''' <summary>
    ''' Находит ближайшую точку пересечения оси и трассы, не переключая её на другое место трассы.
    ''' </summary>
    ''' <param name="alignment">Трасса проекта.</param>
    ''' <param name="axis">Пространственная определяющая ось.</param>
    ''' <param name="referenceStation">Пикет предыдущей точки поворота.</param>
    ''' <param name="station">Найденный пикет пересечения.</param>
    ''' <param name="pivot">Найденная точка и интерполированная отметка.</param>
    ''' <returns>True, если пересечение найдено рядом с предыдущим пикетом.</returns>
    Public Shared Function TryGetDefiningPivot(ByVal alignment As Alignment,
                                               ByVal axis As Dwg.Entities.DwgLine,
                                               ByVal referenceStation As Double,
                                               ByRef station As Double,
                                               ByRef pivot As Cad.Foundation.Vector3D) As Boolean
        ' Same as the offset variant with offset zero, so the crossing is searched on the
        ' alignment centreline itself.
        Return TryGetDefiningPivotAtOffset(alignment, axis, referenceStation, 0.0R, station, pivot)
    End Function

    ''' <summary>
    ''' Finds where the axis segment crosses a copy of the alignment offset by alignmentOffset. When
    ''' the axis crosses more than once, it keeps the crossing whose refined station is nearest
    ''' referenceStation, which keeps the pivot from jumping to another bend. The outputs are
    ''' written only for an accepted candidate.
    ''' </summary>
    Public Shared Function TryGetDefiningPivotAtOffset(ByVal alignment As Alignment,
                                                       ByVal axis As Dwg.Entities.DwgLine,
                                                       ByVal referenceStation As Double,
                                                       ByVal alignmentOffset As Double,
                                                       ByRef station As Double,
                                                       ByRef pivot As Cad.Foundation.Vector3D) As Boolean

        If alignment Is Nothing OrElse axis Is Nothing OrElse axis.Length <= 0.0R OrElse
           Not IsFinite(referenceStation) OrElse Not IsFinite(alignmentOffset) Then

            Return False
        End If

        ' Builds the offset polyline used for the rough crossing search. Fewer than two vertices
        ' cannot form a segment, so the method gives up.
        Dim baseAlignmentPoly As Dwg.Entities.DwgPolyline = FuncAlignment.getPolylineOffsetByAlignment(alignment,
                                                                                                       alignmentOffset)

        If baseAlignmentPoly Is Nothing OrElse baseAlignmentPoly.Count < 2 Then

            Return False
        End If

        Dim baseAlignment As New Cad.Foundation.Polyline3D()

        baseAlignmentPoly.GetPolyline(baseAlignment)

        ' Rough crossings between the polyline and the straight axis in plan. They only serve as
        ' starting points for the exact crossing with the offset curve.
        Dim intersectionPoints = Cad.Foundation.PolylineExtentions.GetIntersections(baseAlignment,
                                                                                    axis.StartPoint.Pos,
                                                                                    axis.EndPoint.Pos)

        If intersectionPoints Is Nothing Then

            Return False
        End If

        Dim bestDistance As Double = Double.MaxValue
        Dim hasCandidate As Boolean = False

        For Each intersectionPoint In intersectionPoints

            Dim intersectionStation As Double = 0.0R
            Dim intersectionOffset As Double = 0.0R

            ' PosToStaOffset turns each rough crossing into a starting station. Its offset output
            ' is discarded, because refinement works at alignmentOffset.
            If Not alignment.Plan.CompoundLine.PosToStaOffset(intersectionPoint,
                                                              intersectionStation,
                                                              intersectionOffset) Then
                Continue For
            End If

            Dim refinedStation As Double = intersectionStation
            Dim exactPoint As Cad.Foundation.Vector2D

            ' Refinement moves the station along the offset curve until the curve point lies on
            ' the axis segment. Crossings that do not converge, or that land outside the segment,
            ' are skipped.
            If Not TryRefineIntersectionStation(alignment,
                                                axis,
                                                alignmentOffset,
                                                refinedStation,
                                                exactPoint) Then
                Continue For
            End If

            Dim distance As Double = Math.Abs(refinedStation - referenceStation)

            ' The comparison is strict, so on equal distance the earlier crossing is kept.
            If distance >= bestDistance Then
                Continue For
            End If

            ' The pivot elevation is read from the axis at the crossing, not from the alignment
            ' profile. A candidate with an unusable elevation is skipped and does not block later
            ' ones.
            Dim pivotElevation As Double = InterpolateAxisElevation(axis, exactPoint)

            If Not IsFinite(pivotElevation) Then
                Continue For
            End If

            bestDistance = distance
            station = refinedStation
            pivot = New Cad.Foundation.Vector3D(exactPoint.X, exactPoint.Y, pivotElevation)
            hasCandidate = True

        Next

        Return hasCandidate

    End Function

    ''' <summary>
    ''' Уточняет пикет последующей определяющей оси по пересечению с линией опоры.
    ''' </summary>
    ''' <param name="alignment">Трасса проекта.</param>
    ''' <param name="axis">Пространственная определяющая ось.</param>
    ''' <param name="seedStation">Пикет прямолинейной оценки следующей оси.</param>
    ''' <param name="station">Найденный уточненный пикет.</param>
    ''' <param name="pivot">Найденное пересечение и отметка оси.</param>
    ''' <returns>True, если пересечение с линией опоры найдено.</returns>
    Public Shared Function TryGetSupportLineStation(ByVal alignment As Alignment,
                                                    ByVal axis As Dwg.Entities.DwgLine,
                                                    ByVal seedStation As Double,
                                                    ByRef station As Double,
                                                    ByRef pivot As Cad.Foundation.Vector3D) As Boolean

        ' Rejects a missing or zero-length axis, a non-finite seed, and non-finite axis ends
        ' before refinement.
        If alignment Is Nothing OrElse axis Is Nothing OrElse axis.Length <= 0.0R OrElse
           Not IsFinite(seedStation) OrElse
           Not IsFinite(axis.StartPoint.X) OrElse Not IsFinite(axis.StartPoint.Y) OrElse
           Not IsFinite(axis.EndPoint.X) OrElse Not IsFinite(axis.EndPoint.Y) Then

            Return False
        End If

        Dim refinedStation As Double = seedStation
        Dim exactPoint As Cad.Foundation.Vector2D

        ' Unlike the intersection search, this one starts from the caller's seed on the
        ' centreline. It treats the axis as an infinite line, so the crossing may lie beyond the
        ' axis ends.
        If Not TryRefineSupportLineStation(alignment,
                                           axis,
                                           seedStation,
                                           refinedStation,
                                           exactPoint) Then
            Return False
        End If

        ' The elevation comes from the axis at the crossing. A NaN here makes the whole call fail.
        Dim pivotElevation As Double = InterpolateAxisElevation(axis, exactPoint)

        If Not IsFinite(pivotElevation) Then
            Return False
        End If

        station = refinedStation
        pivot = New Cad.Foundation.Vector3D(exactPoint.X, exactPoint.Y, pivotElevation)

        Return True

    End Function

    ''' <summary>
    ''' Смещает обе точки пространственной определяющей оси без изменения её отметок.
    ''' </summary>
    ''' <param name="axis">Исходная определяющая ось.</param>
    ''' <param name="delta">Смещение в плоскости проекта.</param>
    ''' <returns>Смещённая определяющая ось.</returns>
    Public Shared Function CreateTranslatedSupportAxis(ByVal axis As Dwg.Entities.DwgLine,
                                                       ByVal delta As Cad.Foundation.Vector2D) As Dwg.Entities.DwgLine

        ' Rejects a missing or zero-length axis and a non-finite shift before copying.
        If axis Is Nothing OrElse axis.Length <= 0.0R OrElse
           Not IsFinite(delta.X) OrElse Not IsFinite(delta.Y) Then

            Throw New ArgumentOutOfRangeException("Ось и смещение должны быть заданы конечными значениями.")
        End If

        ' A new line is returned and the input axis is not modified. Only X and Y move, so each
        ' end keeps its own elevation.
        Return New Dwg.Entities.DwgLine() With {
            .StartPoint = New Cad.Foundation.Vector3D(axis.StartPoint.X + delta.X,
                                                      axis.StartPoint.Y + delta.Y,
                                                      axis.StartPoint.Z),
            .EndPoint = New Cad.Foundation.Vector3D(axis.EndPoint.X + delta.X,
                                                    axis.EndPoint.Y + delta.Y,
                                                    axis.EndPoint.Z)}

    End Function

    ''' <summary>
    ''' Возвращает угол направления трассы на заданном пикете.
    ''' </summary>
    ''' <param name="alignment">Трасса проекта.</param>
    ''' <param name="station">Пикет точки.</param>
    ''' <returns>Угол направления трассы в радианах.</returns>
    Public Shared Function GetTangentAngle(ByVal alignment As Alignment,
                                           ByVal station As Double) As Double

        If alignment Is Nothing OrElse Not IsFinite(station) Then
            Throw New ArgumentOutOfRangeException("station")
        End If

        Dim tangentStart As Cad.Foundation.Vector2D
        Dim tangentEnd As Cad.Foundation.Vector2D

        ' The library returns two points along the alignment direction at the station, and the
        ' tangent angle is the direction from the first to the second.
        If Not Cad.Foundation.CompoundLineExtentions.GetTangentPosition(alignment.Plan.CompoundLine,
                                                                       station,
                                                                       tangentStart,
                                                                       tangentEnd) Then
            Throw New InvalidOperationException("Не удалось определить направление трассы в точке определяющей опоры.")
        End If

        Dim deltaX As Double = tangentEnd.X - tangentStart.X
        Dim deltaY As Double = tangentEnd.Y - tangentStart.Y

        ' If the two tangent points coincide (the sum |dx| + |dy| is within 1e-9), the direction
        ' is undefined. This is treated as an error, not a zero angle.
        If Math.Abs(deltaX) + Math.Abs(deltaY) <= 0.000000001R Then
            Throw New InvalidOperationException("Направление трассы в точке определяющей опоры не определено.")
        End If

        Return Math.Atan2(deltaY, deltaX)

    End Function

    ''' <summary>
    ''' Projects the plan point onto the axis line and interpolates Z linearly by the projection
    ''' parameter. The parameter is not clamped, so points beyond the ends are extrapolated. A
    ''' degenerate axis returns NaN, which callers treat as rejection.
    ''' </summary>
    Private Shared Function InterpolateAxisElevation(ByVal axis As Dwg.Entities.DwgLine,
                                                     ByVal point As Cad.Foundation.Vector2D) As Double

        Dim axisDeltaX As Double = axis.EndPoint.X - axis.StartPoint.X
        Dim axisDeltaY As Double = axis.EndPoint.Y - axis.StartPoint.Y
        Dim axisLengthSquared As Double = axisDeltaX * axisDeltaX +
                                          axisDeltaY * axisDeltaY

        If axisLengthSquared <= 0.000000000001R Then
            Return Double.NaN
        End If

        ' normalizedPosition is 0 at the start and 1 at the end. For example, start Z 10 and end Z
        ' 12 give 11 at the midpoint. Axes from CreateDefiningSupportAxis are level, so they
        ' always return their common Z.
        Dim normalizedPosition As Double = ((point.X - axis.StartPoint.X) * axisDeltaX +
                                            (point.Y - axis.StartPoint.Y) * axisDeltaY) /
                                           axisLengthSquared

        Return axis.StartPoint.Z +
               (axis.EndPoint.Z - axis.StartPoint.Z) * normalizedPosition

    End Function

    ''' <summary>
    ''' Runs one-dimensional Newton iteration on station, with a fixed alignmentOffset, to put the
    ''' offset-curve point on the axis line. It then requires the point to lie within the axis
    ''' segment, allowing a tiny tolerance. station is updated in place and exactPoint is set only
    ''' on success.
    ''' </summary>
    Private Shared Function TryRefineIntersectionStation(ByVal alignment As Alignment,
                                                         ByVal axis As Dwg.Entities.DwgLine,
                                                         ByVal alignmentOffset As Double,
                                                         ByRef station As Double,
                                                         ByRef exactPoint As Cad.Foundation.Vector2D) As Boolean

        Dim axisDeltaX As Double = axis.EndPoint.X - axis.StartPoint.X
        Dim axisDeltaY As Double = axis.EndPoint.Y - axis.StartPoint.Y
        Dim axisLengthSquared As Double = axisDeltaX * axisDeltaX +
                                          axisDeltaY * axisDeltaY

        If axisLengthSquared <= 0.000000000001R OrElse
           Not IsFinite(axisLengthSquared) Then
            Return False
        End If

        Dim axisLength As Double = Math.Sqrt(axisLengthSquared)

        For iteration As Integer = 0 To 11

            Dim point As Cad.Foundation.Vector2D = Nothing

            If Not alignment.Plan.CompoundLine.StaOffsetToPos(station, alignmentOffset, point) Then
                Return False
            End If

            ' The criterion is the cross product of the axis vector with (point − start). Divided
            ' by the axis length, it gives the signed perpendicular distance of the point from the
            ' axis line, and it is zero on the line.
            Dim criterion As Double = axisDeltaX * (point.Y - axis.StartPoint.Y) -
                                      axisDeltaY * (point.X - axis.StartPoint.X)

            ' Converged within 1e-6 of the line, so the convergence test comes before any
            ' derivative work. A seed already on the line returns on the first pass.
            If Math.Abs(criterion) / axisLength <= 0.000001R Then
                Dim projection As Double = ((point.X - axis.StartPoint.X) * axisDeltaX +
                                            (point.Y - axis.StartPoint.Y) * axisDeltaY) /
                                           axisLengthSquared

                ' Rejects crossings beyond the segment ends: the projection parameter must lie in
                ' [0, 1], allowing ±1e-6.
                If projection < -0.000001R OrElse projection > 1.000001R Then
                    Return False
                End If

                exactPoint = point
                Return IsFinite(point.X) AndAlso
                       IsFinite(point.Y)
            End If

            ' The difference step scales with the station magnitude but stays between 0.0001 and
            ' 0.01. For example, station 1000 gives 1e-4, and station 1e6 gives 0.1, which is
            ' capped at 0.01.
            Dim stationStep As Double = Math.Max(0.0001R,
                                                 Math.Min(0.01R,
                                                          Math.Abs(station) * 0.0000001R))
            Dim beforeStationPos As Cad.Foundation.Vector2D = Nothing
            Dim afterStationPos As Cad.Foundation.Vector2D = Nothing

            If Not alignment.Plan.CompoundLine.StaOffsetToPos(station - stationStep,
                                                              alignmentOffset,
                                                              beforeStationPos) OrElse
               Not alignment.Plan.CompoundLine.StaOffsetToPos(station + stationStep,
                                                              alignmentOffset,
                                                              afterStationPos) Then
                Return False
            End If

            Dim beforeCriterion As Double = axisDeltaX * (beforeStationPos.Y - axis.StartPoint.Y) -
                                            axisDeltaY * (beforeStationPos.X - axis.StartPoint.X)
            Dim afterCriterion As Double = axisDeltaX * (afterStationPos.Y - axis.StartPoint.Y) -
                                           axisDeltaY * (afterStationPos.X - axis.StartPoint.X)
            Dim criterionDerivative As Double =
                (afterCriterion - beforeCriterion) / (2.0R * stationStep)

            ' A near-zero derivative means the curve runs along the axis near this station, so a
            ' Newton step would be huge or undefined.
            If Math.Abs(criterionDerivative) <= 0.000000001R Then
                Return False
            End If

            Dim stationStepValue As Double = criterion / criterionDerivative
            If Not IsFinite(stationStepValue) Then
                Return False
            End If
            ' Limits each step to 100 station units, so one poor derivative cannot throw the
            ' estimate far along the alignment.
            If Math.Abs(stationStepValue) > 100.0R Then
                stationStepValue = Math.Sign(stationStepValue) * 100.0R
            End If

            station -= stationStepValue
            If Not IsFinite(station) Then
                Return False
            End If

        Next

        ' Twelve iterations without reaching the tolerance count as failure.
        Return False

    End Function

    ''' <summary>
    ''' Runs one-dimensional Newton iteration on station along the centreline (offset 0) toward the
    ''' infinite axis line. It does not check the axis extent, and it fails once the estimate drifts
    ''' more than 1000 station units from seedStation.
    ''' </summary>
    Private Shared Function TryRefineSupportLineStation(ByVal alignment As Alignment,
                                                      ByVal axis As Dwg.Entities.DwgLine,
                                                      ByVal seedStation As Double,
                                                      ByRef station As Double,
                                                      ByRef exactPoint As Cad.Foundation.Vector2D) As Boolean

        Dim axisDeltaX As Double = axis.EndPoint.X - axis.StartPoint.X
        Dim axisDeltaY As Double = axis.EndPoint.Y - axis.StartPoint.Y
        Dim axisLengthSquared As Double = axisDeltaX * axisDeltaX +
                                          axisDeltaY * axisDeltaY

        If axisLengthSquared <= 0.000000000001R OrElse
           Not IsFinite(axisLengthSquared) Then
            Return False
        End If

        Dim axisLength As Double = Math.Sqrt(axisLengthSquared)

        For iteration As Integer = 0 To 11

            Dim point As Cad.Foundation.Vector2D = Nothing

            If Not alignment.Plan.CompoundLine.StaOffsetToPos(station,
                                                              0.0R,
                                                              point) OrElse
               Not IsFinite(point.X) OrElse
               Not IsFinite(point.Y) Then
                Return False
            End If

            ' Same scaled step as the intersection refinement, limited to 0.0001–0.01.
            Dim stationStep As Double = Math.Max(0.0001R,
                                                 Math.Min(0.01R,
                                                          Math.Abs(station) * 0.0000001R))
            Dim beforeStationPos As New Cad.Foundation.Vector2D()
            Dim afterStationPos As New Cad.Foundation.Vector2D()

            If Not alignment.Plan.CompoundLine.StaOffsetToPos(station - stationStep,
                                                              0.0R,
                                                              beforeStationPos) OrElse
               Not alignment.Plan.CompoundLine.StaOffsetToPos(station + stationStep,
                                                              0.0R,
                                                              afterStationPos) Then
                Return False
            End If

            Dim criterion As Double = axisDeltaX * (point.Y - axis.StartPoint.Y) -
                                      axisDeltaY * (point.X - axis.StartPoint.X)
            Dim beforeCriterion As Double = axisDeltaX * (beforeStationPos.Y - axis.StartPoint.Y) -
                                            axisDeltaY * (beforeStationPos.X - axis.StartPoint.X)
            Dim afterCriterion As Double = axisDeltaX * (afterStationPos.Y - axis.StartPoint.Y) -
                                           axisDeltaY * (afterStationPos.X - axis.StartPoint.X)
            Dim criterionDerivative As Double =
                (afterCriterion - beforeCriterion) / (2.0R * stationStep)

            ' The derivative is validated before the convergence test here. It is normalised by
            ' the axis length, so it measures how fast the perpendicular distance changes per unit
            ' of station, that is, the sine of the crossing angle. A crossing almost along the
            ' axis fails even when the seed already lies on the line.
            If Not IsFinite(criterionDerivative) OrElse
               Math.Abs(criterionDerivative) / axisLength <= 0.00000001R Then
                Return False
            End If

            ' Converged when the point lies within 1e-6 of the axis line.
            If Math.Abs(criterion) / axisLength <= 0.000001R Then
                exactPoint = point
                Return True
            End If

            Dim stationStepValue As Double = criterion / criterionDerivative
            If Not IsFinite(stationStepValue) Then
                Return False
            End If
            ' Each step is limited to 100 station units, as in the intersection refinement.
            If Math.Abs(stationStepValue) > 100.0R Then
                stationStepValue = Math.Sign(stationStepValue) * 100.0R
            End If

            station -= stationStepValue
            ' The 1000-unit limit around the seed keeps the search from settling on a distant
            ' crossing on another part of the alignment.
            If Not IsFinite(station) OrElse Math.Abs(station - seedStation) > 1000.0R Then
                Return False
            End If

        Next

        Return False

    End Function

    ''' <summary>
    ''' Folds an angle in degrees into (−90, 90], so directions that differ by 180 degrees give the
    ''' same value. VB Mod keeps the sign of the dividend, which is why both ends are corrected. For
    ''' example, 135 gives −45, −100 gives 80, and 200 gives 20.
    ''' </summary>
    Private Shared Function NormalizeUndirectedDegrees(ByVal value As Double) As Double

        Dim result As Double = value Mod 180.0R

        If result > 90.0R Then
            result -= 180.0R
        End If

        If result <= -90.0R Then
            result += 180.0R
        End If

        Return result

    End Function

    ''' <summary>
    ''' Euclidean plan distance. Only the final acceptance test of the projection refinement uses
    ''' it.
    ''' </summary>
    Private Shared Function Distance2D(ByVal first As Cad.Foundation.Vector2D,
                                       ByVal second As Cad.Foundation.Vector2D) As Double

        Dim deltaX As Double = second.X - first.X
        Dim deltaY As Double = second.Y - first.Y

        Return Math.Sqrt(deltaX * deltaX + deltaY * deltaY)

    End Function

    ''' <summary>
    ''' A value is finite when it is neither NaN nor ±infinity. Every guard in the class is built on
    ''' this test.
    ''' </summary>
    Private Shared Function IsFinite(ByVal value As Double) As Boolean

        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)

    End Function

End Class

''' <summary>
''' Read-only result of ResolveRotatedSupportGaps. It holds both final gaps, which are non-negative,
''' and the common station shift, which already carries the traversal sign.
''' </summary>
Friend NotInheritable Class BridgeRotatedSupportGaps

    Friend Sub New(ByVal leftGap As Double,
                   ByVal rightGap As Double,
                   ByVal commonStationShift As Double)
        Me.LeftGap = leftGap
        Me.RightGap = rightGap
        Me.CommonStationShift = commonStationShift
    End Sub

    Friend ReadOnly Property LeftGap As Double
    Friend ReadOnly Property RightGap As Double
    Friend ReadOnly Property CommonStationShift As Double

End Class
