' Builds the bridge superstructure: monolithic slabs and zones of stacked deck layers, each made
' into a triangulated top surface, clipped, checked, and emitted as plan outlines plus 3D solids.
' AddLevelingBoundaryStations and GetSemanticStationAnchors add stations so that leveling limits
' and zone and slab ends fall on sampled stations. CreateSuperstructureEntities processes every
' slab before any zone, because slab-supported zones look up slab triangles by id. Both of its
' loops reject plan overlap with items accepted earlier. StageSuperstructureEntities checks raw
' input, builds the elevation lookup and beam surface, and runs the builder with no support axes,
' which selects the beam-top geometry mode.
Imports Topomatic.Alg
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg.Entities
Imports Topomatic.Visualization.Runtime

Partial Public NotInheritable Class BridgeDeckBuilder

    ''' <summary>
    ''' Rewrites the station list in place so that each leveling zone's start and end stations are
    ''' included. The merge is given the semantic anchors so that those boundaries are kept when the
    ''' stations are merged.
    ''' </summary>
    Private Shared Sub AddLevelingBoundaryStations(
        stations As List(Of Double),
        deck As BridgeDeckParameters,
        alignment As Alignment,
        parameters As BridgeSuperstructureParameters,
        supportAxes As IEnumerable(Of Vector3D()),
        transverseOffset As Double)
        ' Returns without changing the list when no zone has a leveling layer. In that case no
        ' extra stations are needed.
        If stations Is Nothing OrElse parameters Is Nothing OrElse Not parameters.ZoneLayers.Any(Function(zone) zone.Layers.Any(Function(layer) layer.IsLeveling)) Then Return
        ' Support axes are converted to alignment stations here. With two or more of them, the
        ' first and last returned entries bound every leveling zone, not the zone's own limits.
        Dim supportStations As List(Of SupportAxisStation) = ResolveSupportAxisStations(alignment, supportAxes, transverseOffset)
        ' The SortedSet drops exact duplicates and keeps ascending order. A leveling boundary that
        ' lands on an existing station therefore adds nothing to values.
        Dim values As New SortedSet(Of Double)(stations)
        Dim semanticAnchors As List(Of Double) = GetSemanticStationAnchors(deck, parameters)
        For Each zone As BridgeDeckZoneParameters In parameters.ZoneLayers
            If Not zone.Layers.Any(Function(layer) layer.IsLeveling) Then Continue For
            Dim startStation As Double
            Dim endStation As Double
            If supportStations.Count >= 2 Then
                startStation = supportStations.First().Station - zone.LevelingStartOffset
                endStation = supportStations.Last().Station + zone.LevelingEndOffset
            Else
                ' Fallback when there are fewer than two support stations. The zone's own limits
                ' are used, or the deck limits when the zone leaves them unset, widened by the
                ' offsets. Example: zone from 100 to 160 with offsets 2 and 3 gives 98 and 163.
                startStation = If(zone.StartStation.HasValue, zone.StartStation.Value, deck.StartStation) - zone.LevelingStartOffset
                endStation = If(zone.EndStation.HasValue, zone.EndStation.Value, deck.EndStation) + zone.LevelingEndOffset
            End If
            ' A boundary outside the deck range is dropped. Leveling therefore never extends the
            ' sampled range past the deck ends.
            If startStation >= deck.StartStation AndAlso startStation <= deck.EndStation Then
                values.Add(startStation)
                semanticAnchors.Add(startStation)
            End If
            If endStation >= deck.StartStation AndAlso endStation <= deck.EndStation Then
                values.Add(endStation)
                semanticAnchors.Add(endStation)
            End If
        Next
        ' The sample limit is checked after the boundaries are added, so the merged result is
        ' never built from an oversized set.
        If values.Count > MaximumSampleCount Then Throw New InvalidOperationException("Слишком много расчетных пикетов для построения мостового полотна.")
        stations.Clear()
        ' The list is cleared only after every check has passed. If the method throws, the
        ' caller's stations are left unchanged.
        stations.AddRange(MergeLongitudinalStations(values, semanticAnchors))
    End Sub

    ''' <summary>
    ''' Collects the stations that must survive merging: the deck ends, then each slab and zone end
    ''' that lies inside the deck range. An unset zone end falls back to the deck end. The result is
    ''' a plain list and may hold repeated values.
    ''' </summary>
    Private Shared Function GetSemanticStationAnchors(deck As BridgeDeckParameters, parameters As BridgeSuperstructureParameters) As List(Of Double)
        Dim anchors As New List(Of Double) From {deck.StartStation, deck.EndStation}
        If parameters Is Nothing Then Return anchors
        If parameters.Slabs IsNot Nothing Then
            For Each slab As BridgeMonolithicSlabParameters In parameters.Slabs
                If slab Is Nothing Then Continue For
                If slab.StartStation >= deck.StartStation AndAlso slab.StartStation <= deck.EndStation Then anchors.Add(slab.StartStation)
                If slab.EndStation >= deck.StartStation AndAlso slab.EndStation <= deck.EndStation Then anchors.Add(slab.EndStation)
            Next
        End If
        If parameters.ZoneLayers IsNot Nothing Then
            For Each zone As BridgeDeckZoneParameters In parameters.ZoneLayers
                If zone Is Nothing Then Continue For
                Dim zoneStartStation As Double = If(zone.StartStation.HasValue, zone.StartStation.Value, deck.StartStation)
                Dim zoneEndStation As Double = If(zone.EndStation.HasValue, zone.EndStation.Value, deck.EndStation)
                If zoneStartStation >= deck.StartStation AndAlso zoneStartStation <= deck.EndStation Then anchors.Add(zoneStartStation)
                If zoneEndStation >= deck.StartStation AndAlso zoneEndStation <= deck.EndStation Then anchors.Add(zoneEndStation)
            Next
        End If
        Return anchors
    End Function

    ''' <summary>
    ''' Turns the parameters into plan and model entities in result. Slabs come first, then zones.
    ''' Each zone's layers are stacked downward from the zone's top surface. An
    ''' InvalidOperationException is thrown for empty geometry, plan overlap, or too little
    ''' available depth.
    ''' </summary>
    Private Shared Sub CreateSuperstructureEntities(
        result As DeckBuildData,
        alignment As Alignment,
        deck As BridgeDeckParameters,
        parameters As BridgeSuperstructureParameters,
        stations As List(Of Double),
        stationElevations As Dictionary(Of Double, Double),
        beamSupportSurface As List(Of BeamTopTriangle),
        actualBeamSurface As List(Of BeamTopTriangle),
        transverseOffset As Double,
        supportAxes As List(Of Vector3D()))
        Dim slabTrianglesById As New Dictionary(Of String, List(Of BeamTopTriangle))(StringComparer.Ordinal)
        For Each slab As BridgeMonolithicSlabParameters In parameters.Slabs
            ' Each slab is sampled only at stations inside its own range, with both ends
            ' inclusive.
            Dim slabStations As List(Of Double) = stations.Where(
                Function(station) station >= slab.StartStation AndAlso station <= slab.EndStation).ToList()
            Dim triangles As List(Of BeamTopTriangle) = CreateSlabTopTriangles(
                alignment,
                deck,
                parameters,
                slab,
                slabStations,
                stationElevations,
                transverseOffset)
            ' Clipping uses the deck contour and the slab's skew contour. A slab cut away
            ' completely is an error, not a silent skip.
            triangles = ClipSuperstructureTriangles(triangles, deck.ClipContour, slab.SkewClipContour)
            If triangles.Count = 0 Then Throw New InvalidOperationException("Монолитная плита «" & slab.Name & "» не имеет площади после обрезки.")
            ' The new slab is compared only with slabs already accepted. Each overlapping pair is
            ' reported once, naming the earlier slab first.
            For Each accepted As KeyValuePair(Of String, List(Of BeamTopTriangle)) In slabTrianglesById
                If HasPositivePlanOverlap(triangles, accepted.Value) Then
                    Dim acceptedSlab As BridgeMonolithicSlabParameters = parameters.Slabs.Single(
                        Function(item) String.Equals(item.Id, accepted.Key, StringComparison.Ordinal))
                    Throw New InvalidOperationException("Монолитные плиты «" & acceptedSlab.Name & "» и «" & slab.Name & "» перекрываются в плане.")
                End If
            Next
            ' Clearance is checked against the actual beam surface, which may differ from the beam
            ' surface used as the support.
            ValidateSlabClearance(slab, triangles, actualBeamSurface)
            Dim slabModel As DwgModel3DElement = CreateSolidEntityFromTriangles(
                slab.Name,
                triangles,
                slab.Thickness)
            result.PlanEntities.AddRange(CreateTypedPlanEntitiesFromTriangles(
                triangles,
                StructureElement.typeObject.bridgeDeckSlabPlan,
                slab.Id,
                slab.Name))
            result.LayerEntities.Add(New StagedEntity(
                slabModel,
                StructureElement.typeObject.bridgeDeckSlabModel,
                slab.Id,
                slab.Name,
                Nothing))
            ' Triangles are stored by slab id so that slab-supported zones can use them as their
            ' support surface. Dictionary.Add throws if two slabs share an id.
            slabTrianglesById.Add(slab.Id, triangles)
        Next
        Dim layerTrianglesById As New Dictionary(Of String, List(Of BeamTopTriangle))(StringComparer.Ordinal)
        For Each zone As BridgeDeckZoneParameters In parameters.ZoneLayers
            If zone.Layers.Count = 0 Then Continue For
            ' Single throws if the zone's region id matches no region or more than one.
            Dim region As BridgeDeckRegionParameters = parameters.Regions.Single(
                Function(item) String.Equals(item.Id, zone.RegionId, StringComparison.Ordinal))
            ' With no support axes, the geometry is built in beam-top mode. This is the mode
            ' StageSuperstructureEntities uses.
            Dim isBeamTopGeometry As Boolean = supportAxes Is Nothing
            Dim geometryStations As List(Of Double) = stations
            Dim supportingSlab As BridgeMonolithicSlabParameters = Nothing
            Dim zoneStartStation As Double = If(zone.StartStation.HasValue, zone.StartStation.Value, deck.StartStation)
            Dim zoneEndStation As Double = If(zone.EndStation.HasValue, zone.EndStation.Value, deck.EndStation)
            Dim supportSurface As List(Of BeamTopTriangle)
            If zone.Support = BridgeDeckLayerSupport.SlabTop Then
                supportingSlab = parameters.Slabs.Single(
                    Function(slab) String.Equals(slab.Id, zone.SlabId, StringComparison.Ordinal))
                ' The lookup succeeds because every slab was added in the loop above. Slab
                ' validation failures would have thrown before this point.
                supportSurface = slabTrianglesById(supportingSlab.Id)
                If isBeamTopGeometry Then
                    geometryStations = stations.Where(
                        Function(station) station >= supportingSlab.StartStation AndAlso station <= supportingSlab.EndStation).ToList()
                End If
            Else
                supportSurface = beamSupportSurface
            End If
            ' A zone whose resolved start and end are within tolerance of each other is rejected,
            ' even if it has layers.
            If zoneEndStation - zoneStartStation <= GeometryTolerance Then Throw New InvalidOperationException("Зона слоев «" & zone.Name & "» не имеет продольной длины.")
            Dim hasLeveling As Boolean = zone.Layers.Any(Function(layer) layer.IsLeveling)
            ' A beam-supported zone with no leveling layer may end up with no support footprint.
            ' Later checks allow that case instead of throwing.
            Dim beamLevelingSource As Boolean = zone.Support = BridgeDeckLayerSupport.BeamTop AndAlso Not hasLeveling
            Dim allLayersAreLeveling As Boolean = zone.Layers.All(Function(layer) layer.IsLeveling)
            ' In beam-top mode the region is sampled at the geometry stations (the whole list, or
            ' the supporting slab's range) and the leveling flag is forced off. Otherwise it is
            ' sampled only inside the zone's station range.
            Dim triangles As List(Of BeamTopTriangle) = CreateRegionTopTriangles(alignment, deck, region, If(isBeamTopGeometry, geometryStations, StationsInRange(stations, zoneStartStation, zoneEndStation)), stationElevations, transverseOffset, If(isBeamTopGeometry, False, allLayersAreLeveling))
            triangles = ClipSuperstructureTriangles(triangles, deck.ClipContour, If(isBeamTopGeometry AndAlso supportingSlab IsNot Nothing, supportingSlab.SkewClipContour, Nothing))
            If triangles.Count = 0 Then Throw New InvalidOperationException("Зона слоев «" & zone.Name & "» не имеет площади после обрезки.")
            Dim footprintTriangles As List(Of BeamTopTriangle) = Nothing
            Dim clippedSupportSurface As List(Of BeamTopTriangle) = Nothing
            If isBeamTopGeometry Then
                Dim beamLevelingGeometry As List(Of BeamTopTriangle) = triangles
                footprintTriangles = triangles
                clippedSupportSurface = supportSurface
                If zone.Support = BridgeDeckLayerSupport.BeamTop Then
                    ' The zone surface is trimmed to the beams' lateral envelope. The footprint is
                    ' then cut from the support surface, using the untrimmed geometry kept in
                    ' beamLevelingGeometry.
                    triangles = ClipToBeamLateralEnvelope(
                        triangles,
                        alignment,
                        deck.StartStation,
                        deck.EndStation,
                        stations,
                        beamSupportSurface,
                        zone.Name)
                    footprintTriangles = ClipToSupportFootprint(
                        triangles,
                        beamSupportSurface,
                        beamLevelingGeometry,
                        zone.Name)
                    ' An empty trimmed surface always fails. An empty footprint fails only when
                    ' the zone has leveling layers.
                    If triangles.Count = 0 OrElse (footprintTriangles.Count = 0 AndAlso Not beamLevelingSource) Then
                        Throw New InvalidOperationException("Зона слоев «" & zone.Name & "» не пересекает фактический верх балок.")
                    End If
                End If
            ElseIf hasLeveling Then
                ' With support axes present, leveling layers get their own geometry built from the
                ' zone limits and leveling offsets. It is clipped only by the deck contour.
                Dim levelingGeometry As List(Of BeamTopTriangle) = CreateLevelingTopTriangles(alignment, deck, region, stations, stationElevations, transverseOffset, supportAxes, zoneStartStation, zoneEndStation, zone.LevelingStartOffset, zone.LevelingEndOffset, allLayersAreLeveling)
                levelingGeometry = ClipSuperstructureTriangles(levelingGeometry, deck.ClipContour, Nothing)
                ' A beam support surface is extended to cover the leveling geometry, while a slab
                ' surface is clipped to it. The footprint is then that geometry projected onto the
                ' adjusted support.
                If zone.Support = BridgeDeckLayerSupport.BeamTop Then
                    clippedSupportSurface = ExtendSupportToZoneSurface(alignment, supportSurface, levelingGeometry, zone.Name)
                Else
                    clippedSupportSurface = ClipSupportToZoneSurface(supportSurface, levelingGeometry, zone.Name, True)
                End If
                footprintTriangles = ProjectTrianglesToSurfacePreservingEdges(clippedSupportSurface, levelingGeometry, zone.Name)
            Else
                ' Zones without leveling take the support surface clipped to the zone's own
                ' triangles and project onto that.
                clippedSupportSurface = ClipSupportToZoneSurface(supportSurface, triangles, zone.Name, False)
                footprintTriangles = ProjectTrianglesToSurfacePreservingEdges(clippedSupportSurface, triangles, zone.Name)
            End If
            ' This is the one case in which an empty footprint is accepted. Available-depth
            ' validation is skipped for it as well.
            Dim beamLevelingWithoutFootprint As Boolean = footprintTriangles.Count = 0 AndAlso beamLevelingSource
            If footprintTriangles.Count = 0 AndAlso Not beamLevelingWithoutFootprint Then Throw New InvalidOperationException("Зона слоев «" & zone.Name & "» не пересекает выбранную опорную поверхность.")
            Dim zoneFootprint As New List(Of BeamTopTriangle)()
            ' Non-leveling layers take up the zone surface and leveling layers take up the
            ' footprint. The combined outline is what is tested for overlap with earlier zones.
            If zone.Layers.Any(Function(layer) Not layer.IsLeveling) Then
                zoneFootprint.AddRange(triangles)
            End If
            If zone.Layers.Any(Function(layer) layer.IsLeveling) Then
                zoneFootprint.AddRange(footprintTriangles)
            End If
            For Each accepted As KeyValuePair(Of String, List(Of BeamTopTriangle)) In layerTrianglesById
                If HasPositivePlanOverlap(zoneFootprint, accepted.Value) Then
                    Dim overlappedZone As BridgeDeckZoneParameters = parameters.ZoneLayers.Single(
                        Function(item) String.Equals(item.Id, accepted.Key, StringComparison.Ordinal))
                    Throw New InvalidOperationException("Зоны слоев «" & overlappedZone.Name & "» и «" & zone.Name & "» перекрываются в плане.")
                End If
            Next
            layerTrianglesById.Add(zone.Id, zoneFootprint)
            If Not beamLevelingWithoutFootprint Then
                Dim availableDepths As List(Of Double) = GetAvailableDepths(zone.Name, footprintTriangles, clippedSupportSurface)
                BridgeSuperstructureGeometry.ValidateAvailableDepth(zone, availableDepths)
            End If
            Dim zoneElement As New BridgeDeckElement() With {.Id = zone.Id, .Name = zone.Name, .Enabled = True}
            ' Depth below the zone top is accumulated from non-leveling thicknesses only. Example:
            ' layers of 0.05, leveling, 0.08 are offset by 0, −0.05 and −0.05.
            Dim layerTopDepth As Double = 0.0
            For Each layer As BridgeDeckLayer In zone.Layers
                ' Leveling layers are shaped on the footprint and other layers on the zone
                ' surface. The plan outline uses the unshifted geometry.
                Dim layerGeometry As List(Of BeamTopTriangle) = If(layer.IsLeveling, footprintTriangles, triangles)
                Dim moved As List(Of BeamTopTriangle) = OffsetTriangles(layerGeometry, -layerTopDepth)
                If zone.Support = BridgeDeckLayerSupport.BeamTop Then
                    ' Beam-supported layers are checked for clearance against slabs. Leveling
                    ' layers are checked against the clipped support and other layers against the
                    ' raw support.
                    ValidateBeamTopLayerSlabClearance(zone, layer, moved, If(layer.IsLeveling, clippedSupportSurface, supportSurface), parameters, slabTrianglesById)
                End If
                Dim model As DwgModel3DElement
                If layer.IsLeveling Then
                    ' A leveling solid spans from the shifted footprint down to a support surface.
                    ' The raw support is used in beam-top mode and the clipped or extended one
                    ' otherwise.
                    model = CreateLevelingSolidFromTriangles(zone.Name & " — " & layer.Name, zoneElement, moved, If(isBeamTopGeometry, supportSurface, clippedSupportSurface), True)
                Else
                    model = CreateSolidEntityFromTriangles(zone.Name & " — " & layer.Name, moved, layer.Thickness)
                End If
                ' Each owner id joins the zone id and layer id, so layers that share an id in
                ' different zones stay distinct.
                Dim ownerId As String = zone.Id & ":" & layer.Id
                result.PlanEntities.AddRange(CreateTypedPlanEntitiesFromTriangles(
                    layerGeometry,
                    StructureElement.typeObject.bridgeDeckPlan,
                    ownerId,
                    zone.Name & " — " & layer.Name))
                result.LayerEntities.Add(New StagedEntity(
                    model,
                    StructureElement.typeObject.bridgeDeckLayerModel,
                    ownerId,
                    zone.Name & " — " & layer.Name,
                    Nothing))
                If Not layer.IsLeveling Then layerTopDepth += layer.Thickness
            Next
        Next
    End Sub

    ''' <summary>
    ''' Entry point for staging the superstructure from raw stations, axis elevations and beam-top
    ''' faces. The beam faces serve as both the support surface and the actual surface. The method
    ''' returns plan entities first, then model entities.
    ''' </summary>
    Friend Shared Function StageSuperstructureEntities(
        alignment As Alignment,
        deck As BridgeDeckParameters,
        parameters As BridgeSuperstructureParameters,
        stations As IEnumerable(Of Double),
        axisElevations As IDictionary(Of Double, Double),
        beamTopFaces As IEnumerable(Of Vector3D()),
        Optional transverseOffset As Double = 0.0) As List(Of DwgEntity)
        If alignment Is Nothing Then Throw New ArgumentNullException(NameOf(alignment))
        If stations Is Nothing Then Throw New ArgumentNullException(NameOf(stations))
        If axisElevations Is Nothing Then Throw New ArgumentNullException(NameOf(axisElevations))
        BridgeSuperstructureGeometry.Validate(deck, parameters)
        ' Stations are deduplicated and sorted before use, so callers may pass them in any order.
        Dim stationList As List(Of Double) = stations.Distinct().OrderBy(Function(value) value).ToList()
        Dim stationElevations As New Dictionary(Of Double, Double)()
        For Each station As Double In stationList
            Dim elevation As Double
            ' Elevations are looked up by exact Double key. A station that differs from its key by
            ' any rounding is treated as missing.
            If Not axisElevations.TryGetValue(station, elevation) Then Throw New ArgumentException("Для расчетного пикета не задана отметка оси.", NameOf(axisElevations))
            stationElevations.Add(station, elevation)
        Next
        Dim beams As New List(Of BeamTopTriangle)()
        ' Null beam faces produce an empty beam surface, not an error. Each face must be exactly
        ' three points.
        If beamTopFaces IsNot Nothing Then
            For Each face As Vector3D() In beamTopFaces
                If face Is Nothing OrElse face.Length <> 3 Then Throw New ArgumentException("Грань верха балки должна содержать три точки.", NameOf(beamTopFaces))
                beams.Add(New BeamTopTriangle(face(0), face(1), face(2)))
            Next
        End If
        Dim result As New DeckBuildData("staged-superstructure")
        ' supportAxes is passed as Nothing, which puts every zone into beam-top geometry mode.
        CreateSuperstructureEntities(result, alignment, deck, parameters, stationList,
            stationElevations, beams, beams, transverseOffset, Nothing)
        ' Only the DWG entities are returned. The type, owner id and name attached in StagedEntity
        ' are dropped.
        Return (result.PlanEntities.Concat(result.LayerEntities)).Select(
            Function(item) item.Entity).ToList()
    End Function
End Class
