' Computes the geometry of a tiered cone embankment at a bridge abutment and returns it as
' read-only result objects. Calculate validates the input and derives the axis height h0, the
' crossover height hm and the governing design height. It classifies the vertex case, then builds
' the upper tier and one tier per lower-tier input, from top to bottom, each through CreateTier.
' CreateTier treats a tier as a frustum of a quarter elliptic cone whose plan semi-axes at depth h
' are h times the side slope and h times the front slope, integrates its coefficients numerically
' and emits six control points. Every arithmetic step goes through checked helpers that throw
' InvalidDataException on NaN, infinity, overflow or a zero denominator rather than passing such
' values on.
Option Strict On
Option Explicit On
Option Infer Off

Imports System
Imports System.Collections.Generic
Imports System.IO

''' <summary>
''' Характерная точка параметрической поверхности конуса.
''' </summary>
''' <remarks>
''' Координаты задаются в локальной системе оси конуса. Кривая AB пересекает ось X в точке A и ось Y в точке B.
''' </remarks>
Public NotInheritable Class BridgeConeStandardControlPoint
   Private ReadOnly _Name As String
   Private ReadOnly _X As Double
   Private ReadOnly _Y As Double
   ''' <summary>
   ''' For points C through F, CreateControlPoints stores here the norm of side slope times cosine
   ''' and front slope times sine at that point's angle.
   ''' </summary>
   Private ReadOnly _SlopeRatio As Double

   ''' <summary>
   ''' Friend, so only code in this assembly creates points. This constructor checks no argument;
   ''' CreateControlPoints validates the values first.
   ''' </summary>
   Friend Sub New(ByVal name As String, ByVal x As Double, ByVal y As Double, ByVal slopeRatio As Double)
      _Name = name
      _X = x
      _Y = y
      _SlopeRatio = slopeRatio
   End Sub

   Public ReadOnly Property Name As String
      Get
         Return _Name
      End Get
   End Property

   Public ReadOnly Property X As Double
      Get
         Return _X
      End Get
   End Property

   Public ReadOnly Property Y As Double
      Get
         Return _Y
      End Get
   End Property

   ''' <summary>
   ''' Возвращает суммарный единичный уклон точки в локальной плоскости.
   ''' Для случая A равен фронтальному откосу, для B равен боковому откосу.
   ''' </summary>
   Public ReadOnly Property SlopeRatio As Double
      Get
         Return _SlopeRatio
      End Get
   End Property
End Class

