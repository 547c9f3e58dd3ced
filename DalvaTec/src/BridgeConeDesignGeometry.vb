' Builds the standard bridge-cone design geometry from a standard calculation, an anchoring
' reference and a terrain sampler. BuildStandard drives the work: StandardValidateInputs rejects
' bad input, StandardBuildBoundaryRows lays out plan rows (left extension, left arc, front, right
' arc, right extension), a daylight contact is found for each row, and per-row profile columns
' become a rectangular design grid and ground grid. That grid then feeds the core grids, road
' transition, quantities, toe and riprap, protection layers, plan metadata and stairs, in that
' order. StandardBuildToeSamples turns the daylight line into outward-facing toe samples.
Option Explicit On
Option Strict On

Imports System.Collections.Generic
Imports System.Linq

Partial Public NotInheritable Class BridgeConeDesignGeometry

    ''' <summary>
    ''' Caps the number of boundary rows and the radial segment count. The validation messages quote
    ''' the same figure, so they must change together with it.
    ''' </summary>
    Private Const StandardMaximumBoundaryRows As Integer = 4096
    Private Const StandardMaximumGridNodes As Long = 1000000L
    Private Const StandardCoordinateSafetyDivisor As Double = 32.0R
    ''' <summary>
    ''' Absolute threshold below which plan lengths, coordinate steps and angle differences count as
    ''' zero.
    ''' </summary>
    Private Const StandardTiny As Double = 0.000000000001R
    Private Const MinimumLength As Double = 0.001R

    ''' <summary>
    ''' Returns True when either the standard design block or the standard reference block is
    ''' present, so a half-filled standard setup still takes this path and then fails validation in
    ''' BuildStandard.
    ''' </summary>
    Friend Shared Function UsesStandardGeometry(
            parameters As BridgeConeEndDesignParameters) As Boolean
        If parameters Is Nothing Then Throw New ArgumentNullException(NameOf(parameters))
        Return parameters.StandardDesign IsNot Nothing OrElse
               parameters.StandardReference IsNot Nothing
    End Function

    ''' <summary>
    ''' Checks that the axis, centre and upper earth-crest elevation are safe coordinates before
    ''' wrapping them. A missing block is reported as invalid data rather than as a null argument.
    ''' </summary>
    Friend Shared Function CreateStandardReference(
            reference As BridgeConeStandardReferenceParameters) As BridgeConeStandardReference
        If reference Is Nothing Then
            Throw New System.IO.InvalidDataException(
                "Параметры привязки типового конуса отсутствуют.")
        End If

        StandardRequireSafeCoordinate(reference.AxisX, "Ось X типового конуса")
        StandardRequireSafeCoordinate(reference.CenterY, "Ось Y типового конуса")
        StandardRequireSafeCoordinate(
            reference.UpperEarthCrestElevation,
            "Отметка верхней земляной бровки типового конуса")
        Return New BridgeConeStandardReference(
            reference.AxisX,
            reference.CenterY,
            reference.UpperEarthCrestElevation)
    End Function

    ''' <summary>
    ''' Budgets are checked twice. The first check uses an upper bound on columns taken from the
    ''' tier count, before any daylight search runs. The second check uses the column count actually
    ''' produced. The protection allocation budget is checked before the result is filled.
    ''' </summary>
    Public Shared Function BuildStandard(
            parameters As BridgeConeEndDesignParameters,
            reference As BridgeConeStandardReference,
            boundaryStep As Double,
            radialSegmentCount As Integer,
            maxRayLength As Double,
            daylightTolerance As Double,
            terrain As BridgeConeTerrainSampler,
            Optional terrainProfile As BridgeConeTerrainProfileSampler = Nothing) _
        As BridgeConeDesignGeometryResult
        StandardValidateInputs(
            parameters, reference, boundaryStep, radialSegmentCount,
            maxRayLength, daylightTolerance, terrain, terrainProfile, False)
        ' The rows, contacts and every analytic point below are derived from this calculation, so
        ' the whole build rests on its Tiers list.
        Dim calculation = BridgeConeStandardCalculator.Calculate(parameters.StandardDesign)
        Dim rows = StandardBuildBoundaryRows(
            parameters.StandardDesign, calculation, boundaryStep,
            parameters.StandardSideExtension)
        ' Fewer than four rows cannot form the left arc, the right arc and the daylight polyline
        ' that later steps walk in segments.
        If rows.Count < 4 Then Throw New InvalidOperationException(
            "Недостаточно строк для построения типового конуса.")
        ' Upper bound on columns per row: radialSegmentCount points for each tier plus one, plus
        ' three extra. For example, 16 segments and 3 tiers give 3 + 16 × 4 = 67.
        Dim grossNodeCount = 3L + CLng(radialSegmentCount) *
            CLng(calculation.Tiers.Count + 1)
        StandardRequireNodeBudget(rows.Count, grossNodeCount, "Сетка типового откоса")
        ' Extension rows are excluded from the core row count. When an extension with a positive
        ' extent is present, the core width doubles to 2 × radialSegmentCount + 1.
        Dim coreRowCount = If(parameters.StandardSideExtension Is Nothing, CLng(rows.Count),
            rows.LongCount(Function(row) Not StandardIsExtensionRow(row)))
        Dim coreColumnCount = radialSegmentCount + 1L
        If parameters.StandardSideExtension IsNot Nothing AndAlso
           (parameters.StandardSideExtension.LeftExtent > 0.0R OrElse
            parameters.StandardSideExtension.RightExtent > 0.0R) Then
            coreColumnCount = 2L * radialSegmentCount + 1L
        End If
        StandardRequireNodeBudget(coreRowCount, coreColumnCount, "Сетка ядра типового конуса")
        Dim contacts = New List(Of StandardDaylightContact)(rows.Count)
        For Each row In rows
            contacts.Add(StandardFindDaylight(parameters, reference, calculation, row,
                                              maxRayLength, daylightTolerance,
                                              terrain, terrainProfile))
        Next
        ' When all contacts lie on the same segment, each row's columns are built directly.
        ' Otherwise every row is padded to the column count of the contact with the largest
        ' SegmentOrdinal, so the grid can stay rectangular.
        Dim sharedContact = StandardContactsShareSegment(contacts)
        Dim profiles = New List(Of List(Of StandardProfileColumn))(rows.Count)
        Dim columnCount As Integer = -1
        Dim widestColumnCount As Integer
        If Not sharedContact Then
            ' OrderByDescending is stable, so among equal ordinals the earliest row's contact is
            ' taken.
            Dim widestContact = contacts.OrderByDescending(
                Function(item) item.SegmentOrdinal).First()
            widestColumnCount = StandardBuildProfileColumns(calculation, widestContact,
                                                            radialSegmentCount).Count
        End If
        For Each contact In contacts
            Dim columns = If(sharedContact,
                StandardBuildProfileColumns(calculation, contact, radialSegmentCount),
                StandardBuildMixedProfileColumns(calculation, contact,
                                                 radialSegmentCount, widestColumnCount))
            ' The first row fixes the column count. Any later row with a different count aborts,
            ' because every grid built afterwards indexes rows and columns as a rectangle.
            If columnCount < 0 Then
                columnCount = columns.Count
            ElseIf columns.Count <> columnCount Then
                Throw New InvalidOperationException(
                    "Контакты с основанием создают непрямоугольную сетку типового конуса.")
            End If
            profiles.Add(columns)
        Next
        StandardRequireNodeBudget(rows.Count, columnCount, "Сетка типового откоса")
        ' Plan metadata lines are counted ahead of time so that ValidateStandardAllocationBudget
        ' can reject oversized output before any grid memory is filled.
        Dim requestedPlanLineCount = StandardPlanMetadataLineCount(calculation, profiles)
        BridgeConeProtectionGeometry.ValidateStandardAllocationBudget(
            rows.Count, columnCount, parameters.ProtectionLayers.Count,
            requestedPlanLineCount)

        Dim result = New BridgeConeDesignGeometryResult With {
            .Parameters = parameters,
            .StandardCalculation = calculation,
            .DaylightTolerance = daylightTolerance,
            .DiscretizationNote =
                "Номинальная аналитическая сетка описывает земляное тело; " &
                "готовая поверхность и геометрические объёмы укрепления " &
                "вычислены по сетке полных аналитических нормалей; " &
                "оценка S×t публикуется отдельно."
        }

        StandardPopulateCrestMetadata(
            result, parameters.StandardDesign, reference, calculation, rows)

        ' Fills DesignGrid, GroundGrid and Daylight in row order. Each row contributes one entry
        ' to Daylight, so Daylight stays aligned index by index with rows.
        For i = 0 To rows.Count - 1
            Dim columns = profiles(i)
            Dim designPoints = New List(Of BridgeConeDesignPoint)(columns.Count)
            Dim groundPoints = New List(Of BridgeConeDesignPoint)(columns.Count)
            For j = 0 To columns.Count - 1
                Dim column = columns(j)
                Dim point As BridgeConeDesignPoint
                Dim ground As Double
                ' A column that carries a contact point uses that point and the row's contact
                ' ground elevation. Any other column gets an analytic point at its tier and depth,
                ' and the ground is sampled beneath it.
                If column.ContactPoint.HasValue Then
                    point = column.ContactPoint.Value
                    ground = contacts(i).GroundElevation
                Else
                    point = StandardPoint(reference, parameters.StandardDesign,
                                           calculation, rows(i), column.TierIndex,
                                           column.Depth)
                    ground = StandardGround(parameters, terrain, point.X, point.Y)
                End If
                ' With shared contacts, the last column is forced onto the ground at the contact
                ' elevation. In every other column, a design point lower than the ground by more
                ' than the tolerance means the slope has cut into the base before the toe, and the
                ' build throws.
                If sharedContact AndAlso j = columns.Count - 1 Then
                    ground = contacts(i).GroundElevation
                    point = New BridgeConeDesignPoint(point.X, point.Y, ground)
                ElseIf point.Z < ground - daylightTolerance Then
                    Throw New InvalidOperationException(
                        "Проектная поверхность типового конуса пересекает основание " &
                        "до линии подошвы.")
                End If
                designPoints.Add(point)
                groundPoints.Add(New BridgeConeDesignPoint(
                    point.X, point.Y, ground))
            Next
            result.DesignGrid.Add(designPoints)
            result.GroundGrid.Add(groundPoints)
            ' The last design point of each row becomes that row's daylight point, which
            ' StandardBuildToeSamples later checks against Crest.
            result.Daylight.Add(designPoints(designPoints.Count - 1))
        Next

        StandardBuildCoreGrids(result, parameters, reference, radialSegmentCount,
                               terrain, rows)
        StandardSetSectionIndices(result, rows)
        If parameters.StandardRoadTransition IsNot Nothing AndAlso
           parameters.StandardRoadTransition.Enabled Then
            ' In constant-elevation mode the transition gets a sampler that reports
            ' parameters.GroundElevation at every x and y and always succeeds, so the transition
            ' sees the same flat base as the cone.
            Dim transitionTerrain = terrain
            If parameters.GroundMode =
                BridgeConeDesignGroundMode.ConstantElevation Then
                transitionTerrain = New BridgeConeTerrainSampler(Function(x As Double, y As Double, ByRef z As Double) As Boolean
                                                                        z = parameters.GroundElevation
                                                                        Return True
                                                                    End Function)
            End If
            result.RoadTransition = BridgeConeRoadTransitionGeometry.Build(
                CreateStandardRoadTransitionRequest(
                    result, parameters.StandardRoadTransition, reference,
                    boundaryStep, radialSegmentCount, daylightTolerance),
                transitionTerrain)
        End If
        ComputeQuantities(result)
        If parameters.ToeMode <> 0 OrElse parameters.ToeSideTreatments.Count > 0 Then
            ' Requires result.Crest to have one entry per row, matching Daylight.
            ' StandardBuildToeSamples throws otherwise.
            Dim toeSamples = StandardBuildToeSamples(
                result.Daylight, result.Crest, rows)
            BuildToeAndRiprap(result, parameters, toeSamples, terrain)
        End If
        Dim protectionDirections As List(Of List(Of BridgeConeDesignPoint)) = Nothing
        ' Protection directions are built only when layers exist. Otherwise Nothing is passed on
        ' to BuildStandard.
        If parameters.ProtectionLayers.Count > 0 Then
            protectionDirections = StandardBuildProtectionDirections(
                rows, profiles, calculation)
        End If
        Dim inactiveCellMask As List(Of List(Of Boolean)) = Nothing
        ' An inactive-cell mask is built only when the grid contains padded cells from mixed
        ' contacts or extension rows. A uniform grid passes Nothing.
        If Not sharedContact OrElse rows.Any(Function(row) StandardIsExtensionRow(row)) Then
            inactiveCellMask = StandardBuildInactiveCellMask(
                profiles, rows, result.DesignGrid)
        End If
        result.ProtectionGeometry = BridgeConeProtectionGeometry.BuildStandard(
            result.DesignGrid, protectionDirections, parameters.ProtectionLayers,
            inactiveCellMask)
        result.FinishedSurfaceGrid = result.ProtectionGeometry.FinishedSurfaceGrid
        result.ProtectionVolumeEstimate = result.ProtectionGeometry.EstimatedVolume
        StandardPopulatePlanMetadata(
            result, calculation, profiles, result.FinishedSurfaceGrid)
        StandardPopulateSideExtensionResult(result, parameters, rows)
        For Each stairParameters In parameters.Stairs.Where(
                Function(item) item.Enabled)
            result.StairGeometries.Add(BridgeConeStairGeometry.Build(
                stairParameters, result, terrain))
        Next
        result.EarthworkNetVolume = result.EarthworkGrossVolume
        result.ConcreteToeNetVolume = result.ConcreteToeVolume
        result.RiprapNetVolume = result.RiprapVolume
        Return result
    End Function

    ''' <summary>
    ''' Validation runs in a fixed order: required blocks, road transition and side extension, joint
    ''' spacings, numeric ranges, safe coordinates, ground mode, consumer lists, support mode, toe
    ''' and stairs, and finally features that are not yet supported.
    ''' </summary>
    Private Shared Sub StandardValidateInputs(
            parameters As BridgeConeEndDesignParameters,
            reference As BridgeConeStandardReference,
            boundaryStep As Double,
            radialSegmentCount As Integer,
            maxRayLength As Double,
            daylightTolerance As Double,
            terrain As BridgeConeTerrainSampler,
            terrainProfile As BridgeConeTerrainProfileSampler,
            Optional allowAttachedZeroProtection As Boolean = False)
        If parameters Is Nothing Then Throw New ArgumentNullException(NameOf(parameters))
        If reference Is Nothing Then Throw New ArgumentNullException(NameOf(reference))
        If parameters.StandardDesign Is Nothing Then
            Throw New System.IO.InvalidDataException(
                "Параметры типового конуса отсутствуют.")
        End If
        ValidateStandardRoadTransition(parameters.StandardRoadTransition)
        ValidateStandardSideExtension(parameters)
        RequireFinitePositive(parameters.ProtectionLongitudinalJointSpacing,
                              "Продольный шаг сетки оформления укрепления")
        RequireFinitePositive(parameters.ProtectionTransverseJointSpacing,
                              "Поперечный шаг сетки оформления укрепления")
        RequireFinitePositive(boundaryStep, "Шаг границы типового конуса")
        ' radialSegmentCount must lie in 2..4096. Values outside that range are rejected as
        ' invalid data.
        If radialSegmentCount < 2 OrElse
           radialSegmentCount > StandardMaximumBoundaryRows Then
            Throw New System.IO.InvalidDataException(
                "Число сегментов типового откоса должно быть от 2 до 4096.")
        End If
        RequireFinitePositive(maxRayLength, "Предельная длина луча типового конуса")
        RequireFinitePositive(daylightTolerance, "Точность поиска подошвы типового конуса")
        ' ApproachLength is needed only when there is no side extension. With an extension, the
        ' reserve and extent lengths are checked instead.
        If parameters.StandardSideExtension Is Nothing Then
            RequireFinitePositive(parameters.ApproachLength,
                                  "Длина сопряжения с подходом")
        End If
        StandardRequireSafeCoordinate(reference.AxisX, "Ось X типового конуса")
        StandardRequireSafeCoordinate(reference.CenterY, "Ось Y типового конуса")
        StandardRequireSafeCoordinate(reference.TopElevation,
                                      "Верхняя отметка типового конуса")
        StandardRequireSafeCoordinate(maxRayLength, "Предельная длина луча")
        If parameters.StandardSideExtension Is Nothing Then
            StandardRequireSafeCoordinate(parameters.ApproachLength,
                                          "Длина сопряжения с подходом")
        Else
            Dim extension = parameters.StandardSideExtension
            StandardRequireSafeCoordinate(extension.LeftReserveLength,
                                          "Резерв продления левого откоса")
            StandardRequireSafeCoordinate(extension.RightReserveLength,
                                          "Резерв продления правого откоса")
            StandardRequireSafeCoordinate(extension.LeftExtent,
                                          "Длина продления левого откоса")
            StandardRequireSafeCoordinate(extension.RightExtent,
                                          "Длина продления правого откоса")
            ' The end points AxisX + reserve must themselves be safe coordinates, not just each
            ' length on its own.
            StandardRequireSafeCoordinate(
                reference.AxisX + extension.LeftReserveLength,
                "Предельная точка продления левого откоса")
            StandardRequireSafeCoordinate(
                reference.AxisX + extension.RightReserveLength,
                "Предельная точка продления правого откоса")
            ' Each reserve is checked as one step. Each extent is checked with the same segment
            ' count StandardBuildBoundaryRows will use, so every row offset is representable.
            StandardValidateExtensionSteps(
                reference.AxisX, extension.LeftReserveLength, 1,
                "Резерв продления левого откоса")
            StandardValidateExtensionSteps(
                reference.AxisX, extension.RightReserveLength, 1,
                "Резерв продления правого откоса")
            StandardValidateExtensionSteps(
                reference.AxisX, extension.LeftExtent,
                StandardExtensionSegmentCount(extension.LeftExtent, boundaryStep),
                "Продление левого откоса")
            StandardValidateExtensionSteps(
                reference.AxisX, extension.RightExtent,
                StandardExtensionSegmentCount(extension.RightExtent, boundaryStep),
                "Продление правого откоса")
        End If
        ' Constant mode, or any mode that allows terrain fallback, needs a safe GroundElevation.
        ' Because of the OrElse, a terrain-surface request that allows fallback skips the check
        ' that both samplers are present.
        If parameters.GroundMode = BridgeConeDesignGroundMode.ConstantElevation OrElse
           parameters.AllowTerrainFallback Then
            StandardRequireSafeCoordinate(parameters.GroundElevation, "Отметка основания")
        ElseIf parameters.GroundMode = BridgeConeDesignGroundMode.TerrainSurface Then
            If terrain Is Nothing OrElse terrainProfile Is Nothing Then
                Throw New InvalidOperationException(
                    "Для режима ЦМР необходимы строгий источник отметок и точный " &
                    "профиль поверхности.")
            End If
        Else
            Throw New System.IO.InvalidDataException(
                "Неподдерживаемый режим основания типового конуса.")
        End If
        ValidateToeTerrainMode(parameters)
        If parameters.ProtectionLayers Is Nothing OrElse
           parameters.ToeSideTreatments Is Nothing OrElse
           parameters.Stairs Is Nothing OrElse
           parameters.TierOverrides Is Nothing Then
            Throw New System.IO.InvalidDataException(
                "Списки потребителей геометрии типового конуса повреждены.")
        End If
        If Not [Enum].IsDefined(
                GetType(BridgeConeSupportSubtractionMode),
                parameters.SupportSubtractionMode) Then
            Throw New System.IO.InvalidDataException(
                "Режим учёта существующей опоры не задан.")
        End If
        ValidateToeParameters(parameters)
        ValidateStairs(parameters)
        ' Tier overrides, an enabled crest path, and an enabled nasadka connection are all
        ' rejected. The nasadka check is skipped only when allowAttachedZeroProtection is True,
        ' and BuildStandard always passes False.
        If parameters.TierOverrides.Count > 0 OrElse
           (Not allowAttachedZeroProtection AndAlso
            parameters.NasadkaConnection IsNot Nothing AndAlso
            parameters.NasadkaConnection.Enabled) OrElse
           BridgeConeCrestPathGeometry.IsEnabled(parameters) Then
            Throw New InvalidOperationException(
                "Насадка, путь бровки и индивидуальные ярусы для типовой " &
                "геометрии будут подключены отдельным этапом.")
        End If
    End Sub

    ''' <summary>
    ''' Row order is: left extension (far to near), left arc with angles rising from 0 to π/2,
    ''' interior front rows, right arc with angles falling, then right extension (near to far).
    ''' Later steps rely on this order, including the outward test of the left-hand toe normal and
    ''' the side weights.
    ''' </summary>
    Private Shared Function StandardBuildBoundaryRows(
            spec As BridgeConeStandardParameters,
            calculation As BridgeConeStandardCalculationResult,
            boundaryStep As Double,
            sideExtension As BridgeConeStandardSideExtensionParameters) _
        As List(Of StandardBoundaryRow)
        Dim arcAngles = StandardBoundaryAngles(
            calculation.Tiers(0).OuterArcLength, boundaryStep)
        Dim frontCountValue = spec.AbutmentWidth / boundaryStep
        If Not StandardIsFinite(frontCountValue) OrElse
           frontCountValue > StandardMaximumBoundaryRows Then
            Throw New InvalidOperationException(
                "Шаг границы создает чрезмерное число строк типового конуса.")
        End If
        ' Uses at least one front segment. Example: width 10 and step 2 give frontCount 5, which
        ' yields four interior front rows at lateral offsets −3, −1, 1 and 3. Fractions 0 and 1
        ' are never emitted as front rows.
        Dim frontCount As Integer = Math.Max(
            1, CInt(Math.Ceiling(frontCountValue)))
        Dim leftExtensionCount = 0
        Dim rightExtensionCount = 0
        If sideExtension IsNot Nothing Then
            leftExtensionCount = StandardExtensionSegmentCount(
                sideExtension.LeftExtent, boundaryStep)
            rightExtensionCount = StandardExtensionSegmentCount(
                sideExtension.RightExtent, boundaryStep)
        End If
        ' Each arc angle appears twice, once on the left and once on the right. The front adds
        ' frontCount − 1 rows. The total is computed as a Long so the 4096 check cannot overflow.
        Dim totalCountValue =
            CLng(arcAngles.Count) * 2L + (frontCount - 1) +
            leftExtensionCount + rightExtensionCount
        If totalCountValue > StandardMaximumBoundaryRows Then
            Throw New InvalidOperationException(
                "Граница типового конуса превышает 4096 строк.")
        End If
        Dim totalCount As Integer = CInt(totalCountValue)
        Dim rows As New List(Of StandardBoundaryRow)(totalCount)
        ' j runs downward so the left extension starts at the full LeftExtent and ends at
        ' LeftExtent / leftExtensionCount, next to the arc.
        For j = leftExtensionCount To 1 Step -1
            rows.Add(New StandardBoundaryRow(
                StandardBoundaryKind.LeftExtension, 0.0R, 0.0R,
                sideExtension.LeftExtent * j / leftExtensionCount))
        Next
        For Each angle In arcAngles
            rows.Add(New StandardBoundaryRow(
                StandardBoundaryKind.LeftArc, angle, 0.0R, 0.0R))
        Next
        For i = 1 To frontCount - 1
            Dim fraction = CDbl(i) / CDbl(frontCount)
            rows.Add(New StandardBoundaryRow(
                StandardBoundaryKind.Front, Math.PI / 2.0R,
                spec.AbutmentWidth * (fraction - 0.5R), 0.0R))
        Next
        For i = arcAngles.Count - 1 To 0 Step -1
            rows.Add(New StandardBoundaryRow(
                StandardBoundaryKind.RightArc, arcAngles(i), 0.0R, 0.0R))
        Next
        For j = 1 To rightExtensionCount
            rows.Add(New StandardBoundaryRow(
                StandardBoundaryKind.RightExtension, 0.0R, 0.0R,
                sideExtension.RightExtent * j / rightExtensionCount))
        Next
        Return rows
    End Function

    ''' <summary>
    ''' Zero extent gives no rows. Any other value gives at least one segment, ceil(extent / step).
    ''' For example, extent 5 and step 2 give 3 segments. A ratio that is not finite or exceeds 4096
    ''' throws.
    ''' </summary>
    Private Shared Function StandardExtensionSegmentCount(
            extent As Double, boundaryStep As Double) As Integer
        If extent = 0.0R Then Return 0
        Dim countValue = extent / boundaryStep
        If Not StandardIsFinite(countValue) OrElse
           countValue > StandardMaximumBoundaryRows Then
            Throw New InvalidOperationException(
                "Шаг границы создает чрезмерное число строк продления типового конуса.")
        End If
        Return Math.Max(1, CInt(Math.Ceiling(countValue)))
    End Function

    ''' <summary>
    ''' Walks the offsets axisX + length·i/n and requires each one to exceed the previous by more
    ''' than StandardTiny. This rejects non-positive lengths, and steps that vanish when added to a
    ''' large axisX in floating point.
    ''' </summary>
    Private Shared Sub StandardValidateExtensionSteps(
            axisX As Double,
            length As Double,
            segmentCount As Integer,
            caption As String)
        If segmentCount = 0 Then Return
        Dim previous = axisX
        For i = 1 To segmentCount
            Dim coordinate = axisX + length * CDbl(i) / CDbl(segmentCount)
            StandardRequireSafeCoordinate(coordinate, caption)
            If coordinate <= previous OrElse
               coordinate - previous <= StandardTiny Then
                Throw New System.IO.InvalidDataException(
                    caption & " не представимо с заданной точностью координат.")
            End If
            previous = coordinate
        Next
    End Sub

    Private Shared Function StandardIsExtensionRow(
            row As StandardBoundaryRow) As Boolean
        Return row.Kind = StandardBoundaryKind.LeftExtension OrElse
               row.Kind = StandardBoundaryKind.RightExtension
    End Function

    ''' <summary>
    ''' Converts the daylight polyline into toe samples. It checks that each daylight point is
    ''' finite and lies apart from its crest point in plan, that the polyline has no repeated
    ''' points, self-intersections or reversals, and that every segment normal and vertex normal
    ''' points from crest toward daylight.
    ''' </summary>
    Private Shared Function StandardBuildToeSamples(
            actualDaylight As List(Of BridgeConeDesignPoint),
            crest As List(Of BridgeConeDesignPoint),
            rows As List(Of StandardBoundaryRow)) As List(Of BoundarySample)
        If actualDaylight Is Nothing OrElse crest Is Nothing OrElse rows Is Nothing OrElse
           actualDaylight.Count <> crest.Count OrElse
           actualDaylight.Count <> rows.Count OrElse
           actualDaylight.Count < 2 Then
            Throw New InvalidOperationException(
                "Линия подошвы типового конуса не согласована с границей.")
        End If
        For i = 0 To actualDaylight.Count - 1
            Dim daylight = actualDaylight(i)
            Dim crestPoint = crest(i)
            If rows(i) Is Nothing OrElse
               Not StandardIsFinite(daylight.X) OrElse
               Not StandardIsFinite(daylight.Y) OrElse
               Not StandardIsFinite(daylight.Z) OrElse
               Not StandardIsFinite(crestPoint.X) OrElse
               Not StandardIsFinite(crestPoint.Y) OrElse
               Not StandardIsFinite(crestPoint.Z) Then
                Throw New InvalidOperationException(
                    "Линия подошвы типового конуса содержит недопустимую точку.")
            End If
            ' A daylight point that coincides with its crest point in plan would leave the outward
            ' direction undefined for that row.
            If StandardStableNorm(
                    daylight.X - crestPoint.X,
                    daylight.Y - crestPoint.Y) <= StandardTiny Then
                Throw New InvalidOperationException(
                    "Линия подошвы типового конуса совпадает с бровкой в плане.")
            End If
        Next
        Dim directions = New List(Of Double())(actualDaylight.Count - 1)
        Dim normals = New List(Of Double())(actualDaylight.Count - 1)
        For i = 0 To actualDaylight.Count - 2
            Dim current = actualDaylight(i)
            Dim following = actualDaylight(i + 1)
            Dim dx = following.X - current.X
            Dim dy = following.Y - current.Y
            Dim length = StandardStableNorm(dx, dy)
            If length <= StandardTiny Then
                Throw New InvalidOperationException(
                    "Линия подошвы типового конуса содержит совпадающие точки.")
            End If
            directions.Add({dx / length, dy / length})
            ' The left-hand normal (−dy, dx) is used. It points outward only if the rows run in
            ' the order StandardBuildBoundaryRows produces. The outward reference is the mean
            ' crest-to-daylight offset at the two ends of the segment.
            normals.Add({-dy / length, dx / length})
            Dim outwardX = ((current.X - crest(i).X) +
                            (following.X - crest(i + 1).X)) * 0.5R
            Dim outwardY = ((current.Y - crest(i).Y) +
                            (following.Y - crest(i + 1).Y)) * 0.5R
            StandardRequireOutwardToeNormal(
                normals(i)(0), normals(i)(1), outwardX, outwardY,
                "Нормаль участка линии подошвы")
        Next
        For i = 0 To actualDaylight.Count - 2
            ' Only segments that do not share an endpoint are tested (j ≥ i + 2). The True
            ' argument makes touching segments count as an intersection too.
            For j = i + 2 To actualDaylight.Count - 2
                If SegmentsIntersect(actualDaylight(i), actualDaylight(i + 1),
                                     actualDaylight(j), actualDaylight(j + 1),
                                     True) Then
                    Throw New InvalidOperationException(
                        "Линия подошвы типового конуса самопересекается или самокасается.")
                End If
            Next
        Next
        ' A dot product of consecutive unit directions at or below −0.999999999999 means the line
        ' turns back on itself by about 180°.
        For i = 1 To directions.Count - 1
            Dim turn = directions(i - 1)(0) * directions(i)(0) +
                       directions(i - 1)(1) * directions(i)(1)
            If Not StandardIsFinite(turn) OrElse
               turn <= -0.999999999999R Then
                Throw New InvalidOperationException(
                    "Линия подошвы типового конуса имеет разворот.")
            End If
        Next
        Dim samples = New List(Of BoundarySample)(actualDaylight.Count)
        For i = 0 To actualDaylight.Count - 1
            Dim normalX = 0.0R
            Dim normalY = 0.0R
            ' End points take the normal of their single segment. Interior points take the
            ' normalised sum of the two adjacent normals, and the outward test is repeated per
            ' point.
            If i = 0 Then
                normalX = normals(0)(0)
                normalY = normals(0)(1)
            ElseIf i = actualDaylight.Count - 1 Then
                normalX = normals(normals.Count - 1)(0)
                normalY = normals(normals.Count - 1)(1)
            Else
                normalX = normals(i - 1)(0) + normals(i)(0)
                normalY = normals(i - 1)(1) + normals(i)(1)
                Dim length = StandardStableNorm(normalX, normalY)
                If length <= StandardTiny Then
                    Throw New InvalidOperationException(
                        "Нормаль линии подошвы типового конуса вырождена.")
                End If
                normalX /= length
                normalY /= length
            End If
            StandardRequireOutwardToeNormal(
                normalX, normalY,
                actualDaylight(i).X - crest(i).X,
                actualDaylight(i).Y - crest(i).Y,
                "Нормаль линии подошвы")
            Dim leftWeight = 0.0R
            Dim frontWeight = 0.0R
            Dim rightWeight = 0.0R
            ' Side weights are one-hot by row kind, and extension rows are weighted with their own
            ' side's arc.
            Select Case rows(i).Kind
                Case StandardBoundaryKind.LeftArc, StandardBoundaryKind.LeftExtension
                    leftWeight = 1.0R
                Case StandardBoundaryKind.Front
                    frontWeight = 1.0R
                Case StandardBoundaryKind.RightArc, StandardBoundaryKind.RightExtension
                    rightWeight = 1.0R
            End Select
            Dim daylight = actualDaylight(i)
            samples.Add(New BoundarySample(
                daylight.X, daylight.Y, daylight.Z, normalX, normalY,
                leftWeight, frontWeight, rightWeight))
        Next
        Return samples
    End Function

    ''' <summary>
    ''' The normal must point more than StandardTiny × max(1, |outward|) along the outward
    ''' direction, so a normal perpendicular to it or facing the crest is rejected.
    ''' </summary>
    Private Shared Sub StandardRequireOutwardToeNormal(
            normalX As Double,
            normalY As Double,
            outwardX As Double,
            outwardY As Double,
            caption As String)
        Dim length = StandardStableNorm(outwardX, outwardY)
        If length <= StandardTiny Then
            Throw New InvalidOperationException(
                caption & " не имеет наружного планового направления.")
        End If
        Dim dot = normalX * outwardX + normalY * outwardY
        Dim tolerance = StandardTiny * Math.Max(1.0R, length)
        If Not StandardIsFinite(dot) OrElse dot <= tolerance Then
            Throw New InvalidOperationException(caption & " направлена к бровке.")
        End If
    End Sub

    ''' <summary>
    ''' Divides the quarter arc into ceil(arcLength / step) equal angles, with at least one. It then
    ''' adds the angles whose cosines are 1, 0.9, 0.8, 2/3, 0.5 and 0. Example: arc 6, step 2 gives
    ''' 0, π/6, π/3, π/2. acos(1), acos(0.5) and acos(0) fall within StandardTiny of existing
    ''' entries and are skipped, and three new angles make seven in total.
    ''' </summary>
    Private Shared Function StandardBoundaryAngles(
            arcLength As Double, boundaryStep As Double) As List(Of Double)
        Dim arcCountValue = arcLength / boundaryStep
        If Not StandardIsFinite(arcCountValue) OrElse
           arcCountValue > StandardMaximumBoundaryRows Then
            Throw New InvalidOperationException(
                "Шаг границы создает чрезмерное число дуг типового конуса.")
        End If
        Dim arcCount As Integer = Math.Max(
            1, CInt(Math.Ceiling(arcCountValue)))
        ' The capacity allows for arcCount + 1 uniform angles plus six candidates.
        Dim values As New List(Of Double)(arcCount + 7)
        For i = 0 To arcCount
            StandardAddAngle(values, (Math.PI / 2.0R) * CDbl(i) / CDbl(arcCount))
        Next
        For Each candidate In {1.0R, 0.9R, 0.8R, 2.0R / 3.0R, 0.5R, 0.0R}
            StandardAddAngle(values, Math.Acos(candidate))
        Next
        ' Sorting restores ascending order after the candidate angles are appended, and the left
        ' and right arcs depend on that order.
        values.Sort()
        Return values
    End Function

    ''' <summary>
    ''' A linear scan drops any value within StandardTiny of one already present, so close
    ''' duplicates never produce repeated boundary rows.
    ''' </summary>
    Private Shared Sub StandardAddAngle(values As List(Of Double), value As Double)
        If values.Any(Function(item) Math.Abs(item - value) <= StandardTiny) Then
            Return
        End If
        values.Add(value)
    End Sub

End Class
