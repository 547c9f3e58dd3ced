Imports System.IO
Imports Newtonsoft.Json
Imports Topomatic.Alg
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg
Imports Topomatic.Dwg.Entities
Imports Topomatic.Sfc

''' <summary>
''' Jobs 8–12, 19 and 20: the joints between beams, pavement, deck slab, approach slabs, fences,
''' edge consoles and the appearance of a bridge, each through the store and builder its command
''' calls, on a bridge whose deck is built and (where the job needs them) beams are laid.
''' </summary>
<Collection("Bridges model")>
Public Class BridgeSuperstructureJobsTests

    ''' <summary>
    ''' A bridges model over a straight road whose red profile climbs at 0.5 % from 100 m; the road
    ''' runs askew (not along an axis) and rises, as a real one does.
    ''' </summary>
    Private Shared Function NewBridge(ByRef root As MirobexBridgesModel, ByRef alignment As Alignment, ByRef deck As BridgeDeckParameters) As StructureElement
        alignment = New Alignment(New CompoundLine(New BugleVector2D() {New BugleVector2D(New Vector2D(0, 0)), New BugleVector2D(New Vector2D(200, 7))})) With {.Name = "Ось"}
        Dim profile As New ProjectProfile()
        profile.Add(0, 100)
        profile.Add(250, 101.25)
        alignment.Transitions.Add(New Transition(profile))
        Dim drawing As New DwgModelSpace()
        root = New MirobexBridgesModel() With {.Drawing = drawing, .Arrangement = New Arrangement(drawing, Nothing)}
        root.Surface = New Surface() With {.Name = "Мосты.arr", .Situation = drawing}
        BridgeModelRuntime.Register(root, root.Arrangement)
        Dim axisLine As New DwgPolyline()
        For Each station In {40.0, 80.0}
            Dim point As Vector2D
            Assert.True(alignment.Plan.CompoundLine.StaOffsetToPos(station, 0.0, point))
            axisLine.Add(New BugleVector2D(point, 0.0))
        Next
        root.Drawing.ActiveSpace.Add(axisLine)
        Dim bridge As New Bridges() With {.NameBridge = "Мост 1", .AlignmentName = "Ось", .startPlacementPosition = 40.0,
                                          .LeftStructureWidth = 6.0, .RightStructureWidth = 6.0, .UseStructureParametersSurface = True}
        Dim axis As New StructureElement("Ось сооружения", StructureElement.classStructure.OtherObject, StructureElement.typeObject.axisBridge,
                                         "Мост 1", JsonConvert.SerializeObject(bridge), "bridge-1", "axis-1", String.Empty, String.Empty)
        Assert.True(FuncXRecords.setXRecords(axisLine, StructureElement.tableXRecords.PROJECT_STRUCTURES, axis, ""))
        axis.DWGEntity = axisLine
        deck = BridgeDeckParameters.CreateDefault()
        deck.AlignmentReference = "Ось"
        deck.StartStation = 30.0
        deck.EndStation = 90.0
        Assert.True(BridgeDeckBuilder.Build(root, axisLine, alignment, deck, Nothing, True, Nothing))
        Return axis
    End Function

    ''' <summary>Two spans of two rows (1 m left and right) of the first stock mark, as the beam form lays them.</summary>
    Private Shared Sub PlaceBeams(root As MirobexBridgesModel, axis As StructureElement, alignment As Alignment)
        Dim stock = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "MirobexToolsUtility", "TopomaticRobur", "DesignBridge", "Beams")
        Dim mark = JsonConvert.SerializeObject(BridgeCustomBeamAlbumStore.ReadAlbum(BridgeCustomBeamAlbumCatalog.Discover(stock, Nothing).First().XmlPath).First())
        Dim projectBridge As New ProjectBridge With {.BridgeModel = root.Arrangement, .ActivDocument = root.Drawing, .ProjectAlignment = alignment,
                                                     .ProjectSurface = BridgeDeckBuilder.ResolveSurface(root.Arrangement, "bridge-1")}
        Dim bridge = axis.getBridge()
        bridge.ConditionalRows = New Dictionary(Of Integer, Double()) From {{1, {-1.0, 0.1}}, {2, {1.0, 0.1}}}
        axis.KeyParameter = JsonConvert.SerializeObject(bridge)
        Dim beams As New Dictionary(Of Integer, Dictionary(Of Integer, StructureElement))()
        For span = 1 To 2
            beams.Add(span, New Dictionary(Of Integer, StructureElement)())
            For row = 1 To 2
                beams(span).Add(row, New StructureElement With {.Name = StructureElement.typeObject.axisBeam, .IdStructure = "bridge-1",
                                                                 .IdElement = Guid.NewGuid().ToString(), .KeyParameter = mark})
            Next
        Next
        Dim objects = bridge.getBridgeObjects(axis.DWGEntity)
        Dim trajectories = BridgeRebuildService.ResolvePlacementTrajectories("bridge-1", alignment, objects, bridge.ConditionalRows)
        BridgeRebuildService.ApplyResolvedPlacementTrajectories(objects, trajectories)
        BridgeRebuildService.ExecuteBeamPlacementTransaction(
            root,
            Sub() projectBridge.PlacementStructureBeams(axis, beams, Nothing, Nothing, trajectories, objects, String.Empty, String.Empty),
            Sub() BridgeRotationService.RebuildExistingSupports(projectBridge, bridge, bridge.getBridgeObjects(axis.DWGEntity), String.Empty))
    End Sub

    Private Shared Function Objects(axis As StructureElement) As Dictionary(Of StructureElement.typeObject, List(Of StructureElement))
        Return axis.getBridge().getBridgeObjects(axis.DWGEntity)
    End Function

    Private Shared Function Count(axis As StructureElement, kind As StructureElement.typeObject) As Integer
        Dim items As List(Of StructureElement) = Nothing
        Return If(Objects(axis).TryGetValue(kind, items), items.Count, 0)
    End Function

    ''' <summary>A region of the deck's left side from its first element up to the curb, as the zone and slab dialogs add it.</summary>
    Private Shared Function LeftRegion(deck As BridgeDeckParameters, name As String) As BridgeDeckRegionParameters
        Dim elements = deck.Elements.Where(Function(item) item.Side = BridgeDeckSide.Left).TakeWhile(Function(item) item.Enabled AndAlso item.Kind <> BridgeDeckElementKind.Curb).ToList()
        Return New BridgeDeckRegionParameters() With {.Name = name, .Side = BridgeDeckSide.Left, .InnerElementId = elements.First().Id, .OuterElementId = elements.Last().Id}
    End Function

    <Fact>
    Public Sub Job8JointsBetweenTheRowsOfEachSpanAreBuiltAndStored()
        Dim root As MirobexBridgesModel = Nothing, alignment As Alignment = Nothing, deck As BridgeDeckParameters = Nothing
        Dim axis = NewBridge(root, alignment, deck)
        PlaceBeams(root, axis, alignment)
        Dim bridge = axis.getBridge()
        Dim beams = bridge.getBeams(Objects(axis))
        Dim parameters As New BridgeMonolithParameters()
        For Each interval In BridgeMonolithGeometry.GetIntervals(beams)
            parameters.Intervals.Add(New BridgeMonolithIntervalParameters() With {.Id = interval.Id, .SpanNumber = interval.SpanNumber,
                                     .LeftRowNumber = interval.LeftRowNumber, .RightRowNumber = interval.RightRowNumber, .Type1Enabled = True})
        Next

        BridgeMonolithParametersStore.SaveToAxis(axis.DWGEntity, parameters)
        BridgeMonolithBuilder.Build(root.Drawing, axis.IdStructure, beams, Objects(axis), parameters, String.Empty)

        Assert.Equal(2, Count(axis, StructureElement.typeObject.modelSiteMonolitBeams))
        Assert.Equal(2, Count(axis, StructureElement.typeObject.hatchSiteMonolitBeams))
        Dim stored As BridgeMonolithParameters = Nothing
        Dim message As String = Nothing
        Assert.True(BridgeMonolithParametersStore.TryLoadFromAxis(axis.DWGEntity, stored, message), message)
        Assert.Equal(2, stored.Intervals.Count)
    End Sub

    ''' <summary>
    ''' Job 9 on the actual beam top: the beam tops of neighbouring rows are stitched across the
    ''' joint (the left plate of a beam faces the row on its left), and the zone's vertices, snapped
    ''' to the 1e-6 grid, still find their elevation on the support surface.
    ''' </summary>
    <Fact>
    Public Sub Job9PavementLayersAreLaidOnTheBeamTopOfTheZone()
        Dim root As MirobexBridgesModel = Nothing, alignment As Alignment = Nothing, deck As BridgeDeckParameters = Nothing
        Dim axis = NewBridge(root, alignment, deck)
        PlaceBeams(root, axis, alignment)
        Dim superstructure = BridgeSuperstructureParameters.CreateFromLegacy(deck)
        Dim region = LeftRegion(deck, "Новая зона")
        Dim zone As New BridgeDeckZoneParameters() With {.Name = region.Name, .RegionId = region.Id, .Support = BridgeDeckLayerSupport.BeamTop,
                                                         .StartStation = 41.0, .EndStation = 55.0}
        zone.Layers.Add(New BridgeDeckLayer() With {.Name = "Новый слой", .Thickness = 0.05})
        superstructure.Regions.Add(region)
        superstructure.ZoneLayers.Add(zone)

        Assert.True(BridgeDeckBuilder.Build(root, axis.DWGEntity, alignment, deck, Objects(axis), True, superstructure))

        Assert.NotEqual(0, Count(axis, StructureElement.typeObject.bridgeDeckLayerModel))
        Dim stored As BridgeSuperstructureParameters = Nothing
        Dim message As String = Nothing
        Assert.True(BridgeSuperstructureParametersStore.TryLoadFromAxis(axis.DWGEntity, stored, message), message)
        Assert.Equal(zone.Id, stored.ZoneLayers.Single().Id)
    End Sub

    <Fact>
    Public Sub Job10ASlabIsCastUnderTheDeckOfItsRegion()
        Dim root As MirobexBridgesModel = Nothing, alignment As Alignment = Nothing, deck As BridgeDeckParameters = Nothing
        Dim axis = NewBridge(root, alignment, deck)
        Dim superstructure = BridgeSuperstructureParameters.CreateFromLegacy(deck)
        Dim region = LeftRegion(deck, "Монолитная плита")
        superstructure.Regions.Add(region)
        superstructure.Slabs.Add(New BridgeMonolithicSlabParameters() With {.Name = region.Name, .RegionId = region.Id, .StartStation = 30.0, .EndStation = 75.0})

        Assert.True(BridgeDeckBuilder.Build(root, axis.DWGEntity, alignment, deck, Objects(axis), True, superstructure))

        Assert.Equal(1, Count(axis, StructureElement.typeObject.bridgeDeckSlabModel))
        Assert.NotEqual(0, Count(axis, StructureElement.typeObject.bridgeDeckSlabPlan))
    End Sub

    <Fact>
    Public Sub Job11AnApproachSlabAnchoredToTheAxisEndGetsItsBodyAndPlan()
        Dim root As MirobexBridgesModel = Nothing, alignment As Alignment = Nothing, deck As BridgeDeckParameters = Nothing
        Dim axis = NewBridge(root, alignment, deck)
        Dim parameters As New BridgeTransitionSlabParameters()
        parameters.Panels.Add(New BridgeTransitionSlabPanelParameters() With {.AnchorMode = BridgeTransitionSlabAnchorMode.ManualAxis})

        BridgeTransitionSlabParametersStore.SaveToAxis(axis.DWGEntity, parameters)
        BridgeTransitionSlabBuilder.Build(root.Drawing, axis.IdStructure, axis.DWGEntity, axis.getBridge(), Objects(axis), parameters)

        Assert.Equal(1, Count(axis, StructureElement.typeObject.transitionSlabModel))
        Dim plan = DirectCast(Objects(axis)(StructureElement.typeObject.transitionSlabPlan).Single().DWGEntity, DwgPolyline3D)
        ' The 12 m wide panel runs 8 m back from the bridge start (station 40), askew like the road.
        Dim stations = plan.Select(Function(vertex)
                                       Dim station As Double, offset As Double
                                       alignment.Plan.CompoundLine.PosToStaOffset(vertex.Pos, station, offset)
                                       Return station
                                   End Function).ToList()
        Assert.Equal(8.0, stations.Max() - stations.Min(), 3)
    End Sub

    <Fact>
    Public Sub Job12AFenceAlongTheDeckEdgeGetsItsPlanAndBodies()
        Dim root As MirobexBridgesModel = Nothing, alignment As Alignment = Nothing, deck As BridgeDeckParameters = Nothing
        Dim axis = NewBridge(root, alignment, deck)
        Dim parameters = BridgeFenceParameters.CreateDefault(deck)
        parameters.Elements(0).Enabled = True
        parameters.Elements(0).EndOffset = 20.0

        BridgeFenceParametersStore.SaveToAxis(axis.DWGEntity, parameters)
        BridgeFenceBuilder.Build(root, axis.IdStructure, axis.DWGEntity, axis.getBridge(), alignment, Objects(axis), deck, parameters)

        Assert.NotEqual(0, Count(axis, StructureElement.typeObject.bridgeFencePlan))
        Assert.NotEqual(0, Count(axis, StructureElement.typeObject.bridgeFencePostModel))
        Assert.NotEqual(0, Count(axis, StructureElement.typeObject.bridgeFenceRailModel))
    End Sub

    <Fact>
    Public Sub Job19AnEdgeConsoleHangsOffTheOuterBeamOfTheSpan()
        Dim root As MirobexBridgesModel = Nothing, alignment As Alignment = Nothing, deck As BridgeDeckParameters = Nothing
        Dim axis = NewBridge(root, alignment, deck)
        PlaceBeams(root, axis, alignment)
        Dim position As Vector2D, direction As Vector2D
        Assert.True(alignment.Plan.CompoundLine.GetTangentPosition(40.0, position, direction))
        Dim travel = direction - position
        Dim parameters As New BridgeEdgeConsoleParameters()
        parameters.Items.Add(New BridgeEdgeConsoleItem() With {.Side = BridgeEdgeConsoleSide.Left})

        BridgeEdgeConsoleParametersStore.SaveToAxis(axis.DWGEntity, parameters)
        BridgeEdgeConsoleBuilder.Build(root, axis.IdStructure, axis.DWGEntity, Objects(axis), parameters, travel)

        Dim console = Objects(axis)(StructureElement.typeObject.bridgeEdgeConsoleModel).Single()
        ' It lies left of the left row (1 m left of the axis), within the console's 0.92 m beyond the beam.
        Dim station As Double, offset As Double
        Dim bounds = console.DWGEntity.Bounds
        alignment.Plan.CompoundLine.PosToStaOffset((bounds.Min + bounds.Max) / 2.0, station, offset)
        Assert.InRange(offset, -1.0 - 0.9 - 0.92, -1.0 - 0.9)
    End Sub

    ''' <summary>Job 20: a style laid on an element stays on it, and on the element a rebuild makes in its place.</summary>
    <Fact>
    Public Sub Job20AStyleLaidOnAnElementSurvivesItsRebuild()
        Dim root As MirobexBridgesModel = Nothing, alignment As Alignment = Nothing, deck As BridgeDeckParameters = Nothing
        Dim axis = NewBridge(root, alignment, deck)
        Dim parameters As New BridgeTransitionSlabParameters()
        parameters.Panels.Add(New BridgeTransitionSlabPanelParameters() With {.AnchorMode = BridgeTransitionSlabAnchorMode.ManualAxis})
        BridgeTransitionSlabBuilder.Build(root.Drawing, axis.IdStructure, axis.DWGEntity, axis.getBridge(), Objects(axis), parameters)
        Dim plan = Objects(axis)(StructureElement.typeObject.transitionSlabPlan).Single().DWGEntity

        Dim patch = If(BridgeAppearancePatch.Read(plan), New BridgeAppearancePatch()).Merge(New BridgeAppearanceValues() With {.CadColorValue = 1, .LayerName = "Оформление"})
        patch.ApplyAndStore(plan, root.Drawing)
        Using BridgeAppearanceRebuildScope.Begin(axis.DWGEntity)
            BridgeTransitionSlabBuilder.Build(root.Drawing, axis.IdStructure, axis.DWGEntity, axis.getBridge(), Objects(axis), parameters)
        End Using

        Dim rebuilt = Objects(axis)(StructureElement.typeObject.transitionSlabPlan).Single().DWGEntity
        Assert.NotSame(plan, rebuilt)
        Assert.Equal(1, rebuilt.Color.ToCompressValue())
        Assert.Equal("Оформление", rebuilt.Layer.Name)
        Assert.Equal(1, BridgeAppearancePatch.Read(rebuilt).CadColorValue)
    End Sub

End Class