''' <summary>
''' Результат расчета отдельного яруса по ОДМ 218.2.027-2014.
''' </summary>
Public NotInheritable Class BridgeConeStandardTierResult
   Private ReadOnly _SideSlope As Double
   Private ReadOnly _FrontSlope As Double
   Private ReadOnly _InnerDepth As Double
   Private ReadOnly _OuterDepth As Double
   ''' <summary>
   ''' These hold the scaled values from CreateTier: half the K integral, π/12 times side times
   ''' front slope, and four times the F integral divided by the side slope.
   ''' </summary>
   Private ReadOnly _K As Double
   Private ReadOnly _Delta As Double
   Private ReadOnly _F As Double
   Private ReadOnly _SurfaceArea As Double
   Private ReadOnly _EarthVolume As Double
   Private ReadOnly _OuterArcLength As Double
   Private ReadOnly _VirtualApexElevation As Double
   ''' <summary>
   ''' CreateControlPoints fills this list in the order A, B, C, D, E, F.
   ''' </summary>
   Private ReadOnly _ControlPoints As List(Of BridgeConeStandardControlPoint)

   ''' <summary>
   ''' Stores every argument as given; CreateTier has already validated the slopes and depths and
   ''' rejected an outer depth not greater than the inner one.
   ''' </summary>
   Friend Sub New(ByVal sideSlope As Double, ByVal frontSlope As Double, ByVal innerDepth As Double,
      ByVal outerDepth As Double, ByVal k As Double, ByVal delta As Double, ByVal f As Double,
      ByVal surfaceArea As Double, ByVal earthVolume As Double, ByVal outerArcLength As Double,
      ByVal virtualApexElevation As Double, ByVal controlPoints As List(Of BridgeConeStandardControlPoint))
      _SideSlope = sideSlope
      _FrontSlope = frontSlope
      _InnerDepth = innerDepth
      _OuterDepth = outerDepth
      _K = k
      _Delta = delta
      _F = f
      _SurfaceArea = surfaceArea
      _EarthVolume = earthVolume
      _OuterArcLength = outerArcLength
      _VirtualApexElevation = virtualApexElevation
      _ControlPoints = controlPoints
   End Sub

   ''' <summary>
   ''' Возвращает боковой откос яруса.
   ''' Для верхнего и первого нижнего яруса это исходный боковой откос, для последующих нижних ярусов значение пересчитано.
   ''' </summary>
   Public ReadOnly Property SideSlope As Double
      Get
         Return _SideSlope
      End Get
   End Property

   ''' <summary>
   ''' Возвращает фронтальный откос яруса.
   ''' </summary>
   Public ReadOnly Property FrontSlope As Double
      Get
         Return _FrontSlope
      End Get
   End Property

   ''' <summary>
   ''' Возвращает внутреннюю глубину яруса.
   ''' </summary>
   Public ReadOnly Property InnerDepth As Double
      Get
         Return _InnerDepth
      End Get
   End Property

   ''' <summary>
   ''' Возвращает внешнюю глубину яруса.
   ''' </summary>
   Public ReadOnly Property OuterDepth As Double
      Get
         Return _OuterDepth
      End Get
   End Property

   ''' <summary>
   ''' Возвращает коэффициент K таблицы 12 для поправки боковой поверхности.
   ''' </summary>
   Public ReadOnly Property K As Double
      Get
         Return _K
      End Get
   End Property

   ''' <summary>
   ''' Возвращает коэффициент Delta таблицы 12 для приведения объема грунта к единицам площади основания.
   ''' </summary>
   Public ReadOnly Property Delta As Double
      Get
         Return _Delta
      End Get
   End Property

   ''' <summary>
   ''' Возвращает коэффициент F таблицы 12 для расчета длины дуги на внешней глубине.
   ''' </summary>
   Public ReadOnly Property F As Double
      Get
         Return _F
      End Get
   End Property

   ''' <summary>
   ''' Возвращает площадь боковой поверхности усеченного яруса.
   ''' </summary>
   Public ReadOnly Property SurfaceArea As Double
      Get
         Return _SurfaceArea
      End Get
   End Property

   ''' <summary>
   ''' Возвращает объем грунта яруса.
   ''' </summary>
   Public ReadOnly Property EarthVolume As Double
      Get
         Return _EarthVolume
      End Get
   End Property

   ''' <summary>
   ''' Возвращает длину дуги в нижней части яруса на внешней глубине.
   ''' </summary>
   Public ReadOnly Property OuterArcLength As Double
      Get
         Return _OuterArcLength
      End Get
   End Property

   ''' <summary>
   ''' Возвращает расчетную абсолютную отметку мнимой вершины пирамиды яруса.
   ''' Равна отметке физического верха яруса, поднятой на внутреннюю глубину.
   ''' </summary>
   Public ReadOnly Property VirtualApexElevation As Double
      Get
         ' For the upper tier, top 0 plus inner depth gives the design height. For the first lower
         ' tier, −UpperTierHeight plus H1 gives the same value, because H1 = UpperTierHeight +
         ' design height.
         Return _VirtualApexElevation
      End Get
   End Property

   ''' <summary>
   ''' Возвращает 6 характерных точек для построения параметрической поверхности яруса.
   ''' </summary>
   Public ReadOnly Property ControlPoints As List(Of BridgeConeStandardControlPoint)
      Get
         ' Returns the held list instance itself, so a change made through it is visible to every
         ' reader of this result.
         Return _ControlPoints
      End Get
   End Property
End Class

