' Builds a piecewise-quadratic model of the plan speed of the finished B0 boundary for theta from
' 0 to π/2, and converts between theta and arc length with it. Station is measured from theta =
' π/2, so theta = 0 sits at the full length. Create checks the inputs and hands off to ArcBuilder,
' which samples the speed through the evaluation context and subdivides by adaptive Simpson until
' each panel passes its error tests. The builder keeps each accepted panel's two half quadratics
' in theta order, then fills each segment's SuffixAfter. Evaluate finds a segment by end angle;
' Invert finds one by SuffixAfter, runs a bracketed Newton solve and checks the answer through
' Evaluate.
Imports System.IO

Friend NotInheritable Class BridgeConeStandardFinishedB0Arc

    ''' <summary>
    ''' Each level halves the panel width, so a depth-d panel spans (π/2)/2^d; reaching this depth
    ''' throws instead of recursing further.
    ''' </summary>
    Private Const MaximumDepth As Integer = 64

    Private ReadOnly context As BridgeConeStandardEvaluationContext
    Private ReadOnly finishedHeight As Double
    Private ReadOnly role As BridgeConeDesignSectionRole
    Private ReadOnly segments As ArcSegment()
    Private ReadOnly lengthValue As Double
    ''' <summary>
    ''' Number of distinct theta values at which the builder sampled the speed.
    ''' </summary>
    Private ReadOnly cachedNodeCountValue As Integer
    ''' <summary>
    ''' Largest station mismatch Invert accepts when it checks its answer through Evaluate.
    ''' </summary>
    Private ReadOnly toleranceValue As Double

    Private Sub New(ByVal context As BridgeConeStandardEvaluationContext,
                    ByVal finishedHeight As Double,
                    ByVal role As BridgeConeDesignSectionRole,
                    ByVal segments As ArcSegment(),
                    ByVal length As Double,
                    ByVal cachedNodeCount As Integer,
                    ByVal tolerance As Double)
        Me.context = context
        Me.finishedHeight = finishedHeight
        Me.role = role
        Me.segments = segments
        lengthValue = length
        cachedNodeCountValue = cachedNodeCount
        toleranceValue = tolerance
    End Sub

    Friend ReadOnly Property Length As Double
        Get
            Return lengthValue
        End Get
    End Property

    Friend ReadOnly Property CachedNodeCount As Integer
        Get
            Return cachedNodeCountValue
        End Get
    End Property

    ''' <summary>
    ''' Returns the modelled length from theta up to π/2, together with the negated plan speed and
    ''' the negated projection of D2 onto D1, both taken from a fresh jet at theta rather than from
    ''' the quadratics.
    ''' </summary>
    Friend Function Evaluate(ByVal theta As Double) As BridgeConeStandardArcLengthJet2

        RequireFinite(theta, "Параметр дуги B0")
        Dim quarterTurn As Double = Math.PI / 2.0

        If theta < 0.0 OrElse theta > quarterTurn Then

            Throw New InvalidDataException("Параметр дуги B0 выходит за допустимый диапазон.")

        End If

        Dim station As Double

        ' The end angles bypass the segment search so they map exactly to the full length and to
        ' zero.
        If theta = 0.0 Then

            station = lengthValue

        ElseIf theta = quarterTurn Then

            station = 0.0

        Else

            Dim segment As ArcSegment = SegmentAtTheta(theta)
            ' SuffixAfter is the length of all segments with larger theta, and IntegralFrom adds
            ' the part from theta to this segment's end; for example, SuffixAfter 3 plus 0.5 gives
            ' station 3.5.
            station = segment.SuffixAfter + segment.IntegralFrom(theta)
            RequireFinite(station, "Длина по дуге B0")

            If station < 0.0 Then

                Throw New InvalidOperationException("Длина по дуге B0 потеряла численную устойчивость.")

            End If

        End If

        Dim jet As BridgeConeStandardFinishedBaselineJet = context.EvaluateFinishedB0Jet(role, theta, finishedHeight)
        ' Only the X and Y parts of D1 are used, so the speed is measured in plan.
        Dim speed As Double = StableHypot(jet.D1.X, jet.D1.Y)

        If speed <= 0.0 Then

            Throw New InvalidDataException("Плановая скорость границы B0 вырождена.")

        End If

        ' Dividing D1·D2 by the speed gives the component of D2 along D1; for D1 = (3, 4) and D2 =
        ' (1, 0) that is 3/5 = 0.6.
        Dim acceleration As Double = (jet.D1.X * jet.D2.X + jet.D1.Y * jet.D2.Y) / speed
        RequireFinite(acceleration, "Производная плановой скорости границы B0")

        ' Both rates are negated because the station is measured from π/2 and falls as theta
        ' rises.
        Return New BridgeConeStandardArcLengthJet2(station, -speed, -acceleration)

    End Function

    ''' <summary>
    ''' Inverts Evaluate: finds the theta whose modelled station equals the given one, within the
    ''' stored tolerance.
    ''' </summary>
    Friend Function Invert(ByVal station As Double) As Double

        RequireFinite(station, "Длина по дуге B0")

        If station < 0.0 OrElse station > lengthValue Then

            Throw New InvalidDataException("Длина по дуге B0 выходит за допустимый диапазон.")

        End If

        Dim theta As Double

        ' The ends map to the exact angles, matching the special cases in Evaluate.
        If station = 0.0 Then

            theta = Math.PI / 2.0

        ElseIf station = lengthValue Then

            theta = 0.0

        Else

            Dim segment As ArcSegment = SegmentAtStation(station)
            ' localStation is the length measured back from the segment's end angle, so 0 means
            ' EndTheta and the full Integral means StartTheta.
            Dim localStation As Double = station - segment.SuffixAfter

            If localStation = 0.0 Then

                theta = segment.EndTheta

            ElseIf localStation = segment.Integral Then

                theta = segment.StartTheta

            Else

                ' The unknown is fraction, the share of Width from StartTheta, and [lower, upper]
                ' is kept as a bracket. The first guess treats the speed as constant; localStation
                ' 1 in a segment of Integral 2 gives 0.5, which is exact when the quadratic is
                ' flat.
                Dim lower As Double = 0.0
                Dim upper As Double = 1.0
                Dim fraction As Double = 1.0 - localStation / segment.Integral

                For iteration As Integer = 0 To 63

                    If fraction <= lower OrElse fraction >= upper Then

                        fraction = (lower + upper) * 0.5

                    End If

                    Dim residual As Double = segment.IntegralFromFraction(1.0 - fraction) - localStation

                    If residual = 0.0 Then

                        Exit For

                    End If

                    ' The length to the segment end falls as fraction rises, so a positive
                    ' residual raises the lower end of the bracket and a negative one lowers the
                    ' upper end.
                    If residual > 0.0 Then

                        lower = fraction

                    Else

                        upper = fraction

                    End If

                    ' The rate of that length with respect to fraction is minus Width times the
                    ' quadratic speed, which TryCreate kept positive. The Newton step is taken
                    ' only when it is finite and strictly inside the bracket; otherwise the
                    ' bracket is bisected.
                    Dim derivative As Double = -segment.Width * segment.ValueAtFraction(fraction)
                    Dim candidate As Double = fraction - residual / derivative

                    If Double.IsNaN(candidate) OrElse Double.IsInfinity(candidate) OrElse
                       candidate <= lower OrElse candidate >= upper Then

                        fraction = (lower + upper) * 0.5

                    Else

                        fraction = candidate

                    End If

                Next

                ' After at most 64 passes the result is confirmed through Evaluate, which
                ' recomputes the station from theta, and rejected if it misses by more than the
                ' tolerance.
                Dim candidateTheta As Double = segment.StartTheta + segment.Width * fraction
                Dim mismatch As Double = Math.Abs(Evaluate(candidateTheta).Value - station)
                RequireFinite(mismatch, "Невязка обращения длины дуги B0")

                If mismatch > toleranceValue Then

                    Throw New InvalidOperationException("Не удалось обратить длину дуги B0 с запрошенной точностью.")

                End If

                theta = candidateTheta

            End If

        End If

        Return theta

    End Function

    ''' <summary>
    ''' Only the Left and Right roles build an arc; any other role falls through to the exception
    ''' after the Select.
    ''' </summary>
    Friend Shared Function Create(ByVal context As BridgeConeStandardEvaluationContext,
                                  ByVal finishedHeight As Double,
                                  ByVal role As BridgeConeDesignSectionRole,
                                  ByVal tolerance As Double,
                                  ByVal maximumNodes As Integer) As BridgeConeStandardFinishedB0Arc

        If context Is Nothing Then

            Throw New ArgumentNullException(NameOf(context))

        End If

        Select Case role

            Case BridgeConeDesignSectionRole.Left, BridgeConeDesignSectionRole.Right

                RequireFinite(tolerance, "Точность длины дуги B0")

                If tolerance <= 0.0 Then

                    Throw New InvalidDataException("Точность длины дуги B0 должна быть положительной.")

                End If

                ' Nine is the fewest samples the first panel needs: two ends, the middle, two
                ' half-panel middles and four quarter middles.
                If maximumNodes < 9 OrElse maximumNodes > 16385 Then

                    Throw New InvalidDataException("Допустимое число узлов дуги B0 — от 9 до 16385.")

                End If

                ' finishedHeight is not checked here; each speed sample checks it through the
                ' evaluation context.
                Dim builder As New ArcBuilder(context, finishedHeight, role, tolerance, maximumNodes)
                Return builder.Build()

        End Select

        Throw New InvalidDataException("Дуга B0 задаётся только для боковой стороны.")

    End Function

    ''' <summary>
    ''' Binary search over segments in ascending theta for the first whose EndTheta is at least
    ''' theta. A theta on a shared boundary goes to the left segment, where IntegralFrom is zero and
    ''' the station equals its SuffixAfter.
    ''' </summary>
    Private Function SegmentAtTheta(ByVal theta As Double) As ArcSegment

        Dim low As Integer = 0
        Dim high As Integer = segments.Length - 1

        While low < high

            Dim middle As Integer = low + (high - low) \ 2

            If theta <= segments(middle).EndTheta Then

                high = middle

            Else

                low = middle + 1

            End If

        End While

        Return segments(low)

    End Function

    ''' <summary>
    ''' SuffixAfter falls as the index rises, so this finds the first segment whose SuffixAfter does
    ''' not exceed station. With integrals 1, 2, 3 and suffixes 5, 3, 0, station 4 lands in the
    ''' middle segment with local length 1.
    ''' </summary>
    Private Function SegmentAtStation(ByVal station As Double) As ArcSegment

        Dim low As Integer = 0
        Dim high As Integer = segments.Length - 1

        While low < high

            Dim middle As Integer = low + (high - low) \ 2

            If segments(middle).SuffixAfter <= station Then

                high = middle

            Else

                low = middle + 1

            End If

        End While

        Return segments(low)

    End Function

    ''' <summary>
    ''' Scales both parts by the larger magnitude before squaring so that large components do not
    ''' overflow. (3e200, 4e200) becomes 4e200 · √(0.75² + 1) = 5e200, where squaring directly would
    ''' give infinity.
    ''' </summary>
    Private Shared Function StableHypot(ByVal first As Double, ByVal second As Double) As Double

        Dim hypot As Double
        Dim largest As Double = Math.Max(Math.Abs(first), Math.Abs(second))
        RequireFinite(largest, "Плановая скорость границы B0")

        If largest = 0.0 Then

            hypot = 0.0

        Else

            Dim scaled As Double = largest * Math.Sqrt((first / largest) ^ 2.0 + (second / largest) ^ 2.0)
            RequireFinite(scaled, "Плановая скорость границы B0")
            hypot = scaled

        End If

        Return hypot

    End Function

    Private Shared Sub RequireFinite(ByVal value As Double, ByVal caption As String)

        If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then

            Throw New InvalidDataException(caption & " содержит недопустимое число.")

        End If

    End Sub

    ''' <summary>
    ''' Builds one arc: samples the plan speed, splits [0, π/2] into accepted panels, then sums
    ''' segment lengths from the high-theta end.
    ''' </summary>
    Private NotInheritable Class ArcBuilder

        Private ReadOnly context As BridgeConeStandardEvaluationContext
        Private ReadOnly finishedHeight As Double
        Private ReadOnly role As BridgeConeDesignSectionRole
        Private ReadOnly tolerance As Double
        Private ReadOnly partialTolerance As Double
        Private ReadOnly maximumNodes As Integer
        ''' <summary>
        ''' Speed samples are keyed by exact theta. A child panel computes its midpoints with the
        ''' same (a + b) * 0.5 expression its parent used for the quarter points, so the keys match
        ''' and no angle is evaluated twice.
        ''' </summary>
        Private ReadOnly samples As New Dictionary(Of Double, Double)()
        ''' <summary>
        ''' Segments are kept in ascending theta because each panel recurses into its left half
        ''' before its right.
        ''' </summary>
        Private ReadOnly result As New List(Of ArcSegment)()

        Friend Sub New(ByVal context As BridgeConeStandardEvaluationContext,
                       ByVal finishedHeight As Double,
                       ByVal role As BridgeConeDesignSectionRole,
                       ByVal tolerance As Double,
                       ByVal maximumNodes As Integer)
            Me.context = context
            Me.finishedHeight = finishedHeight
            Me.role = role
            Me.tolerance = tolerance
            partialTolerance = tolerance * 0.25
            Me.maximumNodes = maximumNodes
        End Sub

        Friend Function Build() As BridgeConeStandardFinishedB0Arc

            Dim first As Double = 0.0
            Dim last As Double = Math.PI / 2.0
            Dim middle As Double = (first + last) * 0.5
            ' Half the tolerance goes to the first panel's Simpson test and halves at each level.
            ' Since panel width halves too, the allowances of the accepted panels, which cover [0,
            ' π/2], add up to exactly that half.
            Dim localTolerance As Double = tolerance * 0.5

            If localTolerance = 0.0 OrElse partialTolerance = 0.0 Then

                Throw New InvalidOperationException("Точность дуги B0 меньше представимого числа.")

            End If

            BuildPanel(first, middle, last, Speed(first), Speed(middle), Speed(last), localTolerance, 0)

            Dim total As Double = 0.0
            Dim compensation As Double = 0.0

            ' Walking back from the last segment, each SuffixAfter receives the compensated sum of
            ' all later integrals, and total ends as the full length; integrals 1, 2, 3 give
            ' suffixes 5, 3, 0 and total 6.
            For index As Integer = result.Count - 1 To 0 Step -1

                result(index).SuffixAfter = total
                Dim term As Double = result(index).Integral - compensation
                Dim sum As Double = total + term
                compensation = sum - total - term
                total = sum
                RequireFinite(total, "Длина дуги B0")

            Next

            If total <= 0.0 Then

                Throw New InvalidDataException("Длина дуги B0 должна быть положительной.")

            End If

            ' A tolerance finer than the spacing of doubles near the total length is refused,
            ' since station values of that size are not resolved more finely.
            Dim ulp As Double = PositiveUlp(total)

            If tolerance < ulp Then

                Throw New InvalidDataException("Запрошенная точность дуги B0 меньше шага представимого значения её длины.")

            End If

            Return New BridgeConeStandardFinishedB0Arc(context, finishedHeight, role, result.ToArray(), total, samples.Count, tolerance)

        End Function

        ''' <summary>
        ''' Adaptive Simpson step on a panel whose three speed samples are known. It samples the two
        ''' half-panel middles and four quarter middles, then either accepts the panel or recurses
        ''' into both halves with half the allowance.
        ''' </summary>
        Private Sub BuildPanel(ByVal first As Double,
                               ByVal middle As Double,
                               ByVal last As Double,
                               ByVal firstValue As Double,
                               ByVal middleValue As Double,
                               ByVal lastValue As Double,
                               ByVal localTolerance As Double,
                               ByVal depth As Integer)

            If depth >= MaximumDepth Then

                Throw New InvalidOperationException("Не удалось ограничить погрешность дуги B0.")

            End If

            Dim leftMiddle As Double = (first + middle) * 0.5
            Dim rightMiddle As Double = (middle + last) * 0.5
            Dim leftMiddleValue As Double = Speed(leftMiddle)
            Dim rightMiddleValue As Double = Speed(rightMiddle)
            Dim width As Double = last - first
            ' coarseEstimate is Simpson's rule on the whole panel, and refinedEstimate is
            ' Simpson's rule on each half summed; the two half segments stored on acceptance have
            ' exactly those half integrals.
            Dim coarseEstimate As Double = width * (firstValue + 4.0 * middleValue + lastValue) / 6.0
            Dim refinedEstimate As Double = width * (firstValue + 4.0 * leftMiddleValue + 2.0 * middleValue +
                                                     4.0 * rightMiddleValue + lastValue) / 12.0
            RequireFinite(coarseEstimate, "Оценка длины дуги B0")
            RequireFinite(refinedEstimate, "Оценка длины дуги B0")

            Dim leftSegment As ArcSegment = ArcSegment.TryCreate(first, leftMiddle, middle, firstValue, leftMiddleValue, middleValue)
            Dim rightSegment As ArcSegment = ArcSegment.TryCreate(middle, rightMiddle, last, middleValue, rightMiddleValue, lastValue)
            Dim firstQuarterMiddle As Double = (first + leftMiddle) * 0.5
            Dim secondQuarterMiddle As Double = (leftMiddle + middle) * 0.5
            Dim thirdQuarterMiddle As Double = (middle + rightMiddle) * 0.5
            Dim fourthQuarterMiddle As Double = (rightMiddle + last) * 0.5
            Dim firstQuarter As ArcSegment = ArcSegment.TryCreate(first, firstQuarterMiddle, leftMiddle,
                                                                 firstValue, Speed(firstQuarterMiddle), leftMiddleValue)
            Dim secondQuarter As ArcSegment = ArcSegment.TryCreate(leftMiddle, secondQuarterMiddle, middle,
                                                                  leftMiddleValue, Speed(secondQuarterMiddle), middleValue)
            Dim thirdQuarter As ArcSegment = ArcSegment.TryCreate(middle, thirdQuarterMiddle, rightMiddle,
                                                                 middleValue, Speed(thirdQuarterMiddle), rightMiddleValue)
            Dim fourthQuarter As ArcSegment = ArcSegment.TryCreate(rightMiddle, fourthQuarterMiddle, last,
                                                                  rightMiddleValue, Speed(fourthQuarterMiddle), lastValue)

            ' Accepts the panel only when all three tests pass. The Simpson difference must be
            ' within 15 times the local allowance, and all six quadratics must be positive. Each
            ' half quadratic's length to its end must stay within partialTolerance of that of its
            ' two quarter quadratics at every angle.
            If Math.Abs(refinedEstimate - coarseEstimate) <= 15.0 * localTolerance AndAlso
               leftSegment IsNot Nothing AndAlso
               rightSegment IsNot Nothing AndAlso
               firstQuarter IsNot Nothing AndAlso
               secondQuarter IsNot Nothing AndAlso
               thirdQuarter IsNot Nothing AndAlso
               fourthQuarter IsNot Nothing AndAlso
               ArcSegment.PartialPrimitiveDifferenceBound(leftSegment, firstQuarter, secondQuarter) <= partialTolerance AndAlso
               ArcSegment.PartialPrimitiveDifferenceBound(rightSegment, thirdQuarter, fourthQuarter) <= partialTolerance Then

                ' Only the two half quadratics are kept; the quarter ones serve just as the
                ' comparison for the partial test.
                result.Add(leftSegment)
                result.Add(rightSegment)
                Return

            End If

            Dim halfTolerance As Double = localTolerance * 0.5

            If halfTolerance = 0.0 Then

                Throw New InvalidOperationException("Точность дуги B0 меньше представимого числа.")

            End If

            ' Left before right keeps result in ascending theta, which the searches and the suffix
            ' pass rely on.
            BuildPanel(first, leftMiddle, middle, firstValue, leftMiddleValue, middleValue, halfTolerance, depth + 1)
            BuildPanel(middle, rightMiddle, last, middleValue, rightMiddleValue, lastValue, halfTolerance, depth + 1)

        End Sub

        Private Function Speed(ByVal theta As Double) As Double

            Dim value As Double
            Dim cached As Double

            If samples.TryGetValue(theta, cached) Then

                value = cached

            Else

                ' The budget counts distinct sampled angles, so cache hits never use it up.
                If samples.Count >= maximumNodes Then

                    Throw New InvalidOperationException("Длина дуги B0 превышает допустимый бюджет узлов.")

                End If

                Dim jet As BridgeConeStandardFinishedBaselineJet = context.EvaluateFinishedB0Jet(role, theta, finishedHeight)
                Dim planSpeed As Double = StableHypot(jet.D1.X, jet.D1.Y)

                If planSpeed <= 0.0 Then

                    Throw New InvalidDataException("Плановая скорость границы B0 вырождена.")

                End If

                samples.Add(theta, planSpeed)
                value = planSpeed

            End If

            Return value

        End Function

        ''' <summary>
        ''' Adding one to the bit pattern of a positive double gives the next larger one, so the
        ''' difference is the gap above value; for 1.0 that gap is 2^-52.
        ''' </summary>
        Private Shared Function PositiveUlp(ByVal value As Double) As Double

            Dim ulp As Double = BitConverter.Int64BitsToDouble(BitConverter.DoubleToInt64Bits(value) + 1L) - value
            RequireFinite(ulp, "Шаг представимого значения длины дуги B0")

            If ulp <= 0.0 Then

                Throw New InvalidDataException("Шаг представимого значения длины дуги B0 должен быть положительным.")

            End If

            Return ulp

        End Function

    End Class

    ''' <summary>
    ''' Quadratic model A·t² + B·t + C of the plan speed on one theta interval, in the fraction t
    ''' from StartTheta, with its integral and, once built, the length of all later segments.
    ''' </summary>
    Private NotInheritable Class ArcSegment

        Private ReadOnly coefficientA As Double
        Private ReadOnly coefficientB As Double
        Private ReadOnly coefficientC As Double

        Private Sub New(ByVal startTheta As Double,
                        ByVal endTheta As Double,
                        ByVal coefficientA As Double,
                        ByVal coefficientB As Double,
                        ByVal coefficientC As Double,
                        ByVal integral As Double)
            _StartTheta = startTheta
            _EndTheta = endTheta
            Me.coefficientA = coefficientA
            Me.coefficientB = coefficientB
            Me.coefficientC = coefficientC
            _Integral = integral
        End Sub

        Friend ReadOnly Property StartTheta As Double

        Friend ReadOnly Property EndTheta As Double

        Friend ReadOnly Property Integral As Double

        Friend Property SuffixAfter As Double

        Friend ReadOnly Property Width As Double
            Get
                Return EndTheta - StartTheta
            End Get
        End Property

        ''' <summary>
        ''' Fits the quadratic through the samples at t = 0, 0.5 and 1; its integral equals
        ''' Simpson's rule, Width·(f + 4m + l)/6. For samples 1, 1.5, 1 the coefficients are -2, 2,
        ''' 1 and the integral is 4/3 of the width.
        ''' </summary>
        Friend Shared Function TryCreate(ByVal first As Double,
                                         ByVal middle As Double,
                                         ByVal last As Double,
                                         ByVal firstValue As Double,
                                         ByVal middleValue As Double,
                                         ByVal lastValue As Double) As ArcSegment

            Dim segment As ArcSegment
            Dim quadratic As Double = 2.0 * (firstValue - 2.0 * middleValue + lastValue)
            Dim linear As Double = 4.0 * middleValue - 3.0 * firstValue - lastValue
            Dim constantTerm As Double = firstValue
            Dim segmentIntegral As Double = (last - first) * (quadratic / 3.0 + linear / 2.0 + constantTerm)
            RequireFinite(quadratic, "Интерполянт скорости дуги B0")
            RequireFinite(linear, "Интерполянт скорости дуги B0")
            RequireFinite(constantTerm, "Интерполянт скорости дуги B0")
            RequireFinite(segmentIntegral, "Интеграл скорости дуги B0")

            ' Nothing is returned unless the three samples and the integral are positive.
            If segmentIntegral <= 0.0 OrElse firstValue <= 0.0 OrElse middleValue <= 0.0 OrElse lastValue <= 0.0 Then

                segment = Nothing

            Else

                ' An upward parabola with its vertex strictly inside (0, 1) can dip below its
                ' positive samples, so that vertex value is tested. A downward or flat one takes
                ' its minimum at an end, which is already positive.
                If quadratic > 0.0 Then

                    Dim vertex As Double = -linear / (2.0 * quadratic)

                    If vertex > 0.0 AndAlso vertex < 1.0 AndAlso
                       quadratic * vertex * vertex + linear * vertex + constantTerm <= 0.0 Then

                        Return Nothing

                    End If

                End If

                segment = New ArcSegment(first, last, quadratic, linear, constantTerm, segmentIntegral)

            End If

            Return segment

        End Function

        Friend Function ValueAtFraction(ByVal fraction As Double) As Double

            Return (coefficientA * fraction + coefficientB) * fraction + coefficientC

        End Function

        Friend Function IntegralAtFraction(ByVal fraction As Double) As Double

            Return Width * (coefficientA * fraction * fraction * fraction / 3.0 +
                            coefficientB * fraction * fraction / 2.0 +
                            coefficientC * fraction)

        End Function

        Friend Function IntegralFrom(ByVal theta As Double) As Double

            Return IntegralFromFraction((EndTheta - theta) / Width)

        End Function

        ''' <summary>
        ''' Length from remaining·Width before EndTheta up to EndTheta, in closed form. Remaining 1
        ''' gives the full Integral, and remaining 0 gives zero.
        ''' </summary>
        Friend Function IntegralFromFraction(ByVal remainingFraction As Double) As Double

            Return Width * remainingFraction *
                (coefficientA * (1.0 - remainingFraction + remainingFraction * remainingFraction / 3.0) +
                 coefficientB * (1.0 - remainingFraction * 0.5) +
                 coefficientC)

        End Function

        ''' <summary>
        ''' Largest gap, over one half panel, between the coarse quadratic's length to the half's
        ''' end and the length to that end from its two quarter quadratics. For the first quarter,
        ''' the second quarter's whole integral is added as the rest of the way.
        ''' </summary>
        Friend Shared Function PartialPrimitiveDifferenceBound(ByVal coarse As ArcSegment,
                                                               ByVal firstRefined As ArcSegment,
                                                               ByVal secondRefined As ArcSegment) As Double

            Dim firstBound As Double = PrimitiveSuffixDifferenceBound(coarse, firstRefined, secondRefined.Integral)
            Dim secondBound As Double = PrimitiveSuffixDifferenceBound(coarse, secondRefined, 0.0)
            Return Math.Max(firstBound, secondBound)

        End Function

        ''' <summary>
        ''' Rewrites the coarse quadratic in the refined fraction u, with t = shift + scale·u, and
        ''' subtracts the refined coefficients. The result is the rate of the length gap, so the
        ''' extreme gap lies at u = 0, u = 1 or a root inside (0, 1). For a second quarter, scale
        ''' and shift are both 0.5.
        ''' </summary>
        Private Shared Function PrimitiveSuffixDifferenceBound(ByVal coarse As ArcSegment,
                                                               ByVal refined As ArcSegment,
                                                               ByVal refinedSuffixAfter As Double) As Double

            Dim maximum As Double
            Dim scale As Double = refined.Width / coarse.Width
            Dim shift As Double = (refined.StartTheta - coarse.StartTheta) / coarse.Width
            Dim quadraticDifference As Double = coarse.coefficientA * scale * scale - refined.coefficientA
            Dim linearDifference As Double = 2.0 * coarse.coefficientA * shift * scale +
                                             coarse.coefficientB * scale - refined.coefficientB
            Dim constantDifference As Double = coarse.coefficientA * shift * shift +
                                               coarse.coefficientB * shift +
                                               coarse.coefficientC - refined.coefficientC
            RequireFinite(quadraticDifference, "Оценка погрешности дуги B0")
            RequireFinite(linearDifference, "Оценка погрешности дуги B0")
            RequireFinite(constantDifference, "Оценка погрешности дуги B0")

            Dim bound As Double = Math.Max(Math.Abs(PrimitiveSuffixDifference(coarse, refined, refinedSuffixAfter, 0.0)),
                                           Math.Abs(PrimitiveSuffixDifference(coarse, refined, refinedSuffixAfter, 1.0)))
            ' Dividing by the largest coefficient keeps the discriminant's products from
            ' overflowing without moving the roots.
            Dim largest As Double = Math.Max(Math.Abs(quadraticDifference),
                                             Math.Max(Math.Abs(linearDifference), Math.Abs(constantDifference)))

            If largest = 0.0 Then

                maximum = bound

            Else

                Dim quadraticScaled As Double = quadraticDifference / largest
                Dim linearScaled As Double = linearDifference / largest
                Dim constantScaled As Double = constantDifference / largest

                If quadraticScaled = 0.0 Then

                    If linearScaled <> 0.0 Then

                        bound = EvaluatePrimitiveRoot(coarse, refined, refinedSuffixAfter, -constantScaled / linearScaled, bound)

                    End If

                    maximum = bound

                Else

                    Dim discriminant As Double = linearScaled * linearScaled - 4.0 * quadraticScaled * constantScaled

                    ' With no real root the gap is monotone in u, so the end values already hold
                    ' the maximum.
                    If discriminant < 0.0 Then

                        maximum = bound

                    Else

                        Dim rootOfDiscriminant As Double = Math.Sqrt(discriminant)
                        ' The sign-matched form avoids cancellation, giving roots q/a and c/q with
                        ' q the stableTerm. q is zero only when b and the discriminant both are,
                        ' leaving the double root -b/(2a).
                        Dim stableTerm As Double = -0.5 * If(linearScaled >= 0.0,
                                                             linearScaled + rootOfDiscriminant,
                                                             linearScaled - rootOfDiscriminant)

                        If stableTerm = 0.0 Then

                            bound = EvaluatePrimitiveRoot(coarse, refined, refinedSuffixAfter,
                                                          -linearScaled / (2.0 * quadraticScaled), bound)

                        Else

                            bound = EvaluatePrimitiveRoot(coarse, refined, refinedSuffixAfter,
                                                          stableTerm / quadraticScaled, bound)
                            bound = EvaluatePrimitiveRoot(coarse, refined, refinedSuffixAfter,
                                                          constantScaled / stableTerm, bound)

                        End If

                        maximum = bound

                    End If

                End If

            End If

            Return maximum

        End Function

        Private Shared Function EvaluatePrimitiveRoot(ByVal coarse As ArcSegment,
                                                      ByVal refined As ArcSegment,
                                                      ByVal refinedSuffixAfter As Double,
                                                      ByVal root As Double,
                                                      ByVal currentBound As Double) As Double

            Dim bound As Double

            ' Roots outside the open interval (0, 1) or not finite are ignored; the caller already
            ' covers the ends.
            If root <= 0.0 OrElse root >= 1.0 OrElse Double.IsNaN(root) OrElse Double.IsInfinity(root) Then

                bound = currentBound

            Else

                bound = Math.Max(currentBound, Math.Abs(PrimitiveSuffixDifference(coarse, refined, refinedSuffixAfter, root)))

            End If

            Return bound

        End Function

        Private Shared Function PrimitiveSuffixDifference(ByVal coarse As ArcSegment,
                                                          ByVal refined As ArcSegment,
                                                          ByVal refinedSuffixAfter As Double,
                                                          ByVal refinedFraction As Double) As Double

            ' Both lengths run from the same theta to the coarse segment's end: the coarse one
            ' directly, and the refined one to its own end plus refinedSuffixAfter.
            Dim theta As Double = refined.StartTheta + refined.Width * refinedFraction
            Dim coarseRemaining As Double = (coarse.EndTheta - theta) / coarse.Width
            Dim refinedRemaining As Double = (refined.EndTheta - theta) / refined.Width
            Dim difference As Double = coarse.IntegralFromFraction(coarseRemaining) -
                                       (refined.IntegralFromFraction(refinedRemaining) + refinedSuffixAfter)
            RequireFinite(difference, "Оценка частичного интеграла дуги B0")
            Return difference

        End Function

    End Class

End Class
