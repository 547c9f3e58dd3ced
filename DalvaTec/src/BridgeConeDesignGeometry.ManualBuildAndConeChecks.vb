' Builds and checks the design geometry of a bridge-end cone on the manual, non-standard path.
' Build validates the parameters, hands standard-geometry cones to BuildStandard, and otherwise
' resolves a four-corner crest boundary and gives its corners elevations by one of three modes. It
' then samples the crest and casts a ray along each sample's normal out to the daylight line,
' filling parallel design and ground grid rows. The later builders (sections, core grids,
' breaklines, quantities, toe, protection, stairs) run in a fixed order and write into one shared
' result object. Each validation helper stops at the first bad field by throwing
' InvalidDataException or InvalidOperationException.
Imports System.IO
Imports System.Buffers
Imports System.Globalization
Imports Topomatic.Dwg
Imports Topomatic.Alg.Model

Partial Public NotInheritable Class BridgeConeDesignGeometry
    ''' <summary>
    ''' Returns a fully populated result or throws; it never returns a partial result. The
    ''' crestBoundary and crestElevationSampler arguments only matter on the manual branch, because
    ''' the standard branch returns before they are read.
    ''' </summary>
    Public Shared Function Build(parameters As BridgeConeEndDesignParameters, boundaryStep As Double, radialSegmentCount As Integer, maxRayLength As Double, daylightTolerance As Double,
                                 terrain As BridgeConeTerrainSampler, Optional terrainProfile As BridgeConeTerrainProfileSampler = Nothing,
                                 Optional crestBoundary As BridgeConeDesignCrestBoundary = Nothing, Optional crestElevationSampler As BridgeConeTerrainSampler = Nothing) As BridgeConeDesignGeometryResult
        ' Runs before the branch so both paths are validated, and the enum checks inside it make
        ' the mode comparisons below safe; it also writes an empty Name back into the caller's
        ' parameters when Name is null.
        ValidateCone(parameters)
        ' Standard cones leave here, so none of the step, ray or tolerance checks below apply to
        ' them; they are validated by BuildStandard's own path.
        If UsesStandardGeometry(parameters) Then
            Return BuildStandard(parameters, CreateStandardReference(parameters.StandardReference), boundaryStep, radialSegmentCount,
                                 maxRayLength, daylightTolerance, terrain, terrainProfile)
        End If
        ' An enabled crest path always aborts the manual build; on the standard branch
        ' ValidateStandardCone rejects it as well.
        If BridgeConeCrestPathGeometry.IsEnabled(parameters) Then
            Throw New InvalidDataException("Ломаная бровка требует активного сопряжения конуса с насадкой.")
        End If
        RequireFinitePositive(boundaryStep, "Шаг дискретизации границы")
        ' Both limits are inclusive, so 4 and 200 are accepted. The value is checked before it
        ' enters the grid-size product on the line that estimates total points.
        If radialSegmentCount < 4 OrElse radialSegmentCount > 200 Then Throw New ArgumentOutOfRangeException(NameOf(radialSegmentCount))
        RequireFinitePositive(maxRayLength, "Предельная длина луча")
        RequireFinitePositive(daylightTolerance, "Точность поиска подошвы")
        ' These source checks come after ValidateCone, so the mode values are known to be defined
        ' enum members; each mode that reads an external source must have that source supplied.
        If parameters.GroundMode = BridgeConeDesignGroundMode.TerrainSurface AndAlso terrain Is Nothing Then Throw New InvalidOperationException("Для режима ЦМР не передан строгий источник отметок поверхности.")
        If IsRoadElevationMode(parameters.CrestElevationMode) AndAlso crestElevationSampler Is Nothing Then Throw New InvalidOperationException("Для дорожного режима не передан строгий источник отметок бровки.")
        If parameters.CrestMode = BridgeConeDesignCrestMode.SupportContour AndAlso crestBoundary Is Nothing Then Throw New InvalidOperationException("Для режима «По контуру крыльев в плане» не передан фактический контур крайней опоры.")

        ' A supplied boundary wins. SupportContour mode cannot reach the fallback, because the
        ' line above throws when that mode has no boundary.
        Dim actualCrestBoundary = If(crestBoundary, CreateManualCrestBoundary(parameters))
        ' The flag is true only in SupportWingTop mode, where the source corner Z values are later
        ' kept and offset instead of being replaced.
        ValidateCrestBoundary(actualCrestBoundary, parameters.CrestElevationMode = BridgeConeDesignCrestElevationMode.SupportWingTop)
        ' The effective boundary keeps the plan corners of the source but replaces every corner
        ' elevation, so crest sampling and all later builders see the mode-specific heights.
        Dim effectiveBoundary = CreateEffectiveCrestBoundary(parameters, actualCrestBoundary, crestElevationSampler)
        Dim sampledCrest = SampleCrest(parameters, boundaryStep, effectiveBoundary, crestElevationSampler)
        If sampledCrest.Count < 4 Then Throw New InvalidOperationException("Недостаточно точек для построения конуса.")
        ' Long arithmetic keeps the product from overflowing Integer. Each ray is estimated at
        ' radialSegmentCount + 1 points. Example: 2000 crest samples × 51 = 102 000 passes, while
        ' 10 000 × 51 = 510 000 throws.
        If CLng(sampledCrest.Count) * CLng(radialSegmentCount + 1) > 500000L Then Throw New InvalidOperationException("Сетка откоса превышает 500 000 точек. Увеличьте шаг границы или уменьшите число сегментов по лучу.")
        ' The invariant culture with format "0.###" keeps the note independent of locale and trims
        ' it to three decimals, so a step of 0.5 prints as "0.5" and 1.23456 prints as "1.235".
        Dim result = New BridgeConeDesignGeometryResult() With {.Parameters = parameters, .EffectiveCrestBoundary = effectiveBoundary, .DaylightTolerance = daylightTolerance,
                                                                 .DiscretizationNote = "Площади и объёмы вычислены по дискретизированной сетке: шаг границы " & boundaryStep.ToString("0.###", CultureInfo.InvariantCulture) &
                                                                                            " м, лучей по откосу " & radialSegmentCount.ToString(CultureInfo.InvariantCulture) &
                                                                                            ". Объём насыпи указан без вычета опоры; укрепление: объём по сетке слоя и отдельная оценка площадь × толщина."}
        ' Index i here matches sampledCrest(i) and row i of each grid. ValidateRayTopology and
        ' both breakline builders rely on that alignment.
        Dim projectionStations As New List(Of Double)()
        For Each crest In sampledCrest
            result.Crest.Add(New BridgeConeDesignPoint(crest.X, crest.Y, crest.CrestElevation))
            ' The returned value is a distance along the crest normal, not a coordinate. The
            ' station at that distance is treated as the toe below.
            Dim projection = FindDaylight(parameters, crest, maxRayLength, daylightTolerance, terrain, terrainProfile)
            projectionStations.Add(projection)
            Dim design As New List(Of BridgeConeDesignPoint)()
            Dim ground As New List(Of BridgeConeDesignPoint)()
            Dim profileStations = BuildProfileStations(parameters, crest, projection, radialSegmentCount)
            For stationIndex = 0 To profileStations.Count - 1
                Dim s = profileStations(stationIndex)
                ' Each station's plan position is the crest point moved s along its normal. Design
                ' and ground are sampled at the same x,y, so the two grids stay vertically paired.
                Dim x = crest.X + crest.NormalX * s
                Dim y = crest.Y + crest.NormalY * s
                Dim designElevation = ProfileElevation(parameters, crest, s)
                Dim groundElevation = RequireGround(parameters, terrain, x, y)
                ' The tolerance is relative to the ray length with a floor of 1e-9. For projection
                ' 12.5 the tolerance is 1.25e-8; for projection 0.3 it stays 1e-9.
                Dim isDaylightPoint = Math.Abs(s - projection) <= 0.000000001 * Math.Max(1.0, projection)
                ' Dropping below ground by more than daylightTolerance before the toe means the
                ' slope cut into the base early, so the row is rejected rather than clipped.
                If designElevation < groundElevation - daylightTolerance AndAlso Not isDaylightPoint Then Throw New InvalidOperationException("Проектный откос пересекает основание до найденной линии подошвы.")
                ' This clamp snaps the toe exactly onto the ground and lifts small dips. Example:
                ' ground 100.0, tolerance 0.01, design 99.995 passes the check above and is raised
                ' to 100.0; design 99.98 at a non-toe station would already have thrown.
                If isDaylightPoint OrElse designElevation < groundElevation Then designElevation = groundElevation
                design.Add(New BridgeConeDesignPoint(x, y, designElevation))
                ground.Add(New BridgeConeDesignPoint(x, y, groundElevation))
            Next
            ' The last design point of each row is recorded as that ray's daylight point, so
            ' Daylight(i) lines up with crest sample i.
            result.DesignGrid.Add(design) : result.GroundGrid.Add(ground) : result.Daylight.Add(design(design.Count - 1))
        Next
        ' These steps run in this order because each reads result fields that earlier steps
        ' filled. Topology is checked only after every ray and the section indices exist.
        BuildSectionRowIndices(result, sampledCrest, effectiveBoundary)
        ValidateRayTopology(sampledCrest, projectionStations)
        BuildCoreGrids(result, parameters, boundaryStep, terrain, daylightTolerance, effectiveBoundary, crestElevationSampler)
        BuildTierBreaklines(result, parameters, sampledCrest, projectionStations)
        BuildBermBreaklines(result, parameters, sampledCrest, projectionStations)
        ' Quantities are computed before toe, riprap and protection are added; SlopeArea read two
        ' lines below is taken after this call.
        ComputeQuantities(result)
        BuildToeAndRiprap(result, parameters, sampledCrest, terrain)
        ' A simple estimate of slope area times the summed layer thickness. Example: 350 m² with
        ' layers 0.12 and 0.10 gives 77 m³; an empty layer list gives zero.
        result.ProtectionVolumeEstimate = result.SlopeArea * parameters.ProtectionLayers.Sum(Function(layer) layer.Thickness)
        ' Protection is built on top of the final DesignGrid, and the finished surface exposed by
        ' the result is the one that geometry produces.
        result.ProtectionGeometry = BridgeConeProtectionGeometry.Build(result.DesignGrid, parameters.ProtectionLayers)
        result.FinishedSurfaceGrid = result.ProtectionGeometry.FinishedSurfaceGrid
        ' Disabled stairs are skipped. Each stair receives the whole result, so this loop must
        ' stay after all other geometry is in place.
        For Each stair In parameters.Stairs.Where(Function(item) item.Enabled)
            result.StairGeometries.Add(BridgeConeStairGeometry.Build(stair, result, terrain))
        Next
        ' Net volumes are copied straight from the gross figures, which matches the note that the
        ' fill volume is given without deducting the support.
        result.EarthworkNetVolume = result.EarthworkGrossVolume
        result.ConcreteToeNetVolume = result.ConcreteToeVolume
        result.RiprapNetVolume = result.RiprapVolume
        Return result
    End Function

    ''' <summary>
    ''' Checks that apply to both kinds of cone come first. The standard branch then returns after
    ''' its own checks, and the long remainder applies only to manual cones.
    ''' </summary>
    Private Shared Sub ValidateCone(cone As BridgeConeEndDesignParameters)
        If cone Is Nothing Then Throw New InvalidDataException("Параметры крайнего конуса отсутствуют.")
        If String.IsNullOrWhiteSpace(cone.Id) Then Throw New InvalidDataException("Идентификатор крайнего конуса не задан.")
        If cone.Name Is Nothing Then cone.Name = String.Empty
        ' Joint spacings are required even for standard cones, because this call sits before the
        ' branch.
        ValidateProtectionJointSpacing(cone)
        ' Road transition and side extension are features of the standard cone only. Any extension
        ' object, enabled or not, is rejected on a manual cone.
        If cone.StandardRoadTransition IsNot Nothing AndAlso cone.StandardRoadTransition.Enabled AndAlso Not UsesStandardGeometry(cone) Then Throw New InvalidDataException("Дорожное сопряжение доступно только для типового конуса.")
        If cone.StandardSideExtension IsNot Nothing AndAlso Not UsesStandardGeometry(cone) Then Throw New InvalidDataException("Продление боковых откосов доступно только для типового конуса.")
        If UsesStandardGeometry(cone) Then
            If Not [Enum].IsDefined(GetType(BridgeConeDesignEndPosition), cone.EndPosition) Then Throw New InvalidDataException("Конец моста для конуса не задан.")
            If cone.SupportNumber <= 0 Then Throw New InvalidDataException("Номер крайней опоры не задан.")
            ValidateStandardCone(cone)
            Return
        End If
        If Not [Enum].IsDefined(GetType(BridgeConeDesignCrestMode), cone.CrestMode) Then Throw New InvalidDataException("Не выбран способ задания бровки конуса.")
        If Not [Enum].IsDefined(GetType(BridgeConeDesignCrestElevationMode), cone.CrestElevationMode) Then Throw New InvalidDataException("Не выбран способ задания отметок бровки конуса.")
        ' Gradients and offsets only have to be finite, so negative values are accepted.
        RequireFinite(cone.CrestLongitudinalGradientPermille, "Продольный уклон бровки")
        RequireFinite(cone.CrestTransverseGradientPermille, "Поперечный уклон бровки")
        RequireFinite(cone.SupportWingTopOffset, "Смещение от верха откосных крыльев")
        RequireFinite(cone.RoadProfileVerticalOffset, "Вертикальное смещение дорожных отметок")
        RequireFinite(cone.NegativeOffsetGradientPermille, "Поперечный уклон слева от оси дороги")
        RequireFinite(cone.PositiveOffsetGradientPermille, "Поперечный уклон справа от оси дороги")
        If IsRoadElevationMode(cone.CrestElevationMode) AndAlso String.IsNullOrWhiteSpace(cone.RoadElevationModelReference) Then Throw New InvalidDataException("Для дорожного режима не выбрана модель дороги.")
        ' Wing-top elevations need the support's own contour, since CreateEffectiveCrestBoundary
        ' offsets that contour's Z values.
        If cone.CrestElevationMode = BridgeConeDesignCrestElevationMode.SupportWingTop AndAlso cone.CrestMode <> BridgeConeDesignCrestMode.SupportContour Then Throw New InvalidDataException("Отметки по верху откосных крыльев доступны только для бровки по контуру крыльев в плане.")
        If Not [Enum].IsDefined(GetType(BridgeConeDesignEndPosition), cone.EndPosition) Then Throw New InvalidDataException("Конец моста для конуса не задан.")
        If cone.SupportNumber <= 0 Then Throw New InvalidDataException("Номер крайней опоры не задан.")
        RequireFinitePositive(cone.ApproachLength, "Длина сопряжения с подходом")
        If cone.ApproachLength > 10000.0 Then Throw New InvalidDataException("Длина сопряжения слишком велика.")
        RequireFinitePositive(cone.LeftCrestWidth, "Левая ширина бровки")
        RequireFinitePositive(cone.RightCrestWidth, "Правая ширина бровки")
        ' This sum is tested before the widenings are checked, but a NaN widening makes the
        ' comparison false, so the lines that follow still catch it.
        If cone.LeftCrestWidth + cone.RightCrestWidth + cone.LeftApproachWidening + cone.RightApproachWidening > 10000.0 Then Throw New InvalidDataException("Ширина бровки конуса слишком велика.")
        RequireFiniteNonNegative(cone.LeftApproachWidening, "Левое уширение подхода")
        RequireFiniteNonNegative(cone.RightApproachWidening, "Правое уширение подхода")
        RequireFiniteNonNegative(cone.AbutmentBermWidth, "Ширина бермы у устоя")
        RequireFinite(cone.CrestElevation, "Отметка бровки")
        If Not [Enum].IsDefined(GetType(BridgeConeDesignGroundMode), cone.GroundMode) Then Throw New InvalidDataException("Режим основания конуса не задан.")
        ValidateToeTerrainMode(cone)
        ' A ground elevation is demanded only when it will be used, either as the constant base or
        ' as the fallback when terrain sampling fails.
        If cone.GroundMode = BridgeConeDesignGroundMode.ConstantElevation OrElse cone.AllowTerrainFallback Then RequireFinite(cone.GroundElevation, "Постоянная или резервная отметка основания")
        RequireFinitePositive(cone.FrontSlopeRatio, "Заложение торцевого откоса")
        RequireFinitePositive(cone.LeftSlopeRatio, "Заложение левого откоса")
        RequireFinitePositive(cone.RightSlopeRatio, "Заложение правого откоса")
        If cone.TierCount < 1 OrElse cone.TierCount > 20 Then Throw New InvalidDataException("Количество ярусов должно быть от 1 до 20.")
        RequireFinitePositive(cone.TierHeight, "Высота яруса") : RequireFiniteNonNegative(cone.IntermediateBermWidth, "Ширина межъярусной бермы")
        If cone.TierOverrides Is Nothing Then Throw New InvalidDataException("Список индивидуальных ярусов отсутствует.")
        If cone.TierOverrides.Count > 20 Then Throw New InvalidDataException("Количество индивидуальных ярусов не может превышать 20.")
        ' Comparison is ordinal, so ids that differ only in letter case count as distinct.
        Dim ids As New HashSet(Of String)(StringComparer.Ordinal)
        For Each tier In cone.TierOverrides
            ' A null entry, a blank id and a duplicate all produce the same message.
            ' Short-circuiting means ids.Add runs only for non-blank ids.
            If tier Is Nothing OrElse String.IsNullOrWhiteSpace(tier.Id) OrElse Not ids.Add(tier.Id) Then Throw New InvalidDataException("Идентификаторы индивидуальных ярусов отсутствуют или повторяются.")
            RequireFinitePositive(tier.Height, "Высота индивидуального яруса") : RequireFinitePositive(tier.FrontSlopeRatio, "Заложение торцевого откоса индивидуального яруса")
            RequireFinitePositive(tier.LeftSlopeRatio, "Заложение левого откоса индивидуального яруса") : RequireFinitePositive(tier.RightSlopeRatio, "Заложение правого откоса индивидуального яруса")
            RequireFiniteNonNegative(tier.BermWidthAfter, "Ширина бермы после индивидуального яруса")
        Next
        ValidateToeParameters(cone)
        ValidateProtectionLayers(cone)
        ValidateStairs(cone)
        If Not [Enum].IsDefined(GetType(BridgeConeSupportSubtractionMode), cone.SupportSubtractionMode) Then Throw New InvalidDataException("Режим учёта существующей опоры не задан.")
        ' Subtracting an existing support needs the support contour as the crest, so other crest
        ' modes are refused.
        If cone.SupportSubtractionMode = BridgeConeSupportSubtractionMode.SupportedTerminalSupport AndAlso cone.CrestMode <> BridgeConeDesignCrestMode.SupportContour Then Throw New InvalidDataException("Для вычитания существующей опоры требуется бровка по контуру опоры.")
    End Sub

    ''' <summary>
    ''' Validates a standard cone. Many of the manual-branch checks are repeated here, but the
    ''' width, gradient and tier-count rules are not, since the standard design supplies those.
    ''' </summary>
    Private Shared Sub ValidateStandardCone(cone As BridgeConeEndDesignParameters)
        If cone.StandardDesign Is Nothing OrElse cone.StandardReference Is Nothing Then Throw New InvalidDataException("Параметры типового конуса и его привязка должны быть заданы вместе.")
        ' The calculator's result is discarded here, so only whether the call completes matters at
        ' this point.
        BridgeConeStandardCalculator.Calculate(cone.StandardDesign)
        ' The reference is built here only for validation; BuildStandard builds it again from the
        ' same data.
        CreateStandardReference(cone.StandardReference)
        If cone.NasadkaConnection IsNot Nothing AndAlso cone.NasadkaConnection.Enabled Then
            Dim nasadka = cone.NasadkaConnection
            RequireFiniteNonNegative(nasadka.FinishedDrop, "Понижение готовой поверхности")
            RequireFiniteNonNegative(nasadka.ShelfWidth, "Ширина полки")
            RequireFinite(nasadka.ShelfCrossfallPermille, "Поперечный уклон полки")
            RequireFinitePositive(nasadka.LeftTaperLength, "Левая длина схода")
            RequireFinitePositive(nasadka.RightTaperLength, "Правая длина схода")
            ' A null layer list passes this particular test, but ValidateProtectionLayers further
            ' down still rejects null.
            If cone.ProtectionLayers IsNot Nothing AndAlso cone.ProtectionLayers.Count > 0 Then Throw New InvalidOperationException("Сопряжение типового конуса с насадкой пока допускает только пустой набор слоёв укрепления.")
            If cone.StandardRoadTransition IsNot Nothing AndAlso cone.StandardRoadTransition.Enabled Then Throw New InvalidOperationException("Дорожное сопряжение несовместимо с фактической насадкой типового конуса.")
            If BridgeConeCrestPathGeometry.IsEnabled(cone) Then Throw New InvalidOperationException("Индивидуальный путь бровки несовместим с типовым конусом у фактической насадки.")
        End If
        ValidateStandardRoadTransition(cone.StandardRoadTransition)
        ValidateStandardSideExtension(cone)
        ' ApproachLength is required only without a side extension, since the extension lengths
        ' are validated in its place.
        If cone.StandardSideExtension Is Nothing Then
            RequireFinitePositive(cone.ApproachLength, "Длина сопряжения с подходом")
            If cone.ApproachLength > 10000.0 Then Throw New InvalidDataException("Длина сопряжения слишком велика.")
        End If
        If Not [Enum].IsDefined(GetType(BridgeConeDesignGroundMode), cone.GroundMode) Then Throw New InvalidDataException("Режим основания конуса не задан.")
        ValidateToeTerrainMode(cone)
        If cone.GroundMode = BridgeConeDesignGroundMode.ConstantElevation OrElse cone.AllowTerrainFallback Then RequireFinite(cone.GroundElevation, "Постоянная или резервная отметка основания")
        ValidateToeParameters(cone)
        ValidateProtectionLayers(cone)
        ValidateStairs(cone)
        If cone.TierOverrides Is Nothing Then Throw New InvalidDataException("Список индивидуальных ярусов отсутствует.")
        If Not [Enum].IsDefined(GetType(BridgeConeSupportSubtractionMode), cone.SupportSubtractionMode) Then Throw New InvalidDataException("Режим учёта существующей опоры не задан.")
        ' Any tier override or crest path blocks standard geometry. This covers cones without a
        ' nasadka connection, which the checks inside the block above do not reach.
        If (cone.TierOverrides.Count > 0 OrElse BridgeConeCrestPathGeometry.IsEnabled(cone)) Then Throw New InvalidOperationException("Насадка, путь бровки и индивидуальные ярусы для типовой геометрии будут подключены отдельным этапом.")
    End Sub

    ''' <summary>
    ''' A missing extension is allowed. A present one needs strictly positive reserves and extents
    ''' within [0, reserve]; for example, with a left reserve of 5, an extent of 5 passes and 5.01
    ''' throws.
    ''' </summary>
    Private Shared Sub ValidateStandardSideExtension(cone As BridgeConeEndDesignParameters)
        Dim extension = cone.StandardSideExtension
        If extension Is Nothing Then Return
        If cone.StandardRoadTransition IsNot Nothing AndAlso cone.StandardRoadTransition.Enabled Then Throw New InvalidDataException("Продление боковых откосов несовместимо с включённым дорожным сопряжением.")
        ' Finiteness is checked first because NaN <= 0 is false and would otherwise slip past the
        ' positivity test.
        RequireFinite(extension.LeftReserveLength, "Резерв продления левого откоса")
        RequireFinite(extension.RightReserveLength, "Резерв продления правого откоса")
        If extension.LeftReserveLength <= 0.0 Then Throw New InvalidDataException("Резерв продления левого откоса должен быть больше нуля.")
        If extension.RightReserveLength <= 0.0 Then Throw New InvalidDataException("Резерв продления правого откоса должен быть больше нуля.")
        RequireFiniteNonNegative(extension.LeftExtent, "Длина продления левого откоса")
        RequireFiniteNonNegative(extension.RightExtent, "Длина продления правого откоса")
        If extension.LeftExtent > extension.LeftReserveLength Then Throw New InvalidDataException("Длина продления левого откоса превышает заданный резерв.")
        If extension.RightExtent > extension.RightReserveLength Then Throw New InvalidDataException("Длина продления правого откоса превышает заданный резерв.")
    End Sub

    ''' <summary>
    ''' An empty list is valid. A null entry, a blank or repeated id, and a blank material all
    ''' produce the same message.
    ''' </summary>
    Private Shared Sub ValidateProtectionLayers(cone As BridgeConeEndDesignParameters)
        If cone.ProtectionLayers Is Nothing Then Throw New InvalidDataException("Слои укрепления отсутствуют.")
        Dim ids As New HashSet(Of String)(StringComparer.Ordinal)
        For Each layer As BridgeConeProtectionLayerParameters In cone.ProtectionLayers
            If layer Is Nothing OrElse String.IsNullOrWhiteSpace(layer.Id) OrElse Not ids.Add(layer.Id) OrElse String.IsNullOrWhiteSpace(layer.Material) Then Throw New InvalidDataException("Материал слоя укрепления не задан.")
            RequireFinitePositive(layer.Thickness, "Толщина слоя укрепления")
        Next
    End Sub

    Private Shared Sub ValidateProtectionJointSpacing(cone As BridgeConeEndDesignParameters)
        RequireFinitePositive(cone.ProtectionLongitudinalJointSpacing, "Продольный шаг сетки оформления укрепления")
        RequireFinitePositive(cone.ProtectionTransverseJointSpacing, "Поперечный шаг сетки оформления укрепления")
    End Sub

    Private Shared Sub ValidateToeTerrainMode(cone As BridgeConeEndDesignParameters)
        If Not [Enum].IsDefined(GetType(BridgeConeToeTerrainConformanceMode), cone.ToeTerrainConformanceMode) Then Throw New InvalidDataException("Режим сопряжения конструкции у подошвы с рельефом не задан.")
        ' Exact conformance to TIN facets needs a terrain surface to follow, so constant-elevation
        ' bases are refused.
        If cone.ToeTerrainConformanceMode = BridgeConeToeTerrainConformanceMode.ExactTinFacets AndAlso cone.GroundMode <> BridgeConeDesignGroundMode.TerrainSurface Then Throw New InvalidDataException("Точное сопряжение конструкции у подошвы доступно только для основания по ЦМР.")
    End Sub

    ''' <summary>
    ''' Cone-level toe values are always range-checked first. When per-side treatments exist, they
    ''' replace the cone-level values in the final consistency check.
    ''' </summary>
    Private Shared Sub ValidateToeParameters(cone As BridgeConeEndDesignParameters)
        If Not [Enum].IsDefined(GetType(BridgeConeDesignToeMode), cone.ToeMode) Then Throw New InvalidDataException("Тип конструкции у подошвы не задан.")
        RequireFiniteNonNegative(cone.ToeWidth, "Ширина бетонного упора")
        If cone.ToeBottomWidth.HasValue Then
            RequireFiniteNonNegative(cone.ToeBottomWidth.Value, "Ширина низа бетонного упора")
            If cone.ToeBottomWidth.Value < cone.ToeWidth Then Throw New InvalidDataException("Ширина низа бетонного упора не может быть меньше ширины верха.")
        End If
        If Not [Enum].IsDefined(GetType(BridgeConeDesignToeBottomAlignment), cone.ToeBottomAlignment) Then Throw New InvalidDataException("Положение низа бетонного упора не задано.")
        RequireFiniteNonNegative(cone.ToeDepth, "Глубина бетонного упора")
        RequireFiniteNonNegative(cone.RiprapWidth, "Ширина рисбермы")
        RequireFiniteNonNegative(cone.RiprapThickness, "Толщина рисбермы")
        If cone.ToeSideTreatments Is Nothing Then Throw New InvalidDataException("Параметры подошвы по сторонам отсутствуют.")
        If cone.ToeSideTreatments.Count > 0 Then
            ' Per-side treatments come as all three or none. With the count fixed at three, the
            ' no-repeat rule below leaves no side described twice.
            If cone.ToeSideTreatments.Count <> 3 Then Throw New InvalidDataException("Для подошвы по сторонам должны быть заданы левая, торцевая и правая стороны.")
            Dim sides As New HashSet(Of BridgeConeDesignToeSide)()
            For Each treatment In cone.ToeSideTreatments
                If treatment Is Nothing OrElse Not [Enum].IsDefined(GetType(BridgeConeDesignToeSide), treatment.Side) OrElse Not sides.Add(treatment.Side) Then Throw New InvalidDataException("Стороны подошвы отсутствуют или повторяются.")
                ' The suffix puts the side's caption into every message, so the error names which
                ' side failed.
                ValidateToeTreatment(treatment.Mode, treatment.ConcreteTopWidth, treatment.ConcreteBottomWidth, treatment.ConcreteDepth, treatment.ConcreteBottomAlignment, treatment.RiprapWidth, treatment.RiprapThickness, " стороны " & ToeSideCaption(treatment.Side))
            Next
            Return
        End If
        ' With no bottom width set, the top width is used, so the bottom-versus-top comparison
        ' passes for that case.
        ValidateToeTreatment(cone.ToeMode, cone.ToeWidth, If(cone.ToeBottomWidth.HasValue, cone.ToeBottomWidth.Value, cone.ToeWidth), cone.ToeDepth, cone.ToeBottomAlignment, cone.RiprapWidth, cone.RiprapThickness, String.Empty)
    End Sub
    ''' <summary>
    ''' Each stair is validated by its own class before the duplicate-id test. Ids are compared
    ''' ordinally, as for tiers and layers.
    ''' </summary>
    Private Shared Sub ValidateStairs(cone As BridgeConeEndDesignParameters)
        If cone.Stairs Is Nothing Then Throw New InvalidDataException("Список лестничных сходов отсутствует.")
        Dim ids As New HashSet(Of String)(StringComparer.Ordinal)
        For Each stair In cone.Stairs
            BridgeConeStairGeometry.Validate(stair)
            If Not ids.Add(stair.Id) Then Throw New InvalidDataException("Идентификаторы лестничных сходов повторяются.")
        Next
    End Sub

    Private Shared Sub ValidateToeTreatment(mode As BridgeConeDesignToeMode, concreteTopWidth As Double, concreteBottomWidth As Double,
                                            concreteDepth As Double, alignment As BridgeConeDesignToeBottomAlignment,
                                            riprapWidth As Double, riprapThickness As Double, suffix As String)
        If Not [Enum].IsDefined(GetType(BridgeConeDesignToeMode), mode) Then Throw New InvalidDataException("Тип конструкции у подошвы" & suffix & " не задан.")
        If Not [Enum].IsDefined(GetType(BridgeConeDesignToeBottomAlignment), alignment) Then Throw New InvalidDataException("Положение низа бетонного упора" & suffix & " не задано.")
        RequireFiniteNonNegative(concreteTopWidth, "Ширина верха бетонного упора" & suffix)
        RequireFiniteNonNegative(concreteBottomWidth, "Ширина низа бетонного упора" & suffix)
        RequireFiniteNonNegative(concreteDepth, "Глубина бетонного упора" & suffix)
        RequireFiniteNonNegative(riprapWidth, "Ширина рисбермы" & suffix)
        RequireFiniteNonNegative(riprapThickness, "Толщина рисбермы" & suffix)
        If concreteBottomWidth < concreteTopWidth Then Throw New InvalidDataException("Ширина низа бетонного упора" & suffix & " не может быть меньше ширины верха.")
        ' The limit applies only with both concrete and riprap and an outward-widening concrete
        ' toe. Example: concrete depth 0.8 with riprap thickness 1.0 throws, while 0.8 and 0.8
        ' passes.
        If IncludesConcrete(mode) AndAlso IncludesRiprap(mode) AndAlso
           HasOutwardConcreteWidening(concreteTopWidth, concreteBottomWidth, alignment) AndAlso
           riprapThickness > concreteDepth Then Throw New InvalidDataException("Толщина рисбермы" & suffix & " не может превышать глубину расширяющегося бетонного упора.")
    End Sub

    ''' <summary>
    ''' Builds a trapezoid in local coordinates: x runs from 0 at the support to ApproachLength, and
    ''' y is negative to the left. With widths 6/6, widenings 1/0.5 and length 20, the corners are
    ''' (0,-6), (20,-7), (20,6.5), (0,6). The flat Z values are replaced later.
    ''' </summary>
    Private Shared Function CreateManualCrestBoundary(parameters As BridgeConeEndDesignParameters) As BridgeConeDesignCrestBoundary
        Return New BridgeConeDesignCrestBoundary(New BridgeConeDesignPoint(0.0, -parameters.LeftCrestWidth, parameters.CrestElevation), New BridgeConeDesignPoint(parameters.ApproachLength, -(parameters.LeftCrestWidth + parameters.LeftApproachWidening), parameters.CrestElevation), New BridgeConeDesignPoint(parameters.ApproachLength, parameters.RightCrestWidth + parameters.RightApproachWidening, parameters.CrestElevation), New BridgeConeDesignPoint(0.0, parameters.RightCrestWidth, parameters.CrestElevation))
    End Function

    ''' <summary>
    ''' Only the corner elevations change here, and the corner order NearLeft, FarLeft, FarRight,
    ''' NearRight is kept in every branch.
    ''' </summary>
    Private Shared Function CreateEffectiveCrestBoundary(parameters As BridgeConeEndDesignParameters, source As BridgeConeDesignCrestBoundary,
                                                         crestElevationSampler As BridgeConeTerrainSampler) As BridgeConeDesignCrestBoundary
        ' Wing-top mode keeps the supplied contour heights and adds one common offset to all four
        ' corners.
        If parameters.CrestElevationMode = BridgeConeDesignCrestElevationMode.SupportWingTop Then
            Return New BridgeConeDesignCrestBoundary(WithElevation(source.NearLeft, source.NearLeft.Z + parameters.SupportWingTopOffset),
                                                     WithElevation(source.FarLeft, source.FarLeft.Z + parameters.SupportWingTopOffset),
                                                     WithElevation(source.FarRight, source.FarRight.Z + parameters.SupportWingTopOffset),
                                                     WithElevation(source.NearRight, source.NearRight.Z + parameters.SupportWingTopOffset))
        End If
        ' Road modes read the crest height at each corner's plan position from the supplied
        ' sampler, ignoring the source Z values.
        If IsRoadElevationMode(parameters.CrestElevationMode) Then
            Return New BridgeConeDesignCrestBoundary(WithElevation(source.NearLeft, RequireCrestElevation(crestElevationSampler, source.NearLeft.X, source.NearLeft.Y)),
                                                     WithElevation(source.FarLeft, RequireCrestElevation(crestElevationSampler, source.FarLeft.X, source.FarLeft.Y)),
                                                     WithElevation(source.FarRight, RequireCrestElevation(crestElevationSampler, source.FarRight.X, source.FarRight.Y)),
                                                     WithElevation(source.NearRight, RequireCrestElevation(crestElevationSampler, source.NearRight.X, source.NearRight.Y)))
        End If
        ' The remaining modes use an inclined plane through the local origin, so any incoming
        ' corner Z values are discarded.
        Return New BridgeConeDesignCrestBoundary(WithElevation(source.NearLeft, ManualPlaneElevation(parameters, source.NearLeft.X, source.NearLeft.Y)),
                                                 WithElevation(source.FarLeft, ManualPlaneElevation(parameters, source.FarLeft.X, source.FarLeft.Y)),
                                                 WithElevation(source.FarRight, ManualPlaneElevation(parameters, source.FarRight.X, source.FarRight.Y)),
                                                 WithElevation(source.NearRight, ManualPlaneElevation(parameters, source.NearRight.X, source.NearRight.Y)))
    End Function

    ''' <summary>
    ''' Every corner elevation passes through here, so a NaN or infinite value from a sampler, an
    ''' offset or the plane is rejected before sampling.
    ''' </summary>
    Private Shared Function WithElevation(point As BridgeConeDesignPoint, elevation As Double) As BridgeConeDesignPoint
        If Not IsFinite(elevation) Then Throw New InvalidDataException("Расчётная отметка бровки содержит недопустимое значение.")
        Return New BridgeConeDesignPoint(point.X, point.Y, elevation)
    End Function

    ''' <summary>
    ''' Permille gradients are divided by 1000. Example: crest 100, x 20 with 5‰, y -7 with 20‰
    ''' gives 100 + 0.1 - 0.14 = 99.96.
    ''' </summary>
    Private Shared Function ManualPlaneElevation(parameters As BridgeConeEndDesignParameters, x As Double, y As Double) As Double
        Return parameters.CrestElevation + x * parameters.CrestLongitudinalGradientPermille / 1000.0 + y * parameters.CrestTransverseGradientPermille / 1000.0
    End Function

    ''' <summary>
    ''' Exactly these two modes need a road model and a crest elevation sampler.
    ''' </summary>
    Private Shared Function IsRoadElevationMode(mode As BridgeConeDesignCrestElevationMode) As Boolean
        Return mode = BridgeConeDesignCrestElevationMode.RoadRedProfileWithExplicitCrossSlope OrElse mode = BridgeConeDesignCrestElevationMode.RoadDesignSurface
    End Function

End Class
