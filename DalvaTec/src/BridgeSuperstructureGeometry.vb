' Computes transverse sections of bridge deck regions and monolithic slabs at a given station, and
' validates superstructure parameters against those sections. ResolveRegionSection and
' ResolveStructuralRegionSection share one core. That core takes the deck section from
' BridgeDeckGeometry.BuildSection, keeps the elements between a region's inner and outer boundary
' elements on one side, trims the edges, and returns edge, joint and break points with elevations
' interpolated along element slopes. The structural path first removes curb heights and may
' extrapolate past the outer edge. ResolveSlabSection shifts the structural section down to the
' slab top and bottom. Validate checks identifiers, references and ranges, then resolves sections
' at every station from GetValidationStations, relying on the exceptions those calls throw.
Imports System.Collections.Generic

''' <summary>
''' Выполняет геометрические вычисления надстройки мостового полотна в горизонтальной проекции.
''' </summary>
Public NotInheritable Class BridgeSuperstructureGeometry

    ''' <summary>
    ''' Absolute tolerance for comparing stations, offsets and widths. For example, a slab end up to
    ''' 0.0000001 past the deck end is still accepted, and a region whose trimmed width is no more
    ''' than this is rejected.
    ''' </summary>
    Private Const Tolerance As Double = 0.0000001
    ''' <summary>
    ''' Upper bound on the magnitude of a region's outer trim and of a zone's leveling extensions.
    ''' Their sign is not restricted where this is applied, so only their absolute size is limited.
    ''' </summary>
    Friend Const MaximumAbsoluteOffset As Double = 10000000

    ''' <summary>
    ''' The private constructor keeps the class from being instantiated; every member is Shared.
    ''' </summary>
    Private Sub New()
    End Sub

    ''' <summary>
    ''' Разрешает поперечное сечение области мостового полотна на заданной станции.
    ''' </summary>
    ''' <param name="deck">Параметры мостового полотна, определяющие базовую геометрию элементов.</param>
    ''' <param name="region">Область мостового полотна.</param>
    ''' <param name="station">Станция вдоль оси мостового полотна.</param>
    ''' <param name="axisElevation">Отметка оси в точке проверяемого сечения.</param>
    ''' <returns>Список точек границ области в построительной системе расчёта.</returns>
    Public Shared Function ResolveRegionSection(deck As BridgeDeckParameters, region As BridgeDeckRegionParameters, station As Double, axisElevation As Double) As List(Of BridgeDeckRegionSectionPoint)

        ' Finished-surface path: both trims must be non-negative, the region may not contain a
        ' curb, and a point outside the deck section throws instead of being extrapolated.
        Return ResolveRegionSectionCore(deck, region, station, axisElevation, False)
    End Function

    ''' <summary>
    ''' Разрешает поперечное сечение конструктивного слоя в точке скошенного контура монолитной плиты.
    ''' </summary>
    Public Shared Function ResolveStructuralRegionSection(
        deck As BridgeDeckParameters,
        region As BridgeDeckRegionParameters,
        station As Double,
        axisElevation As Double) As List(Of BridgeDeckRegionSectionPoint)

        ' Structural path: curb heights are removed from the section before interpolation, the
        ' region may contain curbs, and a negative outer trim may carry the last point beyond the
        ' outer element, where that element's slope is extended.
        Return ResolveRegionSectionCore(deck, region, station, axisElevation, True)
    End Function

    ''' <summary>
    ''' Выполняет общую часть проверки сечения области мостового полотна.
    ''' </summary>
    Private Shared Function ResolveRegionSectionCore(
        deck As BridgeDeckParameters,
        region As BridgeDeckRegionParameters,
        station As Double,
        axisElevation As Double,
        structural As Boolean) As List(Of BridgeDeckRegionSectionPoint)

        If deck Is Nothing Then

            Throw New ArgumentNullException(NameOf(deck))
        End If

        If region Is Nothing Then

            Throw New ArgumentNullException(NameOf(region))
        End If

        ' Finiteness is checked before any comparison, because every comparison with NaN is False
        ' and a NaN trim would otherwise pass the sign test below.
        RequireFinite(station, NameOf(station))
        RequireFinite(axisElevation, NameOf(axisElevation))
        RequireFinite(region.TrimFromInner, NameOf(region.TrimFromInner))
        RequireFinite(region.TrimFromOuter, NameOf(region.TrimFromOuter))

        ' The inner trim must always be non-negative. A negative outer trim widens the region
        ' beyond the outer element's edge and is accepted only on the structural path, which can
        ' extrapolate there.
        If region.TrimFromInner < 0.0 OrElse
           (Not structural AndAlso region.TrimFromOuter < 0.0) Then

            Throw New ArgumentException(
                "Отступы области должны быть неотрицательными.",
                NameOf(region))
        End If

        ' The order of deck.Elements gives the transverse order on each side, so the boundary
        ' positions below are indices into this single-side list; null entries are skipped.
        Dim sideElements As List(Of BridgeDeckElement) =
            deck.Elements.
                Where(Function(element) element IsNot Nothing AndAlso element.Side = region.Side).
                ToList()
        ' FindIndex returns -1 for an unknown id and the first position when an id repeats. An
        ' inner index equal to the outer index gives a one-element region.
        Dim innerIndex As Integer =
            sideElements.FindIndex(Function(element) element.Id = region.InnerElementId)
        Dim outerIndex As Integer =
            sideElements.FindIndex(Function(element) element.Id = region.OuterElementId)

        If innerIndex < 0 OrElse
           outerIndex < 0 OrElse
           innerIndex > outerIndex Then

            Throw New ArgumentException(
                "Границы области мостового полотна не найдены или заданы в обратном порядке.",
                NameOf(region))
        End If

        ' GetRange takes every element from the inner to the outer boundary inclusive, so the
        ' enabled and curb checks also cover intermediate elements.
        Dim regionElements As List(Of BridgeDeckElement) =
            sideElements.GetRange(innerIndex, outerIndex - innerIndex + 1)

        If regionElements.Any(Function(element) Not element.Enabled) Then

            Throw New ArgumentException(
                "Область мостового полотна содержит выключенный элемент.",
                NameOf(region))
        End If

        ' Layer regions on the finished surface may not span a curb; the structural path allows
        ' curbs because it removes their heights below.
        If Not structural AndAlso
           regionElements.Any(Function(element) element.Kind = BridgeDeckElementKind.Curb) Then

            Throw New ArgumentException(
                "Область слоев или плиты не может пересекать бортовой камень.",
                NameOf(region))
        End If

        ' Builds the whole deck section at the station and keeps only this side, so elements of
        ' the other side never take part in interpolation.
        Dim section As List(Of BridgeDeckSectionElement) =
            BridgeDeckGeometry.BuildSection(deck, station, axisElevation).
                Where(Function(element) element.Side = region.Side).
            ToList()

        ' Curb removal runs on the full side section before it is narrowed to the region. This way
        ' a curb lying inward of the region still lowers every element beyond it.
        If structural Then

            RemoveCurbHeights(section, sideElements)

        End If

        ' Ordinal set of the region's element ids, used to drop section entries that belong to
        ' elements outside the region.
        Dim elementIds As New HashSet(Of String)(
            regionElements.Select(Function(element) element.Id),
            StringComparer.Ordinal)
        Dim activeSection As List(Of BridgeDeckSectionElement) =
            section.Where(Function(element) elementIds.Contains(element.ElementId)).
            ToList()
        ' SingleOrDefault yields Nothing when the section has no entry for the boundary element,
        ' and throws when it has more than one.
        Dim innerSection As BridgeDeckSectionElement =
            activeSection.SingleOrDefault(Function(element) element.ElementId = region.InnerElementId)
        Dim outerSection As BridgeDeckSectionElement =
            activeSection.SingleOrDefault(Function(element) element.ElementId = region.OuterElementId)

        If innerSection Is Nothing OrElse outerSection Is Nothing Then

            Throw New ArgumentException(
                "Границы области мостового полотна должны ссылаться на включенные элементы.",
                NameOf(region))
        End If

        ' Distances are sign times offset; the left side multiplies by -1, so on either side
        ' distances increase from inner to outer edge, as the comparisons below require. Example:
        ' right side, inner element 2..5, outer element 5..9, trims 0.5 and 1 give innerOffset 2.5
        ' and outerOffset 8.
        Dim sign As Double = If(region.Side = BridgeDeckSide.Left, -1.0, 1.0)
        Dim innerOffset As Double = sign * innerSection.InnerOffset + region.TrimFromInner
        Dim outerOffset As Double = sign * outerSection.OuterOffset - region.TrimFromOuter

        ' Rejects trims that leave no more than Tolerance of width, including trims that cross
        ' each other. In the example above, 8 - 2.5 = 5.5 passes.
        If outerOffset - innerOffset <= Tolerance Then

            Throw New ArgumentException(
                "Отступы полностью исключают ширину области мостового полотна.",
                NameOf(region))
        End If

        ' Distances are collected from inner to outer: the trimmed inner edge, each reverse-slope
        ' break, each joint between consecutive elements, and then the trimmed outer edge. The
        ' example gives 2.5, 5, 8.
        Dim fixedDistances As New List(Of Double) From {innerOffset}

        ' Walks the side list by index so the points follow element order. Single throws if a
        ' region element has no section entry or has several.
        For elementIndex As Integer = innerIndex To outerIndex

            Dim element As BridgeDeckElement = sideElements(elementIndex)
            Dim sectionElement As BridgeDeckSectionElement =
                activeSection.Single(Function(item) item.ElementId = element.Id)

            ' A reverse-slope element changes slope at its break, so the break becomes a point of
            ' its own and the outline follows both slopes.
            If sectionElement.HasReverseSlope Then

                fixedDistances.Add(sign * sectionElement.BreakOffset)
            End If

            ' The outer element's outer offset is skipped because the trimmed outer edge added
            ' after the loop takes its place.
            If elementIndex < outerIndex Then

                fixedDistances.Add(sign * sectionElement.OuterOffset)
            End If
        Next elementIndex

        fixedDistances.Add(outerOffset)

        Dim result As New List(Of BridgeDeckRegionSectionPoint)()

        For Each fixedDistance As Double In fixedDistances

            ' Clamping pulls breaks or joints that fall inside trimmed-off parts onto the trimmed
            ' edge, so every point stays within the region; such a point then repeats an edge
            ' distance. Example: inner element 2..5 with a break at 3 and an inner trim of 1.5
            ' moves the break from 3 to 3.5.
            Dim distance As Double = Math.Max(
                innerOffset,
                Math.Min(outerOffset, fixedDistance))

            ' Multiplying by sign again restores the side's sign, so left-side points come back
            ' with offsets of the same sign as in the deck section.
            result.Add(New BridgeDeckRegionSectionPoint With {
                .Offset = sign * distance,
                .Elevation = InterpolateElevation(
                    activeSection,
                    sign,
                    distance,
                    structural)
            })
        Next fixedDistance

        Return result
    End Function

    ''' <summary>
    ''' Разрешает поперечное сечение монолитной плиты на заданной станции.
    ''' </summary>
    ''' <param name="deck">Параметры мостового полотна, определяющие базовую геометрию элементов.</param>
    ''' <param name="parameters">Параметры конструкции мостового полотна.</param>
    ''' <param name="slab">Параметры монолитной плиты.</param>
    ''' <param name="station">Станция вдоль оси мостового полотна.</param>
    ''' <param name="axisElevation">Отметка оси в точке проверяемого сечения.</param>
    ''' <returns>Список точек верха и низа плиты на заданной станции.</returns>
    Public Shared Function ResolveSlabSection(
        deck As BridgeDeckParameters,
        parameters As BridgeSuperstructureParameters,
        slab As BridgeMonolithicSlabParameters,
        station As Double,
        axisElevation As Double) As List(Of BridgeSlabSectionPoint)

        ' deck is not checked here; the region-section call below throws ArgumentNullException for
        ' a null deck.
        If parameters Is Nothing Then
            Throw New ArgumentNullException(NameOf(parameters))
        End If
        If slab Is Nothing Then
            Throw New ArgumentNullException(NameOf(slab))
        End If
        ' A station outside the slab's range by more than Tolerance yields an empty list rather
        ' than an exception.
        If station < slab.StartStation - Tolerance OrElse
           station > slab.EndStation + Tolerance Then

            Return New List(Of BridgeSlabSectionPoint)()
        End If

        ' SingleOrDefault throws when two regions share the slab's region id.
        Dim region As BridgeDeckRegionParameters =
            parameters.Regions.SingleOrDefault(Function(candidate) candidate.Id = slab.RegionId)
        If region Is Nothing Then
            Throw New ArgumentException(
                "Для монолитной плиты не найдена область мостового полотна.",
                NameOf(slab))
        End If

        ' Each structural point becomes a slab point at the same offset. The top is the finished
        ' elevation minus TopOffsetFromFinishedDeck, and the bottom lies a further Thickness
        ' below. Example: elevation 10.00, offset 0.10 and thickness 0.25 give top 9.90 and bottom
        ' 9.65.
        Return ResolveStructuralRegionSection(deck, region, station, axisElevation).
            Select(Function(point) New BridgeSlabSectionPoint With {
                .Offset = point.Offset,
                .TopElevation = point.Elevation - slab.TopOffsetFromFinishedDeck,
                .BottomElevation = point.Elevation - slab.TopOffsetFromFinishedDeck - slab.Thickness
            }).
            ToList()
    End Function

    ''' <summary>
    ''' Builds sorted longitudinal stations used for section-based validation.
    ''' </summary>
    ''' <param name="deck">Deck geometry owning elements and profile breaks.</param>
    ''' <param name="parameters">Superstructure parameters owning slabs and zones.</param>
    ''' <returns>Sorted list of validation stations.</returns>
    Public Shared Function GetValidationStations(
        deck As BridgeDeckParameters,
        parameters As BridgeSuperstructureParameters) As List(Of Double)

        If deck Is Nothing Then
            Throw New ArgumentNullException(NameOf(deck))
        End If
        If parameters Is Nothing Then
            Throw New ArgumentNullException(NameOf(parameters))
        End If

        ' SortedSet keeps the stations ascending and drops exact duplicates. Both deck ends are
        ' always added, so the result is never empty.
        Dim stations As New SortedSet(Of Double) From {
            deck.StartStation,
            deck.EndStation
        }

        ' Every width point of every non-null element inside the deck range becomes a station,
        ' whether or not the element is enabled.
        For Each element As BridgeDeckElement In deck.Elements
            If element Is Nothing OrElse element.Widths Is Nothing Then
                Continue For
            End If

            For Each width As BridgeDeckWidthPoint In element.Widths
                If width Is Nothing OrElse
                   width.Station < deck.StartStation OrElse
                   width.Station > deck.EndStation Then
                    Continue For
                End If

                stations.Add(width.Station)
            Next width
        Next element

        ' Slab and zone ends outside the deck range are skipped here; Validate rejects such ranges
        ' separately.
        If parameters.Slabs IsNot Nothing Then
            For Each slab As BridgeMonolithicSlabParameters In parameters.Slabs
                If slab Is Nothing Then
                    Continue For
                End If

                If slab.StartStation >= deck.StartStation AndAlso
                   slab.StartStation <= deck.EndStation Then
                    stations.Add(slab.StartStation)
                End If
                If slab.EndStation >= deck.StartStation AndAlso
                   slab.EndStation <= deck.EndStation Then
                    stations.Add(slab.EndStation)
                End If
            Next slab
        End If

        If parameters.ZoneLayers IsNot Nothing Then
            For Each zone As BridgeDeckZoneParameters In parameters.ZoneLayers
                If zone Is Nothing Then
                    Continue For
                End If

                ' A zone without a start or end station extends to the matching deck end, which is
                ' the same default Validate applies.
                Dim zoneStart As Double = If(zone.StartStation.HasValue,
                                             zone.StartStation.Value,
                                             deck.StartStation)
                Dim zoneEnd As Double = If(zone.EndStation.HasValue,
                                           zone.EndStation.Value,
                                           deck.EndStation)
                If zoneStart >= deck.StartStation AndAlso
                   zoneStart <= deck.EndStation Then
                    stations.Add(zoneStart)
                End If

                If zoneEnd >= deck.StartStation AndAlso
                   zoneEnd <= deck.EndStation Then
                    stations.Add(zoneEnd)
                End If
            Next zone
        End If

        Return stations.ToList()
    End Function

    ''' <summary>
    ''' Validates deck regions, monolithic slabs and layer zones using transverse sections.
    ''' </summary>
    ''' <param name="deck">Deck geometry with element transverse sections.</param>
    ''' <param name="parameters">Superstructure parameters to validate.</param>
    Public Shared Sub Validate(deck As BridgeDeckParameters, parameters As BridgeSuperstructureParameters)
        ' Deck geometry is validated first, so the section calls below run on a deck that has
        ' passed BridgeDeckGeometry.Validate.
        BridgeDeckGeometry.Validate(deck)

        If parameters Is Nothing Then

            Throw New ArgumentNullException(NameOf(parameters))
        End If

        ' Only version 1 of the parameter format is accepted.
        If parameters.Version <> 1 Then

            Throw New ArgumentException(
                "Неподдерживаемая версия параметров конструкции мостового полотна.",
                NameOf(parameters))
        End If

        If parameters.Regions Is Nothing OrElse
           parameters.ZoneLayers Is Nothing OrElse
           parameters.Slabs Is Nothing Then

            Throw New ArgumentException(
                "Списки параметров конструкции мостового полотна отсутствуют.",
                NameOf(parameters))
        End If

        ' Ids are compared ordinally, so case matters, here and in every later lookup.
        Dim regionsById As New Dictionary(Of String, BridgeDeckRegionParameters)(StringComparer.Ordinal)

        For Each region As BridgeDeckRegionParameters In parameters.Regions

            If region Is Nothing OrElse
               String.IsNullOrWhiteSpace(region.Id) OrElse
               regionsById.ContainsKey(region.Id) Then

                Throw New ArgumentException(
                    "Идентификаторы областей должны быть непустыми и уникальными.",
                    NameOf(parameters))
            End If

            ' Enum.IsDefined rejects integer values cast to BridgeDeckSide that match no named
            ' member.
            If Not [Enum].IsDefined(GetType(BridgeDeckSide), region.Side) Then

                Throw New ArgumentException(
                    "Неизвестная сторона области.",
                    NameOf(parameters))
            End If

            RequireFinite(region.TrimFromInner, NameOf(region.TrimFromInner))
            RequireFinite(region.TrimFromOuter, NameOf(region.TrimFromOuter))

            ' Only the outer trim is bounded here, since it may be negative. The inner trim's sign
            ' is checked per station when the sections are resolved.
            If Math.Abs(region.TrimFromOuter) > MaximumAbsoluteOffset Then

                Throw New ArgumentException(
                    "Внешняя подрезка области выходит за допустимый диапазон.",
                    NameOf(parameters))
            End If

            regionsById.Add(region.Id, region)
        Next region

        Dim slabsById As New Dictionary(Of String, BridgeMonolithicSlabParameters)(StringComparer.Ordinal)

        For Each slab As BridgeMonolithicSlabParameters In parameters.Slabs

            If slab Is Nothing OrElse
               String.IsNullOrWhiteSpace(slab.Id) OrElse
               slabsById.ContainsKey(slab.Id) Then

                Throw New ArgumentException(
                    "Идентификаторы монолитных плит должны быть непустыми и уникальными.",
                    NameOf(parameters))
            End If

            ' Dictionary.ContainsKey throws ArgumentNullException for a null RegionId; an unknown
            ' id gets the message below.
            If Not regionsById.ContainsKey(slab.RegionId) Then

                Throw New ArgumentException(
                    "Монолитная плита ссылается на неизвестную область.",
                    NameOf(parameters))
            End If

            RequireFinite(slab.StartStation, NameOf(slab.StartStation))
            RequireFinite(slab.EndStation, NameOf(slab.EndStation))
            RequireFinite(slab.Thickness, NameOf(slab.Thickness))
            RequireFinite(slab.TopOffsetFromFinishedDeck, NameOf(slab.TopOffsetFromFinishedDeck))

            ' The slab must lie within the deck range, with Tolerance slack at both ends, and must
            ' be longer than Tolerance.
            If slab.StartStation < deck.StartStation - Tolerance OrElse
               slab.EndStation > deck.EndStation + Tolerance OrElse
               slab.EndStation - slab.StartStation <= Tolerance Then

                Throw New ArgumentException(
                    "Диапазон монолитной плиты должен находиться внутри диапазона мостового полотна.",
                    NameOf(parameters))
            End If

            If slab.Thickness <= 0.0 Then

                Throw New ArgumentException(
                    "Толщина монолитной плиты должна быть положительной.",
                    NameOf(parameters))
            End If

            ' A zero offset puts the slab top on the finished deck surface.
            If slab.TopOffsetFromFinishedDeck < 0.0 Then

                Throw New ArgumentException(
                    "Смещение верха плиты должно быть неотрицательным.",
                    NameOf(parameters))
            End If

            If slab.SkewClipContour Is Nothing Then

                Throw New ArgumentException(
                    "Контур монолитной плиты отсутствует.",
                    NameOf(parameters))
            End If

            ' An empty contour is accepted without further checks; a non-empty one goes to
            ' BridgeDeckContourGeometry.Validate.
            If slab.SkewClipContour.Count > 0 Then

                BridgeDeckContourGeometry.Validate(slab.SkewClipContour)
            End If

            slabsById.Add(slab.Id, slab)
        Next slab

        Dim zoneIds As New HashSet(Of String)(StringComparer.Ordinal)

        For Each zone As BridgeDeckZoneParameters In parameters.ZoneLayers

            ' HashSet.Add returns False for an id already seen, so duplicates fail in the same
            ' test as null and blank ids.
            If zone Is Nothing OrElse
               String.IsNullOrWhiteSpace(zone.Id) OrElse
               Not zoneIds.Add(zone.Id) Then

                Throw New ArgumentException(
                    "Идентификаторы зон слоев должны быть непустыми и уникальными.",
                    NameOf(parameters))
            End If

            If Not regionsById.ContainsKey(zone.RegionId) Then

                Throw New ArgumentException(
                    "Зона слоев ссылается на неизвестную область.",
                    NameOf(parameters))
            End If

            If Not [Enum].IsDefined(GetType(BridgeDeckLayerSupport), zone.Support) Then

                Throw New ArgumentException(
                    "Неизвестное основание зоны слоев.",
                    NameOf(parameters))
            End If

            If zone.StartStation.HasValue Then

                RequireFinite(zone.StartStation.Value, NameOf(zone.StartStation))
            End If

            If zone.EndStation.HasValue Then

                RequireFinite(zone.EndStation.Value, NameOf(zone.EndStation))
            End If

            RequireFinite(zone.LevelingStartOffset, NameOf(zone.LevelingStartOffset))
            RequireFinite(zone.LevelingEndOffset, NameOf(zone.LevelingEndOffset))

            If Math.Abs(zone.LevelingStartOffset) > MaximumAbsoluteOffset OrElse
               Math.Abs(zone.LevelingEndOffset) > MaximumAbsoluteOffset Then

                Throw New ArgumentException(
                    "Удлинение выравнивающего слоя выходит за допустимый диапазон.",
                    NameOf(parameters))
            End If

            Dim zoneStart As Double = If(zone.StartStation.HasValue,
                                         zone.StartStation.Value,
                                         deck.StartStation)
            Dim zoneEnd As Double = If(zone.EndStation.HasValue,
                                       zone.EndStation.Value,
                                       deck.EndStation)
            ' Same range rule as for slabs, applied after missing ends default to the deck ends.
            If zoneStart < deck.StartStation - Tolerance OrElse
               zoneEnd > deck.EndStation + Tolerance OrElse
              zoneEnd - zoneStart <= Tolerance Then

                Throw New ArgumentException(
                    "Продольный диапазон зоны слоев некорректен.",
                    NameOf(parameters))
            End If

            ' A slab-top zone must name an existing slab, and any other support must leave SlabId
            ' blank.
            If zone.Support = BridgeDeckLayerSupport.SlabTop Then

                Dim supportingSlab As BridgeMonolithicSlabParameters = Nothing

                If String.IsNullOrWhiteSpace(zone.SlabId) OrElse
                   Not slabsById.TryGetValue(zone.SlabId, supportingSlab) Then

                    Throw New ArgumentException(
                        "Зона по плите должна ссылаться на существующую монолитную плиту.",
                        NameOf(parameters))
                End If
            ElseIf Not String.IsNullOrWhiteSpace(zone.SlabId) Then

                Throw New ArgumentException(
                    "Для зоны по балкам ссылка на плиту не задается.",
                    NameOf(parameters))
            End If

            ValidateLayers(zone)
        Next zone

        ' The loops below resolve sections only for the exceptions those calls may throw. Their
        ' results are discarded, and axis elevation 0.0 is used because the checks here look only
        ' at offsets and at whether a section can be built.
        Dim validationStations As List(Of Double) = GetValidationStations(deck, parameters)

        For Each slab As BridgeMonolithicSlabParameters In parameters.Slabs
            ' Each slab is resolved at every validation station within its range, so a region that
            ' cannot be resolved at any width point, or at any slab or zone end, is reported.
            For Each station As Double In validationStations.
                Where(Function(value) value >= slab.StartStation - Tolerance AndAlso
                                      value <= slab.EndStation + Tolerance)

                ResolveSlabSection(
                    deck,
                    parameters,
                    slab,
                    station,
                    0.0)
            Next station
        Next slab

        For Each zone As BridgeDeckZoneParameters In parameters.ZoneLayers
            Dim region As BridgeDeckRegionParameters = regionsById(zone.RegionId)
            Dim zoneStart As Double = If(zone.StartStation.HasValue,
                                         zone.StartStation.Value,
                                         deck.StartStation)
            Dim zoneEnd As Double = If(zone.EndStation.HasValue,
                                       zone.EndStation.Value,
                                       deck.EndStation)

            For Each station As Double In validationStations.
                Where(Function(value) value >= zoneStart - Tolerance AndAlso
                                      value <= zoneEnd + Tolerance)

                ' Zones made only of leveling layers use the structural section, which allows
                ' curbs and a negative outer trim. Zones with fixed layers must satisfy the
                ' finished-surface rules.
                If IsLevelingOnly(zone) Then

                    ResolveStructuralRegionSection(
                        deck,
                        region,
                        station,
                        0.0)
                Else

                    ResolveRegionSection(
                        deck,
                        region,
                        station,
                        0.0)
                End If
            Next station
        Next zone

        ' A zone resting on a slab must be on the same side as the slab's region. At each shared
        ' station it must also lie within the slab's transverse extent.
        For Each zone As BridgeDeckZoneParameters In parameters.ZoneLayers.
            Where(Function(candidate) candidate.Support = BridgeDeckLayerSupport.SlabTop)

            Dim slab As BridgeMonolithicSlabParameters = slabsById(zone.SlabId)
            Dim zoneRegion As BridgeDeckRegionParameters = regionsById(zone.RegionId)
            Dim slabRegion As BridgeDeckRegionParameters = regionsById(slab.RegionId)

            If zoneRegion.Side <> slabRegion.Side Then

                Throw New ArgumentException(
                    "Зона слоев и опорная плита должны находиться на одной стороне.",
                    NameOf(parameters))
            End If

            Dim zoneStart As Double = If(zone.StartStation.HasValue,
                                         zone.StartStation.Value,
                                         deck.StartStation)
            Dim zoneEnd As Double = If(zone.EndStation.HasValue,
                                       zone.EndStation.Value,
                                       deck.EndStation)

            For Each station As Double In validationStations.
                Where(Function(value) value >= slab.StartStation - Tolerance AndAlso
                                      value <= slab.EndStation + Tolerance AndAlso
                                      value >= zoneStart - Tolerance AndAlso
                                      value <= zoneEnd + Tolerance)
                ' The first and last points of a region section are its trimmed inner and outer
                ' edges, so together they give the transverse extent.
                Dim zoneSection As List(Of BridgeDeckRegionSectionPoint) =
                    If(IsLevelingOnly(zone),
                       ResolveStructuralRegionSection(deck, zoneRegion, station, 0.0),
                       ResolveRegionSection(deck, zoneRegion, station, 0.0))
                Dim slabSection As List(Of BridgeDeckRegionSectionPoint) =
                    ResolveStructuralRegionSection(deck, slabRegion, station, 0.0)
                ' Both extents are turned into outward distances with one sign, which the side
                ' check above makes valid for zone and slab alike.
                Dim sign As Double = If(zoneRegion.Side = BridgeDeckSide.Left, -1.0, 1.0)
                Dim zoneInner As Double = sign * CDbl(zoneSection.First().Offset)
                Dim zoneOuter As Double = sign * CDbl(zoneSection.Last().Offset)
                Dim slabInner As Double = sign * CDbl(slabSection.First().Offset)
                Dim slabOuter As Double = sign * CDbl(slabSection.Last().Offset)

                ' Example: a slab at 2.5..8 and a zone at 3..8.2 fail, because 8.2 exceeds 8 by
                ' more than Tolerance.
                If zoneInner < slabInner - Tolerance OrElse
                   zoneOuter > slabOuter + Tolerance Then

                    Throw New ArgumentException(
                        "Зона слоев выходит за поперечные границы опорной монолитной плиты.",
                        NameOf(parameters))
                End If
            Next station
        Next zone
    End Sub

    ''' <summary>
    ''' Проверяет доступную в жесткой модели толщину слоев зоны.
    ''' </summary>
    ''' <param name="zone">Зона слоев для проверки.</param>
    ''' <param name="availableDepths">Глубины ниже фиксированной верхней отметки слоев.</param>
    Public Shared Sub ValidateAvailableDepth(zone As BridgeDeckZoneParameters, availableDepths As IEnumerable(Of Double))

        If zone Is Nothing Then

            Throw New ArgumentNullException(NameOf(zone))
        End If

        If availableDepths Is Nothing Then

            Throw New ArgumentNullException(NameOf(availableDepths))
        End If

        ' Layers are checked first, so the sums below use positive fixed thicknesses and at most
        ' one leveling layer, which is last.
        ValidateLayers(zone)

        ' The sequence is materialised once, so it is enumerated a single time for both the count
        ' and the loop.
        Dim depths As List(Of Double) = availableDepths.ToList()

        If depths.Count = 0 Then

            Throw New ArgumentException(
                "Не получены точки для проверки доступной толщины.",
                NameOf(availableDepths))
        End If

        ' Fixed layers must fit into every depth; the leveling layer takes whatever remains.
        Dim fixedThickness As Double = zone.Layers.
                                Where(Function(layer) Not layer.IsLeveling).
                                Sum(Function(layer) layer.Thickness)
        Dim hasLeveling As Boolean = zone.Layers.Any(Function(layer) layer.IsLeveling)

        For Each depth As Double In depths

            RequireFinite(depth, NameOf(availableDepths))
            Dim availableRemainder As Double = depth - fixedThickness

            ' A leveling layer needs strictly positive room. Example: fixed layers 0.04 and 0.06
            ' with a leveling layer pass at depth 0.12 (remainder 0.02) but fail at 0.10
            ' (remainder 0), which would pass without the leveling layer.
            If availableRemainder < -Tolerance OrElse
               (hasLeveling AndAlso availableRemainder <= Tolerance) Then

                Throw New ArgumentException(
                    "Недостаточная доступная толщина для слоев зоны.",
                    NameOf(availableDepths))
            End If
        Next depth
    End Sub

    ''' <summary>
    ''' Проверяет слои зоны в вертикальном направлении.
    ''' </summary>
    Private Shared Sub ValidateLayers(zone As BridgeDeckZoneParameters)

        If zone.Layers Is Nothing Then

            Throw New ArgumentException(
                "Список слоев зоны отсутствует.",
                NameOf(zone))
        End If

        ' Layer ids must be non-empty and unique within the zone under ordinal comparison.
        Dim identifiers As New HashSet(Of String)(StringComparer.Ordinal)
        Dim levelingCount As Integer = 0

        For index As Integer = 0 To zone.Layers.Count - 1

            Dim layer As BridgeDeckLayer = zone.Layers(index)

            If layer Is Nothing OrElse
               String.IsNullOrWhiteSpace(layer.Id) OrElse
               Not identifiers.Add(layer.Id) Then

                Throw New ArgumentException(
                    "Идентификаторы слоев зоны должны быть непустыми и уникальными.",
                    NameOf(zone))
            End If

            RequireFinite(layer.Thickness, NameOf(layer.Thickness))

            ' The leveling layer must be the last in the list and may have zero thickness; fixed
            ' layers need a positive thickness.
            If layer.IsLeveling Then

                levelingCount += 1

                If layer.Thickness < 0.0 OrElse
                   index <> zone.Layers.Count - 1 Then

                    Throw New ArgumentException(
                        "Выравнивающий слой должен быть последним и иметь неотрицательную толщину.",
                        NameOf(zone))
                End If

            ElseIf layer.Thickness <= 0.0 Then

                Throw New ArgumentException(
                    "Толщина фиксированного слоя должна быть положительной.",
                    NameOf(zone))
            End If
        Next index

        If levelingCount > 1 Then

            Throw New ArgumentException(
                "Допускается только один выравнивающий слой.",
                NameOf(zone))
        End If
    End Sub

    ''' <summary>
    ''' Выполняет линейное интерполирование отметки в поперечном сечении.
    ''' </summary>
    Private Shared Function InterpolateElevation(
        section As IEnumerable(Of BridgeDeckSectionElement),
        sign As Double,
        distance As Double,
        allowOuterExtrapolation As Boolean) As Double

        ' The first element whose distance range, widened by Tolerance, contains the distance
        ' decides the elevation. At a joint shared by two elements, the earlier one in the section
        ' list wins.
        For Each element As BridgeDeckSectionElement In section

            Dim innerDistance As Double = sign * element.InnerOffset
            Dim outerDistance As Double = sign * element.OuterOffset

            If distance < innerDistance - Tolerance OrElse
               distance > outerDistance + Tolerance Then Continue For

            ' A reverse-slope element consists of two straight pieces meeting at the break, so the
            ' code uses the piece on the distance's side of the break.
            If element.HasReverseSlope Then

                Dim breakDistance As Double = sign * element.BreakOffset

                If distance <= breakDistance + Tolerance Then

                    Return Interpolate(
                        innerDistance,
                        element.InnerElevation,
                        breakDistance,
                        element.BreakElevation,
                        distance)
                End If

                Return Interpolate(
                    breakDistance,
                    element.BreakElevation,
                    outerDistance,
                    element.OuterElevation,
                    distance)
            End If

            Return Interpolate(
                innerDistance,
                element.InnerElevation,
                outerDistance,
                element.OuterElevation,
                distance)
        Next element

        ' Past the last element's outer edge, the structural path extends the last piece linearly:
        ' from the break for a reverse-slope element, otherwise from the inner edge. Example:
        ' inner edge 5 at 10.00 and outer edge 9 at 9.92; distance 10 gives ratio 1.25 and
        ' elevation 9.90.
        If allowOuterExtrapolation Then

            ' The section is not empty here because the caller passes one that holds both boundary
            ' elements.
            Dim outerElement As BridgeDeckSectionElement = section.Last()
            Dim distanceBorder As Double = sign * CDbl(outerElement.OuterOffset)

            If distance > distanceBorder Then
                Dim offset As Double
                Dim elev As Double
                If outerElement.HasReverseSlope Then
                    offset = sign * outerElement.BreakOffset
                    elev = outerElement.BreakElevation
                Else
                    offset = sign * outerElement.InnerOffset
                    elev = outerElement.InnerElevation
                End If

                Return Interpolate(
                        offset,
                        elev,
                        distanceBorder,
                        outerElement.OuterElevation,
                        distance)
            End If

        End If

        ' Reached for a distance covered by no element, such as one inward of the first element or
        ' in a gap between elements, or one beyond the outer edge when extrapolation is off.
        Throw New ArgumentException(
            "Точка области находится вне поперечного сечения мостового полотна.")
    End Function

    ''' <summary>
    ''' Переводит боковые отметки в конструктивную модель без высоты бортового камня.
    ''' </summary>
    Private Shared Sub RemoveCurbHeights(
        section As IList(Of BridgeDeckSectionElement),
        elements As IList(Of BridgeDeckElement))

        ' Running total of the curb heights crossed so far, moving outward through the side's
        ' elements in list order.
        Dim curbDrop As Double = 0.0

        For Each element As BridgeDeckElement In elements

            ' Disabled elements are skipped, so their curb height is not added. Single throws if
            ' an enabled element has no section entry or has several.
            If Not element.Enabled Then Continue For

            Dim sectionElement As BridgeDeckSectionElement = section.Single(
                Function(item) item.ElementId = element.Id)

            ' Every element beyond a curb is lowered by the total height of the curbs inward of
            ' it.
            sectionElement.InnerElevation -= curbDrop
            sectionElement.OuterElevation -= curbDrop
            sectionElement.BreakElevation -= curbDrop

            ' A curb keeps its inner elevation and lowers its break and outer elevations by its
            ' own height. Example: carriageway, curb of height 0.15, sidewalk; the carriageway is
            ' unchanged, the curb's outer edge drops 0.15, and the whole sidewalk drops 0.15.
            If element.Kind = BridgeDeckElementKind.Curb Then

                sectionElement.OuterElevation -= element.CurbHeight
                sectionElement.BreakElevation -= element.CurbHeight
                curbDrop += element.CurbHeight
            End If
        Next element
    End Sub

    ''' <summary>
    ''' Проверяет, используются ли в зоне только выравнивающие слои.
    ''' </summary>
    Private Shared Function IsLevelingOnly(zone As BridgeDeckZoneParameters) As Boolean
        ' A null or empty layer list does not count as leveling-only; otherwise every layer must
        ' be non-null and leveling.
        If zone.Layers IsNot Nothing AndAlso
           zone.Layers.Count > 0 Then
            Return zone.Layers.All(
                Function(layer) layer IsNot Nothing AndAlso layer.IsLeveling)
        End If

        Return False
    End Function

    ''' <summary>
    ''' Выполняет линейное интерполирование между двумя точками.
    ''' </summary>
    Private Shared Function Interpolate(
        firstOffset As Double,
        firstElevation As Double,
        secondOffset As Double,
        secondElevation As Double,
        offset As Double) As Double

        ' Ends that coincide within Tolerance return the first elevation instead of dividing by a
        ' width close to zero.
        If Math.Abs(secondOffset - firstOffset) <= Tolerance Then

            Return firstElevation
        End If

        ' The ratio is 0 at the first point and 1 at the second; values outside 0..1 extrapolate.
        ' Example: from (2, 100.00) to (5, 100.06), offset 3.5 gives ratio 0.5 and elevation
        ' 100.03.
        Dim ratio As Double = (offset - firstOffset) /
                              (secondOffset - firstOffset)

        Return firstElevation +
               (secondElevation - firstElevation) * ratio
    End Function

    ''' <summary>
    ''' Проверяет конечность числового параметра расчёта мостового полотна.
    ''' </summary>
    Private Shared Sub RequireFinite(value As Double, parameterName As String)

        ' NaN and both infinities are rejected, and parameterName becomes the exception's
        ' parameter name.
        If Double.IsNaN(value) OrElse Double.IsInfinity(value) Then

            Throw New ArgumentException(
                "Значение должно быть конечным числом.",
                parameterName)
        End If
    End Sub

End Class
