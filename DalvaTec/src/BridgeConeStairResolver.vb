' Turns a designed stair profile into concrete plan and elevation points on computed cone
' geometry. Resolve validates the parameters, fixes the upper anchor at a free point or at a
' station on the full finished crest, and picks a plan direction either by azimuth or by the
' outward crest normal. It then finds the run length and the lower end elevation. Crest data is
' first collapsed into a StairCrestMap: its raw rows stay index-aligned across the finished,
' source, collar and daylight lines, while rows that share a plan point merge into nodes with
' cumulative stations. Run lengths come from clipping the stair ray against boundary polylines and
' grid triangles, then requiring the resulting distance intervals to connect back to the anchor;
' support elevations come from barycentric interpolation in triangulated grids, with a terrain
' sampler as the last fallback.
Imports System.IO

''' <summary>
''' Разрешает проектный профиль лестницы в фактические точки оси и подошвы
''' по рассчитанной геометрии конуса.
''' </summary>
Friend NotInheritable Class BridgeConeStairResolver

    ''' <summary>
    ''' Shared absolute threshold for plan lengths, determinants, triangle areas, elevation deltas
    ''' and interval gaps. Barycentric and parametric range checks use a separate fixed slack of the
    ''' same size written inline.
    ''' </summary>
    Private Const Tolerance As Double = 0.00000001R
    ''' <summary>
    ''' Upper bound on raw rows in any crest, source or daylight line, and on the number of finished
    ''' surface grid rows when the crest is taken from them.
    ''' </summary>
    Private Const MaximumBoundaryPoints As Integer = 4096
    ''' <summary>
    ''' Upper bound on rows times columns of any grid checked by ValidateGrid.
    ''' </summary>
    Private Const MaximumGridPoints As Long = 1000000L
    ''' <summary>
    ''' Upper bound on triangles scanned along the stair ray, counted as two per grid cell.
    ''' </summary>
    Private Const MaximumCoverageTriangles As Long = 200000L

    ''' <summary>
    ''' The class holds only Shared members, so instances are blocked.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Runs the whole resolution in a fixed order: anchor, optional start elevation override, plan
    ''' direction, run length, end elevation, then the layout end override. Each step reads values
    ''' set by the earlier ones. coneGeometry may be Nothing only for a free-point anchor with a
    ''' fixed run, which is the only combination that never builds the crest map. terrain is
    ''' consulted only when no grid under the end point gives an elevation.
    ''' </summary>
    Friend Shared Function Resolve(
        stair As BridgeConeStairDesignParameters,
        coneGeometry As BridgeConeDesignGeometryResult,
        Optional terrain As BridgeConeTerrainSampler = Nothing) As BridgeConeStairResolvedProfile

        ' These nullable results stay empty unless a branch fills them: coneFoot only when the ray
        ' is intersected with the daylight line, endClearance only when the end elevation is
        ' derived from a surface plus clearance.
        Dim supportPoint As BridgeConeDesignPoint?
        Dim coneFoot As BridgeConeDesignPoint?
        Dim fullFoot As BridgeConeDesignPoint?
        Dim footSurfaceRequired As Boolean
        Dim endClearance As Double?
        Dim footHit As BridgeConeDesignPoint
        Dim finishedCoverageAllowance As Double
        Dim supportElevation As Double

        ' Validation happens first, so every mode combination below is one that
        ' ValidateDesignedProfile accepts. For example, a free point always arrives here with
        ' PlanAzimuth and FixedRun.
        ValidateDesignedProfile(stair)
        Dim profile As BridgeConeStairDesignedProfileParameters = stair.DesignedProfile
        Dim fullCrest As New List(Of BridgeConeDesignPoint)()
        Dim crestMap As StairCrestMap = Nothing
        ' For crest anchors, this is replaced by the clamped station. For a free point it becomes
        ' 0, since there is no crest to measure along.
        Dim anchorStation As Double = profile.CrestStation

        Dim anchor As BridgeConeDesignPoint
        Dim planDX As Double
        Dim planDY As Double
        Dim runLength As Double
        Dim x As Double
        Dim y As Double
        Dim endElevation As Double
        Dim endPoint As BridgeConeDesignPoint

        ' A free point takes its elevation from UpperWalkingElevation. A crest anchor instead
        ' inherits the Z interpolated along the finished crest.
        If profile.AnchorMode = BridgeConeStairAnchorMode.FreePoint Then
            anchor = New BridgeConeDesignPoint(profile.AnchorX, profile.AnchorY, profile.UpperWalkingElevation)
            anchorStation = 0.0R
        Else
            ' Pairs are required so that source, daylight and collar rows exist for the outward
            ' test and the coverage checks that follow.
            If coneGeometry Is Nothing Then Throw New ArgumentNullException(NameOf(coneGeometry))
            crestMap = BuildCrestMap(coneGeometry, True)
            fullCrest = crestMap.Points
            Dim crestLength As Double = PolylineLength(fullCrest)
            ' Overshooting the crest by more than Tolerance is an error. A smaller overshoot is
            ' clamped onto the end so that rounding does not reject a station placed exactly at
            ' the end.
            If profile.CrestStation > crestLength + Tolerance Then
                Throw New InvalidDataException("Положение лестницы выходит за полную бровку готовой поверхности.")
            End If
            ' Clamping to crestLength yields a station equal to the last node's station, because
            ' both sums add the same plan distances in the same order. ExactNodeIndex therefore
            ' matches that node.
            anchorStation = Math.Max(0.0R, Math.Min(crestLength, profile.CrestStation))
            anchor = PointAtStation(fullCrest, anchorStation)
        End If

        ' A layout start elevation replaces only Z. The plan position of the anchor is kept.
        If profile.Layout IsNot Nothing Then
            If profile.Layout.StartWalkingElevation.HasValue Then
                anchor = New BridgeConeDesignPoint(anchor.X, anchor.Y, profile.Layout.StartWalkingElevation.Value)
            End If
        End If

        ' Azimuth is measured from +X toward +Y. For example, 90 degrees gives the direction (0,
        ' 1), up to rounding in the cosine.
        If profile.DirectionMode = BridgeConeStairDirectionMode.PlanAzimuth Then
            Dim radians As Double = profile.PlanAzimuthDegrees * Math.PI / 180.0R
            planDX = Math.Cos(radians)
            planDY = Math.Sin(radians)
        Else
            ' A normal direction needs the crest map, which exists only for crest anchors.
            If crestMap Is Nothing Then Throw New InvalidDataException("Для наружной нормали требуется полная бровка конуса.")
            ' Rotating the unit tangent (tx, ty) to (ty, -tx) turns it 90 degrees clockwise in
            ' plan. For a tangent of (1, 0) this gives (0, -1). That may point inward, so the sign
            ' is settled by OutwardScore next.
            Dim tangent As Double() = TangentAtStation(fullCrest, anchorStation)
            planDX = tangent(1)
            planDY = -tangent(0)
            ' A negative score means the normal points opposite to the source-to-daylight
            ' direction of the slope, so both components are flipped.
            If OutwardScore(crestMap, anchorStation, anchor, planDX, planDY) < 0.0R Then
                planDX = -planDX
                planDY = -planDY
            End If
        End If

        ' Both non-fixed end modes need the first crossing of the stair ray with the daylight
        ' line. The resulting distance is the upper limit for the run.
        If profile.EndMode = BridgeConeStairEndMode.FixedRun Then
            runLength = profile.RunLength
        Else
            ' Daylight rows are deduplicated in plan here without merging them into nodes, because
            ' only the polyline is needed for the ray test.
            Dim fullDaylight As List(Of BridgeConeDesignPoint) =
                NormalizeBoundary(crestMap.DaylightRows, "Линия подошвы конуса")
            Dim coneFootDistance As Double = FirstRayIntersection(
                anchor,
                planDX,
                planDY,
                fullDaylight,
                footHit)
            ' footHit is set by FirstRayIntersection on success; on failure that call throws
            ' instead.
            coneFoot = footHit

            ' The stair runs exactly to the daylight crossing. The design grid must then cover the
            ' ray continuously from near the anchor to that distance.
            If profile.EndMode = BridgeConeStairEndMode.AutoConeFoot Then
                runLength = coneFootDistance
                ValidateConnectedCoverage(
                    coneGeometry.DesignGrid, anchor, planDX, planDY, runLength,
                    InitialCoverageAllowance(crestMap, anchorStation, anchor, planDX, planDY, runLength))
                supportPoint = footHit
                fullFoot = footHit
            Else
                ' The rise is measured from the daylight crossing's elevation. For example, a foot
                ' at Z 100 with a rise of 0.5 asks for an end at 100.5, which must stay below the
                ' anchor Z.
                Dim requestedFootElevation As Double = footHit.Z + profile.RiseAboveFoot
                If requestedFootElevation >= anchor.Z - Tolerance Then
                    Throw New InvalidDataException("Отметка окончания лестницы должна быть ниже верхней отметки.")
                End If

                ' The surface is searched at the end elevation minus the clearance. With a
                ' requested 100.5 and a clearance of 0.2, the run ends where the surface reaches
                ' 100.3.
                Dim requestedLevel As Double = requestedFootElevation - profile.EndClearance
                Dim surfaceGrid As List(Of List(Of BridgeConeDesignPoint))
                ' The finished surface is preferred. Without it, the design grid is used and the
                ' result records that a foot surface is still required.
                If coneGeometry.FinishedSurfaceGrid IsNot Nothing AndAlso coneGeometry.FinishedSurfaceGrid.Count > 0 Then
                    surfaceGrid = coneGeometry.FinishedSurfaceGrid
                Else
                    surfaceGrid = coneGeometry.DesignGrid
                    footSurfaceRequired = True
                    ' Only the design-grid fallback gets a coverage allowance, because that grid
                    ' starts at the source crest rather than at the finished crest the anchor lies
                    ' on. When the finished surface is used, the allowance stays 0.
                    finishedCoverageAllowance = InitialCoverageAllowance(
                        crestMap, anchorStation, anchor, planDX, planDY, coneFootDistance)
                End If

                ' The run is the farthest connected crossing of the requested level that lies
                ' short of the daylight crossing. The end point therefore sits on the surface at
                ' exactly requestedLevel.
                runLength = OutermostConnectedLevelCrossing(
                    surfaceGrid,
                    anchor,
                    planDX,
                    planDY,
                    coneFootDistance,
                    requestedLevel,
                    finishedCoverageAllowance)
                Dim surfacePoint As New BridgeConeDesignPoint(
                    anchor.X + planDX * runLength, anchor.Y + planDY * runLength, requestedLevel)
                supportPoint = surfacePoint
                fullFoot = surfacePoint
            End If
        End If

        ' The end plan point always lies on the resolved ray, whatever mode produced runLength.
        x = anchor.X + planDX * runLength
        y = anchor.Y + planDY * runLength

        ' For this mode the end elevation is the foot Z plus the rise, which equals requestedLevel
        ' plus the clearance from the branch above. Validation ensures the anchor is on the crest
        ' here, so coneFoot has a value.
        If profile.EndMode = BridgeConeStairEndMode.ElevationAboveConeFoot Then
            endElevation = coneFoot.Value.Z + profile.RiseAboveFoot
            endClearance = profile.EndClearance
        ElseIf profile.EndElevationMode = BridgeConeStairEndElevationMode.ExplicitWalkingElevation Then
            endElevation = profile.EndWalkingElevation
        Else
            ' For a fixed run, a layout end elevation is taken directly, so no support surface is
            ' needed under the end point.
            If profile.EndMode = BridgeConeStairEndMode.FixedRun AndAlso
               profile.Layout IsNot Nothing AndAlso
               profile.Layout.EndWalkingElevation.HasValue Then
                endElevation = profile.Layout.EndWalkingElevation.Value
            Else
                ' Only a fixed run reaches here without a support point. In auto foot mode the
                ' daylight hit is already the support.
                If Not supportPoint.HasValue Then
                    ' Lookup order is the finished surface grid, then the ground grid, then the
                    ' terrain sampler. The first hit wins.
                    If TryResolveSupportElevation(coneGeometry, terrain, x, y, supportElevation) Then
                        supportPoint = New BridgeConeDesignPoint(x, y, supportElevation)
                    Else
                        Throw New InvalidDataException("Не определена отметка основания в конце лестницы.")
                    End If
                End If
                fullFoot = supportPoint
                ' The walking end sits a clearance above the support. For example, support Z 98.0
                ' with a clearance of 0.15 gives 98.15.
                endElevation = supportPoint.Value.Z + profile.EndClearance
                endClearance = profile.EndClearance
            End If
        End If

        ' A layout end elevation overrides every mode above. The clearance is cleared because the
        ' end is no longer tied to a surface.
        If profile.Layout IsNot Nothing Then
            If profile.Layout.EndWalkingElevation.HasValue Then
                endElevation = profile.Layout.EndWalkingElevation.Value
                endClearance = Nothing
            End If
        End If

        ' The end point always takes the final endElevation, not the Z of the support or foot
        ' point.
        endPoint = New BridgeConeDesignPoint(x, y, endElevation)
        Return New BridgeConeStairResolvedProfile(
            anchor, planDX, planDY, runLength, endPoint, supportPoint,
            anchor.Z, endElevation, fullCrest, anchorStation, endClearance,
            coneFoot, fullFoot, footSurfaceRequired)
    End Function

    ''' <summary>
    ''' Returns the crest station of the nearest point on the finished crest polyline to the given
    ''' point, compared in plan only. The crest map is built without pairs, so only crest data has
    ''' to be present.
    ''' </summary>
    Friend Shared Function ProjectToFinishedCrest(
        geometry As BridgeConeDesignGeometryResult,
        point As BridgeConeDesignPoint) As Double

        If geometry Is Nothing Then Throw New ArgumentNullException(NameOf(geometry))
        Dim fullCrest As List(Of BridgeConeDesignPoint) = BuildCrestMap(geometry, False).Points
        ' Squared distances are compared to avoid a square root per segment. With the strict
        ' less-than, a tie keeps the earlier segment.
        Dim bestDistance As Double = Double.PositiveInfinity
        Dim bestStation As Double
        Dim traversed As Double

        ' Node points differ in plan from their neighbours, so lengthSquared is not zero and the
        ' division below is defined.
        For i As Integer = 0 To fullCrest.Count - 2
            Dim dx As Double = fullCrest(i + 1).X - fullCrest(i).X
            Dim dy As Double = fullCrest(i + 1).Y - fullCrest(i).Y
            Dim lengthSquared As Double = dx * dx + dy * dy
            ' The projection fraction is clamped to the segment. Points beyond a segment end snap
            ' to that end, which gives station 0 or the full crest length past the polyline's
            ' ends.
            Dim fraction As Double = Math.Max(0.0R, Math.Min(1.0R,
                ((point.X - fullCrest(i).X) * dx + (point.Y - fullCrest(i).Y) * dy) / lengthSquared))
            Dim closestX As Double = fullCrest(i).X + dx * fraction
            Dim closestY As Double = fullCrest(i).Y + dy * fraction
            Dim distance As Double = (point.X - closestX) ^ 2 + (point.Y - closestY) ^ 2
            If distance < bestDistance Then
                bestDistance = distance
                ' The station adds the plan length along the winning segment to the length of all
                ' earlier segments. For example, fraction 0.25 on a 4-unit third segment after 10
                ' units gives 11.
                bestStation = traversed + Math.Sqrt(lengthSquared) * fraction
            End If
            traversed += Math.Sqrt(lengthSquared)
        Next

        Return bestStation
    End Function

    ''' <summary>
    ''' Rejects null input, a missing designed profile and a manual assembly set alongside it, as
    ''' well as undefined enum values and non-finite numbers. It also rejects mode combinations that
    ''' Resolve cannot evaluate. Resolve calls it first, and it is callable from outside.
    ''' </summary>
    Friend Shared Sub ValidateDesignedProfile(stair As BridgeConeStairDesignParameters)
        If stair Is Nothing Then Throw New ArgumentNullException(NameOf(stair))
        Dim profile As BridgeConeStairDesignedProfileParameters = stair.DesignedProfile
        If profile Is Nothing Then
            Throw New InvalidDataException("Проектный профиль лестницы не задан.")
        End If
        If stair.Assembly IsNot Nothing Then
            Throw New InvalidDataException("Проектный профиль и ручная сборка лестницы не могут быть заданы одновременно.")
        End If

        ' Enum values are checked with IsDefined because a numeric cast can carry a value with no
        ' named member. Such a value would otherwise fall into an Else branch of Resolve.
        If Not [Enum].IsDefined(GetType(BridgeConeStairAnchorMode), profile.AnchorMode) OrElse
           Not [Enum].IsDefined(GetType(BridgeConeStairDirectionMode), profile.DirectionMode) OrElse
           Not [Enum].IsDefined(GetType(BridgeConeStairEndMode), profile.EndMode) OrElse
           Not [Enum].IsDefined(GetType(BridgeConeStairEndElevationMode), profile.EndElevationMode) OrElse
           Not [Enum].IsDefined(GetType(BridgeConeStairDesignedGenerationMode), profile.GenerationMode) Then
            Throw New InvalidDataException("Режим проектного профиля лестницы не задан.")
        End If

        ' These fields are checked for finiteness in every mode, even where Resolve never reads
        ' them, such as AnchorX for a crest anchor.
        RequireFiniteNonNegative(profile.CrestStation, "Положение на полной бровке")
        RequireFinite(profile.AnchorX, "Координата X начала лестницы")
        RequireFinite(profile.AnchorY, "Координата Y начала лестницы")
        RequireFinite(profile.UpperWalkingElevation, "Верхняя отметка лестницы")
        RequireFinite(profile.PlanAzimuthDegrees, "Азимут лестницы")
        RequireFinite(profile.RunLength, "Длина лестницы")
        RequireFiniteNonNegative(profile.EndClearance, "Зазор в конце лестницы")
        RequireFinite(profile.EndWalkingElevation, "Конечная отметка лестницы")
        RequireFinite(profile.AutomaticVerticalOffset, "Вертикальное смещение автоматического профиля")
        If profile.Layout IsNot Nothing Then
            If profile.Layout.StartWalkingElevation.HasValue Then
                RequireFinite(profile.Layout.StartWalkingElevation.Value, "Верхняя отметка редактируемого профиля")
            End If
            If profile.Layout.EndWalkingElevation.HasValue Then
                RequireFinite(profile.Layout.EndWalkingElevation.Value, "Нижняя отметка редактируемого профиля")
            End If
        End If

        ' Only this end mode reads RiseAboveFoot, so only here must it be positive. Zero would put
        ' the end level exactly at the daylight foot.
        If profile.EndMode = BridgeConeStairEndMode.ElevationAboveConeFoot Then
            If Not IsFinite(profile.RiseAboveFoot) OrElse profile.RiseAboveFoot <= 0.0R Then
                Throw New InvalidDataException("Подъём над подошвой должен быть положительным числом.")
            End If

            ' This mode needs the daylight line from the crest map and a surface-derived
            ' elevation, hence the fixed anchor and elevation modes.
            If profile.AnchorMode <> BridgeConeStairAnchorMode.FinishedCrest OrElse
               profile.EndElevationMode <> BridgeConeStairEndElevationMode.GroundPlusClearance Then
                Throw New InvalidDataException(
                    "Окончание выше подошвы доступно только для начала на бровке и отметки от поверхности.")
            End If
        End If

        ' A fixed run must be longer than Tolerance so that the end point differs from the anchor.
        If profile.EndMode = BridgeConeStairEndMode.FixedRun AndAlso
           profile.RunLength <= Tolerance Then
            Throw New InvalidDataException("Длина лестницы должна быть положительной.")
        End If

        ' A free point has no crest, so it can neither derive a normal nor intersect the daylight
        ' line. That leaves azimuth with a fixed run as the only valid combination.
        If profile.AnchorMode = BridgeConeStairAnchorMode.FreePoint Then
            If profile.DirectionMode <> BridgeConeStairDirectionMode.PlanAzimuth Then
                Throw New InvalidDataException("Для свободной точки требуется направление по азимуту.")
            End If
            If profile.EndMode <> BridgeConeStairEndMode.FixedRun Then
                Throw New InvalidDataException("Для свободной точки требуется фиксированная длина лестницы.")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the crest map in a fixed order: pick raw finished crest rows, optionally attach
    ''' index-aligned source, daylight and collar rows, then merge consecutive plan-duplicate crest
    ''' rows into nodes with stations. requirePairs False fills only FinishedRows, Nodes and Points.
    ''' </summary>
    Private Shared Function BuildCrestMap(
        geometry As BridgeConeDesignGeometryResult,
        requirePairs As Boolean) As StairCrestMap

        If geometry Is Nothing Then Throw New ArgumentNullException(NameOf(geometry))
        Dim rawFinishedCrest As New List(Of BridgeConeDesignPoint)()
        ' Source priority: an explicit finished crest, else the first point of every finished
        ' surface grid row, else the original crest.
        If geometry.FinishedCrest IsNot Nothing AndAlso geometry.FinishedCrest.Count > 0 Then
            rawFinishedCrest.AddRange(geometry.FinishedCrest)
        ElseIf geometry.FinishedSurfaceGrid IsNot Nothing AndAlso geometry.FinishedSurfaceGrid.Count > 0 Then
            ' Each grid row contributes one crest row, so the row count is capped before the rows
            ' are collected.
            If geometry.FinishedSurfaceGrid.Count > MaximumBoundaryPoints Then
                Throw New InvalidDataException("Полная бровка готовой поверхности превышает допустимый размер.")
            End If
            For Each row As List(Of BridgeConeDesignPoint) In geometry.FinishedSurfaceGrid
                If row Is Nothing OrElse row.Count = 0 Then
                    Throw New InvalidDataException("Готовая поверхность не содержит полной бровки.")
                End If
                rawFinishedCrest.Add(row(0))
            Next
        ElseIf geometry.Crest IsNot Nothing Then
            rawFinishedCrest.AddRange(geometry.Crest)
        End If
        ' Rejects fewer than two or more than MaximumBoundaryPoints rows, or any non-finite
        ' coordinate.
        ValidateRawRows(rawFinishedCrest, "Полная бровка готовой поверхности")

        Dim map As New StairCrestMap()
        map.FinishedRows.AddRange(rawFinishedCrest)
        If requirePairs Then
            ' Design grid rows pair one-to-one with finished crest rows, and each row's first
            ' point serves as the source crest row.
            If geometry.DesignGrid IsNot Nothing AndAlso geometry.DesignGrid.Count > 0 Then
                If geometry.DesignGrid.Count <> rawFinishedCrest.Count Then
                    Throw New InvalidDataException("Ряды расчётной поверхности не соответствуют полной бровке.")
                End If
                For Each row As List(Of BridgeConeDesignPoint) In geometry.DesignGrid
                    If row Is Nothing OrElse row.Count = 0 Then
                        Throw New InvalidDataException("Расчётная поверхность не содержит исходную бровку.")
                    End If
                    map.SourceRows.Add(row(0))
                Next
            ElseIf geometry.Crest IsNot Nothing Then
                map.SourceRows.AddRange(geometry.Crest)
            End If
            If geometry.Daylight IsNot Nothing Then
                map.DaylightRows.AddRange(geometry.Daylight)
            End If
            ' Source and daylight must match the raw crest count exactly, not the node count.
            ' Their indices are addressed through each node's raw row range.
            If map.SourceRows.Count <> rawFinishedCrest.Count OrElse
               map.DaylightRows.Count <> rawFinishedCrest.Count Then
                Throw New InvalidDataException("Исходная бровка и подошва не соответствуют полной готовой бровке.")
            End If
            ' The original crest becomes the collar only when it lines up row for row. Otherwise
            ' the source rows stand in as collar.
            If geometry.Crest IsNot Nothing AndAlso
               geometry.Crest.Count = rawFinishedCrest.Count Then
                map.CollarRows.AddRange(geometry.Crest)
            Else
                map.CollarRows.AddRange(map.SourceRows)
            End If
            ValidateRawRows(map.SourceRows, "Исходная бровка конуса")
            ValidateRawRows(map.DaylightRows, "Линия подошвы конуса")
            ValidateRawRows(map.CollarRows, "Исходная бровка конуса")
        End If

        Dim traversedStation As Double
        ' Consecutive rows with the same X and Y are vertical duplicates. They extend the previous
        ' node's LastRawRow instead of adding a node, and the station advances only by plan
        ' distance.
        For rowIndex As Integer = 0 To rawFinishedCrest.Count - 1
            Dim current As BridgeConeDesignPoint = rawFinishedCrest(rowIndex)
            If map.Nodes.Count > 0 AndAlso
               SamePlanPoint(map.Nodes(map.Nodes.Count - 1).Point, current) Then
                Dim previous As BridgeConeDesignPoint = map.Nodes(map.Nodes.Count - 1).Point
                ' Merged rows must agree in Z, since one node carries a single point. A true
                ' vertical step in the crest is rejected.
                If previous.Z <> current.Z Then
                    Throw New InvalidDataException("Совпадающие точки полной бровки имеют разные отметки.")
                End If
                map.Nodes(map.Nodes.Count - 1).LastRawRow = rowIndex
            Else
                If map.Nodes.Count > 0 Then
                    traversedStation += Distance2D(map.Nodes(map.Nodes.Count - 1).Point, current)
                End If
                map.Nodes.Add(New StairCrestNode(current, rowIndex, traversedStation))
            End If
        Next

        ' Fewer than two nodes means every row shares one plan point, so there is no crest length
        ' to measure stations on.
        If map.Nodes.Count < 2 Then
            Throw New InvalidDataException("Полная бровка готовой поверхности имеет нулевую длину в плане.")
        End If
        For Each node As StairCrestNode In map.Nodes
            map.Points.Add(node.Point)
        Next
        Return map
    End Function

    ''' <summary>
    ''' Shared check for raw boundary lists. It runs before any deduplication, so the size limits
    ''' apply to raw rows.
    ''' </summary>
    Private Shared Sub ValidateRawRows(rows As List(Of BridgeConeDesignPoint), caption As String)
        If rows Is Nothing OrElse rows.Count < 2 OrElse rows.Count > MaximumBoundaryPoints Then
            Throw New InvalidDataException(caption & " не задана или превышает допустимый размер.")
        End If
        For Each point As BridgeConeDesignPoint In rows
            If Not IsFinite(point.X) OrElse Not IsFinite(point.Y) OrElse Not IsFinite(point.Z) Then
                Throw New InvalidDataException(caption & " содержит недопустимые координаты.")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Drops consecutive plan duplicates that share a Z and rejects duplicates with different Z. It
    ''' returns a polyline whose neighbouring points differ in plan and which has at least two
    ''' points.
    ''' </summary>
    Private Shared Function NormalizeBoundary(
        source As List(Of BridgeConeDesignPoint),
        caption As String) As List(Of BridgeConeDesignPoint)

        ValidateRawRows(source, caption)
        Dim result As New List(Of BridgeConeDesignPoint)()
        For Each point As BridgeConeDesignPoint In source
            If result.Count > 0 AndAlso SamePlanPoint(result(result.Count - 1), point) Then
                If result(result.Count - 1).Z <> point.Z Then
                    Throw New InvalidDataException(caption & " содержит неоднозначную вертикальную пару.")
                End If
            Else
                result.Add(point)
            End If
        Next
        If result.Count < 2 Then
            Throw New InvalidDataException(caption & " имеет нулевую длину в плане.")
        End If
        Return result
    End Function

    ''' <summary>
    ''' Measures how well a candidate normal agrees with the local slope direction from source crest
    ''' to daylight. Resolve flips the normal on a negative value. A value that is zero or not
    ''' finite means the side cannot be told, so the method throws.
    ''' </summary>
    Private Shared Function OutwardScore(
        map As StairCrestMap,
        station As Double,
        anchor As BridgeConeDesignPoint,
        normalX As Double,
        normalY As Double) As Double

        Dim score As Double = Double.NegativeInfinity
        ' At a node, the unit source-to-daylight directions of all its merged raw rows are summed
        ' and renormalized. This is the only place vertical duplicates contribute more than once.
        Dim exactIndex As Integer = ExactNodeIndex(map, station)
        If exactIndex >= 0 Then
            Dim unitX As Double
            Dim unitY As Double
            For rawIndex As Integer = map.Nodes(exactIndex).FirstRawRow To map.Nodes(exactIndex).LastRawRow
                Dim pair As Double() = PairedDirection(map, rawIndex)
                unitX += pair(0)
                unitY += pair(1)
            Next
            Dim averaged As Double() = Unit(unitX, unitY)
            score = DirectionScore(averaged(0), averaged(1), normalX, normalY)
        Else
            Dim segmentIndex As Integer
            Dim fraction As Double
            ' Between nodes, source and daylight are interpolated across the segment's facing raw
            ' rows: the last raw row of the start node and the first raw row of the end node.
            LocateSegment(map, station, segmentIndex, fraction)
            Dim source As BridgeConeDesignPoint = Interpolate(
                map.SourceRows(map.Nodes(segmentIndex).LastRawRow),
                map.SourceRows(map.Nodes(segmentIndex + 1).FirstRawRow),
                fraction)
            Dim daylight As BridgeConeDesignPoint = Interpolate(
                map.DaylightRows(map.Nodes(segmentIndex).LastRawRow),
                map.DaylightRows(map.Nodes(segmentIndex + 1).FirstRawRow),
                fraction)
            score = DirectionScore(
                daylight.X - source.X, daylight.Y - source.Y, normalX, normalY)
        End If

        ' The near-zero limit here is tighter than Tolerance. Only an almost exactly perpendicular
        ' normal is rejected.
        If Not IsFinite(score) OrElse Math.Abs(score) <= 0.000000000001R Then
            Throw New InvalidDataException("Не удалось однозначно определить наружную сторону полной бровки.")
        End If
        Return score
    End Function

    ''' <summary>
    ''' Returns how far along the ray, starting at 0, the strip between the finished crest and the
    ''' collar covers the stair without a gap. It is capped to runLength, and callers use it as the
    ''' distance within which design-grid coverage may begin.
    ''' </summary>
    Private Shared Function InitialCoverageAllowance(
        map As StairCrestMap,
        station As Double,
        anchor As BridgeConeDesignPoint,
        directionX As Double,
        directionY As Double,
        runLength As Double) As Double

        Dim intervals As New List(Of Double())()
        Dim exactIndex As Integer = ExactNodeIndex(map, station)
        Dim uncoveredEnd As Double

        ' At a node, the strip is built from the quads to the neighbouring nodes plus a fan of
        ' triangles over the node's stacked raw rows. Between nodes, only the segment's own quad
        ' is used.
        If exactIndex >= 0 Then
            Dim node As StairCrestNode = map.Nodes(exactIndex)
            If exactIndex > 0 Then
                AddCollarQuad(intervals, map, map.Nodes(exactIndex - 1).LastRawRow,
                    node.FirstRawRow, anchor, directionX, directionY, runLength)
            End If
            ' Each triangle joins a row's finished point to two consecutive collar points. The
            ' stacked rows therefore form a fan around the node.
            For rowIndex As Integer = node.FirstRawRow To node.LastRawRow - 1
                AddTriangleInterval(intervals, anchor, directionX, directionY, runLength,
                    map.FinishedRows(rowIndex), map.CollarRows(rowIndex), map.CollarRows(rowIndex + 1))
            Next
            If exactIndex < map.Nodes.Count - 1 Then
                AddCollarQuad(intervals, map, node.LastRawRow,
                    map.Nodes(exactIndex + 1).FirstRawRow, anchor, directionX, directionY, runLength)
            End If
        Else
            Dim segmentIndex As Integer
            Dim fraction As Double
            LocateSegment(map, station, segmentIndex, fraction)
            AddCollarQuad(intervals, map, map.Nodes(segmentIndex).LastRawRow,
                map.Nodes(segmentIndex + 1).FirstRawRow, anchor, directionX, directionY, runLength)
        End If

        If intervals.Count = 0 Then Return 0.0R
        ' Intervals are sorted by start, and the merge stops at the first one that leaves a gap.
        ' For example, [0, 0.4], [0.3, 0.9] and [1.2, 2] give 0.9.
        intervals.Sort(Function(first, second) first(0).CompareTo(second(0)))
        uncoveredEnd = 0.0R
        For Each interval As Double() In intervals
            If interval(0) > uncoveredEnd + Tolerance Then Exit For
            uncoveredEnd = Math.Max(uncoveredEnd, interval(1))
        Next
        ' Nothing covering distance 0 yields 0, so the grid coverage that follows must then start
        ' at the anchor itself.
        Return Math.Max(0.0R, Math.Min(runLength, uncoveredEnd))
    End Function

    ''' <summary>
    ''' Splits the quad formed by two finished crest rows and their collar rows into two triangles
    ''' along the diagonal from footA to collarB. It adds each triangle's ray interval.
    ''' </summary>
    Private Shared Sub AddCollarQuad(
        intervals As List(Of Double()),
        map As StairCrestMap,
        firstRow As Integer,
        lastRow As Integer,
        anchor As BridgeConeDesignPoint,
        directionX As Double,
        directionY As Double,
        runLength As Double)

        Dim footA As BridgeConeDesignPoint = map.FinishedRows(firstRow)
        Dim footB As BridgeConeDesignPoint = map.FinishedRows(lastRow)
        Dim collarA As BridgeConeDesignPoint = map.CollarRows(firstRow)
        Dim collarB As BridgeConeDesignPoint = map.CollarRows(lastRow)
        AddTriangleInterval(intervals, anchor, directionX, directionY, runLength, footA, footB, collarB)
        AddTriangleInterval(intervals, anchor, directionX, directionY, runLength, footA, collarB, collarA)
    End Sub

    ''' <summary>
    ''' Unit plan direction from a row's source crest point to its daylight point. Unit throws if
    ''' the two coincide in plan.
    ''' </summary>
    Private Shared Function PairedDirection(map As StairCrestMap, rowIndex As Integer) As Double()
        Dim source As BridgeConeDesignPoint = map.SourceRows(rowIndex)
        Dim daylight As BridgeConeDesignPoint = map.DaylightRows(rowIndex)
        Return Unit(daylight.X - source.X, daylight.Y - source.Y)
    End Function

    ''' <summary>
    ''' Cosine of the angle between the normalized (x, y) and the normal. The normal is already
    ''' unit, so the result lies in [-1, 1].
    ''' </summary>
    Private Shared Function DirectionScore(x As Double, y As Double, normalX As Double, normalY As Double) As Double
        Dim value As Double() = Unit(x, y)
        Return normalX * value(0) + normalY * value(1)
    End Function

    ''' <summary>
    ''' Matches only on exact equality, so a station a rounding error off a node is treated as
    ''' inside a segment.
    ''' </summary>
    Private Shared Function ExactNodeIndex(map As StairCrestMap, station As Double) As Integer
        For i As Integer = 0 To map.Nodes.Count - 1
            If station = map.Nodes(i).Station Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Chooses the first segment whose end station lies beyond the station, or the last segment.
    ''' The fraction is clamped so that stations past the crest ends map onto the end nodes.
    ''' </summary>
    Private Shared Sub LocateSegment(map As StairCrestMap, station As Double, ByRef segmentIndex As Integer, ByRef fraction As Double)
        For i As Integer = 0 To map.Nodes.Count - 2
            Dim first As Double = map.Nodes(i).Station
            Dim last As Double = map.Nodes(i + 1).Station
            If station < last OrElse i = map.Nodes.Count - 2 Then
                segmentIndex = i
                fraction = Math.Max(0.0R, Math.Min(1.0R, (station - first) / (last - first)))
                Return
            End If
        Next
        Throw New InvalidDataException("Не удалось определить участок полной бровки.")
    End Sub

    ''' <summary>
    ''' Linear interpolation in all three coordinates. A fraction of 0 returns first's values and 1
    ''' returns last's.
    ''' </summary>
    Private Shared Function Interpolate(
        first As BridgeConeDesignPoint,
        last As BridgeConeDesignPoint,
        fraction As Double) As BridgeConeDesignPoint

        Return New BridgeConeDesignPoint(
            first.X + (last.X - first.X) * fraction,
            first.Y + (last.Y - first.Y) * fraction,
            first.Z + (last.Z - first.Z) * fraction)
    End Function

    ''' <summary>
    ''' Exact comparison; points a rounding error apart count as distinct.
    ''' </summary>
    Private Shared Function SamePlanPoint(first As BridgeConeDesignPoint, last As BridgeConeDesignPoint) As Boolean
        Return first.X = last.X AndAlso first.Y = last.Y
    End Function

    Private Shared Function PolylineLength(points As List(Of BridgeConeDesignPoint)) As Double
        Dim result As Double
        For i As Integer = 0 To points.Count - 2
            result += Distance2D(points(i), points(i + 1))
        Next
        Return result
    End Function

    ''' <summary>
    ''' Walks the polyline and interpolates X, Y and Z on the first segment whose end station
    ''' reaches the station. A station exactly on an interior vertex therefore resolves on the
    ''' earlier segment.
    ''' </summary>
    Private Shared Function PointAtStation(
        points As List(Of BridgeConeDesignPoint),
        station As Double) As BridgeConeDesignPoint

        Dim traversed As Double
        For i As Integer = 0 To points.Count - 2
            Dim length As Double = Distance2D(points(i), points(i + 1))
            If station <= traversed + length OrElse i = points.Count - 2 Then
                Dim fraction As Double = Math.Max(0.0R, Math.Min(1.0R, (station - traversed) / length))
                Return New BridgeConeDesignPoint(
                    points(i).X + (points(i + 1).X - points(i).X) * fraction,
                    points(i).Y + (points(i + 1).Y - points(i).Y) * fraction,
                    points(i).Z + (points(i + 1).Z - points(i).Z) * fraction)
            End If
            traversed += length
        Next
        ' Reached only for a polyline with fewer than two points; the last segment otherwise
        ' always returns inside the loop.
        Return points(points.Count - 1)
    End Function

    ''' <summary>
    ''' Returns the unit plan tangent at a station. Within Tolerance of an interior vertex it
    ''' returns the normalized sum of the two adjacent unit segment directions, which bisects the
    ''' corner. For example, a turn from +X to +Y gives about (0.707, 0.707).
    ''' </summary>
    Private Shared Function TangentAtStation(
        points As List(Of BridgeConeDesignPoint),
        station As Double) As Double()

        Dim traversed As Double
        For i As Integer = 0 To points.Count - 2
            Dim length As Double = Distance2D(points(i), points(i + 1))
            If i < points.Count - 2 AndAlso
               Math.Abs(station - (traversed + length)) <= Tolerance Then
                Dim previousX As Double = (points(i + 1).X - points(i).X) / length
                Dim previousY As Double = (points(i + 1).Y - points(i).Y) / length
                Dim nextLength As Double = Distance2D(points(i + 1), points(i + 2))
                Return Unit(
                    previousX + (points(i + 2).X - points(i + 1).X) / nextLength,
                    previousY + (points(i + 2).Y - points(i + 1).Y) / nextLength)
            End If
            ' Away from vertices the tangent is the current segment's unit direction. The last
            ' segment also absorbs any station beyond the end.
            If station <= traversed + length + Tolerance OrElse i = points.Count - 2 Then
                Return New Double() {
                    (points(i + 1).X - points(i).X) / length,
                    (points(i + 1).Y - points(i).Y) / length}
            End If
            traversed += length
        Next
        Throw New InvalidDataException("Не удалось определить касательную полной бровки.")
    End Function

    ''' <summary>
    ''' Normalizes a plan vector and throws on near-zero or non-finite length. The message names the
    ''' crest tangent, but the direction callers hit it too.
    ''' </summary>
    Private Shared Function Unit(x As Double, y As Double) As Double()
        Dim length As Double = Math.Sqrt(x * x + y * y)
        If Not IsFinite(length) OrElse length <= Tolerance Then
            Throw New InvalidDataException("Касательная полной бровки вырождена.")
        End If
        Return New Double() {x / length, y / length}
    End Function

    ''' <summary>
    ''' Returns the point nearest to anchor in plan, compared by squared distance. On a tie the
    ''' earlier point is kept.
    ''' </summary>
    Private Shared Function ClosestPoint(
        points As List(Of BridgeConeDesignPoint),
        anchor As BridgeConeDesignPoint) As BridgeConeDesignPoint

        Dim best As BridgeConeDesignPoint = points(0)
        Dim bestDistance As Double = Double.PositiveInfinity
        For Each current As BridgeConeDesignPoint In points
            Dim distance As Double = (current.X - anchor.X) ^ 2 + (current.Y - anchor.Y) ^ 2
            If distance < bestDistance Then
                bestDistance = distance
                best = current
            End If
        Next
        Return best
    End Function

    ''' <summary>
    ''' Intersects the ray anchor + t * direction with each segment of the boundary by solving for t
    ''' (rayDistance) and the segment parameter u (segmentPosition) with 2D cross products. It keeps
    ''' the smallest t and returns it, and hit receives the ray point with Z interpolated along that
    ''' segment.
    ''' </summary>
    Private Shared Function FirstRayIntersection(
        anchor As BridgeConeDesignPoint,
        directionX As Double,
        directionY As Double,
        boundary As List(Of BridgeConeDesignPoint),
        ByRef hit As BridgeConeDesignPoint) As Double

        Dim bestDistance As Double = Double.PositiveInfinity
        For i As Integer = 0 To boundary.Count - 2
            Dim segmentX As Double = boundary(i + 1).X - boundary(i).X
            Dim segmentY As Double = boundary(i + 1).Y - boundary(i).Y
            Dim determinant As Double = Cross(directionX, directionY, segmentX, segmentY)
            ' Segments parallel to the ray in plan are skipped, so a boundary running along the
            ' stair line never counts as a crossing.
            If Math.Abs(determinant) <= Tolerance Then Continue For

            Dim offsetX As Double = boundary(i).X - anchor.X
            Dim offsetY As Double = boundary(i).Y - anchor.Y
            ' Worked case: anchor (0, 0), direction (1, 0), segment (5, -1) to (5, 1) with Z 10 to
            ' 12. The determinant is 2, t = 10 / 2 = 5 and u = 1 / 2 = 0.5, so the hit is (5, 0)
            ' at Z 11.
            Dim rayDistance As Double = Cross(offsetX, offsetY, segmentX, segmentY) / determinant
            Dim segmentPosition As Double = Cross(offsetX, offsetY, directionX, directionY) / determinant
            ' Crossings at or behind the anchor are ignored, so a boundary passing through the
            ' anchor is not picked. u gets a small slack so that hits at segment joints are not
            ' lost.
            If rayDistance <= Tolerance OrElse segmentPosition < -0.00000001R OrElse segmentPosition > 1.00000001R Then Continue For
            If rayDistance < bestDistance Then
                bestDistance = rayDistance
                Dim fraction As Double = Math.Max(0.0R, Math.Min(1.0R, segmentPosition))
                hit = New BridgeConeDesignPoint(
                    anchor.X + directionX * rayDistance,
                    anchor.Y + directionY * rayDistance,
                    boundary(i).Z + (boundary(i + 1).Z - boundary(i).Z) * fraction)
            End If
        Next
        ' Throws only when no segment crossed the ray ahead of the anchor.
        If Double.IsPositiveInfinity(bestDistance) Then
            Throw New InvalidDataException("Направление лестницы не пересекает линию подошвы конуса.")
        End If
        Return bestDistance
    End Function

    ''' <summary>
    ''' Finds the farthest point along the ray, short of the cone foot, at which the triangulated
    ''' grid reaches targetElevation. Only the part of the surface joined to the anchor without gaps
    ''' counts. Each grid cell is split on its row,column to row+1,column+1 diagonal, the same split
    ''' TryValidatedGridElevation uses.
    ''' </summary>
    Private Shared Function OutermostConnectedLevelCrossing(
        grid As List(Of List(Of BridgeConeDesignPoint)),
        anchor As BridgeConeDesignPoint,
        directionX As Double,
        directionY As Double,
        coneFootDistance As Double,
        targetElevation As Double,
        initialCoverageAllowance As Double) As Double

        Dim candidate As Double
        ValidateGrid(grid, "Готовая поверхность для окончания лестницы")
        ' Two triangles per cell are counted before any clipping work, so large grids are rejected
        ' before the nested loops run.
        If 2L * (grid.Count - 1) * (grid(0).Count - 1) > MaximumCoverageTriangles Then
            Throw New InvalidDataException(
                "Поверхность окончания лестницы превышает лимит 200 000 треугольников.")
        End If

        Dim spans As New List(Of SurfaceRaySpan)()
        Dim coveredEnd As Double
        Dim bestDistance As Double
        For rowIndex As Integer = 0 To grid.Count - 2
            For columnIndex As Integer = 0 To grid(rowIndex).Count - 2
                AddSurfaceRaySpan(
                    spans,
                    anchor,
                    directionX,
                    directionY,
                    coneFootDistance,
                    grid(rowIndex)(columnIndex),
                    grid(rowIndex + 1)(columnIndex),
                    grid(rowIndex + 1)(columnIndex + 1))
                AddSurfaceRaySpan(
                    spans,
                    anchor,
                    directionX,
                    directionY,
                    coneFootDistance,
                    grid(rowIndex)(columnIndex),
                    grid(rowIndex + 1)(columnIndex + 1),
                    grid(rowIndex)(columnIndex + 1))
            Next
        Next

        If spans.Count = 0 Then
            Throw New InvalidDataException("Готовая поверхность не покрывает направление лестницы.")
        End If
        ' Spans are sorted by start distance, then by end distance, so the walk below can extend
        ' coverage in one pass.
        spans.Sort(
            Function(first, second)
                Dim byStart As Integer = first.StartDistance.CompareTo(second.StartDistance)
                If byStart <> 0 Then Return byStart
                Return first.EndDistance.CompareTo(second.EndDistance)
            End Function)

        ' The nearest span must begin at the anchor or inside the allowance. Otherwise the stair
        ' would start over a hole in the surface.
        If spans(0).StartDistance > initialCoverageAllowance + Tolerance Then
            Throw New InvalidDataException("Между началом лестницы и готовой поверхностью есть разрыв.")
        End If

        coveredEnd = spans(0).EndDistance
        bestDistance = Double.NegativeInfinity
        For Each span As SurfaceRaySpan In spans
            ' The walk stops at the first gap. Crossings on surface pieces beyond that gap are
            ' never considered, even if they lie farther out.
            If span.StartDistance > coveredEnd + Tolerance Then Exit For
            coveredEnd = Math.Max(coveredEnd, span.EndDistance)
            ' Candidates must lie strictly inside (0, coneFootDistance) with Tolerance margins.
            ' Taking the maximum picks the outermost crossing when the surface passes the level
            ' several times.
            If TryLevelCrossing(span, targetElevation, candidate) AndAlso
               candidate > Tolerance AndAlso
               candidate < coneFootDistance - Tolerance Then
                bestDistance = Math.Max(bestDistance, candidate)
            End If
        Next

        If Double.IsNegativeInfinity(bestDistance) Then
            Throw New InvalidDataException(
                "На связной готовой поверхности не найдена отметка окончания выше подошвы.")
        End If
        Return bestDistance
    End Function

    ''' <summary>
    ''' Clips the ray to one triangle and records the distance range with the surface elevations at
    ''' both ends. Each edge gives a linear inside test offset + slope * t &gt;= 0, so edges with
    ''' positive slope raise the start and edges with negative slope lower the end. The range is
    ''' also capped to [0, maximumDistance].
    ''' </summary>
    Private Shared Sub AddSurfaceRaySpan(
        spans As List(Of SurfaceRaySpan),
        anchor As BridgeConeDesignPoint,
        directionX As Double,
        directionY As Double,
        maximumDistance As Double,
        a As BridgeConeDesignPoint,
        b As BridgeConeDesignPoint,
        c As BridgeConeDesignPoint)

        Dim firstElevation As Double
        Dim lastElevation As Double
        Dim area As Double = Cross(
            b.X - a.X, b.Y - a.Y, c.X - a.X, c.Y - a.Y)
        If Math.Abs(area) <= Tolerance Then Return

        ' The sign makes the inside of the triangle positive for either vertex winding, so the
        ' same half-plane test works for clockwise and counterclockwise triangles.
        Dim sign As Double = If(area > 0.0R, 1.0R, -1.0R)
        Dim first As Double = 0.0R
        Dim last As Double = maximumDistance
        Dim vertices As BridgeConeDesignPoint() = {a, b, c}
        For edge As Integer = 0 To 2
            Dim startVertex As BridgeConeDesignPoint = vertices(edge)
            Dim endVertex As BridgeConeDesignPoint = vertices((edge + 1) Mod 3)
            Dim edgeX As Double = endVertex.X - startVertex.X
            Dim edgeY As Double = endVertex.Y - startVertex.Y
            Dim offset As Double = sign * Cross(
                edgeX, edgeY, anchor.X - startVertex.X, anchor.Y - startVertex.Y)
            Dim slope As Double = sign * Cross(edgeX, edgeY, directionX, directionY)
            ' An edge parallel to the ray leaves t unconstrained. The whole ray is outside only
            ' when the anchor lies beyond that edge by more than the slack.
            If Math.Abs(slope) <= Tolerance Then
                If offset < -0.00000001R Then Return
                Continue For
            End If
            Dim boundary As Double = -offset / slope
            If slope > 0.0R Then
                first = Math.Max(first, boundary)
            Else
                last = Math.Min(last, boundary)
            End If
            If last < first - Tolerance Then Return
        Next

        first = Math.Max(0.0R, first)
        last = Math.Min(maximumDistance, last)
        ' Spans that shrink to a point are dropped, so a ray that only grazes a vertex adds
        ' nothing.
        If last - first <= Tolerance Then Return

        ' Both ends lie on the triangle's boundary, so barycentric checks with slack normally
        ' succeed there. A span is added only when both elevations are found.
        If TryTriangleElevation(
            a, b, c, anchor.X + directionX * first, anchor.Y + directionY * first,
            firstElevation) AndAlso
           TryTriangleElevation(
            a, b, c, anchor.X + directionX * last, anchor.Y + directionY * last,
            lastElevation) Then
            spans.Add(New SurfaceRaySpan(first, last, firstElevation, lastElevation))
        End If
    End Sub

    ''' <summary>
    ''' Places targetElevation linearly within a span. For example, a span from 2 to 4 with
    ''' elevations 101 to 99 and a target of 100.3 gives a fraction of 0.35 and a distance of 2.7.
    ''' </summary>
    Private Shared Function TryLevelCrossing(
        span As SurfaceRaySpan,
        targetElevation As Double,
        ByRef distance As Double) As Boolean

        Dim elevationDelta As Double = span.EndElevation - span.StartElevation
        ' A flat span at the target level reports its far end, which favors the outermost distance
        ' the caller maximizes.
        If Math.Abs(elevationDelta) <= Tolerance Then
            If Math.Abs(span.StartElevation - targetElevation) > Tolerance Then Return False
            distance = span.EndDistance
            Return True
        End If

        Dim fraction As Double = (targetElevation - span.StartElevation) / elevationDelta
        ' A small slack lets a target exactly at a span end match even after rounding, and the
        ' fraction is then clamped.
        If fraction < -0.00000001R OrElse fraction > 1.00000001R Then Return False
        fraction = Math.Max(0.0R, Math.Min(1.0R, fraction))
        distance = span.StartDistance + (span.EndDistance - span.StartDistance) * fraction
        Return IsFinite(distance)
    End Function

    ''' <summary>
    ''' Requires the design grid's triangles to cover the ray continuously over [0, runLength].
    ''' Coverage may start no farther out than the allowance and must reach runLength. Unlike the
    ''' level search, any gap between intervals is an error here.
    ''' </summary>
    Private Shared Sub ValidateConnectedCoverage(
        grid As List(Of List(Of BridgeConeDesignPoint)),
        anchor As BridgeConeDesignPoint,
        directionX As Double,
        directionY As Double,
        runLength As Double,
        initialCoverageAllowance As Double)

        ValidateGrid(grid, "Расчётная поверхность конуса")
        If 2L * (grid.Count - 1) * (grid(0).Count - 1) > MaximumCoverageTriangles Then
            Throw New InvalidDataException("Расчётная поверхность лестницы превышает лимит 200 000 треугольников покрытия.")
        End If

        Dim intervals As New List(Of Double())()
        For rowIndex As Integer = 0 To grid.Count - 2
            For columnIndex As Integer = 0 To grid(rowIndex).Count - 2
                AddTriangleInterval(intervals, anchor, directionX, directionY, runLength,
                    grid(rowIndex)(columnIndex),
                    grid(rowIndex + 1)(columnIndex),
                    grid(rowIndex + 1)(columnIndex + 1))
                AddTriangleInterval(intervals, anchor, directionX, directionY, runLength,
                    grid(rowIndex)(columnIndex),
                    grid(rowIndex + 1)(columnIndex + 1),
                    grid(rowIndex)(columnIndex + 1))
            Next
        Next
        If intervals.Count = 0 Then
            Throw New InvalidDataException("Расчётная поверхность не покрывает направление лестницы.")
        End If
        intervals.Sort(Function(first, second) first(0).CompareTo(second(0)))

        ' After sorting, the first interval's start is the earliest covered distance. It is
        ' compared against the allowance only after the gap scan.
        Dim coveredStart As Double = intervals(0)(0)
        Dim coveredEnd As Double = intervals(0)(1)
        For i As Integer = 1 To intervals.Count - 1
            If intervals(i)(0) > coveredEnd + Tolerance Then
                Throw New InvalidDataException("Расчётная поверхность имеет разрыв вдоль лестницы.")
            End If
            coveredEnd = Math.Max(coveredEnd, intervals(i)(1))
        Next
        If coveredStart > initialCoverageAllowance + Tolerance Then
            Throw New InvalidDataException("Между готовой и исходной бровками отсутствует локальное покрытие лестницы.")
        End If
        If coveredEnd < runLength - Tolerance Then
            Throw New InvalidDataException("Расчётная поверхность не достигает подошвы лестницы.")
        End If
    End Sub

    ''' <summary>
    ''' Adds the parameter range where the ray lies inside one triangle, clipped to [0, runLength].
    ''' It uses the same half-plane clipping as AddSurfaceRaySpan, but widens the triangle by the
    ''' slack and keeps zero-length contacts. Touching triangles therefore still chain into one
    ''' coverage run.
    ''' </summary>
    Private Shared Sub AddTriangleInterval(
        intervals As List(Of Double()),
        anchor As BridgeConeDesignPoint,
        directionX As Double,
        directionY As Double,
        runLength As Double,
        a As BridgeConeDesignPoint,
        b As BridgeConeDesignPoint,
        c As BridgeConeDesignPoint)

        Dim area As Double = Cross(
            b.X - a.X, b.Y - a.Y, c.X - a.X, c.Y - a.Y)
        If Math.Abs(area) <= Tolerance Then Return

        Dim sign As Double = If(area > 0.0R, 1.0R, -1.0R)
        Dim first As Double = 0.0R
        Dim last As Double = runLength
        Dim vertices As BridgeConeDesignPoint() = {a, b, c}
        For edge As Integer = 0 To 2
            Dim startVertex As BridgeConeDesignPoint = vertices(edge)
            Dim endVertex As BridgeConeDesignPoint = vertices((edge + 1) Mod 3)
            Dim edgeX As Double = endVertex.X - startVertex.X
            Dim edgeY As Double = endVertex.Y - startVertex.Y
            Dim offset As Double = sign * Cross(
                edgeX, edgeY, anchor.X - startVertex.X, anchor.Y - startVertex.Y)
            Dim slope As Double = sign * Cross(edgeX, edgeY, directionX, directionY)
            If Math.Abs(slope) <= Tolerance Then
                If offset < -0.00000001R Then Return
                Continue For
            End If
            ' Solving offset + slope * t = -slack instead of 0 lets points just outside an edge
            ' count as inside.
            Dim crossing As Double = (-0.00000001R - offset) / slope
            If slope > 0.0R Then
                first = Math.Max(first, crossing)
            Else
                last = Math.Min(last, crossing)
            End If
            If last < first - Tolerance Then Return
        Next

        first = Math.Max(0.0R, first)
        last = Math.Min(runLength, last)
        ' Intervals of zero length are kept, unlike in AddSurfaceRaySpan, so a single touching
        ' point can bridge two neighbouring intervals.
        If last >= first - Tolerance Then
            intervals.Add(New Double() {first, last})
        End If
    End Sub

    ''' <summary>
    ''' Requires at least two rows and two columns, the same column count in every row, at most
    ''' MaximumGridPoints nodes and finite coordinates. Grid scans in this class index row + 1 and
    ''' column + 1 on that basis.
    ''' </summary>
    Private Shared Sub ValidateGrid(
        grid As List(Of List(Of BridgeConeDesignPoint)),
        caption As String)

        If grid Is Nothing OrElse grid.Count < 2 OrElse grid(0) Is Nothing OrElse grid(0).Count < 2 Then
            Throw New InvalidDataException(caption & " недостаточна.")
        End If
        Dim columnCount As Integer = grid(0).Count
        ' Both factors are widened to Long before multiplying so that the product cannot overflow
        ' Integer.
        If CLng(grid.Count) * CLng(columnCount) > MaximumGridPoints Then
            Throw New InvalidDataException(caption & " превышает допустимый размер.")
        End If
        For Each row As List(Of BridgeConeDesignPoint) In grid
            If row Is Nothing OrElse row.Count <> columnCount Then
                Throw New InvalidDataException(caption & " должна быть прямоугольной сеткой.")
            End If
            For Each point As BridgeConeDesignPoint In row
                If Not IsFinite(point.X) OrElse Not IsFinite(point.Y) OrElse Not IsFinite(point.Z) Then
                    Throw New InvalidDataException(caption & " содержит недопустимые координаты.")
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Tries the finished surface grid, then the ground grid, then the terrain sampler, and returns
    ''' the first elevation found. A malformed grid throws from validation rather than being
    ''' skipped. A terrain result that is not finite also throws.
    ''' </summary>
    Private Shared Function TryResolveSupportElevation(
        geometry As BridgeConeDesignGeometryResult,
        terrain As BridgeConeTerrainSampler,
        x As Double,
        y As Double,
        ByRef elevation As Double) As Boolean

        If geometry IsNot Nothing Then
            If TryGridElevation(geometry.FinishedSurfaceGrid, x, y, elevation) Then Return True
            If TryGridElevation(geometry.GroundGrid, x, y, elevation) Then Return True
        End If
        ' The sampler is called as a function taking x, y and a ByRef elevation. It returning
        ' False leaves the support unresolved.
        If terrain Is Nothing OrElse Not terrain(x, y, elevation) Then Return False
        If Not IsFinite(elevation) Then
            Throw New InvalidDataException("Поверхность земли вернула недопустимую отметку.")
        End If
        Return True
    End Function

    ''' <summary>
    ''' A null or empty grid means no data, so it returns False. Any other grid must pass
    ''' ValidateGrid before it is sampled, so bad shapes throw instead of silently missing.
    ''' </summary>
    Friend Shared Function TryGridElevation(
        grid As List(Of List(Of BridgeConeDesignPoint)),
        x As Double,
        y As Double,
        ByRef elevation As Double) As Boolean

        If grid Is Nothing OrElse grid.Count = 0 Then Return False
        ValidateGrid(grid, "Поверхность опирания лестницы")
        Return TryValidatedGridElevation(grid, x, y, elevation)
    End Function

    ''' <summary>
    ''' Returns the number of quad cells, (rows - 1) * (columns - 1), after validation. For example,
    ''' a 3 by 4 grid has 6 cells. A null or empty grid counts as 0 cells.
    ''' </summary>
    Friend Shared Function ValidatedGridCellCount(
        grid As List(Of List(Of BridgeConeDesignPoint)),
        caption As String) As Long

        If grid Is Nothing OrElse grid.Count = 0 Then Return 0L
        ValidateGrid(grid, caption)
        Return CLng(grid.Count - 1) * CLng(grid(0).Count - 1)
    End Function

    ''' <summary>
    ''' Scans cells in row-major order and splits each along the a-c diagonal. The first triangle
    ''' containing the point supplies the elevation, so a point on a shared edge takes the value
    ''' from the earlier triangle. Only minimal shape is checked here, so the caller must pass a
    ''' grid that is already rectangular.
    ''' </summary>
    Friend Shared Function TryValidatedGridElevation(
        grid As List(Of List(Of BridgeConeDesignPoint)),
        x As Double,
        y As Double,
        ByRef elevation As Double) As Boolean

        If grid Is Nothing OrElse grid.Count < 2 OrElse grid(0) Is Nothing OrElse grid(0).Count < 2 Then Return False
        For row As Integer = 0 To grid.Count - 2
            For column As Integer = 0 To grid(row).Count - 2
                Dim a As BridgeConeDesignPoint = grid(row)(column)
                Dim b As BridgeConeDesignPoint = grid(row + 1)(column)
                Dim c As BridgeConeDesignPoint = grid(row + 1)(column + 1)
                Dim d As BridgeConeDesignPoint = grid(row)(column + 1)
                If TryTriangleElevation(a, b, c, x, y, elevation) OrElse
                   TryTriangleElevation(a, c, d, x, y, elevation) Then
                    Return True
                End If
            Next
        Next
        Return False
    End Function

    ''' <summary>
    ''' Computes the barycentric weights of (x, y) in plan and interpolates Z. For a(0,0,10),
    ''' b(1,0,12), c(0,1,14) and the point (0.25, 0.25), the weights are 0.5, 0.25 and 0.25, giving
    ''' 11.5.
    ''' </summary>
    Private Shared Function TryTriangleElevation(
        a As BridgeConeDesignPoint,
        b As BridgeConeDesignPoint,
        c As BridgeConeDesignPoint,
        x As Double,
        y As Double,
        ByRef elevation As Double) As Boolean

        Dim denominator As Double =
            (b.Y - c.Y) * (a.X - c.X) +
            (c.X - b.X) * (a.Y - c.Y)
        ' A triangle that is degenerate in plan returns False instead of dividing by a near-zero
        ' value.
        If Math.Abs(denominator) <= Tolerance Then Return False

        Dim ka As Double = ((b.Y - c.Y) * (x - c.X) + (c.X - b.X) * (y - c.Y)) / denominator
        Dim kb As Double = ((c.Y - a.Y) * (x - c.X) + (a.X - c.X) * (y - c.Y)) / denominator
        Dim kc As Double = 1.0R - ka - kb
        ' Weights may be negative down to the slack, so points on edges or vertices count as
        ' inside despite rounding.
        If ka < -0.00000001R OrElse kb < -0.00000001R OrElse kc < -0.00000001R Then Return False

        elevation = ka * a.Z + kb * b.Z + kc * c.Z
        Return IsFinite(elevation)
    End Function

    Private Shared Function Distance2D(first As BridgeConeDesignPoint, last As BridgeConeDesignPoint) As Double
        Return Math.Sqrt((last.X - first.X) ^ 2 + (last.Y - first.Y) ^ 2)
    End Function

    ''' <summary>
    ''' Z component of the 2D cross product. It is positive when b turns counterclockwise from a and
    ''' zero when they are parallel.
    ''' </summary>
    Private Shared Function Cross(ax As Double, ay As Double, bx As Double, by As Double) As Double
        Return ax * by - ay * bx
    End Function

    Private Shared Sub RequireFinite(value As Double, caption As String)
        If Not IsFinite(value) Then
            Throw New InvalidDataException(caption & " содержит недопустимое число.")
        End If
    End Sub

    ''' <summary>
    ''' Zero is accepted, and so is negative zero, since it compares equal to zero.
    ''' </summary>
    Private Shared Sub RequireFiniteNonNegative(value As Double, caption As String)
        If Not IsFinite(value) OrElse value < 0.0R Then
            Throw New InvalidDataException(caption & " должна быть неотрицательным числом.")
        End If
    End Sub

    ''' <summary>
    ''' Rejects NaN and both infinities.
    ''' </summary>
    Private Shared Function IsFinite(value As Double) As Boolean
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function

    ''' <summary>
    ''' Raw-row lists (FinishedRows, SourceRows, CollarRows, DaylightRows) share one index per crest
    ''' row when pairs are required. Nodes and Points hold the plan-deduplicated crest, one entry
    ''' per node.
    ''' </summary>
    Private NotInheritable Class StairCrestMap

        Friend ReadOnly Points As New List(Of BridgeConeDesignPoint)()
        Friend ReadOnly FinishedRows As New List(Of BridgeConeDesignPoint)()
        Friend ReadOnly SourceRows As New List(Of BridgeConeDesignPoint)()
        Friend ReadOnly CollarRows As New List(Of BridgeConeDesignPoint)()
        Friend ReadOnly DaylightRows As New List(Of BridgeConeDesignPoint)()
        Friend ReadOnly Nodes As New List(Of StairCrestNode)()

    End Class

    ''' <summary>
    ''' One plan-distinct crest point covering the raw rows FirstRawRow through LastRawRow. Station
    ''' is the cumulative plan length from the first node.
    ''' </summary>
    Private NotInheritable Class StairCrestNode

        Friend ReadOnly Point As BridgeConeDesignPoint
        Friend ReadOnly FirstRawRow As Integer
        ''' <summary>
        ''' This stays writable so that BuildCrestMap can extend the range while merging later
        ''' duplicate rows.
        ''' </summary>
        Friend Property LastRawRow As Integer
        Friend ReadOnly Station As Double

        Friend Sub New(point As BridgeConeDesignPoint, rawRow As Integer, station As Double)
            Me.Point = point
            FirstRawRow = rawRow
            LastRawRow = rawRow
            Me.Station = station
        End Sub

    End Class

    ''' <summary>
    ''' The part of the stair ray inside one surface triangle, with surface elevations at both ends.
    ''' StartDistance never exceeds EndDistance, because spans of near-zero length are not created.
    ''' </summary>
    Private NotInheritable Class SurfaceRaySpan

        Friend ReadOnly StartDistance As Double
        Friend ReadOnly EndDistance As Double
        Friend ReadOnly StartElevation As Double
        Friend ReadOnly EndElevation As Double

        Friend Sub New(
            startDistance As Double,
            endDistance As Double,
            startElevation As Double,
            endElevation As Double)

            Me.StartDistance = startDistance
            Me.EndDistance = endDistance
            Me.StartElevation = startElevation
            Me.EndElevation = endElevation
        End Sub

    End Class

End Class
