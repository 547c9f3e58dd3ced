' Validates the temporary supports authored for a precast or steel stair, places each one on its
' host profile segment at a ground, finished-surface or absolute elevation, and then measures how
' the built stair's downward faces sit against each support top. Resolve must run first. It turns
' each authored support into a build record with a station, a plan center and footing and post
' elevations, which EvaluateContacts and FitPostHeight then read together with the built host
' geometry. RemapTopology rewrites authored host segments and relative stations in place when a
' profile is replaced. Geometry is worked in a local plan frame of station along the stair and
' lateral offset across it, using polygon clipping against rectangles and a slab-based union area.
' Loops that can grow are capped by shared work limits that raise InvalidDataException when
' exceeded.
Imports System.Collections.ObjectModel
Imports System.Globalization

''' <summary>
''' Holds only Shared members; the private constructor below prevents instances, so every call goes
''' through the class name.
''' </summary>
Friend NotInheritable Class BridgeConeStairDesignedSupportGeometry
    #Region "Константы и объявление класса"
    ''' <summary>Допуск геометрического сравнения.</summary>
    Const Tolerance = 0.00000001

    ''' <summary>Максимальное число сравниваемых пар граней компонентов.</summary>
    Const MaximumChecks = 20000000L

    ''' <summary>Максимальное число дополнительных многоугольников покрытия.</summary>
    Const MaximumCoveragePolygons = 200000

    ''' <summary>Плотность бетона по проекту и валидатору.</summary>
    Const ConcreteDensity = 2400.0

    ''' <summary>
    ''' Private so the class cannot be instantiated.
    ''' </summary>
    Private Sub New()
    End Sub
    #End Region

    #Region "Публичные методы"
    ''' <summary>Проверяет проектные опоры и создаёт временные сечения в форме.</summary>
    Friend Shared Function Resolve(stair As BridgeConeStairDesignParameters,
        profile As BridgeConeStairResolvedProfile, compiled As BridgeConeStairCompiledProfile,
        coneGeometry As BridgeConeDesignGeometryResult) As List(Of BridgeConeStairDesignedSupportBuildRecord)
        ' Records are returned in the same order as the authored supports.
        Dim records As List(Of BridgeConeStairDesignedSupportBuildRecord) = New List(Of BridgeConeStairDesignedSupportBuildRecord)()
        Dim authored = stair.DesignedProfile.Supports
        ' A Nothing or empty authored list returns an empty result before any other argument is
        ' checked.
        If authored Is Nothing OrElse authored.Count = 0 Then Return records
        ' Cast-in-place stairs return an empty list even when supports are authored, so their
        ' supports are skipped rather than rejected; this check comes before the compiled-profile
        ' requirement.
        If stair.ConstructionType = BridgeConeStairConstructionType.CastInPlace Then Return records
        If compiled Is Nothing OrElse stair.DesignedProfile.Layout Is Nothing Then Throw New System.IO.InvalidDataException("Для проектных опор сначала создайте редактируемый профиль лестницы.")
        ' Any other construction type that reaches this point is rejected, so later code only has
        ' to tell precast from steel.
        If stair.ConstructionType <> BridgeConeStairConstructionType.PrecastConcrete AndAlso stair.ConstructionType <> BridgeConeStairConstructionType.Steel Then Throw New System.IO.InvalidDataException("Проектные опоры поддерживаются только для сборных лестниц.")
        ' Shared across all ValidateAuthoredSupport calls, so a repeated Id, compared
        ' case-sensitively, is caught on its second occurrence.
        Dim ids = New HashSet(Of String)(StringComparer.Ordinal)
        Dim finishedCount As Long = 0
        Dim groundCount As Long = 0

        ' The first pass validates every support and counts how many rely on each surface before
        ' any grid is touched. A bad support therefore fails fast, and the surface budget is
        ' checked once for the whole batch.
        For Each value In authored
            ValidateAuthoredSupport(stair, value, ids)

            Select Case value.ElevationDatum
                Case BridgeConeStairDesignedSupportDatum.FinishedSurface
                    finishedCount += 1
                Case BridgeConeStairDesignedSupportDatum.GroundSurface
                    groundCount += 1
            End Select
        Next

        ' A datum with zero supports contributes 0 and never requests its grid, so coneGeometry
        ' may be Nothing when every support uses an absolute elevation.
        Dim finishedChecks As Long = PreflightSurface(coneGeometry, BridgeConeStairDesignedSupportDatum.FinishedSurface, finishedCount)
        Dim groundChecks As Long = PreflightSurface(coneGeometry, BridgeConeStairDesignedSupportDatum.GroundSurface, groundCount)
        ' Throws when two triangles per cell per support, summed over both surfaces, would exceed
        ' MaximumChecks.
        PreflightSurfaceChecks(finishedChecks, finishedCount, groundChecks, groundCount)

        ' The second pass builds one record per support and relies on the first pass having
        ' checked every authored field.
        For Each value In authored
            ' The host segment is found by ordinal Id; if segment Ids repeat, the first one in
            ' compiled order wins.
            Dim segment = compiled.Segments.FirstOrDefault(
                Function(item) String.Equals(item.Id, value.HostSegmentId, StringComparison.Ordinal))
            ' The record keeps the segment instance found here, which HostComponents later locates
            ' by reference or by Id.
            If segment Is Nothing Then Throw New System.IO.InvalidDataException("Участок профиля для проектной опоры не найден.")
            ' Station is the absolute distance along the profile. For example, a segment starting
            ' at node station 10 with length 8 and RelativeStation 0.25 gives 10 + 0.25 × 8 = 12.
            Dim station = compiled.Nodes(segment.StartNodeIndex).Station + value.RelativeStation * segment.Length
            ' The product and sum can overflow even though each input passed validation.
            If Not IsFinite(station) Then Throw New System.IO.InvalidDataException("Положение проектной опоры выходит за допустимый диапазон.")
            Dim reference As Double

            ' The absolute datum takes the authored elevation directly and skips both the grid
            ' lookup and the footprint coverage check.
            If value.ElevationDatum = BridgeConeStairDesignedSupportDatum.AbsoluteElevation Then
                reference = value.ReferenceElevation
            Else
                Dim grid = SelectedGrid(coneGeometry, value.ElevationDatum)
                ' Rotates (station, lateral) by the profile direction and adds the anchor. With
                ' anchor (100, 50), direction (0.6, 0.8), station 12 and lateral 2, x = 100 + 7.2
                ' − 1.6 = 105.6 and y = 50 + 9.6 + 1.2 = 60.8. Positive lateral points to the left
                ' of the direction.
                Dim worldX = profile.Anchor.X + profile.DirectionX * station - profile.DirectionY * value.LateralOffset
                Dim worldY = profile.Anchor.Y + profile.DirectionY * station + profile.DirectionX * value.LateralOffset
                ' The center must lie on the grid, and the elevation returned there becomes the
                ' reference for the footing bottom.
                If Not BridgeConeStairResolver.TryValidatedGridElevation(grid, worldX, worldY, reference) Then Throw New System.IO.InvalidDataException("Центр проектной опоры выходит за выбранную поверхность.")
                ' Coverage uses the larger of the bottom and top footing lengths and widths, so a
                ' footing that widens in either direction must lie fully on the surface.
                RequireFootprintCoverage(grid, profile, station, value.LateralOffset, Math.Max(value.FootingBottomLength, value.FootingTopLength), Math.Max(value.FootingBottomWidth, value.FootingTopWidth))
            End If

            ' Elevations stack upward from the reference. Reference 5.0, FootingBottomOffset −1.5,
            ' FootingHeight 0.8, a steel plate of 0.02 and a post of 2.0 give bottom 3.5, footing
            ' top 4.3 and post top 6.32.
            Dim bottom = reference + value.FootingBottomOffset
            Dim footingTop = bottom + value.FootingHeight
            ' Without a post, the post top equals the footing top, and that is the elevation
            ' EvaluateContacts compares against for post-less supports.
            Dim postTop = footingTop

            If value.HasPost Then
                If stair.ConstructionType = BridgeConeStairConstructionType.Steel Then postTop += value.BasePlateThickness
                postTop += value.PostHeight
            End If

            ' Sums of finite values can still overflow to infinity, so the stacked elevations are
            ' checked again here.
            If Not IsFinite(bottom) OrElse Not IsFinite(footingTop) OrElse Not IsFinite(postTop) Then Throw New System.IO.InvalidDataException("Отметки проектной опоры выходят за допустимый диапазон.")
            ' Rejects supports whose rectangles or elevation ranges collapse once they are added
            ' to large station, lateral or elevation values.
            ValidateRepresentableSupport(profile, station, value.LateralOffset, value, bottom, footingTop, postTop, stair.ConstructionType)
            ' The plan center is recomputed through WorldPlanPoint, which throws on non-finite
            ' coordinates; its Z carries the reference elevation, not the footing bottom.
            Dim center = WorldPlanPoint(profile, station, value.LateralOffset, "Центр проектной опоры")
            Dim point = New BridgeConeDesignPoint(center.X, center.Y, reference)
            ' The record carries the source parameters, segment, station, lateral offset and the
            ' computed elevations that EvaluateContacts and FitPostHeight consume.
            records.Add(New BridgeConeStairDesignedSupportBuildRecord(value, segment, station, value.LateralOffset, point, reference, bottom, footingTop, postTop))
        Next

        Return records
    End Function

    ''' <summary>Вычисляет фактические несовместимости, зазоры и нормированный контакт.</summary>
    Friend Shared Function EvaluateContacts(records As IList(Of BridgeConeStairDesignedSupportBuildRecord),
        host As BridgeConeStairGeometryResult) As ReadOnlyCollection(Of BridgeConeStairDesignedSupportResult)
        ' One result is produced per record, in record order.
        Dim results As List(Of BridgeConeStairDesignedSupportResult) = New List(Of BridgeConeStairDesignedSupportResult)()
        If records Is Nothing OrElse records.Count = 0 Then Return results.AsReadOnly()
        ' host is checked only after the empty case, so a call with no records never needs
        ' geometry.
        If host Is Nothing Then Throw New ArgumentNullException("host")
        ' The counter is shared across all records, so the 20,000,000 cap bounds the whole call
        ' rather than each support.
        Dim checks As Long = 0

        For Each record In records
            ' Contact regions are the pieces of the post cross-section, or the footing top when
            ' there is no post, in station/lateral coordinates.
            Dim regions = MaterialTopRegions(record)
            Dim totalArea = regions.Sum(Function(item) item.Area)
            ' Only components built for the record's segment are examined; faces of other flights
            ' or platforms are ignored.
            Dim components = HostComponents(host, record.Segment)
            ' coveragePolygons gathers all flush overlaps for the total contact area.
            ' componentPolygons keeps the same pieces per component to pick the host. Intrusions
            ' and gaps are tracked per component for the other statuses.
            Dim coveragePolygons = New List(Of List(Of PlanPoint))()
            Dim componentPolygons = New Dictionary(Of String, List(Of List(Of PlanPoint)))(StringComparer.Ordinal)
            Dim componentIntrusions = New Dictionary(Of String, Double)(StringComparer.Ordinal)
            Dim componentGaps = New Dictionary(Of String, Double)(StringComparer.Ordinal)
            Dim minimumPositiveGap = Double.PositiveInfinity
            ' Set when any downward face overlaps a region by more than the area tolerance,
            ' whether that face turns out flush with, above or below the support top.
            Dim noncoplanar = False
            Dim coplanarOverlap = False
            Dim maximumIntrusion As Double = 0.0

            For Each component In components
                For Each solid In component.Solids
                    For Each face In solid.Faces
                        For Each region In regions
                            checks += 1
                            If checks > MaximumChecks Then Throw New System.IO.InvalidDataException("Проверка контакта проектных опор превышает лимит 20 000 000 сочетаний граней.")
                            ' Returns the face footprint clipped to the region, or an empty list
                            ' if the face does not point downward. Slivers at or under
                            ' AreaTolerance are skipped.
                            Dim intersection = DownwardFaceIntersection(solid, face, host, region)
                            If PolygonArea(intersection) <= AreaTolerance(region.Area) Then Continue For
                            noncoplanar = True
                            Dim minimumVertical = Double.PositiveInfinity
                            Dim maximumVertical = Double.NegativeInfinity

                            For Each point In intersection
                                ' A positive value means the face is above the support top (a gap)
                                ' and a negative value means it dips below (an intrusion). Because
                                ' the face is planar, the extremes over the clipped piece occur at
                                ' these vertices.
                                Dim vertical = FaceElevation(solid, face, host, point) - record.PostTopElevation
                                If Not IsFinite(vertical) Then Throw New System.IO.InvalidDataException("Не удалось определить зазор проектной опоры до фактической грани.")
                                minimumVertical = Math.Min(minimumVertical, vertical)
                                maximumVertical = Math.Max(maximumVertical, vertical)
                                ' One piece can set all three outcomes when the face crosses the
                                ' support top.
                                If vertical > Tolerance Then minimumPositiveGap = Math.Min(minimumPositiveGap, vertical)
                                If Math.Abs(vertical) <= Tolerance Then coplanarOverlap = True
                                If vertical < -Tolerance Then maximumIntrusion = Math.Max(maximumIntrusion, -vertical)
                            Next

                            ' The per-component intrusion keeps the deepest penetration;
                            ' TryGetValue leaves previous at 0 when the component is new.
                            If minimumVertical < -Tolerance Then
                                Dim previous As Double
                                componentIntrusions.TryGetValue(component.Id, previous)
                                componentIntrusions(component.Id) = Math.Max(previous, -minimumVertical)
                            End If

                            If maximumVertical > Tolerance Then
                                ' Recomputes elevations to find the smallest strictly positive gap
                                ' of this face. DefaultIfEmpty keeps Min from throwing, although
                                ' maximumVertical > Tolerance already guarantees at least one
                                ' value.
                                Dim gap = intersection.Select(
                                    Function(item) FaceElevation(solid, face, host, item) - record.PostTopElevation).Where(
                                    Function(value) value > Tolerance).DefaultIfEmpty(Double.PositiveInfinity).Min()
                                Dim previous = Double.PositiveInfinity
                                If Not componentGaps.TryGetValue(component.Id, previous) Then previous = Double.PositiveInfinity
                                componentGaps(component.Id) = Math.Min(previous, gap)
                            End If

                            ' Only a face lying flush with the support top across the whole piece
                            ' counts toward contact area; a tilted face that touches at one vertex
                            ' does not.
                            If Math.Abs(minimumVertical) <= Tolerance AndAlso Math.Abs(maximumVertical) <= Tolerance Then
                                coveragePolygons.Add(intersection)
                                Dim binding As List(Of List(Of PlanPoint)) = Nothing
                                If Not componentPolygons.TryGetValue(component.Id, binding) Then
                                    binding = New List(Of List(Of PlanPoint))()
                                    componentPolygons.Add(component.Id, binding)
                                End If

                                binding.Add(intersection)
                            End If
                        Next
                    Next
                Next
            Next

            ' Overlapping flush pieces from different faces are merged by UnionArea, and the
            ' result is capped at the total region area.
            Dim coincidentArea = Math.Min(totalArea, UnionArea(coveragePolygons))
            ' For example, a region area of 0.04 with 0.03 coincident gives a ratio of 0.75. A
            ' zero area gives 0 instead of dividing by zero.
            Dim contactRatio = If(totalArea > 0.0, Math.Min(1.0, coincidentArea / totalArea), 0.0)
            ' Any flush point reports a gap of 0. When no positive gap was found, the remaining
            ' infinity is also reported as 0.
            If coplanarOverlap Then minimumPositiveGap = 0.0
            If Double.IsPositiveInfinity(minimumPositiveGap) Then minimumPositiveGap = 0.0
            Dim hostId As String = Nothing
            Dim status As BridgeConeStairDesignedSupportContactStatus

            ' Status priority: any intrusion wins, then positive flush area, then any other
            ' overlap as a gap, and otherwise no overlapping face, where hostId stays Nothing.
            If maximumIntrusion > Tolerance Then
                status = BridgeConeStairDesignedSupportContactStatus.InterferenceOrNonCoplanar
                ' The host is the component with the deepest intrusion, even when other components
                ' show only gaps or flush contact.
                hostId = SelectMaximum(components, componentIntrusions)
            ElseIf coincidentArea > AreaTolerance(totalArea) Then
                status = BridgeConeStairDesignedSupportContactStatus.PositiveAreaContact
                Dim areas = New Dictionary(Of String, Double)(StringComparer.Ordinal)

                ' Each component's pieces are unioned separately, so the host is the component
                ' with the largest contact area of its own.
                For Each binding In componentPolygons
                    areas(binding.Key) = UnionArea(binding.Value)
                Next

                hostId = SelectMaximum(components, areas)
            ElseIf noncoplanar Then
                status = BridgeConeStairDesignedSupportContactStatus.Gap
                ' The host is the component with the smallest positive gap; it stays Nothing if no
                ' component recorded one.
                hostId = SelectMinimum(components, componentGaps)
            Else
                status = BridgeConeStairDesignedSupportContactStatus.NoOverlappingHostFace
            End If

            results.Add(New BridgeConeStairDesignedSupportResult(record.Source.Id,
                record.Center, record.ReferenceElevation, record.FootingBottomElevation,
                record.FootingTopElevation, record.PostTopElevation, hostId, status,
                coincidentArea, minimumPositiveGap, maximumIntrusion, totalArea, contactRatio))
        Next

        Return results.AsReadOnly()
    End Function

    ''' <summary>Подгоняет высоту стойки по фактической несущей поверхности лестницы.</summary>
    Friend Shared Function FitPostHeight(record As BridgeConeStairDesignedSupportBuildRecord,
        host As BridgeConeStairGeometryResult, constructionType As BridgeConeStairConstructionType) As Double
        ' Returns the post height that brings the post top up to the lowest downward face of the
        ' built stair above the support's plan regions, and requires that face to give a
        ' horizontal contact area.
        If record Is Nothing Then Throw New ArgumentNullException("record")
        If host Is Nothing Then Throw New ArgumentNullException("host")
        ' Footing-only records are rejected because the fitted value is a post height.
        If record.Source Is Nothing OrElse Not record.Source.HasPost Then Throw New System.IO.InvalidDataException("Для подгонки высоты выберите проектную опору со стойкой.")
        If host.DesignedCompiledProfile Is Nothing Then Throw New System.IO.InvalidDataException("Расчётный профиль лестницы для подгонки опоры недоступен.")
        Dim regions = MaterialTopRegions(record)
        Dim totalArea = regions.Sum(Function(item) item.Area)
        ' A zero or non-finite total region area is rejected before any face is examined.
        If Not IsFinite(totalArea) OrElse totalArea <= 0.0 Then Throw New System.IO.InvalidDataException("Площадь верха стойки для подгонки недопустима.")
        ' The post base is the footing top, raised by the plate thickness for steel. A footing top
        ' of 4.3 and a plate of 0.02 give 4.32, so a face at 6.5 yields a height of 2.18.
        Dim supportBottom = record.FootingTopElevation

        If constructionType = BridgeConeStairConstructionType.Steel Then
            supportBottom += record.Source.BasePlateThickness
        End If

        RequireFinite(supportBottom, "Отметка низа стойки")
        ' Components are matched by the record segment's reference or Id within
        ' host.DesignedCompiledProfile.
        Dim components = HostComponents(host, record.Segment)
        Dim minimumHeight = Double.PositiveInfinity
        Dim coveragePolygons = New List(Of List(Of PlanPoint))()
        Dim checks As Long = 0

        For Each component In components
            For Each solid In component.Solids
                For Each face In solid.Faces
                    For Each region In regions
                        checks += 1

                        ' The counter is local to this call, so the limit applies to each fitted
                        ' support.
                        If checks > MaximumChecks Then
                            Throw New System.IO.InvalidDataException("Подгонка проектной опоры превышает лимит 20 000 000 сочетаний граней.")
                        End If

                        Dim regionNormalZ As Double

                        ' The ByRef overload also reports the unit normal's Z, which is used below
                        ' to recognise faces pointing straight down.
                        Dim intersection = DownwardFaceIntersection(solid, face, host, region,
                            regionNormalZ)

                        ' Pieces with area at or under the region's relative tolerance are
                        ' ignored, so grazing contact along an edge does not set the height.
                        If PolygonArea(intersection) <= AreaTolerance(region.Area) Then Continue For
                        Dim minimumHeightInRegion = Double.PositiveInfinity
                        Dim maximumHeightInRegion = Double.NegativeInfinity

                        For Each point In intersection
                            ' Height is measured from the post base to the face at each clipped
                            ' vertex; the lowest such value over all faces becomes the fitted
                            ' height.
                            Dim height = FaceElevation(solid, face, host, point) - supportBottom

                            If Not IsFinite(height) Then
                                Throw New System.IO.InvalidDataException("Не удалось определить высоту стойки до фактической грани.")
                            End If

                            minimumHeightInRegion = Math.Min(minimumHeightInRegion, height)
                            maximumHeightInRegion = Math.Max(maximumHeightInRegion, height)
                        Next

                        ' A strictly lower minimum, by more than Tolerance, discards the coverage
                        ' gathered at the earlier, higher level, so only pieces at the final
                        ' minimum are summed.
                        If minimumHeightInRegion < minimumHeight - Tolerance Then
                            minimumHeight = minimumHeightInRegion
                            coveragePolygons.Clear()
                        End If

                        ' A piece counts as contact only if its face points straight down (normal
                        ' Z within Tolerance of −1), is flat across the piece and sits at the
                        ' current minimum.
                        If Math.Abs(regionNormalZ + 1.0) <= Tolerance AndAlso
                            Math.Abs(maximumHeightInRegion - minimumHeightInRegion) <= Tolerance AndAlso
                            Math.Abs(minimumHeightInRegion - minimumHeight) <= Tolerance Then
                            coveragePolygons.Add(intersection)
                        End If
                    Next
                Next
            Next
        Next

        ' Fails when no downward face overlapped any region, leaving infinity, or when the lowest
        ' face is at or below the post base.
        RequireFinitePositive(minimumHeight, "Подогнанная высота стойки")
        ' A sloping underside that touches the post only along an edge or at a corner yields no
        ' horizontal area and is rejected.
        If UnionArea(coveragePolygons) <= AreaTolerance(totalArea) Then Throw New System.IO.InvalidDataException("Нижняя грань лестницы не образует площадного горизонтального контакта со стойкой.")
        Return minimumHeight
    End Function

    ''' <summary>Переносит проектные опоры на замещающий профиль до выполнения успешной перестройки.</summary>
    Friend Shared Sub RemapTopology(source As BridgeConeStairDesignParameters,
        candidate As BridgeConeStairDesignParameters, sourceCompiled As BridgeConeStairCompiledProfile,
        candidateCompiled As BridgeConeStairCompiledProfile, affectedIds As IEnumerable(Of String))
        ' Rewrites the candidate's supports in place. The source's supports are only checked for
        ' presence, and stations are computed on the source compiled profile.
        If source.DesignedProfile.Supports Is Nothing OrElse source.DesignedProfile.Supports.Count = 0 Then Return
        ' Only supports hosted on these segment Ids are moved; an empty set returns immediately.
        Dim affected = New HashSet(Of String)(affectedIds, StringComparer.Ordinal)
        If affected.Count = 0 Then Return
        ' ToDictionary throws on duplicate keys, so both compiled profiles must have unique
        ' segment Ids.
        Dim sourceSegments = sourceCompiled.Segments.ToDictionary(Function(item) item.Id, StringComparer.Ordinal)
        Dim candidateSegments = candidateCompiled.Segments.ToDictionary(Function(item) item.Id, StringComparer.Ordinal)

        For Each value In candidate.DesignedProfile.Supports
            If Not affected.Contains(value.HostSegmentId) Then Continue For
            Dim original As BridgeConeStairCompiledProfileSegment = Nothing

            If Not sourceSegments.TryGetValue(value.HostSegmentId, original) Then
                Throw New System.IO.InvalidDataException("Исходный участок проектной опоры не найден.")
            End If

            ' The candidate's stored relative station is read against the source segment, which
            ' gives the absolute station the support had before the replacement.
            Dim station = sourceCompiled.Nodes(original.StartNodeIndex).Station + value.RelativeStation * original.Length
            Dim replacement As BridgeConeStairCompiledProfileSegment = Nothing

            ' Keeps the same segment Id if that segment still spans the station. Otherwise the
            ' first candidate segment spanning it, in compiled order, is used, so a station on a
            ' shared node goes to the earlier segment.
            If Not candidateSegments.TryGetValue(value.HostSegmentId, replacement) OrElse
                Not ContainsStation(candidateCompiled, replacement, station) Then
                replacement = Nothing

                For Each segment In candidateCompiled.Segments
                    If ContainsStation(candidateCompiled, segment, station) Then
                        replacement = segment
                        Exit For
                    End If
                Next
            End If

            ' No candidate segment spans the station, so the support would fall off the new
            ' profile.
            If replacement Is Nothing Then Throw New System.IO.InvalidDataException("Проектная опора выходит за заменённый участок профиля.")
            Dim replacementStart = candidateCompiled.Nodes(replacement.StartNodeIndex).Station
            ' For example, an old station of 14 on a replacement that starts at 12 with length 4
            ' gives (14 − 12) / 4 = 0.5.
            Dim remapped = (station - replacementStart) / replacement.Length
            ' Values slightly outside 0 to 1 are accepted and clamped on the next lines. A
            ' zero-length replacement gives NaN or infinity here and throws.
            If remapped < -Tolerance OrElse remapped > 1.00000001 OrElse Not IsFinite(remapped) Then Throw New System.IO.InvalidDataException("Не удалось перенести проектную опору на изменённый профиль.")
            ' Supports earlier in the loop are already rewritten when a later one throws.
            value.HostSegmentId = replacement.Id
            value.RelativeStation = Math.Max(0.0, Math.Min(1.0, remapped))
        Next
    End Sub
    #End Region

    #Region "Объявление и реализация вспомогательных методов"
    ''' <summary>Проверяет авторские параметры проектной опоры.</summary>
    Private Shared Sub ValidateAuthoredSupport(stair As BridgeConeStairDesignParameters,
        value As BridgeConeStairDesignedSupportParameters, ids As HashSet(Of String))
        ' Throws InvalidDataException on the first bad field. The order lets later checks rely on
        ' earlier ones; for example, derived footing values use dimensions already known to be
        ' positive.
        If value Is Nothing Then Throw New System.IO.InvalidDataException("Список проектных опор содержит пустой элемент.")
        ' ids.Add returns False for a repeat, so a blank Id and an already-seen Id throw the same
        ' error.
        If String.IsNullOrWhiteSpace(value.Id) OrElse Not ids.Add(value.Id) Then Throw New System.IO.InvalidDataException("Id проектной опоры не задан или повторяется.")
        If String.IsNullOrWhiteSpace(value.HostSegmentId) Then Throw New System.IO.InvalidDataException("Участок проектной опоры не задан.")
        ' RelativeStation must lie within 0 to 1 inclusive; the lateral offset may be any finite
        ' value, including a negative one.
        RequireFinite(value.RelativeStation, "Положение проектной опоры на участке")
        If value.RelativeStation < 0.0 OrElse value.RelativeStation > 1.0 Then Throw New System.IO.InvalidDataException("Положение проектной опоры должно быть от 0 до 1.")
        RequireFinite(value.LateralOffset, "Поперечное смещение проектной опоры")
        ' Enum.IsDefined rejects integers cast to the enum that have no named member.
        If Not [Enum].IsDefined(GetType(BridgeConeStairDesignedSupportDatum), value.ElevationDatum) Then Throw New System.IO.InvalidDataException("Поверхность привязки проектной опоры не задана.")
        ' ReferenceElevation is read only for the absolute datum, so it is not checked otherwise.
        If value.ElevationDatum = BridgeConeStairDesignedSupportDatum.AbsoluteElevation Then RequireFinite(value.ReferenceElevation, "Абсолютная отметка проектной опоры")
        ' The bottom offset may be zero or negative, unlike the dimensions below.
        RequireFinite(value.FootingBottomOffset, "Смещение подошвы фундамента")
        RequireFinitePositive(value.FootingHeight, "Высота фундамента")
        RequireFinitePositive(value.FootingBottomLength, "Длина подошвы фундамента")
        RequireFinitePositive(value.FootingBottomWidth, "Ширина подошвы фундамента")
        RequireFinitePositive(value.FootingTopLength, "Длина верха фундамента")
        RequireFinitePositive(value.FootingTopWidth, "Ширина верха фундамента")
        ValidateFootingDerivedValues(value)

        If value.HasPost Then
            RequireFinitePositive(value.PostHeight, "Высота стойки")
            ValidateSection(value.PostSection, "Сечение стойки")
            ValidatePostDerivedValues(stair, value)

            ' Plate dimensions are required only for steel posts; precast posts do not read them.
            If stair.ConstructionType = BridgeConeStairConstructionType.Steel Then
                RequireFinitePositive(value.BasePlateLength, "Длина опорной пластины")
                RequireFinitePositive(value.BasePlateWidth, "Ширина опорной пластины")
                RequireFinitePositive(value.BasePlateThickness, "Толщина опорной пластины")
                ValidatePlateDerivedValues(value)
            End If
        End If
    End Sub

    ''' <summary>Проверяет конечность и положительность производных объёмов подошвы.</summary>
    Private Shared Sub ValidateFootingDerivedValues(value As BridgeConeStairDesignedSupportParameters)
        ' DerivedProduct checks after every multiplication, so overflow to infinity or underflow
        ' to zero is reported under a named caption.
        Dim bottomArea = DerivedProduct("Площадь подошвы фундамента",
            value.FootingBottomLength, value.FootingBottomWidth)

        Dim topArea = DerivedProduct("Площадь верха фундамента",
            value.FootingTopLength, value.FootingTopWidth)

        Dim meanLength = (value.FootingBottomLength + value.FootingTopLength) * 0.5
        Dim meanWidth = (value.FootingBottomWidth + value.FootingTopWidth) * 0.5
        RequireFinitePositive(meanLength, "Средняя длина фундамента")
        RequireFinitePositive(meanWidth, "Средняя ширина фундамента")

        Dim meanArea = DerivedProduct("Средняя площадь фундамента",
            meanLength, meanWidth)

        ' Computes the prismoid volume h × (A_bottom + 4·A_mean + A_top) / 6. For example, bottom
        ' 2×2 = 4, top 1×1 = 1 and mean 1.5×1.5 = 2.25 give 4 + 9 + 1 = 14, and a height of 1.2
        ' gives 2.8.
        Dim middleVolume = DerivedProduct("Промежуточный объём фундамента", 4.0, meanArea)
        Dim section = bottomArea + middleVolume + topArea
        RequireFinitePositive(section, "Суммарная площадь сечений фундамента")
        Dim volume = value.FootingHeight * section / 6.0
        RequireFinitePositive(volume, "Объём фундамента")
        RequireFinitePositive(volume * ConcreteDensity, "Масса фундамента")
    End Sub

    ''' <summary>Проверяет конечность и положительность производных объёмов стойки.</summary>
    Private Shared Sub ValidatePostDerivedValues(stair As BridgeConeStairDesignParameters,
        value As BridgeConeStairDesignedSupportParameters)
        Dim section = value.PostSection
        Dim areaParts = New List(Of Double)()

        ' Builds the area pieces of the cross-section to match MaterialTopRegions. A channel is
        ' one web plus two equal flanges of (Width − WallThickness) × WallThickness. The fallback
        ' is a ring of two Width-long walls and two walls of Height − 2·WallThickness; for
        ' example, 0.2 × 0.3 with a wall of 0.01 gives 0.002 + 0.002 + 0.0028 + 0.0028 = 0.0096.
        Select Case section.SectionKind
            Case BridgeConeStairSectionKind.Channel
                areaParts.Add(DerivedProduct("Площадь стенки стойки",
                    section.WallThickness, section.Height))

                areaParts.Add(DerivedProduct("Площадь полки стойки",
                    section.Width - section.WallThickness, section.WallThickness))

                ' The second flange is the same size as the one just validated, so its area is
                ' repeated.
                areaParts.Add(areaParts(areaParts.Count - 1))
            Case BridgeConeStairSectionKind.SolidRectangle
                areaParts.Add(DerivedProduct("Площадь сечения стойки",
                    section.Width, section.Height))
            Case Else
                areaParts.Add(DerivedProduct("Площадь полки стойки",
                    section.Width, section.WallThickness))

                areaParts.Add(areaParts(areaParts.Count - 1))

                areaParts.Add(DerivedProduct("Площадь стенки стойки",
                    section.WallThickness, section.Height - 2.0 * section.WallThickness))

                areaParts.Add(areaParts(areaParts.Count - 1))
        End Select

        Dim volume As Double

        ' The running volume is checked after each piece, so an overflowing sum is caught.
        For Each area In areaParts
            Dim partVolume = DerivedProduct("Объём части стойки", area, value.PostHeight)
            volume += partVolume
            RequireFinitePositive(volume, "Объём стойки")
        Next

        ' Steel posts get no mass check here.
        If stair.ConstructionType = BridgeConeStairConstructionType.PrecastConcrete Then
            RequireFinitePositive(volume * ConcreteDensity, "Масса стойки")
        End If
    End Sub

    ''' <summary>Проверяет производные габариты опорной пластины.</summary>
    Private Shared Sub ValidatePlateDerivedValues(value As BridgeConeStairDesignedSupportParameters)
        ' Plate area and volume are only checked for finiteness and positivity; the values are not
        ' kept.
        Dim area = DerivedProduct("Площадь опорной пластины",
            value.BasePlateLength, value.BasePlateWidth)

        DerivedProduct("Объём опорной пластины", area, value.BasePlateThickness)
    End Sub

    ''' <summary>Перемножает производные геометрические величины с проверкой конечности.</summary>
    Private Shared Function DerivedProduct(caption As String, ParamArray values As Double()) As Double
        ' For values 2 and 3, the method checks 2 and then 6. Any zero, negative or non-finite
        ' intermediate value throws.
        Dim result As Double = 1.0

        For Each value In values
            result *= value
            RequireFinitePositive(result, caption)
        Next

        Return result
    End Function

    ''' <summary>Проверяет, что фактические грани проектной опоры представимы одиночной точностью.</summary>
    Private Shared Sub ValidateRepresentableSupport(profile As BridgeConeStairResolvedProfile,
        station As Double, lateral As Double, value As BridgeConeStairDesignedSupportParameters,
        bottom As Double, footingTop As Double, postTop As Double,
        constructionType As BridgeConeStairConstructionType)
        ' Checks that rectangles and elevation ranges survive double rounding at their actual
        ' magnitudes. For example, with station 1e17 and length 1, station ± 0.5 rounds to the
        ' same value and the length check throws.
        ValidateRepresentableRectangle(profile, station, lateral, value.FootingBottomLength, value.FootingBottomWidth, "Подошва фундамента")
        ValidateRepresentableRectangle(profile, station, lateral, value.FootingTopLength, value.FootingTopWidth, "Верх фундамента")
        ' The footing height must survive rounding at the magnitude of the bottom elevation.
        RequireDistinctRange(bottom, footingTop, "Высота фундамента")

        If value.HasPost Then
            ' The post rectangle uses the section Width along the station and its Height across
            ' it, matching MaterialTopRegions.
            ValidateRepresentableRectangle(profile, station, lateral, value.PostSection.Width, value.PostSection.Height, "Сечение стойки")
            Dim supportTop = footingTop

            ' For steel, the plate must have a distinct top of its own, and the post range starts
            ' at the plate top.
            If constructionType = BridgeConeStairConstructionType.Steel Then
                Dim plateTop = footingTop + value.BasePlateThickness
                RequireDistinctRange(footingTop, plateTop, "Толщина опорной пластины")
                ValidateRepresentableRectangle(profile, station, lateral, value.BasePlateLength, value.BasePlateWidth, "Опорная пластина")
                supportTop = plateTop
            End If

            RequireDistinctRange(supportTop, postTop, "Высота стойки")
        End If
    End Sub

    ''' <summary>Проверяет различимость локального прямоугольника в мировых координатах.</summary>
    Private Shared Sub ValidateRepresentableRectangle(profile As BridgeConeStairResolvedProfile,
        station As Double, lateral As Double, length As Double, width As Double, caption As String)
        ' Corners are built in station/lateral coordinates and then mapped to world plan
        ' coordinates, where rounding can collapse them even when the local ranges are distinct.
        Dim alongMinimum = station - length * 0.5
        Dim alongMaximum = station + length * 0.5
        Dim crossMinimum = lateral - width * 0.5
        Dim crossMaximum = lateral + width * 0.5
        RequireDistinctRange(alongMinimum, alongMaximum, caption + ": длина")
        RequireDistinctRange(crossMinimum, crossMaximum, caption + ": ширина")
        Dim origin = WorldPlanPoint(profile, alongMinimum, crossMinimum, caption)
        Dim alongPoint = WorldPlanPoint(profile, alongMaximum, crossMinimum, caption)
        Dim crossPoint = WorldPlanPoint(profile, alongMinimum, crossMaximum, caption)
        Dim oppositePoint = WorldPlanPoint(profile, alongMaximum, crossMaximum, caption)
        ' The corner order walks the rectangle's boundary; each of the six pairs is compared for
        ' exact equality.
        Dim corners = New PlanPoint() {origin, alongPoint, oppositePoint, crossPoint}

        For first = 0 To corners.Length - 2
            For second As Integer = first + 1 To corners.Length - 1
                If SamePoint(corners(first), corners(second)) Then
                    Throw New System.IO.InvalidDataException(caption + " вырождена в мировых координатах.")
                End If
            Next
        Next

        ' Three corners spanning both sides must also enclose non-zero area, which catches
        ' rectangles whose corners differ but lie on one line.
        If Not HasPositivePlanArea(origin, alongPoint, crossPoint) Then
            Throw New System.IO.InvalidDataException(caption + " неразличима в мировых координатах.")
        End If
    End Sub

    ''' <summary>Проверяет положительную площадь горизонтального проекции без затопления точности.</summary>
    Private Shared Function HasPositivePlanArea(origin As PlanPoint, along As PlanPoint, across As PlanPoint) As Boolean
        Dim alongX = along.X - origin.X
        Dim alongY = along.Y - origin.Y
        Dim crossX = across.X - origin.X
        Dim crossY = across.Y - origin.Y
        If Not IsFinite(alongX) OrElse Not IsFinite(alongY) OrElse
            Not IsFinite(crossX) OrElse Not IsFinite(crossY) Then Return False
        ' Dividing both edge vectors by their largest component keeps the cross product near 1 in
        ' magnitude, so tiny or huge edges neither underflow nor overflow. For example, edges
        ' (1e-200, 0) and (0, 1e-200) give 1 instead of an underflowed 0.
        Dim scale = Math.Max(Math.Max(Math.Abs(alongX), Math.Abs(alongY)),
            Math.Max(Math.Abs(crossX), Math.Abs(crossY)))
        If Not IsFinite(scale) OrElse scale <= 0.0 Then Return False
        Dim cross = (alongX / scale) * (crossY / scale) - (alongY / scale) * (crossX / scale)
        Return IsFinite(cross) AndAlso Math.Abs(cross) > 0.0
    End Function

    ''' <summary>Переводит локальную точку в мировые координаты.</summary>
    Private Shared Function WorldPlanPoint(profile As BridgeConeStairResolvedProfile,
        station As Double, lateral As Double, caption As String) As PlanPoint
        ' Uses the same rotation as the inline world coordinates in Resolve, but throws with the
        ' caption when a coordinate is not finite.
        Dim x = profile.Anchor.X + profile.DirectionX * station - profile.DirectionY * lateral
        Dim y = profile.Anchor.Y + profile.DirectionY * station + profile.DirectionX * lateral

        If Not IsFinite(x) OrElse Not IsFinite(y) Then
            Throw New System.IO.InvalidDataException(caption + " выходит за допустимый диапазон координат.")
        End If

        Return New PlanPoint(x, y)
    End Function

    ''' <summary>Проверяет, что суженный диапазон отметок сохраняет положительную разность.</summary>
    Private Shared Sub RequireDistinctRange(minimum As Double, maximum As Double, caption As String)
        ' Equal bounds count as failure, so a range must stay strictly increasing after rounding.
        If Not IsFinite(minimum) OrElse Not IsFinite(maximum) OrElse minimum >= maximum Then Throw New System.IO.InvalidDataException(caption + " не представима с требуемой точностью.")
    End Sub

    ''' <summary>
    ''' Exact comparison: only corners that rounded to the very same coordinates count as equal.
    ''' </summary>
    Private Shared Function SamePoint(first As PlanPoint, second As PlanPoint) As Boolean
        Return first.X = second.X AndAlso first.Y = second.Y
    End Function

    ''' <summary>Проверяет сечение временной стойки.</summary>
    Private Shared Sub ValidateSection(value As BridgeConeStairSectionParameters, caption As String)
        If value Is Nothing Then Throw New System.IO.InvalidDataException(caption + " отсутствует.")
        If Not [Enum].IsDefined(GetType(BridgeConeStairSectionKind), value.SectionKind) Then Throw New System.IO.InvalidDataException(caption + " имеет неизвестный тип.")
        RequireFinitePositive(value.Width, caption + ".Width")
        RequireFinitePositive(value.Height, caption + ".Height")

        ' A solid rectangle may have zero wall thickness because its area and regions use only
        ' Width and Height. Other kinds need walls thinner than half the smaller side; for
        ' example, width 0.2, height 0.3 and wall 0.1 give 0.2 ≥ 0.2 − Tolerance and throw.
        If value.SectionKind = BridgeConeStairSectionKind.SolidRectangle Then
            RequireFiniteNonNegative(value.WallThickness, caption + ".WallThickness")
        Else
            RequireFinitePositive(value.WallThickness, caption + ".WallThickness")
            If value.WallThickness * 2.0 >= Math.Min(value.Width, value.Height) - Tolerance Then Throw New System.IO.InvalidDataException(caption + " не оставляет внутреннего сечения.")
        End If
    End Sub

    ''' <summary>Заранее проверяет объём покрытия сравнений с выбранной поверхностью.</summary>
    Private Shared Function PreflightSurface(coneGeometry As BridgeConeDesignGeometryResult,
        datum As BridgeConeStairDesignedSupportDatum, supportCount As Long) As Long
        ' The value returned from ValidatedGridCellCount is used as this datum's cell count.
        If supportCount = 0 Then Return 0
        Return BridgeConeStairResolver.ValidatedGridCellCount(SelectedGrid(coneGeometry, datum), "Поверхность проектных опор")
    End Function

    ''' <summary>Проверяет суммарное число треугольников двух независимых поверхностных пре-проверок.</summary>
    Friend Shared Sub PreflightSurfaceChecks(finishedCellCount As Long, finishedSupportCount As Long,
        groundCellCount As Long, groundSupportCount As Long)
        ' Negative counts are rejected before any multiplication.
        If finishedCellCount < 0 OrElse finishedSupportCount < 0 OrElse
            groundCellCount < 0 OrElse groundSupportCount < 0 Then
            Throw New System.IO.InvalidDataException("Число ячеек и проектных опор не может быть отрицательным.")
        End If

        Dim finishedChecks = SurfaceCheckContribution(finishedCellCount, finishedSupportCount)
        Dim groundChecks = SurfaceCheckContribution(groundCellCount, groundSupportCount)

        ' Compares against MaximumChecks − groundChecks instead of adding, so the sum cannot
        ' overflow. For example, 1,000,000 cells × 5 supports give 10,000,000 and 2,000,000 × 3
        ' give 12,000,000; together they exceed 20,000,000, so this throws.
        If finishedChecks > MaximumChecks - groundChecks Then
            Throw New System.IO.InvalidDataException("Проверка поверхности проектных опор превышает лимит 20 000 000 треугольников.")
        End If
    End Sub

    ''' <summary>Проверяет произведение ячеек, опор и двух треугольников до вычисления суммы.</summary>
    Private Shared Function SurfaceCheckContribution(cellCount As Long, supportCount As Long) As Long
        ' A surface with no supports costs nothing, however large its grid.
        If supportCount = 0 Then Return 0
        ' Dividing 10,000,000 by the support count bounds cells × supports before multiplying, so
        ' 2 × cells × supports stays at most 20,000,000 and cannot overflow Long.
        If cellCount > 10000000L \ supportCount Then Throw New System.IO.InvalidDataException("Проверка поверхности проектных опор превышает лимит 20 000 000 треугольников.")
        Return 2L * cellCount * supportCount
    End Function

    ''' <summary>Возвращает выбранную поверхность конуса.</summary>
    Private Shared Function SelectedGrid(coneGeometry As BridgeConeDesignGeometryResult,
        datum As BridgeConeStairDesignedSupportDatum) As List(Of List(Of BridgeConeDesignPoint))
        ' Any datum other than FinishedSurface selects GroundGrid; the callers here pass only the
        ' finished or ground datum.
        If coneGeometry Is Nothing Then Throw New System.IO.InvalidDataException("Для относительной отметки проектной опоры не задана геометрия конуса.")
        Dim grid = If(datum = BridgeConeStairDesignedSupportDatum.FinishedSurface,
            coneGeometry.FinishedSurfaceGrid, coneGeometry.GroundGrid)
        If grid Is Nothing OrElse grid.Count = 0 Then Throw New System.IO.InvalidDataException("Выбранная поверхность проектной опоры отсутствует.")
        Return grid
    End Function

    ''' <summary>Проверяет, что выбранная поверхность объединением локальных треугольников покрывает площадь подошвы проектной опоры.</summary>
    Private Shared Sub RequireFootprintCoverage(grid As List(Of List(Of BridgeConeDesignPoint)),
        profile As BridgeConeStairResolvedProfile, station As Double, lateral As Double,
        length As Double, width As Double)
        ' The rectangle lives in station/lateral coordinates, so grid points are brought into the
        ' same frame by LocalPoint rather than rotating the rectangle.
        Dim support = New PlanRectangle(station - length * 0.5, station + length * 0.5,
            lateral - width * 0.5, lateral + width * 0.5)

        Dim pieces = New List(Of List(Of PlanPoint))()

        ' Each grid cell is split along the diagonal from (row, column) to (row + 1, column + 1)
        ' into two triangles, and each triangle is clipped to the footprint.
        For rowIndex = 0 To grid.Count - 2
            For columnIndex = 0 To grid(rowIndex).Count - 2
                Dim first = LocalPoint(grid(rowIndex)(columnIndex), profile)
                Dim second = LocalPoint(grid(rowIndex)(columnIndex + 1), profile)
                Dim third = LocalPoint(grid(rowIndex + 1)(columnIndex + 1), profile)
                Dim fourth = LocalPoint(grid(rowIndex + 1)(columnIndex), profile)

                AddCoveragePolygon(pieces, ClipRectangle(
                    New List(Of PlanPoint)() From {first, second, third}, support))

                AddCoveragePolygon(pieces, ClipRectangle(
                    New List(Of PlanPoint)() From {first, third, fourth}, support))
            Next
        Next

        ' The union area must reach the rectangle area minus its relative tolerance; gaps or holes
        ' in the surface under the footprint make it fall short.
        If UnionArea(pieces) < support.Area - AreaTolerance(support.Area) Then
            Throw New System.IO.InvalidDataException("Выбранная поверхность не покрывает весь контур проектной опоры.")
        End If
    End Sub

    ''' <summary>Проверяет число и непустой объём дополнительного многоугольника покрытия.</summary>
    Private Shared Sub AddCoveragePolygon(polygons As List(Of List(Of PlanPoint)), polygon As List(Of PlanPoint))
        ' Clipping a triangle that misses the rectangle yields fewer than three points and an area
        ' of 0, which is dropped without counting toward the limit.
        If PolygonArea(polygon) <= 0.0 Then Return
        ' At most 200,000 pieces are kept; the next one throws.
        If polygons.Count >= MaximumCoveragePolygons Then Throw New System.IO.InvalidDataException("Проверка покрытия проектной опоры создаёт слишком много фрагментов.")
        polygons.Add(polygon)
    End Sub

    ''' <summary>Переводит точку поверхности лестницы в координаты участка.</summary>
    Private Shared Function LocalPoint(point As BridgeConeDesignPoint,
        profile As BridgeConeStairResolvedProfile) As PlanPoint
        ' Inverse of the world mapping in Resolve and WorldPlanPoint when the direction is a unit
        ' vector: it subtracts the anchor, then projects onto the direction and its left normal.
        Dim x = point.X - profile.Anchor.X
        Dim y = point.Y - profile.Anchor.Y
        Return New PlanPoint(x * profile.DirectionX + y * profile.DirectionY,
            -x * profile.DirectionY + y * profile.DirectionX)
    End Function

    ''' <summary>Проверяет, попадает ли пикет в пределы участка профиля.</summary>
    Private Shared Function ContainsStation(compiled As BridgeConeStairCompiledProfile,
        segment As BridgeConeStairCompiledProfileSegment, station As Double) As Boolean
        ' Both ends are inclusive within Tolerance, so a station on a node shared by two segments
        ' lies inside both.
        Dim first = compiled.Nodes(segment.StartNodeIndex).Station
        Dim last = compiled.Nodes(segment.EndNodeIndex).Station
        Return station >= first - Tolerance AndAlso station <= last + Tolerance
    End Function

    ''' <summary>Отбирает фактически построенные марши или площадки по порядку и типу участка.</summary>
    Private Shared Function HostComponents(host As BridgeConeStairGeometryResult,
        segment As BridgeConeStairCompiledProfileSegment) As List(Of BridgeConeStairComponentGeometry)
        ' index counts earlier segments of the same kind. For segments flight, platform, flight,
        ' the third gets index 1. If the segment is not found, index ends as the count of all
        ' segments of its kind.
        Dim index As Integer

        For Each value In host.DesignedCompiledProfile.Segments
            ' Matching by reference or by Id lets a segment object from a different compiled
            ' instance of the profile still be located.
            If Object.ReferenceEquals(value, segment) Then Exit For
            If String.Equals(value.Id, segment.Id, StringComparison.Ordinal) Then Exit For
            If value.Kind = segment.Kind Then index += 1
        Next

        Dim platformId As String
        Dim stringerPrefix As String
        Dim framePrefix As String

        ' Flight segments select components whose Id starts with stringer:{index}:. Any other kind
        ' selects the exact platform:{index} plus Ids starting with platform-frame:{index}: or
        ' platform:{index}:piece:.
        If segment.Kind = BridgeConeStairDesignedSegmentKind.Flight Then
            platformId = Nothing
            stringerPrefix = "stringer:" + index.ToString(CultureInfo.InvariantCulture) + ":"
            framePrefix = Nothing
        Else
            platformId = "platform:" + index.ToString(CultureInfo.InvariantCulture)
            stringerPrefix = "platform-frame:" + index.ToString(CultureInfo.InvariantCulture) + ":"
            framePrefix = platformId + ":piece:"
        End If

        Return host.Components.Where(
            Function(item) (platformId IsNot Nothing AndAlso String.Equals(item.Id, platformId, StringComparison.Ordinal)) OrElse
            item.Id.StartsWith(stringerPrefix, StringComparison.Ordinal) OrElse
            (framePrefix IsNot Nothing AndAlso item.Id.StartsWith(framePrefix, StringComparison.Ordinal))).ToList()
    End Function

    ''' <summary>Строит прямоугольные области фактического верха материала стойки.</summary>
    Private Shared Function MaterialTopRegions(record As BridgeConeStairDesignedSupportBuildRecord) As List(Of PlanRectangle)
        Dim value = record.Source
        ' Without a post, the contact surface is the footing top, centered on the support.
        If Not value.HasPost Then Return New List(Of PlanRectangle)() From {
            CenteredRectangle(record.Station, record.Lateral,
                value.FootingTopLength, value.FootingTopWidth)}

        Dim width = value.PostSection.Width
        Dim height = value.PostSection.Height
        Dim thickness = value.PostSection.WallThickness
        Dim result = New List(Of PlanRectangle)()

        ' Rectangles are offsets along the station (section width) and across it (section height).
        ' They do not overlap, so their areas sum to the cross-section area checked in
        ' ValidatePostDerivedValues.
        Select Case value.PostSection.SectionKind
            Case BridgeConeStairSectionKind.Channel
                result.Add(OffsetRectangle(record.Station, record.Lateral,
                    -width * 0.5, -width * 0.5 + thickness,
                    -height * 0.5, height * 0.5))

                result.Add(OffsetRectangle(record.Station, record.Lateral,
                    -width * 0.5 + thickness, width * 0.5,
                    height * 0.5 - thickness, height * 0.5))

                result.Add(OffsetRectangle(record.Station, record.Lateral,
                    -width * 0.5 + thickness, width * 0.5,
                    -height * 0.5, -height * 0.5 + thickness))
            Case BridgeConeStairSectionKind.SolidRectangle
                result.Add(CenteredRectangle(record.Station, record.Lateral, width, height))
            ' Fallback: two full-width strips at the lateral edges plus two side walls between
            ' them, forming a closed ring with an open center.
            Case Else
                result.Add(OffsetRectangle(record.Station, record.Lateral,
                    -width * 0.5, width * 0.5,
                    height * 0.5 - thickness, height * 0.5))

                result.Add(OffsetRectangle(record.Station, record.Lateral,
                    -width * 0.5, width * 0.5,
                    -height * 0.5, -height * 0.5 + thickness))

                result.Add(OffsetRectangle(record.Station, record.Lateral,
                    -width * 0.5, -width * 0.5 + thickness,
                    -height * 0.5 + thickness, height * 0.5 - thickness))

                result.Add(OffsetRectangle(record.Station, record.Lateral,
                    width * 0.5 - thickness, width * 0.5,
                    -height * 0.5 + thickness, height * 0.5 - thickness))
        End Select

        Return result
    End Function

    Private Shared Function CenteredRectangle(station As Double, lateral As Double,
        length As Double, width As Double) As PlanRectangle
        Return New PlanRectangle(station - length * 0.5, station + length * 0.5,
            lateral - width * 0.5, lateral + width * 0.5)
    End Function

    ''' <summary>
    ''' Offsets are relative to the support center in station/lateral coordinates.
    ''' </summary>
    Private Shared Function OffsetRectangle(station As Double, lateral As Double,
        x0 As Double, x1 As Double, y0 As Double, y1 As Double) As PlanRectangle
        Return New PlanRectangle(station + x0, station + x1, lateral + y0, lateral + y1)
    End Function

    ''' <summary>Сужает одну грань компонента до нижних точек в заданной области и переводит её в локальные координаты лестницы.</summary>
    Private Shared Function DownwardFaceIntersection(solid As BridgeConeStairSolidGeometry,
        face() As Integer, host As BridgeConeStairGeometryResult,
        region As PlanRectangle) As List(Of PlanPoint)
        ' Overload for callers that do not need the normal.
        Dim normalZ As Double
        Return DownwardFaceIntersection(solid, face, host, region, normalZ)
    End Function

    Private Shared Function DownwardFaceIntersection(solid As BridgeConeStairSolidGeometry,
        face() As Integer, host As BridgeConeStairGeometryResult,
        region As PlanRectangle, ByRef normalZ As Double) As List(Of PlanPoint)
        normalZ = Double.NaN
        ' Faces with fewer than three vertex indices have no plane and give an empty intersection.
        If face Is Nothing OrElse face.Length < 3 Then Return New List(Of PlanPoint)()
        Dim origin = solid.Vertices(face(0))
        Dim crossX, crossY As Double
        Dim crossZ As Double
        Dim found As Boolean

        ' Walks the fan from vertex 0 and takes the first triangle with a non-zero cross product,
        ' so collinear leading vertices do not hide the face's normal.
        For index = 1 To face.Length - 2
            Dim first = solid.Vertices(face(index))
            Dim last = solid.Vertices(face(index + 1))
            crossX = (first.Y - origin.Y) * (last.Z - origin.Z) - (first.Z - origin.Z) * (last.Y - origin.Y)
            crossY = (first.Z - origin.Z) * (last.X - origin.X) - (first.X - origin.X) * (last.Z - origin.Z)
            crossZ = (first.X - origin.X) * (last.Y - origin.Y) - (first.Y - origin.Y) * (last.X - origin.X)
            Dim length = Math.Sqrt(crossX * crossX + crossY * crossY + crossZ * crossZ)

            If IsFinite(length) AndAlso length > 0.0 Then
                crossX /= length
                crossY /= length
                crossZ /= length
                found = True
                Exit For
            End If
        Next

        ' Only faces whose unit normal points downward, with Z below −Tolerance under the vertex
        ' winding, are kept. Upward and vertical faces give an empty list and leave normalZ as
        ' NaN.
        If Not found OrElse crossZ >= -Tolerance Then Return New List(Of PlanPoint)()
        normalZ = crossZ
        Dim local = New List(Of PlanPoint)()
        For Each index In face
            Dim point = solid.Vertices(index)
            ' Vertices are projected into the host's local station/lateral frame before they are
            ' clipped against the region rectangle.
            local.Add(ToHostLocal(point, host))
        Next
        Return ClipRectangle(local, region)
    End Function

    ''' <summary>
    ''' Solves the face plane for Z at a plan point, z = z0 − (nx·(x − x0) + ny·(y − y0)) / nz,
    ''' after mapping the local point back to world plan coordinates with the host anchor and
    ''' direction.
    ''' </summary>
    Private Shared Function FaceElevation(solid As BridgeConeStairSolidGeometry, face() As Integer,
        host As BridgeConeStairGeometryResult, point As PlanPoint) As Double
        Dim origin = solid.Vertices(face(0))

        For index = 1 To face.Length - 2
            Dim first = solid.Vertices(face(index))
            Dim last = solid.Vertices(face(index + 1))
            Dim normalX = (first.Y - origin.Y) * (last.Z - origin.Z) - (first.Z - origin.Z) * (last.Y - origin.Y)
            Dim normalY = (first.Z - origin.Z) * (last.X - origin.X) - (first.X - origin.X) * (last.Z - origin.Z)
            Dim normalZ = (first.X - origin.X) * (last.Y - origin.Y) - (first.Y - origin.Y) * (last.X - origin.X)

            ' The normal is not normalized here, since any non-zero Z component gives the same
            ' plane. When every fan triangle is vertical, the method returns NaN, which callers
            ' turn into an exception.
            If Not (Math.Abs(normalZ) <= 0.0) Then
                Dim worldX = host.Anchor.X + host.DirectionX * point.X - host.DirectionY * point.Y
                Dim worldY = host.Anchor.Y + host.DirectionY * point.X + host.DirectionX * point.Y
                Return origin.Z - (normalX * (worldX - origin.X) + normalY * (worldY - origin.Y)) / normalZ
            End If
        Next

        Return Double.NaN
    End Function

    ''' <summary>
    ''' Same projection as LocalPoint, but with the host's anchor and direction instead of the
    ''' profile's.
    ''' </summary>
    Private Shared Function ToHostLocal(point As BridgeConeDesignPoint,
        host As BridgeConeStairGeometryResult) As PlanPoint
        Dim x = point.X - host.Anchor.X
        Dim y = point.Y - host.Anchor.Y
        Return New PlanPoint(
            x * host.DirectionX + y * host.DirectionY,
            -x * host.DirectionY + y * host.DirectionX)
    End Function

    ''' <summary>
    ''' Scans in component order; a later candidate replaces the current best only when it is larger
    ''' by more than Tolerance, so near ties go to the earlier component. Returns Nothing when no
    ''' candidate has a value.
    ''' </summary>
    Private Shared Function SelectMaximum(candidates As IList(Of BridgeConeStairComponentGeometry),
        values As IDictionary(Of String, Double)) As String
        Dim identifier As String = Nothing
        Dim best = Double.NegativeInfinity

        For Each candidate In candidates
            Dim value As Double
            If Not values.TryGetValue(candidate.Id, value) Then Continue For
            If identifier Is Nothing OrElse value > best + Tolerance Then identifier = candidate.Id : best = value
        Next

        Return identifier
    End Function

    ''' <summary>
    ''' Mirrors SelectMaximum for the smallest value; infinite gaps are skipped.
    ''' </summary>
    Private Shared Function SelectMinimum(candidates As IList(Of BridgeConeStairComponentGeometry),
        values As IDictionary(Of String, Double)) As String
        Dim identifier As String = Nothing
        Dim best = Double.PositiveInfinity

        For Each candidate In candidates
            Dim value As Double
            If Not values.TryGetValue(candidate.Id, value) OrElse Double.IsPositiveInfinity(value) Then Continue For
            If identifier Is Nothing OrElse value < best - Tolerance Then identifier = candidate.Id : best = value
        Next

        Return identifier
    End Function

    ''' <summary>
    ''' Clips the polygon against the four rectangle sides in turn (minimum X, maximum X, minimum Y,
    ''' maximum Y). The result is the part inside the rectangle, or an empty or degenerate list when
    ''' they do not overlap.
    ''' </summary>
    Private Shared Function ClipRectangle(source As List(Of PlanPoint),
        rectangle As PlanRectangle) As List(Of PlanPoint)
        Return ClipBoundary(
            ClipBoundary(
                ClipBoundary(
                    ClipBoundary(source,
                        Function(point) point.X >= rectangle.MinimumX,
                        Function(first, last) IntersectX(first, last, rectangle.MinimumX)),
                    Function(point) point.X <= rectangle.MaximumX,
                    Function(first, last) IntersectX(first, last, rectangle.MaximumX)),
                Function(point) point.Y >= rectangle.MinimumY,
                Function(first, last) IntersectY(first, last, rectangle.MinimumY)),
            Function(point) point.Y <= rectangle.MaximumY,
            Function(first, last) IntersectY(first, last, rectangle.MaximumY))
    End Function

    Private Shared Function ClipBoundary(source As List(Of PlanPoint),
        inside As Func(Of PlanPoint, Boolean),
        intersection As Func(Of PlanPoint, PlanPoint, PlanPoint)) As List(Of PlanPoint)
        Dim result = New List(Of PlanPoint)()
        ' An empty input returns empty, so a fully rejected polygon stays empty through the
        ' remaining boundaries.
        If source.Count = 0 Then Return result
        ' Starts from the last vertex so that the closing edge back to the first vertex is also
        ' processed.
        Dim previous = source(source.Count - 1)
        Dim previousInside = inside(previous)

        For Each current In source
            Dim currentInside = inside(current)

            ' Inside to inside keeps the vertex; outside to inside adds the crossing and then the
            ' vertex; inside to outside adds only the crossing; outside to outside adds nothing.
            If currentInside Then
                If Not previousInside Then result.Add(intersection(previous, current))
                result.Add(current)
            ElseIf previousInside Then
                result.Add(intersection(previous, current))
            End If

            previous = current
            previousInside = currentInside
        Next

        Return result
    End Function

    Private Shared Function IntersectX(first As PlanPoint, last As PlanPoint, x As Double) As PlanPoint
        ' Called only for edges with one end inside and one outside, and points on the line count
        ' as inside. The ends therefore lie on opposite sides and the denominator is not zero.
        Dim ratio = (x - first.X) / (last.X - first.X)
        Return New PlanPoint(x, first.Y + ratio * (last.Y - first.Y))
    End Function

    Private Shared Function IntersectY(first As PlanPoint, last As PlanPoint, y As Double) As PlanPoint
        Dim ratio = (y - first.Y) / (last.Y - first.Y)
        Return New PlanPoint(first.X + ratio * (last.X - first.X), y)
    End Function

    Private Shared Function PolygonArea(points As IList(Of PlanPoint)) As Double
        ' Shoelace sum: the square (0,0), (2,0), (2,1), (0,1) gives a doubled sum of 4 and an area
        ' of 2. The absolute value makes the winding order irrelevant.
        If points Is Nothing OrElse points.Count < 3 Then Return 0.0
        Dim doubledArea As Double

        For index = 0 To points.Count - 1
            Dim nextIndex = (index + 1) Mod points.Count
            doubledArea += points(index).X * points(nextIndex).Y -
                points(nextIndex).X * points(index).Y
        Next

        Return Math.Abs(doubledArea) * 0.5
    End Function

    ''' <summary>Вычисляет точную площадь объединения выпуклых многоугольников вертикальными щелями.</summary>
    Private Shared Function UnionArea(polygons As IList(Of List(Of PlanPoint))) As Double
        ' Splits the plane into vertical slabs at every vertex X and every X where two edges
        ' cross. Inside a slab no edges cross, so for convex pieces the union's vertical
        ' cross-section changes linearly, and its length at the slab center times the slab width
        ' is exact. For example, unit squares at x 0..1 and 0.5..1.5 give three slabs of length 1
        ' and width 0.5, for an area of 1.5.
        If polygons Is Nothing OrElse polygons.Count = 0 Then Return 0.0

        Dim xEvents = New HashSet(Of Double)()
        Dim edges = New List(Of PlanEdge)()

        For Each polygon In polygons
            ' Degenerate polygons add neither events nor edges.
            If PolygonArea(polygon) <= 0.0 Then Continue For

            For index = 0 To polygon.Count - 1
                Dim nextIndex = (index + 1) Mod polygon.Count

                AddUnionEvent(xEvents, polygon(index).X)
                edges.Add(New PlanEdge(polygon(index), polygon(nextIndex)))
                ' The workload is checked as each edge is added, with no slabs yet, so the
                ' quadratic pair loop below cannot start on too many edges.
                RequireUnionWorkload(edges.Count, 0L)
            Next
        Next

        ' Every pair of edges is tested, including edges of the same polygon; for convex pieces,
        ' those meet only at shared endpoints, which TryIntersectionX rejects.
        For first = 0 To edges.Count - 2
            For second As Integer = first + 1 To edges.Count - 1
                Dim intersectionX As Double

                If TryIntersectionX(edges(first), edges(second), intersectionX) Then AddUnionEvent(xEvents, intersectionX)
            Next
        Next

        Dim events = xEvents.ToList()
        events.Sort()
        ' The second check adds the edge × slab work of the UnionLength calls.
        RequireUnionWorkload(edges.Count, Math.Max(0L, events.Count - 1L))
        Dim area As Double

        For index = 0 To events.Count - 2
            Dim lower = events(index)
            Dim upper = events(index + 1)
            If upper <= lower Then Continue For
            ' The halves are added separately so that the midpoint of two huge values does not
            ' overflow.
            Dim centerX = lower * 0.5 + upper * 0.5
            area += UnionLength(polygons, centerX) * (upper - lower)
        Next

        Return Math.Max(0.0, area)
    End Function

    ''' <summary>Ограничивает количество уникальных вертикальных щелей при точном объединении.</summary>
    Private Shared Sub AddUnionEvent(events As HashSet(Of Double), value As Double)
        ' Deduplication is by exact value, so X values that differ only by rounding each form
        ' their own slab boundary.
        If events.Contains(value) Then Return
        If events.Count >= MaximumCoveragePolygons Then Throw New System.IO.InvalidDataException("Точное объединение контуров проектных опор превышает лимит 200 000 событий.")
        events.Add(value)
    End Sub

    ''' <summary>Проверяет ёмкостную сложность фактической попарной проверки ребер и оценки объединения по щелям.</summary>
    Private Shared Sub RequireUnionWorkload(edgeCount As Long, slabCount As Long)
        If edgeCount < 0 OrElse slabCount < 0 Then Throw New System.IO.InvalidDataException("Объём проверки контуров проектных опор недопустим.")
        Dim pairTests As Long

        If edgeCount > 1 Then
            ' Keeps edges × (edges − 1) within 40,000,000, so the pair count stays at most
            ' 20,000,000 without overflow. Edges × slabs must then fit in what remains of
            ' MaximumChecks; for example, 1,000 edges use 499,500 pair tests and leave room for
            ' 19,500 slabs.
            If edgeCount > 40000000L \ (edgeCount - 1) Then Throw New System.IO.InvalidDataException("Точное объединение контуров проектных опор превышает лимит 20 000 000 операций.")
            pairTests = (edgeCount * (edgeCount - 1L)) \ 2L
        End If

        If slabCount > 0 AndAlso edgeCount > (MaximumChecks - pairTests) \ slabCount Then Throw New System.IO.InvalidDataException("Точное объединение контуров проектных опор превышает лимит 20 000 000 операций.")
    End Sub

    ''' <summary>Измеряет суммарную высоту объединения в заданной вертикальной точной щели.</summary>
    Private Shared Function UnionLength(polygons As IList(Of List(Of PlanPoint)), x As Double) As Double
        ' For each polygon, gathers the Y values where its edges meet the vertical line at x and
        ' keeps their minimum and maximum as one interval. A vertical edge lying on the line
        ' contributes both ends.
        Dim intervals = New List(Of Double())()

        For Each polygon In polygons
            Dim values = New List(Of Double)()

            For index = 0 To polygon.Count - 1
                Dim first = polygon(index)
                Dim last = polygon((index + 1) Mod polygon.Count)

                If Math.Abs(last.X - first.X) <= 0.000000000001 Then
                    If Math.Abs(x - first.X) <= 0.000000000001 Then
                        values.Add(first.Y)
                        values.Add(last.Y)
                    End If
                ElseIf x >= Math.Min(first.X, last.X) - 0.000000000001 AndAlso
                    x <= Math.Max(first.X, last.X) + 0.000000000001 Then
                    Dim ratio = (x - first.X) / (last.X - first.X)
                    values.Add(first.Y + ratio * (last.Y - first.Y))
                End If
            Next

            ' Fewer than two crossings means the line misses the polygon.
            If values.Count >= 2 Then intervals.Add(New Double() {values.Min(), values.Max()})
        Next

        ' Intervals are sorted by start and merged when they touch or overlap within 1e-12, so
        ' each covered stretch is measured once.
        intervals.Sort(Function(first, last) first(0).CompareTo(last(0)))
        Dim measured As Double
        Dim start = 0.0
        Dim finish = 0.0
        Dim hasInterval = False

        For Each interval In intervals
            If Not hasInterval Then
                start = interval(0)
                finish = interval(1)
                hasInterval = True
            ElseIf interval(0) <= finish + 0.000000000001 Then
                finish = Math.Max(finish, interval(1))
            Else
                measured += Math.Max(0.0, finish - start)
                start = interval(0)
                finish = interval(1)
            End If
        Next

        If hasInterval Then measured += Math.Max(0.0, finish - start)
        Return measured
    End Function

    ''' <summary>
    ''' Solves first.First + t·d1 = second.First + s·d2 with 2×2 cross products; near-parallel
    ''' edges, with |denominator| ≤ 1e-15, report no crossing.
    ''' </summary>
    Private Shared Function TryIntersectionX(first As PlanEdge, second As PlanEdge, ByRef x As Double) As Boolean
        Dim firstX = first.Last.X - first.First.X
        Dim firstY = first.Last.Y - first.First.Y
        Dim secondX = second.Last.X - second.First.X
        Dim secondY = second.Last.Y - second.First.Y
        Dim denominator = firstX * secondY - firstY * secondX
        If Math.Abs(denominator) <= 0.000000000000001 Then Return False
        Dim deltaX = second.First.X - first.First.X
        Dim deltaY = second.First.Y - first.First.Y
        Dim firstRatio = (deltaX * secondY - deltaY * secondX) / denominator
        Dim secondRatio = (deltaX * firstY - deltaY * firstX) / denominator
        ' Crossings at an endpoint are rejected because vertex X values are already slab
        ' boundaries.
        If firstRatio <= 0.0 OrElse firstRatio >= 1.0 OrElse secondRatio <= 0.0 OrElse secondRatio >= 1.0 Then Return False
        x = first.First.X + firstRatio * firstX
        Return IsFinite(x)
    End Function

    Private Shared Function AreaTolerance(area As Double) As Double
        ' Relative tolerance with a tiny floor: an area of 0.04 gives 4e-10, and a zero area gives
        ' 1e-16.
        Return Math.Max(0.0000000000000001, Math.Abs(area) * Tolerance)
    End Function

    Private Shared Sub RequireFinite(value As Double, caption As String)
        If Not IsFinite(value) Then Throw New System.IO.InvalidDataException(caption + " содержит недопустимое число.")
    End Sub

    Private Shared Sub RequireFinitePositive(value As Double, caption As String)
        RequireFinite(value, caption)
        ' Zero fails as well as negative values.
        If value <= 0.0 Then Throw New System.IO.InvalidDataException(caption + " должна быть положительным числом.")
    End Sub

    Private Shared Sub RequireFiniteNonNegative(value As Double, caption As String)
        RequireFinite(value, caption)
        If value < 0.0 Then Throw New System.IO.InvalidDataException(caption + " не может быть отрицательным числом.")
    End Sub

    Private Shared Function IsFinite(value As Double) As Boolean
        ' Rejects NaN and both infinities.
        Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
    End Function
    #End Region

    #Region "Вложенные структуры"
    ''' <summary>Горизонтальная точка.</summary>
    Private Structure PlanPoint
        Friend Sub New(x As Double, y As Double)
            Me.X = x : Me.Y = y
        End Sub
        Friend ReadOnly X As Double
        Friend ReadOnly Y As Double
    End Structure

    ''' <summary>Горизонтальный прямоугольник.</summary>
    Private Structure PlanRectangle
        Friend Sub New(minimumX As Double, maximumX As Double,
            minimumY As Double, maximumY As Double)
            Me.MinimumX = minimumX : Me.MaximumX = maximumX
            Me.MinimumY = minimumY : Me.MaximumY = maximumY
        End Sub

        Friend ReadOnly Property Area As Double
            Get
                ' Negative spans count as zero width, so an inverted rectangle has an area of 0.
                Return Math.Max(0.0, MaximumX - MinimumX) * Math.Max(0.0, MaximumY - MinimumY)
            End Get
        End Property
        Friend ReadOnly MinimumX As Double
        Friend ReadOnly MaximumX As Double
        Friend ReadOnly MinimumY As Double
        Friend ReadOnly MaximumY As Double
    End Structure

    ''' <summary>Горизонтальное ребро многоугольника.</summary>
    Private Structure PlanEdge
        ''' <summary>
        ''' An edge from First to Last, used only for crossing tests in UnionArea.
        ''' </summary>
        Friend Sub New(first As PlanPoint, last As PlanPoint)
            Me.First = first : Me.Last = last
        End Sub
        Friend ReadOnly First As PlanPoint
        Friend ReadOnly Last As PlanPoint
    End Structure
    #End Region 'Вложенные структуры
End Class