''' <summary>
''' Результат табличного расчета конусной насыпи.
''' </summary>
Public NotInheritable Class BridgeConeStandardCalculationResult
   Private ReadOnly _AxisHeightH0 As Double
   Private ReadOnly _IntersectionHeightHm As Double
   Private ReadOnly _AxisOffsetD As Double
   Private ReadOnly _UpperDepthH1 As Double
   Private ReadOnly _EmbankmentWidthP As Double
   ''' <summary>
   ''' Calculate passes here its computed projection only in the Below case. In the other cases it
   ''' passes spec.MinimumProjection.
   ''' </summary>
   Private ReadOnly _ActualProjectionG As Double
   ''' <summary>
   ''' Above, Below or Coincident, depending on how MinimumProjection compares with the threshold
   ''' projection in Calculate.
   ''' </summary>
   Private ReadOnly _VertexCase As BridgeConeStandardVertexCase
   ''' <summary>
   ''' The upper tier comes first, then the lower tiers in input order, so the count is the
   ''' lower-tier count plus one.
   ''' </summary>
   Private ReadOnly _Tiers As List(Of BridgeConeStandardTierResult)
   Private ReadOnly _CoefficientNote As String

   Friend Sub New(ByVal axisHeightH0 As Double, ByVal intersectionHeightHm As Double,
      ByVal axisOffsetD As Double, ByVal upperDepthH1 As Double, ByVal embankmentWidthP As Double,
      ByVal actualProjectionG As Double, ByVal vertexCase As BridgeConeStandardVertexCase,
      ByVal tiers As List(Of BridgeConeStandardTierResult), ByVal coefficientNote As String)
      _AxisHeightH0 = axisHeightH0
      _IntersectionHeightHm = intersectionHeightHm
      _AxisOffsetD = axisOffsetD
      _UpperDepthH1 = upperDepthH1
      _EmbankmentWidthP = embankmentWidthP
      _ActualProjectionG = actualProjectionG
      _VertexCase = vertexCase
      _Tiers = tiers
      _CoefficientNote = coefficientNote
   End Sub

   ''' <summary>
   ''' h0 в м - высота оси через ширину устоя и минимальную ширину насыпи.
   ''' </summary>
   Public ReadOnly Property AxisHeightH0 As Double
      Get
         Return _AxisHeightH0
      End Get
   End Property

   ''' <summary>
   ''' hm в м - высота пересечения при краевом минимальном вылете конуса.
   ''' </summary>
   Public ReadOnly Property IntersectionHeightHm As Double
      Get
         Return _IntersectionHeightHm
      End Get
   End Property

   ''' <summary>
   ''' d в м - расстояние оси от бровки верхнего яруса.
   ''' </summary>
   Public ReadOnly Property AxisOffsetD As Double
      Get
         Return _AxisOffsetD
      End Get
   End Property

   ''' <summary>
   ''' H1 в м - расчетная глубина верхнего яруса.
   ''' </summary>
   Public ReadOnly Property UpperDepthH1 As Double
      Get
         Return _UpperDepthH1
      End Get
   End Property

   ''' <summary>
   ''' P1 в м - расчетная ширина насыпи для заданной глубины яруса.
   ''' </summary>
   Public ReadOnly Property EmbankmentWidthP As Double
      Get
         Return _EmbankmentWidthP
      End Get
   End Property

   ''' <summary>
   ''' G в м - фактически выдерживаемый минимальный вылет основания конуса от оси дороги.
   ''' </summary>
   Public ReadOnly Property ActualProjectionG As Double
      Get
         Return _ActualProjectionG
      End Get
   End Property

   Public ReadOnly Property VertexCase As BridgeConeStandardVertexCase
      Get
         Return _VertexCase
      End Get
   End Property

   Public ReadOnly Property Tiers As List(Of BridgeConeStandardTierResult)
      Get
         Return _Tiers
      End Get
   End Property

   ''' <summary>
   ''' Calculate passes AnalyticalCoefficientNote here.
   ''' </summary>
   Public ReadOnly Property CoefficientNote As String
      Get
         Return _CoefficientNote
      End Get
   End Property
End Class

