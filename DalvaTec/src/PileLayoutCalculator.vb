' Computes where each pile of a pile field sits in space and writes that geometry back into the
' given pile objects. Calculate chooses the plan outline for interval layouts and passes to
' CalculateResolved, which validates the options and builds one placement per cell, either as a
' grid on a coded quadrilateral base or one per rack axis. It then pairs each placement with
' exactly one seed pile by row and column, computes top and bottom points, and only then updates
' the piles. CalculateExplicitLegacy runs the same build, pair, compute and apply sequence for
' legacy diagrams measured from a given base elevation. All checks run before any pile is
' modified.
Imports System.Globalization
Imports Topomatic.Cad.Foundation

Public NotInheritable Class PileLayoutCalculator

    ''' <summary>
    ''' Slack in metres by which a pattern's required span may exceed the available side or row
    ''' length: 1 mm, so a 5.5005 m pattern still fits a 5.5 m side.
    ''' </summary>
    Private Const SpanToleranceM As Double = 0.001
    ''' <summary>
    ''' Slack used when comparing a single offset against a side length and when deciding which half
    ''' of a row a pile lies in.
    ''' </summary>
    Private Const BoundToleranceM As Double = 0.000000001
    ''' <summary>
    ''' Lengths, axis Z components and cross products at or below this value are treated as
    ''' degenerate.
    ''' </summary>
    Private Const GeometryEpsilon As Double = 0.000000001
    ''' <summary>
    ''' Cap on placements: the product of both axis position counts in plan modes, the rack count
    ''' under racks, and each legacy axis's position count while parsing.
    ''' </summary>
    Private Const MaximumCellCount As Long = 10000

    ''' <summary>
    ''' All members are shared; the private constructor prevents instances.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Entry point that supplies the plan outline for interval layouts: the support head points or
    ''' the grillage points, depending on the effective plan reference. Other modes pass no outline.
    ''' Returns piles keyed by row and then by column, after updating the seed piles in place.
    ''' </summary>
    Public Shared Function Calculate(
        layout As PileLayoutDefinition,
        supportHeadPoints As PointsCollections,
        grillage As GrillagePillar,
        hasGrillage As Boolean,
        racks As IDictionary(Of Integer, RackPillar),
        pileInRack As Boolean,
        seedPiles As PilePillar()) As Dictionary(Of Integer, Dictionary(Of Integer, PilePillar))

        Dim planPoints As PointsCollections = Nothing
        ' A null layout skips this block and is then rejected by ValidateLayout inside
        ' CalculateResolved.
        If layout IsNot Nothing AndAlso layout.Mode = PileLayoutMode.ByIntervals Then
            If PilePlanReferenceResolver.ResolveEffective(layout, hasGrillage) = PilePlanReference.SupportHead Then
                planPoints = supportHeadPoints
            Else
                ' A grillage reference needs both the flag and the object, because the outline is
                ' read from the grillage's point container.
                If Not hasGrillage OrElse grillage Is Nothing Then
                    Throw New InvalidOperationException("Плановая привязка к ростверку требует рассчитанной геометрии ростверка.")
                End If
                planPoints = grillage._elementBridgePoint
            End If
        End If

        Return CalculateResolved(layout, planPoints, grillage, hasGrillage, racks, pileInRack, seedPiles)
    End Function

    ''' <summary>
    ''' Core calculation once the plan outline is known. The steps run in a fixed order: validate
    ''' options, build placements, require an exact one-to-one match of seed piles to cells, compute
    ''' every pile, build the result map, and only then write geometry into the piles. A failure in
    ''' any earlier step therefore leaves the seed piles unchanged.
    ''' </summary>
    Friend Shared Function CalculateResolved(
        layout As PileLayoutDefinition,
        planPoints As PointsCollections,
        grillage As GrillagePillar,
        hasGrillage As Boolean,
        racks As IDictionary(Of Integer, RackPillar),
        pileInRack As Boolean,
        seedPiles As PilePillar()) As Dictionary(Of Integer, Dictionary(Of Integer, PilePillar))

        ValidateLayout(layout, grillage, hasGrillage, pileInRack)

        Dim placements As List(Of PilePlacement)
        If layout.Mode = PileLayoutMode.ByIntervals Then
            placements = CreateIntervalPlacements(layout, planPoints)
        Else
            placements = CreateRackPlacements(racks)
        End If

        ' After this call every placement has a seed under its CellKey, so the lookup in the loop
        ' cannot miss.
        Dim seedsByCell = ValidateSeeds(seedPiles, placements, layout.Mode)
        Dim calculatedPiles = New List(Of CalculatedPile)(placements.Count)

        For Each placement In placements
            Dim pile = seedsByCell(New CellKey(placement.Row, placement.Column))
            Dim calculated As CalculatedPile

            If layout.Mode = PileLayoutMode.ByIntervals Then
                calculated = CalculateIntervalPile(layout, placement, pile, grillage, hasGrillage)
            Else
                calculated = CalculateRackPile(placement, pile, grillage, hasGrillage, pileInRack)
            End If

            calculatedPiles.Add(calculated)
        Next

        ' Groups piles by Row and then by Column. Cells are unique after ValidateSeeds, so the
        ' inner Add cannot collide. Under racks every pile sits in row 1.
        Dim result As New Dictionary(Of Integer, Dictionary(Of Integer, PilePillar))()
        For Each calculated In calculatedPiles
            Dim currentRow As Dictionary(Of Integer, PilePillar) = Nothing
            If Not result.TryGetValue(calculated.Placement.Row, currentRow) Then
                currentRow = New Dictionary(Of Integer, PilePillar)()
                result.Add(calculated.Placement.Row, currentRow)
            End If
            currentRow.Add(calculated.Placement.Column, calculated.Pile)
        Next

        ' Mutation is deferred until every pile has been computed without error.
        For Each calculated In calculatedPiles
            ApplyPlacement(calculated)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Legacy path for diagrams laid out by axes. It requires version 1, Legacy mode and an
    ''' explicit plan reference, and it measures elevations from the given base bottom rather than
    ''' from a grillage or a fixed top. Placement building, seed matching and applying are shared
    ''' with CalculateResolved.
    ''' </summary>
    Friend Shared Function CalculateExplicitLegacy(
        layout As PileLayoutDefinition,
        planPoints As PointsCollections,
        physicalBaseBottomElevation As Double,
        seedPiles As PilePillar()) As Dictionary(Of Integer, Dictionary(Of Integer, PilePillar))

        If layout Is Nothing Then Throw New ArgumentNullException(NameOf(layout))
        If layout.Version <> 1 OrElse layout.Mode <> PileLayoutMode.Legacy OrElse layout.ExplicitPlanReference Is Nothing Then
            Throw New InvalidOperationException("Явная плановая основа не задана для режима «По осям».")
        End If
        If Not IsFinite(physicalBaseBottomElevation) Then Throw New InvalidOperationException("Отметка низа физического основания свай должна быть конечным числом.")

        ' Legacy diagrams are parsed by ParseLegacyAxis and then placed on the same coded
        ' quadrilateral as interval layouts.
        Dim placements = CreateLegacyPlacements(layout, planPoints)
        Dim seedsByCell = ValidateSeeds(seedPiles, placements, PileLayoutMode.Legacy)
        Dim calculatedPiles = New List(Of CalculatedPile)(placements.Count)
        For Each placement In placements
            calculatedPiles.Add(CalculateLegacyPile(placement, seedsByCell(New CellKey(placement.Row, placement.Column)), physicalBaseBottomElevation))
        Next

        Dim result As New Dictionary(Of Integer, Dictionary(Of Integer, PilePillar))()
        For Each calculated In calculatedPiles
            Dim currentRow As Dictionary(Of Integer, PilePillar) = Nothing
            If Not result.TryGetValue(calculated.Placement.Row, currentRow) Then
                currentRow = New Dictionary(Of Integer, PilePillar)()
                result.Add(calculated.Placement.Row, currentRow)
            End If
            currentRow.Add(calculated.Placement.Column, calculated.Pile)
        Next

        For Each calculated In calculatedPiles
            ApplyPlacement(calculated)
        Next

        Return result
    End Function

    ''' <summary>
    ''' Rejects layouts that CalculateResolved cannot handle: only version 1 in ByIntervals or
    ''' UnderRacks mode is accepted. Embedding the pile in the rack cannot be combined with a
    ''' grillage and is allowed only under racks.
    ''' </summary>
    Private Shared Sub ValidateLayout(
        layout As PileLayoutDefinition,
        grillage As GrillagePillar,
        hasGrillage As Boolean,
        pileInRack As Boolean)

        If layout Is Nothing Then Throw New ArgumentNullException(NameOf(layout))
        If layout.Version <> 1 Then Throw New InvalidOperationException("Поддерживается только версия 1 схемы раскладки свай.")
        If layout.Mode = PileLayoutMode.Legacy Then Throw New InvalidOperationException("Режим Legacy не поддерживается калькулятором раскладки V1.")
        If layout.Mode <> PileLayoutMode.ByIntervals AndAlso layout.Mode <> PileLayoutMode.UnderRacks Then
            Throw New InvalidOperationException("Неизвестный режим раскладки свай.")
        End If
        If hasGrillage AndAlso grillage Is Nothing Then Throw New InvalidOperationException("Для раскладки с ростверком не задан ростверк.")
        If hasGrillage AndAlso pileInRack Then Throw New InvalidOperationException("Совместная заделка сваи в стойку и ростверк не поддерживается.")
        If layout.Mode = PileLayoutMode.ByIntervals AndAlso pileInRack Then
            Throw New InvalidOperationException("Заделка сваи в стойку требует режима раскладки под стойками.")
        End If
    End Sub

    Private Shared Function CreateIntervalPlacements(layout As PileLayoutDefinition, planPoints As PointsCollections) As List(Of PilePlacement)
        ' PileLayoutDiagramParser turns each interval diagram into a list of positions in metres.
        Dim along = PileLayoutDiagramParser.Parse(layout.AlongAxis)
        Dim across = PileLayoutDiagramParser.Parse(layout.AcrossAxis)
        Return CreatePlanPlacements(along, across, planPoints)
    End Function

    Private Shared Function CreateLegacyPlacements(layout As PileLayoutDefinition, planPoints As PointsCollections) As List(Of PilePlacement)
        Dim along = ParseLegacyAxis(layout.AlongAxis, "продольной")
        Dim across = ParseLegacyAxis(layout.AcrossAxis, "поперечной")
        Return CreatePlanPlacements(along, across, planPoints)
    End Function

    ''' <summary>
    ''' Places a grid on the quadrilateral A-B-C-D. Each across position marks one point on side A→D
    ''' and one on side B→C; the segment between them is a row, and along positions are measured
    ''' from its left end. Example: with A(0,0), B(10,0), C(10,4), D(0,4), across 1.5 and along 2.5
    ''' give row ends (0,1.5) and (10,1.5), a row length of 10 and a pile at (2.5,1.5).
    ''' </summary>
    Private Shared Function CreatePlanPlacements(
        along As PileLayoutAxisPattern,
        across As PileLayoutAxisPattern,
        planPoints As PointsCollections) As List(Of PilePlacement)

        ' The counts are multiplied as Long, so two large counts cannot overflow Integer before
        ' the cap is checked.
        Dim cellCount = CLng(along.PositionsM.Length) * CLng(across.PositionsM.Length)
        If cellCount > MaximumCellCount Then
            Throw New InvalidOperationException("Схема свай не может содержать более 10 000 ячеек.")
        End If

        Dim frame = ReadPhysicalFrame(planPoints)
        ' The across span is checked once against both across sides. The along span is checked per
        ' row below, because rows of a non-rectangular base differ in length.
        ValidateAcrossPattern(across, frame)

        Dim result As New List(Of PilePlacement)(CInt(cellCount))
        For acrossIndex = 0 To across.PositionsM.Length - 1
            Dim acrossPosition = across.PositionsM(acrossIndex)
            ' Each across offset must fit both sides, since the row is anchored on both of them.
            ValidateOffset(acrossPosition, frame.LeftAcrossLength, "поперечной")
            ValidateOffset(acrossPosition, frame.RightAcrossLength, "поперечной")

            Dim leftPoint = PointAtDistance2D(frame.A, frame.LeftAcrossUnitX, frame.LeftAcrossUnitY, acrossPosition)
            Dim rightPoint = PointAtDistance2D(frame.B, frame.RightAcrossUnitX, frame.RightAcrossUnitY, acrossPosition)
            Dim rowLength = Distance2D(leftPoint, rightPoint)

            If Not IsFinite(rowLength) OrElse rowLength <= GeometryEpsilon Then
                Throw New InvalidOperationException("Рабочая строка основания имеет нулевую или некорректную длину.")
            End If

            ValidateAlongPattern(along, rowLength)

            ' Unit direction of this row. Rows are not parallel when the across sides are not, so
            ' the direction is recomputed for each row.
            Dim alongUnitX = (rightPoint.X - leftPoint.X) / rowLength
            Dim alongUnitY = (rightPoint.Y - leftPoint.Y) / rowLength

            For alongIndex = 0 To along.PositionsM.Length - 1
                Dim alongPosition = along.PositionsM(alongIndex)
                ValidateOffset(alongPosition, rowLength, "продольной")

                Dim pointX = leftPoint.X + alongUnitX * alongPosition
                Dim pointY = leftPoint.Y + alongUnitY * alongPosition
                If Not IsFinite(pointX) OrElse Not IsFinite(pointY) Then
                    Throw New InvalidOperationException("Расчётные координаты сваи должны быть конечными числами.")
                End If

                ' Rows and columns are 1-based. AcrossLength and the across unit come from side
                ' A→D only; they later set the across lean sign and the direction of the bottom
                ' offset.
                result.Add(New PilePlacement With {
                    .Row = acrossIndex + 1,
                    .Column = alongIndex + 1,
                    .X = pointX,
                    .Y = pointY,
                    .AlongPosition = alongPosition,
                    .AcrossPosition = acrossPosition,
                    .AlongLength = rowLength,
                    .AcrossLength = frame.LeftAcrossLength,
                    .AlongUnitX = alongUnitX,
                    .AlongUnitY = alongUnitY,
                    .AcrossUnitX = frame.LeftAcrossUnitX,
                    .AcrossUnitY = frame.LeftAcrossUnitY
                })
            Next
        Next

        Return result
    End Function

    ''' <summary>
    ''' Parses a legacy by-axes diagram in millimetres: a start offset, one or more N*step groups
    ''' and an end offset, joined by '+'. Single mode is handed to the shared parser. Example:
    ''' '500+3*1000+2*1500+500' gives positions 0.5, 1.5, 2.5, 3.5 and 5.0 m and a required span of
    ''' 5.5 m.
    ''' </summary>
    Private Shared Function ParseLegacyAxis(axis As PileLayoutAxisDefinition, axisName As String) As PileLayoutAxisPattern
        If axis Is Nothing Then Throw New InvalidOperationException("Не задана схема по " & axisName & " оси.")
        If axis.Mode = PileLayoutAxisMode.Single Then Return PileLayoutDiagramParser.Parse(axis)
        If axis.Mode <> PileLayoutAxisMode.Intervals Then Throw New InvalidOperationException("Неизвестный режим схемы по " & axisName & " оси.")

        ' Whitespace is removed everywhere, so '500 + 3 * 1000 + 500' parses the same as the
        ' version without spaces. A null diagram becomes empty and fails the part count.
        Dim diagram = String.Concat((If(axis.DiagramMm, String.Empty)).Where(Function(character) Not Char.IsWhiteSpace(character)))
        Dim parts = diagram.Split("+"c)
        If parts.Length < 3 Then Throw New InvalidOperationException("Схема «По осям» должна содержать два краевых отступа и группы свай.")

        Dim startOffset = ParseLegacyNumber(parts(0), allowZero:=True)
        Dim endOffset = ParseLegacyNumber(parts(parts.Length - 1), allowZero:=True)
        Dim positions As New List(Of Double)()
        ' The running position is not reset between groups, so each group starts one step of the
        ' previous group after that group's last pile.
        Dim position = startOffset

        For index = 1 To parts.Length - 2
            Dim group = parts(index).Split("*"c)
            If group.Length <> 2 Then Throw New InvalidOperationException("Группа свай по " & axisName & " оси должна иметь вид N*шаг.")
            Dim count = ParseLegacyNumber(group(0), allowZero:=False)
            Dim groupStep = ParseLegacyNumber(group(1), allowZero:=False)
            ' The count must be a whole number: 2.5 fails because Fix gives 2 and the comparison
            ' then differs.
            Dim integerCount = CInt(Fix(count))
            If count <> integerCount OrElse integerCount <= 0 Then
                Throw New InvalidOperationException("Количество свай в группе должно быть положительным целым числом.")
            End If

            ' Checked before adding, so a huge count cannot grow the list past the cap.
            If CLng(positions.Count) + CLng(integerCount) > MaximumCellCount Then Throw New InvalidOperationException("Схема свай не может содержать более 10 000 ячеек.")
            For pileIndex = 0 To integerCount - 1
                positions.Add(position / 1000R)
                position += groupStep
            Next
        Next

        If positions.Count = 0 Then Throw New InvalidOperationException("Схема «По осям» не содержит свай.")
        ' The span runs from the axis origin to the last pile plus the end offset; the start
        ' offset is already inside the first position.
        Dim requiredSpan = positions(positions.Count - 1) + endOffset / 1000R
        If Not IsFinite(requiredSpan) Then Throw New InvalidOperationException("Размер схемы свай должен быть конечным числом.")
        Return New PileLayoutAxisPattern With {.PositionsM = positions.ToArray(), .RequiredSpanM = requiredSpan}
    End Function

    ''' <summary>
    ''' Accepts a comma or a period as the decimal mark and parses with the invariant culture, so
    ''' '1,5' and '1.5' both give 1.5. Negative, NaN and infinite values fail, and zero fails unless
    ''' allowZero is set.
    ''' </summary>
    Private Shared Function ParseLegacyNumber(value As String, allowZero As Boolean) As Double
        Dim number As Double
        If Not Double.TryParse((If(value, String.Empty)).Replace(","c, "."c), NumberStyles.Float, CultureInfo.InvariantCulture, number) OrElse
           Not IsFinite(number) OrElse number < 0 OrElse (Not allowZero AndAlso number <= 0) Then
            Throw New InvalidOperationException("Расстояния и количества в схеме свай должны быть допустимыми числами.")
        End If
        Return number
    End Function

    ''' <summary>
    ''' Builds one placement per rack, anchored at the rack's bottom centre and carrying the unit
    ''' vector of its axis from the bottom centre to the top centre. Each dictionary key must equal
    ''' its rack number, numbers must be positive, and racks are processed in ascending key order.
    ''' </summary>
    Private Shared Function CreateRackPlacements(racks As IDictionary(Of Integer, RackPillar)) As List(Of PilePlacement)
        If racks Is Nothing OrElse racks.Count = 0 Then
            Throw New InvalidOperationException("Для раскладки под стойками не заданы стойки.")
        End If
        If racks.Count > MaximumCellCount Then Throw New InvalidOperationException("Схема свай не может содержать более 10000 ячеек.")

        Dim result As New List(Of PilePlacement)(racks.Count)
        Dim usedNumbers As New HashSet(Of Integer)()

        For Each item In racks.OrderBy(Function(entry) entry.Key)
            Dim rack = item.Value
            If rack Is Nothing OrElse rack.Number <= 0 OrElse item.Key <> rack.Number OrElse Not usedNumbers.Add(rack.Number) Then
                Throw New InvalidOperationException("Номера стоек должны быть уникальными положительными числами.")
            End If
            If rack._elementBridgePoint Is Nothing Then Throw New InvalidOperationException("Для стойки не заданы точки оси.")

            Dim bottom = rack._elementBridgePoint.CenterBottomPoint
            Dim top = rack._elementBridgePoint.CenterTopPoint
            ValidateFinitePoint(bottom, "Координаты низа стойки")
            ValidateFinitePoint(top, "Координаты верха стойки")

            ' Example: a bottom at (0,0,0) and a top at (3,0,4) give length 5 and axis unit (0.6,
            ' 0, 0.8).
            Dim dx = top.X - bottom.X
            Dim dy = top.Y - bottom.Y
            Dim dz = top.Z - bottom.Z
            Dim length = Math.Sqrt(dx * dx + dy * dy + dz * dz)
            If Not IsFinite(length) OrElse length <= GeometryEpsilon Then
                Throw New InvalidOperationException("Ось стойки должна иметь конечную ненулевую длину.")
            End If

            Dim axisUnitX = dx / length
            Dim axisUnitY = dy / length
            Dim axisUnitZ = dz / length
            ' A positive Z component is required because pile distances are later divided by it. A
            ' downward axis would flip that division and a horizontal one would blow it up.
            If Not IsFinite(axisUnitX) OrElse Not IsFinite(axisUnitY) OrElse Not IsFinite(axisUnitZ) OrElse
               axisUnitZ <= GeometryEpsilon Then
                Throw New InvalidOperationException("Ось стойки должна быть направлена вверх и не может быть горизонтальной.")
            End If
            If Not IsFinite(rack.Rotation) Then Throw New InvalidOperationException("Угол поворота стойки должен быть конечным числом.")

            ' Every rack pile is in row 1 and takes its rack number as column, so seed piles must
            ' be numbered the same way.
            result.Add(New PilePlacement With {
                .Row = 1,
                .Column = rack.Number,
                .RackBottom = bottom,
                .RackAxisUnitX = axisUnitX,
                .RackAxisUnitY = axisUnitY,
                .RackAxisUnitZ = axisUnitZ,
                .RackRotation = rack.Rotation
            })
        Next

        Return result
    End Function

    ''' <summary>
    ''' Checks each seed pile's identity and parameters and indexes it by cell. Row and column must
    ''' be positive and unique, Height must be positive, TopSeal must not be negative, and all of
    ''' them must be finite. The final set comparison fails if a cell has no pile or a pile names a
    ''' cell outside the layout.
    ''' </summary>
    Private Shared Function ValidateSeeds(seedPiles As PilePillar(), placements As List(Of PilePlacement), mode As PileLayoutMode) As Dictionary(Of CellKey, PilePillar)
        If seedPiles Is Nothing Then Throw New InvalidOperationException("Не заданы параметры свай.")

        Dim expectedCells = New HashSet(Of CellKey)(placements.Select(Function(item) New CellKey(item.Row, item.Column)))
        Dim result As New Dictionary(Of CellKey, PilePillar)()

        For Each pile In seedPiles
            If pile Is Nothing Then Throw New InvalidOperationException("Параметры сваи не заданы.")
            If pile._elementBridgePoint Is Nothing Then Throw New InvalidOperationException("Для сваи не задан контейнер точек геометрии.")

            Dim key As New CellKey(pile.NumberRow, pile.NumberColumn)
            If pile.NumberRow <= 0 OrElse pile.NumberColumn <= 0 OrElse result.ContainsKey(key) Then
                Throw New InvalidOperationException("Координаты ячеек свай должны быть уникальными положительными числами.")
            End If
            result.Add(key, pile)

            If Not IsFinite(pile.Height) OrElse pile.Height <= 0 OrElse Not IsFinite(pile.TopSeal) OrElse pile.TopSeal < 0 Then
                Throw New InvalidOperationException("Высота сваи и заделка должны быть конечными допустимыми числами.")
            End If

            ' Plan modes accept any lean with 0 < |angle| ≤ 90 degrees, where 90 is vertical.
            ' Under racks both angles must be ±90, because the rack axis alone sets the lean.
            If mode = PileLayoutMode.ByIntervals OrElse mode = PileLayoutMode.Legacy Then
                ValidateInclinationAngle(pile.AngleX)
                ValidateInclinationAngle(pile.AngleY)
            ElseIf Not IsVerticalAngle(pile.AngleX) OrElse Not IsVerticalAngle(pile.AngleY) Then
                Throw New InvalidOperationException("В режиме под стойками наклон сваи определяется осью стойки.")
            End If
        Next

        If result.Count <> expectedCells.Count OrElse Not expectedCells.SetEquals(result.Keys) Then
            Throw New InvalidOperationException("Набор свай должен точно соответствовать ячейкам схемы.")
        End If

        Return result
    End Function

    ''' <summary>
    ''' Places an interval-mode pile. The top sits at the plan point at the resolved top elevation;
    ''' the bottom is shifted horizontally by the lean on each axis and lowered by Height.
    ''' </summary>
    Private Shared Function CalculateIntervalPile(
        layout As PileLayoutDefinition,
        placement As PilePlacement,
        pile As PilePillar,
        grillage As GrillagePillar,
        hasGrillage As Boolean) As CalculatedPile

        Dim topElevation = ResolveIntervalTopElevation(layout, pile, grillage, hasGrillage)
        Dim absoluteAngleX = Math.Abs(pile.AngleX)
        Dim absoluteAngleY = Math.Abs(pile.AngleY)
        ' Piles before the middle of the row lean toward its start and the rest toward its end,
        ' and the same holds across, so a group splays outward. In a 10 m row a pile at 4.9 m gets
        ' -1, and a pile at exactly 5 m gets +1.
        Dim alongBottomSign = If(placement.AlongPosition < placement.AlongLength / 2 - BoundToleranceM, -1.0, 1.0)
        Dim acrossBottomSign = If(placement.AcrossPosition < placement.AcrossLength / 2 - BoundToleranceM, -1.0, 1.0)
        Dim alongBottomOffset = alongBottomSign * HorizontalOffset(pile.Height, absoluteAngleX)
        Dim acrossBottomOffset = acrossBottomSign * HorizontalOffset(pile.Height, absoluteAngleY)
        Dim bottomX = placement.X + placement.AlongUnitX * alongBottomOffset + placement.AcrossUnitX * acrossBottomOffset
        Dim bottomY = placement.Y + placement.AlongUnitY * alongBottomOffset + placement.AcrossUnitY * acrossBottomOffset
        ' Height is the vertical drop from top to bottom, not the length along the leaning pile.
        Dim bottomElevation = topElevation - pile.Height
        ' Plan bearing of the row direction in radians, as returned by Math.Atan2.
        Dim rotation = Math.Atan2(placement.AlongUnitY, placement.AlongUnitX)
        ValidateDerivedValues({topElevation, bottomElevation, alongBottomOffset, acrossBottomOffset, bottomX, bottomY, rotation, placement.AlongPosition, placement.AcrossPosition})

        Return New CalculatedPile With {
            .Placement = placement,
            .Pile = pile,
            .TopPoint = New Vector3D(placement.X, placement.Y, topElevation),
            .BottomPoint = New Vector3D(bottomX, bottomY, bottomElevation),
            .SetDerivedPlacement = True,
            .Rotation = rotation,
            .OffsetX = placement.AlongPosition,
            .OffsetY = placement.AcrossPosition,
            .OffsetBottomX = alongBottomOffset,
            .OffsetBottomY = acrossBottomOffset
        }
    End Function

    ''' <summary>
    ''' Places a pile on the line of its rack axis. The top is moved along the axis from the rack
    ''' bottom until it has risen by topDistance; the bottom is moved back along the axis by Height
    ''' scaled to axis length.
    ''' </summary>
    Private Shared Function CalculateRackPile(
        placement As PilePlacement,
        pile As PilePillar,
        grillage As GrillagePillar,
        hasGrillage As Boolean,
        pileInRack As Boolean) As CalculatedPile

        ' With a grillage, the top is TopSeal above the grillage bottom, measured from the rack
        ' bottom, so topDistance is negative when that level lies below the rack bottom. Without a
        ' grillage, the top is TopSeal above the rack bottom when the pile is embedded in the
        ' rack, and otherwise at the rack bottom itself.
        Dim topDistance As Double = 0
        If hasGrillage Then
            If Not IsFinite(grillage.BottomElevation) Then
                Throw New InvalidOperationException("Отметка низа ростверка должна быть конечным числом.")
            End If
            topDistance = grillage.BottomElevation + pile.TopSeal - placement.RackBottom.Z
        ElseIf pileInRack Then
            topDistance = pile.TopSeal
        End If

        ' Dividing by the axis Z component turns a vertical rise into a distance along the axis.
        ' Example: axis (0.6, 0, 0.8) and Height 8 give pileLength 10, so the bottom lies 6 m back
        ' in X and 8 m below the top.
        Dim bottomDistance = topDistance / placement.RackAxisUnitZ
        Dim pileLength = pile.Height / placement.RackAxisUnitZ
        Dim topPoint As New Vector3D(
            placement.RackBottom.X + placement.RackAxisUnitX * bottomDistance,
            placement.RackBottom.Y + placement.RackAxisUnitY * bottomDistance,
            placement.RackBottom.Z + topDistance)
        Dim bottomPoint As New Vector3D(
            topPoint.X - placement.RackAxisUnitX * pileLength,
            topPoint.Y - placement.RackAxisUnitY * pileLength,
            topPoint.Z - pile.Height)

        ValidateFinitePoint(topPoint, "Расчётная точка верха сваи")
        ValidateFinitePoint(bottomPoint, "Расчётная точка низа сваи")
        ValidateDerivedValues({bottomDistance, pileLength})

        Return New CalculatedPile With {
            .Placement = placement,
            .Pile = pile,
            .TopPoint = topPoint,
            .BottomPoint = bottomPoint,
            .SetRotation = True,
            .Rotation = placement.RackRotation
        }
    End Function

    ''' <summary>
    ''' With a grillage, the top is TopSeal above the grillage bottom. Without one, the layout must
    ''' carry a finite fixed top elevation, which is used for every pile regardless of TopSeal.
    ''' </summary>
    Private Shared Function ResolveIntervalTopElevation(
        layout As PileLayoutDefinition,
        pile As PilePillar,
        grillage As GrillagePillar,
        hasGrillage As Boolean) As Double

        If hasGrillage Then
            If Not IsFinite(grillage.BottomElevation) Then Throw New InvalidOperationException("Отметка низа ростверка должна быть конечным числом.")
            Return grillage.BottomElevation + pile.TopSeal
        End If

        If Not layout.FixedTopElevationM.HasValue OrElse Not IsFinite(layout.FixedTopElevationM.Value) Then
            Throw New InvalidOperationException("Для раскладки без ростверка требуется фиксированная отметка верха свай.")
        End If

        Return layout.FixedTopElevationM.Value
    End Function

    ''' <summary>
    ''' Writes the computed geometry into the pile: both elevations, and the top and bottom as both
    ''' the axis start and end and the centre points. Rack piles receive only the rotation; plan
    ''' piles also receive their along and across offsets and their bottom offsets.
    ''' </summary>
    Private Shared Sub ApplyPlacement(item As CalculatedPile)
        item.Pile.TopElevation = item.TopPoint.Z
        item.Pile.BottomElevation = item.BottomPoint.Z
        item.Pile._elementBridgePoint.StartAxisPoint = item.TopPoint
        item.Pile._elementBridgePoint.EndAxisPoint = item.BottomPoint
        item.Pile._elementBridgePoint.CenterTopPoint = item.TopPoint
        item.Pile._elementBridgePoint.CenterBottomPoint = item.BottomPoint

        If item.SetRotation Then item.Pile.Rotation = item.Rotation
        If item.SetDerivedPlacement Then
            item.Pile.Rotation = item.Rotation
            item.Pile.OffsetX = item.OffsetX
            item.Pile.OffsetY = item.OffsetY
            item.Pile.OffsetBottomX = item.OffsetBottomX
            item.Pile.OffsetBottomY = item.OffsetBottomY
        End If
    End Sub

    ''' <summary>
    ''' Reads corners A, B, C and D from the points coded leftPt1, leftPt2, rightPt2 and rightPt1
    ''' and checks the outline. It then derives the two across sides, A→D and B→C, as lengths and
    ''' unit vectors.
    ''' </summary>
    Private Shared Function ReadPhysicalFrame(points As PointsCollections) As PhysicalFrame
        Dim frame As New PhysicalFrame With {
            .A = CodedPoint(points, "leftPt1"),
            .B = CodedPoint(points, "leftPt2"),
            .C = CodedPoint(points, "rightPt2"),
            .D = CodedPoint(points, "rightPt1")
        }

        ' The outline is checked first, which guarantees that the side lengths divided by below
        ' are non-zero.
        ValidateConvexFrame(frame)
        frame.LeftAcrossLength = Distance2D(frame.A, frame.D)
        frame.RightAcrossLength = Distance2D(frame.B, frame.C)

        If Not IsFinite(frame.LeftAcrossLength) OrElse Not IsFinite(frame.RightAcrossLength) OrElse
           frame.LeftAcrossLength <= GeometryEpsilon OrElse frame.RightAcrossLength <= GeometryEpsilon Then
            Throw New InvalidOperationException("Поперечные стороны основания имеют некорректную длину.")
        End If

        frame.LeftAcrossUnitX = (frame.D.X - frame.A.X) / frame.LeftAcrossLength
        frame.LeftAcrossUnitY = (frame.D.Y - frame.A.Y) / frame.LeftAcrossLength
        frame.RightAcrossUnitX = (frame.C.X - frame.B.X) / frame.RightAcrossLength
        frame.RightAcrossUnitY = (frame.C.Y - frame.B.Y) / frame.RightAcrossLength
        ValidateDerivedValues({frame.LeftAcrossUnitX, frame.LeftAcrossUnitY, frame.RightAcrossUnitX, frame.RightAcrossUnitY})

        Return frame
    End Function

    ''' <summary>
    ''' Legacy pile geometry with the same outward lean as interval mode, but with elevations
    ''' measured from the base bottom. The top is TopSeal above it and the bottom Height below it,
    ''' so the pile spans Height plus TopSeal vertically.
    ''' </summary>
    Private Shared Function CalculateLegacyPile(placement As PilePlacement, pile As PilePillar, physicalBaseBottomElevation As Double) As CalculatedPile
        Dim topElevation = physicalBaseBottomElevation + pile.TopSeal
        Dim bottomElevation = physicalBaseBottomElevation - pile.Height
        Dim absoluteAngleX = Math.Abs(pile.AngleX)
        Dim absoluteAngleY = Math.Abs(pile.AngleY)
        Dim alongBottomSign = If(placement.AlongPosition < placement.AlongLength / 2 - BoundToleranceM, -1.0, 1.0)
        Dim acrossBottomSign = If(placement.AcrossPosition < placement.AcrossLength / 2 - BoundToleranceM, -1.0, 1.0)
        Dim alongBottomOffset = alongBottomSign * HorizontalOffset(pile.Height, absoluteAngleX)
        Dim acrossBottomOffset = acrossBottomSign * HorizontalOffset(pile.Height, absoluteAngleY)
        Dim bottomX = placement.X + placement.AlongUnitX * alongBottomOffset + placement.AcrossUnitX * acrossBottomOffset
        Dim bottomY = placement.Y + placement.AlongUnitY * alongBottomOffset + placement.AcrossUnitY * acrossBottomOffset

        ValidateDerivedValues({topElevation, bottomElevation, bottomX, bottomY, alongBottomOffset, acrossBottomOffset})

        Return New CalculatedPile() With {
            .Placement = placement,
            .Pile = pile,
            .TopPoint = New Vector3D(placement.X, placement.Y, topElevation),
            .BottomPoint = New Vector3D(bottomX, bottomY, bottomElevation),
            .SetDerivedPlacement = True,
            .Rotation = Math.Atan2(placement.AlongUnitY, placement.AlongUnitX),
            .OffsetX = placement.AlongPosition,
            .OffsetY = placement.AcrossPosition,
            .OffsetBottomX = alongBottomOffset,
            .OffsetBottomY = acrossBottomOffset
        }
    End Function

    ''' <summary>
    ''' Requires four distinct corners and a strictly convex outline that turns the same way at
    ''' every corner. Both clockwise and counter-clockwise corner orders are accepted.
    ''' </summary>
    Private Shared Sub ValidateConvexFrame(frame As PhysicalFrame)
        Dim lengths = {
            Distance2D(frame.A, frame.B),
            Distance2D(frame.B, frame.C),
            Distance2D(frame.C, frame.D),
            Distance2D(frame.D, frame.A)
        }
        If lengths.Any(Function(value) Not IsFinite(value) OrElse value <= GeometryEpsilon) Then
            Throw New InvalidOperationException("Контур основания должен содержать четыре различные угловые точки.")
        End If

        ' Turn direction at B, C, D and A, in that order. A value of zero means three corners are
        ' collinear.
        Dim crossProducts = {
            Cross(frame.A, frame.B, frame.C),
            Cross(frame.B, frame.C, frame.D),
            Cross(frame.C, frame.D, frame.A),
            Cross(frame.D, frame.A, frame.B)
        }
        If crossProducts.Any(Function(value) Not IsFinite(value) OrElse Math.Abs(value) <= GeometryEpsilon) Then
            Throw New InvalidOperationException("Контур основания должен быть невырожденным выпуклым четырёхугольником.")
        End If

        ' A crossed, bow-tie outline or a concave outline has turns of mixed sign.
        Dim expectedSign = crossProducts(0) > 0
        If crossProducts.Any(Function(value) (value > 0) <> expectedSign) Then
            Throw New InvalidOperationException("Контур основания не должен быть пересечённым или вогнутым.")
        End If
    End Sub

    ''' <summary>
    ''' Only patterns that declare a required span are checked, and such a pattern must fit both
    ''' across sides.
    ''' </summary>
    Private Shared Sub ValidateAcrossPattern(pattern As PileLayoutAxisPattern, frame As PhysicalFrame)
        If pattern.RequiredSpanM.HasValue Then
            ValidateSpan(pattern.RequiredSpanM.Value, frame.LeftAcrossLength, "поперечной")
            ValidateSpan(pattern.RequiredSpanM.Value, frame.RightAcrossLength, "поперечной")
        End If
    End Sub

    Private Shared Sub ValidateAlongPattern(pattern As PileLayoutAxisPattern, rowLength As Double)
        If pattern.RequiredSpanM.HasValue Then ValidateSpan(pattern.RequiredSpanM.Value, rowLength, "продольной")
    End Sub

    ''' <summary>
    ''' Fails when the pattern span exceeds the available length by more than 1 mm. Example: a
    ''' required 5.5 m on a 5.498 m side gives an excess of 0.002 m and throws, while on a 5.4995 m
    ''' side the excess of 0.0005 m passes.
    ''' </summary>
    Private Shared Sub ValidateSpan(requiredSpan As Double, actualSpan As Double, axisName As String)
        Dim excess = requiredSpan - actualSpan
        If Not IsFinite(excess) OrElse excess > SpanToleranceM Then
            Throw New InvalidOperationException(
                String.Format(CultureInfo.InvariantCulture,
                              "Размер схемы по {0} оси превышает выбранное основание: требуется {1:0.####} м, доступно {2:0.####} м, превышение {3:0.####} м.",
                              axisName, requiredSpan, actualSpan, excess))
        End If
    End Sub

    ''' <summary>
    ''' An offset may be zero and may exceed the available length only by BoundToleranceM.
    ''' </summary>
    Private Shared Sub ValidateOffset(offset As Double, availableLength As Double, axisName As String)
        If Not IsFinite(offset) OrElse offset < 0 OrElse offset - availableLength > BoundToleranceM Then
            Throw New InvalidOperationException("Смещение по " & axisName & " оси выходит за границы выбранного основания.")
        End If
    End Sub

    ''' <summary>
    ''' Angles are in degrees from horizontal. 0 is rejected because the horizontal offset would be
    ''' infinite.
    ''' </summary>
    Private Shared Sub ValidateInclinationAngle(value As Double)
        Dim absoluteAngle = Math.Abs(value)
        If Not IsFinite(absoluteAngle) OrElse absoluteAngle <= 0 OrElse absoluteAngle > 90 Then
            Throw New InvalidOperationException("Модуль угла наклона сваи должен быть больше 0 и не больше 90 градусов.")
        End If
    End Sub

    ''' <summary>
    ''' The comparison is exact, so 89.9999 does not count as vertical.
    ''' </summary>
    Private Shared Function IsVerticalAngle(value As Double) As Boolean
        Return IsFinite(value) AndAlso Math.Abs(value) = 90
    End Function

    ''' <summary>
    ''' Horizontal run from top to bottom for a pile that drops height at the given angle: height /
    ''' tan(angle). For example, height 10 at 45 degrees gives about 10. At 90 degrees the function
    ''' returns exactly 0, rather than the tiny residue Math.Tan would leave.
    ''' </summary>
    Private Shared Function HorizontalOffset(height As Double, absoluteAngleDegrees As Double) As Double
        If absoluteAngleDegrees = 90 Then Return 0

        Dim tangent = Math.Tan(absoluteAngleDegrees * Math.PI / 180)
        Dim offset = height / tangent
        If Not IsFinite(tangent) OrElse tangent <= 0 OrElse Not IsFinite(offset) Then
            Throw New InvalidOperationException("Угол наклона сваи приводит к некорректному смещению низа.")
        End If

        Return offset
    End Function

    ''' <summary>
    ''' Finds the single point with this exact, case-sensitive code; a missing or duplicated code
    ''' fails. The returned position is the stored point corrected by its dx, dy and dz fields.
    ''' </summary>
    Private Shared Function CodedPoint(points As PointsCollections, code As String) As Vector3D
        If points Is Nothing OrElse points.ListPointModel Is Nothing Then
            Throw New InvalidOperationException("Не задан контур основания схемы свай.")
        End If
        Dim candidates = points.ListPointModel.Values.Where(Function(candidate) candidate IsNot Nothing AndAlso
                                                                                String.Equals(candidate.Code, code, StringComparison.Ordinal)).ToArray()
        If candidates.Length <> 1 Then
            Throw New InvalidOperationException("Контур основания схемы свай не содержит требуемую точку " & code & ".")
        End If

        Dim point = candidates(0)
        Dim result = New Vector3D(point.X - point.dx, point.Y - point.dy, point.Z + point.dz)
        ValidateFinitePoint(result, "Координаты контура основания")
        Return result
    End Function

    ''' <summary>
    ''' Z is set to 0; only the plan coordinates of the result are used.
    ''' </summary>
    Private Shared Function PointAtDistance2D(origin As Vector3D, unitX As Double, unitY As Double, distance As Double) As Vector3D
        Dim result = New Vector3D(origin.X + unitX * distance, origin.Y + unitY * distance, 0)
        ValidateFinitePoint(result, "Расчётная точка основания")
        Return result
    End Function

    Private Shared Function Distance2D(first As Vector3D, second As Vector3D) As Double
        Dim dx = second.X - first.X
        Dim dy = second.Y - first.Y
        Return Math.Sqrt(dx * dx + dy * dy)
    End Function

    ''' <summary>
    ''' Z component of the cross product of the edges first→second and second→third. A positive
    ''' value means a left turn at second.
    ''' </summary>
    Private Shared Function Cross(first As Vector3D, second As Vector3D, third As Vector3D) As Double
        Return (second.X - first.X) * (third.Y - second.Y) - (second.Y - first.Y) * (third.X - second.X)
    End Function

    Private Shared Sub ValidateFinitePoint(point As Vector3D, description As String)
        If Not IsFinite(point.X) OrElse Not IsFinite(point.Y) OrElse Not IsFinite(point.Z) Then
            Throw New InvalidOperationException(description & " должны быть конечными числами.")
        End If
    End Sub

    ''' <summary>
    ''' Shared final guard for derived numbers: any NaN or infinity stops the calculation.
    ''' </summary>
    Private Shared Sub ValidateDerivedValues(values As IEnumerable(Of Double))
        If values.Any(Function(value) Not IsFinite(value)) Then
            Throw New InvalidOperationException("Расчётные параметры сваи должны быть конечными числами.")
        End If
    End Sub

    ''' <summary>
    ''' Treats NaN and both infinities as non-finite.
    ''' </summary>
    Private Shared Function IsFinite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

    ''' <summary>
    ''' Cell identity for the dictionaries and sets. Equality and hashing come from the default
    ''' value-type comparison of Row and Column.
    ''' </summary>
    Private Structure CellKey
        Public ReadOnly Row As Integer
        Public ReadOnly Column As Integer

        Public Sub New(cellRow As Integer, cellColumn As Integer)
            Me.Row = cellRow
            Me.Column = cellColumn
        End Sub
    End Structure

    ''' <summary>
    ''' Base quadrilateral with its corners in outline order. The left across side runs A→D and the
    ''' right across side runs B→C.
    ''' </summary>
    Private Class PhysicalFrame
        Public A As Vector3D
        Public B As Vector3D
        Public C As Vector3D
        Public D As Vector3D
        Public LeftAcrossLength As Double
        Public RightAcrossLength As Double
        Public LeftAcrossUnitX As Double
        Public LeftAcrossUnitY As Double
        Public RightAcrossUnitX As Double
        Public RightAcrossUnitY As Double
    End Class

    ''' <summary>
    ''' Anchor of one grid cell. Plan modes fill the position, length and direction fields; rack
    ''' mode fills only the Rack fields and leaves the rest at zero.
    ''' </summary>
    Private Class PilePlacement
        Public Row As Integer
        Public Column As Integer
        Public X As Double
        Public Y As Double
        Public AlongPosition As Double
        Public AcrossPosition As Double
        Public AlongLength As Double
        Public AcrossLength As Double
        Public AlongUnitX As Double
        Public AlongUnitY As Double
        Public AcrossUnitX As Double
        Public AcrossUnitY As Double
        Public RackBottom As Vector3D
        Public RackAxisUnitX As Double
        Public RackAxisUnitY As Double
        Public RackAxisUnitZ As Double
        Public RackRotation As Double
    End Class

    ''' <summary>
    ''' Computed result held until ApplyPlacement. SetRotation marks rack piles, which take only a
    ''' rotation; SetDerivedPlacement marks plan piles, which also take offsets.
    ''' </summary>
    Private Class CalculatedPile
        Public Placement As PilePlacement
        Public Pile As PilePillar
        Public TopPoint As Vector3D
        Public BottomPoint As Vector3D
        Public SetRotation As Boolean
        Public SetDerivedPlacement As Boolean
        Public Rotation As Double
        Public OffsetX As Double
        Public OffsetY As Double
        Public OffsetBottomX As Double
        Public OffsetBottomY As Double
    End Class

End Class
