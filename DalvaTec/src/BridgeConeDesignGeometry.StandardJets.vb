' Evaluates direction jets for a standard bridge cone, where a jet is a unit vector plus its first
' and second derivatives along a section's chart parameter, and builds the geometry attached to
' the cone. Miter evaluation validates each adjacent patch, builds each patch's analytic normal
' jet, and merges two jets with a unit-offset miter formula; it uses a single jet when one side is
' missing or the normals coincide. Context creation clones the design parameters before
' calculating. The cap reference orders the cap's finished edge points by Y and splits one node
' budget between left and right arcs. The finished-baseline and taper routines produce the jet
' types that EvaluateStandardAttachedFirstOrder takes to build its upper, shelf and lower
' surfaces.
Imports System.IO

Partial Public NotInheritable Class BridgeConeDesignGeometry


    ''' <summary>
    ''' Gives the offset direction at a node shared by up to two patches, with its derivatives along
    ''' chartParameter. Each present side is validated, then evaluated twice: StandardPatchValue
    ''' gives the normal used for the miter value, and StandardPatchJet gives the analytic jet used
    ''' for the derivatives.
    ''' </summary>
    Friend Shared Function StandardEvaluateMiterKernel(calculation As BridgeConeStandardCalculationResult,
                                       role As BridgeConeDesignSectionRole,
                                       chartParameter As Double,
                                       incoming As BridgeConeStandardPatchDescriptor,
                                       outgoing As BridgeConeStandardPatchDescriptor) As BridgeConeStandardDirectionJet
        ' One missing side is allowed and the other side's jet is used as the result; with both
        ' missing there is nothing to evaluate.
        If incoming Is Nothing AndAlso outgoing Is Nothing Then Throw New InvalidDataException("Узел типового конуса не имеет смежного участка.")
        ' The boundary row depends only on role and chartParameter, so it is built once and shared
        ' by both sides.
        Dim row = StandardBaselineRow(role, chartParameter)
        Dim incomingValue As System.Nullable(Of BridgeConeDesignPoint) = Nothing
        Dim outgoingValue As System.Nullable(Of BridgeConeDesignPoint) = Nothing
        Dim incomingJet As StandardPatchDirectionJet = Nothing
        Dim outgoingJet As StandardPatchDirectionJet = Nothing
        If incoming IsNot Nothing Then
            ' Validation must come first because StandardPatchJet indexes calculation.Tiers with
            ' TierIndex, and an out-of-range index would fail there without a readable message.
            StandardValidatePatchDescriptor(incoming, calculation)
            incomingValue = StandardPatchValue(row, incoming, calculation)
            incomingJet = StandardPatchJet(role, chartParameter, incoming, calculation)
        End If
        If outgoing IsNot Nothing Then
            StandardValidatePatchDescriptor(outgoing, calculation)
            outgoingValue = StandardPatchValue(row, outgoing, calculation)
            outgoingJet = StandardPatchJet(role, chartParameter, outgoing, calculation)
        End If
        ' The miter value comes from the two StandardPatchNormal results, while the derivative jet
        ' is chosen below from the analytic jets.
        Dim miter = StandardMiterDirection(incomingValue, outgoingValue)
        Dim resultJet As StandardPatchDirectionJet
        If incomingJet Is Nothing Then
            resultJet = outgoingJet
        ElseIf outgoingJet Is Nothing Then
            resultJet = incomingJet
        ElseIf StandardVectorDot(incomingValue.Value, outgoingValue.Value) >= 0.999999999999 Then
            resultJet = incomingJet
        Else
            ' General case: both sides are present and their normals differ, so the derivatives of
            ' the merged miter are needed.
            resultJet = StandardMiterDerivativeJet(incomingJet, outgoingJet)
        End If
        ' StandardBaselineVector checks each derivative component before it is stored, so a
        ' non-finite or unsafe component raises InvalidDataException with the captions given here.
        Return New BridgeConeStandardDirectionJet(
    miter,
    StandardBaselineVector(resultJet.D1.X, resultJet.D1.Y, resultJet.D1.Z, "Первая производная митры типового конуса"),
    StandardBaselineVector(resultJet.D2.X, resultJet.D2.Y, resultJet.D2.Z, "Вторая производная митры типового конуса"))
    End Function


    ''' <summary>
    ''' Only Left, Front and Right are valid section roles; any other enum value or a non-finite
    ''' chart parameter raises InvalidDataException.
    ''' </summary>
    Friend Shared Sub StandardValidateContextChart(role As BridgeConeDesignSectionRole, chartParameter As Double)
        If role <> BridgeConeDesignSectionRole.Left AndAlso role <> BridgeConeDesignSectionRole.Front AndAlso role <> BridgeConeDesignSectionRole.Right Then
            Throw New InvalidDataException("Роль сечения типового конуса недопустима.")
        End If
        If Not StandardIsFinite(chartParameter) Then Throw New InvalidDataException("Параметр сечения типового конуса содержит недопустимое число.")
    End Sub

    ''' <summary>
    ''' Checks the inputs and the reference coordinates, then runs the calculator directly on
    ''' parameters.StandardDesign, with no clone.
    ''' </summary>
    Private Shared Function StandardBaselineCalculation(parameters As BridgeConeEndDesignParameters,
                                        reference As BridgeConeStandardReference,
                                        role As BridgeConeDesignSectionRole,
                                        chartParameter As Double) As BridgeConeStandardCalculationResult
        If parameters Is Nothing Then Throw New ArgumentNullException(NameOf(parameters))
        If reference Is Nothing Then Throw New ArgumentNullException(NameOf(reference))
        If parameters.StandardDesign Is Nothing Then Throw New InvalidDataException("Параметры типового конуса отсутствуют.")
        StandardValidateContextChart(role, chartParameter)
        StandardRequireSafeCoordinate(reference.AxisX, "Ось X типового конуса")
        StandardRequireSafeCoordinate(reference.CenterY, "Ось Y типового конуса")
        StandardRequireSafeCoordinate(reference.TopElevation, "Верхняя отметка типового конуса")
        Return BridgeConeStandardCalculator.Calculate(parameters.StandardDesign)
    End Function

    ''' <summary>
    ''' Maps a section role to a boundary row: Left and Right give arc rows and Front gives the
    ''' front row.
    ''' </summary>
    Private Shared Function StandardBaselineRow(role As BridgeConeDesignSectionRole,
                                    chartParameter As Double) As StandardBoundaryRow
        Dim kind As StandardBoundaryKind
        Select Case role
            Case BridgeConeDesignSectionRole.Left
                kind = StandardBoundaryKind.LeftArc
            Case BridgeConeDesignSectionRole.Front
                kind = StandardBoundaryKind.Front
            Case BridgeConeDesignSectionRole.Right
                kind = StandardBoundaryKind.RightArc
            Case Else
                Throw New InvalidDataException("Роль сечения типового конуса недопустима.")
        End Select
        ' Arcs use chartParameter as the radial angle, with section parameter 0. Front uses a
        ' fixed radial π/2 and chartParameter as the section parameter. For example, Left at 0.3
        ' gives (LeftArc, 0.3, 0, 0), and Front at 0.3 gives (Front, π/2, 0.3, 0).
        Dim radialParameter = If(role = BridgeConeDesignSectionRole.Front, Math.PI / 2.0, chartParameter)
        Dim sectionParameter = If(role = BridgeConeDesignSectionRole.Front, chartParameter, 0.0)
        Return New StandardBoundaryRow(kind, radialParameter, sectionParameter, 0.0)
    End Function

    Private Shared Sub StandardValidatePatchDescriptor(descriptor As BridgeConeStandardPatchDescriptor,
                                           calculation As BridgeConeStandardCalculationResult)
        ' Enum.IsDefined rejects integers cast into BridgeConeStandardPatchKind that match no
        ' declared member.
        If Not [Enum].IsDefined(GetType(BridgeConeStandardPatchKind), descriptor.Kind) Then
            Throw New InvalidDataException("Тип участка типового конуса недопустим.")
        End If
        ' A Slope patch must name an existing tier, 0 through Tiers.Count - 1. Every other kind
        ' must carry exactly -1, so a stray tier index on a horizontal patch is reported and not
        ' ignored.
        If descriptor.Kind = BridgeConeStandardPatchKind.Slope Then
            If descriptor.TierIndex < 0 OrElse descriptor.TierIndex >= calculation.Tiers.Count Then
                Throw New InvalidDataException("Номер яруса участка типового конуса недопустим.")
            End If
        ElseIf descriptor.TierIndex <> -1 Then
            Throw New InvalidDataException("Для горизонтального участка не должен задаваться ярус.")
        End If
    End Sub

    Private Shared Function StandardPatchValue(row As StandardBoundaryRow,
                                   descriptor As BridgeConeStandardPatchDescriptor,
                                   calculation As BridgeConeStandardCalculationResult) As BridgeConeDesignPoint
        Dim incomingKind = If(descriptor.Kind = BridgeConeStandardPatchKind.Slope,
                              StandardIncomingPatchKind.Slope,
                              StandardIncomingPatchKind.HorizontalWedge)
        ' Math.Max clamps the first column argument to 0 for the -1 index of horizontal patches,
        ' while the raw TierIndex is still passed as the fourth argument.
        Dim column = New StandardProfileColumn(Math.Max(0, descriptor.TierIndex), 0.0, incomingKind, descriptor.TierIndex, Nothing, False)
        Return StandardPatchNormal(row, column, calculation)
    End Function


    ''' <summary>
    ''' Builds an unnormalized analytic normal and its exact first and second derivatives with
    ''' respect to chartParameter. StandardNormalizePatchJet then turns them into a unit normal jet.
    ''' </summary>
    Private Shared Function StandardPatchJet(role As BridgeConeDesignSectionRole,
                                 chartParameter As Double,
                                 descriptor As BridgeConeStandardPatchDescriptor,
                                 calculation As BridgeConeStandardCalculationResult) As StandardPatchDirectionJet
        Dim zero = New BridgeConeDesignPoint(0.0, 0.0, 0.0)
        Dim raw As BridgeConeDesignPoint
        ' A horizontal wedge has the constant upward normal, so its derivatives are zero.
        If descriptor.Kind = BridgeConeStandardPatchKind.HorizontalWedge Then
            raw = New BridgeConeDesignPoint(0.0, 0.0, 1.0)
        Else
            Dim tier = calculation.Tiers(descriptor.TierIndex)
            ' On the front section a slope's normal does not depend on the chart parameter, so the
            ' raw vector (-1, 0, FrontSlope) has zero derivatives.
            If role = BridgeConeDesignSectionRole.Front Then
                Return StandardNormalizePatchJet(New BridgeConeDesignPoint(-1.0, 0.0, tier.FrontSlope), zero, zero)
            End If
            ' On an arc, the normal turns with the angle θ = chartParameter. sideSign mirrors Y
            ' for the left arc. For example, on the right arc at θ = 0 with FrontSlope 1.5 and
            ' SideSlope 1, raw is (0, 1.5, 1.5), which normalizes to about (0, 0.707, 0.707).
            Dim sinTheta = Math.Sin(chartParameter)
            Dim cosTheta = Math.Cos(chartParameter)
            Dim sideSign = If(role = BridgeConeDesignSectionRole.Left, -1.0, 1.0)
            raw = New BridgeConeDesignPoint(-tier.SideSlope * sinTheta,
                                            sideSign * tier.FrontSlope * cosTheta,
                                            StandardProduct(tier.FrontSlope, tier.SideSlope, "Компонента нормали типового конуса"))
            ' These are the exact θ-derivatives of raw: -S sinθ gives -S cosθ then S sinθ, and
            ' sideSign·F cosθ gives -sideSign·F sinθ then -sideSign·F cosθ. The Z component is
            ' constant, so its derivatives are 0.
            Dim rawD1 = New BridgeConeDesignPoint(-tier.SideSlope * cosTheta, -sideSign * tier.FrontSlope * sinTheta, 0.0)
            Dim rawD2 = New BridgeConeDesignPoint(tier.SideSlope * sinTheta, -sideSign * tier.FrontSlope * cosTheta, 0.0)
            Return StandardNormalizePatchJet(raw, rawD1, rawD2)
        End If
        Return StandardNormalizePatchJet(raw, zero, zero)
    End Function

    ''' <summary>
    ''' Returns n = r / |r| and its first two derivatives, given r, r' and r''. Throws when r is
    ''' zero or non-finite, since a zero vector has no direction.
    ''' </summary>
    Private Shared Function StandardNormalizePatchJet(raw As BridgeConeDesignPoint,
                                          rawD1 As BridgeConeDesignPoint,
                                          rawD2 As BridgeConeDesignPoint) As StandardPatchDirectionJet
        ' All three vectors are divided by r's largest absolute component. This leaves the
        ' direction and its derivatives unchanged, but keeps the squared length below from
        ' overflowing or underflowing.
        Dim infinityNorm = Math.Max(Math.Abs(raw.X), Math.Max(Math.Abs(raw.Y), Math.Abs(raw.Z)))
        If Not StandardIsFinite(infinityNorm) OrElse infinityNorm <= 0.0 Then
            Throw New InvalidDataException("Аналитическая нормаль типового конуса вырождена.")
        End If
        Dim scaledValue = StandardVectorScale(raw, 1.0 / infinityNorm)
        Dim scaledD1 = StandardVectorScale(rawD1, 1.0 / infinityNorm)
        Dim scaledD2 = StandardVectorScale(rawD2, 1.0 / infinityNorm)
        ' After scaling, the largest component is 1, so the length lies between 1 and √3. For
        ' example, raw (3, 0, 4) scales to (0.75, 0, 1), whose length is 1.25, giving the unit
        ' normal (0.6, 0, 0.8).
        Dim length = Math.Sqrt(StandardVectorDot(scaledValue, scaledValue))
        If Not StandardIsFinite(length) OrElse length <= 0.0 Then
            Throw New InvalidDataException("Длина аналитической нормали типового конуса недопустима.")
        End If
        ' With s = r·r, these are s' = 2 r·r' and s'' = 2(r'·r' + r·r'').
        Dim firstProjection = 2.0 * StandardVectorDot(scaledValue, scaledD1)
        Dim secondProjection = 2.0 * (StandardVectorDot(scaledD1, scaledD1) + StandardVectorDot(scaledValue, scaledD2))
        Dim inverseLength = 1.0 / length
        ' These are the derivatives of s^(-1/2): first -½ s^(-3/2) s', then ¾ s^(-5/2) s'² - ½
        ' s^(-3/2) s''. inverseLength stands for s^(-1/2).
        Dim d1Coefficient = -0.5 * inverseLength ^ 3 * firstProjection
        Dim d2Coefficient = 0.75 * inverseLength ^ 5 * firstProjection * firstProjection - 0.5 * inverseLength ^ 3 * secondProjection
        ' Product rule for n = r · s^(-1/2): n' = r'/L + r·c1, and n'' = r''/L + 2 r'·c1 + r·c2.
        Return New StandardPatchDirectionJet(
        StandardVectorScale(scaledValue, inverseLength),
        StandardVectorAdd(StandardVectorScale(scaledD1, inverseLength), StandardVectorScale(scaledValue, d1Coefficient)),
        StandardVectorAdd(StandardVectorAdd(StandardVectorScale(scaledD2, inverseLength), StandardVectorScale(scaledD1, 2.0 * d1Coefficient)), StandardVectorScale(scaledValue, d2Coefficient)))
    End Function


    ''' <summary>
    ''' Merges two unit normal jets into m = (a + b) / (1 + a·b). For unit a and b, a·m = b·m = 1,
    ''' so m moves each adjacent face by one unit along its own normal. For example, a = (1,0,0) and
    ''' b = (0,1,0) give m = (1,1,0).
    ''' </summary>
    Private Shared Function StandardMiterDerivativeJet(first As StandardPatchDirectionJet,
                                           second As StandardPatchDirectionJet) As StandardPatchDirectionJet
        Dim sum = StandardVectorAdd(first.Value, second.Value)
        Dim sumD1 = StandardVectorAdd(first.D1, second.D1)
        Dim sumD2 = StandardVectorAdd(first.D2, second.D2)
        ' dotD1 and dotD2 are the first and second derivatives of a·b by the product rule. The
        ' middle term of dotD2 is doubled because a'·b' appears twice.
        Dim dot = StandardVectorDot(first.Value, second.Value)
        Dim dotD1 = StandardVectorDot(first.D1, second.Value) + StandardVectorDot(first.Value, second.D1)
        Dim dotD2 = StandardVectorDot(first.D2, second.Value) + 2.0 * StandardVectorDot(first.D1, second.D1) + StandardVectorDot(first.Value, second.D2)
        ' 1 + a·b goes to zero as the normals become opposite, and then the miter grows without
        ' bound. At or below StandardTiny, the merge is refused.
        Dim denominator = 1.0 + dot
        If Not StandardIsFinite(denominator) OrElse denominator <= StandardTiny Then
            Throw New InvalidDataException("Смежные нормали типового конуса направлены противоположно.")
        End If
        Dim inverse = 1.0 / denominator
        ' These are the derivatives of 1/D: first -D'/D², then 2D'²/D³ - D''/D².
        Dim inverseD1 = -dotD1 / (denominator * denominator)
        Dim inverseD2 = 2.0 * dotD1 * dotD1 / (denominator * denominator * denominator) - dotD2 / (denominator * denominator)
        ' Product rule for sum · (1/D): value, then sum'·inv + sum·inv', then sum''·inv + 2
        ' sum'·inv' + sum·inv''.
        Return New StandardPatchDirectionJet(
            StandardVectorScale(sum, inverse),
        StandardVectorAdd(StandardVectorScale(sumD1, inverse), StandardVectorScale(sum, inverseD1)),
        StandardVectorAdd(StandardVectorAdd(StandardVectorScale(sumD2, inverse), StandardVectorScale(sumD1, 2.0 * inverseD1)), StandardVectorScale(sum, inverseD2)))
    End Function


    Private Shared Function StandardVectorAdd(first As BridgeConeDesignPoint, second As BridgeConeDesignPoint) As BridgeConeDesignPoint
        Return New BridgeConeDesignPoint(first.X + second.X, first.Y + second.Y, first.Z + second.Z)
    End Function

    Private Shared Function StandardVectorScale(value As BridgeConeDesignPoint, factor As Double) As BridgeConeDesignPoint
        Return New BridgeConeDesignPoint(value.X * factor, value.Y * factor, value.Z * factor)
    End Function

    Private Shared Function StandardVectorDot(first As BridgeConeDesignPoint, second As BridgeConeDesignPoint) As Double
        Return first.X * second.X + first.Y * second.Y + first.Z * second.Z
    End Function

    ''' <summary>
    ''' Builds a point only after every component passes StandardRequireSafeCoordinate. The caption
    ''' is suffixed with the axis letter so an error names the component.
    ''' </summary>
    Private Shared Function StandardBaselineVector(x As Double, y As Double, z As Double, caption As String) As BridgeConeDesignPoint
        StandardRequireSafeCoordinate(x, caption & " X")
        StandardRequireSafeCoordinate(y, caption & " Y")
        StandardRequireSafeCoordinate(z, caption & " Z")
        Return New BridgeConeDesignPoint(x, y, z)
    End Function


    ''' <summary>
    ''' Builds an evaluation context from the parameters and a reference point. The calculation runs
    ''' on a private copy of the design, so the stored specification and the calculation agree with
    ''' each other.
    ''' </summary>
    Friend Shared Function CreateStandardEvaluationContext(parameters As BridgeConeEndDesignParameters,
                                                       reference As BridgeConeStandardReference) As BridgeConeStandardEvaluationContext
        If parameters Is Nothing Then Throw New ArgumentNullException(NameOf(parameters))
        If reference Is Nothing Then Throw New ArgumentNullException(NameOf(reference))
        If parameters.StandardDesign Is Nothing Then Throw New InvalidDataException("Параметры типового конуса отсутствуют.")
        StandardRequireSafeCoordinate(reference.AxisX, "Ось X типового конуса")
        StandardRequireSafeCoordinate(reference.CenterY, "Ось Y типового конуса")
        StandardRequireSafeCoordinate(reference.TopElevation, "Верхняя отметка типового конуса")
        ' The clone is built from the design's copied fields, so later edits to those fields in
        ' the caller's StandardDesign object do not reach the context's specification.
        Dim specification = StandardAttachedContextCloneSpecification(parameters.StandardDesign)
        Dim calculation = BridgeConeStandardCalculator.Calculate(specification)
        ' A new reference with the same three coordinates is stored in place of the caller's
        ' instance.
        Dim normalizedReference = New BridgeConeStandardReference(reference.AxisX, reference.CenterY, reference.TopElevation)
        Return New BridgeConeStandardEvaluationContext(specification, normalizedReference, calculation)
    End Function


    ''' <summary>
    ''' Forwards to BridgeConeStandardFinishedB0Arc.Create. The default budget is 4097 nodes.
    ''' </summary>
    Friend Shared Function CreateStandardFinishedB0Arc(context As BridgeConeStandardEvaluationContext,
                                                   finishedHeight As Double,
                                                   role As BridgeConeDesignSectionRole,
                                                   tolerance As Double,
                                                   Optional maximumNodes As Integer = 4097) As BridgeConeStandardFinishedB0Arc
        Return BridgeConeStandardFinishedB0Arc.Create(context, finishedHeight, role, tolerance, maximumNodes)
    End Function

    ''' <summary>
    ''' Resolves where the actual cap meets the cone. Both finished cap edges are lowered by
    ''' finishedDrop and ordered by Y. Their plan span and front scale are checked, and then the
    ''' left and right finished arcs are built with half the tolerance and half the node budget
    ''' each.
    ''' </summary>
    Friend Shared Function ResolveStandardActualCapReference(
    context As BridgeConeStandardEvaluationContext,
    attachment As BridgeConeNasadkaAttachment,
    finishedDrop As Double,
    finishedHeight As Double,
    tolerance As Double,
    Optional maximumNodes As Integer = 4097) As BridgeConeStandardActualCapReference
        If context Is Nothing Then Throw New ArgumentNullException(NameOf(context))
        If attachment Is Nothing Then Throw New InvalidDataException("Привязка типового конуса к насадке отсутствует.")
        StandardRequireSafeCoordinate(finishedDrop, "Вертикальное понижение готовой поверхности")
        If finishedDrop < 0.0 Then Throw New InvalidDataException("Вертикальное понижение готовой поверхности не может быть отрицательным.")
        StandardRequireSafeCoordinate(tolerance, "Точность привязки фактической насадки")
        If tolerance <= 0.0 Then Throw New InvalidDataException("Точность привязки фактической насадки должна быть положительной.")
        ' The total node budget must lie in 18..16385. The smallest budget gives 9 nodes per arc,
        ' and the largest gives 8192 left and 8193 right.
        If maximumNodes < 18 OrElse maximumNodes > 16385 Then _
   Throw New InvalidDataException("Допустимое суммарное число узлов привязки — от 18 до 16385.")
        ' Each arc gets half the tolerance. The zero check catches a positive tolerance so small
        ' that halving it underflows to 0.
        Dim profileTolerance = tolerance * 0.5
        If profileTolerance = 0.0 Then _
     Throw New InvalidDataException("Точность привязки меньше минимального представимого числа.")
        Dim leftFinished = StandardAttachedContextFinishedPoint(attachment.TopLeft, finishedDrop, "Левый край фактической насадки")
        Dim rightFinished = StandardAttachedContextFinishedPoint(attachment.TopRight, finishedDrop, "Правый край фактической насадки")
        Dim sourceLeft As BridgeConeDesignPoint
        Dim sourceRight As BridgeConeDesignPoint
        ' The edge with the smaller Y becomes sourceLeft, whichever attachment field it came from.
        ' If both Y values are equal, the order is kept and the span check below rejects the cap.
        If leftFinished.Y <= rightFinished.Y Then
            sourceLeft = leftFinished
            sourceRight = rightFinished
        Else
            sourceLeft = rightFinished
            sourceRight = leftFinished
        End If
        Dim spanY = sourceRight.Y - sourceLeft.Y
        StandardRequireSafeCoordinate(spanY, "Поперечный пролёт фактической насадки")
        If spanY <= 0.0 Then _
     Throw New InvalidDataException("Фактическая насадка должна иметь положительный поперечный пролёт.")
        Dim deltaX = sourceRight.X - sourceLeft.X
        Dim deltaY = sourceRight.Y - sourceLeft.Y
        Dim deltaZ = sourceRight.Z - sourceLeft.Z
        StandardRequireSafeCoordinate(deltaX, "Продольное смещение фактической насадки")
        StandardRequireSafeCoordinate(deltaY, "Поперечное смещение фактической насадки")
        StandardRequireSafeCoordinate(deltaZ, "Перепад отметок фактической насадки")
        ' The plan length is built from the X and Y offsets only, so the elevation difference
        ' deltaZ does not lengthen it.
        Dim planLength = StandardStableNorm(deltaX, deltaY)
        If planLength <= 0.0 Then _
     Throw New InvalidDataException("Плановая длина фактической насадки должна быть положительной.")
        ' These divisions are checked only for representability, so an extreme ratio is reported
        ' with its own caption before any later step uses it.
        StandardRequireSafeCoordinate(deltaX / planLength, "Направление фактической насадки X")
        StandardRequireSafeCoordinate(deltaY / planLength, "Направление фактической насадки Y")
        StandardRequireSafeCoordinate(deltaZ / planLength, "Направление фактической насадки Z")
        Dim width = context.AbutmentWidth
        ' scale is the cap's plan length divided by the context's abutment width. For example, a
        ' plan length of 12 against a width of 10 gives 1.2.
        Dim scale = planLength / width
        StandardRequireSafeCoordinate(scale, "Масштаб фронта фактической насадки")
        If scale <= 0.0 Then _
     Throw New InvalidDataException("Масштаб фронта фактической насадки должен быть представимым положительным числом.")
        StandardRequireSafeCoordinate(deltaX / width, "Производная фронта фактической насадки X")
        StandardRequireSafeCoordinate(deltaY / width, "Производная фронта фактической насадки Y")
        StandardRequireSafeCoordinate(deltaZ / width, "Производная фронта фактической насадки Z")
        Dim midpointX = sourceLeft.X + deltaX * 0.5
        Dim midpointY = sourceLeft.Y + deltaY * 0.5
        StandardRequireSafeCoordinate(midpointX, "Середина фронта фактической насадки X")
        StandardRequireSafeCoordinate(midpointY, "Середина фронта фактической насадки Y")
        ' If the two edges are so close in floating point that their midpoint rounds onto one of
        ' them, the front has no distinct middle point, and the cap is rejected.
        If (midpointX = sourceLeft.X AndAlso midpointY = sourceLeft.Y) OrElse
    (midpointX = sourceRight.X AndAlso midpointY = sourceRight.Y) Then _
     Throw New InvalidDataException("Середина фронта фактической насадки не представима отдельно от её краёв.")
        ' The node budget is split with the extra node going right. 4097 gives 2048 left and 2049
        ' right, and the minimum of 18 gives 9 and 9.
        Dim leftNodes = maximumNodes \ 2
        Dim rightNodes = maximumNodes - leftNodes
        ' Both arcs are built at the same finishedHeight, each from its own share of the node
        ' budget.
        Dim leftArc = CreateStandardFinishedB0Arc(context, finishedHeight, BridgeConeDesignSectionRole.Left, profileTolerance, leftNodes)
        Dim rightArc = CreateStandardFinishedB0Arc(context, finishedHeight, BridgeConeDesignSectionRole.Right, profileTolerance, rightNodes)
        Return New BridgeConeStandardActualCapReference(sourceLeft, sourceRight, planLength, width, leftArc, rightArc)
    End Function

    ''' <summary>
    ''' Copies the six scalar design fields and each lower tier's Height and FrontSlope into new
    ''' objects. A null LowerTiers list stays null.
    ''' </summary>
    Private Shared Function StandardAttachedContextCloneSpecification(source As BridgeConeStandardParameters) As BridgeConeStandardParameters
        Dim result As New BridgeConeStandardParameters With {
            .UpperTierHeight = source.UpperTierHeight,
            .MinimumEmbankmentWidth = source.MinimumEmbankmentWidth,
            .AbutmentWidth = source.AbutmentWidth,
            .SideSlope = source.SideSlope,
            .UpperFrontSlope = source.UpperFrontSlope,
            .MinimumProjection = source.MinimumProjection
        }
        If source.LowerTiers Is Nothing Then
            result.LowerTiers = Nothing
            Return result
        End If
        ' The new object's list is cleared before copying, so the clone holds exactly the source
        ' tiers, in order.
        result.LowerTiers.Clear()
        For Each tier In source.LowerTiers
            ' A null tier entry is copied as null, so tier positions in the clone match the
            ' source.
            If tier Is Nothing Then
                result.LowerTiers.Add(Nothing)
            Else
                result.LowerTiers.Add(New BridgeConeStandardTierParameters With {
                .Height = tier.Height,
                .FrontSlope = tier.FrontSlope
            })
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Returns the source point lowered by finishedDrop, after checking the inputs and the result.
    ''' </summary>
    Private Shared Function StandardAttachedContextFinishedPoint(source As BridgeConeDesignPoint,
                                                 finishedDrop As Double,
                                                 caption As String) As BridgeConeDesignPoint
        StandardRequireSafeCoordinate(source.X, caption & " X")
        StandardRequireSafeCoordinate(source.Y, caption & " Y")
        StandardRequireSafeCoordinate(source.Z, caption & " Z")
        Dim z = source.Z - finishedDrop
        StandardRequireSafeCoordinate(z, caption & " Z")
        ' A nonzero drop can vanish in rounding when Z is very large. For example, Z = 1e20 minus
        ' a drop of 1 gives back 1e20, and such a drop is rejected rather than silently lost.
        If finishedDrop <> 0.0 AndAlso z = source.Z Then _
       Throw New InvalidDataException("Вертикальное понижение фактической насадки не представимо в заданной отметке.")
        Return New BridgeConeDesignPoint(source.X, source.Y, z)
    End Function


    ''' <summary>
    ''' Offsets a baseline jet by finishedHeight along a direction jet: P + h·m, P' + h·m', P'' +
    ''' h·m''. Because h is constant, each derivative only gains the matching direction derivative.
    ''' The depth values pass through unchanged.
    ''' </summary>
    Friend Shared Function CreateStandardFinishedBaselineJet(source As BridgeConeStandardBaselineJet,
                                                         direction As BridgeConeStandardDirectionJet,
                                                         finishedHeight As Double) As BridgeConeStandardFinishedBaselineJet
        If source Is Nothing Then Throw New ArgumentNullException(NameOf(source))
        StandardAttachedValidateBaseline(source)
        ' A zero height returns the baseline's values unchanged and needs no direction, so a null
        ' direction is accepted only in this case.
        If finishedHeight = 0.0 Then Return New BridgeConeStandardFinishedBaselineJet(source.Point, source.D1, source.D2, source.DDepth, source.D1Depth)
        StandardRequireSafeCoordinate(finishedHeight, "Высота готовой поверхности типового конуса")
        If finishedHeight < 0.0 Then Throw New InvalidDataException("Высота готовой поверхности типового конуса не может быть отрицательной.")
        If direction Is Nothing Then Throw New InvalidDataException("Направление готовой поверхности типового конуса отсутствует.")
        StandardAttachedValidateDirection(direction)
        Return New BridgeConeStandardFinishedBaselineJet(
        StandardAttachedAddScaled(source.Point, direction.Value, finishedHeight, "Точка готовой поверхности"),
        StandardAttachedAddScaled(source.D1, direction.D1, finishedHeight, "Первая производная готовой поверхности"),
        StandardAttachedAddScaled(source.D2, direction.D2, finishedHeight, "Вторая производная готовой поверхности"),
        source.DDepth,
        source.D1Depth)
    End Function


    ''' <summary>
    ''' Returns a taper coefficient that falls from 1 at planDistance 0 to 0 at totalLength. It
    ''' follows 1 - S(p), where S(p) = 10p³ - 15p⁴ + 6p⁵ and p = planDistance / totalLength. The
    ''' derivatives are with respect to whatever outer parameter distanceD1 and distanceD2 are taken
    ''' along.
    ''' </summary>
    Friend Shared Function EvaluateStandardTaperJet(planDistance As Double,
                                                totalLength As Double,
                                                distanceD1 As Double,
                                                distanceD2 As Double) As BridgeConeStandardScalarJet2
        StandardRequireSafeCoordinate(planDistance, "Расстояние схода полки типового конуса")
        StandardRequireSafeCoordinate(totalLength, "Длина схода полки типового конуса")
        StandardRequireSafeCoordinate(distanceD1, "Первая производная расстояния схода")
        StandardRequireSafeCoordinate(distanceD2, "Вторая производная расстояния схода")
        If totalLength <= 0.0 Then Throw New InvalidDataException("Длина схода полки типового конуса должна быть положительной.")
        If planDistance < 0.0 OrElse planDistance > totalLength Then Throw New InvalidDataException("Расстояние выходит за длину схода полки типового конуса.")
        ' Exact end values are returned with an explicit Start or End position. S' and S'' vanish
        ' at both ends, so zero derivatives are exact there.
        If planDistance = 0.0 Then Return New BridgeConeStandardScalarJet2(1.0, 0.0, 0.0, BridgeConeStandardTaperPosition.Start)
        If planDistance = totalLength Then Return New BridgeConeStandardScalarJet2(0.0, 0.0, 0.0, BridgeConeStandardTaperPosition.End)
        Dim phase = planDistance / totalLength
        Dim minor = 1.0 - phase
        Dim value As Double
        ' S satisfies 1 - S(p) = S(1 - p), so past the midpoint the value is computed from the
        ' smaller quantity 1 - p, which keeps precision as it approaches 0. At p = 0.5 both forms
        ' give 0.5.
        If phase <= 0.5 Then
            value = 1.0 - phase * phase * phase * (10.0 - 15.0 * phase + 6.0 * phase * phase)
        Else
            value = minor * minor * minor * (10.0 - 15.0 * minor + 6.0 * minor * minor)
        End If
        Dim inverseLength = 1.0 / totalLength
        ' From S'(p) = 30p²(1-p)² and S''(p) = 60p(1-p)(1-2p), scaled by 1/L per derivative. For
        ' example, at p = 0.5, r1Phase is -1.875/L and r2Phase is 0.
        Dim r1Phase = -30.0 * phase * phase * minor * minor * inverseLength
        Dim r2Phase = -60.0 * phase * minor * (1.0 - 2.0 * phase) * inverseLength * inverseLength
        ' Chain rule through the distance: f' = r1·d', and f'' = r2·d'² + r1·d''.
        Dim d1 = r1Phase * distanceD1
        Dim d2 = r2Phase * distanceD1 * distanceD1 + r1Phase * distanceD2
        StandardRequireSafeCoordinate(value, "Коэффициент схода полки типового конуса")
        StandardRequireSafeCoordinate(d1, "Первая производная схода полки типового конуса")
        StandardRequireSafeCoordinate(d2, "Вторая производная схода полки типового конуса")
        Return New BridgeConeStandardScalarJet2(value, d1, d2, BridgeConeStandardTaperPosition.Interior)
    End Function


    ''' <summary>
    ''' Builds the first-order geometry of the attached surfaces at one station. An inner shelf edge
    ''' is chosen or blended using the taper coefficient. The outer edge is offset across the plan
    ''' tangent by shelfWidth times the coefficient. rho then interpolates the upper, shelf and
    ''' lower surfaces.
    ''' </summary>
    Friend Shared Function EvaluateStandardAttachedFirstOrder(upperOuterFinishedJet As BridgeConeStandardFinishedBaselineJet,
                                                          lowerInnerFinishedJet As BridgeConeStandardFinishedBaselineJet,
                                                          lowerAtDepthFinishedJet As BridgeConeStandardFinishedBaselineJet,
                                                          frontExtensionCurveJet2 As BridgeConeStandardCurveJet2,
                                                          taperScalarJet2 As BridgeConeStandardScalarJet2,
                                                          shelfWidth As Double,
                                                          crossfall As Double,
                                                          role As BridgeConeDesignSectionRole,
                                                          rho As Double) As BridgeConeStandardAttachedFirstOrderResult
        If upperOuterFinishedJet Is Nothing Then Throw New ArgumentNullException(NameOf(upperOuterFinishedJet))
        If lowerInnerFinishedJet Is Nothing Then Throw New ArgumentNullException(NameOf(lowerInnerFinishedJet))
        If lowerAtDepthFinishedJet Is Nothing Then Throw New ArgumentNullException(NameOf(lowerAtDepthFinishedJet))
        If frontExtensionCurveJet2 Is Nothing Then Throw New ArgumentNullException(NameOf(frontExtensionCurveJet2))
        If taperScalarJet2 Is Nothing Then Throw New ArgumentNullException(NameOf(taperScalarJet2))
        StandardAttachedValidateFinished(upperOuterFinishedJet, "Верхняя готовая граница")
        StandardAttachedValidateFinished(lowerInnerFinishedJet, "Внутренняя готовая граница")
        StandardAttachedValidateFinished(lowerAtDepthFinishedJet, "Нижняя готовая граница")
        StandardAttachedValidateCurve(frontExtensionCurveJet2)
        StandardAttachedValidateScalar(taperScalarJet2)
        StandardRequireSafeCoordinate(shelfWidth, "Ширина полки типового конуса")
        StandardRequireSafeCoordinate(crossfall, "Поперечный уклон полки типового конуса")
        StandardRequireSafeCoordinate(rho, "Поперечный параметр поверхности типового конуса")
        If shelfWidth < 0.0 Then Throw New InvalidDataException("Ширина полки типового конуса не может быть отрицательной.")
        ' rho is the cross-surface parameter and must lie in [0, 1].
        If rho < 0.0 OrElse rho > 1.0 Then Throw New InvalidDataException("Поперечный параметр поверхности должен быть от нуля до единицы.")
        Dim sign = StandardAttachedRoleSign(role)
        Dim coefficient = taperScalarJet2.Value
        Dim coefficientD1 = taperScalarJet2.D1
        Dim coefficientD2 = taperScalarJet2.D2
        ' Besides the explicit Start and End positions, an interior coefficient of exactly 1 or 0
        ' is treated as the front or lower state. The edge is then taken straight from the
        ' matching curve, not rebuilt through blend arithmetic that may not reproduce it bit for
        ' bit.
        Dim front = taperScalarJet2.Position = BridgeConeStandardTaperPosition.Start OrElse
                (taperScalarJet2.Position = BridgeConeStandardTaperPosition.Interior AndAlso coefficient = 1.0)
        Dim lower = taperScalarJet2.Position = BridgeConeStandardTaperPosition.End OrElse
                (taperScalarJet2.Position = BridgeConeStandardTaperPosition.Interior AndAlso coefficient = 0.0)
        Dim edge As BridgeConeDesignPoint
        Dim edgeD1 As BridgeConeDesignPoint
        Dim edgeD2 As BridgeConeDesignPoint
        If lower Then
            edge = lowerInnerFinishedJet.Point
            edgeD1 = lowerInnerFinishedJet.D1
            edgeD2 = lowerInnerFinishedJet.D2
        ElseIf front Then
            edge = frontExtensionCurveJet2.Point
            edgeD1 = frontExtensionCurveJet2.D1
            edgeD2 = frontExtensionCurveJet2.D2
        Else
            ' The edge is lowerInner + c·Δ, with Δ = front - lowerInner. Its derivatives follow
            ' the product rule: E' = L' + c'Δ + cΔ', and E'' = L'' + c''Δ + 2c'Δ' + cΔ''.
            Dim delta = StandardAttachedSubtract(frontExtensionCurveJet2.Point, lowerInnerFinishedJet.Point)
            Dim deltaD1 = StandardAttachedSubtract(frontExtensionCurveJet2.D1, lowerInnerFinishedJet.D1)
            Dim deltaD2 = StandardAttachedSubtract(frontExtensionCurveJet2.D2, lowerInnerFinishedJet.D2)
            edge = StandardAttachedAddScaled(lowerInnerFinishedJet.Point, delta, coefficient, "Внутренняя кромка полки")
            edgeD1 = StandardAttachedPoint(
            lowerInnerFinishedJet.D1.X + coefficientD1 * delta.X + coefficient * deltaD1.X,
            lowerInnerFinishedJet.D1.Y + coefficientD1 * delta.Y + coefficient * deltaD1.Y,
            lowerInnerFinishedJet.D1.Z + coefficientD1 * delta.Z + coefficient * deltaD1.Z,
            "Первая производная внутренней кромки полки")
            edgeD2 = StandardAttachedPoint(
            lowerInnerFinishedJet.D2.X + coefficientD2 * delta.X + 2.0 * coefficientD1 * deltaD1.X + coefficient * deltaD2.X,
            lowerInnerFinishedJet.D2.Y + coefficientD2 * delta.Y + 2.0 * coefficientD1 * deltaD1.Y + coefficient * deltaD2.Y,
            lowerInnerFinishedJet.D2.Z + coefficientD2 * delta.Z + 2.0 * coefficientD1 * deltaD1.Z + coefficient * deltaD2.Z,
            "Вторая производная внутренней кромки полки")
        End If
        Dim outerEdge = edge
        Dim outerEdgeD1 = edgeD1
        ' The shelf exists only when both the width and the coefficient are positive; otherwise
        ' the outer edge is the edge itself.
        If shelfWidth > 0.0 AndAlso coefficient > 0.0 Then
            Dim planTangent = StandardStableNorm(edgeD1.X, edgeD1.Y)
            If planTangent = 0.0 Then Throw New InvalidDataException("Плановая касательная полки типового конуса вырождена.")
            ' (tx, ty) is the unit plan tangent. A vertical tangent has no plan direction and is
            ' rejected.
            Dim tx = edgeD1.X / planTangent
            Dim ty = edgeD1.Y / planTangent
            Dim tangentD1 = tx * edgeD2.X + ty * edgeD2.Y
            ' The derivative of the unit tangent is the part of E'' perpendicular to t, divided by
            ' the plan speed: (E''xy - t(t·E''xy)) / |E'xy|.
            Dim nxD1 = (edgeD2.X - tx * tangentD1) / planTangent
            Dim nyD1 = (edgeD2.Y - ty * tangentD1) / planTangent
            ' The cross direction is the plan tangent turned 90° to the side given by sign, with
            ' crossfall as its rise per unit of horizontal width. For example, tangent (1, 0) with
            ' sign 1 and crossfall -0.02 gives (0, 1, -0.02).
            Dim cross = StandardAttachedPoint(-sign * ty, sign * tx, crossfall, "Поперечное направление полки типового конуса")
            Dim crossD1 = StandardAttachedPoint(-sign * nyD1, sign * nxD1, 0.0, "Производная поперечного направления полки")
            ' The outer edge is edge + w·c·cross. Its first derivative adds w(c'·cross +
            ' c·cross'), and only this first derivative is carried forward. For example, w = 2 and
            ' c = 0.5 shift the edge by one cross vector.
            outerEdge = StandardAttachedAddScaled(edge, cross, shelfWidth * coefficient, "Внешняя кромка полки")
            outerEdgeD1 = StandardAttachedPoint(
            edgeD1.X + shelfWidth * (coefficientD1 * cross.X + coefficient * crossD1.X),
            edgeD1.Y + shelfWidth * (coefficientD1 * cross.Y + coefficient * crossD1.Y),
            edgeD1.Z + shelfWidth * (coefficientD1 * cross.Z + coefficient * crossD1.Z),
            "Первая производная внешней кромки полки")
        End If
        ' The upper surface spans from the upper outer boundary to the inner edge. Its cross
        ' derivative D3 is the difference of its two end points.
        Dim upper = StandardAttachedInterpolateExact(upperOuterFinishedJet.Point, edge, rho, "Поверхность сопряжения")
        Dim upperD1 = StandardAttachedInterpolateExact(upperOuterFinishedJet.D1, edgeD1, rho, "Производная поверхности сопряжения")
        Dim upperD3 = StandardAttachedPointFromDifference(edge, upperOuterFinishedJet.Point, "Поперечная производная поверхности сопряжения")
        ' Во влекающем узле ровно равная поверхность сопряжения не содержит
        ' поперечного аргумента на этом продолжении кривой.
        Dim upperHasDepthArgument = Not StandardAttachedExactZero(upperD3)
        Dim upperSurface = StandardAttachedSurface(upper, upperD1, upperD3, upperHasDepthArgument, True, sign, "Поверхность сопряжения")
        Dim mid = StandardAttachedInterpolateExact(edge, outerEdge, rho, "Полка типового конуса")
        Dim midD1 = StandardAttachedInterpolateExact(edgeD1, outerEdgeD1, rho, "Производная полки типового конуса")
        Dim midD3 = StandardAttachedPointFromDifference(outerEdge, edge, "Поперечная производная полки типового конуса")
        ' The shelf has a cross extent only when it was actually built above, so the same
        ' condition decides its depth-argument flag.
        Dim midSurface = StandardAttachedSurface(mid, midD1, midD3, shelfWidth > 0.0 AndAlso coefficient > 0.0, False, sign, "Полка типового конуса")
        Dim lowerPoint As BridgeConeDesignPoint
        Dim lowerPointD1 As BridgeConeDesignPoint
        ' In the lower state, the lower jet is used directly. Otherwise the offset from the inner
        ' boundary to the lower boundary is carried over to the outer shelf edge, so the lower
        ' surface follows the shelf.
        If lower Then
            lowerPoint = lowerAtDepthFinishedJet.Point
            lowerPointD1 = lowerAtDepthFinishedJet.D1
        Else
            Dim lowerDifference = StandardAttachedPointFromDifference(lowerAtDepthFinishedJet.Point, lowerInnerFinishedJet.Point, "Смещение нижней поверхности типового конуса")
            Dim lowerDifferenceD1 = StandardAttachedPointFromDifference(lowerAtDepthFinishedJet.D1, lowerInnerFinishedJet.D1, "Смещение производной нижней поверхности типового конуса")
            lowerPoint = StandardAttachedAddDeltaExact(outerEdge, lowerDifference, "Нижняя поверхность типового конуса")
            lowerPointD1 = StandardAttachedAddDeltaExact(outerEdgeD1, lowerDifferenceD1, "Производная нижней поверхности типового конуса")
        End If
        ' The lower surface takes its cross derivative from the lower jet's DDepth, not from a
        ' difference of points.
        Dim lowerSurface = StandardAttachedSurface(lowerPoint, lowerPointD1, lowerAtDepthFinishedJet.DDepth, True, False, sign, "Нижняя поверхность типового конуса")
        Return New BridgeConeStandardAttachedFirstOrderResult(upperSurface, midSurface, lowerSurface, edge, outerEdge)
    End Function

End Class
