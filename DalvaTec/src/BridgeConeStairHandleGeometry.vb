' Plan geometry helpers for stair handles. They project a cursor onto a forward ray or onto the
' nearest point of a polyline, check that a polyline or a two-point direction has usable length,
' and place the direction handle beyond the lower point. Lengths and distances use X and Y only; Z
' is carried from the anchor or interpolated along a segment. Lengths use a scaled hypotenuse so
' squaring large coordinates does not overflow. Anything not longer than Tolerance counts as
' degenerate. The Has and Try methods return False for bad input, while the projection and
' direction methods throw InvalidDataException.
Imports System.IO

Friend NotInheritable Class BridgeConeStairHandleGeometry
    Private Const Tolerance As Double = 0.00000001
    ''' <summary>
    ''' The direction handle sits beyond the lower point by 15% of the direction length, clamped to
    ''' the range 0.5 to 1.5.
    ''' </summary>
    Private Const MinimumDirectionReserve As Double = 0.5
    Private Const MaximumDirectionReserve As Double = 1.5
    Private Const DirectionReserveFactor As Double = 0.15

    Private Sub New()
    End Sub

    ''' <summary>
    ''' Returns False with a default point and zero station for non-finite points, a ray shorter
    ''' than Tolerance, or a cursor at or behind the anchor. Example: anchor (0, 0, 2), rayPoint (2,
    ''' 0), cursor (5, 3) gives station 5 and projected (5, 0, 2).
    ''' </summary>
    Friend Shared Function TryProjectForwardRay(anchor As BridgeConeDesignPoint,
                                                rayPoint As BridgeConeDesignPoint,
                                                cursor As BridgeConeDesignPoint,
                                                ByRef projected As BridgeConeDesignPoint,
                                                ByRef station As Double) As Boolean
        projected = New BridgeConeDesignPoint()
        station = 0.0R
        If Not IsFinitePlanPoint(anchor) OrElse Not IsFinitePlanPoint(rayPoint) OrElse Not IsFinitePlanPoint(cursor) Then
            Return False
        End If
        Dim dx As Double = rayPoint.X - anchor.X
        Dim dy As Double = rayPoint.Y - anchor.Y
        Dim length As Double = Length2D(dx, dy)
        If Not IsFinite(length) OrElse length <= Tolerance Then
            Return False
        End If
        Dim ux As Double = dx / length
        Dim uy As Double = dy / length
        ' Signed distance of the cursor along the unit ray direction; negative values lie behind
        ' the anchor.
        station = (cursor.X - anchor.X) * ux + (cursor.Y - anchor.Y) * uy
        If Not IsFinite(station) OrElse station <= Tolerance Then
            station = 0.0R
            Return False
        End If
        projected = New BridgeConeDesignPoint(anchor.X + ux * station,
                                              anchor.Y + uy * station,
                                              anchor.Z)
        ' The final check catches an anchor-plus-offset that overflows to infinity.
        Return IsFinitePlanPoint(projected)
    End Function

    ''' <summary>
    ''' Returns the closest point in plan over all segments, with Z interpolated along the chosen
    ''' segment. Segments shorter than Tolerance are skipped. On equal distances the earlier segment
    ''' wins because the comparison is strict.
    ''' </summary>
    Friend Shared Function ProjectToPolyline(cursor As BridgeConeDesignPoint,
                                             path As IEnumerable(Of BridgeConeDesignPoint)) As BridgeConeDesignPoint
        If path Is Nothing Then
            Throw New InvalidDataException("Полная бровка готовой поверхности не задана.")
        End If
        If Not IsFinitePlanPoint(cursor) Then
            Throw New InvalidDataException("Точка проекции содержит недопустимые координаты.")
        End If
        Dim points As New List(Of BridgeConeDesignPoint)(path)
        If Not (points.Count >= 2 AndAlso Not points.Exists(Function(value) Not IsFinitePoint(value))) Then
            Throw New InvalidDataException("Полная бровка готовой поверхности недопустима.")
        End If
        If Not HasUsablePolyline(points) Then
            Throw New InvalidDataException("Полная бровка готовой поверхности имеет нулевую длину.")
        End If
        Dim bestDistance As Double = Double.PositiveInfinity
        Dim bestPoint As BridgeConeDesignPoint = Nothing
        Dim hasPoint As Boolean = False
        ' Example: segment (0, 0, 0)–(10, 0, 10) and cursor (4, 3). scale is 4, scaledStation is
        ' 1, which is below 10/4, so segmentStation is 4. fraction is 0.4, the candidate is (4, 0,
        ' 4) and its distance is 3.
        For index As Integer = 1 To points.Count - 1
            Dim start As BridgeConeDesignPoint = points(index - 1)
            Dim finish As BridgeConeDesignPoint = points(index)
            Dim dx As Double = finish.X - start.X
            Dim dy As Double = finish.Y - start.Y
            Dim length As Double = Length2D(dx, dy)
            If Not IsFinite(length) OrElse length <= Tolerance Then
                Continue For
            End If
            Dim ux As Double = dx / length
            Dim uy As Double = dy / length
            ' Масштабируем относительно наибольшей координаты курсора и начала сегмента, чтобы вычисления оставались конечными при больших координатах.
            Dim scale As Double = Math.Max(1.0R, Math.Max(Math.Max(Math.Abs(cursor.X), Math.Abs(cursor.Y)),
                                                       Math.Max(Math.Abs(start.X), Math.Abs(start.Y))))
            Dim scaledStation As Double = (cursor.X / scale - start.X / scale) * ux +
                                           (cursor.Y / scale - start.Y / scale) * uy
            Dim segmentStation As Double
            ' Clamps the projection to the segment: before the start it snaps to the start point,
            ' past the end to the finish point. The comparison is made in scaled units.
            If scaledStation <= 0.0R Then
                segmentStation = 0.0R
            ElseIf scaledStation >= length / scale Then
                segmentStation = length
            Else
                segmentStation = scaledStation * scale
            End If
            ' Z is interpolated by the plan fraction, so vertical change follows plan distance
            ' along the segment.
            Dim fraction As Double = segmentStation / length
            Dim candidate As New BridgeConeDesignPoint(start.X + ux * segmentStation,
                                                       start.Y + uy * segmentStation,
                                                       start.Z + (finish.Z - start.Z) * fraction)
            If Not IsFinitePoint(candidate) Then
                Continue For
            End If
            Dim distance As Double = Distance2D(cursor, candidate)
            If Not hasPoint OrElse distance < bestDistance Then
                hasPoint = True
                bestDistance = distance
                bestPoint = candidate
            End If
        Next
        ' HasUsablePolyline has already passed, so this is reached only if every candidate came
        ' out non-finite.
        If Not hasPoint Then
            Throw New InvalidDataException("Полная бровка готовой поверхности имеет нулевую длину.")
        End If
        Return bestPoint
    End Function

    ''' <summary>
    ''' True when there are at least two points, all of them finite including Z, and at least one
    ''' consecutive pair lies more than Tolerance apart in plan. Repeated vertices are allowed.
    ''' </summary>
    Friend Shared Function HasUsablePolyline(path As IEnumerable(Of BridgeConeDesignPoint)) As Boolean
        If path Is Nothing Then
            Return False
        End If
        Dim points As New List(Of BridgeConeDesignPoint)(path)
        If Not (points.Count >= 2 AndAlso Not points.Exists(Function(value) Not IsFinitePoint(value))) Then
            Return False
        End If
        For index As Integer = 1 To points.Count - 1
            If HasUsableDirection(points(index - 1), points(index)) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' A non-throwing counterpart of RequireDirectionLength. Z is ignored.
    ''' </summary>
    Friend Shared Function HasUsableDirection(upper As BridgeConeDesignPoint,
                                              lower As BridgeConeDesignPoint) As Boolean
        If Not IsFinitePlanPoint(upper) OrElse Not IsFinitePlanPoint(lower) Then
            Return False
        End If
        Dim length As Double = Length2D(lower.X - upper.X, lower.Y - upper.Y)
        Return IsFinite(length) AndAlso length > Tolerance
    End Function

    Friend Shared Function DirectionLength(upper As BridgeConeDesignPoint,
                                           lower As BridgeConeDesignPoint) As Double
        Return RequireDirectionLength(upper, lower)
    End Function

    ''' <summary>
    ''' Example: upper (0, 0) and lower (4, 0) give length 4 and reserve 0.6, so the handle is at
    ''' (4.6, 0). A length of 20 is clamped to 1.5 and a length of 2 is raised to 0.5.
    ''' </summary>
    Friend Shared Function DirectionHandlePoint(upper As BridgeConeDesignPoint,
                                                lower As BridgeConeDesignPoint) As BridgeConeDesignPoint
        Dim dx As Double = lower.X - upper.X
        Dim dy As Double = lower.Y - upper.Y
        Dim length As Double = RequireDirectionLength(upper, lower)
        Dim reserve As Double = Math.Max(MinimumDirectionReserve,
            Math.Min(MaximumDirectionReserve, length * DirectionReserveFactor))
        Return New BridgeConeDesignPoint(lower.X + dx / length * reserve,
                                         lower.Y + dy / length * reserve,
                                         lower.Z)
    End Function

    ''' <summary>
    ''' Angle counterclockwise from +X in the range -π to π. The call above only rejects a
    ''' degenerate or non-finite direction.
    ''' </summary>
    Friend Shared Function DirectionRadians(upper As BridgeConeDesignPoint,
                                            lower As BridgeConeDesignPoint) As Double
        RequireDirectionLength(upper, lower)
        Return Math.Atan2(lower.Y - upper.Y, lower.X - upper.X)
    End Function

    Private Shared Function RequireDirectionLength(upper As BridgeConeDesignPoint,
                                                   lower As BridgeConeDesignPoint) As Double
        If Not IsFinitePlanPoint(upper) OrElse Not IsFinitePlanPoint(lower) Then
            Throw New InvalidDataException("Направление лестницы содержит недопустимые координаты.")
        End If
        Dim length As Double = Length2D(lower.X - upper.X, lower.Y - upper.Y)
        If Not IsFinite(length) OrElse length <= Tolerance Then
            Throw New InvalidDataException("Направление лестницы имеет нулевую длину.")
        End If
        Return length
    End Function

    ''' <summary>
    ''' Normalizes by the largest absolute coordinate, never below 1, then scales back. Small
    ''' coordinates are therefore compared unscaled.
    ''' </summary>
    Private Shared Function Distance2D(first As BridgeConeDesignPoint,
                                       second As BridgeConeDesignPoint) As Double
        ' Сравниваем кандидатов после нормирования, чтобы расстояние оставалось конечным в экстремальных СК-координатах.
        Dim scale As Double = Math.Max(1.0R, Math.Max(Math.Max(Math.Abs(first.X), Math.Abs(first.Y)),
                                                   Math.Max(Math.Abs(second.X), Math.Abs(second.Y))))
        Dim dx As Double = first.X / scale - second.X / scale
        Dim dy As Double = first.Y / scale - second.Y / scale
        Return scale * Math.Sqrt(dx * dx + dy * dy)
    End Function

    ''' <summary>
    ''' Returns 0 when both components are zero, avoiding 0/0. Otherwise (3, 4) gives scale 4 and
    ''' 4·√(0.5625 + 1) = 5.
    ''' </summary>
    Private Shared Function Length2D(dx As Double, dy As Double) As Double
        Dim scale As Double = Math.Max(Math.Abs(dx), Math.Abs(dy))
        If scale = 0.0R Then
            Return 0.0R
        End If
        Return scale * Math.Sqrt((dx / scale) ^ 2.0R + (dy / scale) ^ 2.0R)
    End Function

    ''' <summary>
    ''' Also requires a finite Z; polyline vertices need it because their Z is interpolated, while
    ''' cursors and rays are checked in plan only.
    ''' </summary>
    Private Shared Function IsFinitePoint(value As BridgeConeDesignPoint) As Boolean
        Return IsFinitePlanPoint(value) AndAlso IsFinite(value.Z)
    End Function

    Private Shared Function IsFinitePlanPoint(value As BridgeConeDesignPoint) As Boolean
        Return IsFinite(value.X) AndAlso IsFinite(value.Y)
    End Function

    Private Shared Function IsFinite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function
End Class
