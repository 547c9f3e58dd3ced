Imports Topomatic.Alg
Imports Topomatic.Cad.Foundation
Imports Topomatic.Dwg.Entities

''' <summary>
''' The joints between beams, pavement, deck slab, approach slabs, fences,
''' edge consoles and the appearance of a bridge, each through the store and builder its command
''' calls, on a bridge whose deck is built and (where the test needs them) beams are laid.
''' </summary>
<Collection("Bridges model")>
Public Class BridgeSuperstructureTests

    ''' <summary>
    ''' A bridges model over a straight road whose red profile climbs at 0.5 % from 100 m; the road
    ''' runs askew (not along an axis) and rises, as a real one does.
    ''' </summary>
    Private Shared Function NewBridge(ByRef root As MirobexBridgesModel, ByRef alignment As Alignment, ByRef deck As BridgeDeckParameters) As StructureElement
        alignment = StraightRoad(New Vector2D(200, 7), 250, 101.25)
        root = NewBridgesModel()
        Dim points As New List(Of Vector2D)()
        For Each station In {40.0, 80.0}
            Dim point As Vector2D
            Assert.True(alignment.Plan.CompoundLine.StaOffsetToPos(station, 0.0, point))
            points.Add(point)
        Next
        Dim axis = AddBridgeAxis(root.Drawing, 6.0, True, Nothing, points.ToArray())
        deck = DefaultDeck()
        Assert.True(BridgeDeckBuilder.Build(root, axis.DWGEntity, alignment, deck, Nothing, True, Nothing))
        Return axis
    End Function

    ''' <summary>Two spans of two rows (1 m left and right) of the first stock mark, as the beam form lays them.</summary>
    Private Shared Sub PlaceBeams(root As MirobexBridgesModel, axis As StructureElement, alignment As Alignment)
        TestFixtures.PlaceBeams(root, axis, alignment, BridgeDeckBuilder.ResolveSurface(root.Arrangement, "bridge-1"), True)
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
    Public Sub JointsBetweenTheRowsOfEachSpanAreBuiltAndStored()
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
    ''' Joints taken over from the old records of a bridge one of whose beams has a user section:
    ''' with no old joint record, every interval comes back switched off.
    ''' </summary>
    <Fact>
    Public Sub JointsTakenOverBesideAUserSectionBeamComeBackSwitchedOff()
        Dim root As MirobexBridgesModel = Nothing, alignment As Alignment = Nothing, deck As BridgeDeckParameters = Nothing
        Dim axis = NewBridge(root, alignment, deck)
        PlaceBeams(root, axis, alignment)
        Dim beams = axis.getBridge().getBeams(Objects(axis))
        Dim beam = beams.Values.First().Values.First()
        Dim data = beam.getBeamI()
        data.CustomGeometry = BridgeCustomBeamEditorModel.CreatePreset("I", 1.2, 0.9, 0.12)
        beam.KeyParameter = Newtonsoft.Json.JsonConvert.SerializeObject(data)

        Dim parameters = BridgeMonolithGeometry.CreateFromLegacy(beams, Objects(axis))

        Assert.Equal(2, parameters.Intervals.Count)
        Assert.All(parameters.Intervals, Sub(interval) Assert.False(interval.Type1Enabled OrElse interval.StartEnabled OrElse interval.EndEnabled))
    End Sub

    ''' <summary>
    ''' Pavement on the actual beam top: the beam tops of neighbouring rows are stitched across the
    ''' joint (the left plate of a beam faces the row on its left), and the zone's vertices, snapped
    ''' to the 1e-6 grid, still find their elevation on the support surface, also for the levelling
    ''' layer that fills down to the beam top (its zone, the median, lies within the beams).
    ''' </summary>
    <Fact>
    Public Sub PavementLayersAreLaidOnTheBeamTopOfTheZone()
        Dim root As MirobexBridgesModel = Nothing, alignment As Alignment = Nothing, deck As BridgeDeckParameters = Nothing
        Dim axis = NewBridge(root, alignment, deck)
        PlaceBeams(root, axis, alignment)
        Dim superstructure = BridgeSuperstructureParameters.CreateFromLegacy(deck)
        Dim region = LeftRegion(deck, "Новая зона")
        region.OuterElementId = region.InnerElementId
        Dim zone As New BridgeDeckZoneParameters() With {.Name = region.Name, .RegionId = region.Id, .Support = BridgeDeckLayerSupport.BeamTop,
                                                         .StartStation = 41.0, .EndStation = 55.0}
        zone.Layers.Add(New BridgeDeckLayer() With {.Name = "Новый слой", .Thickness = 0.05})
        zone.Layers.Add(New BridgeDeckLayer() With {.Name = "Выравнивающий", .IsLeveling = True})
        superstructure.Regions.Add(region)
        superstructure.ZoneLayers.Add(zone)

        Assert.True(BridgeDeckBuilder.Build(root, axis.DWGEntity, alignment, deck, Objects(axis), True, superstructure))

        Assert.NotEqual(0, Count(axis, StructureElement.typeObject.bridgeDeckLayerModel))
        Dim stored As BridgeSuperstructureParameters = Nothing
        Dim message As String = Nothing
        Assert.True(BridgeSuperstructureParametersStore.TryLoadFromAxis(axis.DWGEntity, stored, message), message)
        Assert.Equal(zone.Id, stored.ZoneLayers.Single().Id)
    End Sub

    ''' <summary>
    ''' Pavement in its dialog: a layer ticked as levelling in the layer list stays levelling with no
    ''' thickness, its thickness cell locked (the list is rebuilt after the tick is committed, not
    ''' inside the change event that the rebuild raises again).
    ''' </summary>
    <Fact>
    Public Sub ALayerTickedAsLevellingInTheDialogIsShownWithNoThickness()
        Dim deck = DefaultDeck()
        Dim superstructure = BridgeSuperstructureParameters.CreateFromLegacy(deck)
        Dim region = LeftRegion(deck, "Новая зона")
        Dim zone As New BridgeDeckZoneParameters() With {.Name = region.Name, .RegionId = region.Id, .Support = BridgeDeckLayerSupport.BeamTop}
        zone.Layers.Add(New BridgeDeckLayer() With {.Name = "Новый слой", .Thickness = 0.05})
        superstructure.Regions.Add(region)
        superstructure.ZoneLayers.Add(zone)
        Using dialog As New BridgeRoadPavementDialog(deck, superstructure, IO.Path.GetTempPath())
            dialog.Show()
            Dim grid = FindAll(Of Windows.Forms.DataGridView)(dialog).Single(Function(item) item.Columns.Contains("IsLeveling"))
            grid.CurrentCell = grid.Rows(0).Cells("IsLeveling")
            grid.BeginEdit(True)
            DirectCast(grid.CurrentCell, Windows.Forms.DataGridViewCheckBoxCell).EditingCellFormattedValue = True
            grid.NotifyCurrentCellDirty(True)

            grid.EndEdit()
            Windows.Forms.Application.DoEvents()

            Assert.Equal("0", CStr(grid.Rows(0).Cells("Thickness").Value))
            Assert.True(grid.Rows(0).Cells("Thickness").ReadOnly)
        End Using
    End Sub

    <Fact>
    Public Sub ASlabIsCastUnderTheDeckOfItsRegion()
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
    Public Sub AnApproachSlabAnchoredToTheAxisEndGetsItsBodyAndPlan()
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

    ''' <summary>An approach slab whose name reads as a date and time is stored and read back under that name.</summary>
    <Fact>
    Public Sub AnApproachSlabNamedLikeADateIsStoredAndReadBack()
        Dim axis = NewAxis()
        Dim parameters As New BridgeTransitionSlabParameters()
        parameters.Panels.Add(New BridgeTransitionSlabPanelParameters() With {.Name = "2024-05-17T09:30:00"})

        BridgeTransitionSlabParametersStore.SaveToAxis(axis, parameters)

        Dim stored As BridgeTransitionSlabParameters = Nothing
        Dim message As String = Nothing
        Assert.True(BridgeTransitionSlabParametersStore.TryLoadFromAxis(axis, stored, message), message)
        Assert.Equal("2024-05-17T09:30:00", stored.Panels.Single().Name)
    End Sub

    <Fact>
    Public Sub AFenceAlongTheDeckEdgeGetsItsPlanAndBodies()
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
    Public Sub AnEdgeConsoleHangsOffTheOuterBeamOfTheSpan()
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

    ''' <summary>A style laid on an element stays on it, and on the element a rebuild makes in its place.</summary>
    <Fact>
    Public Sub AStyleLaidOnAnElementSurvivesItsRebuild()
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

    ''' <summary>The beam layout, run again, lays the beams' styles on the contours it makes in their place.</summary>
    <Fact>
    Public Sub ABeamContoursStyleSurvivesLayingTheBeamsAgain()
        Dim root As MirobexBridgesModel = Nothing, alignment As Alignment = Nothing, deck As BridgeDeckParameters = Nothing
        Dim axis = NewBridge(root, alignment, deck)
        PlaceBeams(root, axis, alignment)
        Dim contour = Objects(axis)(StructureElement.typeObject.beamPlanContour).First().DWGEntity
        Dim patch = If(BridgeAppearancePatch.Read(contour), New BridgeAppearancePatch()).Merge(New BridgeAppearanceValues() With {.CadColorValue = 1})
        patch.ApplyAndStore(contour, root.Drawing)

        PlaceBeams(root, axis, alignment)

        Dim relaid = Objects(axis)(StructureElement.typeObject.beamPlanContour).Select(Function(item) item.DWGEntity).ToList()
        Assert.DoesNotContain(contour, relaid)
        Assert.Single(relaid, Function(entity) entity.Color.ToCompressValue() = 1)
    End Sub

End Class