''' <summary>
''' Расчетчик табличных параметров конуса по ОДМ 218.2.027-2014.
''' </summary>
''' <remarks>
''' Таблица 12 используется только как табличный каркас проверки. Для каждого исполнения
''' коэффициенты вычисляются по аналитической поверхности AB, которая точно пересекает ось
''' в точке A и бровку верхнего яруса в точке B.
''' 
''' Основной метод <see cref="Calculate(BridgeConeStandardParameters)" /> использует первый
''' нижний ярус и его фронтальный откос для расчета пересечения с бровкой верхнего яруса.
''' </remarks>
Public NotInheritable Class BridgeConeStandardCalculator
   ''' <summary>
   ''' Возвращает текст примечания к коэффициентам таблицы для сверки.
   ''' </summary>
   Public Const AnalyticalCoefficientNote As String = "коэффициенты вычислены по аналитической поверхности; таблица используется для сверки"

   ''' <summary>
   ''' ValidateSpecification enforces this limit, and its error text repeats the number 64, so
   ''' change both together.
   ''' </summary>
   Private Const MaximumLowerTierCount As Integer = 64
   ''' <summary>
   ''' Composite Simpson's rule needs an even count. IntegrateQuarter takes 16385 samples per
   ''' integral, and CreateTier runs two integrals per tier.
   ''' </summary>
   Private Const IntegrationIntervals As Integer = 16384
   ''' <summary>
   ''' Relative tolerance for the vertex-case test; Calculate multiplies it by the larger of 1 and
   ''' the two compared projections.
   ''' </summary>
   Private Const ComparisonTolerance As Double = 1.0E-12R

   ''' <summary>
   ''' Private constructor; the class is used only through its shared members.
   ''' </summary>
   Private Sub New()
   End Sub

   ''' <summary>
   ''' Выполняет расчет характерных точек конуса по заданным исходным параметрам.
   ''' </summary>
   ''' <param name="spec">Исходные размеры конуса.</param>
   ''' <returns>Расчетные высоты, глубины, коэффициенты и 6 точек A, B, C, D, E, F для каждого яруса.</returns>
   ''' <exception cref="ArgumentNullException">Спецификация не задана.</exception>
   ''' <exception cref="InvalidDataException">Исходные данные или промежуточные значения расчета некорректны.</exception>
   Public Shared Function Calculate(ByVal spec As BridgeConeStandardParameters) As BridgeConeStandardCalculationResult
      ' Runs first so that LowerTiers(0) exists and every input below is finite, and positive
      ' where required.
      ValidateSpecification(spec)

      Dim lowerTier As BridgeConeStandardTierParameters = spec.LowerTiers(0)
      Dim sideSlope As Double = spec.SideSlope
      Dim upperFrontSlope As Double = spec.UpperFrontSlope
      Dim lowerFrontSlope As Double = lowerTier.FrontSlope
      ' h0 = (MinimumEmbankmentWidth − AbutmentWidth) / (2·side). It is never negative, because
      ' validation rejects a minimum width below the abutment width. Example: widths 10 and 16
      ' with side 1.5 give h0 = 6 / 3 = 2.
      Dim axisDenominator As Double = FiniteProduct(2, sideSlope, "Знаменатель h0")
      Dim axisHeightH0 As Double = FiniteQuotient(spec.MinimumEmbankmentWidth - spec.AbutmentWidth,
         axisDenominator, "Высота оси h0")
      Dim axisElevationRelativeToUpperTier As Double = FiniteSum(spec.UpperTierHeight, axisHeightH0,
         "Высота верхнего яруса до оси")
      ' d = upperFront·(UpperTierHeight + h0). Example: upperFront 1.25 and UpperTierHeight 6 give
      ' d = 1.25·8 = 10.
      Dim axisOffsetD As Double = FiniteProduct(upperFrontSlope, axisElevationRelativeToUpperTier,
         "Смещение оси d")
      Dim crossoverNumerator As Double = FiniteSum(axisOffsetD, spec.MinimumProjection, "Числитель hm")
      ' hm is the extra height below which the lower front slope reaches d + MinimumProjection.
      ' Example: lowerFront 1.5 and MinimumProjection 5 give hm = 15 / 1.5 − 6 = 4.
      Dim crossoverHeightHm As Double = FiniteDifference(
         FiniteQuotient(crossoverNumerator, lowerFrontSlope, "Высота hm"),
         spec.UpperTierHeight, "Высота hm")
      ' The larger height governs. In the example hm = 4 beats h0 = 2, so the design height is 4.
      ' It can be 0 only when the widths are equal and hm ≤ 0.
      Dim designHeight As Double = Math.Max(axisHeightH0, crossoverHeightHm)

      RequireFiniteNonNegative(designHeight, "Расчетная высота верхнего яруса")
      ' Example: H1 = 6 + 4 = 10 and P1 = 10 + 2·1.5·4 = 22. When h0 governs, P1 works out
      ' algebraically to MinimumEmbankmentWidth.
      Dim upperDepthH1 As Double = FiniteSum(spec.UpperTierHeight, designHeight, "Глубина H1")
      Dim embankmentWidthP1 As Double = FiniteSum(spec.AbutmentWidth,
         FiniteProduct(FiniteProduct(2, sideSlope, "Множитель ширины насыпи"), designHeight,
         "Приращение ширины насыпи"), "Ширина насыпи P")
      ' threshold = lowerFront·(UpperTierHeight + h0) − d. MinimumProjection above it is
      ' algebraically the same as hm > h0. Example: 1.5·8 − 10 = 2.
      Dim thresholdProjection As Double = FiniteDifference(FiniteProduct(lowerFrontSlope,
         axisElevationRelativeToUpperTier, "Пороговая проекция"), axisOffsetD, "Пороговая проекция")
      ' The floor of 1 turns the tolerance into an absolute 1e-12 for small values. Projections of
      ' 2 and 2 give scale 2 and tolerance 2e-12.
      Dim projectionScale As Double = Math.Max(1.0R,
         Math.Max(Math.Abs(thresholdProjection), Math.Abs(spec.MinimumProjection)))
      Dim projectionTolerance As Double = ComparisonTolerance * projectionScale
      Dim projectionComparison As Double = FiniteDifference(spec.MinimumProjection, thresholdProjection,
         "Сравнение проекции с порогом")
      Dim vertexCase As BridgeConeStandardVertexCase

      ' Example: MinimumProjection 5 against threshold 2 gives Above. MinimumProjection 0.5 gives
      ' Below: hm = 10.5 / 1.5 − 6 = 1, so h0 governs.
      If Math.Abs(projectionComparison) <= projectionTolerance Then
         vertexCase = BridgeConeStandardVertexCase.Coincident
      ElseIf projectionComparison > 0.0R Then
         vertexCase = BridgeConeStandardVertexCase.Above
      Else
         vertexCase = BridgeConeStandardVertexCase.Below
      End If

      ' The overflow guard runs before the raw product, and the result of the subtraction is
      ' checked after it. Above: G = 10·1.5 − 10 = 5, equal to MinimumProjection. Below, with 0.5:
      ' H1 = 8 and G = 12 − 10 = 2, equal to the threshold.
      EnsureProductCanBeRepresented(upperDepthH1, lowerFrontSlope, "Фактическая проекция")
      Dim actualProjectionG As Double = upperDepthH1 * lowerFrontSlope - axisOffsetD
      RequireFinite(actualProjectionG, "Фактическая проекция")

      ' Since G equals MinimumProjection whenever hm governs, the input value is reported in that
      ' case and the computed G only when h0 governs.
      Dim minimumVertexProjection As Double =
         If(vertexCase = BridgeConeStandardVertexCase.Below, actualProjectionG, spec.MinimumProjection)
      Dim tierCount As Integer = spec.LowerTiers.Count + 1
      Dim tiers As New List(Of BridgeConeStandardTierResult)(tierCount)
      ' Elevations are measured from the top of the upper tier at 0 and decrease downward by each
      ' tier's height.
      Dim tierElevation As Double = 0.0R
      ' The upper tier spans depths from the design height to H1, so its thickness is exactly
      ' UpperTierHeight, and its inner depth may be 0.
      Dim upperTier As BridgeConeStandardTierResult = CreateTier(sideSlope, upperFrontSlope,
         designHeight, upperDepthH1, tierElevation)

      tiers.Add(upperTier)
      tierElevation = FiniteDifference(tierElevation, spec.UpperTierHeight, "Отметка верха нижнего яруса")

      ' Starts as the upper tier, but the loop reads it only from index 1 onward.
      Dim previousLowerTier As BridgeConeStandardTierResult = upperTier

      For index As Integer = 0 To spec.LowerTiers.Count - 1
         Dim tier As BridgeConeStandardTierParameters = spec.LowerTiers(index)
         Dim innerDepth As Double
         Dim tierSideSlope As Double

         ' The first lower tier continues from depth H1 and keeps the input side slope, paired
         ' with its own front slope.
         If index = 0 Then
            innerDepth = upperDepthH1
            tierSideSlope = sideSlope
         Else
            ' The rescaling keeps inner·front = prevOuter·prevFront and inner·side =
            ' prevOuter·prevSide, so both plan radii at this tier's top match the previous tier's
            ' bottom. Example: prevOuter 12, prevFront 1.5 and front 2 give inner depth 9 and a
            ' side slope scaled by 4/3.
            innerDepth = FiniteProduct(previousLowerTier.OuterDepth,
               FiniteQuotient(previousLowerTier.FrontSlope, tier.FrontSlope,
               "Отношение фронтальных откосов"), "Внутренняя глубина яруса")
            tierSideSlope = FiniteProduct(previousLowerTier.SideSlope,
               FiniteQuotient(tier.FrontSlope, previousLowerTier.FrontSlope,
               "Отношение фронтальных откосов"), "Боковой откос яруса")
         End If

         RequireFinitePositive(innerDepth, "Внутренняя глубина яруса")
         RequireFinitePositive(tierSideSlope, "Боковой откос яруса")

         Dim outerDepth As Double = FiniteSum(innerDepth, tier.Height, "Внешняя глубина яруса")
         Dim tierResult As BridgeConeStandardTierResult = CreateTier(tierSideSlope, tier.FrontSlope,
            innerDepth, outerDepth, tierElevation)

         tiers.Add(tierResult)
         ' When consecutive front slopes are equal, inner depth equals prevOuter, and top plus
         ' inner depth reproduces the previous tier's apex elevation.
         tierElevation = FiniteDifference(tierElevation, tier.Height, "Отметка верха нижнего яруса")
         previousLowerTier = tierResult
      Next

      Return New BridgeConeStandardCalculationResult(axisHeightH0, crossoverHeightHm, axisOffsetD,
         upperDepthH1, embankmentWidthP1, minimumVertexProjection, vertexCase, tiers,
         AnalyticalCoefficientNote)
   End Function

   ''' <summary>
   ''' Derives a tier's surface area, earth volume, outer arc length, apex elevation and control
   ''' points from its two slopes and its depth range.
   ''' </summary>
   Private Shared Function CreateTier(ByVal sideSlope As Double, ByVal frontSlope As Double,
      ByVal innerDepth As Double, ByVal outerDepth As Double,
      ByVal physicalTopElevation As Double) As BridgeConeStandardTierResult
      RequireFinitePositive(sideSlope, "Боковой откос яруса")
      RequireFinitePositive(frontSlope, "Фронтальный откос яруса")
      RequireFiniteNonNegative(innerDepth, "Внутренняя глубина яруса")
      RequireFinitePositive(outerDepth, "Внешняя глубина яруса")
      RequireFinite(physicalTopElevation, "Физическая отметка верха яруса")

      ' Equal depths are rejected too, so every tier has positive thickness.
      If outerDepth <= innerDepth Then
         Throw New InvalidDataException("Внешняя глубина яруса должна быть больше внутренней.")
      End If

      ' The product of the two slopes feeds both the K integrand and Delta.
      Dim tierDiagonal As Double = FiniteProduct(sideSlope, frontSlope, "Произведение откосов яруса")
      ' Integrand √((s·f)² + (f·cosθ)² + (s·sinθ)²) is the lateral-surface element, per unit
      ' depth, of the quarter elliptic cone. With s = f = 1 it is √2, so K = √2·π/2 and the scaled
      ' K is about 1.1107.
      Dim k As Double = IntegrateQuarter(Function(angle)
                                            Dim cosine As Double = Math.Cos(angle)
                                            Dim sine As Double = Math.Sin(angle)

                                            Return StableNorm(
                                            tierDiagonal, frontSlope * cosine, sideSlope * sine)
                                         End Function, "Коэффициент K")
      Dim scaledK As Double = FiniteProduct(0.5R, k, "Коэффициент K")
      ' A quarter elliptic cone of depth H has volume π·s·f·H³/12, that is Delta·H³. The frustum
      ' volume at the earth-volume step is Delta·(outer³ − inner³), written as (o − i)(o² + o·i +
      ' i²).
      Dim radiusNormalization As Double = FiniteProduct(Math.PI / 12.0R, tierDiagonal,
         "Коэффициент Delta")
      ' Arc length of a quarter ellipse with semi-axes s and f. With s = f = 1 the integrand is 1
      ' and the result is π/2.
      Dim f As Double = IntegrateQuarter(Function(angle)
                                            Return StableNorm(
                                            frontSlope * Math.Cos(angle),
                                            sideSlope * Math.Sin(angle))
                                         End Function, "Коэффициент F")
      ' The step for the outer arc length multiplies back by 0.25 and by outer·s, so the arc
      ' length equals outer depth times the F integral. Example: s = f = 1 and outer 10 give
      ' 10·π/2 ≈ 15.71.
      Dim scaledF As Double = FiniteProduct(4.0R, FiniteQuotient(f, sideSlope, "Коэффициент F"),
         "Коэффициент F")
      ' Always positive, because of the outer > inner check above.
      Dim depthDifference As Double = outerDepth - innerDepth
      Dim depthSum As Double = FiniteSum(outerDepth, innerDepth, "Сумма глубин яруса")
      ' Area = 0.5·K·(outer² − inner²), the surface element integrated over depth from inner to
      ' outer.
      Dim surfaceArea As Double = FiniteProduct(
         FiniteProduct(depthDifference, depthSum, "Квадратический множитель яруса"), scaledK,
         "Площадь боковой поверхности яруса")
      Dim outerDepthSquare As Double = FiniteProduct(outerDepth, outerDepth, "Квадрат внешней глубины")
      Dim mixedDepth As Double = FiniteProduct(outerDepth, innerDepth, "Смешанный множитель глубин")
      Dim innerDepthSquare As Double = FiniteProduct(innerDepth, innerDepth, "Квадрат внутренней глубины")
      Dim earthVolume As Double = FiniteProduct(
         FiniteProduct(depthDifference, FiniteSum(FiniteSum(outerDepthSquare, mixedDepth,
         "Кубический множитель яруса"), innerDepthSquare, "Кубический множитель яруса"),
         "Кубический множитель яруса"), radiusNormalization, "Объем грунта яруса")
      ' Plan radii at the outer depth: A lies at (sideRadius, 0) and B at (0, frontRadius).
      Dim sideRadius As Double = FiniteProduct(outerDepth, sideSlope, "Боковой радиус яруса")
      Dim frontRadius As Double = FiniteProduct(outerDepth, frontSlope, "Фронтальный радиус яруса")
      Dim outerArcLength As Double = FiniteProduct(sideRadius, 0.25R * scaledF,
         "Длина внешней дуги яруса")
      Dim virtualApexElevation As Double = FiniteSum(physicalTopElevation, innerDepth,
         "Отметка мнимой вершины яруса")
      Dim controlPoints As List(Of BridgeConeStandardControlPoint) =
         CreateControlPoints(sideRadius, frontRadius, sideSlope, frontSlope)

      Return New BridgeConeStandardTierResult(sideSlope, frontSlope, innerDepth, outerDepth, scaledK,
         radiusNormalization, scaledF, surfaceArea, earthVolume, outerArcLength,
         virtualApexElevation, controlPoints)
   End Function

   ''' <summary>
   ''' The points lie on the quarter ellipse x = a(1 − cos), y = b(1 − sin), centred at (sideRadius,
   ''' frontRadius). A is its cos 0 end and B its cos 1 end, which is why A gets the front slope and
   ''' B the side slope.
   ''' </summary>
   Private Shared Function CreateControlPoints(ByVal sideRadius As Double, ByVal frontRadius As Double,
      ByVal sideSlope As Double, ByVal frontSlope As Double) As List(Of BridgeConeStandardControlPoint)
      Dim points As New List(Of BridgeConeStandardControlPoint) From {
         New BridgeConeStandardControlPoint("A", sideRadius, 0.0R, frontSlope),
         New BridgeConeStandardControlPoint("B", 0.0R, frontRadius, sideSlope)
      }
      Dim pointNames() As String = {"C", "D", "E", "F"}
      ' Cosines from 0.9 down to 0.5 move from near B toward A. Example: cos 0.8 gives sin 0.6, so
      ' D = (0.2a, 0.4b) with slope √((0.8s)² + (0.6f)²).
      Dim cosines() As Double = {0.9R, 0.8R, 2.0R / 3.0R, 0.5R}

      For index As Integer = 0 To cosines.Length - 1
         Dim cosine As Double = cosines(index)
         ' Every cosine lies strictly between 0 and 1, so the square root's argument stays
         ' positive.
         Dim sine As Double = Math.Sqrt(1.0R - cosine * cosine)
         Dim x As Double = sideRadius * (1.0R - cosine)
         Dim y As Double = frontRadius * (1.0R - sine)
         Dim slopeRatio As Double = StableNorm(sideSlope * cosine, frontSlope * sine)

         RequireFinite(x, "Координата X точки " & pointNames(index))
         RequireFinite(y, "Координата Y точки " & pointNames(index))
         RequireFinitePositive(slopeRatio, "Уклон в точке " & pointNames(index))
         points.Add(New BridgeConeStandardControlPoint(pointNames(index), x, y, slopeRatio))
      Next

      Return points
   End Function

   ''' <summary>
   ''' Composite Simpson's rule over [0, π/2] with weights 1, 4, 2, …, 2, 4, 1 times width/3. It is
   ''' exact for a constant integrand, so 1 gives π/2. Every sample must be finite and non-negative,
   ''' or the call throws.
   ''' </summary>
   Private Shared Function IntegrateQuarter(ByVal valueAt As Func(Of Double, Double),
      ByVal caption As String) As Double
      Dim intervalWidth As Double = (Math.PI / 2.0R) / IntegrationIntervals
      Dim cubeWidth As Double = intervalWidth / 3.0R
      ' Starts at the default value 0.
      Dim result As Double

      ' The bound is inclusive, so both endpoints are sampled.
      For index As Integer = 0 To IntegrationIntervals
         Dim value As Double = valueAt(index * intervalWidth)
         RequireFiniteNonNegative(value, caption & " содержит недопустимое подынтегральное значение")

         Dim weight As Double
         If index = 0 OrElse index = IntegrationIntervals Then
            weight = 1.0R
         ElseIf index Mod 2 = 0 Then
            weight = 2.0R
         Else
            weight = 4.0R
         End If

         ' Each term and each running sum goes through the checked helpers, so overflow or
         ' underflow of a nonzero term throws rather than distorting the integral.
         Dim term As Double = FiniteProduct(cubeWidth * weight, value, caption)
         result = FiniteSum(result, term, caption)
      Next

      Return result
   End Function

   ''' <summary>
   ''' Euclidean norm scaled by the largest absolute component, so the squares neither overflow nor
   ''' underflow. Example: (3, 4) gives scale 4 and 4·√(0.5625 + 1) = 5. An all-zero or empty
   ''' argument list returns 0.
   ''' </summary>
   Private Shared Function StableNorm(ByVal ParamArray values() As Double) As Double
      Dim scale As Double = 0.0R
      Dim scaledSquare As Double = 0.0R

      For Each value As Double In values
         RequireFinite(value, "Компонента нормы")
         scale = Math.Max(scale, Math.Abs(value))
      Next

      If scale = 0.0R Then Return 0.0R

      For Each value As Double In values
         Dim scaledValue As Double = value / scale
         scaledSquare += scaledValue * scaledValue
      Next

      Dim result As Double = scale * Math.Sqrt(scaledSquare)
      RequireFinite(result, "Норма")
      Return result
   End Function

   ''' <summary>
   ''' Checks run in this order and throw on the first failure. Tier numbers in the messages are
   ''' 1-based.
   ''' </summary>
   Private Shared Sub ValidateSpecification(ByVal spec As BridgeConeStandardParameters)
      If spec Is Nothing Then Throw New ArgumentNullException(NameOf(spec))

      RequireFinitePositive(spec.UpperTierHeight, "Высота верхнего яруса")
      RequireFinitePositive(spec.AbutmentWidth, "Ширина устоя")
      RequireFinitePositive(spec.MinimumEmbankmentWidth, "Минимальная ширина насыпи")

      ' Equal widths pass, which gives h0 = 0.
      If spec.MinimumEmbankmentWidth < spec.AbutmentWidth Then
         Throw New InvalidDataException("Минимальная ширина насыпи не может быть меньше ширины устоя.")
      End If

      RequireFinitePositive(spec.SideSlope, "Боковой откос")
      RequireFinitePositive(spec.UpperFrontSlope, "Фронтальный откос верхнего яруса")
      RequireFiniteNonNegative(spec.MinimumProjection, "Минимальная проекция")

      ' A missing list and an empty list are both rejected, because Calculate reads LowerTiers(0).
      If spec.LowerTiers Is Nothing OrElse spec.LowerTiers.Count = 0 Then
         Throw New InvalidDataException("Должен быть задан хотя бы один нижний ярус.")
      End If

      If spec.LowerTiers.Count > MaximumLowerTierCount Then
         Throw New InvalidDataException("Количество нижних ярусов не может превышать 64.")
      End If

      For index As Integer = 0 To spec.LowerTiers.Count - 1
         Dim tier As BridgeConeStandardTierParameters = spec.LowerTiers(index)
         If tier Is Nothing Then
            Throw New InvalidDataException("Параметры нижнего яруса " & (index + 1).ToString() & " отсутствуют.")
         End If

         RequireFinitePositive(tier.Height, "Высота нижнего яруса " & (index + 1).ToString())
         RequireFinitePositive(tier.FrontSlope, "Фронтальный откос нижнего яруса " & (index + 1).ToString())
      Next
   End Sub

   ''' <summary>
   ''' Compares |left| against MaxValue / |right| instead of multiplying. A zero operand skips the
   ''' test, which also avoids dividing by zero.
   ''' </summary>
   Private Shared Sub EnsureProductCanBeRepresented(ByVal left As Double, ByVal right As Double,
      ByVal caption As String)
      RequireFinite(left, caption)
      RequireFinite(right, caption)

      If left <> 0.0R AndAlso right <> 0.0R AndAlso Math.Abs(left) > Double.MaxValue / Math.Abs(right) Then
         Throw New InvalidDataException(caption & " выходит за допустимый числовой диапазон.")
      End If
   End Sub

   ''' <summary>
   ''' Besides overflow, this rejects a product of two nonzero operands that underflows to 0, such
   ''' as 1e-200·1e-200.
   ''' </summary>
   Private Shared Function FiniteProduct(ByVal left As Double, ByVal right As Double,
      ByVal caption As String) As Double
      EnsureProductCanBeRepresented(left, right, caption)
      Dim result As Double = left * right
      RequireFinite(result, caption)

      If left <> 0.0R AndAlso right <> 0.0R AndAlso result = 0.0R Then
         Throw New InvalidDataException(caption & " меньше минимального представимого положительного числа.")
      End If

      Return result
   End Function

   ''' <summary>
   ''' A zero denominator is rejected explicitly. A finite numerator over a tiny denominator can
   ''' still overflow, which the check on the result then catches.
   ''' </summary>
   Private Shared Function FiniteQuotient(ByVal numerator As Double, ByVal denominator As Double,
      ByVal caption As String) As Double
      RequireFinite(numerator, caption)
      RequireFinite(denominator, caption)

      If denominator = 0.0R Then
         Throw New InvalidDataException(caption & " не может иметь нулевой знаменатель.")
      End If

      Dim result As Double = numerator / denominator
      RequireFinite(result, caption)
      Return result
   End Function

   ''' <summary>
   ''' Checking the sum catches overflow such as MaxValue + MaxValue, which yields Infinity.
   ''' </summary>
   Private Shared Function FiniteSum(ByVal left As Double, ByVal right As Double,
      ByVal caption As String) As Double
      RequireFinite(left, caption)
      RequireFinite(right, caption)
      RequireFinite(left + right, caption)
      Return left + right
   End Function

   Private Shared Function FiniteDifference(ByVal left As Double, ByVal right As Double,
      ByVal caption As String) As Double
      RequireFinite(left, caption)
      RequireFinite(right, caption)
      RequireFinite(left - right, caption)
      Return left - right
   End Function

   ''' <summary>
   ''' Zero fails here, while RequireFiniteNonNegative accepts it.
   ''' </summary>
   Private Shared Sub RequireFinitePositive(ByVal value As Double, ByVal caption As String)
      If Not IsFinite(value) OrElse value <= 0.0R Then
         Throw New InvalidDataException(caption & " должен быть конечным положительным числом.")
      End If
   End Sub

   Private Shared Sub RequireFiniteNonNegative(ByVal value As Double, ByVal caption As String)
      If Not IsFinite(value) OrElse value < 0.0R Then
         Throw New InvalidDataException(caption & " должен быть конечным неотрицательным числом.")
      End If
   End Sub

   Private Shared Sub RequireFinite(ByVal value As Double, ByVal caption As String)
      If Not IsFinite(value) Then
         Throw New InvalidDataException(caption & " содержит недопустимое числовое значение.")
      End If
   End Sub

   ''' <summary>
   ''' Treats NaN and both infinities as invalid.
   ''' </summary>
   Private Shared Function IsFinite(ByVal value As Double) As Boolean
      Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
   End Function
End Class

''' <summary>
''' Контекст построения BridgeCone-графики в модели.
''' </summary>
Public NotInheritable Class BridgeConeStandardReference
   ''' <summary>
   ''' Stores the three values unchanged in read-only properties, with no validation.
   ''' </summary>
   Public Sub New(ByVal axisX As Double, ByVal centerY As Double, ByVal topElevation As Double)
      Me.AxisX = axisX
      Me.CenterY = centerY
      Me.TopElevation = topElevation
   End Sub

   Public ReadOnly Property AxisX As Double
   Public ReadOnly Property CenterY As Double
   Public ReadOnly Property TopElevation As Double
End Class
