' Computes lengths, points and parameter ranges of plan curves in model space: straight segments,
' circular arcs, and polylines whose segments may be bulge arcs. Each curve is mapped onto a
' common parameter from 0 to 1 that is proportional to arc length. Length and Evaluate dispatch on
' the primitive type, and the polyline paths share PolylineLengths, whose per-segment array also
' drives ParameterSegments, so a range reported for a segment matches the points Evaluate returns
' on it. CreateBulgeArc turns a chord, plane normal and bulge into the center, start vector,
' perpendicular vector and sweep held by ProjectionPlanBulgeArcGeometry. Bad inputs raise argument
' exceptions, while any non-finite derived value raises InvalidOperationException, with scaling in
' lengths, sums and bulge formulas to avoid intermediate overflow.
Option Strict On
Option Explicit On

Imports System.Collections.ObjectModel

Namespace DrawingCore

    ''' <summary>
    ''' Отображение полилинии на общий параметр 0..1, чтобы по точке на двумерной проекции восстановить
    ''' продолжение линии в пространстве, а не линейную интерполяцию между узлами уже сегментированной линии.
    ''' Индексы, а не координаты промежуточной плоской геометрии, связывают отсечку с точкой исходной
    ''' трёхмерной линии: на кривизне координата не однозначна в одной точке плана.
    ''' </summary>
    Friend NotInheritable Class ProjectionPlanCurveParameterSegment

        ''' <summary>
        ''' Stores the values without checking them; ParameterSegments builds each instance with
        ''' start strictly below end, both within 0..1, and skips zero-length segments, so
        ''' consecutive indices can jump.
        ''' </summary>
        Friend Sub New(ByVal sourceSegmentIndex As Integer, ByVal startParameter As Double,
                ByVal endParameter As Double)
            _SourceSegmentIndex = sourceSegmentIndex
            _StartParameter = startParameter
            _EndParameter = endParameter
        End Sub

        ''' <summary>
        ''' Index of the segment's first vertex in the polyline's vertex list; for a closed polyline
        ''' the last index is the closing segment back to vertex 0.
        ''' </summary>
        Public ReadOnly Property SourceSegmentIndex As Integer
        Public ReadOnly Property StartParameter As Double
        Public ReadOnly Property EndParameter As Double

    End Class

    ''' <summary>Трёхмерная дуга, остающаяся дугой при любом повороте вида.</summary>
    Friend NotInheritable Class ProjectionPlanBulgeArcGeometry

        ''' <summary>
        ''' Holds the result of CreateBulgeArc without checks: WorldU runs from the center to the
        ''' first chord point, so its length is the radius, WorldV is normal × WorldU, and Sweep is
        ''' the signed angle 4·atan(bulge), negative for a negative bulge.
        ''' </summary>
        Friend Sub New(ByVal center As ModelPoint3, ByVal worldU As ModelPoint3, ByVal worldV As ModelPoint3,
                ByVal sweep As Double)
            _Center = center
            _WorldU = worldU
            _WorldV = worldV
            _Sweep = sweep
        End Sub

        Friend ReadOnly Property Center As ModelPoint3
        Friend ReadOnly Property WorldU As ModelPoint3
        Friend ReadOnly Property WorldV As ModelPoint3
        Friend ReadOnly Property Sweep As Double

    End Class

    ''' <summary>
    ''' Проверяемая геометрия кривых плановой проекции. Расстояние и параметризация принадлежат проекционному
    ''' слою, чтобы построение дуг, их отображение и выборки якорных линий трёхмерной модели
    ''' не переписывали одну математику в трёх местах.
    ''' </summary>
    Friend NotInheritable Class ProjectionPlanCurveGeometry

        ''' <summary>
        ''' The private constructor leaves only the shared members usable.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Chord length for a line, radius × |sweep| for an arc, and the compensated sum of segment
        ''' lengths for a polyline; any other primitive type raises ArgumentException.
        ''' </summary>
        Friend Shared Function Length(ByVal primitive As ProjectionPlanPrimitive) As Double
            If primitive Is Nothing Then Throw New ArgumentNullException(NameOf(primitive))

            Dim line As ProjectionPlanLinePrimitive = TryCast(primitive, ProjectionPlanLinePrimitive)
            If line IsNot Nothing Then Return Distance(line.A, line.B)

            Dim arc As ProjectionPlanArcPrimitive = TryCast(primitive, ProjectionPlanArcPrimitive)
            If arc IsNot Nothing Then
                ' Example: radius 2 and sweep −π/2 give length π; a zero radius or sweep yields
                ' zero, which is rejected on the next check.
                Dim arcLength = RequireDerivedFinite(arc.Radius * Math.Abs(arc.SweepAngleRadians),
                                                     "Длина дуги не представима конечным числом.")
                If arcLength <= 0.0 Then Throw New InvalidOperationException("Длина дуги не представима положительным числом.")
                Return arcLength
            End If

            Dim polyline As ProjectionPlanPolylinePrimitive = TryCast(primitive, ProjectionPlanPolylinePrimitive)
            If polyline IsNot Nothing Then Return PolylineLength(polyline)
            Throw New ArgumentException("Тип кривой плана не поддерживается.", NameOf(primitive))
        End Function

        ''' <summary>
        ''' Maps a parameter in the closed range 0..1 to a point, proportionally to length along the
        ''' curve, so 0.5 is the middle of the length; NaN, infinities and out-of-range values raise
        ''' before any type dispatch.
        ''' </summary>
        Friend Shared Function Evaluate(ByVal primitive As ProjectionPlanPrimitive, ByVal parameter As Double) As ModelPoint3
            If primitive Is Nothing Then Throw New ArgumentNullException(NameOf(primitive))
            If Not IsFinite(parameter) Then Throw New ArgumentException("Параметр кривой должен быть конечным числом.", NameOf(parameter))
            If parameter < 0.0 OrElse parameter > 1.0 Then Throw New ArgumentOutOfRangeException(NameOf(parameter))

            Dim line As ProjectionPlanLinePrimitive = TryCast(primitive, ProjectionPlanLinePrimitive)
            If line IsNot Nothing Then Return EvaluateLine(line.A, line.B, parameter)

            Dim arc As ProjectionPlanArcPrimitive = TryCast(primitive, ProjectionPlanArcPrimitive)
            If arc IsNot Nothing Then Return EvaluateArc(arc, parameter)

            Dim polyline As ProjectionPlanPolylinePrimitive = TryCast(primitive, ProjectionPlanPolylinePrimitive)
            If polyline IsNot Nothing Then Return EvaluatePolyline(polyline, parameter)
            Throw New ArgumentException("Тип кривой плана не поддерживается.", NameOf(primitive))
        End Function

        ''' <summary>
        ''' Обходит только сегменты ненулевой длины и пропускает нулевые между ними, чтобы цепочка
        ''' не рвалась на нулевых стыках, а последний сегмент заканчивался ровно на параметре 1.
        ''' </summary>
        Friend Shared Function ParameterSegments(ByVal source As ProjectionPlanPolylinePrimitive) _
            As IReadOnlyList(Of ProjectionPlanCurveParameterSegment)
            If source Is Nothing Then Throw New ArgumentNullException(NameOf(source))

            Dim lengths As Double() = Nothing
            Dim total = PolylineLengths(source, lengths)
            ' Finds the last segment with nonzero length so that its end can be forced to exactly
            ' 1, absorbing rounding in accumulated / total.
            Dim lastPositive = -1
            For index = 0 To lengths.Length - 1
                If lengths(index) <> 0.0 Then lastPositive = index
            Next

            Dim result As New List(Of ProjectionPlanCurveParameterSegment)()
            Dim accumulated = 0.0
            Dim correction = 0.0
            Dim start = 0.0
            For index = 0 To lengths.Length - 1
                If lengths(index) = 0.0 Then Continue For
                AddCompensated(accumulated, correction, lengths(index))
                ' Example: segment lengths [3, 0, 1] give total 4; segment 0 gets 0..0.75, segment
                ' 1 is skipped, and segment 2 gets 0.75..1.0, set to 1 because it is the last
                ' positive one.
                Dim [end] = If(index = lastPositive, 1.0, accumulated / total)
                ' Rejects an end that did not strictly advance, which would give an empty or
                ' reversed range, for instance when a tiny segment's share rounds to the same
                ' value as the previous end.
                If Not IsFinite([end]) OrElse [end] <= start OrElse [end] > 1.0 Then
                    Throw New InvalidOperationException("Диапазоны параметров полилинии не представимы конечными числами.")
                End If
                result.Add(New ProjectionPlanCurveParameterSegment(index, start, [end]))
                start = [end]
            Next
            Return New ReadOnlyCollection(Of ProjectionPlanCurveParameterSegment)(result)
        End Function

        ''' <summary>Строит трёхмерную дугу из хорды, нормали и выпуклости.</summary>
        Friend Shared Function CreateBulgeArc(ByVal first As ModelPoint3, ByVal last As ModelPoint3,
                                              ByVal normal As ModelPoint3,
                                              ByVal bulge As Double) As ProjectionPlanBulgeArcGeometry
            ' Caller-supplied points get ArgumentException; failures in the values derived below
            ' raise InvalidOperationException instead.
            ValidateInputPoint(first, NameOf(first))
            ValidateInputPoint(last, NameOf(last))
            ValidateInputPoint(normal, NameOf(normal))
            If Not IsFinite(bulge) Then Throw New ArgumentException("Bulge должен быть конечным числом.", NameOf(bulge))
            If bulge = 0.0 Then Throw New ArgumentOutOfRangeException(NameOf(bulge))
            ' Exact coordinate equality with no tolerance: a chord of any nonzero length passes
            ' this check.
            If SamePoint(first, last) Then Throw New ArgumentException("Дуга не может иметь нулевую хорду.", NameOf(last))

            Dim chord = SubtractDerived(last, first)
            Dim chordLength = VectorLength(chord.X, chord.Y, chord.Z)
            Dim axis = ScaleDerived(chord, 1.0 / chordLength)
            ' The perpendicular is normal × axis, so it has unit length only when the normal is a
            ' unit vector orthogonal to the chord; otherwise the center offset scales with it.
            Dim perpendicular = CrossDerived(normal, axis)
            Dim midpoint = ScaleDerived(AddDerived(first, last), 0.5)
            ' Signed distance from chord midpoint to center, c(1 − b²)/(4b). For c = 2 and b = 1
            ' it is 0, a semicircle centered on the midpoint; for b = 0.5 it is 2·0.75/2 = 0.75.
            Dim centerOffset = chordLength * (1.0 - bulge * bulge) / (4.0 * bulge)
            centerOffset = RequireDerivedFinite(centerOffset, "Центр дуги не представим конечными координатами.")
            Dim center = AddDerived(midpoint, ScaleDerived(perpendicular, centerOffset))
            ' Traced: first (0,0,0), last (2,0,0), normal (0,0,1) and bulge 1 give axis (1,0,0),
            ' perpendicular (0,1,0), center (1,0,0), WorldU (−1,0,0), WorldV (0,−1,0) and sweep π.
            Dim worldU = SubtractDerived(first, center)
            Dim worldV = CrossDerived(normal, worldU)
            Dim sweep = RequireDerivedFinite(4.0 * Math.Atan(bulge), "Угол дуги не представим конечным числом.")
            Return New ProjectionPlanBulgeArcGeometry(center, worldU, worldV, sweep)
        End Function

        ''' <summary>
        ''' Discards the per-segment array and keeps the total, which PolylineLengths has already
        ''' rejected if it is not positive.
        ''' </summary>
        Private Shared Function PolylineLength(ByVal source As ProjectionPlanPolylinePrimitive) As Double
            Dim segmentLengths As Double() = Nothing
            Return PolylineLengths(source, segmentLengths)
        End Function

        Private Shared Function EvaluatePolyline(ByVal source As ProjectionPlanPolylinePrimitive,
                                                 ByVal parameter As Double) As ModelPoint3
            ' Endpoints are returned exactly, without summing lengths; for a closed polyline,
            ' parameter 1 lands back on vertex 0.
            If parameter = 0.0 Then Return source.Vertices(0).Position
            If parameter = 1.0 Then
                Return If(source.Closed, source.Vertices(0).Position,
                          source.Vertices(source.Vertices.Count - 1).Position)
            End If

            Dim segmentLengths As Double() = Nothing
            Dim totalLength = PolylineLengths(source, segmentLengths)
            ' Example: segment lengths [3, 1] and parameter 0.5 give target 2; the first running
            ' sum, 3, reaches it, so the local parameter on segment 0 is 2/3.
            Dim targetLength = parameter * totalLength
            Dim accumulated = 0.0
            Dim correction = 0.0
            Dim lastPositive = -1
            For index = 0 To segmentLengths.Length - 1
                If segmentLengths(index) <> 0.0 Then lastPositive = index
            Next

            For index = 0 To segmentLengths.Length - 1
                Dim segmentLength = segmentLengths(index)
                If segmentLength = 0.0 Then Continue For
                Dim previous = accumulated
                AddCompensated(accumulated, correction, segmentLength)
                ' The last positive segment accepts the target even when rounding left accumulated
                ' slightly below it, so the loop cannot fall through; a local parameter of 1 or
                ' more then returns the next vertex.
                If targetLength <= accumulated OrElse index = lastPositive Then
                    ' The local parameter is linear in length along the segment, which matches
                    ' EvaluateBulge, whose parameter advances the arc's central angle uniformly.
                    Dim localParameter = (targetLength - previous) / segmentLength
                    If localParameter <= 0.0 Then Return source.Vertices(index).Position
                    Dim currentVertex = source.Vertices(index)
                    ' The modulo wraps the closing segment of a closed polyline back to vertex 0.
                    Dim nextVertex = source.Vertices((index + 1) Mod source.Vertices.Count)
                    If localParameter >= 1.0 Then Return nextVertex.Position
                    Return EvaluatePolylineSegment(currentVertex, nextVertex, source.PlaneNormal, localParameter)
                End If
            Next

            Throw New InvalidOperationException("Полилиния не содержит вычислимых сегментов.")
        End Function

        Private Shared Function PolylineLengths(ByVal source As ProjectionPlanPolylinePrimitive,
                                                ByRef lengths As Double()) As Double
            ' A closed polyline has one segment per vertex, including the closing one, and an open
            ' one has one fewer; an open polyline with a single vertex gives an empty array and a
            ' zero total, which raises below.
            Dim segmentCount = If(source.Closed, source.Vertices.Count, source.Vertices.Count - 1)
            ReDim lengths(segmentCount - 1)
            Dim total = 0.0
            Dim correction = 0.0

            For index = 0 To segmentCount - 1
                Dim currentVertex = source.Vertices(index)
                Dim nextVertex = source.Vertices((index + 1) Mod source.Vertices.Count)
                ' Coincident vertices leave a zero entry, which ParameterSegments and
                ' EvaluatePolyline skip; their bulge is ignored.
                If SamePoint(currentVertex.Position, nextVertex.Position) Then Continue For

                Dim chordLength = Distance(currentVertex.Position, nextVertex.Position)
                Dim segmentLength = chordLength
                ' A nonzero bulge on the segment's first vertex makes the segment an arc, whose
                ' length replaces the chord length.
                If currentVertex.Bulge <> 0.0 Then segmentLength = BulgeLength(chordLength, currentVertex.Bulge)
                lengths(index) = segmentLength
                AddCompensated(total, correction, segmentLength)
            Next

            If total <= 0.0 Then Throw New InvalidOperationException("Полилиния не содержит вычислимых сегментов.")
            Return total
        End Function

        Private Shared Function EvaluatePolylineSegment(ByVal first As ProjectionPlanPolylineVertex,
                                                        ByVal last As ProjectionPlanPolylineVertex,
                                                        ByVal normal As ModelPoint3,
                                                        ByVal parameter As Double) As ModelPoint3
            ' The bulge belongs to the segment's first vertex; zero means a straight segment.
            If first.Bulge = 0.0 Then Return EvaluateLine(first.Position, last.Position, parameter)
            Return EvaluateBulge(first.Position, last.Position, normal, first.Bulge, parameter)
        End Function

        Private Shared Function EvaluateLine(ByVal first As ModelPoint3, ByVal last As ModelPoint3,
                                             ByVal parameter As Double) As ModelPoint3
            ' Exact endpoints are returned unchanged, so interpolation rounding cannot move them.
            If parameter = 0.0 Then Return first
            If parameter = 1.0 Then Return last

            Dim complement = 1.0 - parameter
            ' Computes (1 − t)·a + t·b, summed through StableSum so that large coordinates do not
            ' overflow in the addition.
            Return DerivedPoint(
                StableSum(complement * first.X, parameter * last.X),
                StableSum(complement * first.Y, parameter * last.Y),
                StableSum(complement * first.Z, parameter * last.Z),
                "Точка отрезка не представима конечными координатами.")
        End Function

        Private Shared Function EvaluateArc(ByVal source As ProjectionPlanArcPrimitive,
                                            ByVal parameter As Double) As ModelPoint3
            Dim angle = source.StartAngleRadians + source.SweepAngleRadians * parameter
            Dim cosine = Math.Cos(angle)
            Dim sine = Math.Sin(angle)
            ' The angle is measured from ReferenceDirection, with Normal × ReferenceDirection as
            ' the second in-plane axis, so the point is Center + R·cos·ref + R·sin·(Normal × ref).
            Dim secondOrthogonal = CrossDerived(source.Normal, source.ReferenceDirection)
            Dim firstFactor = source.Radius * cosine
            Dim secondFactor = source.Radius * sine
            Return DerivedPoint(
                StableSum(source.Center.X, firstFactor * source.ReferenceDirection.X,
                          secondFactor * secondOrthogonal.X),
                StableSum(source.Center.Y, firstFactor * source.ReferenceDirection.Y,
                          secondFactor * secondOrthogonal.Y),
                StableSum(source.Center.Z, firstFactor * source.ReferenceDirection.Z,
                          secondFactor * secondOrthogonal.Z),
                "Точка дуги не представима конечными координатами.")
        End Function

        Private Shared Function EvaluateBulge(ByVal first As ModelPoint3, ByVal last As ModelPoint3,
                                              ByVal normal As ModelPoint3, ByVal bulge As Double,
                                              ByVal parameter As Double) As ModelPoint3
            If parameter = 0.0 Then Return first
            If parameter = 1.0 Then Return last

            Dim chordX = RequireDerivedFinite(last.X - first.X, "Хорда не представима конечным вектором.")
            Dim chordY = RequireDerivedFinite(last.Y - first.Y, "Хорда не представима конечным вектором.")
            Dim chordZ = RequireDerivedFinite(last.Z - first.Z, "Хорда не представима конечным вектором.")
            Dim chordLength = VectorLength(chordX, chordY, chordZ)
            Dim axisX = chordX / chordLength
            Dim axisY = chordY / chordLength
            Dim axisZ = chordZ / chordLength
            ' Cross product normal × axis, the same perpendicular CreateBulgeArc uses, so both
            ' place an arc of a given bulge on the same side of the chord.
            Dim perpendicularX = normal.Y * axisZ - normal.Z * axisY
            Dim perpendicularY = normal.Z * axisX - normal.X * axisZ
            Dim perpendicularZ = normal.X * axisY - normal.Y * axisX
            Dim absBulge = Math.Abs(bulge)
            ' Half of the arc's included angle, since the sweep is 4·atan(bulge); its sign carries
            ' the bulge direction.
            Dim arcAngle = 2.0 * Math.Atan(bulge)
            ' Computes sin(t·α)/α via Sinc, which stays accurate as α approaches zero; Sinc is
            ' even, so the factor is positive for either sign of bulge.
            Dim normalizedTangent = parameter * Sinc(parameter * arcAngle)
            ' Here radius is the length of the chord from first to the point at parameter t,
            ' c·sin(tα)·(1 + b²)/(2|b|), not the radius of the arc.
            Dim radius As Double
            If absBulge <= 1.0 Then
                Dim normalizedRadius = (1.0 + absBulge * absBulge) * AtanC(absBulge)
                radius = chordLength * (normalizedTangent * normalizedRadius)
            Else
                Dim inverseBulge = 1.0 / absBulge
                Dim normalizedRadius = Math.Atan(absBulge) * (1.0 + inverseBulge * inverseBulge)
                ' Промежуточное произведение хорды на нормированные множители могло бы переполнить double
                ' для конечных, но больших вершин полилинии; порядок нормированных сомножителей сохраняет
                ' обе гарантии: отсутствие переполнения и монотонность радиуса вдоль дуги.
                radius = Math.Min(chordLength, normalizedTangent) * absBulge *
                       Math.Max(chordLength, normalizedTangent) * normalizedRadius
            End If
            radius = RequireDerivedFinite(radius, "Точка дуги полилинии не представима конечными координатами.")
            ' The chord to the point is turned from the full chord by (t − 1)·α, the
            ' inscribed-angle relation. Example: c = 2, b = 1, t = 0.5 give α = π/2, distance ≈
            ' 1.4142 and angle −π/4, so the point is first + axis − perpendicular, the
            ' semicircle's apex.
            Dim angle = (parameter - 1.0) * arcAngle
            Dim firstFactor = radius * Math.Cos(angle)
            Dim secondFactor = radius * Math.Sin(angle)
            Return DerivedPoint(
                StableSum(first.X, firstFactor * axisX, secondFactor * perpendicularX),
                StableSum(first.Y, firstFactor * axisY, secondFactor * perpendicularY),
                StableSum(first.Z, firstFactor * axisZ, secondFactor * perpendicularZ),
                "Точка дуги полилинии не представима конечными координатами.")
        End Function

        ''' <summary>
        ''' Длина дуги сегмента полилинии по хорде и Bulge. При большом Bulge его квадрат не вычисляется
        ''' напрямую, чтобы промежуточный результат не переполнял double, пока сама длина конечна.
        ''' </summary>
        Private Shared Function BulgeLength(ByVal chordLength As Double, ByVal bulge As Double) As Double
            Dim absBulge = Math.Abs(bulge)
            Dim arcLength As Double
            ' Arc length is c·(1 + b²)·atan(b)/b; for example c = 2 and b = 1 give 2·2·(π/4) = π,
            ' a semicircle of radius 1.
            If absBulge <= 1.0 Then
                Dim normalizedLength = (1.0 + absBulge * absBulge) * AtanC(absBulge)
                arcLength = chordLength * normalizedLength
            Else
                ' For |b| > 1 the same length is rearranged as c·|b|·atan(|b|)·(1 + 1/b²), so b²
                ' itself is never formed.
                Dim inverseBulge = 1.0 / absBulge
                Dim normalizedLength = Math.Atan(absBulge) * (1.0 + inverseBulge * inverseBulge)
                arcLength = chordLength * absBulge * normalizedLength
            End If
            Return RequireDerivedFinite(arcLength, "Длина дуги полилинии не представима конечным числом.")
        End Function

        Private Shared Function Sinc(ByVal value As Double) As Double
            ' Zero returns the limit 1 instead of dividing 0 by 0.
            If value = 0.0 Then Return 1.0

            ' Для малого аргумента (до 1e-4) используется ряд Тейлора, чтобы частное sin(value) / value
            ' не теряло точность.
            Dim squared = value * value
            If Math.Abs(value) <= 0.0001 Then Return 1.0 - squared / 6.0 + squared * squared / 120.0
            Return Math.Sin(value) / value
        End Function

        Private Shared Function AtanC(ByVal value As Double) As Double
            ' Zero returns the limit 1; every caller here passes |bulge|, so the argument is never
            ' negative.
            If value = 0.0 Then Return 1.0

            ' Для малого аргумента (до 1e-4) используется ряд Тейлора, чтобы частное arctan(value) / value
            ' не теряло точность.
            Dim squared = value * value
            If Math.Abs(value) <= 0.0001 Then Return 1.0 - squared / 3.0 + squared * squared / 5.0
            Return Math.Atan(value) / value
        End Function

        Private Shared Function Distance(ByVal first As ModelPoint3, ByVal last As ModelPoint3) As Double
            Dim dx = RequireDerivedFinite(last.X - first.X, "Расстояние не представимо конечным числом.")
            Dim dy = RequireDerivedFinite(last.Y - first.Y, "Расстояние не представимо конечным числом.")
            Dim dz = RequireDerivedFinite(last.Z - first.Z, "Расстояние не представимо конечным числом.")
            Return VectorLength(dx, dy, dz)
        End Function

        ''' <summary>
        ''' Длина трёхмерного вектора с масштабированием по наибольшей компоненте: прямое
        ''' sqrt(x*x+y*y+z*z) переполняется уже для конечных координат порядка 1e154.
        ''' </summary>
        Private Shared Function VectorLength(ByVal x As Double, ByVal y As Double, ByVal z As Double) As Double
            ' Example: (3, 4, 0) has scale 4, normalized components (0.75, 1, 0), root 1.25 and
            ' length 5. A zero vector raises instead of returning 0, which protects the callers
            ' that divide by the length.
            Dim scale As Double = Math.Max(Math.Abs(x), Math.Max(Math.Abs(y), Math.Abs(z)))
            If scale = 0.0 Then Throw New InvalidOperationException("Вектор имеет нулевую длину.")
            If Not IsFinite(scale) Then Throw New InvalidOperationException("Длина вектора не представима конечным числом.")

            Dim normalizedX As Double = x / scale
            Dim normalizedY As Double = y / scale
            Dim normalizedZ As Double = z / scale
            Dim length = scale * Math.Sqrt(normalizedX * normalizedX + normalizedY * normalizedY +
                                            normalizedZ * normalizedZ)
            Return RequireDerivedFinite(length, "Длина вектора не представима конечным числом.")
        End Function

        ''' <summary>
        ''' Compensated (Kahan-style) addition: correction holds the low-order part lost in the
        ''' previous add and is subtracted from the next value, so many small segments do not drift
        ''' the total. Every partial sum must stay finite.
        ''' </summary>
        Private Shared Sub AddCompensated(ByRef sum As Double, ByRef correction As Double, ByVal value As Double)
            Dim adjusted = value - correction
            Dim total = RequireDerivedFinite(sum + adjusted, "Суммарная длина полилинии не представима конечным числом.")
            correction = total - sum - adjusted
            sum = total
        End Sub

        ''' <summary>
        ''' Divides every term by the largest magnitude before adding, so 1e308 + 1e308 − 1e308 sums
        ''' as 1 + 1 − 1 and returns 1e308 instead of overflowing. All terms must be finite, and all
        ''' zeros give 0.
        ''' </summary>
        Private Shared Function StableSum(ByVal ParamArray values As Double()) As Double
            Dim scale = 0.0
            For Each value In values
                If Not IsFinite(value) Then Throw New InvalidOperationException("Координата точки не представима конечным числом.")
                scale = Math.Max(scale, Math.Abs(value))
            Next
            If scale = 0.0 Then Return 0.0

            Dim normalizedSum = 0.0
            For Each value In values
                normalizedSum += value / scale
            Next
            Return RequireDerivedFinite(scale * normalizedSum, "Координата точки не представима конечным числом.")
        End Function

        ''' <summary>
        ''' Unlike StableSum, these vector helpers compute directly and rely on DerivedPoint to turn
        ''' an overflow into InvalidOperationException.
        ''' </summary>
        Private Shared Function AddDerived(ByVal first As ModelPoint3, ByVal second As ModelPoint3) As ModelPoint3
            Return DerivedPoint(first.X + second.X, first.Y + second.Y, first.Z + second.Z,
                                "Сумма точек не представима конечными координатами.")
        End Function

        Private Shared Function SubtractDerived(ByVal first As ModelPoint3, ByVal second As ModelPoint3) As ModelPoint3
            Return DerivedPoint(first.X - second.X, first.Y - second.Y, first.Z - second.Z,
                                "Разность точек не представима конечными координатами.")
        End Function

        Private Shared Function ScaleDerived(ByVal value As ModelPoint3, ByVal factor As Double) As ModelPoint3
            Return DerivedPoint(value.X * factor, value.Y * factor, value.Z * factor,
                                "Масштабированный вектор не представим конечными координатами.")
        End Function

        Private Shared Function CrossDerived(ByVal first As ModelPoint3, ByVal second As ModelPoint3) As ModelPoint3
            Return DerivedPoint(
                first.Y * second.Z - first.Z * second.Y,
                first.Z * second.X - first.X * second.Z,
                first.X * second.Y - first.Y * second.X,
                "Векторное произведение не представимо конечными координатами.")
        End Function

        ''' <summary>
        ''' Every computed point passes through here, so a non-finite coordinate raises
        ''' InvalidOperationException with the caller's message instead of producing a ModelPoint3.
        ''' </summary>
        Private Shared Function DerivedPoint(ByVal x As Double, ByVal y As Double, ByVal z As Double,
                                             ByVal message As String) As ModelPoint3
            If Not IsFinite(x) OrElse Not IsFinite(y) OrElse Not IsFinite(z) Then Throw New InvalidOperationException(message)
            Return New ModelPoint3(x, y, z)
        End Function

        Private Shared Function RequireDerivedFinite(ByVal value As Double, ByVal message As String) As Double
            If Not IsFinite(value) Then Throw New InvalidOperationException(message)
            Return value
        End Function

        ''' <summary>
        ''' Checks the caller-supplied points of CreateBulgeArc: Nothing and non-finite coordinates
        ''' become argument exceptions named after the parameter.
        ''' </summary>
        Private Shared Sub ValidateInputPoint(ByVal value As ModelPoint3, ByVal parameterName As String)
            If value Is Nothing Then Throw New ArgumentNullException(parameterName)
            If Not IsFinite(value.X) OrElse Not IsFinite(value.Y) OrElse Not IsFinite(value.Z) Then
                Throw New ArgumentException("Точка должна иметь конечные координаты.", parameterName)
            End If
        End Sub

        Private Shared Function IsFinite(ByVal value As Double) As Boolean
            Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
        End Function

        ''' <summary>
        ''' Exact comparison with no tolerance: −0 and +0 compare equal, and a NaN coordinate never
        ''' does.
        ''' </summary>
        Private Shared Function SamePoint(ByVal first As ModelPoint3, ByVal second As ModelPoint3) As Boolean
            Return first.X = second.X AndAlso first.Y = second.Y AndAlso first.Z = second.Z
        End Function

    End Class

End Namespace
