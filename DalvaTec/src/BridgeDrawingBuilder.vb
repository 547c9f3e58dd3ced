' Builds a new Drawing holding a bridge drawing set on one sheet: a plan, a longitudinal view and
' a cross-section, or just one of them, each laid out and scaled. Build resolves the bridge axis
' first. Each view builder then clones or projects the selected bridge's entities into the new
' drawing in model units. It also records model-space markers on a BridgeDrawingViewData: support
' positions, elevation anchors, width points and beam centres. CreateSheetSpec chooses areas and
' scale denominators, PlaceViews moves every view entity and marker onto paper millimetres, and
' BridgeDrawingAnnotations adds the frame and labels before a final bounds check. The optional
' operation context carries the current stage name, and any failure is reported under that stage.
Imports System.Globalization
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities
Imports Topomatic.Visualization.Runtime

''' <summary>
''' Строит типовые комплекты чертежей плановой и объемной модели моста на одном или нескольких видах.
''' </summary>
Friend NotInheritable Class BridgeDrawingBuilder
    ''' <summary>
    ''' Sheet margin in paper millimetres.
    ''' </summary>
    Private Const Margin As Double = 18.0
    ''' <summary>
    ''' Paper millimetres between views, passed together with Margin to both sheet layout paths.
    ''' </summary>
    Private Const Gap As Double = 10.0
    ''' <summary>
    ''' Paper millimetres reserved on each side of a view for annotations. AddPaperPadding converts
    ''' it to model units at each scale, so at 1:200 the horizontal allowance is 2 × 25 × 200 / 1000
    ''' = 10 model units.
    ''' </summary>
    Private Const HorizontalAnnotationPadding As Double = 25.0
    ''' <summary>
    ''' Vertical counterpart of the annotation padding: at 1:200 it adds 2 × 18 × 200 / 1000 = 7.2
    ''' model units to a view's height.
    ''' </summary>
    Private Const VerticalAnnotationPadding As Double = 18.0
    ''' <summary>
    ''' Shared epsilon for coordinate comparisons, zero-length checks and range tests throughout the
    ''' class; values closer than this are treated as equal.
    ''' </summary>
    Private Const GeometryTolerance As Double = 0.000001
    ''' <summary>
    ''' Main contour colour. EnsureLayer also writes the passed colour to the layer, so a layer
    ''' keeps the colour from the last call made with its name.
    ''' </summary>
    Private Shared ReadOnly PrimaryColor As New CadColor(System.Drawing.Color.FromArgb(31, 41, 55))
    Private Shared ReadOnly SecondaryColor As New CadColor(System.Drawing.Color.FromArgb(71, 85, 105))
    ''' <summary>
    ''' Red used for every axis entity, both plan axes and section entities that have no recorded
    ''' source.
    ''' </summary>
    Private Shared ReadOnly AxisColor As New CadColor(System.Drawing.Color.FromArgb(185, 28, 28))
    ''' <summary>
    ''' Earth surface colour, shared by the longitudinal profile line and by section surface lines
    ''' that are not the project surface.
    ''' </summary>
    Private Shared ReadOnly SurfaceColor As New CadColor(System.Drawing.Color.FromArgb(71, 111, 92))
    Private Shared ReadOnly HatchColor As New CadColor(System.Drawing.Color.FromArgb(148, 163, 184))

    ''' <summary>
    ''' Private constructor: the class is used only through its shared members.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Создает отдельный чертеж с листом выбранного комплекта.
    ''' </summary>
    ''' <param name="context">Выбранный мост и его геометрия.</param>
    ''' <param name="kind">Тип комплекта чертежей.</param>
    ''' <param name="options">Положение и масштаб листа, а также сечения.</param>
    ''' <param name="operation">Контекст текущей генерации с этапом и границами транзакции.</param>
    ''' <returns>Чертеж с готовыми видами, размерами и обозначениями.</returns>
    Friend Shared Function Build(
        context As BridgeSectionContext,
        kind As BridgeDrawingKind,
        options As BridgeDrawingOptions,
        Optional operation As BuildOperationContext = Nothing) As Drawing

        ' A context without its record or bridge cannot yield an axis or entities, so the build
        ' stops before any drawing is created.
        If context Is Nothing OrElse context.Record Is Nothing OrElse context.Bridge Is Nothing Then Throw New InvalidOperationException("Выбранный мост недоступен.")
        If options Is Nothing Then Throw New ArgumentNullException(NameOf(options))
        ' Stage names are set just before each step because the catch block reports a failure
        ' under whatever stage was current at that moment.
        SetStage(operation, "Определение оси моста")
        Dim axis = ResolveAxis(context)
        ' The new drawing is owned here until it is returned; the catch block disposes it on every
        ' failure path.
        Dim drawing As New Drawing()
        Try
            Dim views As New List(Of BridgeDrawingViewData)()
            ' Each kind adds its views in a fixed order. Under a fixed scale, CreateFixedSheetSpec
            ' places them in this order from the top row down.
            Select Case kind
                Case BridgeDrawingKind.Plan
                    SetStage(operation, "Клонирование геометрии плана")
                    views.Add(BuildPlanView(context, axis, drawing, operation))
                Case BridgeDrawingKind.General
                    SetStage(operation, "Клонирование геометрии плана")
                    views.Add(BuildPlanView(context, axis, drawing, operation))
                    SetStage(operation, "Построение продольного вида")
                    views.Add(BuildLongitudinalView(context, axis, drawing))
                    SetStage(operation, "Построение поперечного разреза")
                    ' The General set cuts the full structure at options.Station. DeckCrossSection
                    ' passes deckOnly = True, so only deck elements are cut.
                    views.Add(BuildSectionView(context, axis, options.Station, drawing, False))
                Case BridgeDrawingKind.DeckCrossSection
                    SetStage(operation, "Построение поперечника мостового полотна")
                    views.Add(BuildSectionView(context, axis, options.Station, drawing, True))
                Case Else
                    Throw New ArgumentOutOfRangeException(NameOf(kind))
            End Select

            SetStage(operation, "Компоновка видов на листе")
            For Each view As BridgeDrawingViewData In views
                ' Bounds is first taken in model units. A view with no usable width and height
                ' aborts the build, because the later scaling and centring depend on those sizes.
                view.Bounds = EntityBounds(view.Entities)
                If Not IsUsable(view.Bounds) Then Throw New InvalidOperationException($"Вид «{view.Caption}» не содержит достоверной геометрии.")
                ' OriginalBounds keeps the model-space box, because PlaceViews later overwrites
                ' Bounds with the paper-space box.
                view.OriginalBounds = view.Bounds
                ' DimensionBounds falls back to all view entities when the builder marked none as
                ' dimension geometry.
                view.DimensionBounds = EntityBounds(If(view.DimensionEntities.Count > 0, view.DimensionEntities, view.Entities))
            Next
            ' Layout must follow the bounds pass: the sheet spec is sized from view.Bounds, and
            ' PlaceViews reads the same bounds to build each view's transform.
            Dim sheet = CreateSheetSpec(views, options)
            PlaceViews(views, sheet)
            SetStage(operation, "Нанесение рамки и аннотаций")
            BridgeDrawingAnnotations.AddSheet(drawing, context, kind, options, axis, views, sheet)
            SetStage(operation, "Проверка границ чертежа")
            ' Bounds are refreshed after annotations are added, so the sheet check also sees frame
            ' and text entities.
            drawing.UpdateBounds()
            ValidateSheetBounds(drawing, sheet)
            Return drawing
        Catch ex As Exception
            drawing.Dispose()
            ' Without an operation there is no stage to report. An exception that is already a
            ' BuildStageException is rethrown unchanged so it is not wrapped twice. Anything else
            ' is wrapped with the current stage and the suggested action.
            If operation Is Nothing OrElse TypeOf ex Is BuildStageException Then Throw
            Throw New BuildStageException(operation.Stage, ex.Message, operation.SuggestedAction, "Build", ex)
        End Try
    End Function

    ''' <summary>
    ''' Клонирует исходную геометрию плана в отдельный чертеж и компактно размещает ее.
    ''' </summary>
    ''' <param name="context">Выбранный мост.</param>
    ''' <param name="axis">Главная ось моста.</param>
    ''' <param name="drawing">Новый чертеж.</param>
    ''' <param name="operation">Контекст текущей генерации с этапом и границами транзакции.</param>
    ''' <returns>Данные отдельного вида плана.</returns>
    Private Shared Function BuildPlanView(
        context As BridgeSectionContext,
        axis As BridgeDrawingAxis,
        drawing As Drawing,
        operation As BuildOperationContext) As BridgeDrawingViewData

        ' The plan gets no automatic horizontal or vertical dimensions; its width comes from the
        ' points CapturePlanWidth records.
        Dim view As New BridgeDrawingViewData() With {.Caption = "План моста", .IsPlan = True, .AddVerticalDimension = False, .AddHorizontalDimension = False}
        view.Subtitle = "Длина по оси: " & (axis.EndStation - axis.StartStation).ToString("0.000", CultureInfo.CurrentCulture) & " м"
        view.SupportStations.AddRange(CollectSupportStations(context, axis))
        ' The sheet frame puts the axis start at the origin and turns the first axis segment onto
        ' +X. For a first segment from (100, 50) to (103, 54), the angle is atan2(4, 3) ≈ 0.927
        ' rad and (103, 54) maps to (5, 0).
        Dim deltaX = axis.Points(2) - axis.Points(0)
        Dim angle = Math.Atan2(axis.Points(3) - axis.Points(1), deltaX)
        ' Every plan clone goes through this transform, so plan coordinates are distances along
        ' and across the first axis segment.
        Dim axisTransform = Matrix.CreateTranslation(-axis.Points(0), -axis.Points(1), 0) * Matrix.CreateRotationZ(-angle)
        ' Support points are pushed through the same translate-then-rotate by hand, so their model
        ' X and Y match the cloned geometry.
        For Each station In view.SupportStations
            Dim axisPoint = BridgeDrawingGeometry.PointAndTangentAtStation(axis.Points, axis.StartStation, CDbl(station))
            view.SupportModelX.Add((axisPoint(0) - axis.Points(0)) * Math.Cos(angle) + (axisPoint(1) - axis.Points(1)) * Math.Sin(angle))
            view.SupportModelY.Add(-(axisPoint(0) - axis.Points(0)) * Math.Sin(angle) + (axisPoint(1) - axis.Points(1)) * Math.Cos(angle))
        Next
        ' Coverage is built in source drawing coordinates, and IsCoveredByDeck is called before
        ' any clone is transformed, so both work in the same frame.
        Dim deckCoverage = CreateDeckCoverage(context)
        For Each entity In context.Record.Entities
            ' Hidden or disabled entities, entities on hidden or disabled layers, and entities
            ' outside the source active space are left out of the plan.
            If entity Is Nothing OrElse Not IsActiveAndVisible(context.Drawing, entity) Then Continue For
            Dim planSource As DwgModel3DElement = TryCast(entity, DwgModel3DElement)
            ' A 3D model enters the plan only when its role is one of the NeedsPlanFallback roles;
            ' all other 3D models are skipped in this loop.
            If planSource IsNot Nothing Then
                Dim modelData As StructureElement = Nothing
                ' The stage switches around the tag read, so a failure there and a failure in the
                ' top projection are reported under different stage names.
                SetStage(operation, "Определение типов элементов плана")
                BridgeTaggedEntityIndex.TryReadStructureData(entity, modelData)
                SetStage(operation, "Клонирование геометрии плана")
                If modelData IsNot Nothing AndAlso NeedsPlanFallback(modelData.Name) Then AddTopProjection(planSource, drawing, axisTransform, view, modelData.Name)
            Else
                Dim structureData As StructureElement = Nothing
                BridgeTaggedEntityIndex.TryReadStructureData(entity, structureData)
                ' Untagged entities count as OtherElement, which ShouldIncludePlanEntity always
                ' accepts.
                Dim role = If(structureData Is Nothing, StructureElement.typeObject.OtherElement, structureData.Name)
                If ShouldIncludePlanEntity(role, IsCoveredByDeck(entity, deckCoverage)) Then
                    Dim beam = TryCast(entity, BridgeBeamPlanEntity)
                    Dim cone = TryCast(entity, BridgeConePlanEntity)
                    Dim monolith = TryCast(entity, BridgeMonolithPlanEntity)
                    ' Beam, cone and monolith plan entities are expanded into their layout
                    ' entities with solid hatches dropped; any other entity is cloned as it is.
                    If beam IsNot Nothing Then
                        AddFlattenedPlanEntities(beam.CreateLayoutEntities(False), drawing, axisTransform, view, role, True)
                    ElseIf cone IsNot Nothing Then
                        AddFlattenedPlanEntities(cone.CreateLayoutEntities(False), drawing, axisTransform, view, role, True)
                    ElseIf monolith IsNot Nothing Then
                        AddFlattenedPlanEntities(monolith.CreateLayoutEntities(False), drawing, axisTransform, view, role, True)
                    Else
                        AddPlanClone(entity, drawing, axisTransform, view, role)
                    End If
                End If
            End If
        Next
        ' A plan with no cloned entity stops the build here with a plan-specific message.
        If view.Entities.Count = 0 Then Throw New InvalidOperationException("В выбранном мосте нет видимой плановой геометрии.")
        ' Width capture runs last because it reads the dimension entities after they have been
        ' cloned and transformed.
        CapturePlanWidth(view, axis, angle)
        Return view
    End Function


    ''' <summary>
    ''' Возвращает точки контура плоского плана элемента в плоскости XY чертежа.
    ''' </summary>
    ''' <param name="entity">Клонированный элемент плана.</param>
    ''' <returns>Последовательность точек контура.</returns>
    Private Shared Function PlanOutlinePoints(entity As DwgEntity) As List(Of Vector2D)
        ' Custom plan entities give their outline directly, 3D polylines are flattened to X and Y,
        ' and 2D polylines are sampled along their curve. Anything else yields an empty list,
        ' which callers treat as having no outline.
        Dim beam = TryCast(entity, BridgeBeamPlanEntity)
        If beam IsNot Nothing Then Return beam.Outline.ToList()
        Dim cone = TryCast(entity, BridgeConePlanEntity)
        If cone IsNot Nothing Then Return cone.Outline.ToList()
        Dim monolith = TryCast(entity, BridgeMonolithPlanEntity)
        If monolith IsNot Nothing Then Return monolith.Outline.ToList()
        Dim poly3D = TryCast(entity, DwgPolyline3D)
        If poly3D IsNot Nothing Then
            Dim result As List(Of Vector2D) = poly3D.Select(Function(point) point.Pos).ToList()
            ' A closed 3D polyline gets its first point appended so the ring ends where it starts.
            ' CreateDeckCoverage and IsCoveredByDeck check for that before building a polygon.
            If poly3D.Closed AndAlso result.Count > 1 Then result.Add(result(0))
            Return result
        End If
        Dim poly2D = TryCast(entity, DwgPolyline)
        Dim outline As New List(Of Vector2D)()
        If poly2D Is Nothing Then Return outline
        Dim curve = poly2D.GetPolyline()
        ' Curves shorter than the tolerance return no points instead of a degenerate outline.
        If curve Is Nothing OrElse curve.Length <= GeometryTolerance Then Return outline
        ' The sorted set merges the tessellation stations with both curve ends, drops exact
        ' duplicates and keeps increasing order, so the outline runs from start to end. Stations
        ' where D0 fails add no point.
        Dim stations As New SortedSet(Of Double)(curve.Tesselate(0.0, curve.Length, 0.005)) From {0.0, curve.Length}
        For Each station In stations
            Dim point As Vector3D = Nothing
            If curve.D0(station, point) Then outline.Add(point.Pos)
        Next
        Return outline
    End Function

    ''' <summary>
    ''' Сохраняет поперечное измерение полезной ширины по истинным контурам плана.
    ''' </summary>
    ''' <param name="view">Вид плана.</param>
    ''' <param name="axis">Главная ось моста.</param>
    ''' <param name="angle">Угол вращения листа.</param>
    Private Shared Sub CapturePlanWidth(view As BridgeDrawingViewData, axis As BridgeDrawingAxis, angle As Double)
        ' Width is measured on a cross line just past the axis start, at min(0.1, 1 % of the
        ' length). For a 40 m axis that is 0.1 m in; for a 5 m axis it is 0.05 m.
        Dim stationPoint = BridgeDrawingGeometry.PointAndTangentAtStation(axis.Points, axis.StartStation, axis.StartStation + Math.Min(0.1, (axis.EndStation - axis.StartStation) * 0.01))
        Dim c = Math.Cos(angle)
        Dim s = Math.Sin(angle)
        ' The axis point and tangent are rotated into the plan view frame with the same angle used
        ' for the clones.
        Dim originX = (stationPoint(0) - axis.Points(0)) * c + (stationPoint(1) - axis.Points(1)) * s
        Dim originY = -(stationPoint(0) - axis.Points(0)) * s + (stationPoint(1) - axis.Points(1)) * c
        Dim tangentX = stationPoint(2) * c + stationPoint(3) * s
        Dim tangentY = -stationPoint(2) * s + stationPoint(3) * c
        ' Each outline edge is tested against the cross line through the origin, perpendicular to
        ' the tangent. firstOffset and secondOffset are the signed distances of the edge ends
        ' along the tangent.
        Dim offsets As New List(Of Double)()
        For Each entity In view.DimensionEntities
            Dim points = PlanOutlinePoints(entity)
            For index = 1 To points.Count - 1
                Dim firstPoint = points(index - 1)
                Dim secondPoint = points(index)
                Dim firstOffset = (firstPoint.X - originX) * tangentX + (firstPoint.Y - originY) * tangentY
                Dim secondOffset = (secondPoint.X - originX) * tangentX + (secondPoint.Y - originY) * tangentY
                ' Edges parallel to the cross line, or lying wholly on one side of it, are
                ' skipped. An endpoint exactly on the line (product zero) is kept.
                If Math.Abs(secondOffset - firstOffset) <= GeometryTolerance OrElse firstOffset * secondOffset > 0 Then Continue For
                ' ratio locates the crossing on the edge: offsets of -2 and 3 give 2 / 5 = 0.4 of
                ' the way from the first point.
                Dim ratio = -firstOffset / (secondOffset - firstOffset)
                Dim x = firstPoint.X + ratio * (secondPoint.X - firstPoint.X) - originX
                Dim y = firstPoint.Y + ratio * (secondPoint.Y - firstPoint.Y) - originY
                ' The lateral position is the cross product with the tangent, positive to the left
                ' of the axis direction.
                offsets.Add(-x * tangentY + y * tangentX)
            Next
        Next
        ' Fewer than two crossings, or crossings that coincide, give no width. WidthModelPoints
        ' then stays unset and PlaceViews skips it.
        If offsets.Count < 2 Then Return
        Dim minimumOffset = offsets.Min()
        Dim maximumOffset = offsets.Max()
        If maximumOffset - minimumOffset <= GeometryTolerance Then Return
        ' The outermost crossings become the two width endpoints. They are placed from the origin
        ' along the left normal (-tangentY, tangentX) at the minimum and maximum offsets.
        view.WidthModelPoints = {
            originX - tangentY * minimumOffset, originY + tangentX * minimumOffset,
            originX - tangentY * maximumOffset, originY + tangentX * maximumOffset}
    End Sub

    ''' <summary>
    ''' Stage updates are optional, so the builders also run without an operation context.
    ''' </summary>
    Private Shared Sub SetStage(operation As BuildOperationContext, stage As String)
        If operation IsNot Nothing Then operation.Stage = stage
    End Sub

    ''' <summary>
    ''' Собирает 3D-геометрию моста в продольный вид без размещения исходных элементов.
    ''' </summary>
    ''' <param name="context">Выбранный мост.</param>
    ''' <param name="axis">Главная ось моста.</param>
    ''' <param name="drawing">Новый чертеж.</param>
    ''' <returns>Данные отдельного продольного вида.</returns>
    Private Shared Function BuildLongitudinalView(
        context As BridgeSectionContext,
        axis As BridgeDrawingAxis,
        drawing As Drawing) As BridgeDrawingViewData

        ' The longitudinal view plots X as station along the axis and Y as elevation.
        Dim view As New BridgeDrawingViewData() With {.Caption = "Продольный вид", .AddVerticalDimension = False}
        view.SupportStations.AddRange(CollectSupportStations(context, axis))
        ' Because X is already a station, the support stations serve as their own model X
        ' positions.
        view.SupportModelX.AddRange(view.SupportStations)
        Dim projectionFailures = 0
        Dim axisOrigin As New Vector3D(axis.Points(0), axis.Points(1), 0)
        ' All contour polylines share one layer, colour and weight, whatever the element role.
        Dim contourLayer = EnsureLayer(drawing, "ИССО-Ч_Продольный", PrimaryColor, 35)
        Dim contourCount = 0
        ' projectedContours removes rings that repeat across roles. projectedTriangles groups mesh
        ' triangles by role, so each role is projected as one set.
        Dim projectedContours As New HashSet(Of String)(StringComparer.Ordinal)
        Dim projectedTriangles As New Dictionary(Of String, List(Of Double()))(StringComparer.Ordinal)
        For Each entity In context.Record.Entities
            Dim model = TryCast(entity, DwgModel3DElement)
            ' Only visible, active 3D models contribute; 2D entities are not used in this view.
            If model Is Nothing OrElse Not IsActiveAndVisible(context.Drawing, entity) Then Continue For
            Try
                Dim structureData As StructureElement = Nothing
                BridgeTaggedEntityIndex.TryReadStructureData(entity, structureData)
                ' Each untagged model gets a unique key, so its triangles are never merged with
                ' another element's.
                Dim roleKey = If(structureData IsNot Nothing, structureData.Name.ToString(), "unknown:" & Guid.NewGuid().ToString("N"))
                Dim triangleList As List(Of Double()) = Nothing
                If Not projectedTriangles.TryGetValue(roleKey, triangleList) Then
                    triangleList = New List(Of Double())()
                    projectedTriangles.Add(roleKey, triangleList)
                End If
                triangleList.AddRange(BridgeSectionBuilder.GetWorldTriangles(model, axisOrigin))
            Catch
                projectionFailures += 1
            End Try
        Next
        For Each role In projectedTriangles
            ' Contours are projected role by role. The first role that yields a ring owns it, and
            ' a later identical ring is skipped by its key.
            For Each ring In BridgeDrawingGeometry.ProjectLongitudinalContours(axis.Points, role.Value, axis.StartStation)
                Dim key = ContourKey(ring)
                If projectedContours.Add(key) Then
                    Dim polyline As New DwgPolyline() With {
                        .Closed = True,
                        .Layer = contourLayer,
                        .Color = PrimaryColor,
                        .Lineweight = Lineweight.Weight035
                    }
                    ' The final coordinate pair is left out of the vertices, and the polyline is
                    ' marked Closed instead. ContourKey leaves out the same pair.
                    For index = 0 To ring.Length - 4 Step 2
                        polyline.Add(New BugleVector2D(New Vector2D(ring(index), ring(index + 1)), 0))
                    Next
                    drawing.ActiveSpace.Add(polyline)
                    view.Entities.Add(polyline)
                    ' Each contour is dimension geometry and may also give a semantic elevation
                    ' anchor based on its role name.
                    view.DimensionEntities.Add(polyline)
                    CaptureSemanticAnchor(view, role.Key, polyline)
                    contourCount += 1
                End If
            Next
        Next
        If projectionFailures > 0 Then Throw New InvalidOperationException($"Не удалось развернуть все 3D-элементы моста: {projectionFailures}.")
        If contourCount = 0 Then Throw New InvalidOperationException("Нет доступной 3D-геометрии для продольного вида.")
        ' Fallback high and low anchors are added only when no semantic anchor was captured, so
        ' this call must follow the contour loop.
        CaptureElevationAnchors(view, includeLines:=False, entities:=view.DimensionEntities)
        ' Surface lines are added after the anchors and only to Entities, so they widen the view
        ' bounds but never change the dimension bounds or anchors.
        AddSurfaceProfile(context.ProjectSurface, axis, drawing, view, "Проектная поверхность",
            New CadColor(System.Drawing.Color.FromArgb(147, 83, 48)))
        AddSurfaceProfile(context.EarthSurface, axis, drawing, view, "Поверхность земли", SurfaceColor)
        Return view
    End Function

    ''' <summary>
    ''' Строит поперечный разрез моста или только мостового полотна в заданном положении оси.
    ''' </summary>
    ''' <param name="context">Выбранный мост.</param>
    ''' <param name="axis">Главная ось моста.</param>
    ''' <param name="station">Положение сечения по оси моста.</param>
    ''' <param name="drawing">Новый чертеж.</param>
    ''' <param name="deckOnly">True, если разрез строится только по элементам мостового полотна.</param>
    ''' <returns>Данные отдельного вида разреза.</returns>
    Private Shared Function BuildSectionView(
        context As BridgeSectionContext,
        axis As BridgeDrawingAxis,
        station As Double,
        drawing As Drawing,
        deckOnly As Boolean) As BridgeDrawingViewData

        ' The cut station must lie on the bridge within the tolerance, so a station 0.0000005
        ' beyond the end is still accepted.
        If station < axis.StartStation - GeometryTolerance OrElse station > axis.EndStation + GeometryTolerance Then
            Throw New ArgumentOutOfRangeException(NameOf(station), "Положение сечения находится вне границ моста.")
        End If
        ' The axis point and its tangent at the station define the cutting plane for
        ' BridgeSectionBuilder.
        Dim stationPoint = BridgeDrawingGeometry.PointAndTangentAtStation(axis.Points, axis.StartStation, station)
        Dim origin As New Vector2D(stationPoint(0), stationPoint(1))
        Dim tangent As New Vector2D(stationPoint(2), stationPoint(3))
        ' A deck cross-section cuts a filtered copy of the context that has no surfaces and keeps
        ' only deck 3D models.
        Dim sectionContext = If(deckOnly, CreateDeckContext(context), context)
        Dim result = BridgeSectionBuilder.Build(New BridgeSectionDefinition(sectionContext, station, origin, tangent, 0.0, context.DefaultHalfWidth,
            If(deckOnly, "Мостовое полотно", "Общее сечение"), 1), drawing)
        ' A cut that crosses no geometry is an error, not an empty view.
        If result.SegmentCount = 0 OrElse result.GeometryEntities.Count = 0 Then
            Throw New InvalidOperationException("Секущая плоскость не пересекла доступную геометрию.")
        End If
        ' Any failed source or identity error aborts the view, with the builder's warnings joined
        ' into the message.
        If result.FailedSourceKeys.Count > 0 OrElse result.IdentityErrors.Count > 0 Then
            Throw New InvalidOperationException("Поперечный разрез построен не полностью. " & String.Join(" ", result.Warnings))
        End If
        Dim view As New BridgeDrawingViewData() With {
            .Caption = If(deckOnly, "Поперечник мостового полотна", "Поперечный разрез"),
            .Subtitle = "S=" & station.ToString("0.000", CultureInfo.InvariantCulture) & " м по оси моста"}
        view.Entities.AddRange(result.GeometryEntities)
        ' Entities with a recorded source are section geometry or surface lines; entities without
        ' one are styled as axis lines.
        For Each entity In result.GeometryEntities
            Dim source As BridgeSectionSource = Nothing
            If result.EntitySources.TryGetValue(entity, source) Then
                ' Surface lines are recognised by a key that starts with "surface:". They are
                ' styled but kept out of the dimensions and elevation anchors.
                Dim isSurface = source IsNot Nothing AndAlso source.Key IsNot Nothing AndAlso source.Key.StartsWith("surface:", StringComparison.Ordinal)
                Dim geometryRole = If(source IsNot Nothing, If(source.GeometryRole, String.Empty), String.Empty)
                ApplySectionStyle(entity, drawing, geometryRole, isSurface)
                If Not isSurface Then
                    view.DimensionEntities.Add(entity)
                    CaptureSemanticAnchor(view, geometryRole, entity)
                End If
            Else
                ApplyAxisStyle(entity, drawing)
            End If
        Next
        ' Beam centres are read from the section result in model units; PlaceViews later converts
        ' them to paper X.
        CollectBeamCenters(result, view)
        ' Only warnings that do not mention hidden, inactive, dashed or top-view cases are kept
        ' for the sheet.
        view.Warnings.AddRange(result.Warnings.Where(New Func(Of String, Boolean)(AddressOf IsMeaningfulDrawingWarning)))
        ' As in the longitudinal view, fallback anchors are added only when the semantic pass
        ' found none.
        CaptureElevationAnchors(view, False, view.DimensionEntities)
        Return view
    End Function

    ''' <summary>
    ''' Создает контекст моста, в котором из 3D-элементов остаются только элементы мостового полотна.
    ''' </summary>
    ''' <param name="source">Исходный контекст моста.</param>
    ''' <returns>Контекст для поперечника мостового полотна.</returns>
    Private Shared Function CreateDeckContext(source As BridgeSectionContext) As BridgeSectionContext
        ' A fresh record with the same structure id and bridge receives the filtered entities; the
        ' source record itself is not modified.
        Dim record As New BridgeTaggedEntityRecord(source.Record.IdStructure) With {.Bridge = source.Record.Bridge}
        ' Both surfaces are left empty, so the deck cross-section draws no ground or project
        ' surface lines.
        Dim result As New BridgeSectionContext() With {
            .Project = source.Project,
            .PlanView = source.PlanView,
            .Layer = source.Layer,
            .Arrangement = source.Arrangement,
            .Drawing = source.Drawing,
            .Record = record,
            .Alignment = source.Alignment,
            .TrackedBridgeId = source.BridgeId,
            .ProjectSurface = Nothing,
            .EarthSurface = Nothing}
        For Each entity In source.Record.Entities
            Dim structureData As StructureElement = Nothing
            ' Untagged entities are dropped. Every tagged 2D entity is kept, while a tagged 3D
            ' model stays only when its role is a deck role.
            If BridgeTaggedEntityIndex.TryReadStructureData(entity, structureData) Then
                If IsDeckSectionRole(structureData.Name) OrElse Not TypeOf entity Is DwgModel3DElement Then
                    record.Entities.Add(entity)
                    Dim elements As List(Of StructureElement) = Nothing
                    ' StructureData is rebuilt as a role-to-elements map covering only the kept
                    ' entities.
                    If Not result.StructureData.TryGetValue(structureData.Name, elements) Then
                        elements = New List(Of StructureElement)()
                        result.StructureData.Add(structureData.Name, elements)
                    End If
                    elements.Add(structureData)
                End If
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Roles treated as deck in the deck cross-section: beams, deck layers and slabs, transition
    ''' slabs with their bedding and sleepers, fence parts and edge consoles.
    ''' </summary>
    Private Shared Function IsDeckSectionRole(role As StructureElement.typeObject) As Boolean
        Select Case role
            Case StructureElement.typeObject.modelBeam,
                 StructureElement.typeObject.bridgeDeckModel,
                 StructureElement.typeObject.bridgeDeckCoverModel,
                 StructureElement.typeObject.bridgeDeckLayerModel,
                 StructureElement.typeObject.bridgeDeckSlabModel,
                 StructureElement.typeObject.transitionSlabModel,
                 StructureElement.typeObject.transitionSlabBeddingModel,
                 StructureElement.typeObject.transitionSlabSleeperModel,
                 StructureElement.typeObject.bridgeFenceBodyModel,
                 StructureElement.typeObject.bridgeFenceRailModel,
                 StructureElement.typeObject.bridgeFencePostModel,
                 StructureElement.typeObject.bridgeFenceConsoleModel,
                 StructureElement.typeObject.bridgeFenceFittingModel,
                 StructureElement.typeObject.bridgeFenceReflectorModel,
                 StructureElement.typeObject.bridgeEdgeConsoleModel
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Определяет главную ось моста и ее пикеты по трассе.
    ''' </summary>
    ''' <param name="context">Выбранный мост.</param>
    ''' <returns>Точки оси в направлении роста пикетов и пикеты ее начала и конца.</returns>
    Friend Shared Function ResolveAxis(context As BridgeSectionContext) As BridgeDrawingAxis
        ' The first tagged axisBridge entity that is a DwgPolyline becomes the axis; tagged
        ' axisBridge entities of other types are passed over.
        Dim axisPolyline As DwgPolyline = Nothing
        For Each entity In context.Record.Entities
            Dim structureData As StructureElement = Nothing
            If BridgeTaggedEntityIndex.TryReadStructureData(entity, structureData) AndAlso structureData.Name = StructureElement.typeObject.axisBridge Then
                axisPolyline = TryCast(entity, DwgPolyline)
                If axisPolyline IsNot Nothing Then Exit For
            End If
        Next
        If axisPolyline Is Nothing OrElse axisPolyline.Count < 2 Then Throw New InvalidOperationException("Главная ось выбранного моста недоступна.")
        Dim curve = axisPolyline.GetPolyline()
        If curve Is Nothing OrElse curve.Length <= GeometryTolerance Then Throw New InvalidOperationException("Длина главной оси моста равна нулю.")
        ' The sampled stations always include both curve ends. Tessellation stations that are NaN
        ' or infinite are ignored, and the rest are clamped to [0, length].
        Dim stations As New SortedSet(Of Double)() From {0.0, curve.Length}
        Dim tesselated = curve.Tesselate(0.0, curve.Length, 0.01)
        If tesselated IsNot Nothing Then
            For Each station In tesselated
                If Not Double.IsNaN(station) AndAlso Not Double.IsInfinity(station) Then
                    stations.Add(Math.Max(0.0, Math.Min(curve.Length, station)))
                End If
            Next
        End If
        Dim points As New List(Of Double)()
        For Each station In stations
            Dim point As Vector3D = Nothing
            If curve.D0(station, point) Then
                ' Consecutive points within the tolerance in both X and Y are merged, so the flat
                ' X, Y list has no zero-length steps. The Count = 0 test guards the first point.
                If points.Count = 0 OrElse Math.Abs(point.X - points(points.Count - 2)) > GeometryTolerance OrElse
                    Math.Abs(point.Y - points(points.Count - 1)) > GeometryTolerance Then
                    points.Add(point.X)
                    points.Add(point.Y)
                End If
            End If
        Next
        ' At least two distinct points, four numbers, are needed to form a segment.
        If points.Count < 4 Then Throw New InvalidOperationException("Полилиния не вернула геометрию оси моста.")
        Dim startStation, startOffset, endStation, endOffset As Double
        ' Both axis ends are projected onto the alignment plan to get their stations; if either
        ' projection fails, the build stops.
        If Not context.Alignment.Plan.CompoundLine.PosToStaOffset(New Vector2D(points(0), points(1)), startStation, startOffset) OrElse
            Not context.Alignment.Plan.CompoundLine.PosToStaOffset(New Vector2D(points(points.Count - 2), points(points.Count - 1)), endStation, endOffset) Then
            Throw New InvalidOperationException("Не удалось сопоставить начало оси моста пикету трассы.")
        End If
        ' If the polyline runs against the alignment direction, its point pairs are reversed and
        ' the stations swapped, so Points always start at the lower station.
        If endStation < startStation Then
            Dim reversed As New List(Of Double)()
            For index = points.Count - 2 To 0 Step -2
                reversed.Add(points(index))
                reversed.Add(points(index + 1))
            Next
            points = reversed
            Dim cached = startStation
            startStation = endStation
            endStation = cached
        End If
        Dim length = CalculateAxisLength(points)
        If length <= GeometryTolerance Then Throw New InvalidOperationException("Длина оси моста равна нулю.")
        ' EndStation is the start station plus the polyline length, not the projected end station.
        ' This keeps stations along Points equal to distances along the axis.
        Return New BridgeDrawingAxis() With {.Points = points.ToArray(), .StartStation = startStation, .EndStation = startStation + length}
    End Function

    ''' <summary>
    ''' Собирает положения осей опор вдоль главной оси моста.
    ''' </summary>
    ''' <param name="context">Выбранный мост.</param>
    ''' <param name="axis">Главная ось моста.</param>
    ''' <returns>Упорядоченные пикеты осей опор в пределах моста.</returns>
    Private Shared Function CollectSupportStations(context As BridgeSectionContext, axis As BridgeDrawingAxis) As IEnumerable(Of Double)
        ' Support axes are tagged DwgLine entities. Each line's midpoint is projected onto the
        ' axis, and the station is kept only if it falls within the bridge range.
        Dim stations As New SortedSet(Of Double)()
        For Each entity In context.Record.Entities
            Dim line = TryCast(entity, DwgLine)
            If line Is Nothing Then Continue For
            Dim structureData As StructureElement = Nothing
            If Not BridgeTaggedEntityIndex.TryReadStructureData(entity, structureData) Then Continue For
            If structureData.Name = StructureElement.typeObject.axisPillar OrElse structureData.Name = StructureElement.typeObject.axisPillarBeams Then
                Dim middle As New Vector2D((line.StartPoint.X + line.EndPoint.X) / 2.0, (line.StartPoint.Y + line.EndPoint.Y) / 2.0)
                Dim station = axis.StartStation + BridgeDrawingGeometry.ProjectStation(axis.Points, middle.X, middle.Y)
                If station >= axis.StartStation - GeometryTolerance AndAlso station <= axis.EndStation + GeometryTolerance Then stations.Add(station)
            End If
        Next
        ' The sorted set returns stations in increasing order, with exact duplicates merged.
        Return stations
    End Function

    ''' <summary>
    ''' Points is a flat X, Y list, and the loop sums the lengths between consecutive pairs. For
    ''' example, (0,0), (3,4), (3,10) gives 5 + 6 = 11.
    ''' </summary>
    Private Shared Function CalculateAxisLength(points As IList(Of Double)) As Double
        Dim length As Double
        For index = 0 To points.Count - 4 Step 2
            Dim deltaX = points(index + 2) - points(index)
            Dim deltaY = points(index + 3) - points(index + 1)
            length += Math.Sqrt(deltaX * deltaX + deltaY * deltaY)
        Next
        Return length
    End Function

    ''' <summary>
    ''' Добавляет в продольный вид линию поверхности вдоль оси моста.
    ''' </summary>
    ''' <param name="surface">Проверяемая поверхность.</param>
    ''' <param name="axis">Главная ось моста.</param>
    ''' <param name="drawing">Новый чертеж.</param>
    ''' <param name="view">Продольный вид.</param>
    ''' <param name="layerName">Отдельный слой поверхности на чертеже.</param>
    ''' <param name="color">Постоянный цвет линии поверхности на всем листе.</param>
    Private Shared Sub AddSurfaceProfile(surface As Topomatic.Sfc.Surface, axis As BridgeDrawingAxis, drawing As Drawing, view As BridgeDrawingViewData,
        layerName As String, color As CadColor)

        ' A missing surface adds no line.
        If surface Is Nothing Then Return
        Dim points As New List(Of Vector2D)()
        Dim dimension = 0.0
        Dim elevation As Double
        For index = 0 To axis.Points.Length - 4 Step 2
            Dim deltaX = axis.Points(index + 2) - axis.Points(index)
            Dim deltaY = axis.Points(index + 3) - axis.Points(index + 1)
            Dim segmentLength = Math.Sqrt(deltaX * deltaX + deltaY * deltaY)
            If segmentLength <= GeometryTolerance Then Continue For
            ' Each axis segment is sampled at most every 2 m: a 5 m segment gets ceil(2.5) = 3
            ' steps, at 0, 1.667, 3.333 and 5 m.
            Dim steps = Math.Max(1, CInt(Math.Ceiling(segmentLength / 2.0)))
            ' Segments after the first start at step 1, because their step 0 is the previous
            ' segment's last sample.
            For stepIndex = If(index = 0, 0, 1) To steps
                Dim ratio = stepIndex / CDbl(steps)
                Dim position As New Vector2D(axis.Points(index) + ratio * deltaX, axis.Points(index + 1) + ratio * deltaY)
                ' Where the surface gives no elevation, the run collected so far is emitted and a
                ' new one begins, so gaps in the surface become gaps in the profile.
                If FuncSurface.getElevationToSurface(surface, position, elevation) Then
                    ' Profile X is the sample's axis station, matching the X of the longitudinal
                    ' contours.
                    points.Add(New Vector2D(axis.StartStation + dimension + ratio * segmentLength, elevation))
                ElseIf points.Count > 0 Then
                    AddProfilePolyline(points, drawing, view, layerName, color)
                    points.Clear()
                End If
            Next
            dimension += segmentLength
        Next
        ' The last open run is flushed after the loop.
        AddProfilePolyline(points, drawing, view, layerName, color)
    End Sub

    ''' <summary>
    ''' Добавляет одну непрерывную линию профиля поверхности.
    ''' </summary>
    ''' <param name="points">Точки линии.</param>
    ''' <param name="drawing">Чертеж.</param>
    ''' <param name="view">Вид.</param>
    ''' <param name="layerName">Имя слоя.</param>
    ''' <param name="color">Цвет поверхности.</param>
    Private Shared Sub AddProfilePolyline(points As IList(Of Vector2D), drawing As Drawing, view As BridgeDrawingViewData,
        layerName As String, color As CadColor)

        ' A run with fewer than two points cannot form a line and is dropped.
        If points.Count < 2 Then Return
        Dim curve = drawing.ActiveSpace.AddPolyline(points)
        ' The curve is added only to Entities, not to DimensionEntities, and its layer name gets
        ' the common drawing prefix.
        curve.Layer = EnsureLayer(drawing, "ИССО-Ч_" & layerName, color, 13)
        curve.Color = color
        curve.Lineweight = CType(13, Lineweight)
        view.Entities.Add(curve)
    End Sub

    ''' <summary>
    ''' Проверяет, лежат ли все вершины треугольника в вертикальной плоскости оси.
    ''' </summary>
    ''' <param name="triangle">Проверяемый треугольник.</param>
    ''' <param name="originX">Координата X начала оси.</param>
    ''' <param name="originY">Координата Y начала оси.</param>
    ''' <param name="normalX">Координата X нормали плоскости.</param>
    ''' <param name="normalY">Координата Y нормали плоскости.</param>
    ''' <returns>True, если треугольник лежит в секущей плоскости.</returns>
    Private Shared Function TriangleIsCoplanar(
        triangle As Double(),
        originX As Double,
        originY As Double,
        normalX As Double,
        normalY As Double) As Boolean

        ' Triangles are nine numbers, X, Y and Z per vertex. Each vertex's horizontal distance to
        ' the vertical plane through the origin with the given normal must be within the
        ' tolerance.
        For index = 0 To 6 Step 3
            If Math.Abs((triangle(index) - originX) * normalX + (triangle(index + 1) - originY) * normalY) > GeometryTolerance Then Return False
        Next
        Return True
    End Function

    ''' <summary>
    ''' Добавляет ребро компланарного треугольника в продольный разрез и подсчитывает его повторы.
    ''' </summary>
    Private Shared Sub AddCoplanarLongitudinalEdge(
        triangle As Double(),
        firstIndex As Integer,
        secondIndex As Integer,
        originX As Double,
        originY As Double,
        tangentX As Double,
        tangentY As Double,
        length As Double,
        stationOffset As Double,
        counts As Dictionary(Of String, Integer),
        segments As Dictionary(Of String, Double()))

        ' Both edge ends are projected onto the passed direction to get their position u along the
        ' axis segment, and Z is kept as elevation.
        Dim u1 = (triangle(firstIndex) - originX) * tangentX + (triangle(firstIndex + 1) - originY) * tangentY
        Dim u2 = (triangle(secondIndex) - originX) * tangentX + (triangle(secondIndex + 1) - originY) * tangentY
        Dim clipped = ClipLongitudinalSegment(u1, triangle(firstIndex + 2), u2, triangle(secondIndex + 2), length)
        ' Edges outside the segment, or edges that shrink to a point after clipping, add nothing.
        If clipped Is Nothing OrElse (Math.Abs(clipped(0) - clipped(2)) <= GeometryTolerance AndAlso Math.Abs(clipped(1) - clipped(3)) <= GeometryTolerance) Then Return
        ' The clipped segment is shifted by the station of the segment start.
        Dim segment = {stationOffset + clipped(0), clipped(1), stationOffset + clipped(2), clipped(3)}
        Dim key = SegmentKey(segment)
        Dim count = 0
        counts.TryGetValue(key, count)
        ' Each edge is counted under an orientation-free key. An edge shared by two coplanar
        ' triangles reaches 2 and is not emitted by SliceAlongAxis; an outline edge stays at 1 and
        ' is emitted.
        counts(key) = count + 1
        If Not segments.ContainsKey(key) Then segments.Add(key, segment)
    End Sub

    ''' <summary>
    ''' Возвращает канонический ключ компланарного треугольника независимо от исходного порядка вершин.
    ''' </summary>
    Private Shared Function CoplanarTriangleKey(triangle As Double(), originX As Double, originY As Double,
        tangentX As Double, tangentY As Double) As String

        ' Each vertex becomes its rounded position along the axis plus its elevation. Sorting the
        ' three strings gives the same key for any vertex order, so a repeated triangle is
        ' recognised as a duplicate.
        Dim values As New List(Of String)(3)
        For index = 0 To 6 Step 3
            Dim offset = (triangle(index) - originX) * tangentX + (triangle(index + 1) - originY) * tangentY
            values.Add(Math.Round(offset, 5).ToString(CultureInfo.InvariantCulture) & "," & Math.Round(triangle(index + 2), 5).ToString(CultureInfo.InvariantCulture))
        Next
        values.Sort(StringComparer.Ordinal)
        Return String.Join("|", values)
    End Function

    ''' <summary>
    ''' Быстро отбрасывает треугольники вне проекции данного сегмента оси.
    ''' </summary>
    ''' <param name="triangle">Трехмерный треугольник мировых координат.</param>
    ''' <param name="firstX">X начала сегмента оси.</param>
    ''' <param name="firstY">Y начала сегмента оси.</param>
    ''' <param name="secondX">X конца сегмента оси.</param>
    ''' <param name="secondY">Y конца сегмента оси.</param>
    ''' <returns>True, если треугольник нужно обрабатывать.</returns>
    Private Shared Function TriangleMayOverlapAxisSegment(
        triangle As Double(),
        firstX As Double,
        firstY As Double,
        secondX As Double,
        secondY As Double) As Boolean

        ' Compares the triangle's XY bounding box with the segment's bounding box, both widened by
        ' the tolerance; only boxes that overlap in both X and Y pass.
        Dim minimumX = Math.Min(triangle(0), Math.Min(triangle(3), triangle(6)))
        Dim maximumX = Math.Max(triangle(0), Math.Max(triangle(3), triangle(6)))
        Dim minimumY = Math.Min(triangle(1), Math.Min(triangle(4), triangle(7)))
        Dim maximumY = Math.Max(triangle(1), Math.Max(triangle(4), triangle(7)))
        Return maximumX >= Math.Min(firstX, secondX) - GeometryTolerance AndAlso
            minimumX <= Math.Max(firstX, secondX) + GeometryTolerance AndAlso
            maximumY >= Math.Min(firstY, secondY) - GeometryTolerance AndAlso
            minimumY <= Math.Max(firstY, secondY) + GeometryTolerance
    End Function

    ''' <summary>
    ''' Finds where the triangle meets the vertical plane. It collects vertices lying on the plane,
    ''' plus interpolated points on edges whose ends lie strictly on opposite sides.
    ''' </summary>
    Private Shared Function PlaneIntersections(
        triangle As Double(),
        originX As Double,
        originY As Double,
        normalX As Double,
        normalY As Double) As List(Of Double())

        Dim points As New List(Of Double())()
        For edge = 0 To 2
            Dim first = edge * 3
            Dim second = ((edge + 1) Mod 3) * 3
            Dim firstOffset = (triangle(first) - originX) * normalX + (triangle(first + 1) - originY) * normalY
            Dim secondOffset = (triangle(second) - originX) * normalX + (triangle(second + 1) - originY) * normalY
            If Math.Abs(firstOffset) <= GeometryTolerance Then
                AddUnique(points, {triangle(first), triangle(first + 1), triangle(first + 2)})
            End If
            If firstOffset < -GeometryTolerance AndAlso secondOffset > GeometryTolerance OrElse
                firstOffset > GeometryTolerance AndAlso secondOffset < -GeometryTolerance Then

                ' The crossing ratio comes from the signed distances: offsets 2 and -3 give 2 / (2
                ' + 3) = 0.4 along the edge, applied to X, Y and Z alike.
                Dim ratio = firstOffset / (firstOffset - secondOffset)
                AddUnique(points, {
                    triangle(first) + ratio * (triangle(second) - triangle(first)),
                    triangle(first + 1) + ratio * (triangle(second + 1) - triangle(first + 1)),
                    triangle(first + 2) + ratio * (triangle(second + 2) - triangle(first + 2))})
            End If
        Next
        ' The list may hold zero to three points; SliceAlongAxis uses only the case of exactly
        ' two.
        Return points
    End Function

    ''' <summary>
    ''' A point within the tolerance of an existing one in all three coordinates is not added, so a
    ''' vertex on the plane reached from two edges counts once.
    ''' </summary>
    Private Shared Sub AddUnique(points As IList(Of Double()), candidate As Double())
        If points.Any(Function(point) Math.Abs(point(0) - candidate(0)) <= GeometryTolerance AndAlso
            Math.Abs(point(1) - candidate(1)) <= GeometryTolerance AndAlso
            Math.Abs(point(2) - candidate(2)) <= GeometryTolerance) Then Return
        points.Add(candidate)
    End Sub

    ''' <summary>
    ''' Ограничивает один сегмент продольного профиля длиной оси моста.
    ''' </summary>
    ''' <param name="firstU">Продольное положение первой точки.</param>
    ''' <param name="firstZ">Высотная отметка первой точки.</param>
    ''' <param name="secondU">Продольное положение второй точки.</param>
    ''' <param name="secondZ">Высотная отметка второй точки.</param>
    ''' <param name="length">Длина оси моста.</param>
    ''' <returns>Сегмент в пределах оси или Nothing.</returns>
    Friend Shared Function ClipLongitudinalSegment(
        firstU As Double,
        firstZ As Double,
        secondU As Double,
        secondZ As Double,
        length As Double) As Double()

        ' Segments lying wholly before 0 or after length, beyond the tolerance, are rejected.
        Dim minimumU = Math.Min(firstU, secondU)
        Dim maximumU = Math.Max(firstU, secondU)
        If maximumU < -GeometryTolerance OrElse minimumU > length + GeometryTolerance Then Return Nothing
        ' A vertical segment keeps both elevations and only has its position clamped into [0,
        ' length].
        If Math.Abs(secondU - firstU) <= GeometryTolerance Then
            If firstU < -GeometryTolerance OrElse firstU > length + GeometryTolerance Then Return Nothing
            Return {Math.Max(0.0, Math.Min(length, firstU)), firstZ, Math.Max(0.0, Math.Min(length, secondU)), secondZ}
        End If
        ' Otherwise the segment is trimmed to [0, length] and the elevations interpolated. For
        ' example, (u -2, z 10) to (u 8, z 20) with length 5 becomes (0, 12) to (5, 17). The
        ' result always runs in increasing u.
        Dim startU = Math.Max(0.0, minimumU)
        Dim endU = Math.Min(length, maximumU)
        Dim startRatio = (startU - firstU) / (secondU - firstU)
        Dim endRatio = (endU - firstU) / (secondU - firstU)
        Return {startU, firstZ + startRatio * (secondZ - firstZ), endU, firstZ + endRatio * (secondZ - firstZ)}
    End Function

    ''' <summary>
    ''' Endpoints are rounded to five decimals and put in ordinal order, so a segment and its
    ''' reverse give the same key.
    ''' </summary>
    Private Shared Function SegmentKey(segment As Double()) As String
        Dim first = Math.Round(segment(0), 5).ToString(CultureInfo.InvariantCulture) & "," & Math.Round(segment(1), 5).ToString(CultureInfo.InvariantCulture)
        Dim second = Math.Round(segment(2), 5).ToString(CultureInfo.InvariantCulture) & "," & Math.Round(segment(3), 5).ToString(CultureInfo.InvariantCulture)
        If String.CompareOrdinal(first, second) > 0 Then
            Dim cached = first
            first = second
            second = cached
        End If
        Return first & "|" & second
    End Function

    ''' <summary>
    ''' 3D roles that are drawn in plan by projecting the model from above.
    ''' </summary>
    Private Shared Function NeedsPlanFallback(role As StructureElement.typeObject) As Boolean
        Return role = StructureElement.typeObject.transitionSlabBeddingModel OrElse
            role = StructureElement.typeObject.transitionSlabSleeperModel OrElse
            role = StructureElement.typeObject.bridgeConeDesignEarthworkModel OrElse
            role = StructureElement.typeObject.bridgeConeDesignProtectionModel OrElse
            role = StructureElement.typeObject.bridgeConeDesignToeModel OrElse
            role = StructureElement.typeObject.bridgeConeDesignRiprapModel OrElse
            role = StructureElement.typeObject.bridgeConeDesignStairBodyModel OrElse
            role = StructureElement.typeObject.bridgeConeDesignStairRailingModel
    End Function

    ''' <summary>
    ''' True only for tagged entities whose role is a deck plan or deck slab plan outline.
    ''' </summary>
    Private Shared Function IsDeckPlanOutline(entity As DwgEntity) As Boolean
        Dim structureData As StructureElement = Nothing
        If Not BridgeTaggedEntityIndex.TryReadStructureData(entity, structureData) OrElse structureData Is Nothing Then Return False
        Return structureData.Name = StructureElement.typeObject.bridgeDeckPlan OrElse
            structureData.Name = StructureElement.typeObject.bridgeDeckSlabPlan
    End Function

    ''' <summary>
    ''' Unites the closed, valid, non-empty outlines of visible deck plan entities into one coverage
    ''' geometry. Outlines that fail to build are skipped. Nothing is returned when none remain or
    ''' the union fails, and IsCoveredByDeck then reports no entity as covered.
    ''' </summary>
    Private Shared Function CreateDeckCoverage(context As BridgeSectionContext) As NetTopologySuite.Geometries.Geometry
        Dim factory As New NetTopologySuite.Geometries.GeometryFactory()
        Dim polygons As New List(Of NetTopologySuite.Geometries.Geometry)()
        For Each entity In context.Record.Entities
            If Not IsActiveAndVisible(context.Drawing, entity) OrElse Not IsDeckPlanOutline(entity) Then Continue For
            Try
                Dim planPoints = PlanOutlinePoints(entity)
                Dim coordinates = planPoints.Select(Function(point) New NetTopologySuite.Geometries.Coordinate(point.X, point.Y)).ToList()
                ' A polygon ring needs at least four coordinates, with the last equal to the first
                ' in X and Y.
                If coordinates.Count < 4 OrElse Not coordinates(0).Equals2D(coordinates(coordinates.Count - 1)) Then Continue For
                Dim polygon = factory.CreatePolygon(coordinates.ToArray())
                If polygon.IsValid AndAlso polygon.Area > GeometryTolerance Then polygons.Add(polygon)
            Catch
            End Try
        Next
        If polygons.Count = 0 Then Return Nothing
        Try
            Return NetTopologySuite.Operation.Union.UnaryUnionOp.Union(polygons)
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Closed outlines are tested as polygons and open ones as line strings. The entity counts as
    ''' covered only if the coverage fully covers it; any error is treated as not covered.
    ''' </summary>
    Private Shared Function IsCoveredByDeck(entity As DwgEntity, coverage As NetTopologySuite.Geometries.Geometry) As Boolean
        If coverage Is Nothing OrElse entity Is Nothing Then Return False
        Try
            Dim planPoints = PlanOutlinePoints(entity)
            Dim coordinates = planPoints.Select(Function(point) New NetTopologySuite.Geometries.Coordinate(point.X, point.Y)).ToArray()
            If coordinates.Length < 2 Then Return False
            Dim geometry As NetTopologySuite.Geometries.Geometry
            If coordinates.Length >= 4 AndAlso coordinates(0).Equals2D(coordinates(coordinates.Length - 1)) Then
                geometry = coverage.Factory.CreatePolygon(coordinates)
            Else
                geometry = coverage.Factory.CreateLineString(coordinates)
            End If
            Return geometry.IsValid AndAlso coverage.Covers(geometry)
        Catch
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Element axis roles and bottom and pile contours are never drawn in plan. Beam contours,
    ''' monolith top contours and monolith hatches are drawn only when the deck does not cover them.
    ''' Every other role, including untagged entities, is drawn.
    ''' </summary>
    Private Shared Function ShouldIncludePlanEntity(role As StructureElement.typeObject, hasDeckOutline As Boolean) As Boolean
        Select Case role
            Case StructureElement.typeObject.axisTrajectoryPlacementBeams,
                 StructureElement.typeObject.axisBeam,
                 StructureElement.typeObject.axisNozzle,
                 StructureElement.typeObject.axisRigel,
                 StructureElement.typeObject.axisSubFermenters,
                 StructureElement.typeObject.axisRack,
                 StructureElement.typeObject.axisGrillage,
                 StructureElement.typeObject.axisIcecutter,
                 StructureElement.typeObject.axisPreparation,
                 StructureElement.typeObject.axisPile,
                 StructureElement.typeObject.axisLeftHand,
                 StructureElement.typeObject.axisRightHand,
                 StructureElement.typeObject.axisLeftPostcard,
                 StructureElement.typeObject.axisRightPostcard,
                 StructureElement.typeObject.axisCabinetWall,
                 StructureElement.typeObject.axisSiteMonolitBeams,
                 StructureElement.typeObject.axisSiteMonolitPillar,
                 StructureElement.typeObject.contourNozzleBottom,
                 StructureElement.typeObject.contourCabinetWallBottom,
                 StructureElement.typeObject.contourCabinetWallPlateBottom,
                 StructureElement.typeObject.counterGrillageBottom,
                 StructureElement.typeObject.counterLeftHandBottom,
                 StructureElement.typeObject.counterLeftHandCorniceBottom,
                 StructureElement.typeObject.counterRightHandBottom,
                 StructureElement.typeObject.counterRightHandCorniceBottom,
                 StructureElement.typeObject.counterLeftPostcardBottom,
                 StructureElement.typeObject.counterRightPostcardBottom,
                 StructureElement.typeObject.counterPileTop,
                 StructureElement.typeObject.counterPileBottom,
                 StructureElement.typeObject.counterRigelBottom,
                 StructureElement.typeObject.counterSubFermentersTop,
                 StructureElement.typeObject.counterSubFermentersBottom,
                 StructureElement.typeObject.counterRackTop,
                 StructureElement.typeObject.counterRackBottom,
                 StructureElement.typeObject.counterIcecutterBottom,
                 StructureElement.typeObject.counterPreparationBottom,
                 StructureElement.typeObject.counterSiteMonolitBeamsBottom,
                 StructureElement.typeObject.counterSiteMonolitPillarBottom,
                 StructureElement.typeObject.axisBridgeDeck,
                 StructureElement.typeObject.axisTransitionSlab
                Return False
            Case StructureElement.typeObject.counterTopBeam,
                 StructureElement.typeObject.counterBottomBeam,
                 StructureElement.typeObject.counterSiteMonolitBeamsTop,
                 StructureElement.typeObject.counterSiteMonolitPillarTop,
                 StructureElement.typeObject.hatchSiteMonolitBeams,
                 StructureElement.typeObject.hatchSiteMonolitPillar,
                 StructureElement.typeObject.beamPlanContour
                Return Not hasDeckOutline
            Case Else
                Return True
        End Select
    End Function

    ''' <summary>
    ''' Roles drawn in the axis style: the bridge axis and the support axes.
    ''' </summary>
    Private Shared Function IsAxisPlanRole(role As StructureElement.typeObject) As Boolean
        Return role = StructureElement.typeObject.axisBridge OrElse
            role = StructureElement.typeObject.axisPillar OrElse
            role = StructureElement.typeObject.axisPillarBeams
    End Function

    ''' <summary>
    ''' Roles whose clones form the plan's dimension geometry, which CapturePlanWidth measures.
    ''' </summary>
    Private Shared Function IsDimensionPlanRole(role As StructureElement.typeObject) As Boolean
        Return role = StructureElement.typeObject.boundaresBridge OrElse
            role = StructureElement.typeObject.bridgeDeckPlan OrElse
            role = StructureElement.typeObject.bridgeDeckSlabPlan OrElse
            role = StructureElement.typeObject.transitionSlabPlan
    End Function

    ''' <summary>
    ''' Проецирует 3D-элемент без исходного 2D-контура в видимый верхний контур листа плана.
    ''' </summary>
    ''' <param name="model">3D-элемент.</param>
    ''' <param name="drawing">Чертеж плана.</param>
    ''' <param name="transform">Трансформация листа.</param>
    ''' <param name="view">Вид плана.</param>
    ''' <param name="role">Тип элемента.</param>
    ''' <returns>Количество добавленных линий проекции.</returns>
    Private Shared Function AddTopProjection(model As DwgModel3DElement, drawing As Drawing, transform As Matrix,
        view As BridgeDrawingViewData, role As StructureElement.typeObject) As Integer

        ' Only models backed by an ImViewElement can produce a top view; any other model is an
        ' error.
        Dim imageElement = TryCast(model.Element, Topomatic.Visualization.ImViewElement)
        If imageElement Is Nothing Then Throw New InvalidOperationException("3D-элемент без 2D-контура не поддерживает вид сверху.")
        ' The top view is drawn into a temporary block with a unique name. Its entities are cloned
        ' into the active space, and the block is removed in Finally whether or not the projection
        ' succeeded.
        Dim block = drawing.Blocks.Add($"INFRA_TOP_{Guid.NewGuid():N}")
        Try
            If Not imageElement.GetView(Topomatic.Visualization.Model3DView.Top, block, model.Matrix, 1.0) Then
                Throw New InvalidOperationException("Не удалось построить обязательный вид сверху 3D-элемента без 2D-контура.")
            End If
            Dim count = 0
            ' Each projected entity is cloned with the plan transform and the role's style; an
            ' empty projection is treated as an error.
            For Each entity In block.Entities.ToArray()
                AddPlanClone(entity, drawing, transform, view, role)
                count += 1
            Next
            If count = 0 Then Throw New InvalidOperationException("Обязательный вид сверху 3D-элемента без 2D-контура пуст.")
            Return count
        Finally
            drawing.Blocks.Remove(block)
        End Try
    End Function

    Private Shared Sub AddFlattenedPlanEntities(sources As IEnumerable(Of DwgEntity), drawing As Drawing, transform As Matrix,
        view As BridgeDrawingViewData, role As StructureElement.typeObject, suppressSolidHatch As Boolean)

        ' The layout entities are owned here: they are materialised once, cloned into the drawing,
        ' and all disposed in Finally even when cloning fails. A Nothing sequence is treated as
        ' empty.
        Dim owned = If(sources, Enumerable.Empty(Of DwgEntity)()).ToArray()
        Try
            For Each source In owned
                If source Is Nothing Then Continue For
                Dim hatch = TryCast(source, DwgHatch)
                ' With suppressSolidHatch set, hatches whose pattern is SOLID, in any letter case,
                ' are skipped and not cloned.
                If suppressSolidHatch AndAlso hatch IsNot Nothing AndAlso String.Equals(hatch.PatternName, "SOLID", StringComparison.OrdinalIgnoreCase) Then Continue For
                AddPlanClone(source, drawing, transform, view, role)
            Next
        Finally
            For Each entity In owned
                If entity IsNot Nothing Then entity.Dispose()
            Next
        End Try
    End Sub

    ''' <summary>
    ''' Clones with the plan transform, styles the clone by role, and adds clones with dimension
    ''' roles to DimensionEntities.
    ''' </summary>
    Private Shared Sub AddPlanClone(source As DwgEntity, drawing As Drawing, transform As Matrix, view As BridgeDrawingViewData, role As StructureElement.typeObject)
        Dim entity = AddClone(source, drawing, transform, view.Entities)
        If entity Is Nothing Then Return
        ApplyPlanStyle(entity, drawing, role)
        If IsDimensionPlanRole(role) Then view.DimensionEntities.Add(entity)
    End Sub

    Private Shared Function AddClone(source As DwgEntity, drawing As Drawing, transform As Matrix, result As IList(Of DwgEntity)) As DwgEntity
        ' The clone is transformed and prepared for the target drawing before it is added. If any
        ' step throws, the clone is disposed and the exception passes on.
        Dim clone = CType(source.Clone(), DwgEntity)
        Try
            clone.Transform(transform)
            clone.Prepare(drawing)
            clone.Group = Nothing
            drawing.ActiveSpace.Add(clone)
            result.Add(clone)
            Return clone
        Catch
            clone.Dispose()
            Throw
        End Try
    End Function

    ''' <summary>
    ''' Styles are chosen in this order: hatches first, then axis roles with the dash-dot linetype,
    ''' then beam contours as secondary lines, and everything else as main contour.
    ''' </summary>
    Private Shared Sub ApplyPlanStyle(entity As DwgEntity, drawing As Drawing, role As StructureElement.typeObject)
        If TypeOf entity Is DwgHatch Then
            ApplyEntityStyle(entity, EnsureLayer(drawing, "ИССО-Ч_Штриховка", HatchColor, 13), HatchColor, 13)
        ElseIf IsAxisPlanRole(role) Then
            ApplyEntityStyle(entity, EnsureLayer(drawing, "ИССО-Ч_Оси", AxisColor, 13), AxisColor, 13)
            ApplyAxisLinetype(entity, drawing)
        ElseIf role = StructureElement.typeObject.beamPlanContour OrElse
               role = StructureElement.typeObject.counterTopBeam OrElse
               role = StructureElement.typeObject.counterBottomBeam Then
            ApplyEntityStyle(entity, EnsureLayer(drawing, "ИССО-Ч_Второстепенные", SecondaryColor, 18), SecondaryColor, 18)
        Else
            ApplyEntityStyle(entity, EnsureLayer(drawing, "ИССО-Ч_Контур", PrimaryColor, 35), PrimaryColor, 35)
        End If
    End Sub

    ''' <summary>
    ''' Назначает слой, цвет и вес линий элементам разреза по их типу.
    ''' </summary>
    ''' <param name="entity">Геометрический объект разреза.</param>
    ''' <param name="drawing">Чертеж разреза.</param>
    ''' <param name="geometryRole">Тип структурного элемента, если он определен.</param>
    ''' <param name="isSurface">True, если объект является линией поверхности.</param>
    Private Shared Sub ApplySectionStyle(entity As DwgEntity, drawing As Drawing, geometryRole As String, isSurface As Boolean)
        ' Surface lines get the project colour when their role is exactly "surface:project", and
        ' the earth colour otherwise.
        If isSurface Then
            Dim isProject = String.Equals(geometryRole, "surface:project", StringComparison.Ordinal)
            Dim layerName = If(isProject, "Проектная поверхность", "Поверхность земли")
            Dim surfaceLineColor = If(isProject, New CadColor(System.Drawing.Color.FromArgb(147, 83, 48)), SurfaceColor)
            ApplyEntityStyle(entity, EnsureLayer(drawing, "ИССО-Ч_" & layerName, surfaceLineColor, 13), surfaceLineColor, 13)
            Return
        End If
        ' Cut deck and beam elements, matched by substring in the role name in any letter case,
        ' are drawn heavier (50) than other cut elements (35).
        Dim weight = If(geometryRole IsNot Nothing AndAlso (geometryRole.IndexOf("bridgeDeck", StringComparison.OrdinalIgnoreCase) >= 0 OrElse geometryRole.IndexOf("modelBeam", StringComparison.OrdinalIgnoreCase) >= 0), 50, 35)
        ApplyEntityStyle(entity, EnsureLayer(drawing, "ИССО-Ч_Сечение", PrimaryColor, weight), PrimaryColor, weight)
    End Sub

    Private Shared Sub ApplyAxisStyle(entity As DwgEntity, drawing As Drawing)
        ApplyEntityStyle(entity, EnsureLayer(drawing, "ИССО-Ч_Оси", AxisColor, 13), AxisColor, 13)
        ApplyAxisLinetype(entity, drawing)
    End Sub

    ''' <summary>
    ''' Weights are integers cast to Lineweight, on the same scale as Lineweight.Weight035 for the
    ''' value 35.
    ''' </summary>
    Private Shared Sub ApplyEntityStyle(entity As DwgEntity, layer As DwgLayer, color As CadColor, weight As Integer)
        entity.Layer = layer
        entity.Color = color
        entity.Lineweight = CType(weight, Lineweight)
    End Sub

    ''' <summary>
    ''' Defines a repeating pattern of dash 4, gap 2, dot 0.5, gap 2, and FindEqualityOrCreate
    ''' reuses an equal linetype if the drawing has one. If this throws, the entity falls back to a
    ''' continuous line.
    ''' </summary>
    Private Shared Sub ApplyAxisLinetype(entity As DwgEntity, drawing As Drawing)
        Try
            Dim pattern As New LinetypePattern()
            pattern.Add().DashDotLength = 4.0
            pattern.Add().DashDotLength = -2.0
            pattern.Add().DashDotLength = 0.5
            pattern.Add().DashDotLength = -2.0
            entity.Linetype = drawing.Linetypes.FindEqualityOrCreate(pattern, "INFRA_DRAWING_AXIS", "Оси чертежей мостов")
            entity.LinetypeScale = 1.0
        Catch
            entity.Linetype = drawing.Linetypes.Continuous
        End Try
    End Sub

    ''' <summary>
    ''' The final coordinate pair is left out, as in the polyline built from the ring. The other
    ''' vertices are rounded to five decimals and sorted, so the same ring starting at another
    ''' vertex or running the other way gives the same key.
    ''' </summary>
    Private Shared Function ContourKey(ring As Double()) As String
        Dim values As New List(Of String)()
        For index = 0 To ring.Length - 3 Step 2
            values.Add(Math.Round(ring(index), 5).ToString(CultureInfo.InvariantCulture) & "," & Math.Round(ring(index + 1), 5).ToString(CultureInfo.InvariantCulture))
        Next
        values.Sort(StringComparer.Ordinal)
        Return String.Join("|", values)
    End Function

    ''' <summary>
    ''' Blank warnings are dropped, as are warnings whose lowercase text contains any of the four
    ''' listed fragments.
    ''' </summary>
    Private Shared Function IsMeaningfulDrawingWarning(value As String) As Boolean
        If String.IsNullOrWhiteSpace(value) Then Return False
        Dim normalized = value.ToLowerInvariant()
        Return normalized.IndexOf("скрыт", StringComparison.Ordinal) < 0 AndAlso
            normalized.IndexOf("неактив", StringComparison.Ordinal) < 0 AndAlso
            normalized.IndexOf("пунктир", StringComparison.Ordinal) < 0 AndAlso
            normalized.IndexOf("вид сверху", StringComparison.Ordinal) < 0
    End Function

    ''' <summary>
    ''' An existing layer with that name is reused, otherwise one is added. Either way it is made
    ''' visible, enabled and plottable and given the passed colour and weight, so a later call with
    ''' the same name overrides earlier settings.
    ''' </summary>
    Private Shared Function EnsureLayer(drawing As Drawing, name As String, color As CadColor, Optional weight As Integer = 18) As DwgLayer
        Dim layerName = If(String.IsNullOrWhiteSpace(name), "ИССО-Ч_Геометрия", name)
        Dim layer = If(drawing.Layers.Names.ContainsKey(layerName), drawing.Layers(layerName), drawing.Layers.Add(layerName))
        layer.Visible = True
        layer.Enable = True
        layer.Plottable = True
        layer.Color = color
        layer.Lineweight = CType(weight, Lineweight)
        Return layer
    End Function

    ''' <summary>
    ''' An entity passes when it is in the source drawing's active space, is visible and enabled,
    ''' and has either no layer or a visible, enabled layer.
    ''' </summary>
    Private Shared Function IsActiveAndVisible(sourceDrawing As Drawing, entity As DwgEntity) As Boolean
        If sourceDrawing Is Nothing OrElse entity Is Nothing OrElse sourceDrawing.ActiveSpace Is Nothing OrElse Not sourceDrawing.ActiveSpace.Entities.Contains(entity) OrElse
            Not entity.IsVisible OrElse Not entity.IsEnable Then Return False
        Return entity.Layer Is Nothing OrElse (entity.Layer.Visible AndAlso entity.Layer.Enable)
    End Function

    ''' <summary>
    ''' Merges the bounds of entities whose own bounds are usable. If none are usable,
    ''' BoundingBox2D.Empty is returned, and callers check the result with IsUsable.
    ''' </summary>
    Private Shared Function EntityBounds(entities As IEnumerable(Of DwgEntity)) As BoundingBox2D
        Dim result = BoundingBox2D.Empty
        Dim initialized As Boolean
        For Each entity In entities
            If entity Is Nothing Then Continue For
            Dim bounds = entity.Bounds
            If Not IsUsable(bounds) Then Continue For
            If Not initialized Then
                result = bounds
                initialized = True
            Else
                result = BoundingBox2D.CreateMerged(result, bounds)
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' Collects polyline vertices, plus line ends when includeLines is set, as X, Y and a third
    ''' value that copies Y; the anchors are ranked by that third value.
    ''' </summary>
    Private Shared Sub CaptureElevationAnchors(view As BridgeDrawingViewData, includeLines As Boolean, Optional entities As IEnumerable(Of DwgEntity) = Nothing)
        Dim points As New List(Of Double())()
        Dim source = If(entities, view.Entities)
        If includeLines Then
            For Each line In source.OfType(Of DwgLine)()
                points.Add(New Double() {line.StartPoint.X, line.StartPoint.Y, line.StartPoint.Y})
                points.Add(New Double() {line.EndPoint.X, line.EndPoint.Y, line.EndPoint.Y})
            Next
        End If
        For Each polyline In source.OfType(Of DwgPolyline)()
            For index = 0 To polyline.Count - 1
                Dim point = polyline.Item(index).Vertex
                points.Add(New Double() {point.X, point.Y, point.Y})
            Next
        Next
        If points.Count = 0 Then Return
        ' Fallback anchors at the highest point (category 10) and lowest point (category 11) are
        ' added only when no semantic anchor exists.
        If view.ElevationAnchors.Count = 0 Then
            AddElevationAnchor(view, points.OrderByDescending(Function(item) item(2)).First(), 10)
            AddElevationAnchor(view, points.OrderBy(Function(item) item(2)).First(), 11)
        End If
        ' Low and high anchors are picked from all anchors, semantic or fallback, and the flag
        ' tells PlaceViews to map them to paper.
        view.LowElevationAnchor = view.ElevationAnchors.OrderBy(Function(item) item(2)).First()
        view.HighElevationAnchor = view.ElevationAnchors.OrderByDescending(Function(item) item(2)).First()
        view.HasElevationAnchors = True
    End Sub

    ''' <summary>
    ''' Role names are matched as lowercase substrings. Deck and transition slab give their top
    ''' (category 1) and beams their bottom (2). Nozzle, rigel, rack, cabinet wall and monolith
    ''' pillar roles give their top (3), grillage and preparation their top (4). Other roles give no
    ''' anchor.
    ''' </summary>
    Private Shared Sub CaptureSemanticAnchor(view As BridgeDrawingViewData, geometryRole As String, entity As DwgEntity)
        Dim points = EntityPoints(entity)
        If points.Count = 0 OrElse String.IsNullOrWhiteSpace(geometryRole) Then Return
        Dim role = geometryRole.ToLowerInvariant()
        Dim candidate As Double() = Nothing
        Dim category = 0
        If role.Contains("bridgedeck") OrElse role.Contains("transitionslab") Then
            candidate = points.OrderByDescending(Function(item) item(2)).First()
            category = 1
        ElseIf role.Contains("modelbeam") OrElse role.Contains("counterbottombeam") Then
            candidate = points.OrderBy(Function(item) item(2)).First()
            category = 2
        ElseIf role.Contains("modelnozzle") OrElse role.Contains("modelrigel") OrElse
               role.Contains("modelrack") OrElse role.Contains("modelcabinetwall") OrElse
               role.Contains("modelsitemonolitpillar") Then
            candidate = points.OrderByDescending(Function(item) item(2)).First()
            category = 3
        ElseIf role.Contains("modelgrillage") OrElse role.Contains("modelpreparation") Then
            candidate = points.OrderByDescending(Function(item) item(2)).First()
            category = 4
        End If
        If candidate IsNot Nothing Then AddElevationAnchor(view, candidate, category)
    End Sub

    ''' <summary>
    ''' Keeps one anchor per category. A new candidate replaces the existing one when it is lower
    ''' for category 2, or higher for any other category.
    ''' </summary>
    Private Shared Sub AddElevationAnchor(view As BridgeDrawingViewData, candidate As Double(), Optional category As Integer = 0)
        If candidate Is Nothing Then Return
        Dim pointWithCategory = {candidate(0), candidate(1), candidate(2), CDbl(category)}
        Dim existing = view.ElevationAnchors.FirstOrDefault(Function(item) item.Length > 3 AndAlso CInt(item(3)) = category)
        If existing IsNot Nothing Then
            If (category = 2 AndAlso candidate(2) < existing(2)) OrElse (category <> 2 AndAlso candidate(2) > existing(2)) Then
                view.ElevationAnchors.Remove(existing)
                view.ElevationAnchors.Add(pointWithCategory)
            End If
            Return
        End If
        ' A category seen for the first time is added only if no anchor already sits within 1 cm
        ' in elevation. For example, a value of 12.005 is skipped next to an anchor at 12.000.
        If Not view.ElevationAnchors.Any(Function(item) Math.Abs(item(2) - candidate(2)) < 0.01) Then view.ElevationAnchors.Add(pointWithCategory)
    End Sub

    ''' <summary>
    ''' Groups beam section entities by source key, so each beam contributes one centre at the
    ''' middle of its combined bounds.
    ''' </summary>
    Private Shared Sub CollectBeamCenters(result As BridgeSectionBuildResult, view As BridgeDrawingViewData)
        Dim groups As New Dictionary(Of String, List(Of DwgEntity))(StringComparer.Ordinal)
        For Each pair In result.EntitySources
            Dim source = pair.Value
            If source Is Nothing OrElse Not String.Equals(source.GeometryRole, StructureElement.typeObject.modelBeam.ToString(),
                StringComparison.OrdinalIgnoreCase) Then Continue For
            Dim key = If(source.Key, String.Empty)
            Dim entities As List(Of DwgEntity) = Nothing
            If Not groups.TryGetValue(key, entities) Then
                entities = New List(Of DwgEntity)()
                groups.Add(key, entities)
            End If
            entities.Add(pair.Key)
        Next
        For Each entities As List(Of DwgEntity) In groups.Values
            Dim bounds = EntityBounds(entities)
            If IsUsable(bounds) Then view.FeatureModelX.Add((bounds.Left + bounds.Right) / 2.0)
        Next
        ' Centres are sorted, and any within 0.01 of the previously kept one are dropped: 1.000,
        ' 1.004 and 3.000 become 1.000 and 3.000.
        Dim ordered = view.FeatureModelX.OrderBy(Function(value) value).ToArray()
        view.FeatureModelX.Clear()
        For Each value In ordered
            If view.FeatureModelX.Count = 0 OrElse Math.Abs(value - view.FeatureModelX(view.FeatureModelX.Count - 1)) > 0.01 Then view.FeatureModelX.Add(value)
        Next
    End Sub

    ''' <summary>
    ''' Same point layout as CaptureElevationAnchors, for a single line or polyline; any other
    ''' entity type gives an empty list.
    ''' </summary>
    Private Shared Function EntityPoints(entity As DwgEntity) As List(Of Double())
        Dim items As New List(Of Double())()
        Dim line = TryCast(entity, DwgLine)
        If line IsNot Nothing Then
            items.Add(New Double() {line.StartPoint.X, line.StartPoint.Y, line.StartPoint.Y})
            items.Add(New Double() {line.EndPoint.X, line.EndPoint.Y, line.EndPoint.Y})
        End If
        Dim polyline = TryCast(entity, DwgPolyline)
        If polyline IsNot Nothing Then
            For index = 0 To polyline.Count - 1
                Dim point = polyline.Item(index).Vertex
                items.Add(New Double() {point.X, point.Y, point.Y})
            Next
        End If
        Return items
    End Function

    ''' <summary>
    ''' Usable bounds are finite, with width and height both above the tolerance, so geometry that
    ''' is perfectly flat in either direction does not count.
    ''' </summary>
    Private Shared Function IsUsable(bounds As BoundingBox2D) As Boolean
        Return Not bounds.IsInfinity AndAlso Not bounds.IsNan AndAlso
            Not Double.IsNaN(bounds.Width) AndAlso Not Double.IsInfinity(bounds.Width) AndAlso
            Not Double.IsNaN(bounds.Height) AndAlso Not Double.IsInfinity(bounds.Height) AndAlso
            bounds.Width > GeometryTolerance AndAlso bounds.Height > GeometryTolerance
    End Function

    Private Shared Sub PlaceViews(views As IList(Of BridgeDrawingViewData), sheet As BridgeDrawingSheetSpec)
        ' Placements hold five numbers per view, in view order: left, bottom, width and height of
        ' the area in paper millimetres, then the scale denominator.
        Dim placements = sheet.Placements
        For index = 0 To views.Count - 1
            Dim view = views(index)
            Dim offset = index * 5
            Dim scale = placements(offset + 4)
            ' Model units become paper millimetres through 1000 / denominator: at 1:200 the factor
            ' is 5, so a 40 m view spans 200 mm.
            Dim scaleFactor = 1000.0 / scale
            Dim scaledWidth = (view.Bounds.Width) * scaleFactor
            Dim scaledHeight = (view.Bounds.Height) * scaleFactor
            ' The scaled view is centred in its area: a 250 mm area at x = 18 holding a 200 mm
            ' view gives x = 18 + 25 = 43.
            Dim x = placements(offset) + (placements(offset + 2) - scaledWidth) / 2.0
            Dim y = placements(offset + 1) + (placements(offset + 3) - scaledHeight) / 2.0
            ' The transform moves the model lower-left corner to the origin, scales it, then
            ' shifts it to the paper position. Every marker below uses the same formula.
            Dim transform = Matrix.CreateTranslation(-view.Bounds.Left, -view.Bounds.Bottom, 0) * Matrix.CreateScale(scaleFactor, scaleFactor, 1) * Matrix.CreateTranslation(x, y, 0)
            For Each entity In view.Entities
                entity.Transform(transform)
            Next
            view.SupportPaperX.Clear()
            view.SupportPaperY.Clear()
            For Each supportX In view.SupportModelX
                view.SupportPaperX.Add(x + (supportX - view.Bounds.Left) * scaleFactor)
            Next
            view.FeaturePaperX.Clear()
            For Each featureX In view.FeatureModelX
                view.FeaturePaperX.Add(x + (featureX - view.Bounds.Left) * scaleFactor)
            Next
            For Each supportY In view.SupportModelY
                view.SupportPaperY.Add(y + (supportY - view.Bounds.Bottom) * scaleFactor)
            Next
            If view.HasElevationAnchors Then
                view.LowElevationPaperPoint = {x + (view.LowElevationAnchor(0) - view.Bounds.Left) * scaleFactor, y + (view.LowElevationAnchor(1) - view.Bounds.Bottom) * scaleFactor}
                view.HighElevationPaperPoint = {x + (view.HighElevationAnchor(0) - view.Bounds.Left) * scaleFactor, y + (view.HighElevationAnchor(1) - view.Bounds.Bottom) * scaleFactor}
            End If
            If view.WidthModelPoints IsNot Nothing Then
                view.WidthPaperPoints = {
                    x + (view.WidthModelPoints(0) - view.Bounds.Left) * scaleFactor, y + (view.WidthModelPoints(1) - view.Bounds.Bottom) * scaleFactor,
                    x + (view.WidthModelPoints(2) - view.Bounds.Left) * scaleFactor, y + (view.WidthModelPoints(3) - view.Bounds.Bottom) * scaleFactor}
            End If
            view.ElevationPaperPoints.Clear()
            For Each anchor In view.ElevationAnchors
                ' Elevation paper points keep the model elevation and category unscaled as their
                ' third and fourth values; a missing category becomes 0.
                view.ElevationPaperPoints.Add({x + (anchor(0) - view.Bounds.Left) * scaleFactor, y + (anchor(1) - view.Bounds.Bottom) * scaleFactor, anchor(2), If(anchor.Length > 3, anchor(3), 0.0)})
            Next
            view.ScaleDenominator = scale
            view.Placement = {placements(offset), placements(offset + 1), placements(offset + 2), placements(offset + 3)}
            ' Bounds and DimensionBounds are recomputed in paper units after the move, while
            ' OriginalBounds still holds the model box.
            view.Bounds = EntityBounds(view.Entities)
            view.DimensionBounds = EntityBounds(If(view.DimensionEntities.Count > 0, view.DimensionEntities, view.Entities))
        Next
    End Sub

    Private Shared Function CreateSheetSpec(views As IList(Of BridgeDrawingViewData), options As BridgeDrawingOptions) As BridgeDrawingSheetSpec
        Dim sizes As New List(Of Double)()
        For Each view In views
            ' Each view contributes its model width and height, each at least 0.01.
            sizes.Add(Math.Max(0.01, view.Bounds.Width))
            sizes.Add(Math.Max(0.01, view.Bounds.Height))
        Next
        ' With a fixed scale, every view is padded at the same denominator and placed by
        ' CreateFixedSheetSpec.
        If Not options.AutomaticScale Then
            Return CreateFixedSheetSpec(AddPaperPadding(sizes.ToArray(), Enumerable.Repeat(options.ScaleDenominator, views.Count).ToArray()), options)
        End If
        Dim geometrySizes = sizes.ToArray()
        ' With automatic scale, padding depends on the chosen denominators and the denominators
        ' depend on the padded sizes. Layout and padding therefore alternate, for at most 16
        ' rounds, until the padded sizes stop changing; the last sizes are used either way.
        For iteration = 0 To 15
            Dim temporarySheet = BridgeDrawingGeometry.CreateSheetSpec(
                geometrySizes, options.SheetWidth, options.SheetHeight, Margin, Gap).Placements
            Dim denominators(views.Count - 1) As Double
            For index = 0 To views.Count - 1
                denominators(index) = temporarySheet(index * 5 + 4)
            Next
            ' Padding is always added to the raw geometry sizes, not to the previous padded ones,
            ' so it never accumulates between rounds.
            Dim paddedSizes = AddPaperPadding(sizes.ToArray(), denominators)
            If geometrySizes.SequenceEqual(paddedSizes) Then Exit For
            geometrySizes = paddedSizes
        Next
        Return BridgeDrawingGeometry.CreateSheetSpec(
            geometrySizes, options.SheetWidth, options.SheetHeight, Margin, Gap)
    End Function

    ''' <summary>
    ''' Sizes are (width, height) pairs per view. Paper padding on both sides is converted to model
    ''' units at each view's own denominator.
    ''' </summary>
    Private Shared Function AddPaperPadding(geometrySizes As Double(), denominators As Double()) As Double()
        Dim result = CType(geometrySizes.Clone(), Double())
        For index = 0 To denominators.Length - 1
            result(index * 2) += 2.0 * HorizontalAnnotationPadding * denominators(index) / 1000.0
            result(index * 2 + 1) += 2.0 * VerticalAnnotationPadding * denominators(index) / 1000.0
        Next
        Return result
    End Function

    ''' <summary>
    ''' Every entity in the active space, frame and annotations included, must fit within the sheet
    ''' rectangle from (0, 0) to the sheet width and height.
    ''' </summary>
    Private Shared Sub ValidateSheetBounds(drawing As Drawing, sheet As BridgeDrawingSheetSpec)
        Dim bounds = EntityBounds(drawing.ActiveSpace.Entities)
        If Not IsUsable(bounds) OrElse bounds.Left < -GeometryTolerance OrElse bounds.Bottom < -GeometryTolerance OrElse
            bounds.Right > sheet.SheetWidth + GeometryTolerance OrElse bounds.Top > sheet.SheetHeight + GeometryTolerance Then
            Throw New InvalidOperationException("Оформление выходит за границы выбранного листа.")
        End If
    End Sub

    Private Shared Function CreateFixedSheetSpec(viewSizes As Double(), options As BridgeDrawingOptions) As BridgeDrawingSheetSpec
        ' Only two layouts are supported: one view filling the sheet inside the margins, or three
        ' stacked full-width rows.
        Dim viewCount = viewSizes.Length \ 2
        Dim areas As Double()
        Dim contentWidth = options.SheetWidth - 2.0 * Margin
        Dim contentHeight = options.SheetHeight - 2.0 * Margin
        If viewCount = 1 Then
            areas = {Margin, Margin, contentWidth, contentHeight}
        ElseIf viewCount = 3 Then
            ' Three rows share the content height after two gaps. A 297 mm sheet leaves 261 mm, so
            ' each row is (261 - 20) / 3 ≈ 80.33 mm. The first view goes at the top (y ≈ 198.67),
            ' the second in the middle and the third at the bottom margin.
            Dim rowHeight = (contentHeight - 2.0 * Gap) / 3.0
            areas = {Margin, Margin + 2.0 * (rowHeight + Gap), contentWidth, rowHeight,
                Margin, Margin + rowHeight + Gap, contentWidth, rowHeight,
                Margin, Margin, contentWidth, rowHeight}
        Else
            Throw New InvalidOperationException("Фиксированный масштаб не поддерживает эту компоновку.")
        End If
        Dim placements(viewCount * 5 - 1) As Double
        For index = 0 To viewCount - 1
            Dim width = viewSizes(index * 2) * 1000.0 / options.ScaleDenominator
            Dim height = viewSizes(index * 2 + 1) * 1000.0 / options.ScaleDenominator
            Dim areaOffset = index * 4
            ' A padded view larger than its area at the fixed scale stops the build; it is not
            ' shrunk.
            If width > areas(areaOffset + 2) OrElse height > areas(areaOffset + 3) Then
                Throw New InvalidOperationException($"Вид не помещается на листе в масштабе 1:{options.ScaleDenominator:0}.")
            End If
            Dim placementOffset = index * 5
            ' The placement is the padded view size centred in its area, and PlaceViews then
            ' centres the unpadded geometry inside it.
            placements(placementOffset) = areas(areaOffset) + (areas(areaOffset + 2) - width) / 2.0
            placements(placementOffset + 1) = areas(areaOffset + 1) + (areas(areaOffset + 3) - height) / 2.0
            placements(placementOffset + 2) = width
            placements(placementOffset + 3) = height
            placements(placementOffset + 4) = options.ScaleDenominator
        Next
        Return New BridgeDrawingSheetSpec(options.SheetWidth, options.SheetHeight, placements)
    End Function

    ''' <summary>
    ''' Формирует отрезки треугольников, пересекающихся с вертикальной плоскостью оси моста.
    ''' </summary>
    ''' <param name="axis">Ось моста в плановых координатах.</param>
    ''' <param name="startStation">Пикет начала оси.</param>
    ''' <param name="triangles">Трехмерные треугольники мировых координат.</param>
    ''' <returns>Сегменты в продольных координатах вида.</returns>
    Friend Shared Iterator Function SliceAlongAxis(
        axis As Double(),
        startStation As Double,
        triangles As IEnumerable(Of Double())) As IEnumerable(Of Double())

        ' stationOffset accumulates the lengths of the processed axis segments, so each segment's
        ' output starts at its own station.
        Dim stationOffset As Double
        For index = 0 To axis.Length - 4 Step 2
            Dim startX = axis(index)
            Dim startY = axis(index + 1)
            Dim deltaX = axis(index + 2) - startX
            Dim deltaY = axis(index + 3) - startY
            Dim segmentLength = Math.Sqrt(deltaX * deltaX + deltaY * deltaY)
            If segmentLength <= GeometryTolerance Then Continue For
            ' Here normalX and normalY are the unit direction along the segment, and tangentX and
            ' tangentY the horizontal perpendicular; the cutting plane is vertical through the
            ' segment.
            Dim normalX = deltaX / segmentLength
            Dim normalY = deltaY / segmentLength
            Dim tangentX = -normalY
            Dim tangentY = normalX
            ' Coplanar bookkeeping is reset for each axis segment, so edge parity is counted
            ' within one segment's plane only.
            Dim coplanarCounts As New Dictionary(Of String, Integer)(StringComparer.Ordinal)
            Dim coplanarSegments As New Dictionary(Of String, Double())(StringComparer.Ordinal)
            Dim coplanarTriangles As New HashSet(Of String)(StringComparer.Ordinal)
            For Each triangle In triangles
                If triangle Is Nothing OrElse triangle.Length <> 9 OrElse Not TriangleMayOverlapAxisSegment(triangle, startX, startY, axis(index + 2), axis(index + 3)) Then Continue For
                ' Triangles lying in the cutting plane contribute their edges instead of a
                ' crossing. A repeated triangle is skipped before its edges are counted, so it
                ' cannot cancel its own outline.
                If TriangleIsCoplanar(triangle, startX, startY, tangentX, tangentY) Then
                    If Not coplanarTriangles.Add(CoplanarTriangleKey(triangle, startX, startY, normalX, normalY)) Then Continue For
                    AddCoplanarLongitudinalEdge(triangle, 0, 3, startX, startY, normalX, normalY, segmentLength, startStation + stationOffset, coplanarCounts, coplanarSegments)
                    AddCoplanarLongitudinalEdge(triangle, 3, 6, startX, startY, normalX, normalY, segmentLength, startStation + stationOffset, coplanarCounts, coplanarSegments)
                    AddCoplanarLongitudinalEdge(triangle, 6, 0, startX, startY, normalX, normalY, segmentLength, startStation + stationOffset, coplanarCounts, coplanarSegments)
                    Continue For
                End If
                Dim intersections = PlaneIntersections(triangle, startX, startY, tangentX, tangentY)
                ' Only crossings with exactly two distinct points make a segment; a single
                ' touching vertex or three on-plane points are skipped.
                If intersections.Count <> 2 Then Continue For
                Dim first = intersections(0)
                Dim second = intersections(1)
                ' The crossing points are converted to positions along the segment, clipped to its
                ' length, and yielded as (station, elevation, station, elevation).
                Dim firstU = (first(0) - startX) * normalX + (first(1) - startY) * normalY
                Dim secondU = (second(0) - startX) * normalX + (second(1) - startY) * normalY
                Dim clipped = ClipLongitudinalSegment(firstU, first(2), secondU, second(2), segmentLength)
                If clipped Is Nothing Then Continue For
                Yield {startStation + stationOffset + clipped(0), clipped(1), startStation + stationOffset + clipped(2), clipped(3)}
            Next
            ' Once all triangles are processed, coplanar edges counted an odd number of times are
            ' yielded. Shared interior edges cancel in pairs, so only the outline remains.
            For Each pair In coplanarCounts
                If pair.Value Mod 2 = 1 Then Yield coplanarSegments(pair.Key)
            Next
            stationOffset += segmentLength
        Next
    End Function

End Class
